' Builds a web control that shows one product as a linked image, a linked name, a linked price and
' an optional new-product badge. Setting ProductID, or calling LoadProduct or LoadWithProduct,
' fills the child controls, which CreateChildControls makes on demand through EnsureChildControls.
' Render then writes them inside fixed div wrappers with their own CSS classes. The product ID and
' the tiny-image choice are kept in ViewState so they survive postbacks.
Option Strict On
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace UIControls

    ''' <summary>
    ''' The SingleProductDisplay will take a product ID and display a small image, product name, and price.
    ''' </summary>
    ''' <remarks></remarks>
  <ToolboxData("<{0}:SingleProductDisplay runat=server></{0}:SingleProductDisplay>"), DefaultProperty("ProductID")> Public Class SingleProductDisplay
        Inherits WebControls.CompositeControl
        ''' <summary>
        ''' The three links all point to the same product page URL built in LoadWithProduct.
        ''' </summary>
        Protected WithEvents _lnkImage As System.Web.UI.WebControls.HyperLink
        Protected WithEvents _lnkPrice As System.Web.UI.WebControls.HyperLink
        Protected WithEvents _lnkName As System.Web.UI.WebControls.HyperLink


        ''' <summary>
        ''' The badge image; Render writes it only once its ImageUrl has been set.
        ''' </summary>
        Protected _imgNew As System.Web.UI.WebControls.Image


        <Category("Behavior"), Description("Product ID to Display"), Bindable(True), DefaultValue("0")> Public Property ProductID() As String
            Get
                ' A missing ViewState entry gives Nothing, which VB compares equal to
                ' vbNullString, so both a missing and an empty ID read back as String.Empty.
                Dim myProductId As String
                myProductId = CStr(ViewState("ProductID"))
                If myProductId = vbNullString Then
                    Return String.Empty
                Else
                    Return myProductId
                End If
            End Get
            Set(ByVal Value As String)
                ' Storing the ID loads the product straight away, so the link text and price are
                ' filled without a separate load call.
                Me.ViewState("ProductID") = Value
                EnsureChildControls()
                LoadProduct(Value)

            End Set
        End Property

        <Category("Behavior"), Description("Use Tiny Images"), Bindable(True), DefaultValue(False)> Public Property UseTinyImages() As Boolean
            Get
                Dim bOut As Boolean
                ' CBool of a missing ViewState entry is False, so the default is normal-size
                ' images.
                bOut = CBool(ViewState("UseTinyImages"))
                If bOut = False Then
                    Return False
                Else
                    Return bOut
                End If
            End Get
            Set(ByVal Value As Boolean)
                Me.ViewState("UseTinyImages") = Value
            End Set
        End Property

        ''' <summary>
        ''' The order in Controls does not set the layout, because Render writes each child
        ''' explicitly.
        ''' </summary>
        Protected Overrides Sub CreateChildControls()
            _lnkImage = New HyperLink
            Me.Controls.Add(_lnkImage)
            _lnkName = New HyperLink
            Me.Controls.Add(_lnkName)
            _lnkPrice = New HyperLink
            Me.Controls.Add(_lnkPrice)

            _imgNew = New Image
            Me.Controls.Add(_imgNew)
        End Sub

        Public Sub LoadProduct(ByVal id As String)
            Dim p As New Catalog.Product
            ' The Product created above is replaced by the lookup result; if the lookup yields
            ' Nothing, LoadWithProduct changes nothing.
            p = CatalogServices.Products.GetProduct(id)
            LoadWithProduct(p)
            p = Nothing
        End Sub

        Public Sub LoadWithProduct(ByRef p As Catalog.Product)
            Dim strMyImageURL As String
            EnsureChildControls()

            If Not p Is Nothing Then
                ' ViewState is overwritten with the loaded product's own ID, so ProductID reports
                ' the product actually shown.
                ViewState("ProductID") = p.ID   'Save the ID
                ' The root is trimmed of trailing slashes and given exactly one, so a root of
                ' "/store//" gives "/store/ProductInfo.aspx?productid=42" for product 42.
                strMyImageURL = System.IO.Path.Combine(WebAppSettings.SiteStandardRoot.TrimEnd("/"c) & "/", "ProductInfo.aspx?productid=" & p.ID)

                _lnkName.Text = p.ProductName  'Set given name
                _lnkName.NavigateUrl = strMyImageURL

                ' The pricing pipeline runs on the product before ListPrice and SitePrice are read
                ' below.
                Pipelines.ProductPricingPipeline.Run(p)

                'next is getting the image... set that now

                Dim myImg As New Image

                ' Products with type ID -100 take their name, price and image from AmazonCache
                ' instead of the catalog; if the cache has nothing, the catalog name stays and the
                ' price and image are left unset.
                If p.ProductTypeID = -100 Then
                    Dim thisAmazonProduct As New AmazonWebServices3.AmazonProduct
                    thisAmazonProduct = AmazonCache.GetAmazonProduct(p.ID)

                    If Not thisAmazonProduct Is Nothing Then
                        _lnkName.Text = thisAmazonProduct.ProductName

                        ' A list price above the selling price shows both in styled spans, for
                        ' example 20 and 15; an equal or lower list price shows only the selling
                        ' price.
                        If thisAmazonProduct.ListPrice > thisAmazonProduct.OurPrice Then
                            'show both listprice and good price
                            _lnkPrice.Text = "<span class=""ListPrice"">" & String.Format("{0:C}", thisAmazonProduct.ListPrice) & "</span><br><span class=""SitePriceDiscounted"">" & String.Format("{0:C}", thisAmazonProduct.OurPrice) & "</span>"
                        Else
                            'show only our price
                            _lnkPrice.Text = String.Format("{0:C}", thisAmazonProduct.OurPrice)
                        End If

                        myImg.ImageUrl = thisAmazonProduct.ImageURLSmall
                        myImg.AlternateText = thisAmazonProduct.Asin & " - " & thisAmazonProduct.ProductName
                        myImg.BorderWidth = System.Web.UI.WebControls.Unit.Pixel(0)

                    End If
                    thisAmazonProduct = Nothing

                Else
                    'Else set value with listprice
                    If p.ListPrice > p.SitePrice Then
                        'show both listprice and good price
                        _lnkPrice.Text = "<span class=""ListPrice"">" & String.Format("{0:C}", p.ListPrice) & "</span><br><span class=""SitePriceDiscounted"">" & String.Format("{0:C}", p.SitePrice) & "</span>"
                    Else
                        'show only our price
                        _lnkPrice.Text = String.Format("{0:C}", p.SitePrice)
                    End If
                    myImg.ImageUrl = ImageHelper.GetSmallImageForProduct(p.ID)
                    myImg.AlternateText = p.ID & " - " & p.ProductName
                    myImg.BorderWidth = System.Web.UI.WebControls.Unit.Pixel(0)

#Region "   Forcing Product Dimensions For Singles"

                    ' When the small image's size cannot be read and comes back as 0 by 0, the
                    ' configured small image size is used as the basis for scaling.
                    Dim myImgInfo As ImageHelper.ImageInfo = ImageHelper.GetImageInformation(p.ImageFileSmall)
                    If myImgInfo.Width = 0 And myImgInfo.Height = 0 Then
                        myImgInfo.Width = WebAppSettings.ImagesSmallWidth
                        myImgInfo.Height = WebAppSettings.ImagesSmallHeight
                    End If

                    ' Tiny images are always scaled proportionally to fit the tiny limits; normal
                    ' images are resized only when ImagesForceSizes is on, and otherwise keep
                    ' their natural size.
                    If UseTinyImages() = True Then
                        Dim useTinydims As ImageHelper.ImageInfo = ImageHelper.GetProportionalImageDimensionsForImage(myImgInfo, WebAppSettings.ImagesTinyWidth, WebAppSettings.ImagesTinyHeight)
                        myImg.Width = Unit.Pixel(useTinydims.Width)
                        myImg.Height = Unit.Pixel(useTinydims.Height)
                    Else
                        If WebAppSettings.ImagesForceSizes = True Then
                            Dim usedims As ImageHelper.ImageInfo = ImageHelper.GetProportionalImageDimensionsForImage(myImgInfo, WebAppSettings.ImagesSmallWidth, WebAppSettings.ImagesSmallHeight)
                            myImg.Width = Unit.Pixel(usedims.Width)
                            myImg.Height = Unit.Pixel(usedims.Height)
                        End If
                    End If
#End Region
                End If

                _lnkPrice.NavigateUrl = strMyImageURL

                ' The badge needs the setting on, normal-size images and a type ID other than
                ' -100; with NewProductBadgeDays 7, a product created 3 days ago is shown as new
                ' and one created 10 days ago is not.
                If WebAppSettings.NewProductBadgeAllowed = True And UseTinyImages() = False And p.ProductTypeID <> -100 Then 'not setup, not available for Amazon, no image for Tiny
                    Dim beforeDate As Date = Date.Now.AddDays(-1 * WebAppSettings.NewProductBadgeDays)

                    If p.CreationDate >= beforeDate Then
                        _imgNew.ImageUrl = ImageHelper.GetThemedButton("NewProduct.gif")
                        _imgNew.Visible = True
                    Else
                        _imgNew.Visible = False
                    End If
                End If

                ' The image goes inside the image link so that clicking it opens the product page.
                _lnkImage.Controls.Add(myImg)
                _lnkImage.NavigateUrl = strMyImageURL
            End If

        End Sub

        Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)
            output.Write("<div class=""SingleProductDisplay"">")

            output.Write("<div class=""SingleProductDisplayImage"">")
            _lnkImage.RenderControl(output)
            output.Write("</div>")

            ' The badge wrapper is written only when a badge URL was set, which LoadWithProduct
            ' does only for products inside the new-product window.
            If _imgNew.ImageUrl.Length > 0 Then
                output.Write("<div class=""NewProductBadge"">")
                _imgNew.RenderControl(output)
                output.Write("</div>")
            End If

            output.Write("<div class=""SingleProductDisplayName"">")
            _lnkName.RenderControl(output)
            output.Write("</div>")

            output.Write("<div class=""SingleProductDisplayPrice"">")
            _lnkPrice.RenderControl(output)
            output.Write("</div>")

            output.Write("</div>")
        End Sub

    End Class

End Namespace
