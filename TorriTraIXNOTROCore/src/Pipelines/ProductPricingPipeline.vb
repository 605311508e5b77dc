Imports TorriTra.IXNOTRO.Core.Catalog

Namespace Pipelines
	Public NotInheritable Class ProductPricingPipeline

		Private Sub New()
			'Private constructor to prevent any instance creation
		End Sub

		''' <summary>
		''' Changes the product in place. Pricing level runs first, then the sale price is applied
		''' to the result. The response is always successful.
		''' </summary>
		Public Shared Function Run(ByRef p As TorriTra.IXNOTRO.Core.Catalog.Product) As PipelineResponse

			Dim response As New PipelineResponse

			response.Result = True

			'here is where we apply the pricing level discount
			If IXNOTRO2004Store.IsUserAuthenticated Then
				Dim plevel As Integer = 0
				plevel = IXNOTRO2004Store.GetCurrentUser.PricingLevel
				' Level 1 maps to the first rule returned by GetAll. The list must be ordered by
				' level and hold at least plevel entries.
				If plevel > 0 Then
					Dim rules As TorriTra.IXNOTRO.Core.Discounting.PricingLevel() = TorriTra.IXNOTRO.Core.DiscountingServices.PricingLevels.GetAll
					If Not rules Is Nothing Then
						TorriTra.IXNOTRO.Core.DiscountingServices.PricingLevels.ApplyPricingLevelToProduct(rules(plevel - 1), p)
					End If
					rules = Nothing
				End If
			End If

			' step 2: is there a sale for this?
			TorriTra.IXNOTRO.Core.DiscountingServices.Sales.ApplySalesPrice(p)

			Return response

		End Function

	End Class
End Namespace
