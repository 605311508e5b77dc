' Holds the settings of one configurable product choice as a plain serializable object: an ID, an
' internal and a display name, a ProductChoiceType code, a shared flag, text sizing and wrap
' settings, an HTML fragment and an array of ProductChoiceItem entries. Each property reads or
' writes its backing field with no checks, so any value, including Nothing, is stored as given.
Namespace Catalog
	''' <summary>
	''' The XmlType namespace sets the namespace this type takes when it goes through XML
	''' serialization.
	''' </summary>
	<Serializable(), System.Xml.Serialization.XmlType(Namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Catalog/ProductChoice")> _
	Public Class ProductChoice

		''' <summary>
		''' Starts at -1 and stays there until a caller assigns an ID.
		''' </summary>
		Private _ID As Integer = -1
		Private _PropertyName As String = ""
		Private _DisplayName As String = ""
		Private _TypeCode As ProductChoiceType = ProductChoiceType.TextField
		Private _Shared As Boolean = False
		Private _TextRows As Integer = 20
		Private _TextColumns As Integer = 1
		Private _TextWrap As Boolean = False
		Private _Html As String = ""

		Property ID() As Integer
			Get
				Return _ID
			End Get
			Set(ByVal Value As Integer)
				_ID = Value
			End Set
		End Property

		Property PropertyName() As String
			Get
				Return _PropertyName
			End Get
			Set(ByVal Value As String)
				_PropertyName = Value
			End Set
		End Property

		Property DisplayName() As String
			Get
				Return _DisplayName
			End Get
			Set(ByVal Value As String)
				_DisplayName = Value
			End Set
		End Property

		Property TypeCode() As ProductChoiceType
			Get
				Return _TypeCode
			End Get
			Set(ByVal value As ProductChoiceType)
				_TypeCode = value
			End Set
		End Property

		Property IsShared() As Boolean
			Get
				Return _Shared
			End Get
			Set(ByVal Value As Boolean)
				_Shared = Value
			End Set
		End Property

		Property TextRows() As Integer
			Get
				Return _TextRows
			End Get
			Set(ByVal Value As Integer)
				_TextRows = Value
			End Set
		End Property

		Property TextColumns() As Integer
			Get
				Return _TextColumns
			End Get
			Set(ByVal Value As Integer)
				_TextColumns = Value
			End Set
		End Property

		Property TextWrap() As Boolean
			Get
				Return _TextWrap
			End Get
			Set(ByVal Value As Boolean)
				_TextWrap = Value
			End Set
		End Property

		Property Html() As String
			Get
				Return _Html
			End Get
			Set(ByVal Value As String)
				_Html = Value
			End Set
		End Property

		''' <summary>
		''' Starts as Nothing, not an empty array; Items hands back this same array, so changing its
		''' elements changes the choice.
		''' </summary>
		Private _Items() As ProductChoiceItem
		Property Items() As ProductChoiceItem()
			Get
				Return _Items
			End Get
			Set(ByVal Value() As ProductChoiceItem)
				_Items = Value
			End Set
		End Property

	End Class
End Namespace
