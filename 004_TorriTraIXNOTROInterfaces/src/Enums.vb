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
''' The carriers' services: UPS from 100, FedEx from 200, US Postal Service from 300.
''' </summary>
Public Enum ShippingMethodType
    UPSNextDayAir = 100
    UPSSecondDayAir = 101
    UPSGround = 102
    UPSWorldwideExpress = 103
    UPSWorldwideExpedited = 104
    UPSStandard = 105
    UPS3DaySelect = 106
    UPSNextDayAirSaver = 107
    UPSNextDayAirEarlyAM = 108
    UPSWorldwideExpressPlus = 109
    UPSSecondDayAirAM = 110
    UPSExpressSaverUS = 111
    UPSExpeditedCanada = 112
    UPSExpressCanada = 113
    UPSExpressEurope = 114
    UPSExpressMexico = 115
    UPSExpressPlus = 116
    UPSExpressSaverCanada = 117
    UPSExpressSaverEurope = 118
    FedExPriorityOvernight = 200
    FedExStandardOvernight = 201
    FedExFirstOvernight = 202
    FedEx2Day = 203
    FedExExpressSaver = 204
    FedExGround = 205
    FedExGroundHomeDelivery = 206
    FedEx1DayFreight = 207
    FedEx2DayFreight = 208
    FedEx3DayFreight = 209
    FedExInternationalPriority = 210
    FedExInternationalEconomy = 211
    FedExInternationalFirst = 212
    FedExInternationalPriorityFreight = 213
    FedExInternationalEconomyFreight = 214
    USPostalServiceExpress = 300
    USPostalServicePriority = 301
    USPostalServiceParcel = 302
    USPostalServiceFirstClass = 303
    USPostalServiceLibrary = 305
    USPostalServiceMedia = 306
    USPostalServiceInternational = 307
End Enum
