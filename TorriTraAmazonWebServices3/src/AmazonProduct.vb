''' <summary>
''' One item from Amazon's product service: its ASIN, title, list price, the lowest new price
''' it is offered at (OurPrice), and the address of its small image. A price the reply did
''' not carry is 0.
''' </summary>
<Serializable()> _
Public Class AmazonProduct

    Private _asin As String = String.Empty
    Private _productName As String = String.Empty
    Private _listPrice As Decimal = 0D
    Private _ourPrice As Decimal = 0D
    Private _imageURLSmall As String = String.Empty

    Public Property Asin() As String
        Get
            Return _asin
        End Get
        Set(ByVal value As String)
            _asin = value
        End Set
    End Property

    Public Property ProductName() As String
        Get
            Return _productName
        End Get
        Set(ByVal value As String)
            _productName = value
        End Set
    End Property

    Public Property ListPrice() As Decimal
        Get
            Return _listPrice
        End Get
        Set(ByVal value As Decimal)
            _listPrice = value
        End Set
    End Property

    Public Property OurPrice() As Decimal
        Get
            Return _ourPrice
        End Get
        Set(ByVal value As Decimal)
            _ourPrice = value
        End Set
    End Property

    Public Property ImageURLSmall() As String
        Get
            Return _imageURLSmall
        End Get
        Set(ByVal value As String)
            _imageURLSmall = value
        End Set
    End Property

End Class
