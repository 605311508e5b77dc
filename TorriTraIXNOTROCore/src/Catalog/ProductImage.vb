Imports System

Namespace Catalog
''' <summary>
''' Serializable data holder for one product image; the XmlType namespace is applied when
''' XmlSerializer writes this type.
''' </summary>
<Serializable(), System.Xml.Serialization.XmlType(Namespace:="http://schemas.storefront.example/2004/05/17/Catalog/ProductImage")> _
Public Class ProductImage

  ''' <summary>
  ''' ID starts at -1 rather than 0, while the string fields start empty, so a new instance never
  ''' reads back Nothing unless a caller assigns Nothing.
  ''' </summary>
  Private _ID As System.Int32 = -1
  Private _ProductID As System.String = ""
  Private _FileName As System.String = ""
  Private _Caption As System.String = ""


  Public Property ID() As System.Int32
    Get
      Return _ID
    End Get
    Set(ByVal Value As System.Int32)
      _ID = Value
    End Set
  End Property


  Public Property ProductID() As System.String
    Get
      Return _ProductID
    End Get
    Set(ByVal Value As System.String)
      _ProductID = Value
    End Set
  End Property


  Public Property FileName() As System.String
    Get
      Return _FileName
    End Get
    Set(ByVal Value As System.String)
      _FileName = Value
    End Set
  End Property


  Public Property Caption() As System.String
    Get
      Return _Caption
    End Get
    Set(ByVal Value As System.String)
      _Caption = Value
    End Set
  End Property


End Class
End Namespace
