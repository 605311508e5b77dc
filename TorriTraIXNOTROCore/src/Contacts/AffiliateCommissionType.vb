' An affiliate commission is either a percentage (1) or a flat rate (2).
Namespace Contacts
    <System.Serializable(), Xml.Serialization.XmlType(AnonymousType:=False, namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Contacts/AffiliateCommissionType")> _
    Public Enum AffiliateCommissionType
        PercentageCommission = 1
        FlatRateCommission = 2
    End Enum
End Namespace
