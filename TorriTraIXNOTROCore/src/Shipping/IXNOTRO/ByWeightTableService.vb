' Prices a weight-table shipping method for an order. Each package's weight is summed, the
' database returns a charge for that total and method, the method's adjustment is applied, and the
' priced option is appended to the caller's list. A negative charge or any exception adds nothing.
Imports TorriTra.IXNOTRO.Core.Shipping.FedEx
Imports Microsoft.ApplicationBlocks.ExceptionManagement

Namespace Shipping.IXNOTRO

    Public NotInheritable Class ByWeightTableService
        Private Sub New()
            ' no wanted constructor
        End Sub
        ''' <summary>
        ''' methods must be non-null; a null list throws inside the Try, and the exception is
        ''' logged.
        ''' </summary>
        Public Shared Function Calculate(ByVal currentOrder As Orders.Order, ByVal currentMethod As ShipMethod, ByRef methods As ArrayList) As Boolean
            Dim Success As Boolean = False

            Try
                Dim db As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
                Dim totalWeight As Double = 0
                Dim percentAdjustment As Decimal
                Dim p2 As Package

                ' Each weight is read only after TotalPackageDimensions and Update have run on
                ' that package.
                For Each p2 In currentOrder.Packages
                    ShippingServices.Packages.TotalPackageDimensions(p2)
                    ShippingServices.Packages.Update(p2)
                    totalWeight += p2.Weight
                Next
                percentAdjustment = -1
                percentAdjustment = db.ShipTable_GetChargeLevel(currentMethod.ID, totalWeight)
                db = Nothing
                ' Only a charge of 0 or more produces an option.
                If percentAdjustment >= 0 Then
                    Dim aValue As New AvailableShippingMethod
                    aValue.Cost = percentAdjustment
                    If currentMethod.Adjustment <> 0 Then
                        If currentMethod.AdjustmentType = ShippingMethodAdjustmentType.DollarAmount Then
                            aValue.Cost += currentMethod.Adjustment
                        Else
                            ' Any type other than DollarAmount is treated as a percent of the
                            ' table charge: 10.00 with an Adjustment of 15 gives 11.50, while a
                            ' dollar Adjustment of 2 would give 12.00.
                            aValue.Cost += aValue.Cost * (currentMethod.Adjustment / 100)
                        End If
                    End If
                    aValue.DisplayName = currentMethod.Name
                    aValue.ServiceCode = currentMethod.ID
                    aValue.ShippingType = ShippingMethodType2.ByWeight
                    methods.Add(aValue)
                    aValue = Nothing
                End If
            Catch ex As Exception
                EventLog.LogEvent(ex)
            End Try

            'Return the answer
            Return Success
        End Function
    End Class

End Namespace
