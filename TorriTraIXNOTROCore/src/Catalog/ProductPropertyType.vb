' Product property field kinds, valued 1 to 4 and then 7, so values 5 and 6 have no member.
Namespace Catalog
    <System.Serializable(), Xml.Serialization.XmlType(AnonymousType:=False, namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Catalog/ProductPropertyType")> _
    Public Enum ProductPropertyType
        TextField = 1
        MultipleChoiceField = 2
        CurrencyField = 3
        DateField = 4
        HyperLink = 7
    End Enum
End Namespace
