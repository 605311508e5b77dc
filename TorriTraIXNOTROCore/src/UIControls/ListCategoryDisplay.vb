' Renders one category as a list entry: a link to the category and its description, each wrapped
' in a styled div. The ListItemType passed to the constructor decides whether an outer Item or
' AlternateItem div wraps the output. Setting CategoryID or calling LoadCategory first builds the
' child controls, then looks up the category and fills the link and the label. The ID is kept in
' ViewState, while the loaded text lives in the child controls.
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.ComponentModel
Imports System.IO
Imports System.Xml.Serialization
Imports TorriTra.IXNOTRO.Core.Catalog
Imports TorriTra.IXNOTRO.Core.Content
Imports TorriTra.IXNOTRO.Core.Services

Namespace UIControls
<ToolboxData("<{0}:ListCategoryDisplay runat=server></{0}:ListCategoryDisplay>"), DefaultProperty("ProductID")> _
Public Class ListCategoryDisplay
    Inherits TorriTra.WebControls.CompositeControl

    Protected WithEvents _lnkName As System.Web.UI.WebControls.HyperLink
    Protected _description As System.Web.UI.WebControls.Label
    
    ' Maintain State
    <Bindable(True), Category("Behavior"), Description("Category ID to Display"), DefaultValue("0")> _
    Public Property CategoryID() As String
        Get
            Dim s As String
            s = ViewState("CategoryID")
            ' An unset entry and an empty string both pass this test and yield String.Empty.
            If s = Nothing Then
                Return String.Empty
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("CategoryID") = Value

            ' Set the new CategoryID
            Me.EnsureChildControls()
            ' The ID is written to ViewState before this conversion, and CInt throws on a
            ' non-numeric value.
            LoadCategory(CInt(Value))
        End Set
    End Property
    
    ' Add property for Template Type
    Protected _TemplateType As ListItemType
    Public Property TemplateType() As ListItemType
        Get
            Return _TemplateType
        End Get
        
        Set(ByVal Value As ListItemType)
            _TemplateType = Value
        End Set
    End Property

    Public Sub New(ByVal type As ListItemType)
        MyBase.New()
        ' Template Type set by the referencing control.
        Me.TemplateType = type
    End Sub

    Protected Overrides Sub CreateChildControls()
        
        _lnkName = New HyperLink()
        Controls.Add(_lnkName)

        _description = New Label()
        Controls.Add(_description)
    End Sub

    Public Sub LoadCategory(ByVal id As Integer)
        ' Set the new CategoryID
        EnsureChildControls()

        ' Stored as an Integer here, while the CategoryID setter stores a String, and the getter's
        ' String assignment accepts either.
        ViewState("CategoryID") = id
        Dim c As New Category
        c = CatalogServices.Categories.GetCategory(id)
        ' When no category is found, the link and the label keep whatever text they already had.
        If Not c Is Nothing Then
            ' Trimming and then re-adding the slash keeps exactly one separator. For example, a
            ' root of "/store" or "/store/" with id 5 gives "/store/Category.aspx?CategoryID=5".
            Dim cLink As String = System.IO.Path.Combine(WebAppSettings.SiteStandardRoot.TrimEnd("/"c) & "/", "Category.aspx?CategoryID=" & CStr(id))
            ' A custom page URL replaces the generated link and can also make the link open in a
            ' new window.
            If c.CustomPageOn Then
                cLink = c.CustomPageURL
                If c.CustomPageOpenInNewWindow Then
                    _lnkName.Target = "_blank"
                End If
            End If
            _lnkName.Text = c.Name
            _lnkName.NavigateUrl = cLink
            _description.Text = c.Description
        End If
        c = Nothing
    End Sub

    Protected Overrides Sub Render(ByVal output As HtmlTextWriter)
        ' Header, and any type not listed, emit no outer wrapper. Only Item and AlternatingItem
        ' open one, and it is closed at the end.
        Select Case Me._TemplateType
            Case ListItemType.Header
                ' nothing to do here
            Case ListItemType.Item
                output.AddAttribute(HtmlTextWriterAttribute.Class, "Item")
                output.RenderBeginTag(HtmlTextWriterTag.Div)
            Case ListItemType.AlternatingItem
                output.AddAttribute(HtmlTextWriterAttribute.class, "AlternateItem")
                output.RenderBeginTag(HtmlTextWriterTag.Div)
        End Select

        ' AddAttribute applies to the next RenderBeginTag, so each attribute must be added right
        ' before its tag.
        output.AddAttribute(HtmlTextWriterAttribute.Class, "ListCategoryDisplay")
        output.RenderBeginTag(HtmlTextWriterTag.Div)

        ' NAME
        output.AddAttribute(HtmlTextWriterAttribute.Class, "ListCategoryDisplayName")
        output.RenderBeginTag(HtmlTextWriterTag.Div)
        Me._lnkName.RenderControl(output)
        output.RenderEndTag()

        ' DESCRIPTION
        output.AddAttribute(HtmlTextWriterAttribute.Class, "ListCategoryDisplayDescription")
        output.RenderBeginTag(HtmlTextWriterTag.Div)
        Me._description.RenderControl(output)
        output.RenderEndTag()

        ' End Category
        output.RenderEndTag()
        ' End ListItemType
        If (Me._TemplateType = ListItemType.AlternatingItem) Or (Me._TemplateType = ListItemType.Item) Then
            ' Closes the outer Item or AlternateItem div. This condition must match the Select
            ' above, or the tags become unbalanced.
            output.RenderEndTag()
        End If

    End Sub

End Class
End Namespace
