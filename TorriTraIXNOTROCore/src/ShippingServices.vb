' Reads shipping-method tables from the data layer, applies or clears a chosen shipping method on
' an order's packages, turns method enum values into display labels, builds carrier tracking links
' from URL prefixes in WebAppSettings, and checks whether carrier credentials are configured. The
' nested Packages class loads, saves, links and deletes package rows, and derives package
' dimensions and shipping status from the order items linked to a package. Each method that
' reaches the database opens its own DataFunctions on WebAppSettings.ConnectionString and disposes
' it before returning, so no connection or other state is kept between calls. Applying or clearing
' a method writes every package through Packages.Update first and only then saves the order.
Imports TorriTra.IXNOTRO.Core.Shipping
Imports TorriTra.IXNOTRO.DataLayer

''' <summary>
''' Holds only shared members; the private constructor keeps code outside the class from creating
''' instances, so every call goes through the type name.
''' </summary>
Public NotInheritable Class ShippingServices
   Private Sub New()
   End Sub
   ''' <summary>
   ''' Loads every shipping method row; a Nothing result is replaced with an empty table named
   ''' ShipMethods, so callers always receive a table they can bind or enumerate without a null
   ''' check.
   ''' </summary>
   Public Shared Function GetAllShippingMethods() As DataTable
      Dim data As New DataFunctions(WebAppSettings.ConnectionString)
      Dim ds As DataTable = data.ShipMethod_GetAll()
      If ds Is Nothing Then ds = New DataTable("ShipMethods")
      data.Dispose()
      data = Nothing
      Return ds
   End Function
   ''' <summary>
   ''' Same flow as the parameterless overload but lets the data layer filter by country code; the
   ''' DataFunctions is disposed before returning, and the DataTable stays usable because it holds
   ''' its rows in memory.
   ''' </summary>
   Public Shared Function GetAllShippingMethods(ByVal countryCode As String) As DataTable
      Dim data As New DataFunctions(WebAppSettings.ConnectionString)
      Dim ds As DataTable = data.ShipMethod_GetAll(countryCode)
      If ds Is Nothing Then ds = New DataTable("ShipMethods")
      data.Dispose()
      data = Nothing
      Return ds
   End Function
   Public Shared Function GetAllShippingMethods(ByVal countryCode As String, ByVal regionID As Integer) As DataTable
      Dim data As New DataFunctions(WebAppSettings.ConnectionString)
      ' The region number is passed to the data layer as text through CStr, so region 5 becomes
      ' "5"; the country filter and empty-table fallback match the other overloads.
      Dim ds As DataTable = data.ShipMethod_GetAll(countryCode, CStr(regionID))
      If ds Is Nothing Then ds = New DataTable("ShipMethods")
      data.Dispose()
      data = Nothing
      Return ds
   End Function

   ''' <summary>
   ''' Hands the whole choice of valid methods and their rates to ShippingTerminal; this wrapper
   ''' adds no filtering of its own.
   ''' </summary>
   Public Shared Function GetAvailableShippingMethodsForOrder(ByRef o As Orders.Order) As AvailableShippingMethod()
      Return ShippingTerminal.GetValidShippingMethods(o)
   End Function

   ''' <summary>
   ''' Writes the chosen method onto every package of the order and, when the method has a real
   ''' cost, puts that cost on the first package, recomputes the shipping discounts total and saves
   ''' the order. Returns False without saving the order when the cost is negative, but by then
   ''' every package row has already been stored with the new method and a zero cost.
   ''' </summary>
   Public Shared Function ApplyAvailableShippingMethodToOrder(ByRef o As Orders.Order, ByRef am As AvailableShippingMethod) As Boolean

      ' Iterate through each of the packages assigned to this order and assign the newly selected shipping method
      Dim p As Shipping.Package
      For Each p In o.Packages
         p.ShippingType = am.ShippingType
         p.ShippingServiceCode = am.ServiceCode
         p.ShippingMethodName = am.DisplayName
         ' Zeroing each package's cost means only the first package ends up carrying the charge
         ' set below; otherwise costs from a previously applied method would stay on the other
         ' packages.
         p.ShippingCost = 0
         ShippingServices.Packages.Update(p)
      Next

      ' A negative cost is assigned when a shipping method is not really returned.
      If am.Cost < 0 Then
         ' This exit leaves the packages stored with the new method and zero cost, while
         ' ShippingDiscountsTotal is not recalculated and o.Save is not called.
         Return False
      End If

      ' A single consolidated box carries the shipping cost for the order.
      o.Packages(0).ShippingCost = am.Cost

      ' Handle the recalculation of the shipping discounts total for this order.
      o.ShippingDiscountsTotal = am.Cost - DiscountingServices.Discounts.CalculateDiscountsForShipping(am.Cost, o, CType(am.ServiceCode, Integer))

      ' The first package is stored a second time because the loop above saved it with cost 0.
      ' Index 0 requires the order to have at least one package. The discounts total is the cost
      ' minus what CalculateDiscountsForShipping returns: if it returns 15 for a cost of 20,
      ' ShippingDiscountsTotal becomes 5. CType turns ServiceCode text into an Integer for that
      ' call and throws for text that is not a number.
      ShippingServices.Packages.Update(o.Packages(0))

      ' Save the order
      o.Save()

      ' True means the method was applied and the order saved; the Boolean results of the
      ' individual Packages.Update calls are not checked.
      Return True

   End Function

   ''' <summary>
   ''' Resets every package of the order to no shipping method, an empty service code, the name
   ''' Unknown and zero cost, storing each through Packages.Update, then saves the order. Returns
   ''' False only when the order is Nothing, in which case nothing is written.
   ''' </summary>
   Public Shared Function ClearAllShippingMethodsFromOrder(ByRef o As Orders.Order)
      Dim Result As Boolean = False
      If o IsNot Nothing Then
         For Each lPackage As Shipping.Package In o.Packages
            lPackage.ShippingType = ShippingMethodType2.None
            lPackage.ShippingServiceCode = String.Empty
            lPackage.ShippingMethodName = "Unknown"
            lPackage.ShippingCost = 0
            ShippingServices.Packages.Update(lPackage)
         Next

         ' Save the order
         o.Save()
         Result = True
      End If
      Return Result
   End Function

   ''' <summary>
   ''' Maps an internal shipping method type to a label of the form carrier - service. A value with
   ''' no matching Case leaves name unassigned, so the function returns Nothing for it.
   ''' </summary>
   Public Shared Function GetShippingMethodTypeName(ByVal s As Shipping.ShippingMethodType2) As String
      Dim name As String
      Select Case s
         Case ShippingMethodType2.ByItemCount
            name = "BV - BV Item Count"
         Case ShippingMethodType2.ByPrice
            name = "BV - By Price"
         Case ShippingMethodType2.ByWeight
            name = "BV - By Weight"
         Case ShippingMethodType2.CanadaPost
            name = "Canada Post - NOT IMPLEMENTED"
         Case ShippingMethodType2.DHL
            name = "DHL - NOT IMPLEMENTED"
         Case ShippingMethodType2.FedEx1DayFreight
            name = "FedEx - 1 Day Freight"
         Case ShippingMethodType2.FedEx2Day
            name = "FedEx - 2 Day"
         Case ShippingMethodType2.FedEx2DayFreight
            name = "FedEx - 2 Day Freight"
         Case ShippingMethodType2.FedEx3DayFrieght
            name = "FedEx - 3 Day Freight"
         Case ShippingMethodType2.FedExExpressSaver
            name = "FedEx - Express Saver"
         Case ShippingMethodType2.FedExFirstOvernight
            name = "FedEx - First Overnight"
         Case ShippingMethodType2.FedExGround
            name = "FedEx - Ground"
         Case ShippingMethodType2.FedExGroundHomeDelivery
            name = "FedEx - Ground Home Delivery"
         Case ShippingMethodType2.FedExInternationalEconomy
            name = "FedEx - International Economy"
         Case ShippingMethodType2.FedExInternationalEconomyFreight
            name = "FedEx - International Economy Freight"
         Case ShippingMethodType2.FedExInternationalFirst
            name = "FedEx - International First"
         Case ShippingMethodType2.FedExInternationalPriority
            name = "FedEx - International Priority"
         Case ShippingMethodType2.FedExInternationalPriorityFreight
            name = "FedEx - International Priority Freight"
         Case ShippingMethodType2.FedExPriorityOvernight
            name = "FedEx - Priority Overnight"
         Case ShippingMethodType2.FedExStandardOvernight
            name = "FedEx - Standard Overnight"
         Case ShippingMethodType2.None
            name = "None"
         Case ShippingMethodType2.PerItem
            name = "BV - Per Item"
         Case ShippingMethodType2.UPS3DaySelect
            name = "UPS - 3 Day Select"
         Case ShippingMethodType2.UPSExpeditedCanada
            name = "UPS - Expedited Canada"
         Case ShippingMethodType2.UPSExpressCanada
            name = "UPS - Express Canada"
         Case ShippingMethodType2.UPSExpressEurope
            name = "UPS - Express Europe"
         Case ShippingMethodType2.UPSExpressMexico
            name = "UPS - Express Mexico"
         Case ShippingMethodType2.UPSExpressPlus
            name = "UPS - Express Plus"
         Case ShippingMethodType2.UPSExpressSaverCanada
            name = "UPS - Express Saver Canada"
         Case ShippingMethodType2.UPSExpressSaverEurope
            name = "UPS - Express Saver Europe"
         Case ShippingMethodType2.UPSExpressSaverUS
            name = "UPS - Express Saver US"
         Case ShippingMethodType2.UPSGround
            name = "UPS - Ground"
         Case ShippingMethodType2.UPSNextDayAir
            name = "UPS - Next Day Air"
         Case ShippingMethodType2.UPSNextDayAirEarlyAM
            name = "UPS - Next Day Air Early AM"
         Case ShippingMethodType2.UPSNextDayAirSaver
            name = "UPS - Next Day Air Saver"
         Case ShippingMethodType2.UPSSecondDayAir
            name = "UPS - Second Day Air"
         Case ShippingMethodType2.UPSSecondDayAirAM
            name = "UPS - Second Day Air Early AM"
         Case ShippingMethodType2.UPSStandard
            name = "UPS - Standard"
         Case ShippingMethodType2.UPSWorldwideExpedited
            name = "UPS - Worldwide Expedited"
         Case ShippingMethodType2.UPSWorldwideExpress
            name = "UPS - Worldwide Express"
         Case ShippingMethodType2.UPSWorldwideExpressPlus
            name = "UPS - Worldwide Express Plus"
         Case ShippingMethodType2.USPostalServiceBoundPrintedMaterial
            name = "US Postal Service - Bound Printed Material"
         Case ShippingMethodType2.USPostalServiceExpress
            name = "US Postal Service - Express Mail"
         Case ShippingMethodType2.USPostalServiceInternational
            name = "US Postal Service - International Mail"
         Case ShippingMethodType2.USPostalServiceLibrary
            name = "US Postal Service - Library Mail"
         Case ShippingMethodType2.USPostalServiceMedia
            name = "US Postal Service - Media Mail"
         Case ShippingMethodType2.USPostalServiceParcel
            name = "US Postal Service - Parcel Post"
         Case ShippingMethodType2.USPostalServicePriority
            name = "US Postal Service - Priority Mail"
         Case ShippingMethodType2.USPostalServiceFirstClass
            name = "US Postal Service - First Class"
         Case ShippingMethodType2.USPostalServiceGlobalPriorityMail
            name = "US Postal Service - Global Priority Mail (GPM)"
         Case ShippingMethodType2.USPostalServiceGlobalExpressGuaranteed
            name = "US Postal Service - Global Express Guaranteed (GXG)"
         Case ShippingMethodType2.USPostalServiceGlobalExpress
            name = "US Postal Service - Global Express Mail (EMS)"

      End Select
      Return name
   End Function

   ''' <summary>
   ''' Builds the HTML shown for a tracking number: an anchor opening in a new window for the FedEx,
   ''' UPS and US Postal Service cases listed below, or the bare number for every other value. It
   ''' switches on the Interfaces.ShippingMethodType enum, not on ShippingMethodType2 used elsewhere
   ''' in this class. Example: a UPSGround shipment with number ABC123 gives an anchor whose href is
   ''' the ShipUrlUps setting followed by ABC123 and whose text is ABC123.
   ''' </summary>
   Public Shared Function GenerateTrackingLink(ByVal trackingNumber As String, ByVal shipBy As TorriTra.IXNOTRO.Interfaces.ShippingMethodType) As String

      Dim strTrackingLink As String = ""

      Select Case shipBy
         'FedEx Order
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.FedEx1DayFreight
            strTrackingLink = ShippingServices.GenerateFedExTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.FedEx2Day
            strTrackingLink = ShippingServices.GenerateFedExTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.FedEx2DayFreight
            strTrackingLink = ShippingServices.GenerateFedExTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.FedEx3DayFreight
            strTrackingLink = ShippingServices.GenerateFedExTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.FedExExpressSaver
            strTrackingLink = ShippingServices.GenerateFedExTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.FedExFirstOvernight
            strTrackingLink = ShippingServices.GenerateFedExTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.FedExGround
            strTrackingLink = ShippingServices.GenerateFedExTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.FedExGroundHomeDelivery
            strTrackingLink = ShippingServices.GenerateFedExTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.FedExInternationalEconomy
            strTrackingLink = ShippingServices.GenerateFedExTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.FedExInternationalEconomyFreight
            strTrackingLink = ShippingServices.GenerateFedExTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.FedExInternationalFirst
            strTrackingLink = ShippingServices.GenerateFedExTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.FedExInternationalPriority
            strTrackingLink = ShippingServices.GenerateFedExTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.FedExInternationalPriorityFreight
            strTrackingLink = ShippingServices.GenerateFedExTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.FedExPriorityOvernight
            strTrackingLink = ShippingServices.GenerateFedExTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.FedExStandardOvernight
            strTrackingLink = ShippingServices.GenerateFedExTrackingLink(trackingNumber)

            'UPS Order
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.UPS3DaySelect
            strTrackingLink = ShippingServices.GenerateUPSTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.UPSExpeditedCanada
            strTrackingLink = ShippingServices.GenerateUPSTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.UPSExpressCanada
            strTrackingLink = ShippingServices.GenerateUPSTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.UPSExpressEurope
            strTrackingLink = ShippingServices.GenerateUPSTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.UPSExpressMexico
            strTrackingLink = ShippingServices.GenerateUPSTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.UPSExpressPlus
            strTrackingLink = ShippingServices.GenerateUPSTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.UPSExpressSaverCanada
            strTrackingLink = ShippingServices.GenerateUPSTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.UPSExpressSaverEurope
            strTrackingLink = ShippingServices.GenerateUPSTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.UPSExpressSaverUS
            strTrackingLink = ShippingServices.GenerateUPSTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.UPSGround
            strTrackingLink = ShippingServices.GenerateUPSTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.UPSNextDayAir
            strTrackingLink = ShippingServices.GenerateUPSTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.UPSNextDayAirEarlyAM
            strTrackingLink = ShippingServices.GenerateUPSTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.UPSNextDayAirSaver
            strTrackingLink = ShippingServices.GenerateUPSTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.UPSSecondDayAir
            strTrackingLink = ShippingServices.GenerateUPSTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.UPSSecondDayAirAM
            strTrackingLink = ShippingServices.GenerateUPSTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.UPSStandard
            strTrackingLink = ShippingServices.GenerateUPSTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.UPSWorldwideExpedited
            strTrackingLink = ShippingServices.GenerateUPSTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.UPSWorldwideExpress
            strTrackingLink = ShippingServices.GenerateUPSTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.UPSWorldwideExpressPlus
            strTrackingLink = ShippingServices.GenerateUPSTrackingLink(trackingNumber)

            'US Postal Order
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.USPostalServiceExpress
            strTrackingLink = ShippingServices.GenerateUSPostalTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.USPostalServiceInternational
            strTrackingLink = ShippingServices.GenerateUSPostalTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.USPostalServiceLibrary
            strTrackingLink = ShippingServices.GenerateUSPostalTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.USPostalServiceMedia
            strTrackingLink = ShippingServices.GenerateUSPostalTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.USPostalServiceParcel
            strTrackingLink = ShippingServices.GenerateUSPostalTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.USPostalServicePriority
            strTrackingLink = ShippingServices.GenerateUSPostalTrackingLink(trackingNumber)
         Case TorriTra.IXNOTRO.Interfaces.ShippingMethodType.USPostalServiceFirstClass
            strTrackingLink = ShippingServices.GenerateUSPostalTrackingLink(trackingNumber)

            'Other carriers
         Case Else
            ' Every value not listed in the cases above gets plain text from here instead of a
            ' link.
            strTrackingLink = ShippingServices.GenerateOtherTrackingLink(trackingNumber)

      End Select

      Return strTrackingLink

   End Function

   'Generates tracking links for all FedEx shippers
   Private Shared Function GenerateFedExTrackingLink(ByVal trackingNumber As String) As String
      Dim strTrackingLink As String = ""

      ' The tracking number is appended directly to the configured FedEx prefix, so the setting
      ' has to end exactly where the number belongs, for example with a query parameter name and
      ' equals sign; the link text repeats the number.
      strTrackingLink = "<a href=""" & WebAppSettings.ShipUrlFedEx & trackingNumber & """ target=""_blank"">" & trackingNumber & "</a>"

      Return strTrackingLink

   End Function

   'Generates tracking links for all UPS shippers
   Private Shared Function GenerateUPSTrackingLink(ByVal trackingNumber As String) As String
      Dim strTrackingLink As String = ""

      ' Same layout as the FedEx link, using the UPS prefix setting.
      strTrackingLink = "<a href=""" & WebAppSettings.ShipUrlUps & trackingNumber & """ target=""_blank"">" & trackingNumber & "</a>"

      Return strTrackingLink

   End Function

   'Generates tracking links for all US Postal shippers
   Private Shared Function GenerateUSPostalTrackingLink(ByVal trackingNumber As String) As String
      Dim strTrackingLink As String = ""

      ' Same layout as the FedEx link, using the US Postal Service prefix setting.
      strTrackingLink = "<a href=""" & WebAppSettings.ShipUrlUsps & trackingNumber & """ target=""_blank"">" & trackingNumber & "</a>"

      Return strTrackingLink

   End Function

   'Generates tracking links for all other shippers, including shippers whose preferences are not set
   Private Shared Function GenerateOtherTrackingLink(ByVal trackingNumber As String) As String
      Dim strTrackingLink As String = ""

      ' Plain text keeps the number visible for carriers with no configured tracking URL.
      strTrackingLink = trackingNumber

      Return strTrackingLink

   End Function

   'Indicates if the merchant is registered with UPS for live rates and tracking numbers
   Public Shared Function IsUpsRegistered() As Boolean
      Dim registered As Boolean = False
      ' Registration is judged only by a non-blank UPS license setting; Trim means a value made
      ' only of spaces counts as unregistered.
      If WebAppSettings.ShippingUpsLicense.Trim().Length > 0 Then
         registered = True
      End If
      Return registered
   End Function

   'Indicates if the merchant is registered with the US Post Office for live rates and tracking numbers
   Public Shared Function IsUSPostalRegistered() As Boolean
      Dim registered As Boolean = False
      ' Username, password and server must all be non-blank after trimming; AndAlso stops testing
      ' at the first blank one.
      If WebAppSettings.ShippingUSPostalUsername.Trim().Length > 0 AndAlso _
         WebAppSettings.ShippingUSPostalPassword.Trim().Length > 0 AndAlso _
         WebAppSettings.ShippingUSPostalServer.Trim().Length > 0 Then
         registered = True
      End If
      Return registered
   End Function

   'Indicates if the merchant is registered with FedEx for live rates and tracking numbers
   Public Shared Function IsFedExRegistered() As Boolean
      Dim registered As Boolean = False
      ' Only the meter number is checked; no other FedEx setting affects the result.
      If WebAppSettings.FedExMeterNumber.Trim().Length > 0 Then
         registered = True
      End If
      Return registered
   End Function

   ''' <summary>
   ''' Data access and calculations for single packages; each method that reaches the database
   ''' creates its own DataFunctions and disposes it before returning, and the calculation methods
   ''' load their order items through GetItemsForPackage.
   ''' </summary>
   Public NotInheritable Class Packages
      Private Sub New()
      End Sub
      ''' <summary>
      ''' Returns a new Package filled from the first row for the ID; when no row is found the empty
      ''' Package is still returned, and its ID is only assigned when a row exists, so callers
      ''' should check the ID rather than test for Nothing.
      ''' </summary>
      Public Shared Function GetPackageByID(ByVal packageID As Integer) As Shipping.Package
         Dim p As New Shipping.Package
         Dim data As New DataFunctions(WebAppSettings.ConnectionString)
         Dim ds As DataTable = data.Package_Load(packageID)
         data.Dispose()
         data = Nothing
         If ds IsNot Nothing Then
            If ds.Rows.Count > 0 Then
               p.ID = packageID
               With ds.Rows(0)
                  ' Addresses are stored as XML text and parsed only when their column is not
                  ' null; every other column is cast directly, so a null in any of them makes
                  ' CType throw.
                  If Not .IsNull("SourceAddress") Then
                     p.SourceAddress.FromXml(CType(.Item("SourceAddress"), String))
                  End If
                  If Not .IsNull("DestinationAddress") Then
                     p.DestinationAddress.FromXml(CType(.Item("DestinationAddress"), String))
                  End If
                  p.DeclaredValue = CType(.Item("DeclaredValue"), Decimal)
                  p.Length = CType(.Item("Length"), Double)
                  p.Width = CType(.Item("Width"), Double)
                  p.Height = CType(.Item("Height"), Double)
                  p.Weight = CType(.Item("Weight"), Double)
                  ' The stored integer is turned back into the ShippingMethodType2 enum, matching
                  ' the CType to Integer used when saving.
                  p.ShippingType = CType(CInt(.Item("ShippingType")), ShippingMethodType2)
                  p.ShippingServiceCode = CType(.Item("ShippingServiceCode"), String)
                  p.ShippingMethodName = CType(.Item("ShippingMethodName"), String)
                  p.ShippingCost = CType(.Item("ShippingCost"), Decimal)
                  p.TrackingNumber = CType(.Item("TrackingNumber"), String)
                  p.ShipDate = CType(.Item("ShipDate"), Date)
                  p.EstimatedDeliveryDate = CType(.Item("EstimatedDeliveryDate"), Date)
                  ' ForSingleItem is stored as an integer flag; only 1 gives True, any other value
                  ' gives False.
                  If CType(.Item("ForSingleItem"), Integer) = 1 Then
                     p.ForSingleItem = True
                  Else
                     p.ForSingleItem = False
                  End If
               End With
            End If
         End If
         ds = Nothing
         Return p
      End Function
      ''' <summary>
      ''' Reads the order item IDs linked to the package, then loads each one through
      ''' OrderServices.OrderItems.GetByID, skipping IDs that load as Nothing. The returned list is
      ''' never Nothing: it is empty when the table is Nothing or has no rows, and it holds
      ''' OrderItem objects that callers cast back.
      ''' </summary>
      Public Shared Function GetItemsForPackage(ByVal packageID As Integer) As ArrayList
         Dim al As New ArrayList
         Dim data As New DataFunctions(WebAppSettings.ConnectionString)
         Dim ds As DataTable = data.Package_GetItemIDs(packageID)
         If ds IsNot Nothing Then
            Dim i As Integer = 0
            Do While i <= ds.Rows.Count - 1
               ' Each item is fetched by its own GetByID call, so a package with n items makes n
               ' such calls; the DataFunctions here stays open until the loop ends.
               Dim o As Orders.OrderItem = OrderServices.OrderItems.GetByID(CType(ds.Rows(i).Item("ID"), Integer))
               If o IsNot Nothing Then
                  ' Add the order detail structure to the array list object
                  al.Add(o)
               End If
               o = Nothing
               i += 1
            Loop
         End If
         data.Dispose()
         data = Nothing
         Return al
      End Function
      ''' <summary>
      ''' Inserts the package and, on success, writes the new ID back into the caller's object
      ''' through ByRef. Any exception from the save is logged and becomes a False result instead of
      ''' propagating; a returned ID of 0 or less also gives False and leaves p.ID unchanged.
      ''' </summary>
      Public Shared Function CreateNew(ByRef p As Shipping.Package) As Boolean
         Dim added As Boolean = False
         Dim data As New DataFunctions(WebAppSettings.ConnectionString)
         Dim newID As Integer = 0
         Try
            ' The argument order matches Package_Update below, except that Update passes the ID
            ' first.
            newID = data.Package_Save(p.SourceAddress.ToXml(), p.DestinationAddress.ToXml(), p.DeclaredValue, p.Length, p.Width, p.Height, p.Weight, CType(p.ShippingType, Integer), p.ShippingServiceCode, p.ShippingMethodName, p.ShippingCost, p.TrackingNumber, p.ShipDate, p.EstimatedDeliveryDate, p.ForSingleItem)
            If newID > 0 Then
               p.ID = newID
               added = True
            End If
         Catch ex As Exception
            EventLog.LogEvent(ex)
         End Try
         data.Dispose()
         data = Nothing
         Return added
      End Function
      ''' <summary>
      ''' Links a package to an order. A package with an ID below 1 is treated as unsaved and
      ''' inserted first; because AndAlso short-circuits, CreateNew runs only in that case, and a
      ''' failed insert returns False before any link is attempted. Example: a new package with ID 0
      ''' is saved, receives ID 42, and the link is made with 42.
      ''' </summary>
      Public Shared Function AddPackageToOrder(ByVal orderID As Integer, ByRef p As Shipping.Package) As Boolean
         Dim added As Boolean = False
         If p.ID < 1 AndAlso Not CreateNew(p) Then Return False
         Dim data As New DataFunctions(WebAppSettings.ConnectionString)
         added = data.OrderPackageCollection_AddPackage(orderID, p.ID)
         data.Dispose()
         data = Nothing
         Return added
      End Function
      ''' <summary>
      ''' Calls only the link-removal routine for the order and package ID; the package row is
      ''' deleted separately through Delete.
      ''' </summary>
      Public Shared Function RemovePackageFromOrder(ByVal orderID As Integer, ByRef p As Shipping.Package) As Boolean
         Dim removed As Boolean = False
         Dim data As New DataFunctions(WebAppSettings.ConnectionString)
         removed = data.OrderPackageCollection_RemovePackage(orderID, p.ID)
         data.Dispose()
         data = Nothing
         Return removed
      End Function
      ''' <summary>
      ''' Writes every field of the package by its ID, with addresses serialized to XML, and returns
      ''' the data layer's result. Both order-level methods above call this for each package before
      ''' saving the order.
      ''' </summary>
      Public Shared Function Update(ByRef p As Shipping.Package) As Boolean
         Dim updated As Boolean = False
         Dim data As New DataFunctions(WebAppSettings.ConnectionString)
         updated = data.Package_Update(p.ID, p.SourceAddress.ToXml(), p.DestinationAddress.ToXml(), p.DeclaredValue, p.Length, p.Width, p.Height, p.Weight, CType(p.ShippingType, Integer), p.ShippingServiceCode, p.ShippingMethodName, p.ShippingCost, p.TrackingNumber, p.ShipDate, p.EstimatedDeliveryDate, p.ForSingleItem)
         data.Dispose()
         data = Nothing
         Return updated
      End Function
      ''' <summary>
      ''' Calls only Package_Delete with the ID; the order link is removed separately through
      ''' RemovePackageFromOrder.
      ''' </summary>
      Public Shared Function Delete(ByVal packageID As Integer) As Boolean
         Dim deleted As Boolean = False
         Dim data As New DataFunctions(WebAppSettings.ConnectionString)
         deleted = data.Package_Delete(packageID)
         data.Dispose()
         data = Nothing
         Return deleted
      End Function
      ''' <summary>
      ''' Recomputes length, width, height and weight from the package's order items, overwriting
      ''' the stored values. Length is the largest of any item's length, width, or height times
      ''' quantity; width and height are the side of a square whose area is total item volume
      ''' divided by that length; weight is the sum of quantity times item weight. Example: one item
      ''' 10 x 4 x 2, quantity 3, weight 1.5 gives length 10, volume 240, width and height sqrt(24),
      ''' about 4.9, and weight 4.5.
      ''' </summary>
      Public Shared Sub TotalPackageDimensions(ByRef p As Shipping.Package)
         ' Calculate the maximum cube length, the average cube width, and cube height from all items assigned to this package
         Dim Items As ArrayList = Packages.GetItemsForPackage(p.ID)
         If Items IsNot Nothing Then
            Dim MaxLength As Decimal = 0
            Dim TotalCubeSq As Decimal = 0
            ' All four values are reset because weight is accumulated with += below; without the
            ' reset, a second call would add the item weights on top of the old total.
            p.Length = 0
            p.Weight = 0
            p.Height = 0
            p.Width = 0

            Dim i As Integer
            For i = 0 To Items.Count - 1
               Dim line As Orders.OrderItem = CType(Items(i), Orders.OrderItem)
               ' Assign the Length to the largest dimension 
               If line.Length > MaxLength Then MaxLength = CType(line.Length, Decimal)
               If line.Width > MaxLength Then MaxLength = CType(line.Width, Decimal)
               ' Height times quantity treats identical items as stacked, so three items 2 high
               ' form a stack 6 high that can become the package length.
               If ((line.Height * line.Qty) > MaxLength) Then MaxLength = CType((line.Height * line.Qty), Decimal)
               ' Sum the cubed length of this item for determination of the surface area
               TotalCubeSq += (line.Qty * (line.Length * line.Width * line.Height))
               ' Sum the weight of the package
               p.Weight += (line.Qty * line.Weight)
               line = Nothing
            Next
            ' When the maximum length or total volume is 0, width stays 0 and the minimums below
            ' set length, width and height to 1, while weight keeps its summed value, which is 0
            ' for a package with no items.
            p.Length = CType(MaxLength, Double)
            ' Calc a root-mean-square value for the width of the package
            If MaxLength > 0 And TotalCubeSq > 0 Then
               ' Total cube length divided by the maximum length
               ' gives the mean cube surface.  
               ' The mean cube surface square root calculates the
               ' width of all items stacked into a perfect square.
               p.Width = Math.Sqrt(CType((TotalCubeSq / MaxLength), Double))
            End If
            ' Height is always the same as the width
            p.Height = p.Width
            ' Check for minimum acceptable lengths
            If p.Width < 1 Then p.Width = 1
            If p.Height < 1 Then p.Height = 1
            If p.Length < 1 Then p.Length = 1
         End If
      End Sub
      ''' <summary>
      ''' Derives the status from the package's order items: PartialShipment when some item has a
      ''' shipped quantity and some item still has QtyShipped below Qty, Shipped when some item has
      ''' a shipped quantity and none falls short, otherwise Unshipped, which also covers a package
      ''' with no items. Example: a first item with Qty 2 and QtyShipped 1 sets both flags, ends the
      ''' loop early and gives PartialShipment.
      ''' </summary>
      Public Shared Function GetPackageShippingStatus(ByRef p As Shipping.Package) As Shipping.PackageShippingStatus
         Dim Status As Shipping.PackageShippingStatus = PackageShippingStatus.Unshipped
         Dim Items As ArrayList = GetItemsForPackage(p.ID)
         Dim Unshipped As Boolean = False
         Dim Shipped As Boolean = False
         If Items IsNot Nothing Then
            Dim i As Integer
            For i = 0 To Items.Count - 1
               Dim item As Orders.OrderItem = CType(Items(i), Orders.OrderItem)
               ' An item shipped beyond its quantity sets only the Shipped flag, because the
               ' unshipped test uses strictly less than.
               If item.QtyShipped > 0 Then Shipped = True
               If item.QtyShipped < item.Qty Then Unshipped = True
               ' Check to see if we have enough information to determine the current shipping status
               ' if we do, then there is no need to continue through the list of items
               If Unshipped And Shipped Then Exit For
            Next
         End If
         If Unshipped And Shipped Then
            Status = PackageShippingStatus.PartialShipment
         ElseIf Shipped And Not Unshipped Then
            Status = PackageShippingStatus.Shipped
         Else
            Status = PackageShippingStatus.Unshipped
         End If
         Return Status
      End Function
   End Class
End Class
