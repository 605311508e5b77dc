Imports System.Xml.Serialization

Namespace Membership
    ''' <summary>
    ''' A store customer's account. Serializable, since the store keeps the signed-in user in session
    ''' state. Password holds the salted hash, never the clear text.
    ''' </summary>
    <Serializable(), XmlType(Namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Membership/UserAccount")> _
    Public Class UserAccount

        ''' <summary>
        ''' 0 until loaded. MembershipServices fills it from the "id" column, and its delete, token
        ''' and wish-list calls key on this value.
        ''' </summary>
        Private _ID As Integer = 0
        Private _UserName As String = ""
        ''' <summary>
        ''' Base64 of the MD5 hash of Salt followed by the clear password, as CreateUser writes it
        ''' and DoPasswordsMatch checks it. UpdateUser stores whatever is here, so a new password
        ''' must be encoded with Salt before it is assigned.
        ''' </summary>
        Private _Password As String = ""
        Private _FirstName As String = ""
        Private _LastName As String = ""
        ''' <summary>
        ''' CreateUser sets this to a new GUID string. Changing it without re-hashing Password makes
        ''' DoPasswordsMatch reject the old password.
        ''' </summary>
        Private _Salt As String = ""
        Private _TaxExempt As Boolean = False
        Private _Email As String = ""
        ''' <summary>
        ''' Both dates default to the local time the object is built. Accounts loaded through
        ''' MembershipServices overwrite them from the database.
        ''' </summary>
        Private _CreationDate As Date = Now
        Private _LastLoginDate As Date = Now
        Private _PasswordHint As String = ""
        Private _Comment As String = ""
        ''' <summary>
        ''' Read from the "PricingLevel" column and written back by UpdateUser; 0 when never set.
        ''' </summary>
        Private _PricingLevel As Integer = 0
        ''' <summary>
        ''' Each instance gets its own empty collection, so Addresses is only Nothing if the setter
        ''' makes it so. UpdateUser calls ToXml on it.
        ''' </summary>
        Private _Addresses As New Contacts.AddressCollection

        Public Property ID() As Integer
            Get
                Return _ID
            End Get
            Set(ByVal Value As Integer)
                _ID = Value
            End Set
        End Property

        Public Property UserName() As String
            Get
                Return _UserName
            End Get
            Set(ByVal Value As String)
                _UserName = Value
            End Set
        End Property

        Public Property Password() As String
            Get
                Return _Password
            End Get
            Set(ByVal Value As String)
                _Password = Value
            End Set
        End Property

        Public Property FirstName() As String
            Get
                Return _FirstName
            End Get
            Set(ByVal Value As String)
                _FirstName = Value
            End Set
        End Property

        Public Property LastName() As String
            Get
                Return _LastName
            End Get
            Set(ByVal Value As String)
                _LastName = Value
            End Set
        End Property

        Public Property Salt() As String
            Get
                Return _Salt
            End Get
            Set(ByVal Value As String)
                _Salt = Value
            End Set
        End Property

        Public Property TaxExempt() As Boolean
            Get
                Return _TaxExempt
            End Get
            Set(ByVal Value As Boolean)
                _TaxExempt = Value
            End Set
        End Property

        Public Property Email() As String
            Get
                Return _Email
            End Get
            Set(ByVal Value As String)
                _Email = Value
            End Set
        End Property

        Public Property CreationDate() As Date
            Get
                Return _CreationDate
            End Get
            Set(ByVal Value As Date)
                _CreationDate = Value
            End Set
        End Property

        Public Property LastLoginDate() As Date
            Get
                Return _LastLoginDate
            End Get
            Set(ByVal Value As Date)
                _LastLoginDate = Value
            End Set
        End Property

        ''' <summary>
        ''' ToUniversalTime treats a date of Local or Unspecified kind as local time. For example,
        ''' in a UTC+2 zone 14:00 becomes 12:00, while a value already of Utc kind is returned
        ''' unchanged.
        ''' </summary>
        Public ReadOnly Property CreationDateUTC() As Date
            Get
                Return _CreationDate.ToUniversalTime()
            End Get
        End Property

        Public ReadOnly Property LastLoginDateUTC() As Date
            Get
                Return _LastLoginDate.ToUniversalTime()
            End Get
        End Property

        Public Property PasswordHint() As String
            Get
                Return _PasswordHint
            End Get
            Set(ByVal Value As String)
                _PasswordHint = Value
            End Set
        End Property

        Public Property Comment() As String
            Get
                Return _Comment
            End Get
            Set(ByVal Value As String)
                _Comment = Value
            End Set
        End Property

        Public Property PricingLevel() As Integer
            Get
                Return _PricingLevel
            End Get
            Set(ByVal Value As Integer)
                _PricingLevel = Value
            End Set
        End Property

        ''' <summary>
        ''' The setter replaces the whole collection, and that collection is what UpdateUser
        ''' serializes to the AddressBook column.
        ''' </summary>
        Public Property Addresses() As Contacts.AddressCollection
            Get
                Return _Addresses
            End Get
            Set(ByVal Value As Contacts.AddressCollection)
                _Addresses = Value
            End Set
        End Property

    End Class
End Namespace
