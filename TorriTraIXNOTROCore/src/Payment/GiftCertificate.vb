' GiftCertificate records one gift certificate as a serializable value object: its identifier, the
' face amount, how much has been spent and an order number. The only derived member,
' AmountRemaining, is computed on each read from the two amount fields, so it stays consistent
' with whatever the setters last stored. Nothing is validated or persisted here.
Option Explicit On
Option Strict On

Imports System.Xml.Serialization

Namespace Payment
    '''<summary>
    '''	Represents a GiftCertificate object
    '''</summary>
    <Serializable(), XmlTypeAttribute(Namespace:="http://www.storevendor.example/commerce2004/schemas/2004/05/17/Payment/GiftCertificate")> Public Class GiftCertificate

#Region " Class Level Variable "
        Private _CertificateID As String = ""
        Private _Amount As Decimal = System.Decimal.Zero
        Private _AmountUsed As Decimal = System.Decimal.Zero
        ''' <summary>
        ''' Zero until assigned. The class gives no meaning to any particular order number.
        ''' </summary>
        Private _OrderNumber As Integer = 0
#End Region

#Region " Constructors "
        Public Sub New()
            '--------------------------------------------------
            '   Nothing to do here
            '--------------------------------------------------
        End Sub
#End Region

#Region " Public Properties "
        Public Property CertificateID() As String
            Get
                Return Me._CertificateID
            End Get
            Set(ByVal Value As String)
                Me._CertificateID = Value
            End Set
        End Property

        Public Property Amount() As Decimal
            Get
                Return Me._Amount
            End Get
            Set(ByVal Value As Decimal)
                Me._Amount = Value
            End Set
        End Property

        Public Property AmountUsed() As Decimal
            Get
                Return Me._AmountUsed
            End Get
            Set(ByVal Value As Decimal)
                Me._AmountUsed = Value
            End Set
        End Property

        Public Property OrderNumber() As Integer
            Get
                Return Me._OrderNumber
            End Get
            Set(ByVal Value As Integer)
                Me._OrderNumber = Value
            End Set
        End Property

        ''' <summary>
        ''' Computed on each read and never stored, so changing Amount or AmountUsed changes it at
        ''' once. Example: Amount 50 and AmountUsed 20 give 30. The result is not clamped, so
        ''' AmountUsed 60 against Amount 50 gives -10.
        ''' </summary>
        Public ReadOnly Property AmountRemaining() As Decimal
            Get
                Return System.Decimal.Subtract(Me._Amount, Me._AmountUsed)
            End Get
        End Property
#End Region

    End Class
    '  class
End Namespace
'  Namespace
