''' <summary>
''' Random numbers from one shared, thread-safe generator.
''' </summary>
Public NotInheritable Class RandomNumbers

    Private Shared ReadOnly _generator As New Random()
    Private Shared ReadOnly _lock As New Object()

    Private Sub New()
    End Sub

    ''' <summary>
    ''' A random whole number from low to high, both included. The bounds may come in either
    ''' order; equal bounds give that number.
    ''' </summary>
    Public Shared Function RandomInteger(ByVal high As Integer, ByVal low As Integer) As Integer
        If low > high Then
            Dim swap As Integer = low
            low = high
            high = swap
        End If
        SyncLock _lock
            ' Worked in Long so the full Integer range fits without overflowing high + 1.
            Dim value As Long = CLng(low) + CLng(Math.Floor(_generator.NextDouble() * (CDbl(high) - CDbl(low) + 1.0R)))
            If value > high Then value = high
            Return CInt(value)
        End SyncLock
    End Function

End Class
