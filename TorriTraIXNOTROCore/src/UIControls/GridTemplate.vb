' Serves as an ASP.NET item template that adds one SingleProductDisplay to each container and,
' when that control data-binds, loads it with its row's "id" value.
Imports System
Imports System.Web.UI

    
Namespace UIControls

    Public Class GridTemplate : Inherits System.Web.UI.Control : Implements ITemplate
    
        Public Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
        
            Dim objSingleProductDisplay As New SingleProductDisplay()
            ' Loading waits for binding, when the row's data item is set.
            AddHandler objSingleProductDisplay.DataBinding, AddressOf ProductDisplay_DataBinding
            container.Controls.Add(objSingleProductDisplay)
        
        End Sub 'InstantiateIn
    
        Private Sub ProductDisplay_DataBinding(ByVal sender As Object, ByVal e As System.EventArgs)
        
            Dim objSingleProductDisplay As SingleProductDisplay = CType(sender, SingleProductDisplay)
            ' Requires a DataList host, since the naming container must be a DataListItem; any
            ' other host makes this cast throw.
            Dim row As System.Web.UI.WebControls.DataListItem = CType(objSingleProductDisplay.NamingContainer, System.Web.UI.WebControls.DataListItem)
            objSingleProductDisplay.LoadProduct(DataBinder.Eval(row.DataItem, "id"))
            
        End Sub 'ProductDisplay_DataBinding
        
    End Class 'GridTemplate
    
End Namespace
