' Holds one catalog product's data: its prices, search-page meta text, tax settings, shipping size
' and handling, image file names, inventory, variant display, descriptions and manufacturer,
' vendor and gift-wrap settings. Each property reads and writes one backing field directly, with
' no checks and no effect on other fields. The one exception is the pair CreationDate and
' CreationDateUTC, which share a single field that is kept in UTC. The class can be written to XML
' and to binary form, so every public read/write property shapes the stored record.
#Region "Namespaces"

Imports System.Xml.Serialization
Imports System.Xml.Schema

#End Region

Namespace Catalog

#Region " GarbeTor Product "

    ''' <summary>
    ''' XmlType puts the serialized element in its own XML namespace. With no explicit constructor,
    ''' the implicit public parameterless one is what XmlSerializer needs to rebuild a product.
    ''' Every public read/write property not marked XmlIgnore becomes an element.
    ''' </summary>
    <Serializable(), XmlType(Namespace:="http://www.store.example/schemas/2004/05/17/Catalog/Product")> _
    Public Class Product

#Region " Public Properties "

        ''' <summary>
        ''' Initializers give a new product usable defaults. String fields start empty rather than
        ''' Nothing, so callers can use string members on them until someone assigns Nothing.
        ''' </summary>
        Dim _ID As String = ""
        Dim _ProductName As String = ""
        ''' <summary>
        ''' ProductTypeID and ParentID start at -1, while ManufacturerID, VendorID and TaxClass
        ''' start at 0. Code that checks for an unassigned value must test for the matching starting
        ''' value.
        ''' </summary>
        Dim _ProductTypeID As Integer = -1
        ''' <summary>
        ''' Prices and cost start at 0. No setter rejects negative values, so any Decimal is stored
        ''' exactly as given.
        ''' </summary>
        Dim _ListPrice As Decimal = 0
        Dim _SitePrice As Decimal = 0
        Dim _SiteCost As Decimal = 0
        Dim _MetaKeywords As String = ""
        Dim _MetaDescription As String = ""
        Dim _MetaTitle As String = ""
        Dim _TaxExempt As Boolean = False
        Dim _TaxClass As Integer = 0
        Dim _NonShipping As Boolean = False
        Dim _ShipSeparately As Boolean = False
        Dim _DropShipMode As ProductDropShipMode = ProductDropShipMode.ShipFromSite
        ''' <summary>
        ''' The dimensions and the weight are Doubles stored with no unit conversion, so whatever
        ''' unit callers agree on passes through unchanged.
        ''' </summary>
        Dim _ShippingWeight As Double = 0
        Dim _ShippingLength As Double = 0
        Dim _ShippingWidth As Double = 0
        Dim _ShippingHeight As Double = 0
        Dim _Status As ProductStatus = ProductStatus.Active
        Dim _ImageFileSmall As String = ""
        Dim _ImageFileMedium As String = ""
        ''' <summary>
        ''' The creation time is taken once, in UTC, when the object is constructed. Both
        ''' CreationDate properties read and write this one field.
        ''' </summary>
        Dim _CreationDate As Date = DateTime.UtcNow
        ''' <summary>
        ''' The quantity defaults of 1 are only starting values. The setters accept zero or negative
        ''' numbers.
        ''' </summary>
        Dim _MinimumQty As Integer = 1
        Dim _ParentID As Integer = -1
        Dim _VariantDisplay As VariantDisplayMode = VariantDisplayMode.IndividualFields
        Dim _InventoryAvailableQty As Integer = 1
        Dim _InventoryLowStockNotice As Integer = 0
        Dim _InventoryStatus As ProductInventoryStatus = ProductInventoryStatus.Available 'object store current state of how many are available
        Dim _InventoryNotAvailableStatus As ProductInventoryStatus = ProductInventoryStatus.Available 'status of product when it is out of stock
        Dim _InventoryNotAvailableMessage As String = ""
        Dim _UseVolumePricing As Boolean = False

        ''' <summary>
        ''' These arrays have no initializer, so they are Nothing until assigned. An empty array and
        ''' Nothing are different states, and code that loops over them must check for Nothing
        ''' first.
        ''' </summary>
        Dim _Properties() As ProductProperty
        Dim _Choices() As ProductChoice
        Dim _InventoryKeys() As ProductInventoryKey

        ''' <summary>
        ''' Descriptions are held as plain strings. No encoding or length limit is applied here.
        ''' </summary>
        Dim _ShortDescription As String = ""
        Dim _LongDescription As String = ""

        'Manufacturer, Vendor, Giftwrap
        Dim _ManufacturerID As Integer = 0
        Dim _VendorID As Integer = 0
        Dim _GiftWrapAllowed As Boolean = False


        'Miscellaneous
        Dim _ExtraShipFee As Decimal = 0

        ''' <summary>
        ''' ID is a String, while ParentID, ManufacturerID and VendorID are Integers. No conversion
        ''' between them happens in this class.
        ''' </summary>
        Public Property ID() As String
            Get
                Return _ID
            End Get
            Set(ByVal Value As String)
                _ID = Value
            End Set
        End Property

        Public Property ProductName() As String
            Get
                Return _ProductName
            End Get
            Set(ByVal Value As String)
                _ProductName = Value
            End Set
        End Property

        Public Property ProductTypeID() As Integer
            Get
                Return _ProductTypeID
            End Get
            Set(ByVal Value As Integer)
                _ProductTypeID = Value
            End Set
        End Property

        Public Property ListPrice() As Decimal
            Get
                Return _ListPrice
            End Get
            Set(ByVal Value As Decimal)
                _ListPrice = Value
            End Set
        End Property

        Public Property SitePrice() As Decimal
            Get
                Return _SitePrice
            End Get
            Set(ByVal Value As Decimal)
                _SitePrice = Value
            End Set
        End Property

        Public Property SiteCost() As Decimal
            Get
                Return _SiteCost
            End Get
            Set(ByVal Value As Decimal)
                _SiteCost = Value
            End Set
        End Property

        Public Property MetaKeywords() As String
            Get
                Return _MetaKeywords
            End Get
            Set(ByVal Value As String)
                _MetaKeywords = Value
            End Set
        End Property

        Public Property MetaDescription() As String
            Get
                Return _MetaDescription
            End Get
            Set(ByVal Value As String)
                _MetaDescription = Value
            End Set
        End Property

        Public Property MetaTitle() As String
            Get
                Return _MetaTitle
            End Get
            Set(ByVal Value As String)
                _MetaTitle = Value
            End Set
        End Property

        Public Property TaxExempt() As Boolean
            Get
                Return _TaxExempt
            End Get
            Set(ByVal Value As Boolean)
                ' Visual Basic names are case-insensitive, so the lowercase value here is the
                ' Value parameter. The same holds in the other setters written this way.
                _TaxExempt = value
            End Set
        End Property

        ''' <summary>
        ''' TaxClass and TaxExempt are stored independently. Nothing here reconciles a tax-exempt
        ''' product that also has a nonzero class.
        ''' </summary>
        Public Property TaxClass() As Integer
            Get
                Return _TaxClass
            End Get
            Set(ByVal Value As Integer)
                _TaxClass = value
            End Set
        End Property

        ''' <summary>
        ''' NonShipping, ShipSeparately and DropShipMode are independent fields. Setting one never
        ''' changes the others.
        ''' </summary>
        Public Property NonShipping() As Boolean
            Get
                Return _NonShipping
            End Get
            Set(ByVal Value As Boolean)
                _NonShipping = Value
            End Set
        End Property

        Public Property ShipSeparately() As Boolean
            Get
                Return _ShipSeparately
            End Get
            Set(ByVal Value As Boolean)
                _ShipSeparately = value
            End Set
        End Property

        Public Property DropShipMode() As ProductDropShipMode
            Get
                Return _DropShipMode
            End Get
            Set(ByVal Value As ProductDropShipMode)
                _DropShipMode = Value
            End Set
        End Property

        Public Property ShippingWeight() As Double
            Get
                Return _ShippingWeight
            End Get
            Set(ByVal Value As Double)
                _ShippingWeight = Value
            End Set
        End Property

        Public Property ShippingLength() As Double
            Get
                Return _ShippingLength
            End Get
            Set(ByVal Value As Double)
                _ShippingLength = Value
            End Set
        End Property

        Public Property ShippingWidth() As Double
            Get
                Return _ShippingWidth
            End Get
            Set(ByVal Value As Double)
                _ShippingWidth = Value
            End Set
        End Property

        Public Property ShippingHeight() As Double
            Get
                Return _ShippingHeight
            End Get
            Set(ByVal Value As Double)
                _ShippingHeight = Value
            End Set
        End Property

        Public Property Status() As ProductStatus
            Get
                Return _Status
            End Get
            Set(ByVal Value As ProductStatus)
                _Status = value
            End Set
        End Property

        Public Property ImageFileSmall() As String
            Get
                Return _ImageFileSmall
            End Get
            Set(ByVal Value As String)
                _ImageFileSmall = Value
            End Set
        End Property

        Public Property ImageFileMedium() As String
            Get
                Return _ImageFileMedium
            End Get
            Set(ByVal Value As String)
                _ImageFileMedium = Value
            End Set
        End Property

        ''' <summary>
        ''' CreationDate is the serialized form of the date, written as an XML dateTime, while the
        ''' field behind it stays in UTC.
        ''' </summary>
        <XmlElementAttribute(ElementName:="CreationDate", IsNullable:=False, form:=XmlSchemaForm.Qualified, DataType:="dateTime")> _
        Public Property CreationDate() As DateTime
            Get
                ' Converts the stored UTC value to the server's local time on each read. For
                ' example, on a server at UTC+2 a stored 08:00 reads as 10:00.
                Return _CreationDate.ToLocalTime
            End Get
            Set(ByVal Value As DateTime)
                ' Converts back to UTC before storing, so setting 10:00 local on that server
                ' stores 08:00. A value whose Kind is already Utc passes through unchanged, and a
                ' value with Unspecified Kind is treated as local.
                _CreationDate = Value.ToUniversalTime
            End Set
        End Property

        ''' <summary>
        ''' XmlIgnore keeps the date from being serialized twice. This property does no conversion,
        ''' so callers must pass UTC. Assigning local 10:00 on a UTC+2 server would make
        ''' CreationDate read 12:00.
        ''' </summary>
        <XmlIgnoreAttribute()> _
        Public Property CreationDateUTC() As DateTime
            Get
                Return _CreationDate
            End Get
            Set(ByVal Value As DateTime)
                _CreationDate = Value
            End Set
        End Property

        Public Property MinimumQty() As Integer
            Get
                Return _MinimumQty
            End Get
            Set(ByVal Value As Integer)
                _MinimumQty = Value
            End Set
        End Property

        Public Property ParentID() As Integer
            Get
                Return _ParentID
            End Get
            Set(ByVal Value As Integer)
                _ParentID = Value
            End Set
        End Property

        ''' <summary>
        ''' VariantDisplay starts as IndividualFields and is only stored here.
        ''' </summary>
        Public Property VariantDisplay() As VariantDisplayMode
            Get
                Return _VariantDisplay
            End Get
            Set(ByVal Value As VariantDisplayMode)
                _VariantDisplay = value
            End Set
        End Property

        ''' <summary>
        ''' The quantity, low-stock threshold and InventoryStatus are stored separately. This class
        ''' never recomputes the status from the quantity, so changing one leaves the others as they
        ''' were.
        ''' </summary>
        Public Property InventoryAvailableQty() As Integer
            Get
                Return _InventoryAvailableQty
            End Get
            Set(ByVal Value As Integer)
                _InventoryAvailableQty = Value
            End Set
        End Property

        Public Property InventoryLowStockNotice() As Integer
            Get
                Return _InventoryLowStockNotice
            End Get
            Set(ByVal Value As Integer)
                _InventoryLowStockNotice = Value
            End Set
        End Property

        Public Property InventoryStatus() As ProductInventoryStatus
            Get
                Return _InventoryStatus
            End Get
            Set(ByVal Value As ProductInventoryStatus)
                _InventoryStatus = Value
            End Set
        End Property

        ''' <summary>
        ''' The status and message for the out-of-stock case are only stored. Applying them is left
        ''' to other code.
        ''' </summary>
        Public Property InventoryNotAvailableStatus() As ProductInventoryStatus
            Get
                Return _InventoryNotAvailableStatus
            End Get
            Set(ByVal Value As ProductInventoryStatus)
                _InventoryNotAvailableStatus = Value
            End Set
        End Property

        Public Property InventoryNotAvailableMessage() As String
            Get
                Return _InventoryNotAvailableMessage
            End Get
            Set(ByVal Value As String)
                _InventoryNotAvailableMessage = Value
            End Set
        End Property

        ''' <summary>
        ''' UseVolumePricing is a plain flag. No volume prices are computed in this class.
        ''' </summary>
        Public Property UseVolumePricing() As Boolean
            Get
                Return _UseVolumePricing
            End Get
            Set(ByVal Value As Boolean)
                _UseVolumePricing = value
            End Set
        End Property

        ''' <summary>
        ''' Arrays are reference types, so the getter returns the very array held here. Changing its
        ''' elements changes this product, and the setter likewise keeps the caller's array rather
        ''' than a copy.
        ''' </summary>
        Public Property Properties() As ProductProperty()
            Get
                Return _Properties
            End Get
            Set(ByVal Value() As ProductProperty)
                _Properties = value
            End Set
        End Property

        Public Property Choices() As ProductChoice()
            Get
                Return _Choices
            End Get
            Set(ByVal Value() As ProductChoice)
                _Choices = Value
            End Set
        End Property

        Public Property InventoryKeys() As ProductInventoryKey()
            Get
                Return _InventoryKeys
            End Get
            Set(ByVal Value() As ProductInventoryKey)
                _InventoryKeys = Value
            End Set
        End Property

        Public Property ShortDescription() As String
            Get
                Return _ShortDescription
            End Get
            Set(ByVal Value As String)
                _ShortDescription = Value
            End Set
        End Property

        Public Property LongDescription() As String
            Get
                Return _LongDescription
            End Get
            Set(ByVal Value As String)
                _LongDescription = Value
            End Set
        End Property

        Public Property ManufacturerID() As Integer
            Get
                Return _ManufacturerID
            End Get
            Set(ByVal Value As Integer)
                _ManufacturerID = value
            End Set
        End Property

        Public Property VendorID() As Integer
            Get
                Return _VendorID
            End Get
            Set(ByVal Value As Integer)
                _VendorID = value
            End Set
        End Property

        Public Property GiftWrapAllowed() As Boolean
            Get
                Return _GiftWrapAllowed
            End Get
            Set(ByVal Value As Boolean)
                _GiftWrapAllowed = value
            End Set
        End Property

        ''' <summary>
        ''' The extra shipping fee starts at 0 and, like the prices, accepts any Decimal.
        ''' </summary>
        Public Property ExtraShipFee() As Decimal
            Get
                Return _ExtraShipFee
            End Get
            Set(ByVal Value As Decimal)
                _ExtraShipFee = Value
            End Set
        End Property

#End Region

    End Class

#End Region

End Namespace
