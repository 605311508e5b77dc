' Wraps stored procedure calls for shipping methods and their charge tables, site terms, taxes and
' tax classes, user accounts, vendors, web app settings and wish lists. Most methods build a
' DataRequest, name the procedure, mark it as a stored procedure, add parameters, turn off
' Transactional and hand it to _Helper. Decimals and dates are turned into text with _Culture
' before they are sent. Results come back as a Boolean from the affected-row count, an Integer
' read from a NewID value, a single string, a DataTable or a raw DataSet. The simplest loads,
' lists and deletes go through the shared SelectByID, RunSelectProcedure and DeleteByID helpers
' instead.
Imports System.Globalization
Imports System.Web
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Partial Public Class DataFunctions
    Implements System.IDisposable

#Region " Methods "

    ''' <summary>
    ''' Updates one shipping method by id and returns True only when _Helper.ExecuteNonQuery reports
    ''' at least one affected row, so an id that matches nothing returns False rather than throwing.
    ''' Any exception from building or running the request is rethrown to the caller.
    ''' </summary>
    Public Function ShipMethod_Update(ByVal id As String, ByVal name As String, ByVal type As Integer, ByVal adjustment As Decimal, ByVal adjustmentType As Integer) As Boolean
        Try
            'Create Instance of Connection and Command Object
            Dim myCommand As New DataRequest()
            'Mark the Command as a SPROC
            myCommand.Command = "ixnotro_ShipMethod_u"
            myCommand.CommandType = System.Data.CommandType.StoredProcedure
            'Add Parameters to SPROC
            myCommand.AddParameter("@Name", name)
            myCommand.AddParameter("@ID", id)
            myCommand.AddParameter("@Type", type)
            ' The "F" format writes fixed-point text using _Culture's decimal separator and
            ' decimal-digit count; for example, with two digits and a period separator, an
            ' adjustment of 12.5 is sent as "12.50".
            myCommand.AddParameter("@Adjustment", adjustment.ToString("F", _Culture.NumberFormat))
            myCommand.AddParameter("@AdjustmentType", adjustmentType)
            myCommand.Transactional = False
            ' A count of zero or less gives False; any positive count, even more than one, gives
            ' True.
            If _Helper.ExecuteNonQuery(myCommand) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Inserts a shipping method and returns whatever integer _Helper reads from the NewID result;
    ''' the starting value of 0 is always overwritten by that call.
    ''' </summary>
    Public Function ShipMethod_Save(ByVal name As String, ByVal type As Integer, ByVal adjustment As Decimal, ByVal adjustmentType As Integer) As Integer
        Dim myID As Integer = 0
        Dim myCommand As New DataRequest()
        myCommand.Command = "ixnotro_ShipMethod_i"
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        'Add Parameters to SPROC
        myCommand.AddParameter("@Name", name)
        myCommand.AddParameter("@Type", type)
        myCommand.AddParameter("@Adjustment", adjustment.ToString("F", _Culture.NumberFormat))
        myCommand.AddParameter("@AdjustmentType", adjustmentType)
        myCommand.Transactional = False
        ' Unlike ShipMethod_Update there is no Try block here, so a failure inside _Helper reaches
        ' the caller unchanged.
        myID = _Helper.ExecuteAndReadInteger(myCommand, "NewID")
        Return myID
    End Function
    Public Function ShipMethod_Delete(ByVal ID As Integer) As Boolean
        ' Deletion is delegated to the shared DeleteByID helper with the ship method delete
        ' procedure, so its True/False rule is the same as for the other deletes that use it.
        Return Me.DeleteByID(ID, "ixnotro_ShipMethod_d")
    End Function
    'ShipTable Methods
    Public Function ShipTable_CreateNewLevel(ByVal methodID As Integer, ByVal total As Decimal, ByVal charge As Decimal) As Boolean
        ' Adds one level to a shipping method's charge table: an order total threshold and the
        ' charge for that level, both formatted with "F" under _Culture.
        Dim myCommand As New DataRequest()
        myCommand.Command = "ixnotro_ShipTable_i"
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        myCommand.Transactional = False
        myCommand.AddParameter("@MethodID", methodID)
        myCommand.AddParameter("@Total", total.ToString("F", _Culture.NumberFormat))
        myCommand.AddParameter("@Charge", charge.ToString("F", _Culture.NumberFormat))
        ' Only an affected-row count of exactly 1 counts as success here; for example, a count of
        ' 2 falls into Case Else and returns False, which is stricter than the "> 0" test used by
        ' the update methods.
        Select Case _Helper.ExecuteNonQuery(myCommand)
            Case 0
                Return False
            Case 1
                Return True
            Case Else
                Return False
        End Select

    End Function
    Public Function ShipTable_DeleteLevel(ByVal levelID As Integer) As Boolean
        Return Me.DeleteByID(levelID, "ixnotro_ShipTable_d")
    End Function
    ''' <summary>
    ''' Changes the total and charge of one existing level, found by levelID; returns True when any
    ''' row was affected and rethrows on failure.
    ''' </summary>
    Public Function ShipTable_UpdateLevel(ByVal levelID As Integer, ByVal total As Decimal, ByVal charge As Decimal) As Boolean
        Try
            'Create Instance of Connection and Command Object
            Dim myCommand As New DataRequest()
            'Mark the Command as a SPROC
            myCommand.Command = "ixnotro_ShipTable_u"
            myCommand.CommandType = System.Data.CommandType.StoredProcedure
            myCommand.AddParameter("@Total", total.ToString("F", _Culture.NumberFormat))
            myCommand.AddParameter("@Charge", charge.ToString("F", _Culture.NumberFormat))
            'Add Parameters to SPROC
            myCommand.AddParameter("@LevelID", levelID)
            myCommand.Transactional = False
            If _Helper.ExecuteNonQuery(myCommand) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    Public Function ShipTable_GetLevels(ByVal methodID As Integer) As DataTable
        ' Returns the levels for one shipping method through SelectByID, keyed by the method id
        ' rather than a level id.
        Return SelectByID(methodID, "ixnotro_ShipTable_Levels_s")
    End Function
    ''' <summary>
    ''' Asks the database for the charge that applies to a given order amount under one shipping
    ''' method. Returns -1 when the charge cannot be read or parsed, so callers must treat a
    ''' negative result as "no charge found" rather than as a real price.
    ''' </summary>
    Public Function ShipTable_GetChargeLevel(ByVal methodID As Integer, ByVal amount As Decimal) As Decimal
        'Create Instance of Connection and Command Object
        Dim myCommand As New DataRequest()
        myCommand.Command = "ixnotro_ShipTable_Charge_s"
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        myCommand.Transactional = False
        ' The method id is sent as text here, while the other methods in this file pass integer
        ' ids directly.
        myCommand.AddParameter("@MethodID", methodID.ToString)
        myCommand.AddParameter("@Amount", amount.ToString("F", _Culture.NumberFormat))
        ' -1 is the fallback that survives when the Try block below fails before assigning.
        Dim myID As Decimal = -1
        Try
            ' _Helper returns the Charge value as a string, and Decimal.Parse converts it; empty
            ' or non-numeric text raises FormatException.
            myID = Decimal.Parse(_Helper.ExecuteAndReadString(myCommand, "Charge"))
        Catch ex As FormatException
            ' Format errors and all other exceptions are only written to the trace output and not
            ' rethrown, so the method always returns a value.
            Trace.Write(ex.Message)
        Catch ex As Exception
            Trace.Write(ex.Message)
        End Try
        Return myID
    End Function
    'SiteTerms Methods
    Public Function SiteTerms_GetAll() As DataTable
        ' Returns every site term row through RunSelectProcedure with no filter.
        Return Me.RunSelectProcedure("ixnotro_SiteTerms_s")
    End Function
    ''' <summary>
    ''' Reads one site term's value by its key and returns "" when no DataSet, no table or no row
    ''' comes back, so a missing term and an empty stored value look the same to the caller.
    ''' </summary>
    Public Function SiteTerms_GetSetting(ByVal siteTerm As String) As String
        Dim myCommand As New DataRequest()
        myCommand.Command = "ixnotro_SiteTerm_s"
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        myCommand.AddParameter("@SiteTerm", siteTerm)
        myCommand.Transactional = False
        Dim ds As DataSet = _Helper.ExecuteDataSet(myCommand)
        Dim myReturn As String = ""
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    ' Takes the first column of the first row, whatever its name; a DBNull in that
                    ' cell makes CStr throw an InvalidCastException instead of returning "".
                    myReturn = CStr(ds.Tables(0).Rows(0).Item(0))
                End If
            End If
        End If
        Return myReturn
    End Function
    ''' <summary>
    ''' Creates a site term from a key and value; True when the procedure reports at least one
    ''' affected row. No Try block, so database errors propagate directly.
    ''' </summary>
    Public Function SiteTerms_CreateNew(ByVal siteTerm As String, ByVal siteTermValue As String) As Boolean
        Dim myCommand As New DataRequest()
        myCommand.Command = "ixnotro_SiteTerm_i"
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        myCommand.AddParameter("@SiteTerm", siteTerm)
        myCommand.AddParameter("@SiteTermValue", siteTermValue)
        myCommand.Transactional = False
        If _Helper.ExecuteNonQuery(myCommand) > 0 Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Changes the value of an existing site term found by its key; a key with no match returns
    ''' False.
    ''' </summary>
    Public Function SiteTerms_Update(ByVal siteTerm As String, ByVal siteTermValue As String) As Boolean
        Dim myCommand As New DataRequest()
        myCommand.Command = "ixnotro_SiteTerm_u"
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        myCommand.AddParameter("@SiteTerm", siteTerm)
        myCommand.AddParameter("@SiteTermValue", siteTermValue)
        myCommand.Transactional = False
        If _Helper.ExecuteNonQuery(myCommand) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Removes a site term by its key string rather than through DeleteByID, which takes integer
    ''' ids.
    ''' </summary>
    Public Function SiteTerms_Delete(ByVal siteTerm As String) As Boolean
        Dim myCommand As New DataRequest()
        myCommand.Command = "ixnotro_SiteTerm_d"
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        myCommand.AddParameter("@SiteTerm", siteTerm)
        myCommand.Transactional = False
        If _Helper.ExecuteNonQuery(myCommand) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function Tax_Load(ByVal taxID As Integer) As DataTable
        ' Loads one tax row by id through SelectByID.
        Return Me.SelectByID(taxID, "ixnotro_Tax_s")
    End Function
    Public Function Tax_GetAll() As DataTable
        Return Me.RunSelectProcedure("ixnotro_Taxes_s")
    End Function
    ''' <summary>
    ''' Inserts a tax rule keyed by country code, region code and postal code for one tax class, and
    ''' returns the new id read from NewID.
    ''' </summary>
    Public Function Tax_Save(ByVal countryCode As String, ByVal regionCode As Integer, ByVal postalCode As String, ByVal taxClass As Integer, ByVal rate As Decimal) As Integer
        'Creates a new Tax record in the datastore... Returns the new Id
        'of the inserted Tax
        Dim myID As Integer = 0
        Dim myCommand As New DataRequest()
        myCommand.Command = "ixnotro_Tax_i"
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        myCommand.AddParameter("@CountryCode", countryCode)
        myCommand.AddParameter("@RegionCode", regionCode)
        myCommand.AddParameter("@PostalCode", postalCode)
        myCommand.AddParameter("@TaxClass", taxClass)
        ' The rate is sent as culture-bound text with all of its decimals.
        myCommand.AddParameter("@Rate", rate.ToString(_Culture.NumberFormat))
        myCommand.Transactional = False
        myID = _Helper.ExecuteAndReadInteger(myCommand, "NewID")
        Return myID
    End Function
    ''' <summary>
    ''' Overwrites every field of one tax rule by id; returns True when at least one row changed and
    ''' rethrows any exception.
    ''' </summary>
    Public Function Tax_Update(ByVal id As Integer, ByVal countryCode As String, ByVal regionCode As Integer, ByVal postalCode As String, ByVal taxClass As Integer, ByVal rate As Decimal) As Boolean
        'updates a single Tax Record
        Try
            'Create Instance of Connection and Command Object
            Dim myCommand As New DataRequest()
            'Mark the Command as a SPROC
            myCommand.Command = "ixnotro_Tax_u"
            myCommand.CommandType = System.Data.CommandType.StoredProcedure
            'Add Parameters to SPROC
            myCommand.AddParameter("@ID", id)
            myCommand.AddParameter("@CountryCode", countryCode)
            myCommand.AddParameter("@RegionCode", regionCode)
            myCommand.AddParameter("@PostalCode", postalCode)
            myCommand.AddParameter("@TaxClass", taxClass)
            ' As in Tax_Save, the rate is formatted with no format string, so no rounding to a
            ' fixed number of decimals happens here, unlike the "F" formatting used for shipping
            ' amounts.
            myCommand.AddParameter("@Rate", rate.ToString(_Culture.NumberFormat))
            myCommand.Transactional = False
            If _Helper.ExecuteNonQuery(myCommand) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Tax_Delete(ByVal id As Integer) As Boolean
        Return Me.DeleteByID(id, "ixnotro_Tax_d")
    End Function

    Public Function TaxClass_Load(ByVal taxID As Integer) As DataTable
        ' Passes its single id argument to SelectByID with the tax class select procedure.
        Return Me.SelectByID(taxID, "ixnotro_TaxClass_s")
    End Function
    Public Function TaxClass_GetAll() As DataTable
        Return Me.RunSelectProcedure("ixnotro_TaxClasses_s")
    End Function
    ''' <summary>
    ''' Inserts a tax class with only a display name and returns the id read from NewID.
    ''' </summary>
    Public Function TaxClass_Save(ByVal displayName As String) As Integer
        'Creates a new Tax Class record in the datastore... Returns the new Id
        'of the inserted Tax Class
        Dim myID As Integer = 0
        Dim myCommand As New DataRequest()
        myCommand.Command = "ixnotro_TaxClass_i"
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        myCommand.AddParameter("@DisplayName", displayName)
        myCommand.Transactional = False
        myID = _Helper.ExecuteAndReadInteger(myCommand, "NewID")
        Return myID
    End Function
    ''' <summary>
    ''' Renames one tax class by id; True when any row was affected, exceptions rethrown.
    ''' </summary>
    Public Function TaxClass_Update(ByVal id As Integer, ByVal displayName As String) As Boolean
        'updates a single Tax Class Record
        Try
            'Create Instance of Connection and Command Object
            Dim myCommand As New DataRequest()
            'Mark the Command as a SPROC
            myCommand.Command = "ixnotro_TaxClass_u"
            myCommand.CommandType = System.Data.CommandType.StoredProcedure
            'Add Parameters to SPROC
            myCommand.AddParameter("@ID", id)
            myCommand.AddParameter("@DisplayName", displayName)
            myCommand.Transactional = False
            If _Helper.ExecuteNonQuery(myCommand) > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function TaxClass_Delete(ByVal id As Integer) As Boolean
        ' Deletes a tax class through DeleteByID using its id.
        Return Me.DeleteByID(id, "ixnotro_TaxClass_d")
    End Function

    Public Function TestConnectionString(ByVal connString As String) As Boolean
        ' Hands the given connection string to _Helper for testing and returns its Boolean result
        ' unchanged.
        Return _Helper.TestConnectionString(connString)
    End Function

    'User Accounts
    Public Function UserAccount_ListAll() As DataSet
        'Create Instance of Connection and Command Object
        Dim myCommand As New DataRequest()
        'Mark the Command as a SPROC
        myCommand.Command = "ixnotro_UserAccounts_s"
        ' Returns every user account as the raw DataSet from _Helper, always sending an empty sort
        ' string, so the order is whatever the procedure gives for that case.
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        'Add Parameters to SPROC
        myCommand.AddParameter("@Sort", "")
        myCommand.Transactional = False
        Dim ds As DataSet
        ds = _Helper.ExecuteDataSet(myCommand)
        Return ds
    End Function
    Public Function UserAccount_AllToDataTable() As DataTable
        ' The parameterless overload forwards "" as the sort columns, matching UserAccount_ListAll
        ' but returning only the first table.
        Return UserAccount_AllToDataTable("")
    End Function
    ''' <summary>
    ''' Returns the first table of the user account list, with the sort text passed through to the
    ''' procedure after trimming.
    ''' </summary>
    Public Function UserAccount_AllToDataTable(ByVal sortcolumns As String) As DataTable
        'Create Instance of Connection and Command Object
        Dim myCommand As New DataRequest()
        'Mark the Command as a SPROC
        myCommand.Command = "ixnotro_UserAccounts_s"
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        'Add Parameters to SPROC
        myCommand.AddParameter("@Sort", sortcolumns.Trim)
        myCommand.Transactional = False
        Dim ds As DataSet
        ds = _Helper.ExecuteDataSet(myCommand)
        ' Returns Nothing, not an empty table, when no DataSet or no table comes back, so callers
        ' must check for Nothing before reading rows.
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                Return ds.Tables(0)
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns user accounts in a range bounded by a start and an end character, both passed as
    ''' given; like the sorted list, it yields Nothing when no table is returned.
    ''' </summary>
    Public Function UserAccount_AllToDataTableAlphabetical(ByVal startCharacter As String, ByVal endCharacter As String) As DataTable
        'Create Instance of Connection and Command Object
        Dim myCommand As New DataRequest()
        'Mark the Command as a SPROC
        myCommand.Command = "ixnotro_UserAccounts_Alphabetical_s"
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        'Add Parameters to SPROC
        myCommand.AddParameter("@StartCharacter", startCharacter)
        myCommand.AddParameter("@EndCharacter", endCharacter)
        myCommand.Transactional = False
        Dim ds As DataSet
        ds = _Helper.ExecuteDataSet(myCommand)
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                Return ds.Tables(0)
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns the raw DataSet from the alphabetical count procedure without checking for tables;
    ''' the result may be Nothing if _Helper returns Nothing.
    ''' </summary>
    Public Function UserAccount_AlphabeticalCount() As DataSet
        'Create Instance of Connection and Command Object
        Dim myCommand As New DataRequest()
        'Mark the Command as a SPROC
        myCommand.Command = "ixnotro_UserAccounts_AlphabeticalCount_s"
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        myCommand.Transactional = False
        Dim ds As DataSet
        ds = _Helper.ExecuteDataSet(myCommand)
        Return ds
    End Function
    ''' <summary>
    ''' Inserts a user account and returns the id read from NewID. The password and salt are sent
    ''' exactly as received, so any hashing must already be done by the caller, and addressXml is
    ''' passed straight through as the address book parameter.
    ''' </summary>
    Public Function UserAccount_Save(ByVal userName As String, ByVal password As String, ByVal firstName As String, ByVal lastName As String, ByVal salt As String, ByVal taxExempt As Integer, ByVal email As String, ByVal creationDate As DateTime, ByVal lastLoginDate As DateTime, ByVal passwordHint As String, ByVal comment As String, ByVal addressXml As String) As Integer
        'Create Instance of Connection and Command Object
        Dim myID As Integer = 0
        Dim myCommand As New DataRequest()
        'Mark the Command as a SPROC
        myCommand.Command = "ixnotro_UserAccount_i"
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        'Add Parameters to SPROC
        myCommand.AddParameter("@UserName", userName)
        myCommand.AddParameter("@Password", password)
        myCommand.AddParameter("@FirstName", firstName)
        myCommand.AddParameter("@LastName", lastName)
        myCommand.AddParameter("@Salt", salt)
        myCommand.AddParameter("@TaxExempt", taxExempt)
        myCommand.AddParameter("@Email", email)
        ' The "s" format writes a sortable year-month-day, "T", hour:minute:second pattern that
        ' does not vary by culture, drops fractional seconds and carries no time zone marker.
        myCommand.AddParameter("@CreationDate", creationDate.ToString("s", _Culture.DateTimeFormat))
        myCommand.AddParameter("@LastLoginDate", lastLoginDate.ToString("s", _Culture.DateTimeFormat))
        myCommand.AddParameter("@PasswordHint", passwordHint)
        myCommand.AddParameter("@Comment", comment)
        ' New accounts are always created with pricing level 0; only UserAccount_Update can set
        ' another level.
        myCommand.AddParameter("@PricingLevel", 0)
        myCommand.AddParameter("@AddressBook", addressXml)
        myCommand.Transactional = False
        myID = _Helper.ExecuteAndReadInteger(myCommand, "NewID")
        Return myID
    End Function
    ''' <summary>
    ''' Looks up accounts by user name and never returns Nothing: if no table comes back, the caller
    ''' gets an empty table named "Result" with no columns.
    ''' </summary>
    Public Function UserAccount_LoadByUserName(ByVal userName As String) As DataTable
        'Create Instance of Connection and Command Object
        Dim theDataTable As New DataTable("Result")

        Dim myCommand As New DataRequest()
        'Mark the Command as a SPROC

        myCommand.Command = "ixnotro_UserAccount_ByName_s"
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        'Add Parameters to SPROC
        myCommand.AddParameter("@UserName", userName)
        myCommand.Transactional = False

        ' The first table of the DataSet replaces the placeholder table, so on success the
        ' returned table keeps the name it had inside the DataSet.
        Dim ds As DataSet = _Helper.ExecuteDataSet(myCommand)
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                theDataTable = ds.Tables(0)
            End If
        End If
        ds = Nothing
        Return theDataTable
    End Function
    ''' <summary>
    ''' Same pattern as UserAccount_LoadByUserName, but matched on the email address; an empty
    ''' "Result" table means nothing was returned.
    ''' </summary>
    Public Function UserAccount_LoadByEmail(ByVal email As String) As DataTable
        'Create Instance of Connection and Command Object
        Dim theDataTable As New DataTable("Result")

        Dim myCommand As New DataRequest()
        'Mark the Command as a SPROC

        myCommand.Command = "ixnotro_UserAccount_ByEmail_s"
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        'Add Parameters to SPROC
        myCommand.AddParameter("@Email", email)
        myCommand.Transactional = False

        Dim ds As DataSet = _Helper.ExecuteDataSet(myCommand)
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                theDataTable = ds.Tables(0)
            End If
        End If
        ds = Nothing
        Return theDataTable
    End Function
    Public Function UserAccount_Load(ByVal ID As Integer) As DataTable
        ' Loads one account by its numeric id through SelectByID.
        Return Me.SelectByID(ID, "ixnotro_UserAccount_ByID_s")
    End Function
    ''' <summary>
    ''' Rewrites every column of an account, including password, salt, dates, pricing level and
    ''' address book XML, so callers must pass current values for fields they do not mean to change.
    ''' Returns True when any row was affected and rethrows on error.
    ''' </summary>
    Public Function UserAccount_Update(ByVal id As Integer, ByVal userName As String, ByVal password As String, ByVal firstName As String, ByVal lastName As String, ByVal salt As String, ByVal taxExempt As Integer, ByVal email As String, ByVal creationDate As DateTime, ByVal lastLoginDate As DateTime, ByVal passwordHint As String, ByVal comment As String, ByVal pricingLevel As Integer, ByVal addressXml As String) As Boolean
        Try
            'Create Instance of Connection and Command Object
            Dim myCommand As New DataRequest()
            'Mark the Command as a SPROC
            myCommand.Command = "ixnotro_UserAccount_u"
            myCommand.CommandType = System.Data.CommandType.StoredProcedure
            'Add Parameters to SPROC
            myCommand.AddParameter("@ID", id)
            myCommand.AddParameter("@Username", userName)
            myCommand.AddParameter("@Password", password)
            myCommand.AddParameter("@FirstName", firstName)
            myCommand.AddParameter("@LastName", lastName)
            myCommand.AddParameter("@Salt", salt)
            myCommand.AddParameter("@taxExempt", taxExempt)
            myCommand.AddParameter("@Email", email)
            myCommand.AddParameter("@CreationDate", creationDate.ToString("s", _Culture.DateTimeFormat))
            myCommand.AddParameter("@LastLoginDate", lastLoginDate.ToString("s", _Culture.DateTimeFormat))
            myCommand.AddParameter("@PasswordHint", passwordHint)
            myCommand.AddParameter("@Comment", comment)
            ' Unlike UserAccount_Save, the pricing level here comes from the caller.
            myCommand.AddParameter("@PricingLevel", pricingLevel)
            myCommand.AddParameter("@AddressBook", addressXml)
            myCommand.Transactional = False
            If _Helper.ExecuteNonQuery(myCommand) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function UserAccount_Delete(ByVal ID As Integer) As Boolean
        ' Deletes an account through DeleteByID by id.
        Return Me.DeleteByID(ID, "ixnotro_UserAccount_d")
    End Function
    ''' <summary>
    ''' Returns the orders linked to one user. On any failure the error is logged and an empty table
    ''' named "Orders" is returned, so an error looks like a user with no orders.
    ''' </summary>
    Public Function UserAccount_GetOrders(ByVal userID As Integer) As DataTable
        Dim theDataTable As New DataTable("Orders")
        Dim myCommand As New DataRequest()
        'Mark the Command as a SPROC
        myCommand.Command = "ixnotro_UserAccount_Orders_s"
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        'Add Parameters to SPROC
        myCommand.AddParameter("@UserID", userID)
        myCommand.Transactional = False
        ' Only the database call sits inside Try; building the request cannot reach these
        ' handlers.
        Try

            Dim ds As DataSet = _Helper.ExecuteDataSet(myCommand)
            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    theDataTable = ds.Tables(0)
                End If
            End If
        Catch ex As System.Data.SqlClient.SqlException
            ' SqlException and every other exception are handled the same way: LogEvent gets the
            ' current time, the stack trace and the message, and nothing is rethrown.
            LogEvent(Now, ex.StackTrace, ex.Message)
        Catch ex As Exception
            LogEvent(Now, ex.StackTrace, ex.Message)
        End Try
        Return theDataTable
    End Function
    ''' <summary>
    ''' Searches accounts by user name keyword and returns the raw DataSet; the keyword is sent
    ''' unchanged, so any wildcard handling depends on the procedure.
    ''' </summary>
    Public Function UserAccount_SearchByUsername(ByVal keyword As String, ByVal maxResults As Integer) As DataSet
        'Create Instance of Connection and Command Object
        Dim myCommand As New DataRequest()
        'Mark the Command as a SPROC
        myCommand.Command = "ixnotro_UserAccount_SearchByUsername_s"
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        'Add Parameters to SPROC
        myCommand.AddParameter("@Keyword", keyword)
        ' The result limit is sent to the procedure; this code applies no bound or check of its
        ' own to maxResults.
        myCommand.AddParameter("@MaxResults", maxResults)
        myCommand.Transactional = False
        Dim ds As DataSet
        ds = _Helper.ExecuteDataSet(myCommand)
        Return ds
    End Function
    ''' <summary>
    ''' Same contract as UserAccount_SearchByUsername, matched on email address.
    ''' </summary>
    Public Function UserAccount_SearchByEmail(ByVal keyword As String, ByVal maxResults As Integer) As DataSet
        'Create Instance of Connection and Command Object
        Dim myCommand As New DataRequest()
        'Mark the Command as a SPROC
        myCommand.Command = "ixnotro_UserAccount_SearchByEmail_s"
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        'Add Parameters to SPROC
        myCommand.AddParameter("@Keyword", keyword)
        myCommand.AddParameter("@MaxResults", maxResults)
        myCommand.Transactional = False
        Dim ds As DataSet
        ds = _Helper.ExecuteDataSet(myCommand)
        Return ds
    End Function
    ''' <summary>
    ''' Same contract as UserAccount_SearchByUsername, matched on first name.
    ''' </summary>
    Public Function UserAccount_SearchByFirstName(ByVal keyword As String, ByVal maxResults As Integer) As DataSet
        'Create Instance of Connection and Command Object
        Dim myCommand As New DataRequest()
        'Mark the Command as a SPROC
        myCommand.Command = "ixnotro_UserAccount_SearchByFirstName_s"
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        'Add Parameters to SPROC
        myCommand.AddParameter("@Keyword", keyword)
        myCommand.AddParameter("@MaxResults", maxResults)
        myCommand.Transactional = False
        Dim ds As DataSet
        ds = _Helper.ExecuteDataSet(myCommand)
        Return ds
    End Function
    ''' <summary>
    ''' Same contract as UserAccount_SearchByUsername, matched on last name.
    ''' </summary>
    Public Function UserAccount_SearchByLastName(ByVal keyword As String, ByVal maxResults As Integer) As DataSet
        'Create Instance of Connection and Command Object
        Dim myCommand As New DataRequest()
        'Mark the Command as a SPROC
        myCommand.Command = "ixnotro_UserAccount_SearchByLastName_s"
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        'Add Parameters to SPROC
        myCommand.AddParameter("@Keyword", keyword)
        myCommand.AddParameter("@MaxResults", maxResults)
        myCommand.Transactional = False
        Dim ds As DataSet
        ds = _Helper.ExecuteDataSet(myCommand)
        Return ds
    End Function
    Public Function Vendor_Load(ByVal id As Integer) As DataTable
        ' Loads one vendor by id through SelectByID.
        Return Me.SelectByID(id, "ixnotro_Vendor_s")
    End Function
    ''' <summary>
    ''' Updates a vendor's display name, email address and address XML by id; True when any row was
    ''' affected, exceptions rethrown.
    ''' </summary>
    Public Function Vendor_Update(ByVal id As String, ByVal displayName As String, ByVal emailAddress As String, ByVal addressXml As String) As Boolean
        Try
            'Create Instance of Connection and Command Object
            Dim myCommand As New DataRequest()
            'Mark the Command as a SPROC
            myCommand.Command = "ixnotro_Vendor_u"
            myCommand.CommandType = System.Data.CommandType.StoredProcedure
            'Add Parameters to SPROC
            myCommand.AddParameter("@DisplayName", displayName)
            myCommand.AddParameter("@EmailAddress", emailAddress)
            myCommand.AddParameter("@Address", addressXml)
            ' The id is added last, after the other parameters; the procedure receives it by name,
            ' so the order of these calls does not affect the values passed.
            myCommand.AddParameter("@ID", id)
            myCommand.Transactional = False
            If _Helper.ExecuteNonQuery(myCommand) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Inserts a vendor and returns the id read from NewID, with no Try block, so database errors
    ''' reach the caller directly.
    ''' </summary>
    Public Function Vendor_Save(ByVal displayName As String, ByVal emailAddress As String, ByVal addressXml As String) As Integer
        Dim myID As Integer = 0
        'Create Instance of Connection and Command Object
        Dim myCommand As New DataRequest()
        'Mark the Command as a SPROC
        myCommand.Command = "ixnotro_Vendor_i"
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        'Add Parameters to SPROC
        myCommand.AddParameter("@DisplayName", displayName)
        myCommand.AddParameter("@EmailAddress", emailAddress)
        myCommand.AddParameter("@Address", addressXml)
        myCommand.Transactional = False
        myID = _Helper.ExecuteAndReadInteger(myCommand, "NewID")
        Return myID
    End Function
    Public Function Vendor_Delete(ByVal id As Integer) As Boolean
        ' Deletes a vendor through DeleteByID by id.
        Return Me.DeleteByID(id, "ixnotro_Vendor_d")
    End Function
    Public Function Vendor_GetAll() As DataTable
        ' Returns all vendors through RunSelectProcedure.
        Return Me.RunSelectProcedure("ixnotro_Vendors_s")
    End Function
    ''' <summary>
    ''' Returns vendors in a start-to-end character range; like the matching user account method, it
    ''' returns Nothing when no table comes back.
    ''' </summary>
    Public Function Vendor_GetAllAlphabetical(ByVal startCharacter As String, ByVal endCharacter As String) As DataTable
        'Create Instance of Connection and Command Object
        Dim myCommand As New DataRequest()
        'Mark the Command as a SPROC
        myCommand.Command = "ixnotro_Vendors_Alphabetical_s"
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        'Add Parameters to SPROC
        myCommand.AddParameter("@StartCharacter", startCharacter)
        myCommand.AddParameter("@EndCharacter", endCharacter)
        myCommand.Transactional = False
        Dim ds As DataSet
        ds = _Helper.ExecuteDataSet(myCommand)
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                Return ds.Tables(0)
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns the raw DataSet of vendor counts from the alphabetical count procedure, unchecked.
    ''' </summary>
    Public Function Vendor_GetAllAlphabeticalCounts() As DataSet
        'Create Instance of Connection and Command Object
        Dim myCommand As New DataRequest()
        'Mark the Command as a SPROC
        myCommand.Command = "ixnotro_Vendors_AlphabeticalCount_s"
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        myCommand.Transactional = False
        Dim ds As DataSet
        ds = _Helper.ExecuteDataSet(myCommand)
        Return ds
    End Function
    'Settings
    Public Function WebAppSettings_GetAllSettings() As DataTable
        ' Returns every web app setting row through RunSelectProcedure.
        Return Me.RunSelectProcedure("ixnotro_WebAppSettings_s")
    End Function
    ''' <summary>
    ''' Reads one setting by name and returns "" when no DataSet, table or row is found, so an
    ''' unknown setting and an empty one cannot be told apart.
    ''' </summary>
    Public Function WebAppSettings_GetSetting(ByVal settingName As String) As String
        'Create Instance of Connection and Command Object
        Dim myCommand As New DataRequest()
        'Mark the Command as a SPROC
        myCommand.Command = "ixnotro_WebAppSetting_s"
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        'Add Parameters to SPROC
        myCommand.AddParameter("@SettingName", settingName)
        myCommand.Transactional = False
        Dim ds As DataSet = _Helper.ExecuteDataSet(myCommand)
        Dim result As String = ""
        If ds IsNot Nothing Then
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    ' Unlike SiteTerms_GetSetting, the value is read from the column named
                    ' SettingValue; a missing column throws an ArgumentException and a DBNull
                    ' value makes CType throw an InvalidCastException.
                    result = CType(ds.Tables(0).Rows(0)("SettingValue"), String)
                End If
            End If
        End If

        Return result
    End Function
    Public Function WebAppSettings_SaveSetting(ByVal settingName As String, ByVal settingValue As String) As Boolean
        ' Saves a setting through the update procedure only; True when at least one row was
        ' affected, so saving a name with no existing row may return False, depending on that
        ' procedure.
        Try
            Dim myCommand As New DataRequest()
            'Mark the Command as a SPROC
            myCommand.Command = "ixnotro_WebAppSetting_u"
            myCommand.CommandType = System.Data.CommandType.StoredProcedure
            'Add Parameters to SPROC
            myCommand.AddParameter("@SettingName", settingName)
            myCommand.AddParameter("@SettingValue", settingValue)
            myCommand.Transactional = False
            If _Helper.ExecuteNonQuery(myCommand) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    'Wishlist
    Public Function WishList_Add(ByVal userID As Int32, ByVal productID As String) As Boolean
        ' Adds a product to a user's wish list; True when at least one row was affected,
        ' exceptions rethrown.
        Try
            'Create Instance of Connection and Command Object
            Dim myCommand As New DataRequest()
            'Mark the Command as a SPROC
            myCommand.Command = "ixnotro_WishList_i"
            myCommand.CommandType = System.Data.CommandType.StoredProcedure
            'Add Parameters to SPROC
            myCommand.AddParameter("@UserID", userID)
            myCommand.AddParameter("@ProductID", productID)
            myCommand.Transactional = False
            If _Helper.ExecuteNonQuery(myCommand) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function WishList_Delete(ByVal userID As Int32, ByVal productID As String) As Boolean
        ' Removes one product from one user's wish list, matched on both user id and product id;
        ' False when no row was affected.
        Try
            'Create Instance of Connection and Command Object
            Dim myCommand As New DataRequest()
            'Mark the Command as a SPROC
            myCommand.Command = "ixnotro_WishList_d"
            myCommand.CommandType = System.Data.CommandType.StoredProcedure
            'Add Parameters to SPROC
            myCommand.AddParameter("@UserID", userID)
            myCommand.AddParameter("@ProductID", productID)
            myCommand.Transactional = False
            If _Helper.ExecuteNonQuery(myCommand) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns the wish list rows for one user, falling back to an empty table named "Orders" when
    ''' no table comes back or an error is logged.
    ''' </summary>
    Public Function WishList_SelectForUser(ByVal userID As Integer) As DataTable
        Dim theDataTable As New DataTable("Orders")
        Dim myCommand As New DataRequest()
        'Mark the Command as a SPROC
        myCommand.Command = "ixnotro_WishList_ForUser_s"
        myCommand.CommandType = System.Data.CommandType.StoredProcedure
        'Add Parameters to SPROC
        myCommand.AddParameter("@UserID", userID)
        myCommand.Transactional = False
        Try
            ' Any exception here is caught below, so callers never see a database failure from
            ' this method.
            Dim ds As DataSet = _Helper.ExecuteDataSet(myCommand)
            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    theDataTable = ds.Tables(0)
                End If
            End If
        Catch ex As System.Data.SqlClient.SqlException
            ' Both catch branches log through LogEvent with the current time, stack trace and
            ' message and then fall through to return the fallback table.
            LogEvent(Now, ex.StackTrace, ex.Message)
        Catch ex As Exception
            LogEvent(Now, ex.StackTrace, ex.Message)
        End Try
        Return theDataTable
    End Function

#End Region

End Class
