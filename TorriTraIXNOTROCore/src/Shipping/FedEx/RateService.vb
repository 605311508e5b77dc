' Gets FedEx rates for every package of an order and combines them into one priced shipping
' option. Calculate walks the order's packages by index and asks CalculateForSinglePackage for
' each one. That function builds a ShipRequest from web app settings, the package's addresses and
' its dimensions, splits heavy packages into pieces of at most 70 lb, sends the request and
' appends at most one rate to a per-package list. Calculate then sums the first rate of each
' package, applies the method's dollar or percent adjustment and adds the result to the caller's
' list. A failure on any package ends the whole call with False, and exceptions are written to the
' current HTTP request trace instead of propagating.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.ArrayList
Imports System.Web
Imports TorriTra.IXNOTRO.Core.Orders
Imports TorriTra.IXNOTRO.Core.Contacts
Imports TorriTra.IXNOTRO.Core.Utilities
Imports TorriTra.IXNOTRO.Core.Shipping

Namespace Shipping.FedEx

    Public NotInheritable Class RateService
        ''' <summary>
        ''' The private constructor keeps the class from being instantiated, so its shared functions
        ''' are called directly on the type.
        ''' </summary>
        Private Sub New()
        End Sub

#Region "Single Package Rating"
        ''' <summary>
        ''' Calculates the Single Package Shipping Method Rate for the requested Shipping Methods 
        ''' </summary>
        ''' <param name="currentOrder">IXNOTRO Order for which rates are being requested</param>
        ''' <param name="currentMethod">Shipping Method to be calculated</param>
        ''' <returns>True or False depending on Success of the operation</returns>
        ''' <remarks>Must be called once for each Unique Shipper</remarks>
        Public Shared Function Calculate(ByVal currentOrder As Order, _
                                            ByVal currentMethod As ShipMethod, _
                                             ByRef methods As System.Collections.ArrayList) As Boolean
            ' Stays False unless the summed cost is above zero, so an order whose packages all
            ' return no rate reports failure.
            Dim bReturn As Boolean = False
            Try

                ' One slot per package, indexed like currentOrder.Packages: three packages give
                ' slots 0 to 2. With no packages the array is empty, both loops are skipped, the
                ' total stays 0 and False is returned.
                Dim reply() As System.Collections.ArrayList = New System.Collections.ArrayList(currentOrder.Packages.Length - 1) {}
                Dim x As Integer
                For x = 0 To currentOrder.Packages.Length - 1
                    Dim singlepackagemethod As New System.Collections.ArrayList
                    ' The loop index is passed as the package position, and each call fills its
                    ' own fresh list, so rates from different packages never mix.
                    Dim ret As Boolean = CalculateForSinglePackage(currentOrder, currentMethod, singlepackagemethod, x)
                    ' One failed package abandons the remaining packages and adds nothing to the
                    ' caller's list.
                    If (ret) Then
                        ' OK
                        reply(x) = singlepackagemethod

                    Else
                        ' Something went wrong
                        Return False
                    End If
                Next

                'Totalling Shipping Costs of each package Rates Together .. and adding a custom adjusted rate
                Dim method As New AvailableShippingMethod()
                ' The combined option starts at zero cost and takes its name, ID and type from the
                ' requested method, matching what each per-package rate carries.
                method.Cost = 0
                method.DisplayName = currentMethod.Name
                method.ServiceCode = currentMethod.ID
                method.ShippingType = currentMethod.Type
                Dim i As Integer
                For i = 0 To currentOrder.Packages.Length - 1
                    If Not reply(i) Is Nothing Then
                        If reply(i).Count > 0 Then
                            ' Only the first entry of each package's list is counted;
                            ' CalculateForSinglePackage adds at most one. A package that returned
                            ' True without a rate leaves an empty list and adds nothing.
                            Dim rate As AvailableShippingMethod = reply(i)(0)
                            method.Cost += rate.Cost
                            rate = Nothing
                        End If
                    End If
                Next

                ' A zero total means no package produced a rate, so the method is left out and the
                ' call reports False.
                If (method.Cost > 0) Then
                    If currentMethod.Adjustment <> 0 Then
                        ' Dollar adjustments add a fixed amount: 20.00 with an adjustment of 5
                        ' gives 25.00.
                        If currentMethod.AdjustmentType = ShippingMethodAdjustmentType.DollarAmount Then
                            method.Cost += currentMethod.Adjustment
                        Else
                            ' Percent adjustments scale the total: 20.00 with an adjustment of 10
                            ' gives 20.00 + 2.00 = 22.00, and a negative adjustment lowers the
                            ' cost.
                            method.Cost += method.Cost * (currentMethod.Adjustment / 100)
                        End If
                    End If

                    ' Appends one combined entry for this method to the caller's list.
                    methods.Add(method)
                    bReturn = True
                End If

            Catch ex As Exception
                ' Exceptions from either loop are logged to the request trace and reported as
                ' False.
                System.Web.HttpContext.Current.Trace.Write(ex.Message)
                bReturn = False
            End Try

            Return bReturn
        End Function

        ''' <summary>
        ''' Calculates the Single Package Shipping Method Rate for the requested Package
        ''' </summary>
        ''' <param name="currentOrder">IXNOTRO Order for which rates are being requested</param>
        ''' <param name="currentMethod">Shipping Method to be calculated</param>
        ''' <param name="methods">Return parameter – Shipping rates are populated on this parameter</param>
        ''' <param name="packageID">The Package ID to analyze</param>
        ''' <returns>True or False depending on Success of the operation</returns>
        ''' <remarks>Must be called once for each Shipping Package Unique Shipper</remarks>
        Private Shared Function CalculateForSinglePackage(ByVal currentOrder As Order, _
                                            ByVal currentMethod As ShipMethod, _
                                             ByRef methods As System.Collections.ArrayList, _
                                             ByVal packageID As Integer) As Boolean
            ' False is returned on any exception. True is returned once a reply without errors
            ' comes back, even if no rate was added.
            Dim bReturn As Boolean = False
            Dim reply As ShipResponse
            ' CInt on the account and meter number settings throws for non-numeric text, and the
            ' Catch below turns that into a False result.
            Try
                ' Create New Ship Request
                Dim request As New ShipRequest()

                'FedEx Customer Number associated with your FedEx Account Number
                request.CustomerID = WebAppSettings.FedExCustomerNumber

                'Your FedEx Account Number
                request.FDXAccount = CInt(WebAppSettings.FedExAccountNumber)

                'URL to the FedEx Web Service, supply URL of choice (Testing, Production)
                request.FDXURL = WebAppSettings.FedExServiceURL

                'FexEx Meter Number associated with your FedEx Account Number
                request.MeterNumber = CInt(WebAppSettings.FedExMeterNumber)


                ' An unrecognized or empty drop-off setting falls back to STATION, the same as an
                ' explicit "STATION".
                Select Case WebAppSettings.FedExDropOffType
                    Case "BUSINESSSERVICECENTER"
                        request.DropOffType = ShipRequest.DropOffTypes.BUSINESSSERVICECENTER
                    Case "DROPBOX"
                        request.DropOffType = ShipRequest.DropOffTypes.DROPBOX
                    Case "REGULARPICKUP"
                        request.DropOffType = ShipRequest.DropOffTypes.REGULARPICKUP
                    Case "REQUESTCOURIER"
                        request.DropOffType = ShipRequest.DropOffTypes.REQUESTCOURIER
                    Case "STATION"
                        request.DropOffType = ShipRequest.DropOffTypes.STATION
                    Case Else
                        request.DropOffType = ShipRequest.DropOffTypes.STATION
                End Select


                ' Every listed ground service uses carrier FDXG and every other listed service
                ' uses FDXE; a method type not listed leaves carrier and service at whatever
                ' ShipRequest starts with.
                Select Case currentMethod.Type
                    Case ShippingMethodType2.FedEx1DayFreight
                        request.CarrierCode = ShipRequest.CarrierCodes.FDXE
                        request.ServiceType = ShipRequest.ServiceTypes.FEDEX1DAYFREIGHT
                    Case ShippingMethodType2.FedEx2Day
                        request.CarrierCode = ShipRequest.CarrierCodes.FDXE
                        request.ServiceType = ShipRequest.ServiceTypes.FEDEX2DAY
                    Case ShippingMethodType2.FedEx2DayFreight
                        request.CarrierCode = ShipRequest.CarrierCodes.FDXE
                        request.ServiceType = ShipRequest.ServiceTypes.FEDEX2DAYFREIGHT
                    Case ShippingMethodType2.FedEx3DayFrieght
                        request.CarrierCode = ShipRequest.CarrierCodes.FDXE
                        request.ServiceType = ShipRequest.ServiceTypes.FEDEX3DAYFREIGHT
                    Case ShippingMethodType2.FedExExpressSaver
                        request.CarrierCode = ShipRequest.CarrierCodes.FDXE
                        request.ServiceType = ShipRequest.ServiceTypes.FEDEXEXPRESSSAVER
                    Case ShippingMethodType2.FedExFirstOvernight
                        request.CarrierCode = ShipRequest.CarrierCodes.FDXE
                        request.ServiceType = ShipRequest.ServiceTypes.FIRSTOVERNIGHT
                    Case ShippingMethodType2.FedExGround
                        request.CarrierCode = ShipRequest.CarrierCodes.FDXG
                        request.ServiceType = ShipRequest.ServiceTypes.FEDEXGROUND
                    Case ShippingMethodType2.FedExGroundHomeDelivery
                        request.CarrierCode = ShipRequest.CarrierCodes.FDXG
                        request.ServiceType = ShipRequest.ServiceTypes.GROUNDHOMEDELIVERY
                    Case ShippingMethodType2.FedExInternationalEconomy
                        request.CarrierCode = ShipRequest.CarrierCodes.FDXE
                        request.ServiceType = ShipRequest.ServiceTypes.INTERNATIONALECONOMY
                    Case ShippingMethodType2.FedExInternationalEconomyFreight
                        request.CarrierCode = ShipRequest.CarrierCodes.FDXE
                        request.ServiceType = ShipRequest.ServiceTypes.INTERNATIONALECONOMYFREIGHT
                    Case ShippingMethodType2.FedExInternationalFirst
                        request.CarrierCode = ShipRequest.CarrierCodes.FDXE
                        request.ServiceType = ShipRequest.ServiceTypes.INTERNATIONALFIRST
                    Case ShippingMethodType2.FedExInternationalPriority
                        request.CarrierCode = ShipRequest.CarrierCodes.FDXE
                        request.ServiceType = ShipRequest.ServiceTypes.INTERNATIONALPRIORITY
                    Case ShippingMethodType2.FedExInternationalPriorityFreight
                        request.CarrierCode = ShipRequest.CarrierCodes.FDXE
                        request.ServiceType = ShipRequest.ServiceTypes.INTERNATIONALPRIORITYFREIGHT
                    Case ShippingMethodType2.FedExPriorityOvernight
                        request.CarrierCode = ShipRequest.CarrierCodes.FDXE
                        request.ServiceType = ShipRequest.ServiceTypes.PRIORITYOVERNIGHT
                    Case ShippingMethodType2.FedExStandardOvernight
                        request.CarrierCode = ShipRequest.CarrierCodes.FDXE
                        request.ServiceType = ShipRequest.ServiceTypes.STANDARDOVERNIGHT
                End Select

                ' Create New ShipEntity for the Shipper
                Dim ShipFrom As New ShipEntity()
                'Load ShipFrom
                ShipFrom.LoadFromAddress(WebAppSettings.ContactAddress)
                'Load ShipFrom
                request.Company = ShipFrom

                ' Create New ShipEntity for the Origin
                Dim Origin As New ShipEntity()
                'Load Origin
                Origin.LoadFromAddress(currentOrder.Packages(packageID).SourceAddress)
                'Load Origin
                request.Origin = Origin

                'Check if rates should be returned
                request.ListRate = True

                ' Create New ShipEntity for the Destination
                Dim Destination As New ShipEntity()

                'Model -- Single Package Rate
                'Load Destination
                Destination.LoadFromAddress(currentOrder.Packages(packageID).DestinationAddress)
                ' The destination e-mail is taken from the order's UserName.
                Destination.Email = currentOrder.UserName

                'Load Destination
                request.Destination = Destination

                'IXNOTRO specific code to override ResDelivery
                If WebAppSettings.FedExAlwaysUseResidential Then
                    ' The setting forces residential delivery for every destination.
                    request.ResDelivery = True
                Else
                    ' A non-blank company name on the destination is treated as a commercial
                    ' address; a blank or all-space name counts as residential.
                    If Destination.Company.Trim.Length > 0 Then
                        request.ResDelivery = False
                    Else
                        request.ResDelivery = True
                    End If
                End If

                'Sets up Total Weights and Total Dimensions of the Package
                ShippingServices.Packages.TotalPackageDimensions(currentOrder.Packages(packageID))
                ' These calls run before the package's Weight, Height, Length and Width are read
                ' below, so the request uses whatever values they leave on the package.
                ShippingServices.Packages.Update(currentOrder.Packages(packageID))

                'Add each package
                Dim maxWeightPerBox As Decimal = 70.0 ' LBS


                ' Packages up to 70 lb go as one piece; heavier ones are split into 70 lb pieces
                ' plus a remainder.
                If currentOrder.Packages(packageID).Weight <= Convert.ToDouble(maxWeightPerBox) Then
                    'Add a single package

                    Dim packageobj As New Package
                    packageobj.DimUnits = Package.DimensionUnitsTypes.IN 'Default   value: IN
                    packageobj.FDXPackageType = Package.FDXPackageTypes.YOURPACKAGING 'Default value: YOURPACKAGING
                    ' CInt rounds each dimension to whole inches with banker's rounding, so 10.6
                    ' becomes 11 and 2.5 becomes 2; the weight keeps its fraction.
                    packageobj.Height = CInt(currentOrder.Packages(packageID).Height)
                    packageobj.Length = CInt(currentOrder.Packages(packageID).Length)
                    packageobj.Weight = currentOrder.Packages(packageID).Weight
                    packageobj.Width = CInt(currentOrder.Packages(packageID).Width)
                    packageobj.WeightUnits = Package.WeightUnitTypes.LBS 'Default Value: LBS
                    request.AddPackage(packageobj)
                    packageobj = Nothing
                    request.TotalWeight = currentOrder.Packages(packageID).Weight
                Else
                    'Add multiple packages

                    Dim boxes As Decimal = currentOrder.Packages(packageID).Weight
                    ' Each pass either removes 70 lb or sets the remainder to zero, so the loop
                    ' always ends. A 150 lb package gives pieces of 70, 70 and 10. A 140 lb
                    ' package gives 70 and then 70, because the second pass is not above the
                    ' limit.
                    While boxes > 0

                        If (boxes > maxWeightPerBox) Then

                            Dim packageobj As New Package
                            packageobj.DimUnits = Package.DimensionUnitsTypes.IN 'Default   value: IN
                            packageobj.FDXPackageType = Package.FDXPackageTypes.YOURPACKAGING 'Default value: YOURPACKAGING
                            packageobj.Height = CInt(currentOrder.Packages(packageID).Height)
                            packageobj.Length = CInt(currentOrder.Packages(packageID).Length)
                            ' Every split piece carries the original package's dimensions; only
                            ' the weight differs between pieces.
                            packageobj.Weight = maxWeightPerBox
                            packageobj.Width = CInt(currentOrder.Packages(packageID).Width)
                            packageobj.WeightUnits = Package.WeightUnitTypes.LBS 'Default Value: LBS
                            request.AddPackage(packageobj)
                            packageobj = Nothing
                            ' TotalWeight is accumulated piece by piece, whereas the single-piece
                            ' branch assigns it outright.
                            request.TotalWeight += maxWeightPerBox
                            boxes = (boxes - maxWeightPerBox)
                            If (boxes < 0) Then boxes = 0

                        Else

                            Dim packageobj As New Package
                            packageobj.DimUnits = Package.DimensionUnitsTypes.IN 'Default   value: IN
                            packageobj.FDXPackageType = Package.FDXPackageTypes.YOURPACKAGING 'Default value: YOURPACKAGING
                            packageobj.Height = CInt(currentOrder.Packages(packageID).Height)
                            packageobj.Length = CInt(currentOrder.Packages(packageID).Length)
                            packageobj.Weight = boxes
                            packageobj.Width = CInt(currentOrder.Packages(packageID).Width)
                            packageobj.WeightUnits = Package.WeightUnitTypes.LBS 'Default Value: LBS
                            request.AddPackage(packageobj)
                            packageobj = Nothing
                            request.TotalWeight += boxes
                            boxes = 0

                        End If

                    End While
                End If

                ' The reply is checked below both for an error text and for an error status.
                reply = request.SendFDXRateRequest()


                ' In Visual Basic a Nothing string equals "", so a reply whose ErrorMessage is
                ' Nothing also counts as an error-free reply here.
                If (reply.ErrorMessage = "") And (reply.StatusCode <> "ERROR") Then

                    ' Load Rates

                    If (reply.DiscountNetCharge > 0 Or reply.ListNetCharge > 0) Then
                        Dim method As New AvailableShippingMethod()
                        ' The list charge is preferred over the discount charge. A list charge of
                        ' 42.10 with a discount of 35.00 gives 42.10, and a list charge of 0 falls
                        ' back to 35.00.
                        If (reply.ListNetCharge > 0) Then
                            method.Cost = reply.ListNetCharge
                        Else
                            method.Cost = reply.DiscountNetCharge
                        End If
                        method.DisplayName = currentMethod.Name
                        method.ServiceCode = currentMethod.ID
                        method.ShippingType = currentMethod.Type
                        ' The rate is added only when a base charge is also positive; otherwise
                        ' the function still returns True with the list left empty.
                        If (reply.ListBase > 0 Or reply.DiscountBase > 0) Then
                            methods.Add(method)
                        End If
                        method = Nothing
                    End If


                Else
                    ' Throwing here sends the FedEx error text through the Catch below, so it
                    ' reaches the trace and the result is False.
                    Throw New System.ArgumentException(reply.ErrorMessage)
                End If

                ' Reached only after an error-free reply, whether or not a rate was added.
                bReturn = True

            Catch ex As Exception
                System.Web.HttpContext.Current.Trace.Write(ex.Message)
                bReturn = False
            End Try

            Return bReturn
        End Function

#End Region
    End Class

End Namespace
