' Serves named text terms stored in the database and caches each one in ASP.NET application state
' under the key "SiteTerms_" plus the term name. GetTerm fills that cache from the whole table on
' first use. Create, update and delete write to the database first and change the cache only when
' the data call reports success. AllTerms skips the cache and reads the table fresh on each
' access. The cache members need a current HttpContext.
Imports System
Imports System.Data
Imports System.Web
Imports TorriTra.IXNOTRO.DataLayer

Namespace Content
<Serializable(), System.Xml.Serialization.XmlType(Namespace:="http://schemas.example/2004/05/17/Content/SiteTerms/")> _
Public NotInheritable Class SiteTerms
    ''' <summary>
    ''' Shared by every request, and set only after a successful load, so a Nothing table from the
    ''' data layer leaves it False and the next GetTerm loads again.
    ''' </summary>
    Private Shared _SettingsLoaded As Boolean = False

    Public Shared ReadOnly Property AllTerms() As DataTable
        Get
            Dim _data As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable
            dt = _data.SiteTerms_GetAll()
            _data.Dispose()
            _data = Nothing
            Return dt
        End Get
    End Property

    ''' <summary>
    ''' Private so the class cannot be instantiated; callers use only the shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    Private Shared Sub LoadSettings()
        Dim _data As New DataFunctions(WebAppSettings.ConnectionString)
        Dim dt As DataTable
        dt = _data.SiteTerms_GetAll()
        If Not dt Is Nothing Then
            Dim myTerm As String
            Dim myValue As String
            For i As Integer = 0 To dt.Rows.Count - 1
                ' Column 0 is taken as the term name and column 1 as its value, so the column
                ' order of the returned table matters.
                myTerm = dt.Rows(i)(0)
                myValue = dt.Rows(i)(1)

                HttpContext.Current.Application(("SiteTerms_" & myTerm)) = myValue

                myTerm = Nothing
                myValue = Nothing
            Next i
            _SettingsLoaded = True
        End If
        _data.Dispose()
        _data = Nothing
    End Sub

    Public Shared Function GetTerm(ByVal termName As String) As String
        If Not _SettingsLoaded Then LoadSettings()
        ' Example: termName "Footer" reads Application("SiteTerms_Footer"). An unknown or deleted
        ' name returns Nothing, and once the flag is set an unknown name does not cause a reload.
        Return HttpContext.Current.Application(("SiteTerms_" & termName))
    End Function

    Public Shared Function CreateNewTerm(ByVal termName As String, ByVal termValue As String) As Boolean
        Dim result As Boolean = False
        Dim _data As New DataFunctions(WebAppSettings.ConnectionString)
        If (_data.SiteTerms_CreateNew(termName, termValue) = True) Then
            HttpContext.Current.Application(("SiteTerms_" & termName)) = termValue
            result = True
        End If
        _data.Dispose()
        _data = Nothing
        Return result
    End Function

    Public Shared Function UpdateTerm(ByVal termName As String, ByVal termValue As String) As Boolean
        Dim result As Boolean = False
        Dim _data As New DataFunctions(WebAppSettings.ConnectionString)

        If (_data.SiteTerms_Update(termName, termValue) = True) Then
            HttpContext.Current.Application(("SiteTerms_" & termName)) = termValue
            result = True
        End If
        _data.Dispose()
        _data = Nothing
        Return result
    End Function

    Public Shared Function DeleteTerm(ByVal termName As String) As Boolean
        Dim result As Boolean = False
        Dim _data As New DataFunctions(WebAppSettings.ConnectionString)

        If (_data.SiteTerms_Delete(termName) = True) Then
            ' Setting the entry to Nothing makes GetTerm return Nothing for the deleted term.
            HttpContext.Current.Application(("SiteTerms_" & termName)) = Nothing
            result = True
        End If
        _data.Dispose()
        _data = Nothing
        Return result
    End Function

End Class
End Namespace
