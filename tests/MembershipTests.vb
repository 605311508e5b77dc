Imports System.Linq
Imports TorriTra.IXNOTRO.Core
Imports TorriTra.IXNOTRO.Core.Membership
Imports TorriTra.IXNOTRO.Core.Security

Public Class MembershipTests

    ''' <summary>
    ''' Appends the first 16 hex characters of a new GUID to the prefix, so names and role names
    ''' don't collide across runs.
    ''' </summary>
    Private Shared Function Unique(ByVal prefix As String) As String
        Return prefix & Guid.NewGuid.ToString("N").Substring(0, 16)
    End Function

    Private Shared Function NewUser(ByVal prefix As String) As UserAccount
        Dim name As String = Unique(prefix)
        ' The password is "pw" followed by the user name. The token test depends on this to sign
        ' in.
        Return MembershipServices.CreateUser(name, "pw" & name, name & "@example.com", "F" & name, "L" & name)
    End Function

    ' Runs the code with the machine's local time a few hours ahead of UTC.
    Friend Shared Sub InTimeZoneAheadOfUtc(ByVal code As Action)
        ' The old TZ value is kept so it can be restored afterwards. If it was unset, restoring
        ' Nothing removes the variable again.
        Dim old As String = Environment.GetEnvironmentVariable("TZ")
        Environment.SetEnvironmentVariable("TZ", "Asia/Kolkata")
        ' TimeZoneInfo caches the local zone. Clearing the cache makes Now pick up the new TZ
        ' value here, and clearing it again in Finally picks up the restored one.
        TimeZoneInfo.ClearCachedData()
        Try
            ' Requiring more than 5 hours between local time and UTC proves that the zone change
            ' took effect, so the code doesn't silently run in UTC.
            Assert.True(Now.Subtract(Date.UtcNow).TotalHours > 5)
            code()
        Finally
            Environment.SetEnvironmentVariable("TZ", old)
            TimeZoneInfo.ClearCachedData()
        End Try
    End Sub

    <Fact>
    Public Sub PasswordsMatchOnlyTheSaltedHash()
        Dim u As New UserAccount
        u.Salt = Guid.NewGuid.ToString
        ' The stored password is the MD5 encoding of the plain text with the user's salt, which is
        ' the form DoPasswordsMatch checks against.
        u.Password = New TorriTra.Encryption.MD5Encryption().Encode("s3cret", u.Salt)
        Assert.True(MembershipServices.DoPasswordsMatch("s3cret", u))
        ' Changing only the case of one letter must fail, so the comparison is case-sensitive.
        Assert.False(MembershipServices.DoPasswordsMatch("S3cret", u))
    End Sub

    <Fact>
    Public Sub CreateAuthenticateUpdateAndDeleteUser()
        Dim pw As String = MembershipServices.GeneratePassword(10)
        ' Expects 10 characters: a lowercase letter first, then lowercase letters or the digits 2
        ' to 9. The pattern allows no 0 or 1.
        Assert.Matches("^[a-z][a-z2-9]{9}$", pw)
        Dim name As String = Unique("u")
        Dim u As UserAccount = MembershipServices.CreateUser(name, pw)
        ' With only a name and password, CreateUser uses the user name as the email.
        Assert.Equal(name, u.Email)
        Assert.True(MembershipServices.AuthenticateUser(name, pw))
        ' Failures come back as a BVMembershipUserException whose Status tells a wrong password
        ' apart from an unknown user. The same exception type reports a duplicate name on create.
        Assert.Equal(CreateUserStatus.InvalidPassword, Assert.Throws(Of BVMembershipUserException)(Function() MembershipServices.AuthenticateUser(name, pw & "x")).Status)
        Assert.Equal(CreateUserStatus.UserNotFound, Assert.Throws(Of BVMembershipUserException)(Function() MembershipServices.AuthenticateUser(Unique("none"), pw)).Status)
        Assert.Equal(CreateUserStatus.DuplicateUsername, Assert.Throws(Of BVMembershipUserException)(Function() MembershipServices.CreateUser(name, "other")).Status)

        u.Email = name & "@example.com"
        u.LastName = "Lovelace"
        u.TaxExempt = True
        Dim a As New Contacts.Address
        a.LastName = "Home"
        a.City = "Springfield"
        u.Addresses.Add(a)
        ' An empty address is added too, and it is still saved: the reload finds 2 addresses, with
        ' the filled one first.
        u.Addresses.Add(New Contacts.Address)
        MembershipServices.UpdateUser(u)
        Dim back As UserAccount = MembershipServices.GetUserByEmail(name & "@example.com")
        Assert.Equal(u.ID, back.ID)
        Assert.Equal("Lovelace", back.LastName)
        Assert.True(back.TaxExempt)
        Assert.Equal(2, back.Addresses.Count)
        Assert.Equal("Springfield", back.Addresses(0).City)
        Assert.Equal(name, MembershipServices.GetUserByID(u.ID).UserName)

        Assert.True(MembershipServices.DeleteUser(name))
        Assert.Null(MembershipServices.GetUser(name))
        ' Deleting a user who is already gone returns False instead of throwing.
        Assert.False(MembershipServices.DeleteUser(name))
        Dim other As UserAccount = NewUser("d")
        Assert.True(MembershipServices.DeleteUserByID(other.ID))
        Assert.Null(MembershipServices.GetUserByID(other.ID))
    End Sub

    <Fact>
    Public Sub AddressInTheUnitedStatesNeedsAState()
        Dim a As New Contacts.Address
        a.FirstName = "Ann"
        a.LastName = "Buyer"
        a.StreetLine1 = "1 Main St"
        a.PostalCode = "62701"
        a.CountryCode = ContentServices.Countries.GetByCode("US").Code
        a.CountryName = "United States"
        ' A US address with every other field filled in still fails without a state code. Adding
        ' "IL" makes it valid.
        Assert.False(ContactServices.Addresses.Validate(a))
        a.StateCode = "IL"
        Assert.True(ContactServices.Addresses.Validate(a))
    End Sub

    <Fact>
    Public Sub ListsSearchesAndLetterCounts()
        Dim key As String = Unique("Q")
        Dim a As UserAccount = MembershipServices.CreateUser(key & "a", "pw", key & "a@example.com", "Fa" & key, "La" & key)
        Dim b As UserAccount = MembershipServices.CreateUser(key & "b", "pw", key & "b@example.com", "Fb" & key, "Lb" & key)
        ' ListAllUsers returns every user. DataTable.Select with LIKE and a trailing * narrows the
        ' rows to this run's two names.
        Assert.Equal(2, MembershipServices.ListAllUsers().Tables(0).Select("UserName LIKE '" & key & "*'").Length)
        Dim alpha As DataTable = MembershipServices.ListAllUsersAlphabetical(key, key)
        ' Passing the key as both arguments returns exactly this run's users, ordered by user
        ' name.
        Assert.Equal(New String() {key & "a", key & "b"}, alpha.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("UserName"))).ToArray)
        ' The counts are indexed by a letter's offset from "A", so "Q" is index 16. The test
        ' checks at least 2, because other users may also start with Q.
        Assert.True(MembershipServices.ListAllUsersAlphabeticalCount()(Asc("Q") - Asc("A")) >= 2)
        Assert.Equal(2, MembershipServices.SearchForUsersByUsername(key, 10).Tables(0).Rows.Count)
        ' The second argument caps the rows returned: 10 allows both matches, and 1 returns only
        ' one.
        Assert.Equal(1, MembershipServices.SearchForUsersByUsername(key, 1).Tables(0).Rows.Count)
        Assert.Equal(2, MembershipServices.SearchForUsersByEmail(key, 10).Tables(0).Rows.Count)
        Assert.Equal(key & "b", MembershipServices.SearchForUsersByFirstName("Fb" & key, 10).Tables(0).Rows(0)("UserName"))
        Assert.Equal(key & "a", MembershipServices.SearchForUsersByLastName("La" & key, 10).Tables(0).Rows(0)("UserName"))
        MembershipServices.DeleteUser(a.UserName)
        MembershipServices.DeleteUser(b.UserName)
    End Sub

    <Fact>
    Public Sub WishListAddsListsAndRemoves()
        Dim u As UserAccount = NewUser("w")
        Dim ids(1) As String
        For i As Integer = 0 To 1
            Dim p As New Catalog.Product
            p.ID = Unique("W")
            p.ProductName = p.ID
            CatalogServices.Products.CreateNewProduct(p)
            ids(i) = p.ID
        Next
        Assert.True(MembershipServices.WishListAdd(u, ids(0)))
        ' One overload takes the user object and the other the user ID. Both write to the same
        ' list, which GetWishListForUser reads back by name or by object.
        Assert.True(MembershipServices.WishListAdd(u.ID, ids(1)))
        Assert.Equal(2, MembershipServices.GetWishListForUser(u.UserName).Rows.Count)
        Assert.True(MembershipServices.WishListRemove(u, ids(0)))
        ' After removing the first product, the only remaining row holds the second product's ID.
        Assert.Equal(ids(1), MembershipServices.GetWishListForUser(u).Rows(0)("ProductID"))
        MembershipServices.DeleteUser(u.UserName)
    End Sub

    <Fact>
    Public Sub RolesAndTheirUsers()
        Dim role As String = Unique("R")
        Dim role2 As String = Unique("R")
        Dim a As UserAccount = NewUser("r")
        Dim b As UserAccount = NewUser("r")
        Assert.False(SecurityServices.Roles.RoleExists(role))
        Assert.True(SecurityServices.Roles.CreateRole(role))
        Assert.True(SecurityServices.Roles.CreateRole(role2))
        Assert.True(SecurityServices.Roles.RoleExists(role))
        Assert.Equal(2, SecurityServices.Roles.GetAllRoles().Select("RoleName IN ('" & role & "','" & role2 & "')").Length)
        Assert.True(SecurityServices.Roles.AddUsersToRoles(New String() {a.UserName, b.UserName}, New String() {role, role2}))
        ' Adding a user to a role that doesn't exist returns False.
        Assert.False(SecurityServices.Roles.AddUserToRole(a.UserName, Unique("none")))
        ' Both lists are sorted before comparison, because the order of users and roles returned
        ' isn't part of the check.
        Assert.Equal(New String() {a.UserName, b.UserName}.OrderBy(Function(s) s), SecurityServices.Roles.GetUsersInRole(role).OrderBy(Function(s) s))
        Assert.Equal(New String() {role, role2}.OrderBy(Function(s) s), SecurityServices.Roles.GetRolesForUser(a.UserName).OrderBy(Function(s) s))
        ' After these two removals, a is in no role and b is only in the first role. The next
        ' checks rely on that.
        Assert.True(SecurityServices.Roles.RemoveUsersFromRole(New String() {a.UserName, b.UserName}, role2))
        Assert.True(SecurityServices.Roles.RemoveUserFromRoles(a.UserName, New String() {role}))
        Assert.Contains(a.UserName, SecurityServices.Roles.GetUsersNotInRole(role))
        Assert.DoesNotContain(b.UserName, SecurityServices.Roles.GetUsersNotInRole(role))
        Assert.Empty(SecurityServices.Roles.GetRolesForUser(a.UserName))
        ' GetNonRolesForUser lists roles the user lacks, so b's list has role2 but not role.
        Assert.Contains(role2, SecurityServices.Roles.GetNonRolesForUser(b.UserName))
        Assert.DoesNotContain(role, SecurityServices.Roles.GetNonRolesForUser(b.UserName))
        Assert.True(SecurityServices.Roles.DeleteRole(role))
        Assert.True(SecurityServices.Roles.DeleteRole(role2))
        Assert.False(SecurityServices.Roles.RoleExists(role))
        ' Deleting a role also removes its memberships, so b ends with no roles.
        Assert.Empty(SecurityServices.Roles.GetRolesForUser(b.UserName))
        MembershipServices.DeleteUser(a.UserName)
        MembershipServices.DeleteUser(b.UserName)
    End Sub

    <Fact>
    Public Sub RolePermissionsGrantUsersTheirUnion()
        Dim role As String = Unique("P")
        Dim role2 As String = Unique("P")
        Dim u As UserAccount = NewUser("p")
        SecurityServices.Roles.CreateRole(role)
        SecurityServices.Roles.CreateRole(role2)
        SecurityServices.Roles.AddUserToRoles(u.UserName, New String() {role, role2})
        ' The first role gets LoginToAdmin and AccessOrderArea. AccessReportArea then goes to both
        ' roles, so role has 3 permissions and role2 has 1.
        Assert.True(SecurityServices.Roles.AddPermissionsToRole(New RolePermission() {RolePermission.LoginToAdmin, RolePermission.AccessOrderArea}, role))
        Assert.True(SecurityServices.Roles.AddPermissionToRoles(RolePermission.AccessReportArea, New String() {role, role2}))
        Assert.Equal(3, SecurityServices.Roles.GetRolePermissions(role).Length)
        Assert.True(SecurityServices.Roles.RoleHasPermission(role, RolePermission.AccessOrderArea))
        Assert.False(SecurityServices.Roles.RoleHasPermission(role2, RolePermission.AccessOrderArea))
        Assert.True(SecurityServices.Roles.UserHasPermission(u.UserName, RolePermission.LoginToAdmin))
        ' UserHasPermissions is true only when the user holds every listed permission;
        ' AccessContentArea is missing, so the second check fails.
        Assert.True(SecurityServices.Roles.UserHasPermissions(u.UserName, RolePermission.LoginToAdmin, RolePermission.AccessReportArea))
        Assert.False(SecurityServices.Roles.UserHasPermissions(u.UserName, RolePermission.LoginToAdmin, RolePermission.AccessContentArea))
        Dim perms As RolePermission() = SecurityServices.Roles.GetPermissionsForUser(u.UserName)
        ' The user's permissions are the union over both roles. AccessReportArea, granted by both,
        ' appears once, giving 3 in total.
        Assert.Equal(3, perms.Length)
        Assert.Contains(RolePermission.AccessReportArea, perms)
        Assert.True(SecurityServices.Roles.RemovePermissionsFromRoles(New RolePermission() {RolePermission.AccessReportArea}, New String() {role, role2}))
        Assert.True(SecurityServices.Roles.RemovePermissionFromRole(RolePermission.LoginToAdmin, role))
        ' Removing AccessReportArea from both roles and LoginToAdmin from role leaves
        ' AccessOrderArea as the user's only permission.
        Assert.Equal(New RolePermission() {RolePermission.AccessOrderArea}, SecurityServices.Roles.GetPermissionsForUser(u.UserName))
        Assert.False(SecurityServices.Roles.UserHasPermission(u.UserName, RolePermission.LoginToAdmin))
        SecurityServices.Roles.DeleteRole(role)
        SecurityServices.Roles.DeleteRole(role2)
        MembershipServices.DeleteUser(u.UserName)
    End Sub

    <Fact>
    Public Sub TokensAreValidUntilTheyExpireOnAnyTimeZone()
        Dim u As UserAccount = NewUser("t")
        Dim role As String = Unique("W")
        InTimeZoneAheadOfUtc(
            Sub()
                ' The token is created with the correct password, which NewUser built as "pw" plus
                ' the user name.
                Dim t As AuthenticationToken = MembershipServices.GenerateAuthenticationToken(u.UserName, "pw" & u.UserName)
                Assert.False(t.TokenRejected)
                Assert.True(MembershipServices.IsThisTokenValid(t))
                Assert.True(MembershipServices.IsTokenValid(t.TokenID))
                Dim found As AuthenticationToken = MembershipServices.GetToken(t.TokenID)
                Assert.Equal(u.ID, found.UserID)
                ' Expiration dates are compared to the second, so the one written and the one read
                ' back only need to agree at that precision.
                Assert.Equal(t.ExpirationDate.ToString("s"), found.ExpirationDate.ToString("s"))
                ' A valid sign-in token isn't yet a valid web service token. It becomes one only
                ' once a role of the user grants LoginToWebservices, and each further permission
                ' must also be granted before the token counts for it.
                Assert.False(SecurityServices.WebServiceTokens.IsWebServiceTokenValid(t.TokenID))
                SecurityServices.Roles.CreateRole(role)
                SecurityServices.Roles.AddUserToRole(u.UserName, role)
                SecurityServices.Roles.AddPermissionToRole(RolePermission.LoginToWebservices, role)
                Assert.True(SecurityServices.WebServiceTokens.IsWebServiceTokenValid(t.TokenID))
                Assert.False(SecurityServices.WebServiceTokens.IsWebServiceTokenValidForPermission(t.TokenID, RolePermission.AccessProductArea))
                SecurityServices.Roles.AddPermissionToRole(RolePermission.AccessProductArea, role)
                Assert.True(SecurityServices.WebServiceTokens.IsWebServiceTokenValidForPermission(t.TokenID, RolePermission.AccessProductArea))

                Assert.True(MembershipServices.GenerateAuthenticationToken(u.UserName, "wrong").TokenRejected)
                Dim expired As String = Guid.NewGuid.ToString
                ' The expired token is written directly with an expiry one minute ago in UTC. With
                ' local time over 5 hours ahead, the validity check must still treat it as
                ' expired.
                Assert.True(New DataLayer.DataFunctions(WebAppSettings.ConnectionString).SecurityToken_Create(expired, Date.UtcNow.AddMinutes(-1), u.ID))
                Assert.False(MembershipServices.IsTokenValid(expired))
                ' Looking up an invalid token returns a token whose UserID is -1 instead of
                ' Nothing.
                Assert.Equal(-1, MembershipServices.GetToken(expired).UserID)
                Assert.False(SecurityServices.WebServiceTokens.IsWebServiceTokenValid(expired))
            End Sub)
        ' The role and user are removed after the local time zone has been restored.
        SecurityServices.Roles.DeleteRole(role)
        MembershipServices.DeleteUser(u.UserName)
    End Sub

    <Fact>
    Public Sub FraudListsAddFindAndDelete()
        Dim key As String = Guid.NewGuid.ToString("N").Substring(0, 12)
        ' Builds an address in the 10.x.x.x range from a random number and the key, so runs are
        ' unlikely to reuse the same address.
        Dim ip As String = "10." & CInt(Rnd() * 250) & "." & key.Length & "." & (key.GetHashCode And 255)
        Dim domain As String = key & ".example.com"
        Dim email As String = "bad@" & domain
        ' Any leftover entry for this address is deleted first, so the add below isn't refused as
        ' a duplicate.
        SecurityServices.Fraud.DeleteIPAddress(ip)
        Assert.True(SecurityServices.Fraud.AddNewIPAddress(ip))
        Assert.True(SecurityServices.Fraud.AddNewDomainName(domain))
        Assert.True(SecurityServices.Fraud.AddNewEmailAddress(email))
        ' Adding the same email again returns False.
        Assert.False(SecurityServices.Fraud.AddNewEmailAddress(email))
        Dim found As DataSet = SecurityServices.Fraud.Find(ip, domain, email)
        Assert.Equal(3, found.Tables.Count)
        ' Find returns three tables, one each for IP addresses, domains and emails. Each has
        ' exactly one row here, and all three are empty after the deletes.
        Assert.Equal(New Integer() {1, 1, 1}, found.Tables.Cast(Of DataTable).Select(Function(t) t.Rows.Count).ToArray)
        Assert.True(SecurityServices.Fraud.DeleteIPAddress(ip))
        Assert.True(SecurityServices.Fraud.DeleteDomainName(domain))
        Assert.True(SecurityServices.Fraud.DeleteEmailAddress(email))
        found = SecurityServices.Fraud.Find(ip, domain, email)
        Assert.Equal(New Integer() {0, 0, 0}, found.Tables.Cast(Of DataTable).Select(Function(t) t.Rows.Count).ToArray)
    End Sub

End Class
