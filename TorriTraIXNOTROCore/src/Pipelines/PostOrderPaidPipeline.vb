' Runs follow-up work once an order's payment has been processed. For a charged order it generates
' the order's gift certificates. If that fails, it logs an order note and reports Result False.
' Any other payment status returns Result True with nothing done.
Imports TorriTra.IXNOTRO.Core.Orders
Namespace Pipelines
    ' ************************************************************************'
    ' *Run These Tasks After Payment Has Been Processed On The Order*
    Public NotInheritable Class PostOrderPaidPipeline

        ''' <summary>
        ''' The private constructor keeps callers on the shared Run.
        ''' </summary>
        Private Sub New()
        End Sub
        Public Shared Function Run(ByRef o As Order) As OrderPipelineResponse
            Dim prp As New OrderPipelineResponse()
            prp.Result = True

            If o.PaymentStatus = OrderPaymentStatus.Charged Then
                If PaymentServices.GiftCertificates.GenerateGiftCertificatesForOrder(o) = False Then
                    Dim sNote As New TorriTra.IXNOTRO.Core.Orders.OrderNote
                    With sNote
                        .AuditDate = Date.Now
                        .Note = "Gift Certificate Generation Failed for this Order!"
                        .OrderID = o.ID
                    End With
                    OrderServices.OrderNotes.CreateNew(sNote)
                    prp.Result = False
                End If
            End If

            ' *Return Result*
            Return prp

        End Function

    End Class
End Namespace
