' Category sort choices: sorting by name and by price are 1 and 2, and the default uses 9999.
Namespace Catalog
    <System.Serializable(), Xml.Serialization.XmlType(AnonymousType:=False, namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Catalog/CategorySortOrder")> _
     Public Enum CategorySortOrder
        ProductName = 1
        ProductPrice = 2
        DefaultSortOrder = 9999
    End Enum
End Namespace
