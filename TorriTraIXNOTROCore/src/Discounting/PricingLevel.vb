Imports System.Xml.Serialization
Namespace Discounting
<Serializable(), XmlType(Namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Discounting/PricingLevel")> _
Public Class PricingLevel

    ''' <summary>
    ''' Initializes a new instance of the <see cref="PricingLevel" /> class.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Level
    ''' </summary>
    ''' <value>The level.</value>
    Private _PricingLevel As Integer = 0
    Public Property PricingLevel() As Integer
        Get
            Return _PricingLevel
        End Get
        Set(ByVal Value As Integer)
            _PricingLevel = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the type of pricing method for this pricing level.
    ''' </summary>
    ''' <value>Type of the pricing.</value>
    Private _PricingType As SaleDiscountType = SaleDiscountType.DollarOffSitePrice
    Public Property PricingType() As SaleDiscountType
        Get
            Return _PricingType
        End Get
        Set(ByVal Value As SaleDiscountType)
            _PricingType = Value
        End Set
    End Property

    ''' <summary>
    ''' Amount
    ''' </summary>
    ''' <value>The amount.</value>
    Private _Amount As Decimal = 0
    Public Property Amount() As Decimal
        Get
            Return _Amount
        End Get
        Set(ByVal Value As Decimal)
            _Amount = Value
        End Set
    End Property

End Class
End Namespace
