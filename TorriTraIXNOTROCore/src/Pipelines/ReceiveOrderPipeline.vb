' Turns a checked-out order into a received one. It makes sure the order has a completed order
' number, marks it in process, timestamps it and saves it. Only when that save succeeds does it go
' on to the audit notes, download keys, optional inventory deduction, initial payment pipeline,
' fraud check and emails. The response's Result reports only the save outcome; mail failures are
' logged and do not change it.
Namespace Pipelines

    Public NotInheritable Class ReceiveOrderPipeline

#Region " Class Methods "

        ''' <summary>
        ''' The private constructor keeps callers from creating instances, so Run is used through
        ''' the class name.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Runs the receive order pipeline which is used to save completed orders.
        ''' </summary>
        ''' <param name="o">Order object to process.</param>
        ''' <returns>Returns an OrderPipelineResponse object.</returns>
        ''' <remarks></remarks>
        Public Shared Function Run(ByRef o As Core.Orders.Order) As OrderPipelineResponse

            Dim opr As New OrderPipelineResponse
            Dim success As Boolean = False
            ' Make sure we have a Completed Order Number before we save the order to the
            ' data store.
            If o.CompletedOrderID.Trim.Length < 1 Then
                o.CompletedOrderID = CType(Core.Orders.OrderNumberGenerator.GenerateNewOrderNumber, String)
                o.Save()
            End If

            ' This is checked again because the generator's value may itself be blank; in that
            ' case nothing more is saved and Result comes back False.
            If o.CompletedOrderID.Trim.Length > 0 Then

                o.StatusCode = Core.Orders.OrderStatusCode.InProcess
                o.TimeOfOrder = DateTime.Now
                ' success is the return value of this Save, and every later step depends on it.
                success = o.Save()

                If success Then

                    ' HttpContext.Current is Nothing outside a web request, so the note with the
                    ' customer's IP, host and browser is written only for orders received in a
                    ' request. Each value is HTML-encoded because the parts are joined with <br>
                    ' tags.
                    If Not System.Web.HttpContext.Current Is Nothing Then
                        Dim auditNote As New Core.Orders.OrderNote()
                        auditNote.AuditDate = DateTime.Now
                        auditNote.Note = "Customer IP: " & System.Web.HttpUtility.HtmlEncode(System.Web.HttpContext.Current.Request.UserHostAddress)
                        auditNote.Note &= "<br> Customer Host: " & System.Web.HttpUtility.HtmlEncode(System.Web.HttpContext.Current.Request.UserHostName)
                        auditNote.Note &= "<br> Browser: " & System.Web.HttpUtility.HtmlEncode(System.Web.HttpContext.Current.Request.UserAgent)
                        auditNote.OrderID = o.ID
                        Core.OrderServices.OrderNotes.CreateNew(auditNote)
                    End If



                    ' Only a failed key generation leaves a trace, as an order note; a successful
                    ' one adds nothing.
                    If OrderServices.GenerateDownloadKeysForOrder(o) Then
                    Else
                        Dim auditNote As New Core.Orders.OrderNote()
                        auditNote.AuditDate = DateTime.Now
                        auditNote.Note = "Download Key Generation Failed for this Order!"
                        auditNote.OrderID = o.ID
                        Core.OrderServices.OrderNotes.CreateNew(auditNote)
                    End If

                    If WebAppSettings.DisableStrictInventory Then
                        Dim i As Integer = 0
                        ' This runs only when DisableStrictInventory is set, once per order line.
                        ' An InventoryKey of "0" sends the adjustment to the product's own stock,
                        ' and any other key sends it to that key's stock. The quantity is negated,
                        ' so an item with Qty 3 adjusts by -3.
                        For i = 0 To o.Items.Length - 1
                            ' Record inventory.
                            If o.Items(i).InventoryKey <> "0" Then
                                CatalogServices.ProductInventory.AdjustProductKeyInventory(o.Items(i).ProductID, o.Items(i).InventoryKey, -1 * o.Items(i).Qty)
                            Else
                                CatalogServices.ProductInventory.AdjustProductInventory(o.Items(i).ProductID, -1 * o.Items(i).Qty)
                            End If
                        Next
                    End If
                End If
            Else
                success = False
            End If

            If success Then
                ' The payment pipeline runs only after the order has been saved as in process.
                ReceiveInitialOrderPaymentPipeline.Run(o)
            End If

            ' Automatically send the customer a copy of the receipt.
            If success Then
                Dim suspicious As Boolean = False
                ' A suspicious order still gets its merchant email, but it skips the completion
                ' evaluation and the customer receipt.
                suspicious = Core.OrderServices.CouldOrderBeFraudulent(o)
                
                ' Update OrderCompleted flag
                If Not suspicious Then Core.OrderServices.EvaluateOrderCompleteStatus(o.ID)

                Try
                    If WebAppSettings.EmailMerchantFlag Then
                        Dim adminEmail As String = WebAppSettings.EmailMerchantAddress
                        ' Merchant addresses of 3 or fewer characters are skipped without a note
                        ' or a log entry.
                        If adminEmail.Length > 3 Then
                            ' This inner Try keeps a failed merchant email from stopping the
                            ' customer receipt and the drop-ship steps that follow.
                            Try
                                Core.MailServices.EmailOrder(o, Orders.OrderEmailType.AdminOrderReceipt, adminEmail)
                            Catch exAdminOrderReceipt As Exception
                                EventLog.LogEvent(exAdminOrderReceipt)
                            End Try
                        End If
                    End If

                    If Not suspicious Then MailServices.EmailOrder(o, Orders.OrderEmailType.OrderReceipt)

                    If WebAppSettings.EmailDropShipperOnAuthorization Then

                        ' Drop shipper notices go out only when the payment status is Authorized
                        ' at this point, which is after the payment pipeline above. A False return
                        ' from the send is recorded as an order note.
                        If (o.PaymentStatus = Core.Orders.OrderPaymentStatus.Authorized) Then
                            If Not Core.MailServices.SendDropShipperNotices(o) Then
                                Dim note As Core.Orders.OrderNote = New Core.Orders.OrderNote()
                                note.OrderID = o.ID
                                note.Note = "Drop shipper notices were not able to send correctly."
                                note.AuditDate = DateTime.Now
                                Core.OrderServices.OrderNotes.CreateNew(note)
                                note = Nothing
                            End If
                        End If
                    End If

                Catch exOrderReceipt As Exception

                    ' Any exception escaping the mail steps is logged and traced, and the rest of
                    ' that block is skipped, but Result is still set True below because the save
                    ' succeeded.
                    Core.EventLog.LogEvent(exOrderReceipt)
                    Diagnostics.Trace.Write("Error Sending Mail: " & exOrderReceipt.Message & " " & exOrderReceipt.StackTrace)

                End Try

                opr.Result = True

            Else
                opr.Result = False
            End If

            Return opr
        End Function

#End Region

    End Class

End Namespace
