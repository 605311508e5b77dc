' How variants are shown: a grid with single or multiple selection, or separate fields, as 1 to 3.
Namespace Catalog
    <System.Serializable(), Xml.Serialization.XmlType(AnonymousType:=False, namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Catalog/VariantDisplayMode")> _
    Public Enum VariantDisplayMode
        GridSingleSelection = 1
        GridMultipleSelection = 2
        IndividualFields = 3
    End Enum
End Namespace
