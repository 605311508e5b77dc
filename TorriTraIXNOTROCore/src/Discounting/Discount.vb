
' Describes one discount rule: what it applies to, whether the amount is a percentage, its active
' window, coupon requirement, per-customer limit and qualifying thresholds, serialized to XML
' under its own schema namespace. Both dates are stored in UTC. StartDate and EndDate convert to
' and from the machine's local time and are the forms written to XML. StartDateUTC and EndDateUTC
' read and write the stored value unchanged and are left out of XML. CouponCode is trimmed and
' upper-cased on write and again on read.
Namespace Discounting
    <Serializable(), System.Xml.Serialization.XmlType(namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Discounting/Discount")> _
    Public Class Discount
        ''' <summary>
        ''' Defaults are ID -1, a product discount of zero percent, no coupon, one use per customer,
        ''' and zero thresholds and ship method. The window both opens and closes at construction
        ''' time, from two separate UtcNow readings.
        ''' </summary>
        Public Sub New()
            _ID = -1
            _StartDate = Date.UtcNow
            _EndDate = Date.UtcNow
            _ApplyTo = DiscountType.Product
            _AmountType = DiscountAmountType.Percentage
            _Amount = decimal.Zero
            _RequiresCoupon = False
            _CouponCode = ""
            _MaxUsesPerCustomer = 1
            _ExclusiveOffer = False
            _QualifyQty = 0
            _QualifyTotal = decimal.Zero
            _ShipMethodID = 0
        End Sub

        ' ** Primary Key **
        Public Property ID() As Int32
            Get
                Return _ID
            End Get
            Set(ByVal Value As Int32)
                _ID = Value
            End Set
        End Property
        Private _ID As Int32


        ' Publishing Fields
        <System.Xml.Serialization.XmlElement(elementname:="StartDate", isnullable:=False, Form:=Xml.Schema.XmlSchemaForm.Qualified, DataType:="dateTime")> _
        Public Property StartDate() As DateTime
            Get
                ' The stored UTC value is converted on read, e.g. a stored 12:00 UTC reads as
                ' 14:00 on a machine set to UTC+2.
                Return _StartDate.ToLocalTime()
            End Get
            Set(ByVal Value As DateTime)
                ' ToUniversalTime treats a value of Unspecified kind as local time, so an
                ' already-UTC time passed without Kind Utc is shifted by the local offset;
                ' StartDateUTC stores a value as given.
                _StartDate = Value.ToUniversalTime()
            End Set
        End Property
        ''' <summary>
        ''' Excluded from XML so the start date is serialized once, through StartDate; use this pair
        ''' when the caller already holds UTC values.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore()> _
        Public Property StartDateUTC() As DateTime
            Get
                Return _StartDate
            End Get
            Set(ByVal Value As DateTime)
                _StartDate = Value
            End Set
        End Property
        Private _StartDate As DateTime

        ''' <summary>
        ''' Same local/UTC split as StartDate: the local form is what XML carries and what
        ''' EndDateUTC stores after conversion.
        ''' </summary>
        <System.Xml.Serialization.XmlElement(elementname:="EndDate", isnullable:=False, Form:=Xml.Schema.XmlSchemaForm.Qualified, DataType:="dateTime")> _
        Public Property EndDate() As DateTime
            Get
                Return _EndDate.ToLocalTime()
            End Get
            Set(ByVal Value As DateTime)
                _EndDate = Value.ToUniversalTime()
            End Set
        End Property
        <System.Xml.Serialization.XmlIgnore()> _
        Public Property EndDateUTC() As DateTime
            Get
                Return _EndDate
            End Get
            Set(ByVal Value As DateTime)
                _EndDate = Value
            End Set
        End Property
        Private _EndDate As DateTime

        Public Property ApplyTo() As DiscountType
            Get
                Return _ApplyTo
            End Get
            Set(ByVal Value As DiscountType)
                _ApplyTo = Value
            End Set
        End Property
        Private _ApplyTo As DiscountType

        Public Property AmountType() As DiscountAmountType
            Get
                Return _AmountType
            End Get
            Set(ByVal Value As DiscountAmountType)
                _AmountType = Value
            End Set
        End Property
        Private _AmountType As DiscountAmountType

        Public Property Amount() As Decimal
            Get
                Return _Amount
            End Get
            Set(ByVal Value As Decimal)
                _Amount = Value
            End Set
        End Property
        Private _Amount As Decimal

        ' Qualify fields will only be applicable for Quantity discounts on product and shipping discount types
        Public Property QualifyQty() As Int32
            Get
                Return _QualifyQty
            End Get
            Set(ByVal Value As Int32)
                _QualifyQty = Value
            End Set
        End Property
        Private _QualifyQty As Int32
        Public Property QualifyTotal() As Decimal
            Get
                Return _QualifyTotal
            End Get
            Set(ByVal Value As Decimal)
                _QualifyTotal = Value
            End Set
        End Property
        Private _QualifyTotal As Decimal 

        Public Property RequiresCoupon() As Boolean
            Get
                Return _RequiresCoupon
            End Get
            Set(ByVal Value As Boolean)
                _RequiresCoupon = Value
            End Set
        End Property
        Private _RequiresCoupon As Boolean

        Public Property CouponCode() As String
            Get
                Return _CouponCode.Trim.ToUpper
            End Get
            Set(ByVal Value As String)
                ' The value must not be Nothing, since Trim is called on it; e.g. " save10 " is
                ' stored and returned as "SAVE10".
                _CouponCode = Value.Trim.ToUpper
            End Set
        End Property
        Private _CouponCode As String

        Public Property MaxUsesPerCustomer() As Int32
            Get
                Return _MaxUsesPerCustomer
            End Get
            Set(ByVal Value As Int32)
                _MaxUsesPerCustomer = Value
            End Set
        End Property
        Private _MaxUsesPerCustomer As Int32

        Public Property ExclusiveOffer() As Boolean
            Get
                Return _ExclusiveOffer
            End Get
            Set(ByVal Value As Boolean)
                _ExclusiveOffer = Value
            End Set
        End Property
        Private _ExclusiveOffer As Boolean


        Public Property ShipMethodID() As Integer
            Get
                Return _ShipMethodID
            End Get
            Set(ByVal Value As Integer)
                _ShipMethodID = Value
            End Set
        End Property
        Private _ShipMethodID As Integer

    End Class

End Namespace
