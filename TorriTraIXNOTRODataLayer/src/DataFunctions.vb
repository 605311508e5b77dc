' Wraps a set of stored procedures for affiliates, categories, component settings, countries and
' regions, custom pages and discounts behind typed methods that return DataTables, DataSets,
' Booleans or new IDs. Each call ends in a DataRequest that names one stored procedure, adds named
' parameters and is marked non-transactional. That request goes to the single IDataHelper the
' constructor creates from a connection string. Decimal and date arguments are first turned into
' strings through the culture held in _Culture. Errors the helper collects are drained to LogEvent
' by PopErrors, and every data call must happen before Dispose clears the helper.
Imports TorriTra.Encryption
Imports System.Globalization


<Serializable()> _
Partial Public Class DataFunctions : Implements IDisposable

#Region " OBJECT INTERFACE "
    ''' <summary>
    ''' Runs every request in the class. The constructor sets it and Dispose sets it to Nothing, so
    ''' any data method called after Dispose dereferences Nothing and throws a
    ''' NullReferenceException.
    ''' </summary>
    Private _Helper As IDataHelper
    ''' <summary>
    ''' Lets derived classes read or swap the executor. A replacement affects every later call,
    ''' because all query and update methods go through _Helper directly.
    ''' </summary>
    Protected Property Helper() As IDataHelper
        Get
            Return _Helper
        End Get
        Set(ByVal Value As IDataHelper)
            _Helper = Value
        End Set
    End Property

    ''' <summary>
    ''' Supplies the number and date formats used when decimal and DateTime arguments are turned
    ''' into parameter strings.
    ''' </summary>
    Private _Culture As System.Globalization.CultureInfo
    ''' <summary>
    ''' Replacing the culture changes the text sent for every decimal parameter. For example, a
    ''' culture with a comma separator would turn 12.5 into "12,50" instead of "12.50".
    ''' </summary>
    Protected Property Culture() As System.Globalization.CultureInfo
        Get
            Return _Culture
        End Get
        Set(ByVal Value As System.Globalization.CultureInfo)
            _Culture = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Needs only a connection string. No connection is opened here, and the string is stored on
    ''' the helper without being checked.
    ''' </summary>
    Public Sub New(ByVal connectionString As String)

        ' SQLDataHelper is the only executor this class creates itself. Derived classes can
        ' replace it afterwards through the Helper property.
        _Helper = New SQLDataHelper()
        _Helper.ConnectionString = connectionString
        ' Passing False for useUserOverride ignores any customised regional settings on the
        ' machine, so "F" gives a period separator and two decimals. For example, 1234.567 becomes
        ' "1234.57" with no group separators.
        _Culture = New System.Globalization.CultureInfo("en-US", False)

    End Sub

    ' Dispose - destroys instance
    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Only the reference is dropped. Calling Dispose a second time is harmless, but any data
        ' call afterwards fails.
        _Helper = Nothing
        ' Tells the garbage collector that no finalizer needs to run for this instance.
        GC.SuppressFinalize(Me)
    End Sub

#Region " SHARED HELPER METHODS "

    Protected Function SelectByID(ByVal id As Integer, ByVal storedProcName As String) As DataTable
        Dim table As New DataTable("Results")
        Dim set1 As DataSet = Me.SelectDataSetByID(id, storedProcName)
        If Not (set1 Is Nothing) Then
            If set1.Tables.Count > 0 Then
                ' Any further result tables from the procedure are discarded; use
                ' SelectDataSetByID to keep them.
                table = set1.Tables(0)
            End If
        End If
        set1 = Nothing
        Return table
    End Function

    Protected Function SelectByStringID(ByVal id As String, ByVal storedProcName As String) As DataTable
        Dim table As New DataTable("Results")
        Dim set1 As DataSet = Me.SelectDataSetByStringID(id, storedProcName)
        If Not (set1 Is Nothing) Then
            If set1.Tables.Count > 0 Then
                table = set1.Tables(0)
            End If
        End If
        set1 = Nothing
        Return table
    End Function

    ''' <summary>
    ''' Returns the helper's DataSet unchanged, which may be Nothing. The empty-table fallback only
    ''' happens in the SelectBy wrappers.
    ''' </summary>
    Protected Function SelectDataSetByID(ByVal id As Integer, ByVal storedProcName As String) As DataSet
        Dim req1 As New DataRequest
        req1.Command = storedProcName
        req1.CommandType = CommandType.StoredProcedure
        ' Every procedure reached through these shared helpers must accept a parameter named @ID.
        req1.AddParameter("@ID", id)
        ' Every request in this class is sent with Transactional set to False; nothing here ever
        ' sets it to True.
        req1.Transactional = False
        Dim set1 As DataSet = _Helper.ExecuteDataSet(req1)
        Return set1
    End Function

    Protected Function SelectDataSetByStringID(ByVal id As String, ByVal storedProcName As String) As DataSet
        Dim req1 As New DataRequest
        req1.Command = storedProcName
        req1.CommandType = CommandType.StoredProcedure
        req1.AddParameter("@ID", id)
        req1.Transactional = False
        Dim set1 As DataSet = _Helper.ExecuteDataSet(req1)
        Return set1
    End Function

    ''' <summary>
    ''' Returns True only when the helper reports at least one affected row. A count of 0, for
    ''' example for an ID that no longer exists, or a negative count gives False.
    ''' </summary>
    Protected Function DeleteByID(ByVal id As Integer, ByVal storedProcName As String) As Boolean
        Dim req1 As New DataRequest
        req1.Command = storedProcName
        req1.CommandType = CommandType.StoredProcedure
        req1.AddParameter("@ID", id)
        req1.Transactional = False
        If _Helper.ExecuteNonQuery(req1) > 0 Then
            req1 = Nothing
            Return True
        End If
        req1 = Nothing
        Return False
    End Function

    ''' <summary>
    ''' String-key version of DeleteByID, with the same rule that a count above zero means success.
    ''' </summary>
    Protected Function DeleteByStringID(ByVal id As String, ByVal storedProcName As String) As Boolean
        Dim req1 As New DataRequest
        req1.Command = storedProcName
        req1.CommandType = CommandType.StoredProcedure
        req1.AddParameter("@ID", id)
        req1.Transactional = False
        If _Helper.ExecuteNonQuery(req1) > 0 Then
            req1 = Nothing
            Return True
        End If
        req1 = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Runs a procedure with no parameters and returns its first table. When nothing comes back it
    ''' returns an empty table named "Result", not "Results" as in SelectByID, so code that checks
    ''' TableName must allow for both.
    ''' </summary>
    Protected Function RunSelectProcedure(ByVal storedProcName As String) As DataTable
        Dim t As New DataTable("Result")
        Dim req As New DataRequest
        req.Command = storedProcName
        req.CommandType = CommandType.StoredProcedure
        req.Transactional = False

        Dim ds As DataSet = _Helper.ExecuteDataSet(req)
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                t = ds.Tables(0)
            End If
        End If
        Return t
    End Function

    ''' <summary>
    ''' Keeps every result table the procedure returns, and passes on Nothing if the helper returns
    ''' Nothing.
    ''' </summary>
    Protected Function RunSelectProcedureAsDataSet(ByVal storedProcName As String) As DataSet
        Dim req As New DataRequest
        req.Command = storedProcName
        req.CommandType = CommandType.StoredProcedure
        req.Transactional = False

        Dim ds As DataSet = _Helper.ExecuteDataSet(req)
        Return ds
    End Function

#End Region

    ''' <summary>
    ''' Drains the helper's ErrorList into LogEvent, tagging each entry with the source string from
    ''' the caller and the local time from Now. If the list is empty, nothing is logged and nothing
    ''' is cleared.
    ''' </summary>
    Protected Sub PopErrors(ByVal source As String)

        If _Helper.ErrorList.Count > 0 Then
            Dim x As Integer
            For x = 0 To _Helper.ErrorList.Count - 1
                ' A SqlException is logged in more detail: its message, the line number and
                ' procedure name it carries, and its stack trace, joined with " - ".
                If TypeOf _Helper.ErrorList.Item(x) Is System.Data.SqlClient.SqlException Then
                    Dim err As System.Data.SqlClient.SqlException
                    err = _Helper.ErrorList.Item(x)
                    If Not err Is Nothing Then
                        LogEvent(Now, source, err.Message & " - " & err.LineNumber & " - " & err.Procedure & " - " & err.StackTrace)
                    End If
                Else
                    ' Any error that is not a SqlException is logged with only its message and
                    ' stack trace.
                    Dim gerr As Exception
                    gerr = _Helper.ErrorList.Item(x)
                    If Not gerr Is Nothing Then
                        ' For example, an exception with message "Timeout" is logged as "Timeout -
                        ' " followed by its stack trace.
                        LogEvent(Now, source, gerr.Message & " - " & gerr.StackTrace)
                    End If
                End If
            Next
            ' The list is cleared only after the loop, so an exception thrown by LogEvent leaves
            ' every entry in the list, including those already logged. A later PopErrors would
            ' then log them again.
            _Helper.ErrorList.Clear()
        End If

    End Sub

#Region " Affiliate Functions "

    ''' <summary>
    ''' Returns the affiliate rows for the ID, or an empty "Results" table when the procedure
    ''' returns no tables.
    ''' </summary>
    Public Function Affiliate_Load(ByVal id As Integer) As DataTable

        Return SelectByID(id, "ixnotro_Affiliate_s")

    End Function

    ''' <summary>
    ''' Sends every editable affiliate field together with the ID. Returns True when at least one
    ''' row was affected, so an ID that matches no row gives False.
    ''' </summary>
    Public Function Affiliate_Update( _
                    ByVal id As Integer, _
                    ByVal displayName As String, _
                    ByVal addressXml As String, _
                    ByVal commissionAmount As Decimal, _
                    ByVal commissionType As Integer, _
                    ByVal referralDays As Integer, _
                    ByVal taxID As String, _
                    ByVal driversLicenseNumber As String, _
                    ByVal webSiteURL As String, _
                    ByVal styleSheet As String) As Boolean

        Try
            Dim req As New DataRequest
            req.Command = "ixnotro_Affiliate_u"
            req.CommandType = CommandType.StoredProcedure
            req.AddParameter("@DisplayName", displayName)
            ' The address is passed on as the XML text the caller supplies; this method does not
            ' parse or check it.
            req.AddParameter("@Address", addressXml)
            ' The commission is sent as a fixed-point string from _Culture. For example, 7.5
            ' becomes "7.50" and 7.456 is rounded to "7.46", so precision beyond two places is
            ' lost before the procedure sees it.
            req.AddParameter("@CommissionAmount", commissionAmount.ToString("F", _Culture.NumberFormat))
            req.AddParameter("@CommissionType", commissionType)
            req.AddParameter("@ReferralDays", referralDays)
            req.AddParameter("@TaxID", taxID)
            req.AddParameter("@DriversLicenseNumber", driversLicenseNumber)
            req.AddParameter("@WebSiteURL", webSiteURL)
            req.AddParameter("@ID", id)
            req.AddParameter("@StyleSheet", styleSheet)
            req.Transactional = False

            If _Helper.ExecuteNonQuery(req) > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' The catch block only rethrows, so a failure reaches the caller as an exception,
            ' while an unmatched ID comes back as False.
            Throw ex

        End Try

    End Function

    ''' <summary>
    ''' Inserts an affiliate with the same fields and conversions as Affiliate_Update, minus the ID.
    ''' Returns the integer the helper reads for NewID.
    ''' </summary>
    Public Function Affiliate_Save( _
                    ByVal displayName As String, _
                    ByVal addressXml As String, _
                    ByVal commissionAmount As Decimal, _
                    ByVal commissionType As Integer, _
                    ByVal referralDays As Integer, _
                    ByVal taxID As String, _
                    ByVal driversLicenseNumber As String, _
                    ByVal webSiteURL As String, _
                    ByVal styleSheet As String) As Integer

        ' The initial 0 is always replaced by the value ExecuteAndReadInteger returns.
        Dim intReturn As Integer = 0

        Dim req As New DataRequest
        req.Command = "ixnotro_Affiliate_i"
        req.CommandType = CommandType.StoredProcedure
        req.AddParameter("@DisplayName", displayName)
        req.AddParameter("@Address", addressXml)
        req.AddParameter("@CommissionAmount", commissionAmount.ToString("F", _Culture.NumberFormat))
        req.AddParameter("@CommissionType", commissionType)
        req.AddParameter("@ReferralDays", referralDays)
        req.AddParameter("@TaxID", taxID)
        req.AddParameter("@DriversLicenseNumber", driversLicenseNumber)
        req.AddParameter("@WebSiteURL", webSiteURL)
        req.AddParameter("@StyleSheet", styleSheet)

        req.Transactional = False

        ' NewID must match the name of the value the insert procedure returns. The result when no
        ' such value is read depends on ExecuteAndReadInteger.
        intReturn = _Helper.ExecuteAndReadInteger(req, "NewID")
        Return intReturn

    End Function

    ''' <summary>
    ''' Delegates to DeleteByID, so it returns True only when at least one row was removed.
    ''' </summary>
    Public Function Affiliate_Delete(ByVal id As Integer) As Boolean

        Return DeleteByID(id, "ixnotro_Affiliate_d")

    End Function

    Public Function Affiliate_GetAll() As DataTable

        ' Returns the first table, or an empty "Result" table when nothing comes back.
        Return RunSelectProcedure("ixnotro_Affiliate_All_s")

    End Function

    ''' <summary>
    ''' Returns the referral rows for one affiliate in a date range, or an empty "Result" table when
    ''' the helper returns no tables.
    ''' </summary>
    Public Function Affiliate_GetReferrals(ByVal affiliateID As Integer, ByVal startDate As Date, ByVal endDate As Date) As DataTable

        Dim t As New DataTable("Result")
        Dim req As New DataRequest
        req.Command = "ixnotro_Referrals_s"
        req.AddParameter("@AffID", affiliateID)
        ' Both dates are sent in the sortable "s" pattern yyyy-MM-ddTHH:mm:ss. This drops
        ' fractions of a second and any time-zone kind but keeps the time of day, so the caller
        ' decides whether the range is inclusive of the end date.
        req.AddParameter("@StartDate", startDate.ToString("s", _Culture.DateTimeFormat))
        req.AddParameter("@EndDate", endDate.ToString("s", _Culture.DateTimeFormat))
        req.CommandType = CommandType.StoredProcedure
        req.Transactional = False

        Dim ds As DataSet = _Helper.ExecuteDataSet(req)
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                t = ds.Tables(0)
            End If
        End If
        Return t

    End Function

    ''' <summary>
    ''' Records one referral for an affiliate together with the referring URL.
    ''' </summary>
    Public Function Affiliate_LogReferral(ByVal affiliateID As Integer, ByVal referrerURL As String) As Boolean

        Dim req As New DataRequest
        req.Command = "ixnotro_Referral_i"
        req.CommandType = CommandType.StoredProcedure
        req.Transactional = False
        req.AddParameter("@AffID", affiliateID)
        req.AddParameter("@ReferrerURL", referrerURL)

        Dim cnt As Integer = _Helper.ExecuteNonQuery(req)
        ' Only an affected-row count of exactly 1 counts as success. A count of 0, a negative
        ' count or a count of 2 all return False, even though rows may have been written in the
        ' last case.
        If cnt = 0 Then
            Return False
        ElseIf cnt = 1 Then
            Return True
        Else
            Return False
        End If

    End Function

#End Region

#Region " Category Functions "

    ''' <summary>
    ''' Returns the category rows for the ID through SelectByID, with the empty "Results" fallback.
    ''' </summary>
    Public Function Category_Load(ByVal id As Integer) As DataTable

        Return SelectByID(id, "ixnotro_Category_s")

    End Function

    ''' <summary>
    ''' Writes every category field for an existing ID. Returns True when at least one row was
    ''' affected and rethrows any exception from building or running the request.
    ''' </summary>
    Public Function Category_Update( _
                    ByVal id As Integer, _
                    ByVal name As String, _
                    ByVal description As String, _
                    ByVal parentID As String, _
                    ByVal sortOrder As Integer, _
                    ByVal GridColumns As Integer, _
                    ByVal GridRows As Integer, _
                    ByVal metaKeywords As String, _
                    ByVal metaDescription As String, _
                    ByVal imageURL As String, _
                    ByVal displayType As Integer, _
                    ByVal sourceType As Integer, _
                    ByVal displaySortOrder As Integer, _
                    ByVal listSize As Integer, _
                    ByVal detailListSize As Integer, _
                    ByVal metaTitle As String, _
                    ByVal priceRangeLow As Decimal, _
                    ByVal priceRangeHigh As Decimal, _
                    ByVal manufacturerID As Integer, _
                    ByVal vendorID As Integer, _
                    ByVal typeID As Integer, _
                     ByVal showTitle As Boolean, _
                     ByVal showDescription As Boolean, _
                     ByVal bannerImageURL As String, _
                     ByVal latestProductCount As Integer, _
                     ByVal customPageOn As Boolean, _
                     ByVal customPageURL As String, _
                     ByVal customPageNewWindow As Boolean, _
                     ByVal menuOffImageURL As String, _
                     ByVal menuOnImageURL As String, _
                     ByVal FeaturedProductID As String, _
                     ByVal showInTopMenu As Boolean, _
                     ByVal hidden As Boolean) As Boolean

        'parentid gridcolumn gridrows 
        Try

            Dim req As New DataRequest
            req.Command = "ixnotro_Category_u"
            req.CommandType = CommandType.StoredProcedure
            req.AddParameter("@Name", name)
            req.AddParameter("@Description", description)
            ' parentID is taken and sent as a String here, unlike the Integer parent IDs used by
            ' Category_UpdateParentID.
            req.AddParameter("@ParentID", parentID)
            req.AddParameter("@ID", id)
            req.AddParameter("@SortOrder", sortOrder)
            req.AddParameter("@GridColumns", GridColumns)
            req.AddParameter("@GridRows", GridRows)
            req.AddParameter("@MetaKeywords", metaKeywords)
            req.AddParameter("@MetaDescription", metaDescription)
            req.AddParameter("@ImageURL", imageURL)
            req.AddParameter("@DisplayType", displayType)
            req.AddParameter("@SourceType", sourceType)
            req.AddParameter("@DisplaySortOrder", displaySortOrder)
            req.AddParameter("@ListSize", listSize)
            req.AddParameter("@DetailListSize", detailListSize)
            req.AddParameter("@MetaTitle", metaTitle)
            ' Price bounds are formatted like other decimals, so 19.999 becomes "20.00" and 5
            ' becomes "5.00".
            req.AddParameter("@PriceRangeLow", priceRangeLow.ToString("F", _Culture.NumberFormat))
            req.AddParameter("@PriceRangeHigh", priceRangeHigh.ToString("F", _Culture.NumberFormat))
            req.AddParameter("@ManufacturerID", manufacturerID)
            req.AddParameter("@VendorID", vendorID)
            req.AddParameter("@TypeID", typeID)
            ' Boolean flags are sent as the integers 1 and 0, whereas the Country methods send the
            ' strings "1" and "0".
            If showDescription = True Then
                req.AddParameter("@ShowDescription", 1)
            Else
                req.AddParameter("@ShowDescription", 0)
            End If
            If showTitle = True Then
                req.AddParameter("@ShowTitle", 1)
            Else
                req.AddParameter("@ShowTitle", 0)
            End If
            req.AddParameter("@LatestProductCount", latestProductCount)
            req.AddParameter("@BannerImageURL", bannerImageURL)
            If customPageOn = True Then
                req.AddParameter("@CustomPageOn", 1)
            Else
                req.AddParameter("@CustomPageOn", 0)
            End If
            req.AddParameter("@CustomPageURL", customPageURL)
            If customPageNewWindow = True Then
                req.AddParameter("@CustomPageNewWindow", 1)
            Else
                req.AddParameter("@CustomPageNewWindow", 0)
            End If
            req.AddParameter("@MenuOffImageURL", menuOffImageURL)
            req.AddParameter("@MenuOnImageURL", menuOnImageURL)
            ' The featured product ID is passed on unchanged as a string; this method does not
            ' check that the product exists.
            req.AddParameter("@FeaturedProductID", FeaturedProductID)
            If showInTopMenu = True Then
                req.AddParameter("@ShowInTopMenu", 1)
            Else
                req.AddParameter("@ShowInTopMenu", 0)
            End If
            If hidden = True Then
                req.AddParameter("@Hidden", 1)
            Else
                req.AddParameter("@Hidden", 0)
            End If

            req.Transactional = False

            If _Helper.ExecuteNonQuery(req) > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex 'Rethrow the exception so the calling code will know there was a problem.
        End Try

    End Function

    ''' <summary>
    ''' Passes the old parent, the new parent and a starting ID to one procedure, which decides
    ''' which rows are moved. Returns True when any row changed.
    ''' </summary>
    Public Function Category_UpdateParentID(ByVal oldParentID As Integer, ByVal newParentID As Integer, ByVal startingID As Integer) As Boolean

        Try
            Dim req As New DataRequest
            req.Command = "ixnotro_Category_ParentID_u"
            req.CommandType = CommandType.StoredProcedure
            req.AddParameter("@OldParentID", oldParentID)
            req.AddParameter("@NewParentID", newParentID)
            req.AddParameter("@StartingID", startingID)
            req.Transactional = False

            If _Helper.ExecuteNonQuery(req) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Inserts a category with the same parameter list and Boolean and decimal conversions as
    ''' Category_Update, without the ID. Returns the NewID integer the helper reads.
    ''' </summary>
    Public Function Category_Save( _
                    ByVal name As String, _
                    ByVal description As String, _
                    ByVal parentID As String, _
                    ByVal sortOrder As Integer, _
                    ByVal GridColumns As Integer, _
                    ByVal GridRows As Integer, _
                    ByVal metaKeywords As String, _
                    ByVal metaDescription As String, _
                    ByVal imageURL As String, _
                    ByVal displayType As Integer, _
                    ByVal sourceType As Integer, _
                    ByVal displaySortOrder As Integer, _
                    ByVal listSize As Integer, _
                    ByVal detailListSize As Integer, _
                    ByVal metaTitle As String, _
                    ByVal priceRangeLow As Decimal, _
                    ByVal priceRangeHigh As Decimal, _
                    ByVal manufacturerID As Integer, _
                    ByVal vendorID As Integer, _
                    ByVal typeID As Integer, _
                     ByVal showTitle As Boolean, _
                     ByVal showDescription As Boolean, _
                     ByVal bannerImageURL As String, _
                     ByVal latestProductCount As Integer, _
                     ByVal customPageOn As Boolean, _
                     ByVal customPageURL As String, _
                     ByVal customPageNewWindow As Boolean, _
                     ByVal menuOffImageURL As String, _
                     ByVal menuOnImageURL As String, _
                     ByVal FeaturedProductID As String, _
                     ByVal showInTopMenu As Boolean, _
                     ByVal hidden As Boolean) As Integer

        Dim intReturn As Integer = 0

        Dim req As New DataRequest
        req.Command = "ixnotro_Category_i"
        req.CommandType = CommandType.StoredProcedure
        req.AddParameter("@Name", name)
        req.AddParameter("@Description", description)
        req.AddParameter("@ParentID", parentID)
        req.AddParameter("@SortOrder", sortOrder)
        req.AddParameter("@GridColumns", GridColumns)
        req.AddParameter("@GridRows", GridRows)
        req.AddParameter("@MetaKeywords", metaKeywords)
        req.AddParameter("@MetaDescription", metaDescription)
        req.AddParameter("@ImageURL", imageURL)
        req.AddParameter("@DisplayType", displayType)
        req.AddParameter("@SourceType", sourceType)
        req.AddParameter("@DisplaySortOrder", displaySortOrder)
        req.AddParameter("@ListSize", listSize)
        req.AddParameter("@DetailListSize", detailListSize)
        req.AddParameter("@MetaTitle", metaTitle)
        req.AddParameter("@PriceRangeLow", priceRangeLow.ToString("F", _Culture.NumberFormat))
        req.AddParameter("@PriceRangeHigh", priceRangeHigh.ToString("F", _Culture.NumberFormat))
        req.AddParameter("@ManufacturerID", manufacturerID)
        req.AddParameter("@VendorID", vendorID)
        req.AddParameter("@TypeID", typeID)
        If showDescription = True Then
            req.AddParameter("@ShowDescription", 1)
        Else
            req.AddParameter("@ShowDescription", 0)
        End If
        If showTitle = True Then
            req.AddParameter("@ShowTitle", 1)
        Else
            req.AddParameter("@ShowTitle", 0)
        End If
        req.AddParameter("@LatestProductCount", latestProductCount)
        req.AddParameter("@BannerImageURL", bannerImageURL)
        If customPageOn = True Then
            req.AddParameter("@CustomPageOn", 1)
        Else
            req.AddParameter("@CustomPageOn", 0)
        End If
        req.AddParameter("@CustomPageURL", customPageURL)
        If customPageNewWindow = True Then
            req.AddParameter("@CustomPageNewWindow", 1)
        Else
            req.AddParameter("@CustomPageNewWindow", 0)
        End If
        req.AddParameter("@MenuOffImageURL", menuOffImageURL)
        req.AddParameter("@MenuOnImageURL", menuOnImageURL)
        req.AddParameter("@FeaturedProductID", FeaturedProductID)
        If showInTopMenu = True Then
            req.AddParameter("@ShowInTopMenu", 1)
        Else
            req.AddParameter("@ShowInTopMenu", 0)
        End If
        If hidden = True Then
            req.AddParameter("@Hidden", 1)
        Else
            req.AddParameter("@Hidden", 0)
        End If

        req.Transactional = False
        ' Any change to the parameters above must be mirrored in Category_Update, because both
        ' send the same set apart from @ID.
        intReturn = _Helper.ExecuteAndReadInteger(req, "NewID")
        Return intReturn

    End Function

    ''' <summary>
    ''' Delegates to DeleteByID, so True means at least one row was removed.
    ''' </summary>
    Public Function Category_Delete(ByVal id As Integer) As Boolean

        Return DeleteByID(id, "ixnotro_Category_d")

    End Function

    ''' <summary>
    ''' Ignores the affected-row count. It returns True whenever the call completes, even if nothing
    ''' was deleted, and otherwise rethrows the exception.
    ''' </summary>
    Public Function Category_DeleteAll() As Boolean

        Dim bRet As Boolean = True
        Try
            Dim req As New DataRequest
            req.Command = "ixnotro_Category_All_d"
            req.CommandType = CommandType.StoredProcedure
            req.Transactional = False
            _Helper.ExecuteNonQuery(req)
            req = Nothing
        Catch ex As Exception
            bRet = False
            Throw ex
        End Try
        Return bRet

    End Function

    Public Function Category_GetChildCategories(ByVal id As Integer) As DataTable

        Return SelectByID(id, "ixnotro_Category_All_s")

    End Function

    ''' <summary>
    ''' Returns the whole DataSet, which may be Nothing, so callers can read each result table the
    ''' procedure produces. Callers must check for Nothing themselves.
    ''' </summary>
    Public Function Category_GetNeighborCategories(ByVal id As Integer) As DataSet

        Dim req As New DataRequest
        req.Command = "ixnotro_Category_Neighbors_s"
        req.CommandType = CommandType.StoredProcedure
        req.AddParameter("@ID", id)
        req.Transactional = False
        Dim ds As DataSet = _Helper.ExecuteDataSet(req)
        Return ds

    End Function

    Public Function Category_GetProducts(ByVal id As Integer, ByVal sortType As Integer) As DataTable

        Dim req As New DataRequest
        Dim ds As DataSet
        req.Command = "ixnotro_Category_GetProducts_s"
        req.CommandType = CommandType.StoredProcedure
        req.AddParameter("@ID", id)
        req.AddParameter("@SortType", sortType)
        req.Transactional = False
        Dim resultTable As New DataTable
        ds = _Helper.ExecuteDataSet(req)
        If Not ds Is Nothing Then
            ' Only the first table is kept; any later result tables are dropped.
            If ds.Tables.Count > 0 Then resultTable = ds.Tables(0)
        End If
        Return resultTable

    End Function

    ''' <summary>
    ''' Same single-ID pattern as Category_Load, but calls the procedure whose name marks it as
    ''' ignoring inventory.
    ''' </summary>
    Public Function Category_GetProducts_IgnoreInventory(ByVal id As Integer) As DataTable

        Return SelectByID(id, "ixnotro_Category_GetProducts_IgnoreInventory_S")

    End Function

    ''' <summary>
    ''' Returns the first table from the procedure for the given category, or an empty "Results"
    ''' table.
    ''' </summary>
    Public Function Category_GetNOTProducts(ByVal id As Integer) As DataTable

        Return SelectByID(id, "ixnotro_Category_GetNotProducts_s")

    End Function

    ''' <summary>
    ''' Links a product to a category using their string IDs. Returns True only when the procedure
    ''' reports at least one affected row, so a call that inserts nothing gives False.
    ''' </summary>
    Public Function Category_AddProduct(ByVal categoryID As String, ByVal productID As String) As Boolean

        Try
            Dim req As New DataRequest
            req.Command = "ixnotro_Category_AddProduct_i"
            req.CommandType = CommandType.StoredProcedure
            req.AddParameter("@CategoryID", categoryID)
            req.AddParameter("@ProductID", productID)
            req.Transactional = False
            If _Helper.ExecuteNonQuery(req) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Removes a product from a category using string IDs. A count of 0, for example for a link
    ''' that does not exist, gives False.
    ''' </summary>
    Public Function Category_DelProduct(ByVal CategoryID As String, ByVal ProductID As String) As Boolean

        Try
            Dim req As New DataRequest
            req.Command = "ixnotro_Category_DeleteProduct_d"
            req.CommandType = CommandType.StoredProcedure
            req.AddParameter("@CategoryID", CategoryID)
            req.AddParameter("@ProductID", ProductID)
            req.Transactional = False
            If _Helper.ExecuteNonQuery(req) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Function

#End Region

#Region " Component Settings Functions "

    ''' <summary>
    ''' Returns every setting row for a component, or an empty "Result" table when the helper
    ''' returns no tables.
    ''' </summary>
    Public Function ComponentSettings_GetAllSettings(ByVal componentID As String) As DataTable

        Dim t As New DataTable("Result")
        Dim req As New DataRequest
        req.Command = "ixnotro_ComponentSettings_s"
        req.CommandType = CommandType.StoredProcedure
        req.AddParameter("@ComponentID", componentID)
        req.Transactional = False

        Dim ds As DataSet = _Helper.ExecuteDataSet(req)
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                t = ds.Tables(0)
            End If
        End If
        Return t

    End Function

    ''' <summary>
    ''' Returns the first column of the first row as a string, or "" when there is no DataSet, no
    ''' table or no row. Callers therefore cannot tell a missing setting from one stored as "".
    ''' </summary>
    Public Function ComponentSettings_GetSetting(ByVal componentID As String, ByVal settingName As String) As String

        Dim req As New DataRequest
        req.Command = "ixnotro_ComponentSetting_s"
        req.CommandType = CommandType.StoredProcedure
        req.AddParameter("@ComponentID", componentID)
        req.AddParameter("@SettingName", settingName)
        req.Transactional = False

        Dim resultSet As DataSet = _Helper.ExecuteDataSet(req)

        Dim strSettingValue As String = ""
        If Not resultSet Is Nothing Then
            If resultSet.Tables.Count > 0 AndAlso resultSet.Tables(0).Rows.Count > 0 Then
                ' CStr on a DBNull value raises InvalidCastException, so a setting stored as NULL
                ' surfaces as an exception rather than as "".
                strSettingValue = CStr(resultSet.Tables(0).Rows(0).Item(0))
            End If
        End If

        Return strSettingValue

    End Function

    ''' <summary>
    ''' Sends the component, name and value to the insert procedure. Returns True when at least one
    ''' row was affected; whether an existing setting is replaced is decided by the procedure.
    ''' </summary>
    Public Function ComponentSettings_SaveSetting(ByVal componentID As String, ByVal settingName As String, ByVal settingValue As String) As Boolean

        Try

            Dim req As New DataRequest
            req.Command = "ixnotro_ComponentSetting_i"
            req.CommandType = CommandType.StoredProcedure
            req.AddParameter("@ComponentID", componentID)
            req.AddParameter("@SettingName", settingName)
            req.AddParameter("@SettingValue", settingValue)

            req.Transactional = False

            If _Helper.ExecuteNonQuery(req) > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Function

#End Region

#Region " Country/StateProvince Functions "

    ''' <summary>
    ''' Looks up a country by its code and returns the first table, or an empty "Result" table when
    ''' nothing comes back.
    ''' </summary>
    Public Function Country_Load(ByVal Code As String) As DataTable
        Dim resultTable As New DataTable("Result")
        Dim req As New DataRequest
        req.Command = "ixnotro_Country_s"
        req.CommandType = CommandType.StoredProcedure
        req.AddParameter("@Code", Code)
        req.Transactional = False
        Dim ds As DataSet = _Helper.ExecuteDataSet(req)
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                resultTable = ds.Tables(0)
            End If
        End If
        ds = Nothing
        Return resultTable

    End Function

    ''' <summary>
    ''' Updates a country identified by its code. isSuccess reflects whether any row was affected,
    ''' and exceptions are rethrown instead of being turned into False.
    ''' </summary>
    Public Function Country_Update(ByVal code As String, ByVal displayName As String, ByVal active As Boolean, ByVal upsCode As String) As Boolean

        Dim isSuccess As Boolean = False
        Try
            Dim req As New DataRequest
            req.Command = "ixnotro_Country_u"
            req.CommandType = CommandType.StoredProcedure
            req.AddParameter("@Code", code)
            req.AddParameter("@DisplayName", displayName)
            req.AddParameter("@UPSCode", upsCode)
            ' The active flag is sent as the string "1" or "0", not as an integer as in the
            ' category and discount methods.
            If active Then req.AddParameter("@Active", "1") Else req.AddParameter("@Active", "0")

            req.Transactional = False

            If _Helper.ExecuteNonQuery(req) > 0 Then
                isSuccess = True
            Else
                isSuccess = False
            End If
            req = Nothing

        Catch ex As Exception
            Throw ex
        End Try

        Return isSuccess
    End Function

    ''' <summary>
    ''' Inserts a country keyed by the code the caller supplies. Unlike the other Save methods it
    ''' returns a Boolean from the affected-row count rather than a new ID, because the key is
    ''' already known.
    ''' </summary>
    Public Function Country_Save(ByVal code As String, ByVal displayName As String, ByVal active As Boolean, ByVal upsCode As String) As Boolean

        Dim isSuccess As Boolean = False
        Dim req As New DataRequest
        req.Command = "ixnotro_Country_i"
        req.CommandType = CommandType.StoredProcedure
        req.AddParameter("@Code", code)
        req.AddParameter("@DisplayName", displayName)
        req.AddParameter("@UPSCode", upsCode)
        If active Then req.AddParameter("@Active", "1") Else req.AddParameter("@Active", "0")

        req.Transactional = False
        If _Helper.ExecuteNonQuery(req) > 0 Then
            isSuccess = True
        Else
            isSuccess = False
        End If
        req = Nothing
        Return isSuccess
    End Function

    ''' <summary>
    ''' Deletes by country code and returns True when at least one row was removed. Exceptions
    ''' propagate to the caller.
    ''' </summary>
    Public Function Country_Delete(ByVal code As String) As Boolean

        Dim bRet As Boolean = False
        Try
            Dim req As New DataRequest
            req.Command = "ixnotro_Country_d"
            req.CommandType = CommandType.StoredProcedure
            req.AddParameter("@Code", code)
            req.Transactional = False
            If _Helper.ExecuteNonQuery(req) > 0 Then
                bRet = True
            Else
                bRet = False
            End If
            req = Nothing
        Catch ex As Exception
            Throw ex
        End Try
        Return bRet
    End Function

    Public Function Country_GetAll() As DataTable

        ' Returns the first table, or an empty "Result" table when nothing comes back.
        Return RunSelectProcedure("ixnotro_Country_All_s")

    End Function

    Public Function Country_GetActiveAndInactive() As DataTable

        ' Calls a separate procedure from Country_GetAll, with the same single-table result and
        ' the same empty "Result" fallback.
        Return RunSelectProcedure("ixnotro_Country_ActiveAndInactive_s")

    End Function


    ''' <summary>
    ''' Returns the region rows for a country code, or an empty "Result" table.
    ''' </summary>
    Public Function Country_GetRegions(ByVal CountryCode As String) As DataTable
        Dim resultTable As New DataTable("Result")
        Dim req As New DataRequest
        req.Command = "ixnotro_Country_GetRegions_s"
        req.CommandType = CommandType.StoredProcedure
        req.AddParameter("@CountryCode", CountryCode)
        req.Transactional = False
        Dim ds As DataSet = _Helper.ExecuteDataSet(req)
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                resultTable = ds.Tables(0)
            End If
        End If
        Return resultTable
    End Function

    ''' <summary>
    ''' Deletes one region by its integer ID. Returns True when at least one row was affected,
    ''' otherwise False.
    ''' </summary>
    Public Function Country_DeleteRegion(ByVal regionID As Integer) As Boolean

        Try
            Dim req As New DataRequest
            req.Command = "ixnotro_Country_DeleteRegion_d"
            req.CommandType = CommandType.StoredProcedure
            req.AddParameter("@RegionID", regionID)
            req.Transactional = False
            If _Helper.ExecuteNonQuery(req) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex

        End Try

    End Function


#End Region

#Region " CustomPage Functions "

    ''' <summary>
    ''' Returns the custom page rows for the ID through SelectByID, with the empty "Results"
    ''' fallback.
    ''' </summary>
    Public Function CustomPage_Load(ByVal id As Integer) As DataTable

        Return SelectByID(id, "ixnotro_CustomPage_s")

    End Function

    ''' <summary>
    ''' The two menu flags arrive as strings here but as integers in CustomPage_Save. Neither method
    ''' converts them, so each sends the flags in the type it received them.
    ''' </summary>
    Public Function CustomPage_Update(ByVal id As Integer, ByVal name As String, ByVal menuname As String, ByVal content As String, ByVal ShowInTopMenu As String, ByVal ShowInBottomMenu As String) As Boolean

        Try
            Dim req As New DataRequest
            req.Command = "ixnotro_CustomPage_u"
            req.CommandType = CommandType.StoredProcedure
            req.AddParameter("@Name", name)
            req.AddParameter("@ID", id)
            req.AddParameter("@MenuName", menuname)
            req.AddParameter("@Content", content)
            req.AddParameter("@ShowInTopMenu", ShowInTopMenu)
            req.AddParameter("@ShowInBottomMenu", ShowInBottomMenu)
            req.Transactional = False

            If _Helper.ExecuteNonQuery(req) > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex

        End Try

    End Function

    ''' <summary>
    ''' Inserts a custom page and returns the NewID integer the helper reads.
    ''' </summary>
    Public Function CustomPage_Save(ByVal name As String, ByVal menuname As String, ByVal content As String, ByVal ShowInTopMenu As Integer, ByVal ShowInBottomMenu As Integer) As Integer

        Dim intReturn As Integer = 0

        Dim req As New DataRequest
        req.Command = "ixnotro_CustomPage_i"
        req.CommandType = CommandType.StoredProcedure
        req.AddParameter("@Name", name)
        req.AddParameter("@MenuName", menuname)
        req.AddParameter("@Content", content)
        req.AddParameter("@ShowInTopMenu", ShowInTopMenu)
        req.AddParameter("@ShowInBottomMenu", ShowInBottomMenu)
        req.Transactional = False

        intReturn = _Helper.ExecuteAndReadInteger(req, "NewID")
        Return intReturn


    End Function

    Public Function CustomPage_Delete(ByVal id As Integer) As Boolean

        ' Delegates to DeleteByID, so it returns True only when at least one row was removed.
        Return DeleteByID(id, "ixnotro_CustomPage_d")

    End Function

    Public Function CustomPage_GetAll() As DataTable

        ' Returns every custom page as the first result table, or an empty "Result" table.
        Return RunSelectProcedure("ixnotro_CustomPage_All_s")

    End Function


#End Region

#Region " Discount "

    ''' <summary>
    ''' Returns the discount rows for the ID through SelectByID, with the empty "Results" fallback.
    ''' </summary>
    Public Function Discount_Load(ByVal id As Integer) As DataTable

        Return SelectByID(id, "ixnotro_Discount_s")

    End Function

    ''' <summary>
    ''' Sends the full discount definition for an existing ID. Returns True when at least one row
    ''' was affected and rethrows any exception.
    ''' </summary>
    Public Function Discount_Update( _
                    ByVal id As Integer, _
                    ByVal startDate As DateTime, _
                    ByVal endDate As DateTime, _
                    ByVal applyTo As Integer, _
                    ByVal amountType As Integer, _
                    ByVal amount As Decimal, _
                    ByVal qualifyQty As Integer, _
                    ByVal qualifyTotal As Decimal, _
                    ByVal requiresCoupon As Boolean, _
                    ByVal couponCode As String, _
                    ByVal maxUsesPerCustomer As Integer, _
                    ByVal exclusiveOffer As Boolean, _
                    ByVal shipMethodID As Integer) As Boolean

        Try
            Dim req As New DataRequest
            req.Command = "ixnotro_Discount_u"
            req.CommandType = CommandType.StoredProcedure
            req.AddParameter("@ID", id)
            ' The start and end dates go out in the "s" pattern, with the time of day kept and
            ' fractions of a second dropped.
            req.AddParameter("@StartDate", startDate.ToString("s", _Culture.DateTimeFormat))
            req.AddParameter("@EndDate", endDate.ToString("s", _Culture.DateTimeFormat))
            req.AddParameter("@ApplyTo", applyTo)
            req.AddParameter("@AmountType", amountType)
            ' Money values use the "F" format of _Culture, so an amount of 10 becomes "10.00" and
            ' a qualifying total of 49.995 is rounded to two decimals.
            req.AddParameter("@Amount", amount.ToString("F", _Culture.NumberFormat))
            req.AddParameter("@QualifyQty", qualifyQty)
            req.AddParameter("@QualifyTotal", qualifyTotal.ToString("F", _Culture.NumberFormat))
            ' The coupon and exclusive-offer flags are sent as the integers 1 and 0. The coupon
            ' code is sent even when requiresCoupon is False.
            If requiresCoupon = True Then
                req.AddParameter("@RequiresCoupon", 1)
            Else
                req.AddParameter("@RequiresCoupon", 0)
            End If
            req.AddParameter("@CouponCode", couponCode)
            req.AddParameter("@MaxUsesPerCustomer", maxUsesPerCustomer)
            If exclusiveOffer Then
                req.AddParameter("@ExclusiveOffer", 1)
            Else
                req.AddParameter("@ExclusiveOffer", 0)
            End If
            req.AddParameter("@ShipMethodID", shipMethodID)
            req.Transactional = False

            If _Helper.ExecuteNonQuery(req) > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex

        End Try

    End Function

#End Region

End Class
