' Builds the list of shipping options offered for an order. GetValidShippingMethods looks up the
' first package's destination country, and its state when the state code reads as a positive
' number. It loads the configured shipping methods for that place and has CalculateMethodPrice
' price each one. The matching rate service appends priced AvailableShippingMethod entries to one
' shared ArrayList. The order lines' shipping charges are then added to every entry. The list is
' drained cheapest first, so the result is in ascending cost order, minus methods whose IDs fall
' in the restricted ranges.
Imports TorriTra.IXNOTRO.Core.Orders

Namespace Shipping
	'Class for calculating shipping costs within an order based on the current shop actions.
	Friend NotInheritable Class ShippingTerminal
		Private Sub New()

			'private constructor to prevent any instance creation

		End Sub
		Public Shared Function GetValidShippingMethods(ByVal currentOrder As Order) As AvailableShippingMethod()
			''' We are in multiship route, get a list of items and shipping methods, take lowest cost
			''' per item

			Dim currentMethodLine, maxCost As Decimal
			' Shared accumulator; CalculateMethodPrice passes it to the rate services, which
			' append priced entries to it.
			Dim methods As New System.Collections.ArrayList
			Dim finalMethods As System.Collections.ArrayList
			Dim availableMethods As AvailableShippingMethod()
			Dim currentCountry As TorriTra.IXNOTRO.Core.Content.Country
			' With no packages nothing is priced, so an empty array comes back.
			If currentOrder.Packages.Length > 0 Then
				' If the country code is unknown, this empty table stays in place, the loop below
				' runs zero times and no methods are priced.
				Dim allShipMethods As DataTable = New DataTable
				currentCountry = ContentServices.Countries.GetByCode(currentOrder.Packages(0).DestinationAddress.CountryCode)
				If Not currentCountry Is Nothing Then
					' Val reads the leading numeric part of the state code, so "12" takes the
					' state overload, while an empty or alphabetic code gives 0 and only the
					' country is used.
					If 0 < Val(currentOrder.Packages(0).DestinationAddress.StateCode) Then
						''' We have country and state info.
						allShipMethods = TorriTra.IXNOTRO.Core.ShippingServices.GetAllShippingMethods(currentCountry.Code, CInt(currentOrder.Packages(0).DestinationAddress.StateCode))
					Else
						''' We only have country info.
						allShipMethods = TorriTra.IXNOTRO.Core.ShippingServices.GetAllShippingMethods(currentCountry.Code)
					End If
				End If
				For RowCount As Integer = 0 To allShipMethods.Rows.Count - 1
					' Each row must have an "id" column; a call may append entries, or none when
					' the method fails to load or its type has no case.
					TorriTra.IXNOTRO.Core.Shipping.ShippingTerminal.CalculateMethodPrice(currentOrder, CInt(allShipMethods.Rows(RowCount).Item("id")), methods)
				Next
			End If
			' Sum of ShippingCost times Qty over all line items; e.g. lines of 3.00 x 2 and 1.50 x
			' 4 give 12.00.
			maxCost = 0
			For LineCount As Integer = 0 To currentOrder.Items.Length - 1
				maxCost += currentOrder.Items(LineCount).ShippingCost * currentOrder.Items(LineCount).Qty
			Next
			' The same line-item total is added to every method, so all costs shift equally and
			' their order is unchanged.
			For count As Integer = 0 To methods.Count - 1
				''' Add lineitem quantity
				CType(methods(count), AvailableShippingMethod).Cost += maxCost
			Next
			finalMethods = New System.Collections.ArrayList
			' Selection sort. Each pass finds the cheapest remaining entry, keeps the earliest one
			' on ties because the comparison is strict, then removes it. E.g. costs 9, 5, 5 are
			' taken as 5 (index 1), 5, 9.
			While methods.Count > 0
				Dim lowestMethod As Integer = 0
				currentMethodLine = CType(methods(0), AvailableShippingMethod).Cost
				For count As Integer = 0 To methods.Count - 1
					If CType(methods(count), AvailableShippingMethod).Cost < currentMethodLine Then
						lowestMethod = count
						currentMethodLine = CType(methods(count), AvailableShippingMethod).Cost
					End If
				Next

				Dim methodID As Integer = 0
				' ShippingType is turned into a number so it can be checked against the ID ranges
				' below.
				methodID = System.Convert.ToInt32(CType(methods(lowestMethod), AvailableShippingMethod).ShippingType)

				Dim restricted As Boolean = False
				' With restrictions on and UPS as the real-time provider, IDs 2100-2199 and
				' 2300-2399 are dropped; with any other provider only 2200-2299 is dropped. E.g.
				' ID 2250 is kept under UPS but dropped otherwise.
				If WebAppSettings.UpsRestrictions Then
					If WebAppSettings.ShippingRealTimeProvider = RealTimeProvider.UPS Then
						If (methodID >= 2300 And methodID <= 2399) Then
							restricted = True
						End If
						If (methodID >= 2100 And methodID <= 2199) Then
							restricted = True
						End If
					Else
						If (methodID >= 2200 And methodID <= 2299) Then
							restricted = True
						End If
					End If
				End If
				If Not restricted Then
					finalMethods.Add(methods(lowestMethod))
				End If
				' The entry is removed whether or not it was kept, so the loop ends after exactly
				' the starting number of passes.
				methods.RemoveAt(lowestMethod)
				lowestMethod = 0
				currentMethodLine = 0
			End While

			' With no kept methods the upper bound is -1, which gives a zero-length array rather
			' than Nothing.
			ReDim availableMethods(finalMethods.Count - 1)
			For count As Integer = 0 To finalMethods.Count - 1
				availableMethods(count) = CType(finalMethods(count), AvailableShippingMethod)
			Next

			Return availableMethods
		End Function
		'Calculates a shipping method and adds it to the method list passed in.
		Public Overloads Shared Sub CalculateMethodPrice(ByVal currentOrder As Order, ByVal shippingMethodID As Integer, ByRef methodList As System.Collections.ArrayList)

			' Loads the ship method by ID and hands the order, the method and the list to a
			' service chosen by its type. Weight, price, item-count and per-item types go to the
			' table services, and carrier types go to the FedEx, UPS or US Postal service. Nothing
			' is added when the order has no packages or the method does not load.
			Try
				If 0 < currentOrder.Packages.Length Then
					Dim shipMethod As ShipMethod
					shipMethod = New ShipMethod
					If shipMethod.Load(shippingMethodID) Then

						' Every case in a carrier family makes the same call; a new type needs its
						' own Case line, or it falls to Case Else and adds nothing.
						Select Case shipMethod.Type

							Case ShippingMethodType2.ByWeight
                                Core.Shipping.IXNOTRO.ByWeightTableService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.ByPrice
                                Core.Shipping.IXNOTRO.ByPriceTableService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.ByItemCount
                                Core.Shipping.IXNOTRO.ByItemCountService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.PerItem

                                Core.Shipping.IXNOTRO.PerItemService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.FedEx1DayFreight

								TorriTra.IXNOTRO.Core.Shipping.FedEx.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.FedEx2Day

								TorriTra.IXNOTRO.Core.Shipping.FedEx.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.FedEx2DayFreight

								TorriTra.IXNOTRO.Core.Shipping.FedEx.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.FedEx3DayFrieght

								TorriTra.IXNOTRO.Core.Shipping.FedEx.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.FedExExpressSaver

								TorriTra.IXNOTRO.Core.Shipping.FedEx.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.FedExFirstOvernight

								TorriTra.IXNOTRO.Core.Shipping.FedEx.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.FedExGround

								TorriTra.IXNOTRO.Core.Shipping.FedEx.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.FedExGroundHomeDelivery

								TorriTra.IXNOTRO.Core.Shipping.FedEx.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.FedExInternationalEconomy

								TorriTra.IXNOTRO.Core.Shipping.FedEx.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.FedExInternationalEconomyFreight

								TorriTra.IXNOTRO.Core.Shipping.FedEx.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.FedExInternationalFirst

								TorriTra.IXNOTRO.Core.Shipping.FedEx.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.FedExInternationalPriority

								TorriTra.IXNOTRO.Core.Shipping.FedEx.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.FedExInternationalPriorityFreight

								TorriTra.IXNOTRO.Core.Shipping.FedEx.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.FedExPriorityOvernight

								TorriTra.IXNOTRO.Core.Shipping.FedEx.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.FedExStandardOvernight

								TorriTra.IXNOTRO.Core.Shipping.FedEx.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.UPS3DaySelect

                                Core.Shipping.UPS.OnlineTools.GetUPSRatesForOrder(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.UPSExpeditedCanada

                                Core.Shipping.UPS.OnlineTools.GetUPSRatesForOrder(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.UPSExpressCanada

                                Core.Shipping.UPS.OnlineTools.GetUPSRatesForOrder(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.UPSExpressEurope

                                Core.Shipping.UPS.OnlineTools.GetUPSRatesForOrder(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.UPSExpressMexico

                                Core.Shipping.UPS.OnlineTools.GetUPSRatesForOrder(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.UPSExpressPlus

                                Core.Shipping.UPS.OnlineTools.GetUPSRatesForOrder(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.UPSExpressSaverCanada

                                Core.Shipping.UPS.OnlineTools.GetUPSRatesForOrder(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.UPSExpressSaverEurope

                                Core.Shipping.UPS.OnlineTools.GetUPSRatesForOrder(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.UPSExpressSaverUS

                                Core.Shipping.UPS.OnlineTools.GetUPSRatesForOrder(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.UPSGround

                                Core.Shipping.UPS.OnlineTools.GetUPSRatesForOrder(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.UPSNextDayAir

                                Core.Shipping.UPS.OnlineTools.GetUPSRatesForOrder(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.UPSNextDayAirEarlyAM

                                Core.Shipping.UPS.OnlineTools.GetUPSRatesForOrder(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.UPSNextDayAirSaver

                                Core.Shipping.UPS.OnlineTools.GetUPSRatesForOrder(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.UPSSecondDayAir

                                Core.Shipping.UPS.OnlineTools.GetUPSRatesForOrder(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.UPSSecondDayAirAM

                                Core.Shipping.UPS.OnlineTools.GetUPSRatesForOrder(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.UPSStandard

                                Core.Shipping.UPS.OnlineTools.GetUPSRatesForOrder(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.UPSWorldwideExpedited

                                Core.Shipping.UPS.OnlineTools.GetUPSRatesForOrder(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.UPSWorldwideExpress

                                Core.Shipping.UPS.OnlineTools.GetUPSRatesForOrder(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.UPSWorldwideExpressPlus

                                Core.Shipping.UPS.OnlineTools.GetUPSRatesForOrder(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.USPostalServiceFirstClass

								TorriTra.IXNOTRO.Core.Shipping.USPostal.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.USPostalServiceBoundPrintedMaterial

								TorriTra.IXNOTRO.Core.Shipping.USPostal.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.USPostalServiceExpress

								TorriTra.IXNOTRO.Core.Shipping.USPostal.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.USPostalServiceInternational

								TorriTra.IXNOTRO.Core.Shipping.USPostal.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.USPostalServiceLibrary

								TorriTra.IXNOTRO.Core.Shipping.USPostal.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.USPostalServiceMedia

								TorriTra.IXNOTRO.Core.Shipping.USPostal.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.USPostalServiceParcel

								TorriTra.IXNOTRO.Core.Shipping.USPostal.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.USPostalServicePriority

								TorriTra.IXNOTRO.Core.Shipping.USPostal.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.USPostalServiceGlobalExpress

								TorriTra.IXNOTRO.Core.Shipping.USPostal.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.USPostalServiceGlobalExpressGuaranteed

								TorriTra.IXNOTRO.Core.Shipping.USPostal.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case ShippingMethodType2.USPostalServiceGlobalPriorityMail

								TorriTra.IXNOTRO.Core.Shipping.USPostal.RateService.Calculate(currentOrder, shipMethod, methodList)
							Case Else
						End Select

					End If
				End If
			Catch ex As System.Exception
				' Logs, then rethrows with Throw, keeping the original stack trace;
				' GetValidShippingMethods has no handler, so one failing method ends the whole
				' lookup.
				EventLog.LogEvent(ex)
				Throw
			End Try
		End Sub

	End Class
End Namespace
