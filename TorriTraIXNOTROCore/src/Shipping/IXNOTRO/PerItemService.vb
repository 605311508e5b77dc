' Prices one per-item shipping method for an order and, when a cost results, appends it to the
' caller's list of available methods.
Imports TorriTra.IXNOTRO.Core.Catalog

Namespace Shipping.IXNOTRO

	Public NotInheritable Class PerItemService

		#Region " Shipping Services Fascade "

		Private Sub New()
		End Sub

		#End Region

		Public Shared Function Calculate(ByVal currentOrder As Orders.Order, ByVal currentMethod As ShipMethod, ByRef methods As ArrayList) As Boolean
			Dim result As Boolean = False
			Try
				Dim data As New DataLayer.DataFunctions(WebAppSettings.ConnectionString)
				Dim newCost As New Decimal(-1)
				Dim chargePerItem As New Decimal(0)

				'bring in a table and if int price <= number of items in cart then use that charge
				chargePerItem = data.ShipTable_GetChargeLevel(currentMethod.ID, currentOrder.ShippingItemsCount)
				' The charge level looked up for the order's shipping item count is multiplied by
				' that count; e.g. 2.50 per item for 4 items gives 10.00.
				newCost = chargePerItem * CDec(currentOrder.ShippingItemsCount)

				data = Nothing

				' A negative total adds nothing to methods, yet the function still returns True;
				' only an exception, which is logged, gives False.
				If newCost >= 0 Then
					Dim avm As New AvailableShippingMethod
					avm.Cost = newCost
					If currentMethod.Adjustment <> 0 Then
						If currentMethod.AdjustmentType = ShippingMethodAdjustmentType.DollarAmount Then
							avm.Cost += currentMethod.Adjustment
						Else
							' A percentage adjustment scales the cost: 10 turns 10.00 into 11.00,
							' while a dollar amount of 1.50 would give 11.50.
							avm.Cost += (avm.Cost * (currentMethod.Adjustment / 100))
						End If
					End If
					avm.DisplayName = currentMethod.Name
					avm.ServiceCode = currentMethod.ID
					avm.ShippingType = ShippingMethodType2.PerItem
					methods.Add(avm)
					avm = Nothing
				End If
				result = True
			Catch ex As Exception
				EventLog.LogEvent(ex)
				result = False
			End Try
			Return result
		End Function

	End Class

End Namespace
