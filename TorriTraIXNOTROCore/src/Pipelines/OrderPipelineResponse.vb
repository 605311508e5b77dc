' Extends PipelineResponse with public checkout flags: shipping address, shipping method, payment
' method and billing address each start as required but not ready, while HasItems and
' ReadyForCheckout both start False.
Namespace Pipelines

    Public Class OrderPipelineResponse
        Inherits PipelineResponse

        Public ShippingAddressRequired As Boolean = True
        Public ShippingAddressReady As Boolean = False

        Public ShippingMethodRequired As Boolean = True
        Public ShippingMethodReady As Boolean = False

        Public PaymentMethodRequired As Boolean = True
        Public PaymentMethodReady As Boolean = False

        Public BillingAddressRequired As Boolean = True
        Public BillingAddressReady As Boolean = False

        Public HasItems As Boolean = False
        Public ReadyForCheckout As Boolean = False

    End Class
End Namespace
