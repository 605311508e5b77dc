' Replacement for the MetaBuilders DefaultButtons control (an outside library that no package
' registry serves), holding only what the store library calls: a control that makes pressing
' Enter in a text box click a chosen button instead of the form's first one.

''' <summary>
''' One pairing: pressing Enter in the control whose ID is Parent clicks the control whose ID
''' is Button. Both IDs are looked up in the naming container of the DefaultButtons control.
''' </summary>
Public Class DefaultButtonSetting

    Private _parent As String = String.Empty
    Private _button As String = String.Empty

    ''' <summary>ID of the input that listens for Enter.</summary>
    Public Property Parent() As String
        Get
            Return _parent
        End Get
        Set(ByVal value As String)
            _parent = value
        End Set
    End Property

    ''' <summary>ID of the button that Enter clicks.</summary>
    Public Property Button() As String
        Get
            Return _button
        End Get
        Set(ByVal value As String)
            _button = value
        End Set
    End Property

End Class

''' <summary>
''' Renders, after the controls it names, a small script that hooks each setting's input:
''' Enter there clicks the setting's button and stops the browser's own submit.
''' </summary>
Public Class DefaultButtons
    Inherits Control

    Private ReadOnly _settings As New Collection(Of DefaultButtonSetting)

    Public ReadOnly Property Settings() As Collection(Of DefaultButtonSetting)
        Get
            Return _settings
        End Get
    End Property

    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        Dim calls As New StringBuilder()
        For Each setting As DefaultButtonSetting In _settings
            If String.IsNullOrEmpty(setting.Parent) OrElse String.IsNullOrEmpty(setting.Button) Then Continue For
            calls.Append("h('").Append(Quote(ClientIdOf(setting.Parent))).Append("','")
            calls.Append(Quote(ClientIdOf(setting.Button))).Append("');")
        Next
        If calls.Length = 0 Then Return
        writer.Write("<script type=""text/javascript"">" & ControlChars.Lf & "//<![CDATA[" & ControlChars.Lf)
        writer.Write("(function(){function h(p,b){var t=document.getElementById(p);if(!t)return;var o=t.onkeydown;")
        writer.Write("t.onkeydown=function(e){e=e||window.event;if((e.keyCode||e.which)==13){var c=document.getElementById(b);")
        writer.Write("if(c){c.click();if(e.preventDefault)e.preventDefault();e.returnValue=false;return false;}}")
        writer.Write("if(o)return o.call(t,e);};}")
        writer.Write(calls.ToString())
        writer.Write("})();" & ControlChars.Lf & "//]]>" & ControlChars.Lf & "</script>")
    End Sub

    ''' <summary>
    ''' The client-side id of the control with this server ID in this control's naming
    ''' container (or page); the ID itself when no such control is found.
    ''' </summary>
    Private Function ClientIdOf(ByVal id As String) As String
        Dim found As Control = Nothing
        If NamingContainer IsNot Nothing Then found = NamingContainer.FindControl(id)
        If found Is Nothing AndAlso Page IsNot Nothing Then found = Page.FindControl(id)
        If found Is Nothing Then Return id
        Return found.ClientID
    End Function

    Private Shared Function Quote(ByVal value As String) As String
        Return value.Replace("\", "\\").Replace("'", "\'").Replace("<", "\x3c")
    End Function

End Class
