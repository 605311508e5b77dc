' A sale's scope is the whole store, chosen categories or chosen products, as 1 to 3.
Namespace Discounting
    <System.Serializable(), Xml.Serialization.XmlType(AnonymousType:=False, namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Discounting/SaleType")> _
     Public Enum SaleType
        WholeStore = 1
        Categories = 2
        Products = 3
    End Enum
End Namespace
