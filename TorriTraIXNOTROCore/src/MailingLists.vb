' Static wrappers that pass mailing-list operations to DataFunctions: listing all or public lists,
' reading one list, creating, renaming and deleting lists, and managing member addresses. Each
' method builds its own DataFunctions from WebAppSettings.ConnectionString, makes one call,
' disposes it and returns that call's result unchanged. No state is kept between calls, so methods
' may be called in any order. CreateNewList is the only method that turns a failed result into an
' exception rather than returning False.
#Region " Namespaces "

Imports TorriTra.IXNOTRO.Core.Exceptions
Imports TorriTra.IXNOTRO.DataLayer

#End Region

Partial Public NotInheritable Class ContactServices

	''' <summary>
	''' List of public available lists.
	''' </summary>
	Public NotInheritable Class MailingLists

#Region " Constructor "

		''' <summary>
		''' The private constructor prevents instances, so the lists are reached only through the
		''' Shared methods.
		''' </summary>
		Private Sub New()
		End Sub
#End Region

           Public Shared Function GetLists() As DataTable
               Dim data As New DataFunctions(WebAppSettings.ConnectionString)
               ' This named table is only a placeholder; it is replaced by whatever
               ' MailingList_GetLists returns, so the caller never receives the "Results" table
               ' itself.
               Dim result As New DataTable("Results")

               result = data.MailingList_GetLists
               data.Dispose()
               data = Nothing
               Return result
           End Function

           Public Shared Function GetPublicLists() As DataTable
               Dim data As New DataFunctions(WebAppSettings.ConnectionString)
               Dim result As New DataTable("Results")

               ' Returns the data layer's public-list table as is, discarding the placeholder
               ' created above.
               result = data.MailingList_GetPublicLists()
               data.Dispose()
               data = Nothing
               Return result
           End Function

           Public Shared Function GetListInfo(ByVal listID As String) As DataTable
               Dim data As New DataFunctions(WebAppSettings.ConnectionString)
               Dim result As New DataTable("Results")
               ' The string ID is converted with CInt. "12" becomes 12 and "2.5" rounds to 2,
               ' while a non-numeric value such as "abc" throws InvalidCastException to the
               ' caller.
               result = data.MailingList_GetInfo(CInt(listID))
               data.Dispose()
               data = Nothing
               Return result
           End Function

           Public Shared Function CreateNewList(ByVal name As String, ByVal isPrivate As Integer) As Boolean
               Dim data As New DataFunctions(WebAppSettings.ConnectionString)
               Dim result As Boolean = False
               ' The name and the isPrivate flag are passed through without validation. The
               ' Integer flag is handed to the data layer exactly as supplied.
               result = data.MailingList_CreateList(name, isPrivate)
               data.Dispose()
               data = Nothing
               ' A False result is raised as GarbeTorCreateObjectException after data is
               ' disposed, so a normal return is always True.
               If result = False Then
                   Throw New GarbeTorCreateObjectException("Couldn't create new Product Property")
               End If
               Return result
           End Function

           Public Shared Function UpdateList(ByVal listID As Integer, ByVal newName As String, ByVal isPrivate As Integer) As Boolean
               Dim data As New DataFunctions(WebAppSettings.ConnectionString)
               Dim result As Boolean = False
               ' Renames a list and sets its privacy flag in one call; the Boolean comes straight
               ' from the data layer.
               result = data.MailingList_UpdateList(listID, newName, isPrivate)
               data.Dispose()
               data = Nothing
               Return result
           End Function

           Public Shared Function DeleteList(ByVal listID As Integer) As Boolean
               Dim data As New DataFunctions(WebAppSettings.ConnectionString)
               Dim result As Boolean = False
               ' Deletion is delegated entirely; whatever the data layer does with the list's
               ' members is not visible here.
               result = data.MailingList_DeleteList(listID)
               data.Dispose()
               data = Nothing
               Return result
           End Function
           Public Shared Function GetMembers(ByVal listID As Integer) As DataTable
               Dim data As New DataFunctions(WebAppSettings.ConnectionString)
               Dim result As New DataTable("Results")

               ' GetMembers and GetNonMembers differ only in the data call, so together they split
               ' addresses into those inside and outside the given list.
               result = data.MailingList_GetMembers(listID)
               data.Dispose()
               data = Nothing
               Return result
           End Function
           Public Shared Function GetNonMembers(ByVal listID As Integer) As DataTable
               Dim data As New DataFunctions(WebAppSettings.ConnectionString)
               Dim result As New DataTable("Results")

               result = data.MailingList_GetNonMembers(listID)
               data.Dispose()
               data = Nothing
               Return result
           End Function

           Public Shared Function AddMember(ByVal listID As Integer, ByVal emailAddress As String) As Boolean
               Dim data As New DataFunctions(WebAppSettings.ConnectionString)
               Dim result As Boolean = False
               ' The email address is passed exactly as given, with no trimming or case change, so
               ' matching rules are the data layer's.
               result = data.MailingList_AddMember(listID, emailAddress)
               data.Dispose()
               data = Nothing
               Return result
           End Function
           Public Shared Function RemoveMember(ByVal listID As Integer, ByVal emailAddress As String) As Boolean
               Dim data As New DataFunctions(WebAppSettings.ConnectionString)
               Dim result As Boolean = False
               ' Uses the same untouched email string as AddMember, so removal must be given the
               ' same form of the address that was added.
               result = data.MailingList_RemoveMember(listID, emailAddress)
               data.Dispose()
               data = Nothing
               Return result
           End Function


           Public Shared Function CheckMemberShip(ByVal listID As Integer, ByVal emailAddress As String) As Boolean
               Dim data As New DataFunctions(WebAppSettings.ConnectionString)
               Dim result As Boolean = False
               ' Asks the data layer whether the address belongs to the list; this class does no
               ' caching, so each check queries the data layer again.
               result = data.MailingList_CheckMembership(listID, emailAddress)
               data.Dispose()
               data = Nothing
               Return result
           End Function

       End Class

   End Class
