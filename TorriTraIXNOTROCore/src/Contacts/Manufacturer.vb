' Holds a manufacturer's contact record (an integer ID, a display name, an email and an Address
' object) as a serializable data object with its own XML type namespace. Each property reads and
' writes its backing field directly, with no checks.
Namespace Contacts
    
    <Serializable(), System.Xml.Serialization.XmlType(namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Contacts/Manufacturer")> _
    Public Class Manufacturer

        Public Property ID() As Int32
            Get
                Return _ID
            End Get
            Set(ByVal Value As Int32)
                _ID = Value
            End Set
        End Property
        Private _ID As Int32

        Public Property DisplayName() As String
            Get
                Return _DisplayName
            End Get
            Set(ByVal Value As String)
                _DisplayName = Value
            End Set
        End Property
        Private _DisplayName As String

        Public Property EmailAddress() As String
            Get
                Return _EmailAddress
            End Get
            Set(ByVal Value As String)
                _EmailAddress = Value
            End Set
        End Property
        Private _EmailAddress As String

        Public Property Address() As Address
            Get
                Return _Address
            End Get
            Set(ByVal Value As Address)
                _Address = Value
            End Set
        End Property
        Private _Address As Address


        ''' <summary>
        ''' Starts the strings as empty and Address as a new instance, so callers can read them, or
        ''' set members of Address, without first checking for Nothing.
        ''' </summary>
        Public Sub New()
            _ID = 0
            _DisplayName = ""
            _EmailAddress = ""
            _Address = New Address()

        End Sub

    End Class
    
End Namespace
