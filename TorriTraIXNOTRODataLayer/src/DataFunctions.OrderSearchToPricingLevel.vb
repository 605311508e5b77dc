' Wraps order, package, payment, policy, pricing-level and product stored procedures, plus two
' inline SQL queries, in typed methods for the rest of the program to call. A method that builds
' its own request fills a DataRequest with command text, command type and named parameters, sets
' it non-transactional, and hands it to the shared _Helper. No state is kept between calls. Dates
' are sent as sortable "s" strings and decimals and doubles as fixed-point "F" strings, both
' formatted with the shared _Culture, and booleans are sent as 1 or 0. Results come back as a
' success flag from the affected-row count, a new key read from a NewID column, a total parsed
' from text, or the first table of the returned data set.
Imports System.Web
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports TorriTra.Encryption


Partial Public Class DataFunctions
    Implements IDisposable

#Region "Order PackageCollection"
    ''' <summary>
    ''' Links a package to an order through ixnotro_PackageXOrder_i. Returns True only when the
    ''' helper reports one or more affected rows, so a count of zero comes back as False. Database
    ''' errors are not turned into False; the Catch rethrows them to the caller.
    ''' </summary>
    Public Function OrderPackageCollection_AddPackage(ByVal OrderID As Integer, ByVal packageID As Integer) As Boolean
        Try
            Dim req As New DataRequest()
            req.Command = "ixnotro_PackageXOrder_i"
            req.CommandType = CommandType.StoredProcedure
            req.AddParameter("@OrderID", OrderID)
            req.AddParameter("@PackageID", packageID)
            ' Every request in this file sets Transactional to False, so none of these methods
            ' asks the helper for a transaction. A caller that pairs several calls, such as
            ' removing one package and adding another, gets no grouping from here.
            req.Transactional = False
            If Me._Helper.ExecuteNonQuery(req) > 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Mirror of OrderPackageCollection_AddPackage. It sends the same order/package pair to
    ''' ixnotro_PackageXOrder_d and reports False when no row was affected.
    ''' </summary>
    Public Function OrderPackageCollection_RemovePackage(ByVal OrderID As Integer, ByVal packageID As Integer) As Boolean
        Try
            Dim req As New DataRequest()
            req.Command = "ixnotro_PackageXOrder_d"
            req.CommandType = CommandType.StoredProcedure
            req.AddParameter("@OrderID", OrderID)
            req.AddParameter("@PackageID", packageID)
            req.Transactional = False
            If Me._Helper.ExecuteNonQuery(req) > 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#Region " Orders_Delete "

    ''' <summary>
    ''' Deletion by integer key is delegated to the shared DeleteByID helper along with the order
    ''' delete procedure name, and that helper's result is returned as is.
    ''' </summary>
    Public Function Orders_Delete(ByVal id As Integer) As Boolean
        Return Me.DeleteByID(id, "ixnotro_Order_d")
    End Function

#End Region

#Region " Orders_GetOrderItemStatusCodes "

    ''' <summary>
    ''' Returns the item status code table straight from RunSelectProcedure, with no parameters and
    ''' no reshaping here.
    ''' </summary>
    Public Function Orders_GetOrderItemStatusCodes() As DataTable
        Return Me.RunSelectProcedure("ixnotro_Orders_ItemStatusCodes_s")
    End Function

#End Region

#Region " Orders_GetOrderStatusCodes "

    ''' <summary>
    ''' Returns the order-level status code table through the same parameterless RunSelectProcedure
    ''' path as the item codes.
    ''' </summary>
    Public Function Orders_GetOrderStatusCodes() As DataTable
        Return Me.RunSelectProcedure("ixnotro_Orders_StatusCodes_s")
    End Function

#End Region

#Region " Orders_GetTotalByAffiliate "

    ''' <summary>
    ''' Sums order totals for one affiliate over a date range. The start date is converted to UTC.
    ''' The end date is first pushed to the last millisecond of its day, so the whole end day
    ''' counts. Records arrives as a string: an empty string is sent as -1, and any other value is
    ''' parsed as Int32, so "25" is sent as 25. Non-numeric text throws FormatException, and Nothing
    ''' throws when .Length is read. The total comes back as text in the Total column.
    ''' </summary>
    Public Function Orders_GetTotalByAffiliate(ByVal AffiliateID As Integer, ByVal Records As String, ByVal StartDate As Date, ByVal EndDate As Date) As Decimal

        Dim result As Decimal = Decimal.Zero

        Dim req As New DataRequest()
        req.Command = "ixnotro_Orders_TotalByAffiliate_s"
        req.CommandType = CommandType.StoredProcedure
        req.AddParameter("@AffiliateID", AffiliateID)
        ' The "s" format gives yyyy-MM-ddTHH:mm:ss, which does not depend on culture.
        ' ToUniversalTime treats a Date of unspecified kind as local time. In a zone two hours
        ' ahead of UTC, a midnight start is therefore sent as 22:00 of the previous day.
        req.AddParameter("@StartDate", StartDate.ToUniversalTime().ToString("s", Me._Culture.DateTimeFormat))
        ' Adding one day and then subtracting one millisecond turns a midnight end date into
        ' 23:59:59.999 of the same day. The "s" format then drops the milliseconds, so 23:59:59 is
        ' sent. An end date that already has a time of day moves forward by a day less one
        ' millisecond instead.
        EndDate = EndDate.AddDays(1)
        EndDate = EndDate.AddMilliseconds(-1)
        req.AddParameter("@EndDate", EndDate.ToUniversalTime().ToString("s", Me._Culture.DateTimeFormat))
        ' The method sends -1 when the caller gives no record count. A non-empty value must be
        ' whole-number text within Int32 range.
        If Records.Length > 0 Then
            req.AddParameter("@Records", Convert.ToInt32(Records))
        Else
            req.AddParameter("@Records", -1)
        End If
        req.Transactional = False
        ' Decimal.Parse uses the current thread culture, not _Culture, so the returned text must
        ' use that culture's separators. An empty or non-numeric string throws instead of yielding
        ' zero, and the Decimal.Zero set above is then never returned.
        result = Decimal.Parse(_Helper.ExecuteAndReadString(req, "Total"))
        Return result

    End Function

#End Region

#Region " Orders_GetTotalByCoupon "

    ''' <summary>
    ''' Same total lookup as Orders_GetTotalByAffiliate, keyed by coupon code with no date window or
    ''' record limit. The coupon string is passed unchanged, and the Total text is parsed under the
    ''' same Decimal.Parse rules.
    ''' </summary>
    Public Function Orders_GetTotalByCoupon(ByVal CouponCode As String) As Decimal

        Dim result As Decimal = Decimal.Zero

        Dim req As New DataRequest()
        req.Command = "ixnotro_Orders_TotalByCoupon_s"
        req.CommandType = CommandType.StoredProcedure
        req.AddParameter("@CouponCode", CouponCode)
        req.Transactional = False
        result = Decimal.Parse(_Helper.ExecuteAndReadString(req, "Total"))
        Return result

    End Function

#End Region

#Region " Orders_GetOrdersByCoupon "

    ''' <summary>
    ''' Returns the orders that used a coupon. The empty table named "Result" is the fallback when
    ''' the helper returns Nothing or a data set with no tables, so this method never returns
    ''' Nothing. When a table does come back, the data set's first table is returned under its own
    ''' name.
    ''' </summary>
    Public Function Orders_GetOrdersByCoupon(ByVal CouponCode As String) As DataTable

        Dim result As New DataTable("Result")

        Dim req As New DataRequest()
        req.Command = "ixnotro_Orders_ByCoupon_s"
        req.CommandType = CommandType.StoredProcedure
        req.AddParameter("@CouponCode", CouponCode)
        req.Transactional = False

        Dim ds As DataSet = Me._Helper.ExecuteDataSet(req)

        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                result = ds.Tables(0)
            End If
        End If

        Return result

    End Function

#End Region

#Region " Orders_GetOrdersByAffiliate "

    ''' <summary>
    ''' Lists an affiliate's orders using the same UTC conversion, end-of-day widening and Records
    ''' rule as Orders_GetTotalByAffiliate. With the same arguments, the listed rows and the total
    ''' therefore cover the same span.
    ''' </summary>
    Public Function Orders_GetOrdersByAffiliate(ByVal AffiliateID As Integer, ByVal Records As String, ByVal StartDate As Date, ByVal EndDate As Date) As DataTable

        Dim result As New DataTable("Results")

        Dim req As New DataRequest()
        req.Command = "ixnotro_Orders_ByAffiliate_s"
        req.CommandType = CommandType.StoredProcedure
        req.AddParameter("@AffiliateID", AffiliateID)
        req.AddParameter("@StartDate", StartDate.ToUniversalTime().ToString("s", Me._Culture.DateTimeFormat))
        ' Same end-of-day widening as in the total query. Keep the two methods in step, or the
        ' listed orders and the summed total will cover different spans.
        EndDate = EndDate.AddDays(1)
        EndDate = EndDate.AddMilliseconds(-1)
        req.AddParameter("@EndDate", EndDate.ToUniversalTime().ToString("s", Me._Culture.DateTimeFormat))
        If Records.Length > 0 Then
            req.AddParameter("@Records", Convert.ToInt32(Records))
        Else
            req.AddParameter("@Records", -1)
        End If
        req.Transactional = False

        Dim ds As DataSet = Me._Helper.ExecuteDataSet(req)

        ' Both checks are needed: the helper may return Nothing, and a procedure that yields no
        ' result set gives a data set with zero tables. In either case the empty fallback table is
        ' returned.
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                result = ds.Tables(0)
            End If
        End If

        Return result

    End Function

#End Region

#Region " Orders_FindOrders "

    ''' <summary>
    ''' One-day search. The window starts at StartDate and ends one millisecond before StartDate
    ''' plus one day. A midnight StartDate covers 00:00:00 through 23:59:59 of that day, and a
    ''' StartDate of 15:00 covers the 24 hours from 15:00. Both ends are converted to UTC before
    ''' formatting.
    ''' </summary>
    Public Function Orders_FindOrders(ByVal StartDate As Date) As DataTable

        Dim result As New DataTable("Result")

        Dim req As New DataRequest()
        req.Command = "ixnotro_Orders_ByDate_s"
        req.CommandType = CommandType.StoredProcedure
        req.AddParameter("@StartDate", StartDate.ToUniversalTime().ToString("s", Me._Culture.DateTimeFormat))
        ' The end of the window is derived from StartDate rather than supplied by the caller, so
        ' each call always spans a single day.
        Dim endDate As Date = StartDate
        endDate = endDate.AddDays(1)
        endDate = endDate.AddMilliseconds(-1)
        req.AddParameter("@EndDate", endDate.ToUniversalTime().ToString("s", Me._Culture.DateTimeFormat))
        req.Transactional = False

        Dim ds As DataSet = Me._Helper.ExecuteDataSet(req)

        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                result = ds.Tables(0)
            End If
        End If

        Return result

    End Function

#End Region

#Region " Orders_PowerSearch "


    ''' <summary>
    ''' Free-form search that combines a keyword, an order status code and a payment status code
    ''' with a date range. Unlike the affiliate methods, EndDate is sent exactly as given after UTC
    ''' conversion, so a midnight EndDate ends the range at the start of that day. To include a
    ''' whole day, the caller must pass a later time such as 23:59:59.
    ''' </summary>
    Public Function Orders_PowerSearch(ByVal keyword As String, ByVal status As Integer, ByVal paymentStatus As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As DataTable

        Dim result As New DataTable("Result")

        Dim req As New DataRequest()
        req.Command = "ixnotro_Orders_PowerSearch_s"
        req.CommandType = CommandType.StoredProcedure
        req.AddParameter("@Keyword", keyword)
        req.AddParameter("@Status", status)
        req.AddParameter("@PaymentStatus", paymentStatus)
        ' Both bounds go through ToUniversalTime here, so callers pass local times and the
        ' conversion is done in this method.
        req.AddParameter("@StartDate", StartDate.ToUniversalTime().ToString("s", Me._Culture.DateTimeFormat))
        req.AddParameter("@EndDate", EndDate.ToUniversalTime().ToString("s", Me._Culture.DateTimeFormat))

        req.Transactional = False

        Dim ds As DataSet = Me._Helper.ExecuteDataSet(req)

        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                result = ds.Tables(0)
            End If
        End If

        Return result

    End Function

    ''' <summary>
    ''' Returns the ids of orders whose CompletedOrderID is greater than lastOrderID, in ascending
    ''' CompletedOrderID order. The comparison is strict, so the order equal to lastOrderID is left
    ''' out. Only the [id] column is selected, so the CompletedOrderID values are not in the result.
    ''' The helper's DataSet is returned directly, with no empty-table fallback.
    ''' </summary>
    Public Function Orders_FindOrdersAfterID(ByVal lastOrderID As String) As DataSet

        Dim result As New DataTable("Result")

        Dim req As New DataRequest()
        ' The bound comes in as a parameter rather than being joined into the SQL text. Because it
        ' arrives as a String, comparing it with CompletedOrderID depends on SQL Server's type
        ' conversion.
        req.Command = "Select [id] from ixnotro_Order WHERE CompletedOrderID > @lastOrderID ORDER BY CompletedOrderID"
        req.CommandType = CommandType.Text
        req.AddParameter("@lastOrderID", lastOrderID)
        req.Transactional = False
        Dim ds As DataSet = Me._Helper.ExecuteDataSet(req)

        Return ds

    End Function

    ''' <summary>
    ''' Inclusive range on CompletedOrderID. With startOrderID "100" and endOrderID "105", the ids
    ''' of orders numbered 100 through 105 come back in ascending order. If the start is greater
    ''' than the end, the WHERE clause matches no rows. As in Orders_FindOrdersAfterID, the raw
    ''' DataSet is returned.
    ''' </summary>
    Public Function Orders_FindOrderRange(ByVal startOrderID As String, ByVal endOrderID As String) As DataSet

        Dim result As New DataTable("Result")

        Dim req As New DataRequest()
        req.Command = "Select [id] from ixnotro_Order WHERE CompletedOrderID >= @startOrderID AND CompletedOrderID <= @endOrderID ORDER BY CompletedOrderID"
        req.CommandType = CommandType.Text
        req.AddParameter("@startOrderID", startOrderID)
        req.AddParameter("@endOrderID", endOrderID)
        req.Transactional = False
        Dim ds As DataSet = Me._Helper.ExecuteDataSet(req)

        Return ds

    End Function

#End Region


#Region " Package "

    ''' <summary>
    ''' Loads one package row by integer key through SelectByID.
    ''' </summary>
    Public Function Package_Load(ByVal packageID As Integer) As DataTable
        Return Me.SelectByID(packageID, "ixnotro_Package_s")
    End Function


    ''' <summary>
    ''' Inserts a package and returns its new key. The source and destination addresses are XML
    ''' strings prepared by the caller and are stored as given. Dimensions, weight, declared value
    ''' and shipping cost are sent as fixed-point text, and ForSingleItem is sent as 1 or 0.
    ''' </summary>
    Public Function Package_Save(ByVal sourceAddressXml As String, _
     ByVal destinationAddressXml As String, _
     ByVal declaredValue As Decimal, _
     ByVal length As Double, _
     ByVal width As Double, _
     ByVal height As Double, _
     ByVal weight As Double, _
     ByVal shippingType As Integer, _
     ByVal shippingServiceCode As String, _
     ByVal shippingMethodName As String, _
     ByVal shippingCost As Decimal, _
     ByVal trackingNumber As String, _
     ByVal shipDate As Date, _
     ByVal estimatedDeliveryDate As Date, _
     ByVal forSingleItem As Boolean) As Integer

        Dim newID As Integer = 0

        Dim req As New DataRequest()
        req.Command = "ixnotro_Package_i"
        req.CommandType = CommandType.StoredProcedure
        req.AddParameter("@SourceAddress", sourceAddressXml)
        req.AddParameter("@DestinationAddress", destinationAddressXml)
        ' "F" uses the decimal-digit count and separator of _Culture's number format. When that
        ' format has two digits, 12.5 becomes "12.50" and 3.456 becomes "3.46", so values finer
        ' than the format's digits are rounded before they reach the database.
        req.AddParameter("@DeclaredValue", declaredValue.ToString("F", Me._Culture.NumberFormat))
        req.AddParameter("@Length", length.ToString("F", Me._Culture.NumberFormat))
        req.AddParameter("@Width", width.ToString("F", Me._Culture.NumberFormat))
        req.AddParameter("@Height", height.ToString("F", Me._Culture.NumberFormat))
        req.AddParameter("@Weight", weight.ToString("F", Me._Culture.NumberFormat))
        req.AddParameter("@ShippingType", shippingType)
        req.AddParameter("@ShippingServiceCode", shippingServiceCode)
        req.AddParameter("@ShippingMethodName", shippingMethodName)
        req.AddParameter("@ShippingCost", shippingCost.ToString("F", Me._Culture.NumberFormat))
        req.AddParameter("@TrackingNumber", trackingNumber)
        ' The ship and delivery dates are formatted with "s" but without ToUniversalTime. They are
        ' stored in whatever time the caller supplied, unlike the order search dates, which are
        ' converted to UTC.
        req.AddParameter("@ShipDate", shipDate.ToString("s", Me._Culture.DateTimeFormat))
        req.AddParameter("@EstimatedDeliveryDate", estimatedDeliveryDate.ToString("s", Me._Culture.DateTimeFormat))
        ' The Boolean is sent as the integer 1 or 0, the same mapping the product methods use for
        ' their flags.
        If forSingleItem Then
            req.AddParameter("@ForSingleItem", 1)
        Else
            req.AddParameter("@ForSingleItem", 0)
        End If

        req.Transactional = False
        ' The new package's key is read from the NewID column that ixnotro_Package_i returns.
        newID = Me._Helper.ExecuteAndReadInteger(req, "NewID")
        Return newID

    End Function


    ''' <summary>
    ''' Takes the same fields as Package_Save plus the key, and uses the same parameter names and
    ''' formatting, so changes to one method's field list must be made in the other too. Returns
    ''' True only when the update touched at least one row, so an update that matches no package
    ''' gives False.
    ''' </summary>
    Public Function Package_Update(ByVal id As Integer, _
     ByVal sourceAddressXml As String, _
     ByVal destinationAddressXml As String, _
     ByVal declaredValue As Decimal, _
     ByVal length As Double, _
     ByVal width As Double, _
     ByVal height As Double, _
     ByVal weight As Double, _
     ByVal shippingType As Integer, _
     ByVal shippingServiceCode As String, _
     ByVal shippingMethodName As String, _
     ByVal shippingCost As Decimal, _
     ByVal trackingNumber As String, _
     ByVal shipDate As Date, _
     ByVal estimatedDeliveryDate As Date, _
     ByVal forSingleItem As Boolean) As Boolean

        Try
            Dim req As New DataRequest()
            req.Command = "ixnotro_Package_u"
            req.CommandType = CommandType.StoredProcedure
            req.AddParameter("@ID", id)
            req.AddParameter("@SourceAddress", sourceAddressXml)
            req.AddParameter("@DestinationAddress", destinationAddressXml)
            req.AddParameter("@DeclaredValue", declaredValue.ToString("F", Me._Culture.NumberFormat))
            req.AddParameter("@Length", length.ToString("F", Me._Culture.NumberFormat))
            req.AddParameter("@Width", width.ToString("F", Me._Culture.NumberFormat))
            req.AddParameter("@Height", height.ToString("F", Me._Culture.NumberFormat))
            req.AddParameter("@Weight", weight.ToString("F", Me._Culture.NumberFormat))
            req.AddParameter("@ShippingType", shippingType)
            req.AddParameter("@ShippingServiceCode", shippingServiceCode)
            req.AddParameter("@ShippingMethodName", shippingMethodName)
            req.AddParameter("@ShippingCost", shippingCost.ToString("F", Me._Culture.NumberFormat))
            req.AddParameter("@TrackingNumber", trackingNumber)
            req.AddParameter("@ShipDate", shipDate.ToString("s", Me._Culture.DateTimeFormat))
            req.AddParameter("@EstimatedDeliveryDate", estimatedDeliveryDate.ToString("s", Me._Culture.DateTimeFormat))
            If forSingleItem Then
                req.AddParameter("@ForSingleItem", 1)
            Else
                req.AddParameter("@ForSingleItem", 0)
            End If

            req.Transactional = False
            If Me._Helper.ExecuteNonQuery(req) > 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Package deletion is delegated to DeleteByID with the package delete procedure.
    ''' </summary>
    Public Function Package_Delete(ByVal id As Integer) As Boolean
        Return Me.DeleteByID(id, "ixnotro_Package_d")
    End Function


    ''' <summary>
    ''' Reads the order items tied to a package. When the helper yields no tables, the method
    ''' returns the empty "Result" table instead of Nothing.
    ''' </summary>
    Public Function Package_GetItemIDs(ByVal PackageID As Integer) As DataTable
        ' runs ixnotro_OrderItem_ByPackageID_s
        Dim result As New DataTable("Result")
        Dim req As New DataRequest()
        req.Command = "ixnotro_OrderItem_ByPackageID_s"
        req.AddParameter("@PackageID", PackageID)
        req.CommandType = CommandType.StoredProcedure
        req.Transactional = False
        Dim ds As DataSet = Me._Helper.ExecuteDataSet(req)
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                result = ds.Tables(0)
            End If
        End If
        Return result
    End Function

#End Region

#Region " PaymentCards "

    ''' <summary>
    ''' All payment cards, active or not, come from RunSelectProcedure. PaymentCards_GetAllActive
    ''' builds its own request for the filtered list.
    ''' </summary>
    Public Function PaymentCards_GetAll() As DataTable

        Return Me.RunSelectProcedure("ixnotro_PaymentCards_s")

    End Function

    ''' <summary>
    ''' Active cards only. The empty "Result" table is returned when the helper gives Nothing or no
    ''' tables.
    ''' </summary>
    Public Function PaymentCards_GetAllActive() As DataTable
        Dim result As New DataTable("Result")

        Dim req As New DataRequest()
        req.Command = "ixnotro_PaymentCards_Active_s"
        req.CommandType = CommandType.StoredProcedure
        req.Transactional = False
        Dim ds As DataSet = Me._Helper.ExecuteDataSet(req)
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                result = ds.Tables(0)
            End If
        End If

        Return result

    End Function

    ''' <summary>
    ''' Both id and active are strings passed to ixnotro_PaymentCards_u unchanged. Any conversion to
    ''' the procedure's parameter types happens at the database, not here. Returns True when at
    ''' least one row was affected.
    ''' </summary>
    Public Function PaymentCards_Update(ByVal id As String, ByVal active As String) As Boolean
        Try
            Dim req As New DataRequest()
            req.Command = "ixnotro_PaymentCards_u"
            req.CommandType = CommandType.StoredProcedure
            req.AddParameter("@ID", id)
            req.AddParameter("@Active", active)
            req.Transactional = False
            If Me._Helper.ExecuteNonQuery(req) > 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region " PaymentMethod "

    ''' <summary>
    ''' Loads one payment method row by integer key through SelectByID.
    ''' </summary>
    Public Function PaymentMethod_Load(ByVal id As Integer) As DataTable

        Return Me.SelectByID(id, "ixnotro_PaymentMethod_s")

    End Function

    ''' <summary>
    ''' Updates a payment method's name and processor id. Returns False when no row was affected and
    ''' rethrows any error.
    ''' </summary>
    Public Function PaymentMethod_Update(ByVal id As Integer, ByVal name As String, ByVal processorID As String) As Boolean
        Try
            Dim req As New DataRequest()
            req.Command = "ixnotro_PaymentMethod_u"
            req.CommandType = CommandType.StoredProcedure
            req.AddParameter("@Name", name)
            req.AddParameter("@ID", id)
            req.AddParameter("@ProcessorID", processorID)
            req.Transactional = False
            If Me._Helper.ExecuteNonQuery(req) > 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Inserts a payment method and returns the key read from the NewID column, following the same
    ''' pattern as Package_Save.
    ''' </summary>
    Public Function PaymentMethod_Save(ByVal name As String, ByVal processorID As String) As Integer
        Dim newID As Integer = 0

        Dim req As New DataRequest()
        req.Command = "ixnotro_PaymentMethod_i"
        req.CommandType = CommandType.StoredProcedure
        req.AddParameter("@Name", name)
        req.AddParameter("@ProcessorID", processorID)
        req.Transactional = False
        newID = Me._Helper.ExecuteAndReadInteger(req, "NewID")
        Return newID
    End Function

    ''' <summary>
    ''' Payment method deletion goes through the shared DeleteByID helper.
    ''' </summary>
    Public Function PaymentMethod_Delete(ByVal id As Integer) As Boolean
        Return Me.DeleteByID(id, "ixnotro_PaymentMethod_d")
    End Function

    ''' <summary>
    ''' Lists every payment method through RunSelectProcedure.
    ''' </summary>
    Public Function PaymentMethod_GetAll() As DataTable

        Return Me.RunSelectProcedure("ixnotro_PaymentMethods_s")

    End Function

#End Region

#Region " Policies "

    ''' <summary>
    ''' Loads one policy row by integer key through SelectByID.
    ''' </summary>
    Public Function Policies_Load(ByVal id As Integer) As DataTable

        Return Me.SelectByID(id, "ixnotro_Policies_s")

    End Function

    ''' <summary>
    ''' Changes only a policy's name and description. Its type and sort order are not sent here;
    ''' sort order goes through Policies_UpdateSortOrder, and type is set only when the policy is
    ''' saved.
    ''' </summary>
    Public Function Policies_Update(ByVal id As Integer, ByVal name As String, ByVal description As String) As Boolean
        Try
            Dim req As New DataRequest()
            req.Command = "ixnotro_Policies_u"
            req.CommandType = CommandType.StoredProcedure
            req.AddParameter("@Name", name)
            req.AddParameter("@ID", id)
            req.AddParameter("@Description", description)
            req.Transactional = False
            If Me._Helper.ExecuteNonQuery(req) > 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Moves a policy to a new sort position without touching its text. Returns True when at least
    ''' one row was affected.
    ''' </summary>
    Public Function Policies_UpdateSortOrder(ByVal id As Integer, ByVal sortorder As Integer) As Boolean
        Try
            Dim req As New DataRequest()
            req.Command = "ixnotro_Policies_SortOrder_u"
            req.CommandType = CommandType.StoredProcedure
            req.AddParameter("@SortOrder", sortorder)
            req.AddParameter("@ID", id)
            req.Transactional = False
            If Me._Helper.ExecuteNonQuery(req) > 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Inserts a policy with its type and initial sort order and returns the key from the NewID
    ''' column. Type is fixed here because Policies_Update does not send it.
    ''' </summary>
    Public Function Policies_Save(ByVal name As String, ByVal description As String, ByVal type As Integer, ByVal sortorder As Integer) As Integer
        Dim newID As Integer = 0

        Dim req As New DataRequest()
        req.Command = "ixnotro_Policies_i"
        req.CommandType = CommandType.StoredProcedure
        req.AddParameter("@Name", name)
        req.AddParameter("@Description", description)
        req.AddParameter("@Type", type)
        req.AddParameter("@SortOrder", sortorder)
        req.Transactional = False
        newID = Me._Helper.ExecuteAndReadInteger(req, "NewID")
        Return newID
    End Function

    ''' <summary>
    ''' Policy deletion goes through the shared DeleteByID helper.
    ''' </summary>
    Public Function Policies_Delete(ByVal id As Integer) As Boolean
        Return Me.DeleteByID(id, "ixnotro_Policies_d")
    End Function

    ''' <summary>
    ''' Lists the policies of one type code. The empty "Result" table is returned when no table
    ''' comes back.
    ''' </summary>
    Public Function Policies_GetAllByType(ByVal type As Integer) As DataTable
        Dim result As New DataTable("Result")
        Dim req As New DataRequest()
        req.Command = "ixnotro_Policies_ByType_s"
        req.AddParameter("@Type", type)
        req.CommandType = CommandType.StoredProcedure
        req.Transactional = False
        Dim ds As DataSet = Me._Helper.ExecuteDataSet(req)
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                result = ds.Tables(0)
            End If
        End If
        Return result

    End Function

#End Region

#Region " PricingLevels "

    ''' <summary>
    ''' Saves ten pricing levels in one call. Each slot pairs a type code with an amount, and all
    ''' ten pairs are always sent, so a caller with fewer levels must still fill every slot. Amounts
    ''' go as fixed-point text through _Culture. A True result means at least one row was affected,
    ''' not that all ten levels were stored.
    ''' </summary>
    Public Function PricingLevels_Update(ByVal pricingType1 As Integer, ByVal amount1 As Decimal, _
     ByVal pricingType2 As Integer, ByVal amount2 As Decimal, _
     ByVal pricingType3 As Integer, ByVal amount3 As Decimal, _
     ByVal pricingType4 As Integer, ByVal amount4 As Decimal, _
     ByVal pricingType5 As Integer, ByVal amount5 As Decimal, _
     ByVal pricingType6 As Integer, ByVal amount6 As Decimal, _
     ByVal pricingType7 As Integer, ByVal amount7 As Decimal, _
     ByVal pricingType8 As Integer, ByVal amount8 As Decimal, _
     ByVal pricingType9 As Integer, ByVal amount9 As Decimal, _
     ByVal pricingType10 As Integer, ByVal amount10 As Decimal) As Boolean
        Try
            Dim req As New DataRequest()
            req.Command = "ixnotro_PricingLevel_u"
            req.CommandType = CommandType.StoredProcedure
            req.AddParameter("@PricingType1", pricingType1)
            req.AddParameter("@Amount1", amount1.ToString("F", Me._Culture.NumberFormat))
            req.AddParameter("@PricingType2", pricingType2)
            req.AddParameter("@Amount2", amount2.ToString("F", Me._Culture.NumberFormat))
            req.AddParameter("@PricingType3", pricingType3)
            req.AddParameter("@Amount3", amount3.ToString("F", Me._Culture.NumberFormat))
            req.AddParameter("@PricingType4", pricingType4)
            req.AddParameter("@Amount4", amount4.ToString("F", Me._Culture.NumberFormat))
            req.AddParameter("@PricingType5", pricingType5)
            req.AddParameter("@Amount5", amount5.ToString("F", Me._Culture.NumberFormat))
            req.AddParameter("@PricingType6", pricingType6)
            req.AddParameter("@Amount6", amount6.ToString("F", Me._Culture.NumberFormat))
            req.AddParameter("@PricingType7", pricingType7)
            req.AddParameter("@Amount7", amount7.ToString("F", Me._Culture.NumberFormat))
            req.AddParameter("@PricingType8", pricingType8)
            req.AddParameter("@Amount8", amount8.ToString("F", Me._Culture.NumberFormat))
            req.AddParameter("@PricingType9", pricingType9)
            req.AddParameter("@Amount9", amount9.ToString("F", Me._Culture.NumberFormat))
            req.AddParameter("@PricingType10", pricingType10)
            req.AddParameter("@Amount10", amount10.ToString("F", Me._Culture.NumberFormat))
            req.Transactional = False
            If Me._Helper.ExecuteNonQuery(req) > 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Reads the stored pricing levels through RunSelectProcedure.
    ''' </summary>
    Public Function PricingLevels_GetAll() As DataTable

        Return Me.RunSelectProcedure("ixnotro_PricingLevel_s")

    End Function

#End Region

#Region " Product "

    ''' <summary>
    ''' Product keys are strings, so loading goes through SelectByStringID instead of SelectByID.
    ''' </summary>
    Public Function Product_Load(ByVal id As String) As DataTable

        Return Me.SelectByStringID(id, "ixnotro_Product_s")

    End Function

    ''' <summary>
    ''' Overwrites a product by its string key with every editable field at once. A caller must pass
    ''' current values for any field it does not mean to change. The product type is not among the
    ''' parameters, so it keeps whatever value Product_Save stored. Flags go as 1 or 0, and prices,
    ''' fee and dimensions as fixed-point text through _Culture.
    ''' </summary>
    Public Function Product_Update(ByVal id As String, ByVal productName As String, ByVal listPrice As Decimal, ByVal sitePrice As Decimal, ByVal siteCost As Decimal, ByVal metaKeywords As String, ByVal metaDescription As String, ByVal metaTitle As String, ByVal taxExempt As Boolean, ByVal taxClass As Integer, ByVal nonShipping As Boolean, ByVal shipSeparately As Boolean, ByVal dropShipMode As Integer, ByVal shippingWeight As Double, ByVal shippingLength As Double, ByVal shippingWidth As Double, ByVal shippingHeight As Double, ByVal status As Integer, ByVal imageFileSmall As String, ByVal imageFileMedium As String, ByVal minimumQty As Integer, ByVal parentID As Integer, ByVal variantDisplayMode As Integer, ByVal inventoryAvailableQty As Integer, ByVal inventoryLowStockNotice As Integer, ByVal inventoryStatus As Integer, ByVal inventoryNotAvailableStatus As Integer, ByVal inventoryNotAvailableMessage As String, ByVal shortDescription As String, ByVal longDescription As String, ByVal manufacturerID As Integer, ByVal vendorID As Integer, ByVal giftWrapAllowed As Boolean, ByVal extraShipFee As Decimal) As Boolean
        Dim result As Boolean = False
        Try
            Dim req As New DataRequest()
            req.Command = "ixnotro_Product_u"
            req.CommandType = CommandType.StoredProcedure
            req.AddParameter("@ID", id)
            req.AddParameter("@ProductName", productName)
            req.AddParameter("@ListPrice", listPrice.ToString("F", Me._Culture.NumberFormat))
            req.AddParameter("@SitePrice", sitePrice.ToString("F", Me._Culture.NumberFormat))
            req.AddParameter("@SiteCost", siteCost.ToString("F", Me._Culture.NumberFormat))
            req.AddParameter("@MetaKeywords", metaKeywords)
            req.AddParameter("@MetaDescription", metaDescription)
            req.AddParameter("@MetaTitle", metaTitle)
            If taxExempt Then
                req.AddParameter("@TaxExempt", 1)
            Else
                req.AddParameter("@TaxExempt", 0)
            End If
            req.AddParameter("@TaxClass", taxClass)
            If nonShipping Then
                req.AddParameter("@NonShipping", 1)
            Else
                req.AddParameter("@NonShipping", 0)
            End If
            If shipSeparately Then
                req.AddParameter("@ShipSeparately", 1)
            Else
                req.AddParameter("@ShipSeparately", 0)
            End If
            req.AddParameter("@DropShipMode", dropShipMode)
            req.AddParameter("@ShippingWeight", shippingWeight.ToString("F", Me._Culture.NumberFormat))
            req.AddParameter("@ShippingLength", shippingLength.ToString("F", Me._Culture.NumberFormat))
            req.AddParameter("@ShippingWidth", shippingWidth.ToString("F", Me._Culture.NumberFormat))
            req.AddParameter("@ShippingHeight", shippingHeight.ToString("F", Me._Culture.NumberFormat))
            req.AddParameter("@Status", status)
            req.AddParameter("@ImageFileSmall", imageFileSmall)
            req.AddParameter("@ImageFileMedium", imageFileMedium)
            req.AddParameter("@MinimumQty", minimumQty)
            req.AddParameter("@ParentID", parentID)
            req.AddParameter("@VariantDisplayMode", variantDisplayMode)
            req.AddParameter("@InventoryAvailableQty", inventoryAvailableQty)
            req.AddParameter("@InventoryLowStockNotice", inventoryLowStockNotice)
            req.AddParameter("@InventoryStatus", inventoryStatus)
            req.AddParameter("@InventoryNotAvailableStatus", inventoryNotAvailableStatus)
            req.AddParameter("@InventoryNotAvailableMessage", inventoryNotAvailableMessage)
            req.AddParameter("@ShortDescription", shortDescription)
            req.AddParameter("@LongDescription", longDescription)
            req.AddParameter("@ManufacturerID", manufacturerID)
            req.AddParameter("@VendorID", vendorID)
            If giftWrapAllowed Then
                req.AddParameter("@GiftWrapAllowed", 1)
            Else
                req.AddParameter("@GiftWrapAllowed", 0)
            End If
            req.AddParameter("@ExtraShipFee", extraShipFee.ToString("F", Me._Culture.NumberFormat))
            req.Transactional = False
            ' The result is True only when at least one row changed, so updating a key that
            ' matches no product gives False.
            If Me._Helper.ExecuteNonQuery(req) > 0 Then
                result = True
            Else
                result = False
            End If
            req = Nothing
        Catch ex As Exception
            Throw ex
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Inserts a product under a key chosen by the caller. Unlike Package_Save and the other
    ''' inserts, it reads no NewID and returns only whether a row was written. It takes the same
    ''' fields as Product_Update plus productTypeID, so keep the two parameter lists in step. With
    ''' no Try block, helper exceptions reach the caller directly.
    ''' </summary>
    Public Function Product_Save(ByVal id As String, ByVal productName As String, ByVal productTypeID As Integer, ByVal listPrice As Decimal, ByVal sitePrice As Decimal, ByVal siteCost As Decimal, ByVal metaKeywords As String, ByVal metaDescription As String, ByVal metaTitle As String, ByVal taxExempt As Boolean, ByVal taxClass As Integer, ByVal nonShipping As Boolean, ByVal shipSeparately As Boolean, ByVal dropShipMode As Integer, ByVal shippingWeight As Double, ByVal shippingLength As Double, ByVal shippingWidth As Double, ByVal shippingHeight As Double, ByVal status As Integer, ByVal imageFileSmall As String, ByVal imageFileMedium As String, ByVal minimumQty As Integer, ByVal parentID As Integer, ByVal variantDisplayMode As Integer, ByVal inventoryAvailableQty As Integer, ByVal inventoryLowStockNotice As Integer, ByVal inventoryStatus As Integer, ByVal inventoryNotAvailableStatus As Integer, ByVal inventoryNotAvailableMessage As String, ByVal shortDescription As String, ByVal longDescription As String, ByVal manufacturerID As Integer, ByVal vendorID As Integer, ByVal giftWrapAllowed As Boolean, ByVal extraShipFee As Decimal) As Boolean
        Dim result As Boolean = False

        Dim req As New DataRequest()
        req.Command = "ixnotro_Product_i"
        req.CommandType = CommandType.StoredProcedure
        req.AddParameter("@ID", id)
        req.AddParameter("@ProductName", productName)
        req.AddParameter("@ProductTypeID", productTypeID)
        req.AddParameter("@ListPrice", listPrice.ToString("F", Me._Culture.NumberFormat))
        req.AddParameter("@SitePrice", sitePrice.ToString("F", Me._Culture.NumberFormat))
        req.AddParameter("@SiteCost", siteCost.ToString("F", Me._Culture.NumberFormat))
        req.AddParameter("@MetaKeywords", metaKeywords)
        req.AddParameter("@MetaDescription", metaDescription)
        req.AddParameter("@MetaTitle", metaTitle)
        If taxExempt Then
            req.AddParameter("@TaxExempt", 1)
        Else
            req.AddParameter("@TaxExempt", 0)
        End If
        req.AddParameter("@TaxClass", taxClass)
        If nonShipping Then
            req.AddParameter("@NonShipping", 1)
        Else
            req.AddParameter("@NonShipping", 0)
        End If
        If shipSeparately Then
            req.AddParameter("@ShipSeparately", 1)
        Else
            req.AddParameter("@ShipSeparately", 0)
        End If
        req.AddParameter("@DropShipMode", dropShipMode)
        req.AddParameter("@ShippingWeight", shippingWeight.ToString("F", Me._Culture.NumberFormat))
        req.AddParameter("@ShippingLength", shippingLength.ToString("F", Me._Culture.NumberFormat))
        req.AddParameter("@ShippingWidth", shippingWidth.ToString("F", Me._Culture.NumberFormat))
        req.AddParameter("@ShippingHeight", shippingHeight.ToString("F", Me._Culture.NumberFormat))
        req.AddParameter("@Status", status)
        req.AddParameter("@ImageFileSmall", imageFileSmall)
        req.AddParameter("@ImageFileMedium", imageFileMedium)
        req.AddParameter("@MinimumQty", minimumQty)
        req.AddParameter("@ParentID", parentID)
        req.AddParameter("@VariantDisplayMode", variantDisplayMode)
        req.AddParameter("@InventoryAvailableQty", inventoryAvailableQty)
        req.AddParameter("@InventoryLowStockNotice", inventoryLowStockNotice)
        req.AddParameter("@InventoryStatus", inventoryStatus)
        req.AddParameter("@InventoryNotAvailableStatus", inventoryNotAvailableStatus)
        req.AddParameter("@InventoryNotAvailableMessage", inventoryNotAvailableMessage)
        req.AddParameter("@ShortDescription", shortDescription)
        req.AddParameter("@LongDescription", longDescription)
        req.AddParameter("@ManufacturerID", manufacturerID)
        req.AddParameter("@VendorID", vendorID)
        If giftWrapAllowed Then
            req.AddParameter("@GiftWrapAllowed", 1)
        Else
            req.AddParameter("@GiftWrapAllowed", 0)
        End If
        req.AddParameter("@ExtraShipFee", extraShipFee.ToString("F", Me._Culture.NumberFormat))
        req.Transactional = False
        If Me._Helper.ExecuteNonQuery(req) > 0 Then
            result = True
        Else
            result = False
        End If
        req = Nothing

        Return result
    End Function

    ''' <summary>
    ''' Product deletion uses DeleteByStringID to match the string product keys.
    ''' </summary>
    Public Function Product_Delete(ByVal ID As String) As Boolean
        Return Me.DeleteByStringID(ID, "ixnotro_Product_d")
    End Function

    ''' <summary>
    ''' Returns the full product list through RunSelectProcedure.
    ''' </summary>
    Public Function Product_SelectAll() As DataTable

        Return Me.RunSelectProcedure("ixnotro_Product_All_s")

    End Function

    ''' <summary>
    ''' Returns products whose price falls between lowPrice and highPrice, ordered by the sortType
    ''' code as the procedure reads it. Both bounds go as fixed-point text through _Culture, so 9.5
    ''' becomes "9.50" when that format has two digits. The empty "Results" table is returned when
    ''' no table comes back.
    ''' </summary>
    Public Function Product_SelectByPriceRange(ByVal lowPrice As Decimal, ByVal highPrice As Decimal, ByVal sortType As Integer) As DataTable
        Dim results As New DataTable("Results")
        Dim req As New DataRequest()
        req.Command = "ixnotro_Products_ByPrice_s"
        req.CommandType = CommandType.StoredProcedure
        req.AddParameter("@LowPrice", lowPrice.ToString("F", Me._Culture.NumberFormat))
        req.AddParameter("@HighPrice", highPrice.ToString("F", Me._Culture.NumberFormat))
        req.AddParameter("@SortType", sortType)
        req.Transactional = False

        Dim ds As DataSet = Me._Helper.ExecuteDataSet(req)

        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                results = ds.Tables(0)
            End If
        End If

        ds = Nothing

        Return results

    End Function

#End Region


End Class
