' Renders a mailing-list signup box as a composite web control. CreateChildControls builds the
' labels, the address text box, the image button, a regular-expression validator and a
' default-button helper. Each property accessor calls EnsureChildControls first, so the properties
' work before rendering. Render writes fixed HTML around the child controls. On click, the handler
' validates the address, picks either the configured ListID or the first public list, adds the
' member, and shows the error or success label. ListID is kept in ViewState, while the text
' properties live in the child controls themselves.
#Region " Namespaces "
Imports System.ComponentModel
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
#End Region

Namespace UIControls

    ''' <summary>
    ''' ToolboxData sets the tag the page designer inserts when the control is dropped on a page.
    ''' </summary>
    <ToolboxData("<{0}:MailingListSignupForm runat=server></{0}:MailingListSignupForm>")> _
    Public Class MailingListSignupForm
        Inherits TorriTra.WebControls.CompositeControl

#Region " Controls "

        ''' <summary>
        ''' These fields are assigned only in CreateChildControls. They stay Nothing until then,
        ''' which is why every accessor calls EnsureChildControls before using them.
        ''' </summary>
        Protected WithEvents lblTitle As Label
        Protected WithEvents lblError As Label
        Protected WithEvents EmailAddressField As TextBox
        Protected WithEvents btnGoEmail As ImageButton
        Protected WithEvents lblInstructions As Label
        Protected WithEvents lblSuccess As Label
        Protected WithEvents valEmail As RegularExpressionValidator
        Protected WithEvents DefaultButtons1 As MetaBuilders.WebControls.DefaultButtons

#End Region

#Region " Properties "

        <Category("Behavior"), _
        Description("Mailing List ID to Register"), _
        Bindable(True), _
        DefaultValue("0")> _
        Public Property ListID() As Integer
            Get
                ' If ListID was never set, the ViewState lookup returns Nothing, and CType turns
                ' that into 0. An unset list therefore reads as 0.
                Dim value As Int32 = CType(Me.ViewState("ListID"), Int32)
                If value = 0 Then Return 0
                Return value
            End Get
            Set(ByVal Value As Integer)
                ' Storing the value in ViewState lets it survive postbacks, so it is still there
                ' when the click handler runs.
                Me.ViewState("ListID") = Value
            End Set
        End Property

        ''' <summary>
        ''' Calling EnsureChildControls makes the children exist first. A value set through this
        ''' property then replaces the default that CreateChildControls assigned.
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

        <Bindable(True), Category("Behavior")> Property ErrorMessage() As String
            Get
                EnsureChildControls()
                Return lblError.Text
            End Get
            Set(ByVal Value As String)
                EnsureChildControls()
                lblError.Text = Value
            End Set
        End Property

        <Bindable(True), Category("Behavior")> Property SuccessMessage() As String
            Get
                EnsureChildControls()
                Return lblSuccess.Text
            End Get
            Set(ByVal Value As String)
                EnsureChildControls()
                lblSuccess.Text = Value
            End Set
        End Property

        <Bindable(True), Category("Behavior")> Property EmailAddress() As String
            Get
                EnsureChildControls()
                ' The address is trimmed on read but stored as typed, so surrounding spaces stay
                ' visible in the box.
                Return EmailAddressField.Text.Trim
            End Get
            Set(ByVal Value As String)
                EnsureChildControls()
                EmailAddressField.Text = Value
            End Set
        End Property

        <Bindable(True), Category("Behavior")> Public Property GoButtonURL() As String
            Get
                EnsureChildControls()
                Return btnGoEmail.ImageUrl
            End Get
            Set(ByVal Value As String)
                EnsureChildControls()
                btnGoEmail.ImageUrl = Value
            End Set
        End Property

        <Bindable(True), Category("Behavior")> Property Instructions() As String
            Get
                EnsureChildControls()
                Return lblInstructions.Text
            End Get
            Set(ByVal Value As String)
                EnsureChildControls()
                lblInstructions.Text = Value
            End Set
        End Property

#End Region

        Protected Overrides Sub CreateChildControls()

            'Instantiate child controls
            Me.lblTitle = New Label
            ' The default title comes from the site-term lookup for "MailingList". The Title
            ' property can override it.
            Me.lblTitle.Text = TorriTra.IXNOTRO.Core.Content.SiteTerms.GetTerm("MailingList")

            Me.lblError = New Label
            ' The error label stays hidden until the click handler sets it visible.
            Me.lblError.Visible = False
            Me.lblError.CssClass = "ErrorMessage"

            Me.EmailAddressField = New TextBox
            Me.EmailAddressField.Columns = 10
            ' The IDs "EmailAddressField" and "btnGoEmail" are the strings that the validator and
            ' the default-button setting refer to. Renaming a control means changing those
            ' references too.
            Me.EmailAddressField.ID = "EmailAddressField"
            Me.EmailAddressField.CssClass = "FormInput"

            Me.btnGoEmail = New ImageButton
            ' The button image comes from ImageHelper for "go.gif". GoButtonURL can replace it
            ' afterwards.
            Me.btnGoEmail.ImageUrl = ImageHelper.GetThemedButton("go.gif")
            Me.btnGoEmail.ID = "btnGoEmail"

            Me.lblInstructions = New Label
            Me.lblInstructions.CssClass = "FormLabel"
            Me.lblInstructions.Text = "Enter your email address"

            Me.lblSuccess = New Label
            Me.lblSuccess.CssClass = "SuccessMessage"
            Me.lblSuccess.Visible = False
            ' A Label does not HTML-encode its Text, so the <br> renders as a line break after the
            ' message.
            Me.lblSuccess.Text = "Thank You!<br>"

            Me.valEmail = New RegularExpressionValidator
            valEmail.ValidationExpression = "^(([A-Za-z0-9]+_+)|([A-Za-z0-9]+\-+)|([A-Za-z0-9]+\.+)|([A-Za-z0-9]+\++))*[A-Za-z0-9]+@((\w+\-+)|(\w+\.))*\w{1,63}\.[a-zA-Z]{2,6}$"
            Me.valEmail.CssClass = "ErrorMessage"
            ' The validator itself shows only "*". The full ErrorMessage is copied into lblError
            ' by the click handler.
            Me.valEmail.Text = "*"
            Me.valEmail.ErrorMessage = "Please enter a valid email address."
            Me.valEmail.ControlToValidate = "EmailAddressField"
            ' Setting the color to black replaces the validator's default red for the "*" marker.
            Me.valEmail.ForeColor = Color.Black

            ' The helper is given the button and text box IDs, so btnGoEmail is registered as the
            ' default button for EmailAddressField.
            Me.DefaultButtons1 = New MetaBuilders.WebControls.DefaultButtons
            Dim mb As New MetaBuilders.WebControls.DefaultButtonSetting
            mb.Button = "btnGoEmail"
            mb.Parent = "EmailAddressField"
            Me.DefaultButtons1.Settings.Add(mb)

            'Put Child Controls in Control's Control Collection
            Controls.Add(Me.lblTitle)
            ' Render draws each child explicitly. This Add order only sets their place in the
            ' control tree, not their order on the page.
            Controls.Add(Me.lblError)
            Controls.Add(Me.EmailAddressField)
            Controls.Add(Me.btnGoEmail)
            Controls.Add(Me.lblInstructions)
            Controls.Add(Me.lblSuccess)
            Controls.Add(Me.valEmail)
            Controls.Add(Me.DefaultButtons1)

        End Sub

        Protected Overrides Sub Render(ByVal output As HtmlTextWriter)

            ' Render does not call the base class rendering, so a child added to Controls but not
            ' named here would not appear. The outer div class is the hook for styling.
            output.Write("<div class=""MailingListSignupForm"">")

            output.Write("<h4>")
            lblTitle.RenderControl(output)
            output.Write("</h4>")

            output.Write("<div class=""MailingListSignupFormContent"">")

            lblError.RenderControl(output)
            ' Both message labels are always rendered. Their Visible flags decide which one, if
            ' any, shows.
            lblSuccess.RenderControl(output)

            output.Write("<span class=""Instructions"">")
            lblInstructions.RenderControl(output)
            output.Write("</span>")

            ' The validator's "*" sits just before the text box, after the instructions.
            valEmail.RenderControl(output)

            output.Write("<table border=""0"" cellspacing=""0"" cellpadding=""0""><tr><td>")

            EmailAddressField.RenderControl(output)

            output.Write("</td><td>")

            output.Write("&nbsp;")
            btnGoEmail.RenderControl(output)

            output.Write("</td></tr></table>")

            output.Write("</div>")

            ' The default-button helper renders inside the outer div, after the content div.
            DefaultButtons1.RenderControl(output)

            output.Write("</div>")

        End Sub

        ''' <summary>
        ''' Runs on the postback raised by btnGoEmail. The order is: reset the messages, validate,
        ''' choose a list, add the member, then report the outcome through the labels.
        ''' </summary>
        Private Sub btnGo_Click(ByVal sender As Object, ByVal e As ImageClickEventArgs) Handles btnGoEmail.Click
            'Ensure Child Controls have been created
            EnsureChildControls()

            'Clear any error messages
            Me.lblError.Text = ""
            ' Hiding the success label on every click keeps an earlier "Thank You!" from showing
            ' alongside a new error.
            Me.lblSuccess.Visible = False

            'Validate Email
            valEmail.Validate()
            ' A RegularExpressionValidator treats an empty box as valid. A blank entry therefore
            ' gets past this check and is caught by the length test below.
            If Not valEmail.IsValid Then
                Me.lblError.Text = valEmail.ErrorMessage
                Me.lblError.Visible = True
                Return
            End If

            Try
                If EmailAddressField.Text.Trim.Length > 3 Then
                    ' A ListID above 0 is used directly. A value of 0 or less falls back to the
                    ' public lists.
                    If Me.ListID > 0 Then
                        ContactServices.MailingLists.AddMember(Me.ListID, EmailAddressField.Text.Trim)
                    Else
                        ' The first row's "id" column is cast to Integer. A missing column or a
                        ' non-numeric value throws, and the Catch below reports it.
                        Dim lists As DataTable = ContactServices.MailingLists.GetPublicLists
                        If lists.Rows.Count > 0 Then
                            ' Only the first row returned is used; with no public lists nothing is
                            ' stored and an error is shown instead of the success label.
                            ContactServices.MailingLists.AddMember(CType(lists.Rows(0)("id"), Integer), EmailAddressField.Text.Trim)
                        Else
                            Me.lblError.Text = "No mailing list is available."
                            Me.lblError.Visible = True
                            Return
                        End If
                        lists = Nothing
                    End If
                    ' Success shows only after AddMember returned without throwing.
                    Me.lblSuccess.Visible = True
                Else
                    Me.lblError.Text = "Please enter your email address"
                    Me.lblError.Visible = True
                End If
            Catch ex As Exception
                ' Any exception from the list lookup or from AddMember is shown to the user as its
                ' own message text, and the success label stays hidden.
                Me.lblError.Text = ex.Message
                Me.lblError.Visible = True
            End Try

        End Sub

    End Class

End Namespace
