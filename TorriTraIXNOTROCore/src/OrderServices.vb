' Drives the order lifecycle on top of the Order object and the OrderItems, OrderPayments,
' OrderNotes, OrderHistory and OrderCleanUp helpers. It loads orders, adds cart lines while taking
' stock, deletes and voids orders with stock returned, merges carts, checks order limits, and
' recomputes payment, shipping and completion status. EvaluateOrderPaymentStatus and
' EvaluateOrderShippingStatus each reload the order, store a new status code and may send email.
' EvaluateOrderCompleteStatus then reads those stored codes to mark an order Completed. Stock
' moves in pairs: AddItemToCartWorker subtracts a line's Qty, and OrderItems.Delete with
' returnInventory or ReturnOrderItemsToInventory adds it back.
Option Strict On
Imports System.Net.Mail
Imports System.Web
Imports TorriTra.IXNOTRO.Core.Orders
Imports TorriTra.IXNOTRO.DataLayer

''' <summary>Provides methods for working with Orders.</summary>
Partial Public NotInheritable Class OrderServices

    Private Sub New()
        'private constructor, no instantiation allowed
    End Sub

    ''' <summary>Get a new, blank Order object.</summary>
    Public Shared Function GetNewOrder() As Order
        Dim bvNewOrder As New Orders.Order
        bvNewOrder.GenerateNewID()
        Return bvNewOrder
    End Function

    ''' <summary>Loads an existing Order object from the datastore using the Order ID.</summary>
    ''' <param name="orderID"></param>
    Public Shared Function GetExistingOrder(ByVal orderID As Integer) As Order
        Dim myOrder As New Orders.Order
        ' Returns Nothing whenever Load reports failure. The ID is passed as text because Load
        ' takes a string.
        If myOrder.Load(CStr(orderID)) Then
            Return myOrder
        Else
            myOrder = Nothing
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Gets the ID of the last shopping cart of the user
    ''' </summary>
    ''' <param name="userID">The unique identifier of the user</param>
    ''' <returns>the order ID of the cart, or -1 if none was found</returns>
    Public Shared Function GetLastCartIDForUser(ByVal userID As Integer) As Integer
        ' -1 is both the not-found value and the failure value.
        Dim result As Integer = -1

        Dim dataAccess = New DataFunctions(WebAppSettings.ConnectionString)
        Try
            Dim table = dataAccess.Order_GetLastCartForUser(userID)
            If table IsNot Nothing AndAlso table.Rows.Count > 0 Then
                result = CType(table.Rows(0)("ID"), Integer)
                ' Right now, every time we load a cart, let's take the opportunity
                ' to clean up any other old carts for this user.

                OrderServices.OrderCleanUp.CleanUpOldCartsForUserByUserID(userID, result)
            End If
            table = Nothing
        Catch ex As Exception
            ' Any failure, including one thrown by the cart cleanup, is logged and reported as -1,
            ' even if a cart ID had already been read.
            EventLog.LogEvent(ex)
            result = -1
        End Try

        dataAccess.Dispose()
        dataAccess = Nothing

        Return result
    End Function

    ''' <summary>
    ''' This function is DEPRECATED please use AddItemToCart()
    ''' </summary>
    Public Shared Function AddItemToOrder(ByVal itemToAdd As Orders.OrderItem, ByVal orderID As Integer) As Boolean
        Return AddItemToCart(itemToAdd, orderID)
    End Function

    ''' <summary>
    ''' This function adds an item to an Order and adjusts the inventory accordingly.
    ''' NOTE: The OrderID will be automatically set on the new OrderItem
    ''' </summary>
    ''' <param name="itemToAdd"></param>
    ''' <param name="orderID">Order to add the Item to</param>
    ''' <returns></returns>
    Public Shared Function AddItemToCart(ByVal itemToAdd As Orders.OrderItem, ByVal orderID As Integer) As Boolean
        Dim result As Boolean = False

        ' For Separate Shipment items, if qty was > 1, split the order item in individual order items
        If (itemToAdd.ShipSeparately) Then
            ' A ship-separately line with Qty above 1 is split into one-unit copies. For example,
            ' Qty 3 becomes three lines of Qty 1. The result is True only if every save and stock
            ' take succeeds, and lines already saved stay even if a later copy fails.
            If (itemToAdd.Qty > 1) Then
                Dim qty As Integer = itemToAdd.Qty
                ' Qty is set to 1 on the original before cloning so every copy carries one unit.
                ' The original itself is not saved in this branch.
                itemToAdd.Qty = 1
                result = True
                For i As Integer = 1 To qty
                    Dim newOrderItem As Orders.OrderItem = CType(itemToAdd.Clone(), Orders.OrderItem)
                    ' Each copy starts with no package and no order; the worker then sets OrderID
                    ' to the target order.
                    newOrderItem.PackageID = 0
                    newOrderItem.OrderID = 0
                    newOrderItem.ShipSeparately = True
                    ' And does not short-circuit, so the worker still runs for every copy after an
                    ' earlier failure.
                    result = AddItemToCartWorker(newOrderItem, orderID) And result
                Next
            Else ' Item n order is 1
                result = AddItemToCartWorker(itemToAdd, orderID)
            End If
        Else ' Not Split Shipping
            result = AddItemToCartWorker(itemToAdd, orderID)
        End If

        ' After any add, failed or not, the order's shipping methods are cleared, so shipping must
        ' be chosen again for the changed contents.
        Dim o As Order = GetExistingOrder(orderID)
        If (o IsNot Nothing) Then
            ShippingServices.ClearAllShippingMethodsFromOrder(o)
        End If
        Return result
    End Function

    ''' <summary>
    ''' An ID below 1 means a new line. The line is saved before stock is taken, so a False result
    ''' can still leave it on the order. With strict inventory on, stock drops by Qty for a saved line,
    ''' keyed unless InventoryKey is "0". Exceptions are logged and give False.
    ''' </summary>
    Private Shared Function AddItemToCartWorker(ByVal itemToAdd As Orders.OrderItem, ByVal orderID As Integer) As Boolean
        Dim success As Boolean = False

        Try
            ' OrderID is set on the caller's item before saving, so the caller sees it afterwards.
            itemToAdd.OrderID = orderID

            If itemToAdd.ID < 1 Then
                success = OrderItems.CreateNew(itemToAdd)
            Else
                success = OrderItems.Update(itemToAdd)
            End If

            ' For example, a saved line of Qty 2 with InventoryKey K calls
            ' AdjustProductKeyInventory with ProductID, K and -2.
            If success AndAlso Not (WebAppSettings.DisableStrictInventory) Then
                If (itemToAdd.InventoryKey <> "0") Then
                    If Not CatalogServices.ProductInventory.AdjustProductKeyInventory(itemToAdd.ProductID, itemToAdd.InventoryKey, -1 * itemToAdd.Qty) Then
                        success = False
                    End If
                Else
                    If Not CatalogServices.ProductInventory.AdjustProductInventory(itemToAdd.ProductID, -1 * itemToAdd.Qty) Then
                        success = False
                    End If
                End If
            End If
        Catch ex As Exception
            EventLog.LogEvent(ex)
        End Try

        Return success
    End Function

    ''''<summary>Delete an order. ByRef is used for o so it can be immediately set to nothing.</summary>
    Public Shared Function DeleteOrder(ByRef o As Order) As Boolean
        Dim result As Boolean = False
        Dim df As New DataFunctions(WebAppSettings.ConnectionString)

        ' A Nothing order skips all work and returns False.
        If o IsNot Nothing Then
            Try
                For i As Integer = 0 To o.Items.Length - 1
                    ' Lines of a Void order are deleted without returning stock; VoidOrder returns
                    ' stock before it sets Void, so stock is not added twice for orders voided
                    ' there. Otherwise stock is returned when the status code is above 1 or strict
                    ' inventory is on. If neither holds, the line is not deleted here.
                    If (o.StatusCode = OrderStatusCode.Void) Then
                        OrderItems.Delete(o.Items(i).ID, False)
                    ElseIf ((o.StatusCode > 1) Or (Not WebAppSettings.DisableStrictInventory)) Then
                        OrderItems.Delete(o.Items(i).ID, True)
                    End If
                Next
                ' Packages are deleted one by one before the order record itself.
                For i As Integer = 0 To o.Packages.Length - 1
                    ShippingServices.Packages.Delete(o.Packages(i).ID)
                Next

                ' Only a successful delete clears the caller's reference through ByRef; on failure
                ' o is kept. Exceptions go to Trace rather than to the event log.
                result = df.Order_Delete(o.ID)
                If result Then
                    o = Nothing
                End If
            Catch ex As Exception
                Trace.Write(ex.Message)
                result = False
            End Try
        End If
        df.Dispose()
        df = Nothing

        Return result
    End Function

    ''''<summary>Find and delete and order that matches the passed ID.</summary>
    Public Shared Function DeleteOrder(ByVal orderID As Integer) As Boolean
        Dim result As Boolean = False

        ' An order that cannot be loaded gives False without any data change.
        Dim o As Order = GetExistingOrder(orderID)
        If o IsNot Nothing Then
            Return DeleteOrder(o)
        End If

        Return result
    End Function

    ''''<summary>Set the status code of an order to Void. Also returns all items to inventory.</summary>
    ''''<param name="orderID">ID of the order to void.</param>
    Public Shared Function VoidOrder(ByVal orderID As Integer) As Boolean
        VoidOrder = False

        ' Status becomes Void only if returning stock reported success.
        ' ReturnOrderItemsToInventory gives False only when an exception occurs, so only that
        ' stops the void.
        If ReturnOrderItemsToInventory(orderID) Then
            VoidOrder = UpdateOrderStatus(orderID, OrderStatusCode.Void)
        End If

    End Function

    ''' <summary>
    ''' Empty carts, with total quantity 0, always pass. Otherwise the checks run in a fixed order,
    ''' and only the first failure sets errorMessage: quantity maximum, quantity minimum, subtotal
    ''' maximum, then subtotal minimum. For example, with a quantity limit of 10 and 12 units, the
    ''' quantity message is set and the subtotal checks are never reached. errorMessage is left
    ''' untouched when everything passes.
    ''' </summary>
    Public Shared Function CheckOrderMinimumsAndMaximums(ByRef o As Order, ByRef errorMessage As String) As Boolean
        ' Now Check Minimums
        Dim result As Boolean = True

        Dim total As Integer = 0
        Dim i As Integer = 0
        For Each oi As OrderItem In o.Items
            i += 1
            total += oi.Qty
        Next

        If total > 0 Then
            ' Max order quantity
            If total > WebAppSettings.OrderLimitQuantity Then
                errorMessage = "You have more than this store's limit of " & WebAppSettings.OrderLimitQuantity & " items in your cart. Please remove some before placing your order."
                result = False

                ' minimum order quantity  
            ElseIf total < WebAppSettings.OrderMinimumQuantity Then
                errorMessage = "This store has a minimum order quantity of " & WebAppSettings.OrderMinimumQuantity
                result = False

                ' Max order amount
            ElseIf o.SubTotal > WebAppSettings.OrderLimitAmount Then
                ' Return message
                errorMessage = "Your order total is greater than this store's limit of " & String.Format("{0:c}", WebAppSettings.OrderLimitAmount) & ". Please remove some items before checkout."
                result = False

                ' minimum order amount  
            ElseIf o.SubTotal < WebAppSettings.OrderMinimumAmount Then
                ' allow zero order subtotals
                If Not (o.SubTotal = 0 And WebAppSettings.AllowFreeOrders) Then
                    ' Return message
                    errorMessage = "This store has a minimum order amount of " & String.Format("{0:c}", WebAppSettings.OrderMinimumAmount)
                    result = False
                End If
            End If
        End If

        Return result
    End Function

    ''''<summary>Carries out calculations, then saves the order to the database.</summary>
    Public Shared Function SaveOrder(ByRef o As Order) As Boolean
        Return o.Save()
    End Function

    ''''<summary>Saves the order to the database WITHOUT calculating totals.</summary>
    Public Shared Function SaveOrderWithoutCalculation(ByRef o As Order) As Boolean
        Return o.SaveWithoutCalculate()
    End Function

    Public Shared Function GetOrderStatusCodes() As DataTable
        Dim df As DataFunctions

        df = New DataFunctions(WebAppSettings.ConnectionString)
        GetOrderStatusCodes = df.Orders_GetOrderStatusCodes()
        df.Dispose()
        df = Nothing

    End Function

    Public Shared Function AddCouponToOrder(ByVal couponCode As String, ByVal orderID As Integer) As Boolean
        Dim result As Boolean = False
        Dim df As DataFunctions

        df = New DataFunctions(WebAppSettings.ConnectionString)
        ' Passes the code and order straight to the data layer and returns its result.
        result = df.OrderCoupon_Add(couponCode, orderID)
        df.Dispose()
        df = Nothing

        Return result
    End Function

    Public Shared Function RemoveCouponFromOrder(ByVal couponCode As String, ByVal orderID As Integer) As Boolean
        Dim result As Boolean = False
        Dim df As DataFunctions

        df = New DataFunctions(WebAppSettings.ConnectionString)
        result = df.OrderCoupon_Remove(couponCode, orderID)
        df.Dispose()
        df = Nothing

        Return result
    End Function

    ''' <summary>
    ''' Sets the single payment method for the order ( removing any others )
    ''' </summary>
    ''' <param name="op">Order Payment to set as the lone active one on the order</param>
    ''' <param name="o">Order to set the payment on</param>
    ''' <returns></returns>
    Public Shared Function SetSinglePaymentMethodForOrder(ByRef op As OrderPayment, ByRef o As Order) As Boolean
        Dim result As Boolean = False
        Dim i As Integer

        ' CLEAN UP 
        ' Get rid of any existing payment records other than gift certificates
        ' Some can sneak in from the original creation of the object instance calling .Save()
        For i = 0 To o.Payments.Length - 1
            ' Only Payment-type records that are not gift certificates are removed, so gift
            ' certificate payments and other record types stay. The deletes act on the database
            ' only; o.Payments still holds the removed entries afterwards.
            If (o.Payments(i).PaymentType = Interfaces.PaymentRecordType.Payment) AndAlso Not (o.Payments(i).PaymentMethod = Interfaces.PaymentMethod.GiftCertificate) Then
                OrderServices.OrderPayments.Delete(o.Payments(i).ID)
            End If
        Next

        ' Now Add the new Payment
        op.OrderID = o.ID
        ' Success is the CreateNew result alone, even if an earlier delete failed.
        result = OrderServices.OrderPayments.CreateNew(op)

        Return result
    End Function

    ''' <summary>
    ''' Generate the download keys for an order based in its line items.
    ''' </summary>
    ''' <param name="o"></param>
    Public Shared Function GenerateDownloadKeysForOrder(ByRef o As Order) As Boolean
        Dim result As Boolean = True
        If o IsNot Nothing Then
            Try
                Dim i As Integer
                Dim dt As DataTable

                ' For each line, every downloadable file of its product gets a key under the
                ' order's DownloadKey. An exception stops the loop, is logged and gives False,
                ' leaving keys already created in place. A Nothing order also gives False.
                For i = 0 To o.Items.Length - 1
                    dt = New DataTable

                    ' Get a list of all files for each item in the order
                    dt = CatalogServices.Files.GetDownloadsForProduct(o.Items(i).ProductID)

                    ' For each one, create a set of keys
                    Dim j As Integer
                    For j = 0 To dt.Rows.Count - 1
                        CatalogServices.Files.CreateDownloadKey(o.DownloadKey, CStr(dt.Rows(j)("fileID")))
                    Next
                    dt = Nothing
                Next
            Catch ex As Exception
                EventLog.LogEvent(ex)
                result = False
            End Try
        Else
            result = False
        End If
        Return result
    End Function

    ''''<summary>Get all orders that have been placed but have not been paid for.</summary>
    Public Shared Function FindUnpaidOrders() As DataTable
        Dim df As DataFunctions
        Dim dt As DataTable

        df = New DataFunctions(WebAppSettings.ConnectionString)
        dt = df.Orders_FindUnpaid
        df.Dispose()
        df = Nothing
        Return dt
    End Function

    ''''<summary>Get all orders that have not yet been shipped.</summary>
    Public Shared Function FindUnshippedOrders() As DataTable
        Dim fdbc As DataFunctions
        Dim dt As DataTable

        fdbc = New DataFunctions(WebAppSettings.ConnectionString)
        dt = fdbc.Orders_FindUnshipped
        fdbc.Dispose()
        fdbc = Nothing
        Return dt

    End Function

    ''' <summary>
    ''' Folds every other order found for the user into toOrderID. For each source order, its
    ''' billing address is copied while the target's billing address fails validation, its lines are
    ''' re-pointed to the target, its packages are moved, and the source order is then deleted.
    ''' Errors are logged per source order, so the remaining orders still merge.
    ''' </summary>
    Public Shared Sub MergeCarts(ByVal username As String, ByVal toOrderID As Integer)
        Dim d As Date
        Dim fro As Order
        Dim t As Order = GetExistingOrder(toOrderID)

        d = Now

        Dim dt As DataTable
        ' Same twenty-year search as the cart cleanup, with status 1 and payment status 0, ending
        ' now.
        dt = OrderServices.OrderHistory.PowerSearch(username, 1, 0, d.AddYears(-20), d)

        If dt IsNot Nothing Then
            Dim i As Integer
            For i = 0 To dt.Rows.Count - 1
                Try
                    If CType(dt.Rows(i)("id"), Integer) <> toOrderID Then
                        fro = GetExistingOrder(CType(dt.Rows(i)("id"), Integer))
                        If fro IsNot Nothing Then
                            ' Copy User Billing Address To Cart
                            If Not ContactServices.Addresses.Validate(t.BillingAddress) Then
                                ' The target is saved straight after the copy. Once its address
                                ' validates, later source orders no longer overwrite it.
                                ContactServices.Addresses.Copy(fro.BillingAddress, t.BillingAddress)
                                SaveOrder(t)
                            End If

                            If (fro.ItemCount > 0) Then
                                ' move line items from fro to t
                                If (fro.Items IsNot Nothing) Then
                                    For j As Integer = 0 To fro.Items.Length - 1
                                        ' Lines move by changing OrderID and updating each row in
                                        ' place, so they keep their own IDs.
                                        fro.Items(j).OrderID = toOrderID
                                        OrderServices.OrderItems.Update(fro.Items(j))
                                    Next
                                End If
                            End If

                            ' Get rid of fro
                            If (fro.Packages IsNot Nothing) Then
                                For j As Integer = 0 To fro.Packages.Length - 1
                                    ' Each package is detached from the source and attached to the
                                    ' target before the source order is deleted.
                                    ShippingServices.Packages.RemovePackageFromOrder(fro.ID, fro.Packages(j))
                                    ShippingServices.Packages.AddPackageToOrder(toOrderID, fro.Packages(j))
                                Next
                            End If
                        End If

                        ' The source is deleted by ID even when it could not be loaded above.
                        OrderServices.DeleteOrder(CType(dt.Rows(i)("ID"), Integer))
                        fro = Nothing
                    End If
                Catch ex As Exception
                    EventLog.LogEvent(ex)
                End Try
            Next
        End If

        d = Nothing
    End Sub

    ''' <summary>
    ''' Returns the index of the last Payment-type record that is not a gift certificate, or -1 when
    ''' there is none. For example, payments [gift certificate, card, card] give 2.
    ''' </summary>
    Public Shared Function FindPaymentMethodIndex(ByRef o As Order) As Integer
        Dim result As Integer = -1
        Dim i As Integer
        For i = 0 To o.Payments.Length - 1
            If ((o.Payments(i).PaymentType = Interfaces.PaymentRecordType.Payment) And (o.Payments(i).PaymentMethod <> Interfaces.PaymentMethod.GiftCertificate)) Then
                result = i
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Status codes not listed give an empty string.
    ''' </summary>
    Public Shared Function TranslateStatusCodeToString(ByVal s As OrderStatusCode) As String
        Dim result As String = ""
        Select Case s
            Case OrderStatusCode.Canceled
                result = "Canceled"
            Case OrderStatusCode.Completed
                result = "Completed"
            Case OrderStatusCode.InProcess
                result = "In Process"
            Case OrderStatusCode.ProblemOrder
                result = "Problem Order"
            Case OrderStatusCode.OnHold
                result = "On Hold"
            Case OrderStatusCode.ShoppingCart
                result = "Shopping Cart"
            Case OrderStatusCode.Void
                result = "Voided"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Payment statuses not listed give an empty string.
    ''' </summary>
    Public Shared Function TranslatePaymentStatusCodeToString(ByVal p As OrderPaymentStatus) As String
        Dim result As String = ""

        Select Case p
            Case OrderPaymentStatus.Authorized
                result = "Pending / Authorized"
            Case OrderPaymentStatus.Charged
                result = "Payment Received"
            Case OrderPaymentStatus.NoPayment
                result = "Unpaid"
            Case OrderPaymentStatus.PaymentError
                result = "Payment Error"
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Payment methods not listed give an empty string.
    ''' </summary>
    Public Shared Function TranslatePaymentMethodCodeToString(ByVal pm As Interfaces.PaymentMethod) As String
        Dim result As String = ""

        Select Case pm
            Case Interfaces.PaymentMethod.Cash
                result = "Cash"
            Case Interfaces.PaymentMethod.Check
                result = "Check"
            Case Interfaces.PaymentMethod.CreditCard
                result = "Credit Card"
            Case Interfaces.PaymentMethod.Email
                result = "Email"
            Case Interfaces.PaymentMethod.Fax
                result = "Fax"
            Case Interfaces.PaymentMethod.GiftCertificate
                result = "Gift Certificate"
            Case Interfaces.PaymentMethod.Other
                result = "Other"
            Case Interfaces.PaymentMethod.PayPal
                result = "PayPal"
            Case Interfaces.PaymentMethod.PurchaseOrder
                result = "Purchase Order"
            Case Interfaces.PaymentMethod.Telephone
                result = "Telephone"
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Only InProcess combines two parts, a payment word and then a shipping suffix. For example,
    ''' Charged with PartiallyShipped gives Paid/Partially Shipped. An Unknown ship status adds
    ''' nothing, and an unmatched payment status leaves Unknown in front, as in Unknown/Unshipped.
    ''' Every other status maps to a fixed label and ignores payment and shipping; statuses not
    ''' listed stay Unknown.
    ''' </summary>
    Public Shared Function TranslateOrderCodesToFriendlyName(ByVal status As OrderStatusCode, _
    ByVal payStatus As OrderPaymentStatus, _
     ByVal shipStatus As OrderShippingStatus) As String

        Dim result As String = "Unknown"

        Select Case status

            Case OrderStatusCode.Canceled
                result = "Canceled"

            Case OrderStatusCode.Completed
                result = "Completed"

            Case OrderStatusCode.InProcess
                Select Case payStatus
                    Case OrderPaymentStatus.Authorized
                        result = "Authorized"
                    Case OrderPaymentStatus.Charged
                        result = "Paid"
                    Case OrderPaymentStatus.NoPayment
                        result = "Unpaid"
                    Case OrderPaymentStatus.PaymentError
                        result = "In Process"
                End Select
                Select Case shipStatus
                    Case OrderShippingStatus.FullyShipped
                        result += "/Shipped"
                    Case OrderShippingStatus.PartiallyShipped
                        result += "/Partially Shipped"
                    Case OrderShippingStatus.Unknown
                    Case OrderShippingStatus.Unshipped
                        result += "/Unshipped"
                End Select

            Case OrderStatusCode.OnHold
                result = "On Hold"

            Case OrderStatusCode.ProblemOrder
                result = "Pending - Contact Merchant"

            Case OrderStatusCode.ShoppingCart
                result = "Shopping Cart"

            Case OrderStatusCode.Void
                result = "Voided"

        End Select

        Return result
    End Function

    ''' <summary>
    ''' Statuses not listed keep In Process. For an InProcess shipping line, Qty 5 with QtyShipped 2
    ''' gives 2 Shipped, 3 Unshipped; with nothing shipped it is Unshipped; a non-shipping line gets
    ''' an empty string. A returned quantity is then appended, so QtyReturned 1 adds ", 1 returned",
    ''' even to the empty string.
    ''' </summary>
    Public Shared Function TranslateOrderItemCodesToFriendlyName(ByRef oi As OrderItem) As String
        Dim result As String = "In Process"

        Select Case oi.StatusCode
            Case OrderItemStatusCode.BackOrdered
                result = "Back Ordered"
            Case OrderItemStatusCode.Canceled
                result = "Canceled"
            Case OrderItemStatusCode.InProcess
                If oi.NonShipping Then
                    result = ""
                Else
                    ' Check if Item has been shipped at all
                    If oi.QtyShipped > 0 Then
                        ' Show the shipped quantity
                        result = oi.QtyShipped & " Shipped"
                        ' does line item have more unshipped?
                        If oi.QtyShipped < oi.Qty Then
                            result = result & ", " & oi.Qty - oi.QtyShipped & " Unshipped"
                        End If
                    Else
                        ' nothing shipped yet
                        result = "Unshipped"
                    End If
                End If
            Case OrderItemStatusCode.Shipped
                result = "Shipped"
        End Select

        If (oi.QtyReturned > 0) Then
            result += ", " & oi.QtyReturned & " returned"
        End If

        Return result
    End Function

    ''' <summary>
    ''' Does nothing unless MergeCartItems is on. Each line with a positive Qty that is neither
    ''' ship-separately nor the GIFTCERTIFICATE SKU takes in the quantities of matching lines. Those
    ''' lines are set to 0, so the loop skips them when it reaches them. The order is then saved and
    ''' reloaded into the caller's object.
    ''' </summary>
    Public Shared Sub MergeIdenticalItems(ByRef o As Order)
        Dim i As Integer
        If Not WebAppSettings.MergeCartItems Then Exit Sub
        If o.Items IsNot Nothing Then
            For i = 0 To o.Items.Length - 1
                Dim qty As Integer = 0
                Dim sku As String = String.Empty
                Dim key As String = "0"
                Dim zeroedOut As Integer = 0
                qty = o.Items(i).Qty
                sku = o.Items(i).ProductID
                key = o.Items(i).InventoryKey
                ' check values and add matching items
                If (sku <> "GIFTCERTIFICATE" AndAlso Not o.Items(i).ShipSeparately AndAlso qty > 0) Then
                    ' Lines whose InventoryKey is "0" are matched by SKU; keyed lines are matched
                    ' by inventory key.
                    If (key = "0") Then
                        zeroedOut = OrderServices.ZeroOutBySKU(o, sku, i)
                    Else
                        zeroedOut = OrderServices.ZeroOutByInventoryKey(o, key, i)
                    End If

                    If zeroedOut > 0 Then
                        ' Both helpers leave line i holding the full total: ZeroOutBySKU zeroes
                        ' line i too and counts its Qty in the sum, while ZeroOutByInventoryKey
                        ' skips line i. For example, three lines of SKU A with Qty 1, 2 and 3 end
                        ' as 6, 0 and 0.
                        o.Items(i).Qty += zeroedOut
                    End If
                End If
            Next
            SaveOrder(o)
            o.Load(CStr(o.ID))
        End If
    End Sub

    ''' <summary>
    ''' Every line with the same ProductID, line currentIndex included, is summed and set to 0. The
    ''' caller then adds the sum back onto that zeroed line.
    ''' </summary>
    Private Shared Function ZeroOutBySKU(ByRef o As Order, ByVal sku As String, ByVal currentIndex As Integer) As Integer
        Dim result As Integer = 0
        If o.Items IsNot Nothing Then
            For j As Integer = 0 To o.Items.Length - 1
                If (o.Items(j).ProductID = sku) Then
                    result += o.Items(j).Qty
                    o.Items(j).Qty = 0
                End If
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Sums and zeroes every line with the same InventoryKey except currentIndex, which keeps its
    ''' own Qty.
    ''' </summary>
    Private Shared Function ZeroOutByInventoryKey(ByRef o As Order, ByVal inventoryKey As String, ByVal currentIndex As Integer) As Integer
        Dim result As Integer = 0
        If o.Items IsNot Nothing Then
            For j As Integer = 0 To o.Items.Length - 1
                If (j <> currentIndex AndAlso o.Items(j).InventoryKey = inventoryKey) Then
                    result += o.Items(j).Qty
                    o.Items(j).Qty = 0
                End If
            Next
        End If
        Return result
    End Function

    Public Shared Function UpdateOrderStatus(ByVal orderID As Integer, ByVal status As OrderStatusCode) As Boolean
        Dim result As Boolean = False
        Dim df As DataFunctions

        'Return True if everything does well
        df = New DataFunctions(WebAppSettings.ConnectionString)
        ' The enum is passed as its integer value, and the data layer's Boolean is returned
        ' unchanged.
        result = df.Order_UpdateStatus(orderID, Convert.ToInt32(status))
        df.Dispose()
        df = Nothing
        Return result
    End Function

    Public Shared Function UpdateOrderPaymentStatus(ByVal orderID As Integer, ByVal paymentStatus As OrderPaymentStatus) As Boolean
        Dim result As Boolean = False
        Dim df As DataFunctions

        df = New DataFunctions(WebAppSettings.ConnectionString)
        result = df.Order_UpdatePaymentStatus(orderID, Convert.ToInt32(paymentStatus))
        df.Dispose()
        df = Nothing
        Return result
    End Function

    Public Shared Function UpdateOrderShippingStatus(ByVal orderID As Integer, ByVal shippingStatus As OrderShippingStatus) As Boolean
        Dim result As Boolean = False
        Dim df As DataFunctions

        df = New DataFunctions(WebAppSettings.ConnectionString)
        result = df.Order_UpdateShippingStatus(orderID, Convert.ToInt32(shippingStatus))
        df.Dispose()
        df = Nothing
        Return result
    End Function

    ''' <summary>
    ''' Copies the caller's payment fields onto the order's last non-gift-certificate Payment
    ''' record, as found by FindPaymentMethodIndex, and stores it. The record keeps its own ID and
    ''' OrderID and gets the current local time as AuditDate. No such record gives False, and an
    ''' order that cannot be loaded throws inside the Try and also gives False.
    ''' </summary>
    Public Shared Function UpdateMasterPaymentAuthorization(ByRef p As OrderPayment) As Boolean
        Dim result As Boolean = False
        Dim paymentIndex As Integer

        Try
            Dim o As Order = GetExistingOrder(p.OrderID)

            ' do we have a master authorization?
            paymentIndex = -1
            paymentIndex = FindPaymentMethodIndex(o)
            If (paymentIndex >= 0) Then

                ' yes, update it
                o.Payments(paymentIndex).Amount = p.Amount
                o.Payments(paymentIndex).AuditDate = System.DateTime.Now
                o.Payments(paymentIndex).AuthorizationOnly = p.AuthorizationOnly
                o.Payments(paymentIndex).CheckNumber = p.CheckNumber
                o.Payments(paymentIndex).CreditCardExpMonth = p.CreditCardExpMonth
                o.Payments(paymentIndex).CreditCardExpYear = p.CreditCardExpYear
                o.Payments(paymentIndex).CreditCardHolder = p.CreditCardHolder
                o.Payments(paymentIndex).CreditCardNumber = p.CreditCardNumber
                o.Payments(paymentIndex).CreditCardType = p.CreditCardType
                o.Payments(paymentIndex).GiftCertificateNumber = p.GiftCertificateNumber
                o.Payments(paymentIndex).Note = p.Note
                o.Payments(paymentIndex).PaymentMethod = p.PaymentMethod
                o.Payments(paymentIndex).PaymentType = p.PaymentType
                o.Payments(paymentIndex).PurchaseOrderNumber = p.PurchaseOrderNumber
                o.Payments(paymentIndex).TransactionReferenceNumber = p.TransactionReferenceNumber
                o.Payments(paymentIndex).TransactionResponseCode = p.TransactionResponseCode

                ' Only the matched record is written; the loaded order itself is not saved.
                result = OrderServices.OrderPayments.Update(o.Payments(paymentIndex))

            Else
                ' no, do not alter the master
                result = False
            End If

        Catch ex As Exception
            EventLog.LogEvent(ex)
            result = False
        End Try

        Return result
    End Function

    ''' <summary>
    ''' An order without shipping items counts as FullyShipped. Otherwise no shipped package gives
    ''' Unshipped, shipped plus unshipped packages give PartiallyShipped, and all shipped gives
    ''' FullyShipped. For example, one Shipped and one Unshipped package give PartiallyShipped;
    ''' shipping items with no packages stay Unshipped.
    ''' </summary>
    Public Shared Function EvaluateOrderShippingStatus(ByVal orderID As Integer) As Boolean
        Dim result As Boolean = False

        Try
            Dim o As Order = OrderServices.GetExistingOrder(orderID)
            Dim origShipStatus As OrderShippingStatus = o.ShippingStatus
            Dim newShipStatus As OrderShippingStatus = OrderShippingStatus.Unshipped

            If (o.HasShippingItems = False) Then
                newShipStatus = OrderShippingStatus.FullyShipped
            Else ' Only Shipping Items

                Dim anyShipped As Boolean = False
                Dim anyUnshipped As Boolean = False

                If o.Packages IsNot Nothing Then
                    Dim i As Integer
                    For i = 0 To o.Packages.Length - 1
                        Select Case ShippingServices.Packages.GetPackageShippingStatus(o.Packages(i))
                            Case Shipping.PackageShippingStatus.PartialShipment
                                anyUnshipped = True
                                anyShipped = True
                            Case Shipping.PackageShippingStatus.Shipped
                                anyShipped = True
                            Case Shipping.PackageShippingStatus.Unshipped
                                anyUnshipped = True
                        End Select
                    Next
                End If

                If (anyShipped = False) Then
                    newShipStatus = OrderShippingStatus.Unshipped
                Else
                    If (anyUnshipped) Then
                        newShipStatus = OrderShippingStatus.PartiallyShipped
                    Else
                        newShipStatus = OrderShippingStatus.FullyShipped
                    End If
                End If
            End If

            ' The new status is stored even when it is unchanged. An email goes out only when
            ' AutoEmailStatusChanges is on, the store succeeded and the status actually changed.
            result = OrderServices.UpdateOrderShippingStatus(o.ID, newShipStatus)
            ' The in-memory order is updated so the email shows the new status.
            o.ShippingStatus = newShipStatus

            If (WebAppSettings.AutoEmailStatusChanges) Then
                If (result) Then
                    If (origShipStatus <> newShipStatus) Then
                        MailServices.EmailOrder(o, OrderEmailType.OrderStatusUpdate)
                    End If
                End If
            End If

        Catch ex As Exception
            EventLog.LogEvent(ex)
            result = False
        End Try

        Return result
    End Function

    Public Shared Function EvaluateOrderPaymentStatus(ByVal orderID As Integer) As Boolean
        Dim result As Boolean

        result = False

        Try
            Dim o As Order
            Dim origPayStatus As OrderPaymentStatus
            Dim newPayStatus As OrderPaymentStatus
            Dim payTotalReceived As Decimal
            Dim payTotalRefunded As Decimal
            Dim allChargesPaid As Decimal

            o = OrderServices.GetExistingOrder(orderID)
            origPayStatus = o.PaymentStatus
            newPayStatus = Orders.OrderPaymentStatus.NoPayment

            ' Figure charges that have been paid on the order
            payTotalReceived = o.PaymentTotalRecieved()
            payTotalRefunded = o.PaymentTotalRefunded()

            ' Figure charges that have not been paid
            allChargesPaid = o.GrandTotal - payTotalReceived + payTotalRefunded

            ' Outstanding is GrandTotal minus received plus refunded. With a total of 100:
            ' received 60 leaves 40 and gives Authorized because some money came in, and received
            ' 100 leaves 0 and gives Charged. A refund of 30 after 100 received leaves 30
            ' outstanding. With nothing received, an authorized amount still gives Authorized;
            ' otherwise NoPayment.
            If allChargesPaid > 0 Then

                ' at least some charges still outstanding...
                If payTotalReceived > 0 Then
                    newPayStatus = Orders.OrderPaymentStatus.Authorized
                Else
                    If o.PaymentTotalAuthorized() > 0 Then
                        newPayStatus = Orders.OrderPaymentStatus.Authorized
                    Else
                        newPayStatus = Orders.OrderPaymentStatus.NoPayment
                    End If
                End If

            Else
                ' nothing left, so it's charged
                newPayStatus = Orders.OrderPaymentStatus.Charged
            End If

            result = OrderServices.UpdateOrderPaymentStatus(o.ID, newPayStatus)
            ' The order is reloaded after the status write so emails and the paid pipeline see the
            ' stored payment status.
            o = OrderServices.GetExistingOrder(orderID)
            ' Trigger an update
            If (result) Then
                If origPayStatus <> newPayStatus Then
                    If (WebAppSettings.AutoEmailStatusChanges) Then
                        MailServices.EmailOrder(o, OrderEmailType.OrderStatusUpdate)
                    End If
                    ' Drop shippers are told once: at authorization when
                    ' EmailDropShipperOnAuthorization is on, otherwise at charge. Reaching Charged
                    ' also runs PostOrderPaidPipeline. All of this happens only after a successful
                    ' write that changed the status.
                    If newPayStatus = OrderPaymentStatus.Charged Then
                        ' only email the dropshipper if the store settings require that we wait
                        ' until the payment is completed. Otherwise it has already been emailed upon authorization.
                        If Not WebAppSettings.EmailDropShipperOnAuthorization Then MailServices.SendDropShipperNotices(o)
                        Pipelines.PostOrderPaidPipeline.Run(o)
                    ElseIf newPayStatus = OrderPaymentStatus.Authorized _
                    AndAlso WebAppSettings.EmailDropShipperOnAuthorization Then
                        MailServices.SendDropShipperNotices(o)
                    End If
                End If
            End If

        Catch ex As Exception
            EventLog.LogEvent(ex)
            result = False
        End Try

        Return result
    End Function

    ''' <summary>Update the order status to Completed if it is InProcess, Paid and fully shipped (or has nothing to ship).</summary>
    ''' <param name="orderID">Order ID to update</param>
    Public Shared Function EvaluateOrderCompleteStatus(ByVal orderID As Integer) As Boolean
        Dim result As Boolean = False

        Try
            Dim o As Order = OrderServices.GetExistingOrder(orderID)
            Dim origStatus As OrderStatusCode = o.StatusCode
            Dim newCode As OrderStatusCode

            newCode = o.StatusCode

            ' Only an InProcess order whose stored payment status is Charged can complete. One
            ' with shipping items also needs a stored FullyShipped, so its shipping status must
            ' already be current. An order with nothing to ship has its shipping status set to
            ' FullyShipped here too.
            If o.StatusCode = OrderStatusCode.InProcess Then
                If o.PaymentStatus = OrderPaymentStatus.Charged Then
                    If o.HasShippingItems Then
                        If o.ShippingStatus = OrderShippingStatus.FullyShipped Then
                            newCode = OrderStatusCode.Completed
                            OrderServices.UpdateOrderStatus(o.ID, OrderStatusCode.Completed)
                        End If
                    Else
                        ' nothing to ship, so update automatically
                        OrderServices.UpdateOrderShippingStatus(o.ID, OrderShippingStatus.FullyShipped)
                        OrderServices.UpdateOrderStatus(o.ID, OrderStatusCode.Completed)
                        newCode = OrderStatusCode.Completed
                    End If
                End If
            End If
            ' True means the code changed in memory; the results of the update calls are not
            ' consulted.
            result = (newCode <> origStatus)

        Catch ex As Exception
            EventLog.LogEvent(ex)
            result = False
        End Try

        Return result
    End Function

    ''' <summary>Checks for fraud by looking at the IP address, order email and user.</summary>
    ''' <param name="o">The order to check.</param>
    Public Shared Function CouldOrderBeFraudulent(ByRef o As Order) As Boolean
        Dim IPAddress As String
        Dim UserName As String
        Dim sDomainName As String
        Dim result As Boolean = False
        Dim dt As DataSet
        Dim splitArray() As String

        ' Outside a web request, the IP address checked is the literal "0".
        IPAddress = "0"
        ' Supports SSO solutions: no IP can mean no fraud check can happen
        If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Request.UserHostAddress IsNot Nothing Then
            IPAddress = HttpContext.Current.Request.UserHostAddress
        End If
        UserName = o.UserName
        sDomainName = "0"
        ' The domain is the part after the first @, so a@b gives b. A user name without @ keeps
        ' the domain "0".
        splitArray = UserName.Split(New Char() {"@"c})
        If splitArray.Length > 1 Then
            sDomainName = splitArray(1)
        End If

        dt = SecurityServices.Fraud.Find(IPAddress.ToLower, sDomainName.ToLower, UserName.ToLower)
        If dt IsNot Nothing Then
            ' Table 0 holds IP hits, table 1 domain hits and table 2 user name hits. Each
            ' non-empty table writes its own note, so one order can get up to three notes.
            If dt.Tables.Count > 2 Then
                Dim ordernote As OrderNote
                If (dt.Tables(0).Rows.Count > 0) Then

                    ordernote = New OrderNote()
                    ordernote.AuditDate = DateTime.Now
                    ordernote.Note = "FRAUD CHECK: Failed IP Address Check - "
                    ordernote.Note += IPAddress
                    ordernote.OrderID = o.ID
                    OrderNotes.CreateNew(ordernote)
                    result = True

                End If

                If (dt.Tables(1).Rows.Count > 0) Then
                    ordernote = New OrderNote()
                    ordernote.AuditDate = DateTime.Now
                    ordernote.Note = "FRAUD CHECK: Failed DomainName Check - "
                    ordernote.Note += sDomainName
                    ordernote.OrderID = o.ID
                    OrderNotes.CreateNew(ordernote)
                    result = True

                End If

                If (dt.Tables(2).Rows.Count > 0) Then
                    ordernote = New OrderNote()
                    ordernote.AuditDate = DateTime.Now
                    ordernote.Note = "FRAUD CHECK: Failed Email Address Check - "
                    ordernote.Note += UserName
                    ordernote.OrderID = o.ID
                    OrderNotes.CreateNew(ordernote)
                    result = True
                End If
            End If
        End If

        ' A flagged order is set to ProblemOrder and saved through Order.Save; an unflagged order
        ' is left as it was.
        If result Then
            o.StatusCode = OrderStatusCode.ProblemOrder
            o.Save()
        End If

        Return result

    End Function

    ''' <summary>Set an order's inventory back to where it would be if the order was never placed.</summary>
    ''' <param name="orderID">Order ID</param>
    Public Shared Function ReturnOrderItemsToInventory(ByVal orderID As Integer) As Boolean
        ' Adds each line's Qty back, to keyed stock unless InventoryKey is "0", whatever
        ' DisableStrictInventory says; this reverses the subtraction in AddItemToCartWorker.
        ' Adjustment results are not checked, so True only means no exception occurred. An order
        ' that cannot be loaded throws here and gives False.
        Dim myOrder As Order
        Dim i As Integer

        Try
            myOrder = GetExistingOrder(orderID)
            If myOrder.Items IsNot Nothing Then

                For i = 0 To myOrder.Items.Length - 1
                    If (myOrder.Items(i).InventoryKey <> "0") Then
                        CatalogServices.ProductInventory.AdjustProductKeyInventory(myOrder.Items(i).ProductID, myOrder.Items(i).InventoryKey, myOrder.Items(i).Qty)
                    Else
                        CatalogServices.ProductInventory.AdjustProductInventory(myOrder.Items(i).ProductID, myOrder.Items(i).Qty)
                    End If
                Next

            End If
            Return True

        Catch ex As Exception
            EventLog.LogEvent(ex)
            Return False
        End Try
    End Function

End Class
