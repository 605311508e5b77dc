Imports System.Data
Imports System.Web.UI.WebControls
Imports TorriTra.IXNOTRO.Core
Imports TorriTra.IXNOTRO.Core.Catalog
Imports TorriTra.IXNOTRO.Core.UIControls

''' <summary>
''' The example's one page (Default.aspx): a few store settings read through WebAppSettings, and the catalog
''' that example/start seeds (seed.sql) shown through the store's controls.
''' </summary>
Public Class DefaultPage
    Inherits System.Web.UI.Page

    Protected SiteName As Label
    Protected SiteCultureCode As Label
    Protected LastOrderNumber As Label
    Protected SiteStandardRoot As Label
    Protected SiteSecureRoot As Label
    Protected KitchenDisplay As SingleCategoryDisplay
    Protected BooksDisplay As SingleCategoryDisplay
    Protected KitchenChildren As System.Web.UI.WebControls.PlaceHolder
    Protected KitchenGrid As DataList
    Protected TeaDetails As DataList
    Protected PriceList As DataList

    ''' <summary>
    ''' Each Protected field is wired by ASP.NET to the control in Default.aspx with the same ID.
    ''' Renaming a field therefore means renaming that control in the markup. Otherwise the field
    ''' stays Nothing and the first use below throws.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Label.Text is written into the page unencoded, so the string settings are HTML-encoded
        ' here. LastOrderNumber is a number and needs no encoding.
        SiteName.Text = Server.HtmlEncode(WebAppSettings.SiteName)
        SiteCultureCode.Text = Server.HtmlEncode(WebAppSettings.SiteCultureCode)
        LastOrderNumber.Text = WebAppSettings.LastOrderNumber.ToString
        SiteStandardRoot.Text = Server.HtmlEncode(WebAppSettings.SiteStandardRoot)
        SiteSecureRoot.Text = Server.HtmlEncode(WebAppSettings.SiteSecureRoot)

        ' Kitchen and Books are looked up among the top-level categories (parent 0), and Tea under
        ' Kitchen. Kitchen must therefore be found before Tea. A category that is not seeded
        ' throws from SeededCategory and stops the whole page.
        Dim kitchen As Category = SeededCategory("Kitchen", 0)
        Dim books As Category = SeededCategory("Books", 0)
        Dim tea As Category = SeededCategory("Tea", kitchen.ID)
        KitchenDisplay.CategoryID = CStr(kitchen.ID)
        BooksDisplay.CategoryID = CStr(books.ID)
        ' This child category display is built in code rather than markup. Because it is added
        ' during Load, it still renders with the rest of the page.
        Dim child As New ListCategoryDisplay(ListItemType.Item)
        child.CategoryID = CStr(tea.ID)
        KitchenChildren.Controls.Add(child)

        Dim kitchenProducts As DataTable = CatalogServices.Categories.GetProducts(kitchen)
        Dim teaProducts As DataTable = CatalogServices.Categories.GetProducts(tea)
        Bind(KitchenGrid, New GridTemplate, kitchenProducts)
        Bind(TeaDetails, New DetailListTemplate, teaProducts)
        ' Copy leaves kitchenProducts, already bound to KitchenGrid, untouched. Merge then adds
        ' the tea rows to the copy, so PriceList lists the products of both categories.
        Dim all As DataTable = kitchenProducts.Copy
        all.Merge(teaProducts)
        Bind(PriceList, New ListTemplate(ListItemType.Item), all)
    End Sub

    ''' <summary>The seeded category of that name under parentID.</summary>
    Private Shared Function SeededCategory(ByVal name As String, ByVal parentID As Integer) As Category
        ' The match on Name is exact and case-sensitive, and the first matching row wins. The
        ' row's ID is then used to load the full Category.
        For Each row As DataRow In CatalogServices.Categories.ListChildCategories(parentID).Rows
            If CStr(row("Name")) = name Then Return CatalogServices.Categories.GetCategory(CInt(row("ID")))
        Next
        Throw New InvalidOperationException("The example's catalog is not seeded: no category " & name & " (example/start loads example/seed.sql).")
    End Function

    ''' <summary>Binds the products' ids ("ID" column) through one of the store's product templates.</summary>
    Private Shared Sub Bind(ByVal list As DataList, ByVal template As System.Web.UI.ITemplate, ByVal products As DataTable)
        ' The template has to be in place before DataBind, because DataBind is what creates the
        ' list's items through it.
        list.ItemTemplate = template
        list.DataSource = products
        list.DataBind()
    End Sub

End Class
