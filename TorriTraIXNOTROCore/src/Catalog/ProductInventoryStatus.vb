' Stock states. NotAvailable is 0, so an unset value reads as not available, and the two
' back-order states differ on allowing purchase.
Namespace Catalog
    <System.Serializable(), Xml.Serialization.XmlType(AnonymousType:=False, namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Catalog/ProductInventoryStatus")> _
     Public Enum ProductInventoryStatus
        NotAvailable = 0
        Available = 1
        BackOrderedAllowPurchase = 2
        BackOrderedDoNotAllowPurchase = 3
    End Enum
End Namespace
