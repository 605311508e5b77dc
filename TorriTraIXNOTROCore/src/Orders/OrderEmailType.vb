' Which order email is meant (the customer receipt, a status update or the admin receipt), as 1 to
' 3.
Namespace Orders
    <System.Serializable(), Xml.Serialization.XmlType(AnonymousType:=False, namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Orders/OrderEmailType")> _
     Public Enum OrderEmailType
        OrderReceipt = 1
        OrderStatusUpdate = 2
        AdminOrderReceipt = 3
    End Enum
End Namespace
