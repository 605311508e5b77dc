' Lists three category display layouts with fixed values 1 to 3, serializable as a named XML type.
Namespace Catalog
    <System.Serializable(), Xml.Serialization.XmlType(AnonymousType:=False, namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Catalog/CategoryDisplayType")> _
     Public Enum CategoryDisplayType
        Grid = 1
        List = 2
        DetailList = 3
    End Enum
End Namespace
