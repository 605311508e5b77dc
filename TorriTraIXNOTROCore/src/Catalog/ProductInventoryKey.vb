Namespace Catalog
	''' <summary>
	''' Serializable object for XML / SOAP.
	''' </summary>
	<Serializable(), System.Xml.Serialization.XmlType(Namespace:="http://www.storefront.example/commerce2004/schemas/2004/05/17/Catalog/ProductInventoryKey")> _
	Public Class ProductInventoryKey


		''' <summary>
		''' All three string fields default to String.Empty, so their getters return empty text
		''' rather than Nothing on a new instance.
		''' </summary>
		Private _ProductID As String = String.Empty
		Private _InventoryKey As String = String.Empty
		''' <summary>
		''' Qty starts at zero, and its setter accepts any Integer, zero or negative included,
		''' without validation.
		''' </summary>
		Private _Qty As Integer = 0
		Private _SKU As String = String.Empty

		#Region " Properties "

		''' <summary>
		''' The properties pass values straight through to their fields, which lets XML
		''' serialization round-trip each one through its public accessor.
		''' </summary>
		Public Property ProductID() As String
			Get
				Return _ProductID
			End Get
			Set(ByVal Value As String)
				_ProductID = Value
			End Set
		End Property

		Public Property InventoryKey() As String
			Get
				Return _InventoryKey
			End Get
			Set(ByVal Value As String)
				_InventoryKey = Value
			End Set
		End Property

		Public Property Qty() As Integer
			Get
				Return _Qty
			End Get
			Set(ByVal Value As Integer)
				_Qty = Value
			End Set
		End Property

		Public Property SKU() As String
			Get
				Return _SKU
			End Get
			Set(ByVal Value As String)
				_SKU = Value
			End Set
		End Property

		#End Region


	End Class
End Namespace
