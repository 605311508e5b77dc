' Tax rule keyed by country, an optional region, an optional postal code and an optional tax
' class, with a percentage rate. Load reads one row through the data layer, and LoadWithData fills
' the fields from values already in hand. Save stores the rule and takes the ID it returns; Update
' writes back under the current ID. ApplyTax and TaxAmount test a delivery address against the
' rule. On a match they add rate percent of an order item's line total to the item, or return rate
' percent of a given amount.
Namespace Taxes
	<System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Taxes/Tax")> Public Class Tax

		#Region "Constructor"

		Public Sub New()

		End Sub

		#End Region

		#Region "Private Members"

		''' <summary>
		''' Each instance builds its own data-access helper from the configured connection string.
		''' </summary>
		Private _Data As TorriTra.IXNOTRO.DataLayer.DataFunctions = New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
		''' <summary>
		''' Stays -1 until Load, LoadWithData or a successful Save sets it.
		''' </summary>
		Private _ID As Integer = -1
		Private _CountryCode As String = ""

		''' <summary>
		''' A RegionID of 0 or less, or a blank PostalCode, makes the matching methods skip that
		''' test; a TaxClass of 0 or less does the same in ApplyTax.
		''' </summary>
		Private _RegionID As Integer = -1
		Private _PostalCode As String = ""
		Private _TaxClass As Integer = 0
		Private _Rate As Double = 0.0

		#End Region

		#Region "Public Properties"

		Public ReadOnly Property ID() As Integer
			Get

				Return _ID

			End Get
		End Property

		Public Property CountryCode() As String
			Get

				Return _CountryCode

			End Get
			Set(Value As String)

				_CountryCode = Value

			End Set
		End Property

		Public Property RegionID() As Integer
			Get

				Return _RegionID

			End Get
			Set(Value As Integer)

				_RegionID = Value

			End Set
		End Property

		Public Property PostalCode() As String
			Get

				Return _PostalCode

			End Get
			Set(Value As String)

				_PostalCode = Value

			End Set
		End Property

		Public Property TaxClass() As Integer
			Get

				Return _TaxClass

			End Get
			Set(Value As Integer)

				_TaxClass = Value

			End Set
		End Property


		Public Property Rate() As Double
			Get

				Return _Rate

			End Get
			Set(Value As Double)

				_Rate = Value

			End Set
		End Property

		#End Region

		#Region "Methods"

		''' <summary>
		''' Returns False and leaves the fields untouched when no table or no row comes back; only
		''' the first row is read, and a DBNull in any column makes its CType throw.
		''' </summary>
		Public Function Load(ByVal taxID As Integer) As Boolean

			Dim dt As DataTable
			dt = _Data.Tax_Load(taxID)
			If Not dt Is Nothing Then
				If dt.Rows.Count > 0 Then

					'load data row into object
					_ID = taxID

					_CountryCode = CType(dt.Rows(0).Item("CountryCode"), String)
					' The region comes from the RegionCode column.
					_RegionID = CType(dt.Rows(0).Item("RegionCode"), Integer)
					_PostalCode = CType(dt.Rows(0).Item("PostalCode"), String)
					_TaxClass = CType(dt.Rows(0).Item("TaxClass"), Integer)
					_Rate = CType(dt.Rows(0).Item("Rate"), Double)

					Return True
				Else
					Return False
				End If
			Else
				Return False
			End If

		End Function


		''' <summary>
		''' Always returns True; it does no checking and no data access.
		''' </summary>
		Public Function LoadWithData(ByVal taxID As Integer, ByVal dataCountryCode As String, ByVal dataRegionCode As Integer, ByVal dataPostalCode As String, ByVal dataTaxClass As Integer, ByVal dataRate As Double) As Boolean

			'load data row into object
			_ID = taxID

			_CountryCode = dataCountryCode
			_RegionID = dataRegionCode
			_PostalCode = dataPostalCode
			_TaxClass = dataTaxClass
			_Rate = dataRate

			Return True
		End Function

		Public Function Update() As Boolean

			If _Data.Tax_Update(_ID, _CountryCode, _RegionID, _PostalCode, _TaxClass, _Rate) Then
				Return True
			Else
				Return False
			End If

		End Function

		''' <summary>
		''' Any ID above 0 from Tax_Save counts as success and replaces _ID; 0 or less returns False
		''' and keeps the old ID.
		''' </summary>
		Public Function Save() As Boolean

			Dim newID As Integer = _Data.Tax_Save(_CountryCode, _RegionID, _PostalCode, _TaxClass, _Rate)
			If newID > 0 Then
				_ID = newID
				Return True
			Else
				Return False
			End If

		End Function

		''' <summary>
		''' Returns True whether or not tax was added, so the result does not say whether the rule
		''' matched.
		''' </summary>
		Public Function ApplyTax(ByVal item As TorriTra.IXNOTRO.Core.Orders.OrderItem, ByVal deliveryAddress As TorriTra.IXNOTRO.Core.Contacts.Address) As Boolean
			If Not item.TaxExempt Then
				Dim applicableTax As Boolean
				applicableTax = True
				' A blank delivery country never matches.
				If deliveryAddress.CountryCode.Trim.Length > 0 Then
					applicableTax = applicableTax And (deliveryAddress.CountryCode = _CountryCode)
				Else
					applicableTax = False
				End If

				If _RegionID > 0 Then
					If deliveryAddress.StateCode.Trim.Length > 0 Then
						' StateCode must convert to an integer here; a letter code throws.
						applicableTax = applicableTax And (CType(deliveryAddress.StateCode, Integer) = _RegionID)
					Else
						applicableTax = False
					End If
				End If

				If _PostalCode.Trim.Length > 0 Then
					' Postal codes are compared trimmed and lower-cased, so " AB1 " matches "ab1".
					applicableTax = applicableTax And (deliveryAddress.PostalCode.Trim.ToLower = _PostalCode.Trim.ToLower)
				End If

				If _TaxClass > 0 Then
					applicableTax = applicableTax And (item.TaxClass = _TaxClass)
				End If

				If applicableTax Then
					' Rate is a percentage added on top of tax already on the line, so matching
					' rules stack; e.g. LineTotal 50 at rate 8 adds 4.0 before the item goes to
					' OrderItems.Update.
					item.LineTaxTotal += CType(item.LineTotal, Double) * _Rate / 100.0
					TorriTra.IXNOTRO.Core.OrderServices.OrderItems.Update(item)
				End If
			End If
			Return True
		End Function

		''' <summary>
		''' Uses the same address matching as ApplyTax but without the tax-class test; returns 0
		''' when the rule does not apply.
		''' </summary>
		Public Function TaxAmount(ByVal taxableAmount As Decimal, ByVal deliveryAddress As TorriTra.IXNOTRO.Core.Contacts.Address) As Decimal
			Dim calculatedTax As Decimal = 0
			Dim applicableTax As Boolean

			applicableTax = True
			If deliveryAddress.CountryCode.Trim.Length > 0 Then
				applicableTax = applicableTax And (deliveryAddress.CountryCode = _CountryCode)
			Else
				applicableTax = False
			End If

			If _RegionID > 0 Then
				If deliveryAddress.StateCode.Trim.Length > 0 Then
					applicableTax = applicableTax And (CType(deliveryAddress.StateCode, Integer) = _RegionID)
				Else
					applicableTax = False
				End If
			End If

			If _PostalCode.Trim.Length > 0 Then
				applicableTax = applicableTax And (deliveryAddress.PostalCode.Trim.ToLower = _PostalCode.Trim.ToLower)
			End If

			If applicableTax Then
				' The Double product is turned into a string for Decimal.Parse and is not rounded;
				' e.g. 19.99 at rate 7.5 gives about 1.49925.
				calculatedTax = Decimal.Parse(CType(taxableAmount, Double) * _Rate / 100.0)
			End If

			Return calculatedTax
		End Function

		#End Region

	End Class
End Namespace
