Public Enum CreditCardType
    Visa = 0
    Mastercard = 1
    Amex = 2
    Discover = 3
    DinersClub = 4
    JCB = 5
End Enum

''' <summary>
''' Telephone and Phone name one method.
''' </summary>
Public Enum PaymentMethod
    CreditCard = 0
    Check = 1
    Cash = 2
    PurchaseOrder = 3
    Telephone = 4
    Phone = 4
    Fax = 5
    Email = 6
    GiftCertificate = 7
    PayPal = 8
    Other = 9
    Wire = 10
    SiteCredit = 11
    GoogleCheckout = 12
    AmazonPayments = 13
    AmazonSimplePay = 14
    ClickandBuy = 15
    BVCheckout = 16
End Enum

''' <summary>
''' A payment record is a charge the customer chose (Payment), an authorization or requested
''' amount held (Requested), money settled (Received), or a refund. Each pair of names is one value.
''' </summary>
Public Enum PaymentRecordType
    Charge = 0
    Payment = 0
    Authorize = 1
    Requested = 1
    Settle = 2
    Received = 2
    Refund = 3
End Enum

''' <summary>
''' Where an order item ships from. The values match Catalog.ProductDropShipMode.
''' </summary>
Public Enum DropShipMode
    NotDropShippable = 1
    StoreContact = 1
    SupplierFromVendors = 2
    VendorDropShipMode = 2
    SupplierFromManufacturers = 3
    ManufacturerDropShipMode = 3
End Enum

''' <summary>
''' The carriers' services: FedEx from 2100, UPS from 2200, US Postal Service from 2300, the ranges
''' ShippingTerminal's UPS restrictions test.
''' </summary>
Public Enum ShippingMethodType
    UPSNextDayAir = 2200
    UPSSecondDayAir = 2201
    UPSGround = 2202
    UPSWorldwideExpress = 2203
    UPSWorldwideExpedited = 2204
    UPSStandard = 2205
    UPS3DaySelect = 2206
    UPSNextDayAirSaver = 2207
    UPSNextDayAirEarlyAM = 2208
    UPSWorldwideExpressPlus = 2209
    UPSSecondDayAirAM = 2210
    UPSExpressSaverUS = 2211
    UPSExpeditedCanada = 2212
    UPSExpressCanada = 2213
    UPSExpressEurope = 2214
    UPSExpressMexico = 2215
    UPSExpressPlus = 2216
    UPSExpressSaverCanada = 2217
    UPSExpressSaverEurope = 2218
    FedExPriorityOvernight = 2100
    FedExStandardOvernight = 2101
    FedExFirstOvernight = 2102
    FedEx2Day = 2103
    FedExExpressSaver = 2104
    FedExGround = 2105
    FedExGroundHomeDelivery = 2106
    FedEx1DayFreight = 2107
    FedEx2DayFreight = 2108
    FedEx3DayFreight = 2109
    FedExInternationalPriority = 2110
    FedExInternationalEconomy = 2111
    FedExInternationalFirst = 2112
    FedExInternationalPriorityFreight = 2113
    FedExInternationalEconomyFreight = 2114
    USPostalServiceExpress = 2300
    USPostalServicePriority = 2301
    USPostalServiceParcel = 2302
    USPostalServiceFirstClass = 2303
    USPostalServiceLibrary = 2305
    USPostalServiceMedia = 2306
    USPostalServiceInternational = 2307
End Enum
