' Loads, creates, updates and deletes order payment records through DataFunctions, creating and
' disposing a data-access object within each call. Payment type, card type and payment method are
' stored as integers and cast back to their enums on load. CreateNew copies the generated ID onto
' the caller's payment. Update rewrites every stored field for an existing ID, and both
' OrderCleanUp.CleanUpCreditCardNumbers and OrderServices.UpdateMasterPaymentAuthorization rely on
' it to persist their changes.
Imports TorriTra.IXNOTRO.Core.Orders
Imports TorriTra.IXNOTRO.DataLayer

Partial Public NotInheritable Class OrderServices
    Public NotInheritable Class OrderPayments
        Private Sub New()
            'no public constructor
        End Sub
        ''' <summary>
        ''' Returns a new OrderPayment when no row exists, so callers check ID rather than Nothing.
        ''' Every mapped column is cast directly, so a NULL in any of them makes the load throw.
        ''' </summary>
        Public Shared Function GetPaymentByID(ByVal paymentID As Integer) As OrderPayment
            Dim result As New OrderPayment
            Dim dt As DataTable
            Dim df As DataFunctions

            df = New DataFunctions(WebAppSettings.ConnectionString)
            dt = df.OrderPayment_Load(paymentID)
            df.Dispose()
            df = Nothing

            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    result.ID = paymentID
                    result.Amount = CType(dt.Rows(0)("Amount"), Decimal)
                    result.AuditDateUTC = CType(dt.Rows(0)("AuditDate"), Date)
                    result.CheckNumber = CType(dt.Rows(0)("CheckNumber"), String)
                    result.CreditCardExpMonth = CType(dt.Rows(0)("CreditCardExpMonth"), Integer)
                    result.CreditCardExpYear = CType(dt.Rows(0)("CreditCardExpYear"), Integer)
                    result.CreditCardHolder = CType(dt.Rows(0)("CreditCardHolder"), String)
                    result.CreditCardNumber = CType(dt.Rows(0)("CreditCardNumber"), String)
                    ' The integer column is converted through Integer into the enum. A stored
                    ' number with no matching enum member still converts without error.
                    result.CreditCardType = CType(CType(dt.Rows(0)("CreditCardType"), Integer), Interfaces.CreditCardType)
                    result.GiftCertificateNumber = CType(dt.Rows(0)("GiftCertificateNumber"), String)
                    result.Note = CType(dt.Rows(0)("Note"), String)
                    result.OrderID = CType(dt.Rows(0)("OrderID"), Integer)
                    result.PaymentMethod = CType(CType(dt.Rows(0)("PaymentMethod"), Integer), Interfaces.PaymentMethod)
                    result.PaymentType = CType(CType(dt.Rows(0)("PaymentType"), Integer), Interfaces.PaymentRecordType)
                    result.TransactionReferenceNumber = CType(dt.Rows(0)("TransactionReferenceNumber"), String)
                    result.TransactionResponseCode = CType(dt.Rows(0)("TransactionResponseCode"), String)
                    result.PurchaseOrderNumber = CType(dt.Rows(0)("PurchaseOrderNumber"), String)
                End If
            End If
            dt = Nothing

            Return result
        End Function

        Public Shared Function CreateNew(ByRef op As OrderPayment) As Boolean
            Dim df As DataFunctions
            Dim i As Integer
            Dim Success As Boolean = False

            df = New DataFunctions(WebAppSettings.ConnectionString)

            i = 0
            Try
                ' The enums are cast to Integer for storage, matching the reverse casts in
                ' GetPaymentByID.
                i = df.OrderPayment_Save( _
                    op.AuditDateUTC, _
                    CType(op.PaymentType, Integer), _
                    op.Amount, _
                    op.CheckNumber, _
                    op.GiftCertificateNumber, _
                    op.CreditCardNumber, _
                    CType(op.CreditCardType, Integer), _
                    op.CreditCardExpMonth, _
                    op.CreditCardExpYear, _
                    op.CreditCardHolder, _
                    op.TransactionReferenceNumber, _
                    op.TransactionResponseCode, _
                    op.Note, _
                    CType(op.PaymentMethod, Integer), _
                    op.OrderID, _
                    op.PurchaseOrderNumber, _
                    op.AuthorizationOnly _
                    )
                ' Only a positive returned ID counts as created. Exceptions are swallowed and give
                ' False, with op.ID unchanged.
                If i > 0 Then
                    op.ID = i
                    Success = True
                End If
            Catch ex As Exception
            End Try

            df.Dispose()
            df = Nothing

            Return Success
        End Function

        Public Shared Function Update(ByRef op As OrderPayment) As Boolean
            Dim result As Boolean = False
            Dim df As DataFunctions

            df = New DataFunctions(WebAppSettings.ConnectionString)
            ' Rewrites all stored fields of record op.ID, including the card number and expiry.
            ' Exceptions from the data layer are not caught here.
            result = df.OrderPayment_Update( _
                op.ID, _
                op.AuditDateUTC, _
                CType(op.PaymentType, Integer), _
                op.Amount, _
                op.CheckNumber, _
                op.GiftCertificateNumber, _
                op.CreditCardNumber, _
                CType(op.CreditCardType, Integer), _
                op.CreditCardExpMonth, _
                op.CreditCardExpYear, _
                op.CreditCardHolder, _
                op.TransactionReferenceNumber, _
                op.TransactionResponseCode, _
                op.Note, _
                CType(op.PaymentMethod, Integer), _
                op.OrderID, _
                op.PurchaseOrderNumber, _
                op.AuthorizationOnly _
                )
            df.Dispose()
            df = Nothing

            Return result
        End Function

        Public Shared Function Delete(ByVal paymentID As Integer) As Boolean
            Dim result As Boolean = False
            Dim df As DataFunctions

            df = New DataFunctions(WebAppSettings.ConnectionString)
            ' Returns the data layer's result for the given ID; nothing else on the order is
            ' changed.
            result = df.OrderPayment_Delete(paymentID)
            df.Dispose()
            df = Nothing

            Return result
        End Function
    End Class
End Class
