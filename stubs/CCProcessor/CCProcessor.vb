' A plain stand-in for a card gateway, not a billing service: a processor plug-in the store loads
' from <site>\plugins\payment\CCProcessors\ (setting CCProcessorID = CCProcessor.ID). It declines
' every call (response code 2 and a message) unless test code has set the Shared switch Approve.
' When approving it still declines a card number failing the Luhn check or a past expiry, and makes
' its transaction id from the terminal's input (the call, the order, the card's last digits and the
' amount in cents; for a later call, the original transaction id).

Imports TorriTra.IXNOTRO.Interfaces

Public Class CCProcessor
    Inherits TorriTraPlugin
    Implements ICreditCardProcessor

    Public Const ID As String = "7D3F8A52-4C1B-4E0A-9B6D-2F5E1C8A9B30"

    ''' <summary>Set only by tests; False makes every call a decline.</summary>
    Public Shared Approve As Boolean = False

    Public Sub New()
        ComponentID = ID
    End Sub

    Public Function Charge(ByVal terminal As ICreditCardTerminal) As Boolean Implements ICreditCardProcessor.Charge
        Return CardCall("C", terminal)
    End Function

    Public Function Authorize(ByVal terminal As ICreditCardTerminal) As Boolean Implements ICreditCardProcessor.Authorize
        Return CardCall("A", terminal)
    End Function

    Public Function PostAuthorize(ByVal terminal As ICreditCardTerminal) As Boolean Implements ICreditCardProcessor.PostAuthorize
        Return FollowUp("P", terminal)
    End Function

    Public Function VoidCharge(ByVal terminal As ICreditCardTerminal) As Boolean Implements ICreditCardProcessor.VoidCharge
        Return FollowUp("V", terminal)
    End Function

    Public Function Refund(ByVal terminal As ICreditCardTerminal) As Boolean Implements ICreditCardProcessor.Refund
        Return FollowUp("R", terminal)
    End Function

    Private Function CardCall(ByVal kind As String, ByVal t As ICreditCardTerminal) As Boolean
        If Not Approve Then Return Decline(t, "Declined by the stand-in gateway")
        Dim number As String = t.CreditCardNumber.Replace(" ", "").Replace("-", "")
        If Not LuhnValid(number) Then Return Decline(t, "Invalid card number")
        If t.CreditCardExpirationYear * 12 + t.CreditCardExpirationMonth < Date.Today.Year * 12 + Date.Today.Month Then
            Return Decline(t, "Card expired")
        End If
        Return Accept(t, kind & t.MerchantOrderNumber & "-" & number.Substring(number.Length - 4) & "-" & CLng(t.Amount * 100))
    End Function

    Private Function FollowUp(ByVal kind As String, ByVal t As ICreditCardTerminal) As Boolean
        If Not Approve Then Return Decline(t, "Declined by the stand-in gateway")
        If t.OriginalTransactionID = "" Then Return Decline(t, "No original transaction")
        Return Accept(t, kind & t.OriginalTransactionID)
    End Function

    Private Function Accept(ByVal t As ICreditCardTerminal, ByVal transactionID As String) As Boolean
        t.ResponseCode = "1"
        t.ResponseMessage = "Approved"
        t.ResponseTransactionID = transactionID
        t.AVSResponseCode = If(t.UseAVS, "Y", "")
        Return True
    End Function

    Private Function Decline(ByVal t As ICreditCardTerminal, ByVal message As String) As Boolean
        t.ResponseCode = "2"
        t.ResponseMessage = message
        Return False
    End Function

    Private Shared Function LuhnValid(ByVal number As String) As Boolean
        If number.Length < 12 Then Return False
        Dim sum As Integer = 0
        For i As Integer = 0 To number.Length - 1
            If Not Char.IsDigit(number(number.Length - 1 - i)) Then Return False
            Dim d As Integer = AscW(number(number.Length - 1 - i)) - 48
            If i Mod 2 = 1 Then d = If(d > 4, d * 2 - 9, d * 2)
            sum += d
        Next
        Return sum Mod 10 = 0
    End Function

End Class
