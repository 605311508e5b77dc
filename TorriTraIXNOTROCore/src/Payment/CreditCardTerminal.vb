Imports TorriTra.IXNOTRO.Interfaces

Namespace Payment
    ''' <summary>
    ''' Holds one card transaction's billing, shipping, card and response data, and forwards each
    ''' operation to a payment-processor plugin that receives this same instance as Me, reading its
    ''' request properties and writing the response properties back onto it.
    ''' </summary>
    Public Class CreditCardTerminal
        Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal

        ''' <summary>
        ''' Set once in the constructor from WebAppSettings.CCProcessorID and exposed only through
        ''' the read-only PaymentProcessorID.
        ''' </summary>
        Private _PaymentProcessorID As String = ""
        ''' <summary>
        ''' Plugin loaded in the constructor; if the loader returns Nothing it stays Nothing, and
        ''' each transaction method's call on it then fails inside its Try and surfaces as the
        ''' wrapped ArgumentException.
        ''' </summary>
        Private _Processor As ICreditCardProcessor = Nothing

        Private _AddressLine1 As String = ""
        Private _AddressLine2 As String = ""
        ''' <summary>
        ''' Reset to 0 by ClearAfterTransaction, so the amount has to be assigned before every
        ''' operation.
        ''' </summary>
        Private _Amount As Decimal = 0
        Private _AVSResponseCode As String = ""
        Private _City As String = ""
        Private _CompanyName As String = ""
        Private _Country As String = ""
        Private _CreditCardHolderName As String = ""
        ''' <summary>
        ''' Month 1 and year 2003 are the defaults that ClearAfterTransaction restores, so after a
        ''' completed operation the expiry reads as this placeholder pair, not the customer's
        ''' values.
        ''' </summary>
        Private _CreditCardExpirationMonth As Integer = 1
        Private _CreditCardExpirationYear As Integer = 2003
        Private _CreditCardNumber As String = ""
        ''' <summary>
        ''' Visa is both the initial card type and the value restored after each completed
        ''' operation.
        ''' </summary>
        Private _CreditCardType As TorriTra.IXNOTRO.Interfaces.CreditCardType = TorriTra.IXNOTRO.Interfaces.CreditCardType.Visa
        Private _CreditCardVerificationCode As String = ""
        ''' <summary>
        ''' Defaults to "USD"; no method in this class resets it, so a changed currency carries over
        ''' to later operations on the same instance.
        ''' </summary>
        Private _CurrencyCode As String = "USD"
        Private _EmailAddress As String = ""
        Private _FirstName As String = ""
        Private _LastName As String = ""
        Private _MerchantOrderNumber As String = ""
        Private _MiddleInitial As String = ""
        Private _OrderNumber As String = ""
        ''' <summary>
        ''' Cleared after every completed operation, so it has to be set again before each call that
        ''' depends on it.
        ''' </summary>
        Private _OriginalTransactionID As String = ""
        Private _PhoneNumber As String = ""
        Private _PostalCode As String = ""
        Private _Region As String = ""
        ''' <summary>
        ''' RequireVerificationCode and UseAVS are never read by this class; they reach the
        ''' processor only through the properties it reads from Me.
        ''' </summary>
        Private _RequireVerificationCode As Boolean = False
        ''' <summary>
        ''' The three response fields are emptied before each operation and left as the processor
        ''' set them afterwards, so they describe only the latest call.
        ''' </summary>
        Private _ResponseCode As String = ""
        Private _ResponseMessage As String = ""
        Private _ResponseTransactionID As String = ""
        ''' <summary>
        ''' The Ship fields are filled from the first package's destination by
        ''' PopulateAddressesFromOrder and are never cleared by the transaction helpers.
        ''' </summary>
        Private _ShipFirstName As String = ""
        Private _ShipLastName As String = ""
        Private _ShipMiddleInitial As String = ""
        Private _ShipCompanyName As String = ""
        Private _ShipAddressLine1 As String = ""
        Private _ShipAddressLine2 As String = ""
        Private _ShipCity As String = ""
        Private _ShipRegion As String = ""
        Private _ShipPostalCode As String = ""
        Private _ShipCountry As String = ""
        Private _UseAVS As Boolean = False

        #Region " Properties "

		Public Property AddressLine1() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.AddressLine1
			Get
				Return _AddressLine1
			End Get
			Set(ByVal Value As String)
				_AddressLine1 = Value
			End Set
		End Property

		Public Property AddressLine2() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.AddressLine2
			Get
				Return _AddressLine2
			End Get
			Set(ByVal Value As String)
				_AddressLine2 = Value
			End Set
		End Property

		''' <summary>
		''' Not validated here; whatever value is set, zero or negative included, goes to the
		''' processor as given.
		''' </summary>
		Public Property Amount() As Decimal Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.Amount
			Get
				Return _Amount
			End Get
			Set(ByVal Value As Decimal)
				_Amount = Value
			End Set
		End Property

		''' <summary>
		''' Not emptied by ClearForTransaction, so a code left from an earlier operation stays
		''' visible unless the processor overwrites it.
		''' </summary>
		Public Property AVSResponseCode() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.AVSResponseCode
			Get
				Return _AVSResponseCode
			End Get
			Set(ByVal Value As String)
				_AVSResponseCode = Value
			End Set
		End Property

		Public Property City() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.City
			Get
				Return _City
			End Get
			Set(ByVal Value As String)
				_City = Value
			End Set
		End Property

		Public Property CompanyName() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.CompanyName
			Get
				Return _CompanyName
			End Get
			Set(ByVal Value As String)
				_CompanyName = Value
			End Set
		End Property

		Public Property Country() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.Country
			Get
				Return _Country
			End Get
			Set(ByVal Value As String)
				_Country = Value
			End Set
		End Property

		Public Property CreditCardHolderName() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.CreditCardHolderName
			Get
				Return _CreditCardHolderName
			End Get
			Set(ByVal Value As String)
				_CreditCardHolderName = Value
			End Set
		End Property

		Public Property CreditCardExpirationMonth() As Integer Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.CreditCardExpirationMonth
			Get
				Return _CreditCardExpirationMonth
			End Get
			Set(ByVal Value As Integer)
				_CreditCardExpirationMonth = Value
			End Set
		End Property

		Public Property CreditCardExpirationYear() As Integer Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.CreditCardExpirationYear
			Get
				Return _CreditCardExpirationYear
			End Get
			Set(ByVal Value As Integer)
				_CreditCardExpirationYear = Value
			End Set
		End Property

		''' <summary>
		''' Wiped by ClearAfterTransaction only when the processor call returns; if it throws, the
		''' number stays on the instance.
		''' </summary>
		Public Property CreditCardNumber() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.CreditCardNumber
			Get
				Return _CreditCardNumber
			End Get
			Set(ByVal Value As String)
				_CreditCardNumber = Value
			End Set
		End Property

		Public Property CreditCardType() As TorriTra.IXNOTRO.Interfaces.CreditCardType Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.CreditCardType
			Get
				Return _CreditCardType
			End Get
			Set(ByVal Value As TorriTra.IXNOTRO.Interfaces.CreditCardType)
				_CreditCardType = Value
			End Set
		End Property

		''' <summary>
		''' Unlike the card number, ClearAfterTransaction leaves the verification code in place.
		''' </summary>
		Public Property CreditCardVerificationCode() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.CreditCardVerificationCode
			Get
				Return _CreditCardVerificationCode
			End Get
			Set(ByVal Value As String)
				_CreditCardVerificationCode = Value
			End Set
		End Property

		Public Property CurrencyCode() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.CurrencyCode
			Get
				Return _CurrencyCode
			End Get
			Set(ByVal Value As String)
				_CurrencyCode = Value
			End Set
		End Property

		Public Property EmailAddress() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.EmailAddress
			Get
				Return _EmailAddress
			End Get
			Set(ByVal Value As String)
				_EmailAddress = Value
			End Set
		End Property

		Public Property FirstName() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.FirstName
			Get
				Return _FirstName
			End Get
			Set(ByVal Value As String)
				_FirstName = Value
			End Set
		End Property

		Public Property LastName() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.LastName
			Get
				Return _LastName
			End Get
			Set(ByVal Value As String)
				_LastName = Value
			End Set
		End Property

		Public Property MerchantOrderNumber() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.MerchantOrderNumber
			Get
				Return _MerchantOrderNumber
			End Get
			Set(ByVal Value As String)
				_MerchantOrderNumber = Value
			End Set
		End Property

		Public Property MiddleInitial() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.MiddleInitial
			Get
				Return _MiddleInitial
			End Get
			Set(ByVal Value As String)
				_MiddleInitial = Value
			End Set
		End Property

		Public Property OrderNumber() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.OrderNumber
			Get
				Return _OrderNumber
			End Get
			Set(ByVal Value As String)
				_OrderNumber = Value
			End Set
		End Property

		Public Property OriginalTransactionID() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.OriginalTransactionID
			Get
				Return _OriginalTransactionID
			End Get
			Set(ByVal Value As String)
				_OriginalTransactionID = Value
			End Set
		End Property

		''' <summary>
		''' Read-only and not part of ICreditCardTerminal, so only code holding this concrete type
		''' can see which processor was loaded.
		''' </summary>
		Public ReadOnly Property PaymentProcessorID() As String
			Get
				Return _PaymentProcessorID
			End Get
		End Property

		Public Property PhoneNumber() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.PhoneNumber
			Get
				Return _PhoneNumber
			End Get
			Set(ByVal Value As String)
				_PhoneNumber = Value
			End Set
		End Property

		Public Property PostalCode() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.PostalCode
			Get
				Return _PostalCode
			End Get
			Set(ByVal Value As String)
				_PostalCode = Value
			End Set
		End Property

		Public Property Region() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.Region
			Get
				Return _Region
			End Get
			Set(ByVal Value As String)
				_Region = Value
			End Set
		End Property

		Public Property RequireVerificationCode() As Boolean Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.RequireVerificationCode
			Get
				Return _RequireVerificationCode
			End Get
			Set(ByVal Value As Boolean)
				_RequireVerificationCode = Value
			End Set
		End Property

		Public Property ResponseCode() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.ResponseCode
			Get
				Return _ResponseCode
			End Get
			Set(ByVal Value As String)
				_ResponseCode = Value
			End Set
		End Property

		Public Property ResponseMessage() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.ResponseMessage
			Get
				Return _ResponseMessage
			End Get
			Set(ByVal Value As String)
				_ResponseMessage = Value
			End Set
		End Property

		Public Property ResponseTransactionID() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.ResponseTransactionID
			Get
				Return _ResponseTransactionID
			End Get
			Set(ByVal Value As String)
				_ResponseTransactionID = Value
			End Set
		End Property

		Public Property ShipFirstName() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.ShipFirstName
			Get
				Return _ShipFirstName
			End Get
			Set(ByVal Value As String)
				_ShipFirstName = Value
			End Set
		End Property

		''' <summary>
		''' Not an ICreditCardTerminal member, so code working through the interface cannot see it;
		''' PopulateAddressesFromOrder still fills it.
		''' </summary>
		Public Property ShipMiddleInitial() As String
			Get
				Return _ShipMiddleInitial
			End Get
			Set(ByVal Value As String)
				_ShipMiddleInitial = Value
			End Set
		End Property

		Public Property ShipLastName() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.ShipLastName
			Get
				Return _ShipLastName
			End Get
			Set(ByVal Value As String)
				_ShipLastName = Value
			End Set
		End Property

		Public Property ShipCompanyName() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.ShipCompanyName
			Get
				Return _ShipCompanyName
			End Get
			Set(ByVal Value As String)
				_ShipCompanyName = Value
			End Set
		End Property

		Public Property ShipAddressLine1() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.ShipAddressLine1
			Get
				Return _ShipAddressLine1
			End Get
			Set(ByVal Value As String)
				_ShipAddressLine1 = Value
			End Set
		End Property

		Public Property ShipAddressLine2() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.ShipAddressLine2
			Get
				Return _ShipAddressLine2
			End Get
			Set(ByVal Value As String)
				_ShipAddressLine2 = Value
			End Set
		End Property

		Public Property ShipCity() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.ShipCity
			Get
				Return _ShipCity
			End Get
			Set(ByVal Value As String)
				_ShipCity = Value
			End Set
		End Property

		Public Property ShipRegion() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.ShipRegion
			Get
				Return _ShipRegion
			End Get
			Set(ByVal Value As String)
				_ShipRegion = Value
			End Set
		End Property

		Public Property ShipPostalCode() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.ShipPostalCode
			Get
				Return _ShipPostalCode
			End Get
			Set(ByVal Value As String)
				_ShipPostalCode = Value
			End Set
		End Property

		Public Property ShipCountry() As String Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.ShipCountry
			Get
				Return _ShipCountry
			End Get
			Set(ByVal Value As String)
				_ShipCountry = Value
			End Set
		End Property

		Public Property UseAVS() As Boolean Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.UseAVS
			Get
				Return _UseAVS
			End Get
			Set(ByVal Value As Boolean)
				_UseAVS = Value
			End Set
		End Property

#End Region

        Public Sub New()
            ' The processor ID comes from application settings, so every terminal in the
            ' application uses the same configured plugin.
            _PaymentProcessorID = WebAppSettings.CCProcessorID
            Try
                ' GetComponent returns a TorriTraPlugin; if that plugin does not implement
                ' ICreditCardProcessor, this cast throws and the Catch below reports the load
                ' failure.
                _Processor = CType(GetComponent(_PaymentProcessorID), ICreditCardProcessor)
                If Not _Processor Is Nothing Then
                    ' Configure receives this terminal and a new ComponentConfigurationProvider,
                    ' which gives the plugin access to the encrypted component settings.
                    CType(_Processor, TorriTraPlugin).Configure(Me, New ComponentConfigurationProvider)
                End If
            Catch ex As Exception
                ' Any failure while finding, casting or configuring the plugin becomes one
                ' ArgumentException naming the processor ID, with the original exception kept as
                ' InnerException.
                Throw New ArgumentException("Could not load requested payment processor with id of " & _PaymentProcessorID, ex)

            End Try

        End Sub

		''' <summary>
		''' Needs an active HTTP request: the plugin folder is found under HttpContext.Current's
		''' physical application path, so outside a web request this throws and the constructor
		''' reports it as a load failure.
		''' </summary>
		Private Function GetComponent(ByVal id As String) As TorriTraPlugin
			Dim pluginsPath As String = System.Web.HttpContext.Current.Request.PhysicalApplicationPath
			' Adds the separator only if missing, so "C:\site" and "C:\site\" both become
			' "C:\site\plugins\payment\CCProcessors\".
			If Not pluginsPath.EndsWith("\") Then pluginsPath &= "\"
			pluginsPath &= "plugins\payment\CCProcessors\"
			Return PlugInLoader.GetTorriTraPlugin(pluginsPath, id)
		End Function

        ''' <summary>
        ''' Copies the order's billing address, its UserName as the email address, and the first
        ''' package's destination into the terminal's fields; card data and amount are left for the
        ''' caller to set.
        ''' </summary>
        Public Sub PopulateAddressesFromOrder(ByRef o As TorriTra.IXNOTRO.Core.Orders.Order)
            _FirstName = o.BillingAddress.FirstName
            _MiddleInitial = o.BillingAddress.MiddleInitial
            _LastName = o.BillingAddress.LastName
            _CompanyName = o.BillingAddress.CompanyName
            _AddressLine1 = o.BillingAddress.StreetLine1
            _AddressLine2 = o.BillingAddress.StreetLine2
            _City = o.BillingAddress.City
            ' Region begins as StateName and is replaced by an abbreviation only when StateCode
            ' parses as a positive integer: "12" yields Region(12).Abbreviation, "0" keeps
            ' StateName, and "CA" fails Integer.Parse so the Catch restores StateName.
            _Region = o.BillingAddress.StateName
            If o.BillingAddress.StateCode.Length > 0 Then
                Try
                    Dim i As Integer = Integer.Parse(o.BillingAddress.StateCode)
                    If i > 0 Then
                        Dim r As New TorriTra.IXNOTRO.Core.Content.Region(i)
                        If Not r Is Nothing Then
                            _Region = r.Abbreviation
                        End If
                    End If

                Catch ex As Exception
                    _Region = o.BillingAddress.StateName
                End Try
            End If
            _Country = o.BillingAddress.CountryCode
            _PostalCode = o.BillingAddress.PostalCode
            ' The order's UserName is sent to the processor as the cardholder's email address.
            _EmailAddress = o.UserName
            _PhoneNumber = o.BillingAddress.PhoneNumber


            ' Not (1 > Length) means at least one package exists; with none, the Ship fields keep
            ' whatever values they already held.
            If Not (1 > o.Packages.Length) Then
                With o.Packages(0).DestinationAddress
                    _ShipAddressLine1 = .StreetLine1
                    _ShipAddressLine2 = .StreetLine2
                    _ShipCity = .City
                    _ShipCompanyName = .CompanyName
                    _ShipCountry = .CountryCode
                    _ShipFirstName = .FirstName
                    _ShipLastName = .LastName
                    _ShipMiddleInitial = .MiddleInitial
                    _ShipPostalCode = .PostalCode
                    _ShipRegion = .StateName
                    ' Same resolution as billing: a positive numeric StateCode becomes an
                    ' abbreviation, anything else leaves StateName.
                    If .StateCode.Length > 0 Then
                        Try
                            Dim i As Integer = Integer.Parse(.StateCode)
                            If i > 0 Then
                                Dim r As New TorriTra.IXNOTRO.Core.Content.Region(i)
                                If Not r Is Nothing Then
                                    _ShipRegion = r.Abbreviation
                                End If
                            End If

                        Catch ex As Exception
                            _ShipRegion = .StateName
                        End Try
                    End If
                End With
            End If


        End Sub

        ''' <summary>
        ''' Empties the response fields, passes Me to the processor so it can read the request and
        ''' write its results, then clears card data and returns the processor's Boolean; a thrown
        ''' exception becomes "Charge Failed" and skips ClearAfterTransaction.
        ''' </summary>
        Public Function Charge() As Boolean Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.Charge
			Dim isSuccess As Boolean = False

            ClearForTransaction()

            Try
				isSuccess = _Processor.Charge(Me)

            Catch ex As Exception
                isSuccess = False
                Throw New ArgumentException("Charge Failed", ex)
            End Try

            ClearAfterTransaction()

			Return isSuccess

        End Function

        ''' <summary>
        ''' Same clear, call and clear order as Charge, using the processor's Authorize; exceptions
        ''' become "Authorize Failed" and leave card data in place.
        ''' </summary>
        Public Function Authorize() As Boolean Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.Authorize
			Dim isSuccess As Boolean = False

            ClearForTransaction()

            Try
				isSuccess = _Processor.Authorize(Me)

            Catch ex As Exception
                isSuccess = False
                Throw New ArgumentException("Authorize Failed", ex)
            End Try

            ClearAfterTransaction()


			Return isSuccess
        End Function

        ''' <summary>
        ''' Same pattern, calling the processor's PostAuthorize; OriginalTransactionID is among the
        ''' values cleared afterwards, so it has to be set before each call.
        ''' </summary>
        Public Function PostAuthorize() As Boolean Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.PostAuthorize
			Dim isSuccess As Boolean = False

            ClearForTransaction()

            Try
				isSuccess = _Processor.PostAuthorize(Me)

            Catch ex As Exception
                isSuccess = False
                Throw New ArgumentException("Post Authorize Failed", ex)
            End Try

            ClearAfterTransaction()

			Return isSuccess
        End Function

        ''' <summary>
        ''' Same pattern, calling VoidCharge on the processor; exceptions become "Void Failed"
        ''' without running ClearAfterTransaction.
        ''' </summary>
        Public Function Void() As Boolean Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.Void
			Dim isSuccess As Boolean = False

            ClearForTransaction()

            Try
				isSuccess = _Processor.VoidCharge(Me)

            Catch ex As Exception
                isSuccess = False
				Throw New ArgumentException("Void Failed", ex)
			End Try

            ClearAfterTransaction()
			Return isSuccess
        End Function

        ''' <summary>
        ''' Same pattern, calling the processor's Refund; the amount and original transaction ID
        ''' read by the processor are reset once it returns.
        ''' </summary>
        Public Function Refund() As Boolean Implements TorriTra.IXNOTRO.Interfaces.ICreditCardTerminal.Refund
			Dim isSuccess As Boolean = False

            ClearForTransaction()

            Try
				isSuccess = _Processor.Refund(Me)
            Catch ex As Exception
                isSuccess = False
                Throw New ArgumentException("Refund Failed", ex)
            End Try

            ClearAfterTransaction()

			Return isSuccess
        End Function

        ''' <summary>
        ''' Runs before the processor call so a message, code or transaction ID from an earlier
        ''' operation cannot be read as the result of this one.
        ''' </summary>
        Private Sub ClearForTransaction()
            _ResponseMessage = ""
            _ResponseCode = ""
            _ResponseTransactionID = ""
		End Sub
		''' <summary>
		''' Restores card number, expiry, type, original transaction ID and amount to their field
		''' defaults, so a reused terminal needs these assigned again; response fields, addresses
		''' and verification code are kept.
		''' </summary>
		Private Sub ClearAfterTransaction()
			_CreditCardNumber = ""
			_CreditCardExpirationMonth = 1
			_CreditCardExpirationYear = 2003
			_CreditCardType = CreditCardType.Visa
			_OriginalTransactionID = ""
			_Amount = 0
		End Sub
    End Class
End Namespace
