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
        a.StateCode = "IL"
        a.PostalCode = "62701"
        a.CountryCode = "en-US"
        a.CountryName = "United States"
        Return a
    End Function

    <Fact>
    Public Sub CartCheckoutAndReceiveOrder()
        Using New WebRequestScope()
            StoreSettings()
            Dim cart As Order = IXNOTRO2004Store.GetCurrentShoppingCart()
            Assert.True(cart.ID > 0)
            Assert.True(IXNOTRO2004Store.UserHasCart())
            Assert.True(OrderServices.AddItemToCart(NewItem(10D, 2), cart.ID))
            Assert.True(OrderServices.AddItemToCart(NewItem(5D, 1), cart.ID))
            cart = IXNOTRO2004Store.GetCurrentShoppingCart()
            Assert.Equal(2, cart.Items.Length)
            CartPipeline.Run(cart)
            Assert.Equal(25D, cart.SubTotal)
            Assert.Equal(25D, cart.GrandTotal)

            Dim email As String = "buyer" & Guid.NewGuid.ToString("N") & "@example.com"
            cart.UserName = email
            cart.BillingAddress = Buyer(email)
            Assert.True(OrderServices.SaveOrder(cart))
            Dim op As New OrderPayment
            op.PaymentMethod = Interfaces.PaymentMethod.Check
            op.CheckNumber = "123"
            Assert.True(OrderServices.SetSinglePaymentMethodForOrder(op, cart))
            cart = OrderServices.GetExistingOrder(cart.ID)
            Dim r As OrderPipelineResponse = CheckoutPipeline.Run(cart)
            Assert.True(r.ReadyForCheckout)
            Assert.True(ReceiveOrderPipeline.Run(cart).Result)

            Dim placed As Order = OrderServices.GetExistingOrder(cart.ID)
            Assert.Equal(OrderStatusCode.InProcess, placed.StatusCode)
            Assert.Equal(OrderPaymentStatus.Authorized, placed.PaymentStatus)
            Assert.True(CInt(placed.CompletedOrderID) > 1000)
            Assert.Equal(25D, placed.Payments(0).Amount)
            Assert.Contains(placed.Notes, Function(n) n.Note.StartsWith("Customer IP"))
        End Using
    End Sub

End Class
