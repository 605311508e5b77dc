Imports System.IO
Imports System.Web
Imports TorriTra.IXNOTRO.Core
Imports TorriTra.IXNOTRO.Core.Orders
Imports TorriTra.IXNOTRO.Core.Pipelines
Imports TorriTra.IXNOTRO.StandIns

' A plug-in of another kind in the processors' folder, which the loader passes over.
Public Class ForeignPlugIn
    Implements Interfaces.ITorriTraPlugin
    ''' <summary>
    ''' Shares the processor's component ID, so its ID alone does not set it apart from CCProcessor
    ''' in the folder; the terminal test still expects every call to reach CCProcessor.
    ''' </summary>
    Public Property ComponentID As String = CCProcessor.ID Implements Interfaces.ITorriTraPlugin.ComponentID
    Public Property AssemblyFileName As String Implements Interfaces.ITorriTraPlugin.AssemblyFileName
    ''' <summary>
    ''' Does nothing; no test here expects this plug-in to be configured or called.
    ''' </summary>
    Public Sub Configure(ByVal host As Object, ByVal settings As Interfaces.IConfigurationProvider) Implements Interfaces.ITorriTraPlugin.Configure
    End Sub
End Class

''' <summary>
''' Each payment test runs inside a WebRequestScope rooted at Site and calls Settings first. The
''' shared CCProcessor.Approve switch is turned on only through Approved or a Try/Finally, so a
''' failed assertion cannot leave later tests approving.
''' </summary>
Public Class PaymentTests

    ''' <summary>
    ''' The card the processor accepts while Approve is on. Its last four digits, 1111, recur in the
    ''' expected transaction IDs, and a number one digit off is used for declines.
    ''' </summary>
    Private Const Visa As String = "4111111111111111"

    ' A site folder holding the stand-in processor where the store looks for it.
    Private Shared ReadOnly Site As String = MakeSite()

    ''' <summary>
    ''' Runs once, when the class's shared fields initialize. The GUID in N format gives each run a
    ''' new folder, so neither copy below meets an existing file, which File.Copy would refuse.
    ''' </summary>
    Private Shared Function MakeSite() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "ixsite" & Guid.NewGuid.ToString("N"))
        Dim plugins As String = Path.Combine(dir, "plugins", "payment", "CCProcessors")
        Directory.CreateDirectory(plugins)
        File.Copy(GetType(CCProcessor).Assembly.Location, Path.Combine(plugins, "CCProcessorStandIn.dll"))
        File.Copy(GetType(ForeignPlugIn).Assembly.Location, Path.Combine(plugins, "Foreign.dll"))
        Return dir
    End Function

    ''' <summary>
    ''' Writes straight into HttpContext.Current.Application, so it must run inside a
    ''' WebRequestScope; outside one, HttpContext.Current is Nothing. ChargeAtCheckout is stored as
    ''' the string "1" or "0".
    ''' </summary>
    Friend Shared Sub Settings(ByVal chargeAtCheckout As Boolean)
        Dim app As HttpApplicationState = HttpContext.Current.Application
        app("CCProcessorID") = CCProcessor.ID
        app("ChargeAtCheckout") = If(chargeAtCheckout, "1", "0")
        app("AllowFreeOrders") = "0"
        app("MailServer") = "127.0.0.1"
        app("AdminOrderReceiptFrom") = "store@example.com"
        app("SiteName") = "Test Store"
        ' Splitting on the space yields seven setting names, each set to "0", so no fee, minimum
        ' or limit adds to or blocks the 20.00 order that NewOrder builds and asserts.
        For Each zero As String In "HandlingFee HandlingFeeType GiftWrapCharge OrderMinimumQuantity OrderMinimumAmount OrderLimitQuantity OrderLimitAmount".Split(" "c)
            app(zero) = "0"
        Next
    End Sub

    ' A stored order for 20.00 (one non-shipping line) paid by the given payment.
    Friend Shared Function NewOrder(ByVal op As OrderPayment, Optional ByVal productID As String = Nothing) As Order
        Dim o As Order = OrderServices.GetNewOrder()
        Dim oi As New OrderItem
        ' Callers that pass no product ID get a random P ID of 12 hex characters. The gift
        ' certificate test passes GIFTCERTIFICATE, so the line counts as a certificate purchase.
        oi.ProductID = If(productID, "P" & Guid.NewGuid.ToString("N").Substring(0, 12))
        oi.DisplayName = "Test item"
        oi.Qty = 2
        oi.SitePrice = 10D
        oi.AdjustedSitePrice = 10D
        oi.OriginalBasePrice = 10D
        ' NonShipping keeps shipping out of the total, leaving 2 x 10.00 = 20.00.
        oi.NonShipping = True
        oi.InventoryKey = "0"
        oi.OrderID = o.ID
        Assert.True(OrderServices.OrderItems.CreateNew(oi))
        ' Reloaded so that o carries the stored line before the address is set; the GrandTotal
        ' asserted after saving is worked from it.
        o = OrderServices.GetExistingOrder(o.ID)
        ' A unique e-mail address as user name; the terminal test reads it back as the terminal's
        ' EmailAddress.
        o.UserName = "pay" & Guid.NewGuid.ToString("N") & "@example.com"
        o.BillingAddress.FirstName = "Ann"
        o.BillingAddress.LastName = "Payer"
        o.BillingAddress.StreetLine1 = "1 Main St"
        o.BillingAddress.City = "Springfield"
        o.BillingAddress.StateName = "Illinois"
        o.BillingAddress.PostalCode = "62701"
        Assert.True(OrderServices.SaveOrder(o))
        Assert.Equal(20D, o.GrandTotal)
        ' Passing Nothing leaves the order with no payment method, as the terminal and paid-order
        ' tests need. The final reload returns the order with any payment just set.
        If op IsNot Nothing Then Assert.True(OrderServices.SetSinglePaymentMethodForOrder(op, o))
        Return OrderServices.GetExistingOrder(o.ID)
    End Function

    ''' <summary>
    ''' Turns approval on only for the call to f and back off in Finally, even when f throws. With
    ''' Approve off the processor declines, and the other tests rely on that default.
    ''' </summary>
    Private Shared Function Approved(ByVal f As Func(Of Boolean)) As Boolean
        CCProcessor.Approve = True
        Try
            Return f()
        Finally
            CCProcessor.Approve = False
        End Try
    End Function

    ''' <summary>
    ''' Month 12 with a year after this one keeps the card unexpired. The terminal test uses last
    ''' year instead to get an expiry decline.
    ''' </summary>
    Private Shared Function CardPayment(ByVal number As String, ByVal expYear As Integer) As OrderPayment
        Dim op As New OrderPayment
        op.PaymentMethod = Interfaces.PaymentMethod.CreditCard
        op.CreditCardNumber = number
        op.CreditCardExpMonth = 12
        op.CreditCardExpYear = expYear
        op.CreditCardHolder = "Ann Payer"
        op.CreditCardType = Interfaces.CreditCardType.Visa
        Return op
    End Function

    ''' <summary>
    ''' Drives one CreditCardTerminal through a decline, an authorize, the follow-up calls on an
    ''' earlier transaction ID, and two failing charges. CCProcessor, found in Site, answers every
    ''' call.
    ''' </summary>
    <Fact>
    Public Sub TerminalPassesEachCallToThePlugInFromTheSiteFolder()
        Using New WebRequestScope("", Site)
            Settings(True)
            Dim t As New Payment.CreditCardTerminal
            Dim o As Order = NewOrder(Nothing)
            ' Copies the order's billing address and user name onto the terminal: LastName,
            ' StateName as Region, and UserName as EmailAddress.
            t.PopulateAddressesFromOrder(o)
            Assert.Equal("Payer", t.LastName)
            Assert.Equal("Illinois", t.Region)
            Assert.Equal(o.UserName, t.EmailAddress)
            t.CreditCardNumber = Visa
            t.CreditCardExpirationYear = Date.Today.Year + 1
            t.Amount = 12.5D
            t.MerchantOrderNumber = "77"
            ' Approve is still off here, so the charge is declined with response code "2" and a
            ' message.
            Assert.False(t.Charge())
            Assert.Equal("2", t.ResponseCode)
            Assert.NotEqual("", t.ResponseMessage)
            CCProcessor.Approve = True
            Try
                ' The number and year are set again before every card call because the terminal
                ' clears the card number after a call, as checked below.
                t.CreditCardNumber = Visa
                t.CreditCardExpirationYear = Date.Today.Year + 1
                t.Amount = 12.5D
                Assert.True(t.Authorize())
                ' Worked from the inputs: A for authorize, merchant order number 77, the card's
                ' last four 1111, and 12.50 written as 1250.
                Assert.Equal("A77-1111-1250", t.ResponseTransactionID)
                Assert.Equal("", t.CreditCardNumber)
                ' PostAuthorize, Void and Refund succeed with the card number already cleared.
                ' Each answers with a letter prefix on OriginalTransactionID: PA, V and R.
                t.OriginalTransactionID = "A77-1111-1250"
                Assert.True(t.PostAuthorize())
                Assert.Equal("PA77-1111-1250", t.ResponseTransactionID)
                t.OriginalTransactionID = "X1"
                Assert.True(t.Void())
                Assert.Equal("VX1", t.ResponseTransactionID)
                t.OriginalTransactionID = "X2"
                Assert.True(t.Refund())
                Assert.Equal("RX2", t.ResponseTransactionID)
                ' One digit off the accepted card, so the charge fails even with approval on.
                t.CreditCardNumber = "4111111111111112"
                t.CreditCardExpirationYear = Date.Today.Year + 1
                Assert.False(t.Charge())
                t.CreditCardNumber = Visa
                ' Last year's expiry makes the charge fail with the same response code "2" as a
                ' decline.
                t.CreditCardExpirationYear = Date.Today.Year - 1
                Assert.False(t.Charge())
                Assert.Equal("2", t.ResponseCode)
            Finally
                CCProcessor.Approve = False
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' With ChargeAtCheckout on, the initial payment pipeline charges the whole 20.00. It records a
    ''' Settle payment whose ID is C, the order ID, 1111, and 2000 for 20.00.
    ''' </summary>
    <Fact>
    Public Sub InitialPaymentChargesACardAtCheckout()
        Using New WebRequestScope("", Site)
            Settings(True)
            Dim o As Order = NewOrder(CardPayment(Visa, Date.Today.Year + 1))
            ' The run happens inside the lambda, so the processor approves for its whole length.
            Assert.True(Approved(Function() ReceiveInitialOrderPaymentPipeline.Run(o).Result))
            o = OrderServices.GetExistingOrder(o.ID)
            Assert.Equal(OrderPaymentStatus.Charged, o.PaymentStatus)
            Dim settle As OrderPayment = Array.Find(o.Payments, Function(p) p.PaymentType = Interfaces.PaymentRecordType.Settle)
            Assert.Equal(20D, settle.Amount)
            Assert.Equal("C" & o.ID & "-1111-2000", settle.TransactionReferenceNumber)
        End Using
    End Sub

    ''' <summary>
    ''' Besides the checkout settings, the order-number settings and a receipt sender are set for
    ''' the receive-order pipeline. The run must give the order a completed number, charge the card
    ''' and not flag the order as a problem.
    ''' </summary>
    <Fact>
    Public Sub ReceivedOrderIsChargedToItsCard()
        Using New WebRequestScope("", Site)
            Settings(True)
            ' Each inner array is a setting name and its value.
            For Each setting As String() In New String()() {New String() {"LastOrderNumber", "1000"}, New String() {"OrderNumberStepLow", "1"}, New String() {"OrderNumberStepHigh", "1"}, New String() {"OrderReceiptFrom", "store@example.com"}}
                HttpContext.Current.Application(setting(0)) = setting(1)
            Next
            Dim o As Order = NewOrder(CardPayment(Visa, Date.Today.Year + 1))
            Assert.True(Approved(Function() ReceiveOrderPipeline.Run(o).Result))
            o = OrderServices.GetExistingOrder(o.ID)
            Assert.NotEqual("", o.CompletedOrderID)
            Assert.Equal(OrderPaymentStatus.Charged, o.PaymentStatus)
            Assert.NotEqual(OrderStatusCode.ProblemOrder, o.StatusCode)
        End Using
    End Sub

    ''' <summary>
    ''' With ChargeAtCheckout off the card is only authorized: exactly one payment record, of type
    ''' Authorize, with an A prefix instead of C.
    ''' </summary>
    <Fact>
    Public Sub InitialPaymentAuthorizesACardOnly()
        Using New WebRequestScope("", Site)
            Settings(False)
            Dim o As Order = NewOrder(CardPayment(Visa, Date.Today.Year + 1))
            Assert.True(Approved(Function() ReceiveInitialOrderPaymentPipeline.Run(o).Result))
            o = OrderServices.GetExistingOrder(o.ID)
            Assert.Equal(OrderPaymentStatus.Authorized, o.PaymentStatus)
            Assert.Equal(1, o.Payments.Length)
            Assert.Equal(Interfaces.PaymentRecordType.Authorize, o.Payments(0).PaymentType)
            Assert.Equal("A" & o.ID & "-1111-2000", o.Payments(0).TransactionReferenceNumber)
        End Using
    End Sub

    ''' <summary>
    ''' A declined card makes the run return False and leaves the order marked ProblemOrder with
    ''' PaymentError status.
    ''' </summary>
    <Fact>
    Public Sub InitialPaymentWithADeclinedCardMakesAProblemOrder()
        Using New WebRequestScope("", Site)
            Settings(True)
            Dim o As Order = NewOrder(CardPayment("4111111111111112", Date.Today.Year + 1))
            Assert.False(Approved(Function() ReceiveInitialOrderPaymentPipeline.Run(o).Result))
            o = OrderServices.GetExistingOrder(o.ID)
            Assert.Equal(OrderStatusCode.ProblemOrder, o.StatusCode)
            Assert.Equal(OrderPaymentStatus.PaymentError, o.PaymentStatus)
        End Using
    End Sub

    ''' <summary>
    ''' A purchase order is authorized without a card, so Approve is left off and the run still
    ''' succeeds.
    ''' </summary>
    <Fact>
    Public Sub InitialPaymentAuthorizesAnOfflineMethod()
        Using New WebRequestScope("", Site)
            Settings(True)
            Dim op As New OrderPayment
            op.PaymentMethod = Interfaces.PaymentMethod.PurchaseOrder
            op.PurchaseOrderNumber = "PO-1001"
            Dim o As Order = NewOrder(op)
            Assert.True(ReceiveInitialOrderPaymentPipeline.Run(o).Result)
            Assert.Equal(OrderPaymentStatus.Authorized, OrderServices.GetExistingOrder(o.ID).PaymentStatus)
        End Using
    End Sub

    ''' <summary>
    ''' Two certificate payments of 5.00 each: gc holds 15.00 and covers it, while small holds 1.00
    ''' and cannot. The run still succeeds, debits 5.00 from gc only, settles a single 5.00 payment
    ''' and leaves a note naming small's certificate ID.
    ''' </summary>
    <Fact>
    Public Sub InitialPaymentDebitsGiftCertificatesOnTheOrder()
        Using New WebRequestScope("", Site)
            Settings(True)
            Dim op As New OrderPayment
            op.PaymentMethod = Interfaces.PaymentMethod.Check
            Dim o As Order = NewOrder(op)
            Dim gc As Payment.GiftCertificate = PaymentServices.GiftCertificates.CreateNew(15D, 0)
            Dim small As Payment.GiftCertificate = PaymentServices.GiftCertificates.CreateNew(1D, 0)
            For Each c As Payment.GiftCertificate In New Payment.GiftCertificate() {gc, small}
                Dim gp As New OrderPayment
                gp.OrderID = o.ID
                gp.PaymentMethod = Interfaces.PaymentMethod.GiftCertificate
                gp.PaymentType = Interfaces.PaymentRecordType.Authorize
                gp.GiftCertificateNumber = c.CertificateID
                gp.Amount = 5D
                Assert.True(OrderServices.OrderPayments.CreateNew(gp))
            Next
            o = OrderServices.GetExistingOrder(o.ID)
            Assert.True(ReceiveInitialOrderPaymentPipeline.Run(o).Result)
            Assert.Equal(5D, PaymentServices.GiftCertificates.GetCertificate(gc.CertificateID).AmountUsed)
            Assert.Equal(0D, PaymentServices.GiftCertificates.GetCertificate(small.CertificateID).AmountUsed)
            o = OrderServices.GetExistingOrder(o.ID)
            Assert.Single(o.Payments, Function(p) p.PaymentType = Interfaces.PaymentRecordType.Settle AndAlso p.Amount = 5D)
            Assert.Contains(o.Notes, Function(n) n.Note.Contains(small.CertificateID))
        End Using
    End Sub

    ''' <summary>
    ''' The quantity-2 GIFTCERTIFICATE line yields two certificates of 10.00 each, and the line's
    ''' product ID becomes GIFTCERTIFICATEISSUED. Each certificate ID appears in exactly one file in
    ''' the mail folder, and a second run adds no more.
    ''' </summary>
    <Fact>
    Public Sub PaidOrderIssuesItsPurchasedGiftCertificates()
        Using New WebRequestScope("", Site)
            Settings(True)
            Dim o As Order = NewOrder(Nothing, "GIFTCERTIFICATE")
            ' The paid status is set only on the object handed to the pipeline; nothing saves it
            ' first.
            o.PaymentStatus = OrderPaymentStatus.Charged
            Assert.True(PostOrderPaidPipeline.Run(o).Result)
            Dim issued As DataTable = PaymentServices.GiftCertificates.SelectByOrderID(o.ID)
            Assert.Equal(2, issued.Rows.Count)
            Assert.Equal(10D, CDec(issued.Rows(0)("Amount")))
            Assert.Equal("GIFTCERTIFICATEISSUED", OrderServices.GetExistingOrder(o.ID).Items(0).ProductID)
            For Each row As DataRow In issued.Rows
                Assert.Single(CatalogItemsTests.MailFolder().GetFiles(), Function(f) File.ReadAllText(f.FullName).Contains(CStr(row("CertificateID"))))
            Next
            ' The result is ignored; only the certificate count after a rerun matters.
            PostOrderPaidPipeline.Run(o)
            Assert.Equal(2, PaymentServices.GiftCertificates.SelectByOrderID(o.ID).Rows.Count)
            ' with no mail server to take the mail, the run fails and says so on the order, and a
            ' second run issues no more
            HttpContext.Current.Application("MailServer") = "127.0.0.9"
            o = NewOrder(Nothing, "GIFTCERTIFICATE")
            o.PaymentStatus = OrderPaymentStatus.Charged
            ' Mail fails here, so the run returns False and notes the failure on the order.
            Assert.False(PostOrderPaidPipeline.Run(o).Result)
            Assert.Contains(OrderServices.GetExistingOrder(o.ID).Notes, Function(n) n.Note.StartsWith("Gift Certificate Generation Failed"))
            PostOrderPaidPipeline.Run(o)
            ' The failed run still stored two certificates, and the rerun does not add to them.
            Assert.Equal(2, PaymentServices.GiftCertificates.SelectByOrderID(o.ID).Rows.Count)
            ' Puts back the address Settings uses.
            HttpContext.Current.Application("MailServer") = "127.0.0.1"
        End Using
    End Sub

    ''' <summary>
    ''' Needs no WebRequestScope. The amount is raised to 30.00 and 20.00 used is accepted; 10.01 is
    ''' refused, one cent over the 10.00 left, and AmountUsed stays 20.00. A deleted certificate
    ''' loads with an empty CertificateID rather than Nothing, and updating it returns False.
    ''' </summary>
    <Fact>
    Public Sub GiftCertificatesAreKeptUsedAndDeleted()
        Dim gc As Payment.GiftCertificate = PaymentServices.GiftCertificates.CreateNew(25D, 0)
        gc.Amount = 30D
        Assert.True(PaymentServices.GiftCertificates.UpdateCertificate(gc))
        Assert.True(PaymentServices.GiftCertificates.UpdateAmountUsed(gc.CertificateID, 20D))
        Assert.False(PaymentServices.GiftCertificates.UpdateAmountUsed(gc.CertificateID, 10.01D))
        Dim loaded As Payment.GiftCertificate = PaymentServices.GiftCertificates.GetCertificate(gc.CertificateID)
        Assert.Equal(30D, loaded.Amount)
        Assert.Equal(20D, loaded.AmountUsed)
        Assert.True(PaymentServices.GiftCertificates.DeleteCertificate(gc.CertificateID))
        Assert.Equal("", PaymentServices.GiftCertificates.GetCertificate(gc.CertificateID).CertificateID)
        Assert.False(PaymentServices.GiftCertificates.UpdateCertificate(gc))
    End Sub

    ''' <summary>
    ''' Save returns the new ID, which must be positive. After the delete, Load returns False while
    ''' the ID constructor throws ArgumentException.
    ''' </summary>
    <Fact>
    Public Sub PaymentMethodsAndCardTypesAreKept()
        Dim m As New Payment.PaymentMethod
        m.Name = "Method " & Guid.NewGuid.ToString("N")
        m.ProcessorID = CCProcessor.ID
        Assert.True(m.Save() > 0)
        m.Name &= " renamed"
        Assert.True(m.Update())
        Dim loaded As New Payment.PaymentMethod(m.ID)
        Assert.Equal(m.Name, loaded.Name)
        Assert.Equal(CCProcessor.ID, loaded.ProcessorID)
        ' The name is built from hex digits and spaces only, so it holds no quote that would break
        ' the filter expression.
        Assert.Single(m.GetAllToDataTable().Select("Name = '" & m.Name & "'"))
        Assert.True(m.DeleteMethod(m.ID))
        Assert.False(New Payment.PaymentMethod().Load(m.ID))
        Assert.Throws(Of ArgumentException)(Function() New Payment.PaymentMethod(m.ID))

        Dim cards As New Payment.PaymentCards
        ' The card type table holds six rows. Card type 2 is switched off and back on, and the
        ' Finally restores it even when the check in between fails, since all tests share the
        ' table.
        Assert.Equal(6, cards.ToDataTable().Rows.Count)
        Try
            Assert.True(cards.UpdateMethod("2", "0"))
            Assert.Empty(cards.ActiveToDataTable().Select("ID = 2"))
        Finally
            Assert.True(cards.UpdateMethod("2", "1"))
        End Try
        Assert.Single(cards.ActiveToDataTable().Select("ID = 2"))
    End Sub

End Class
