Imports TorriTra.IXNOTRO.DataLayer

Namespace SearchEngine
    ''' <summary>
    ''' Finds products whose id, name, descriptions or keywords contain the keyword.
    ''' </summary>
    Public NotInheritable Class SearchServices

        Private Sub New()
        End Sub

        ''' <summary>
        ''' sortOrder takes the CategorySortOrder values (1 name, 2 price, otherwise name). Inactive
        ''' products are left out unless showInactive is set. At most maxResults rows are returned.
        ''' </summary>
        Public Shared Function KeywordSearch(ByVal keyword As String, ByVal connString As String, ByVal maxResults As Integer, ByVal sortOrder As Integer, ByVal showInactive As Boolean) As DataTable
            Dim helper As New SQLDataHelper
            helper.ConnectionString = connString
            Dim req As New DataRequest
            req.Command = "ixnotro_Products_Search_s"
            req.CommandType = CommandType.StoredProcedure
            req.AddParameter("@Keyword", keyword.Trim)
            req.AddParameter("@MaxResults", maxResults)
            req.AddParameter("@SortType", sortOrder)
            req.AddParameter("@ShowInactive", CInt(IIf(showInactive, 1, 0)))
            Dim ds As DataSet = helper.ExecuteDataSet(req)
            If ds.Tables.Count > 0 Then Return ds.Tables(0)
            Return New DataTable
        End Function

    End Class
End Namespace
