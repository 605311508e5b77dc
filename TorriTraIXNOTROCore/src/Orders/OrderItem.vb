Imports System.Xml.Serialization
Imports TorriTra.IXNOTRO.Interfaces
Imports TorriTra.IXNOTRO.Core.Contacts

Namespace Orders
''' <summary>
''' Serializable allows binary serialization, and XmlType places the item under the given schema
''' namespace for XmlSerializer. That serializer writes the public read/write properties, except
''' StatusCodeAsInteger, which is marked XmlIgnore.
''' </summary>
<Serializable(), XmlType(Namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Orders/OrderItem")> _
Public Class OrderItem
    Implements ICloneable

    ''' <summary>
    ''' Sets every field to a known default. ID, OrderID, TaxClass, DropShipAddressID and PackageID
    ''' start at -1, but ParentID starts at 0. Qty and MinimumQty start at 1, so a new line stands
    ''' for one unit. Clone starts from a fresh instance and then overwrites these defaults, so any
    ''' field it skips keeps the value given here.
    ''' </summary>
    Public Sub New()
        ' ExtraInformation is created first so the Clear call further down has an object to work
        ' on. Its constructor has already added the empty Key/Value table.
        _ExtraInformation = New OrderItemExtraInformation
        _ID = -1
        _OrderID = -1
        _ProductId = ""
        _Qty = 1
        _DisplayName = ""
        _OriginalBasePrice = 0.0
        _SitePrice = 0.0
        _AdjustedSitePrice = 0.0
        _SiteCost = 0.0
        _TaxExempt = False
        _TaxClass = -1
        ' _NonShipping is an Integer. 0 means False, which is how the NonShipping property reads
        ' it.
        _NonShipping = 0
        _ShipSeparately = False
        _DropShipMode = DropShipMode.NotDropShippable
        _DropShipAddressID = -1
        ' Each new item gets its own Address. Clone copies into this instance instead of taking
        ' the source item's Address.
        _ShipFromAddress = New Address
        _LineTotal = 0.0
        _LineTaxTotal = 0.0
        _PackageID = -1
        ' StatusCode and StatusName are set as a pair only here. The setters below do not keep
        ' them in step, so code that changes one has to set the other itself.
        _StatusCode = OrderItemStatusCode.InProcess
        _StatusName = "In Process"
        _Weight = 0.0
        _Length = 0.0
        _Height = 0.0
        _Width = 0.0
        _MinimumQty = 1
        _DisplayDescription = ""
        _ImageURL = ""
        ' DataSet.Clear removes rows but keeps the table, so ExtraInformationDictionary stays
        ' available. On a fresh instance it simply has no rows.
        _ExtraInformation.Clear()
        _GiftWrap = False
        _GiftWrapMessage = ""
        _GiftWrapAllowed = False
        _InventoryKey = ""
        _ShippingCost = 0
        _QtyShipped = 0
        _QtyReturned = 0
        _ParentID = 0

    End Sub

#Region "  Public Properties  "

    Private _ID As Integer
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal Value As Integer)
            _ID = Value
        End Set
    End Property

    Private _OrderID As Integer
    Public Property OrderID() As Integer
        Get
            Return _OrderID
        End Get
        Set(ByVal Value As Integer)
            _OrderID = Value
        End Set
    End Property

    Private _ProductId As String
    Public Property ProductID() As String
        Get
            Return _ProductId
        End Get
        Set(ByVal Value As String)
            _ProductId = Value
        End Set
    End Property

    Private _Qty As Integer
    ''' <summary>
    ''' Qty is not checked against MinimumQty, QtyShipped or QtyReturned in this class. Any Integer,
    ''' including zero or a negative number, is stored as given.
    ''' </summary>
    Public Property Qty() As Integer
        Get
            Return _Qty
        End Get
        Set(ByVal Value As Integer)
            _Qty = Value
        End Set
    End Property

    Private _DisplayName As String
    Public Property DisplayName() As String
        Get
            Return _DisplayName
        End Get
        Set(ByVal Value As String)
            _DisplayName = Value
        End Set
    End Property

    Private _OriginalBasePrice As Decimal
    Public Property OriginalBasePrice() As Decimal
        Get
            Return _OriginalBasePrice
        End Get
        Set(ByVal Value As Decimal)
            _OriginalBasePrice = Value
        End Set
    End Property

    Private _SitePrice As Decimal
    Public Property SitePrice() As Decimal
        Get
            Return _SitePrice
        End Get
        Set(ByVal Value As Decimal)
            _SitePrice = Value
        End Set
    End Property

    Private _AdjustedSitePrice As Decimal
    Public Property AdjustedSitePrice() As Decimal
        Get
            Return _AdjustedSitePrice
        End Get
        Set(ByVal Value As Decimal)
            _AdjustedSitePrice = Value
        End Set
    End Property

    Private _SiteCost As Decimal
    Public Property SiteCost() As Decimal
        Get
            Return _SiteCost
        End Get
        Set(ByVal Value As Decimal)
            _SiteCost = Value
        End Set
    End Property

    Private _TaxClass As Integer
    Public Property TaxClass() As Integer
        Get
            Return _TaxClass
        End Get
        Set(ByVal Value As Integer)
            _TaxClass = Value
        End Set
    End Property

    Private _TaxExempt As Boolean
    Public Property TaxExempt() As Boolean
        Get
            Return _TaxExempt
        End Get
        Set(ByVal Value As Boolean)
            _TaxExempt = Value
        End Set
    End Property

    ''' <summary>
    ''' For internal use only. This property is stored as an integer in the data base, but exposed to users in this class as a boolean.
    ''' </summary>
    Private _NonShipping As Integer
    ''' <summary>
    ''' Converts the Integer field to a Boolean. 0 reads as False, and any other value, whether 1
    ''' from the database or -1 from the setter, reads as True.
    ''' </summary>
    Public Property NonShipping() As Boolean
        Get
            If _NonShipping = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Assigning True to the Integer field stores -1, since VB converts True to -1, and
            ' False stores 0. Either way the getter returns the same Boolean that was set.
            If Value = True Then
                _NonShipping = True
            Else
                _NonShipping = False
            End If
        End Set
    End Property

    Private _ShipSeparately As Boolean
    Public Property ShipSeparately() As Boolean
        Get
            Return _ShipSeparately
        End Get
        Set(ByVal Value As Boolean)
            _ShipSeparately = Value
        End Set
    End Property

    Private _DropShipMode As DropShipMode
    Public Property DropShipMode() As DropShipMode
        Get
            Return _DropShipMode
        End Get
        Set(ByVal Value As DropShipMode)
            _DropShipMode = Value
        End Set
    End Property

    Private _DropShipAddressID As Integer
    Public Property DropShipAddressID() As Integer
        Get
            Return _DropShipAddressID
        End Get
        Set(ByVal Value As Integer)
            _DropShipAddressID = Value
        End Set
    End Property


    ''' <summary>
    ''' LineTotal and LineTaxTotal are stored values, not computed from Qty or prices in this class.
    ''' Code that changes Qty or AdjustedSitePrice must set them again.
    ''' </summary>
    Private _LineTotal As Decimal
    Public Property LineTotal() As Decimal
        Get
            Return _LineTotal
        End Get
        Set(ByVal Value As Decimal)
            _LineTotal = Value
        End Set
    End Property

    Private _LineTaxTotal As Decimal
    Public Property LineTaxTotal() As Decimal
        Get
            Return _LineTaxTotal
        End Get
        Set(ByVal Value As Decimal)
            _LineTaxTotal = Value
        End Set
    End Property

    Private _PackageID As Integer
    Public Property PackageID() As Integer
        Get
            Return _PackageID
        End Get
        Set(ByVal Value As Integer)
            _PackageID = Value
        End Set
    End Property

    ''' <summary>
    ''' Status is kept as a plain Integer so it can be exposed both as the OrderItemStatusCode enum
    ''' and as a raw number. An integer with no matching enum member is still stored and returned
    ''' unchanged.
    ''' </summary>
    Private _StatusCode As Integer
    Public Property StatusCode() As OrderItemStatusCode
        Get
            Return _StatusCode
        End Get
        Set(ByVal value As OrderItemStatusCode)
            _StatusCode = value
        End Set
    End Property
    ''' <summary>
    ''' Both StatusCode and StatusCodeAsInteger read and write the same _StatusCode field. XmlIgnore
    ''' keeps XmlSerializer from writing the status twice, so only the enum form appears in XML.
    ''' </summary>
    <XmlIgnore()> _
    Public Property StatusCodeAsInteger() As Integer
        Get
            Return _StatusCode
        End Get
        Set(ByVal value As Integer)
            _StatusCode = value
        End Set
    End Property
    Private _StatusName As String
    Public Property StatusName() As String
        Get
            Return _StatusName
        End Get
        Set(ByVal Value As String)
            _StatusName = Value
        End Set
    End Property

    Private _Weight As Double
    Public Property Weight() As Double
        Get
            Return _Weight
        End Get
        Set(ByVal Value As Double)
            _Weight = Value
        End Set
    End Property

    Private _Length As Double
    Public Property Length() As Double
        Get
            Return _Length
        End Get
        Set(ByVal Value As Double)
            _Length = Value
        End Set
    End Property

    Private _Width As Double
    Public Property Width() As Double
        Get
            Return _Width
        End Get
        Set(ByVal Value As Double)
            _Width = Value
        End Set
    End Property

    Private _Height As Double
    Public Property Height() As Double
        Get
            Return _Height
        End Get
        Set(ByVal Value As Double)
            _Height = Value
        End Set
    End Property

    Private _ShipFromAddress As Address
    ''' <summary>
    ''' Exposes _ShipFromAddress under the name SourceAddress. Clone reaches the address through
    ''' this name.
    ''' </summary>
    Public Property SourceAddress() As Address
        Get
            Return _ShipFromAddress
        End Get
        Set(ByVal Value As Address)
            _ShipFromAddress = Value
        End Set
    End Property

    Private _MinimumQty As Integer
    Public Property MinimumQty() As Integer
        Get
            Return _MinimumQty
        End Get
        Set(ByVal Value As Integer)
            _MinimumQty = Value
        End Set
    End Property

    Private _DisplayDescription As String
    Public Property DisplayDescription() As String
        Get
            Return _DisplayDescription
        End Get
        Set(ByVal Value As String)
            _DisplayDescription = Value
        End Set
    End Property

    Private _ImageURL As String
    Public Property ImageURL() As String
        Get
            Return _ImageURL
        End Get
        Set(ByVal Value As String)
            _ImageURL = Value
        End Set
    End Property

    Private _ExtraInformation As OrderItemExtraInformation
    Public Property ExtraInformation() As OrderItemExtraInformation
        Get
            Return _ExtraInformation
        End Get
        Set(ByVal Value As OrderItemExtraInformation)
            _ExtraInformation = Value
        End Set
    End Property

    Private _GiftWrap As Boolean
    Public Property GiftWrap() As Boolean
        Get
            Return _GiftWrap
        End Get
        Set(ByVal Value As Boolean)
            _GiftWrap = Value
        End Set
    End Property

    Private _GiftWrapMessage As String
    Public Property GiftWrapMessage() As String
        Get
            Return _GiftWrapMessage
        End Get
        Set(ByVal Value As String)
            _GiftWrapMessage = Value
        End Set
    End Property

    Private _GiftWrapAllowed As Boolean
    Public Property GiftWrapAllowed() As Boolean
        Get
            Return _GiftWrapAllowed
        End Get
        Set(ByVal Value As Boolean)
            _GiftWrapAllowed = Value
        End Set
    End Property

    Private _InventoryKey As String
    Public Property InventoryKey() As String
        Get
            Return _InventoryKey
        End Get
        Set(ByVal Value As String)
            _InventoryKey = Value
        End Set
    End Property

    ''' <summary>
    ''' This field and the three after it are the only ones with initializers. The constructor body
    ''' runs after the initializers and sets the same 0 again.
    ''' </summary>
    Private _ShippingCost As Decimal = 0
    Public Property ShippingCost() As Decimal
        Get
            Return _ShippingCost
        End Get
        Set(ByVal Value As Decimal)
            _ShippingCost = Value
        End Set
    End Property

    Private _QtyShipped As Integer = 0
    Public Property QtyShipped() As Integer
        Get
            Return _QtyShipped
        End Get
        Set(ByVal Value As Integer)
            _QtyShipped = Value
        End Set
    End Property

    Private _QtyReturned As Integer = 0
    Public Property QtyReturned() As Integer
        Get
            Return _QtyReturned
        End Get
        Set(ByVal Value As Integer)
            _QtyReturned = Value
        End Set
    End Property

    Private _ParentID As Integer = 0
    Public Property ParentID() As Integer
        Get
            Return _ParentID
        End Get
        Set(ByVal Value As Integer)
            _ParentID = Value
        End Set
    End Property

#End Region

#Region " ICloneable "

    ''' <summary>
    ''' Builds the copy on a fresh OrderItem and then assigns nearly every public property. Decimal,
    ''' Double, Integer, Boolean and enum values are copied by value, and Strings cannot be changed
    ''' in place. That leaves only ExtraInformation and SourceAddress needing separate copies.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim copy As New OrderItem

        copy.AdjustedSitePrice = Me.AdjustedSitePrice
        copy.DisplayDescription = Me.DisplayDescription
        copy.DisplayName = Me.DisplayName
        copy.DropShipAddressID = Me.DropShipAddressID
        copy.DropShipMode = Me.DropShipMode
        ' DataSet.Copy duplicates the table structure and its rows, so edits to the clone's extra
        ' information do not reach the original. Copy is typed as DataSet, hence the CType back to
        ' OrderItemExtraInformation.
        copy.ExtraInformation = CType(Me.ExtraInformation.Copy(), OrderItemExtraInformation)
        copy.GiftWrap = Me.GiftWrap
        copy.GiftWrapAllowed = Me.GiftWrapAllowed
        copy.GiftWrapMessage = Me.GiftWrapMessage
        copy.Height = Me.Height
        ' ID is reset to -1, the constructor's default, instead of being copied, so the clone does
        ' not carry the original's ID. OrderID, ParentID and PackageID are copied as they are.
        copy.ID = -1
        copy.ImageURL = Me.ImageURL
        copy.InventoryKey = Me.InventoryKey
        copy.Length = Me.Length
        copy.LineTaxTotal = Me.LineTaxTotal
        copy.LineTotal = Me.LineTotal
        copy.MinimumQty = Me.MinimumQty
        ' The value passes through the Boolean property, so the clone's field holds 0 or -1 even
        ' when the original field held some other non-zero number.
        copy.NonShipping = Me.NonShipping
        copy.OrderID = Me.OrderID
        copy.OriginalBasePrice = Me.OriginalBasePrice
        copy.PackageID = Me.PackageID
        copy.ParentID = Me.ParentID
        copy.ProductID = Me.ProductID
        copy.Qty = Me.Qty
        copy.QtyReturned = Me.QtyReturned
        copy.QtyShipped = Me.QtyShipped
        copy.ShippingCost = Me.ShippingCost
        copy.ShipSeparately = Me.ShipSeparately
        copy.SiteCost = Me.SiteCost
        copy.SitePrice = Me.SitePrice
        ' Copies the address into the Address that the clone's constructor created, rather than
        ' assigning Me.SourceAddress. As a result the two items do not share one Address
        ' reference.
        ContactServices.Addresses.Copy(Me.SourceAddress, copy.SourceAddress)
        copy.StatusCode = Me.StatusCode
        ' Writes the same _StatusCode field as the line above, so the clone ends up with the
        ' original's raw integer status.
        copy.StatusCodeAsInteger = Me.StatusCodeAsInteger
        copy.StatusName = Me.StatusName
        copy.TaxClass = Me.TaxClass
        copy.TaxExempt = Me.TaxExempt
        copy.Weight = Me.Weight
        copy.Width = Me.Width

        Return copy
    End Function

#End Region

End Class
End Namespace
