' Pairs an ID with a display name as strings, serializable as a named XML type.
Namespace Discounting
    <System.Serializable(), Xml.Serialization.XmlType(AnonymousType:=False, namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Discounting/SaleAppliesInfo")> _
     Public Structure SaleAppliesInfo
        Dim ID As String
        Dim Name As String
    End Structure
End Namespace
