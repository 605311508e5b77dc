' Payment states numbered in steps of ten, with 99 for a payment error.
Namespace Orders
    Public Enum OrderPaymentStatus
        NoPayment = 10
        Authorized = 20
        Charged = 30
        PaymentError = 99
    End Enum
End Namespace
