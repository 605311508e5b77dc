' Carries one package's shipping details: packaging type, size and weight, declared, insured and
' cash-on-delivery amounts, alcohol contents, signature option and confirmation contact. Each
' property is a plain get/set over one private field with no checks, so callers must supply
' consistent values and units. Most nested enums have no explicit values and are numbered from 0
' in listed order, so reordering their members changes the numbers they store. A new instance
' describes one LBS of own packaging with zero dimensions and a declared currency of USD.
Namespace Shipping.FedEx

    Public Class Package
        ''' <summary>
        ''' Implicitly numbered 0 to 4. CASE is bracketed because it is a Visual Basic keyword, and
        ''' BARREL, at 0, is what an unassigned field holds.
        ''' </summary>
        Public Enum AlcoholPackagingTypes
            BARREL
            BOTTLE
            [CASE]
            CARTON
            OTHER
        End Enum

        ''' <summary>
        ''' Numbered 0 to 4 in order. BEER is 0, so an AlcoholType that was never set reads as BEER.
        ''' </summary>
        Public Enum AlcoholTypes
            BEER
            WINE
            DISTILLEDSPIRITS
            ALE
            LIGHTWINE
        End Enum
        ''' <summary>
        ''' NA is 0 and is also the field default, so CODCode starts as NA until it is assigned.
        ''' </summary>
        Public Enum CODCodes
            NA
            Regular
            Express
            Tagless
        End Enum

        ''' <summary>
        ''' The explicit values 0 and 8 are stored as given; AllFunds is 0 and is the default.
        ''' </summary>
        Public Enum CODFundTypes
            AllFunds = 0
            NoCash = 8
        End Enum
        ''' <summary>
        ''' Values start at 1 with no member at 0, which is why the field below is initialized to
        ''' NoSignature instead of being left at zero.
        ''' </summary>
        Public Enum DSISTypes
            NoSignature = 1
            SignatureRequired = 2
            AdultSignatureRequired = 3
        End Enum
        ''' <summary>
        ''' IN is bracketed because it is a keyword. It is 0, so DimUnits starts as IN even though
        ''' its field has no initializer.
        ''' </summary>
        Public Enum DimensionUnitsTypes
            [IN]
            CM
        End Enum
        ''' <summary>
        ''' Numbered 0 to 6; YOURPACKAGING, at 6, is the default set on the field below.
        ''' </summary>
        Public Enum FDXPackageTypes
            FEDEXENVELOPE
            FEDEXPAK
            FEDEXBOX
            FEDEXTUBE
            FEDEX10KGBOX
            FEDEX25KGBOX
            YOURPACKAGING
        End Enum
        ''' <summary>
        ''' NA, at 0, is also the field default.
        ''' </summary>
        Public Enum OversizeTypes
            NA 'Not applicable
            OS1
            OS2
        End Enum
        ''' <summary>
        ''' LBS is 0 and KGS is 1. Weight carries no unit of its own, so its number must be read in
        ''' the unit chosen here.
        ''' </summary>
        Public Enum WeightUnitTypes
            LBS
            KGS
        End Enum

        ''' <summary>
        ''' A new package defaults to own packaging weighing 1 LBS, a count of 1, and zero length,
        ''' width and height.
        ''' </summary>
        Private enFDXPackageType As FDXPackageTypes = FDXPackageTypes.YOURPACKAGING
        Private enWeightUnits As WeightUnitTypes = WeightUnitTypes.LBS 'pound
        Private dWeight As Decimal = 1
        Private iPackageCount As Integer = 1
        Private iLength As Integer = 0
        Private iWidth As Integer = 0
        Private iHeight As Integer = 0
        ''' <summary>
        ''' Has no initializer, so it starts at IN, the enum's 0 member.
        ''' </summary>
        Private enDimUnits As DimensionUnitsTypes
        ''' <summary>
        ''' The declared value defaults to 0 in USD. Declared, COD and insured amounts each have
        ''' their own currency field, and only the declared one starts non-empty.
        ''' </summary>
        Private dDeclaredValue As Decimal = 0
        Private strDeclaredCurrency As String = "USD"
        ''' <summary>
        ''' Alcohol type and packaging start at their 0 members, BEER and BARREL, with zero volume
        ''' and count, so an unset value can't be told from BEER or BARREL by value alone.
        ''' </summary>
        Private enAlcoholType As AlcoholTypes
        Private enAlcoholPackaging As AlcoholPackagingTypes
        Private dAlcoholVolume As Decimal = 0
        Private iAlcoholPackageCount As Integer = 0
        ''' <summary>
        ''' The three descriptions start as empty strings rather than Nothing.
        ''' </summary>
        Private strDescription As String = ""
        Private strDescriptionDim As String = ""
        Private strDescriptionWeight As String = ""
        ''' <summary>
        ''' Uses the reference code enum nested in ShipRequest, defaulting to NoCode with an empty
        ''' ReferenceValue.
        ''' </summary>
        Private enReferenceCode As ShipRequest.ReferenceCodes = ShipRequest.ReferenceCodes.NoCode
        Private strReferenceValue As String = ""
        Private enOversize As OversizeTypes = OversizeTypes.NA 'not applicable
        ''' <summary>
        ''' COD defaults are all funds, code NA, a value of 0 and an empty currency.
        ''' </summary>
        Private enCODFunds As CODFundTypes = CODFundTypes.AllFunds
        Private enCODCode As CODCodes = CODCodes.NA
        Private strCurrencyCode As String = ""
        Private dCODValue As Decimal = 0
        Private strInsuredCurrencyCode As String = ""
        Private dInsuredValue As Decimal = 0
        Private bAdditionalHandling As Boolean = False
        ''' <summary>
        ''' The signature option starts at NoSignature, and the number exposed as DSISNumber is kept
        ''' in dDCISNumber, starting at 0.
        ''' </summary>
        Private enDSISType As DSISTypes = DSISTypes.NoSignature
        Private dDCISNumber As Decimal = 0
        ''' <summary>
        ''' The confirmation contact parts are separate strings that start empty; this class never
        ''' combines the phone with its country code, dial, line or extension parts.
        ''' </summary>
        Private strConfirmName As String = ""
        Private strConfirmPhone As String = ""
        Private strConfirmPhoneCountryCode As String = ""
        Private strConfirmDialNumber As String = ""
        Private strConfirmLineNumber As String = ""
        Private strConfirmExtension As String = ""
        ''' <summary>
        ''' Each property below only reads or writes its own backing field. No setter validates,
        ''' converts or touches any other field.
        ''' </summary>
        Public Property FDXPackageType() As FDXPackageTypes
            Get
                Return enFDXPackageType
            End Get
            Set(ByVal Value As FDXPackageTypes)
                enFDXPackageType = Value
            End Set
        End Property
        Public Property WeightUnits() As WeightUnitTypes
            Get
                Return enWeightUnits
            End Get
            Set(ByVal Value As WeightUnitTypes)
                enWeightUnits = Value
            End Set
        End Property
        ''' <summary>
        ''' Any Decimal is accepted, including 0 or a negative value; the number is in WeightUnits,
        ''' e.g. 2.5 with KGS means 2.5 kilograms.
        ''' </summary>
        Public Property Weight() As Decimal
            Get
                Return dWeight
            End Get
            Set(ByVal Value As Decimal)
                dWeight = Value
            End Set
        End Property
        ''' <summary>
        ''' Length, Width and Height are whole numbers in DimUnits; 0 is both the default and an
        ''' accepted value.
        ''' </summary>
        Public Property Length() As Integer
            Get
                Return iLength
            End Get
            Set(ByVal Value As Integer)
                iLength = Value
            End Set
        End Property
        Public Property Width() As Integer
            Get
                Return iWidth
            End Get
            Set(ByVal Value As Integer)
                iWidth = Value
            End Set
        End Property
        Public Property Height() As Integer
            Get
                Return iHeight
            End Get
            Set(ByVal Value As Integer)
                iHeight = Value
            End Set
        End Property

        Public Property DimUnits() As DimensionUnitsTypes
            Get
                Return enDimUnits
            End Get
            Set(ByVal Value As DimensionUnitsTypes)
                enDimUnits = Value
            End Set
        End Property
        ''' <summary>
        ''' The amount is in DeclaredCurrency, and changing one of the two leaves the other as it
        ''' was.
        ''' </summary>
        Public Property DeclaredValue() As Decimal
            Get
                Return dDeclaredValue
            End Get
            Set(ByVal Value As Decimal)
                dDeclaredValue = Value
            End Set
        End Property

        ''' <summary>
        ''' A free string defaulting to USD, not checked against any code list.
        ''' </summary>
        Public Property DeclaredCurrency() As String
            Get
                Return strDeclaredCurrency
            End Get
            Set(ByVal Value As String)
                strDeclaredCurrency = Value
            End Set
        End Property
        Public Property AlcoholType() As AlcoholTypes
            Get
                Return enAlcoholType
            End Get
            Set(ByVal Value As AlcoholTypes)
                enAlcoholType = Value
            End Set
        End Property

        Public Property AlcoholPackaging() As AlcoholPackagingTypes
            Get
                Return enAlcoholPackaging
            End Get
            Set(ByVal Value As AlcoholPackagingTypes)
                enAlcoholPackaging = Value
            End Set
        End Property

        ''' <summary>
        ''' Volume is a Decimal with no unit field of its own, defaulting to 0.
        ''' </summary>
        Public Property AlcoholVolume() As Decimal
            Get
                Return dAlcoholVolume
            End Get
            Set(ByVal Value As Decimal)
                dAlcoholVolume = Value
            End Set
        End Property
        Public Property AlcoholPackageCount() As Integer
            Get
                Return iAlcoholPackageCount
            End Get
            Set(ByVal Value As Integer)
                iAlcoholPackageCount = Value
            End Set
        End Property
        Public Property Description() As String
            Get
                Return strDescription
            End Get
            Set(ByVal Value As String)
                strDescription = Value
            End Set
        End Property

        ''' <summary>
        ''' DescriptionDim and DescriptionWeight are free texts beside Description; none of them is
        ''' derived from the numeric dimension or weight fields.
        ''' </summary>
        Public Property DescriptionDim() As String
            Get
                Return strDescriptionDim
            End Get
            Set(ByVal Value As String)
                strDescriptionDim = Value
            End Set
        End Property
        Public Property DescriptionWeight() As String
            Get
                Return strDescriptionWeight
            End Get
            Set(ByVal Value As String)
                strDescriptionWeight = Value
            End Set
        End Property
        ''' <summary>
        ''' Typed with ShipRequest's nested enum, so this class depends on that type.
        ''' </summary>
        Public Property ReferenceCode() As ShipRequest.ReferenceCodes
            Get
                Return enReferenceCode
            End Get
            Set(ByVal Value As ShipRequest.ReferenceCodes)
                enReferenceCode = Value
            End Set
        End Property
        Public Property ReferenceValue() As String
            Get
                Return strReferenceValue
            End Get
            Set(ByVal Value As String)
                strReferenceValue = Value
            End Set
        End Property

        Public Property Oversize() As OversizeTypes
            Get
                Return enOversize
            End Get
            Set(ByVal Value As OversizeTypes)
                enOversize = Value
            End Set
        End Property
        ''' <summary>
        ''' CODFunds, CODCode, CODValue and CurrencyCode are independent fields; setting one never
        ''' sets the others, so a COD request needs each of them assigned.
        ''' </summary>
        Public Property CODFunds() As CODFundTypes
            Get
                Return enCODFunds
            End Get
            Set(ByVal Value As CODFundTypes)
                enCODFunds = Value
            End Set
        End Property
        Public Property CODCode() As CODCodes
            Get
                Return enCODCode
            End Get
            Set(ByVal Value As CODCodes)
                Me.enCODCode = Value
            End Set
        End Property
        ''' <summary>
        ''' The currency paired with CODValue starts empty, unlike DeclaredCurrency.
        ''' </summary>
        Public Property CurrencyCode() As String
            Get
                Return strCurrencyCode
            End Get
            Set(ByVal Value As String)
                strCurrencyCode = Value
            End Set
        End Property
        Public Property CODValue() As Decimal
            Get
                Return dCODValue
            End Get
            Set(ByVal Value As Decimal)
                dCODValue = Value
            End Set
        End Property

        ''' <summary>
        ''' The insured amount has its own currency, empty by default, separate from
        ''' DeclaredCurrency and CurrencyCode.
        ''' </summary>
        Public Property InsuredCurrencyCode() As String
            Get
                Return strInsuredCurrencyCode
            End Get
            Set(ByVal Value As String)
                strInsuredCurrencyCode = Value
            End Set
        End Property
        Public Property InsuredValue() As Decimal
            Get
                Return dInsuredValue
            End Get
            Set(ByVal Value As Decimal)
                dInsuredValue = Value
            End Set
        End Property
        Public Property AdditionalHandling() As Boolean
            Get
                Return bAdditionalHandling
            End Get
            Set(ByVal Value As Boolean)
                bAdditionalHandling = Value
            End Set
        End Property
        ''' <summary>
        ''' Only 1 to 3 are named, but an integer cast to this enum is stored unchecked.
        ''' </summary>
        Public Property DSISType() As DSISTypes
            Get
                Return enDSISType
            End Get
            Set(ByVal Value As DSISTypes)
                enDSISType = Value
            End Set
        End Property
        ''' <summary>
        ''' Backed by dDCISNumber, a Decimal that defaults to 0.
        ''' </summary>
        Public Property DSISNumber() As Decimal
            Get
                Return dDCISNumber
            End Get
            Set(ByVal Value As Decimal)
                dDCISNumber = Value
            End Set
        End Property

        ''' <summary>
        ''' ConfirmName and the phone parts below form the confirmation contact; each is stored
        ''' exactly as given.
        ''' </summary>
        Public Property ConfirmName() As String
            Get
                Return strConfirmName
            End Get
            Set(ByVal Value As String)
                strConfirmName = Value
            End Set
        End Property
        Public Property ConfirmPhone() As String
            Get
                Return strConfirmPhone
            End Get
            Set(ByVal Value As String)
                strConfirmPhone = Value
            End Set
        End Property

        Public Property ConfirmPhoneCountryCode() As String
            Get
                Return strConfirmPhoneCountryCode
            End Get
            Set(ByVal Value As String)
                strConfirmPhoneCountryCode = Value
            End Set
        End Property

        Public Property ConfirmDialNumber() As String
            Get
                Return strConfirmDialNumber
            End Get
            Set(ByVal Value As String)
                strConfirmDialNumber = Value
            End Set
        End Property

        Public Property ConfirmLineNumber() As String
            Get
                Return strConfirmLineNumber
            End Get
            Set(ByVal Value As String)
                strConfirmLineNumber = Value
            End Set
        End Property

        Public Property ConfirmExtension() As String
            Get
                Return strConfirmExtension
            End Get
            Set(ByVal Value As String)
                strConfirmExtension = Value
            End Set
        End Property
    End Class
End Namespace
