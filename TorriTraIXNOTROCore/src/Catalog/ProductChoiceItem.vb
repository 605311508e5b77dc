' Serializable data holder for one option of a product choice: its IDs, display text and value,
' sort position, selection flag, image URL, and price, cost, shipping cost and weight adjustment
' amounts. Every property has a default, so a new item is usable before anything is assigned.
Imports System
Imports System.Xml.Serialization

Namespace Catalog
	<Serializable(), XmlType(Namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Catalog/ProductChoiceItem")> Public Class ProductChoiceItem
		#Region "Constructors"

		Public Sub New()
		End Sub

		#End Region

		#Region "Public Properties"

        ''' <summary>
        ''' Both IDs start at -1, so a new item can be told apart from one whose IDs were set to a
        ''' real value.
        ''' </summary>
        Public Property [ID]() As Integer = -1
		Public Property ChoiceID() As Integer = -1
		Public Property DisplayText() As String = ""
		Public Property DisplayValue() As String = ""
		Public Property SortOrder() As Integer = 1
        Public Property Selected() As Boolean = False
		Public Property ImageURL() As String = ""
		Public Property PriceAdjustment() As Decimal = 0.0D
		Public Property CostAdjustment() As Decimal = 0.0D
		Public Property ShippingCostAdjustment() As Decimal = 0.0D
		Public Property WeightAdjustment() As Decimal = 0.0D

		Public Property NullItem() As Boolean = False

		#End Region

		#Region "Private Properties"

		#End Region

		#Region "Methods"

		#End Region

	End Class
End Namespace
