Imports System

Namespace Catalog
''' <summary>
''' XmlSerializer writes and expects this namespace for the type, so any XML of a review must carry
''' the same namespace to read back.
''' </summary>
<Serializable(), System.Xml.Serialization.XmlType(Namespace:="http://schemas.storefront.example/2004/05/17/Catalog/ProductReview")> _
Public Class ProductReview

  ''' <summary>
  ''' Starts at -1 until assigned, unlike UserID, which starts at 0.
  ''' </summary>
  Private _ID As Integer = -1
  ''' <summary>
  ''' A string, so it can hold an ASIN, which is the ID of products of type AmazonWishList.
  ''' </summary>
  Private _ProductID As String = ""
  Private _UserID As Integer = 0
  ''' <summary>
  ''' Now is evaluated for each new instance, so the default is the local time the object was built.
  ''' </summary>
  Private _ReviewDate As Date = Now
  ''' <summary>
  ''' No range is checked on Rating or Karma; any Integer is kept as set.
  ''' </summary>
  Private _Rating As Integer = 0
  Private _Karma As Integer = 0
  Private _Description As String = ""
  ''' <summary>
  ''' A new review starts unapproved until Approved is set.
  ''' </summary>
  Private _Approved As Boolean = False


  Public Property ID() As Integer
    Get
      Return _ID
    End Get
    Set(ByVal Value As Integer)
      _ID = Value
    End Set
  End Property


  Public Property ProductID() As String
    Get
      Return _ProductID
    End Get
    Set(ByVal Value As String)
      _ProductID = Value
    End Set
  End Property


  Public Property UserID() As Integer
    Get
      Return _UserID
    End Get
    Set(ByVal Value As Integer)
      _UserID = Value
    End Set
  End Property


  Public Property ReviewDate() As Date
    Get
      Return _ReviewDate
    End Get
    Set(ByVal Value As Date)
      _ReviewDate = Value
    End Set
  End Property


  Public Property Rating() As Integer
    Get
      Return _Rating
    End Get
    Set(ByVal Value As Integer)
      _Rating = Value
    End Set
  End Property


  Public Property Karma() As Integer
    Get
      Return _Karma
    End Get
    Set(ByVal Value As Integer)
      _Karma = Value
    End Set
  End Property


  Public Property Description() As String
    Get
      Return _Description
    End Get
    Set(ByVal Value As String)
      _Description = Value
    End Set
  End Property


  Public Property Approved() As Boolean
    Get
      Return _Approved
    End Get
    Set(ByVal Value As Boolean)
      _Approved = Value
    End Set
  End Property


End Class
End Namespace
