''' <summary>
''' What a store hands a card processor plug-in: the card, the customer's addresses and the
''' amounts going in; the processor's response coming back.
''' </summary>
Public Interface ICreditCardTerminal
    Property AddressLine1() As String
    Property AddressLine2() As String
    Property Amount() As Decimal
    Property AVSResponseCode() As String
    Property City() As String
    Property CompanyName() As String
    Property Country() As String
    Property CreditCardHolderName() As String
    Property CreditCardExpirationMonth() As Integer
    Property CreditCardExpirationYear() As Integer
    Property CreditCardNumber() As String
    ''' <summary>
    ''' Takes a CreditCardType value, from Visa (0) to JCB (5).
    ''' </summary>
    Property CreditCardType() As CreditCardType
    Property CreditCardVerificationCode() As String
    Property CurrencyCode() As String
    Property EmailAddress() As String
    Property FirstName() As String
    Property LastName() As String
    Property MerchantOrderNumber() As String
    Property MiddleInitial() As String
    Property OrderNumber() As String
    ''' <summary>
    ''' An input, kept apart from ResponseTransactionID, which the processor writes.
    ''' </summary>
    Property OriginalTransactionID() As String
    Property PhoneNumber() As String
    Property PostalCode() As String
    Property Region() As String
    Property RequireVerificationCode() As Boolean
    ''' <summary>
    ''' This, ResponseMessage, ResponseTransactionID and AVSResponseCode are the fields a processor
    ''' writes back on each call; the other properties are input it reads.
    ''' </summary>
    Property ResponseCode() As String
    Property ResponseMessage() As String
    Property ResponseTransactionID() As String
    ''' <summary>
    ''' The Ship fields are a second address set, separate from the billing fields.
    ''' </summary>
    Property ShipFirstName() As String
    Property ShipLastName() As String
    Property ShipCompanyName() As String
    Property ShipAddressLine1() As String
    Property ShipAddressLine2() As String
    Property ShipCity() As String
    Property ShipRegion() As String
    Property ShipPostalCode() As String
    Property ShipCountry() As String
    Property UseAVS() As Boolean
    ''' <summary>
    ''' These five match ICreditCardProcessor's methods but take no terminal argument; Void pairs
    ''' with VoidCharge, and each returns a Boolean.
    ''' </summary>
    Function Charge() As Boolean
    Function Authorize() As Boolean
    Function PostAuthorize() As Boolean
    Function Void() As Boolean
    Function Refund() As Boolean
End Interface
