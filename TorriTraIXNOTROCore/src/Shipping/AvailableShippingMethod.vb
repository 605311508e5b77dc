Imports System
Imports System.Xml
Imports System.Xml.Serialization

Namespace Shipping
    ''' <summary>
    ''' One shipping option offered to the buyer. The type defaults to PerItem, unlike Package,
    ''' which defaults to None. The cost is 0 until it is set.
    ''' </summary>
    <System.Serializable(), System.Xml.Serialization.XmlType(Namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Shipping/AvailableShippingMethod")> _
  Public Class AvailableShippingMethod
        ''' <summary>
        ''' XmlSerializer builds the object through the implicit parameterless constructor, so these
        ''' initializers supply the value of any element missing from the input. Each public
        ''' read/write property below becomes one element.
        ''' </summary>
        Private _ShippingType As ShippingMethodType2 = ShippingMethodType2.PerItem
        ''' <summary>
        ''' DisplayName and ServiceCode start as empty strings rather than Nothing, but their
        ''' setters store whatever they receive, Nothing included.
        ''' </summary>
        Private _DisplayName As String = ""
        Private _ServiceCode As String = ""
        Private _Cost As Decimal = 0

        Public Property ShippingType() As ShippingMethodType2
            Get
                Return _ShippingType
            End Get
            Set(ByVal Value As ShippingMethodType2)
                _ShippingType = Value
            End Set
        End Property

        Public Property DisplayName() As String
            Get
                Return _DisplayName
            End Get
            Set(ByVal Value As String)
                _DisplayName = Value
            End Set
        End Property
        Public Property ServiceCode() As String
            Get
                Return _ServiceCode
            End Get
            Set(ByVal Value As String)
                _ServiceCode = Value
            End Set
        End Property
        ''' <summary>
        ''' No check is made, so zero and negative amounts are stored as given. The Decimal type
        ''' matches Package.ShippingCost.
        ''' </summary>
        Public Property Cost() As Decimal
            Get
                Return _Cost
            End Get
            Set(ByVal Value As Decimal)
                _Cost = Value
            End Set
        End Property
    End Class
End Namespace
