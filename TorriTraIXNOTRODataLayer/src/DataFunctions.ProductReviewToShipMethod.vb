' Maps product reviews, volume discounts, product types, regions, reports, roles, sales, security
' tokens and shipping methods onto named stored procedures, one public method per procedure call.
' Most methods build a fresh DataRequest, add named parameters, set Transactional to False and
' hand it to the shared _Helper. The simplest loads and deletes instead delegate to the class's
' DeleteByID, SelectByID, SelectDataSetByID and RunSelectProcedure helpers with only a procedure
' name and id. Writes report success as a Boolean taken from the affected row count, inserts
' return the NewID value read by ExecuteAndReadInteger, and list lookups return the first result
' table or an empty DataTable. Dates and decimals travel as text formatted with the shared
' _Culture, using the sortable "s" pattern and fixed-point "F".
Option Strict On
''' <summary>
''' This class handles all data interaction with the database.
''' </summary>
Partial Public Class DataFunctions
    Implements IDisposable

#Region " ProductReviews "
    ''' <summary>
    ''' Overwrites every column of review id with the given values. Returns True when _Helper
    ''' reports at least one affected row, so an id that matches nothing gives False rather than an
    ''' exception. Errors raised by _Helper still reach the caller through the catch block.
    ''' </summary>
    Public Function ProductReview_Update(ByVal id As Integer, ByVal productID As String, ByVal userID As Integer, _
     ByVal reviewDate As Date, ByVal rating As Integer, ByVal karma As Integer, ByVal description As String, ByVal approved As Boolean) As Boolean

        Try
            Dim request As New DataRequest

            request.Command = "ixnotro_ProductReview_u"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@ID", id)
            request.AddParameter("@ProductID", productID)
            request.AddParameter("@UserID", userID)
            ' reviewDate goes out in the "s" pattern (yyyy-MM-ddTHH:mm:ss) with no time-zone
            ' conversion, so milliseconds are dropped and the stored value keeps whatever time
            ' basis the caller used.
            request.AddParameter("@ReviewDate", reviewDate.ToString("s", _Culture.DateTimeFormat))
            request.AddParameter("@Rating", rating)
            request.AddParameter("@Karma", karma)
            request.AddParameter("@Description", description)
            ' The Boolean is sent as an explicit integer, 1 for approved and 0 otherwise.
            If approved Then
                request.AddParameter("@Approved", 1)
            Else
                request.AddParameter("@Approved", 0)
            End If
            request.Transactional = False
            If _Helper.ExecuteNonQuery(request) > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex

        End Try

    End Function

    ''' <summary>
    ''' Sends karmaModifier as a change rather than a new karma total, for example 1 or -1. How it
    ''' combines with the stored karma is decided by the procedure, and no other review column is
    ''' touched. False means no row was affected, such as an unknown reviewID.
    ''' </summary>
    Public Function ProductReview_UpdateKarma(ByVal reviewID As Integer, ByVal karmaModifier As Integer) As Boolean
        Try
            Dim request As New DataRequest

            request.Command = "ixnotro_ProductReviewKarma_u"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@ID", reviewID)
            request.AddParameter("@KarmaModifier", karmaModifier)
            request.Transactional = False
            If _Helper.ExecuteNonQuery(request) > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Delegates to DeleteByID with the review delete procedure; the Boolean comes straight from
    ''' that helper.
    ''' </summary>
    Public Function ProductReview_Delete(ByVal id As Integer) As Boolean
        Return DeleteByID(id, "ixnotro_ProductReview_d")
    End Function

#End Region

#Region " ProductVolumeDiscounts "
    ''' <summary>
    ''' Returns the whole DataSet from _Helper without unwrapping a table, unlike the
    ''' table-returning lookups below. Callers must check Tables themselves, and whatever
    ''' ExecuteDataSet returns, including Nothing, is passed through unchanged.
    ''' </summary>
    Public Function ProductVolumeDiscounts_GetByProduct(ByVal productID As String) As DataSet
        Dim request As New DataRequest
        request.Command = "ixnotro_ProductVolumeDiscountsByProduct_s"
        request.AddParameter("@ProductID", productID)
        request.CommandType = CommandType.StoredProcedure
        request.Transactional = False
        Return _Helper.ExecuteDataSet(request)
    End Function

    ''' <summary>
    ''' Same request as the by-product lookup plus qty. Any filtering of tiers by quantity happens
    ''' inside the procedure, not here, and the raw DataSet is returned.
    ''' </summary>
    Public Function ProductVolumeDiscounts_GetByQtyForProduct(ByVal productID As String, ByVal qty As Integer) As DataSet
        Dim request As New DataRequest
        request.Command = "ixnotro_ProductVolumeDiscountsByQtyForProduct_s"
        request.AddParameter("@ProductID", productID)
        request.AddParameter("@Qty", qty)
        request.CommandType = CommandType.StoredProcedure
        request.Transactional = False
        Return _Helper.ExecuteDataSet(request)
    End Function

    ''' <summary>
    ''' Inserts a discount tier and returns the integer that ExecuteAndReadInteger reads from the
    ''' NewID field. The method has no catch block, so a helper exception propagates directly.
    ''' </summary>
    Public Function ProductVolumeDiscounts_Save(ByVal productID As String, ByVal qty As Integer, ByVal price As Decimal) As Integer
        Dim intReturnValue As Integer = 0

        Dim request As New DataRequest

        request.Command = "ixnotro_ProductVolumeDiscounts_i"
        request.CommandType = CommandType.StoredProcedure
        request.AddParameter("@ProductID", productID)
        request.AddParameter("@Qty", qty)
        ' price is sent as fixed-point text using _Culture's number format. With two decimal
        ' digits in that format, 9.999 goes out as "10.00", so extra precision is rounded away
        ' before the database sees it.
        request.AddParameter("@Price", price.ToString("F", _Culture.NumberFormat))
        request.Transactional = False
        intReturnValue = _Helper.ExecuteAndReadInteger(request, "NewID")

        Return intReturnValue
    End Function

    ''' <summary>
    ''' Rewrites product, quantity and price of tier id in one call. Returns True when at least one
    ''' row is affected.
    ''' </summary>
    Public Function ProductVolumeDiscounts_Update(ByVal id As Integer, ByVal productID As String, ByVal qty As Integer, ByVal price As Decimal) As Boolean
        Try
            Dim request As New DataRequest

            request.Command = "ixnotro_ProductVolumeDiscounts_u"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@ID", id)
            request.AddParameter("@ProductID", productID)
            request.AddParameter("@Qty", qty)
            ' Formatted the same way as in ProductVolumeDiscounts_Save, so inserted and updated
            ' prices are rounded identically.
            request.AddParameter("@Price", price.ToString("F", _Culture.NumberFormat))
            request.Transactional = False
            If _Helper.ExecuteNonQuery(request) > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Delegates to DeleteByID; no check for the tier's existence is made here.
    ''' </summary>
    Public Function ProductVolumeDiscounts_Delete(ByVal id As Integer) As Boolean
        Return DeleteByID(id, "ixnotro_ProductVolumeDiscounts_d")
    End Function

#End Region

#Region " ProductType "
    ''' <summary>
    ''' Returns the table SelectByID produces for the type procedure, filtered only by id.
    ''' </summary>
    Public Function ProductType_Load(ByVal id As Integer) As DataTable
        Return SelectByID(id, "ixnotro_ProductType_s")
    End Function
    ''' <summary>
    ''' Renames type id. The name's uniqueness is not checked here; ProductType_Exists is the method
    ''' that can test it. Returns False when no row is affected.
    ''' </summary>
    Public Function ProductType_Update(ByVal id As Integer, ByVal productTypeName As String) As Boolean
        Dim DR As New DataRequest

        DR.Command = "ixnotro_ProductType_u"
        DR.CommandType = CommandType.StoredProcedure
        DR.AddParameter("@ID", id)
        DR.AddParameter("@ProductTypeName", productTypeName)
        DR.Transactional = False
        If _Helper.ExecuteNonQuery(DR) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' True only when a DataSet comes back, it has at least one table, and that first table has at
    ''' least one row. A Nothing DataSet, zero tables or an empty first table all give False. How
    ''' names are matched (case, exact or partial) is decided by the procedure.
    ''' </summary>
    Public Function ProductType_Exists(ByVal requestedName As String) As Boolean
        Dim ds As DataSet = Nothing, dr As DataRequest = Nothing
        Dim booRV As Boolean = False

        dr = New DataRequest
        dr.Command = "ixnotro_ProductType_Exists_s"
        dr.CommandType = CommandType.StoredProcedure
        dr.AddParameter("@ProductTypeName", requestedName)
        dr.Transactional = False
        ds = _Helper.ExecuteDataSet(dr)
        If Not (ds Is Nothing) Then
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    booRV = True
                End If
            End If
        End If
        ' Clearing the locals disposes nothing; it only drops the references before returning.
        ds = Nothing
        dr = Nothing
        Return booRV
    End Function
    ''' <summary>
    ''' Inserts a type by name and returns the NewID integer read by ExecuteAndReadInteger.
    ''' </summary>
    Public Function ProductType_Save(ByVal productTypeName As String) As Integer
        Dim intReturnValue As Integer = 0

        Dim dr As New DataRequest

        dr.Command = "ixnotro_ProductType_i"
        dr.CommandType = CommandType.StoredProcedure
        dr.AddParameter("@ProductTypeName", productTypeName)
        dr.Transactional = False
        intReturnValue = _Helper.ExecuteAndReadInteger(dr, "NewID")

        Return intReturnValue
    End Function
    ''' <summary>
    ''' Sends only the id to DeleteByID; the procedure handles any linked rows.
    ''' </summary>
    Public Function ProductType_Delete(ByVal id As Integer) As Boolean
        Return DeleteByID(id, "ixnotro_ProductType_d")
    End Function
    ''' <summary>
    ''' Runs the procedure with no parameters through RunSelectProcedure.
    ''' </summary>
    Public Function ProductType_GetAll() As DataTable
        Return RunSelectProcedure("ixnotro_ProductType_All_s")
    End Function
    ''' <summary>
    ''' Pairs with ProductType_GetAvailableProperties. Both pass the same type id to SelectByID and
    ''' differ only in the procedure they run.
    ''' </summary>
    Public Function ProductType_GetProperties(ByVal id As Integer) As DataTable
        Return SelectByID(id, "ixnotro_ProductType_Properties_s")
    End Function
    ''' <summary>
    ''' Same id, different procedure from ProductType_GetProperties. The two results come from
    ''' separate calls, so a change made between them is not reflected in both.
    ''' </summary>
    Public Function ProductType_GetAvailableProperties(ByVal id As Integer) As DataTable
        Return SelectByID(id, "ixnotro_ProductType_Available_Properties_s")
    End Function
    ''' <summary>
    ''' Links a property to a type at position sortOrder. The value is stored as given and no other
    ''' link is renumbered here, so gaps or duplicate sort orders are left to the caller.
    ''' </summary>
    Public Function ProductType_AddProperty(ByVal productTypeID As Integer, ByVal productPropertyID As Integer, ByVal sortOrder As Integer) As Boolean
        Dim dr As New DataRequest

        dr.Command = "ixnotro_ProductTypeProperty_i"
        dr.CommandType = CommandType.StoredProcedure
        dr.AddParameter("@ProductTypeID", productTypeID)
        dr.AddParameter("@ProductPropertyID", productPropertyID)
        dr.AddParameter("@SortOrder", sortOrder)
        dr.Transactional = False
        If _Helper.ExecuteNonQuery(dr) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' The link is identified by the type and property pair. The result is False when no such link
    ''' existed.
    ''' </summary>
    Public Function ProductType_RemoveProperty(ByVal ProductTypeID As Integer, ByVal ProductPropertyID As Integer) As Boolean
        Dim dr As New DataRequest

        dr.Command = "ixnotro_ProductTypeProperty_d"
        dr.CommandType = CommandType.StoredProcedure
        dr.AddParameter("@ProductTypeID", ProductTypeID)
        dr.AddParameter("@ProductPropertyID", ProductPropertyID)
        dr.Transactional = False
        If _Helper.ExecuteNonQuery(dr) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Changes only the sortOrder of an existing link. Swapping two properties takes two calls,
    ''' each its own non-transactional request, so a failure between them leaves one updated.
    ''' </summary>
    Public Function ProductType_UpdatePropertySortOrder(ByVal productTypeID As Integer, ByVal productPropertyID As Integer, ByVal sortOrder As Integer) As Boolean
        Dim dr As New DataRequest

        dr.Command = "ixnotro_ProductType_Property_u"
        dr.CommandType = CommandType.StoredProcedure
        dr.AddParameter("@ProductTypeID", productTypeID)
        dr.AddParameter("@ProductPropertyID", productPropertyID)
        dr.AddParameter("@SortOrder", sortOrder)
        dr.Transactional = False
        If _Helper.ExecuteNonQuery(dr) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The count is read through ExecuteAndReadInteger from the ProductTypeCount field rather than
    ''' returned as a DataSet. It can be consulted before ProductType_Delete, which sends only the
    ''' id.
    ''' </summary>
    Public Function ProductType_ProductCount(ByVal productTypeID As Integer) As Integer
        Dim count As Integer = 0
        Dim dr As New DataRequest
        dr.Command = "ixnotro_ProductType_Count_s"
        dr.CommandType = CommandType.StoredProcedure
        dr.Transactional = False
        dr.AddParameter("@ProductTypeID", productTypeID)
        count = _Helper.ExecuteAndReadInteger(dr, "ProductTypeCount")
        Return count
    End Function
#End Region

#Region " Regions "
    ''' <summary>
    ''' Loads one region by integer id through SelectByID.
    ''' </summary>
    Public Function Region_Load(ByVal id As Integer) As DataTable
        Return SelectByID(id, "ixnotro_Region_s")
    End Function
    ''' <summary>
    ''' The region is keyed by an integer id, while countryCode is a string key. All three text
    ''' values are overwritten together, and the result is True when at least one row is affected.
    ''' </summary>
    Public Function Region_Update(ByVal id As Integer, ByVal name As String, ByVal abbreviation As String, ByVal countryCode As String) As Boolean
        Try
            Dim request As New DataRequest
            request.Command = "ixnotro_Region_u"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@ID", id)
            request.AddParameter("@Name", name)
            request.AddParameter("@Abbreviation", abbreviation)
            request.AddParameter("@CountryCode", countryCode)
            request.Transactional = False
            If _Helper.ExecuteNonQuery(request) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Inserts a region and returns the NewID integer read by ExecuteAndReadInteger.
    ''' </summary>
    Public Function Region_Save(ByVal name As String, ByVal abbreviation As String, ByVal countryCode As String) As Integer
        Dim returnValue As Integer = 0
        Dim dr As New DataRequest

        dr.Command = "ixnotro_Region_i"
        dr.CommandType = CommandType.StoredProcedure
        dr.AddParameter("@Name", name)
        dr.AddParameter("@Abbreviation", abbreviation)
        dr.AddParameter("@CountryCode", countryCode)
        dr.Transactional = False
        returnValue = _Helper.ExecuteAndReadInteger(dr, "NewID")
        Return returnValue
    End Function
#End Region

#Region " Reports "

    ''' <summary>
    ''' Returns the procedure's first table, or an empty table named Result when no table comes
    ''' back, so callers never receive Nothing.
    ''' </summary>
    Public Function Reports_TopCustomerReport(ByVal startdate As Date, ByVal enddate As Date) As DataTable
        Dim dt As New DataTable("Result")
        Dim dr As DataRequest = New DataRequest
        dr.Command = "ixnotro_Reports_TopCustomers_s"
        dr.CommandType = CommandType.StoredProcedure
        ' startdate is used as given. A value with a time part starts the range at that time, not
        ' at midnight.
        dr.AddParameter("@Startdate", startdate.ToUniversalTime.ToString("s", _Culture.DateTimeFormat))
        ' Moving to the last millisecond of the end day makes the range inclusive of enddate.
        ' Midnight becomes 23:59:59.999 of the same day, which the "s" pattern writes as 23:59:59.
        ' A time part carries through: 14:00 becomes 13:59:59 of the following day.
        enddate = enddate.AddDays(1)
        enddate = enddate.AddMilliseconds(-1)
        ' ToUniversalTime treats a Local or Unspecified value as local time and leaves a Utc value
        ' unchanged, so the Kind of the caller's Date decides whether an offset is applied.
        dr.AddParameter("@EndDate", enddate.ToUniversalTime.ToString("s", _Culture.DateTimeFormat))
        dr.Transactional = False
        Dim ds As DataSet = _Helper.ExecuteDataSet(dr)
        If (ds IsNot Nothing) AndAlso (ds.Tables.Count > 0) Then
            dt = ds.Tables(0)
        End If
        Return dt
    End Function

    ''' <summary>
    ''' returns the top selling products between the start and end date
    ''' </summary>
    ''' <param name="startdate">inclusive</param>
    ''' <param name="enddate">inclusive</param>
    Public Function Reports_GetTopProducts(ByVal startdate As Date, ByVal enddate As Date) As DataTable
        ' Same shape as Reports_TopCustomerReport: only the procedure name differs, and the empty
        ' Result table is the fallback.
        Dim dt As New DataTable("Result")
        Dim dr As DataRequest = New DataRequest
        dr.Command = "ixnotro_Reports_TopProducts_s"
        dr.CommandType = CommandType.StoredProcedure
        ' As in Reports_TopCustomerReport, both dates are converted to UTC, the time basis of the orders.
        dr.AddParameter("@Startdate", startdate.ToUniversalTime.ToString("s", _Culture.DateTimeFormat))
        ' The end bound is pushed to the last millisecond of its day exactly as in the customer
        ' report, so both reports cover identical ranges for the same inputs.
        enddate = enddate.AddDays(1)
        enddate = enddate.AddMilliseconds(-1)
        dr.AddParameter("@EndDate", enddate.ToUniversalTime.ToString("s", _Culture.DateTimeFormat))
        dr.Transactional = False
        Dim ds As DataSet = _Helper.ExecuteDataSet(dr)
        If (ds IsNot Nothing) AndAlso (ds.Tables.Count > 0) Then
            dt = ds.Tables(0)
        End If
        Return dt
    End Function

#End Region

#Region " Roles "
    ''' <summary>
    ''' Returns True when the insert affects at least one row. Whether an existing role name yields
    ''' 0 rows or an exception depends on the procedure.
    ''' </summary>
    Public Function Role_Create(ByVal roleName As String) As Boolean
        Try
            Dim request As New DataRequest

            request.Command = "ixnotro_Role_i"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@RoleName", roleName)
            request.Transactional = False
            If _Helper.ExecuteNonQuery(request) > 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Runs the procedure with no parameters.
    ''' </summary>
    Public Function Role_GetAllRoles() As DataTable
        Return RunSelectProcedure("ixnotro_Role_All_s")
    End Function

    ''' <summary>
    ''' Success here means exactly one affected row. A count of 0, of 2 or more, or a negative count
    ''' all return False.
    ''' </summary>
    Public Function Role_Delete(ByVal roleName As String) As Boolean
        Dim dr As New DataRequest
        dr.Command = "ixnotro_Role_d"
        dr.CommandType = CommandType.StoredProcedure
        dr.Transactional = False
        dr.AddParameter("@RoleName", roleName)
        Dim RetVal As Integer = _Helper.ExecuteNonQuery(dr)
        If RetVal = 0 Then Return False
        If RetVal = 1 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Applies the same rule as ProductType_Exists: a returned first table with at least one row
    ''' means the role exists, and anything else gives False.
    ''' </summary>
    Public Function Role_Exists(ByVal roleName As String) As Boolean
        Dim booRV As Boolean = False
        Dim ds As DataSet, dr As DataRequest
        dr = New DataRequest
        dr.Command = "ixnotro_Role_s"
        dr.CommandType = CommandType.StoredProcedure
        dr.AddParameter("@RoleName", roleName)
        dr.Transactional = False
        ds = _Helper.ExecuteDataSet(dr)
        If Not (ds Is Nothing) Then
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    booRV = True
                End If
            End If
        End If
        Return booRV
    End Function

    ''' <summary>
    ''' Roles are looked up by user name, not by user id. An empty Result table is returned when no
    ''' table comes back.
    ''' </summary>
    Public Function Role_GetRolesForUser(ByVal userName As String) As DataTable
        Dim dt As New DataTable("Result")
        Dim dr As DataRequest = New DataRequest
        dr.Command = "ixnotro_UserXRole_GetRolesForUser_ByUserName_s"
        dr.CommandType = CommandType.StoredProcedure
        dr.AddParameter("@UserName", userName)
        dr.Transactional = False
        Dim ds As DataSet = _Helper.ExecuteDataSet(dr)
        If (ds IsNot Nothing) AndAlso (ds.Tables.Count > 0) Then
            dt = ds.Tables(0)
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Counterpart of Role_GetRolesForUser, running a different procedure with the same user name
    ''' parameter.
    ''' </summary>
    Public Function Role_GetNonRolesForUser(ByVal userName As String) As DataTable
        Dim dt As New DataTable("Result")
        Dim dr As DataRequest = New DataRequest
        dr.Command = "ixnotro_UserXRole_GetNonRolesForUser_ByUserName_s"
        dr.CommandType = CommandType.StoredProcedure
        dr.AddParameter("@UserName", userName)
        dr.Transactional = False
        Dim ds As DataSet = _Helper.ExecuteDataSet(dr)
        If (ds IsNot Nothing) AndAlso (ds.Tables.Count > 0) Then
            dt = ds.Tables(0)
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Uses the exactly-one-row rule of Role_Delete, so any affected count other than 1 returns
    ''' False.
    ''' </summary>
    Public Function Role_AddUserToRole(ByVal userName As String, ByVal roleName As String) As Boolean
        Dim dr As New DataRequest
        dr.Command = "ixnotro_UserXRole_ByUserName_i"
        dr.CommandType = CommandType.StoredProcedure
        dr.Transactional = False
        dr.AddParameter("@UserName", userName)
        dr.AddParameter("@RoleName", roleName)
        Dim RetVal As Integer = _Helper.ExecuteNonQuery(dr)
        If RetVal = 0 Then Return False
        If RetVal = 1 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Any positive affected count returns True, unlike the exactly-one rule of Role_AddUserToRole.
    ''' </summary>
    Public Function Role_RemoveUserFromRole(ByVal userName As String, ByVal roleName As String) As Boolean
        Try
            Dim request As New DataRequest

            request.Command = "ixnotro_UserXRole_ByUserName_d"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@UserName", userName)
            request.AddParameter("@RoleName", roleName)
            request.Transactional = False
            If _Helper.ExecuteNonQuery(request) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Permissions are fetched by role name. The fallback is an empty Result table.
    ''' </summary>
    Public Function Role_GetRolePermissions(ByVal roleName As String) As DataTable
        Dim dt As New DataTable("Result")
        Dim dr As DataRequest = New DataRequest
        dr.Command = "ixnotro_RoleXRolePermission_ByRoleName_s"
        dr.CommandType = CommandType.StoredProcedure
        dr.AddParameter("@RoleName", roleName)
        dr.Transactional = False
        Dim ds As DataSet = _Helper.ExecuteDataSet(dr)
        If (ds IsNot Nothing) AndAlso (ds.Tables.Count > 0) Then
            dt = ds.Tables(0)
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Pairs a role name string with an integer permission id. Only an affected count of exactly 1
    ''' returns True.
    ''' </summary>
    Public Function Role_AddPermissionToRole(ByVal roleName As String, ByVal permissionID As Integer) As Boolean
        Dim dr As New DataRequest
        dr.Command = "ixnotro_RoleXRolePermission_i"
        dr.CommandType = CommandType.StoredProcedure
        dr.Transactional = False
        dr.AddParameter("@RoleName", roleName)
        dr.AddParameter("@permissionID", permissionID)
        Dim RetVal As Integer = _Helper.ExecuteNonQuery(dr)
        If RetVal = 0 Then Return False
        If RetVal = 1 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Any positive affected count returns True.
    ''' </summary>
    Public Function Role_RemovePermissionFromRole(ByVal roleName As String, ByVal permissionID As Integer) As Boolean
        Try
            Dim request As New DataRequest

            request.Command = "ixnotro_RoleXRolePermission_d"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@RoleName", roleName)
            request.AddParameter("@PermissionID", permissionID)
            request.Transactional = False
            If _Helper.ExecuteNonQuery(request) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Lists users by role name, with an empty Result table as the fallback.
    ''' </summary>
    Public Function Role_GetUsersInRole(ByVal roleName As String) As DataTable
        Dim dt As New DataTable("Result")
        Dim dr As DataRequest = New DataRequest
        dr.Command = "ixnotro_UserXRole_GetUsers_ByRoleName_s"
        dr.CommandType = CommandType.StoredProcedure
        dr.AddParameter("@RoleName", roleName)
        dr.Transactional = False
        Dim ds As DataSet = _Helper.ExecuteDataSet(dr)
        If (ds IsNot Nothing) AndAlso (ds.Tables.Count > 0) Then
            dt = ds.Tables(0)
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Counterpart of Role_GetUsersInRole, running the procedure for users outside the role.
    ''' </summary>
    Public Function Role_GetUsersNotInRole(ByVal roleName As String) As DataTable
        Dim dt As New DataTable("Result")
        Dim dr As DataRequest = New DataRequest
        dr.Command = "ixnotro_UserXRole_GetNonUsers_ByRoleName_s"
        dr.CommandType = CommandType.StoredProcedure
        dr.AddParameter("@RoleName", roleName)
        dr.Transactional = False
        Dim ds As DataSet = _Helper.ExecuteDataSet(dr)
        If (ds IsNot Nothing) AndAlso (ds.Tables.Count > 0) Then
            dt = ds.Tables(0)
        End If
        Return dt
    End Function

#End Region

#Region " Sales "
    ''' <summary>
    ''' Unlike the table-returning loads, this returns a whole DataSet from SelectDataSetByID, so
    ''' the sale procedure's result can hold more than one table.
    ''' </summary>
    Public Function Sale_Load(ByVal id As Integer) As DataSet
        Return SelectDataSetByID(id, "ixnotro_Sale_s")
    End Function
    ''' <summary>
    ''' saleType, discountType and allowSaleBelowCost are passed as plain integers with no range
    ''' checks. Start and end dates go out without the UTC conversion the reports apply, and endDate
    ''' is not extended to the end of its day.
    ''' </summary>
    Public Function Sale_Update(ByVal id As Integer, ByVal saleType As Integer, ByVal discountType As Integer, ByVal allowSaleBelowCost As Integer, ByVal amount As Decimal, ByVal startDate As Date, ByVal endDate As Date) As Boolean
        Try
            Dim request As New DataRequest

            request.Command = "ixnotro_Sale_u"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@SaleType", saleType)
            request.AddParameter("@DiscountType", discountType)
            request.AddParameter("@AllowSaleBelowCost", allowSaleBelowCost)
            ' amount is formatted with "F" and _Culture, as prices are, so it is rounded to the
            ' format's decimal digits.
            request.AddParameter("@Amount", amount.ToString("F", _Culture.NumberFormat))
            request.AddParameter("@StartDate", startDate.ToString("s", _Culture.DateTimeFormat))
            request.AddParameter("@EndDate", endDate.ToString("s", _Culture.DateTimeFormat))
            request.AddParameter("@ID", id)
            request.Transactional = False
            If _Helper.ExecuteNonQuery(request) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' Takes the same values as Sale_Update minus the id and returns the NewID integer read by
    ''' ExecuteAndReadInteger.
    ''' </summary>
    Public Function Sale_Save(ByVal saleType As Integer, ByVal discountType As Integer, ByVal allowSaleBelowCost As Integer, ByVal amount As Decimal, ByVal startDate As Date, ByVal endDate As Date) As Integer
        Dim returnValue As Integer = 0
        Dim dr As New DataRequest

        dr.Command = "ixnotro_Sale_i"
        dr.CommandType = CommandType.StoredProcedure
        dr.AddParameter("@SaleType", saleType)
        dr.AddParameter("@DiscountType", discountType)
        dr.AddParameter("@AllowSaleBelowCost", allowSaleBelowCost)
        dr.AddParameter("@Amount", amount.ToString("F", _Culture.NumberFormat))
        dr.AddParameter("@StartDate", startDate.ToString("s", _Culture.DateTimeFormat))
        dr.AddParameter("@EndDate", endDate.ToString("s", _Culture.DateTimeFormat))
        dr.Transactional = False
        returnValue = _Helper.ExecuteAndReadInteger(dr, "NewID")
        Return returnValue
    End Function

    ''' <summary>
    ''' Sends only the id to DeleteByID; any links to categories and products are left to the
    ''' procedure.
    ''' </summary>
    Public Function Sale_Delete(ByVal id As Integer) As Boolean
        Return DeleteByID(id, "ixnotro_Sale_d")
    End Function

    ''' <summary>
    ''' Runs the procedure with no parameters.
    ''' </summary>
    Public Function Sale_GetAll() As DataTable
        Return RunSelectProcedure("ixnotro_Sales_s")
    End Function

    ''' <summary>
    ''' Links a category to a sale and returns True when at least one row is written.
    ''' </summary>
    Public Function SaleXCategory_Add(ByVal categoryID As Integer, ByVal saleID As Integer) As Boolean
        Try
            Dim request As New DataRequest

            request.Command = "ixnotro_SaleXCategory_i"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@SaleID", saleID)
            request.AddParameter("@CategoryID", categoryID)
            request.Transactional = False
            If _Helper.ExecuteNonQuery(request) > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Removes the category and sale link. The result is False when the pair was not linked.
    ''' </summary>
    Public Function SaleXCategory_Remove(ByVal categoryID As Integer, ByVal saleID As Integer) As Boolean
        Try
            Dim request As New DataRequest

            request.Command = "ixnotro_SaleXCategory_d"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@SaleID", saleID)
            request.AddParameter("@CategoryID", categoryID)
            request.Transactional = False
            If _Helper.ExecuteNonQuery(request) > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Product ids are strings here, while category and sale ids are integers.
    ''' </summary>
    Public Function SaleXProduct_Add(ByVal productID As String, ByVal saleID As Integer) As Boolean
        Try
            Dim request As New DataRequest

            request.Command = "ixnotro_SaleXProduct_i"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@SaleID", saleID)
            request.AddParameter("@ProductID", productID)
            request.Transactional = False
            If _Helper.ExecuteNonQuery(request) > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Removes the product and sale link. The result is False when nothing matched.
    ''' </summary>
    Public Function SaleXProduct_Remove(ByVal productID As String, ByVal saleID As Integer) As Boolean
        Try
            Dim request As New DataRequest

            request.Command = "ixnotro_SaleXProduct_d"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@SaleID", saleID)
            request.AddParameter("@ProductID", productID)
            request.Transactional = False
            If _Helper.ExecuteNonQuery(request) > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex

        End Try
    End Function


#End Region

#Region " Security Tokens "
    ''' <summary>
    ''' expirationDate is written in the "s" pattern with no time-zone conversion, so the stored
    ''' expiry keeps the caller's time basis.
    ''' </summary>
    Public Function SecurityToken_Create(ByVal token As String, ByVal expirationDate As DateTime, ByVal userID As Integer) As Boolean
        Try
            Dim request As New DataRequest

            request.Command = "ixnotro_Security_Tokens_i"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@Token", token)
            request.AddParameter("@Expires", expirationDate.ToString("s", _Culture.DateTimeFormat))
            request.AddParameter("@UserID", userID)
            request.Transactional = False
            If _Helper.ExecuteNonQuery(request) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The time used to judge validity is supplied by the caller and sent in the same text form as
    ''' the expiry from SecurityToken_Create. Both calls must use the same basis (both local or both
    ''' UTC) for the comparison to line up. An empty Result table is returned when no table comes
    ''' back.
    ''' </summary>
    Public Function SecurityToken_GetValidToken(ByVal token As String, ByVal currentTime As DateTime) As DataTable
        Dim dt As New DataTable("Result")
        Dim dr As DataRequest = New DataRequest
        dr.Command = "ixnotro_Security_Token_s"
        dr.CommandType = CommandType.StoredProcedure
        dr.AddParameter("@Token", token)
        dr.AddParameter("@CurrentTime", currentTime.ToString("s", _Culture.DateTimeFormat))
        dr.Transactional = False
        Dim ds As DataSet = _Helper.ExecuteDataSet(dr)
        If (ds IsNot Nothing) AndAlso (ds.Tables.Count > 0) Then
            dt = ds.Tables(0)
        End If
        Return dt
    End Function
#End Region

#Region " ShipMethods "
    ''' <summary>
    ''' Pairs with ShipMethod_GetNOTRegions. Both pass the ship method id to SelectByID and differ
    ''' only in the procedure they run.
    ''' </summary>
    Public Function ShipMethod_GetRegions(ByVal id As Integer) As DataTable
        Return SelectByID(id, "ixnotro_ShipMethod_Regions_s")
    End Function
    ''' <summary>
    ''' Counterpart of ShipMethod_GetRegions, running the NotRegions procedure with the same id.
    ''' </summary>
    Public Function ShipMethod_GetNOTRegions(ByVal id As Integer) As DataTable
        Return SelectByID(id, "ixnotro_ShipMethod_NotRegions_s")
    End Function
    ''' <summary>
    ''' Countries follow the same pattern as regions, using the countries procedure.
    ''' </summary>
    Public Function ShipMethod_GetCountries(ByVal id As Integer) As DataTable
        Return SelectByID(id, "ixnotro_ShipMethod_Countries_s")
    End Function
    ''' <summary>
    ''' Counterpart of ShipMethod_GetCountries, running the NotCountries procedure.
    ''' </summary>
    Public Function ShipMethod_GetNOTCountries(ByVal id As Integer) As DataTable
        Return SelectByID(id, "ixnotro_ShipMethod_NotCountries_s")
    End Function
    ''' <summary>
    ''' The parameterless overload runs a plain select. The other overloads narrow the list by
    ''' country, then by country and region.
    ''' </summary>
    Public Function ShipMethod_GetAll() As DataTable
        Return RunSelectProcedure("ixnotro_ShipMethod_All_s")
    End Function

    ''' <summary>
    ''' Filters by country code alone, with an empty Result table as the fallback.
    ''' </summary>
    Public Function ShipMethod_GetAll(ByVal countryCode As String) As DataTable
        Dim dt As New DataTable("Result")
        Dim dr As DataRequest = New DataRequest
        dr.Command = "ixnotro_ShipMethod_ByCountry_s"
        dr.CommandType = CommandType.StoredProcedure
        dr.AddParameter("@CountryCode", countryCode)
        dr.Transactional = False
        Dim ds As DataSet = _Helper.ExecuteDataSet(dr)
        If (ds IsNot Nothing) AndAlso (ds.Tables.Count > 0) Then
            dt = ds.Tables(0)
        End If
        Return dt
    End Function

    ''' <summary>
    ''' regionID is a String here even though Region_Load takes an Integer, and it is sent to the
    ''' procedure as given.
    ''' </summary>
    Public Function ShipMethod_GetAll(ByVal countryCode As String, ByVal regionID As String) As DataTable
        Dim dt As New DataTable("Result")
        Dim dr As DataRequest = New DataRequest
        dr.Command = "ixnotro_ShipMethod_ForRegionAndCountry_s"
        dr.CommandType = CommandType.StoredProcedure
        dr.AddParameter("@RegionID", regionID)
        dr.AddParameter("@CountryCode", countryCode)
        dr.Transactional = False
        Dim ds As DataSet = _Helper.ExecuteDataSet(dr)
        If (ds IsNot Nothing) AndAlso (ds.Tables.Count > 0) Then
            dt = ds.Tables(0)
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Runs the procedure with no parameters.
    ''' </summary>
    Public Function ShipMethod_GetTypes() As DataTable
        Return RunSelectProcedure("ixnotro_ShipMethod_Types_s")
    End Function
    ''' <summary>
    ''' Ship method and region ids arrive as strings and are passed through unconverted. Returns
    ''' True when at least one row is written.
    ''' </summary>
    Public Function ShipMethod_AddRegionRestriction(ByVal ShipMethodID As String, ByVal regionID As String) As Boolean
        Try
            Dim request As New DataRequest

            request.Command = "ixnotro_ShipMethod_RegionRestriction_i"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@ShipMethodID", ShipMethodID)
            request.AddParameter("@RegionID", regionID)
            request.Transactional = False
            If _Helper.ExecuteNonQuery(request) > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Removes the restriction identified by the ship method and region pair; the result is False
    ''' when none matched.
    ''' </summary>
    Public Function ShipMethod_DeleteRegionRestriction(ByVal ShipMethodID As String, ByVal regionID As String) As Boolean
        Try
            Dim request As New DataRequest
            request.Command = "ixnotro_ShipMethod_RegionRestriction_d"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@ShipMethodID", ShipMethodID)
            request.AddParameter("@RegionID", regionID)
            request.Transactional = False
            If _Helper.ExecuteNonQuery(request) > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Country restrictions use the country code string rather than a numeric id.
    ''' </summary>
    Public Function ShipMethod_AddCountryRestriction(ByVal ShipMethodID As String, ByVal countryCode As String) As Boolean
        Try
            Dim request As New DataRequest

            request.Command = "ixnotro_ShipMethod_CountryRestriction_i"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@ShipMethodID", ShipMethodID)
            request.AddParameter("@CountryCode", countryCode)
            request.Transactional = False
            If _Helper.ExecuteNonQuery(request) > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Removes the restriction identified by the ship method and country pair; the result is False
    ''' when none matched.
    ''' </summary>
    Public Function ShipMethod_DeleteCountryRestriction(ByVal ShipMethodID As String, ByVal countryCode As String) As Boolean
        Try
            Dim request As New DataRequest
            request.Command = "ixnotro_ShipMethod_CountryRestriction_d"
            request.CommandType = CommandType.StoredProcedure
            request.AddParameter("@ShipMethodID", ShipMethodID)
            request.AddParameter("@CountryCode", countryCode)
            request.Transactional = False
            If _Helper.ExecuteNonQuery(request) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Takes the id as a String and builds its own request instead of using the integer-keyed
    ''' SelectByID. When nothing comes back it returns an empty table named Results, not Result.
    ''' </summary>
    Public Function ShipMethod_Load(ByVal id As String) As DataTable
        Dim dt As New DataTable("Results")
        Dim dr As DataRequest = New DataRequest
        dr.Command = "ixnotro_ShipMethod_s"
        dr.CommandType = CommandType.StoredProcedure
        dr.AddParameter("@ID", id)
        dr.Transactional = False
        Dim ds As DataSet = _Helper.ExecuteDataSet(dr)
        If Not (ds Is Nothing) Then
            If ds.Tables.Count > 0 Then dt = ds.Tables(0)
        End If
        ' Dropping the DataSet reference leaves dt still usable, because dt references the table
        ' itself rather than the DataSet variable.
        ds = Nothing
        Return dt

    End Function

#End Region

End Class
