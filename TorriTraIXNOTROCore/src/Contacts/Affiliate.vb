' Affiliate holds one referring business as a plain serializable record: an identity, a display
' name, a postal address, commission settings, tax and licence identifiers, a web site and a style
' sheet. It is a passive data holder. No member computes a commission, checks a value or reads the
' database, so callers must interpret CommissionAmount against CommissionType themselves. The
' XmlType attribute fixes the XML namespace used when the class is serialized. Every field starts
' with a default, so a newly built instance can be serialized before any property is set.
Imports System.Xml

Imports TorriTra.IXNOTRO.Core.Diagnostics
Imports TorriTra.IXNOTRO.Core.Exceptions
Imports TorriTra.IXNOTRO.Core.Handlers
Imports TorriTra.IXNOTRO.DataLayer

Namespace Contacts


    '''<summary>
    ''' A business which refers sales to you, there are many ways to calculate commission
    ''' How you calculate commissions is entirely up to you
    ''' </summary>
    <Serializable(), System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.storevendor.example/commerce2004/schemas/2004/05/17/Contacts/Affiliate")> _
    Public Class Affiliate


        Public Sub New()

        End Sub

        ''' <summary>
        ''' Starts at -1 rather than 0, and the setter accepts any integer.
        ''' </summary>
        Private _id As Integer = -1
        Public Property ID() As Integer
            Get
                Return _id
            End Get
            Set(ByVal Value As Integer)
                _id = Value
            End Set
        End Property

        Private _DisplayName As String = String.Empty
        Public Property DisplayName() As String
            Get
                Return _DisplayName
            End Get
            Set(ByVal Value As String)
                _DisplayName = Value
            End Set
        End Property


        ''' <summary>
        ''' Created eagerly, so Address is not Nothing unless a caller assigns Nothing through the
        ''' setter.
        ''' </summary>
        Private _Address As New Address
        Public Property Address() As Address
            Get
                Return _Address
            End Get
            Set(ByVal Value As Address)
                _Address = Value
            End Set
        End Property

        ''' <summary>
        ''' Holds a raw number whose meaning depends on CommissionType. The class never combines the
        ''' two or limits the range, so negative values are kept as given.
        ''' </summary>
        Private _CommissionAmount As Decimal = 0
        Public Property CommissionAmount() As Decimal
            Get
                Return _CommissionAmount
            End Get
            Set(ByVal Value As Decimal)
                _CommissionAmount = Value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to PercentageCommission, so an affiliate whose type is never set is read as
        ''' percentage based.
        ''' </summary>
        Private _CommissionType As AffiliateCommissionType = AffiliateCommissionType.PercentageCommission
        Public Property CommissionType() As AffiliateCommissionType
            Get
                Return _CommissionType
            End Get
            Set(ByVal Value As AffiliateCommissionType)
                _CommissionType = Value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to 30. The setter accepts zero or negative values unchanged.
        ''' </summary>
        Private _ReferralDays As Integer = 30
        Public Property ReferralDays() As Integer
            Get
                Return _ReferralDays
            End Get
            Set(ByVal Value As Integer)
                _ReferralDays = Value
            End Set
        End Property

        Private _TaxID As String = String.Empty
        Public Property TaxID() As String
            Get
                Return _TaxID
            End Get
            Set(ByVal Value As String)
                _TaxID = Value
            End Set
        End Property

        Private _DriversLicenseNumber As String = String.Empty
        Public Property DriversLicenseNumber() As String
            Get
                Return _DriversLicenseNumber
            End Get
            Set(ByVal Value As String)
                _DriversLicenseNumber = Value
            End Set
        End Property

        Private _WebSiteURL As String = "http://"
        Public Property WebSiteURL() As String
            Get
                Return _WebSiteURL
            End Get
            Set(ByVal Value As String)
                _WebSiteURL = Value
            End Set
        End Property

        Private _StyleSheet As String = String.Empty
        Public Property StyleSheet() As String
            Get
                Return _StyleSheet
            End Get
            Set(ByVal Value As String)
                _StyleSheet = Value
            End Set
        End Property

    End Class

End Namespace
