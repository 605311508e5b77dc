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

    ''' <summary>
    ''' Opens a request with the given query string and seeds the application settings the controls
    ''' read, so each test renders against one style sheet, image size set, badge window and
    ''' home-link switch; callers dispose it through Using.
    ''' </summary>
    Private Shared Function Scope(Optional ByVal query As String = "") As WebRequestScope
        Dim s As New WebRequestScope(query)
        Dim app As HttpApplicationState = HttpContext.Current.Application
        ' Button and badge images in the expected markup sit under styles/plain/images/buttons,
        ' the folder of this style sheet.
        app("CurrentStyleSheet") = "styles/plain/style.css"
        ' Off by default; the CategoryList2 case turns it on to get the Home link.
        app("ShowHomeLinkInCategoryTree") = "0"
        app("NewProductBadgeAllowed") = "1"
        ' A seven-day window makes a product created during the test count as new, so its badge
        ' shows.
        app("NewProductBadgeDays") = "7"
        app("OrderLimitQuantity") = "999"
        app("Images_SmallWidth") = "120"
        app("Images_SmallHeight") = "120"
        app("Images_TinyWidth") = "40"
        app("Images_TinyHeight") = "40"
        For Each term As String In New String() {"Categories", "Home", "MailingList", "Search"}
            ' Sets a fallback only where the term lookup is empty, leaving any configured term in
            ' place; the assertions read headings through GetTerm, so they hold either way.
            If String.IsNullOrEmpty(SiteTerms.GetTerm(term)) Then app("SiteTerms_" & term) = term
        Next
        Return s
    End Function

    ''' <summary>
    ''' Renders a control to text and strips carriage returns, line feeds and tabs so assertions can
    ''' match one line of markup; spaces are kept.
    ''' </summary>
    Private Shared Function Render(ByVal c As Control) As String
        Dim sw As New StringWriter
        c.RenderControl(New HtmlTextWriter(sw))
        Return Text.RegularExpressions.Regex.Replace(sw.ToString, "[\r\n\t]", "")
    End Function

    Private Shared Function NewCategory(ByVal name As String, ByVal parentID As Integer, Optional ByVal hidden As Boolean = False, Optional ByVal customURL As String = "") As Category
        ' A parentID of 0 makes a top-level category, as the root case relies on.
        Dim c As Category = CatalogServices.Categories.CreateNewCategory(name, parentID)
        Assert.True(c.ID > 0)
        ' A second write happens only for a hidden or custom-page category; CustomPageOn is set
        ' exactly when a URL is given.
        If hidden Or customURL <> "" Then
            c.Hidden = hidden
            c.CustomPageOn = customURL <> ""
            c.CustomPageURL = customURL
            Assert.True(CatalogServices.Categories.UpdateCategory(c))
        End If
        Return c
    End Function

    Private Shared Function NewProduct(ByVal name As String, ByVal listPrice As Decimal, ByVal sitePrice As Decimal, Optional ByVal typeID As Integer = 0) As Product
        Dim p As New Product
        p.ProductTypeID = typeID
        ' A 12-character GUID slice after the UI prefix keeps product IDs apart across runs.
        p.ID = "UI" & Guid.NewGuid.ToString("N").Substring(0, 12)
        p.ProductName = name
        p.ListPrice = listPrice
        p.SitePrice = sitePrice
        p.ShortDescription = "Short of " & name
        ' Stored with backslashes; the expected image URLs show the controls turn it into a
        ' site-rooted path with forward slashes.
        p.ImageFileSmall = "images\products\" & p.ID & ".jpg"
        Assert.NotNull(CatalogServices.Products.CreateNewProduct(p))
        Return p
    End Function

    <Fact>
    Public Sub CategoryListsShowTheCurrentCategoryWithItsPeersAndChildren()
        Dim tag As String = Guid.NewGuid.ToString("N")
        Dim root, current, child As Category
        ' The categories are made in a scope of their own, so the later scopes see only what was
        ' saved.
        Using Scope()
            root = NewCategory("Root" & tag, 0)
            current = NewCategory("Current" & tag, root.ID)
            NewCategory("Peer" & tag, root.ID)
            NewCategory("Hidden" & tag, root.ID, True)
            NewCategory("Custom" & tag, root.ID, False, "http://example.test/" & tag)
            child = NewCategory("Child" & tag, current.ID)
        End Using
        ' Shared fragments: the current category gets a CurrentCategory span, and its child a
        ' SubCategory item in a nested list right after it.
        Dim currentLink As String = "<span class=""CurrentCategory""><a href=""category.aspx?categoryID=" & current.ID & """ title=""Current" & tag & """>Current" & tag & "</a></span>"
        Dim childItem As String = "<ul><li><span class=""SubCategory""><a href=""category.aspx?categoryID=" & child.ID & """ title=""Child" & tag & """>Child" & tag & "</a></span></li></ul></li>"
        Dim customLink As String = "<a href=""http://example.test/" & tag & """>Custom" & tag & "</a>"

        ' CategoryList from the request's CategoryID
        Using Scope("CategoryID=" & current.ID)
            Dim html As String = Render(New CategoryList)
            Assert.StartsWith("<div class=""CategoryList""><h4><span>" & SiteTerms.GetTerm("Categories") & "</span></h4>", html)
            ' The root stays an OtherCategory link, with the current category and its child nested
            ' in the root's list.
            Assert.Contains("<li><span class=""OtherCategory""><a href=""category.aspx?categoryID=" & root.ID & """ title=""Root" & tag & """>Root" & tag & "</a></span><ul><li>" & currentLink & childItem, html)
            Assert.Contains("Peer" & tag, html)
            Assert.Contains(customLink, html)
            ' Hidden categories are left out, while the custom one links straight to its own URL.
            Assert.DoesNotContain("Hidden" & tag, html)
            ' With ShowHomeLinkInCategoryTree at 0 from Scope, no link to the site root appears.
            Assert.DoesNotContain("OtherCategory""><a href=""http://127.0.0.1:8080/", html)
        End Using
        ' An empty CategoryID lists the top level, as no CategoryID does
        Using Scope("CategoryID=")
            Assert.Contains("Root" & tag, Render(New CategoryList))
        End Using

        ' CategoryList2 from the session's last category: the root's branch holds the current one, its
        ' children after its own link
        Using Scope()
            ' CategoryList2 takes the current category from the session, not the query string.
            HttpContext.Current.Session("LastCategoryID") = current.ID
            HttpContext.Current.Application("ShowHomeLinkInCategoryTree") = "1"
            Dim list As New CategoryList2
            list.Title = "Shop"
            Dim html As String = Render(list)
            ' With the switch on, the Home link to the site root comes first, before any category.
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

            ' AlternatingItem wraps the display in an AlternateItem div; the description sits in a
            ' span and no image is rendered.
            Dim list As New ListCategoryDisplay(ListItemType.AlternatingItem)
            list.CategoryID = CStr(c.ID)
            Assert.Equal("<div class=""AlternateItem"">" & "<div class=""ListCategoryDisplay"">" & "<div class=""ListCategoryDisplayName"">" & "<a href=""http://127.0.0.1:8080/Category.aspx?CategoryID=" & c.ID & """>Shelf" & tag & "</a>" & "</div><div class=""ListCategoryDisplayDescription"">" & "<span>About " & tag & "</span>" & "</div>" & "</div>" & "</div>", Render(list))

            Dim one As New SingleCategoryDisplay
            one.CategoryID = CStr(c.ID)
            ' This display links through lowercase category.aspx?categoryID, unlike the list
            ' display's Category.aspx?CategoryID, and the string comparisons are case-sensitive.
            Dim link As String = "http://127.0.0.1:8080/category.aspx?categoryID=" & c.ID
            Dim html As String = Render(one)
            ' The backslashed ImageURL comes out as a forward-slash URL under the site root.
            Assert.Contains("<div class=""SingleCategoryDisplayImage""><a href=""" & link & """><img src=""http://127.0.0.1:8080/images/cats/" & tag & ".gif""", html)
            Assert.Contains("<div class=""SingleCategoryDisplayName""><a href=""" & link & """>Shelf" & tag & "</a></div>", html)

            one = New SingleCategoryDisplay
            one.CategoryID = CStr(custom.ID)
            html = Render(one)
            ' With no image the image div is empty, and the name links to the custom page rather
            ' than the category page.
            Assert.Contains("<div class=""SingleCategoryDisplayImage""></div>", html)
            Assert.Contains("<a href=""http://example.test/away"">Away" & tag & "</a>", html)
        End Using
    End Sub

    Private Shared Function Price(ByVal amount As Decimal) As String
        ' Uses the current culture's currency pattern, e.g. 15D gives $15.00 under en-US, so
        ' expected prices follow the machine's culture.
        Return String.Format("{0:C}", amount)
    End Function

    Private Shared Function Link(ByVal p As Product) As String
        Return "http://127.0.0.1:8080/ProductInfo.aspx?productid=" & p.ID
    End Function

    <Fact>
    Public Sub ProductDisplaysShowImageNamePriceAndButton()
        Dim tag As String = Guid.NewGuid.ToString("N")
        Using Scope()
            Dim pt As ProductType = CatalogServices.ProductTypes.CreateNewProductType("Type" & tag)
            Dim prop As New ProductProperty
            prop.PropertyName = "Colour" & tag
            prop.DisplayName = "Colour"
            prop.DisplayOnSite = True
            prop.TypeCode = ProductPropertyType.TextField
            Assert.NotNull(CatalogServices.ProductProperties.CreateNewProductProperty(prop))
            Assert.True(CatalogServices.ProductTypes.AddProperty(pt.ID, prop.ID))
            Dim p As Product = NewProduct("Kettle" & tag, 20D, 15D, pt.ID)
            Assert.True(CatalogServices.Products.SetPropertyValue(p.ID, prop.ID, "Red"))
            Dim image As String = "http://127.0.0.1:8080/images/products/" & p.ID & ".jpg"
            ' With list 20.00 above site 15.00 both show: the list price, a line break, then the
            ' discounted site price.
            Dim twoPrices As String = "<span class=""ListPrice"">" & Price(20D) & "</span><br><span class=""SitePriceDiscounted"">" & Price(15D) & "</span>"

            Dim detail As New DetailProductDisplay
            detail.ProductID = p.ID
            Dim html As String = Render(detail)
            Assert.Contains("<div class=""DetailProductDisplayImage""><a href=""" & Link(p) & """><img src=""" & image & """", html)
            Assert.Contains("<div class=""DetailProductDisplayName""><a href=""" & Link(p) & """>Kettle" & tag & "</a></div>", html)
            Assert.Contains("<div class=""DetailProductDisplayPrice""><a href=""" & Link(p) & """>" & twoPrices & "</a></div>", html)
            ' The Colour value set through the product's type appears after the short description
            ' as label and value joined by a non-breaking space.
            Assert.Contains("<span class=""DetailProductDisplayDescription"">Short of Kettle" & tag & "</span><ul><li><span class=""ProductPropertyLabel"">Colour</span>&nbsp;<span class=""ProductProperty"">Red</span></li></ul>", html)
            ' The add button is a QuickAddProductID link on lowercase productinfo.aspx, its image
            ' taken from the style sheet's folder.
            Assert.Contains("<div class=""DetailProductDisplayControls""><a href=""productinfo.aspx?QuickAddProductID=" & p.ID & """><img src=""styles/plain/images/buttons/AddToCart.gif""", html)

            Dim one As New SingleProductDisplay
            one.ProductID = p.ID
            html = Render(one)
            Assert.Contains("<div class=""SingleProductDisplayImage""><a href=""" & Link(p) & """><img src=""" & image & """ alt=""" & p.ID & " - Kettle" & tag & """", html)
            Assert.Contains("<div class=""NewProductBadge""><img src=""styles/plain/images/buttons/NewProduct.gif""", html)
            Assert.Contains("<div class=""SingleProductDisplayPrice""><a href=""" & Link(p) & """>" & twoPrices & "</a></div>", html)

            ' an old product gets no badge
            HttpContext.Current.Application("NewProductBadgeDays") = "-1"
            one = New SingleProductDisplay
            one.ProductID = p.ID
            Assert.DoesNotContain("NewProductBadge", Render(one))

            Dim plain As Product = NewProduct("Mug" & tag, 5D, 5D)
            Dim list As New ListProductDisplay(ListItemType.Item)
            list.ProductID = plain.ID
            ' Equal prices, 5.00 each, give one plain price with no ListPrice span, and
            ' ListItemType.Item wraps the whole display in an Item div.
            Assert.Equal("<div class=""Item""><div class=""ListProductDisplay""><div class=""ListProductDisplayName""><a href=""" & Link(plain) & """>Mug" & tag & "</a></div><div class=""ListProductDisplayPrice""><a href=""" & Link(plain) & """>" & Price(5D) & "</a></div></div></div>", Render(list))
            ' a header row has no item wrapper to close
            list = New ListProductDisplay(ListItemType.Header)
            list.ProductID = plain.ID
            ' Apart from the missing wrapper, the markup matches the Item case exactly.
            Assert.Equal("<div class=""ListProductDisplay""><div class=""ListProductDisplayName""><a href=""" & Link(plain) & """>Mug" & tag & "</a></div><div class=""ListProductDisplayPrice""><a href=""" & Link(plain) & """>" & Price(5D) & "</a></div></div>", Render(list))
        End Using
    End Sub

    <Fact>
    Public Sub TemplatesBindProductIdsInADataList()
        Dim tag As String = Guid.NewGuid.ToString("N")
        Using Scope()
            ' One row per product ID, in a column named id, from which each template is expected
            ' to find its product.
            Dim ids As New DataTable
            ids.Columns.Add("id", GetType(String))
            ids.Rows.Add(NewProduct("Fork" & tag, 3D, 3D).ID)
            ids.Rows.Add(NewProduct("Spoon" & tag, 4D, 4D).ID)
            ' Each of the three templates gets its own DataList over the same two rows and must
            ' render both names and the 4.00 price.
            For Each template As ITemplate In New ITemplate() {New GridTemplate, New ListTemplate(ListItemType.Item), New DetailListTemplate}
                Dim dl As New DataList
                dl.ItemTemplate = template
                dl.DataSource = ids
                dl.DataBind()
                Dim html As String = Render(dl)
                Assert.Contains(">Fork" & tag & "</a>", html)
                Assert.Contains(">Spoon" & tag & "</a>", html)
                Assert.Contains(Price(4D), html)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub AmazonProductsComeFromTheServiceAndStayCached()
        Using Scope()
            Dim ap As TorriTra.AmazonWebServices3.AmazonProduct = AmazonCache.GetAmazonProduct("B000STAND1")
            Assert.Equal("Stand-in Cookbook, Second Edition", ap.ProductName)
            Assert.Equal(39.95D, ap.ListPrice)
            Assert.Equal(26.37D, ap.OurPrice)
            Assert.Equal("http://127.0.0.1:8092/images/B000STAND1.jpg", ap.ImageURLSmall)
            ' The second call returns the same instance, so the first result was cached.
            Assert.Same(ap, AmazonCache.GetAmazonProduct("B000STAND1"))
            Assert.Null(AmazonCache.GetAmazonProduct("B000NOSUCH"))
            ' An unknown item gives Nothing and leaves no cache entry under AmazonProduct plus the
            ' item code, so a miss is asked again next time.
            Assert.Null(HttpContext.Current.Cache("AmazonProductB000NOSUCH"))

            ' a catalog product of the Amazon type shows the item's name, prices and image
            CatalogServices.Products.Delete("B000STAND4")
            Dim p As Product = New Product
            p.ID = "B000STAND4"
            p.ProductName = "Catalog name"
            ' With the Amazon type the displays show the service's name, prices and image, so the
            ' assertions look for those rather than Catalog name.
            p.ProductTypeID = ProductTypeIDEnum.AmazonWishList
            Assert.NotNull(CatalogServices.Products.CreateNewProduct(p))
            Dim twoPrices As String = "<span class=""ListPrice"">" & Price(129D) & "</span><br><span class=""SitePriceDiscounted"">" & Price(99.5D) & "</span>"
            Dim one As New SingleProductDisplay
            one.ProductID = p.ID
            Dim html As String = Render(one)
            Assert.Contains("<img src=""http://127.0.0.1:8092/images/B000STAND4.jpg"" alt=""B000STAND4 - Espresso Machine""", html)
            Assert.Contains(">Espresso Machine</a>", html)
            Assert.Contains("<div class=""SingleProductDisplayPrice""><a href=""" & Link(p) & """>" & twoPrices & "</a>", html)
            ' No badge, even though the catalog row was just created.
            Assert.DoesNotContain("NewProductBadge", html)
            Dim list As New ListProductDisplay(ListItemType.Item)
            list.ProductID = p.ID
            Assert.Contains("<div class=""ListProductDisplayPrice""><a href=""" & Link(p) & """>" & twoPrices & "</a>", Render(list))
            Dim detail As New DetailProductDisplay
            detail.ProductID = p.ID
            html = Render(detail)
            Assert.Contains("<img src=""http://127.0.0.1:8092/images/B000STAND4.jpg""", html)
            ' In place of the add-to-cart link, the detail display shows a Details button leading
            ' to the product page.
            Assert.Contains("<div class=""DetailProductDisplayControls""><a href=""" & Link(p) & """><img src=""styles/plain/images/buttons/Details.gif""", html)
        End Using
    End Sub

    Private Shared Sub Click(ByVal form As Control, ByVal button As String)
        ' Raises the named button's postback event directly with an empty argument, as a click
        ' would, without a real form post.
        CType(form.FindControl(button), IPostBackEventHandler).RaisePostBackEvent("")
    End Sub

    <Fact>
    Public Sub MailingListFormAddsAValidAddressAndRefusesOthers()
        Dim tag As String = Guid.NewGuid.ToString("N")
        Using Scope()
            Assert.True(ContactServices.MailingLists.CreateNewList("Private" & tag, 1))
            Assert.True(ContactServices.MailingLists.CreateNewList("Public" & tag, 0))
            ' The private list's ID is looked up by name, as CreateNewList returns only a Boolean.
            Dim listID As Integer = CInt(ContactServices.MailingLists.GetLists.Select("Name = 'Private" & tag & "'")(0)("ID"))
            ' Row 0 of the public lists is the list a ListID of 0 is expected to join.
            Dim firstPublic As Integer = CInt(ContactServices.MailingLists.GetPublicLists.Rows(0)("ID"))
            For Each chosen As Integer In New Integer() {listID, 0}
                Dim address As String = tag.Substring(0, 10) & chosen & "@example.com"
                Dim form As New MailingListSignupForm
                ' The form sits in an HtmlForm on a Page because ASP.NET renders input controls
                ' only inside a server form; event validation is off since the click is raised
                ' directly.
                Dim page As New Page With {.EnableEventValidation = False}
                Dim serverForm As New HtmlControls.HtmlForm
                page.Controls.Add(serverForm)
                serverForm.Controls.Add(form)
                form.ListID = chosen
                form.EmailAddress = address
                Click(form, "btnGoEmail")
                Dim html As String = Render(serverForm)
                Assert.Contains("<span class=""SuccessMessage"">Thank You!<br></span>", html)
                Assert.DoesNotContain("ErrorMessage"">Please", html)
                ' A chosen value of 0 must land in the first public list, any other value in the
                ' list given.
                Assert.True(ContactServices.MailingLists.CheckMemberShip(If(chosen = 0, firstPublic, listID), address))
            Next
            For Each bad As String In New String() {"not-an-address" & tag, "  "}
                Dim form As New MailingListSignupForm
                Dim page As New Page With {.EnableEventValidation = False}
                Dim serverForm As New HtmlControls.HtmlForm
                page.Controls.Add(serverForm)
                serverForm.Controls.Add(form)
                form.ListID = listID
                form.EmailAddress = bad
                Click(form, "btnGoEmail")
                Dim html As String = Render(serverForm)
                ' Two spaces count as no address and get the empty-field message; a string without
                ' an @ gets the invalid-address message.
                Assert.Contains("<span class=""ErrorMessage"">" & If(bad = "  ", "Please enter your email address", "Please enter a valid email address.") & "</span>", html)
                Assert.DoesNotContain("SuccessMessage", html)
            Next
            ' Only the address from the successful first pass reached the private list; the
            ' refused ones added nobody.
            Assert.Equal(1, ContactServices.MailingLists.GetMembers(listID).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub SearchBoxSendsTheKeywordToTheSearchPage()
        Using Scope()
            Dim form As New SearchBoxForm
            form.Keyword = "  red tea&cups "
            Dim html As String = Render(form)
            ' The keyword is echoed untrimmed, with & encoded as &amp;.
            Assert.StartsWith("<div class=""SearchBoxForm""><h4><span>" & SiteTerms.GetTerm("Search") & "</span></h4><div class=""SearchBoxFormContent""><input type=""text"" value=""  red tea&amp;cups """, html)
            Assert.Contains("<input type=""image"" name=""btnGoSearch"" id=""btnGoSearch"" src=""styles/plain/images/buttons/go.gif"" />", html)
            Click(form, "btnGoSearch")
            ' The redirect trims the keyword and URL-encodes it, spaces as + and & as %26.
            Assert.Equal("/Search.aspx?Keyword=red+tea%26cups", HttpContext.Current.Response.RedirectLocation)
        End Using
    End Sub

End Class
