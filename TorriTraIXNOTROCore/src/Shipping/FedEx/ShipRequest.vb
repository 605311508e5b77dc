Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web
Imports System.Xml

Namespace Shipping.FedEx
    ''' <summary>
    ''' Builds the carrier's XML requests from its own properties, posts them and parses replies
    ''' into a ShipResponse. The parsers share the objShipResponse field, and the builders read loop
    ''' and paging state from fields, so one instance can serve only one call at a time.
    ''' </summary>
    Public Class ShipRequest
#Region " Properties "
#Region " Parties "
        ''' <summary>
        ''' Read only by BuildFDXSubscriptionRequest, which fills the Contact and Address blocks
        ''' from it. Its members are read with no Nothing check, so Company must be assigned before
        ''' SendFDXSubscriptionRequest. Person, Department, Phone, Line1, City, State, PostalCode
        ''' and Country are always written, even when empty. CompanyName, PagerNumber, FaxNumber,
        ''' E-MailAddress and Line2 are left out when their value is empty.
        ''' </summary>
        Dim objCompany As ShipEntity
        ''' <summary>
        ''' The ship request splices Origin's BuildXML output inside an Origin element. The rate
        ''' request reads its Country, State and PostalCode directly. Neither builder checks it for
        ''' Nothing, so it must be set before either send.
        ''' </summary>
        Dim objOrigin As ShipEntity
        ''' <summary>
        ''' Read by the ship, rate and track builders, each without a Nothing check. In the ship
        ''' request its Country decides whether the International block is written at all. That
        ''' Country also fills InternationalDestination when that field is still empty.
        ''' </summary>
        Dim objDestination As ShipEntity
        ''' <summary>
        ''' Read only inside the ship request's COD block, which is written only when CODAmount is
        ''' above zero. Its BuildXML output then becomes the body of CODReturn, so this must be set
        ''' whenever a positive COD amount is.
        ''' </summary>
        Dim objCODReturn As ShipEntity
        ''' <summary>
        ''' Optional. When Nothing, DisplayedOrigin is left out. When set, it is written only inside
        ''' the Label block, after any DocTabContent.
        ''' </summary>
        Dim objDisplayedOrigin As ShipEntity
        ''' <summary>
        ''' Optional broker party. It is written only for a destination country other than "US" and
        ''' only when not Nothing. BrokerAccountNumber and BrokerTIN travel inside its Broker
        ''' element, so setting them without this entity sends neither of them in the ship request.
        ''' </summary>
        Dim objIntBroker As ShipEntity
        ''' <summary>
        ''' Optional importer of record. Like the broker, it is written only for non-US destinations
        ''' and only when not Nothing, and ImporterTIN goes out only inside its element.
        ''' </summary>
        Dim objIntImporter As ShipEntity
        Dim objOnCallEntity As ShipEntity
        ''' <summary>
        ''' Holds the packages in the order AddPackage received them. Items come back from the
        ''' ArrayList as Object, and calls such as Weight, FDXPackageType and WeightUnits are
        ''' resolved at run time, so every item must expose those members. Index 0 is the package
        ''' the rate request reads. ClearPackages empties the list.
        ''' </summary>
        Dim objPackageList As New ArrayList
        ''' <summary>
        ''' The response currently being filled. Each public Send method replaces it with a new
        ''' ShipResponse before anything is parsed, and every Parse method writes through this
        ''' field. A parser run outside a Send call would therefore write into the previous call's
        ''' result.
        ''' </summary>
        Dim objShipResponse As ShipResponse
        ''' <summary>
        ''' When Nothing, SendRequest leaves the WebRequest's own proxy setting untouched.
        ''' </summary>
        Dim wpProxy As Net.WebProxy
        ''' <summary>
        ''' Milliseconds, passed straight to WebRequest.Timeout.
        ''' </summary>
        Dim iTimeout As Integer = 100000
        ''' <summary>
        ''' Every Send method posts to this single URL, whatever the request type. With the empty
        ''' default, WebRequest.Create fails, and SendRequest rethrows that failure as an
        ''' ArgumentException. Set it before any send.
        ''' </summary>
        Dim strFDXURL As String = ""
        ''' <summary>
        ''' Sent as AccountNumber in every RequestHeader and in the subscription header, and as
        ''' ShipperAccountNumber in track requests. It is written with Integer.ToString, so it has
        ''' no leading zeros or group separators.
        ''' </summary>
        Dim iFDXAccount As Integer
        ''' <summary>
        ''' Starts at 0. BuildRequestHeader writes it as MeterNumber for ship, rate, close and
        ''' delete requests. The subscription reply puts its meter number into the response object,
        ''' not into this field.
        ''' </summary>
        Dim iMeterNumber As Integer
        ''' <summary>
        ''' Carrier code decides many elements. Express only: alcohol, hold at location, dry ice,
        ''' inside pickup and delivery, Saturday services, signature and freight. Ground only: PO
        ''' and invoice references, AOD, AutoPOD, non-standard container and home delivery. The
        ''' member name is sent as CarrierCode.
        ''' </summary>
        Dim enCarrierCode As CarrierCodes = CarrierCodes.FDXG
        Public Property Proxy() As System.Net.WebProxy
            Get
                Return wpProxy
            End Get
            Set(ByVal Value As System.Net.WebProxy)
                wpProxy = Value
            End Set
        End Property
        ''' <summary>
        ''' The timeout applies to each HTTP call separately. A ship run for three packages, or a
        ''' track query three pages long, can therefore take up to three times this value in total.
        ''' With the 100000 default, that is up to 300 seconds.
        ''' </summary>
        Public Property Timeout() As Integer
            Get
                Return iTimeout
            End Get
            Set(ByVal Value As Integer)
                iTimeout = Value
            End Set
        End Property
        Public Property FDXURL() As String
            Get
                Return strFDXURL
            End Get
            Set(ByVal Value As String)
                strFDXURL = Value
            End Set
        End Property
        Public Property FDXAccount() As Integer
            Get
                Return iFDXAccount
            End Get
            Set(ByVal Value As Integer)
                iFDXAccount = Value
            End Set
        End Property
        ''' <summary>
        ''' Changing the carrier code does not change ServiceType, since the two are separate
        ''' fields. The carrier code alone decides which Express-only or Ground-only elements the
        ''' ship request writes, and which CarrierType the track request sends.
        ''' </summary>
        Public Property CarrierCode() As CarrierCodes
            Get
                Return enCarrierCode
            End Get
            Set(ByVal Value As CarrierCodes)
                enCarrierCode = Value
            End Set
        End Property
        ''' <summary>
        ''' Give this the MeterNumber from a SendFDXSubscriptionRequest response before sending
        ''' ship, rate, close or delete requests. Each of those sends it in its header.
        ''' </summary>
        Public Property MeterNumber() As Integer
            Get
                Return iMeterNumber
            End Get
            Set(ByVal Value As Integer)
                iMeterNumber = Value
            End Set
        End Property
        Public Property Company() As ShipEntity
            Get
                Return objCompany
            End Get
            Set(ByVal Value As ShipEntity)
                objCompany = Value
            End Set
        End Property
        Public Property Origin() As ShipEntity
            Get
                Return objOrigin
            End Get
            Set(ByVal Value As ShipEntity)
                objOrigin = Value
            End Set
        End Property
        Public Property Destination() As ShipEntity
            Get
                Return objDestination
            End Get
            Set(ByVal Value As ShipEntity)
                objDestination = Value
            End Set
        End Property
        Public Property CODReturn() As ShipEntity
            Get
                Return objCODReturn
            End Get
            Set(ByVal Value As ShipEntity)
                objCODReturn = Value
            End Set
        End Property
        Public Property DisplayedOrigin() As ShipEntity
            Get
                Return objDisplayedOrigin
            End Get
            Set(ByVal Value As ShipEntity)
                objDisplayedOrigin = Value
            End Set
        End Property
        Public Property IntBroker() As ShipEntity
            Get
                Return objIntBroker
            End Get
            Set(ByVal Value As ShipEntity)
                objIntBroker = Value
            End Set
        End Property
        Public Property IntImporter() As ShipEntity
            Get
                Return objIntImporter
            End Get
            Set(ByVal Value As ShipEntity)
                objIntImporter = Value
            End Set
        End Property
#End Region
#Region " MinVersionRequest Properties "
        ''' <summary>
        ''' Captured once, when the instance is constructed. An instance kept alive for a while
        ''' keeps sending that moment as ShipDate and ShipTime unless ShipDateTime is set again. The
        ''' same value also decides SaturdayPickup and FutureDayShipment.
        ''' </summary>
        Dim dtShipDateTime As Date = Date.Now
        ''' <summary>
        ''' Start and end each take their own Date.Now reading at construction. The track builder
        ''' writes a date range only when the two values differ, and it compares both date and time.
        ''' </summary>
        Dim dtStartDateRange As Date = Date.Now
        Dim dtEndDateRange As Date = Date.Now
        ''' <summary>
        ''' Sent verbatim as SearchValue in every track request. An empty value is still written, as
        ''' an empty element.
        ''' </summary>
        Dim strSearchValue As String = ""
        Dim enSearchType As SearchTypes = SearchTypes.DoorTag
        ''' <summary>
        ''' The ship request writes this value's date and its 24-hour time, so 2:05 PM becomes
        ''' "14:05:00". The rate and track requests write the date alone, as year-month-day.
        ''' </summary>
        Public Property ShipDateTime() As DateTime
            Get
                Return dtShipDateTime
            End Get
            Set(ByVal Value As DateTime)
                dtShipDateTime = Value
            End Set
        End Property
        ''' <summary>
        ''' Only the date part is sent. The time still counts in the comparison that decides whether
        ''' a range is written at all.
        ''' </summary>
        Public Property StartDateRange() As DateTime
            Get
                Return dtStartDateRange
            End Get
            Set(ByVal Value As DateTime)
                dtStartDateRange = Value
            End Set
        End Property
        Public Property SearchValue() As String
            Get
                Return strSearchValue
            End Get
            Set(ByVal Value As String)
                strSearchValue = Value
            End Set
        End Property
        ''' <summary>
        ''' The member name is written as SearchType. CarrierType is chosen separately from
        ''' CarrierCode, so a search type must suit the carrier set there.
        ''' </summary>
        Public Property SearchType() As SearchTypes
            Get
                Return enSearchType
            End Get
            Set(ByVal Value As SearchTypes)
                enSearchType = Value
            End Set
        End Property
        Public Property EndDateRange() As DateTime
            Get
                Return dtEndDateRange
            End Get
            Set(ByVal Value As DateTime)
                dtEndDateRange = Value
            End Set
        End Property
#End Region
#Region " Info Properties "
        ''' <summary>
        ''' The member name is written as DropoffType in both ship and rate requests.
        ''' </summary>
        Dim enDropoffType As DropOffTypes = DropOffTypes.REGULARPICKUP
        ''' <summary>
        ''' The FEDEXGROUND default matches the FDXG carrier default. The two are independent
        ''' fields, though, and must be changed together by hand.
        ''' </summary>
        Dim enServiceType As ServiceTypes = ServiceTypes.FEDEXGROUND
        ''' <summary>
        ''' Only the ship request writes ListRate. The rate request never sends it, whatever this
        ''' holds.
        ''' </summary>
        Dim bListRate As Boolean = False
        ''' <summary>
        ''' Sent as CurrencyCode on every ship request.
        ''' </summary>
        Dim strReqCurrCode As String = "USD"
        ''' <summary>
        ''' The member name is written as ReturnShipmentIndicator. Express ship requests always send
        ''' it; Ground ship requests send it only when it is not NONRETURN.
        ''' </summary>
        Dim enRetShipInd As ReturnShipInds = ReturnShipInds.NONRETURN
        Public Property DropOffType() As DropOffTypes
            Get
                Return enDropoffType
            End Get
            Set(ByVal Value As DropOffTypes)
                enDropoffType = Value
            End Set
        End Property
        Public Property ServiceType() As ServiceTypes
            Get
                Return enServiceType
            End Get
            Set(ByVal Value As ServiceTypes)
                enServiceType = Value
            End Set
        End Property
        Public Property ListRate() As Boolean
            Get
                Return bListRate
            End Get
            Set(ByVal Value As Boolean)
                bListRate = Value
            End Set
        End Property
        ''' <summary>
        ''' Sent as CurrencyCode in every ship request. The rate request does not send it.
        ''' </summary>
        Public Property ReqCurrCode() As String
            Get
                Return strReqCurrCode
            End Get
            Set(ByVal Value As String)
                strReqCurrCode = Value
            End Set
        End Property
        Public Property ReturnShipInd() As ReturnShipInds
            Get
                Return enRetShipInd
            End Get
            Set(ByVal Value As ReturnShipInds)
                enRetShipInd = Value
            End Set
        End Property
#End Region
#Region " Payment Properties "
        ''' <summary>
        ''' The payor type also controls tracing. SendFDXShipRequest skips the ASP.NET trace for
        ''' CREDITCARD requests. The rate request's Payment element carries only this type, never
        ''' account or card data.
        ''' </summary>
        Dim enPayorType As PayorTypes = PayorTypes.SENDER
        Public Property Payor() As PayorTypes
            Get
                Return enPayorType
            End Get
            Set(ByVal Value As PayorTypes)
                enPayorType = Value
            End Set
        End Property
        ''' <summary>
        ''' Sent only for RECIPIENT or THIRDPARTY payors, inside Payor. In that case the account and
        ''' country are written even when empty.
        ''' </summary>
        Dim strPayorAccount As String = ""
        Dim strPayorCountry As String = ""
        Public Property PayorAccount() As String
            Get
                Return strPayorAccount
            End Get
            Set(ByVal Value As String)
                strPayorAccount = Value
            End Set
        End Property
        Public Property PayorCountry() As String
            Get
                Return strPayorCountry
            End Get
            Set(ByVal Value As String)
                strPayorCountry = Value
            End Set
        End Property
        ''' <summary>
        ''' Number, type and expiration are sent only when Payor is CREDITCARD, inside a CreditCard
        ''' element.
        ''' </summary>
        Dim strCreditNumber As String = ""
        Dim enCreditType As CreditCardTypes
        ''' <summary>
        ''' Formatted as two-digit month followed by two-digit year. A date in March of a year
        ''' ending in 27 gives "0327".
        ''' </summary>
        Dim dtCreditExpiration As Date
        Public Property CreditCardNumber() As String
            Get
                Return strCreditNumber
            End Get
            Set(ByVal Value As String)
                strCreditNumber = Value
            End Set
        End Property
        Public Property CreditCardType() As CreditCardTypes
            Get
                Return enCreditType
            End Get
            Set(ByVal Value As CreditCardTypes)
                enCreditType = Value
            End Set
        End Property
        Public Property CreditCardExpiration() As Date
            Get
                Return dtCreditExpiration
            End Get
            Set(ByVal Value As Date)
                dtCreditExpiration = Value
            End Set
        End Property
#End Region
#Region " Reference Info Properties "
        ''' <summary>
        ''' BuildRequestHeader always writes this identifier, even when empty. The subscription and
        ''' track builders leave it out when empty. Replies echo it back: ship and rate parsers take
        ''' the first ReplyHeader child into the response's CustomerID, and the track parser takes
        ''' CustomerTransactionIdentifier.
        ''' </summary>
        Dim strCustID As String = ""
        ''' <summary>
        ''' CustomerReference is sent for either carrier. PONumber and InvoiceNumber are sent only
        ''' for Ground. Any of the three being non-empty opens the ReferenceInfo block.
        ''' </summary>
        Dim strCustReference As String = ""
        Dim strPONumber As String = ""
        Dim strInvoiceNumber As String = ""
        Public Property CustomerID() As String
            Get
                Return strCustID
            End Get
            Set(ByVal Value As String)
                strCustID = Value
            End Set
        End Property
        Public Property CustomerReference() As String
            Get
                Return strCustReference
            End Get
            Set(ByVal Value As String)
                strCustReference = Value
            End Set
        End Property
        Public Property PONumber() As String
            Get
                Return strPONumber
            End Get
            Set(ByVal Value As String)
                strPONumber = Value
            End Set
        End Property
        Public Property InvoiceNumber() As String
            Get
                Return strInvoiceNumber
            End Get
            Set(ByVal Value As String)
                strInvoiceNumber = Value
            End Set
        End Property
#End Region
#Region " Package Properties "
        ''' <summary>
        ''' This is a shared index, not a running count. SendFDXShipRequest uses it as its For
        ''' variable, both for the weight sum and for the send loop, and the builders read
        ''' objPackageList at this index. After a two-package ship run it holds 2.
        ''' SendFDXRateRequest resets it to 0.
        ''' </summary>
        Dim iPackageCount As Integer = 0
        Dim iPackageSequence As Integer = 0
        ''' <summary>
        ''' Zero means the ship run must sum the package weights itself. Packages of 2.0 and 3.5
        ''' give 5.5, which every package's MultiPiece block sends as "5.5". Once the total is
        ''' nonzero it stays until ClearPackages runs or TotalWeight is set. Packages added later
        ''' are therefore not included in the sum.
        ''' </summary>
        Dim dTotalWeight As Decimal = 0
#End Region
#Region " Declares Values Properties "
        ''' <summary>
        ''' Sent only when above zero, with two decimals in both ship and rate requests. Zero or a
        ''' negative value sends no DeclaredValue element.
        ''' </summary>
        Dim dDeclaredValue As Decimal = 0
        ''' <summary>
        ''' Written as CurrencyCode inside DeclaredValue, even when empty, as soon as the declared
        ''' value is positive.
        ''' </summary>
        Dim strDeclaredCurrency As String = ""
        Public Property DeclaredValue() As Decimal
            Get
                Return dDeclaredValue
            End Get
            Set(ByVal Value As Decimal)
                dDeclaredValue = Value
            End Set
        End Property
        Public Property DeclaredCurrency() As String
            Get
                Return strDeclaredCurrency
            End Get
            Set(ByVal Value As String)
                strDeclaredCurrency = Value
            End Set
        End Property
#End Region
#Region " COD Properties "
        Dim enCODCharge As CODChargeTypes
        ''' <summary>
        ''' Zero or a negative amount leaves out the whole COD block, and the CODReturn party with
        ''' it. A positive amount is written with two decimals, so 40 becomes "40.00".
        ''' </summary>
        Dim dCODAmount As Decimal = 0
        ''' <summary>
        ''' The member name is written as CollectionType inside the COD block.
        ''' </summary>
        Dim enCODType As CODTypes = CODTypes.ANY
        Dim strCODTrackingNumber As String = ""
        Dim enCODReferInd As CODReferenceIndTypes
        Public Property CODCharge() As CODChargeTypes
            Get
                Return enCODCharge
            End Get
            Set(ByVal Value As CODChargeTypes)
                enCODCharge = Value
            End Set
        End Property
        Public Property CODAmount() As Decimal
            Get
                Return dCODAmount
            End Get
            Set(ByVal Value As Decimal)
                dCODAmount = Value
            End Set
        End Property
        Public Property CODType() As CODTypes
            Get
                Return enCODType
            End Get
            Set(ByVal Value As CODTypes)
                enCODType = Value
            End Set
        End Property
        Public Property CODReferenceInd() As CODReferenceIndTypes
            Get
                Return enCODReferInd
            End Get
            Set(ByVal Value As CODReferenceIndTypes)
                enCODReferInd = Value
            End Set
        End Property

#End Region
#Region " Hold At Location Properties "
        ''' <summary>
        ''' The one gate for hold-at-location. The ship request writes a full HoldAtLocation block
        ''' only for Express. The rate request writes a plain HoldAtLocation flag for any carrier.
        ''' </summary>
        Dim strHoldAtPhone As String = ""
        ''' <summary>
        ''' Line1, City, State and PostalCode are written whenever the phone gate opens, even if
        ''' they are empty.
        ''' </summary>
        Dim strHoldAtLine1 As String = ""
        Dim strHoldAtCity As String = ""
        Dim strHoldAtState As String = ""
        Dim strHoldAtPostalCode As String = ""
        Public Property HoldAtPhone() As String
            Get
                Return strHoldAtPhone
            End Get
            Set(ByVal Value As String)
                strHoldAtPhone = Value
            End Set
        End Property
        Public Property HoldAtLine1() As String
            Get
                Return strHoldAtLine1
            End Get
            Set(ByVal Value As String)
                strHoldAtLine1 = Value
            End Set
        End Property
        Public Property HoldAtCity() As String
            Get
                Return strHoldAtCity
            End Get
            Set(ByVal Value As String)
                strHoldAtCity = Value
            End Set
        End Property
        Public Property HoldAtState() As String
            Get
                Return strHoldAtState
            End Get
            Set(ByVal Value As String)
                strHoldAtState = Value
            End Set
        End Property
        Public Property HoldAtPostalCode() As String
            Get
                Return strHoldAtPostalCode
            End Get
            Set(ByVal Value As String)
                strHoldAtPostalCode = Value
            End Set
        End Property
#End Region
#Region " Dangerous Goods Accessibile Properties "
        ''' <summary>
        ''' With the NONE default, no DangerousGoods element is sent. In the rate request only
        ''' Accessibility is sent, never the certificate fields.
        ''' </summary>
        Dim enDangerousAccess As DangerousAccessTypes = DangerousAccessTypes.NONE
        ''' <summary>
        ''' These certificate fields count only when DangerousAccess is not NONE and HazMatDOTHazard
        ''' is non-empty. Without a hazard class none of them are sent, even if they are filled in.
        ''' </summary>
        Dim strHazMatDOTProper As String = ""
        Dim strHazMatDOTHazard As String = ""
        Dim strHazMatDOTID As String = ""
        Dim strHazMatDOTLabelType As String = ""
        Dim enHazMatPackingGroup As HazMatPackingGroupTypes = HazMatPackingGroupTypes.NA
        ''' <summary>
        ''' Written with two decimals when above zero, so 1.5 becomes "1.50". At zero the element is
        ''' left out.
        ''' </summary>
        Dim dHazMatQuantity As Decimal = 0
        Dim enHazMatUnits As HazMatUnitTypes = HazMatUnitTypes.NA
        Dim strHazMat24Number As String = ""
        Dim strHazMat24Name As String = ""
        Public Property DangerousAccess() As DangerousAccessTypes
            Get
                Return enDangerousAccess
            End Get
            Set(ByVal Value As DangerousAccessTypes)
                enDangerousAccess = Value
            End Set
        End Property
        Public Property HazMatDOTProper() As String
            Get
                Return strHazMatDOTProper
            End Get
            Set(ByVal Value As String)
                strHazMatDOTProper = Value
            End Set
        End Property
        Public Property HazMatDOTHazard() As String
            Get
                Return strHazMatDOTHazard
            End Get
            Set(ByVal Value As String)
                strHazMatDOTHazard = Value
            End Set
        End Property
        Public Property HazMatDOTID() As String
            Get
                Return strHazMatDOTID
            End Get
            Set(ByVal Value As String)
                strHazMatDOTID = Value
            End Set
        End Property
        Public Property HazMatDOTLabelType() As String
            Get
                Return strHazMatDOTLabelType
            End Get
            Set(ByVal Value As String)
                strHazMatDOTLabelType = Value
            End Set
        End Property
        Public Property HazMatPackingGroup() As HazMatPackingGroupTypes
            Get
                Return enHazMatPackingGroup
            End Get
            Set(ByVal Value As HazMatPackingGroupTypes)
                enHazMatPackingGroup = Value
            End Set
        End Property
        Public Property HazMatQuantity() As Decimal
            Get
                Return dHazMatQuantity
            End Get
            Set(ByVal Value As Decimal)
                dHazMatQuantity = Value
            End Set
        End Property
        Public Property HazMatUnits() As HazMatUnitTypes
            Get
                Return enHazMatUnits
            End Get
            Set(ByVal Value As HazMatUnitTypes)
                enHazMatUnits = Value
            End Set
        End Property
        Public Property HazMat24Number() As String
            Get
                Return strHazMat24Number
            End Get
            Set(ByVal Value As String)
                strHazMat24Number = Value
            End Set
        End Property
        Public Property HazMat24Name() As String
            Get
                Return strHazMat24Name
            End Get
            Set(ByVal Value As String)
                strHazMat24Name = Value
            End Set
        End Property
#End Region
#Region " Dry Ice Properties "
        ''' <summary>
        ''' In the ship request, Express only: written with one decimal, using the current package's
        ''' weight units, so 2.26 becomes "2.3". The rate request sends only a DryIce flag, for any
        ''' carrier, when this is positive.
        ''' </summary>
        Dim dDryIceWeight As Decimal = 0
        Public Property DryIceWeight() As Decimal
            Get
                Return dDryIceWeight
            End Get
            Set(ByVal Value As Decimal)
                dDryIceWeight = Value
            End Set
        End Property
#End Region
#Region " E Mail Notification Properties "
        ''' <summary>
        ''' A non-empty fax number opens EmailNotification on its own. It then replaces the Shipper
        ''' block, even if AlertShipper or DeliveryNotification is set.
        ''' </summary>
        Dim strAlertFax As String = ""
        ''' <summary>
        ''' Written as ShipAlertOptionalMessage next to the fax number, even when empty. Without a
        ''' fax number it is never sent.
        ''' </summary>
        Dim strAlertMsg As String = ""
        Public Property AlertFax() As String
            Get
                Return strAlertFax
            End Get
            Set(ByVal Value As String)
                strAlertFax = Value
            End Set
        End Property
        Public Property AlertMsg() As String
            Get
                Return strAlertMsg
            End Get
            Set(ByVal Value As String)
                strAlertMsg = Value
            End Set
        End Property
        ''' <summary>
        ''' Ship request: Express only. Rate request: sent for any carrier. The same holds for
        ''' InsideDelivery and SaturdayDelivery below.
        ''' </summary>
        Dim bInsidePickup As Boolean = False
        Public Property InsidePickup() As Boolean
            Get
                Return bInsidePickup
            End Get
            Set(ByVal Value As Boolean)
                bInsidePickup = Value
            End Set
        End Property
        Dim bInsideDelivery As Boolean = False
        Public Property InsideDelivery() As Boolean
            Get
                Return bInsideDelivery
            End Get
            Set(ByVal Value As Boolean)
                bInsideDelivery = Value
            End Set
        End Property
        ''' <summary>
        ''' Saturday delivery is an explicit setting, unlike Saturday pickup, which comes from the
        ''' ship date's weekday.
        ''' </summary>
        Dim bSaturdayDelivery As Boolean = False
        Public Property SaturdayDelivery() As Boolean
            Get
                Return bSaturdayDelivery
            End Get
            Set(ByVal Value As Boolean)
                bSaturdayDelivery = Value
            End Set
        End Property
        ''' <summary>
        ''' Either flag opens the EmailNotification block. The Shipper sub-block is written only
        ''' when no fax number is set.
        ''' </summary>
        Dim bShipperAlert As Boolean = False
        Dim bDeliveryNotification As Boolean = False
        ''' <summary>
        ''' The member name, "EN" or "FR", is sent, not the number. One value serves the shipper,
        ''' recipient, broker and other entries alike.
        ''' </summary>
        Dim enLanguageCode As LanguageCodes = LanguageCodes.EN
        Public Property AlertShipper() As Boolean
            Get
                Return bShipperAlert
            End Get
            Set(ByVal Value As Boolean)
                bShipperAlert = Value
            End Set
        End Property
        Public Property DeliveryNotification() As Boolean
            Get
                Return bDeliveryNotification
            End Get
            Set(ByVal Value As Boolean)
                bDeliveryNotification = Value
            End Set
        End Property
        Public Property LanguageCode() As LanguageCodes
            Get
                Return enLanguageCode
            End Get
            Set(ByVal Value As LanguageCodes)
                enLanguageCode = Value
            End Set
        End Property
        Dim bRecipientAlert As Boolean = False
        Dim bBrokerAlert As Boolean = False
        Dim bOtherAlert As Boolean = False
        ''' <summary>
        ''' Sent only as E-mailAddress inside the Other entry, and only while AlertOther is true and
        ''' the EmailNotification block is open. If AlertOther is set, an empty address is still
        ''' written.
        ''' </summary>
        Dim strAlertEmail As String = ""
        Public Property AlertRecipient() As Boolean
            Get
                Return bRecipientAlert
            End Get
            Set(ByVal Value As Boolean)
                bRecipientAlert = Value
            End Set
        End Property
        Public Property AlertBroker() As Boolean
            Get
                Return bBrokerAlert
            End Get
            Set(ByVal Value As Boolean)
                bBrokerAlert = Value
            End Set
        End Property
        Public Property AlertOther() As Boolean
            Get
                Return bOtherAlert
            End Get
            Set(ByVal Value As Boolean)
                bOtherAlert = Value
            End Set
        End Property
        Public Property AlertEmail() As String
            Get
                Return strAlertEmail
            End Get
            Set(ByVal Value As String)
                strAlertEmail = Value
            End Set
        End Property
#End Region
#Region " Additional special services properties "
        ''' <summary>
        ''' AOD, AutoPOD and NonStandardContainer go into the ship request only for Ground. The rate
        ''' request sends them for any carrier.
        ''' </summary>
        Dim bAOD As Boolean = False
        Dim bAutoPOD As Boolean = False
        Dim bNonStandardContainer As Boolean = False
        Public Property AOD() As Boolean
            Get
                Return bAOD
            End Get
            Set(ByVal Value As Boolean)
                bAOD = Value
            End Set
        End Property
        Public Property AutoPOD() As Boolean
            Get
                Return bAutoPOD
            End Get
            Set(ByVal Value As Boolean)
                bAutoPOD = Value
            End Set
        End Property
        Public Property NonStandardContainer() As Boolean
            Get
                Return bNonStandardContainer
            End Get
            Set(ByVal Value As Boolean)
                bNonStandardContainer = Value
            End Set
        End Property
#End Region
#Region " Signature Release and Emerge Properties "
        ''' <summary>
        ''' Express ship requests only. The rate request never sends it.
        ''' </summary>
        Dim bSignatureRequired As Boolean = False
        Dim strSignatureRelease As String = ""
        ''' <summary>
        ''' Shipment and merchant identifiers are both needed for the Emerge block. A reply's Emerge
        ''' element gives back its first child as the response's ShipID.
        ''' </summary>
        Dim strShipmentID As String = ""
        Dim strMerchantID As String = ""
        Public Property SignatureRequired() As Boolean
            Get
                Return bSignatureRequired
            End Get
            Set(ByVal Value As Boolean)
                bSignatureRequired = Value
            End Set
        End Property
        Public Property SignatureRelease() As String
            Get
                Return strSignatureRelease
            End Get
            Set(ByVal Value As String)
                strSignatureRelease = Value
            End Set
        End Property
        Public Property ShipmentID() As String
            Get
                Return strShipmentID
            End Get
            Set(ByVal Value As String)
                strShipmentID = Value
            End Set
        End Property
        Public Property MerchantID() As String
            Get
                Return strMerchantID
            End Get
            Set(ByVal Value As String)
                strMerchantID = Value
            End Set
        End Property
#End Region
#Region " Home Delivery Properties "
        ''' <summary>
        ''' An unset date is the default Date, which formats as "0001-01-01". It is sent whenever
        ''' the home delivery block is written.
        ''' </summary>
        Dim dtHomeDeliveryDate As Date
        Dim strHomeDeliveryInstructions As String = ""
        ''' <summary>
        ''' Ship request: Ground only, with date, instructions, type and phone. Rate request: any
        ''' carrier, but only Type and SignatureRequired are sent.
        ''' </summary>
        Dim enHomeDeliveryType As HomeDeliveryTypes = HomeDeliveryTypes.NONE
        Dim strHomeDeliveryPhone As String = ""
        Dim bHomeDeliverySignatureRequired As Boolean = False
        Public Property HomeDeliveryDate() As Date
            Get
                Return dtHomeDeliveryDate
            End Get
            Set(ByVal Value As Date)
                dtHomeDeliveryDate = Value
            End Set
        End Property
        Public Property HomeDeliveryInstructions() As String
            Get
                Return strHomeDeliveryInstructions
            End Get
            Set(ByVal Value As String)
                strHomeDeliveryInstructions = Value
            End Set
        End Property
        Public Property HomeDeliveryType() As HomeDeliveryTypes
            Get
                Return enHomeDeliveryType
            End Get
            Set(ByVal Value As HomeDeliveryTypes)
                enHomeDeliveryType = Value
            End Set
        End Property
        Public Property HomeDeliveryPhone() As String
            Get
                Return strHomeDeliveryPhone
            End Get
            Set(ByVal Value As String)
                strHomeDeliveryPhone = Value
            End Set
        End Property
        Public Property HomeDeliverySignatureRequired() As Boolean
            Get
                Return bHomeDeliverySignatureRequired
            End Get
            Set(ByVal Value As Boolean)
                bHomeDeliverySignatureRequired = Value
            End Set
        End Property
#End Region
#Region " Label and Format Properties "
        ''' <summary>
        ''' With the NONE default, the ship request asks for no Label. ParseLabels fills
        ''' OutboundLabel and CODReturnLabel only when the reply carries a Labels element.
        ''' </summary>
        Dim enLabelType As LabelTypes = LabelTypes.NONE
        ''' <summary>
        ''' The member name is sent as ImageType. ELTRON is the only value that adds DocTabContent.
        ''' </summary>
        Dim enImageType As ImageTypes = ImageTypes.PNG
        Dim enLabelStockOrientation As LabelStockOrientations = LabelStockOrientations.NONE
        ''' <summary>
        ''' NONE leaves out DocTabLocation. TOP or BOTTOM is sent by name.
        ''' </summary>
        Dim enDocTabLocation As DocTabLocations = DocTabLocations.NONE
        Dim enDocTabContentType As DocTabContentTypes = DocTabContentTypes.STANDARD
        ''' <summary>
        ''' Zone number, header and value are written only for an ELTRON image with a ZONE001
        ''' content type. An unset zone number is written as "0".
        ''' </summary>
        Dim iZoneNumber As Integer = 0
        Dim strZoneHeader As String = ""
        Dim strZoneValue As String = ""
        Public Property LabelType() As LabelTypes
            Get
                Return enLabelType
            End Get
            Set(ByVal Value As LabelTypes)
                enLabelType = Value
            End Set
        End Property
        Public Property ImageType() As ImageTypes
            Get
                Return enImageType
            End Get
            Set(ByVal Value As ImageTypes)
                enImageType = Value
            End Set
        End Property
        Public Property LabelStockOrientation() As LabelStockOrientations
            Get
                Return enLabelStockOrientation
            End Get
            Set(ByVal Value As LabelStockOrientations)
                enLabelStockOrientation = Value
            End Set
        End Property
        Public Property DocTabLocation() As DocTabLocations
            Get
                Return enDocTabLocation
            End Get
            Set(ByVal Value As DocTabLocations)
                enDocTabLocation = Value
            End Set
        End Property
        Public Property DocTabContentType() As DocTabContentTypes
            Get
                Return enDocTabContentType
            End Get
            Set(ByVal Value As DocTabContentTypes)
                enDocTabContentType = Value
            End Set
        End Property
        Public Property ZoneNumber() As Integer
            Get
                Return iZoneNumber
            End Get
            Set(ByVal Value As Integer)
                iZoneNumber = Value
            End Set
        End Property
        Public Property ZoneHeader() As String
            Get
                Return strZoneHeader
            End Get
            Set(ByVal Value As String)
                strZoneHeader = Value
            End Set
        End Property
        Public Property ZoneValue() As String
            Get
                Return strZoneValue
            End Get
            Set(ByVal Value As String)
                strZoneValue = Value
            End Set
        End Property
#End Region
#Region " Multi-Piece Properties "
        ''' <summary>
        ''' Filled by ParseTracking from each ship reply. BuildFDXShipRequest then sends it for the
        ''' remaining packages of a multi-piece run.
        ''' </summary>
        Dim strMasterTrackingNumber As String
        ''' <summary>
        ''' Like the master tracking number: filled by ParseTracking, sent in MultiPiece when
        ''' non-empty, and reset by ClearPackages.
        ''' </summary>
        Dim strMasterFormID As String = ""
        ''' <summary>
        ''' Setting a nonzero total before SendFDXShipRequest skips the summing step. That value is
        ''' then sent as ShipmentWeight, and the rate request sends it as Weight.
        ''' </summary>
        Public Property TotalWeight() As Decimal
            Get
                Return dTotalWeight
            End Get
            Set(ByVal Value As Decimal)
                dTotalWeight = Value
            End Set
        End Property
        ''' <summary>
        ''' Setting this before a multi-package run makes even the first package send a
        ''' MasterTrackingNumber. Replies overwrite it as each one is parsed.
        ''' </summary>
        Public Property MasterTrackingNumber() As String
            Get
                Return strMasterTrackingNumber
            End Get
            Set(ByVal Value As String)
                strMasterTrackingNumber = Value
            End Set
        End Property
        Public Property MasterFormID() As String
            Get
                Return strMasterFormID
            End Get
            Set(ByVal Value As String)
                strMasterFormID = Value
            End Set
        End Property
#End Region
#Region " Freight Shipment Properties "
        ''' <summary>
        ''' Written inside Freight only when Freight itself is written, which needs Express and a
        ''' positive ShippersLoadAndCount.
        ''' </summary>
        Dim bPackagingListEnclosed As Boolean = False
        Dim iShippersLoadAndCount As Integer = 0
        ''' <summary>
        ''' Written as BookingConfirmationNumber inside Freight. It is empty by default.
        ''' </summary>
        Dim strShippersLoadAndCount As String = ""
        Public Property PackagingListEnclosed() As Boolean
            Get
                Return bPackagingListEnclosed
            End Get
            Set(ByVal Value As Boolean)
                bPackagingListEnclosed = Value
            End Set
        End Property
        Public Property ShippersLoadAndCount() As Integer
            Get
                Return iShippersLoadAndCount
            End Get
            Set(ByVal Value As Integer)
                iShippersLoadAndCount = Value
            End Set
        End Property
#End Region
#Region " Variable Handling Properties "
        ''' <summary>
        ''' The member names of level and type are sent inside VariableHandlingCharges. The block
        ''' appears only when the amount is positive.
        ''' </summary>
        Dim enVariableHandlingLevel As VariableHandlingLevels
        Dim enVariableHandlingType As VariableHandlingTypes
        ''' <summary>
        ''' The ship request writes two decimals, the rate request plain Decimal.ToString. An amount
        ''' of 5 is therefore "5.00" in one and "5" in the other, while 7.5 is "7.50" and "7.5".
        ''' </summary>
        Dim dVariableHandlingAmount As Decimal = 0
        Public Property VariableHandlingLevel() As VariableHandlingLevels
            Get
                Return enVariableHandlingLevel
            End Get
            Set(ByVal Value As VariableHandlingLevels)
                enVariableHandlingLevel = Value
            End Set
        End Property
        Public Property VariableHandlingType() As VariableHandlingTypes
            Get
                Return enVariableHandlingType
            End Get
            Set(ByVal Value As VariableHandlingTypes)
                enVariableHandlingType = Value
            End Set
        End Property
        Public Property VariableHandlingAmount() As Decimal
            Get
                Return dVariableHandlingAmount
            End Get
            Set(ByVal Value As Decimal)
                dVariableHandlingAmount = Value
            End Set
        End Property
#End Region
#Region " International Broker And Importer of Record Properties "
        ''' <summary>
        ''' Sent as RecipientTIN only inside International, and only when non-empty.
        ''' </summary>
        Dim strIntRecipientTIN As String = ""
        Dim strBrokerAccountNumber As String = ""
        Dim strBrokerTIN As String = ""
        Dim strImporterTIN As String = ""
        ''' <summary>
        ''' Duties account number and country are written only when DutiesPayorType is THIRDPARTY.
        ''' For any other payor type they are ignored.
        ''' </summary>
        Dim strDutiesAccountNumber As String = ""
        Dim strDutiesCountry As String = ""
        ''' <summary>
        ''' SENDER by default. The member name is always written as PayorType inside DutiesPayment.
        ''' </summary>
        Dim enDutiesPayorType As PayorTypes = PayorTypes.SENDER
        Dim enTermsOfSaleType As TermsOfSaleTypes
        Public Property InternationalRecipientTIN() As String
            Get
                Return strIntRecipientTIN
            End Get
            Set(ByVal Value As String)
                strIntRecipientTIN = Value
            End Set
        End Property
        Public Property BrokerAccountNumber() As String
            Get
                Return strBrokerAccountNumber
            End Get
            Set(ByVal Value As String)
                strBrokerAccountNumber = Value
            End Set
        End Property
        Public Property BrokerTIN() As String
            Get
                Return strBrokerTIN
            End Get
            Set(ByVal Value As String)
                strBrokerTIN = Value
            End Set
        End Property
        Public Property ImporterTIN() As String
            Get
                Return strImporterTIN
            End Get
            Set(ByVal Value As String)
                strImporterTIN = Value
            End Set
        End Property
        Public Property DutiesAccountNumber() As String
            Get
                Return strDutiesAccountNumber
            End Get
            Set(ByVal Value As String)
                strDutiesAccountNumber = Value
            End Set
        End Property
        Public Property DutiesPayorType() As PayorTypes
            Get
                Return enDutiesPayorType
            End Get
            Set(ByVal Value As PayorTypes)
                enDutiesPayorType = Value
            End Set
        End Property
        Public Property TermsOfSaleType() As TermsOfSaleTypes
            Get
                Return enTermsOfSaleType
            End Get
            Set(ByVal Value As TermsOfSaleTypes)
                enTermsOfSaleType = Value
            End Set
        End Property
#End Region
#Region " International Customs Information "
        ''' <summary>
        ''' PartiesToTransaction and NAFTA are flags written as "true" only when set. Document is
        ''' written only when non-empty.
        ''' </summary>
        Dim bPartiesToTransaction As Boolean = False
        Dim strIntDocument As String = ""
        Dim bNAFTA As Boolean = False
        ''' <summary>
        ''' Once a non-US ship request has filled this from the destination country, it keeps that
        ''' value. A later shipment from the same instance to "MX", after one to "CA", still sends
        ''' "CA" unless InternationalDestination is set again.
        ''' </summary>
        Dim strIntDestination As String = ""
        ''' <summary>
        ''' Written with two decimals as TotalCustomsValue in every International block.
        ''' </summary>
        Dim dIntCustomsValue As Decimal = 0
        ''' <summary>
        ''' A non-empty comment is the only thing that opens CommercialInvoice. Without it, the
        ''' freight, insurance, misc, purpose and invoice values are not sent.
        ''' </summary>
        Dim strIntComments As String = ""
        ''' <summary>
        ''' Freight and insurance charges are written only when positive. The misc charge is always
        ''' written inside CommercialInvoice, as "0.00" when unset.
        ''' </summary>
        Dim dFreightCharge As Decimal = 0
        Dim dInsuranceCharge As Decimal = 0
        Dim dMiscCharge As Decimal = 0
        ''' <summary>
        ''' Purpose and invoice number are written inside CommercialInvoice even when empty.
        ''' </summary>
        Dim strIntPurpose As String = ""
        Dim strIntInvoice As String = ""
        Public Property PartiesToTransaction() As Boolean
            Get
                Return bPartiesToTransaction
            End Get
            Set(ByVal Value As Boolean)
                bPartiesToTransaction = Value
            End Set
        End Property
        Public Property InternationalDocument() As String
            Get
                Return strIntDocument
            End Get
            Set(ByVal Value As String)
                strIntDocument = Value
            End Set
        End Property
        Public Property NAFTA() As Boolean
            Get
                Return bNAFTA
            End Get
            Set(ByVal Value As Boolean)
                bNAFTA = Value
            End Set
        End Property
        Public Property InternationalDestination() As String
            Get
                Return strIntDestination
            End Get
            Set(ByVal Value As String)
                strIntDestination = Value
            End Set
        End Property
        Public Property IntCustomsValue() As Decimal
            Get
                Return dIntCustomsValue
            End Get
            Set(ByVal Value As Decimal)
                dIntCustomsValue = Value
            End Set
        End Property
        Public Property InternationalComments() As String
            Get
                Return strIntComments
            End Get
            Set(ByVal Value As String)
                strIntComments = Value
            End Set
        End Property
        Public Property FreightCharge() As Decimal
            Get
                Return dFreightCharge
            End Get
            Set(ByVal Value As Decimal)
                dFreightCharge = Value
            End Set
        End Property
        Public Property InsuranceCharge() As Decimal
            Get
                Return dInsuranceCharge
            End Get
            Set(ByVal Value As Decimal)
                dInsuranceCharge = Value
            End Set
        End Property
        Public Property MiscCharge() As Decimal
            Get
                Return dMiscCharge
            End Get
            Set(ByVal Value As Decimal)
                dMiscCharge = Value
            End Set
        End Property
        Public Property InternationalPurpose() As String
            Get
                Return strIntPurpose
            End Get
            Set(ByVal Value As String)
                strIntPurpose = Value
            End Set
        End Property
        Public Property InternationalInvoice() As String
            Get
                Return strIntInvoice
            End Get
            Set(ByVal Value As String)
                strIntInvoice = Value
            End Set
        End Property

#End Region
#Region " Commodity Properties "
        ''' <summary>
        ''' A positive piece count is the only gate for the Commodity block. Only one commodity can
        ''' be described per instance.
        ''' </summary>
        Dim iCommodityPieces As Integer = 0
        Dim strCommodityDescription As String = ""
        Dim strCommodityCountry As String = ""
        Dim strCommodityHarmonizedCode As String = ""
        ''' <summary>
        ''' Commodity weight is written with one decimal. Unit price and customs value are written
        ''' with two.
        ''' </summary>
        Dim dCommodityWeight As Decimal = 0
        Dim iCommodityQuantity As Integer = 0
        Dim strCommodityUnits As String = ""
        Dim dCommodityUnitPrice As Decimal = 0
        Dim dCommodityValue As Decimal = 0
        Dim strCommodityLicenseNumber As String = ""
        ''' <summary>
        ''' An unset date formats as "0001-01-01" and is still sent whenever Commodity is written.
        ''' </summary>
        Dim dtCommodityLicenseExpiration As Date
        Dim strCommodityCIMarks As String = ""
        Public Property CommodityPieces() As Integer
            Get
                Return iCommodityPieces
            End Get
            Set(ByVal Value As Integer)
                iCommodityPieces = Value
            End Set
        End Property
        Public Property CommodityDescription() As String
            Get
                Return strCommodityDescription
            End Get
            Set(ByVal Value As String)
                strCommodityDescription = Value
            End Set
        End Property
        Public Property CommodityCountry() As String
            Get
                Return strCommodityCountry
            End Get
            Set(ByVal Value As String)
                strCommodityCountry = Value
            End Set
        End Property
        Public Property CommodityHarmonizedCode() As String
            Get
                Return strCommodityHarmonizedCode
            End Get
            Set(ByVal Value As String)
                strCommodityHarmonizedCode = Value
            End Set
        End Property
        Public Property CommodityWeight() As Decimal
            Get
                Return dCommodityWeight
            End Get
            Set(ByVal Value As Decimal)
                dCommodityWeight = Value
            End Set
        End Property
        Public Property CommodityQuantity() As Integer
            Get
                Return iCommodityQuantity
            End Get
            Set(ByVal Value As Integer)
                iCommodityQuantity = Value
            End Set
        End Property
        Public Property CommodityUnits() As String
            Get
                Return strCommodityUnits
            End Get
            Set(ByVal Value As String)
                strCommodityUnits = Value
            End Set
        End Property
        Public Property CommodityUnitPrice() As Decimal
            Get
                Return dCommodityUnitPrice
            End Get
            Set(ByVal Value As Decimal)
                dCommodityUnitPrice = Value
            End Set
        End Property
        Public Property CommodityValue() As Decimal
            Get
                Return dCommodityValue
            End Get
            Set(ByVal Value As Decimal)
                dCommodityValue = Value
            End Set
        End Property
        Public Property CommodityLicenseNumber() As String
            Get
                Return strCommodityLicenseNumber
            End Get
            Set(ByVal Value As String)
                strCommodityLicenseNumber = Value
            End Set
        End Property
        Public Property CommodityLicenseExpiration() As Date
            Get
                Return dtCommodityLicenseExpiration
            End Get
            Set(ByVal Value As Date)
                dtCommodityLicenseExpiration = Value
            End Set
        End Property
        Public Property CommodityCIMarks() As String
            Get
                Return strCommodityCIMarks
            End Get
            Set(ByVal Value As String)
                strCommodityCIMarks = Value
            End Set
        End Property
#End Region
#Region " SED Properties "
        ''' <summary>
        ''' A non-empty TIN or DUNS opens the SED block. The type's member name and the exemption
        ''' number are then written alongside it, the exemption number even when empty.
        ''' </summary>
        Dim strSEDSenderTINOrDUNS As String = ""
        Dim enSEDSenderTINOrDUNSType As SEDSenderTINOrDUNSTypes = SEDSenderTINOrDUNSTypes.SSN
        Dim strSEDAESOrFTSRExemptionNumber As String = ""
        Public Property SEDSenderTINOrDUNS() As String
            Get
                Return strSEDSenderTINOrDUNS
            End Get
            Set(ByVal Value As String)
                strSEDSenderTINOrDUNS = Value
            End Set
        End Property
        Public Property SEDSenderTINOrDUNSType() As SEDSenderTINOrDUNSTypes
            Get
                Return enSEDSenderTINOrDUNSType
            End Get
            Set(ByVal Value As SEDSenderTINOrDUNSTypes)
                enSEDSenderTINOrDUNSType = Value
            End Set
        End Property
        Public Property SEDAESOrFTSRExemptionNumber() As String
            Get
                Return strSEDAESOrFTSRExemptionNumber
            End Get
            Set(ByVal Value As String)
                strSEDAESOrFTSRExemptionNumber = Value
            End Set
        End Property
#End Region
#Region " Shipment Content Properties "
        ''' <summary>
        ''' Express only in the ship request, and never sent in the rate request.
        ''' </summary>
        Dim bBlockShipmentData As Boolean = False
        Dim strContentPartNumber As String = ""
        Dim strContentItemNumber As String = ""
        ''' <summary>
        ''' A positive received quantity opens ShipContentRecord for either carrier. Part number,
        ''' item number and description are then written even when empty.
        ''' </summary>
        Dim iContentReceivedQuantity As Integer = 0
        Dim strContentDescription As String = ""
        Public Property BlockShipmentData() As Boolean
            Get
                Return bBlockShipmentData
            End Get
            Set(ByVal Value As Boolean)
                bBlockShipmentData = Value
            End Set
        End Property
        Public Property ContentPartNumber() As String
            Get
                Return strContentPartNumber
            End Get
            Set(ByVal Value As String)
                strContentPartNumber = Value
            End Set
        End Property
        Public Property ContentItemNumber() As String
            Get
                Return strContentItemNumber
            End Get
            Set(ByVal Value As String)
                strContentItemNumber = Value
            End Set
        End Property
        Public Property ContentReceivedQuantity() As Integer
            Get
                Return iContentReceivedQuantity
            End Get
            Set(ByVal Value As Integer)
                iContentReceivedQuantity = Value
            End Set
        End Property
        Public Property ContentDescription() As String
            Get
                Return strContentDescription
            End Get
            Set(ByVal Value As String)
                strContentDescription = Value
            End Set
        End Property
#End Region
#Region " Close Properties "
        ''' <summary>
        ''' The close request's Date and Time come from this value, captured at construction.
        ''' </summary>
        Dim dtCloseDateTime As Date = Date.Now
        ''' <summary>
        ''' ReportIndicator is sent only together with ReportOnly. The indicator's MANIFEST default
        ''' is member 0.
        ''' </summary>
        Dim bReportOnly As Boolean = False
        Dim enReportIndicator As ReportTypes
#End Region
#Region " Remote Area Delivery Properties "
        ''' <summary>
        ''' Defaults to True, so both ship and rate requests flag residential delivery unless this
        ''' is cleared.
        ''' </summary>
        Dim bResDelivery As Boolean = True
        Dim enCustomerClass As CustomerClasses = CustomerClasses.Wholesale
        Dim strShipmentDescription As String = ""
        Dim bDocumentsOnly As Boolean = False
        Dim strRequestDescription As String = ""
        ''' <summary>
        ''' Applied in both ship and rate requests regardless of carrier code. Clear it for business
        ''' deliveries, since it starts as True.
        ''' </summary>
        Public Property ResDelivery() As Boolean
            Get
                Return bResDelivery
            End Get
            Set(ByVal Value As Boolean)
                bResDelivery = Value
            End Set
        End Property
        Public Property CustomerClass() As CustomerClasses
            Get
                Return enCustomerClass
            End Get
            Set(ByVal Value As CustomerClasses)
                enCustomerClass = Value
            End Set
        End Property
        Public Property ShipmentDescription() As String
            Get
                Return strShipmentDescription
            End Get
            Set(ByVal Value As String)
                strShipmentDescription = Value
            End Set
        End Property
        Public Property DocumentsOnly() As Boolean
            Get
                Return bDocumentsOnly
            End Get
            Set(ByVal Value As Boolean)
                bDocumentsOnly = Value
            End Set
        End Property
        Public Property RequestDescription() As String
            Get
                Return strRequestDescription
            End Get
            Set(ByVal Value As String)
                strRequestDescription = Value
            End Set
        End Property
#End Region
#Region " Subscription properties "
        Dim enLabelTypeDescription As LabelTypeDescriptions
        Dim strHTTPUserAgent As String = ""
        Public Property LabelTypeDescription() As LabelTypeDescriptions
            Get
                Return enLabelTypeDescription
            End Get
            Set(ByVal Value As LabelTypeDescriptions)
                enLabelTypeDescription = Value
            End Set
        End Property
        Public Property HTTPUserAgent() As String
            Get
                Return strHTTPUserAgent
            End Get
            Set(ByVal Value As String)
                strHTTPUserAgent = Value
            End Set
        End Property
#End Region
#Region " Labels Properties "
        Dim strLabelSizeDesc As String = ""
        Dim dLabelHeight As Decimal = 4
        Dim dLabelWidth As Decimal = 6
        Dim strLabelFormat As String = "GIF"
        Dim strLabelFormatDesc As String = ""
        Public Property LabelSizeDesc() As String
            Get
                Return strLabelSizeDesc
            End Get
            Set(ByVal Value As String)
                strLabelSizeDesc = Value
            End Set
        End Property
        Public Property LabelHeight() As Decimal
            Get
                Return dLabelHeight
            End Get
            Set(ByVal Value As Decimal)
                dLabelHeight = Value
            End Set
        End Property
        Public Property LabelWidth() As Decimal
            Get
                Return dLabelWidth
            End Get
            Set(ByVal Value As Decimal)
                dLabelWidth = Value
            End Set
        End Property
        Public Property LabelFormat() As String
            Get
                Return strLabelFormat
            End Get
            Set(ByVal Value As String)
                strLabelFormat = Value
            End Set
        End Property
        Public Property LabelFormatDesc() As String
            Get
                Return strLabelFormatDesc
            End Get
            Set(ByVal Value As String)
                strLabelFormatDesc = Value
            End Set
        End Property
#End Region
#Region " Pickup And Reference Properties "
        Dim strPostalCode3rdParty As String = ""
        Dim strCountry3rdParty As String = ""
        Dim strPostalCodeFreight As String = ""
        Dim enReferenceCode As ReferenceCodes
        Dim strReferenceValue As String = ""
        Dim strServiceDesc As String = ""
        Dim dtAltDeliverTime As Date
        Dim strInvoiceCurrencyCode As String = ""
        Dim dInvoiceMonetaryValue As String = ""
        Dim dtPickupDate As String = ""
        Dim dtEarliestTimeReady As String = ""
        Dim dtLatestTimeReady As String = ""
        Dim strSuiteID As String = ""
        Dim strFloorID As String = ""
        Dim strLocation As String = ""
        Dim strNotifyEmail As String = ""
        Dim strNotifyEmailUndeliver As String = ""
        Dim strNotifyFromName As String = ""
        Dim strNotifyMemo As String = ""
        Dim enNotifySubjectCode As String = ""
        Dim dtPickupBeginDate As Date
        ''' <summary>
        ''' This copies the begin date's value at construction only, when it is still the default
        ''' Date. Setting PickupBeginDate later does not move the end date.
        ''' </summary>
        Dim dtPickupEndDate As Date = dtPickupBeginDate
        Public Property PickupBeginDate() As Date
            Get
                Return dtPickupBeginDate
            End Get
            Set(ByVal Value As Date)
                dtPickupBeginDate = Value
            End Set
        End Property
        Public Property PickupEndDate() As Date
            Get
                Return dtPickupEndDate
            End Get
            Set(ByVal Value As Date)
                dtPickupEndDate = Value
            End Set
        End Property
#End Region

#End Region
#Region "Enums"
        '*** Create enumerators for use within this class
        Public Enum SearchTypes As Integer
            ''' <summary>
            ''' The member name is sent as SearchType, so renaming a member changes the request.
            ''' </summary>
            TrackingNumber
            ExpressMPSMaster
            ExpressReference
            GroundPO
            GroundCustomerReference
            GroundInvoiceNumber
            GroundShipmentID
            DoorTag
        End Enum
        ''' <summary>
        ''' Member names are sent verbatim as DropoffType in ship and rate requests.
        ''' </summary>
        Public Enum DropOffTypes As Integer
            REGULARPICKUP
            REQUESTCOURIER
            DROPBOX
            BUSINESSSERVICECENTER
            STATION
        End Enum
        Public Enum PackagingTypes As Integer
            FEDEXENVELOPE
            FEDEXPAK
            FEDEXBOX
            FEDEXTUBE
            FEDEX10KGBOX
            FEDEX25KGBOX
            YOURPACKAGING
        End Enum
        Public Enum ReturnShipInds As Integer
            ''' <summary>
            ''' NONRETURN leaves out ReturnShipmentIndicator on ground shipments.
            ''' </summary>
            NONRETURN
            NETRETURNORONLINELABEL
            RETURNMANAGER
        End Enum
        Public Enum PayorTypes As Integer
            ''' <summary>
            ''' Only RECIPIENT and THIRDPARTY add a Payor block and only CREDITCARD adds card data.
            ''' For duties, only THIRDPARTY adds a DutiesPayor block.
            ''' </summary>
            SENDER
            RECIPIENT
            THIRDPARTY
            CREDITCARD
            COLLECT
        End Enum
        Public Enum CreditCardTypes As Integer
            ''' <summary>
            ''' These numbers are not what goes on the wire. BuildPayment writes the member name.
            ''' </summary>
            AMEX = 1
            DISCOVER = 3
            MASTERCARD = 4
            OPTIMA = 5
            VISA = 6
            BRAVO = 7
            DINERSCLUB = 8
        End Enum
        Public Enum CODChargeTypes As Integer
            ADD_DISCOUNTED_NET
            ADD_LIST_NET
            ADD_DISCOUNTED_COD_SURCHARGE
            ADD_LIST_COD_SUR_CHARGE
            ADD_DISCOUNTED_CUSTOMER_TOTAL_CHARGE
            ADD_LIST_CUSTOMER_TOTAL_CHARGE
            ADD_MULTIWEIGHT_NET_CHARGE_TO_SHIPMENT
            ADD_SUM_OF_DISCOUNTED_NET_CHARGES_TO_SHIPMENT
            ADD_SUM_OF_LIST_NET_CHARGES_TO_SHIPMENT
        End Enum
        ''' <summary>
        ''' The member name is sent verbatim as CollectionType in the COD block.
        ''' </summary>
        Public Enum CODTypes As Integer
            ANY
            GUARANTEEDFUNDS
            CASH
        End Enum
        ''' <summary>
        ''' The member name is sent as ReferenceIndicator in Ground COD blocks. It has the same
        ''' member names as CODTypes but is a separate type.
        ''' </summary>
        Public Enum CODReferenceIndTypes As Integer
            ANY
            GUARANTEEDFUNDS
            CASH
        End Enum
        Public Enum CODRefIndTypes As Integer
            TRACKING
            REFERENCE
            PO
            INVOICE
        End Enum
        Public Enum DangerousAccessTypes As Integer
            ''' <summary>
            ''' NONE leaves out the whole DangerousGoods block.
            ''' </summary>
            ACCESSIBLE
            INACCESSIBLE
            NONE
        End Enum
        Public Enum HazMatUnitTypes As Integer
            ''' <summary>
            ''' Names are sent with their case preserved as the Units value. NA means no Units
            ''' element is written.
            ''' </summary>
            oz
            gal
            lb
            L
            g
            qt
            kg
            pt
            NA
        End Enum
        Public Enum HazMatPackingGroupTypes As Integer
            ''' <summary>
            ''' NA means no PackingGroup element is written.
            ''' </summary>
            I
            II
            III
            NA
        End Enum
        ''' <summary>
        ''' Only the member name goes on the wire, so the numbers 0 and 1 have no effect on
        ''' requests.
        ''' </summary>
        Public Enum LanguageCodes As Integer
            EN = 0
            FR = 1
        End Enum
        Public Enum NotifySubjectCodes As Integer
            ShipRef1 = 6
            ShipRef2 = 7
            DeliveryNotification = 8
        End Enum
        Public Enum LabelTypes As Integer
            ''' <summary>
            ''' NONE leaves out the whole Label block, including DisplayedOrigin.
            ''' </summary>
            NONE
            STANDARD
        End Enum
        ''' <summary>
        ''' The member name is sent as ImageType. ELTRON also turns on DocTabContent in the Label
        ''' block.
        ''' </summary>
        Public Enum ImageTypes As Integer
            PNG
            ELTRON
        End Enum
        Public Enum LabelStockOrientations As Integer
            ''' <summary>
            ''' NONE leaves out LabelStockOrientation.
            ''' </summary>
            LEADING
            TRAILING
            NONE
        End Enum
        Public Enum DocTabLocations As Integer
            ''' <summary>
            ''' NONE leaves out DocTabLocation.
            ''' </summary>
            TOP
            BOTTOM
            NONE
        End Enum
        ''' <summary>
        ''' ZONE001 adds a Zone001 header-value pair under DocTabContent. STANDARD sends only the
        ''' Type.
        ''' </summary>
        Public Enum DocTabContentTypes As Integer
            STANDARD
            ZONE001
        End Enum
        ''' <summary>
        ''' Names of this type and of VariableHandlingTypes are sent verbatim as Level and Type.
        ''' </summary>
        Public Enum VariableHandlingLevels As Integer
            PACKAGE
            SHIPMENT
        End Enum
        Public Enum VariableHandlingTypes As Integer
            FIXED_AMOUNT
            PERCENTAGE_OF_BASE
            PERCENTAGE_OF_NET
            PERCENTAGE_OF_NET_EXCL_TAXES
        End Enum
        ''' <summary>
        ''' The member name is sent as SenderTINOrDUNSType in the SED block.
        ''' </summary>
        Public Enum SEDSenderTINOrDUNSTypes As Integer
            SSN
            EIN
            DUNS
        End Enum
        Public Enum CustomerClasses As Integer
            Wholesale = 1
            Occasional = 3
            Retail = 4
        End Enum
        Public Enum HomeDeliveryTypes As Integer
            ''' <summary>
            ''' NONE leaves out the HomeDelivery block.
            ''' </summary>
            NONE
            DATECERTAIN
            EVENING
            APPOINTMENT
        End Enum
        ''' <summary>
        ''' The member name is sent as ReportIndicator, and only when ReportOnly is true.
        ''' </summary>
        Public Enum ReportTypes As Integer
            MANIFEST
            HAZMAT
            COD
            MULTIWEIGHT
        End Enum
        ''' <summary>
        ''' The member name, underscores included, is sent as TermsOfSale in every International
        ''' block.
        ''' </summary>
        Public Enum TermsOfSaleTypes As Integer
            FOB_OR_FCA
            CIF_OR_CIP
            CFR_OR_CPT
            EXW
            DDU
            DDP
        End Enum
        Public Enum LabelTypeDescriptions As Integer
            EPL
            GIF
        End Enum
        Public Enum ServiceTypes As Integer
            ''' <summary>
            ''' The member name is sent as Service in both ship and rate requests, so member names
            ''' must match the carrier's codes exactly.
            ''' </summary>
            PRIORITYOVERNIGHT
            STANDARDOVERNIGHT
            FIRSTOVERNIGHT
            FEDEX2DAY
            FEDEXEXPRESSSAVER
            INTERNATIONALPRIORITY
            INTERNATIONALECONOMY
            INTERNATIONALFIRST
            FEDEX1DAYFREIGHT
            FEDEX2DAYFREIGHT
            FEDEX3DAYFREIGHT
            FEDEXGROUND
            GROUNDHOMEDELIVERY
            INTERNATIONALPRIORITYFREIGHT
            INTERNATIONALECONOMYFREIGHT

        End Enum
        ''' <summary>
        ''' GetReferenceCode maps these members to short codes. No builder sends them directly.
        ''' </summary>
        Public Enum ReferenceCodes As Integer
            NoCode
            AcctRecCustomeAcct
            AppropriationNumber
            BillofLadingNumber
            CODNumber
            DealerOrderNumber
            DepartmentNumber
            EmployersIDNumber
            FDAProductCode
            FederalTaxpayerIDNo
            InvoiceNumber
            ManifestKeyNumber
            ModelNumber
            PartNumber
            ProductionCode
            PurchaseOrderNumber
            PurchaseReqNumber
            ReturnAuthorizationNo
            SalespersonNumber
            SerialNumber
            SocialSecurityNumber
            StoreNumber
            TransactionRefNo
        End Enum

        Public Enum CarrierCodes As Integer
            ''' <summary>
            ''' The member name is sent as CarrierCode, and FDXE switches tracking to CarrierType
            ''' "Express".
            ''' </summary>
            FDXE
            FDXG
        End Enum
#End Region
#Region " Functions "
#Region " Parse Functions "
        ''' <summary>
        ''' Only direct children are read, and unknown names are skipped. A later duplicate element
        ''' overwrites an earlier one.
        ''' </summary>
        Private Function ParseTracking(ByVal nTracking As XmlNode) As Boolean
            Try
                Dim iChild As Integer = 0
                Dim nChild As XmlNode
                ' The index walks ChildNodes from 0 to Count - 1. An element with no children
                ' makes Count 0, so the body never runs and nothing in the response changes.
                While iChild <= nTracking.ChildNodes.Count - 1
                    nChild = nTracking.ChildNodes.Item(iChild)
                    ' Names are matched exactly and case-sensitively. A child spelled with
                    ' different case is skipped like any unknown element.
                    Select Case nChild.Name
                        Case "TrackingNumber"
                            ' Tracking numbers and form IDs are kept as text, so leading zeros
                            ' survive.
                            objShipResponse.TrackingNumber = nChild.InnerText
                        Case "FormID"
                            objShipResponse.FormID = nChild.InnerText
                        Case "CodReturnTrackingNumber"
                            objShipResponse.CODReturnTrackingNumber = nChild.InnerText
                        Case "CodReturnFormID"
                            objShipResponse.CODReturnFormID = nChild.InnerText
                        Case "MasterTrackingNumber"
                            ' The master number and form ID are copied into class fields as well
                            ' as into the response. BuildFDXShipRequest reads these fields, so the
                            ' next package in the same loop sends them in its MultiPiece block.
                            strMasterTrackingNumber = nChild.InnerText
                            objShipResponse.MasterTrackingNumber = nChild.InnerText
                        Case "MasterFormID"
                            strMasterFormID = nChild.InnerText
                            objShipResponse.MasterFormID = nChild.InnerText
                    End Select
                    iChild += 1
                End While
            Catch exAny As Exception
                ' Any failure inside comes back wrapped, and ParseFDXShipReply wraps it again. A
                ' bad child therefore surfaces with a message such as "Error ShipReply: Error
                ' ParseTracking: " followed by the original text.
                Throw New ArgumentException("Error ParseTracking: " & exAny.Message)
            End Try
            ' The result is always True; failure is reported by throwing, and ParseFDXShipReply
            ' ignores the value.
            Return True
        End Function
        ''' <summary>
        ''' Returns False only when ParseDiscCharges does. List charges and variable handling are
        ''' parsed but cannot fail the result.
        ''' </summary>
        Private Function ParseEstimatedCharges(ByVal nEstCharges As XmlNode) As Boolean
            Dim bSuccess As Boolean = True
            Try
                Dim iChild As Integer = 0
                Dim nChild As XmlNode
                While iChild <= nEstCharges.ChildNodes.Count - 1
                    nChild = nEstCharges.ChildNodes.Item(iChild)
                    Select Case nChild.Name
                        Case "DimWeightUsed"
                            ' CBool on text accepts "true" and "false" in any case, and numeric
                            ' text as well, where "0" is False and other numbers are True. Any
                            ' other text throws and is rethrown below.
                            objShipResponse.DimWeightUsed = CBool(nChild.InnerText)
                        Case "Oversize"
                            objShipResponse.Oversize = CBool(nChild.InnerText)
                        Case "RateScale"
                            objShipResponse.RateScale = nChild.InnerText
                        Case "RateZone"
                            objShipResponse.RateZone = nChild.InnerText
                        Case "CurrencyCode"
                            objShipResponse.CurrencyCode = nChild.InnerText
                        Case "BilledWeight"
                            ' CDec parses with the current culture's number format. Empty or
                            ' non-numeric text throws, and the whole parse fails with an
                            ' ArgumentException.
                            objShipResponse.BilledWeight = CDec(nChild.InnerText)
                        Case "DimWeight"
                            objShipResponse.DimWeight = CDec(nChild.InnerText)
                        Case "DiscountedCharges"
                            ' This only fails when a DiscountedCharges element is present but
                            ' lacks NetCharge. A reply with no DiscountedCharges at all stays
                            ' successful.
                            If Not ParseDiscCharges(nChild) Then
                                bSuccess = False '*** we check this because it doesn't come back for test accounts
                            End If
                        Case "ListCharges"
                            ' The list-charge result is not checked, since ParseListCharges can
                            ' only return True or throw.
                            ParseListCharges(nChild)
                        Case "EffectiveNetDiscount"
                            objShipResponse.EffectiveNetDiscount = CDec(nChild.InnerText)
                        Case "MTWNetCharge"
                            objShipResponse.MTWNetCharge = CDec(nChild.InnerText)
                        Case "VariableHandling"
                            ' Variable handling figures go into the same response fields whichever
                            ' reply type carried them.
                            ParseVariableHandling(nChild)
                    End Select
                    iChild += 1
                End While
            Catch exAny As Exception
                Throw New ArgumentException("Error Parsing: " & exAny.Message)
            End Try
            Return bSuccess
        End Function
        ''' <summary>
        ''' Sets False when no NetCharge child appears, which the rate path treats as a failed
        ''' quote.
        ''' </summary>
        Private Function ParseDiscCharges(ByVal nDiscCharges As XmlNode) As Boolean
            Dim bSuccess As Boolean = True
            Dim bNetChargeFound As Boolean = False
            Try
                Dim iChild As Integer = 0
                Dim nChild As XmlNode
                While iChild <= nDiscCharges.ChildNodes.Count - 1
                    nChild = nDiscCharges.ChildNodes.Item(iChild)
                    Select Case nChild.Name
                        Case "BaseCharge"
                            ' Each discounted amount is stored as a Decimal. An element that is
                            ' absent leaves its response field at whatever the new ShipResponse
                            ' started with.
                            objShipResponse.DiscountBase = CDec(nChild.InnerText)
                        Case "TotalDiscount"
                            objShipResponse.DiscountTotalDiscount = CDec(nChild.InnerText)
                        Case "Surcharges"
                            ' Surcharge children are handed to ParseDiscSurcharges, which fills
                            ' only the Discount-prefixed fields.
                            ParseDiscSurcharges(nChild)
                        Case "TotalSurcharge"
                            objShipResponse.DiscountTotalSurcharge = CDec(nChild.InnerText)
                        Case "NetCharge"
                            objShipResponse.DiscountNetCharge = CDec(nChild.InnerText)
                            ' Only this flag decides the result. A NetCharge of zero still counts
                            ' as found.
                            bNetChargeFound = True
                        Case "ShipmentNetCharge"
                            objShipResponse.DiscountShipmentNetCharge = CDec(nChild.InnerText)
                        Case "TotalRebate"
                            objShipResponse.DiscountTotalRebate = CDec(nChild.InnerText)
                    End Select
                    iChild += 1
                End While
            Catch exAny As Exception
                ' A parse error throws before the NetCharge check runs, so the caller gets an
                ' exception rather than False.
                Throw New ArgumentException("Error Parsing: " & exAny.Message)
            End Try
            '*** we need to check if bNetChargeFound = false because it never shows up for test accounts
            If Not bNetChargeFound Then
                bSuccess = False
            End If
            Return bSuccess
        End Function
        ''' <summary>
        ''' Each known surcharge name maps to exactly one Discount field. Names not listed are
        ''' skipped, so an unlisted surcharge in a reply adds nothing to the response.
        ''' </summary>
        Private Function ParseDiscSurcharges(ByVal nDiscCharges As XmlNode) As Boolean
            Try
                Dim iChild As Integer = 0
                Dim nChild As XmlNode
                While iChild <= nDiscCharges.ChildNodes.Count - 1
                    nChild = nDiscCharges.ChildNodes.Item(iChild)
                    Select Case nChild.Name
                        Case "COD"
                            ' Every amount goes through CDec. One malformed surcharge therefore
                            ' fails the whole reply, not just its own field.
                            objShipResponse.DiscountCOD = CDec(nChild.InnerText)
                        Case "SaturdayPickup"
                            objShipResponse.DiscountSaturdayPickup = CDec(nChild.InnerText)
                        Case "DeclaredValue"
                            objShipResponse.DiscountDeclaredValue = CDec(nChild.InnerText)
                        Case "AOD"
                            objShipResponse.DiscountAOD = CDec(nChild.InnerText)
                        Case "AppointmentDelivery"
                            objShipResponse.DiscountApptDelivery = CDec(nChild.InnerText)
                        Case "AutoPOD"
                            objShipResponse.DiscountAutoPOD = CDec(nChild.InnerText)
                        Case "HomeDelivery"
                            objShipResponse.DiscountHomeDelivery = CDec(nChild.InnerText)
                        Case "HomeDeliveryDateCertain"
                            objShipResponse.DiscountCertainDate = CDec(nChild.InnerText)
                        Case "HomeDeliveryEveningDelivery"
                            objShipResponse.DiscountEvening = CDec(nChild.InnerText)
                        Case "HomeDeliverySignature"
                            objShipResponse.DiscountSignature = CDec(nChild.InnerText)
                        Case "NonStandardContainer"
                            objShipResponse.DiscountNonStandardContainer = CDec(nChild.InnerText)
                        Case "HazardousMaterials"
                            objShipResponse.DiscountHazardousMaterials = CDec(nChild.InnerText)
                        Case "Residential"
                            objShipResponse.DiscountResidential = CDec(nChild.InnerText)
                        Case "VAT"
                            objShipResponse.DiscountVAT = CDec(nChild.InnerText)
                        Case "HSTSurcharge"
                            objShipResponse.DiscountHSTSurcharge = CDec(nChild.InnerText)
                        Case "GSTSurcharge"
                            objShipResponse.DiscountGSTSurcharge = CDec(nChild.InnerText)
                        Case "PSTSurcharge"
                            objShipResponse.DiscountPSTSurcharge = CDec(nChild.InnerText)
                        Case "SaturdayDelivery"
                            objShipResponse.DiscountSaturday = CDec(nChild.InnerText)
                        Case "DangerousGoods"
                            objShipResponse.DiscountDangerousGoods = CDec(nChild.InnerText)
                        Case "OutOfPickupOrH3Area"
                            objShipResponse.DiscountOutOfPickupArea = CDec(nChild.InnerText)
                        Case "OutOfDeliveryOrH3Area"
                            objShipResponse.DiscountOutOfDeliveryArea = CDec(nChild.InnerText)
                        Case "InsidePickup"
                            objShipResponse.DiscountInsidePickup = CDec(nChild.InnerText)
                        Case "InsideDelivery"
                            objShipResponse.DiscountInsideDelivery = CDec(nChild.InnerText)
                        Case "PriorityAlert"
                            objShipResponse.DiscountPriorityAlert = CDec(nChild.InnerText)
                        Case "DeliveryArea"
                            objShipResponse.DiscountDeliveryArea = CDec(nChild.InnerText)
                        Case "Fuel"
                            objShipResponse.DiscountFuel = CDec(nChild.InnerText)
                        Case "FICE"
                            objShipResponse.DiscountFICE = CDec(nChild.InnerText)
                        Case "Offshore"
                            objShipResponse.DiscountOffshore = CDec(nChild.InnerText)
                        Case "Other"
                            objShipResponse.DiscountOther = CDec(nChild.InnerText)
                    End Select
                    iChild += 1
                End While
            Catch exAny As Exception
                Throw New ArgumentException("Error Parsing: " & exAny.Message)
            End Try
            Return True
        End Function
        ''' <summary>
        ''' Always returns True. List charges carry no NetCharge check.
        ''' </summary>
        Private Function ParseListCharges(ByVal nListCharges As XmlNode) As Boolean
            ' Mirrors ParseDiscCharges field for field but writes the List-prefixed response
            ' fields.
            Try
                Dim iChild As Integer = 0
                Dim nChild As XmlNode
                While iChild <= nListCharges.ChildNodes.Count - 1
                    nChild = nListCharges.ChildNodes.Item(iChild)
                    Select Case nChild.Name
                        Case "BaseCharge"
                            objShipResponse.ListBase = CDec(nChild.InnerText)
                        Case "TotalDiscount"
                            objShipResponse.ListTotalDiscount = CDec(nChild.InnerText)
                        Case "Surcharges"
                            ' List surcharges are kept apart from discounted ones, so both views
                            ' of the same charge can be compared.
                            ParseListSurcharges(nChild)
                        Case "TotalSurcharge"
                            objShipResponse.ListTotalSurcharge = CDec(nChild.InnerText)
                        Case "NetCharge"
                            objShipResponse.ListNetCharge = CDec(nChild.InnerText)
                        Case "ShipmentNetCharge"
                            objShipResponse.ListShipmentNetCharge = CDec(nChild.InnerText)
                        Case "TotalRebate"
                            objShipResponse.ListTotalRebate = CDec(nChild.InnerText)
                    End Select
                    iChild += 1
                End While
            Catch exAny As Exception
                Throw New ArgumentException("Error Parsing: " & exAny.Message)
            End Try
            Return True
        End Function
        ''' <summary>
        ''' Same names as ParseDiscSurcharges, but stored in the List-prefixed fields. A name added
        ''' to one parser needs adding to the other to keep them aligned.
        ''' </summary>
        Private Function ParseListSurcharges(ByVal nListCharges As XmlNode) As Boolean
            Try
                Dim iChild As Integer = 0
                Dim nChild As XmlNode
                While iChild <= nListCharges.ChildNodes.Count - 1
                    nChild = nListCharges.ChildNodes.Item(iChild)
                    Select Case nChild.Name
                        Case "COD"
                            objShipResponse.ListCOD = CDec(nChild.InnerText)
                        Case "SaturdayPickup"
                            objShipResponse.ListSaturdayPickup = CDec(nChild.InnerText)
                        Case "DeclaredValue"
                            objShipResponse.ListDeclaredValue = CDec(nChild.InnerText)
                        Case "AOD"
                            objShipResponse.ListAOD = CDec(nChild.InnerText)
                        Case "AppointmentDelivery"
                            objShipResponse.ListApptDelivery = CDec(nChild.InnerText)
                        Case "AutoPOD"
                            objShipResponse.ListAutoPOD = CDec(nChild.InnerText)
                        Case "HomeDelivery"
                            objShipResponse.ListHomeDelivery = CDec(nChild.InnerText)
                        Case "HomeDeliveryDateCertain"
                            objShipResponse.ListCertainDate = CDec(nChild.InnerText)
                        Case "HomeDeliveryEveningDelivery"
                            objShipResponse.ListEvening = CDec(nChild.InnerText)
                        Case "HomeDeliverySignature"
                            objShipResponse.ListSignature = CDec(nChild.InnerText)
                        Case "NonStandardContainer"
                            objShipResponse.ListNonStandardContainer = CDec(nChild.InnerText)
                        Case "HazardousMaterials"
                            objShipResponse.ListHazardousMaterials = CDec(nChild.InnerText)
                        Case "Residential"
                            objShipResponse.ListResidential = CDec(nChild.InnerText)
                        Case "VAT"
                            objShipResponse.ListVAT = CDec(nChild.InnerText)
                        Case "HSTSurcharge"
                            objShipResponse.ListHSTSurcharge = CDec(nChild.InnerText)
                        Case "GSTSurcharge"
                            objShipResponse.ListGSTSurcharge = CDec(nChild.InnerText)
                        Case "PSTSurcharge"
                            objShipResponse.ListPSTSurcharge = CDec(nChild.InnerText)
                        Case "SaturdayDelivery"
                            objShipResponse.ListSaturday = CDec(nChild.InnerText)
                        Case "DangerousGoods"
                            objShipResponse.ListDangerousGoods = CDec(nChild.InnerText)
                        Case "OutOfPickupOrH3Area"
                            objShipResponse.ListOutOfPickupArea = CDec(nChild.InnerText)
                        Case "OutOfDeliveryOrH3Area"
                            objShipResponse.ListOutOfDeliveryArea = CDec(nChild.InnerText)
                        Case "InsidePickup"
                            objShipResponse.ListInsidePickup = CDec(nChild.InnerText)
                        Case "InsideDelivery"
                            objShipResponse.ListInsideDelivery = CDec(nChild.InnerText)
                        Case "PriorityAlert"
                            objShipResponse.ListPriorityAlert = CDec(nChild.InnerText)
                        Case "DeliveryArea"
                            objShipResponse.ListDeliveryArea = CDec(nChild.InnerText)
                        Case "Fuel"
                            objShipResponse.ListFuel = CDec(nChild.InnerText)
                        Case "FICE"
                            objShipResponse.ListFICE = CDec(nChild.InnerText)
                        Case "Offshore"
                            objShipResponse.ListOffshore = CDec(nChild.InnerText)
                        Case "Other"
                            objShipResponse.ListOther = CDec(nChild.InnerText)
                    End Select
                    iChild += 1
                End While
            Catch exAny As Exception
                Throw New ArgumentException("Error Parsing: " & exAny.Message)
            End Try
            Return True
        End Function
        ''' <summary>
        ''' Variable handling children go straight onto the response. Multiweight figures are stored
        ''' next to the single-package ones.
        ''' </summary>
        Private Function ParseVariableHandling(ByVal nVarHandling As XmlNode) As Boolean
            Try
                Dim iChild As Integer = 0
                Dim nChild As XmlNode
                While iChild <= nVarHandling.ChildNodes.Count - 1
                    nChild = nVarHandling.ChildNodes.Item(iChild)
                    Select Case nChild.Name
                        Case "VariableHandlingCharge"
                            objShipResponse.VariableHandlingCharge = CDec(nChild.InnerText)
                        Case "TotalCustomerCharge"
                            objShipResponse.TotalCustomerCharge = CDec(nChild.InnerText)
                        Case "ListTotalCustomerCharge"
                            objShipResponse.ListTotalCustomerCharge = CDec(nChild.InnerText)
                        Case "MultiweightVariableHandlingCharge"
                            objShipResponse.MultiweightVariableHandlingCharge = CDec(nChild.InnerText)
                        Case "MultiweightTotalCustomerCharge"
                            objShipResponse.MultiweightTotalCustomerCharge = CDec(nChild.InnerText)
                    End Select
                    iChild += 1
                End While
            Catch exAny As Exception
                Throw New ArgumentException("Error Parsing: " & exAny.Message)
            End Try
            Return True
        End Function
        Private Function ParseCOD(ByVal nCOD As XmlNode) As Boolean
            Try
                Dim iChild As Integer = 0
                Dim nChild As XmlNode
                While iChild <= nCOD.ChildNodes.Count - 1
                    nChild = nCOD.ChildNodes.Item(iChild)
                    Select Case nChild.Name
                        Case "CollectionAmount"
                            ' Only CollectionAmount is converted to a number. The handling and
                            ' description fields are kept as text.
                            objShipResponse.CODCollectionAmount = CDec(nChild.InnerText)
                        Case "Handling"
                            objShipResponse.CODHandling = nChild.InnerText
                        Case "ServiceTypeDescription"
                            objShipResponse.CODServiceTypeDescription = nChild.InnerText
                        Case "PackagingDescription"
                            objShipResponse.CODPackagingDescription = nChild.InnerText
                        Case "SecuredDescription"
                            objShipResponse.CODSecuredDescription = nChild.InnerText
                    End Select
                    iChild += 1
                End While
            Catch exAny As Exception
                Throw New ArgumentException("Error Parsing: " & exAny.Message)
            End Try
            Return True
        End Function
        ''' <summary>
        ''' Routing values are mostly stored as text. Only DeliveryDate is converted.
        ''' </summary>
        Private Function ParseRouting(ByVal nRouting As XmlNode) As Boolean
            Try
                Dim iChild As Integer = 0
                Dim nChild As XmlNode
                While iChild <= nRouting.ChildNodes.Count - 1
                    nChild = nRouting.ChildNodes.Item(iChild)
                    Select Case nChild.Name
                        Case "UrsaRoutingCode"
                            objShipResponse.UrsaRoutingCode = nChild.InnerText
                        Case "ServiceCommitment"
                            objShipResponse.ServiceCommitment = nChild.InnerText
                        Case "DeliveryDay"
                            objShipResponse.DeliveryDay = nChild.InnerText
                        Case "DestinationStationID"
                            objShipResponse.DestinationStationID = nChild.InnerText
                        Case "DeliveryDate"
                            ' CDate parses with the current culture, so the reply's date text must
                            ' be readable in that culture or the parse fails.
                            objShipResponse.DeliveryDate = CDate(nChild.InnerText)
                        Case "CODReturnServiceCommitment"
                            objShipResponse.CODReturnServiceCommitment = nChild.InnerText
                        Case "UrsaPrefixCode"
                            objShipResponse.UrsaPrefixCode = nChild.InnerText
                    End Select
                    iChild += 1
                End While
            Catch exAny As Exception
                Throw New ArgumentException("Error Parsing: " & exAny.Message)
            End Try
            Return True
        End Function
        ''' <summary>
        ''' Manifest data sits one level down, inside ManifestAndRelatedData. Only the account
        ''' number is a direct child.
        ''' </summary>
        Private Function ParseManifests(ByVal nManifests As XmlNode) As Boolean
            Try
                Dim iChild As Integer = 0
                Dim nChild As XmlNode
                Dim iSubChild As Integer
                Dim nSubChild As XmlNode
                While iChild <= nManifests.ChildNodes.Count - 1
                    nChild = nManifests.ChildNodes.Item(iChild)
                    ' The account number is the only direct child read. Everything else comes from
                    ' ManifestAndRelatedData.
                    If nChild.Name = "SenderFedExGroundAccountNumber" Then
                        objShipResponse.FedExGroundAccountNumber = nChild.InnerText
                    ElseIf nChild.Name = "ManifestAndRelatedData" Then
                        iSubChild = 0
                        ' A second ManifestAndRelatedData element overwrites the fields set by the
                        ' first, since each sub-child is assigned rather than added.
                        While iSubChild <= nChild.ChildNodes.Count - 1
                            nSubChild = nChild.ChildNodes.Item(iSubChild)
                            Select Case nSubChild.Name
                                Case "Oversize"
                                    objShipResponse.ManifestOversize = CBool(nSubChild.InnerText)
                                Case "OtherOversize"
                                    objShipResponse.ManifestOtherOversize = CBool(nSubChild.InnerText)
                                Case "AdditionalHandlingDetected"
                                    objShipResponse.AdditionalHandlingDetected = CBool(nSubChild.InnerText)
                                Case "GroundManifestPickupNumber"
                                    ' CInt on text that is not a number throws, which fails the
                                    ' whole ship reply parse.
                                    objShipResponse.GroundManifestPickupNumber = CInt(nSubChild.InnerText)
                                Case "Filename"
                                    objShipResponse.Filename = nSubChild.InnerText
                                Case "File"
                                    ' The manifest file is base64 in the reply and stored decoded.
                                    objShipResponse.File = Convert.FromBase64String(nSubChild.InnerText)
                            End Select
                            iSubChild += 1
                        End While
                    End If
                    iChild += 1
                End While
            Catch exAny As Exception
                Throw New ArgumentException("Error Parsing: " & exAny.Message)
            End Try
            Return True
        End Function
        ''' <summary>
        ''' Labels arrive base64-encoded and are stored as raw bytes in the format asked for by
        ''' ImageType.
        ''' </summary>
        Private Function ParseLabels(ByVal nLabels As XmlNode) As Boolean
            Try
                Dim iChild As Integer = 0
                Dim nChild As XmlNode
                ' Both labels are optional. A reply with only OutboundLabel leaves CODReturnLabel
                ' as a new ShipResponse left it.
                While iChild <= nLabels.ChildNodes.Count - 1
                    nChild = nLabels.ChildNodes.Item(iChild)
                    Select Case nChild.Name
                        Case "OutboundLabel"
                            ' Text that is not valid base64 throws a FormatException, rethrown
                            ' below with the "Error ParsingLabel: " prefix.
                            objShipResponse.OutboundLabel = Convert.FromBase64String(nChild.InnerText)
                        Case "CODReturnLabel"
                            objShipResponse.CODReturnLabel = Convert.FromBase64String(nChild.InnerText)
                    End Select
                    iChild += 1
                End While
            Catch exAny As Exception
                Throw New ArgumentException("Error ParsingLabel: " & exAny.Message)
            End Try
            Return True
        End Function
        ''' <summary>
        ''' The paging token from the last track reply. BuildFDXTrackRequest sends it back when it
        ''' is non-empty.
        ''' </summary>
        Dim strPagingToken As String = ""
        ''' <summary>
        ''' Set by ParseFDXTrackReply and read by the Do loop in SendFDXTrackRequest. It is the only
        ''' thing that keeps that loop going.
        ''' </summary>
        Dim bMoreDataFlag As Boolean = False
        ''' <summary>
        ''' The next free ScanList slot. ScanCount resets it to 0, and ParseScan writes at it before
        ''' the increment.
        ''' </summary>
        Dim iScanCount As Integer = 0
        ''' <summary>
        ''' The last filled RelationshipGroup slot. It starts at 0 so the first entry lands in slot
        ''' 1.
        ''' </summary>
        Dim iRelationshipGroupCount As Integer = 0
        ''' <summary>
        ''' Reads one TrackProfile into the shared response. Counts must come before their entries
        ''' in the reply.
        ''' </summary>
        Private Function ParseTrackProfile(ByVal nTrackProfile As XmlNode) As Boolean
            Try
                Dim iChild As Integer = 0
                Dim nChild As XmlNode
                While iChild <= nTrackProfile.ChildNodes.Count - 1
                    nChild = nTrackProfile.ChildNodes.Item(iChild)
                    Select Case nChild.Name
                        Case "TrackingNumber"
                            ' The tracking number is the text of the element's first child, not of
                            ' the element itself.
                            objShipResponse.TrackingNumber = nChild.ChildNodes(0).InnerText
                        Case "Carrier"
                            ' The carrier is taken as plain text from the element itself.
                            objShipResponse.CarrierCode = nChild.InnerText
                        Case "RelationshipGroupCount"
                            objShipResponse.RelationshipGroupCount = CInt(nChild.ChildNodes(0).InnerText)
                            ' ReDim takes an upper bound, so a count of 2 gives three slots, 0 to
                            ' 2. RelationshipGroup entries fill slots 1 to n and leave slot 0
                            ' empty. RelationshipGroupCount must come before the first
                            ' RelationshipGroup in the reply; otherwise the arrays are not sized
                            ' yet when the entries arrive.
                            ReDim objShipResponse.RelationshipGroupType(objShipResponse.RelationshipGroupCount)
                            ReDim objShipResponse.RelationshipGroupValue(objShipResponse.RelationshipGroupCount)
                            iRelationshipGroupCount = 0
                        Case "RelationshipGroup"
                            iRelationshipGroupCount += 1
                            ' Type comes from the first child and is converted with CInt; the
                            ' value is the second child's text. More entries than the stated count
                            ' run past the array's end and throw.
                            objShipResponse.RelationshipGroupType(iRelationshipGroupCount) = CInt(nChild.ChildNodes(0).InnerText)
                            objShipResponse.RelationshipGroupValue(iRelationshipGroupCount) = nChild.ChildNodes(1).InnerText
                        Case "ShipDate"
                            objShipResponse.ShipDate = CDate(nChild.InnerText)
                        Case "EstimatedDeliveryDate"
                            ' The estimated date is stored at midnight. The time element below
                            ' then replaces only the time of day.
                            objShipResponse.EstDeliveryDate = CDate(nChild.InnerText)
                        Case "EstimatedDeliveryTime"
                            ' The date part is kept and the time of day taken from the time
                            ' element: a date at midnight plus a time of 17:30:00 gives 17:30 on
                            ' that date. If the time arrived before the date, the later date
                            ' element would reset the time to midnight.
                            objShipResponse.EstDeliveryDate = objShipResponse.EstDeliveryDate.Date.Add(CDate(nChild.InnerText).TimeOfDay)
                        Case "DestinationCountryCode"
                            objShipResponse.DestCountry = nChild.InnerText
                        Case "DestinationCity"
                            objShipResponse.DestCity = nChild.InnerText
                        Case "DestinationState"
                            objShipResponse.DestState = nChild.InnerText
                        Case "DestinationPostalCode"
                            objShipResponse.DestPostalCode = nChild.InnerText
                        Case "DeliveredDate"
                            ' DeliveredDate and DeliveredTime combine the same way as the
                            ' estimated pair, so the date must come first.
                            objShipResponse.DeliveryDate = CDate(nChild.InnerText)
                        Case "DeliveredTime"
                            objShipResponse.DeliveryDate = objShipResponse.DeliveryDate.Date.Add(CDate(nChild.InnerText).TimeOfDay)
                        Case "SignedForBy"
                            objShipResponse.SignedForBy = nChild.InnerText
                        Case "DeliveredLocationCode"
                            objShipResponse.LocationCode = nChild.InnerText
                        Case "DeliveredLocationDescription"
                            objShipResponse.LocationDescription = nChild.InnerText
                        Case "Service"
                            objShipResponse.Service = nChild.InnerText
                        Case "Weight"
                            ' The amount is the first child's text converted with CDec.
                            objShipResponse.WeightAmount = CDec(nChild.ChildNodes(0).InnerText)
                            ' Enum.Parse is case-sensitive and throws for a unit name not in
                            ' WeightUnitTypes. The amount is the first child and the units the
                            ' second.
                            objShipResponse.WeightUnits = System.Enum.Parse(GetType(ShipResponse.WeightUnitTypes), nChild.ChildNodes(1).InnerText)
                        Case "PackageDescription"
                            objShipResponse.PackageDescription = nChild.InnerText
                        Case "ReattemptDate"
                            objShipResponse.ReattemptDate = CDate(nChild.InnerText)
                        Case "ReattemptTime"
                            ' Reattempt date and time combine like the delivery pair, with the
                            ' date element expected first.
                            objShipResponse.ReattemptDate = objShipResponse.ReattemptDate.Date.Add(CDate(nChild.InnerText).TimeOfDay)
                        Case "PackageSequenceNumber"
                            objShipResponse.PackageSequence = nChild.InnerText
                        Case "TotalPieces"
                            objShipResponse.TotalPieces = nChild.InnerText
                        Case "ScanCount"
                            objShipResponse.ScanCount = CInt(nChild.InnerText)
                            ' A ScanCount of n gives slots 0 to n. Scans fill 0 to n-1, so the
                            ' last slot stays unused. ScanCount must come before any Scan element,
                            ' because ReDim without Preserve drops anything already stored.
                            ReDim objShipResponse.ScanList(objShipResponse.ScanCount)
                            iScanCount = 0
                        Case "Scan"
                            ' ParseScan writes into ScanList(iScanCount) and only then is the
                            ' counter advanced. The increment must stay after the call.
                            ParseScan(nChild)
                            iScanCount += 1
                        ' An Error child inside a TrackProfile is matched but ignored. It neither
                        ' fills ErrorCode nor changes the reply's success.
                        Case "Error"
                    End Select
                    iChild += 1
                End While
            Catch exAny As Exception
                Throw New ArgumentException("Error Parsing: " & exAny.Message)
            End Try
            Return True
        End Function
        ''' <summary>
        ''' The target slot is chosen by the class field iScanCount, not by a parameter, so this may
        ''' only be called from ParseTrackProfile after ScanCount has sized the list.
        ''' </summary>
        Private Function ParseScan(ByVal nScan As XmlNode) As Boolean
            Try
                ' A new ScanInfo is created at the current slot for each Scan, so fields a scan
                ' lacks stay at their defaults instead of carrying over from the previous scan.
                objShipResponse.ScanList(iScanCount) = New ScanInfo
                Dim iChild As Integer = 0
                Dim nChild As XmlNode
                While iChild <= nScan.ChildNodes.Count - 1
                    nChild = nScan.ChildNodes.Item(iChild)
                    Select Case nChild.Name
                        Case "ScanDescription"
                            objShipResponse.ScanList(iScanCount).ScanDescription = nChild.InnerText
                        Case "StatusExceptionCode"
                            objShipResponse.ScanList(iScanCount).ScanStatus = nChild.InnerText
                        Case "StatusExceptionDescription"
                            objShipResponse.ScanList(iScanCount).ScanStatusDescription = nChild.InnerText
                        Case "City"
                            objShipResponse.ScanList(iScanCount).ScanCity = nChild.InnerText
                        Case "State"
                            objShipResponse.ScanList(iScanCount).ScanState = nChild.InnerText
                        Case "CountryCode"
                            objShipResponse.ScanList(iScanCount).ScanCountryCode = nChild.InnerText
                        Case "Date"
                            ' The scan date is stored at midnight; a later Time element adds the
                            ' time of day.
                            objShipResponse.ScanList(iScanCount).ScanDate = CDate(nChild.InnerText)
                        Case "Time"
                            ' Date must come before Time inside a Scan, or the Date element resets
                            ' the combined value to midnight.
                            objShipResponse.ScanList(iScanCount).ScanDate = objShipResponse.ScanList(iScanCount).ScanDate.Date.Add(CDate(nChild.InnerText).TimeOfDay)
                        Case "HoldAtLocationAddress"
                            objShipResponse.ScanList(iScanCount).ScanHoldAtLocation = nChild.InnerText
                    End Select
                    iChild += 1
                End While
            Catch exAny As Exception
                Throw New ArgumentException("Error ParseTracking: " & exAny.Message)
            End Try
            Return True
        End Function
        ''' <summary>
        ''' There is no Try here. A missing child throws into the calling reply parser, whose own
        ''' handler rethrows it as an ArgumentException.
        ''' </summary>
        Private Function ParseError(ByVal nTag As XmlNode) As Boolean
            ' The code and message are taken from the first and second child by position, not by
            ' name. Their order in the reply matters.
            objShipResponse.ErrorCode = nTag.ChildNodes(0).InnerText
            objShipResponse.ErrorMessage = nTag.ChildNodes(1).InnerText
        End Function
        ''' <summary>
        ''' Like ParseError, it relies on the calling reply parser's Try. A SoftError with fewer
        ''' than three children fails the whole parse.
        ''' </summary>
        Private Function ParseSoftError(ByVal nTag As XmlNode) As Boolean
            ' Enum.Parse is case-sensitive and throws for a type name not in SoftErrorTypes. Type,
            ' code and message are read by position.
            objShipResponse.SoftErrorType = System.Enum.Parse(GetType(ShipResponse.SoftErrorTypes), nTag.ChildNodes(0).InnerText)
            objShipResponse.SoftErrorCode = nTag.ChildNodes(1).InnerText
            objShipResponse.SoftErrorMessage = nTag.ChildNodes(2).InnerText
        End Function
        ''' <summary>
        ''' Result semantics: True unless an Error or SoftError child appears or the root is wrong.
        ''' Malformed XML throws instead of returning False.
        ''' </summary>
        Private Function ParseFDXSubscriptionReply(ByVal strReplyXML As String) As Boolean
            Dim bSuccess As Boolean = True
            Dim objXMLDoc As XmlDocument
            Dim objNodeList As XmlNodeList
            Dim iCount As Integer
            Dim nMain As XmlNode
            Dim nChild As XmlNode
            Try
                objXMLDoc = New XmlDocument
                ' LoadXml throws on a body that is not well-formed XML, which the handler below
                ' rethrows as an ArgumentException. By default LoadXml also drops insignificant
                ' whitespace, so positional reads see elements rather than indentation.
                objXMLDoc.LoadXml(strReplyXML)
                ' Only a reply whose root element is FDXSubscriptionReply is read. Any other root
                ' sets ErrorMessage and returns False.
                If objXMLDoc.DocumentElement.Name = "FDXSubscriptionReply" Then
                    iCount = 0
                    ' GetElementsByTagName searches in document order. The root has already
                    ' matched this name, so Item(0) is the root itself.
                    objNodeList = objXMLDoc.GetElementsByTagName("FDXSubscriptionReply")
                    nMain = objNodeList.Item(0)

                    While iCount <= nMain.ChildNodes.Count - 1
                        nChild = nMain.ChildNodes.Item(iCount)

                        Select Case nChild.Name
                            Case "MeterNumber"
                                ' CInt throws on a non-numeric meter number, and the outer handler
                                ' rethrows it as ArgumentException.
                                objShipResponse.MeterNumber = CInt(nChild.InnerText)
                            Case "Error"
                                ParseError(nChild)
                                ' An error does not stop the loop, so any MeterNumber after it is
                                ' still stored.
                                bSuccess = False
                            Case "SoftError"
                                ParseSoftError(nChild)
                                bSuccess = False
                        End Select

                        ' Children are visited in document order, and a later MeterNumber
                        ' overwrites an earlier one.
                        iCount += 1
                    End While
                Else
                    ' Any other root element ends parsing at once with a fixed message.
                    objShipResponse.ErrorMessage = "Could not parse Subscription Reply.  Doc element FDXSubscriptionReply not found."
                    Return False
                End If
            Catch exAny As Exception
                Throw New ArgumentException("Error ParsingSubscription: " & exAny.Message)
            End Try
            Return bSuccess
        End Function
        Private Function ParseFDXShipReply(ByVal strReplyXML As String) As Boolean
            Dim bSuccess As Boolean = True
            Dim objXMLDoc As XmlDocument
            Dim objNodeList As XmlNodeList
            Dim iCount As Integer
            Dim nMain As XmlNode
            Dim nChild As XmlNode
            Try
                objXMLDoc = New XmlDocument
                ' Whitespace-only text between elements is not kept, so ChildNodes(0) in
                ' ReplyHeader and Emerge is the first element.
                objXMLDoc.LoadXml(strReplyXML)
                ' Three root cases are handled. FDXShipReply is walked child by child, a bare
                ' Error root is read as an error, and anything else only sets ErrorMessage.
                If objXMLDoc.DocumentElement.Name = "FDXShipReply" Then
                    iCount = 0
                    ' The root is fetched again by name, and Item(0) is the root because it
                    ' matched above.
                    objNodeList = objXMLDoc.GetElementsByTagName("FDXShipReply")
                    nMain = objNodeList.Item(0)
                    While iCount <= nMain.ChildNodes.Count - 1
                        nChild = nMain.ChildNodes.Item(iCount)
                        Select Case nChild.Name
                            Case "ReplyHeader"
                                ' An empty ReplyHeader is skipped, leaving CustomerID as a new
                                ' ShipResponse left it.
                                If nChild.ChildNodes.Count > 0 Then
                                    objShipResponse.CustomerID = nChild.ChildNodes(0).InnerText
                                End If
                            Case "Tracking"
                                ' ParseTracking also copies the master tracking number and form ID
                                ' into this instance's fields, which the next package's request
                                ' reads.
                                ParseTracking(nChild)
                            Case "ServiceTypeDescription"
                                objShipResponse.ServiceTypeDesc = nChild.InnerText
                            Case "EstimatedCharges"
                                ' The ship path ignores this result. A missing discounted net
                                ' charge does not mark a ship reply as failed, unlike the rate
                                ' path.
                                ParseEstimatedCharges(nChild)
                            Case "COD"
                                ' COD details from the reply fill the CODCollection, CODHandling
                                ' and COD description fields.
                                ParseCOD(nChild)
                            Case "Routing"
                                ParseRouting(nChild)
                            Case "Manifests"
                                ' Manifest data appears in the ship reply only when the carrier
                                ' returns it. Otherwise the manifest fields keep their defaults.
                                ParseManifests(nChild)
                            Case "Emerge"
                                ' ShipID is the first child's text. An Emerge element with no
                                ' children throws and fails the parse.
                                objShipResponse.ShipID = nChild.ChildNodes(0).InnerText
                            Case "Labels"
                                ' Label bytes are stored exactly as decoded, with no check of the
                                ' image format.
                                ParseLabels(nChild)
                            Case "Error"
                                ParseError(nChild)
                                bSuccess = False
                            Case "SoftError"
                                ' A SoftError also fails the reply, so a package that succeeded
                                ' with a warning still comes back False here.
                                ParseSoftError(nChild)
                                bSuccess = False
                        End Select
                        iCount += 1
                    End While
                ElseIf objXMLDoc.DocumentElement.Name = "Error" Then
                    ' Some replies have Error as the root element itself, with the code and
                    ' message as its first two children.
                    ParseError(objXMLDoc.GetElementsByTagName("Error").Item(0))
                    ' A root-level Error fails the reply, and nothing else in it is read.
                    bSuccess = False
                Else
                    ' No error code is set in this case, only the fixed message.
                    objShipResponse.ErrorMessage = "Could not parse Ship Reply.  Doc element FDXShipReply not found."
                    bSuccess = False
                End If
            Catch exAny As Exception
                Throw New ArgumentException("Error ShipReply: " & exAny.Message)
            End Try
            Return bSuccess
        End Function
        ''' <summary>
        ''' The raw reply goes to the ASP.NET trace only inside an HTTP request context.
        ''' </summary>
        Private Function ParseFDXRateReply(ByVal strReplyXML As String) As Boolean
            '*** Tracing
            If Not HttpContext.Current Is Nothing Then
                ' This trace call runs before the reply is parsed, so even a reply that later
                ' fails to parse is recorded.
                HttpContext.Current.Trace.Write("FedExResponse", strReplyXML)
            End If
            Dim bSuccess As Boolean = True
            Dim objXMLDoc As XmlDocument
            Dim objNodeList As XmlNodeList
            Dim iCount As Integer
            Dim nMain As XmlNode
            Dim nChild As XmlNode
            Try
                objXMLDoc = New XmlDocument
                objXMLDoc.LoadXml(strReplyXML)
                ' Only ReplyHeader, EstimatedCharges and Error are read from a rate reply. A
                ' SoftError child is skipped and does not fail the rate.
                If objXMLDoc.DocumentElement.Name = "FDXRateReply" Then
                    iCount = 0
                    objNodeList = objXMLDoc.GetElementsByTagName("FDXRateReply")
                    nMain = objNodeList.Item(0)
                    While iCount <= nMain.ChildNodes.Count - 1
                        nChild = nMain.ChildNodes.Item(iCount)
                        Select Case nChild.Name
                            Case "ReplyHeader"
                                If nChild.ChildNodes.Count > 0 Then
                                    ' The first ReplyHeader child is taken as the customer ID, as
                                    ' in the ship reply.
                                    objShipResponse.CustomerID = nChild.ChildNodes(0).InnerText
                                End If
                            Case "EstimatedCharges"
                                ' Here a DiscountedCharges block without NetCharge counts as
                                ' failure, and SendFDXRateRequest then sets StatusCode to "ERROR".
                                If Not ParseEstimatedCharges(nChild) Then
                                    bSuccess = False
                                End If
                            Case "Error"
                                ' The error's code and message go onto the response, and
                                ' SendFDXRateRequest then marks StatusCode "ERROR".
                                ParseError(nChild)
                                bSuccess = False
                        End Select
                        iCount += 1
                    End While
                ElseIf objXMLDoc.DocumentElement.Name = "Error" Then
                    ParseError(objXMLDoc.GetElementsByTagName("Error").Item(0))
                    bSuccess = False
                Else
                    ' This message is set without an error code; the False result still leads to
                    ' StatusCode "ERROR".
                    objShipResponse.ErrorMessage = "Could not parse Rate Reply.  Doc element FDXRateReply not found."
                    bSuccess = False
                End If
            Catch exAny As Exception
                Throw New ArgumentException("Error RateReply: " & exAny.Message)
            End Try
            Return bSuccess
        End Function
        Private Function ParseFDXTrackReply(ByVal strReplyXML As String) As Boolean
            Dim bSuccess As Boolean = True
            Dim objXMLDoc As XmlDocument
            Dim objNodeList As XmlNodeList
            Dim iCount As Integer
            Dim nMain As XmlNode
            Dim nChild As XmlNode
            Try
                objXMLDoc = New XmlDocument
                objXMLDoc.LoadXml(strReplyXML)
                ' The paging state is cleared before each reply is read. A reply without
                ' MoreDataFlag, or an error reply, therefore ends the loop, and a reply without
                ' PagingToken sends no token on the next build.
                strPagingToken = ""
                ' Both paging fields are cleared even when the reply turns out to be malformed, so
                ' an exception also leaves them in the stop state.
                bMoreDataFlag = False
                If objXMLDoc.DocumentElement.Name = "TrackShipmentResponse" Then
                    iCount = 0
                    objNodeList = objXMLDoc.GetElementsByTagName("TrackShipmentResponse")
                    nMain = objNodeList.Item(0)
                    While iCount <= nMain.ChildNodes.Count - 1
                        nChild = nMain.ChildNodes.Item(iCount)
                        Select Case nChild.Name
                            Case "MoreDataFlag"
                                ' Only the exact texts "true" and "1" continue paging. Any other
                                ' value, including "True", stops the loop.
                                If nChild.InnerText = "true" Or nChild.InnerText = "1" Then
                                    bMoreDataFlag = True
                                Else
                                    bMoreDataFlag = False
                                End If
                            Case "PagingToken"
                                ' The token is stored as text and sent back unchanged in the next
                                ' BuildFDXTrackRequest.
                                strPagingToken = nChild.InnerText
                            Case "CustomerTransactionIdentifier"
                                ' Each page overwrites CustomerID, so the last page's value
                                ' remains.
                                objShipResponse.CustomerID = nChild.InnerText
                            Case "TrackProfile"
                                ' Several TrackProfile elements on a page all write into the same
                                ' response, so single-valued fields keep the last profile's
                                ' values.
                                ParseTrackProfile(nChild)
                            Case "Error"
                                ' SendFDXTrackRequest ignores this result. Only MoreDataFlag
                                ' decides whether another page is fetched, even after an Error.
                                ParseError(nChild)
                                bSuccess = False
                        End Select

                        iCount += 1
                    End While
                ElseIf objXMLDoc.DocumentElement.Name = "Error" Then
                    ParseError(objXMLDoc.GetElementsByTagName("Error").Item(0))
                    bSuccess = False
                Else
                    objShipResponse.ErrorMessage = "Could not parse Track Reply.  Doc element FDXTrackReply not found."
                    ' Returning here leaves the paging flag cleared, so the track loop stops after
                    ' a reply with an unknown root.
                    Return False
                End If
            Catch exAny As Exception
                Throw New ArgumentException("Error ParsingSubscription: " & exAny.Message)
            End Try
            Return bSuccess
        End Function
        ''' <summary>
        ''' Reports and manifests are added to lists rather than assigned, so a reply with several
        ''' of each keeps them all.
        ''' </summary>
        Private Function ParseFDXCloseReply(ByVal strReplyXML As String) As Boolean
            Dim bSuccess As Boolean = True
            Dim objXMLDoc As XmlDocument
            Dim objNodeList As XmlNodeList
            Dim iCount As Integer
            Dim nMain As XmlNode
            Dim nChild As XmlNode
            Try
                objXMLDoc = New XmlDocument
                objXMLDoc.LoadXml(strReplyXML)
                ' A close reply can carry several reports and manifests; each is decoded from
                ' base64 and added to its list.
                If objXMLDoc.DocumentElement.Name = "FDXCloseReply" Then
                    iCount = 0
                    objNodeList = objXMLDoc.GetElementsByTagName("FDXCloseReply")
                    nMain = objNodeList.Item(0)
                    While iCount <= nMain.ChildNodes.Count - 1
                        nChild = nMain.ChildNodes.Item(iCount)
                        Select Case nChild.Name
                            Case "ReplyHeader"
                                ' The first ReplyHeader child becomes CustomerID, as in the other
                                ' reply parsers.
                                objShipResponse.CustomerID = nChild.ChildNodes(0).InnerText
                            Case "Error"
                                ParseError(nChild)
                                bSuccess = False
                            Case "MultiweightReport"
                                ' Multiweight reports, hazmat certificates and COD reports are
                                ' each stored as decoded bytes, one list entry per element.
                                objShipResponse.ClosedMultiweightReports.Add(Convert.FromBase64String(nChild.InnerText))
                            Case "Manifest"
                                ' Manifest entries are read by position: file name first, then
                                ' base64 content.
                                objShipResponse.ClosedFileNames.Add(nChild.ChildNodes(0).InnerText)
                                ' File names and file contents are added in pairs, so matching
                                ' indexes in ClosedFileNames and ClosedFiles belong together.
                                objShipResponse.ClosedFiles.Add(Convert.FromBase64String(nChild.ChildNodes(1).InnerText))
                            Case "HazMatCertificate"
                                objShipResponse.ClosedHazMatCertificates.Add(Convert.FromBase64String(nChild.InnerText))
                            Case "CODReport"
                                objShipResponse.ClosedCODReports.Add(Convert.FromBase64String(nChild.InnerText))
                        End Select
                        iCount += 1
                    End While
                ElseIf objXMLDoc.DocumentElement.Name = "Error" Then
                    ParseError(objXMLDoc.GetElementsByTagName("Error").Item(0))
                    bSuccess = False
                Else
                    ' An unknown root sets only this message and returns False. The response's
                    ' lists stay empty.
                    objShipResponse.ErrorMessage = "Could not parse Close Reply.  Doc element FDXCloseReply not found."
                    bSuccess = False
                End If
            Catch exAny As Exception
                Throw New ArgumentException("Error CloseReply: " & exAny.Message)
            End Try
            Return bSuccess
        End Function
        ''' <summary>
        ''' Only the header echo and errors are read. Success is the absence of an Error element.
        ''' </summary>
        Private Function ParseFDXDeleteReply(ByVal strReplyXML As String) As Boolean
            Dim bSuccess As Boolean = True
            Dim objXMLDoc As XmlDocument
            Dim objNodeList As XmlNodeList
            Dim iCount As Integer
            Dim nMain As XmlNode
            Dim nChild As XmlNode
            Try
                objXMLDoc = New XmlDocument
                objXMLDoc.LoadXml(strReplyXML)
                ' The delete reply's root is FDXShipDeleteReply. Any other root besides Error is
                ' treated as unreadable.
                If objXMLDoc.DocumentElement.Name = "FDXShipDeleteReply" Then
                    iCount = 0
                    objNodeList = objXMLDoc.GetElementsByTagName("FDXShipDeleteReply")
                    nMain = objNodeList.Item(0)

                    While iCount <= nMain.ChildNodes.Count - 1
                        nChild = nMain.ChildNodes.Item(iCount)

                        Select Case nChild.Name
                            Case "ReplyHeader"
                                ' The header echo is the only data taken from a successful delete
                                ' reply.
                                objShipResponse.CustomerID = nChild.ChildNodes(0).InnerText
                            Case "Error"
                                ParseError(nChild)
                                bSuccess = False
                        End Select
                        iCount += 1
                    End While

                ElseIf objXMLDoc.DocumentElement.Name = "Error" Then
                    ParseError(objXMLDoc.GetElementsByTagName("Error").Item(0))
                    bSuccess = False
                Else
                    ' As with the other reply types, no error code is set for an unrecognised
                    ' root.
                    objShipResponse.ErrorMessage = "Could not parse Delete Reply.  Doc element FDXCloseReply not found."
                    bSuccess = False
                End If
            Catch exAny As Exception
                Throw New ArgumentException("Error DeleteReply: " & exAny.Message)
            End Try
            Return bSuccess
        End Function
#End Region
#Region " Build Functions "
        ''' <summary>
        ''' The header is built as a separate fragment with its own writer and no XML declaration,
        ''' so it can be spliced in with WriteRaw. Text inside it is escaped by this inner writer.
        ''' The outer writer passes raw text through without indenting or checking it.
        ''' CustomerTransactionIdentifier is always written here, even when empty.
        ''' </summary>
        Private Function BuildRequestHeader() As String
            ' The header is built in a StringWriter so its text can be returned and spliced into
            ' any request.
            Dim strRequestXML As New StringWriter
            Dim xmlWriter As New XmlTextWriter(strRequestXML)
            xmlWriter.WriteStartElement("RequestHeader")
            ' The element order here is fixed: identifier, account, meter, carrier code. The
            ' receiving side may depend on that order.
            xmlWriter.WriteElementString("CustomerTransactionIdentifier", strCustID)
            xmlWriter.WriteElementString("AccountNumber", iFDXAccount.ToString)
            xmlWriter.WriteElementString("MeterNumber", iMeterNumber.ToString)
            ' The member name goes on the wire, so FDXG is written as "FDXG".
            xmlWriter.WriteElementString("CarrierCode", enCarrierCode.ToString)
            xmlWriter.WriteEndElement()
            xmlWriter.Flush()
            ' Closing the writer first makes sure every element has reached the StringWriter
            ' before its text is read.
            xmlWriter.Close()
            Return strRequestXML.GetStringBuilder.ToString
        End Function
        ''' <summary>
        ''' Builds the Payment fragment spliced into the ship request with WriteRaw.
        ''' </summary>
        Private Function BuildPayment() As String
            ' Like the header, Payment is built as a separate fragment and spliced in with
            ' WriteRaw, so its text is escaped here and not by the outer writer.
            Dim strRequestXML As New StringWriter
            Dim xmlWriter As New XmlTextWriter(strRequestXML)
            xmlWriter.WriteStartElement("Payment")
            ' The payor type's member name is written first, before any Payor or CreditCard block.
            xmlWriter.WriteElementString("PayorType", enPayorType.ToString)
            ' SENDER and COLLECT send PayorType alone. RECIPIENT and THIRDPARTY add the payor
            ' account and country. CREDITCARD adds the card block instead.
            If enPayorType = PayorTypes.RECIPIENT Or enPayorType = PayorTypes.THIRDPARTY Then
                xmlWriter.WriteStartElement("Payor")
                xmlWriter.WriteElementString("AccountNumber", strPayorAccount)
                xmlWriter.WriteElementString("CountryCode", strPayorCountry)
                xmlWriter.WriteEndElement()
            End If
            If enPayorType = PayorTypes.CREDITCARD Then
                xmlWriter.WriteStartElement("CreditCard")
                ' The card number is written exactly as set, with no formatting or checking.
                xmlWriter.WriteElementString("Number", strCreditNumber)
                ' ToString writes the member name, such as "VISA", not the numeric value assigned
                ' in CreditCardTypes. If the type was never set, the field holds 0, which is not a
                ' defined member, so "0" is written.
                xmlWriter.WriteElementString("Type", enCreditType.ToString)
                ' The expiration date is written as four digits: two-digit month first, then the
                ' last two digits of the year.
                xmlWriter.WriteElementString("ExpirationDate", dtCreditExpiration.ToString("MMyy"))
                xmlWriter.WriteEndElement()
            End If
            ' Closes Payment. The fragment never gets an XML declaration because
            ' WriteStartDocument is not called.
            xmlWriter.WriteEndElement()
            xmlWriter.Flush()
            xmlWriter.Close()
            Return strRequestXML.GetStringBuilder.ToString
        End Function
        ''' <summary>
        ''' The subscription header carries no meter number, because this call is what returns one.
        ''' Company must be set. The MeterNumber in the reply has to be copied into MeterNumber
        ''' before other requests, since BuildRequestHeader sends that field.
        ''' </summary>
        Private Function BuildFDXSubscriptionRequest() As String
            ' The request is written to memory as UTF-8 and read back as a string. SendRequest
            ' encodes that string as UTF-8 again, so the declared and the sent encoding agree.
            Dim objMemStream As New MemoryStream
            Dim objXMLWriter As New XmlTextWriter(objMemStream, System.Text.Encoding.UTF8)
            ' Indentation applies only to elements this writer creates. Fragments written with
            ' WriteRaw keep their own layout.
            objXMLWriter.Formatting = Formatting.Indented
            objXMLWriter.Indentation = 2
            ' WriteStartDocument writes the XML declaration, which names utf-8 because of the
            ' encoding passed to the writer.
            objXMLWriter.WriteStartDocument()
            objXMLWriter.WriteStartElement("FDXSubscriptionRequest")
            ' The schema file named here tells the receiver which request type the root element
            ' is.
            objXMLWriter.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            objXMLWriter.WriteAttributeString("xsi:noNamespaceSchemaLocation", "FDXSubscriptionRequest.xsd")
            '*** request header
            objXMLWriter.WriteStartElement("RequestHeader")
            ' Empty identifiers are omitted here, unlike BuildRequestHeader, which always writes
            ' the element.
            If strCustID <> "" Then
                objXMLWriter.WriteElementString("CustomerTransactionIdentifier", strCustID)
            End If
            ' Only the account number identifies the sender; no meter number is sent here.
            objXMLWriter.WriteElementString("AccountNumber", iFDXAccount.ToString)
            '*** End request header
            objXMLWriter.WriteEndElement()
            '*** Contact
            objXMLWriter.WriteStartElement("Contact")
            ' PersonName, Department and PhoneNumber are always written, even when empty.
            objXMLWriter.WriteElementString("PersonName", objCompany.Person)
            If objCompany.Company <> "" Then
                objXMLWriter.WriteElementString("CompanyName", objCompany.Company)
            End If
            objXMLWriter.WriteElementString("Department", objCompany.Department)
            objXMLWriter.WriteElementString("PhoneNumber", objCompany.Phone)
            If objCompany.Pager <> "" Then
                objXMLWriter.WriteElementString("PagerNumber", objCompany.Pager)
            End If
            If objCompany.Fax <> "" Then
                objXMLWriter.WriteElementString("FaxNumber", objCompany.Fax)
            End If
            If objCompany.Email <> "" Then
                objXMLWriter.WriteElementString("E-MailAddress", objCompany.Email)
            End If
            objXMLWriter.WriteEndElement()
            '*** End Contact
            '*** Address
            objXMLWriter.WriteStartElement("Address")
            objXMLWriter.WriteElementString("Line1", objCompany.Line1)
            If objCompany.Line2 <> "" Then
                objXMLWriter.WriteElementString("Line2", objCompany.Line2)
            End If
            objXMLWriter.WriteElementString("City", objCompany.City)
            ' StateOrProvinceCode is written for every country here, unlike the rate request,
            ' which writes it only for US and CA.
            objXMLWriter.WriteElementString("StateOrProvinceCode", objCompany.State)
            objXMLWriter.WriteElementString("PostalCode", objCompany.PostalCode)
            objXMLWriter.WriteElementString("CountryCode", objCompany.Country)
            '*** End Address
            objXMLWriter.WriteEndElement()
            objXMLWriter.WriteEndElement() '*** FDXSubscriptionRequest
            ' WriteEndDocument closes anything still open; here every element has already been
            ' closed explicitly.
            objXMLWriter.WriteEndDocument()
            objXMLWriter.Flush()
            ' Flush pushes the writer's buffered output into the stream, and the position must go
            ' back to 0 or ReadToEnd returns nothing. Encoding.UTF8 writes a byte order mark; the
            ' StreamReader detects it and leaves it out of the returned string.
            objMemStream.Position = 0
            Dim objStreamReader As New StreamReader(objMemStream)
            Return objStreamReader.ReadToEnd
        End Function
        ''' <summary>
        ''' Builds the request for the package at iPackageCount only. Origin and Destination must be
        ''' set. Shipment-level values such as declared value, COD and international data are
        ''' repeated in every package's request.
        ''' </summary>
        Private Function BuildFDXShipRequest() As String
            ' Called once per package from SendFDXShipRequest's loop. It reads package data at
            ' iPackageCount and shipment data from the class fields.
            Dim objMemStream As New MemoryStream
            Dim objXMLWriter As New XmlTextWriter(objMemStream, System.Text.Encoding.UTF8)
            objXMLWriter.Formatting = Formatting.Indented
            objXMLWriter.Indentation = 2
            objXMLWriter.WriteStartDocument()
            objXMLWriter.WriteStartElement("FDXShipRequest")
            objXMLWriter.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            objXMLWriter.WriteAttributeString("xsi:noNamespaceSchemaLocation", "FDXShipRequest.xsd")
            '*** Request Header
            objXMLWriter.WriteRaw(BuildRequestHeader())
            ' The request type is always SHIP. Deleting uses its own request type and builder.
            objXMLWriter.WriteElementString("RequestType", "SHIP")
            '*** Shipping Detail
            objXMLWriter.WriteElementString("ShipDate", dtShipDateTime.ToString("yyyy-MM-dd"))
            objXMLWriter.WriteElementString("ShipTime", dtShipDateTime.ToString("HH:mm:ss"))
            objXMLWriter.WriteElementString("DropoffType", enDropoffType.ToString)
            ' Service is written from ServiceType's member name, so the name must be one the
            ' carrier accepts.
            objXMLWriter.WriteElementString("Service", enServiceType.ToString)
            ' Packaging comes from the current package only, so packages in one shipment can have
            ' different packaging.
            objXMLWriter.WriteElementString("Packaging", objPackageList(iPackageCount).FDXPackageType.ToString)
            ' Weight units also come from the current package, so each package's weight is read in
            ' its own units.
            objXMLWriter.WriteElementString("WeightUnits", objPackageList(iPackageCount).WeightUnits.ToString)
            ' Weights are written with one decimal, so 2.46 becomes "2.5" and 10 becomes "10.0".
            objXMLWriter.WriteElementString("Weight", CDec(objPackageList(iPackageCount).Weight).ToString("0.0"))
            ' CurrencyCode is always written, with "USD" unless ReqCurrCode was changed.
            objXMLWriter.WriteElementString("CurrencyCode", strReqCurrCode)
            If bListRate Then
                objXMLWriter.WriteElementString("ListRate", "true")
            End If
            ' Express always sends the indicator, even for NONRETURN. Ground sends it only for
            ' return shipments.
            If enRetShipInd <> ReturnShipInds.NONRETURN Or enCarrierCode = CarrierCodes.FDXE Then
                objXMLWriter.WriteElementString("ReturnShipmentIndicator", enRetShipInd.ToString)
            End If
            objXMLWriter.WriteStartElement("Origin")
            ' WriteRaw passes BuildXML's text through unchanged, so whatever ShipEntity returns
            ' must already be well-formed, escaped XML.
            objXMLWriter.WriteRaw(objOrigin.BuildXML)
            objXMLWriter.WriteEndElement()
            objXMLWriter.WriteStartElement("Destination")
            objXMLWriter.WriteRaw(objDestination.BuildXML)
            objXMLWriter.WriteEndElement()
            '*** Payment
            objXMLWriter.WriteRaw(BuildPayment())
            '*** End Payment
            '*** Reference Information
            If strCustReference <> "" Or strPONumber <> "" Or strInvoiceNumber <> "" Then
                ' ReferenceInfo follows Payment and comes before any Dimensions.
                objXMLWriter.WriteStartElement("ReferenceInfo")
                If strCustReference <> "" Then
                    objXMLWriter.WriteElementString("CustomerReference", strCustReference)
                End If
                ' For Express, PO and invoice numbers are dropped. ReferenceInfo can then be
                ' written empty when only those were set.
                If enCarrierCode = CarrierCodes.FDXG Then
                    If strPONumber <> "" Then
                        objXMLWriter.WriteElementString("PONumber", strPONumber)
                    End If
                    If strInvoiceNumber <> "" Then
                        objXMLWriter.WriteElementString("InvoiceNumber", strInvoiceNumber)
                    End If
                End If
                objXMLWriter.WriteEndElement()
            End If
            '*** End Reference Information
            '*** Package
            If objPackageList(iPackageCount).Length > 0 Then
                ' Dimensions are sent only when the package length is positive. Width and height
                ' are then sent even if zero.
                objXMLWriter.WriteStartElement("Dimensions")
                ' Dimensions are written with plain ToString, so their decimals are not fixed the
                ' way weights are.
                objXMLWriter.WriteElementString("Length", objPackageList(iPackageCount).Length.ToString)
                objXMLWriter.WriteElementString("Width", objPackageList(iPackageCount).Width.ToString)
                objXMLWriter.WriteElementString("Height", objPackageList(iPackageCount).Height.ToString)
                ' The dimension units come from the package's DimUnits member name.
                objXMLWriter.WriteElementString("Units", objPackageList(iPackageCount).DimUnits.ToString)
                objXMLWriter.WriteEndElement()
            End If
            '*** End Package
            If dDeclaredValue > 0 Then
                ' The same declared value is sent with every package's request.
                objXMLWriter.WriteStartElement("DeclaredValue")
                ' Amounts are written with two decimals, so 12.5 becomes "12.50".
                objXMLWriter.WriteElementString("Value", dDeclaredValue.ToString("0.00"))
                objXMLWriter.WriteElementString("CurrencyCode", strDeclaredCurrency)
                objXMLWriter.WriteEndElement()
            End If
            '*** Special Services
            objXMLWriter.WriteStartElement("SpecialServices")
            '*** Alcohol
            If objPackageList(iPackageCount).AlcoholVolume > 0 And enCarrierCode = CarrierCodes.FDXE Then
                ' Alcohol is sent only for Express and only when the package's alcohol volume is
                ' positive.
                objXMLWriter.WriteStartElement("Alcohol")
                ' Alcohol type and packaging are written by member name, and volume and package
                ' count with plain ToString.
                objXMLWriter.WriteElementString("Type", objPackageList(iPackageCount).AlcoholType.ToString)
                objXMLWriter.WriteElementString("Packaging", objPackageList(iPackageCount).AlcoholPackaging.ToString)
                objXMLWriter.WriteElementString("Volume", objPackageList(iPackageCount).AlcoholVolume.ToString)
                objXMLWriter.WriteElementString("PackageCount", objPackageList(iPackageCount).AlcoholPackageCount.ToString)
                objXMLWriter.WriteEndElement()
            End If
            '*** COD
            If dCODAmount > 0 Then
                ' A positive COD amount adds this block to every package's request. If never set,
                ' AddTransportationCharges is ADD_DISCOUNTED_NET and CollectionType defaults to
                ' ANY.
                objXMLWriter.WriteStartElement("COD")
                ' The charge type's member name, underscores included, goes out as
                ' AddTransportationCharges.
                objXMLWriter.WriteElementString("AddTransportationCharges", enCODCharge.ToString)
                objXMLWriter.WriteElementString("CollectionAmount", dCODAmount.ToString("0.00"))
                objXMLWriter.WriteElementString("CollectionType", enCODType.ToString)
                ' CODReturn holds the return party's markup followed by the tracking number or
                ' reference indicator.
                objXMLWriter.WriteStartElement("CODReturn")
                objXMLWriter.WriteRaw(objCODReturn.BuildXML)
                If enCarrierCode = CarrierCodes.FDXE Then '*** express
                    objXMLWriter.WriteElementString("TrackingNumber", strCODTrackingNumber)
                Else '*** ground
                    ' Ground sends the reference indicator where Express sends a tracking number.
                    ' If never set, the indicator is ANY.
                    objXMLWriter.WriteElementString("ReferenceIndicator", enCODReferInd.ToString)
                End If
                objXMLWriter.WriteEndElement()
                objXMLWriter.WriteEndElement()
            End If
            '*** End COD
            '*** Hold at location
            If enCarrierCode = CarrierCodes.FDXE And strHoldAtPhone <> "" Then
                ' Hold at location needs Express and a phone number. The address lines are sent
                ' even when empty.
                objXMLWriter.WriteStartElement("HoldAtLocation")
                ' The phone number opens the block; the address below is written field by field
                ' from the HoldAt properties.
                objXMLWriter.WriteElementString("PhoneNumber", strHoldAtPhone)
                objXMLWriter.WriteStartElement("Address")
                objXMLWriter.WriteElementString("Line1", strHoldAtLine1)
                objXMLWriter.WriteElementString("City", strHoldAtCity)
                objXMLWriter.WriteElementString("StateOrProvinceCode", strHoldAtState)
                objXMLWriter.WriteElementString("PostalCode", strHoldAtPostalCode)
                objXMLWriter.WriteEndElement() '*** Address
                objXMLWriter.WriteEndElement() '*** HoldAtLocation
            End If
            '*** End Hold at location
            '*** Dangerous goods
            If enDangerousAccess <> DangerousAccessTypes.NONE Then
                objXMLWriter.WriteStartElement("DangerousGoods")
                ' Accessibility is the member name, ACCESSIBLE or INACCESSIBLE.
                objXMLWriter.WriteElementString("Accessibility", enDangerousAccess.ToString)
                ' Certificate data is written only when a hazard class is given. Each other field
                ' is left out when it is empty, zero or NA.
                If strHazMatDOTHazard.Length > 0 Then
                    objXMLWriter.WriteStartElement("HazMatCertificateData")
                    If strHazMatDOTProper.Length > 0 Then
                        objXMLWriter.WriteElementString("DOTProperShippingName", strHazMatDOTProper)
                    End If
                    ' The hazard class is written unconditionally here because its presence is
                    ' what opened the certificate block.
                    objXMLWriter.WriteElementString("DOTHazardClassorDivision", strHazMatDOTHazard)
                    If strHazMatDOTID.Length > 0 Then
                        objXMLWriter.WriteElementString("DOTIDNumber", strHazMatDOTID)
                    End If
                    If strHazMatDOTLabelType.Length > 0 Then
                        objXMLWriter.WriteElementString("DOTLabelType", strHazMatDOTLabelType)
                    End If
                    If enHazMatPackingGroup <> HazMatPackingGroupTypes.NA Then
                        ' Packing groups are written as "I", "II" or "III".
                        objXMLWriter.WriteElementString("PackingGroup", enHazMatPackingGroup.ToString)
                    End If
                    If dHazMatQuantity > 0 Then
                        objXMLWriter.WriteElementString("Quantity", dHazMatQuantity.ToString("0.00"))
                    End If
                    If enHazMatUnits <> HazMatUnitTypes.NA Then
                        ' Units are written with their case preserved, so "L" stays upper case and
                        ' "kg" lower case.
                        objXMLWriter.WriteElementString("Units", enHazMatUnits.ToString)
                    End If
                    If strHazMat24Number.Length > 0 Then
                        objXMLWriter.WriteElementString("TwentyFourHourEmergencyResponseContactNumber", strHazMat24Number)
                    End If
                    If strHazMat24Name.Length > 0 Then
                        objXMLWriter.WriteElementString("TwentyFourHourEmergencyResponseContactName", strHazMat24Name)
                    End If
                    objXMLWriter.WriteEndElement() '*** HazMatCertificateData
                End If
                objXMLWriter.WriteEndElement() '*** DangerousGoods
            End If
            '*** End Dangerous goods
            '*** DryIce
            If enCarrierCode = CarrierCodes.FDXE And dDryIceWeight > 0 Then
                ' Dry ice needs Express and a positive weight; a Ground shipment with dry ice
                ' weight set sends nothing for it.
                objXMLWriter.WriteStartElement("DryIce")
                ' Dry ice uses the current package's weight units.
                objXMLWriter.WriteElementString("WeightUnits", objPackageList(iPackageCount).WeightUnits.ToString)
                objXMLWriter.WriteElementString("Weight", dDryIceWeight.ToString("0.0"))
                objXMLWriter.WriteEndElement() '*** DryIce
            End If
            '*** End DryIce
            '*** Residential
            If bResDelivery Then
                ' Sent by default, because ResDelivery starts as True.
                objXMLWriter.WriteElementString("ResidentialDelivery", "true")
            End If
            '*** End Residential
            '*** Future day shipment
            If dtShipDateTime.Date > Date.Now Then
                ' Reached only when midnight of the ship date is later than the current time,
                ' which means tomorrow or later. A later time today never sets the flag.
                objXMLWriter.WriteElementString("FutureDayShipment", "true")
            End If
            '*** End Future day shipment
            '*** Inside pickup
            If enCarrierCode = CarrierCodes.FDXE And bInsidePickup Then
                ' Inside pickup, inside delivery and Saturday delivery are each a bare "true"
                ' flag, written only for Express.
                objXMLWriter.WriteElementString("InsidePickup", "true")
            End If
            '*** End Inside pickup
            '*** Inside delivery
            If enCarrierCode = CarrierCodes.FDXE And bInsideDelivery Then
                objXMLWriter.WriteElementString("InsideDelivery", "true")
            End If
            '*** End Inside delivery
            '*** Saturday pickup
            If enCarrierCode = CarrierCodes.FDXE And dtShipDateTime.DayOfWeek = DayOfWeek.Saturday Then
                ' Saturday pickup is derived from the ship date's weekday, not from a property.
                objXMLWriter.WriteElementString("SaturdayPickup", "true")
            End If
            '*** End Saturday pickup
            '*** Saturday delivery
            If enCarrierCode = CarrierCodes.FDXE And bSaturdayDelivery Then
                objXMLWriter.WriteElementString("SaturdayDelivery", "true")
            End If
            '*** End Saturday delivery
            '*** Email Notification
            If bShipperAlert Or bDeliveryNotification Or strAlertFax <> "" Then
                ' Recipient, Broker and Other alerts are only written inside this block. On their
                ' own they produce nothing; one of the three conditions here must also hold.
                objXMLWriter.WriteStartElement("EmailNotification")
                ' A fax number takes precedence. When it is set, the Shipper block is not written
                ' even if AlertShipper or DeliveryNotification is true.
                If strAlertFax <> "" Then '*** version 1
                    ' With a fax number set, only the fax and optional message go out for the
                    ' shipper.
                    objXMLWriter.WriteElementString("ShipAlertFaxNumber", strAlertFax)
                    objXMLWriter.WriteElementString("ShipAlertOptionalMessage", strAlertMsg)
                ElseIf bShipperAlert Or bDeliveryNotification Then '*** version 2
                    ' The Shipper block lists only the alerts that are set, followed by the
                    ' language code.
                    objXMLWriter.WriteStartElement("Shipper")
                    If bShipperAlert Then
                        objXMLWriter.WriteElementString("ShipAlert", "true")
                    End If
                    If bDeliveryNotification Then
                        objXMLWriter.WriteElementString("DeliveryNotification", "true")
                    End If
                    objXMLWriter.WriteElementString("LanguageCode", enLanguageCode.ToString)
                    objXMLWriter.WriteEndElement() '*** Shipper
                End If
                ' Recipient, Broker and Other entries always ask for both ShipAlert and
                ' DeliveryNotification. They share the single LanguageCode used for the shipper.
                If bRecipientAlert Then
                    ' The recipient entry carries no address; only the flags and language code are
                    ' written.
                    objXMLWriter.WriteStartElement("Recipient")
                    objXMLWriter.WriteElementString("ShipAlert", "true")
                    objXMLWriter.WriteElementString("DeliveryNotification", "true")
                    objXMLWriter.WriteElementString("LanguageCode", enLanguageCode.ToString)
                    objXMLWriter.WriteEndElement() '*** Recipient
                End If
                If bBrokerAlert Then
                    objXMLWriter.WriteStartElement("Broker")
                    objXMLWriter.WriteElementString("ShipAlert", "true")
                    objXMLWriter.WriteElementString("DeliveryNotification", "true")
                    objXMLWriter.WriteElementString("LanguageCode", enLanguageCode.ToString)
                    objXMLWriter.WriteEndElement() '*** Broker
                End If
                If bOtherAlert Then
                    objXMLWriter.WriteStartElement("Other")
                    ' The Other entry is the only party with an address, taken from AlertEmail.
                    objXMLWriter.WriteElementString("E-mailAddress", strAlertEmail)
                    objXMLWriter.WriteElementString("ShipAlert", "true")
                    objXMLWriter.WriteElementString("DeliveryNotification", "true")
                    objXMLWriter.WriteElementString("LanguageCode", enLanguageCode.ToString)
                    objXMLWriter.WriteEndElement() '*** Other
                End If
                objXMLWriter.WriteEndElement() '*** EmailNotification
            End If
            '*** End Email Notification
            '*** AOD
            If enCarrierCode = CarrierCodes.FDXG And bAOD Then
                ' AOD, AutoPOD and NonStandardContainer are bare "true" flags written only for
                ' Ground.
                objXMLWriter.WriteElementString("AOD", "true")
            End If
            '*** End AOD
            '*** AutoPOD
            If enCarrierCode = CarrierCodes.FDXG And bAutoPOD Then
                objXMLWriter.WriteElementString("AutoPOD", "true")
            End If
            '*** End AutoPOD
            '*** Non-standard container
            If enCarrierCode = CarrierCodes.FDXG And bNonStandardContainer Then
                objXMLWriter.WriteElementString("NonStandardContainer", "true")
            End If
            '*** End non-standard container
            '*** Signature Required
            If enCarrierCode = CarrierCodes.FDXE And bSignatureRequired Then '*** express
                ' Signature required is an Express-only flag and is independent of the signature
                ' release number below.
                objXMLWriter.WriteElementString("SignatureRequired", "true")
            End If
            '*** End Signature Required
            '*** Signature release number
            If enCarrierCode = CarrierCodes.FDXE And strSignatureRelease <> "" Then
                ' A signature release number wins. The Emerge block is sent only when no release
                ' number is set and both the shipment and merchant identifiers are present. Both
                ' paths are Express only.
                objXMLWriter.WriteElementString("SignatureRelease", strSignatureRelease)
            ElseIf enCarrierCode = CarrierCodes.FDXE And strShipmentID <> "" And strMerchantID <> "" Then
                ' Emerge needs both identifiers. With only one set, nothing is written for it.
                objXMLWriter.WriteStartElement("Emerge")
                objXMLWriter.WriteElementString("ShipmentIdentifier", strShipmentID)
                objXMLWriter.WriteElementString("MerchantIdentifier", strMerchantID)
                objXMLWriter.WriteEndElement() '*** Emerge
            End If
            ' SpecialServices is always written, even when empty. HomeDelivery, Label, MultiPiece
            ' and the blocks after them are its siblings, not its children.
            objXMLWriter.WriteEndElement() '*** Special Services
            '*** End Signature release number
            '*** Home Delivery
            If enCarrierCode = CarrierCodes.FDXG And enHomeDeliveryType <> HomeDeliveryTypes.NONE Then '*** Ground
                ' Home delivery needs Ground and a type other than NONE.
                objXMLWriter.WriteStartElement("HomeDelivery")
                ' An unset HomeDeliveryDate is the default Date value, which is still formatted
                ' and sent.
                objXMLWriter.WriteElementString("Date", dtHomeDeliveryDate.ToString("yyyy-MM-dd"))
                objXMLWriter.WriteElementString("Instructions", strHomeDeliveryInstructions)
                objXMLWriter.WriteElementString("Type", enHomeDeliveryType.ToString)
                ' The phone number and instructions are written even when empty.
                objXMLWriter.WriteElementString("PhoneNumber", strHomeDeliveryPhone)
                If bHomeDeliverySignatureRequired Then
                    objXMLWriter.WriteElementString("SignatureRequired", "true")
                End If
                objXMLWriter.WriteEndElement() '*** HomeDelivery
            End If
            '*** End Home Delivery
            '*** Label
            If enLabelType <> LabelTypes.NONE Then
                objXMLWriter.WriteStartElement("Label")
                ' With NONE excluded above, STANDARD is the only type that can be written.
                objXMLWriter.WriteElementString("Type", enLabelType.ToString)
                objXMLWriter.WriteElementString("ImageType", enImageType.ToString)
                If enLabelStockOrientation <> LabelStockOrientations.NONE Then
                    ' Stock orientation and doc tab location are each left out while NONE.
                    objXMLWriter.WriteElementString("LabelStockOrientation", enLabelStockOrientation.ToString)
                End If
                If enDocTabLocation <> DocTabLocations.NONE Then
                    objXMLWriter.WriteElementString("DocTabLocation", enDocTabLocation.ToString)
                End If
                ' DocTabContent is written only for ELTRON images. DocTabContentType and the zone
                ' values are ignored for PNG.
                If enImageType = ImageTypes.ELTRON Then
                    objXMLWriter.WriteStartElement("DocTabContent")
                    ' DocTabContent's Type is written by member name, STANDARD or ZONE001.
                    objXMLWriter.WriteElementString("Type", enDocTabContentType.ToString)
                    If enDocTabContentType = DocTabContentTypes.ZONE001 Then
                        objXMLWriter.WriteStartElement("Zone001")
                        objXMLWriter.WriteStartElement("HeaderValuePair")
                        objXMLWriter.WriteElementString("ZoneNumber", iZoneNumber.ToString)
                        objXMLWriter.WriteElementString("Header", strZoneHeader)
                        objXMLWriter.WriteElementString("Value", strZoneValue)
                        objXMLWriter.WriteEndElement() '*** HeaderValuePair
                        objXMLWriter.WriteEndElement() '*** Zone001
                    End If
                    objXMLWriter.WriteEndElement() '*** DocTabContent
                End If
                ' DisplayedOrigin sits inside Label, so it is never sent while LabelType is NONE,
                ' which is the default.
                If Not objDisplayedOrigin Is Nothing Then
                    ' DisplayedOrigin is the last child of Label, written from the entity's own
                    ' markup.
                    objXMLWriter.WriteStartElement("DisplayedOrigin")
                    objXMLWriter.WriteRaw(objDisplayedOrigin.BuildXML)
                    objXMLWriter.WriteEndElement() '*** DisplayedOrigin
                End If
                objXMLWriter.WriteEndElement() '*** Label
            End If
            '*** End Label
            '*** Multi-piece Shipment
            If objPackageList.Count > 1 Then
                ' The MultiPiece block appears only for two or more packages. The sequence number
                ' is 1-based, so the third package sends "3".
                objXMLWriter.WriteStartElement("MultiPiece")
                ' For three packages, every request says "3" here and sends PackageSequenceNumber
                ' "1", "2" and "3" in turn.
                objXMLWriter.WriteElementString("PackageCount", objPackageList.Count.ToString)
                objXMLWriter.WriteElementString("PackageSequenceNumber", (iPackageCount + 1).ToString)
                ' Every package sends the same shipment total from dTotalWeight, not its own
                ' weight.
                objXMLWriter.WriteElementString("ShipmentWeight", dTotalWeight.ToString("0.0"))
                ' strMasterTrackingNumber has no initializer and starts as Nothing. VB string
                ' comparison treats Nothing as equal to "", so the first package omits the element
                ' and later packages send the value taken from the first reply. ClearPackages
                ' clears it for a later shipment from the same instance.
                If strMasterTrackingNumber <> "" Then
                    objXMLWriter.WriteElementString("MasterTrackingNumber", strMasterTrackingNumber)
                End If
                If strMasterFormID <> "" Then
                    objXMLWriter.WriteElementString("MasterFormID", strMasterFormID)
                End If
                objXMLWriter.WriteEndElement() '*** MultiPiece
            End If
            '*** End Multi-piece Shipment
            '*** Freight
            If enCarrierCode = CarrierCodes.FDXE And iShippersLoadAndCount > 0 Then
                ' Freight is sent only for Express with a positive shippers load and count.
                objXMLWriter.WriteStartElement("Freight")
                ' The packing list flag is written only when set; ShippersLoadAndCount and the
                ' booking number always follow inside Freight.
                If bPackagingListEnclosed Then
                    objXMLWriter.WriteElementString("PackagingListEnclosed", "true")
                End If
                objXMLWriter.WriteElementString("ShippersLoadAndCount", iShippersLoadAndCount.ToString)
                objXMLWriter.WriteElementString("BookingConfirmationNumber", strShippersLoadAndCount)
                objXMLWriter.WriteEndElement() '*** Freight
            End If
            '*** Variable Handling
            If dVariableHandlingAmount > 0 Then
                ' Variable handling is written for either carrier whenever the amount is positive.
                objXMLWriter.WriteStartElement("VariableHandlingCharges")
                ' If never set, Level is PACKAGE and Type is FIXED_AMOUNT.
                objXMLWriter.WriteElementString("Level", enVariableHandlingLevel.ToString)
                objXMLWriter.WriteElementString("Type", enVariableHandlingType.ToString)
                objXMLWriter.WriteElementString("AmountOrPercentage", dVariableHandlingAmount.ToString("0.00"))
                objXMLWriter.WriteEndElement()
            End If
            '*** End Variable Handling 
            '*** International
            If objDestination.Country <> "US" Then
                ' The International block is written whenever the destination country is anything
                ' other than exactly "US", compared case-sensitively. An empty
                ' InternationalDestination is replaced by the destination country, and that value
                ' stays in the field for later packages and calls.
                If strIntDestination = "" Then
                    strIntDestination = objDestination.Country
                End If
                ' International follows MultiPiece, Freight and VariableHandlingCharges in the
                ' request.
                objXMLWriter.WriteStartElement("International")
                If strIntRecipientTIN.Length > 0 Then
                    objXMLWriter.WriteElementString("RecipientTIN", strIntRecipientTIN)
                End If
                If Not objIntBroker Is Nothing Then
                    objXMLWriter.WriteStartElement("Broker")
                    If strBrokerAccountNumber.Length > 0 Then
                        objXMLWriter.WriteElementString("AccountNumber", strBrokerAccountNumber)
                    End If
                    If strBrokerTIN.Length > 0 Then
                        objXMLWriter.WriteElementString("TIN", strBrokerTIN)
                    End If
                    ' Account number and TIN must come before the entity's own XML inside Broker.
                    objXMLWriter.WriteRaw(objIntBroker.BuildXML)
                    objXMLWriter.WriteEndElement() '*** Broker
                End If
                If Not objIntImporter Is Nothing Then
                    ' The importer's TIN comes before the entity's own markup, as with the broker.
                    objXMLWriter.WriteStartElement("ImporterOfRecord")
                    If strImporterTIN.Length > 0 Then
                        objXMLWriter.WriteElementString("TIN", strImporterTIN)
                    End If
                    objXMLWriter.WriteRaw(objIntImporter.BuildXML)
                    objXMLWriter.WriteEndElement() '*** Importer
                End If
                ' DutiesPayment is always written for international shipments, even with the
                ' SENDER default.
                objXMLWriter.WriteStartElement("DutiesPayment")
                ' Only a THIRDPARTY duties payor gets a DutiesPayor block, and it is written
                ' before PayorType. Other payor types send PayorType alone.
                If enDutiesPayorType = PayorTypes.THIRDPARTY Then
                    objXMLWriter.WriteStartElement("DutiesPayor")
                    objXMLWriter.WriteElementString("AccountNumber", strDutiesAccountNumber)
                    objXMLWriter.WriteElementString("CountryCode", strDutiesCountry)
                    objXMLWriter.WriteEndElement()
                End If
                ' The duties payor's member name is written after any DutiesPayor block.
                objXMLWriter.WriteElementString("PayorType", enDutiesPayorType.ToString)
                objXMLWriter.WriteEndElement() '*** DutiesPayment
                ' TermsOfSale is always written for international shipments. If never set, it
                ' carries member 0, FOB_OR_FCA.
                objXMLWriter.WriteElementString("TermsOfSale", enTermsOfSaleType.ToString)
                If bPartiesToTransaction Then
                    objXMLWriter.WriteElementString("PartiesToTransaction", "true")
                End If
                If strIntDocument.Length > 0 Then
                    objXMLWriter.WriteElementString("Document", strIntDocument)
                End If
                If bNAFTA Then
                    objXMLWriter.WriteElementString("NAFTA", "true")
                End If
                ' Always written for international shipments, using the value filled in above if
                ' it was empty.
                objXMLWriter.WriteElementString("CountryOfUltimateDestination", strIntDestination)
                ' Always written for international shipments. It is "0.00" when IntCustomsValue
                ' was never set.
                objXMLWriter.WriteElementString("TotalCustomsValue", dIntCustomsValue.ToString("0.00"))
                If strIntComments.Length > 0 Then
                    ' CommercialInvoice is written after TotalCustomsValue and before any
                    ' Commodity or SED block.
                    objXMLWriter.WriteStartElement("CommercialInvoice")
                    objXMLWriter.WriteElementString("Comments", strIntComments)
                    If dFreightCharge > 0 Then
                        objXMLWriter.WriteElementString("FreightCharge", dFreightCharge.ToString("0.00"))
                    End If
                    If dInsuranceCharge > 0 Then
                        objXMLWriter.WriteElementString("InsuranceCharge", dInsuranceCharge.ToString("0.00"))
                    End If
                    objXMLWriter.WriteElementString("TaxesOrMiscellaneousCharge", dMiscCharge.ToString("0.00"))
                    objXMLWriter.WriteElementString("PurposeOfShipment", strIntPurpose)
                    objXMLWriter.WriteElementString("CustomerInvoiceNumber", strIntInvoice)
                    objXMLWriter.WriteEndElement() '*** CommercialInvoice
                End If
                ' Commodity data is sent only when a positive piece count is set. All its fields
                ' are then written even if empty.
                If iCommodityPieces > 0 Then
                    ' Every field from here on is written once the piece count is positive, empty
                    ' strings included.
                    objXMLWriter.WriteStartElement("Commodity")
                    objXMLWriter.WriteElementString("NumberOfPieces", iCommodityPieces.ToString)
                    objXMLWriter.WriteElementString("Description", strCommodityDescription)
                    objXMLWriter.WriteElementString("CountryOfManufacture", strCommodityCountry)
                    objXMLWriter.WriteElementString("HarmonizedCode", strCommodityHarmonizedCode)
                    objXMLWriter.WriteElementString("Weight", dCommodityWeight.ToString("0.0"))
                    objXMLWriter.WriteElementString("Quantity", iCommodityQuantity.ToString)
                    objXMLWriter.WriteElementString("QuantityUnits", strCommodityUnits)
                    objXMLWriter.WriteElementString("UnitPrice", dCommodityUnitPrice.ToString("0.00"))
                    objXMLWriter.WriteElementString("CustomsValue", dCommodityValue.ToString("0.00"))
                    objXMLWriter.WriteElementString("ExportLicenseNumber", strCommodityLicenseNumber)
                    ' An unset license expiration is the default Date value, which is still
                    ' formatted and sent.
                    objXMLWriter.WriteElementString("ExportLicenseExpirationDate", dtCommodityLicenseExpiration.ToString("yyyy-MM-dd"))
                    objXMLWriter.WriteElementString("CIMarksAndNumbers", strCommodityCIMarks)
                    objXMLWriter.WriteEndElement() '*** Commodity
                End If
                ' SED is sent only when a TIN or DUNS is set, and its type defaults to SSN.
                If strSEDSenderTINOrDUNS.Length > 0 Then
                    objXMLWriter.WriteStartElement("SED")
                    ' The TIN or DUNS is written as given; its type says how to read it.
                    objXMLWriter.WriteElementString("SenderTINOrDUNS", strSEDSenderTINOrDUNS)
                    objXMLWriter.WriteElementString("SenderTINOrDUNSType", enSEDSenderTINOrDUNSType.ToString)
                    objXMLWriter.WriteElementString("AESOrFTSRExemptionNumber", strSEDAESOrFTSRExemptionNumber)
                    objXMLWriter.WriteEndElement() '*** SED
                End If
                objXMLWriter.WriteEndElement() '*** International
            End If
            '*** End International
            '*** Shipment Content
            If enCarrierCode = CarrierCodes.FDXE And bBlockShipmentData Then
                ' Blocking shipment data applies to Express only.
                objXMLWriter.WriteStartElement("ShipmentContent")
                ' The only child written is a "true" BlockShipmentData flag.
                objXMLWriter.WriteElementString("BlockShipmentData", "true")
                objXMLWriter.WriteEndElement() '*** ShipmentContent
            End If
            If iContentReceivedQuantity > 0 Then
                ' Written for any carrier once a received quantity is positive.
                objXMLWriter.WriteStartElement("ShipContentRecord")
                ' Part number, item number and description come from the Content properties and
                ' are written even when empty.
                objXMLWriter.WriteElementString("PartNumber", strContentPartNumber)
                objXMLWriter.WriteElementString("ItemNumber", strContentItemNumber)
                objXMLWriter.WriteElementString("ReceivedQuantity", iContentReceivedQuantity.ToString)
                objXMLWriter.WriteElementString("Description", strContentDescription)
                objXMLWriter.WriteEndElement() '*** ShipContentRecord
            End If
            '*** End Shipment Content
            objXMLWriter.WriteEndDocument()
            ' The root FDXShipRequest element is never closed explicitly. WriteEndDocument closes
            ' every element still open.
            objXMLWriter.Flush()
            objMemStream.Position = 0
            Dim objStreamReader As New StreamReader(objMemStream)
            ' The returned string starts with the declaration and holds the whole indented
            ' request.
            Return (objStreamReader.ReadToEnd)
        End Function
        ''' <summary>
        ''' The rate request uses the first package's packaging and weight units with the whole
        ''' shipment's weight, and sends PackageCount for the number of packages.
        ''' </summary>
        Private Function BuildFDXRateRequest() As String
            ' One rate request covers the whole shipment; it is sent once, not once per package.
            Dim objMemStream As New MemoryStream
            Dim objXMLWriter As New XmlTextWriter(objMemStream, System.Text.Encoding.UTF8)
            objXMLWriter.Formatting = Formatting.Indented
            objXMLWriter.Indentation = 2
            objXMLWriter.WriteStartDocument()
            objXMLWriter.WriteStartElement("FDXRateRequest")
            objXMLWriter.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            objXMLWriter.WriteAttributeString("xsi:noNamespaceSchemaLocation", "FDXRateRequest.xsd")
            '*** RequestHeader
            objXMLWriter.WriteRaw(BuildRequestHeader())
            ' Only the ship date is sent; the rate request has no ship time.
            objXMLWriter.WriteElementString("ShipDate", dtShipDateTime.ToString("yyyy-MM-dd"))
            objXMLWriter.WriteElementString("DropoffType", enDropoffType.ToString)
            objXMLWriter.WriteElementString("Service", enServiceType.ToString)
            ' Packaging and weight units come from the first package, since iPackageCount is 0
            ' here.
            objXMLWriter.WriteElementString("Packaging", objPackageList(iPackageCount).FDXPackageType.ToString)
            objXMLWriter.WriteElementString("WeightUnits", objPackageList(iPackageCount).WeightUnits.ToString) '*** required
            ' The rate request sends dTotalWeight as it stands and does not sum the packages. The
            ' caller must set TotalWeight, or an earlier SendFDXShipRequest must have filled it.
            ' Otherwise "0.0" is sent. Packaging and weight units still come from the first
            ' package only.
            objXMLWriter.WriteElementString("Weight", dTotalWeight.ToString("0.0"))
            ' Rate addresses are built field by field from the entity properties; no BuildXML
            ' markup is used.
            objXMLWriter.WriteStartElement("OriginAddress")
            ' A state or province code is sent only for US and CA. Other countries send postal
            ' code and country alone.
            If objOrigin.Country = "US" Or objOrigin.Country = "CA" Then
                objXMLWriter.WriteElementString("StateOrProvinceCode", objOrigin.State)
            End If
            ' A blank or whitespace postal code is left out rather than sent empty.
            If objOrigin.PostalCode.Trim.Length > 0 Then
                objXMLWriter.WriteElementString("PostalCode", objOrigin.PostalCode)
            End If
            ' The country code is always written, even when empty.
            objXMLWriter.WriteElementString("CountryCode", objOrigin.Country)
            objXMLWriter.WriteEndElement() '** OriginAddress
            ' The destination address follows the same rules as the origin: state only for US and
            ' CA, postal code only when it is not blank.
            objXMLWriter.WriteStartElement("DestinationAddress")
            If objDestination.Country = "US" Or objDestination.Country = "CA" Then
                objXMLWriter.WriteElementString("StateOrProvinceCode", objDestination.State)
            End If
            If objDestination.PostalCode.Trim.Length > 0 Then
                objXMLWriter.WriteElementString("PostalCode", objDestination.PostalCode)
            End If
            objXMLWriter.WriteElementString("CountryCode", objDestination.Country)
            objXMLWriter.WriteEndElement() '*** DestinationAddress
            ' Payment holds PayorType alone; no payor account, country or card data is sent.
            objXMLWriter.WriteStartElement("Payment")
            objXMLWriter.WriteElementString("PayorType", enPayorType.ToString)
            objXMLWriter.WriteEndElement()
            ' This method always runs with iPackageCount at 0, so the declared value is sent
            ' whenever it is positive.
            If dDeclaredValue > 0 And iPackageCount = 0 Then
                objXMLWriter.WriteStartElement("DeclaredValue")
                objXMLWriter.WriteElementString("Value", dDeclaredValue.ToString("0.00"))
                objXMLWriter.WriteElementString("CurrencyCode", strDeclaredCurrency)
                objXMLWriter.WriteEndElement() '*** DeclaredValue
            End If
            '*** Special Services
            objXMLWriter.WriteStartElement("SpecialServices")
            '*** Hold at location
            If strHoldAtPhone <> "" Then
                ' Rate special services are plain flags and, unlike the ship request, are not
                ' limited by carrier code. Hold-at-location is signalled by a non-empty phone
                ' alone.
                objXMLWriter.WriteElementString("HoldAtLocation", "true")
            End If
            '*** End Hold at location
            '*** Dangerous goods
            If enDangerousAccess <> DangerousAccessTypes.NONE Then
                objXMLWriter.WriteStartElement("DangerousGoods")
                ' Only accessibility is sent; certificate data plays no part in the rate request.
                objXMLWriter.WriteElementString("Accessibility", enDangerousAccess.ToString)
                objXMLWriter.WriteEndElement() '*** DangerousGoods
            End If
            '*** End Dangerous goods
            '*** DryIce
            If dDryIceWeight > 0 Then
                ' Dry ice is a bare flag here; the weight is not sent.
                objXMLWriter.WriteElementString("DryIce", "true")
            End If
            '*** End DryIce
            '*** Residential
            If bResDelivery Then
                objXMLWriter.WriteElementString("ResidentialDelivery", "true")
            End If
            '*** End Residential
            '*** Inside pickup
            If bInsidePickup Then
                objXMLWriter.WriteElementString("InsidePickup", "true")
            End If
            '*** End Inside pickup
            '*** Inside delivery
            If bInsideDelivery Then
                objXMLWriter.WriteElementString("InsideDelivery", "true")
            End If
            '*** End Inside delivery
            '*** Saturday pickup
            If dtShipDateTime.DayOfWeek = DayOfWeek.Saturday Then
                ' Saturday pickup comes from the ship date's weekday for any carrier.
                objXMLWriter.WriteElementString("SaturdayPickup", "true")
            End If
            '*** End Saturday pickup
            '*** Saturday delivery
            If bSaturdayDelivery Then
                objXMLWriter.WriteElementString("SaturdayDelivery", "true")
            End If
            '*** End Saturday delivery
            '*** AOD
            If bAOD Then
                objXMLWriter.WriteElementString("AOD", "true")
            End If
            '*** End AOD
            '*** AutoPOD
            If bAutoPOD Then
                objXMLWriter.WriteElementString("AutoPOD", "true")
            End If
            '*** End AutoPOD
            '*** Non-standard container
            If bNonStandardContainer Then
                objXMLWriter.WriteElementString("NonStandardContainer", "true")
            End If
            '*** End non-standard container
            objXMLWriter.WriteEndElement() '*** Special Services
            '*** End Special Services
            '*** Home Delivery
            If enHomeDeliveryType <> HomeDeliveryTypes.NONE Then '*** Ground
                ' Only Type and SignatureRequired are sent; date, instructions and phone are not.
                objXMLWriter.WriteStartElement("HomeDelivery")
                objXMLWriter.WriteElementString("Type", enHomeDeliveryType.ToString)
                If bHomeDeliverySignatureRequired Then
                    objXMLWriter.WriteElementString("SignatureRequired", "true")
                End If
                objXMLWriter.WriteEndElement() '*** HomeDelivery
            End If
            '*** End Home Delivery
            '***Package Count
            If objPackageList.Count > 0 Then
                ' PackageCount is left out for an empty list, though the builder still reads
                ' package 0 above.
                objXMLWriter.WriteElementString("PackageCount", objPackageList.Count.ToString)
            End If
            '*** End Package Count
            '*** Variable Handling
            If dVariableHandlingAmount > 0 Then
                ' Level and type are sent by member name, the same as in the ship request.
                objXMLWriter.WriteStartElement("VariableHandlingCharges")
                objXMLWriter.WriteElementString("Level", enVariableHandlingLevel.ToString)
                objXMLWriter.WriteElementString("Type", enVariableHandlingType.ToString)
                ' Plain ToString keeps as many decimals as the value has.
                objXMLWriter.WriteElementString("AmountOrPercentage", dVariableHandlingAmount.ToString)
                objXMLWriter.WriteEndElement()
            End If
            '*** End Variable Handling
            '*** Broker Selection Option
            If strBrokerAccountNumber <> "" Then
                ' A broker account number alone turns on broker selection. No broker details are
                ' sent.
                objXMLWriter.WriteElementString("BrokerSelectionOption", "true")
            End If
            '*** End Broker Selection Option
            objXMLWriter.WriteEndDocument()
            ' WriteEndDocument closes FDXRateRequest and any other element still open at this
            ' point.
            objXMLWriter.Flush()
            objMemStream.Position = 0
            Dim objStreamReader As New StreamReader(objMemStream)
            Return objStreamReader.ReadToEnd
        End Function
        ''' <summary>
        ''' Builds one page of a tracking query. A PagingToken from the previous reply is included
        ''' when there is one.
        ''' </summary>
        Private Function BuildFDXTrackRequest() As String
            ' The track request has no RequestHeader; account and optional identifier are written
            ' as direct children.
            Dim objMemStream As New MemoryStream
            Dim objXMLWriter As New XmlTextWriter(objMemStream, System.Text.Encoding.UTF8)
            objXMLWriter.Formatting = Formatting.Indented
            objXMLWriter.Indentation = 2
            objXMLWriter.WriteStartDocument()
            ' The root is TrackShipmentRequest, with its own schema file and version attribute.
            objXMLWriter.WriteStartElement("TrackShipmentRequest")
            objXMLWriter.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            objXMLWriter.WriteAttributeString("xsi:noNamespaceSchemaLocation", "TrackShipment.xsd")
            ' Detailed scans are not requested.
            objXMLWriter.WriteAttributeString("DetailScanIndicator", "false")
            ' The version attribute is fixed at "1.0".
            objXMLWriter.WriteAttributeString("Version", "1.0")
            objXMLWriter.WriteElementString("SearchValue", strSearchValue)
            objXMLWriter.WriteElementString("SearchType", enSearchType.ToString)
            ' Only FDXE maps to Express; any other carrier code sends Ground.
            If enCarrierCode = CarrierCodes.FDXE Then
                objXMLWriter.WriteElementString("CarrierType", "Express")
            Else
                objXMLWriter.WriteElementString("CarrierType", "Ground")
            End If
            ' The comparison includes the time of day. Two values on the same day but at different
            ' times still write a range, and only identical values omit it.
            If dtStartDateRange <> dtEndDateRange Then
                objXMLWriter.WriteElementString("StartDateRange", dtStartDateRange.ToString("yyyy-MM-dd"))
                objXMLWriter.WriteElementString("EndDateRange", dtEndDateRange.ToString("yyyy-MM-dd"))
            End If
            ' A ship date is always sent, taken from ShipDateTime even when only a search value
            ' matters.
            objXMLWriter.WriteElementString("ShipDate", dtShipDateTime.ToString("yyyy-MM-dd"))
            ' The shipper account is written with Integer.ToString, as in the other headers.
            objXMLWriter.WriteElementString("ShipperAccountNumber", iFDXAccount.ToString)
            ' The track request reads Destination.Country, so Destination must be set even though
            ' only a search value is being tracked.
            objXMLWriter.WriteElementString("DestinationCountryCode", objDestination.Country)
            If strCustID <> "" Then
                objXMLWriter.WriteElementString("CustomerTransactionIdentifier", strCustID)
            End If
            If strPagingToken <> "" Then
                ' An empty token means the first page, or a reply that gave no token.
                objXMLWriter.WriteElementString("PagingToken", strPagingToken)
            End If
            objXMLWriter.WriteEndDocument()
            objXMLWriter.Flush()
            objMemStream.Position = 0
            Dim objStreamReader As New StreamReader(objMemStream)
            Return objStreamReader.ReadToEnd
        End Function
        ''' <summary>
        ''' Builds an end-of-day close for dtCloseDateTime. The report indicator is sent only
        ''' together with ReportOnly.
        ''' </summary>
        Private Function BuildFDXCloseRequest() As String
            Dim objMemStream As New MemoryStream
            Dim objXMLWriter As New XmlTextWriter(objMemStream, System.Text.Encoding.UTF8)
            objXMLWriter.Formatting = Formatting.Indented
            objXMLWriter.Indentation = 2
            objXMLWriter.WriteStartDocument()
            objXMLWriter.WriteStartElement("FDXCloseRequest")
            objXMLWriter.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            objXMLWriter.WriteAttributeString("xsi:noNamespaceSchemaLocation", "FDXCloseRequest.xsd")
            '*** Request Header
            objXMLWriter.WriteRaw(BuildRequestHeader())
            ' The close date and time come from the value captured at construction.
            objXMLWriter.WriteElementString("Date", dtCloseDateTime.ToString("yyyy-MM-dd"))
            objXMLWriter.WriteElementString("Time", dtCloseDateTime.ToString("HH:mm:ss"))
            If bReportOnly Then
                objXMLWriter.WriteElementString("ReportOnly", "true")
                ' The indicator's member name is sent, such as "MANIFEST".
                objXMLWriter.WriteElementString("ReportIndicator", enReportIndicator.ToString)
            End If
            ' The root is closed explicitly here before the document is ended.
            objXMLWriter.WriteEndElement() '*** FDXCloseRequest
            objXMLWriter.WriteEndDocument()
            objXMLWriter.Flush()
            objMemStream.Position = 0
            Dim objStreamReader As New StreamReader(objMemStream)
            Return objStreamReader.ReadToEnd
        End Function
        ''' <summary>
        ''' Asks the carrier to delete the shipment with the given tracking number, using the same
        ''' header as ship requests.
        ''' </summary>
        Private Function BuildFDXDeleteRequest(ByVal strTrackingNumber As String) As String
            Dim objMemStream As New MemoryStream
            Dim objXMLWriter As New XmlTextWriter(objMemStream, System.Text.Encoding.UTF8)
            objXMLWriter.Formatting = Formatting.Indented
            objXMLWriter.Indentation = 2
            objXMLWriter.WriteStartDocument()
            ' Apart from the header, the delete request carries only the tracking number.
            objXMLWriter.WriteStartElement("FDXShipDeleteRequest")
            objXMLWriter.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            objXMLWriter.WriteAttributeString("xsi:noNamespaceSchemaLocation", "FDXShipDeleteRequest.xsd")
            '*** request header
            objXMLWriter.WriteRaw(BuildRequestHeader())
            '*** Tracking Number
            objXMLWriter.WriteElementString("TrackingNumber", strTrackingNumber)
            '*** End Tracking Number
            objXMLWriter.WriteEndElement() '*** FDXShipDeleteRequest
            ' The root is already closed above, so ending the document only finishes the writer.
            objXMLWriter.WriteEndDocument()
            objXMLWriter.Flush()
            objMemStream.Position = 0
            Dim objStreamReader As New StreamReader(objMemStream)
            Return objStreamReader.ReadToEnd
        End Function
#End Region
#Region " Send Functions "
        ''' <summary>
        ''' A fresh response is created per call. Parse results are read from the returned object,
        ''' not from a return value.
        ''' </summary>
        Public Function SendFDXSubscriptionRequest() As ShipResponse
            ' Each call gets a new response object, so the caller can keep earlier results.
            objShipResponse = New ShipResponse
            ' The steps nest as build, send, then parse. Build errors surface as their own
            ' exception types, while send and parse errors arrive as ArgumentException.
            ParseFDXSubscriptionReply(SendRequest(strFDXURL, BuildFDXSubscriptionRequest))
            Return objShipResponse
        End Function

        ''' <summary>
        ''' Sends one ship request per added package, in the order they were added, and returns one
        ''' response per package.
        ''' </summary>
        Public Function SendFDXShipRequest() As ShipResponse()
            ' With no packages, the array is sized to -1, which gives an empty array. The send
            ' loop then never runs, and no request is sent.
            Dim objResponse() As ShipResponse
            Dim strShipRequest As String
            '*** Set total weight
            '*** right now object versioning assumes that if dTotalWeight is 0 then we need to calculate it
            If dTotalWeight = 0 Then
                ' The loop variable is the class field iPackageCount, so the sum leaves it past
                ' the last index until the send loop resets it.
                For iPackageCount = 0 To objPackageList.Count - 1
                    ' Each weight is added at run time through the late-bound package item.
                    dTotalWeight += objPackageList(iPackageCount).Weight
                Next
            End If
            '*** End Set total weight
            ReDim objResponse(objPackageList.Count - 1)
            ' Each package goes out as its own ship request. The loop counter is the class field
            ' iPackageCount, and BuildFDXShipRequest reads objPackageList(iPackageCount), so the
            ' builder only works while this loop has the field pointing at the current package.
            ' The reply for package n is parsed before package n+1 is built, which is how the
            ' master tracking number reaches the later packages.
            For iPackageCount = 0 To objPackageList.Count - 1
                ' A fresh response object per package keeps one package's reply fields from
                ' leaking into the next. The parsers all write through objShipResponse.
                objShipResponse = New ShipResponse
                ' The request is built after the previous package's reply has been parsed, so it
                ' sees any master tracking number.
                strShipRequest = BuildFDXShipRequest()
                '*** Tracing
                If Not HttpContext.Current Is Nothing AndAlso enPayorType <> PayorTypes.CREDITCARD Then
                    ' Ship requests are traced only inside an HTTP context, and never for
                    ' credit-card payors.
                    HttpContext.Current.Trace.Write(strShipRequest)
                End If
                ' If sending or parsing throws, the exception leaves the loop, and the caller
                ' receives no array, not even for packages already sent.
                ParseFDXShipReply(SendRequest(strFDXURL, strShipRequest))
                ' A failed package does not stop the loop. Each response has to be checked for
                ' ErrorCode or ErrorMessage on its own.
                objResponse(iPackageCount) = objShipResponse
            Next
            ' The array index matches the package's position in the list.
            Return objResponse
        End Function
        Public Function SendFDXRateRequest() As ShipResponse
            ' Holds only the parse result, which decides the "ERROR" status.
            Dim bSuccess As Boolean
            objShipResponse = New ShipResponse
            ' The ship loop leaves iPackageCount equal to the package count, which is past the
            ' last index. Resetting it to 0 makes the rate request read the first package. An
            ' empty package list still fails inside the builder.
            iPackageCount = 0
            ' The request is built once from the first package and the shipment totals.
            Dim strFDXRateRequest As String = BuildFDXRateRequest()
            '*** Tracing
            If Not HttpContext.Current Is Nothing Then
                ' The rate request's Payment element carries only PayorType, so tracing it never
                ' exposes card data.
                HttpContext.Current.Trace.Write(strFDXRateRequest)
            End If
            ' The reply parse returns False on an Error element, on a bad root, or when a
            ' DiscountedCharges block lacks NetCharge.
            bSuccess = ParseFDXRateReply(SendRequest(strFDXURL, strFDXRateRequest))
            If bSuccess = False Then
                ' StatusCode is set only on failure. On success it keeps whatever a new
                ' ShipResponse holds.
                objShipResponse.StatusCode = "ERROR"
            End If
            Return objShipResponse
        End Function
        Public Function SendFDXTrackRequest() As ShipResponse
            ' One response collects every page of the track query.
            objShipResponse = New ShipResponse
            ' Tracking replies can be paged. ParseFDXTrackReply stores MoreDataFlag and
            ' PagingToken, and BuildFDXTrackRequest sends the token back, so each pass asks for
            ' the next page. Every page writes into the same response object, so single-valued
            ' fields end up holding the last page's values.
            Do
                ' Each pass builds a new request from the current paging token and sends it as a
                ' separate HTTP call.
                ParseFDXTrackReply(SendRequest(strFDXURL, BuildFDXTrackRequest))
            Loop While bMoreDataFlag = True
            ' The response is returned after the last page, whatever the success of individual
            ' pages.
            Return objShipResponse
        End Function
        ''' <summary>
        ''' Any returned manifests and reports are added to the response's lists.
        ''' </summary>
        Public Function SendFDXCloseRequest() As ShipResponse
            objShipResponse = New ShipResponse
            ' One close request per call; its result is read only through the returned response.
            ParseFDXCloseReply(SendRequest(strFDXURL, BuildFDXCloseRequest))
            Return objShipResponse
        End Function
        ''' <summary>
        ''' Reply errors show only in the response's ErrorCode and ErrorMessage.
        ''' </summary>
        Public Function SendFDXDeleteRequest(ByVal strTrackingNumber As String) As ShipResponse
            objShipResponse = New ShipResponse
            ' The tracking number is passed straight into the request, with no checking.
            ParseFDXDeleteReply(SendRequest(strFDXURL, BuildFDXDeleteRequest(strTrackingNumber)))
            Return objShipResponse
        End Function
        ''' <summary>
        ''' Posts the request text to the URL and returns the whole reply body as a string. Every
        ''' failure becomes an ArgumentException.
        ''' </summary>
        Private Function SendRequest(ByVal sURL As String, ByVal sPostData As String) As String
            Dim objSendStream As Stream
            Dim objSendReader As StreamReader
            Dim bytPostData As Byte()
            Dim objWrequest As WebRequest
            Dim objWebResponse As WebResponse
            Dim strResp As String

            ' One Try covers encoding, connecting, writing and reading, so any stage's failure is
            ' wrapped the same way.
            Try
                ' GetBytes adds no byte order mark. ContentLength must be the byte count, not the
                ' character count, because a character such as "é" takes two bytes in UTF-8.
                bytPostData = Encoding.UTF8.GetBytes(sPostData)
                ' For an http or https URL this gives an HTTP request. An empty or malformed URL
                ' throws here.
                objWrequest = WebRequest.Create(sURL)
                objWrequest.Method = "POST"
                objWrequest.ContentLength = bytPostData.Length
                objWrequest.ContentType = "application/x-www-form-urlencoded"
                ' Timeout is in milliseconds, so the default 100000 is 100 seconds.
                objWrequest.Timeout = iTimeout
                '*** Set proxy
                If Not wpProxy Is Nothing Then
                    ' When no proxy is given, the WebRequest keeps its default proxy.
                    objWrequest.Proxy = wpProxy
                End If
                ' Timeout covers getting the request stream as well as getting the response.
                objSendStream = objWrequest.GetRequestStream
                objSendStream.Write(bytPostData, 0, bytPostData.Length)
                ' The request stream must be closed before GetResponse, or the request is not
                ' complete.
                objSendStream.Close()

                ' An HTTP error status throws a WebException here. The parsers therefore never see
                ' a body sent with such a status.
                objWebResponse = objWrequest.GetResponse
                ' The reader detects a byte order mark in the reply and otherwise decodes it as
                ' UTF-8.
                objSendReader = New StreamReader(objWebResponse.GetResponseStream, Encoding.UTF8, True)
                ' strResp starts as Nothing, and concatenating Nothing with the reply text gives
                ' just the reply text.
                strResp = strResp & objSendReader.ReadToEnd()
                ' Closing the reader also closes the response stream.
                objSendReader.Close()
            Catch exAny As Exception
                ' Every failure, network or otherwise, reaches the caller as an ArgumentException
                ' carrying only the message and source. The original exception type is not kept.
                Throw New ArgumentException("Error SendRequest: " & exAny.Message & " " & exAny.Source)
            End Try
            ' The raw reply is returned without checks; the reply parsers decide whether it is
            ' valid.
            Return strResp
        End Function
        ''' <summary>
        ''' Packages are stored without checks. Adding the same package twice sends it twice, with
        ''' two sequence numbers.
        ''' </summary>
        Public Function AddPackage(ByVal pPackage As Package) As Boolean
            ' Order matters. Package position gives the request order, the PackageSequenceNumber
            ' and the index in the returned array.
            objPackageList.Add(pPackage)
        End Function
        ''' <summary>
        ''' Only the package list, total weight and master identifiers are reset. Every other
        ''' property keeps its value for the next shipment.
        ''' </summary>
        Public Function ClearPackages() As Boolean
            ' The next shipment starts afresh: its total weight is summed again, and it gets a
            ' master tracking number and form ID of its own.
            objPackageList.Clear()
            ' A zero total makes the next SendFDXShipRequest sum the new packages afresh.
            dTotalWeight = 0
            strMasterTrackingNumber = ""
            strMasterFormID = ""
        End Function
        ''' <summary>
        ''' Maps a reference code to its two-character value. EmployersIDNumber and any value not
        ''' listed return an empty string.
        ''' </summary>
        Public Function GetReferenceCode(ByVal enRefCode As ReferenceCodes) As String
            ' The mapping goes by member, so renaming an enum member does not change its code,
            ' while reordering members changes which numeric value maps where.
            Select Case enRefCode
                Case ReferenceCodes.NoCode
                    ' Each member returns a fixed two-character code. The codes are used as given,
                    ' with no lookup elsewhere.
                    Return "AJ"
                Case ReferenceCodes.AcctRecCustomeAcct
                    Return "AT"
                Case ReferenceCodes.AppropriationNumber
                    Return "BM"
                Case ReferenceCodes.BillofLadingNumber
                    Return "9V"
                Case ReferenceCodes.CODNumber
                    Return "ON"
                Case ReferenceCodes.DealerOrderNumber
                    Return "DP"
                Case ReferenceCodes.DepartmentNumber
                    Return "EI"
                ' This member has no code and returns an empty string, like an unknown value.
                Case ReferenceCodes.EmployersIDNumber
                    Return ""
                Case ReferenceCodes.FDAProductCode
                    Return "3Q"
                Case ReferenceCodes.FederalTaxpayerIDNo
                    Return "TJ"
                Case ReferenceCodes.InvoiceNumber
                    Return "IK"
                Case ReferenceCodes.ManifestKeyNumber
                    Return "MK"
                Case ReferenceCodes.ModelNumber
                    Return "MJ"
                Case ReferenceCodes.PartNumber
                    Return "PM"
                Case ReferenceCodes.ProductionCode
                    Return "PC"
                Case ReferenceCodes.PurchaseOrderNumber
                    Return "PO"
                Case ReferenceCodes.PurchaseReqNumber
                    Return "RQ"
                Case ReferenceCodes.ReturnAuthorizationNo
                    Return "RZ"
                Case ReferenceCodes.SalespersonNumber
                    Return "SA"
                Case ReferenceCodes.SerialNumber
                    Return "SE"
                Case ReferenceCodes.SocialSecurityNumber
                    Return "SY"
                Case ReferenceCodes.StoreNumber
                    Return "ST"
                Case ReferenceCodes.TransactionRefNo
                    Return "TN"
                ' Reached only by a number cast to ReferenceCodes that matches no member.
                Case Else
                    Return ""
            End Select
        End Function
#End Region
#End Region
    End Class
End Namespace
