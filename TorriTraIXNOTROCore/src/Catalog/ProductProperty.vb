' Describes one product property as a serializable data object: ID and names, whether it shows on
' the site and to drop shippers, a ProductPropertyType code, a default value and a culture code.
' The properties are pass-through accessors over private fields, so a new instance reports the
' field defaults until each is set.
Namespace Catalog
	''' <summary>
	''' Gives this type its own XML namespace when serialized, separate from ProductChoice's.
	''' </summary>
	<Serializable(), System.Xml.Serialization.XmlType(Namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Catalog/ProductProperty")> _
	Public Class ProductProperty

		Private _ID As Integer = -1
		Private _PropertyName As String = ""
		Private _DisplayName As String = ""
		''' <summary>
		''' A new property shows on the site but is hidden from drop shippers until these flags are
		''' changed.
		''' </summary>
		Private _DisplayOnSite As Boolean = True
		Private _DisplayToDropShipper As Boolean = False
		Private _TypeCode As ProductPropertyType = ProductPropertyType.TextField
		Private _DefaultValue As String = ""
		Private _CultureCode As String = "en-US"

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

		Property DisplayOnSite() As Boolean
			Get
				Return _DisplayOnSite
			End Get
			Set(ByVal Value As Boolean)
				_DisplayOnSite = Value
			End Set
		End Property

		Property DisplayToDropShipper() As Boolean
			Get
				Return _DisplayToDropShipper
			End Get
			Set(ByVal Value As Boolean)
				_DisplayToDropShipper = Value
			End Set
		End Property

		Property TypeCode() As ProductPropertyType
			Get
				Return _TypeCode
			End Get
			Set(ByVal Value As ProductPropertyType)
				_TypeCode = Value
			End Set
		End Property

		Property DefaultValue() As String
			Get
				Return _DefaultValue
			End Get
			Set(ByVal Value As String)
				_DefaultValue = Value
			End Set
		End Property

		Property CultureCode() As String
			Get
				Return _CultureCode
			End Get
			Set(ByVal Value As String)
				_CultureCode = Value
			End Set
		End Property

	End Class
End Namespace
