Imports System.IO
Imports TorriTra.IXNOTRO.Core
Imports TorriTra.IXNOTRO.Core.Orders

Public Class OrderMailTests

    ' The messages the mail sink kept for one recipient (its Maildir is stubs/run/mail under the checkout).
    Private Shared Function MailTo(ByVal address As String) As String()
        Dim found As New Collections.Generic.List(Of String)
        For Each f As FileInfo In CatalogItemsTests.MailFolder().GetFiles()
            ' Only files written in the last ten minutes count, so mail left in the folder by
            ' earlier runs is skipped, while every message of this run that matches stays in the
            ' result.
            If f.LastWriteTime > Now.AddMinutes(-10) Then
                Dim text As String = File.ReadAllText(f.FullName)
                ' A message counts for a recipient when its text holds the header "To: <address>".
                ' Each test makes a fresh address from a new GUID, so the result holds only that
                ' test's mail.
                If text.Contains("To: <" & address & ">") Then found.Add(text)
            End If
        Next
        Return found.ToArray
    End Function

    ' Placing an order mails the customer's receipt and the merchant's copy; the payment that settles it
    ' changes its payment status and mails the status update.
    <Fact>
    Public Sub PlacedAndPaidOrderMails()
        Using New WebRequestScope()
            OrderTests.StoreSettings()
            OrderTests.Setting("AutoEmailStatusChanges", "1")
            Dim email As String = "mail" & Guid.NewGuid.ToString("N") & "@example.com"
            Dim o As Order = OrderTests.PlaceOrder(email)
            ' Assert.Single fails on zero or several messages and returns the one message, which
            ' the checks below search.
            Dim receipt As String = Assert.Single(MailTo(email))
            Assert.Contains("Order number: " & o.CompletedOrderID, receipt)
            Assert.Contains("2 x " & o.Items(0).DisplayName, receipt)
            Assert.Contains("Check 123", receipt)
            ' The currency format of the current culture must match the receipt's text for the 25
            ' total that PlaceOrder asserts.
            Assert.Contains("Grand total: " & String.Format("{0:c}", 25D), receipt)
            Assert.Contains("Payment status: Pending / Authorized", receipt)
            ' The merchant address is shared by every test, so the predicate picks out the single
            ' message about this order among them.
            Assert.Single(MailTo("merchant@example.com"), Function(m) m.Contains("New order " & o.CompletedOrderID & " from " & email))

            Dim op As New OrderPayment
            op.OrderID = o.ID
            op.PaymentMethod = Interfaces.PaymentMethod.Check
            op.PaymentType = Interfaces.PaymentRecordType.Received
            op.Amount = 25D
            OrderServices.OrderPayments.CreateNew(op)
            Assert.True(OrderServices.EvaluateOrderPaymentStatus(o.ID))
            ' PlaceOrder's lines come from NewItem, which marks them NonShipping, so the test
            ' expects the evaluation to set the order to FullyShipped with nothing sent.
            Assert.True(OrderServices.EvaluateOrderShippingStatus(o.ID))
            o = OrderServices.GetExistingOrder(o.ID)
            Assert.Equal(OrderPaymentStatus.Charged, o.PaymentStatus)
            Assert.Equal(OrderShippingStatus.FullyShipped, o.ShippingStatus)
            ' Contains rather than Single, since the receipt sent at placing also went to this
            ' address within the ten-minute window.
            Assert.Contains(MailTo(email), Function(m) m.Contains("Your order " & o.CompletedOrderID & " has been updated") AndAlso m.Contains("Payment status: Payment Received"))
            Assert.Equal("Paid/Partially Shipped", OrderServices.TranslateOrderCodesToFriendlyName(OrderStatusCode.InProcess, OrderPaymentStatus.Charged, OrderShippingStatus.PartiallyShipped))
            Assert.Equal("Problem Order", OrderServices.TranslateStatusCodeToString(OrderStatusCode.ProblemOrder))
            Assert.Equal("Purchase Order", OrderServices.TranslatePaymentMethodCodeToString(Interfaces.PaymentMethod.PurchaseOrder))
            Dim oi As New OrderItem
            oi.Qty = 5
            oi.QtyShipped = 2
            oi.QtyReturned = 1
            ' Five ordered with two shipped leaves 5 - 2 = 3 unshipped. The test expects the one
            ' returned item to be reported on its own and not taken from the unshipped count.
            Assert.Equal("2 Shipped, 3 Unshipped, 1 returned", OrderServices.TranslateOrderItemCodesToFriendlyName(oi))
        End Using
    End Sub

    ' A banned e-mail address makes a problem order: the merchant is told, the customer gets no receipt.
    <Fact>
    Public Sub BannedEmailMakesAProblemOrder()
        Using New WebRequestScope()
            OrderTests.StoreSettings()
            Dim email As String = "ban" & Guid.NewGuid.ToString("N") & "@example.com"
            ' The address is banned before the order is placed and removed right after placing, so
            ' only this order meets the ban.
            Assert.True(SecurityServices.Fraud.AddNewEmailAddress(email))
            Dim o As Order = OrderTests.PlaceOrder(email)
            SecurityServices.Fraud.DeleteEmailAddress(email)
            Assert.Equal(OrderStatusCode.ProblemOrder, o.StatusCode)
            Assert.Contains(o.Notes, Function(n) n.Note = "FRAUD CHECK: Failed Email Address Check - " & email)
            ' No receipt reaches the customer. The order is still reported to the merchant below.
            Assert.Empty(MailTo(email))
            Assert.Single(MailTo("merchant@example.com"), Function(m) m.Contains("New order " & o.CompletedOrderID & " from " & email))
        End Using
    End Sub

    ' An item the vendor ships goes to the vendor in a drop-ship notice, with the address it ships to.
    <Fact>
    Public Sub VendorGetsDropShipNotice()
        Using New WebRequestScope()
            OrderTests.StoreSettings()
            Dim v As New Contacts.Vendor
            v.DisplayName = "Vendor"
            v.EmailAddress = "vendor" & Guid.NewGuid.ToString("N") & "@example.com"
            Assert.True(ContactServices.Vendors.CreateNew(v))
            Dim oi As OrderItem = OrderTests.NewItem(7D, 3)
            ' NewItem marks lines NonShipping. This line is switched to shipping so
            ' GeneratePackages gives it a package.
            oi.NonShipping = False
            oi.DropShipMode = Interfaces.DropShipMode.VendorDropShipMode
            oi.DropShipAddressID = v.ID
            Dim o As Order = OrderServices.GetNewOrder()
            o.CompletedOrderID = "77"
            OrderServices.SaveOrder(o)
            OrderServices.AddItemToCart(oi, o.ID)
            ' A second, ordinary line of quantity 1 lets the test check that the notice leaves out
            ' items the vendor does not ship.
            OrderServices.AddItemToCart(OrderTests.NewItem(1D, 1), o.ID)
            o = OrderServices.GetExistingOrder(o.ID)
            o.GeneratePackages()
            ' The package destination is the fixed Buyer address, whose street line the notice is
            ' expected to show.
            o.Packages(0).DestinationAddress = OrderTests.Buyer("")
            ShippingServices.Packages.Update(o.Packages(0))
            ' The order is read again so the notice is built from the stored package with its
            ' destination.
            o = OrderServices.GetExistingOrder(o.ID)
            Assert.True(MailServices.SendDropShipperNotices(o))
            Dim notice As String = Assert.Single(MailTo(v.EmailAddress))
            Assert.Contains("items of order 77", notice)
            Assert.Contains("3 x " & oi.DisplayName, notice)
            Assert.DoesNotContain("1 x ", notice)
            Assert.Contains("1 Main St", notice)
            Assert.Contains(OrderServices.GetExistingOrder(o.ID).Notes, Function(n) n.Note.StartsWith("Drop shipper were sent"))
            ' An item not yet in a package still goes to the vendor, with no address.
            Array.Find(o.Items, Function(i) i.ProductID = oi.ProductID).PackageID = 0
            Assert.True(MailServices.SendDropShipperNotices(o))
            ' Two, because the first notice is still inside the ten-minute window that MailTo
            ' uses.
            Assert.Equal(2, MailTo(v.EmailAddress).Length)
        End Using
    End Sub

End Class
