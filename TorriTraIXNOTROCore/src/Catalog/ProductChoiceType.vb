' Kinds of product choice fields: plain fields use 1, 2, 8 and 9, and accessory controls use 21 to
' 23, so the gaps carry no member.
Namespace Catalog
    <System.Serializable(), Xml.Serialization.XmlType(AnonymousType:=False, namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Catalog/ProductChoiceType")> _
    Public Enum ProductChoiceType
        TextField = 1
        MultipleChoiceField = 2
        RadioButtonList = 8
        HtmlArea = 9
        AccessoryCheckBox = 21
        AccessoryRadioButtonList = 22
        AccessoryDropdownList = 23
    End Enum
End Namespace
