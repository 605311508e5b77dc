' Deletes orders that a status search returns, and overwrites stored card details on other orders.
' Each routine asks OrderHistory.PowerSearch for a window that runs twenty years back from a
' cutoff, then walks the returned rows one by one. A failure on one row is logged through EventLog
' and the loop moves on, so one bad order does not stop the sweep. CleanUpOldCartsForUserByUserID
' turns a user ID into a user name and hands off to CleanUpOldCartsForUser, which
' OrderServices.GetLastCartIDForUser calls each time it finds a user's latest cart.
Imports TorriTra.IXNOTRO.Core.Orders

Partial Public NotInheritable Class OrderServices
    Public NotInheritable Class OrderCleanUp
        Private Sub New()
            'private constructor, no instantiation allowed
        End Sub

        Public Shared Sub CleanUpCarts()
            Dim d As Date = Now
            ' The cutoff is now minus CleanUpCartDays. With 30, the search covers orders from 20
            ' years and 30 days ago up to 30 days ago, so newer orders are left alone.
            d = d.AddDays(-1 * WebAppSettings.CleanUpCartDays)
            Dim dt As DataTable
            ' Status 1 and payment status 0 go to PowerSearch as given. A Nothing result skips the
            ' loop entirely.
            dt = OrderServices.OrderHistory.PowerSearch("", 1, 0, d.AddYears(-20), d)
            If dt IsNot Nothing Then
                Dim i As Integer
                For i = 0 To dt.Rows.Count - 1
                    Try
                        OrderServices.DeleteOrder(dt.Rows(i)("ID"))
                    Catch ex As Exception
                        ' add to event log, but otherwise continue cleanup on rest of carts
                        EventLog.LogEvent(ex)
                    End Try
                Next
            End If
            d = Nothing
        End Sub

        Public Shared Sub CleanUpOldCartsForUser(ByVal username As String, ByVal CurrentCartID As Integer)
            Dim d As Date = Now
            Dim dt As DataTable
            dt = OrderServices.OrderHistory.PowerSearch(username, 1, 0, d.AddYears(-20), d)
            If dt IsNot Nothing Then
                Dim i As Integer
                For i = 0 To dt.Rows.Count - 1
                    Try
                        ' Every matching order of the user except CurrentCartID is deleted. The
                        ' window ends at now, so no age limit applies here.
                        If dt.Rows(i)("id") <> CurrentCartID Then
                            OrderServices.DeleteOrder(dt.Rows(i)("ID"))
                        End If
                    Catch ex As Exception
                        ' add to event log, but otherwise continue cleanup on rest of carts
                        EventLog.LogEvent(ex)
                    End Try
                Next
            End If
            d = Nothing
        End Sub

        Public Shared Sub CleanUpOldCartsForUserByUserID(ByVal userID As Integer, ByVal CurrentCartID As Integer)
            Dim u As Membership.UserAccount
            u = MembershipServices.GetUserByID(userID)
            ' Only a found user with a positive ID is cleaned up; otherwise nothing happens.
            If u IsNot Nothing AndAlso u.ID > 0 Then
                CleanUpOldCartsForUser(u.UserName, CurrentCartID)
            End If
        End Sub

        Public Shared Sub CleanUpCreditCardNumbers()
            Dim d As Date = Now
            d = d.AddDays(-1 * WebAppSettings.CleanUpCCDays)
            Dim dt As DataTable
            ' Same window shape as CleanUpCarts, but it ends CleanUpCCDays ago, and status 3 and
            ' payment status 30 are passed through as given.
            dt = OrderServices.OrderHistory.PowerSearch("", 3, 30, d.AddYears(-20), d)
            If dt IsNot Nothing Then
                Dim i As Integer
                For i = 0 To dt.Rows.Count - 1
                    Try
                        Dim o As Order
                        o = OrderServices.GetExistingOrder(dt.Rows(i)("ID"))
                        If o IsNot Nothing Then
                            If o.Payments IsNot Nothing Then
                                Dim j As Integer
                                For j = 0 To o.Payments.Length - 1
                                    With o.Payments(j)
                                        ' Every payment on the order is overwritten with this
                                        ' fixed number and a January 1900 expiry, whatever its
                                        ' payment method. Each one is written back through
                                        ' OrderPayments.Update, whose result is not checked.
                                        .CreditCardNumber = "000000000000000"
                                        .CreditCardExpMonth = 1
                                        .CreditCardExpYear = 1900
                                    End With
                                    OrderServices.OrderPayments.Update(o.Payments(j))
                                Next
                            End If
                        End If
                        o = Nothing
                    Catch ex As Exception
                        ' add to event log, but otherwise continue cleanup on rest of CCs
                        EventLog.LogEvent(ex)
                    End Try
                Next
            End If
            d = Nothing
        End Sub
    End Class
End Class
