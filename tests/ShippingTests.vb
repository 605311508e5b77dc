Imports System.Web
Imports TorriTra.IXNOTRO.Core
Imports TorriTra.IXNOTRO.Core.Orders
Imports TorriTra.IXNOTRO.Core.Shipping

''' <summary>
''' Every test builds its own ship methods and orders and removes the methods it creates in a
''' Finally, so the shared method table does not keep them.
''' </summary>
Public Class ShippingTests

    ''' <summary>
    ''' Loads all stored settings into application state, which needs a WebRequestScope, then sets
    ''' UPSRestrictions to "0"; the quote test sets it to "1" itself.
    ''' </summary>
    Private Shared Sub Settings()
        WebAppSettings.Load()
        HttpContext.Current.Application("UPSRestrictions") = "0"
    End Sub

    ''' <summary>
    ''' State defaults to empty, giving a destination with no state code; tests pass region IDs as
    ''' strings where one is needed.
    ''' </summary>
    Private Shared Function Addr(ByVal postal As String, ByVal country As String, Optional ByVal state As String = "") As Contacts.Address
        Dim a As New Contacts.Address
        a.FirstName = "Sam"
        a.LastName = "Shipper"
        a.StreetLine1 = "2 Dock Rd"
        a.City = "Port"
        a.StateCode = state
        a.PostalCode = postal
        a.CountryCode = country
        Return a
    End Function

    ' A method allowed to ship to the country, with rate-table levels given as total, charge, ...
    Private Shared Function NewMethod(ByVal type As ShippingMethodType2, ByVal country As String, ByVal adj As Decimal, ByVal adjType As ShippingMethodAdjustmentType, ByVal ParamArray levels As Decimal()) As ShipMethod
        ' Levels come in pairs, total then charge, so the loop steps by 2; an odd count would
        ' index past the end. Save comes first so the method has an ID before its country
        ' restriction and levels are added, and the name is unique per call.
        Dim m As New ShipMethod
        m.Name = "M" & Guid.NewGuid.ToString("N").Substring(0, 10)
        m.Type = type
        m.Adjustment = adj
        m.AdjustmentType = adjType
        m.Save()
        Assert.True(m.AddCountryRestriction(country))
        For i As Integer = 0 To levels.Length - 1 Step 2
            Assert.True(m.CreateNewLevel(levels(i), levels(i + 1)))
        Next
        Return m
    End Function

    ''' <summary>
    ''' Creates a catalog product with the same ID and price for each line. Weight and ShippingCost
    ''' are per unit, as the quotes' 2 x 0.50 = 1.00 item shipping shows.
    ''' </summary>
    Private Shared Function Line(ByVal price As Decimal, ByVal qty As Integer, ByVal weight As Double, ByVal shipCost As Decimal) As OrderItem
        Dim p As New Catalog.Product
        p.ID = "S" & Guid.NewGuid.ToString("N").Substring(0, 12)
        p.ProductName = "Ship " & p.ID
        p.SitePrice = price
        CatalogServices.Products.CreateNewProduct(p)
        Dim oi As New OrderItem
        oi.ProductID = p.ID
        oi.DisplayName = p.ProductName
        oi.Qty = qty
        oi.SitePrice = price
        oi.AdjustedSitePrice = price
        oi.Weight = weight
        oi.ShippingCost = shipCost
        oi.InventoryKey = "0"
        Return oi
    End Function

    ' An order of two lines (10 x 2 at 1.5 lb with 0.50 item shipping each, 5 x 1 at 2 lb) from
    ' ZIP 10001 to dest, the second line split into its own package: 3 lb and 2 lb.
    Private Shared Function ShipOrder(ByVal dest As Contacts.Address, Optional ByVal secondWeight As Double = 2) As Order
        ' Line one is 2 x 10.00 = 20.00 at 2 x 1.5 = 3 lb, and line two is 5.00 at secondWeight;
        ' subtotal 25.00, 3 items. GeneratePackages makes one package, whose addresses are saved
        ' before the second shipping item is split off to dest. That leaves a package of 3 lb and
        ' one of secondWeight lb, and the order is reloaded after each stored change.
        Dim o As Order = OrderServices.GetNewOrder()
        Assert.True(OrderServices.AddItemToCart(Line(10D, 2, 1.5, 0.5D), o.ID))
        Assert.True(OrderServices.AddItemToCart(Line(5D, 1, secondWeight, 0D), o.ID))
        o = OrderServices.GetExistingOrder(o.ID)
        Assert.True(o.GeneratePackages())
        Dim p As Package = o.Packages(0)
        p.SourceAddress = Addr("10001", "US")
        p.DestinationAddress = dest
        Assert.True(ShippingServices.Packages.Update(p))
        o = OrderServices.GetExistingOrder(o.ID)
        Assert.True(o.SplitItemFromPackage(CType(o.GetShippingItems(1), OrderItem), dest))
        o = OrderServices.GetExistingOrder(o.ID)
        Assert.Equal(2, o.Packages.Length)
        Return o
    End Function

    ''' <summary>
    ''' Returns the offered method whose ServiceCode is the method's ID as text, or Nothing when it
    ''' is not offered; the tests use Nothing to mean not offered.
    ''' </summary>
    Private Shared Function Quote(ByVal o As Order, ByVal m As ShipMethod) As AvailableShippingMethod
        Return Array.Find(ShippingServices.GetAvailableShippingMethodsForOrder(o), Function(a) a.ServiceCode = CStr(m.ID))
    End Function

    ''' <summary>
    ''' Skips Nothing entries and does not assert each delete's result, so cleanup in Finally does
    ''' not fail a test by itself.
    ''' </summary>
    Private Shared Sub Drop(ByVal ParamArray methods As ShipMethod())
        For Each m As ShipMethod In methods
            If m IsNot Nothing Then m.DeleteMethod(CStr(m.ID))
        Next
    End Sub

    <Fact>
    Public Sub ShipMethodsRegionsAndCountries()
        Using New WebRequestScope()
            Settings()
            Dim m As ShipMethod = NewMethod(ShippingMethodType2.ByPrice, "CA", 0D, ShippingMethodAdjustmentType.DollarAmount)
            Try
                Dim back As New ShipMethod
                ' Loads into a separate object, changes every field and updates, then reloads m to
                ' see the stored values.
                Assert.True(back.Load(m.ID))
                back.Name &= "x"
                back.Type = ShippingMethodType2.ByWeight
                back.Adjustment = 2.5D
                back.AdjustmentType = ShippingMethodAdjustmentType.Percentage
                Assert.True(back.Update())
                Assert.True(m.Load(m.ID))
                Assert.Equal(back.Name, m.Name)
                Assert.Equal(ShippingMethodType2.ByWeight, m.Type)
                Assert.Equal(2.5D, m.Adjustment)
                Assert.Equal(ShippingMethodAdjustmentType.Percentage, m.AdjustmentType)
                Assert.Single(ShippingServices.GetAllShippingMethods().Select("ID = " & m.ID))
                ' the whole country while none of its regions is listed; then only the listed region
                Assert.Single(ShippingServices.GetAllShippingMethods("CA").Select("ID = " & m.ID))
                ' While no region of CA is listed, a query for region 52 still finds the method.
                Assert.Single(ShippingServices.GetAllShippingMethods("CA", 52).Select("ID = " & m.ID))
                Assert.Empty(ShippingServices.GetAllShippingMethods("US").Select("ID = " & m.ID))
                ' Listing region 60 narrows the method to that region: region 52 and the
                ' country-only query no longer find it.
                Assert.True(m.AddRegionRestriction("60"))
                Assert.Single(ShippingServices.GetAllShippingMethods("CA", 60).Select("ID = " & m.ID))
                Assert.Empty(ShippingServices.GetAllShippingMethods("CA", 52).Select("ID = " & m.ID))
                Assert.Empty(ShippingServices.GetAllShippingMethods("CA").Select("ID = " & m.ID))
                ' The region and country listings each show the one entry listed, and the NOT
                ' listings leave it out.
                Assert.Equal("ON", m.GetRegions().Rows(0)("Abbreviation"))
                Assert.Empty(m.GetNOTRegions().Select("ID = 60"))
                Assert.Equal("CA", m.GetCountries().Rows(0)("Code"))
                Assert.Empty(m.GetNOTCountries().Select("Code = 'CA'"))
                Assert.True(m.DelRegionRestriction("60"))
                Assert.True(m.DelCountryRestriction("CA"))
                ' Once both restrictions are deleted, none remain.
                Assert.Equal(0, m.GetRegions().Rows.Count + m.GetCountries().Rows.Count)
                ' An unknown country code is refused.
                Assert.False(m.AddCountryRestriction("XX"))
            Finally
                Assert.True(m.DeleteMethod(CStr(m.ID)))
            End Try
            ' The deleted method no longer loads.
            Assert.False(New ShipMethod().Load(m.ID))
        End Using
    End Sub

    <Fact>
    Public Sub RateTableLevels()
        Using New WebRequestScope()
            Settings()
            Dim m As ShipMethod = NewMethod(ShippingMethodType2.ByPrice, "US", 0D, ShippingMethodAdjustmentType.DollarAmount, 0D, 3D, 20D, 7D)
            Try
                ' A second level with the same total of 20 is refused.
                Assert.False(m.CreateNewLevel(20, 9D))
                Dim levels As DataTable = m.GetLevels()
                Assert.Equal({0D, 20D}, {CDec(levels.Rows(0)("Total")), CDec(levels.Rows(1)("Total"))})
                Dim data As New DataLayer.DataFunctions(WebAppSettings.ConnectionString)
                ' 25.00 takes the level with the highest total not above it: total 20, charge
                ' 7.00.
                Assert.Equal(7D, data.ShipTable_GetChargeLevel(m.ID, 25D))
                Assert.True(m.UpdateLevel(CInt(levels.Rows(1)("ID")), 30, 8D))
                ' With that level moved to 30, the level at 0 applies to 25.00 again: 3.00.
                Assert.Equal(3D, data.ShipTable_GetChargeLevel(m.ID, 25D))
                Assert.True(m.DeleteLevel(CInt(levels.Rows(0)("ID"))))
                ' below the lowest level there is no charge
                Assert.Equal(-1D, data.ShipTable_GetChargeLevel(m.ID, 25D))
                ' A level's own total counts as reaching it: 30.00 gets 8.00.
                Assert.Equal(8D, data.ShipTable_GetChargeLevel(m.ID, 30D))
            Finally
                Drop(m)
            End Try
        End Using
    End Sub

    ' Subtotal 25, weight 5 lb, 3 items; every method also gets the items' own 1.00 shipping.
    <Fact>
    Public Sub QuoteWithTheTableProvidersCheapestFirst()
        Using New WebRequestScope()
            Settings()
            Dim byPrice, byWeight, byCount, perItem, tooHigh As ShipMethod
            ' ByPrice: 25.00 reaches the level at 20, 7.00, plus the 1.00 dollar adjustment and
            ' 1.00 item shipping: 9.00.
            byPrice = NewMethod(ShippingMethodType2.ByPrice, "US", 1D, ShippingMethodAdjustmentType.DollarAmount, 0D, 3D, 20D, 7D)
            ' ByWeight: 5 lb reaches the level at 5, 4.00; 50% more is 6.00, plus 1.00: 7.00.
            byWeight = NewMethod(ShippingMethodType2.ByWeight, "US", 50D, ShippingMethodAdjustmentType.Percentage, 0D, 2D, 5D, 4D)
            ' ByItemCount: 3 items reach the level at 3, 9.00; 10% less is 8.10, plus 1.00: 9.10.
            byCount = NewMethod(ShippingMethodType2.ByItemCount, "US", -10D, ShippingMethodAdjustmentType.Percentage, 0D, 5D, 3D, 9D)
            ' PerItem: 1.50 for each of 3 items is 4.50, plus 1.00: 5.50.
            perItem = NewMethod(ShippingMethodType2.PerItem, "US", 0D, ShippingMethodAdjustmentType.DollarAmount, 0D, 1.5D)
            ' Its only level starts at 100, above the 25.00 subtotal, so no charge is found and
            ' the method is not offered.
            tooHigh = NewMethod(ShippingMethodType2.ByPrice, "US", 0D, ShippingMethodAdjustmentType.DollarAmount, 100D, 1D)
            Try
                ' the destination has no state code: the methods of the country
                Dim o As Order = ShipOrder(Addr("90210", "US"))
                HttpContext.Current.Application("UPSRestrictions") = "1"
                Dim all As AvailableShippingMethod() = ShippingServices.GetAvailableShippingMethodsForOrder(o)
                ' Picks out this test's four methods in the order of the full result, since the
                ' store may hold other methods for the US.
                Dim mine As AvailableShippingMethod() = Array.FindAll(all, Function(a) Array.Exists({perItem, byWeight, byPrice, byCount}, Function(m) CStr(m.ID) = a.ServiceCode))
                Assert.Equal({CStr(perItem.ID), CStr(byWeight.ID), CStr(byPrice.ID), CStr(byCount.ID)}, Array.ConvertAll(mine, Function(a) a.ServiceCode))
                Assert.Equal({5.5D, 7D, 9D, 9.1D}, Array.ConvertAll(mine, Function(a) a.Cost))
                Assert.Equal(ShippingMethodType2.ByItemCount, mine(3).ShippingType)
                Assert.Equal(byCount.Name, mine(3).DisplayName)
                Assert.Null(Quote(o, tooHigh))
                ' The full list, other methods included, comes sorted by cost, lowest first.
                For i As Integer = 1 To all.Length - 1
                    Assert.True(all(i - 1).Cost <= all(i).Cost)
                Next
                ' a destination no method serves
                Assert.Empty(ShippingServices.GetAvailableShippingMethodsForOrder(ShipOrder(Addr("3000", "AU"))))
            Finally
                Drop(byPrice, byWeight, byCount, perItem, tooHigh)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ApplyAndClearAMethod()
        Using New WebRequestScope()
            Settings()
            ' One level, 6.00 from 0 up, so the quote is 6.00 plus 1.00 item shipping: 7.00.
            Dim m As ShipMethod = NewMethod(ShippingMethodType2.ByPrice, "US", 0D, ShippingMethodAdjustmentType.DollarAmount, 0D, 6D)
            Try
                Dim o As Order = ShipOrder(Addr("90210", "US", "5"))
                Dim q As AvailableShippingMethod = Quote(o, m)
                Assert.Equal(7D, q.Cost)
                Assert.True(ShippingServices.ApplyAvailableShippingMethodToOrder(o, q))
                o = OrderServices.GetExistingOrder(o.ID)
                ' The whole cost goes on the first package and 0 on the second, while both take
                ' the method's name and type.
                Assert.Equal({7D, 0D}, {o.Packages(0).ShippingCost, o.Packages(1).ShippingCost})
                Assert.All(o.Packages, Sub(p) Assert.Equal(m.Name, p.ShippingMethodName))
                Assert.Equal(ShippingMethodType2.ByPrice, o.Packages(1).ShippingType)
                ' A negative cost is refused.
                q.Cost = -1D
                Assert.False(ShippingServices.ApplyAvailableShippingMethodToOrder(o, q))
                ' Clearing resets every package to the name Unknown and type None, while a Nothing
                ' order returns False.
                Assert.True(ShippingServices.ClearAllShippingMethodsFromOrder(o))
                o = OrderServices.GetExistingOrder(o.ID)
                Assert.All(o.Packages, Sub(p) Assert.Equal("Unknown", p.ShippingMethodName))
                Assert.All(o.Packages, Sub(p) Assert.Equal(ShippingMethodType2.None, p.ShippingType))
                Assert.False(ShippingServices.ClearAllShippingMethodsFromOrder(Nothing))
            Finally
                Drop(m)
            End Try
        End Using
    End Sub
    ' Carrier rates come from the stand-in: base + perLb * weight * zone; ZIP 10001 to 90210 is zone 7.
    <Fact>
    Public Sub UsPostalRatesDomesticAndInternational()
        Using New WebRequestScope()
            Settings()
            ' Priority is offered only to the US with no adjustment, and EMS only to GB with 10%
            ' added.
            Dim priority As ShipMethod = NewMethod(ShippingMethodType2.USPostalServicePriority, "US", 0D, ShippingMethodAdjustmentType.DollarAmount)
            Dim ems As ShipMethod = NewMethod(ShippingMethodType2.USPostalServiceGlobalExpress, "GB", 10D, ShippingMethodAdjustmentType.Percentage)
            Try
                ' Priority 4.00 + 0.50/lb: 3 lb 14.50 and 2 lb 11.00, plus 1.00 item shipping
                Dim q As AvailableShippingMethod = Quote(ShipOrder(Addr("90210", "US")), priority)
                Assert.Equal(26.5D, q.Cost)
                Assert.Equal(ShippingMethodType2.USPostalServicePriority, q.ShippingType)
                ' ZIP 00001 gets no rate, so priority is not offered at all.
                Assert.Null(Quote(ShipOrder(Addr("00001", "US")), priority))
                ' one package the server cannot rate leaves the method unoffered, not priced for the other
                Dim o As Order = ShipOrder(Addr("90210", "US"))
                ' Only the second package is pointed at the unratable ZIP and saved; the reload
                ' carries that change into the quote.
                o.Packages(1).DestinationAddress = Addr("00001", "US")
                Assert.True(ShippingServices.Packages.Update(o.Packages(1)))
                Assert.Null(Quote(OrderServices.GetExistingOrder(o.ID), priority))
                ' EMS 25.00 + 2.50/lb, zone 9: 92.50 + 70.00, 10% more, plus 1.00
                q = Quote(ShipOrder(Addr("SW1A 1AA", "GB")), ems)
                Assert.Equal("Global Express Mail (EMS)", q.DisplayName)
                ' 92.50 + 70.00 = 162.50, 10% more is 178.75, plus 1.00: 179.75.
                Assert.Equal(179.75D, q.Cost)
            Finally
                Drop(priority, ems)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub UpsRatesAndCodes()
        Using New WebRequestScope()
            Settings()
            Dim ground As ShipMethod = NewMethod(ShippingMethodType2.UPSGround, "US", 0D, ShippingMethodAdjustmentType.DollarAmount)
            Try
                Dim o As Order = ShipOrder(Addr("90210", "US"))
                ' without an access license the server refuses to rate
                Assert.Null(Quote(o, ground))
                ' A license in application state is enough for IsUpsRegistered and for the quote
                ' to succeed.
                HttpContext.Current.Application("Shipping_UPS_License") = "LIC1"
                ' At zone 7: 5.50 + 0.55 x 3 x 7 = 17.05 and 5.50 + 0.55 x 2 x 7 = 13.20.
                Assert.True(ShippingServices.IsUpsRegistered())
                ' Ground 5.50 + 0.55/lb: 17.05 and 13.20, plus 1.00
                Assert.Equal(31.25D, Quote(o, ground).Cost)
            Finally
                Drop(ground)
            End Try
            ' The code translation is checked both ways; FedExGround gets the same UPS code as
            ' UPSGround.
            Assert.Equal(3, Shipping.UPS.OnlineTools.TranslateBVShipMethodToUPSCode(Interfaces.ShippingMethodType.UPSGround))
            Assert.Equal(3, Shipping.UPS.OnlineTools.TranslateBVShipMethodToUPSCode(Interfaces.ShippingMethodType.FedExGround))
            Assert.Equal(Interfaces.ShippingMethodType.UPSExpressSaverUS, Shipping.UPS.OnlineTools.TranslateUPSCodeToBVShipType(65))
            Assert.Equal(Interfaces.ShippingMethodType.UPSStandard, Shipping.UPS.OnlineTools.TranslateUPSCodeToBVShipType(99))
        End Using
    End Sub

    <Fact>
    Public Sub FedExRatesPerPackageWithHeavyOnesSplit()
        Using New WebRequestScope()
            Settings()
            ' At zone 7: 6.00 + 0.60 x 3 x 7 = 18.60 and 6.00 + 0.60 x 2 x 7 = 14.40. For 150 lb:
            ' 3 x 6.00 = 18.00 and 0.60 x 150 x 7 = 630.00, so 648.00 + 18.60 + 1.00 = 667.60.
            Dim ground As ShipMethod = NewMethod(ShippingMethodType2.FedExGround, "US", 0D, ShippingMethodAdjustmentType.DollarAmount)
            Try
                ' Ground 6.00 a box + 0.60/lb: 18.60 and 14.40, plus 1.00
                Assert.Equal(34D, Quote(ShipOrder(Addr("90210", "US")), ground).Cost)
                ' 150 lb goes as three boxes: 18.00 + 630.00
                Assert.Equal(667.6D, Quote(ShipOrder(Addr("90210", "US"), 150), ground).Cost)
                ' a package without weight gets the server's error, and the method is not offered
                Assert.Null(Quote(ShipOrder(Addr("90210", "US"), 0), ground))
            Finally
                Drop(ground)
            End Try
            ' A rate request built directly, with no order. One package at a total weight of 3 lb
            ' gives a list charge of 18.60; the discount net 16.74 is 10% off, and the rebate 1.86
            ' is the difference.
            Dim r As New FedEx.ShipRequest
            r.FDXURL = WebAppSettings.FedExServiceURL
            r.CarrierCode = FedEx.ShipRequest.CarrierCodes.FDXG
            r.ServiceType = FedEx.ShipRequest.ServiceTypes.FEDEXGROUND
            r.Origin = New FedEx.ShipEntity
            r.Origin.LoadFromAddress(Addr("10001", "US"))
            r.Destination = New FedEx.ShipEntity
            r.Destination.LoadFromAddress(Addr("90210", "US"))
            r.AddPackage(New FedEx.Package)
            r.TotalWeight = 3
            Dim reply As FedEx.ShipResponse = r.SendFDXRateRequest()
            Assert.Equal({18.6D, 16.74D, 1.86D}, {reply.ListNetCharge, reply.DiscountNetCharge, reply.DiscountTotalRebate})
            ' An unknown postal code comes back as StatusCode ERROR with a message, not as an
            ' exception.
            r.Destination.LoadFromAddress(Addr("0000", "US"))
            reply = r.SendFDXRateRequest()
            Assert.Equal("ERROR", reply.StatusCode)
            Assert.Contains("Unknown postal code", reply.ErrorMessage)
            ' home delivery still counts the packages: 2 x 6.00 + 12.60
            r.Destination.LoadFromAddress(Addr("90210", "US"))
            ' The evening home delivery option leaves the list charge at the plain rate, and the
            ' weight part still comes from TotalWeight.
            r.HomeDeliveryType = FedEx.ShipRequest.HomeDeliveryTypes.EVENING
            r.AddPackage(New FedEx.Package)
            Assert.Equal(24.6D, r.SendFDXRateRequest().ListNetCharge)
        End Using
    End Sub

    ' A FedEx request as a store makes one: its account and the meter number subscribed for it,
    ' ground from New York to Beverly Hills (zone 7: 6.00 a box + 4.20/lb, 10% off)
    Private Shared Function FedExRequest() As FedEx.ShipRequest
        ' Company and Origin are the same ShipEntity object, so changing one changes the other.
        ' The subscription is sent after the account and company are set, and its meter number
        ' serves the later ship, track, close and delete requests.
        Dim r As New FedEx.ShipRequest
        r.FDXURL = WebAppSettings.FedExServiceURL
        r.FDXAccount = CInt(WebAppSettings.FedExAccountNumber)
        r.Company = New FedEx.ShipEntity
        r.Company.LoadFromAddress(Addr("10001", "US"))
        r.MeterNumber = r.SendFDXSubscriptionRequest().MeterNumber
        r.Origin = r.Company
        r.Destination = New FedEx.ShipEntity
        r.Destination.LoadFromAddress(Addr("90210", "US"))
        Return r
    End Function

    ''' <summary>
    ''' Adds one package per weight to whatever packages r already holds and sends them all; the
    ''' reply is an array of responses, one per package.
    ''' </summary>
    Private Shared Function FedExShip(ByVal r As FedEx.ShipRequest, ByVal ParamArray weights As Decimal()) As FedEx.ShipResponse()
        For Each w As Decimal In weights
            Dim p As New FedEx.Package
            p.Weight = w
            r.AddPackage(p)
        Next
        Return r.SendFDXShipRequest()
    End Function

    <Fact>
    Public Sub FedExSubscriptionGivesTheAccountsMeter()
        Using New WebRequestScope()
            Settings()
            Dim r As FedEx.ShipRequest = FedExRequest()
            ' The subscription returns the meter number configured for the account; account 0 gets
            ' an error message instead.
            Assert.Equal(CInt(WebAppSettings.FedExMeterNumber), r.MeterNumber)
            r.FDXAccount = 0
            Assert.Equal("Missing or invalid account number", r.SendFDXSubscriptionRequest().ErrorMessage)
        End Using
    End Sub

    <Fact>
    Public Sub FedExShipsEachPackageWithChargesAndLabel()
        Using New WebRequestScope()
            Settings()
            Dim r As FedEx.ShipRequest = FedExRequest()
            r.LabelType = FedEx.ShipRequest.LabelTypes.STANDARD
            ' Weights 3, 2 and 0. The first package's tracking number becomes the master number of
            ' the next, and the 2 lb charge is 14.40 less 10%: 12.96.
            Dim sent As FedEx.ShipResponse() = FedExShip(r, 3, 2, 0)
            Assert.NotEqual(sent(0).TrackingNumber, sent(1).TrackingNumber)
            Assert.Equal(sent(0).TrackingNumber, sent(1).MasterTrackingNumber)
            Assert.Equal({18.6D, 16.74D, 14.4D, 12.96D}, {sent(0).ListNetCharge, sent(0).DiscountNetCharge, sent(1).ListNetCharge, sent(1).DiscountNetCharge})
            Assert.True(sent(1).DeliveryDate > Date.Today)
            ' In the PNG file signature, bytes 1 to 3 are the letters PNG, after one leading byte.
            Assert.Equal("PNG", Text.Encoding.ASCII.GetString(sent(1).OutboundLabel, 1, 3))
            ' a failed package does not stop the others
            Assert.Equal({"", "Missing weight"}, {sent(1).ErrorMessage, sent(2).ErrorMessage})
            ' the next shipment from the same request has a master number of its own
            r.ClearPackages()
            sent = FedExShip(r, 3, 2)
            Assert.Equal({sent(0).TrackingNumber, sent(0).TrackingNumber}, {sent(0).MasterTrackingNumber, sent(1).MasterTrackingNumber})
        End Using
    End Sub

    <Fact>
    Public Sub FedExTracksAShipmentAndPagesItsPieces()
        Using New WebRequestScope()
            Settings()
            Dim r As FedEx.ShipRequest = FedExRequest()
            ' The tracking search by number reports the service, destination ZIP, weight, ship
            ' date and scans; the first scan's city, Port, is the origin address's city.
            Dim sent As FedEx.ShipResponse() = FedExShip(r, 3, 2)
            r.SearchType = FedEx.ShipRequest.SearchTypes.TrackingNumber
            r.SearchValue = sent(0).TrackingNumber
            Dim t As FedEx.ShipResponse = r.SendFDXTrackRequest()
            Assert.Equal({"FEDEXGROUND", "90210", "Picked up", "Port"}, {t.Service, t.DestPostalCode, t.ScanList(0).ScanDescription, t.ScanList(0).ScanCity})
            Assert.Equal({3D, Date.Today}, {t.WeightAmount, t.ShipDate})
            Assert.Equal(Date.Today, t.ScanList(0).ScanDate.Date)
            ' the master number finds both pieces, a page each: the last page is the second
            r.SearchType = FedEx.ShipRequest.SearchTypes.ExpressMPSMaster
            ' SearchValue is still sent(0)'s number, which is the master of both pieces.
            Assert.Equal(sent(1).TrackingNumber, r.SendFDXTrackRequest().TrackingNumber)
            ' A number never issued gets an error naming it.
            r.SearchValue = "1"
            Assert.Equal("Unknown tracking number 1", r.SendFDXTrackRequest().ErrorMessage)
        End Using
    End Sub

    <Fact>
    Public Sub FedExClosesTheDayWithItsManifest()
        Using New WebRequestScope()
            Settings()
            Dim r As FedEx.ShipRequest = FedExRequest()
            Dim number As String = FedExShip(r, 3)(0).TrackingNumber
            ' Closing produces a manifest named for the day, with one tab-separated line per
            ' shipment: tracking number, service, weight and destination ZIP. A second close finds
            ' nothing left to close.
            Dim closed As FedEx.ShipResponse = r.SendFDXCloseRequest()
            Assert.Equal("MANIFEST_" & Date.Today.ToString("yyyy-MM-dd") & ".txt", closed.ClosedFileNames(0))
            ' ClosedFiles(0) holds the manifest as bytes, decoded here as UTF-8.
            Assert.Contains(number & vbTab & "FEDEXGROUND" & vbTab & "3.0 LBS" & vbTab & "90210", Text.Encoding.UTF8.GetString(CType(closed.ClosedFiles(0), Byte())))
            Assert.StartsWith("No shipments to close", r.SendFDXCloseRequest().ErrorMessage)
        End Using
    End Sub

    <Fact>
    Public Sub FedExDeletesAShipmentOnce()
        Using New WebRequestScope()
            Settings()
            Dim r As FedEx.ShipRequest = FedExRequest()
            Dim number As String = FedExShip(r, 3)(0).TrackingNumber
            ' The first delete reports no error; the second gets code 6010 and an unknown tracking
            ' number message.
            Assert.Equal("", r.SendFDXDeleteRequest(number).ErrorMessage)
            Dim again As FedEx.ShipResponse = r.SendFDXDeleteRequest(number)
            Assert.Equal({"6010", "Unknown tracking number " & number}, {again.ErrorCode, again.ErrorMessage})
        End Using
    End Sub

    <Fact>
    Public Sub PackagesTheirItemsSizeAndStatus()
        Using New WebRequestScope()
            Settings()
            Dim o As Order = ShipOrder(Addr("90210", "US"))
            Dim p As Package = o.Packages(0)
            ' After the split, package 0 holds only the first line.
            Dim items As ArrayList = ShippingServices.Packages.GetItemsForPackage(p.ID)
            Assert.Single(items)
            Dim oi As OrderItem = CType(items(0), OrderItem)
            oi.Length = 10
            oi.Width = 4
            oi.Height = 3
            Assert.True(OrderServices.OrderItems.Update(oi))
            ' Qty 2 of 10 x 4 x 3 at 1.5 lb: length 10, width and height the root of 240 / 10
            ShippingServices.Packages.TotalPackageDimensions(p)
            ' 2 x 10 x 4 x 3 = 240. Keeping the length at 10 leaves 24 for width times height,
            ' split evenly as the root of 24 each; the weight is 2 x 1.5 = 3.
            Assert.Equal({10, Math.Sqrt(24), Math.Sqrt(24), 3}, {p.Length, p.Width, p.Height, p.Weight})
            ' The status follows the stored QtyShipped of the package's items: 0, 1 and then 2 of
            ' 2.
            Assert.Equal(PackageShippingStatus.Unshipped, ShippingServices.Packages.GetPackageShippingStatus(p))
            oi.QtyShipped = 1
            OrderServices.OrderItems.Update(oi)
            Assert.Equal(PackageShippingStatus.PartialShipment, ShippingServices.Packages.GetPackageShippingStatus(p))
            oi.QtyShipped = 2
            OrderServices.OrderItems.Update(oi)
            Assert.Equal(PackageShippingStatus.Shipped, ShippingServices.Packages.GetPackageShippingStatus(p))

            ' A package created on its own, with no order or items, whose fields round-trip
            ' through the store.
            Dim n As New Package
            n.DestinationAddress = Addr("K1A 0B1", "CA", "60")
            n.TrackingNumber = "1Z" & Guid.NewGuid.ToString("N").Substring(0, 8)
            n.ShipDate = New Date(2024, 5, 6)
            n.ShippingCost = 4.25D
            Assert.True(ShippingServices.Packages.CreateNew(n))
            Dim back As Package = ShippingServices.Packages.GetPackageByID(n.ID)
            Assert.Equal({n.TrackingNumber, "K1A 0B1", "60"}, {back.TrackingNumber, back.DestinationAddress.PostalCode, back.DestinationAddress.StateCode})
            Assert.Equal(New Date(2024, 5, 6), back.ShipDate.Date)
            Assert.Equal(4.25D, back.ShippingCost)
            back.Weight = 7.5
            Assert.True(ShippingServices.Packages.Update(back))
            Assert.Equal(7.5, ShippingServices.Packages.GetPackageByID(n.ID).Weight)
            Assert.Empty(ShippingServices.Packages.GetItemsForPackage(n.ID))
            Assert.True(ShippingServices.Packages.Delete(n.ID))
            ' A deleted package loads as an object with an empty tracking number, and a second
            ' delete returns False.
            Assert.Equal("", ShippingServices.Packages.GetPackageByID(n.ID).TrackingNumber)
            Assert.False(ShippingServices.Packages.Delete(n.ID))
        End Using
    End Sub

    <Fact>
    Public Sub TrackingLinksRegistrationAndTypeNames()
        Using New WebRequestScope()
            Settings()
            Dim app As HttpApplicationState = HttpContext.Current.Application
            ' Each carrier's URL setting prefixes the tracking number in an anchor that opens a
            ' new window.
            app("ShipURL_FedEx") = "https://fedex.example/t?n="
            app("ShipURL_UPS") = "https://ups.example/t?n="
            app("ShipURL_USPS") = "https://usps.example/t?n="
            Assert.Equal("<a href=""https://fedex.example/t?n=7946"" target=""_blank"">7946</a>", ShippingServices.GenerateTrackingLink("7946", Interfaces.ShippingMethodType.FedExGround))
            Assert.Contains("https://ups.example/t?n=1Z9""", ShippingServices.GenerateTrackingLink("1Z9", Interfaces.ShippingMethodType.UPSSecondDayAir))
            Assert.Contains("https://usps.example/t?n=94""", ShippingServices.GenerateTrackingLink("94", Interfaces.ShippingMethodType.USPostalServiceMedia))
            ' A type with no carrier URL gets back the bare number.
            Assert.Equal("X1", ShippingServices.GenerateTrackingLink("X1", CType(3, Interfaces.ShippingMethodType)))

            ' US Postal needs both user name and password to be non-empty. FedEx counts as
            ' registered from the loaded settings until the meter number is only a space, and UPS
            ' stops counting once the license is empty.
            app("Shipping_USPS_Username") = "user"
            app("Shipping_USPS_Password") = ""
            Assert.False(ShippingServices.IsUSPostalRegistered())
            app("Shipping_USPS_Password") = "pw"
            Assert.True(ShippingServices.IsUSPostalRegistered())
            Assert.True(ShippingServices.IsFedExRegistered())
            app("FedExMeterNumber") = " "
            Assert.False(ShippingServices.IsFedExRegistered())
            app("Shipping_UPS_License") = ""
            Assert.False(ShippingServices.IsUpsRegistered())

            ' GetShippingMethodTypeName gives a display name per type and Nothing for a value it
            ' does not know.
            Assert.Equal("BV - By Price", ShippingServices.GetShippingMethodTypeName(ShippingMethodType2.ByPrice))
            Assert.Equal("US Postal Service - Global Express Mail (EMS)", ShippingServices.GetShippingMethodTypeName(ShippingMethodType2.USPostalServiceGlobalExpress))
            Assert.Null(ShippingServices.GetShippingMethodTypeName(CType(999, ShippingMethodType2)))
        End Using
    End Sub
End Class
