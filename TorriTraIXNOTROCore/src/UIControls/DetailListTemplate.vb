' Item template for a DataList that puts one DetailProductDisplay in each item. When that display
' is data-bound, it loads the product whose id is in the row's data.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace UIControls
    Public Class DetailListTemplate
        Inherits Control
        Implements ITemplate

        Public Sub InstantiateIn(ByVal container As System.Web.UI.Control) Implements System.Web.UI.ITemplate.InstantiateIn
            Dim pDisplay As New DetailProductDisplay()
            AddHandler pDisplay.DataBinding, AddressOf ProductDisplay_DataBinding
            container.Controls.Add(pDisplay)
        End Sub


        Private Sub ProductDisplay_DataBinding(ByVal sender As Object, ByVal e As EventArgs)
            Dim pDisplay As DetailProductDisplay = CType(sender, DetailProductDisplay)
            Dim container As DataListItem = CType(pDisplay.NamingContainer, DataListItem)
            ' The display's naming container is the DataListItem, whose DataItem supplies the id
            ' field.
            pDisplay.LoadProduct(CStr(DataBinder.Eval(container.DataItem, "id")))
        End Sub

    End Class
End Namespace
