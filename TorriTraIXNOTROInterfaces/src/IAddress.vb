''' <summary>
''' A postal address as the store and its plug-ins share it.
''' </summary>
Public Interface IAddress
    Property ID() As Integer
    Property FirstName() As String
    Property MiddleInitial() As String
    Property LastName() As String
    Property CompanyName() As String
    Property StreetLine1() As String
    Property StreetLine2() As String
    Property City() As String
    Property StateName() As String
    Property StateCode() As String
    Property PostalCode() As String
    Property CountryName() As String
    Property CountryCode() As String
    Property PhoneNumber() As String
    Property FaxNumber() As String
    Property WebSiteURL() As String
End Interface
