' Holds a vendor contact as a plain serializable data object: a numeric ID, a display name, an
' e-mail address and a postal Address. Each property reads and writes its backing field with no
' checks. The XML type attribute places the serialized element in its own schema namespace.
Namespace Contacts

    <Serializable(), System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.torritra.example/ixnotro2004/schemas/2004/05/17/Contacts/Vendor")> _
    Public Class Vendor
        Private _ID As Integer = 0
        Public Property ID() As Integer
            Get
                Return _ID
            End Get
            Set(ByVal Value As Integer)
                _ID = Value
            End Set
        End Property

        ''' <summary>
        ''' Text fields start as empty strings rather than Nothing, so a new vendor serializes and
        ''' compares without null checks.
        ''' </summary>
        Private _DisplayName As String = String.Empty
        Public Property DisplayName() As String
            Get
                Return _DisplayName
            End Get
            Set(ByVal Value As String)
                _DisplayName = Value
            End Set
        End Property

        Private _EmailAddress As String = String.Empty
        Public Property EmailAddress() As String
            Get
                Return _EmailAddress
            End Get
            Set(ByVal Value As String)
                _EmailAddress = Value
            End Set
        End Property

        ''' <summary>
        ''' Starts with a new Address so a fresh vendor exposes an object, though the setter still
        ''' accepts Nothing.
        ''' </summary>
        Private _Address As New Address()
        Public Property Address() As Address
            Get
                Return _Address
            End Get
            Set(ByVal Value As Address)
                _Address = Value
            End Set
        End Property

    End Class

End Namespace
