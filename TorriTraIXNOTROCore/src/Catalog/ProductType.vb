Namespace Catalog
	''' <summary>
	''' Serializable object for XML / SOAP.
	''' </summary>
	<Serializable(), System.Xml.Serialization.XmlType(Namespace:="http://www.storefront.example/commerce2004/schemas/2004/05/17/Catalog/ProductType")> _
	Public Class ProductType

		''' <summary>
		''' ID defaults to -1 rather than 0, so an instance whose ID was never assigned reads as -1.
		''' </summary>
		Private _ID As Integer = -1
		''' <summary>
		''' The name starts empty, not Nothing.
		''' </summary>
		Private _ProductTypeName As String = ""

		Public Property ID() As Integer
			Get
				Return _ID
			End Get
			Set(ByVal Value As Integer)
				_ID = Value
			End Set
		End Property

		Public Property ProductTypeName() As String
			Get
				Return _ProductTypeName
			End Get
			Set(ByVal Value As String)
				_ProductTypeName = Value
			End Set
		End Property

	End Class
End Namespace
