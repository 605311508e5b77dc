Namespace Orders
    ''' <summary>
    ''' Members start at 1, so an unset value of 0 matches no mode.
    ''' </summary>
    Public Enum OrderSearchMode
        All = 1
        OnHold = 2
        Problem = 3
        UnPaid = 4
        UnShipped = 5
        Completed = 6
    End Enum
End Namespace
