Namespace Shipping
    ''' <summary>
    ''' The store's shipping types. A carrier's service has the same number here as in
    ''' Interfaces.ShippingMethodType, so a value passes from one to the other.
    ''' </summary>
    Public Enum ShippingMethodType2
        None = 0
        PerItem = 1
        ByWeight = 2
        ByPrice = 3
        ByItemCount = 4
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
        FedEx3DayFrieght = 209
        FedExInternationalPriority = 210
        FedExInternationalEconomy = 211
        FedExInternationalFirst = 212
        FedExInternationalPriorityFreight = 213
        FedExInternationalEconomyFreight = 214
        USPostalServiceExpress = 300
        USPostalServicePriority = 301
        USPostalServiceParcel = 302
        USPostalServiceFirstClass = 303
        USPostalServiceBoundPrintedMaterial = 304
        USPostalServiceLibrary = 305
        USPostalServiceMedia = 306
        USPostalServiceInternational = 307
        USPostalServiceGlobalExpress = 308
        USPostalServiceGlobalExpressGuaranteed = 309
        USPostalServiceGlobalPriorityMail = 310
        CanadaPost = 400
        DHL = 500
    End Enum
End Namespace
