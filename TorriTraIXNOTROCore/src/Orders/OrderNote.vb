Imports System.Xml.Serialization
Namespace Orders
<Serializable(), XmlType(Namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Orders/OrderNote")> _
Public Class OrderNote

    ''' <summary>
    ''' Defaults describe an unsaved note: zero IDs, empty text, and the current UTC time stored
    ''' directly with no conversion.
    ''' </summary>
    Public Sub New()
        ID = 0
        OrderID = 0
        AuditDateUTC = Date.UtcNow
        Note = ""
    End Sub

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

    ''' <summary>
    ''' Holds the audit time in UTC, and both AuditDate and AuditDateUTC read and write this one
    ''' field.
    ''' </summary>
    Private _AuditDate As DateTime
    <XmlElement(ElementName:="AuditDate", IsNullable:=False, Form:=System.Xml.Schema.XmlSchemaForm.Qualified, DataType:="dateTime")> _
    Public Property AuditDate() As DateTime
        Get
            Return _AuditDate.ToLocalTime()
        End Get
        Set(ByVal Value As DateTime)
            ' A value of Unspecified kind is treated as local, so in UTC+2 setting 14:00 stores
            ' 12:00 and the getter returns 14:00 again.
            _AuditDate = Value.ToUniversalTime
        End Set
    End Property
    ''' <summary>
    ''' Excluded from XML so the time is serialized once, through AuditDate, while code can still
    ''' read or set the raw UTC value.
    ''' </summary>
    <XmlIgnore()> _
    Public Property AuditDateUTC() As DateTime
        Get
            Return _AuditDate
        End Get
        Set(ByVal Value As DateTime)
            _AuditDate = Value
        End Set
    End Property

    Private _Note As String
    Public Property Note() As String
        Get
            Return _Note
        End Get
        Set(ByVal Value As String)
            _Note = Value
        End Set
    End Property


End Class
End Namespace
