' Holds one volume-discount row for a product: which product it belongs to, the quantity it
' applies at and the price at that quantity. It is a serializable type with a fixed XML namespace
' so its XML form stays stable, and each property simply reads or writes its backing field.
Namespace Catalog

	<Serializable(), Xml.Serialization.XmlType(Namespace:="http://www.torritra.example/ixnotro2004/schemas/2004/05/17/Catalog/ProductVolumeDiscount")> Public Class ProductVolumeDiscount

		Private _ID As Integer = -1
		Private _ProductID As String = ""
        Private _Qty As Integer = -1
        Private _Price As Decimal = 0D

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

		Public Property Qty() As Integer
			Get
				Return _Qty
			End Get
			Set(ByVal Value As Integer)
				_Qty = Value
			End Set
		End Property
		Public Property Price() As Decimal
			Get
				Return _Price
			End Get
			Set(ByVal Value As Decimal)
				_Price = Value
			End Set
		End Property

	End Class

End Namespace
