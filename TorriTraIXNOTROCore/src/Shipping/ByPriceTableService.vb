' Prices a table-based shipping method for an order: the data layer looks up a charge for the
' method's ID and the order's subtotal, the method's adjustment is applied, and the priced option
' is appended to the caller's list. A negative charge means no option is added, and any exception
' is logged to EventLog and swallowed.
Imports TorriTra.IXNOTRO.DataLayer

Namespace Shipping

    Namespace IXNOTRO
        ''' <summary>
        ''' Static utility methods for computing ByPriceTable shipping data
        ''' </summary>
        ''' <remarks></remarks>
        Public NotInheritable Class ByPriceTableService

            Private Sub New()
            End Sub

            Shared Function Calculate(ByVal currentOrder As Orders.Order, ByVal currentMethod As ShipMethod, ByRef methods As ArrayList) As Boolean
                Dim result As Boolean = False
                Try
                    Dim dataObject As New DataFunctions(WebAppSettings.ConnectionString)
                    ' -1 marks that no charge was found; only a charge of zero or more yields a
                    ' shipping option.
                    Dim dblCost As Decimal = -1
                    dblCost = dataObject.ShipTable_GetChargeLevel(currentMethod.ID, currentOrder.SubTotal)
                    dataObject = Nothing

                    If dblCost >= 0 Then
                        Dim sm As New AvailableShippingMethod
                        sm.Cost = dblCost
                        ' For a charge of 10.00, a dollar adjustment of 5 gives 15.00, while a
                        ' percentage adjustment of 20 gives 10.00 + 10.00 × 0.20 = 12.00; a
                        ' negative adjustment lowers the cost the same way.
                        If currentMethod.Adjustment <> 0 Then
                            If currentMethod.AdjustmentType = ShippingMethodAdjustmentType.DollarAmount Then
                                sm.Cost += currentMethod.Adjustment
                            Else
                                sm.Cost += (sm.Cost * (currentMethod.Adjustment / 100))
                            End If
                        End If
                        sm.DisplayName = currentMethod.Name
                        ' ServiceCode is set to the method's own ID rather than a carrier code.
                        sm.ServiceCode = currentMethod.ID
                        sm.ShippingType = ShippingMethodType2.ByPrice
                        methods.Add(sm)
                        sm = Nothing
                    End If
                Catch ex As Exception
                    EventLog.LogEvent(ex)
                End Try
                Return result
            End Function

        End Class
    End Namespace

End Namespace
