' DataList item template that adds a ListProductDisplay of the given item type to each container.
' On data binding, it reads the row's "id" with DataBinder.Eval and loads that product. Data items
' must expose an id field, and the display's naming container must be a DataListItem.
Namespace UIControls
	Public Class ListTemplate
		Inherits System.Web.UI.Control
		Implements System.Web.UI.ITemplate

		Dim _templateType As System.Web.UI.WebControls.ListItemType

		Public Sub New(type As System.Web.UI.WebControls.ListItemType)
			_templateType = type
		End Sub

		Public Sub InstantiateIn(container As System.Web.UI.Control) Implements System.Web.UI.ITemplate.InstantiateIn

			Dim pd As New ListProductDisplay(_templateType)
			AddHandler pd.DataBinding, AddressOf ProductDisplay_DataBinding
			container.Controls.Add(pd)

		End Sub

		Private Sub ProductDisplay_DataBinding(sender As Object, e As System.EventArgs)

			Dim pd As ListProductDisplay = CType(sender, ListProductDisplay)
			Dim container As System.Web.UI.WebControls.DataListItem = CType(pd.NamingContainer, System.Web.UI.WebControls.DataListItem)
			pd.LoadProduct(CType(System.Web.UI.DataBinder.Eval(container.DataItem, "id"), String))

		End Sub

	End Class
End Namespace
