''' <summary>
''' Turns data layer results into plain values.
''' </summary>
Public NotInheritable Class Translators

    Private Sub New()
    End Sub

    ''' <summary>
    ''' One string per row, read from the table's first column (the single name column of the
    ''' role and user lists), in row order. A NULL cell gives an empty string; a table with no
    ''' rows or no columns gives an empty array; Nothing gives Nothing.
    ''' </summary>
    Public Shared Function DataTableToArray(ByVal table As DataTable) As String()
        If table Is Nothing Then Return Nothing
        If table.Columns.Count = 0 Then Return New String() {}
        Dim result(table.Rows.Count - 1) As String
        For i As Integer = 0 To table.Rows.Count - 1
            Dim value As Object = table.Rows(i)(0)
            If value Is Nothing OrElse value Is DBNull.Value Then
                result(i) = String.Empty
            Else
                result(i) = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
            End If
        Next
        Return result
    End Function

End Class
