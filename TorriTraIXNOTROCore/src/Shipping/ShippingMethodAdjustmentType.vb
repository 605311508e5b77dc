' How a shipping method's Adjustment is applied: added as dollars (1) or as a percentage of the
' cost (2).
Namespace Shipping
    <System.Serializable(), Xml.Serialization.XmlType(AnonymousType:=False, namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Shipping/ShippingMethodAdjustmentType")> _
    Public Enum ShippingMethodAdjustmentType
        DollarAmount = 1
        Percentage = 2
    End Enum
End Namespace
