' Carries one on/off switch per kind of store data, telling an XML export which sections to
' include. Every flag starts False, so a new request selects nothing until the caller sets the
' wanted ones; the class serializes into its own XML namespace.
Namespace DataTransfer
<Serializable(), System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.torritra.example/ixnotro2004/schemas/2004/05/17/DataTransfer/XMLExportRequest")> _
Public Class XMLExportRequest
    Public ExportCategories As Boolean = False
    Public ExportProducts As Boolean = False
    Public ExportSharedChoices As Boolean = False
    Public ExportSales As Boolean = False
    Public ExportDiscounts As Boolean = False
    Public ExportProductTypes As Boolean = False
    Public ExportUsers As Boolean = False
    Public ExportManufacturers As Boolean = False
    Public ExportVendors As Boolean = False
    Public ExportAffiliates As Boolean = False
    Public ExportMailingLists As Boolean = False
    Public ExportSiteContent As Boolean = False
    Public ExportSiteSettings As Boolean = False
    Public ExportOrders As Boolean = False
End Class
End Namespace
