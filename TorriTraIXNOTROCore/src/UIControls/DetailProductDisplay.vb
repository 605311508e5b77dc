' Renders one catalog product as a block holding a linked image, name and price, a description
' with a property list, and a cart or details button. Setting ProductID stores it in view state
' and calls LoadProduct, which builds the children if needed, fetches the product, runs the
' pricing pipeline and fills the links and label. SetChoices then picks the button's target and
' image, and GenerateProductProperties uses GeneratePropertyRow to build the property list as HTML
' list items. Render writes each child inside its own div with a fixed CSS class, all within one
' outer div.
Imports System
Imports System.IO
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports TorriTra.AmazonWebServices3
Imports TorriTra.IXNOTRO.Core.Catalog
Imports TorriTra.IXNOTRO.Core.Pipelines
Imports System.Globalization

Namespace UIControls

    <DefaultProperty("ProductID"), ToolboxData("<{0}:DetailProductDisplay runat=server></{0}:DetailProductDisplay>")> _
        Public Class DetailProductDisplay
        Inherits TorriTra.WebControls.CompositeControl

        ''' <summary>
        ''' These children are created in CreateChildControls, filled by LoadProduct and SetChoices,
        ''' and written out by Render.
        ''' </summary>
        Protected WithEvents _lnkImage As HyperLink
        Protected WithEvents _lnkName As HyperLink
        Protected WithEvents _lnkPrice As HyperLink
        Protected WithEvents _lblDescription As Label
        Protected WithEvents _AddToCartButton As HyperLink

        ''' <summary>
        ''' Published access to product ID for this display
        ''' </summary>
        <Bindable(True), Category("Behavior"), DefaultValue("0"), _
            Description("Product ID to Display")> _
            Public Property ProductID() As String
            Get
                Dim s As String
                s = CStr(ViewState("ProductID"))
                ' In VB, comparing a string with Nothing using = is also true for an empty string,
                ' so a missing entry and an empty one both return String.Empty.
                If s = Nothing Then
                    Return String.Empty
                Else
                    Return s
                End If
            End Get

            Set(ByVal Value As String)
                ViewState("ProductID") = Value
                ' Setting the ID reloads the display immediately, so the children are built before
                ' LoadProduct fills them.
                EnsureChildControls()
                LoadProduct(Value)
            End Set
        End Property

        ''' <summary>
        ''' Override to create child controls at runtime
        ''' </summary>
        Protected Overrides Sub CreateChildControls()
            _lnkImage = New HyperLink
            Controls.Add(_lnkImage)

            _lnkName = New HyperLink
            Controls.Add(_lnkName)

            _lnkPrice = New HyperLink
            Controls.Add(_lnkPrice)

            _lblDescription = New Label()
            Controls.Add(_lblDescription)

            _AddToCartButton = New HyperLink
            ' Add-to-cart is only the initial image; SetChoices replaces it each time a product
            ' loads.
            _AddToCartButton.ImageUrl = ImageHelper.GetThemedButton("AddToCart.gif")
            Controls.Add(_AddToCartButton)

        End Sub

        ''' <summary>
        ''' Load the product display with the specified product values
        ''' </summary>
        Public Sub LoadProduct(ByVal id As String)
            'Ensure Controls are created before filling them
            EnsureChildControls()

            ' Storing the ID here keeps ProductID in step when LoadProduct is called directly
            ' rather than through the setter.
            ViewState("ProductID") = id
            Dim p As New Product
            ' The new Product above is replaced by the lookup result; when that is Nothing, every
            ' child keeps its previous content.
            p = CatalogServices.Products.GetProduct(id)
            If Not p Is Nothing Then
                Dim navUrl As String
                ' The root is trimmed of trailing slashes and given exactly one, so Path.Combine
                ' adds no separator; a root of /store or /store/ both give
                ' /store/ProductInfo.aspx?productid=5 for ID 5.
                navUrl = System.IO.Path.Combine(WebAppSettings.SiteStandardRoot.TrimEnd("/"c) & "/", "ProductInfo.aspx?productid=" & id)

                _lnkName.Text = p.ProductName
                _lnkName.NavigateUrl = navUrl
                _lnkImage.NavigateUrl = navUrl
                _lnkPrice.NavigateUrl = navUrl

                ' The pipeline gets the product before any price is read below, so a price it sets
                ' on the product is the one displayed.
                ProductPricingPipeline.Run(p)

                ' Products with type ID -100 take price and image from AmazonCache; when the cache
                ' has no entry, the price text and image are left unset.
                If p.ProductTypeID = -100 Then
                    Dim amzProd As AmazonProduct = AmazonCache.GetAmazonProduct(p.ID)
                    If Not amzProd Is Nothing Then
                        ' A higher list price shows both prices, list above discounted; for
                        ' example list 20 and our price 15 render $20.00 then $15.00 under en-US,
                        ' while equal prices show only one.
                        If amzProd.ListPrice > amzProd.OurPrice Then
                            _lnkPrice.Text = "<span class=""ListPrice"">" & String.Format("{0:C}", amzProd.ListPrice) & "</span><br><span class=""SitePriceDiscounted"">" & String.Format("{0:C}", amzProd.OurPrice) & "</span>"
                        Else
                            _lnkPrice.Text = String.Format("{0:C}", amzProd.OurPrice)
                        End If
                        _lnkImage.ImageUrl = amzProd.ImageURLSmall
                    End If
                Else
                    ' Other products follow the same rule with ListPrice against SitePrice.
                    If p.ListPrice > p.SitePrice Then
                        _lnkPrice.Text = "<span class=""ListPrice"">" & String.Format("{0:C}", p.ListPrice) & "</span><br><span class=""SitePriceDiscounted"">" & String.Format("{0:C}", p.SitePrice) & "</span>"
                    Else
                        _lnkPrice.Text = String.Format("{0:C}", p.SitePrice)
                    End If
                    _lnkImage.ImageUrl = ImageHelper.GetSmallImageForProduct(id)
                End If

                ' Label text is written as markup, so the description span and the property list
                ' render as HTML.
                _lblDescription.Text = "<span class=""DetailProductDisplayDescription"">" & p.ShortDescription & "</span>"
                _lblDescription.Text &= "<ul>" & GenerateProductProperties(p) & "</ul>"

                'check for choices - if product has choices then more information button
                SetChoices(p)

            End If
        End Sub


        ''' <summary>
        ''' Render the control
        ''' </summary>
        Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)


            ' AddAttribute applies to the next RenderBeginTag, so each class attribute is added
            ' immediately before its div; Render uses the child fields directly without calling
            ' EnsureChildControls.
            output.AddAttribute(HtmlTextWriterAttribute.Class, "DetailProductDisplay")
            output.RenderBeginTag(HtmlTextWriterTag.Div)


            output.AddAttribute(HtmlTextWriterAttribute.Class, "DetailProductDisplayImage")
            output.RenderBeginTag(HtmlTextWriterTag.Div)
            _lnkImage.RenderControl(output)
            output.RenderEndTag()

            output.AddAttribute(HtmlTextWriterAttribute.Class, "DetailProductDisplayName")
            output.RenderBeginTag(HtmlTextWriterTag.Div)
            _lnkName.RenderControl(output)
            output.RenderEndTag()

            output.AddAttribute(HtmlTextWriterAttribute.Class, "DetailProductDisplayPrice")
            output.RenderBeginTag(HtmlTextWriterTag.Div)
            _lnkPrice.RenderControl(output)
            output.RenderEndTag()

            output.AddAttribute(HtmlTextWriterAttribute.Class, "DetailProductDisplayDescription")
            output.RenderBeginTag(HtmlTextWriterTag.Div)
            _lblDescription.RenderControl(output)
            output.RenderEndTag()

            output.AddAttribute(HtmlTextWriterAttribute.Class, "DetailProductDisplayControls")
            output.RenderBeginTag(HtmlTextWriterTag.Div)
            _AddToCartButton.RenderControl(output)
            output.RenderEndTag()

            ' Closes the outer DetailProductDisplay div opened first.
            output.RenderEndTag()

        End Sub

        ''' <summary>
        ''' Determine what choices exist for this product and
        ''' set the add to cart button accordingly
        ''' </summary>
        ''' <param name="p">Product to set choices for</param>
        Private Sub SetChoices(ByRef p As Product)
            'Ensure Controls are created before filling them
            EnsureChildControls()

            Dim choices() As ProductChoice
            choices = CatalogServices.ProductChoices.GetChoicesForProduct(p.ID)
            ' The button defaults to the details link and image; only a choice list that exists
            ' and is empty switches it to quick add, so a Nothing result keeps the details link.
            _AddToCartButton.NavigateUrl = _lnkName.NavigateUrl
            _AddToCartButton.ImageUrl = ImageHelper.GetThemedButton("Details.gif")
            If choices IsNot Nothing AndAlso choices.Length < 1 Then
                'Make quick add
                _AddToCartButton.NavigateUrl = "productinfo.aspx?QuickAddProductID=" & p.ID
                _AddToCartButton.ImageUrl = ImageHelper.GetThemedButton("AddToCart.gif")
            End If
            ' Type -100 products always end with the details link, overriding quick add even when
            ' they have no choices.
            If p.ProductTypeID = -100 Then
                _AddToCartButton.NavigateUrl = _lnkName.NavigateUrl
                _AddToCartButton.ImageUrl = ImageHelper.GetThemedButton("Details.gif")
            End If
            choices = Nothing
        End Sub

        ''' <summary>
        ''' Compile and generate the html for the current property set
        ''' </summary>
        Private Function GenerateProductProperties(ByRef prod As Product) As String

            Dim result As String = ""

            Dim prodType As ProductType = New ProductType()
            ' The new ProductType is replaced by the lookup; a Nothing result makes the function
            ' return an empty string.
            prodType = CatalogServices.ProductTypes.GetProductType(prod.ProductTypeID)
            If Not prodType Is Nothing Then


                Dim tableProperties As DataTable = CatalogServices.ProductTypes.GetCurrentPropertiesAsDataTable(prodType.ID)


                ' Properties are visited in table order; one hidden from the site or of a type
                ' matching no case adds nothing.
                For i As Integer = 0 To tableProperties.Rows.Count - 1

                    Dim prodProperty As ProductProperty = New ProductProperty()
                    'Load property object
                    prodProperty = CatalogServices.ProductProperties.GetProperty(tableProperties.Rows(i).Item("id"))

                    If prodProperty.DisplayOnSite Then

                        'Handle each property type accordingly
                        Select Case prodProperty.TypeCode
                            Case ProductPropertyType.CurrencyField
                                ' Formats the stored number as currency in the property's own
                                ' culture. For example, 12.5 with en-US gives $12.50. An empty
                                ' stored value gives an empty row; Double.Parse throws on a
                                ' non-numeric stored value.
                                Dim culture As CultureInfo = CultureInfo.CreateSpecificCulture(prodProperty.CultureCode)
                                Dim currencyValue As String = CatalogServices.Products.GetPropertyValue(prod.ID, prodProperty.ID)
                                If String.IsNullOrEmpty(currencyValue) Then
                                    result += GeneratePropertyRow(prodProperty.DisplayName, "")
                                ElseIf Not culture Is Nothing Then
                                    result += GeneratePropertyRow(prodProperty.DisplayName, String.Format(culture, "{0:c}", Double.Parse(currencyValue)))
                                Else
                                    result += GeneratePropertyRow(prodProperty.DisplayName, String.Format("{0:c}", Double.Parse(currencyValue)))
                                End If
                            Case ProductPropertyType.DateField
                                ' Stored dates are parsed as en-US, so month comes before day,
                                ' then shown in the current culture's short date pattern; an empty
                                ' value gives an empty row and an unparsable one throws.
                                Dim dt As New DateTime()
                                Dim dateValue As String = CatalogServices.Products.GetPropertyValue(prod.ID, prodProperty.ID)
                                If String.IsNullOrEmpty(dateValue) Then
                                    result += GeneratePropertyRow(prodProperty.DisplayName, "")
                                Else
                                    dt = DateTime.Parse(dateValue, CultureInfo.CreateSpecificCulture("en-US"))
                                    result += GeneratePropertyRow(prodProperty.DisplayName, String.Format("{0:d}", dt))
                                End If
                                dt = Nothing
                            Case ProductPropertyType.MultipleChoiceField
                                'get the properties choices
                                Dim tableChoices As DataTable = CatalogServices.ProductProperties.GetChoices(prodProperty.ID)
                                Dim choice As String = ""
                                ' The stored value is a choice ID; every row is compared with it,
                                ' the value is fetched again each time, and the last matching name
                                ' wins, leaving an empty string if none match.
                                For j As Integer = 0 To tableChoices.Rows.Count - 1
                                    'find the choice that matches our value
                                    If (tableChoices.Rows(j).Item("id") = CatalogServices.Products.GetPropertyValue(prod.ID, prodProperty.ID)) Then
                                        choice = tableChoices.Rows(j).Item("ChoiceName")
                                    End If
                                Next
                                'now we have the choice
                                result += GeneratePropertyRow(prodProperty.DisplayName, choice)
                            Case ProductPropertyType.TextField
                                ' Text values are shown exactly as stored.
                                result += GeneratePropertyRow(prodProperty.DisplayName, CatalogServices.Products.GetPropertyValue(prod.ID, prodProperty.ID))
                        End Select
                    End If

                    prodProperty = Nothing
                Next
            End If

            prodType = Nothing

            Return result
        End Function

        ''' <summary>
        ''' Generate html row for specific property name and value
        ''' </summary>
        Private Function GeneratePropertyRow(ByVal propertyName As String, ByVal propertyValue As String) As String
            ' Builds one list item with label and value separated by a non-breaking space; both
            ' strings go into the markup as given.
            Dim result As String = ""
            result += "<li><span class=""ProductPropertyLabel"">" & propertyName & "</span>&nbsp;"
            result += "<span class=""ProductProperty"">" & propertyValue & "</span></li>"
            Return result
        End Function

    End Class

End Namespace
