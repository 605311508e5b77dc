' Six sale pricing rules. Odd values are percentages and even values are dollar amounts, each
' paired with a base: list price, cost or site price.
Namespace Discounting
    <System.Serializable(), Xml.Serialization.XmlType(AnonymousType:=False, namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Discounting/SaleDiscountType")> _
    Public Enum SaleDiscountType
        PercentageOffListPrice = 1
        DollarOffListPrice = 2
        PercentageAboveCost = 3
        DollarAboveCost = 4
        PercentageOffSitePrice = 5
        DollarOffSitePrice = 6
    End Enum
End Namespace
