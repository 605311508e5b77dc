' Renders a keyword search box as a composite web control with a title label, a text box, an image
' button and a default-button helper. The properties read and write the child controls after
' EnsureChildControls. Render writes fixed markup around the children. A click sends the browser
' to Search.aspx with the trimmed, URL-encoded keyword in the query string.
#Region " Namespaces "
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
#End Region

Namespace UIControls

    <ToolboxData("<{0}:SearchBoxForm runat=server></{0}:SearchBoxForm>")> _
    Public Class SearchBoxForm
        Inherits TorriTra.WebControls.CompositeControl

#Region " Controls "

        Protected WithEvents lblTitle As Label
        Protected WithEvents KeywordField As TextBox
        Protected WithEvents btnGoSearch As ImageButton
        Protected WithEvents DefaultButtons1 As MetaBuilders.WebControls.DefaultButtons

#End Region

#Region " Properties "

        ''' <summary>
        ''' Each accessor creates the children first if needed. A value set here replaces the
        ''' default given in CreateChildControls.
        ''' </summary>
        <Bindable(True), Category("Behavior")> Property Title() As String
            Get
                EnsureChildControls()
                Return lblTitle.Text
            End Get
            Set(ByVal Value As String)
                EnsureChildControls()
                lblTitle.Text = Value
            End Set
        End Property

        <Bindable(True), Category("Behavior")> Property Keyword() As String
            Get
                EnsureChildControls()
                ' Reads are trimmed, which matches the value the click handler puts into the
                ' search URL.
                Return KeywordField.Text.Trim
            End Get
            Set(ByVal Value As String)
                EnsureChildControls()
                KeywordField.Text = Value
            End Set
        End Property

        <Bindable(True), Category("Behavior")> Public Property GoButtonURL() As String
            Get
                EnsureChildControls()
                Return btnGoSearch.ImageUrl
            End Get
            Set(ByVal Value As String)
                EnsureChildControls()
                btnGoSearch.ImageUrl = Value
            End Set
        End Property

#End Region

        Protected Overrides Sub CreateChildControls()

            'Instantiate child controls
            Me.lblTitle = New Label
            ' The default title comes from the site-term lookup for "Search".
            Me.lblTitle.Text = TorriTra.IXNOTRO.Core.Content.SiteTerms.GetTerm("Search")

            Me.KeywordField = New TextBox
            Me.KeywordField.Columns = 10
            Me.KeywordField.CssClass = "FormInput"
            Me.KeywordField.ID = "KeywordField"

            Me.btnGoSearch = New ImageButton
            Me.btnGoSearch.ImageUrl = ImageHelper.GetThemedButton("go.gif")
            ' With validation off, a search postback is not blocked by invalid validators
            ' elsewhere on the page, such as an empty e-mail field.
            btnGoSearch.CausesValidation = False
            Me.btnGoSearch.ID = "btnGoSearch"

            Me.DefaultButtons1 = New MetaBuilders.WebControls.DefaultButtons
            Dim mb As New MetaBuilders.WebControls.DefaultButtonSetting
            ' The helper is keyed by the button and text box IDs set above. Renaming either
            ' control requires updating these strings.
            mb.Button = "btnGoSearch"
            mb.Parent = "KeywordField"
            Me.DefaultButtons1.Settings.Add(mb)

            'Put Child Controls in Control's Control Collection
            Controls.Add(Me.lblTitle)
            Controls.Add(Me.KeywordField)
            Controls.Add(Me.btnGoSearch)
            Controls.Add(Me.DefaultButtons1)

        End Sub

        ''' <summary>
        ''' Render names each child explicitly and skips the base class rendering, so only the
        ''' controls written here reach the page.
        ''' </summary>
        Protected Overrides Sub Render(ByVal output As HtmlTextWriter)

            output.Write("<div class=""SearchBoxForm"">")

            output.Write("<h4>")
            lblTitle.RenderControl(output)
            output.Write("</h4>")

            output.Write("<div class=""SearchBoxFormContent"">")

            KeywordField.RenderControl(output)

            output.Write("&nbsp;")
            btnGoSearch.RenderControl(output)

            output.Write("</div>")

            DefaultButtons1.RenderControl(output)

            output.Write("</div>")

        End Sub

        Private Sub btnGo_Click(ByVal sender As Object, ByVal e As ImageClickEventArgs) Handles btnGoSearch.Click
            'Ensure Child Controls have been created
            EnsureChildControls()

            ' Any exception raised while redirecting is dropped, so a failure leaves the current
            ' page to finish rendering as usual.
            Try
                ' With no current HTTP context there is no response to redirect, so the click does
                ' nothing.
                If Not HttpContext.Current Is Nothing Then
                    ' UrlEncode turns spaces into + and & into %26, so "red shoes & hats" becomes
                    ' Keyword=red+shoes+%26+hats. The relative URL resolves against the current
                    ' page's folder.
                    HttpContext.Current.Response.Redirect("Search.aspx?Keyword=" & HttpContext.Current.Server.UrlEncode(KeywordField.Text.Trim))
                End If
            Catch ex As Exception
            End Try
        End Sub

    End Class

End Namespace
