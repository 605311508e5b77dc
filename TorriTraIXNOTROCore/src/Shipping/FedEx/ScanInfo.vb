' Holds the details of a single shipment scan event (where, when and with what status) as plain
' read/write properties. Each setter stores its value as given, with no validation or conversion.
Imports System
Namespace Shipping.FedEx
Public Class ScanInfo

    ''' <summary>
    ''' The string fields have no initializer, so they read as Nothing until they are set.
    ''' </summary>
    Private strScanDescription As String
    Private strScanStatus As String
    Private strScanStatusDescription As String
    Private strScanCity As String
    Private strScanState As String
    Private strScanCountryCode As String
    ''' <summary>
    ''' Despite the str prefix this field is a Date, so until it is set it holds the Date default
    ''' value, Date.MinValue.
    ''' </summary>
    Private strScanDate As Date
    Private strScanHoldAtLocation As String

    Public Sub New()
        'New
    End Sub

    Public Property ScanDescription() As String
        Get
            Return strScanDescription
        End Get
        Set(ByVal Value As String)
            strScanDescription = Value
        End Set
    End Property

    Public Property ScanStatus() As String
        Get
            Return strScanStatus
        End Get
        Set(ByVal Value As String)
            strScanStatus = Value
        End Set
    End Property
    Public Property ScanStatusDescription() As String
        Get
            Return strScanStatusDescription
        End Get
        Set(ByVal Value As String)
            strScanStatusDescription = Value
        End Set
    End Property

    Public Property ScanCity() As String
        Get
            Return strScanCity
        End Get
        Set(ByVal Value As String)
            strScanCity = Value
        End Set
    End Property

    Public Property ScanState() As String
        Get
            Return strScanState
        End Get
        Set(ByVal Value As String)
            strScanState = Value
        End Set
    End Property

    Public Property ScanCountryCode() As String
        Get
            Return strScanCountryCode
        End Get
        Set(ByVal Value As String)
            strScanCountryCode = Value
        End Set
    End Property
    ''' <summary>
    ''' Typed as Date, so callers must parse any textual scan time before assigning it.
    ''' </summary>
    Public Property ScanDate() As Date
        Get
            Return strScanDate
        End Get
        Set(ByVal Value As Date)
            strScanDate = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored as text rather than a Boolean, and any value is accepted as given.
    ''' </summary>
    Public Property ScanHoldAtLocation() As String
        Get
            Return strScanHoldAtLocation
        End Get
        Set(ByVal Value As String)
            strScanHoldAtLocation = Value
        End Set
    End Property

End Class
End Namespace
