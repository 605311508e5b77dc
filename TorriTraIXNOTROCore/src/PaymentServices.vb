' Wraps gift certificate storage: each shared method opens a DataFunctions on the configured
' connection string, makes one data call and passes back the outcome. Certificates are created
' through CreateNew, read back with GetCertificate, changed by UpdateCertificate or
' UpdateAmountUsed, and removed by DeleteCertificate. GenerateGiftCertificatesForOrder ties this
' to orders: it calls CreateNew for each purchased unit, mails each number to the buyer, and saves
' the changed order line through OrderServices.
Imports TorriTra.IXNOTRO.DataLayer

Public NotInheritable Class PaymentServices

    ''' <summary>
    ''' The private constructor keeps PaymentServices from being instantiated; work goes through the
    ''' shared functions of the nested class.
    ''' </summary>
    Private Sub New()
    End Sub

    Public NotInheritable Class GiftCertificates

        ''' <summary>
        ''' Stores a new certificate keyed by a fresh GUID, with nothing used yet. If the save
        ''' fails, Nothing is returned.
        ''' </summary>
        Overloads Shared Function CreateNew(ByVal amount As Decimal, ByVal orderNumber As Integer) As Payment.GiftCertificate
            Dim result As New Payment.GiftCertificate
            ' The GUID string is both the certificate number mailed to the buyer and the key used
            ' by load, update and delete.
            result.CertificateID = System.Guid.NewGuid.ToString
            result.Amount = amount
            result.OrderNumber = orderNumber
            result.AmountUsed = 0
            Dim success As Boolean = False

            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            success = data.GiftCertificate_Save(result.CertificateID, result.Amount, result.OrderNumber, result.AmountUsed)
            data.Dispose()
            data = Nothing

            If success = True Then
                Return result
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Never returns Nothing: when the table is Nothing or has no rows, the result is a fresh
        ''' GiftCertificate with default values, so callers must check its fields to tell a missing
        ''' certificate from a found one.
        ''' </summary>
        Shared Function GetCertificate(ByVal certificateID As String) As Payment.GiftCertificate
            Dim result As New Payment.GiftCertificate

            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable = data.GiftCertificate_Load(certificateID)
            data.Dispose()
            data = Nothing

            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    ' Only the first row is read, and its Object values are assigned straight to
                    ' the typed properties through implicit conversion.
                    result.CertificateID = dt.Rows(0)("CertificateID")
                    result.AmountUsed = dt.Rows(0)("AmountUsed")
                    result.Amount = dt.Rows(0)("Amount")
                    result.OrderNumber = dt.Rows(0)("OrderNumber")
                End If
            End If
            dt = Nothing

            Return result
        End Function

        Shared Function DeleteCertificate(ByVal certificateID As String) As Boolean
            Dim result As Boolean = False
            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            result = data.GiftCertificate_Delete(certificateID)
            data.Dispose()
            data = Nothing
            Return result
        End Function

        ''' <summary>
        ''' gc is passed ByRef but only read; all four stored fields are written back in one call
        ''' keyed by CertificateID.
        ''' </summary>
        Shared Function UpdateCertificate(ByRef gc As Payment.GiftCertificate) As Boolean
            Dim result As Boolean = False
            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            result = data.GiftCertificate_Update(gc.CertificateID, gc.Amount, gc.OrderNumber, gc.AmountUsed)
            data.Dispose()
            data = Nothing
            Return result
        End Function

        ''' <summary>
        ''' Sends only the certificate ID and amount to the data layer, unlike UpdateCertificate,
        ''' which sends all four fields.
        ''' </summary>
        Shared Function UpdateAmountUsed(ByVal certificateID As String, ByVal amount As Decimal) As Boolean
            Dim result As Boolean = False
            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            result = data.GiftCertificate_UpdateAmountUsed(certificateID, amount)
            data.Dispose()
            data = Nothing
            Return result
        End Function

        ''' <summary>
        ''' Only charged orders get certificates. Each unit on a GIFTCERTIFICATE line becomes
        ''' its own certificate worth the line's SitePrice. For example, Qty 3 at 25.00 gives
        ''' three certificates of 25.00, each mailed to the order's UserName. The result is
        ''' False when a certificate's mail is not sent.
        ''' </summary>
        Shared Function GenerateGiftCertificatesForOrder(ByRef o As Orders.Order) As Boolean
            Dim result As Boolean = True


            ' Orders in any other payment status produce no certificates and return True; for
            ' charged orders, o.Items must not be Nothing.
            If o.PaymentStatus = Orders.OrderPaymentStatus.Charged Then
                For i As Integer = 0 To o.Items.Length - 1
                    Dim oi As Orders.OrderItem = o.Items(i)

                    If oi.ProductID = "GIFTCERTIFICATE" Then

                        ' A Qty of 0 or less skips this loop, so no certificate is made, but the
                        ' line is still saved below.
                        For x As Integer = 1 To oi.Qty
                            Dim gc As Payment.GiftCertificate = PaymentServices.GiftCertificates.CreateNew(oi.SitePrice, o.ID)
                            ' If CreateNew returns Nothing, no mail goes out, the result stays as
                            ' it was and the product ID is not renamed for that unit.
                            If gc IsNot Nothing Then
                                ' The renamed product ID keeps a repeat run from matching
                                ' this line again. It is set once a unit's certificate is stored.
                                oi.ProductID = "GIFTCERTIFICATEISSUED"

                                ' Send Email
                                Try
                                    ' A mail failure makes the result False. The stored
                                    ' certificate remains.
                                    Dim m As New System.Web.Mail.MailMessage
                                    m.From = WebAppSettings.AdminOrderReceiptFrom
                                    m.To = o.UserName
                                    m.Subject = "Gift Certificate From " & WebAppSettings.SiteName
                                    m.Body = "Gift Certificate Number: " & gc.CertificateID & System.Environment.NewLine
                                    m.Body &= "Amount: " & String.Format("{0:c}", gc.Amount) & System.Environment.NewLine
                                    m.Body &= System.Environment.NewLine & System.Environment.NewLine
                                    m.Body &= "Redeem at: " & WebAppSettings.SiteStandardRoot
                                    If Not MailServices.SendMail(m) Then result = False
                                Catch ex As Exception
                                    result = False
                                End Try
                            End If
                            gc = Nothing
                        Next

                        ' Saves the line once, after all its units are handled, whether or not any
                        ' certificate was stored.
                        OrderServices.OrderItems.Update(o.Items(i))

                    End If

                    oi = Nothing
                Next
            End If

            Return result
        End Function

        ''' <summary>
        ''' Returns the data layer's table as is; one order can hold several certificates, one per
        ''' purchased unit.
        ''' </summary>
        Shared Function SelectByOrderID(ByVal orderID As Integer) As System.Data.DataTable
            Dim result As DataTable = Nothing
            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            result = data.GiftCertificate_SelectByOrderID(orderID)
            data = Nothing
            Return result
        End Function

    End Class

End Class
