''' <summary>
''' A card gateway plug-in. Each call reads the terminal's input, writes its response fields back
''' (ResponseCode, ResponseMessage, ResponseTransactionID, AVSResponseCode) and returns success.
''' </summary>
Public Interface ICreditCardProcessor
    Function Charge(ByVal terminal As ICreditCardTerminal) As Boolean
    Function Authorize(ByVal terminal As ICreditCardTerminal) As Boolean
    Function PostAuthorize(ByVal terminal As ICreditCardTerminal) As Boolean
    Function VoidCharge(ByVal terminal As ICreditCardTerminal) As Boolean
    Function Refund(ByVal terminal As ICreditCardTerminal) As Boolean
End Interface
