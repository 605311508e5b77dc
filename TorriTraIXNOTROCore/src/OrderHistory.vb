Imports TorriTra.IXNOTRO.Core.Contacts
Imports System.Data.SqlClient
Imports TorriTra.IXNOTRO.Core.Orders
Imports TorriTra.IXNOTRO.DataLayer

Partial Public NotInheritable Class OrderServices

    ''' <summary>
    ''' Read-only order searches and reports. Each query uses a DataFunctions instance that is
    ''' disposed before the method returns.
    ''' </summary>
    Public NotInheritable Class OrderHistory

        Private Sub New()
            'no public constructor
        End Sub

        ''' <summary>Searches for orders based on the information provided.</summary>
        ''' <param name="keyword">Search for a given keyword. Use empty string to search for all users.</param>
        ''' <param name="status">Order status code to search for.</param>
        ''' <param name="paymentStatus">Payment status code to search for.</param>
        ''' <param name="startDate">Start of date range to search. All orders created after this date will be found.</param>
        ''' <param name="endDate">End of date range to search. All orders before this date will be found.</param>
        ''' <returns>Returns a DataTable containing matches.</returns>
        Public Shared Function PowerSearch(ByVal keyword As String, ByVal status As Integer, ByVal paymentStatus As Integer, ByVal startDate As Date, ByVal endDate As Date) As DataTable
            Dim dt As DataTable
            Dim df As DataFunctions
            df = New DataFunctions(WebAppSettings.ConnectionString)

            ' Dates arrive in local time and are converted to UTC here, so callers must not
            ' convert them first.
            dt = df.Orders_PowerSearch(keyword, status, paymentStatus, startDate.ToUniversalTime, endDate.ToUniversalTime)

            df.Dispose()
            df = Nothing

            Return dt
        End Function

        ''' <summary>
        ''' Both arguments are overwritten and their incoming values ignored. Weeks start on Monday.
        ''' Ranges run from local midnight to 23:59:59.999 unless noted below.
        ''' </summary>
        Public Shared Sub SetDateRangeFromCurrentTime(ByRef startDate As Date, ByRef endDate As Date, ByVal d As OrderSearchDateRange)
            startDate = New Date

            endDate = New Date

            Select Case d
                ' The start is local midnight: 119 days back plus today spans 120 calendar days.
                Case OrderSearchDateRange.Last120Days
                    endDate = New DateTime(Now.Date.Year, Now.Date.Month, Now.Date.Day, 23, 59, 59, 999)
                    startDate = Now.Date.AddDays(-119)
                Case OrderSearchDateRange.Last31Days
                    endDate = New DateTime(Now.Date.Year, Now.Date.Month, Now.Date.Day, 23, 59, 59, 999)
                    ' For example, on the 31st of a month the start is the 1st at midnight.
                    startDate = Now.Date.AddDays(-30)
                Case OrderSearchDateRange.Last60Days
                    endDate = New DateTime(Now.Date.Year, Now.Date.Month, Now.Date.Day, 23, 59, 59, 999)
                    startDate = Now.Date.AddDays(-59)
                Case OrderSearchDateRange.LastWeek
                    ' Offsets reach the Monday of the previous week. On Friday, 4 days back is
                    ' this Monday and 7 more gives 11.
                    Select Case Now.DayOfWeek
                        Case DayOfWeek.Friday
                            startDate = Now.Date.AddDays(-11)
                        Case DayOfWeek.Monday
                            startDate = Now.Date.AddDays(-7)
                        Case DayOfWeek.Saturday
                            startDate = Now.Date.AddDays(-12)
                        Case DayOfWeek.Sunday
                            startDate = Now.Date.AddDays(-13)
                        Case DayOfWeek.Thursday
                            startDate = Now.Date.AddDays(-10)
                        Case DayOfWeek.Tuesday
                            startDate = Now.Date.AddDays(-8)
                        Case DayOfWeek.Wednesday
                            startDate = Now.Date.AddDays(-9)
                    End Select
                    ' Truncates to midnight, then the range ends one millisecond before the
                    ' following Monday.
                    startDate = New DateTime(startDate.Year, startDate.Month, startDate.Day, 0, 0, 0, 0)
                    endDate = startDate.AddDays(7)
                    endDate = endDate.AddMilliseconds(-1)
                Case OrderSearchDateRange.LastYear
                    startDate = New DateTime(Now.Year - 1, 1, 1, 0, 0, 0, 0)
                    endDate = New DateTime(Now.Year - 1, 12, 31, 23, 59, 59, 999)
                Case OrderSearchDateRange.ThisWeek
                    ' Offsets reach this week's Monday; on Sunday that is 6 days back.
                    Select Case Now.DayOfWeek
                        Case DayOfWeek.Friday
                            startDate = Now.Date.AddDays(-4)
                        Case DayOfWeek.Monday
                            startDate = Now.Date
                        Case DayOfWeek.Saturday
                            startDate = Now.Date.AddDays(-5)
                        Case DayOfWeek.Sunday
                            startDate = Now.Date.AddDays(-6)
                        Case DayOfWeek.Thursday
                            startDate = Now.Date.AddDays(-3)
                        Case DayOfWeek.Tuesday
                            startDate = Now.Date.AddDays(-1)
                        Case DayOfWeek.Wednesday
                            startDate = Now.Date.AddDays(-2)
                    End Select
                    startDate = New DateTime(startDate.Year, startDate.Month, startDate.Day, 0, 0, 0, 0)
                    endDate = startDate.AddDays(7)
                    endDate = endDate.AddMilliseconds(-1)
                Case OrderSearchDateRange.Today
                    startDate = New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0, 0)
                    endDate = New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59, 999)
                Case OrderSearchDateRange.YearToDate
                    startDate = New DateTime(Now.Year, 1, 1, 0, 0, 0, 0)
                    endDate = New DateTime(Now.Year, 12, 31, 23, 59, 59, 999)
                ' Fixed outer bounds. The end is midnight at the start of the last day, not
                ' 23:59:59.999.
                Case OrderSearchDateRange.AllDates
                    startDate = New DateTime(1900, 1, 1, 0, 0, 0)
                    endDate = New DateTime(3000, 12, 31, 0, 0, 0)
            End Select

        End Sub

        ''' <summary>
        ''' SetDateRangeFromCurrentTime fills its first argument with the start, so e holds the
        ''' start and s the end, and they reach the data layer in that order. An OrderSearchMode not
        ''' listed leaves dt as Nothing.
        ''' </summary>
        Public Shared Function OrderManagerSearch2(ByVal m As OrderSearchMode, ByVal d As OrderSearchDateRange) As DataTable

            Dim e As DateTime = Now
            Dim s As DateTime = Now

            SetDateRangeFromCurrentTime(e, s, d)

            e = e.ToUniversalTime
            s = s.ToUniversalTime

            Dim df As DataFunctions = New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable
            Select Case m
                Case OrderSearchMode.All
                    dt = df.OrderManager2_All(e, s)
                Case OrderSearchMode.Completed
                    dt = df.OrderManager2_Completed(e, s)
                Case OrderSearchMode.OnHold
                    dt = df.OrderManager2_OnHold(e, s)
                Case OrderSearchMode.Problem
                    dt = df.OrderManager2_Problem(e, s)
                Case OrderSearchMode.UnPaid
                    dt = df.OrderManager2_UnPaid(e, s)
                Case OrderSearchMode.UnShipped
                    dt = df.OrderManager2_UnShipped(e, s)

            End Select
            df.Dispose()
            df = Nothing
            Return dt
        End Function

        ''' <summary>Returns a DataTable identifying all orders for a given day.</summary>
        ''' <param name="startDate">The day to look for orders</param>
        Public Shared Function FindOrdersForDay(ByVal startDate As Date) As DataTable ' returns datatable
            Dim df As DataFunctions
            Dim dt As DataTable

            df = New DataFunctions(WebAppSettings.ConnectionString)
            ' startDate is passed as given, with no UTC conversion, unlike PowerSearch.
            dt = df.Orders_FindOrders(startDate)
            df.Dispose()
            df = Nothing
            Return dt
        End Function

        ''' <summary>Find everything that used a specific coupon code.</summary>
        ''' <param name="sCouponCode">The coupon code to look for</param>
        Public Shared Function FindOrdersByCoupon(ByVal sCouponCode As String) As DataTable
            Dim df As DataFunctions
            Dim dt As DataTable

            df = New DataFunctions(WebAppSettings.ConnectionString)
            dt = df.Orders_GetOrdersByCoupon(sCouponCode)
            df.Dispose()
            df = Nothing

            Return dt
        End Function

        ''' <summary>Find the total of everything that used a specific coupon code.</summary>
        ''' <param name="sCouponCode">The coupon code to look for</param>
        Public Shared Function OrderTotalByCoupon(ByVal sCouponCode As String) As Double
            Dim df As DataFunctions
            Dim d As Double

            df = New DataFunctions(WebAppSettings.ConnectionString)
            d = CDbl(df.Orders_GetTotalByCoupon(sCouponCode))

            df.Dispose()
            df = Nothing

            Return d
        End Function

        ''' <summary>Find everything that used a specific affililate ID.</summary>
        ''' <param name="iAffiliateID">The ID of the affiliate</param>
        ''' <param name="Records">The numbers of records the affiliate wants to return when connecting to this URL</param>
        ''' <param name="StartDate">The day to start looking for orders</param>
        ''' <param name="EndDate">The day to end looking for orders</param>
        Public Shared Function FindOrdersByAffiliate(ByVal iAffiliateID As Integer, ByVal Records As String, ByVal StartDate As String, ByVal EndDate As String) As DataTable
            Dim df As DataFunctions
            Dim dt As DataTable

            df = New DataFunctions(WebAppSettings.ConnectionString)
            ' CDate parses with the current culture and throws on text it cannot read. Records is
            ' passed on unchanged as text.
            dt = df.Orders_GetOrdersByAffiliate(iAffiliateID, Records, CDate(StartDate), CDate(EndDate))
            df.Dispose()
            df = Nothing

            Return dt
        End Function

        ''' <summary>Find the total of everything that used a specific affililate ID.</summary>
        ''' <param name="iAffiliateID">The ID of the affiliate</param>
        ''' <param name="Records">The numbers of records the affiliate wants to return when connecting to this URL</param>
        ''' <param name="StartDate">The day to start looking for orders</param>
        ''' <param name="EndDate">The day to end looking for orders</param>
        <Obsolete()> _
        Public Shared Function OrderTotalByAffiliate(ByVal iAffiliateID As Integer, ByVal Records As String, ByVal StartDate As String, ByVal EndDate As String) As Decimal
            Dim df As DataFunctions
            Dim d As Double

            df = New DataFunctions(WebAppSettings.ConnectionString)
            d = CDbl(df.Orders_GetTotalByAffiliate(iAffiliateID, Records, CDate(StartDate), CDate(EndDate)))

            df.Dispose()
            df = Nothing

            Return CType(d, Decimal)
        End Function

        ''' <summary>Returns a DataTable containing numbers of orders on each day of a given month and year.</summary>
        ''' <param name="sMonth">The month to summarize</param>
        ''' <param name="sYear">The year to summarize</param>
        Public Shared Function GetMonthlyOrders(ByVal sMonth As String, ByVal sYear As String) As DataTable

            ' Builds one row per day of the month plus a final TOTAL row. February in a leap year
            ' gives 29 day rows, 30 in all. Each day runs its own query.
            Dim sDateBuilder As String
            Dim iTotalCount As Integer
            Dim dTotalAmount As Double
            Dim dSubAmount As Decimal
            Dim dShipAmount As Decimal
            Dim dTaxAmount As Decimal
            Dim dHandlingAmount As Decimal
            Dim dDate As Date
            Dim iCount As Integer
            Dim dAmount As Double
            Dim dSub As Decimal
            Dim dShip As Decimal
            Dim dTax As Decimal
            Dim dHandling As Decimal
            Dim dt As DataTable
            Dim dr As DataRow

            ' DateTime.Parse uses the current culture, so this month-first string reads correctly
            ' only where that culture puts the month first. sMonth must be numeric for the loop
            ' test.
            sDateBuilder = sMonth & "/01/" & sYear
            dDate = DateTime.Parse(sDateBuilder)

            dt = New DataTable("Orders")
            dt.Columns.Add("Date", System.Type.GetType("System.String"))
            dt.Columns.Add("OrderCount", System.Type.GetType("System.Int32"))
            dt.Columns.Add("OrderTotal", System.Type.GetType("System.Double"))
            dt.Columns.Add("SubTotal", System.Type.GetType("System.Decimal"))
            dt.Columns.Add("ShipTotal", System.Type.GetType("System.Decimal"))
            dt.Columns.Add("TaxTotal", System.Type.GetType("System.Decimal"))
            dt.Columns.Add("HandlingTotal", System.Type.GetType("System.Decimal"))

            iTotalCount = 0
            dTotalAmount = 0.0
            dSubAmount = 0
            dShipAmount = 0
            dHandlingAmount = 0
            dTaxAmount = 0

            ' Stops at the first day whose month differs, which is the first of the next month.
            While dDate.Month = Convert.ToInt32(sMonth)

                iCount = 0
                dAmount = 0.0
                dSub = 0
                dShip = 0
                dTax = 0
                dHandling = 0

                Dim dt1 As DataTable
                dt1 = FindOrdersForDay(dDate)

                If dt1.Rows.Count > 0 Then
                    Dim dd As Integer
                    For dd = 0 To dt1.Rows.Count - 1
                        iCount += 1
                        ' The grand total is read as Decimal and kept as Double to match the
                        ' Double OrderTotal column. The other sums stay Decimal.
                        dAmount += CDbl(CDec(dt1.Rows(dd)("grandtotal")))
                        dSub += CDec(dt1.Rows(dd)("SubTotal"))
                        dShip += CDec(dt1.Rows(dd)("ShippingTotal"))
                        dHandling += CDec(dt1.Rows(dd)("HandlingFee"))
                        dTax += CDec(dt1.Rows(dd)("TaxTotal"))
                    Next
                End If
                dt1 = Nothing

                dr = dt.NewRow
                dr("Date") = dDate.ToShortDateString
                dr("OrderCount") = iCount
                dr("OrderTotal") = dAmount
                dr("SubTotal") = dSub
                dr("ShipTotal") = dShip
                dr("HandlingTotal") = dHandling
                dr("TaxTotal") = dTax
                dt.Rows.Add(dr)

                iTotalCount += iCount
                dTotalAmount += dAmount
                dSubAmount += dSub
                dShipAmount += dShip
                dHandlingAmount += dHandling
                dTaxAmount += dTax

                dDate = dDate.AddDays(1)

            End While

            dr = dt.NewRow
            ' The total row's Date cell holds HTML bold markup, so this column is for HTML
            ' display, not for parsing as a date.
            dr("Date") = "<b>TOTAL</b>"
            dr("OrderCount") = iTotalCount
            dr("OrderTotal") = dTotalAmount
            dr("SubTotal") = dSubAmount
            dr("ShipTotal") = dShipAmount
            dr("HandlingTotal") = dHandlingAmount
            dr("TaxTotal") = dTaxAmount
            dt.Rows.Add(dr)
            dr = Nothing
            Return dt

        End Function

        Public Shared Function GetOrdersForUser(ByVal userID As Integer) As DataTable
            Dim result As DataTable
            Dim df As DataFunctions

            df = New DataFunctions(WebAppSettings.ConnectionString)
            result = df.UserAccount_GetOrders(userID)
            df.Dispose()
            df = Nothing

            Return result
        End Function

        ''' <summary>
        ''' Returns a DataSet containing all orders with OrderID greater than specified OrderID. 
        ''' </summary>
        Public Shared Function FindOrdersAfterID(ByVal lastOrderID As Integer) As DataSet
            Dim dataFunctions As DataFunctions
            Dim resultData As DataSet

            dataFunctions = New DataFunctions(WebAppSettings.ConnectionString)
            resultData = dataFunctions.Orders_FindOrdersAfterID(CStr(lastOrderID))
            dataFunctions.Dispose()
            dataFunctions = Nothing

            Return resultData
        End Function

        ''' <summary>Returns the orders between the OrderIDs specified.</summary>
        ''' <param name="startOrderID">order ID to start looking</param>
        ''' <param name="endOrderID">order ID to stop looking</param>
        ''' <remarks></remarks>
        Public Shared Function FindOrderRange(ByVal startOrderID As Integer, ByVal endOrderID As Integer) As DataSet
            Dim df As DataFunctions

            df = New DataFunctions(WebAppSettings.ConnectionString)
            Dim result As DataSet = df.Orders_FindOrderRange(CStr(startOrderID), CStr(endOrderID))
            df.Dispose()
            df = Nothing

            Return result
        End Function

    End Class

End Class
