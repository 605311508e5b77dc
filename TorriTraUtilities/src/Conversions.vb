''' <summary>
''' Unit conversions for shipping weights.
''' </summary>
Public NotInheritable Class Conversions

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The ounces in the fractional part of a weight given in decimal pounds, rounded up to a
    ''' whole ounce, to send beside the whole pounds. For example 2.25 lb gives 4 and 0.1 lb
    ''' gives 2 (1.6 oz rounded up); whole pounds give 0. Negative weights count as 0.
    ''' </summary>
    Public Shared Function DecimalPoundsToOunces(ByVal pounds As Decimal) As Integer
        If pounds <= 0D Then Return 0
        Dim fraction As Decimal = pounds - Decimal.Floor(pounds)
        Return CInt(Decimal.Ceiling(fraction * 16D))
    End Function

End Class
