Imports System.Web
Imports System.Globalization
Imports TorriTra.Encryption

Partial Public Class DataFunctions
    Implements IDisposable

#Region " Helper Object and properties "

#End Region

#Region " Culture Property "

#End Region

#Region " Order "

    ''' <summary>
    ''' Inserts a new order row through the "ixnotro_Order_i" procedure and returns the integer the
    ''' helper reads from the "NewID" column of the result. Money and date values are turned into
    ''' strings here, using the _Culture formats, rather than passed as typed values. Order_Update
    ''' takes the same list of values plus the ID returned here.
    ''' </summary>
    Public Function Order_Save(ByVal affiliateID As Int32, _
          ByVal billingAddressXml As String, ByVal completedOrderID As String, ByVal downloadKey As String, ByVal grandTotal As Decimal, ByVal handlingFee As Decimal, ByVal orderDiscountsTotal As Decimal, _
          ByVal paymentStatus As Int32, ByVal salt As String, ByVal shippingDiscountsTotal As Decimal, ByVal shippingTotal As Decimal, ByVal statusCode As Int32, ByVal subTotal As Decimal, ByVal taxTotal As Decimal, _
          ByVal timeOfOrder As DateTime, ByVal userID As Int32, ByVal userName As String, ByVal giftWrapCharge As Decimal, ByVal instructions As String, ByVal shippingStatus As Int32) As Int32
        ' Starts at 0 and is replaced by whatever ExecuteAndReadInteger returns for "NewID".
        Dim ID As Int32 = 0
        Dim Req As New DataRequest
        Req.Command = "ixnotro_Order_i"
        Req.CommandType = CommandType.StoredProcedure
        Req.AddParameter("@AffiliateID", affiliateID)
        Req.AddParameter("@BillingAddress", billingAddressXml)
        Req.AddParameter("@Salt", salt)
        Req.AddParameter("@CompletedOrderID", completedOrderID)
        Req.AddParameter("@DownloadKey", downloadKey)
        ' The "F" pattern writes a fixed-point number with the culture's NumberDecimalDigits
        ' places. With two places, 19.999 becomes "20.00". The decimal separator also comes from
        ' _Culture, so the procedure must parse text in that same culture. The other money
        ' parameters below follow the same rule.
        Req.AddParameter("@GrandTotal", grandTotal.ToString("F", _Culture.NumberFormat))
        Req.AddParameter("@HandlingFee", handlingFee.ToString("F", _Culture.NumberFormat))
        Req.AddParameter("@OrderDiscountsTotal", orderDiscountsTotal.ToString("F", _Culture.NumberFormat))
        Req.AddParameter("@PaymentStatus", paymentStatus)
        Req.AddParameter("@ShippingDiscountsTotal", shippingDiscountsTotal.ToString("F", _Culture.NumberFormat))
        Req.AddParameter("@ShippingTotal", shippingTotal.ToString("F", _Culture.NumberFormat))
        Req.AddParameter("@StatusCode", statusCode)
        Req.AddParameter("@SubTotal", subTotal.ToString("F", _Culture.NumberFormat))
        Req.AddParameter("@TaxTotal", taxTotal.ToString("F", _Culture.NumberFormat))
        ' The "s" pattern gives the sortable form year-month-day, then "T", then
        ' hours:minutes:seconds. It has no time zone offset and drops milliseconds. timeOfOrder is
        ' sent as given, with no conversion to UTC.
        Req.AddParameter("@TimeOfOrder", timeOfOrder.ToString("s", _Culture.DateTimeFormat))
        Req.AddParameter("@UserID", userID)
        Req.AddParameter("@UserName", userName)
        Req.AddParameter("@GiftWrapCharge", giftWrapCharge.ToString("F", _Culture.NumberFormat))
        Req.AddParameter("@Instructions", instructions)
        ' LastUpdated is always stamped here from the UTC clock and is never taken from the
        ' caller. TimeOfOrder is whatever kind of time the caller supplied, so the two values may
        ' not share a time zone.
        Req.AddParameter("@LastUpdated", DateTime.UtcNow.ToString("s", _Culture.DateTimeFormat))
        Req.AddParameter("@ShippingStatus", shippingStatus)
        Req.Transactional = False
        ' The returned ID is what later calls such as Order_Update, OrderItem_Save, OrderNote_Save
        ' and OrderPayment_Save use as the order key.
        ID = _Helper.ExecuteAndReadInteger(Req, "NewID")
        Return ID
    End Function
    ''' <summary>
    ''' Rewrites every column of an existing order, keyed by ID, through "ixnotro_Order_u". Every
    ''' value must be supplied, even those that have not changed. The salt sent here should match
    ''' the one already saved for the order, because OrderPayment_Load decodes stored card numbers
    ''' with the salt read back through Order_GetSalt.
    ''' </summary>
    Public Function Order_Update(ByVal ID As Int32, ByVal affiliateID As Int32, _
         ByVal billingAddressXml As String, ByVal completedOrderID As String, ByVal downloadKey As String, ByVal grandTotal As Decimal, ByVal handlingFee As Decimal, ByVal orderDiscountsTotal As Decimal, _
         ByVal paymentStatus As Int32, ByVal salt As String, ByVal shippingDiscountsTotal As Decimal, ByVal shippingTotal As Decimal, ByVal statusCode As Int32, ByVal subTotal As Decimal, ByVal taxTotal As Decimal, _
         ByVal timeOfOrder As DateTime, ByVal userID As Int32, ByVal userName As String, ByVal giftWrapCharge As Decimal, ByVal instructions As String, ByVal shippingStatus As Int32) As Boolean
        Dim R As New DataRequest
        R.Command = "ixnotro_Order_u"
        R.CommandType = CommandType.StoredProcedure
        R.AddParameter("@ID", ID)
        R.AddParameter("@AffiliateID", affiliateID)
        R.AddParameter("@BillingAddress", billingAddressXml)
        R.AddParameter("@Salt", salt)
        R.AddParameter("@CompletedOrderID", completedOrderID)
        R.AddParameter("@DownloadKey", downloadKey)
        R.AddParameter("@GrandTotal", grandTotal.ToString("F", _Culture.NumberFormat))
        R.AddParameter("@HandlingFee", handlingFee.ToString("F", _Culture.NumberFormat))
        R.AddParameter("@OrderDiscountsTotal", orderDiscountsTotal.ToString("F", _Culture.NumberFormat))
        R.AddParameter("@PaymentStatus", paymentStatus)
        R.AddParameter("@ShippingDiscountsTotal", shippingDiscountsTotal.ToString("F", _Culture.NumberFormat))
        R.AddParameter("@ShippingTotal", shippingTotal.ToString("F", _Culture.NumberFormat))
        R.AddParameter("@StatusCode", statusCode)
        R.AddParameter("@SubTotal", subTotal.ToString("F", _Culture.NumberFormat))
        R.AddParameter("@TaxTotal", taxTotal.ToString("F", _Culture.NumberFormat))
        R.AddParameter("@TimeOfOrder", timeOfOrder.ToString("s", _Culture.DateTimeFormat))
        R.AddParameter("@UserID", userID)
        R.AddParameter("@UserName", userName)
        R.AddParameter("@GiftWrapCharge", giftWrapCharge.ToString("F", _Culture.NumberFormat))
        R.AddParameter("@Instructions", instructions)
        ' LastUpdated is taken from the current UTC time on every update, just as it is on insert.
        R.AddParameter("@LastUpdated", DateTime.UtcNow.ToString("s", _Culture.DateTimeFormat))
        R.AddParameter("@ShippingStatus", shippingStatus)
        R.Transactional = False
        ' The result is True only when ExecuteNonQuery returns a count above zero. A count of
        ' zero, for example when no order has this ID, gives False rather than an error.
        If _Helper.ExecuteNonQuery(R) > 0 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Returns orders with a given status code whose dates fall between StartDate and EndDate, with
    ''' EndDate widened to cover its whole day. When the helper returns no data set or no tables,
    ''' the caller gets an empty table named "Result".
    ''' </summary>
    Public Function Orders_FindOrdersByTypeAndDate(ByVal statusCode As Int32, ByVal StartDate As DateTime, ByVal EndDate As DateTime) As DataTable
        Dim dt As New DataTable("Result")
        Dim R As New DataRequest
        R.Command = "ixnotro_Orders_ByTypeAndDate_s"
        R.CommandType = CommandType.StoredProcedure
        R.AddParameter("@StatusCode", statusCode)
        R.AddParameter("@StartDate", StartDate.ToString("s", _Culture.DateTimeFormat))
        ' Adding one day and then taking away one millisecond moves a midnight EndDate to
        ' 23:59:59.999 of that same day. The "s" pattern below then writes it as 23:59:59, so the
        ' whole day the caller named is included. The parameter is ByVal, so the caller's own
        ' value is not changed.
        EndDate = EndDate.AddDays(1.0)
        EndDate = EndDate.AddMilliseconds(-1)
        R.AddParameter("@EndDate", EndDate.ToString("s", _Culture.DateTimeFormat))
        R.Transactional = False
        ' When a table does come back, it replaces the empty "Result" table, so the returned
        ' table's name is whatever the helper gave it.
        Dim ds As DataSet = _Helper.ExecuteDataSet(R)
        If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
            dt = ds.Tables(0)
        End If
        Return dt
    End Function
    ''' <summary>
    ''' Looks up the salt column of one order by its ID. OrderPayment_Load, OrderPayment_Update and
    ''' OrderPayment_Save use this salt to build their TripleDesEncryption. When no row is found the
    ''' result stays an empty string, so the order must have been saved before its payments are
    ''' encoded or decoded.
    ''' </summary>
    Protected Function Order_GetSalt(ByVal id As Int32) As String
        Dim dt As DataTable
        Dim Salt As String = ""

        dt = SelectByID(id, "ixnotro_Order_Salt_s")

        If (dt IsNot Nothing AndAlso dt.Rows.Count > 0) Then
            ' Only the first row is read. The Object value from the column is turned into a String
            ' by late conversion.
            Salt = dt.Rows(0)("salt")
        End If

        dt = Nothing
        Return Salt
    End Function
    ''' <summary>
    ''' Returns whatever "ixnotro_Order_Unpaid_s" selects, with no date range or filter passed from
    ''' this side.
    ''' </summary>
    Public Function Orders_FindUnpaid() As DataTable
        Return Me.RunSelectProcedure("ixnotro_Order_Unpaid_s")
    End Function
    ''' <summary>
    ''' Same as Orders_FindUnpaid, but uses the unshipped procedure.
    ''' </summary>
    Public Function Orders_FindUnshipped() As DataTable
        Return Me.RunSelectProcedure("ixnotro_Order_Unshipped_s")
    End Function
    ''' <summary>
    ''' Changes only the status code of one order and leaves its other columns alone. Use this
    ''' rather than Order_Update when only the status moves on. The result is True when the helper's
    ''' count is above zero.
    ''' </summary>
    Public Function Order_UpdateStatus(ByVal orderID As Integer, ByVal statusCode As Integer) As Boolean
        Dim R As New DataRequest
        R.Command = "ixnotro_Order_Status_u"
        R.CommandType = CommandType.StoredProcedure
        R.AddParameter("@ID", orderID)
        R.AddParameter("@StatusCode", statusCode)
        R.Transactional = False
        If _Helper.ExecuteNonQuery(R) > 0 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Changes only the payment status of one order, keyed by its ID. The result is True when the
    ''' helper's count is above zero.
    ''' </summary>
    Public Function Order_UpdatePaymentStatus(ByVal orderID As Integer, ByVal paymentStatus As Integer) As Boolean
        Dim R As New DataRequest
        R.Command = "ixnotro_Order_PaymentStatus_u"
        R.CommandType = CommandType.StoredProcedure
        R.AddParameter("@ID", orderID)
        R.AddParameter("@PaymentStatus", paymentStatus)
        R.Transactional = False
        If _Helper.ExecuteNonQuery(R) > 0 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Changes only the shipping status of one order, keyed by its ID. The result is True when the
    ''' helper's count is above zero.
    ''' </summary>
    Public Function Order_UpdateShippingStatus(ByVal orderID As Integer, ByVal shippingStatus As Integer) As Boolean
        Dim R As New DataRequest
        R.Command = "ixnotro_Order_ShippingStatus_u"
        R.CommandType = CommandType.StoredProcedure
        R.AddParameter("@ID", orderID)
        R.AddParameter("@ShippingStatus", shippingStatus)
        R.Transactional = False
        If _Helper.ExecuteNonQuery(R) > 0 Then Return True
        Return False
    End Function

#End Region

#Region "NewOrderManager"

    ''' <summary>
    ''' The OrderManager2 lookups all work the same way and differ only in the procedure they call.
    ''' Each sends StartDate and EndDate in the "s" pattern. Unlike Orders_FindOrdersByTypeAndDate,
    ''' EndDate is not widened to the end of its day: the exact instant the caller passes is what
    ''' gets sent.
    ''' </summary>
    Public Function OrderManager2_All(ByVal StartDate As DateTime, ByVal EndDate As DateTime) As DataTable
        ' The name "ixnotro_Orders" is kept only when nothing comes back. When a result arrives,
        ' ds.Tables(0) replaces this table.
        Dim dt As New DataTable("ixnotro_Orders")
        Dim R As New DataRequest
        R.Command = "ixnotro_OrderManager2_All_s"
        R.CommandType = CommandType.StoredProcedure
        R.AddParameter("@StartDate", StartDate.ToString("s", _Culture.DateTimeFormat))
        R.AddParameter("@EndDate", EndDate.ToString("s", _Culture.DateTimeFormat))
        R.Transactional = False
        Dim ds As DataSet = _Helper.ExecuteDataSet(R)
        ' An empty table, never Nothing, is returned when the helper gives no data set or a set
        ' with no tables.
        If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then dt = ds.Tables(0)
        Return dt
    End Function
    ''' <summary>
    ''' Uses the on-hold procedure, with the same date handling and empty-table fallback as
    ''' OrderManager2_All.
    ''' </summary>
    Public Function OrderManager2_OnHold(ByVal StartDate As DateTime, ByVal EndDate As DateTime) As DataTable
        Dim dt As New DataTable("ixnotro_Orders")
        Dim R As New DataRequest
        R.Command = "ixnotro_OrderManager2_OnHold_s"
        R.CommandType = CommandType.StoredProcedure
        R.AddParameter("@StartDate", StartDate.ToString("s", _Culture.DateTimeFormat))
        R.AddParameter("@EndDate", EndDate.ToString("s", _Culture.DateTimeFormat))
        R.Transactional = False
        Dim ds As DataSet = _Helper.ExecuteDataSet(R)
        If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then dt = ds.Tables(0)
        Return dt
    End Function
    ''' <summary>
    ''' Uses the problem procedure, with the same date handling and empty-table fallback as
    ''' OrderManager2_All.
    ''' </summary>
    Public Function OrderManager2_Problem(ByVal StartDate As DateTime, ByVal EndDate As DateTime) As DataTable
        Dim dt As New DataTable("ixnotro_Orders")
        Dim R As New DataRequest
        R.Command = "ixnotro_OrderManager2_Problem_s"
        R.CommandType = CommandType.StoredProcedure
        R.AddParameter("@StartDate", StartDate.ToString("s", _Culture.DateTimeFormat))
        R.AddParameter("@EndDate", EndDate.ToString("s", _Culture.DateTimeFormat))
        R.Transactional = False
        Dim ds As DataSet = _Helper.ExecuteDataSet(R)
        If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then dt = ds.Tables(0)
        Return dt
    End Function
    ''' <summary>
    ''' Uses the unpaid procedure. It differs from Orders_FindUnpaid by taking a date range.
    ''' </summary>
    Public Function OrderManager2_UnPaid(ByVal StartDate As DateTime, ByVal EndDate As DateTime) As DataTable
        Dim dt As New DataTable("ixnotro_Orders")
        Dim R As New DataRequest
        R.Command = "ixnotro_OrderManager2_Unpaid_s"
        R.CommandType = CommandType.StoredProcedure
        R.AddParameter("@StartDate", StartDate.ToString("s", _Culture.DateTimeFormat))
        R.AddParameter("@EndDate", EndDate.ToString("s", _Culture.DateTimeFormat))
        R.Transactional = False
        Dim ds As DataSet = _Helper.ExecuteDataSet(R)
        If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then dt = ds.Tables(0)
        Return dt
    End Function
    ''' <summary>
    ''' Uses the unshipped procedure. It differs from Orders_FindUnshipped by taking a date range.
    ''' </summary>
    Public Function OrderManager2_UnShipped(ByVal StartDate As DateTime, ByVal EndDate As DateTime) As DataTable
        Dim dt As New DataTable("ixnotro_Orders")
        Dim R As New DataRequest
        R.Command = "ixnotro_OrderManager2_Unshipped_s"
        R.CommandType = CommandType.StoredProcedure
        R.AddParameter("@StartDate", StartDate.ToString("s", _Culture.DateTimeFormat))
        R.AddParameter("@EndDate", EndDate.ToString("s", _Culture.DateTimeFormat))
        R.Transactional = False
        Dim ds As DataSet = _Helper.ExecuteDataSet(R)
        If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then dt = ds.Tables(0)
        Return dt
    End Function
    ''' <summary>
    ''' Uses the completed procedure, with the same date handling and empty-table fallback as
    ''' OrderManager2_All.
    ''' </summary>
    Public Function OrderManager2_Completed(ByVal StartDate As DateTime, ByVal EndDate As DateTime) As DataTable
        Dim dt As New DataTable("ixnotro_Orders")
        Dim R As New DataRequest
        R.Command = "ixnotro_OrderManager2_Completed_s"
        R.CommandType = CommandType.StoredProcedure
        R.AddParameter("@StartDate", StartDate.ToString("s", _Culture.DateTimeFormat))
        R.AddParameter("@EndDate", EndDate.ToString("s", _Culture.DateTimeFormat))
        R.Transactional = False
        Dim ds As DataSet = _Helper.ExecuteDataSet(R)
        If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then dt = ds.Tables(0)
        Return dt
    End Function

#End Region

#Region " OrderItem "

    ''' <summary>
    ''' Loads one order item by its own row ID. To get all items of an order, use
    ''' OrderItemCollection_GetCollectionForOrder instead.
    ''' </summary>
    Function OrderItem_Load( _
          ByVal id As Integer _
          ) As DataTable
        Return SelectByID(id, "ixnotro_OrderItem_s")
    End Function

    ''' <summary>
    ''' Rewrites every column of one order item, keyed by id, through "ixnotro_OrderItem_u". It
    ''' takes the same values as OrderItem_Save plus the row ID. The result is True when the
    ''' helper's count is above zero.
    ''' </summary>
    Function OrderItem_Update( _
          ByVal id As Integer, _
          ByVal orderid As Integer, _
          ByVal productid As String, _
          ByVal displayName As String, _
          ByVal originalBasePrice As Decimal, _
          ByVal sitePrice As Decimal, _
          ByVal adjustedSitePrice As Decimal, _
          ByVal siteCost As Decimal, _
          ByVal qty As Integer, _
          ByVal lineTotal As Decimal, _
          ByVal lineTaxTotal As Decimal, _
          ByVal packageID As Integer, _
          ByVal statusCode As Integer, _
          ByVal shipSeparately As Integer, _
          ByVal nonShipping As Integer, _
          ByVal dropShipAddressID As Integer, _
          ByVal dropShipMode As Integer, _
          ByVal taxClass As Integer, _
          ByVal taxExempt As Integer, _
          ByVal weight As Double, _
          ByVal length As Double, _
          ByVal width As Double, _
          ByVal height As Double, _
          ByVal minimumQty As Integer, _
          ByVal displayDescription As String, _
          ByVal imageURL As String, _
          ByVal extraInfo As String, _
          ByVal giftWrap As Boolean, _
          ByVal giftWrapMessage As String, _
          ByVal giftWrapAllowed As Boolean, _
          ByVal inventoryKey As String, _
          ByVal shippingCost As Decimal, _
          ByVal qtyShipped As Integer, _
          ByVal qtyReturned As Integer, _
          ByVal parentID As Integer _
          ) As Boolean
        Try
            Dim Req As New DataRequest
            Req.Command = "ixnotro_OrderItem_u"
            Req.CommandType = CommandType.StoredProcedure

            Req.AddParameter("@ID", id)
            Req.AddParameter("@OrderID", orderid)
            Req.AddParameter("@ProductID", productid)
            Req.AddParameter("@DisplayName", displayName)
            ' Prices, costs and totals are sent as "F"-formatted text in _Culture, just as they
            ' are for orders.
            Req.AddParameter("@OriginalBasePrice", originalBasePrice.ToString("F", _Culture.NumberFormat))
            Req.AddParameter("@SitePrice", sitePrice.ToString("F", _Culture.NumberFormat))
            Req.AddParameter("@AdjustedSitePrice", adjustedSitePrice.ToString("F", _Culture.NumberFormat))
            Req.AddParameter("@SiteCost", siteCost.ToString("F", _Culture.NumberFormat))
            Req.AddParameter("@Qty", qty)
            Req.AddParameter("@LineTotal", lineTotal.ToString("F", _Culture.NumberFormat))
            Req.AddParameter("@LineTaxTotal", lineTaxTotal.ToString("F", _Culture.NumberFormat))
            Req.AddParameter("@PackageID", packageID)
            Req.AddParameter("@StatusCode", statusCode)
            Req.AddParameter("@ShipSeparately", shipSeparately)
            Req.AddParameter("@NonShipping", nonShipping)
            Req.AddParameter("@DropShipAddressID", dropShipAddressID)
            Req.AddParameter("@DropShipMode", dropShipMode)
            Req.AddParameter("@TaxClass", taxClass)
            Req.AddParameter("@TaxExempt", taxExempt)
            ' The Double dimensions also go through "F". With two decimal places, a weight of
            ' 1.005 becomes text of about "1.00" or "1.01", depending on how the Double is stored,
            ' so any precision past the culture's digit count is lost.
            Req.AddParameter("@Weight", weight.ToString("F", _Culture.NumberFormat))
            Req.AddParameter("@Length", length.ToString("F", _Culture.NumberFormat))
            Req.AddParameter("@Width", width.ToString("F", _Culture.NumberFormat))
            Req.AddParameter("@Height", height.ToString("F", _Culture.NumberFormat))
            Req.AddParameter("@MinimumQty", minimumQty)
            Req.AddParameter("@DisplayDescription", displayDescription)
            Req.AddParameter("@ImageURL", imageURL)
            ' The procedure's parameter is named ExtraInformation, while the argument is
            ' extraInfo.
            Req.AddParameter("@ExtraInformation", extraInfo)
            Req.AddParameter("@ShippingCost", shippingCost.ToString("F", _Culture.NumberFormat))
            ' The Boolean flags are sent as the integers 1 and 0.
            If giftWrap Then
                Req.AddParameter("@GiftWrap", 1)
            Else
                Req.AddParameter("@GiftWrap", 0)
            End If
            Req.AddParameter("@GiftWrapMessage", giftWrapMessage)
            If giftWrapAllowed Then
                Req.AddParameter("@GiftWrapAllowed", 1)
            Else
                Req.AddParameter("@GiftWrapAllowed", 0)
            End If
            Req.AddParameter("@InventoryKey", inventoryKey)
            Req.AddParameter("@QtyShipped", qtyShipped)
            Req.AddParameter("@QtyReturned", qtyReturned)
            Req.AddParameter("@ParentID", parentID)
            Req.Transactional = False

            ' Any exception from the helper reaches the caller through the Catch block below.
            ' Otherwise the method returns True only for a count above zero.
            If _Helper.ExecuteNonQuery(Req) > 0 Then Return True
            Return False
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new order item for orderid and returns the integer read from the "NewID" column.
    ''' The value formatting and the 1/0 flag handling are the same as in OrderItem_Update. parentID
    ''' links this item to another item row.
    ''' </summary>
    Function OrderItem_Save( _
          ByVal orderid As Integer, _
          ByVal productid As String, _
          ByVal displayName As String, _
          ByVal originalBasePrice As Decimal, _
          ByVal sitePrice As Decimal, _
          ByVal adjustedSitePrice As Decimal, _
          ByVal siteCost As Decimal, _
          ByVal qty As Integer, _
          ByVal lineTotal As Decimal, _
          ByVal lineTaxTotal As Decimal, _
          ByVal packageID As Integer, _
          ByVal statusCode As Integer, _
          ByVal shipSeparately As Integer, _
          ByVal nonShipping As Integer, _
          ByVal dropShipAddressID As Integer, _
          ByVal dropShipMode As Integer, _
          ByVal taxClass As Integer, _
          ByVal taxExempt As Integer, _
          ByVal weight As Double, _
          ByVal length As Double, _
          ByVal width As Double, _
          ByVal height As Double, _
          ByVal minimumQty As Integer, _
          ByVal displayDescription As String, _
          ByVal imageURL As String, _
          ByVal extraInfo As String, _
          ByVal giftWrap As Boolean, _
          ByVal giftWrapMessage As String, _
          ByVal giftWrapAllowed As Boolean, _
          ByVal inventoryKey As String, _
          ByVal shippingCost As Decimal, _
          ByVal qtyShipped As Integer, _
          ByVal qtyReturned As Integer, _
          ByVal parentID As Integer _
          ) As Integer

        ' Stays 0 unless the helper returns a value for "NewID".
        Dim ID As Int32 = 0
        Dim Req As New DataRequest
        Req.Command = "ixnotro_OrderItem_i"
        Req.CommandType = CommandType.StoredProcedure

        Req.AddParameter("@OrderID", orderid)
        Req.AddParameter("@ProductID", productid)
        Req.AddParameter("@DisplayName", displayName)
        Req.AddParameter("@OriginalBasePrice", originalBasePrice.ToString("F", _Culture.NumberFormat))
        Req.AddParameter("@SitePrice", sitePrice.ToString("F", _Culture.NumberFormat))
        Req.AddParameter("@AdjustedSitePrice", adjustedSitePrice.ToString("F", _Culture.NumberFormat))
        Req.AddParameter("@SiteCost", siteCost.ToString("F", _Culture.NumberFormat))
        Req.AddParameter("@Qty", qty)
        Req.AddParameter("@LineTotal", lineTotal.ToString("F", _Culture.NumberFormat))
        Req.AddParameter("@LineTaxTotal", lineTaxTotal.ToString("F", _Culture.NumberFormat))
        Req.AddParameter("@PackageID", packageID)
        Req.AddParameter("@StatusCode", statusCode)
        Req.AddParameter("@ShipSeparately", shipSeparately)
        Req.AddParameter("@NonShipping", nonShipping)
        Req.AddParameter("@DropShipAddressID", dropShipAddressID)
        Req.AddParameter("@DropShipMode", dropShipMode)
        Req.AddParameter("@TaxClass", taxClass)
        Req.AddParameter("@TaxExempt", taxExempt)
        Req.AddParameter("@Weight", weight.ToString("F", _Culture.NumberFormat))
        Req.AddParameter("@Length", length.ToString("F", _Culture.NumberFormat))
        Req.AddParameter("@Width", width.ToString("F", _Culture.NumberFormat))
        Req.AddParameter("@Height", height.ToString("F", _Culture.NumberFormat))
        Req.AddParameter("@MinimumQty", minimumQty)
        Req.AddParameter("@DisplayDescription", displayDescription)
        Req.AddParameter("@ImageURL", imageURL)
        Req.AddParameter("@ExtraInformation", extraInfo)
        Req.AddParameter("@ShippingCost", shippingCost.ToString("F", _Culture.NumberFormat))
        ' GiftWrap and GiftWrapAllowed go to the procedure as 1 or 0, not as Boolean values.
        If giftWrap Then
            Req.AddParameter("@GiftWrap", 1)
        Else
            Req.AddParameter("@GiftWrap", 0)
        End If
        Req.AddParameter("@GiftWrapMessage", giftWrapMessage)
        If giftWrapAllowed Then
            Req.AddParameter("@GiftWrapAllowed", 1)
        Else
            Req.AddParameter("@GiftWrapAllowed", 0)
        End If
        Req.AddParameter("@InventoryKey", inventoryKey)
        Req.AddParameter("@QtyShipped", qtyShipped)
        Req.AddParameter("@QtyReturned", qtyReturned)
        Req.AddParameter("@ParentID", parentID)
        Req.Transactional = False

        ID = _Helper.ExecuteAndReadInteger(Req, "NewID")

        Return ID
    End Function

    ''' <summary>
    ''' Deletes one order item by its row ID, using the shared DeleteByID helper.
    ''' </summary>
    Function OrderItem_Delete( _
           ByVal id As Integer _
           ) As Boolean
        Return DeleteByID(id, "ixnotro_OrderItem_d")
    End Function

#End Region

#Region " OrderCoupon "

    ''' <summary>
    ''' Links a coupon code to an order. The pair of orderID and couponCode is what
    ''' OrderCoupon_Remove uses later to find the link again. The result is True when the helper's
    ''' count is above zero.
    ''' </summary>
    Function OrderCoupon_Add( _
          ByVal couponCode As String, _
          ByVal orderID As Integer _
         ) As Boolean
        Try
            Dim Req As New DataRequest
            Req.Command = "ixnotro_OrderCoupon_i"
            Req.CommandType = CommandType.StoredProcedure

            Req.AddParameter("@OrderID", orderID)
            Req.AddParameter("@CouponCode", couponCode)
            Req.Transactional = False

            If (_Helper.ExecuteNonQuery(Req) > 0) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Removes the link between one coupon code and one order, matched by both values. The result
    ''' is True when the helper's count is above zero, and False when no such link was found.
    ''' </summary>
    Function OrderCoupon_Remove( _
           ByVal couponCode As String, _
             ByVal orderID As Integer _
            ) As Boolean
        Try
            Dim Req As New DataRequest
            Req.Command = "ixnotro_OrderCoupon_d"
            Req.CommandType = CommandType.StoredProcedure
            Req.AddParameter("@OrderID", orderID)
            Req.AddParameter("@CouponCode", couponCode)
            Req.Transactional = False
            If (_Helper.ExecuteNonQuery(Req) > 0) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region " OrderNote "

    ''' <summary>
    ''' Loads one note by its row ID.
    ''' </summary>
    Function OrderNote_Load( _
          ByVal id As Integer _
          ) As DataTable
        Return SelectByID(id, "ixnotro_OrderNote_s")
    End Function

    ''' <summary>
    ''' Rewrites one note's order ID, audit date and text, keyed by id. The result is True when the
    ''' helper's count is above zero.
    ''' </summary>
    Function OrderNote_Update( _
          ByVal id As Integer, _
          ByVal orderID As Integer, _
          ByVal auditDate As DateTime, _
          ByVal note As String _
          ) As Boolean
        Try
            Dim Req As New DataRequest
            Req.Command = "ixnotro_OrderNote_u"
            Req.CommandType = CommandType.StoredProcedure

            Req.AddParameter("@ID", id)
            Req.AddParameter("@OrderID", orderID)
            ' auditDate is sent in the "s" pattern with no conversion, so its time zone is
            ' whatever the caller used.
            Req.AddParameter("@AuditDate", auditDate.ToString("s", _Culture.DateTimeFormat))
            Req.AddParameter("@Note", note)
            Req.Transactional = False

            If _Helper.ExecuteNonQuery(Req) > 0 Then Return True
            Return False
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Inserts a note for an order and returns the integer read from the "NewID" column. That value
    ''' is the id that OrderNote_Update and OrderNote_Delete take.
    ''' </summary>
    Function OrderNote_Save( _
          ByVal orderID As Integer, _
          ByVal auditDate As DateTime, _
          ByVal note As String _
          ) As Integer
        Dim ID As Int32 = 0
        Dim Req As New DataRequest
        Req.Command = "ixnotro_OrderNote_i"
        Req.CommandType = CommandType.StoredProcedure

        Req.AddParameter("@OrderID", orderID)
        Req.AddParameter("@AuditDate", auditDate.ToString("s", _Culture.DateTimeFormat))
        Req.AddParameter("@Note", note)
        Req.Transactional = False

        ID = _Helper.ExecuteAndReadInteger(Req, "NewID")

        Return ID
    End Function

    ''' <summary>
    ''' Deletes one note by its row ID, using the shared DeleteByID helper.
    ''' </summary>
    Function OrderNote_Delete( _
           ByVal id As Integer _
           ) As Boolean
        Return DeleteByID(id, "ixnotro_OrderNote_d")
    End Function

#End Region

#Region " OrderPayment "

    ''' <summary>
    ''' Loads payment rows by ID and decodes each row's card number in place. Each row is decoded
    ''' with the salt of the order named in its own OrderID column. Writing is done by
    ''' OrderPayment_Save and OrderPayment_Update, which encode with the same salt.
    ''' </summary>
    Function OrderPayment_Load( _
          ByVal id As Integer _
          ) As DataTable
        Dim dt As DataTable = SelectByID(id, "ixnotro_OrderPayment_s")

        'decrypt Credit Card Number
        Dim Salt As String = ""
        Dim cardNumber As String = ""
        ' A Nothing table is returned as it is. An empty table goes through the loop zero times.
        If (dt IsNot Nothing) Then
            For i As Integer = 0 To dt.Rows.Count - 1
                ' One salt lookup is made for each row, so loading n rows makes n more procedure
                ' calls.
                Salt = Me.Order_GetSalt(dt.Rows(i).Item("OrderID"))
                ' This read and the salt lookup above sit outside the Try, so a failure in either
                ' one reaches the caller.
                cardNumber = dt.Rows(i).Item("CreditCardNumber")
                ' A failure in building the encryptor or in Decode is absorbed. That row then
                ' keeps the encoded value as it was stored.
                Try
                    Dim Enc As New TripleDesEncryption(Salt)
                    dt.Rows(i).Item("CreditCardNumber") = Enc.Decode(cardNumber)
                    Enc = Nothing
                Catch ex As Exception
                    'Do nothing.
                End Try
            Next
        End If

        Salt = Nothing
        cardNumber = Nothing

        Return dt
    End Function

    ''' <summary>
    ''' Rewrites one payment, keyed by id. Before sending, the card number is encoded with the salt
    ''' of the order given in orderID. The order must therefore already exist with its salt, so that
    ''' OrderPayment_Load can decode the number later. The result is True when the helper's count is
    ''' above zero.
    ''' </summary>
    Function OrderPayment_Update(ByVal id As Integer, _
          ByVal auditDate As DateTime, _
          ByVal paymentType As Integer, _
          ByVal amount As Decimal, _
          ByVal checkNumber As String, _
          ByVal giftCertificateNumber As String, _
          ByVal creditCardNumber As String, _
          ByVal creditCardType As Integer, _
          ByVal creditCardExpMonth As Integer, _
          ByVal creditCardExpYear As Integer, _
          ByVal creditCardHolder As String, _
          ByVal transactionReferenceNumber As String, _
          ByVal transactionResponseCode As String, _
          ByVal note As String, _
          ByVal paymentMethod As Integer, _
          ByVal orderID As Integer, _
          ByVal purchaseOrderNumber As String, _
          ByVal authorizationOnly As Boolean) As Boolean
        Try
            Dim Req As New DataRequest
            Req.Command = "ixnotro_OrderPayment_u"
            Req.CommandType = CommandType.StoredProcedure

            Req.AddParameter("@ID", id)
            Req.AddParameter("@AuditDate", auditDate.ToString("s", _Culture.DateTimeFormat))
            Req.AddParameter("@PaymentType", paymentType)
            Req.AddParameter("@Amount", amount.ToString("F", _Culture.NumberFormat))
            Req.AddParameter("@CheckNumber", checkNumber)
            Req.AddParameter("@GiftCertificateNumber", giftCertificateNumber)
            ' The salt comes from the orderID argument, not from the payment's stored row. Moving
            ' a payment to another order therefore encodes its card number with the new order's
            ' salt.
            Dim Salt As String = Me.Order_GetSalt(orderID)
            Dim CardNumber As String = ""
            Dim Enc As New TripleDesEncryption(Salt)
            ' If Encode fails, the exception is rethrown before any procedure call, so no row is
            ' written.
            Try
                CardNumber = Enc.Encode(creditCardNumber)
            Catch ex As Exception
                Throw
            End Try
            ' Only the encoded text is sent. The plain card number from the argument is never
            ' added to the request.
            Req.AddParameter("@CreditCardNumber", CardNumber)
            Enc = Nothing
            CardNumber = Nothing
            Req.AddParameter("@CreditCardType", creditCardType)
            Req.AddParameter("@CreditCardExpMonth", creditCardExpMonth)
            Req.AddParameter("@CreditCardExpYear", creditCardExpYear)
            Req.AddParameter("@CreditCardHolder", creditCardHolder)
            Req.AddParameter("@TransactionReferenceNumber", transactionReferenceNumber)
            Req.AddParameter("@TransactionResponseCode", transactionResponseCode)
            Req.AddParameter("@Note", note)
            Req.AddParameter("@PaymentMethod", paymentMethod)
            Req.AddParameter("@OrderID", orderID)
            Req.AddParameter("@PurchaseOrderNumber", purchaseOrderNumber)
            ' The Boolean authorizationOnly flag is sent as the integer 1 or 0.
            If (authorizationOnly) Then
                Req.AddParameter("@AuthorizationOnly", 1)
            Else
                Req.AddParameter("@AuthorizationOnly", 0)
            End If
            Req.Transactional = False

            If _Helper.ExecuteNonQuery(Req) > 0 Then Return True
            Return False
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new payment and returns the integer read from the "NewID" column. The card number
    ''' is encoded with the salt of orderID before it is sent, so the order must be saved first. If
    ''' no salt is found, Order_GetSalt returns an empty string, and that value goes to the
    ''' encryptor.
    ''' </summary>
    Function OrderPayment_Save( _
          ByVal auditDate As DateTime, _
          ByVal paymentType As Integer, _
          ByVal amount As Decimal, _
          ByVal checkNumber As String, _
          ByVal giftCertificateNumber As String, _
          ByVal creditCardNumber As String, _
          ByVal creditCardType As Integer, _
          ByVal creditCardExpMonth As Integer, _
          ByVal creditCardExpYear As Integer, _
          ByVal creditCardHolder As String, _
          ByVal transactionReferenceNumber As String, _
          ByVal transactionResponseCode As String, _
          ByVal note As String, _
          ByVal paymentMethod As Integer, _
          ByVal orderID As Integer, _
          ByVal purchaseOrderNumber As String, _
          ByVal authorizationOnly As Boolean) As Integer
        Dim ID As Int32 = 0
        Dim Req As New DataRequest
        Req.Command = "ixnotro_OrderPayment_i"
        Req.CommandType = CommandType.StoredProcedure

        Req.AddParameter("@AuditDate", auditDate.ToString("s", _Culture.DateTimeFormat))
        Req.AddParameter("@PaymentType", paymentType)
        Req.AddParameter("@Amount", amount.ToString("F", _Culture.NumberFormat))
        Req.AddParameter("@CheckNumber", checkNumber)
        Req.AddParameter("@GiftCertificateNumber", giftCertificateNumber)
        Dim Salt As String = Me.Order_GetSalt(orderID)
        Dim CardNumber As String = ""
        ' The same salt that OrderPayment_Load later reads back through the row's OrderID is used
        ' here. This pairing is what lets the stored number be decoded.
        Dim Enc As New TripleDesEncryption(Salt)
        ' An Encode failure propagates to the caller, and nothing is inserted.
        Try
            CardNumber = Enc.Encode(creditCardNumber)
        Catch ex As Exception
            Throw
        End Try
        Enc = Nothing
        Req.AddParameter("@CreditCardNumber", CardNumber)
        CardNumber = Nothing
        Req.AddParameter("@CreditCardType", creditCardType)
        Req.AddParameter("@CreditCardExpMonth", creditCardExpMonth)
        Req.AddParameter("@CreditCardExpYear", creditCardExpYear)
        Req.AddParameter("@CreditCardHolder", creditCardHolder)
        Req.AddParameter("@TransactionReferenceNumber", transactionReferenceNumber)
        Req.AddParameter("@TransactionResponseCode", transactionResponseCode)
        Req.AddParameter("@Note", note)
        Req.AddParameter("@PaymentMethod", paymentMethod)
        Req.AddParameter("@OrderID", orderID)
        Req.AddParameter("@PurchaseOrderNumber", purchaseOrderNumber)
        If (authorizationOnly) Then
            Req.AddParameter("@AuthorizationOnly", 1)
        Else
            Req.AddParameter("@AuthorizationOnly", 0)
        End If
        Req.Transactional = False

        ' Stays 0 unless the helper returns a value for "NewID".
        ID = _Helper.ExecuteAndReadInteger(Req, "NewID")

        Return ID
    End Function

    ''' <summary>
    ''' Deletes one payment by its row ID, using the shared DeleteByID helper.
    ''' </summary>
    Function OrderPayment_Delete( _
           ByVal id As Integer _
           ) As Boolean
        Return DeleteByID(id, "ixnotro_OrderPayment_d")
    End Function

#End Region

#Region " OrderItemCollection "

    ''' <summary>
    ''' The ID passed to SelectByID here is an order ID, so all item rows of that order come back
    ''' together. Unlike OrderPayment_Load, no decoding or other post-processing is done.
    ''' </summary>
    Public Function OrderItemCollection_GetCollectionForOrder(ByVal OrderID As Integer) As DataTable
        Return SelectByID(OrderID, "ixnotro_OrderItemByOrderID_s")
    End Function

#End Region

#Region " OrderPackageCollection "

    ''' <summary>
    ''' As with items, the key is the order ID, so the package rows linked to that order come back
    ''' together.
    ''' </summary>
    Public Function OrderPackageCollection_GetCollectionForOrder(ByVal OrderID As Integer) As DataTable
        Return SelectByID(OrderID, "ixnotro_PackageXOrder_s")
    End Function

#End Region

End Class
