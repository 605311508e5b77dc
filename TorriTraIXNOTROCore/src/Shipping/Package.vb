Imports System
Imports System.Xml
Imports System.Xml.Serialization


Namespace Shipping


    ''' <summary>
    ''' One parcel: its addresses, declared value, dimensions, weight and the carrier service chosen
    ''' for it, with cost and tracking number.
    ''' </summary>
    <System.Serializable(), System.Xml.Serialization.XmlType(Namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Shipping/Package")> _
    Public Class Package
#Region " Private Variable Storage "
        'Class Data
        Private _ID As Integer = -1
        ''' <summary>
        ''' Both addresses start as new empty objects, so they are only Nothing if a caller assigns
        ''' Nothing.
        ''' </summary>
        Private _SourceAddress As Contacts.Address = New Contacts.Address
        ''' <summary>
        ''' Each new Package creates its own Address objects. The setters store the reference they
        ''' receive, so assigning one Address to two packages makes both see the same changes.
        ''' </summary>
        Private _DestinationAddress As Contacts.Address = New Contacts.Address
        ''' <summary>
        ''' Holds an amount only. The class keeps no currency with it, and it stays 0 until a value
        ''' is set.
        ''' </summary>
        Private _DeclaredValue As Decimal = 0
        'Carrier Data
        Private _Length As Double = 0
        ''' <summary>
        ''' Width, Height and Weight start at 0, like Length above. All four setters store any
        ''' Double unchanged, negatives and NaN included, and no unit is recorded with the numbers.
        ''' </summary>
        Private _Width As Double = 0
        Private _Height As Double = 0
        Private _Weight As Double = 0
        ''' <summary>
        ''' Stays None until a shipping method is chosen for the parcel.
        ''' </summary>
        Private _ShippingType As ShippingMethodType2 = ShippingMethodType2.None
        ''' <summary>
        ''' The service code, method name and cost have the same types as ServiceCode, DisplayName
        ''' and Cost on AvailableShippingMethod. Nothing in this class fills them, so they stay
        ''' empty or 0 until a caller copies a chosen option in.
        ''' </summary>
        Private _ShippingServiceCode As String = ""
        Private _ShippingMethodName As String = String.Empty
        Private _ShippingCost As Decimal = 0
        ''' <summary>
        ''' Empty until set. No property here checks it against ShippingType or ShipDate.
        ''' </summary>
        Private _TrackingNumber As String = String.Empty
        ''' <summary>
        ''' Both dates are taken in UTC when the object is created. The estimated delivery is seven
        ''' days after that moment, at the same time of day.
        ''' </summary>
        Private _ShipDate As DateTime = DateTime.UtcNow
        ''' <summary>
        ''' For example, an object created at 09:30 UTC gets a ShipDate at 09:30 that day and an
        ''' EstimatedDeliveryDate at 09:30 seven days later. UtcNow is read separately for each
        ''' field, so the gap can exceed seven days by a few ticks.
        ''' </summary>
        Private _EstimatedDeliveryDate As DateTime = DateTime.UtcNow.AddDays(7)
        ''' <summary>
        ''' Held as 0 or 1 and exposed through the Boolean ForSingleItem property. Only the value 1
        ''' reads as True.
        ''' </summary>
        Private _ForSingleItem As Integer = 0
#End Region

#Region " Constructors "
        ''' <summary>
        ''' Nothing is done here; all defaults come from the field initializers. XmlSerializer needs
        ''' this public parameterless constructor to create the object.
        ''' </summary>
        Public Sub New()
        End Sub
#End Region

#Region " Public Properties "

        ''' <summary>
        ''' -1 until an ID is assigned.
        ''' </summary>
        Public Property ID() As Integer
            Get
                Return _ID
            End Get
            Set(ByVal Value As Integer)
                ' Any Integer is accepted, so setting -1 returns the object to the unassigned
                ' state.
                _ID = Value
            End Set
        End Property


        Public Property SourceAddress() As Contacts.Address
            Get
                Return _SourceAddress
            End Get
            Set(ByVal Value As Contacts.Address)
                ' Assigning Nothing here is allowed, and after that any code that reads
                ' SourceAddress must handle Nothing.
                _SourceAddress = Value
            End Set
        End Property

        Public Property DestinationAddress() As Contacts.Address
            Get
                Return _DestinationAddress
            End Get
            Set(ByVal Value As Contacts.Address)
                _DestinationAddress = Value
            End Set
        End Property

        Public Property DeclaredValue() As Decimal
            Get
                Return _DeclaredValue
            End Get
            Set(ByVal Value As Decimal)
                _DeclaredValue = Value
            End Set
        End Property


        Public Property Length() As Double
            Get
                Return _Length
            End Get
            Set(ByVal Value As Double)
                _Length = Value
            End Set
        End Property

        Public Property Width() As Double
            Get
                Return _Width
            End Get
            Set(ByVal Value As Double)
                _Width = Value
            End Set
        End Property

        Public Property Height() As Double
            Get
                Return _Height
            End Get
            Set(ByVal Value As Double)
                _Height = Value
            End Set
        End Property

        Public Property Weight() As Double
            Get
                Return _Weight
            End Get
            Set(ByVal Value As Double)
                _Weight = Value
            End Set
        End Property

        Public Property ShippingType() As ShippingMethodType2
            Get
                Return _ShippingType
            End Get
            Set(ByVal Value As ShippingMethodType2)
                _ShippingType = Value
            End Set
        End Property

        Public Property ShippingServiceCode() As String
            Get
                Return _ShippingServiceCode
            End Get
            Set(ByVal Value As String)
                _ShippingServiceCode = Value
            End Set
        End Property

        Public Property ShippingMethodName() As String
            Get
                Return _ShippingMethodName
            End Get
            Set(ByVal Value As String)
                _ShippingMethodName = Value
            End Set
        End Property

        Public Property ShippingCost() As Decimal
            Get
                Return _ShippingCost
            End Get
            Set(ByVal Value As Decimal)
                _ShippingCost = Value
            End Set
        End Property

        Public Property TrackingNumber() As String
            Get
                Return _TrackingNumber
            End Get
            Set(ByVal Value As String)
                _TrackingNumber = Value
            End Set
        End Property

        Public Property ShipDate() As DateTime
            Get
                Return _ShipDate
            End Get
            Set(ByVal Value As DateTime)
                ' Changing ShipDate does not move EstimatedDeliveryDate, since the two are set
                ' independently. Neither setter converts the value to UTC.
                _ShipDate = Value
            End Set
        End Property

        Public Property EstimatedDeliveryDate() As DateTime
            Get
                Return _EstimatedDeliveryDate
            End Get
            Set(ByVal Value As DateTime)
                ' Any DateTime is stored, including one earlier than ShipDate.
                _EstimatedDeliveryDate = Value
            End Set
        End Property

        Public Property ForSingleItem() As Boolean
            Get
                If _ForSingleItem = 1 Then Return True
                Return False
            End Get
            Set(ByVal value As Boolean)
                ' The setter only ever writes 0 or 1. XmlSerializer writes the Boolean property,
                ' while binary serialization under the Serializable attribute stores the Integer
                ' field itself.
                If value = True Then
                    _ForSingleItem = 1
                Else
                    _ForSingleItem = 0
                End If
            End Set
        End Property
#End Region

    End Class

End Namespace
