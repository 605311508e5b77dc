''' <summary>
''' Runs report queries through a data layer object built from the web app connection string, which
''' is disposed once the query returns or its error is logged. GetTopProducts also adds sku and name
''' columns, filled per row by looking up each productID in the catalog. Errors are logged rather
''' than thrown.
''' </summary>
Public NotInheritable Class ReportingServices

	''' <summary>
	''' The private constructor blocks instantiation, so only the shared functions are used.
	''' </summary>
	Private Sub New()
	End Sub
	
	''' <summary>
	''' If the query fails, the error is logged and Nothing is returned.
	''' </summary>
	Public Shared Function GetTopCustomers(ByVal startDate As Date, ByVal endDate As Date) As DataTable
        Dim data As New TorriTra.IXNOTRO.DataLayer.DataFunctions(TorriTra.IXNOTRO.Core.WebAppSettings.ConnectionString)
		Dim table As DataTable
		Try
			table = data.Reports_TopCustomerReport(startDate, endDate)
		Catch ex As Exception
            EventLog.LogEvent(ex)
        End Try
		data.Dispose()
		data = Nothing
		Return table
	End Function
	
	Public Shared Function GetTopProducts(ByVal startDate As Date, ByVal endDate As Date) As DataTable
        Dim data As New TorriTra.IXNOTRO.DataLayer.DataFunctions(TorriTra.IXNOTRO.Core.WebAppSettings.ConnectionString)
		Dim table As DataTable
		Try
			table = data.Reports_GetTopProducts(startDate, endDate)
			If table IsNot Nothing Then
				' Adds sku and name columns to the data layer's table and fills them for each row
				' below.
				table.Columns.Add("sku", Type.GetType("System.String"))
				table.Columns.Add("name", Type.GetType("System.String"))
				Dim n As Integer = 0
				For n = 0 To table.Rows.Count - 1
					Dim row As DataRow
					row = table.Rows(n)
					Dim prod As New Catalog.Product
					prod = CatalogServices.Products.GetProduct(CStr(row("productID")))
					If prod IsNot Nothing Then
						row("sku") = prod.ID
						row("name") = prod.ProductName
					Else
						row("sku") = ""
						' For a productID of 42 with no catalog match, sku is empty and name
						' becomes "Product ID 42".
						row("name") = "Product ID " & row("productID").ToString()
					End If
					prod = Nothing
					row = Nothing
				Next
			End If
		Catch ex As Exception
			EventLog.LogEvent(ex)
			' Any failure, including one partway through filling rows, returns Nothing instead of
			' a partly filled table.
			table = Nothing
		End Try
		data.Dispose()
		data = Nothing
		Return table
	End Function


End Class
