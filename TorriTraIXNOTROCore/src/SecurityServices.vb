' SecurityServices groups static security helpers into nested classes that cannot be instantiated:
' web service token checks, role and permission management, and a fraud ban list. Each data
' operation creates its own DataFunctions from WebAppSettings.ConnectionString, makes one call and
' disposes it, so no state is shared between calls. Permission checks are layered. The token
' checks call Roles.UserHasPermission or UserHasPermissions, which load the user's roles through
' GetRolesForUser and test each role with RoleHasPermission, which reloads that role's permissions
' through GetRolePermissions. The bulk add and remove methods only loop over their single-item
' versions, so each pair of items costs one database round trip.
Option Explicit On
Option Strict On

#Region " Imports "
Imports System.Data
Imports TorriTra.IXNOTRO.Core.Exceptions
Imports TorriTra.IXNOTRO.Core.Handlers
Imports TorriTra.IXNOTRO.Core.Diagnostics
Imports TorriTra.IXNOTRO.Core.Security
Imports TorriTra.IXNOTRO.DataLayer
Imports TorriTra.Utilities

Imports System.Data.SqlClient
#End Region

Public NotInheritable Class SecurityServices

    ' <summary>
    ' The SecurityServices supplies utility methods for working with security including
    ' Users, Roles, Permissions Personal Information and also Fraud detection.
    ' </summary>

#Region " Constructors "
    ' <summary>
    '    The private empty constructor prevents instantiation of this class.
    ' </summary>
    Private Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "WebServiceTokens"
    ''' <summary>
    ''' Both token checks apply the same gate: a live token, an existing user and the
    ''' LoginToWebservices permission. The second check also requires one extra permission.
    ''' </summary>
    Public NotInheritable Class WebServiceTokens

        Private Sub New()
        End Sub


        ''' <summary>
        ''' Returns True only when the token maps to a positive user ID, has not expired, resolves
        ''' to a user account and that user holds LoginToWebservices through any of their roles.
        ''' Every other outcome leaves the result False.
        ''' </summary>
        Public Shared Function IsWebServiceTokenValid(ByVal tokenID As String) As Boolean
            Dim _success As Boolean = False
            Dim _token As Membership.AuthenticationToken = MembershipServices.GetToken(tokenID)
            ' The comparison uses >= against local Date.Now, so a token whose expiration equals
            ' the current instant still passes. A UserID of zero or below skips the user lookup
            ' entirely.
            If (_token.UserID > 0 AndAlso _token.ExpirationDate >= Date.Now) Then
                Dim _user As Membership.UserAccount = MembershipServices.GetUserByID(_token.UserID)
                If Not (_user Is Nothing) Then
                    ' The permission is found through the user's roles by UserName, not by the
                    ' token's user ID, so role membership is keyed on the name.
                    If SecurityServices.Roles.UserHasPermission(_user.UserName, RolePermission.LoginToWebservices) Then
                        _success = True
                    End If
                End If
                _user = Nothing
            End If
            _token = Nothing
            Return _success
        End Function


        ''' <summary>
        ''' Passes LoginToWebservices and the requested permission together to UserHasPermissions,
        ''' which needs every listed permission. Example: if the user's roles grant
        ''' LoginToWebservices but not the requested one, the result is False. Passing
        ''' LoginToWebservices itself makes this the same as IsWebServiceTokenValid.
        ''' </summary>
        Public Shared Function IsWebServiceTokenValidForPermission(ByVal tokenID As String, ByVal permission As RolePermission) As Boolean
            Dim _success As Boolean = False
            Dim _token As Membership.AuthenticationToken = MembershipServices.GetToken(tokenID)
            If (_token.UserID > 0 AndAlso _token.ExpirationDate >= Date.Now) Then
                Dim _user As Membership.UserAccount = MembershipServices.GetUserByID(_token.UserID)
                If Not (_user Is Nothing) Then
                    If SecurityServices.Roles.UserHasPermissions(_user.UserName, RolePermission.LoginToWebservices, permission) Then
                        _success = True
                    End If
                End If
                _user = Nothing
            End If
            _token = Nothing
            Return _success
        End Function

    End Class

#End Region

#Region " Roles "
    Public NotInheritable Class Roles
        '<summary>
        ' This class supplies the Role Management functions.
        '</summary>

        Private Sub New()
            '<summary>
            ' The private empty constructor prevents instantiation of this class.
            '</summary>
        End Sub


        ''' <summary>
        ''' Never returns Nothing. A Nothing result from the data layer is replaced by an empty
        ''' DataTable named "Roles", so callers can bind or iterate it directly.
        ''' </summary>
        Public Shared Function GetAllRoles() As System.Data.DataTable
            Dim _dbFunctions As New DataFunctions(WebAppSettings.ConnectionString)

            Dim _result As DataTable = _dbFunctions.Role_GetAllRoles()
            If _result Is Nothing Then
                _result = New DataTable("Roles")
            End If

            ' A DataTable keeps its rows in memory, so the returned table stays usable after the
            ' DataFunctions is disposed.
            _dbFunctions.Dispose()
            _dbFunctions = Nothing

            Return _result
        End Function

        Public Shared Function RoleExists(ByVal roleName As String) As Boolean
            Dim _dbFunctions As New DataFunctions(WebAppSettings.ConnectionString)

            Dim _success As Boolean = False
            _success = _dbFunctions.Role_Exists(roleName)

            _dbFunctions.Dispose()
            _dbFunctions = Nothing

            Return _success
        End Function


        ''' <summary>
        ''' Returns True whenever it returns at all. A False from the data layer is turned into a
        ''' GarbeTorCreateObjectException, so callers must handle the exception rather than test the
        ''' result.
        ''' </summary>
        Public Shared Function CreateRole(ByVal roleName As String) As Boolean
            Dim _dbFunctions As New DataFunctions(WebAppSettings.ConnectionString)

            Dim _success As Boolean = False
            _success = _dbFunctions.Role_Create(roleName)

            _dbFunctions.Dispose()
            _dbFunctions = Nothing

            ' The throw comes after Dispose, so the data object is released on this failure path
            ' too.
            If Not _success Then
                Throw New GarbeTorCreateObjectException("Couldn't create new Role")
            End If

            Return _success
        End Function

        ''' <summary>
        ''' Works the other way from CreateRole: any exception from Role_Delete is caught and
        ''' reported as False, and the data call's own return value is not inspected. True therefore
        ''' means only that no exception was raised. The Finally block disposes the data object in
        ''' both cases.
        ''' </summary>
        Public Shared Function DeleteRole(ByVal roleName As String) As Boolean
            Dim _success As Boolean = True

            Dim _dbFunctions As New DataFunctions(WebAppSettings.ConnectionString)
            Try
                _dbFunctions.Role_Delete(roleName)
            Catch ex As Exception
                _success = False
            Finally
                _dbFunctions.Dispose()
                _dbFunctions = Nothing
            End Try

            Return _success
        End Function

        ''' <summary>
        ''' Returns the data layer's result unchanged. The bulk add methods below build on this
        ''' call.
        ''' </summary>
        Public Shared Function AddUserToRole(ByVal userName As String, ByVal roleName As String) As Boolean
            Dim _dbFunctions As New DataFunctions(WebAppSettings.ConnectionString)

            Dim _success As Boolean = False
            _success = _dbFunctions.Role_AddUserToRole(userName, roleName)

            _dbFunctions.Dispose()
            _dbFunctions = Nothing

            Return _success
        End Function


        ''' <summary>
        ''' All bulk methods follow one rule: they try every item even after a failure and return
        ''' False if any single call returned False. An empty array performs no calls and returns
        ''' True, and a Nothing array is not accepted because Length is read directly.
        ''' </summary>
        Public Shared Function AddUserToRoles(ByVal userName As String, ByVal roleNames() As String) As Boolean
            Dim _success As Boolean = True
            For _ctr As Integer = 0 To roleNames.Length - 1
                If Not AddUserToRole(userName, roleNames(_ctr)) Then
                    _success = False
                End If
            Next
            Return _success
        End Function

        Public Shared Function AddUsersToRole(ByVal userNames() As String, ByVal roleName As String) As Boolean
            Dim _success As Boolean = True
            For _ctr As Integer = 0 To userNames.Length - 1
                If Not AddUserToRole(userNames(_ctr), roleName) Then
                    _success = False
                End If
            Next
            Return _success
        End Function

        ''' <summary>
        ''' Covers every user and role pair through AddUserToRoles. Example: two users and three
        ''' roles make six AddUserToRole calls, each opening and disposing its own DataFunctions.
        ''' </summary>
        Public Shared Function AddUsersToRoles(ByVal userNames() As String, ByVal roleNames() As String) As Boolean
            Dim _success As Boolean = True
            For _ctr As Integer = 0 To userNames.Length - 1
                If Not AddUserToRoles(userNames(_ctr), roleNames) Then
                    _success = False
                End If
            Next
            Return _success
        End Function


        ''' <summary>
        ''' Returns the data layer's result unchanged. The bulk remove methods below build on this
        ''' call.
        ''' </summary>
        Public Shared Function RemoveUserFromRole(ByVal userName As String, ByVal roleName As String) As Boolean
            Dim _dbFunctions As New DataFunctions(WebAppSettings.ConnectionString)

            Dim _success As Boolean = False
            _success = _dbFunctions.Role_RemoveUserFromRole(userName, roleName)

            _dbFunctions.Dispose()
            _dbFunctions = Nothing

            Return _success
        End Function


        Public Shared Function RemoveUserFromRoles(ByVal userName As String, ByVal roleNames() As String) As Boolean
            Dim _success As Boolean = True
            For _ctr As Integer = 0 To roleNames.Length - 1
                If Not RemoveUserFromRole(userName, roleNames(_ctr)) Then
                    _success = False
                End If
            Next
            Return _success
        End Function

        Public Shared Function RemoveUsersFromRole(ByVal userNames() As String, ByVal roleName As String) As Boolean
            Dim _success As Boolean = True
            For _ctr As Integer = 0 To userNames.Length - 1
                If Not RemoveUserFromRole(userNames(_ctr), roleName) Then
                    _success = False
                End If
            Next
            Return _success
        End Function


        ''' <summary>
        ''' Covers every user and role pair through RemoveUserFromRoles, with the same keep-going
        ''' rule as the add methods.
        ''' </summary>
        Public Shared Function RemoveUsersFromRoles(ByVal userNames() As String, ByVal roleNames() As String) As Boolean
            Dim _success As Boolean = True
            For _ctr As Integer = 0 To userNames.Length - 1
                If Not RemoveUserFromRoles(userNames(_ctr), roleNames) Then
                    _success = False
                End If
            Next
            Return _success
        End Function

        ''' <summary>
        ''' Returns Nothing, not an empty array, when the data layer returns Nothing. Otherwise the
        ''' table is converted by Translators.DataTableToArray after the data object has been
        ''' disposed.
        ''' </summary>
        Public Shared Function GetRolesForUser(ByVal userName As String) As String()
            Dim _dbFunctions As New DataFunctions(WebAppSettings.ConnectionString)

            Dim _result As DataTable = _dbFunctions.Role_GetRolesForUser(userName)

            _dbFunctions.Dispose()
            _dbFunctions = Nothing

            If _result Is Nothing Then
                Return Nothing
            Else
                Return Translators.DataTableToArray(_result)
            End If
        End Function

        ''' <summary>
        ''' Follows the same pattern as GetRolesForUser: Nothing passes through as Nothing, and any
        ''' table goes through Translators.DataTableToArray.
        ''' </summary>
        Public Shared Function GetNonRolesForUser(ByVal userName As String) As String()
            Dim _dbFunctions As New DataFunctions(WebAppSettings.ConnectionString)

            Dim _result As DataTable = _dbFunctions.Role_GetNonRolesForUser(userName)

            _dbFunctions.Dispose()
            _dbFunctions = Nothing

            If _result Is Nothing Then
                Return Nothing
            Else
                Return Translators.DataTableToArray(_result)
            End If

        End Function

        ''' <summary>
        ''' Follows the same pattern for the members of one role. Nothing means the data layer
        ''' returned no table.
        ''' </summary>
        Public Shared Function GetUsersInRole(ByVal roleName As String) As String()
            Dim _dbFunctions As New DataFunctions(WebAppSettings.ConnectionString)

            Dim _result As DataTable = _dbFunctions.Role_GetUsersInRole(roleName)

            _dbFunctions.Dispose()
            _dbFunctions = Nothing

            If _result Is Nothing Then
                Return Nothing
            Else
                Return Translators.DataTableToArray(_result)
            End If
        End Function

        Public Shared Function GetUsersNotInRole(ByVal roleName As String) As String()
            Dim _dbFunctions As New DataFunctions(WebAppSettings.ConnectionString)

            Dim _result As DataTable = _dbFunctions.Role_GetUsersNotInRole(roleName)

            _dbFunctions.Dispose()
            _dbFunctions = Nothing

            If _result Is Nothing Then
                Return Nothing
            Else
                Return Translators.DataTableToArray(_result)
            End If

        End Function

        ''' <summary>
        ''' Reads the PermissionID column of each row as a RolePermission. The result is Nothing
        ''' when the data layer returns Nothing and a zero-length array when the table has no rows.
        ''' </summary>
        Public Shared Function GetRolePermissions(ByVal roleName As String) As RolePermission()
            Dim _result As RolePermission()
            Dim _dbFunctions As New DataFunctions(WebAppSettings.ConnectionString)
            Dim _dt As DataTable = _dbFunctions.Role_GetRolePermissions(roleName)
            If Not _dt Is Nothing Then
                ' Sizing to Rows.Count - 1 gives one slot per row. Example: 3 rows give indexes 0
                ' to 2, and 0 rows give an empty array because VB treats an upper bound of -1 as
                ' zero length.
                ReDim _result(_dt.Rows.Count - 1)
                For i As Integer = 0 To _dt.Rows.Count - 1
                    ' The value is cast to the enum without a range check, so an ID with no named
                    ' member is still kept as a numeric RolePermission.
                    _result(i) = CType(_dt.Rows(i)("PermissionID"), RolePermission)
                Next
            End If
            _dbFunctions.Dispose()
            _dbFunctions = Nothing
            Return _result
        End Function


        Public Shared Function AddPermissionToRole(ByVal permission As RolePermission, ByVal roleName As String) As Boolean
            Dim _dbFunctions As New DataFunctions(WebAppSettings.ConnectionString)

            Dim _success As Boolean = False
            ' The permission goes to the data layer as its Int32 value, and the data call takes
            ' roleName first even though this method takes the permission first.
            _success = _dbFunctions.Role_AddPermissionToRole(roleName, CType(permission, Int32))

            _dbFunctions.Dispose()
            _dbFunctions = Nothing

            Return _success

        End Function


        Public Shared Function AddPermissionsToRole(ByVal permissions As RolePermission(), ByVal roleName As String) As Boolean
            Dim _success As Boolean = True
            For _ctr As Integer = 0 To permissions.Length - 1
                If Not AddPermissionToRole(permissions(_ctr), roleName) Then
                    _success = False
                End If
            Next
            Return _success
        End Function

        Public Shared Function AddPermissionToRoles(ByVal permission As RolePermission, ByVal roleNames() As String) As Boolean
            Dim _success As Boolean = True
            For _ctr As Integer = 0 To roleNames.Length - 1
                If Not AddPermissionToRole(permission, roleNames(_ctr)) Then
                    _success = False
                End If
            Next
            Return _success
        End Function

        ''' <summary>
        ''' Loops over roles and adds the whole permission set to each one. Example: two permissions
        ''' and three roles make six AddPermissionToRole calls.
        ''' </summary>
        Public Shared Function AddPermissionsToRoles(ByVal permissions As RolePermission(), ByVal roleNames() As String) As Boolean
            Dim _success As Boolean = True
            For _ctr As Integer = 0 To roleNames.Length - 1
                If Not AddPermissionsToRole(permissions, roleNames(_ctr)) Then
                    _success = False
                End If
            Next
            Return _success
        End Function


        ''' <summary>
        ''' Returns the data layer's result unchanged, with the permission passed as its Int32
        ''' value.
        ''' </summary>
        Public Shared Function RemovePermissionFromRole(ByVal permission As RolePermission, ByVal roleName As String) As Boolean
            Dim _dbFunctions As New DataFunctions(WebAppSettings.ConnectionString)

            Dim _success As Boolean = False
            _success = _dbFunctions.Role_RemovePermissionFromRole(roleName, CType(permission, Int32))

            _dbFunctions.Dispose()
            _dbFunctions = Nothing

            Return _success
        End Function


        Public Shared Function RemovePermissionsFromRole(ByVal permissions As RolePermission(), ByVal roleName As String) As Boolean
            Dim _success As Boolean = True
            For _ctr As Integer = 0 To permissions.Length - 1
                If Not RemovePermissionFromRole(permissions(_ctr), roleName) Then
                    _success = False
                End If
            Next
            Return _success
        End Function


        Public Shared Function RemovePermissionFromRoles(ByVal permission As RolePermission, ByVal roleNames() As String) As Boolean
            Dim _success As Boolean = True
            For _ctr As Integer = 0 To roleNames.Length - 1
                If Not RemovePermissionFromRole(permission, roleNames(_ctr)) Then
                    _success = False
                End If
            Next
            Return _success
        End Function

        ''' <summary>
        ''' Loops over roles and removes the whole permission set from each one, returning False if
        ''' any single removal returned False.
        ''' </summary>
        Public Shared Function RemovePermissionsFromRoles(ByVal permissions As RolePermission(), ByVal roleNames() As String) As Boolean
            Dim _success As Boolean = True
            For _ctr As Integer = 0 To roleNames.Length - 1
                If Not RemovePermissionsFromRole(permissions, roleNames(_ctr)) Then
                    _success = False
                End If
            Next
            Return _success
        End Function


        ''' <summary>
        ''' Grants the permission if any one of the user's roles has it, and stops at the first
        ''' match. The role list is fetched once, then each role's permissions are loaded again per
        ''' role. Any exception, including one from reading Length when GetRolesForUser returns
        ''' Nothing, denies access by returning False.
        ''' </summary>
        Public Shared Function UserHasPermission(ByVal userName As String, ByVal permission As RolePermission) As Boolean
            Dim _success As Boolean = False
            Try
                Dim _roles() As String = SecurityServices.Roles.GetRolesForUser(userName)
                For _index As Integer = 0 To _roles.Length - 1
                    If SecurityServices.Roles.RoleHasPermission(_roles(_index), permission) Then
                        _success = True
                        Exit For
                    End If
                Next
            Catch ex As Exception
                '	something went wrong. Do not allow
                _success = False
            End Try
            Return _success
        End Function

        ''' <summary>
        ''' returns true if user has all of the permissions passed
        ''' </summary>
        Public Shared Function UserHasPermissions(ByVal userName As String, ByVal ParamArray permissions() As RolePermission) As Boolean
            ' Starts at True and checks every permission without stopping at the first failure, so
            ' each entry costs a full UserHasPermission lookup. An empty ParamArray returns True.
            ' Example: permissions A and B where only A is granted give True and then False, so
            ' the result is False.
            Dim _success As Boolean = True
            Try
                For _ctr As Integer = 0 To permissions.Length - 1
                    If Not SecurityServices.Roles.UserHasPermission(userName, permissions(_ctr)) Then
                        _success = False
                    End If
                Next
            Catch ex As Exception
                '	something went wrong. Do not allow
                _success = False
            End Try
            Return _success
        End Function

        ''' <summary>
        ''' Returns True only on an exact enum match in the role's stored permissions. A Nothing
        ''' list, an empty list or any exception gives False.
        ''' </summary>
        Public Shared Function RoleHasPermission(ByVal roleName As String, ByVal permission As RolePermission) As Boolean
            Dim _success As Boolean = False
            Try
                Dim _permissions() As RolePermission = SecurityServices.Roles.GetRolePermissions(roleName)
                If Not _permissions Is Nothing Then
                    For _index As Integer = 0 To _permissions.Length - 1
                        If _permissions(_index) = permission Then
                            _success = True
                            Exit For
                        End If
                    Next
                End If
            Catch ex As Exception
                '	Won't work if error
                _success = False
            End Try
            Return _success
        End Function

        ''' <summary>
        ''' Builds the union of permissions across all the user's roles, in the order first seen.
        ''' Example: roles granting {1, 2} and {2, 3} give {1, 2, 3}, because ArrayList.Contains
        ''' skips the repeated 2.
        ''' </summary>
        Public Shared Function GetPermissionsForUser(ByVal userName As String) As RolePermission()
            Dim roles() As String = SecurityServices.Roles.GetRolesForUser(userName)
            Dim permissions() As RolePermission
            Dim result As New ArrayList
            For i As Integer = 0 To roles.Length - 1
                permissions = GetRolePermissions(roles(i))
                For j As Integer = 0 To permissions.Length - 1
                    If result.Contains(permissions(j)) = False Then
                        result.Add(permissions(j))
                    End If
                Next
                permissions = Nothing
            Next
            ' Sized to Count - 1, so a user whose roles grant nothing gets a zero-length array
            ' rather than Nothing.
            Dim permResult(result.Count - 1) As RolePermission
            result.CopyTo(permResult, 0)
            Return permResult
        End Function
    End Class

#End Region

#Region " Fraud "
    ''' <summary>
    ''' Each ban list method opens one DataFunctions, makes a single data call, disposes it and
    ''' returns the data layer's Boolean unchanged.
    ''' </summary>
    Public NotInheritable Class Fraud
        '<summary>
        ' This class supplies the Fraud Management functions.
        '</summary>

        Private Sub New()
            '<summary>
            ' The private empty constructor prevents instantiation of this class.
            '</summary>
        End Sub

        Public Shared Function AddNewEmailAddress(ByVal emailAddress As String) As Boolean
            '<summary>
            ' Adds a new email address to the list of banned email addresses
            '</summary>
            Dim _dbFunctions As New DataFunctions(WebAppSettings.ConnectionString)

            Dim _success As Boolean = False
            ' Returns whatever Fraud_AddNewEmail reports. The address is passed as given, with no
            ' trimming or case change here.
            _success = _dbFunctions.Fraud_AddNewEmail(emailAddress)

            _dbFunctions.Dispose()
            _dbFunctions = Nothing

            Return _success
        End Function


        Public Shared Function DeleteEmailAddress(ByVal emailAddress As String) As Boolean
            '<summary>
            ' Deletes an email address from the list of banned email addresses
            '</summary>
            Dim _dbFunctions As New DataFunctions(WebAppSettings.ConnectionString)

            Dim _success As Boolean = False
            _success = _dbFunctions.Fraud_DeleteEmail(emailAddress)

            _dbFunctions.Dispose()
            _dbFunctions = Nothing

            Return _success
        End Function


        Public Shared Function AddNewIPAddress(ByVal ipAddress As String) As Boolean
            '<summary>
            ' Adds a new IP address to the list of banned IP addresses
            '</summary>
            Dim _dbFunctions As New DataFunctions(WebAppSettings.ConnectionString)

            Dim _success As Boolean = False
            _success = _dbFunctions.Fraud_AddNewIPAddress(ipAddress)

            _dbFunctions.Dispose()
            _dbFunctions = Nothing

            Return _success
        End Function


        Public Shared Function DeleteIPAddress(ByVal ipAddress As String) As Boolean
            '<summary>
            ' Deletes an IP address from the list of banned IP addresses
            '</summary>
            Dim _dbFunctions As New DataFunctions(WebAppSettings.ConnectionString)

            Dim _success As Boolean = False
            ' Returns whatever Fraud_DeleteIP reports. The address is passed as given.
            _success = _dbFunctions.Fraud_DeleteIP(ipAddress)

            _dbFunctions.Dispose()
            _dbFunctions = Nothing

            Return _success
        End Function


        Public Shared Function AddNewDomainName(ByVal domainName As String) As Boolean
            '<summary>
            ' Adds a new domain name to the list of banned domain names
            '</summary>
            Dim _dbFunctions As New DataFunctions(WebAppSettings.ConnectionString)

            Dim _success As Boolean = False
            _success = _dbFunctions.Fraud_AddNewDomain(domainName)

            _dbFunctions.Dispose()
            _dbFunctions = Nothing

            Return _success
        End Function


        Public Shared Function DeleteDomainName(ByVal domainName As String) As Boolean
            '<summary>
            ' Deletes a domain name from the list of banned domain names
            '</summary>
            Dim _dbFunctions As New DataFunctions(WebAppSettings.ConnectionString)

            Dim _success As Boolean = False
            _success = _dbFunctions.Fraud_DeleteDomain(domainName)

            _dbFunctions.Dispose()
            _dbFunctions = Nothing

            Return _success
        End Function


        ''' <summary>
        ''' Never returns Nothing: a Nothing result from Fraud_CheckFind becomes an empty DataSet,
        ''' so callers can test its table count without a null check.
        ''' </summary>
        Public Shared Function Find(ByVal ipAddress As String, ByVal domainName As String, ByVal emailAddress As String) As DataSet
            '<summary>
            ' Gets all the information from the Ban table of the database filtered with
            ' the IP Address, Domain Name and Email Address.
            '</summary>
            '<remarks>
            ' Can be used to log incoming information and check in the entire database of IPs, domains 
            ' and email addresses to see if something matches a banned address or ban name.
            '</remarks>
            Dim _dbFunctions As New DataFunctions(WebAppSettings.ConnectionString)

            Dim _result As DataSet = _dbFunctions.Fraud_CheckFind(ipAddress, domainName, emailAddress)
            If _result Is Nothing Then
                _result = New DataSet
            End If

            _dbFunctions.Dispose()
            _dbFunctions = Nothing

            Return _result
        End Function

    End Class


#End Region

End Class
