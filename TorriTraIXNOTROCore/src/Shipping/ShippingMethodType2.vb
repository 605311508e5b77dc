Namespace Shipping
    ''' <summary>
    ''' The store's shipping types. A carrier's service has the same number here as in
    ''' Interfaces.ShippingMethodType, so a value passes from one to the other.
    ''' </summary>
    Public Enum ShippingMethodType2
        ''' <summary>
        ''' Values 0 to 4 are the store's own rate types, which are not tied to any carrier.
        ''' </summary>
        None = 0
        PerItem = 1
        ByWeight = 2
        ByPrice = 3
        ByItemCount = 4
        ''' <summary>
        ''' Each carrier's services sit in their own block of one hundred. UPS uses 2200 to 2218.
        ''' </summary>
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
        ''' <summary>
        ''' FedEx uses 2100 to 2114. It is listed after UPS, but only the numbers matter, not the
        ''' order of declaration.
        ''' </summary>
        FedExPriorityOvernight = 2100
        FedExStandardOvernight = 2101
        FedExFirstOvernight = 2102
        FedEx2Day = 2103
        FedExExpressSaver = 2104
        FedExGround = 2105
        FedExGroundHomeDelivery = 2106
        FedEx1DayFreight = 2107
        FedEx2DayFreight = 2108
        FedEx3DayFrieght = 2109
        FedExInternationalPriority = 2110
        FedExInternationalEconomy = 2111
        FedExInternationalFirst = 2112
        FedExInternationalPriorityFreight = 2113
        FedExInternationalEconomyFreight = 2114
        ''' <summary>
        ''' The US Postal Service uses 2300 to 2310.
        ''' </summary>
        USPostalServiceExpress = 2300
        USPostalServicePriority = 2301
        USPostalServiceParcel = 2302
        USPostalServiceFirstClass = 2303
        USPostalServiceBoundPrintedMaterial = 2304
        USPostalServiceLibrary = 2305
        USPostalServiceMedia = 2306
        USPostalServiceInternational = 2307
        USPostalServiceGlobalExpress = 2308
        USPostalServiceGlobalExpressGuaranteed = 2309
        USPostalServiceGlobalPriorityMail = 2310
        ''' <summary>
        ''' Canada Post and DHL each have a single value at the start of their own block, 2400 and
        ''' 2500.
        ''' </summary>
        CanadaPost = 2400
        DHL = 2500
    End Enum
End Namespace
