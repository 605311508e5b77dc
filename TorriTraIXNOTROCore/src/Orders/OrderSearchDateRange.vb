Namespace Orders
    ''' <summary>
    ''' The date ranges an order search can be limited to (OrderHistory.SetDateRangeFromCurrentTime).
    ''' </summary>
    Public Enum OrderSearchDateRange
        Today = 0
        ThisWeek = 1
        LastWeek = 2
        Last31Days = 3
        Last60Days = 4
        Last120Days = 5
        YearToDate = 6
        LastYear = 7
        AllDates = 8
    End Enum
End Namespace
