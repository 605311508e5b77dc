''' <summary>
''' UPS packaging codes, sent as the two-digit PackagingType/Code of a rate request ("02" for
''' a package the customer supplies). Unknown means no type is configured.
''' </summary>
Public Enum PackagingType
    Unknown = 0
    UPSLetter = 1
    CustomerSuppliedPackage = 2
    Tube = 3
    Pak = 4
    UPSExpressBox = 21
    UPS25KgBox = 24
    UPS10KgBox = 25
End Enum
