' Carries a login token between caller and server: an identifier, the owning user ID, an expiry
' time and a rejected flag. As a Structure it is copied on assignment, so setting TokenRejected or
' the expiry on a copy leaves the original unchanged. The expiry is stored in UTC. ExpirationDate
' converts to and from local time and is the only form written to XML, while ExpirationDateUTC
' gives the stored value as is.
Imports System
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace Membership
    <Serializable(), XmlType(Namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/AuthenticationToken")> _
    Public Structure AuthenticationToken
        Public Property TokenID() As String
            Get
                Return _TokenID
            End Get
            Set(ByVal Value As String)
                _TokenID = Value
            End Set
        End Property
        Private _TokenID As String
        
        <XmlElement(elementname:="ExpirationDate", isnullable:=False, Form:=Xml.Schema.XmlSchemaForm.Qualified, DataType:="dateTime")> _
        Public Property ExpirationDate() As Date
            Get
                Return _ExpirationDate.ToLocalTime()
            End Get
            Set(ByVal Value As Date)
                _ExpirationDate = Value.ToUniversalTime()
            End Set
        End Property
        
        <XmlIgnore()> _
        Public Property ExpirationDateUTC() As Date
            Get
                Return _ExpirationDate
            End Get
            Set(ByVal Value As Date)
                _ExpirationDate = Value
            End Set
        End Property
        ''' <summary>
        ''' A new token holds DateTime.MinValue here with Unspecified kind, which ToLocalTime treats
        ''' as UTC. TokenID starts as Nothing and UserID as 0.
        ''' </summary>
        Private _ExpirationDate As Date

        Public Property UserID() As Integer
            Get
                Return _UserID
            End Get
            Set(ByVal Value As Integer)
                _UserID = Value
            End Set
        End Property
        Private _UserID As Integer

        Public Property TokenRejected() As Boolean
            Get
                Return _TokenRejected
            End Get
            Set(ByVal Value As Boolean)
                _TokenRejected = Value
            End Set
        End Property
        Private _TokenRejected As Boolean
    End Structure

End Namespace
