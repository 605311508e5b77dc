' Order line states. Canceled is -1, the only negative value, and 0 has no member.
Namespace Orders
    <System.Serializable(), Xml.Serialization.XmlType(AnonymousType:=False, namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Orders/OrderItemStatusCode")> _
     Public Enum OrderItemStatusCode
        Canceled = -1
        InProcess = 1
        Shipped = 2
        BackOrdered = 3
    End Enum
End Namespace
