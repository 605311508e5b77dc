' Turns a ship method's item-count rate table into a priced shipping option: it looks up the
' charge for the order's shipping item count, applies the method's adjustment, and appends the
' result to the caller's list.
Imports System
Imports TorriTra.IXNOTRO.DataLayer

Namespace Shipping.IXNOTRO

	Public NotInheritable Class ByItemCountService
		
		Private Sub New()
		End Sub		

		Public Shared Function Calculate(ByVal currentOrder As Orders.Order, ByVal currentMethod As ShipMethod, ByRef methods As ArrayList) As Boolean
			Dim result As Boolean = False
			Try
				Dim data As New DataFunctions(WebAppSettings.ConnectionString)
				Dim charge As Decimal = Decimal.MinusOne
				charge = data.ShipTable_GetChargeLevel(currentMethod.ID, currentOrder.ShippingItemsCount)
				data = Nothing
				' Only a charge of zero or more produces an option.
				If charge >= 0D Then
					'get this method
					Dim method As New AvailableShippingMethod
					method.Cost = charge
					If (currentMethod.Adjustment <> 0) Then
						If (currentMethod.AdjustmentType = ShippingMethodAdjustmentType.DollarAmount) Then
							method.Cost += currentMethod.Adjustment
						Else
							' Percentage adjustment: a 10.00 charge with Adjustment 15 becomes
							' 10.00 + 1.50 = 11.50.
							method.Cost += (method.Cost * (currentMethod.Adjustment / 100))
						End If
					End If
					method.DisplayName = currentMethod.Name
					method.ServiceCode = CStr(currentMethod.ID)
					method.ShippingType = ShippingMethodType2.ByItemCount
					methods.Add(method)
					method = Nothing
				End If
			Catch ex As Exception
				' Errors are logged here, not rethrown.
				EventLog.LogEvent(ex)
			End Try
			Return result
		End Function
	End Class
	
End Namespace
