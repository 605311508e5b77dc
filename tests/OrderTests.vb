Imports System.Web
Imports TorriTra.IXNOTRO.Core
Imports TorriTra.IXNOTRO.Core.Orders
Imports TorriTra.IXNOTRO.Core.Pipelines

Public Class OrderTests

    ''' <summary>
    ''' Writes straight into the request's Application state, which is where these settings are read
    ''' from. The value replaces whatever StoreSettings or an earlier call put there.
    ''' </summary>
    Friend Shared Sub Setting(ByVal name As String, ByVal value As String)
        HttpContext.Current.Application(name) = value
    End Sub

    ' Settings as the store's table would hold them, read from the request's Application cache.
    Friend Shared Sub StoreSettings()
        ' The settings are loaded first and the overrides are set after, so the values these tests
        ' depend on are the ones below. Tests that need other values call Setting after
        ' StoreSettings.
        WebAppSettings.Load()
        ' With strict inventory off, stock levels don't refuse cart lines.
        ' ARefusedLineTakesNoStock sets it back to "0".
        Setting("DisableStrictInventory", "1")
        Setting("SaveCartIDToCookie", "1")
        Setting("CartCookieName", "IXCart")
        Setting("CartCookieTime", "60")
        ' Mail goes to a local server, whose kept messages MailTo reads.
        Setting("MailServer", "127.0.0.1")
        Setting("EmailMerchantFlag", "1")
        Setting("EmailMerchantAddress", "merchant@example.com")
        Setting("ContactEmail", "store@example.com")
        ' The order numbers are expected to start above this: CartCheckoutAndReceiveOrder checks
        ' CompletedOrderID > 1000.
        Setting("LastOrderNumber", "1000")
        Setting("OrderNumberStepLow", "1")
        Setting("OrderNumberStepHigh", "1")
        ' The fees and charges are set to zero and the minimums and limits to "0", so the 10 x 2 +
        ' 5 x 1 cart keeps a grand total equal to its 25 subtotal.
        ' QuantityUnderTheMinimumIsRefused raises only the values it tests.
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

    ''' <summary>
    ''' Saves a new product and returns an unsaved cart line for it with the same price as SitePrice
    ''' and AdjustedSitePrice. The ID is "T" plus 12 hex characters of a new GUID, so every call
    ''' makes a distinct product.
    ''' </summary>
    Friend Shared Function NewItem(ByVal price As Decimal, ByVal qty As Integer) As OrderItem
        Dim p As New Catalog.Product
        p.ID = "T" & Guid.NewGuid.ToString("N").Substring(0, 12)
        p.ProductName = "Test " & p.ID
        p.SitePrice = price
        ' Product and line are both NonShipping, so orders built from NewItem need no shipping
        ' unless a test switches a line back.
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

    ''' <summary>
    ''' Returns a new address with fixed values each time. The checks of the address HTML and
    ''' summary strings and of the drop-ship notice's street line depend on these exact values.
    ''' </summary>
    Friend Shared Function Buyer(ByVal email As String) As Contacts.Address
        Dim a As New Contacts.Address
        a.FirstName = "Ann"
        a.LastName = "Buyer"
        a.StreetLine1 = "1 Main St"
        a.City = "Springfield"
        a.StateName = "Ontario"
        a.PostalCode = "K1A 0B1"
        ' AddressRoundTripsAndCompares expects this address to validate with this country code and
        ' to fail once it is changed.
        a.CountryCode = "en-CA"
        a.CountryName = "Canada"
        Return a
    End Function

    ' A cart of two lines (10 x 2, 5 x 1) paid by check, checked out and placed.
    Friend Shared Function PlaceOrder(ByVal email As String) As Order
        ' Gets the cart that belongs to the current request, creating one when there is none; the
        ' same cart is read again after the lines are added.
        Dim cart As Order = IXNOTRO2004Store.GetCurrentShoppingCart()
        Assert.True(OrderServices.AddItemToCart(NewItem(10D, 2), cart.ID))
        Assert.True(OrderServices.AddItemToCart(NewItem(5D, 1), cart.ID))
        ' Re-read so Items holds the two lines as stored and not the object fetched before the
        ' adds.
        cart = IXNOTRO2004Store.GetCurrentShoppingCart()
        Assert.Equal(2, cart.Items.Length)
        ' The cart pipeline fills in the totals: 10 x 2 + 5 x 1 = 25, with no fees, as
        ' StoreSettings set none.
        CartPipeline.Run(cart)
        Assert.Equal(25D, cart.SubTotal)
        Assert.Equal(25D, cart.GrandTotal)
        ' The user name is the e-mail, which the merchant notice quotes and which the history
        ' searches look orders up by.
        cart.UserName = email
        cart.BillingAddress = Buyer(email)
        Assert.True(OrderServices.SaveOrder(cart))
        Dim op As New OrderPayment
        op.PaymentMethod = Interfaces.PaymentMethod.Check
        op.CheckNumber = "123"
        ' The payment gets no amount here. CartCheckoutAndReceiveOrder later finds it at 25, the
        ' cart's total.
        Assert.True(OrderServices.SetSinglePaymentMethodForOrder(op, cart))
        ' Reloaded so the checkout sees the stored payment.
        cart = OrderServices.GetExistingOrder(cart.ID)
        ' Checkout must report the cart ready before ReceiveOrderPipeline places it. A failure at
        ' either step fails the calling test here.
        Assert.True(CheckoutPipeline.Run(cart).ReadyForCheckout)
        Assert.True(ReceiveOrderPipeline.Run(cart).Result)
        ' Clears the request's current cart ID so the placed order is no longer the shopper's
        ' cart; the test then expects UserHasCart to be False.
        IXNOTRO2004Store.ClearCurrentCartID()
        ' Returned fresh from the store, with the status, order number, payments and notes that
        ' placing set.
        Return OrderServices.GetExistingOrder(cart.ID)
    End Function

    <Fact>
    Public Sub CartCheckoutAndReceiveOrder()
        Using New WebRequestScope()
            StoreSettings()
            Dim placed As Order = PlaceOrder("buyer" & Guid.NewGuid.ToString("N") & "@example.com")
            Assert.False(IXNOTRO2004Store.UserHasCart())
            Assert.Equal(OrderStatusCode.InProcess, placed.StatusCode)
            ' A check payment leaves the order Authorized, not Charged. Charging takes a received
            ' payment, as in OrderMailTests.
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
            ' Both orders fall inside the one-day window on either side of now; the 0, 0 arguments
            ' are passed as shown.
            Assert.Equal(2, OrderServices.OrderHistory.PowerSearch(email, 0, 0, Now.AddDays(-1), Now.AddDays(1)).Rows.Count)
            Dim all As DataTable = OrderServices.OrderHistory.OrderManagerSearch2(OrderSearchMode.All, OrderSearchDateRange.Last31Days)
            ' Other orders exist in the shared store, so the rows are filtered to these two IDs
            ' before counting.
            Assert.Equal(2, all.Select("ID IN (" & a.ID & "," & b.ID & ")").Length)
            Dim startDate, endDate As Date
            For Each d As OrderSearchDateRange In {OrderSearchDateRange.Last31Days, OrderSearchDateRange.Last60Days, OrderSearchDateRange.Last120Days}
                OrderServices.OrderHistory.SetDateRangeFromCurrentTime(startDate, endDate, d)
                Assert.Equal(TimeSpan.Zero, startDate.TimeOfDay)
                ' The day count comes from the enum name: "Last31Days" has 10 characters,
                ' Substring(4, 10 - 8) gives "31", so the range is expected to span 30 days from
                ' the midnight start to the end's date. "Last120Days" gives "120" and 119.
                Assert.Equal(CInt(d.ToString.Substring(4, d.ToString.Length - 8)) - 1, (endDate.Date - startDate).Days)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ShipSeparatelyQuantityBecomesOneUnitLines()
        Using New WebRequestScope()
            StoreSettings()
            Dim o As Order = OrderServices.GetNewOrder()
            ' A new order has empty Payments and Packages arrays, not Nothing.
            Assert.Equal(0, o.Payments.Length)
            Assert.Equal(0, o.Packages.Length)
            Dim oi As OrderItem = NewItem(4D, 3)
            oi.ShipSeparately = True
            Assert.True(OrderServices.AddItemToCart(oi, o.ID))
            o = OrderServices.GetExistingOrder(o.ID)
            ' The quantity of 3 on a ShipSeparately line is expected to become three lines of
            ' quantity 1.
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
            ' A charged, in-process order whose only line is NonShipping is expected to become
            ' Completed and FullyShipped.
            Assert.True(OrderServices.EvaluateOrderCompleteStatus(o.ID))
            o = OrderServices.GetExistingOrder(o.ID)
            Assert.Equal(OrderStatusCode.Completed, o.StatusCode)
            Assert.Equal(OrderShippingStatus.FullyShipped, o.ShippingStatus)
            ' A second evaluation returns False once the order is already completed.
            Assert.False(OrderServices.EvaluateOrderCompleteStatus(o.ID))
        End Using
    End Sub

    <Fact>
    Public Sub QuantityUnderTheMinimumIsRefused()
        Using New WebRequestScope()
            StoreSettings()
            ' The limits are raised above the cart so that only the minimum quantity of 2 can
            ' fail; the one line of quantity 1 falls short.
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
    Public Sub ARefusedLineTakesNoStock()
        Using New WebRequestScope()
            StoreSettings()
            Setting("DisableStrictInventory", "0")
            ' The line has quantity 0. With strict inventory on and the product NotAvailable, the
            ' add is expected to be refused.
            Dim oi As OrderItem = NewItem(3D, 0)
            Dim p As Catalog.Product = CatalogServices.Products.GetProduct(oi.ProductID, True)
            p.InventoryNotAvailableStatus = Catalog.ProductInventoryStatus.NotAvailable
            p.InventoryAvailableQty = 5
            Assert.True(CatalogServices.Products.Update(p))
            Assert.False(OrderServices.AddItemToCart(oi, OrderServices.GetNewOrder().ID))
            ' The stock stays at 5, so the refused add took nothing from it.
            Assert.Equal(5, CatalogServices.Products.GetProduct(oi.ProductID, True).InventoryAvailableQty)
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
            ' Of the two coupons added, only FREESHIP is left after SAVE5 is removed.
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
            ' The card number is expected to come back unchanged, both through the order and
            ' through GetPaymentByID.
            Assert.Equal("4111111111111111", o.Payments(0).CreditCardNumber)
            op = OrderServices.OrderPayments.GetPaymentByID(o.Payments(0).ID)
            Assert.Equal("4111111111111111", op.CreditCardNumber)
            op.Amount = 20D
            Assert.True(OrderServices.OrderPayments.Update(op))
            Assert.Equal(20D, OrderServices.GetExistingOrder(o.ID).Payments(0).Amount)
            ' After the delete the order has no payments left, so the array is empty.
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
            ' GetExistingOrder returns Nothing for an ID that no longer exists.
            Assert.Null(OrderServices.GetExistingOrder(id))
        End Using
    End Sub

    <Fact>
    Public Sub PackagesForShippingItems()
        Using New WebRequestScope()
            StoreSettings()
            Dim o As Order = OrderServices.GetNewOrder()
            For Each oi As OrderItem In {NewItem(2D, 1), NewItem(3D, 2), NewItem(1D, 1)}
                ' Only the 1D line stays NonShipping; the 2D and 3D lines ship and go into the
                ' single generated package.
                oi.NonShipping = (oi.SitePrice = 1D)
                OrderServices.AddItemToCart(oi, o.ID)
            Next
            o = OrderServices.GetExistingOrder(o.ID)
            Assert.True(o.GeneratePackages())
            Assert.Equal(1, o.Packages.Length)
            Assert.Equal(2, o.GetShippingItems.Count)
            Assert.Equal(1, o.GetNonShippingItems.Count)
            Dim split As OrderItem = CType(o.GetShippingItems(0), OrderItem)
            ' Moving one shipping line to the fixed Buyer address gives it a package of its own,
            ' so the reloaded order has two.
            Assert.True(o.SplitItemFromPackage(split, Buyer("")))
            o = OrderServices.GetExistingOrder(o.ID)
            Assert.Equal(2, o.Packages.Length)
            Assert.True(o.MergePackages())
            ' MergePackages reports success, yet the test expects both packages to remain.
            Assert.Equal(2, o.Packages.Length)
        End Using
    End Sub

    <Fact>
    Public Sub CleanUpOldCartsAndCardNumbers()
        Using New WebRequestScope()
            StoreSettings()
            ' With zero days, card numbers of qualifying orders are expected to be cleared however
            ' recent they are.
            Setting("CleanUpCCDays", "0")
            Dim user As String = "clean" & Guid.NewGuid.ToString("N")
            Dim keep As Order = OrderServices.GetNewOrder()
            Dim old As Order = OrderServices.GetNewOrder()
            For Each o As Order In {keep, old}
                o.UserName = user
                ' Both carts are dated five minutes back and belong to a user name made fresh for
                ' this test.
                o.TimeOfOrder = Now.AddMinutes(-5)
                OrderServices.SaveOrder(o)
            Next
            ' Every other cart of the user is removed while the ID passed in is kept, as the two
            ' checks below show.
            OrderServices.OrderCleanUp.CleanUpOldCartsForUser(user, keep.ID)
            Assert.NotNull(OrderServices.GetExistingOrder(keep.ID))
            Assert.Null(OrderServices.GetExistingOrder(old.ID))

            Dim op As New OrderPayment
            op.OrderID = keep.ID
            op.CreditCardNumber = "4111111111111111"
            OrderServices.OrderPayments.CreateNew(op)
            ' The order is completed and charged before the card clean-up. The test expects its
            ' card number to be replaced by the zeros checked below.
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
            ' FromXml on a new address is expected to give one equal to the original.
            Assert.True(b.FromXml(a.ToXml()))
            Assert.True(ContactServices.Addresses.AreAddressesEqual(a, b))
            Assert.True(ContactServices.Addresses.Validate(b))
            b.CountryCode = "en-US"
            Assert.False(ContactServices.Addresses.Validate(b))
            Assert.Equal("Ann Buyer<br>1 Main St<br>Springfield, Ontario K1A 0B1<br>Canada<br>", ContactServices.Addresses.ToHtmlString(b))
            Assert.True(ContactServices.Addresses.Copy(a, b))
            Assert.True(ContactServices.Addresses.AreAddressesEqual(a, b))
            ' The summary is expected to shorten names and place parts as shown.
            Assert.Equal("A Buyer..Sprin, Ontar K1A 0", ContactServices.Addresses.ToSummaryString(a))
            Dim book As New Contacts.AddressCollection
            book.Add(a)
            book.Add(New Contacts.Address)
            Dim back As New Contacts.AddressCollection
            ' The empty second address also survives the round trip, so the count is 2.
            Assert.True(back.FromXml(book.ToXml()))
            Assert.Equal(2, back.Count)
            Assert.Equal("Buyer", back(0).LastName)
        End Using
    End Sub

    ' A browser that takes cookies (the request of a test has no user agent).
    Private Shared Sub AcceptCookies()
        ' The browser object is replaced with one whose capabilities table says cookies are
        ' supported.
        Dim b As New HttpBrowserCapabilities
        b.Capabilities = New Hashtable From {{"cookies", "true"}}
        HttpContext.Current.Request.Browser = b
    End Sub

    ' Visit 1 makes an anonymous cart; visit 2 finds it by its cookie, logs in with remember-me, attaches it and
    ' merges the user's older cart into it; visit 3 (no cookie) finds it as the user's last cart.
    <Fact>
    Public Sub VisitorCartFollowsSessionCookieAndLogin()
        Dim name As String = "vis" & Guid.NewGuid.ToString("N") & "@example.com"
        ' The user exists outside the request scopes, so all three visits log in to the same
        ' account.
        Dim u As Membership.UserAccount = MembershipServices.CreateUser(name, "pw1")
        ' Carries the anonymous cart's ID from the first request to the cookie of the second.
        Dim cartID As Integer
        Using New WebRequestScope()
            StoreSettings()
            AcceptCookies()
            Dim older As Order = OrderServices.GetNewOrder()
            older.UserID = u.ID
            older.UserName = name
            ' An older cart is stored under the user's ID, for the login to find and merge.
            OrderServices.SaveOrder(older)
            OrderServices.AddItemToCart(NewItem(5D, 1), older.ID)
            cartID = IXNOTRO2004Store.GetCurrentShoppingCart().ID
            OrderServices.AddItemToCart(NewItem(10D, 1), cartID)
            ' A second call in the same request returns the same cart, not a new one.
            Assert.Equal(cartID, IXNOTRO2004Store.GetCurrentShoppingCart().ID)
        End Using
        Using New WebRequestScope()
            StoreSettings()
            AcceptCookies()
            ' The cookie name matches CartCookieName from StoreSettings, holding the cart ID as
            ' text.
            HttpContext.Current.Request.Cookies.Add(New HttpCookie("IXCart", CStr(cartID)))
            Assert.True(IXNOTRO2004Store.UserHasCart())
            ' A wrong password throws, not just returning False.
            Assert.Throws(Of Membership.BVMembershipUserException)(Function() IXNOTRO2004Store.LoginUser(name, "pw2", True))
            ' Remember-me writes the user name into the user cookie, checked next.
            Assert.True(IXNOTRO2004Store.LoginUser(name, "pw1", True))
            Assert.Equal(name, HttpContext.Current.Response.Cookies(WebAppSettings.UserCookieName).Value)
            Dim cart As Order = IXNOTRO2004Store.GetCurrentShoppingCart()
            Assert.Equal(cartID, cart.ID)
            Assert.Equal(u.ID, cart.UserID)
            ' Two lines: the cart's own 10D line plus the older cart's 5D line merged into it.
            Assert.Equal(2, cart.Items.Length)
            ' One row only for these arguments; the search runs over a window of one day on either
            ' side of now.
            Assert.Equal(1, OrderServices.OrderHistory.PowerSearch(name, 1, 0, Now.AddDays(-1), Now.AddDays(1)).Rows.Count)
            Dim cu As Membership.UserAccount = IXNOTRO2004Store.GetCurrentUser()
            cu.FirstName = "Zed"
            IXNOTRO2004Store.UpdateCurrentUser(cu)
            Assert.Equal("Zed", MembershipServices.GetUser(name).FirstName)
        End Using
        Using New WebRequestScope()
            StoreSettings()
            ' No cart cookie is written or read here, so login must find the cart through the
            ' user.
            Setting("SaveCartIDToCookie", "0")
            Assert.True(IXNOTRO2004Store.LoginUser(name, "pw1", False))
            Assert.Equal(cartID, IXNOTRO2004Store.GetCurrentShoppingCart().ID)
            IXNOTRO2004Store.ClearCurrentCartID()
            ' After clearing, the session keeps -1 as the cart ID.
            Assert.Equal(-1, CInt(HttpContext.Current.Session("cartID")))
        End Using
    End Sub

    ' The example site started (its Global's Application_Start): a current Chrome browser gets the cart cookie.
    <Fact>
    Public Sub TheExampleSiteWritesTheCartCookieForACurrentBrowser()
        ' The browser capabilities provider is process-wide; it is kept here and put back in
        ' Finally so the site's start-up leaves no change for other tests.
        Dim defaultProvider As Configuration.HttpCapabilitiesProvider = Configuration.HttpCapabilitiesBase.BrowserCapabilitiesProvider
        Try
            ' A current desktop user agent, so the site's start-up settings decide whether the
            ' browser takes cookies.
            Using New WebRequestScope(userAgent:="Mozilla/5.0 (X11; Linux x86_64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/131.0.0.0 Safari/537.36")
                ExampleSite.Start()
                StoreSettings()
                Dim cart As Order = IXNOTRO2004Store.GetCurrentShoppingCart()
                ' The cart cookie is named IXCart and carries the cart's ID.
                Assert.Equal(CStr(cart.ID), HttpContext.Current.Response.Cookies.Get("IXCart").Value)
            End Using
        Finally
            Configuration.HttpCapabilitiesBase.BrowserCapabilitiesProvider = defaultProvider
        End Try
    End Sub

    ''' <summary>
    ''' A subclass of the example site's Global, so the test can call Application_Start itself on a
    ''' new instance.
    ''' </summary>
    Private Class ExampleSite
        Inherits StoreExample.Global

        Public Shared Sub Start()
            Call New ExampleSite().Application_Start(Nothing, EventArgs.Empty)
        End Sub
    End Class

    ' Not logged in: to the login page; logged in without the permission: to nopermission; with it: allowed.
    ' RunCheckout sends a cart without payment to the shipping and payment page and a ready one to confirmation.
    <Fact>
    Public Sub PagePermissionsAndRunCheckout()
        Dim name As String = "perm" & Guid.NewGuid.ToString("N") & "@example.com"
        MembershipServices.CreateUser(name, "pw1")
        Dim role As String = "R" & Guid.NewGuid.ToString("N")
        SecurityServices.Roles.CreateRole(role)
        SecurityServices.Roles.AddPermissionToRole(Security.RolePermission.AccessOrderArea, role)
        SecurityServices.Roles.AddUserToRole(name, role)
        Using New WebRequestScope()
            StoreSettings()
            ' Not logged in, so the page check redirects to the login page with a return URL.
            IXNOTRO2004Store.CheckThisPage(Security.RolePermission.AccessOrderArea)
            Assert.Contains("login.aspx?returnURL=", HttpContext.Current.Response.RedirectLocation)
        End Using
        Using New WebRequestScope()
            StoreSettings()
            IXNOTRO2004Store.LoginUser(name, "pw1", False)
            Assert.True(IXNOTRO2004Store.AuthorizeCurrentUser(Security.RolePermission.AccessOrderArea))
            ' Asking also for LoginToAdmin, which the role lacks, makes authorization fail.
            Assert.False(IXNOTRO2004Store.AuthorizeCurrentUser(Security.RolePermission.AccessOrderArea, Security.RolePermission.LoginToAdmin))
            IXNOTRO2004Store.CheckThisPage(Security.RolePermission.AccessOrderArea)
            Assert.Null(HttpContext.Current.Response.RedirectLocation)
            IXNOTRO2004Store.CheckThisPage(Security.RolePermission.LoginToAdmin)
            Assert.Contains("nopermission.aspx", HttpContext.Current.Response.RedirectLocation)
        End Using
        Using New WebRequestScope()
            StoreSettings()
            IXNOTRO2004Store.LoginUser(name, "pw1", False)
            Dim cart As Order = IXNOTRO2004Store.GetCurrentShoppingCart()
            OrderServices.AddItemToCart(NewItem(4D, 1), cart.ID)
            cart = OrderServices.GetExistingOrder(cart.ID)
            cart.BillingAddress = Buyer("")
            OrderServices.SaveOrder(cart)
            ' The cart has no payment yet, so checkout redirects to the shipping page.
            IXNOTRO2004Store.RunCheckout()
            Assert.EndsWith("Checkout_Shipping.aspx", HttpContext.Current.Response.RedirectLocation)
            Dim op As New OrderPayment
            op.PaymentMethod = Interfaces.PaymentMethod.Check
            ' A check payment on the same cart, after which checkout is expected to reach the
            ' confirmation page.
            OrderServices.SetSinglePaymentMethodForOrder(op, cart)
            IXNOTRO2004Store.RunCheckout()
            Assert.EndsWith("Checkout_Confirm.aspx", HttpContext.Current.Response.RedirectLocation)
        End Using
    End Sub

    ' Two lines of one product (2 and 3) become one line of 5 when the store merges cart items.
    <Fact>
    Public Sub IdenticalItemsAreMerged()
        Using New WebRequestScope()
            StoreSettings()
            Setting("MergeCartItems", "1")
            Dim o As Order = OrderServices.GetNewOrder()
            Dim oi As OrderItem = NewItem(2D, 2)
            ' The clone is the same product with a quantity of 3, added as a second line.
            Dim twin As OrderItem = CType(oi.Clone(), OrderItem)
            twin.Qty = 3
            OrderServices.AddItemToCart(oi, o.ID)
            OrderServices.AddItemToCart(twin, o.ID)
            o = OrderServices.GetExistingOrder(o.ID)
            ' The merge changes the order in memory and is also stored, since the stored order has
            ' one line of 2 + 3 = 5.
            OrderServices.MergeIdenticalItems(o)
            Assert.Equal(1, o.Items.Length)
            Assert.Equal(5, OrderServices.GetExistingOrder(o.ID).Items(0).Qty)
        End Using
    End Sub

    ' Two placed orders of one user, with a coupon and an affiliate, found by every history search.
    <Fact>
    Public Sub HistorySearchesAndTotals()
        Using New WebRequestScope()
            StoreSettings()
            ' The last order number grows with the clock, four per second elapsed, so the two new
            ' numbers lie past those of earlier runs and the number range below holds only these
            ' two orders.
            Setting("LastOrderNumber", CStr(CInt((Now - #1/1/2025#).TotalSeconds) * 4))
            Dim email As String = "rep" & Guid.NewGuid.ToString("N") & "@example.com"
            Dim u As Membership.UserAccount = MembershipServices.CreateUser(email, "pw1")
            Dim coupon As String = "C" & Guid.NewGuid.ToString("N").Substring(0, 10)
            ' A random affiliate ID, so the affiliate searches are expected to find only these two
            ' orders.
            Dim affiliate As Integer = New Random().Next(100000, 999999999)
            Dim placed As New Collections.Generic.List(Of Order)
            For i As Integer = 1 To 2
                Dim o As Order = PlaceOrder(email)
                o.UserID = u.ID
                o.AffiliateID = affiliate
                ' Saved without recalculation, so user and affiliate are stored while the 25 total
                ' stays as it was.
                OrderServices.SaveOrderWithoutCalculation(o)
                OrderServices.AddCouponToOrder(coupon, o.ID)
                placed.Add(o)
            Next
            Dim ids As String = "ID IN (" & placed(0).ID & "," & placed(1).ID & ")"
            Assert.Equal(2, OrderServices.OrderHistory.FindOrdersByCoupon(coupon).Rows.Count)
            ' Two orders of 25 each give 50.
            Assert.Equal(50.0, OrderServices.OrderHistory.OrderTotalByCoupon(coupon))
            Dim first As String = Today.AddDays(-1).ToString, last As String = Today.AddDays(1).ToString
            Assert.Equal(2, OrderServices.OrderHistory.FindOrdersByAffiliate(affiliate, "-1", first, last).Rows.Count)
            ' The "1" and "-1" arguments are expected to find one and two orders.
            Assert.Equal(1, OrderServices.OrderHistory.FindOrdersByAffiliate(affiliate, "1", first, last).Rows.Count)
            Assert.Equal(50D, OrderServices.OrderHistory.OrderTotalByAffiliate(affiliate, "-1", first, last))
            Assert.Equal(2, OrderServices.OrderHistory.GetOrdersForUser(u.ID).Rows.Count)
            Assert.Equal(2, OrderServices.OrderHistory.FindOrdersForDay(Today).Select(ids).Length)
            Dim month As DataTable = OrderServices.OrderHistory.GetMonthlyOrders(CStr(Today.Month), CStr(Today.Year))
            ' One row for each day of the month plus a final total row.
            Assert.Equal(Date.DaysInMonth(Today.Year, Today.Month) + 1, month.Rows.Count)
            ' Day 1 is row 0, so today's row is at Today.Day - 1.
            Assert.True(CInt(month.Rows(Today.Day - 1)("OrderCount")) >= 2)
            ' The sum of the day rows, leaving out the total row, must equal the total row's
            ' count.
            Assert.Equal(CInt(month.Compute("SUM(OrderCount)", "Date <> '<b>TOTAL</b>'")), CInt(month.Rows(month.Rows.Count - 1)("OrderCount")))
            Dim firstNo As Integer = CInt(placed(0).CompletedOrderID), lastNo As Integer = CInt(placed(1).CompletedOrderID)
            ' Starting one below the first number includes both orders.
            Assert.Equal(2, OrderServices.OrderHistory.FindOrdersAfterID(firstNo - 1).Tables(0).Select(ids).Length)
            Assert.Equal(2, OrderServices.OrderHistory.FindOrderRange(firstNo, lastNo).Tables(0).Rows.Count)
            Assert.Equal(2, OrderServices.FindUnpaidOrders().Select(ids).Length)
            Assert.Equal(2, OrderServices.FindUnshippedOrders().Select(ids).Length)
            OrderServices.UpdateOrderPaymentStatus(placed(0).ID, OrderPaymentStatus.Charged)
            OrderServices.UpdateOrderShippingStatus(placed(0).ID, OrderShippingStatus.FullyShipped)
            ' Once the first order is charged and fully shipped, each search finds only the
            ' second.
            Assert.Equal(1, OrderServices.FindUnpaidOrders().Select(ids).Length)
            Assert.Equal(1, OrderServices.FindUnshippedOrders().Select(ids).Length)
        End Using
    End Sub

End Class
