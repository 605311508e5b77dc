' Active is 1 and Disabled is 0, so an unset status reads as Disabled.
Namespace Catalog
    <System.Serializable(), Xml.Serialization.XmlType(AnonymousType:=False, namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Catalog/ProductStatus")> _
     Public Enum ProductStatus
        Active = 1
        Disabled = 0
    End Enum
End Namespace
