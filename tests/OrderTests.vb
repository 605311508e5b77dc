Imports System.Web
Imports TorriTra.IXNOTRO.Core
Imports TorriTra.IXNOTRO.Core.Orders
Imports TorriTra.IXNOTRO.Core.Pipelines

Public Class OrderTests

    Private Shared Sub Setting(ByVal name As String, ByVal value As String)
        HttpContext.Current.Application(name) = value
    End Sub

    ' Settings as the store's table would hold them, read from the request's Application cache.
    Private Shared Sub StoreSettings()
        Setting("DisableStrictInventory", "1")
        Setting("SaveCartIDToCookie", "1")
        Setting("CartCookieName", "IXCart")
        Setting("CartCookieTime", "60")
        Setting("MailServer", "127.0.0.1")
        Setting("EmailMerchantFlag", "1")
        Setting("EmailMerchantAddress", "merchant@example.com")
        Setting("ContactEmail", "store@example.com")
        Setting("LastOrderNumber", "1000")
        Setting("OrderNumberStepLow", "1")
        Setting("OrderNumberStepHigh", "1")
        Setting("HandlingFee", "0")
        Setting("HandlingFeeType", "0")
        Setting("GiftWrapCharge", "0")
        Setting("OrderMinimumQuantity", "0")
        Setting("OrderMinimumAmount", "0")
        Setting("OrderLimitQuantity", "0")
        Setting("OrderLimitAmount", "0")
        Setting("OrderReceiptFrom", "store@example.com")
        Setting("AdminOrderReceiptFrom", "store@example.com")
        Setting("OrderUpdateFrom", "store@example.com")
    End Sub

    Private Shared Function NewItem(ByVal price As Decimal, ByVal qty As Integer) As OrderItem
        Dim p As New Catalog.Product
        p.ID = "T" & Guid.NewGuid.ToString("N").Substring(0, 12)
        p.ProductName = "Test " & p.ID
        p.SitePrice = price
        p.NonShipping = True
        CatalogServices.Products.CreateNewProduct(p)
        Dim oi As New OrderItem
        oi.ProductID = p.ID
        oi.DisplayName = p.ProductName
        oi.Qty = qty
        oi.SitePrice = price
        oi.AdjustedSitePrice = price
        oi.NonShipping = True
        oi.InventoryKey = "0"
        Return oi
    End Function

    Private Shared Function Buyer(ByVal email As String) As Contacts.Address
        Dim a As New Contacts.Address
        a.FirstName = "Ann"
        a.LastName = "Buyer"
        a.StreetLine1 = "1 Main St"
        a.City = "Springfield"
        a.StateName = "Ontario"
        a.PostalCode = "K1A 0B1"
        a.CountryCode = "en-CA"
        a.CountryName = "Canada"
        Return a
    End Function

    ' A cart of two lines (10 x 2, 5 x 1) paid by check, checked out and placed.
    Private Shared Function PlaceOrder(ByVal email As String) As Order
        Dim cart As Order = IXNOTRO2004Store.GetCurrentShoppingCart()
        Assert.True(OrderServices.AddItemToCart(NewItem(10D, 2), cart.ID))
        Assert.True(OrderServices.AddItemToCart(NewItem(5D, 1), cart.ID))
        cart = IXNOTRO2004Store.GetCurrentShoppingCart()
        Assert.Equal(2, cart.Items.Length)
        CartPipeline.Run(cart)
        Assert.Equal(25D, cart.SubTotal)
        Assert.Equal(25D, cart.GrandTotal)
        cart.UserName = email
        cart.BillingAddress = Buyer(email)
        Assert.True(OrderServices.SaveOrder(cart))
        Dim op As New OrderPayment
        op.PaymentMethod = Interfaces.PaymentMethod.Check
        op.CheckNumber = "123"
        Assert.True(OrderServices.SetSinglePaymentMethodForOrder(op, cart))
        cart = OrderServices.GetExistingOrder(cart.ID)
        Assert.True(CheckoutPipeline.Run(cart).ReadyForCheckout)
        Assert.True(ReceiveOrderPipeline.Run(cart).Result)
        IXNOTRO2004Store.ClearCurrentCartID()
        Return OrderServices.GetExistingOrder(cart.ID)
    End Function

    <Fact>
    Public Sub CartCheckoutAndReceiveOrder()
        Using New WebRequestScope()
            StoreSettings()
            Dim placed As Order = PlaceOrder("buyer" & Guid.NewGuid.ToString("N") & "@example.com")
            Assert.False(IXNOTRO2004Store.UserHasCart())
            Assert.Equal(OrderStatusCode.InProcess, placed.StatusCode)
            Assert.Equal(OrderPaymentStatus.Authorized, placed.PaymentStatus)
            Assert.True(CInt(placed.CompletedOrderID) > 1000)
            Assert.Equal(25D, placed.Payments(0).Amount)
            Assert.Contains(placed.Notes, Function(n) n.Note.StartsWith("Customer IP"))
            Assert.DoesNotContain(placed.Notes, Function(n) n.Note.StartsWith("Download Key Generation Failed"))
        End Using
    End Sub

    <Fact>
    Public Sub HistoryFindsBothOrdersOfABuyer()
        Using New WebRequestScope()
            StoreSettings()
            Dim email As String = "hist" & Guid.NewGuid.ToString("N") & "@example.com"
            Dim a As Order = PlaceOrder(email)
            Dim b As Order = PlaceOrder(email)
            Assert.Equal(2, OrderServices.OrderHistory.PowerSearch(email, 0, 0, Now.AddDays(-1), Now.AddDays(1)).Rows.Count)
            Dim all As DataTable = OrderServices.OrderHistory.OrderManagerSearch2(OrderSearchMode.All, OrderSearchDateRange.Last31Days)
            Assert.Equal(2, all.Select("ID IN (" & a.ID & "," & b.ID & ")").Length)
            Dim startDate, endDate As Date
            For Each d As OrderSearchDateRange In {OrderSearchDateRange.Last31Days, OrderSearchDateRange.Last60Days, OrderSearchDateRange.Last120Days}
                OrderServices.OrderHistory.SetDateRangeFromCurrentTime(startDate, endDate, d)
                Assert.Equal(TimeSpan.Zero, startDate.TimeOfDay)
                Assert.Equal(CInt(d.ToString.Substring(4, d.ToString.Length - 8)) - 1, (endDate.Date - startDate).Days)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ShipSeparatelyQuantityBecomesOneUnitLines()
        Using New WebRequestScope()
            StoreSettings()
            Dim o As Order = OrderServices.GetNewOrder()
            Assert.Equal(0, o.Payments.Length)
            Assert.Equal(0, o.Packages.Length)
            Dim oi As OrderItem = NewItem(4D, 3)
            oi.ShipSeparately = True
            Assert.True(OrderServices.AddItemToCart(oi, o.ID))
            o = OrderServices.GetExistingOrder(o.ID)
            Assert.Equal(3, o.Items.Length)
            Assert.All(o.Items, Sub(x) Assert.Equal(1, x.Qty))
        End Using
    End Sub

    <Fact>
    Public Sub PaidOrderWithNothingToShipIsCompleted()
        Using New WebRequestScope()
            StoreSettings()
            Dim o As Order = OrderServices.GetNewOrder()
            OrderServices.AddItemToCart(NewItem(3D, 1), o.ID)
            Assert.True(OrderServices.UpdateOrderStatus(o.ID, OrderStatusCode.InProcess))
            Assert.True(OrderServices.UpdateOrderPaymentStatus(o.ID, OrderPaymentStatus.Charged))
            Assert.True(OrderServices.EvaluateOrderCompleteStatus(o.ID))
            o = OrderServices.GetExistingOrder(o.ID)
            Assert.Equal(OrderStatusCode.Completed, o.StatusCode)
            Assert.Equal(OrderShippingStatus.FullyShipped, o.ShippingStatus)
            Assert.False(OrderServices.EvaluateOrderCompleteStatus(o.ID))
        End Using
    End Sub

    <Fact>
    Public Sub QuantityUnderTheMinimumIsRefused()
        Using New WebRequestScope()
            StoreSettings()
            Setting("OrderLimitQuantity", "100")
            Setting("OrderLimitAmount", "1000")
            Setting("OrderMinimumQuantity", "2")
            Dim o As Order = OrderServices.GetNewOrder()
            OrderServices.AddItemToCart(NewItem(3D, 1), o.ID)
            o = OrderServices.GetExistingOrder(o.ID)
            Dim msg As String = ""
            Assert.False(OrderServices.CheckOrderMinimumsAndMaximums(o, msg))
            Assert.Contains("minimum order quantity of 2", msg)
        End Using
    End Sub

    <Fact>
    Public Sub NotesCouponsAndPaymentsOfAnOrder()
        Using New WebRequestScope()
            StoreSettings()
            Dim o As Order = OrderServices.GetNewOrder()
            Dim n As New OrderNote
            n.OrderID = o.ID
            n.Note = "call first"
            Assert.True(OrderServices.OrderNotes.CreateNew(n))
            Assert.True(OrderServices.AddCouponToOrder("SAVE5", o.ID))
            Assert.True(OrderServices.AddCouponToOrder("FREESHIP", o.ID))
            Assert.True(OrderServices.RemoveCouponFromOrder("SAVE5", o.ID))
            Dim op As New OrderPayment
            op.OrderID = o.ID
            op.PaymentMethod = Interfaces.PaymentMethod.CreditCard
            op.CreditCardNumber = "4111111111111111"
            op.Amount = 12.5D
            Assert.True(OrderServices.OrderPayments.CreateNew(op))
            o = OrderServices.GetExistingOrder(o.ID)
            Assert.Equal({"FREESHIP"}, o.Coupons)
            Assert.Equal("call first", o.Notes(0).Note)
            Assert.Equal("4111111111111111", o.Payments(0).CreditCardNumber)
            op = OrderServices.OrderPayments.GetPaymentByID(o.Payments(0).ID)
            Assert.Equal("4111111111111111", op.CreditCardNumber)
            op.Amount = 20D
            Assert.True(OrderServices.OrderPayments.Update(op))
            Assert.Equal(20D, OrderServices.GetExistingOrder(o.ID).Payments(0).Amount)
            Assert.True(OrderServices.OrderPayments.Delete(op.ID))
            Assert.Equal(0, OrderServices.GetExistingOrder(o.ID).Payments.Length)
        End Using
    End Sub

    <Fact>
    Public Sub VoidAndDeleteOrder()
        Using New WebRequestScope()
            StoreSettings()
            Dim o As Order = OrderServices.GetNewOrder()
            OrderServices.AddItemToCart(NewItem(3D, 1), o.ID)
            Dim id As Integer = o.ID
            Assert.True(OrderServices.VoidOrder(id))
            o = OrderServices.GetExistingOrder(id)
            Assert.Equal(OrderStatusCode.Void, o.StatusCode)
            Assert.True(OrderServices.DeleteOrder(o))
            Assert.Null(OrderServices.GetExistingOrder(id))
        End Using
    End Sub

    <Fact>
    Public Sub PackagesForShippingItems()
        Using New WebRequestScope()
            StoreSettings()
            Dim o As Order = OrderServices.GetNewOrder()
            For Each oi As OrderItem In {NewItem(2D, 1), NewItem(3D, 2), NewItem(1D, 1)}
                oi.NonShipping = (oi.SitePrice = 1D)
                OrderServices.AddItemToCart(oi, o.ID)
            Next
            o = OrderServices.GetExistingOrder(o.ID)
            Assert.True(o.GeneratePackages())
            Assert.Equal(1, o.Packages.Length)
            Assert.Equal(2, o.GetShippingItems.Count)
            Assert.Equal(1, o.GetNonShippingItems.Count)
            Dim split As OrderItem = CType(o.GetShippingItems(0), OrderItem)
            Assert.True(o.SplitItemFromPackage(split, Buyer("")))
            o = OrderServices.GetExistingOrder(o.ID)
            Assert.Equal(2, o.Packages.Length)
            Assert.True(o.MergePackages())
            Assert.Equal(2, o.Packages.Length)
        End Using
    End Sub

    <Fact>
    Public Sub CleanUpOldCartsAndCardNumbers()
        Using New WebRequestScope()
            StoreSettings()
            Setting("CleanUpCCDays", "0")
            Dim user As String = "clean" & Guid.NewGuid.ToString("N")
            Dim keep As Order = OrderServices.GetNewOrder()
            Dim old As Order = OrderServices.GetNewOrder()
            For Each o As Order In {keep, old}
                o.UserName = user
                o.TimeOfOrder = Now.AddMinutes(-5)
                OrderServices.SaveOrder(o)
            Next
            OrderServices.OrderCleanUp.CleanUpOldCartsForUser(user, keep.ID)
            Assert.NotNull(OrderServices.GetExistingOrder(keep.ID))
            Assert.Null(OrderServices.GetExistingOrder(old.ID))

            Dim op As New OrderPayment
            op.OrderID = keep.ID
            op.CreditCardNumber = "4111111111111111"
            OrderServices.OrderPayments.CreateNew(op)
            OrderServices.UpdateOrderStatus(keep.ID, OrderStatusCode.Completed)
            OrderServices.UpdateOrderPaymentStatus(keep.ID, OrderPaymentStatus.Charged)
            OrderServices.OrderCleanUp.CleanUpCreditCardNumbers()
            Assert.Equal("000000000000000", OrderServices.GetExistingOrder(keep.ID).Payments(0).CreditCardNumber)
        End Using
    End Sub

    <Fact>
    Public Sub AddressRoundTripsAndCompares()
        Using New WebRequestScope()
            Dim a As Contacts.Address = Buyer("")
            Dim b As New Contacts.Address
            Assert.True(b.FromXml(a.ToXml()))
            Assert.True(ContactServices.Addresses.AreAddressesEqual(a, b))
            Assert.True(ContactServices.Addresses.Validate(b))
            b.CountryCode = "en-US"
            Assert.False(ContactServices.Addresses.Validate(b))
            Assert.Equal("Ann Buyer<br>1 Main St<br>Springfield, Ontario K1A 0B1<br>Canada<br>", ContactServices.Addresses.ToHtmlString(b))
            Assert.True(ContactServices.Addresses.Copy(a, b))
            Assert.True(ContactServices.Addresses.AreAddressesEqual(a, b))
            Assert.Equal("A Buyer..Sprin, Ontar K1A 0", ContactServices.Addresses.ToSummaryString(a))
            Dim book As New Contacts.AddressCollection
            book.Add(a)
            book.Add(New Contacts.Address)
            Dim back As New Contacts.AddressCollection
            Assert.True(back.FromXml(book.ToXml()))
            Assert.Equal(2, back.Count)
            Assert.Equal("Buyer", back(0).LastName)
        End Using
    End Sub

End Class
