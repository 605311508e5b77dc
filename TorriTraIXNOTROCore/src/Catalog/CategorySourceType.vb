' Ways a category gets its products, numbered 1 to 5 and then 7, so a stored 6 maps to no member.
Namespace Catalog
    <System.Serializable(), Xml.Serialization.XmlType(AnonymousType:=False, namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Catalog/CategorySourceType")> _
     Public Enum CategorySourceType
        Manual = 1
        PriceRange = 2
        ByManufacturer = 3
        ByVendor = 4
        ByType = 5
        ByLatestProducts = 7
    End Enum
End Namespace
