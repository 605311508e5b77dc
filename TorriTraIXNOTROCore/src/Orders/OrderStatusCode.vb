' Order states. Canceled is -1, cart, in-process and completed take 1 to 3, and the other states
' use 100, 200 and 999. Void is bracketed because it is a keyword.
Namespace Orders
    <System.Serializable(), Xml.Serialization.XmlType(AnonymousType:=False, namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Orders/OrderStatusCode")> _
    Public Enum OrderStatusCode
        Canceled = -1
        ShoppingCart = 1
        InProcess = 2
        Completed = 3
        ProblemOrder = 100
        OnHold = 200
        [Void] = 999
    End Enum
End Namespace
