' Holds one value assigned to one property of one product, as a product ID string, an integer
' property ID and the value text, exposed through plain read/write properties and serializable to
' XML under its own namespace.
Imports System
Imports System.Xml.Serialization

Namespace Catalog
<Serializable(), XmlType(Namespace:="http://schemas.example/2004/05/17/Catalog/ProductPropertyValue")> _
Public Class ProductPropertyValue
    Private _ProductID As String = ""
    ''' <summary>
    ''' -1 marks a property ID that has not been set, while the two string fields start as empty
    ''' strings rather than Nothing.
    ''' </summary>
    Private _PropertyID As Integer = -1
    Private _Value As String = ""
    Public Property ProductID() As String
        Get
            Return _ProductID
        End Get

        Set(ByVal Value As String)
            _ProductID = Value
        End Set
    End Property
 

    Public Property PropertyID() As Integer
        Get
            Return _PropertyID
        End Get

        Set(ByVal Value As Integer)
            _PropertyID = Value
        End Set

    End Property

    Public Property PropertyValue() As String
        Get
            Return _Value
        End Get

        Set(ByVal Value As String)
            _Value = Value
        End Set

    End Property

    Public Sub New()
        ' a place holder
    End Sub

End Class
End Namespace
