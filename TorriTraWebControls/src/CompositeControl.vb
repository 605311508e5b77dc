''' <summary>
''' Base of the store's server controls that build child controls and write their own markup.
''' The framework's composite control does most of the work: it is a naming container (child
''' IDs are unique per instance), it creates the children before anything reads Controls, and
''' it lets the subclass override CreateChildControls and Render. The store's controls write
''' their children from their own Render without creating them first, so this class makes
''' sure they exist whenever the control is rendered, also outside a page's PreRender (a
''' control rendered directly with RenderControl).
''' </summary>
Public MustInherit Class CompositeControl
    Inherits System.Web.UI.WebControls.CompositeControl

    Public Overrides Sub RenderControl(ByVal writer As HtmlTextWriter)
        EnsureChildControls()
        MyBase.RenderControl(writer)
    End Sub

End Class
