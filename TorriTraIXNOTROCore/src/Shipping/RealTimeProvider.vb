' Rate providers, implicitly numbered 0 to 3 in listed order.
Namespace Shipping
    Public Enum RealTimeProvider
        UPS
        FedEx
        USPostal
        Other
    End Enum
End Namespace
