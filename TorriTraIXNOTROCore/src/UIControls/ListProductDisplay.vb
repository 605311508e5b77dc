Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TorriTra.WebControls
Imports Microsoft.ApplicationBlocks.ExceptionManagement

Namespace UIControls
''' <summary>
''' Composite control showing a product's name and price as two links to the same ProductInfo.aspx
''' page, wrapped in an Item or AlternateItem div according to TemplateType.
''' </summary>
<DefaultProperty("ProductID"), _
ToolboxData("<{0}:ListProductDisplay runat=server></{0}:ListProductDisplay>")> _
    Public Class ListProductDisplay
  Inherits WebControls.CompositeControl

#Region " Child Controls "

  Protected WithEvents _lnkName As System.Web.UI.WebControls.HyperLink
  Protected WithEvents _lnkPrice As HyperLink

#End Region

#Region "Member Variables"

  ''' <summary>
  ''' Setting the ID immediately loads the product into the child links. The getter returns empty
  ''' when nothing is stored; DefaultValue("0") is designer metadata only.
  ''' </summary>
  <Category("Behavior"), Bindable(True), DefaultValue("0"), Description("Product ID to Display")> _
  Public Property ProductID() As String
    Get
      Dim s As String = CType(ViewState("ProductID"), String)
      If s Is Nothing Then
        Return String.Empty
      Else
        Return s
      End If
    End Get
    Set(ByVal value As String)
      ViewState("ProductID") = value
      Me.EnsureChildControls()
      Me.LoadProduct(value)
    End Set
  End Property

  ''' <summary>
  ''' Held in a plain field, not ViewState, so it keeps only the value given in this request,
  ''' normally through the constructor.
  ''' </summary>
  Protected _TemplateType As ListItemType
  Public Property TemplateType() As ListItemType
    Get
      Return _TemplateType
    End Get
    Set(ByVal Value As ListItemType)
      _TemplateType = Value
    End Set
  End Property

#End Region

#Region " Creation, Bindings, and Initialization "

  Public Sub New(ByVal type As ListItemType)
    Me.TemplateType = type
  End Sub

  ''' <summary>
  ''' LoadProduct and the ProductID setter call EnsureChildControls, so both links exist before they
  ''' are filled.
  ''' </summary>
  Protected Overrides Sub CreateChildControls()

    _lnkName = New HyperLink
    Controls.Add(_lnkName)

    _lnkPrice = New HyperLink
    Controls.Add(_lnkPrice)

  End Sub

#Region " Data Binding Helpers "

  ''' <summary>
  ''' If no product is found, the links keep whatever text and URL they had before.
  ''' </summary>
  Public Sub LoadProduct(ByVal id As String)

    Me.EnsureChildControls()
    Me.ViewState("ProductID") = id

    Dim p As New Catalog.Product

    p = CatalogServices.Products.GetProduct(id)

    If Not p Is Nothing Then
      Dim link As String = IO.Path.Combine(WebAppSettings.SiteStandardRoot.TrimEnd("/"c) & "/", "ProductInfo.aspx?productid=" & id)
      _lnkName.Text = p.ProductName
      _lnkName.NavigateUrl = link
      _lnkPrice.NavigateUrl = link

      ' The pricing pipeline runs before SitePrice is read below.
      Pipelines.ProductPricingPipeline.Run(p)

      ' Check for Amazon Products
      If p.ProductTypeID = Catalog.ProductTypeIDEnum.AmazonWishList Then
        ' Wish-list products take their price from AmazonCache instead; if nothing is cached, the
        ' price link has no text set.
        Dim amazonProd As AmazonWebServices3.AmazonProduct = TorriTra.IXNOTRO.Core.AmazonCache.GetAmazonProduct(p.ID)
        If Not amazonProd Is Nothing Then
          ' A higher list price shows both prices in separate spans for styling. {0:C} formats
          ' with the current culture's currency.
          If amazonProd.ListPrice > amazonProd.OurPrice Then
            _lnkPrice.Text = "<span class=""ListPrice"">" & String.Format("{0:C}", amazonProd.ListPrice) & "</span><br><span class=""SitePriceDiscounted"">" & String.Format("{0:C}", amazonProd.OurPrice) & "</span>"
          Else
            _lnkPrice.Text = String.Format("{0:C}", amazonProd.OurPrice)
          End If
        End If
        amazonProd = Nothing

      Else
        If p.ListPrice > p.SitePrice Then
          _lnkPrice.Text = "<span class=""ListPrice"">" & String.Format("{0:C}", p.ListPrice) & "</span><br><span class=""SitePriceDiscounted"">" & String.Format("{0:C}", p.SitePrice) & "</span>"
        Else
          _lnkPrice.Text = String.Format("{0:C}", p.SitePrice)
        End If
      End If

    End If

  End Sub

#End Region

#End Region

#Region "Rendering"

  Protected Overrides Sub Render(ByVal output As HtmlTextWriter)

    ' The outer div opens only for Item and AlternatingItem; other template types render without
    ' the wrapper.
    Select Case _TemplateType
      Case ListItemType.Item
        output.AddAttribute(HtmlTextWriterAttribute.Class, "Item")
        output.RenderBeginTag(HtmlTextWriterTag.Div)
      Case ListItemType.AlternatingItem
        output.AddAttribute(HtmlTextWriterAttribute.Class, "AlternateItem")
        output.RenderBeginTag(HtmlTextWriterTag.Div)
    End Select

    output.AddAttribute(HtmlTextWriterAttribute.Class, "ListProductDisplay")
    output.RenderBeginTag(HtmlTextWriterTag.Div)

    output.AddAttribute(HtmlTextWriterAttribute.Class, "ListProductDisplayName")
    output.RenderBeginTag(HtmlTextWriterTag.Div)

    _lnkName.RenderControl(output)

    output.RenderEndTag()

    output.AddAttribute(HtmlTextWriterAttribute.Class, "ListProductDisplayPrice")
    output.RenderBeginTag(HtmlTextWriterTag.Div)

    _lnkPrice.RenderControl(output)

    output.RenderEndTag()

    output.RenderEndTag()

    ' This must mirror the opening condition above, or the rendered tags become unbalanced.
    If (_TemplateType = ListItemType.Item) Or (_TemplateType = ListItemType.AlternatingItem) Then
      output.RenderEndTag()
    End If

  End Sub

#End Region

End Class
End Namespace
