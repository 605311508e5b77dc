' Takes an order through its first payment step: it finds the order's payment record, marks
' offline and external methods as authorized, charges or authorizes a credit card depending on
' WebAppSettings.ChargeAtCheckout, and handles zero-total orders when free orders are allowed. A
' single paymentReceived flag carries the outcome from that step to the end, where gift
' certificate authorizations are debited and the order is saved. Charged orders then go on to
' PostOrderPaidPipeline, while orders with no received payment are saved as problem orders and the
' response's Result is set to False.
Namespace Pipelines

	''' <summary>
	''' Receives the initial payment for an order.
	''' </summary>
	''' <remarks>Charges or authorizes a credit card payment, marks other payment methods as authorized,
	''' and debits any gift certificates on the order once payment has been received.</remarks>
	Public NotInheritable Class ReceiveInitialOrderPaymentPipeline

		''' <summary>
		''' Private constructor so the class is used only through its shared methods.
		''' </summary>
		Private Sub New()
		End Sub

		''' <summary>
		''' Processes the order's payment method and updates the order's payment status.
		''' Orders without payment are marked as problem orders.
		''' </summary>
		''' <param name="o"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Shared Function Run(ByRef o As Orders.Order) As OrderPipelineResponse
			' Result starts True and is turned False only at the end, when no payment was
			' received; errors added along the way do not change it by themselves.
			Dim retVal As New OrderPipelineResponse
			retVal.Result = True
			Dim paymentReceived As Boolean = False
			Dim paymentMethodIndex As Integer = -1

			' A return of -1 means the order has no usable payment method and sends control to the
			' zero-total check below.
			paymentMethodIndex = OrderServices.FindPaymentMethodIndex(o)

			If paymentMethodIndex > -1 Then
                Select Case o.Payments(paymentMethodIndex).PaymentMethod
                    ' These methods take no money here; the order is simply marked Authorized and
                    ' counted as received, so its gift certificates are still debited later.
                    Case Interfaces.PaymentMethod.Check, Interfaces.PaymentMethod.Cash, Interfaces.PaymentMethod.PurchaseOrder, Interfaces.PaymentMethod.Telephone, Interfaces.PaymentMethod.Fax, Interfaces.PaymentMethod.Email, Interfaces.PaymentMethod.BVCheckout, Interfaces.PaymentMethod.GoogleCheckout, Interfaces.PaymentMethod.AmazonPayments, Interfaces.PaymentMethod.ClickandBuy, Interfaces.PaymentMethod.SiteCredit, Interfaces.PaymentMethod.Wire
                        o.PaymentStatus = Orders.OrderPaymentStatus.Authorized
                        paymentReceived = True
                    Case Interfaces.PaymentMethod.CreditCard
                        Dim p As Orders.OrderPayment = o.Payments(paymentMethodIndex)
                        Dim c As New Payment.CreditCardTerminal
                        c.PopulateAddressesFromOrder(o)
                        c.CreditCardType = p.CreditCardType
                        c.CreditCardNumber = p.CreditCardNumber
                        c.CreditCardExpirationMonth = p.CreditCardExpMonth
                        c.CreditCardExpirationYear = p.CreditCardExpYear
                        c.CreditCardHolderName = p.CreditCardHolder
                        ' The verification code is read from the session key "CVV" only when a web
                        ' request is in progress; outside a request it is not set on the terminal.
                        If System.Web.HttpContext.Current IsNot Nothing Then
                            c.CreditCardVerificationCode = CStr(System.Web.HttpContext.Current.Session("CVV"))
                        End If
                        c.OrderNumber = o.CompletedOrderID
                        c.MerchantOrderNumber = CStr(o.ID)
                        c.EmailAddress = o.UserName
                        ' The card is billed only for what gift certificates do not cover: a
                        ' GrandTotal of 100.00 with one authorized certificate of 30.00 gives
                        ' 70.00. Math.Round uses banker's rounding, so 70.125 becomes 70.12.
                        Dim tempPaymentTotal As Decimal
                        tempPaymentTotal = o.GrandTotal
                        tempPaymentTotal -= GetGiftCertificateTotalFromOrder(o)
                        c.Amount = Math.Round(tempPaymentTotal, 2)
                        ' This payment record mirrors what is sent to the terminal; it is stored
                        ' only if the charge or authorization succeeds.
                        Dim op As New Orders.OrderPayment
                        op.Amount = c.Amount
                        op.AuditDate = Date.Now
                        op.AuthorizationOnly = False
                        op.CreditCardExpMonth = c.CreditCardExpirationMonth
                        op.CreditCardExpYear = c.CreditCardExpirationYear
                        op.CreditCardHolder = c.CreditCardHolderName
                        op.CreditCardNumber = c.CreditCardNumber
                        op.CreditCardType = c.CreditCardType
                        op.OrderID = o.ID
                        op.PaymentMethod = Interfaces.PaymentMethod.CreditCard
                        ' When gift certificates cover the whole total and free orders are
                        ' allowed, the card is never contacted and the order counts as charged.
                        If c.Amount = 0 And WebAppSettings.AllowFreeOrders = True Then
                            o.PaymentStatus = Orders.OrderPaymentStatus.Charged
                            paymentReceived = True
                        Else
                            'Flag to charge at Checkout
                            Dim AuthorizationSucceeded As Boolean = False
                            ' ChargeAtCheckout chooses between a direct charge, stored as a Settle
                            ' record, and an authorization only, stored as an Authorize record.
                            If WebAppSettings.ChargeAtCheckout Then
                                paymentReceived = c.Charge()
                                op.PaymentType = Interfaces.PaymentRecordType.Settle
                                ' Gateway response details are copied into the record before
                                ' success is checked, so the stored note holds the response
                                ' message followed by the AVS code.
                                op.TransactionReferenceNumber = c.ResponseTransactionID
                                op.TransactionResponseCode = c.ResponseCode
                                op.Note = c.ResponseMessage
                                op.Note &= " AVS=" & c.AVSResponseCode
                                If paymentReceived Then
                                    OrderServices.OrderPayments.CreateNew(op)
                                    o.PaymentStatus = Orders.OrderPaymentStatus.Charged
                                    AddNote("PAYMENT: Card was automatically Charged.", o)
                                Else
                                    ' On failure the order gets a note with the gateway message,
                                    ' the response carries a PAYMENTERROR error and the status
                                    ' becomes PaymentError; paymentReceived stays False, so the
                                    ' order ends as a problem order.
                                    Dim tmpNote As String = "PAYMENT ERROR: Card charge failed."
                                    tmpNote &= c.ResponseMessage & " AVS=" & c.AVSResponseCode
                                    AddNote(tmpNote, o)
                                    retVal.AddError("PAYMENTERROR", c.ResponseMessage, True)
                                    o.PaymentStatus = Orders.OrderPaymentStatus.PaymentError
                                End If
                            Else
                                paymentReceived = c.Authorize
                                op.AuthorizationOnly = True
                                op.PaymentType = Interfaces.PaymentRecordType.Authorize
                                op.TransactionReferenceNumber = c.ResponseTransactionID
                                op.TransactionResponseCode = c.ResponseCode
                                op.Note = c.ResponseMessage
                                op.Note &= " AVS=" & c.AVSResponseCode
                                If paymentReceived Then
                                    ' A successful authorization goes through
                                    ' UpdateMasterPaymentAuthorization instead of CreateNew, and
                                    ' the status becomes Authorized, so PostOrderPaidPipeline is
                                    ' not run below.
                                    OrderServices.UpdateMasterPaymentAuthorization(op)
                                    o.PaymentStatus = Orders.OrderPaymentStatus.Authorized
                                    AddNote("PAYMENT: Card was automatically Authorized.", o)
                                Else
                                    Dim tmpNote As String = "PAYMENT ERROR: Card authorization failed."
                                    tmpNote &= c.ResponseMessage & " AVS=" & c.AVSResponseCode
                                    AddNote(tmpNote, o)
                                    retVal.AddError("PAYMENTERROR", c.ResponseMessage, True)
                                    o.PaymentStatus = Orders.OrderPaymentStatus.PaymentError
                                End If
                            End If
                        End If
                        p = Nothing
                    ' PayPal and gift certificate methods, like any unlisted method, set nothing
                    ' here; paymentReceived stays False and the order is saved as a problem order.
                    Case Interfaces.PaymentMethod.PayPal, Interfaces.PaymentMethod.GiftCertificate
                    Case Else
                End Select
			Else
                ' With no payment method, an order is accepted only when its GrandTotal is exactly
                ' zero and free orders are allowed; drop shipper notices are sent right away in
                ' that case.
                If CDbl(o.GrandTotal) = 0 And WebAppSettings.AllowFreeOrders = True Then
                    o.PaymentStatus = Orders.OrderPaymentStatus.Charged
                    AddNote("Card was automatically charged.", o)
                    paymentReceived = True
                    MailServices.SendDropShipperNotices(o)
                Else
                    o.PaymentStatus = Orders.OrderPaymentStatus.PaymentError
                    retVal.AddError("NOPAYMENT", "No payment method index was found for this order.", True)
                    AddNote("No payment method index was found for this order", o)
                End If
            End If

			' From here the outcome flag alone decides the order's fate, and gift certificate
			' debits happen only after some payment was received.
			If paymentReceived Then
                Dim j As Integer
                For j = 0 To o.Payments.Length - 1
                    Dim p As Orders.OrderPayment = o.Payments(j)
                    ' Only Authorize records paid by gift certificate are debited, the same
                    ' records GetGiftCertificateTotalFromOrder subtracted from the card amount.
                    If p.PaymentType = Interfaces.PaymentRecordType.Authorize And p.PaymentMethod = Interfaces.PaymentMethod.GiftCertificate Then
                        ' A successful debit is recorded as a matching Settle payment; a failed
                        ' one only leaves a note, and the order still continues as paid.
                        If PaymentServices.GiftCertificates.UpdateAmountUsed(o.Payments(j).GiftCertificateNumber, o.Payments(j).Amount) = True Then
                            Dim gcDebit As New Orders.OrderPayment
                            gcDebit.PaymentType = Interfaces.PaymentRecordType.Settle
                            gcDebit.Amount = p.Amount
                            gcDebit.PaymentMethod = Interfaces.PaymentMethod.GiftCertificate
                            gcDebit.AuditDate = Date.Now
                            gcDebit.OrderID = o.ID
                            OrderServices.OrderPayments.CreateNew(gcDebit)
                            gcDebit = Nothing
                        Else
                            'Log GC usage error apparently it had insufficient funds. debit resulted in negative bal
                            Dim errNoteGC As New Orders.OrderNote
                            errNoteGC.AuditDate = Date.Now
                            errNoteGC.Note = "Gift Certificate " & o.Payments(j).GiftCertificateNumber & " had insufficient funds."
                            errNoteGC.OrderID = o.ID
                            OrderServices.OrderNotes.CreateNew(errNoteGC)
                        End If
                    End If
                    p = Nothing
                Next
                ' The order is saved with its new payment status before PostOrderPaidPipeline
                ' runs, and only a Charged status starts that pipeline; Authorized orders stop
                ' here.
                o.Save()
                If o.PaymentStatus = Orders.OrderPaymentStatus.Charged Then
                    PostOrderPaidPipeline.Run(o)
                End If
            Else
                ' Every path that did not receive payment, including a failed card or an unhandled
                ' method, lands here.
                o.StatusCode = Orders.OrderStatusCode.ProblemOrder
                o.Save()
                retVal.Result = False
            End If
			Return retVal
		End Function

		''' <summary>
		''' Writes a timestamped note to the order's note list through OrderServices.
		''' </summary>
		Private Shared Sub AddNote(ByVal message As String, ByRef o As Orders.Order)
			Dim note As New Orders.OrderNote
			note.AuditDate = Date.Now
			note.Note = message
			note.OrderID = o.ID
			OrderServices.OrderNotes.CreateNew(note)
		End Sub

		''' <summary>
		''' Returns the total amount of any gift certificates on the order 
		''' </summary>
		Private Shared Function GetGiftCertificateTotalFromOrder(ByRef o As Orders.Order) As Decimal
            ' Sums the amounts of every Authorize record paid by gift certificate; an order with
            ' none returns 0, so the card is billed the full GrandTotal.
            Dim retVal As Decimal = 0

            Dim i As Integer
            For i = 0 To o.Payments.Length - 1
                Dim p As Orders.OrderPayment = o.Payments(i)
                If p.PaymentType = Interfaces.PaymentRecordType.Authorize And p.PaymentMethod = Interfaces.PaymentMethod.GiftCertificate Then
                    retVal += o.Payments(i).Amount
                End If
                p = Nothing
            Next
			Return retVal
		End Function

	End Class

End Namespace
