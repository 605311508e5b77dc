#Region " Imports "

Imports System
Imports System.Data.SqlClient
Imports TorriTra.IXNOTRO.Interfaces
#End Region

Namespace Orders

    ''' <summary>
    ''' This class represents a customer payment record in the ordering cycle.
    ''' </summary>
    <Serializable(), System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.shop.example/commerce2004/schemas/2004/05/17/Orders/OrderPayment")> _
    Public Class OrderPayment

        ''' <summary>
        ''' Stays 0 until a caller assigns it. Only the ID setter writes this field.
        ''' </summary>
        Private _ID As Integer = 0
        ''' <summary>
        ''' The audit date is stored in UTC. AuditDate converts on the way in and out, and
        ''' AuditDateUTC exposes the raw value. For example, setting 10:00 local at UTC+2 stores
        ''' 08:00.
        ''' </summary>
        Private _AuditDate As Date = DateTime.UtcNow
        Private _PaymentType As PaymentRecordType = PaymentRecordType.Charge
        Private _PaymentMethod As PaymentMethod = PaymentMethod.CreditCard
        Private _Amount As Decimal = 0
        ''' <summary>
        ''' String fields start as "" rather than Nothing, so a new record reads as empty text. The
        ''' setters store whatever they are given, Nothing included, without trimming or checking.
        ''' </summary>
        Private _CheckNumber As String = ""
        ''' <summary>
        ''' A new record describes a Visa credit card charge of 0, expiring month 1 of 2004, until
        ''' these fields are set.
        ''' </summary>
        Private _CreditCardType As CreditCardType = CreditCardType.Visa
        Private _GiftCertificateNumber As String = ""
        ''' <summary>
        ''' As a public property of a serializable class, the number goes into any XML or binary
        ''' serialized form, as does CreditCardHolder.
        ''' </summary>
        Private _CreditCardNumber As String = ""
        ''' <summary>
        ''' Neither expiry setter checks its range. For example, a month of 13 or a two-digit year
        ''' such as 25 is stored exactly as given.
        ''' </summary>
        Private _CreditCardExpMonth As Integer = 1
        Private _CreditCardExpYear As Integer = 2004
        Private _CreditCardHolder As String = ""
        Private _TransactionReferenceNumber As String = ""
        Private _TransactionResponseCode As String = ""
        Private _Note As String = ""
        ''' <summary>
        ''' Holds only the number of the owning order. This class never loads or checks that order,
        ''' so whatever value it holds is kept as it is.
        ''' </summary>
        Private _OrderID As Integer = 0
        Private _PurchaseOrderNumber As String = ""
        ''' <summary>
        ''' False unless set. This class stores the flag but reads it nowhere itself.
        ''' </summary>
        Private _AuthorizationOnly As Boolean = False

        Public Property ID() As Integer
            Get
                Return Me._ID
            End Get
            Set(ByVal Value As Integer)
                Me._ID = Value
            End Set
        End Property

        ''' <summary>
        ''' XML carries the local-time view. Pass local time here: on .NET Framework 1.1,
        ''' ToUniversalTime always treats its input as local, so an already-UTC value would be
        ''' shifted again.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(ElementName:="AuditDate", IsNullable:=False, Form:=System.Xml.Schema.XmlSchemaForm.Qualified, DataType:="dateTime")> _
        Public Property AuditDate() As Date
            Get
                Return Me._AuditDate.ToLocalTime
            End Get
            Set(ByVal Value As Date)
                ' XmlSerializer also goes through this setter when it reads the AuditDate element.
                ' A date read from XML is therefore converted back to UTC before it is stored.
                Me._AuditDate = Value.ToUniversalTime
            End Set
        End Property

        ''' <summary>
        ''' XmlIgnore keeps the date from being serialized twice. Reads and writes here bypass any
        ''' time zone conversion.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property AuditDateUTC() As Date
            Get
                ' Returns the stored value unchanged. Compared with AuditDate, the two differ by
                ' the server's UTC offset; for example, 08:00 here reads as 10:00 through
                ' AuditDate at UTC+2.
                Return Me._AuditDate
            End Get
            Set(ByVal Value As Date)
                Me._AuditDate = Value
            End Set
        End Property

        ''' <summary>
        ''' PaymentType and PaymentMethod are stored independently. Nothing here stops a combination
        ''' that does not fit together, or a method that disagrees with the card, check or gift
        ''' certificate fields that are filled in.
        ''' </summary>
        Public Property PaymentType() As PaymentRecordType
            Get
                Return Me._PaymentType
            End Get
            Set(ByVal Value As PaymentRecordType)
                Me._PaymentType = Value
            End Set
        End Property

        Public Property PaymentMethod() As PaymentMethod
            Get
                Return Me._PaymentMethod
            End Get
            Set(ByVal Value As PaymentMethod)
                Me._PaymentMethod = Value
            End Set
        End Property

        ''' <summary>
        ''' Decimal keeps the exact value with no rounding or sign check. For example, 19.999 and -5
        ''' are both stored as given.
        ''' </summary>
        Public Property Amount() As Decimal
            Get
                Return Me._Amount
            End Get
            Set(ByVal Value As Decimal)
                Me._Amount = Value
            End Set
        End Property

        Public Property CheckNumber() As String
            Get
                Return Me._CheckNumber
            End Get
            Set(ByVal Value As String)
                Me._CheckNumber = Value
            End Set
        End Property

        Public Property GiftCertificateNumber() As String
            Get
                Return Me._GiftCertificateNumber
            End Get
            Set(ByVal Value As String)
                Me._GiftCertificateNumber = Value
            End Set
        End Property

        Public Property CreditCardType() As CreditCardType
            Get
                Return Me._CreditCardType
            End Get
            Set(ByVal Value As CreditCardType)
                Me._CreditCardType = Value
            End Set
        End Property

        ''' <summary>
        ''' The setter stores the number exactly as passed, with no masking, trimming or digit
        ''' check. The getter returns it in full.
        ''' </summary>
        Public Property CreditCardNumber() As String
            Get
                Return Me._CreditCardNumber
            End Get
            Set(ByVal Value As String)
                Me._CreditCardNumber = Value
            End Set
        End Property

        Public Property CreditCardExpMonth() As Integer
            Get
                Return Me._CreditCardExpMonth
            End Get
            Set(ByVal Value As Integer)
                Me._CreditCardExpMonth = Value
            End Set
        End Property

        Public Property CreditCardExpYear() As Integer
            Get
                Return Me._CreditCardExpYear
            End Get
            Set(ByVal Value As Integer)
                Me._CreditCardExpYear = Value
            End Set
        End Property

        Public Property CreditCardHolder() As String
            Get
                Return Me._CreditCardHolder
            End Get
            Set(ByVal Value As String)
                Me._CreditCardHolder = Value
            End Set
        End Property

        ''' <summary>
        ''' The transaction reference and response code are plain strings. This class only carries
        ''' them and never reads them.
        ''' </summary>
        Public Property TransactionReferenceNumber() As String
            Get
                Return Me._TransactionReferenceNumber
            End Get
            Set(ByVal Value As String)
                Me._TransactionReferenceNumber = Value
            End Set
        End Property

        Public Property TransactionResponseCode() As String
            Get
                Return Me._TransactionResponseCode
            End Get
            Set(ByVal Value As String)
                Me._TransactionResponseCode = Value
            End Set
        End Property

        Public Property Note() As String
            Get
                Return Me._Note
            End Get
            Set(ByVal Value As String)
                Me._Note = Value
            End Set
        End Property

        Public Property OrderID() As Integer
            Get
                Return Me._OrderID
            End Get
            Set(ByVal Value As Integer)
                Me._OrderID = Value
            End Set
        End Property

        ''' <summary>
        ''' Only stored and returned here. Nothing in this class ties it to the payment method.
        ''' </summary>
        Public Property PurchaseOrderNumber() As String
            Get
                Return Me._PurchaseOrderNumber
            End Get
            Set(ByVal Value As String)
                Me._PurchaseOrderNumber = Value
            End Set
        End Property

        Public Property AuthorizationOnly() As Boolean
            Get
                Return Me._AuthorizationOnly
            End Get
            Set(ByVal Value As Boolean)
                _AuthorizationOnly = Value
            End Set
        End Property

        ''' <summary>
        ''' XmlSerializer needs a public parameterless constructor to rebuild the object from XML,
        ''' and this is it. The field initializers run after the MyBase.New call, so _AuditDate
        ''' takes the UTC time at which the object is built.
        ''' </summary>
        Public Sub New()
            ' Binary deserialization does not call this constructor. It restores the fields
            ' directly, so _AuditDate keeps its stored UTC value and no new timestamp is taken.
            MyBase.new()
        End Sub

    End Class

End Namespace
