Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TorriTra.IXNOTRO.Core
Imports TorriTra.IXNOTRO.Core.Catalog
Imports TorriTra.IXNOTRO.Core.Content
Imports TorriTra.IXNOTRO.Core.UIControls

''' <summary>
''' The store's server controls, each rendered inside a request over categories and products
''' the test makes.
''' </summary>
Public Class UIControlsTests

    Private Shared Function Scope(Optional ByVal query As String = "") As WebRequestScope
        Dim s As New WebRequestScope(query)
        Dim app As HttpApplicationState = HttpContext.Current.Application
        app("CurrentStyleSheet") = "styles/plain/style.css"
        app("ShowHomeLinkInCategoryTree") = "0"
        app("NewProductBadgeAllowed") = "1"
        app("NewProductBadgeDays") = "7"
        app("ImagesSmallWidth") = "120"
        app("ImagesSmallHeight") = "120"
        app("ImagesTinyWidth") = "40"
        app("ImagesTinyHeight") = "40"
        For Each term As String In New String() {"Categories", "Home", "MailingList", "Search"}
            If String.IsNullOrEmpty(SiteTerms.GetTerm(term)) Then app("SiteTerms_" & term) = term
        Next
        Return s
    End Function

    Private Shared Function Render(ByVal c As Control) As String
        Dim sw As New StringWriter
        c.RenderControl(New HtmlTextWriter(sw))
        Return Text.RegularExpressions.Regex.Replace(sw.ToString, "[\r\n\t]", "")
    End Function

    Private Shared Function NewCategory(ByVal name As String, ByVal parentID As Integer, Optional ByVal hidden As Boolean = False, Optional ByVal customURL As String = "") As Category
        Dim c As Category = CatalogServices.Categories.CreateNewCategory(name, parentID)
        Assert.True(c.ID > 0)
        If hidden Or customURL <> "" Then
            c.Hidden = hidden
            c.CustomPageOn = customURL <> ""
            c.CustomPageURL = customURL
            Assert.True(CatalogServices.Categories.UpdateCategory(c))
        End If
        Return c
    End Function

    Private Shared Function NewProduct(ByVal name As String, ByVal listPrice As Decimal, ByVal sitePrice As Decimal) As Product
        Dim p As New Product
        p.ID = "UI" & Guid.NewGuid.ToString("N").Substring(0, 12)
        p.ProductName = name
        p.ListPrice = listPrice
        p.SitePrice = sitePrice
        p.ShortDescription = "Short of " & name
        p.ImageFileSmall = "images\products\" & p.ID & ".jpg"
        Assert.NotNull(CatalogServices.Products.CreateNewProduct(p))
        Return p
    End Function

    <Fact>
    Public Sub CategoryListsShowTheCurrentCategoryWithItsPeersAndChildren()
        Dim tag As String = Guid.NewGuid.ToString("N")
        Dim root, current, child As Category
        Using Scope()
            root = NewCategory("Root" & tag, 0)
            current = NewCategory("Current" & tag, root.ID)
            NewCategory("Peer" & tag, root.ID)
            NewCategory("Hidden" & tag, root.ID, True)
            NewCategory("Custom" & tag, root.ID, False, "http://example.test/" & tag)
            child = NewCategory("Child" & tag, current.ID)
        End Using
        Dim currentLink As String = "<span class=""CurrentCategory""><a href=""category.aspx?categoryID=" & current.ID & """ title=""Current" & tag & """>Current" & tag & "</a></span>"
        Dim childItem As String = "<ul><li><span class=""SubCategory""><a href=""category.aspx?categoryID=" & child.ID & """ title=""Child" & tag & """>Child" & tag & "</a></span></li></ul></li>"
        Dim customLink As String = "<a href=""http://example.test/" & tag & """>Custom" & tag & "</a>"

        ' CategoryList from the request's CategoryID
        Using Scope("CategoryID=" & current.ID)
            Dim html As String = Render(New CategoryList)
            Assert.StartsWith("<div class=""CategoryList""><h4><span>" & SiteTerms.GetTerm("Categories") & "</span></h4>", html)
            Assert.Contains("<li><span class=""OtherCategory""><a href=""category.aspx?categoryID=" & root.ID & """ title=""Root" & tag & """>Root" & tag & "</a></span><ul><li>" & currentLink & childItem, html)
            Assert.Contains("Peer" & tag, html)
            Assert.Contains(customLink, html)
            Assert.DoesNotContain("Hidden" & tag, html)
            Assert.DoesNotContain("OtherCategory""><a href=""http://127.0.0.1:8080/", html)
        End Using

        ' CategoryList2 from the session's last category: the root's branch holds the current one, its
        ' children after its own link
        Using Scope()
            HttpContext.Current.Session("LastCategoryID") = current.ID
            HttpContext.Current.Application("ShowHomeLinkInCategoryTree") = "1"
            Dim list As New CategoryList2
            list.Title = "Shop"
            Dim html As String = Render(list)
            Assert.StartsWith("<div class=""CategoryList""><h4><span>Shop</span></h4><div class=""CategoryListContent""><span><ul><li><span class=""OtherCategory""><a href=""http://127.0.0.1:8080/"">" & SiteTerms.GetTerm("Home") & "</a></span></li>", html)
            Assert.Contains("title=""Root" & tag & """>Root" & tag & "</a></span><ul><li>" & currentLink & childItem, html)
            Assert.Contains(customLink, html)
            Assert.DoesNotContain("Hidden" & tag, html)
        End Using
    End Sub

    <Fact>
    Public Sub CategoryDisplaysLinkTheCategory()
        Dim tag As String = Guid.NewGuid.ToString("N")
        Using Scope()
            Dim c As Category = NewCategory("Shelf" & tag, 0)
            c.Description = "About " & tag
            c.ImageURL = "images\cats\" & tag & ".gif"
            Assert.True(CatalogServices.Categories.UpdateCategory(c))
            Dim custom As Category = NewCategory("Away" & tag, 0, False, "http://example.test/away")

            Dim list As New ListCategoryDisplay(ListItemType.AlternatingItem)
            list.CategoryID = CStr(c.ID)
            Assert.Equal("<div class=""AlternateItem"">" & "<div class=""ListCategoryDisplay"">" & "<div class=""ListCategoryDisplayName"">" & "<a href=""http://127.0.0.1:8080/Category.aspx?CategoryID=" & c.ID & """>Shelf" & tag & "</a>" & "</div><div class=""ListCategoryDisplayDescription"">" & "<span>About " & tag & "</span>" & "</div>" & "</div>" & "</div>", Render(list))

            Dim one As New SingleCategoryDisplay
            one.CategoryID = CStr(c.ID)
            Dim link As String = "http://127.0.0.1:8080/category.aspx?categoryID=" & c.ID
            Dim html As String = Render(one)
            Assert.Contains("<div class=""SingleCategoryDisplayImage""><a href=""" & link & """><img src=""http://127.0.0.1:8080/images/cats/" & tag & ".gif""", html)
            Assert.Contains("<div class=""SingleCategoryDisplayName""><a href=""" & link & """>Shelf" & tag & "</a></div>", html)

            one = New SingleCategoryDisplay
            one.CategoryID = CStr(custom.ID)
            html = Render(one)
            Assert.Contains("<div class=""SingleCategoryDisplayImage""></div>", html)
            Assert.Contains("<a href=""http://example.test/away"">Away" & tag & "</a>", html)
        End Using
    End Sub

End Class
