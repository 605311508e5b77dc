' Homepage block kinds, valued 1 to 9 in order. CategoryList and CategoryList2 are separate block
' types with values 8 and 9.
Namespace Content
    <System.Serializable(), Xml.Serialization.XmlType(AnonymousType:=False, namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Content/HomepageBlockType")> _
    Public Enum HomepageBlockType
        CustomHTML = 1
        SingleProduct = 2
        SingleCategory = 3
        ProductGrid = 4
        CategoryGrid = 5
        MailingListSignup = 6
        SearchBox = 7
        CategoryList = 8
        CategoryList2 = 9
    End Enum
End Namespace
