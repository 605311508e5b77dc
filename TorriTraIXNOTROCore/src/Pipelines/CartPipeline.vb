Imports System

Imports System.Xml.XPath
Imports System.Xml.Serialization

Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls


Imports TorriTra.IXNOTRO.Core.Content
Imports TorriTra.IXNOTRO.DataLayer
Imports TorriTra.IXNOTRO.Core.Localization
Imports TorriTra.IXNOTRO.Core.Services
Imports TorriTra.IXNOTRO.Core.Catalog

Namespace Pipelines
''' <summary>
''' Only shared members, and the private constructor prevents instances.
''' </summary>
Public NotInheritable Class CartPipeline
    Private Sub New()
    End Sub

    ''' <param name="o">Order</param>
    ''' <returns>An OrderPipelineResponse object. The object is initialized for Success.</returns>
    Public Shared Function Run(ByRef o As Orders.Order) As OrderPipelineResponse

        ' Nothing below changes this response, so callers always get it in its initial state.
        Dim response As New OrderPipelineResponse()

        '========================================================================
        ' NOTE : Anything that adjusts prices of line items needs to be very high
        '        in the Pipeline.  This is stuff like sale pricing, discounting, 
        '        etc...
        '========================================================================
        OrderServices.MergeIdenticalItems(o)
        ' Merging runs first so discounts see the combined lines instead of duplicate entries.
        DiscountingServices.CalculateDiscountsForOrder(o)

        '=================================================================================
        'Recalculate order as the order values may need to get updated as Customer make 
        'changes to the order such as products , promotion , shipping methods  on the 
        'shopping cart page
        '=================================================================================
        ' After we've made changes to the order, recalculate totals
        '=================================================================================
        o.Calculate()

        ' save order just to make sure it's current
        OrderServices.SaveOrder(o)

        ' This runs after the save, so its changes are not part of this save.
        o.CleanUnusedPackages()
        Return response
    End Function

End Class
End Namespace
