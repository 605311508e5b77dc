' A discount amount is either a percentage (1) or a dollar amount (2).
Namespace Discounting
    <System.Serializable(), Xml.Serialization.XmlType(AnonymousType:=False, namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Discounting/DiscountAmountType")> _
    Public Enum DiscountAmountType
        Percentage = 1
        DollarAmount = 2
    End Enum
End Namespace
