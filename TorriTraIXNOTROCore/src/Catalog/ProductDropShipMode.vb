' Where a product ships from (the site, the vendor or the manufacturer), as values 1 to 3.
Namespace Catalog
    <System.Serializable(), Xml.Serialization.XmlType(AnonymousType:=False, namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Catalog/ProductDropShipMode")> _
    Public Enum ProductDropShipMode
        ShipFromSite = 1
        ShipFromVendor = 2
        ShipFromManufacturer = 3
    End Enum
End Namespace
