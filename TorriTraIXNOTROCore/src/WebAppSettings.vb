' Exposes the store-wide options as shared properties over one name/content settings table, read
' through an in-process cache and written straight to the database. Load copies every row into
' ASP.NET Application state, and GetSetting answers from there during a request, or queries the
' database when no HttpContext exists. Load must therefore run before request-time reads, or
' values come back empty. Setters call UpdateSetting, which saves the row, refreshes the local
' cache entry and, when the web-farm flag is on, asks the other site root to reload. The
' connection string and both site roots come from the configuration file instead.
Option Explicit On 

Imports System.Configuration
Imports System.Web

Imports TorriTra.IXNOTRO.DataLayer

''' <summary>
''' Summary of WebAppSettings.
''' </summary>
Public NotInheritable Class WebAppSettings

    ''' <summary>
    ''' Used only by WebServicesSessionTimeoutMinutes, and only when the stored text is blank or
    ''' whitespace; a stored "0" is parsed and returned as 0 rather than replaced by this default.
    ''' </summary>
    Private Const DEFAULT_WEB_SERVICE_TIMEOUT As Integer = 90

    ''' <summary>
    ''' Dates kept in the settings table are written and parsed with this fixed en-US culture rather
    ''' than the thread or site culture, so a value saved on one server parses the same way on
    ''' another whatever SiteCultureCode or the machine locale says. CleanUpLastRun and
    ''' InventoryLowLastRun both go through it.
    ''' </summary>
    Public Shared ReadOnly Property WebAppSettingsDateCulture() As System.Globalization.CultureInfo
        Get
            Dim result As System.Globalization.CultureInfo

            result = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")

            Return result
        End Get
    End Property

    ''' <summary>
    ''' The private constructor keeps the class from being created from outside; all state lives in
    ''' Application state and the database, reached through shared members, and NotInheritable stops
    ''' a subclass from reopening construction.
    ''' </summary>
    Private Sub New()
        ' disallow constructor
    End Sub

    ''' <summary>
    ''' String settings like this one pass the stored text through unchanged. During a request, a
    ''' key that was never saved, or that Load has not yet copied into Application state, reads back
    ''' as an empty string rather than Nothing.
    ''' </summary>
    Public Shared Property AdminOrderReceiptFrom() As String
        Get
            Return GetSetting("AdminOrderReceiptFrom")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("AdminOrderReceiptFrom", Value)
        End Set
    End Property

    ''' <summary>
    ''' Boolean settings are stored as text and read as True only when the text is exactly "1"; "0",
    ''' an empty or missing row, "true" or " 1" all read as False. The setter writes "1" or "0", so
    ''' values saved here round-trip, but a hand-edited row must hold "1" to switch the option on.
    ''' The stored key ends in upper-case HTML while the property ends in Html.
    ''' </summary>
    Public Shared Property AdminOrderReceiptInHtml() As Boolean
        Get
            If GetSetting("AdminOrderReceiptInHTML") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("AdminOrderReceiptInHTML", "1") Else UpdateSetting("AdminOrderReceiptInHTML", "0")
        End Set
    End Property

    Public Shared Property AdminOrderReceiptSubject() As String
        Get
            Return GetSetting("AdminOrderReceiptSubject")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("AdminOrderReceiptSubject", Value)
        End Set
    End Property

    ''' <summary>
    ''' Kept as free text; nothing in this class parses it as a number, so any conversion to an
    ''' amount or percentage happens wherever the value is read.
    ''' </summary>
    Public Shared Property AffiliateCommission() As String
        Get
            Return GetSetting("AffiliateCommission")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("AffiliateCommission", Value)
        End Set
    End Property

    ''' <summary>
    ''' Enum settings are stored as the member's integer text: a member with value 2 is saved as
    ''' "2", and CInt("2") gives 2 back before the cast. CInt of an empty or non-numeric string
    ''' throws, so this getter fails until a value has been saved, and the cast does not check that
    ''' the number names a defined member.
    ''' </summary>
    Public Shared Property AffiliateCommissionType() As Contacts.AffiliateCommissionType
        Get
            Return CType(CInt(GetSetting("AffiliateCommissionType")), Contacts.AffiliateCommissionType)
        End Get
        Set(ByVal Value As Contacts.AffiliateCommissionType)
            UpdateSetting("AffiliateCommissionType", CType(Value, Integer).ToString)
        End Set
    End Property

    ''' <summary>
    ''' Same integer-text storage and CInt conversion as AffiliateCommissionType; an empty row
    ''' throws from the getter.
    ''' </summary>
    Public Shared Property AffiliateConflictResolution() As Contacts.AffiliateConflictMode
        Get
            Return CType(CInt(GetSetting("AffiliateConflictResolution")), Contacts.AffiliateConflictMode)
        End Get
        Set(ByVal Value As Contacts.AffiliateConflictMode)
            UpdateSetting("AffiliateConflictResolution", CType(Value, Integer).ToString)
        End Set
    End Property

    Public Shared Property AffiliateQueryStringName() As String
        Get
            Return GetSetting("AffiliateQueryStringName")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("AffiliateQueryStringName", Value)
        End Set
    End Property

    ''' <summary>
    ''' Integer.Parse throws FormatException on an empty or non-numeric value, so a missing row
    ''' makes this getter throw rather than return 0.
    ''' </summary>
    Public Shared Property AffiliateReferralDays() As Integer
        Get
            Return Integer.Parse(GetSetting("AffiliateReferralDays"))
        End Get
        Set(ByVal Value As Integer)
            ' UpdateSetting takes a String, so the Integer is converted to its decimal text
            ' implicitly: 30 is stored as "30", which the getter's Integer.Parse reads back.
            UpdateSetting("AffiliateReferralDays", Value)
        End Set
    End Property

    Public Shared Property AffiliateSignupAllowed() As Boolean
        Get
            If GetSetting("AffiliateSignupAllowed") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("AffiliateSignupAllowed", "1") Else UpdateSetting("AffiliateSignupAllowed", "0")
        End Set
    End Property

    Public Shared Property AllowAffiliateThemes() As Boolean
        Get
            If GetSetting("AllowAffiliateThemes") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("AllowAffiliateThemes", "1") Else UpdateSetting("AllowAffiliateThemes", "0")
        End Set
    End Property

    Public Shared Property AllowFreeOrders() As Boolean
        Get
            If GetSetting("AllowFreeOrders") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("AllowFreeOrders", "1") Else UpdateSetting("AllowFreeOrders", "0")
        End Set
    End Property

    Public Shared Property AllowMultipleShippingAddresses() As Boolean
        Get
            If GetSetting("AllowMultipleShippingAddresses") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("AllowMultipleShippingAddresses", "1") Else UpdateSetting("AllowMultipleShippingAddresses", "0")
        End Set
    End Property

    Public Shared Property AllowPersonalizedThemes() As Boolean
        Get
            If GetSetting("AllowPersonalizedThemes") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("AllowPersonalizedThemes", "1") Else UpdateSetting("AllowPersonalizedThemes", "0")
        End Set
    End Property

    Public Shared Property AmazonAssociateID() As String
        Get
            Return GetSetting("AmazonAssociateID")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("AmazonAssociateID", Value)
        End Set
    End Property

    Public Shared Property AutoEmailStatusChanges() As Boolean
        Get
            If GetSetting("AutoEmailStatusChanges") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("AutoEmailStatusChanges", "1") Else UpdateSetting("AutoEmailStatusChanges", "0")
        End Set
    End Property

    ''' <summary>
    ''' Each billing field has a separate Require row and a separate Show row. This class reads them
    ''' independently and applies no rule between them, so a field can be marked required while its
    ''' Show flag is "0".
    ''' </summary>
    Public Shared Property BillAddressRequireCompany() As Boolean
        Get
            If GetSetting("BillAddressRequireCompany") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("BillAddressRequireCompany", "1") Else UpdateSetting("BillAddressRequireCompany", "0")
        End Set
    End Property

    Public Shared Property BillAddressRequireFax() As Boolean
        Get
            If GetSetting("BillAddressRequireFax") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("BillAddressRequireFax", "1") Else UpdateSetting("BillAddressRequireFax", "0")
        End Set
    End Property

    Public Shared Property BillAddressRequireFirstName() As Boolean
        Get
            If GetSetting("BillAddressRequireFirstName") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("BillAddressRequireFirstName", "1") Else UpdateSetting("BillAddressRequireFirstName", "0")
        End Set
    End Property

    Public Shared Property BillAddressRequireLastName() As Boolean
        Get
            If GetSetting("BillAddressRequireLastName") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("BillAddressRequireLastName", "1") Else UpdateSetting("BillAddressRequireLastName", "0")
        End Set
    End Property

    Public Shared Property BillAddressRequirePhone() As Boolean
        Get
            If GetSetting("BillAddressRequirePhone") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("BillAddressRequirePhone", "1") Else UpdateSetting("BillAddressRequirePhone", "0")
        End Set
    End Property

    Public Shared Property BillAddressRequireWebSiteURL() As Boolean
        Get
            If GetSetting("BillAddressRequireWebSiteURL") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("BillAddressRequireWebSiteURL", "1") Else UpdateSetting("BillAddressRequireWebSiteURL", "0")
        End Set
    End Property

    ''' <summary>
    ''' Show flags follow the same "1"-only rule as the Require flags above; an unset row hides the
    ''' field as far as this getter is concerned.
    ''' </summary>
    Public Shared Property BillAddressShowCompany() As Boolean
        Get
            If GetSetting("BillAddressShowCompany") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("BillAddressShowCompany", "1") Else UpdateSetting("BillAddressShowCompany", "0")
        End Set
    End Property

    Public Shared Property BillAddressShowFax() As Boolean
        Get
            If GetSetting("BillAddressShowFax") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("BillAddressShowFax", "1") Else UpdateSetting("BillAddressShowFax", "0")
        End Set
    End Property

    Public Shared Property BillAddressShowMiddleInitial() As Boolean
        Get
            If GetSetting("BillAddressShowMiddleInitial") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("BillAddressShowMiddleInitial", "1") Else UpdateSetting("BillAddressShowMiddleInitial", "0")
        End Set
    End Property

    Public Shared Property BillAddressShowPhone() As Boolean
        Get
            If GetSetting("BillAddressShowPhone") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("BillAddressShowPhone", "1") Else UpdateSetting("BillAddressShowPhone", "0")
        End Set
    End Property

    ''' <summary>
    ''' The stored key ends in upper-case URL while the property name ends in Url, so a search of
    ''' the settings table must use the key spelling passed to GetSetting and UpdateSetting.
    ''' </summary>
    Public Shared Property BillAddressShowWebSiteUrl() As Boolean
        Get
            If GetSetting("BillAddressShowWebSiteURL") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("BillAddressShowWebSiteURL", "1") Else UpdateSetting("BillAddressShowWebSiteURL", "0")
        End Set
    End Property

    ''' <summary>
    ''' Read from the configuration file's appSettings, not from the settings table, so it cannot be
    ''' changed at run time through this class. A missing key makes the lookup return Nothing, and
    ''' the ToString call then throws. Load, GetSettingFromDB, UpdateSetting and ToDataTable each
    ''' build their data object from this value.
    ''' </summary>
    Public Shared ReadOnly Property ConnectionString() As String
        Get
            Return ConfigurationSettings.AppSettings("ConnectionString").ToString
        End Get
    End Property

    ''' <summary>
    ''' Tax flags are independent rows; ChargeTaxOnShipping, ChargeTaxOnNonShippingItems and
    ''' ChargeTaxOnGiftWrap each default to False while unset, because only "1" reads as True.
    ''' </summary>
    Public Shared Property ChargeTaxOnShipping() As Boolean
        Get
            If GetSetting("ChargeTaxOnShipping") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ChargeTaxOnShipping", "1") Else UpdateSetting("ChargeTaxOnShipping", "0")
        End Set
    End Property

    Public Shared Property ChargeTaxOnNonShippingItems() As Boolean
        Get
            If GetSetting("ChargeTaxOnNonShippingItems") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ChargeTaxOnNonShippingItems", "1") Else UpdateSetting("ChargeTaxOnNonShippingItems", "0")
        End Set
    End Property

    Public Shared Property Copyright() As String
        Get
            Return GetSetting("Copyright")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("Copyright", Value)
        End Set
    End Property

    ''' <summary>
    ''' The address is serialized to XML and kept in one setting row. The getter builds a new
    ''' Address on each read and fills it from the stored text, so changing the returned object has
    ''' no effect until it is assigned back through the setter.
    ''' </summary>
    Public Shared Property ContactAddress() As Contacts.Address
        Get
            Dim result As New Contacts.Address
            Dim xmlContents As String = String.Empty

            xmlContents = GetSetting("ContactAddress")
            result.FromXml(xmlContents)

            Return result
        End Get
        Set(ByVal Value As Contacts.Address)
            ' Assigning Nothing stores an empty string instead of removing the row; the next read
            ' hands that empty string to FromXml.
            Dim sXml As String = String.Empty

            If Not Value Is Nothing Then
                sXml = Value.ToXml
            End If
            UpdateSetting("ContactAddress", sXml)
        End Set
    End Property

    Public Shared Property ContactEmail() As String
        Get
            Return GetSetting("ContactEmail")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("ContactEmail", Value)
        End Set
    End Property

    ''' <summary>
    ''' Stored in the "s" sortable pattern (yyyy-MM-ddTHH:mm:ss) under the fixed date culture, so
    ''' fractions of a second and any time-zone offset are not kept. DateTime.Parse throws
    ''' FormatException on an empty value, so reading before any run has been recorded fails.
    ''' </summary>
    Public Shared Property CleanUpLastRun() As Date
        Get
            Dim result As DateTime
            result = DateTime.MinValue

            result = DateTime.Parse(GetSetting("CleanUpLastRun"), WebAppSettingsDateCulture)
            Return result
        End Get
        Set(ByVal Value As Date)
            ' Writing with the same culture object the getter parses with is what makes the
            ' round-trip independent of the server's regional settings.
            UpdateSetting("CleanUpLastRun", Value.ToString("s", WebAppSettingsDateCulture))
        End Set
    End Property

    ''' <summary>
    ''' The cleanup day counts are parsed with Integer.Parse; an empty row throws, so the -1
    ''' starting value is replaced by the parse result or the getter exits by exception.
    ''' CleanUpCartDays and CleanUpCCDays follow the same rule.
    ''' </summary>
    Public Shared Property CleanUpIntervalDays() As Integer
        Get
            Dim result As Integer = -1
            result = Integer.Parse(GetSetting("CleanUpIntervalDays"))
            Return result
        End Get
        Set(ByVal value As Integer)
            UpdateSetting("CleanUpIntervalDays", value.ToString)
        End Set
    End Property

    Public Shared Property CleanUpCartDays() As Integer
        Get
            Dim result As Integer = -1
            result = Integer.Parse(GetSetting("CleanUpCartDays"))
            Return result
        End Get
        Set(ByVal value As Integer)
            UpdateSetting("CleanUpCartDays", value.ToString)
        End Set
    End Property

    Public Shared Property CleanUpCCDays() As Integer
        Get
            Dim result As Integer = -1
            result = Integer.Parse(GetSetting("CleanUpCCDays"))
            Return result
        End Get
        Set(ByVal value As Integer)
            UpdateSetting("CleanUpCCDays", value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' Picks the root a checkout link starts from: the secure root when the stored UseSSL text is
    ''' "1", otherwise the standard root. With UseSSL blank or "0", checkout uses SiteStandardRoot.
    ''' The flag comes from the settings cache, while both roots come from the configuration file.
    ''' </summary>
    Public Shared ReadOnly Property CheckoutRoot() As String
        Get
            If UseSsl Then
                Return SiteSecureRoot
            Else
                Return SiteStandardRoot
            End If
        End Get
    End Property

    Public Shared Property ChargeAtCheckout() As Boolean
        Get
            If GetSetting("ChargeAtCheckout") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ChargeAtCheckout", "1") Else UpdateSetting("ChargeAtCheckout", "0")
        End Set
    End Property

    ''' <summary>
    ''' Returned as stored; this class does not check the identifier against any list, so an empty
    ''' or unknown value is passed on to whatever code selects a processor.
    ''' </summary>
    Public Shared Property CCProcessorID() As String
        Get
            Return GetSetting("CCProcessorID")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("CCProcessorID", Value)
        End Set
    End Property

    ''' <summary>
    ''' Cookie name and cookie time are both plain text here; the getter does no conversion, so
    ''' CartCookieTime is parsed, if at all, by the code that reads it.
    ''' </summary>
    Public Shared Property CartCookieName() As String
        Get
            Return GetSetting("CartCookieName")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("CartCookieName", Value)
        End Set
    End Property

    Public Shared Property CartCookieTime() As String
        Get
            Return GetSetting("CartCookieTime")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("CartCookieTime", Value)
        End Set
    End Property

    Public Shared Property CurrentStyleSheet() As String
        Get
            Return GetSetting("CurrentStyleSheet")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("CurrentStyleSheet", Value)
        End Set
    End Property

    Public Shared ReadOnly Property CurrentStyleSheetSecure() As String
        Get
            ' Path.Combine is a file-path routine. A root without a trailing slash gets one
            ' added first, so no backslash is inserted before the stylesheet name. A stylesheet
            ' value that starts with a slash is treated as rooted and replaces the root entirely.
            Return System.IO.Path.Combine(SiteSecureRoot.TrimEnd("/"c) & "/", CurrentStyleSheet)
        End Get
    End Property

    ''' <summary>
    ''' Returned as the raw stored string even though it sounds numeric, so a caller that needs a
    ''' size converts it itself.
    ''' </summary>
    Public Shared Property CategoryAdvancedDescriptionSpace() As String
        Get
            Return GetSetting("CategoryAdvancedDescriptionSpace")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("CategoryAdvancedDescriptionSpace", Value)
        End Set
    End Property

    Public Shared Property ChargeTaxOnGiftWrap() As Boolean
        Get
            If GetSetting("ChargeTaxOnGiftWrap") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ChargeTaxOnGiftWrap", "1") Else UpdateSetting("ChargeTaxOnGiftWrap", "0")
        End Set
    End Property

    Public Shared Property CheckoutShowSpecialInstructions() As Boolean
        Get
            If GetSetting("CheckoutShowSpecialInstructions") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("CheckoutShowSpecialInstructions", "1") Else UpdateSetting("CheckoutShowSpecialInstructions", "0")
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other getters that convert with CInt, this one tolerates bad data: CInt of an
    ''' empty or non-numeric string throws, the exception is caught, and the result stays at Today.
    ''' A missing row therefore gives Today, while a stored "3" gives the member whose value is 3.
    ''' </summary>
    Public Shared Property DefaultOrderManagerDateRange() As Orders.OrderSearchDateRange
        Get
            Dim result As Orders.OrderSearchDateRange = Orders.OrderSearchDateRange.Today
            Try
                result = CType(CInt(GetSetting("DefaultOrderManagerDateRange")), Orders.OrderSearchDateRange)
            Catch ex As Exception
                ' do nothing
                ' default to today
            End Try
            Return result
        End Get
        Set(ByVal Value As Orders.OrderSearchDateRange)
            UpdateSetting("DefaultOrderManagerDateRange", CType(Value, Integer).ToString)
        End Set
    End Property

    ''' <summary>
    ''' DisableProductCaching, DisableInventory and DisableStrictInventory are separate rows read
    ''' with the "1"-only rule; this class does not make the strict flag depend on the general
    ''' inventory flag.
    ''' </summary>
    Public Shared Property DisableProductCaching() As Boolean
        Get
            If GetSetting("DisableProductCaching") = "1" Then Return True Else Return False
        End Get
        Set(ByVal value As Boolean)
            If value Then UpdateSetting("DisableProductCaching", "1") Else UpdateSetting("DisableProductCaching", "0")
        End Set
    End Property

    Public Shared Property DisableInventory() As Boolean
        Get
            If GetSetting("DisableInventory") = "1" Then Return True Else Return False
        End Get
        Set(ByVal value As Boolean)
            If value Then UpdateSetting("DisableInventory", "1") Else UpdateSetting("DisableInventory", "0")
        End Set
    End Property

    Public Shared Property DisableStrictInventory() As Boolean
        Get
            If GetSetting("DisableStrictInventory") = "1" Then Return True Else Return False
        End Get
        Set(ByVal value As Boolean)
            If value Then UpdateSetting("DisableStrictInventory", "1") Else UpdateSetting("DisableStrictInventory", "0")
        End Set
    End Property

    ''' <summary>
    ''' Drop-shipper mail has its own sender, subject and HTML flag, independent of the customer
    ''' receipt and admin receipt settings.
    ''' </summary>
    Public Shared Property EmailDropShipperFrom() As String
        Get
            Return GetSetting("EmailDropShipperFrom")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("EmailDropShipperFrom", Value)
        End Set
    End Property

    Public Shared Property EmailDropShipperSubject() As String
        Get
            Return GetSetting("EmailDropShipperSubject")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("EmailDropShipperSubject", Value)
        End Set
    End Property

    ''' <summary>
    ''' The stored key ends in upper-case HTML while the property ends in Html; use the key spelling
    ''' when editing the table directly.
    ''' </summary>
    Public Shared Property EmailDropShipperInHtml() As Boolean
        Get
            If GetSetting("EmailDropShipperInHTML") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("EmailDropShipperInHTML", "1") Else UpdateSetting("EmailDropShipperInHTML", "0")
        End Set
    End Property

    Public Shared Property EmailDropShipperOnAuthorization() As Boolean
        Get
            If GetSetting("EmailDropShipperOnAuthorization") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("EmailDropShipperOnAuthorization", "1") Else UpdateSetting("EmailDropShipperOnAuthorization", "0")
        End Set
    End Property

    ''' <summary>
    ''' The address and the EmailMerchantFlag switch are separate rows; setting the address does not
    ''' turn the flag on.
    ''' </summary>
    Public Shared Property EmailMerchantAddress() As String
        Get
            Return GetSetting("EmailMerchantAddress")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("EmailMerchantAddress", Value)
        End Set
    End Property

    Public Shared Property EmailMerchantFlag() As Boolean
        Get

            If GetSetting("EmailMerchantFlag") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("EmailMerchantFlag", "1") Else UpdateSetting("EmailMerchantFlag", "0")
        End Set
    End Property

    Public Shared Property ForgotPasswordMailFrom() As String
        Get
            Return GetSetting("ForgotPasswordMailFrom")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("ForgotPasswordMailFrom", Value)
        End Set
    End Property

    Public Shared Property ForgotPasswordMailSubject() As String
        Get
            Return GetSetting("ForgotPasswordMailSubject")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("ForgotPasswordMailSubject", Value)
        End Set
    End Property

    Public Shared Property ForgotPasswordMailInHtml() As Boolean
        Get
            If GetSetting("ForgotPasswordMailInHTML") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ForgotPasswordMailInHTML", "1") Else UpdateSetting("ForgotPasswordMailInHTML", "0")
        End Set
    End Property

    ''' <summary>
    ''' Same "1"-only rule as the one-line boolean getters, written out with an explicit result
    ''' variable; GiftWrapEnabled follows the same shape.
    ''' </summary>
    Public Shared Property FedExAlwaysUseResidential() As Boolean
        Get
            Dim result As Boolean = False
            If GetSetting("FedExAlwaysUseResidential") = "1" Then
                result = True
            Else
                result = False
            End If
            Return result
        End Get

        Set(ByVal value As Boolean)
            If value Then UpdateSetting("FedExAlwaysUseResidential", "1") Else UpdateSetting("FedExAlwaysUseResidential", "0")
        End Set
    End Property

    ''' <summary>
    ''' The carrier options from here down are plain text rows returned unchanged; numbers such as
    ''' account or meter identifiers stay strings, so leading zeros survive the round-trip.
    ''' </summary>
    Public Shared Property FedExDropOffType() As String
        Get
            Return GetSetting("FedExDropOffType")
        End Get
        Set(ByVal value As String)
            UpdateSetting("FedExDropOffType", value)
        End Set
    End Property

    Public Shared Property FedExMeterNumber() As String
        Get
            Return GetSetting("FedExMeterNumber")
        End Get
        Set(ByVal value As String)
            UpdateSetting("FedExMeterNumber", value)
        End Set
    End Property

    Public Shared Property FedExCustomerNumber() As String
        Get
            Return GetSetting("FedExCustomerNumber")
        End Get
        Set(ByVal value As String)
            UpdateSetting("FedExCustomerNumber", value)
        End Set
    End Property

    Public Shared Property FedExAccountNumber() As String
        Get
            Return GetSetting("FedExAccountNumber")
        End Get
        Set(ByVal value As String)
            UpdateSetting("FedExAccountNumber", value)
        End Set
    End Property

    Public Shared Property FedExServiceURL() As String
        Get
            Return GetSetting("FedExServiceURL")
        End Get
        Set(ByVal value As String)
            UpdateSetting("FedExServiceURL", value)
        End Set
    End Property

    Public Shared Property GiftWrapEnabled() As Boolean
        Get
            Dim result As Boolean = False
            If GetSetting("GiftWrapEnabled") = "1" Then
                result = True
            Else
                result = False
            End If
            Return result
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("GiftWrapEnabled", "1") Else UpdateSetting("GiftWrapEnabled", "0")
        End Set
    End Property

    ''' <summary>
    ''' Decimal.Parse and Decimal.ToString both use the thread's current culture, so the round-trip
    ''' holds only when reads and writes share a culture. A value saved as "2,50" under a
    ''' comma-decimal culture reads back as 250 under en-US, because the comma is then taken as a
    ''' thousands separator. No fixed culture is applied here, unlike the date settings.
    ''' </summary>
    Public Shared Property GiftWrapCharge() As Decimal
        Get
            Return Decimal.Parse(GetSetting("GiftWrapCharge"))
        End Get
        Set(ByVal Value As Decimal)
            UpdateSetting("GiftWrapCharge", Value.ToString)
        End Set
    End Property

    Public Shared Property GiftCertificatesAllowed() As Boolean
        Get
            If GetSetting("GiftCertificatesAllowed") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("GiftCertificatesAllowed", "1") Else UpdateSetting("GiftCertificatesAllowed", "0")
        End Set
    End Property

    ''' <summary>
    ''' Minimum and maximum are stored and parsed independently with the current culture; this class
    ''' does not relate one to the other.
    ''' </summary>
    Public Shared Property GiftCertificatesMinimum() As Decimal
        Get
            Return Decimal.Parse(GetSetting("GiftCertificatesMinimum"))
        End Get
        Set(ByVal value As Decimal)
            UpdateSetting("GiftCertificatesMinimum", value.ToString)
        End Set
    End Property

    Public Shared Property GiftCertificatesMaximum() As Decimal
        Get
            Return Decimal.Parse(GetSetting("GiftCertificatesMaximum"))
        End Get
        Set(ByVal value As Decimal)
            UpdateSetting("GiftCertificatesMaximum", value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' Parsed with the current culture like the gift-wrap and gift-certificate amounts; an empty
    ''' row throws FormatException.
    ''' </summary>
    Public Shared Property HandlingFee() As Decimal
        Get
            Return Decimal.Parse(GetSetting("HandlingFee"))
        End Get
        Set(ByVal Value As Decimal)
            UpdateSetting("HandlingFee", Value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' Same CInt-then-cast conversion as the affiliate enums; an empty row throws, and an undefined
    ''' number is returned as an undefined member.
    ''' </summary>
    Public Shared Property HandlingFeeType() As Shipping.HandlingFeeType
        Get
            Return CType(CInt(GetSetting("HandlingFeeType")), Shipping.HandlingFeeType)
        End Get
        Set(ByVal Value As Shipping.HandlingFeeType)
            UpdateSetting("HandlingFeeType", CType(Value, Integer).ToString)
        End Set
    End Property

    ''' <summary>
    ''' Image settings are stored under keys with an underscore after Images, which the property
    ''' names drop; searching the table for the property name finds nothing.
    ''' </summary>
    Public Shared Property ImagesForceSizes() As Boolean
        Get
            If GetSetting("Images_ForceSizes") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("Images_ForceSizes", "1") Else UpdateSetting("Images_ForceSizes", "0")
        End Set
    End Property

    ''' <summary>
    ''' Uses the same fixed-culture sortable format as CleanUpLastRun, so the two timestamps are
    ''' stored alike and parse identically on any server; an empty row throws.
    ''' </summary>
    Public Shared Property InventoryLowLastRun() As Date
        Get
            Dim result As DateTime
            result = DateTime.MinValue

            result = DateTime.Parse(GetSetting("InventoryLowLastRun"), WebAppSettingsDateCulture)
            Return result
        End Get
        Set(ByVal Value As Date)
            UpdateSetting("InventoryLowLastRun", Value.ToString("s", WebAppSettingsDateCulture))
        End Set
    End Property

    ''' <summary>
    ''' Parsed with Integer.Parse; as with the cleanup counts, the -1 initial value is overwritten
    ''' or the getter throws on empty text.
    ''' </summary>
    Public Shared Property InventoryLowHours() As Integer
        Get
            Dim result As Integer = -1
            result = Integer.Parse(GetSetting("InventoryLowHours"))
            Return result
        End Get
        Set(ByVal value As Integer)
            UpdateSetting("InventoryLowHours", value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' Plain text; a list of several addresses is stored as whatever single string the caller
    ''' assigns, with no splitting or checking here.
    ''' </summary>
    Public Shared Property InventoryLowEmail() As String
        Get
            Return GetSetting("InventoryLowEmail")
        End Get
        Set(ByVal value As String)
            UpdateSetting("InventoryLowEmail", value)
        End Set
    End Property

    ''' <summary>
    ''' Width and height for each image size are separate rows read with Integer.Parse, so an empty
    ''' row for any one dimension throws even when the other is set.
    ''' </summary>
    Public Shared Property ImagesMediumWidth() As Integer
        Get
            Return Integer.Parse(GetSetting("Images_MediumWidth"))
        End Get
        Set(ByVal Value As Integer)
            UpdateSetting("Images_MediumWidth", Value.ToString)
        End Set
    End Property

    Public Shared Property ImagesMediumHeight() As Integer
        Get
            Return Integer.Parse(GetSetting("Images_MediumHeight"))
        End Get
        Set(ByVal Value As Integer)
            UpdateSetting("Images_MediumHeight", Value.ToString)
        End Set
    End Property

    Public Shared Property ImagesSmallWidth() As Integer
        Get
            Return Integer.Parse(GetSetting("Images_SmallWidth"))
        End Get
        Set(ByVal Value As Integer)
            UpdateSetting("Images_SmallWidth", CType(Value, Integer).ToString)
        End Set
    End Property

    Public Shared Property ImagesSmallHeight() As Integer
        Get
            Return Integer.Parse(GetSetting("Images_SmallHeight"))
        End Get
        Set(ByVal Value As Integer)
            UpdateSetting("Images_SmallHeight", CType(Value, Integer).ToString)
        End Set
    End Property

    Public Shared Property ImagesTinyWidth() As Integer
        Get
            Return Integer.Parse(GetSetting("Images_TinyWidth"))
        End Get
        Set(ByVal Value As Integer)
            UpdateSetting("Images_TinyWidth", CType(Value, Integer).ToString)
        End Set
    End Property

    Public Shared Property ImagesTinyHeight() As Integer
        Get
            Return Integer.Parse(GetSetting("Images_TinyHeight"))
        End Get
        Set(ByVal Value As Integer)
            UpdateSetting("Images_TinyHeight", CType(Value, Integer).ToString)
        End Set
    End Property

    ''' <summary>
    ''' Stored like any other integer setting. No increment is offered here: a caller that needs the
    ''' next number reads this property and later assigns it, and each assignment is a separate
    ''' database save followed by a cache update.
    ''' </summary>
    Public Shared Property LastOrderNumber() As Integer
        Get
            Return Integer.Parse(GetSetting("LastOrderNumber"))
        End Get
        Set(ByVal Value As Integer)
            UpdateSetting("LastOrderNumber", CType(Value, Integer).ToString)
        End Set
    End Property

    ''' <summary>
    ''' Read with Integer.Parse; an empty row throws, and no range is enforced, so 0 or a negative
    ''' value comes back exactly as stored.
    ''' </summary>
    Public Shared Property LeftCategoryLevels() As Integer
        Get
            Return Integer.Parse(GetSetting("LeftCategoryLevels"))
        End Get
        Set(ByVal Value As Integer)
            UpdateSetting("LeftCategoryLevels", CType(Value, Integer).ToString)
        End Set
    End Property

    ''' <summary>
    ''' Compares directly instead of using If/Else, but the rule is the same: only the text "1"
    ''' yields True.
    ''' </summary>
    Public Shared Property MergeCartItems() As Boolean
        Get
            Dim result As Boolean
            result = (GetSetting("MergeCartItems") = "1")
            Return result
        End Get
        Set(ByVal value As Boolean)
            If value Then UpdateSetting("MergeCartItems", "1") Else UpdateSetting("MergeCartItems", "0")
        End Set
    End Property

    ''' <summary>
    ''' Fixed at 10 in code: it has no row in the settings table and no setter, so changing it means
    ''' changing this getter.
    ''' </summary>
    Public Shared ReadOnly Property MaxProducts() As Integer
        Get
            Return 10
        End Get
    End Property

    ''' <summary>
    ''' Server name, authentication flag, user name and password are independent rows; the flag
    ''' reads False while unset, whatever the credential rows hold.
    ''' </summary>
    Public Shared Property MailServer() As String
        Get
            Return GetSetting("MailServer")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("MailServer", Value)
        End Set
    End Property

    Public Shared Property MetaDescription() As String
        Get
            Return GetSetting("MetaDescription")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("MetaDescription", Value)
        End Set
    End Property

    Public Shared Property MetaKeywords() As String
        Get
            Return GetSetting("MetaKeywords")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("MetaKeywords", Value)
        End Set
    End Property

    Public Shared Property MailServerUseAuthentication() As Boolean
        Get
            If GetSetting("MailServerUseAuthentication") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("MailServerUseAuthentication", "1") Else UpdateSetting("MailServerUseAuthentication", "0")
        End Set
    End Property

    Public Shared Property MailServerUsername() As String
        Get
            Return GetSetting("MailServerUsername")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("MailServerUsername", Value)
        End Set
    End Property

    ''' <summary>
    ''' Stored and returned as plain text in the settings table and in Application state, in the
    ''' same way as the other string settings; no transformation happens in this class.
    ''' </summary>
    Public Shared Property MailServerPassword() As String
        Get
            Return GetSetting("MailServerPassword")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("MailServerPassword", Value)
        End Set
    End Property

    Public Shared Property MainMenuShowCategories() As Boolean
        Get
            If GetSetting("MainMenuShowCategories") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("MainMenuShowCategories", "1") Else UpdateSetting("MainMenuShowCategories", "0")
        End Set
    End Property

    ''' <summary>
    ''' Integer setters from here down pass the Integer straight to UpdateSetting's String
    ''' parameter, where it is converted to its decimal text implicitly.
    ''' </summary>
    Public Shared Property MenuMaxTabs() As Integer
        Get
            Return Integer.Parse(GetSetting("MenuMaxTabs"))
        End Get
        Set(ByVal Value As Integer)
            UpdateSetting("MenuMaxTabs", Value)
        End Set
    End Property

    ''' <summary>
    ''' The badge switch and the day count are separate rows; NewProductBadgeDays must still hold a
    ''' number, because Integer.Parse throws on an empty row even when the badge is off.
    ''' </summary>
    Public Shared Property NewProductBadgeAllowed() As Boolean
        Get
            If GetSetting("NewProductBadgeAllowed") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("NewProductBadgeAllowed", "1") Else UpdateSetting("NewProductBadgeAllowed", "0")
        End Set
    End Property

    Public Shared Property NewProductBadgeDays() As Integer
        Get
            Return Integer.Parse(GetSetting("NewProductBadgeDays"))
        End Get
        Set(ByVal Value As Integer)
            UpdateSetting("NewProductBadgeDays", Value)
        End Set
    End Property

    Public Shared Property OrderReceiptFrom() As String
        Get
            Return GetSetting("OrderReceiptFrom")
        End Get
        Set(ByVal Value As String)
            ' VB identifiers are not case-sensitive, so value here is the Value parameter from the
            ' signature, and getsetting in the next property resolves to GetSetting.
            UpdateSetting("OrderReceiptFrom", value)
        End Set
    End Property

    Public Shared Property OrderReceiptSubject() As String
        Get
            Return getsetting("OrderReceiptSubject")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("OrderReceiptSubject", Value)
        End Set
    End Property

    ''' <summary>
    ''' Customer receipt, order update and admin receipt each carry their own sender, subject and
    ''' HTML flag rows; changing one group does not affect the others.
    ''' </summary>
    Public Shared Property OrderReceiptInHTML() As Boolean
        Get
            If GetSetting("OrderReceiptInHTML") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("OrderReceiptInHTML", "1") Else UpdateSetting("OrderReceiptInHTML", "0")
        End Set
    End Property

    Public Shared Property OrderUpdateFrom() As String
        Get
            Return GetSetting("OrderUpdateFrom")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("OrderUpdateFrom", Value)
        End Set
    End Property

    Public Shared Property OrderUpdateSubject() As String
        Get
            Return GetSetting("OrderUpdateSubject")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("OrderUpdateSubject", Value)
        End Set
    End Property

    Public Shared Property OrderUpdateInHTML() As Boolean
        Get
            If GetSetting("OrderUpdateInHTML") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("OrderUpdateInHTML", "1") Else UpdateSetting("OrderUpdateInHTML", "0")
        End Set
    End Property

    ''' <summary>
    ''' OrderNumberStepHigh and OrderNumberStepLow are read and written independently; this class
    ''' enforces no ordering between them, so a low value above the high value is stored as given.
    ''' </summary>
    Public Shared Property OrderNumberStepHigh() As Integer
        Get
            Return Integer.Parse(GetSetting("OrderNumberStepHigh"))
        End Get
        Set(ByVal Value As Integer)
            UpdateSetting("OrderNumberStepHigh", Value)
        End Set
    End Property

    Public Shared Property OrderNumberStepLow() As Integer
        Get
            Return Integer.Parse(GetSetting("OrderNumberStepLow"))
        End Get
        Set(ByVal Value As Integer)
            UpdateSetting("OrderNumberStepLow", Value)
        End Set
    End Property

    ''' <summary>
    ''' Quantity limits are integers and amount limits are decimals parsed with the current culture;
    ''' each one is a separate row, and an empty row throws from its getter.
    ''' </summary>
    Public Shared Property OrderLimitQuantity() As Integer
        Get
            Return Integer.Parse(GetSetting("OrderLimitQuantity"))
        End Get
        Set(ByVal Value As Integer)
            UpdateSetting("OrderLimitQuantity", Value)
        End Set
    End Property

    ''' <summary>
    ''' Current-culture decimal conversion, as with GiftWrapCharge, so the same culture must be in
    ''' effect when the value is saved and when it is read.
    ''' </summary>
    Public Shared Property OrderLimitAmount() As Decimal
        Get
            Return Decimal.Parse(GetSetting("OrderLimitAmount"))
        End Get
        Set(ByVal value As Decimal)
            UpdateSetting("OrderLimitAmount", value.ToString)
        End Set
    End Property

    Public Shared Property OrderMinimumQuantity() As Integer
        Get
            Return Integer.Parse(GetSetting("OrderMinimumQuantity"))
        End Get
        Set(ByVal Value As Integer)
            UpdateSetting("OrderMinimumQuantity", Value)
        End Set
    End Property

    Public Shared Property OrderMinimumAmount() As Decimal
        Get
            Return Decimal.Parse(GetSetting("OrderMinimumAmount"))
        End Get
        Set(ByVal value As Decimal)
            UpdateSetting("OrderMinimumAmount", value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' Read with the "1"-only rule; an unset row leaves customer names visible.
    ''' </summary>
    Public Shared Property OrderManagerHideCustomerName() As Boolean
        Get
            If GetSetting("OrderManagerHideCustomerName") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("OrderManagerHideCustomerName", "1") Else UpdateSetting("OrderManagerHideCustomerName", "0")
        End Set
    End Property

    Public Shared Property PoweredByAffiliateID() As String
        Get
            Return GetSetting("PoweredByAffiliateID")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("PoweredByAffiliateID", Value)
        End Set
    End Property

    ''' <summary>
    ''' Each payment method has its own enable flag, description and instructions rows; the flags
    ''' read False until saved as "1", so a new store starts with every method off as far as these
    ''' getters are concerned.
    ''' </summary>
    Public Shared Property PaymentEnabledCreditCard() As Boolean
        Get
            If GetSetting("PaymentEnabledCreditCard") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("PaymentEnabledCreditCard", "1") Else UpdateSetting("PaymentEnabledCreditCard", "0")
        End Set
    End Property

    Public Shared Property PaymentEnabledPayPal() As Boolean
        Get
            If GetSetting("PaymentEnabledPayPal") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("PaymentEnabledPayPal", "1") Else UpdateSetting("PaymentEnabledPayPal", "0")
        End Set
    End Property

    Public Shared Property PaymentEnabledTelephone() As Boolean
        Get
            If GetSetting("PaymentEnabledTelephone") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("PaymentEnabledTelephone", "1") Else UpdateSetting("PaymentEnabledTelephone", "0")
        End Set
    End Property

    Public Shared Property PaymentEnabledFax() As Boolean
        Get
            If GetSetting("PaymentEnabledFax") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("PaymentEnabledFax", "1") Else UpdateSetting("PaymentEnabledFax", "0")
        End Set
    End Property

    Public Shared Property PaymentEnabledEmail() As Boolean
        Get
            If GetSetting("PaymentEnabledEmail") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("PaymentEnabledEmail", "1") Else UpdateSetting("PaymentEnabledEmail", "0")
        End Set
    End Property

    Public Shared Property PaymentEnabledCheck() As Boolean
        Get
            If GetSetting("PaymentEnabledCheck") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("PaymentEnabledCheck", "1") Else UpdateSetting("PaymentEnabledCheck", "0")
        End Set
    End Property

    Public Shared Property PaymentEnabledPurchaseOrder() As Boolean
        Get
            If GetSetting("PaymentEnabledPurchaseOrder") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("PaymentEnabledPurchaseOrder", "1") Else UpdateSetting("PaymentEnabledPurchaseOrder", "0")
        End Set
    End Property

    Public Shared Property PaymentDescriptionPayPal() As String
        Get
            Return GetSetting("PaymentDescriptionPayPal")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("PaymentDescriptionPayPal", Value)
        End Set
    End Property

    Public Shared Property PaymentDescriptionTelephone() As String
        Get
            Return GetSetting("PaymentDescriptionTelephone")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("PaymentDescriptionTelephone", Value)
        End Set
    End Property

    Public Shared Property PaymentDescriptionFax() As String
        Get
            Return GetSetting("PaymentDescriptionFax")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("PaymentDescriptionFax", Value)
        End Set
    End Property

    Public Shared Property PaymentDescriptionEmail() As String
        Get
            Return GetSetting("PaymentDescriptionEmail")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("PaymentDescriptionEmail", Value)
        End Set
    End Property

    Public Shared Property PaymentDescriptionCheck() As String
        Get
            Return GetSetting("PaymentDescriptionCheck")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("PaymentDescriptionCheck", Value)
        End Set
    End Property

    Public Shared Property PaymentDescriptionPurchaseOrder() As String
        Get
            Return GetSetting("PaymentDescriptionPurchaseOrder")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("PaymentDescriptionPurchaseOrder", Value)
        End Set
    End Property

    ''' <summary>
    ''' Instruction texts are returned exactly as stored, including any markup they contain; this
    ''' class neither encodes nor trims them.
    ''' </summary>
    Public Shared Property PaymentInstructionsCreditCard() As String
        Get
            Return GetSetting("PaymentInstructionsCreditCard")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("PaymentInstructionsCreditCard", Value)
        End Set
    End Property

    Public Shared Property PaymentInstructionsPayPal() As String
        Get
            Return GetSetting("PaymentInstructionsPayPal")
        End Get
        Set(ByVal value As String)
            UpdateSetting("PaymentInstructionsPayPal", value)
        End Set
    End Property

    Public Shared Property PaymentInstructionsTelephone() As String
        Get
            Return GetSetting("PaymentInstructionsTelephone")
        End Get
        Set(ByVal value As String)
            UpdateSetting("PaymentInstructionsTelephone", value)
        End Set
    End Property

    Public Shared Property PaymentInstructionsFax() As String
        Get
            Return GetSetting("PaymentInstructionsFax")
        End Get
        Set(ByVal value As String)
            UpdateSetting("PaymentInstructionsFax", value)
        End Set
    End Property

    Public Shared Property PaymentInstructionsEmail() As String
        Get
            Return GetSetting("PaymentInstructionsEmail")
        End Get
        Set(ByVal value As String)
            UpdateSetting("PaymentInstructionsEmail", value)
        End Set
    End Property

    Public Shared Property PaymentInstructionsCheck() As String
        Get
            Return GetSetting("PaymentInstructionsCheck")
        End Get
        Set(ByVal value As String)
            UpdateSetting("PaymentInstructionsCheck", value)
        End Set
    End Property

    Public Shared Property PaymentInstructionsPurchaseOrder() As String
        Get
            Return GetSetting("PaymentInstructionsPurchaseOrder")
        End Get
        Set(ByVal value As String)
            UpdateSetting("PaymentInstructionsPurchaseOrder", value)
        End Set
    End Property

    Public Shared Property PayPalUsername() As String
        Get
            Return GetSetting("PayPalUsername")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("PayPalUsername", Value)
        End Set
    End Property

    Public Shared Property PayPalItemDescription() As String
        Get
            Return GetSetting("PayPalItemDescription")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("PayPalItemDescription", Value)
        End Set
    End Property

    ''' <summary>
    ''' Pager text pieces are plain strings; an unset row yields an empty string, so the pager parts
    ''' that depend on it render with no text.
    ''' </summary>
    Public Shared Property PagerPrefix() As String
        Get
            Return GetSetting("PagerPrefix")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("PagerPrefix", Value)
        End Set
    End Property

    Public Shared Property PagerSuffix() As String
        Get
            Return GetSetting("PagerSuffix")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("PagerSuffix", Value)
        End Set
    End Property

    Public Shared Property PagerSpacer() As String
        Get
            Return GetSetting("PagerSpacer")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("PagerSpacer", Value)
        End Set
    End Property

    Public Shared Property PagerNext() As String
        Get
            Return GetSetting("PagerNext")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("PagerNext", Value)
        End Set
    End Property

    Public Shared Property PagerLast() As String
        Get
            Return GetSetting("PagerLast")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("PagerLast", Value)
        End Set
    End Property

    ''' <summary>
    ''' Read with the "1"-only rule; until saved, the getter reports the next and last links as
    ''' hidden.
    ''' </summary>
    Public Shared Property PagerShowNextLast() As Boolean
        Get
            If GetSetting("PagerShowNextLast") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("PagerShowNextLast", "1") Else UpdateSetting("PagerShowNextLast", "0")
        End Set
    End Property

    ''' <summary>
    ''' Review flags and ProductReviewCount are independent; the count must hold a number because
    ''' Integer.Parse throws on an empty row even while reviews are disallowed.
    ''' </summary>
    Public Shared Property ProductReviewAllow() As Boolean
        Get
            If GetSetting("ProductReviewAllow") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ProductReviewAllow", "1") Else UpdateSetting("ProductReviewAllow", "0")
        End Set
    End Property

    Public Shared Property ProductReviewCount() As Integer
        Get
            Return Integer.Parse(GetSetting("ProductReviewCount"))
        End Get
        Set(ByVal Value As Integer)
            UpdateSetting("ProductReviewCount", Value)
        End Set
    End Property

    Public Shared Property ProductReviewModerate() As Boolean
        Get
            If GetSetting("ProductReviewModerate") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ProductReviewModerate", "1") Else UpdateSetting("ProductReviewModerate", "0")
        End Set
    End Property

    Public Shared Property ProductReviewShow() As Boolean
        Get
            If GetSetting("ProductReviewShow") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ProductReviewShow", "1") Else UpdateSetting("ProductReviewShow", "0")
        End Set
    End Property

    Public Shared Property ProductReviewShowKarma() As Boolean
        Get
            If GetSetting("ProductReviewShowKarma") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ProductReviewShowKarma", "1") Else UpdateSetting("ProductReviewShowKarma", "0")
        End Set
    End Property

    Public Shared Property ProductReviewShowRating() As Boolean
        Get
            If GetSetting("ProductReviewShowRating") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ProductReviewShowRating", "1") Else UpdateSetting("ProductReviewShowRating", "0")
        End Set
    End Property


    Public Shared Property PricingLevelsBelowCostAllowed() As Boolean
        Get
            If GetSetting("PricingLevelsBelowCostAllowed") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("PricingLevelsBelowCostAllowed", "1") Else UpdateSetting("PricingLevelsBelowCostAllowed", "0")
        End Set
    End Property

    ''' <summary>
    ''' A blank or whitespace-only row falls back to "USD". The fallback is not written back, so the
    ''' table keeps its blank value. Non-blank text is returned untrimmed, so " EUR " comes back
    ''' with its spaces.
    ''' </summary>
    Public Shared Property PayPalCurrencyCode() As String
        Get
            Dim result As String = GetSetting("PayPalCurrencyCode")
            If result.Trim.Length < 1 Then result = "USD"
            Return result
        End Get
        Set(ByVal Value As String)
            UpdateSetting("PayPalCurrencyCode", Value)
        End Set
    End Property

    Public Shared Property ReceiveProblemOrders() As Boolean
        Get
            If GetSetting("ReceiveProblemOrders") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ReceiveProblemOrders", "1") Else UpdateSetting("ReceiveProblemOrders", "0")
        End Set
    End Property

    Public Shared Property RequireTermsAgreement() As Boolean
        Get
            If GetSetting("RequireTermsAgreement") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("RequireTermsAgreement", "1") Else UpdateSetting("RequireTermsAgreement", "0")
        End Set
    End Property

    Public Shared Property ReturnFormAllowed() As Boolean
        Get
            If GetSetting("ReturnFormAllowed") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ReturnFormAllowed", "1") Else UpdateSetting("ReturnFormAllowed", "0")
        End Set
    End Property

    Public Shared Property ReturnFormEmail() As String
        Get
            Return GetSetting("ReturnFormEmail")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("ReturnFormEmail", Value)
        End Set
    End Property

    ''' <summary>
    ''' The stored key is upper-case CVV while the property is RequireCvv; edit the table under the
    ''' key spelling.
    ''' </summary>
    Public Shared Property RequireCvv() As Boolean
        Get
            If GetSetting("RequireCVV") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("RequireCVV", "1") Else UpdateSetting("RequireCVV", "0")
        End Set
    End Property

    ''' <summary>
    ''' The tracking-URL keys contain an underscore and upper-case carrier codes that the property
    ''' names do not, so search the table by the key strings passed here.
    ''' </summary>
    Public Shared Property ShipUrlUsps() As String
        Get
            Return GetSetting("ShipURL_USPS")
        End Get
        Set(ByVal value As String)
            UpdateSetting("ShipURL_USPS", value)
        End Set
    End Property

    Public Shared Property ShipUrlUps() As String
        Get
            Return GetSetting("ShipURL_UPS")
        End Get
        Set(ByVal value As String)
            UpdateSetting("ShipURL_UPS", value)
        End Set
    End Property

    Public Shared Property ShipUrlFedEx() As String
        Get
            Return GetSetting("ShipURL_FedEx")
        End Get
        Set(ByVal value As String)
            UpdateSetting("ShipURL_FedEx", value)
        End Set
    End Property

    ''' <summary>
    ''' Carrier account details are plain text rows; a password is kept and returned as text like
    ''' any other string setting.
    ''' </summary>
    Public Shared Property ShippingUpsLicense() As String
        Get
            Return GetSetting("Shipping_UPS_License")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("Shipping_UPS_License", Value)
        End Set
    End Property

    Public Shared Property ShippingUpsPassword() As String
        Get
            Return GetSetting("Shipping_UPS_Password")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("Shipping_UPS_Password", Value)
        End Set
    End Property

    Public Shared Property ShippingUpsServer() As String
        Get
            Return GetSetting("Shipping_UPS_Server")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("Shipping_UPS_Server", Value)
        End Set
    End Property

    Public Shared Property ShippingUpsUsername() As String
        Get
            Return GetSetting("Shipping_UPS_Username")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("Shipping_UPS_Username", Value)
        End Set
    End Property

    Public Shared Property ShippingUpsAccountNumber() As String
        Get
            Return GetSetting("Shipping_UPS_AccountNumber")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("Shipping_UPS_AccountNumber", Value)
        End Set
    End Property

    ' This account is used when "bill to third party" is defined by the customer's shipping service
    ' and we expect the merchant to provide their account to which we should bill.
    Public Shared Property ShippingUpsDefaultAccountNumber() As String
        Get
            Return GetSetting("Shipping_UPS_Default_AccountNumber")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("Shipping_UPS_Default_AccountNumber", Value)
        End Set
    End Property

    ''' <summary>
    ''' Returns -1 when the row is empty or not an integer, because the parse failure is caught and
    ''' the initial value kept, so -1 marks a missing or unreadable value. This key and the next two
    ''' are written without the underscores used by the other carrier rows above.
    ''' </summary>
    Public Shared Property ShippingUpsDefaultPaymentMethod() As Integer
        Get
            Dim result As Integer = -1
            Try
                result = Integer.Parse(GetSetting("ShippingUPSDefaultPaymentMethod"))
            Catch ex As Exception

            End Try
            Return result
        End Get
        Set(ByVal Value As Integer)
            UpdateSetting("ShippingUPSDefaultPaymentMethod", Value.ToString)
        End Set
    End Property

    Public Shared Property ShippingUpsDefaultPackaging() As Integer
        Get
            Dim result As Integer = -1
            Try
                result = Integer.Parse(GetSetting("ShippingUPSDefaultPackaging"))
            Catch ex As Exception

            End Try
            Return result
        End Get
        Set(ByVal Value As Integer)
            UpdateSetting("ShippingUPSDefaultPackaging", Value.ToString)
        End Set
    End Property

    Public Shared Property ShippingUpsDefaultService() As Integer
        Get
            Dim result As Integer = -1
            Try
                result = Integer.Parse(GetSetting("ShippingUPSDefaultService"))
            Catch ex As Exception

            End Try
            Return result
        End Get
        Set(ByVal Value As Integer)
            UpdateSetting("ShippingUPSDefaultService", Value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' Same "1"-only boolean rule; this key, too, is written without underscores, unlike the
    ''' carrier credential rows.
    ''' </summary>
    Public Shared Property ShippingUpsWriteXml() As Boolean
        Get
            If GetSetting("ShippingUPSWriteXml") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ShippingUPSWriteXml", "1") Else UpdateSetting("ShippingUPSWriteXml", "0")
        End Set
    End Property

    ''' <summary>
    ''' An empty row maps to 0 before the cast, so a store that never saved this option gets the
    ''' member whose value is 0, while non-numeric text still makes Convert.ToInt32 throw.
    ''' GetSetting is called twice, once for the emptiness test and once for the conversion.
    ''' </summary>
    Public Shared Property ShippingRealTimeProvider() As Shipping.RealTimeProvider
        Get
            Dim result As Integer = 0

            If GetSetting("ShippingRealTimeProvider") <> "" Then
                result = System.Convert.ToInt32(GetSetting("ShippingRealTimeProvider"))
            End If

            Return CType(result, Shipping.RealTimeProvider)
        End Get
        Set(ByVal Value As Shipping.RealTimeProvider)
            ' The enum is turned into its integer and saved as text: a member with value 1 is
            ' stored as "1".
            Dim i As Integer = System.Convert.ToInt32(CInt(Value))
            UpdateSetting("ShippingRealTimeProvider", i.ToString())
        End Set
    End Property

    ''' <summary>
    ''' The property names say USPostal while the stored keys use the carrier's short code with
    ''' underscores; the mapping is fixed here.
    ''' </summary>
    Public Shared Property ShippingUSPostalPassword() As String
        Get
            Return GetSetting("Shipping_USPS_Password")
        End Get
        Set(ByVal value As String)
            UpdateSetting("Shipping_USPS_Password", value)
        End Set
    End Property

    Public Shared Property ShippingUSPostalServer() As String
        Get
            Return GetSetting("Shipping_USPS_Server")
        End Get
        Set(ByVal value As String)
            UpdateSetting("Shipping_USPS_Server", value)
        End Set
    End Property

    Public Shared Property ShippingUSPostalUsername() As String
        Get
            Return GetSetting("Shipping_USPS_Username")
        End Get
        Set(ByVal value As String)
            UpdateSetting("Shipping_USPS_Username", value)
        End Set
    End Property

    ''' <summary>
    ''' Plain text; an unset row gives an empty site name during a request.
    ''' </summary>
    Public Shared Property SiteName() As String
        Get
            Return GetSetting("SiteName")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("SiteName", Value)
        End Set
    End Property

    Public Shared Property ShowImagesInCart() As Boolean
        Get
            If GetSetting("ShowImagesInCart") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ShowImagesInCart", "1") Else UpdateSetting("ShowImagesInCart", "0")
        End Set
    End Property

    Public Shared Property ShowPoweredBy() As Boolean
        Get
            If GetSetting("ShowPoweredBy") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ShowPoweredBy", "1") Else UpdateSetting("ShowPoweredBy", "0")
        End Set
    End Property

    Public Shared Property ShippingNoAvailableMethodsMessage() As String
        Get
            Return GetSetting("ShippingNoAvailableMethodsMessage")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("ShippingNoAvailableMethodsMessage", Value)
        End Set
    End Property

    Public Shared Property ShowSubCategoriesWithProducts() As Boolean
        Get
            If GetSetting("ShowSubCategoriesWithProducts") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ShowSubCategoriesWithProducts", "1") Else UpdateSetting("ShowSubCategoriesWithProducts", "0")
        End Set
    End Property

    ''' <summary>
    ''' StoreCartsInSession, StoreUsersInSession and SaveCartIDToCookie are separate flags; this
    ''' class does not make any of them depend on another.
    ''' </summary>
    Public Shared Property SaveCartIDToCookie() As Boolean
        Get
            If GetSetting("SaveCartIDToCookie") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("SaveCartIDToCookie", "1") Else UpdateSetting("SaveCartIDToCookie", "0")
        End Set
    End Property

    Public Shared ReadOnly Property SiteSecureRoot() As String
        Get
            ' Same rule as ConnectionString: it comes from the configuration file and throws
            ' when the key is missing. The value is returned exactly as configured, with or
            ' without a trailing slash; CurrentStyleSheetSecure and
            ' RequestSettingsLoadOnRemoteServer add the slash themselves.
            Dim url As String = System.Configuration.ConfigurationSettings.AppSettings("SecureURL").ToString
            Return url
        End Get
    End Property

    ''' <summary>
    ''' Read from the configuration file under "StandardURL" and throws when the key is absent, like
    ''' SiteSecureRoot. UpdateSetting notifies this root when the current request arrived over a
    ''' secure connection.
    ''' </summary>
    Public Shared ReadOnly Property SiteStandardRoot() As String
        Get
            Dim url As String = System.Configuration.ConfigurationSettings.AppSettings("StandardURL").ToString
            Return url
        End Get
    End Property

    ''' <summary>
    ''' Returned as stored. WebAppSettingsDateCulture does not use it, so stored dates stay in en-US
    ''' form whatever this code says.
    ''' </summary>
    Public Shared Property SiteCultureCode() As String
        Get
            Return GetSetting("SiteCultureCode")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("SiteCultureCode", Value)
        End Set
    End Property

    Public Shared Property StoreCartsInSession() As Boolean
        Get
            If GetSetting("StoreCartsInSession") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("StoreCartsInSession", "1") Else UpdateSetting("StoreCartsInSession", "0")
        End Set
    End Property

    Public Shared Property StoreUsersInSession() As Boolean
        Get
            If GetSetting("StoreUsersInSession") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("StoreUsersInSession", "1") Else UpdateSetting("StoreUsersInSession", "0")
        End Set
    End Property

    Public Shared Property ShowWelcomeText() As Boolean
        Get
            If GetSetting("ShowWelcomeText") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ShowWelcomeText", "1") Else UpdateSetting("ShowWelcomeText", "0")
        End Set
    End Property

    ''' <summary>
    ''' Shipping-address Show and Require flags mirror the billing ones but are separate rows, so a
    ''' field can be required on one address form and optional on the other.
    ''' </summary>
    Public Shared Property ShipAddressShowMiddleInitial() As Boolean
        Get
            If GetSetting("ShipAddressShowMiddleInitial") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ShipAddressShowMiddleInitial", "1") Else UpdateSetting("ShipAddressShowMiddleInitial", "0")
        End Set
    End Property

    Public Shared Property ShipAddressShowCompany() As Boolean
        Get
            If GetSetting("ShipAddressShowCompany") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ShipAddressShowCompany", "1") Else UpdateSetting("ShipAddressShowCompany", "0")
        End Set
    End Property

    Public Shared Property ShipAddressShowPhone() As Boolean
        Get
            If GetSetting("ShipAddressShowPhone") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ShipAddressShowPhone", "1") Else UpdateSetting("ShipAddressShowPhone", "0")
        End Set
    End Property

    Public Shared Property ShipAddressShowFax() As Boolean
        Get
            If GetSetting("ShipAddressShowFax") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ShipAddressShowFax", "1") Else UpdateSetting("ShipAddressShowFax", "0")
        End Set
    End Property

    Public Shared Property ShipAddressShowWebSiteURL() As Boolean
        Get
            If GetSetting("ShipAddressShowWebSiteURL") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ShipAddressShowWebSiteURL", "1") Else UpdateSetting("ShipAddressShowWebSiteURL", "0")
        End Set
    End Property

    Public Shared Property ShipAddressRequireFirstName() As Boolean
        Get
            If GetSetting("ShipAddressRequireFirstName") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ShipAddressRequireFirstName", "1") Else UpdateSetting("ShipAddressRequireFirstName", "0")
        End Set
    End Property

    Public Shared Property ShipAddressRequireLastName() As Boolean
        Get
            If GetSetting("ShipAddressRequireLastName") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ShipAddressRequireLastName", "1") Else UpdateSetting("ShipAddressRequireLastName", "0")
        End Set
    End Property

    Public Shared Property ShipAddressRequireCompany() As Boolean
        Get
            If GetSetting("ShipAddressRequireCompany") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ShipAddressRequireCompany", "1") Else UpdateSetting("ShipAddressRequireCompany", "0")
        End Set
    End Property

    Public Shared Property ShipAddressRequirePhone() As Boolean
        Get
            If GetSetting("ShipAddressRequirePhone") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ShipAddressRequirePhone", "1") Else UpdateSetting("ShipAddressRequirePhone", "0")
        End Set
    End Property

    Public Shared Property ShipAddressRequireFax() As Boolean
        Get
            If GetSetting("ShipAddressRequireFax") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ShipAddressRequireFax", "1") Else UpdateSetting("ShipAddressRequireFax", "0")
        End Set
    End Property

    Public Shared Property ShipAddressRequireWebSiteURL() As Boolean
        Get
            If GetSetting("ShipAddressRequireWebSiteURL") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ShipAddressRequireWebSiteURL", "1") Else UpdateSetting("ShipAddressRequireWebSiteURL", "0")
        End Set
    End Property

    ''' <summary>
    ''' Read with the "1"-only rule; an unset row omits the home link as far as this getter is
    ''' concerned.
    ''' </summary>
    Public Shared Property ShowHomeLinkInCategoryTree() As Boolean
        Get
            If GetSetting("ShowHomeLinkInCategoryTree") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ShowHomeLinkInCategoryTree", "1") Else UpdateSetting("ShowHomeLinkInCategoryTree", "0")
        End Set
    End Property

    ''' <summary>
    ''' The closed flag and the description are separate rows; the description is returned whether
    ''' or not the store is closed.
    ''' </summary>
    Public Shared Property StoreClosed() As Boolean
        Get
            If GetSetting("StoreClosed") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("StoreClosed", "1") Else UpdateSetting("StoreClosed", "0")
        End Set
    End Property

    Public Shared Property StoreClosedDescription() As String
        Get
            Return GetSetting("StoreClosedDescription")
        End Get
        Set(ByVal value As String)
            UpdateSetting("StoreClosedDescription", value)
        End Set
    End Property

    Public Shared Property ShowMiniCartTotals() As Boolean
        Get
            If GetSetting("ShowMiniCartTotals") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("ShowMiniCartTotals", "1") Else UpdateSetting("ShowMiniCartTotals", "0")
        End Set
    End Property

    ''' <summary>
    ''' The stored number picks a CategoryDisplayType: "0" Traditional, "1" Products, "2"
    ''' Categories. CInt of an empty row throws, and a number outside 0 to 2 yields an undefined
    ''' enum value instead of an error.
    ''' </summary>
    Public Shared Property SearchResultsDisplayStyle() As Catalog.CategoryDisplayType
        Get
            Return CType(CInt(GetSetting("SearchResultsDisplayStyle")), Catalog.CategoryDisplayType)
        End Get
        Set(ByVal Value As Catalog.CategoryDisplayType)
            UpdateSetting("SearchResultsDisplayStyle", CType(Value, Integer).ToString)
        End Set
    End Property

    ''' <summary>
    ''' Rows and columns are separate integer rows read with Integer.Parse; both must hold numbers,
    ''' or the getter throws.
    ''' </summary>
    Public Shared Property SearchResultsRows() As Integer
        Get
            Return Integer.Parse(GetSetting("SearchResultsRows"))
        End Get
        Set(ByVal Value As Integer)
            UpdateSetting("SearchResultsRows", Value)
        End Set
    End Property

    Public Shared Property SearchResultsColumns() As Integer
        Get
            Return Integer.Parse(GetSetting("SearchResultsColumns"))
        End Get
        Set(ByVal Value As Integer)
            UpdateSetting("SearchResultsColumns", Value)
        End Set
    End Property

    ''' <summary>
    ''' Integer.Parse sits before the Try block, so an empty or non-numeric row throws from this
    ''' getter instead of yielding Unknown.
    ''' </summary>
    Public Shared Property UpsRatesPickupType() As Shipping.UPS.OnlineTools.PickupType
        Get
            Dim i As Integer = 0
            i = Integer.Parse(GetSetting("UPSRatesPickupType"))
            Dim result As Shipping.UPS.OnlineTools.PickupType = Shipping.UPS.OnlineTools.PickupType.Unknown
            Try
                result = CType(i, Shipping.UPS.OnlineTools.PickupType)
            Catch  ' do nothing
                result = Shipping.UPS.OnlineTools.PickupType.Unknown
            End Try
            Return result
        End Get
        Set(ByVal value As Shipping.UPS.OnlineTools.PickupType)
            ' The enum is turned into its integer and then into text, so a member with value 1 is
            ' stored as "1", matching what the getter parses.
            UpdateSetting("UPSRatesPickupType", Convert.ToInt32(CInt(value)).ToString())
        End Set
    End Property

    Public Shared Property UpsRatesResidential() As Boolean
        Get
            If GetSetting("UPSRatesResidential") = "1" Then Return True Else Return False
        End Get
        Set(ByVal value As Boolean)
            If value Then UpdateSetting("UPSRatesResidential", "1") Else UpdateSetting("UPSRatesResidential", "0")
        End Set
    End Property

    ''' <summary>
    ''' Same shape as UpsRatesPickupType, but the fallback is the member with value 0 rather than a
    ''' named one; an empty row also throws here before the Try.
    ''' </summary>
    Public Shared Property UpsRatesPackageType() As TorriTra.UPS.OnlineTools.PackagingType
        Get
            Dim i As Integer = 0
            i = Integer.Parse(GetSetting("UPSRatesPackageType"))
            Dim result As TorriTra.UPS.OnlineTools.PackagingType = CType(0, TorriTra.UPS.OnlineTools.PackagingType)
            Try
                result = CType(i, TorriTra.UPS.OnlineTools.PackagingType)
            Catch  ' do nothing
                result = CType(0, TorriTra.UPS.OnlineTools.PackagingType)
            End Try
            Return result
        End Get
        Set(ByVal value As TorriTra.UPS.OnlineTools.PackagingType)
            UpdateSetting("UPSRatesPackageType", Convert.ToInt32(CInt(value)).ToString())
        End Set
    End Property

    ''' <summary>
    ''' Drives CheckoutRoot: toggling it changes which configured root checkout links start from
    ''' without touching the roots. The stored key is upper-case SSL, and UseSslForAdmin is a
    ''' separate row.
    ''' </summary>
    Public Shared Property UseSsl() As Boolean
        Get
            If GetSetting("UseSSL") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("UseSSL", "1") Else UpdateSetting("UseSSL", "0")
        End Set
    End Property

    Public Shared Property UseSslForAdmin() As Boolean
        Get
            If GetSetting("UseSSLForAdmin") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("UseSSLForAdmin", "1") Else UpdateSetting("UseSSLForAdmin", "0")
        End Set
    End Property

    Public Shared Property UpperCaseAllAddresses() As Boolean
        Get
            If GetSetting("UpperCaseAllAddresses") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("UpperCaseAllAddresses", "1") Else UpdateSetting("UpperCaseAllAddresses", "0")
        End Set
    End Property

    ''' <summary>
    ''' Plain text; an unset row gives an empty cookie name.
    ''' </summary>
    Public Shared Property UserCookieName() As String
        Get
            Return GetSetting("UserCookieName")
        End Get
        Set(ByVal Value As String)
            UpdateSetting("UserCookieName", Value)
        End Set
    End Property

    Public Shared Property UpsRestrictions() As Boolean
        Get
            If GetSetting("UPSRestrictions") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("UPSRestrictions", "1") Else UpdateSetting("UPSRestrictions", "0")
        End Set
    End Property

    ''' <summary>
    ''' A blank or whitespace row gives the 90-minute default, and other text goes through
    ''' Integer.Parse: "" gives 90, "30" gives 30, "0" gives 0, and "abc" throws.
    ''' </summary>
    Public Shared Property WebServicesSessionTimeoutMinutes() As Integer
        Get
            Dim result As Integer = -1
            Dim s As String = GetSetting("WebServicesSessionTimeoutMinutes")
            If s.Trim.Length < 1 Then
                result = DEFAULT_WEB_SERVICE_TIMEOUT
            Else
                result = Integer.Parse(s)
            End If
            Return result
        End Get
        Set(ByVal value As Integer)
            UpdateSetting("WebServicesSessionTimeoutMinutes", value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' Read with the "1"-only rule; an unset row keeps the wish list off the cart.
    ''' </summary>
    Public Shared Property WishListShowOnCart() As Boolean
        Get
            If GetSetting("WishListShowOnCart") = "1" Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then UpdateSetting("WishListShowOnCart", "1") Else UpdateSetting("WishListShowOnCart", "0")
        End Set
    End Property

    ''' <summary>
    ''' UpdateSetting reads this flag after it has refreshed the local cache, so saving it as True
    ''' triggers a peer reload in that same call. Saving it as False does not, because the freshly
    ''' cached "0" is what gets read.
    ''' </summary>
    Public Shared Property WebFarmUseApplicationSettingsServices() As Boolean
        Get
            Return (GetSetting("WebFarmUseApplicationSettingsServices") = "1")
        End Get
        Set(ByVal value As Boolean)
            If value Then UpdateSetting("WebFarmUseApplicationSettingsServices", "1") Else UpdateSetting("WebFarmUseApplicationSettingsServices", "0")
        End Set
    End Property

    ''' <summary>
    ''' Copies the whole settings table into Application state, one entry per row, keyed by the
    ''' first column with the second column as text. Returns False without touching the cache when
    ''' the data layer returns Nothing. Rows are only added or overwritten, so a key present in
    ''' Application state but gone from the table keeps its old value. HttpContext.Current must be
    ''' set, or the write fails and is wrapped like any other error.
    ''' </summary>
    Public Shared Function Load() As Boolean
        Dim result As Boolean = True

        Try
            ' loads all settings from db set
            Dim da As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable
            ' One query for the whole table; per-request reads afterwards need no database
            ' round-trip.
            dt = da.WebAppSettings_GetAllSettings()
            If Not dt Is Nothing Then
                Dim idx As Integer
                Dim name As String
                Dim content As String
                ' Iterates by index; a table with no rows leaves the cache unchanged and still
                ' returns True.
                For idx = 0 To dt.Rows.Count - 1
                    ' CStr on a database null throws, so a row with a null name or content aborts
                    ' the load partway: rows copied before it stay cached and later rows are not
                    ' loaded.
                    name = CStr(dt.Rows(idx)(0))
                    content = CStr(dt.Rows(idx)(1))
                    ' Assigning through Item creates the entry when it is missing and replaces it
                    ' when present, so calling Load again refreshes values in place.
                    HttpContext.Current.Application.Item(name) = content
                    name = Nothing
                    content = Nothing
                Next
                result = True
            Else
                ' Only a Nothing table leads here; the cache keeps whatever it held before.
                result = False
            End If
        Catch ex As Exception
            ' Any failure, including a missing connection string or a null HttpContext, is
            ' rethrown as an ArgumentException whose text carries the original message, so callers
            ' see one exception type for every load problem.
            Throw New ArgumentException("BV Commerce", "BV Commerce was unable to load application settings. Make sure that the ASPNET account has read permissions to the config file. " & ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Request-time reads come from Application state and do not reach the database. A missing key
    ''' returns String.Empty, so boolean getters read False and numeric parses throw. Outside a
    ''' request, when HttpContext.Current is Nothing, each call queries the database directly, so
    ''' such code sees saved values without needing Load.
    ''' </summary>
    Public Shared Function GetSetting(ByVal settingName As String) As String
        If HttpContext.Current Is Nothing Then
            Return GetSettingFromDB(settingName)
        Else
            ' The check against Nothing is what turns a key that Load never copied into an empty
            ' string instead of a null reference for the typed getters.
            If (HttpContext.Current.Application.Item(settingName) Is Nothing) Then
                Return String.Empty
            Else
                ' Load and UpdateSetting store strings, so this conversion only restores the
                ' String type from the stored object.
                Return CStr(HttpContext.Current.Application.Item(settingName))
            End If
        End If
    End Function

    ''' <summary>
    ''' Creates a new data object per call. Unlike UpdateSetting, errors are not logged here but
    ''' propagate to GetSetting's caller, and from there out of whichever property getter asked.
    ''' </summary>
    Private Shared Function GetSettingFromDB(ByVal settingName As String) As String
        Dim result As String = String.Empty
        Try

            Dim da As New DataFunctions(WebAppSettings.ConnectionString)
            result = da.WebAppSettings_GetSetting(settingName)
        Catch ex As Exception
            Throw ex
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns the data layer's save result. The cache and peer notification are touched only after
    ''' a successful save inside a request, so a failed save leaves Application state showing the
    ''' old value. Outside a request the row is saved but no cache is updated here, and a running
    ''' site sees it after its next Load. Exceptions are logged and swallowed, and setters discard
    ''' the Boolean, so a failed save shows only in the event log.
    ''' </summary>
    Public Shared Function UpdateSetting(ByVal name As String, ByVal content As String) As Boolean
        Dim result As Boolean = False
        Try
            Dim da As New DataFunctions(WebAppSettings.ConnectionString)
            result = da.WebAppSettings_SaveSetting(name, content)
            ' AndAlso keeps a failed save or a missing request context from reaching the cache,
            ' which would otherwise report a value the database never accepted.
            If result AndAlso (Not HttpContext.Current Is Nothing) Then
                ' Stores the same text that was just saved, so the next GetSetting in this
                ' application returns it without another Load.
                HttpContext.Current.Application.Item(name) = content

                If WebFarmUseApplicationSettingsServices Then

                    ' Call a web service on the peer site root
                    ' to force a reload of application settings. This 
                    ' is a VERY cheap way to accomplish a cache invalidation.

                    If HttpContext.Current.Request.IsSecureConnection Then
                        ' Only the other of the two configured roots is called: a request over
                        ' HTTPS makes the standard root reload, and a plain HTTP request makes the
                        ' secure root reload. The application serving this request was already
                        ' refreshed just above.
                        RequestSettingsLoadOnRemoteServer(SiteStandardRoot)
                    Else
                        RequestSettingsLoadOnRemoteServer(SiteSecureRoot)
                    End If

                End If
            End If
            da = Nothing
        Catch ex As Exception
            ' If the save succeeded before the exception, for instance when a configured root is
            ' missing during notification, result stays True even though the peer was not told.
            EventLog.LogEvent(ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the raw table from the data layer, bypassing Application state, so it reflects the
    ''' database even when the cache is stale; the DataTable created on the declaration is replaced
    ''' by that result.
    ''' </summary>
    Public Shared Function ToDataTable() As DataTable
        Dim da As DataFunctions = New DataFunctions(WebAppSettings.ConnectionString)
        Dim result As New Data.DataTable

        result = da.WebAppSettings_GetAllSettings
        da = Nothing
        Return result
    End Function

    ''' <summary>
    ''' Builds the peer's service address by appending the services path to the given root, adding a
    ''' slash first if it lacks one, so roots "/shop" and "/shop/" both become
    ''' "/shop/BVServices/WebFarmServices.asmx". Returns False and logs when the call fails;
    ''' UpdateSetting ignores that result.
    ''' </summary>
    Public Shared Function RequestSettingsLoadOnRemoteServer(ByVal serverUrl As String) As Boolean
        Dim result As Boolean = True

        If Not serverUrl.EndsWith("/") Then serverUrl &= "/"
        serverUrl &= "BVServices/WebFarmServices.asmx"

        ' The proxy's own address is replaced with the computed one before any call, so the same
        ' proxy class can target whichever root was passed.
        Dim proxyServices As New WellaNix.WebFarmServices
        proxyServices.Url = serverUrl
        ' Timeout is in milliseconds, so the caller waits up to 5000 ms for the peer before the
        ' call fails and is logged; the setting change is already committed by then.
        proxyServices.Timeout = 5000
        Try
            proxyServices.ReloadWebAppSettings()
        Catch ex As Exception
            EventLog.LogEvent(ex)
            ' A failed reload request reports False without throwing, so a setting save is never
            ' undone or blocked by an unreachable peer.
            result = False
        End Try

        Return result
    End Function

End Class
