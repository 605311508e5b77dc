' A handling fee is charged per item, per order or per package, as values 1 to 3.
Namespace Shipping
    <System.Serializable(), Xml.Serialization.XmlType(AnonymousType:=False, namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Shipping/HandlingFeeType")> _
    Public Enum HandlingFeeType
        PerItem = 1
        PerOrder = 2
        PerPackage = 3
    End Enum
End Namespace
