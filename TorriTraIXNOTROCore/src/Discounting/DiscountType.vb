' What a discount targets: the whole order, a product or a shipping method, as 1 to 3.
Namespace Discounting
    <System.Serializable(), Xml.Serialization.XmlType(AnonymousType:=False, namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Discounting/DiscountType")> _
    Public Enum DiscountType
        Order = 1
        Product = 2
        ShippingMethod = 3
    End Enum
End Namespace
