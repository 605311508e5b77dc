' Renders one catalog category as a linked image over a linked name. Setting CategoryID stores it
' and calls LoadCategory, which looks up the category, chooses the link target, builds the image
' URL and, when UseTinyImages is on, scales the image. UseTinyImages must be set before CategoryID
' for scaling to take effect. Render wraps the two links in divs with fixed CSS classes.
Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace UIControls


    <DefaultProperty("CategoryID")> _
    <ToolboxData("<{0}:SingleCategoryDisplay runat=server></{0}:SingleCategoryDisplay>")> _
        Public Class SingleCategoryDisplay
        Inherits TorriTra.WebControls.CompositeControl

        Protected WithEvents _lnkImage As HyperLink
        Protected WithEvents _lnkName As HyperLink

        <Bindable(True), Category("Behavior"), DefaultValue("0"), _
        Description("Category ID to Display")> _
        Public Property CategoryID() As String
            Get
                Dim s As String
                s = CType(ViewState("CategoryID"), String)
                ' Comparing with Nothing via = is also true for an empty string, so both return
                ' String.Empty.
                If s = Nothing Then
                    Return String.Empty
                Else
                    Return s
                End If
            End Get

            Set(ByVal Value As String)
                ViewState("CategoryID") = Value
                EnsureChildControls()
                ' CInt throws on an empty or non-numeric value, so an empty string cannot be
                ' assigned.
                LoadCategory(CInt(Value))
            End Set
        End Property

        <Bindable(True), Category("Behavior"), DefaultValue(False), _
        Description("Use Tiny Images")> _
        Public Property UseTinyImages() As Boolean
            Get
                Dim o As Object = ViewState("UseTinyImages")
                If o Is Nothing Then
                    Return False
                Else
                    Return CType(o, Boolean)
                End If
            End Get
            Set(ByVal Value As Boolean)
                ViewState("UseTinyImages") = Value
            End Set
        End Property

        Protected Overrides Sub CreateChildControls()

            _lnkImage = New HyperLink
            Controls.Add(_lnkImage)

            _lnkName = New HyperLink
            Controls.Add(_lnkName)


        End Sub


        Public Sub LoadCategory(ByVal id As Integer)
            'Ensure Controls are created before filling them
            EnsureChildControls()

            ' An Integer is stored here, and the CategoryID getter converts it back to text, so 7
            ' reads as "7".
            ViewState("CategoryID") = id

            Dim cat As Catalog.Category
            cat = CatalogServices.Categories.GetCategory(id)
            If Not cat Is Nothing Then
                Dim navUrl As String
                ' The default link is category.aspx under the site root with one trailing slash;
                ' an enabled custom page URL replaces it and may open in a new window.
                navUrl = System.IO.Path.Combine(WebAppSettings.SiteStandardRoot.TrimEnd("/"c) & "/", "category.aspx?categoryID=" & id)
                If cat.CustomPageOn Then
                    navUrl = cat.CustomPageURL
                    If cat.CustomPageOpenInNewWindow Then
                        _lnkName.Target = "_blank"
                    End If
                End If

                'set link data
                _lnkName.Text = cat.Name
                _lnkName.NavigateUrl = navUrl

                Dim ImageFile As String = cat.ImageURL
                ' Backslashes become forward slashes for the URL, so images\cat.jpg joins the root
                ' as images/cat.jpg.
                ImageFile = ImageFile.Replace("\", "/")

                _lnkImage.ImageUrl = System.IO.Path.Combine(WebAppSettings.SiteStandardRoot.TrimEnd("/"c) & "/", ImageFile)
                If UseTinyImages = True Then
                    ' Tiny mode reads the stored image's size; a 0 by 0 result falls back to the
                    ' configured small size, which is then scaled proportionally to fit within the
                    ' tiny width and height.
                    Dim _ii As TorriTra.IXNOTRO.Core.ImageHelper.ImageInfo = ImageHelper.GetImageInformation(cat.ImageURL)
                    If _ii.Width = 0 And _ii.Height = 0 Then
                        _ii.Width = WebAppSettings.ImagesSmallWidth
                        _ii.Height = WebAppSettings.ImagesSmallHeight
                    End If
                    Dim _di As ImageHelper.ImageInfo = ImageHelper.GetProportionalImageDimensionsForImage(_ii, WebAppSettings.ImagesTinyWidth, WebAppSettings.ImagesTinyHeight)
                    _lnkImage.Width = Unit.Pixel(_di.Width)
                    _lnkImage.Height = Unit.Pixel(_di.Height)
                End If
                _lnkImage.NavigateUrl = navUrl

                ' A blank or whitespace-only image path hides the image link, although its URL was
                ' still set above.
                If cat.ImageURL.Trim.Length < 1 Then
                    _lnkImage.Visible = False
                Else
                    _lnkImage.Visible = True
                End If
            End If
        End Sub


        Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)


            ' Writes the wrappers as literal markup; a hidden image link renders nothing, but its
            ' empty div is still written.
            output.Write("<div class=""SingleCategoryDisplay"">")


            output.Write("<div class=""SingleCategoryDisplayImage"">")
            _lnkImage.RenderControl(output)
            output.Write("</div>")

            output.Write("<div class=""SingleCategoryDisplayName"">")
            _lnkName.RenderControl(output)
            output.Write("</div>")

            output.Write("</div>")

        End Sub

    End Class
End Namespace
