Imports TorriTra.IXNOTRO.Core.Membership
Imports TorriTra.IXNOTRO.DataLayer

''' <summary>
''' Shared account, password, token and wish-list operations over DataFunctions. Each method builds
''' its own DataFunctions from WebAppSettings.ConnectionString, and failures are raised as
''' BVMembershipUserException carrying a CreateUserStatus.
''' </summary>
Public NotInheritable Class MembershipServices

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Simple user creation routine for most general cases requires username and password,
    ''' if you need any other info, use the overload.
    ''' </summary>
    ''' <param name="username">What the user will log in as.</param>
    ''' <param name="password">Not encrypted. Will be hashed with a new salt before it is stored.</param>
    Public Shared Function CreateUser(ByVal username As String, ByVal password As String) As UserAccount
        ' The user name doubles as the email address, and the first and last names are empty.
        Return CreateUser(username, password, username, "", "")
    End Function

    ''' <summary>
    ''' Overload that also accepts an email address and first and last names.
    ''' </summary>
    Public Shared Function CreateUser(ByVal username As String, ByVal password As String, ByVal email As String, ByVal firstName As String, ByVal lastName As String) As UserAccount
        ' GetUser returns Nothing when no row matches, so any returned account means the name is
        ' taken. DuplicateUsername is then raised before anything is written.
        If Not GetUser(username) Is Nothing Then Throw New BVMembershipUserException("Username " & username & " already exists", CreateUserStatus.DuplicateUsername)

        Dim DF As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
        Dim encryption As New TorriTra.Encryption.MD5Encryption
        ' Each account gets its own GUID salt, so two users with the same password store different
        ' hashes.
        Dim NewSalt As String = System.Guid.NewGuid.ToString
        Dim ValsInserted As Integer = 0
        ' The stored hash is MD5Encryption.Encode(password, NewSalt): Base64 of MD5 over the salt,
        ' then the password. Both dates are the current local time, and the trailing empty strings
        ' fill the remaining columns.
        ValsInserted = DF.UserAccount_Save(username, encryption.Encode(password, NewSalt), firstName, lastName, NewSalt, False, email, Now(), Now(), "", "", "")
        ' A save count under 1 means no row was written.
        If ValsInserted < 1 Then Throw New BVMembershipUserException("Couldn't Create User", CreateUserStatus.UserRejected)
        ' Reloading by name picks up the ID the database assigned, which the returned account
        ' needs for later calls.
        Dim NewUser As UserAccount = GetUser(username)
        encryption = Nothing
        DF = Nothing
        Return NewUser
    End Function

    ''' <summary>
    ''' Returns False for an unknown user name without deleting anything. Otherwise the delete goes
    ''' by the account's ID and returns the data layer's result.
    ''' </summary>
    Public Shared Function DeleteUser(ByVal username As String) As Boolean
        Dim success As Boolean = False
        Dim ThisUser As UserAccount = GetUser(username)
        If ThisUser Is Nothing Then Return False
        Dim DF As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
        success = DF.UserAccount_Delete(ThisUser.ID)
        DF = Nothing
        Return success
    End Function

    ''' <summary>
    ''' Resolves the ID to a user name and reuses DeleteUser, so the account is looked up twice.
    ''' </summary>
    Public Shared Function DeleteUserByID(ByVal userID As Integer) As Boolean
        Dim success As Boolean = False
        Dim ThisUser As UserAccount = GetUserByID(userID)
        If ThisUser IsNot Nothing Then
            success = DeleteUser(ThisUser.UserName)
        End If
        ThisUser = Nothing
        Return success
    End Function

    ''' Accepts a length and produces a random string of that length.
    ''' Type is an int
    Public Shared Function GeneratePassword(ByVal length As Integer) As String
        ' The first character is a letter and the rest are letters or digits. A length of 0 or
        ' less skips the loop and returns "". For example, a length of 3 can give "k7p".
        Dim NewPassword As String = ""
        For i As Integer = 0 To length - 1
            If i = 0 Then
                NewPassword = NewPassword & GetRandomPrintableLetter()
            Else
                NewPassword = NewPassword & GetRandomPrintableCharacter()
            End If
        Next
        Return NewPassword
    End Function

    ''' Returns a random lowercase letter or digit.
    Private Shared Function GetRandomPrintableCharacter() As String
        ' The set has 33 characters: a–z without l, then 2–9, so it has no l, 0 or 1.
        ' GetSecureRandomNumber(33) yields 0 to 32, and the +1 shifts that for Mid$, which counts
        ' from 1.
        Return Mid$("abcdefghijkmnopqrstuvwxyz23456789", GetSecureRandomNumber(Len("abcdefghijkmnopqrstuvwxyz23456789")) + 1, 1)
    End Function

    Private Shared Function GetRandomPrintableLetter() As String
        ' The same letters without the digits, 25 characters, used only for the first position.
        Return Mid$("abcdefghijkmnopqrstuvwxyz", GetSecureRandomNumber(Len("abcdefghijkmnopqrstuvwxyz")) + 1, 1)
    End Function

    Private Shared Function GetSecureRandomNumber(ByVal count As Integer) As Integer
        Dim bytes(3) As Byte
        Dim rng As New System.Security.Cryptography.RNGCryptoServiceProvider
        rng.GetBytes(bytes)
        ' The mask clears the sign bit, so the Int32 is 0 or more and Mod count falls in 0 to
        ' count − 1. A count of 0 would throw DivideByZeroException, but the callers pass fixed
        ' string lengths.
        Return (BitConverter.ToInt32(bytes, 0) And &H7FFFFFFF) Mod count
    End Function

    ''' <summary>
    ''' Now that we've got all our password flexibility, we need to compare a trial password against the 'master' password to see if they match.
    ''' </summary>
    Public Shared Function AuthenticateUser(ByVal username As String, ByVal password As String) As Boolean
        ' This never returns False. An unknown name throws with UserNotFound and a wrong password
        ' with InvalidPassword, so callers must catch to tell the two failures apart.
        Dim Success As Boolean = False
        Dim ThisUser As UserAccount = GetUser(username)
        If ThisUser Is Nothing Then Throw New BVMembershipUserException("Username wasn't found", CreateUserStatus.UserNotFound)
        If DoPasswordsMatch(password, ThisUser) Then
            Success = True
        Else
            Throw New BVMembershipUserException("Password is incorrect", CreateUserStatus.InvalidPassword)
        End If
        ThisUser = Nothing
        Return Success
    End Function

    Public Shared Function DoPasswordsMatch(ByVal trialpassword As String, ByVal matchUser As UserAccount) As Boolean
        Dim success As Boolean = False
        Dim enc As New TorriTra.Encryption.MD5Encryption
        ' The trial password is hashed with the account's stored salt and compared ordinally with
        ' the stored hash, so the match is exact and case sensitive.
        If enc.Encode(trialpassword, matchUser.Salt).Equals(matchUser.Password) Then
            success = True
        End If
        enc = Nothing
        Return success
    End Function

    Public Shared Function GetUser(ByVal username As String) As UserAccount
        Dim DF As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
        Dim Prop As DataTable = DF.UserAccount_LoadByUserName(username)
        DF = Nothing
        ' The conversion returns Nothing for an empty table but throws UserNotFound when the data
        ' layer returns no table, so callers of GetUser can see either outcome.
        Dim RetVal As UserAccount = ConvertUserDataTableToUserAccount(Prop)
        Prop = Nothing
        Return RetVal
    End Function

    Public Shared Function GetUserByEmail(ByVal email As String) As UserAccount
        Dim DF As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
        Dim Prop As DataTable = DF.UserAccount_LoadByEmail(email)
        DF = Nothing
        ' Only the first row is used, so if several accounts share the email, the data layer's row
        ' order decides which one comes back.
        Dim RetVal As UserAccount = ConvertUserDataTableToUserAccount(Prop)
        Prop = Nothing
        Return RetVal
    End Function

    Public Shared Function GetUserByID(ByVal userID As Integer) As UserAccount
        Dim DF As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
        Dim Prop As DataTable = DF.UserAccount_Load(userID)
        DF = Nothing
        Dim RetVal As UserAccount = ConvertUserDataTableToUserAccount(Prop)
        Prop = Nothing
        Return RetVal
    End Function

    ''' <summary>
    ''' Only the first row is read. Columns map onto properties by implicit conversion, so a DBNull
    ''' in any column except AddressBook throws InvalidCastException.
    ''' </summary>
    Private Shared Function ConvertUserDataTableToUserAccount(ByVal userInfo As DataTable) As UserAccount
        Dim tmpUser As UserAccount
        If userInfo IsNot Nothing Then
            If userInfo.Rows.Count > 0 Then
                tmpUser = New UserAccount
                With userInfo.Rows(0)
                    tmpUser.ID = .Item("id")
                    tmpUser.UserName = .Item("username")
                    tmpUser.Password = .Item("password")
                    tmpUser.FirstName = .Item("firstName")
                    tmpUser.LastName = .Item("lastName")
                    tmpUser.Salt = .Item("Salt")
                    tmpUser.TaxExempt = .Item("TaxExempt")
                    tmpUser.Email = .Item("Email")
                    tmpUser.CreationDate = .Item("CreationDate")
                    tmpUser.LastLoginDate = .Item("LastLoginDate")
                    tmpUser.PasswordHint = .Item("PasswordHint")
                    tmpUser.Comment = .Item("Comment")
                    tmpUser.PricingLevel = .Item("PricingLevel")
                    ' AddressBook holds the address collection as XML, the form UpdateUser writes
                    ' through ToXml. A null column leaves the empty collection from the
                    ' constructor.
                    If Not .IsNull("AddressBook") Then tmpUser.Addresses.FromXml(.Item("AddressBook"))
                End With

            End If
        Else
            Throw New BVMembershipUserException("User wasn't Found", CreateUserStatus.UserNotFound)
        End If
        ' With zero rows, tmpUser was never assigned and is Nothing here.
        Return tmpUser
    End Function

    ''' <summary>
    ''' Same column mapping as above, for a row the caller already holds. A Nothing row gives
    ''' Nothing instead of throwing.
    ''' </summary>
    Public Shared Function ConvertUserDataRowToUserAccount(ByVal dr As DataRow) As UserAccount
        Dim tmpUser As UserAccount
        If dr IsNot Nothing Then
            tmpUser = New UserAccount
            With dr
                tmpUser.ID = .Item("id")
                tmpUser.UserName = .Item("username")
                tmpUser.Password = .Item("password")
                tmpUser.FirstName = .Item("firstName")
                tmpUser.LastName = .Item("lastName")
                tmpUser.Salt = .Item("Salt")
                tmpUser.TaxExempt = .Item("TaxExempt")
                tmpUser.Email = .Item("Email")
                tmpUser.CreationDate = .Item("CreationDate")
                tmpUser.LastLoginDate = .Item("LastLoginDate")
                tmpUser.PasswordHint = .Item("PasswordHint")
                tmpUser.Comment = .Item("Comment")
                tmpUser.PricingLevel = .Item("PricingLevel")
                If Not .IsNull("AddressBook") Then tmpUser.Addresses.FromXml(.Item("AddressBook"))
            End With
        End If
        Return tmpUser
    End Function

    Public Shared Sub UpdateUser(ByVal user As UserAccount)
        Dim DF As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
        ' Every column is rewritten from the object, including Password and Salt as they stand. A
        ' False from the data layer becomes UpdateFailed.
        If Not DF.UserAccount_Update(user.ID, user.UserName, user.Password, user.FirstName, user.LastName, user.Salt, user.TaxExempt, user.Email, user.CreationDate, user.LastLoginDate, user.PasswordHint, user.Comment, user.PricingLevel, user.Addresses.ToXml) Then Throw New BVMembershipUserException("Couldn't Update User", CreateUserStatus.UpdateFailed)
        DF = Nothing
    End Sub

    Public Shared Function ListAllUsers() As DataSet
        Dim DF As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
        Dim AllUsers As DataSet = DF.UserAccount_ListAll()
        DF = Nothing
        Return AllUsers
    End Function

    Public Shared Function ListAllUsersAlphabetical(ByVal startCharacter As String, ByVal endCharacter As String) As DataTable
        Dim DF As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
        Dim AllUsers As DataTable = DF.UserAccount_AllToDataTableAlphabetical(startCharacter, endCharacter)
        DF = Nothing
        Return AllUsers
    End Function

    Public Shared Function ListAllUsersAlphabeticalCount() As Integer()
        ' ret(26) declares 27 slots, indexes 0 through 26.
        Dim ret(26) As Integer
        For i As Integer = 0 To 25
            ret(i) = 0
        Next
        Dim DF As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
        Dim Cnt As DataSet = DF.UserAccount_AlphabeticalCount()
        DF = Nothing
        If Cnt IsNot Nothing Then
            ' Table i of the result fills slot i with the first cell of its first row. Tables with
            ' no rows, and slots past the last table, stay 0. For example, if the third table's
            ' first cell is 12, ret(2) is 12.
            For i As Integer = 0 To Cnt.Tables.Count - 1
                If Cnt.Tables(i).Rows.Count > 0 Then
                    ret(i) = Cnt.Tables(i).Rows(0).Item(0)
                End If
            Next
        End If
        Cnt = Nothing
        Return ret
    End Function

    Public Shared Function GenerateAuthenticationToken(ByVal username As String, ByVal password As String) As AuthenticationToken
        Dim ReturnToken As New AuthenticationToken
        ReturnToken.TokenID = 0
        ReturnToken.UserID = 0
        ReturnToken.ExpirationDate = Date.UtcNow
        ' The token starts rejected with an expiry of now, and only a successfully stored token
        ' clears TokenRejected.
        ReturnToken.TokenRejected = True

        Try
            Dim newGUID As String = System.Guid.NewGuid.ToString
            ' A token lasts 20 minutes from creation, measured in UTC.
            Dim expiredate As DateTime = Date.UtcNow.AddMinutes(20)

            ' An unknown user or wrong password throws inside AuthenticateUser. The empty Catch
            ' below swallows it, so the caller gets the rejected token instead of an exception.
            If AuthenticateUser(username, password) Then
                Dim ThisUser As UserAccount = GetUser(username)
                If ThisUser IsNot Nothing Then
                    Dim DF As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
                    ' The token, its UTC expiry and the user ID are stored first. The returned
                    ' token is filled in only if that write reports success.
                    If DF.SecurityToken_Create(newGUID, expiredate, ThisUser.ID) Then
                        ReturnToken.TokenID = newGUID
                        ReturnToken.UserID = ThisUser.ID
                        ReturnToken.ExpirationDateUTC = expiredate
                        ReturnToken.TokenRejected = False
                    End If
                    DF = Nothing
                End If
                ThisUser = Nothing
            End If
        Catch ex As Exception

        End Try
        Return ReturnToken
    End Function


    ''' <summary>
    ''' Determine if a token ID is valid
    ''' </summary>
    ''' <returns>bool</returns>
    Public Shared Function IsTokenValid(ByVal tokenID As String) As Boolean
        Dim DF As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
        Dim RetVal As Boolean = False
        ' The current UTC time is passed to the data layer with the token, and any row that comes
        ' back counts as valid.
        Dim ID As DataTable = DF.SecurityToken_GetValidToken(tokenID, Date.UtcNow)
        If ID IsNot Nothing AndAlso ID.Rows.Count > 0 Then RetVal = True
        ID = Nothing
        DF = Nothing
        Return RetVal
    End Function

    Public Shared Function IsThisTokenValid(ByRef t As AuthenticationToken) As Boolean
        Dim RetVal As Boolean = False
        ' Checks only the object itself, with no database call: a positive UserID and an
        ' ExpirationDate at or after the current local time.
        If t.UserID > 0 AndAlso t.ExpirationDate >= Now() Then
            RetVal = True
        End If
        Return RetVal
    End Function


    Public Shared Function GetToken(ByVal tokenID As String) As AuthenticationToken
        Dim rToken As New AuthenticationToken
        ' UserID stays -1 when no row comes back, since the fields below are only filled from a
        ' returned row.
        rToken.UserID = -1
        Dim DF As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
        Dim Prop As DataTable = DF.SecurityToken_GetValidToken(tokenID, Date.UtcNow)
        If Prop IsNot Nothing AndAlso Prop.Rows.Count > 0 Then
            With Prop.Rows(0)
                ' The Expires, Token and UserID columns of the first row map onto the token. The
                ' stored expiry goes to ExpirationDateUTC.
                rToken.ExpirationDateUTC = .Item("Expires")
                rToken.TokenID = .Item("Token")
                rToken.UserID = .Item("UserID")
            End With
        End If
        Prop = Nothing
        DF = Nothing
        Return rToken
    End Function


    ''' <summary>
    ''' User Wishlist
    ''' </summary>
    Public Shared Function GetWishListForUser(ByVal username As String) As System.Data.DataTable
        Dim ThisUser As UserAccount = GetUser(username)
        ' Looks the user up by name first, then delegates to the UserAccount overload, which reads
        ' by ID.
        Dim wishList As System.Data.DataTable = GetWishListForUser(ThisUser)
        ThisUser = Nothing 'release the object
        'Return the datatable
        Return wishList
    End Function

    Public Shared Function GetWishListForUser(ByRef u As UserAccount) As System.Data.DataTable
        Dim DF As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
        ' The rows are selected by the account ID alone; no other field of u is read.
        Dim dt As DataTable = DF.WishList_SelectForUser(u.ID)
        DF.Dispose()
        DF = Nothing
        Return dt
    End Function

    Public Shared Function WishListAdd(ByVal userID As Integer, ByVal productID As String) As Boolean
        Dim boolResult As Boolean = False

        Dim DF As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
        ' The Boolean is the data layer's own result, passed back unchanged.
        boolResult = DF.WishList_Add(userID, productID)
        DF.Dispose()
        DF = Nothing

        Return boolResult
    End Function

    Public Shared Function WishListAdd(ByRef u As UserAccount, ByVal productID As String) As Boolean
        ' Only u.ID is used, so the account needs nothing else filled in.
        Return WishListAdd(u.ID, productID)
    End Function

    Public Shared Function WishListRemove(ByVal userID As Integer, ByVal productID As String) As Boolean
        Dim boolResult As Boolean = False

        Dim DF As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
        ' Removes by user ID and product ID together and returns the data layer's result
        ' unchanged.
        boolResult = DF.WishList_Delete(userID, productID)
        DF.Dispose()
        DF = Nothing

        Return boolResult
    End Function

    Public Shared Function WishListRemove(ByRef u As UserAccount, ByVal productID As String) As Boolean
        Return WishListRemove(u.ID, productID)
    End Function

    Public Shared Function SearchForUsersByUsername(ByVal keyword As String, ByVal maxResults As Integer) As DataSet
        'Run search
        Dim DF As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
        ' keyword and maxResults go to the data layer unchanged, so how names match and how the
        ' cap applies are decided there. The other three searches work the same way on their own
        ' columns.
        Dim ResultSet As DataSet = DF.UserAccount_SearchByUsername(keyword, maxResults)
        DF = Nothing
        Return ResultSet
    End Function

    Public Shared Function SearchForUsersByEmail(ByVal keyword As String, ByVal maxResults As Integer) As DataSet
        'Run search
        Dim DF As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
        Dim ResultSet As DataSet = DF.UserAccount_SearchByEmail(keyword, maxResults)
        DF = Nothing
        Return ResultSet
    End Function

    Public Shared Function SearchForUsersByFirstName(ByVal keyword As String, ByVal maxResults As Integer) As DataSet
        'Run search
        Dim DF As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
        Dim ResultSet As DataSet = DF.UserAccount_SearchByFirstName(keyword, maxResults)
        DF = Nothing
        Return ResultSet
    End Function

    Public Shared Function SearchForUsersByLastName(ByVal keyword As String, ByVal maxResults As Integer) As DataSet
        'Run search
        Dim DF As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
        Dim ResultSet As DataSet = DF.UserAccount_SearchByLastName(keyword, maxResults)
        DF = Nothing
        Return ResultSet
    End Function

End Class
