' Shipping progress, from Unknown at 0 through fully shipped at 3.
Namespace Orders
    Public Enum OrderShippingStatus
        Unknown = 0
        Unshipped = 1
        PartiallyShipped = 2
        FullyShipped = 3

    End Enum
End Namespace
