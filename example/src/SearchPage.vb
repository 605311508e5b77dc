Imports System.Web.UI.WebControls
Imports TorriTra.IXNOTRO.Core
Imports TorriTra.IXNOTRO.Core.Catalog
Imports TorriTra.IXNOTRO.Core.UIControls

''' <summary>
''' Search.aspx, where the search box (SearchBoxForm) sends the visitor: the products that the store's keyword
''' search finds for ?Keyword=, shown through the store's list template.
''' </summary>
Public Class SearchPage
    Inherits System.Web.UI.Page

    Protected Results As DataList

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Results.ItemTemplate = New ListTemplate(ListItemType.Item)
        Results.DataSource = CatalogServices.Products.FindProductsByKeyword(Request.QueryString("Keyword") & "", 50, CategorySortOrder.ProductName, False)
        Results.DataBind()
    End Sub

End Class
