' Holds the result of one carrier shipping call as a single mutable object. It carries error and
' soft-error details, tracking and form identifiers, shipment-level charges, two parallel groups
' of rate figures (Discount* and List*), per-package rate lists, delivery and scan details, label
' and file bytes, and lists of closed reports. Each property is a plain get/set over a private
' backing field, with no validation, conversion, recalculation or change notification, so a
' property holds exactly what the filling code last stored. Clear resets each property's backing
' field so one instance can be reused for the next response, but arrays keep their reference and
' length and only have their contents zeroed. Nothing here checks one value against another, so
' totals, counts and list lengths stay consistent only if the filling code keeps them so.
Namespace Shipping.FedEx

	''' <summary>
	''' There is no constructor beyond the default one, so a new instance starts from the field
	''' initializers. Fields declared without an initializer (the dates, the arrays and WeightUnits)
	''' start at the .NET default for their type. The getters hand out live ArrayList and array
	''' references, so a caller that keeps one of them across a call to Clear sees that same list
	''' emptied or that same array zeroed.
	''' </summary>
	Public Class ShipResponse

		'######################################################################
		'	CHILD OBJECT ENUMERATIONS
		'	ShipResponse.SoftErrorTypes
		'	ShipResponse.WeightUnitTypes
		'######################################################################

#Region "CHILD OBJECT ENUMERATIONS"

		''' <summary>
		''' Category for the SoftErrorCode/SoftErrorMessage slot, which is kept apart from the plain
		''' ErrorCode/ErrorMessage pair. The members take implicit values 0 to 6 in declaration
		''' order, so WARNING is 0 and NONE is 6. Reordering or inserting members changes the
		''' integer behind any value that has already been stored or persisted as a number.
		''' </summary>
		Enum SoftErrorTypes
			WARNING
			INFORMATIONAL
			SHIPPING_WARNING
			SHIPPING_INFO
			URSA_HARD
			URSA_SOFT
			NONE		' Not a server value. Used when an error doesn't have a type.
		End Enum

		''' <summary>
		''' KGS has the value 0 and LBS has the value 1. Because KGS is the zero member, it is what
		''' an uninitialised field of this type holds.
		''' </summary>
		Enum WeightUnitTypes
			KGS
			LBS
		End Enum

		''' <summary>
		''' Element type of the RelationshipGroupType array, laid out as in the table further down.
		''' ExpressMPS has the value 0, so when Clear runs Array.Clear over that array, each entry
		''' becomes ExpressMPS rather than any kind of empty marker.
		''' </summary>
		Enum RelationshipTypes
			ExpressMPS
			ExpressReference
			GroundPO
			GroundCustomerReference
			GroundInvoiceNumber
			GroundShipmentID
		End Enum

#End Region

		'######################################################################
		'	GENERAL SHIPDOCUMENT PROPERTIES 
		'	Get/Set methods
		'	We will keep these public for now, but should make them SEs and/or
		'	private in the future so that we can control setting the values and/or
		'	screening out certain characters.
		'######################################################################

#Region "GENERAL SHIPDOCUMENT PROPERTIES"

#Region "STANDARD HEADER PROPERTIES"

		''' <summary>
		''' The header strings start as "" and Clear writes "" back to them. The setter still stores
		''' Nothing if it is given Nothing, so readers cannot assume the value is non-Nothing.
		''' Testing with String.IsNullOrEmpty covers both cases when checking for "no error".
		''' </summary>
		Private strErrorCode As String = ""
        Public Property ErrorCode() As String
            Get
                Return strErrorCode
            End Get
            Set(ByVal Value As String)
                strErrorCode = Value
            End Set
        End Property

		Private strErrorMessage As String = ""
        Public Property ErrorMessage() As String
            Get
                Return strErrorMessage
            End Get
            Set(ByVal Value As String)
                strErrorMessage = Value
            End Set
        End Property

		''' <summary>
		''' Explicitly initialised to NONE rather than left at the zero member WARNING, and Clear
		''' restores NONE. A new instance and a cleared one therefore both report NONE when no soft
		''' error has been stored.
		''' </summary>
		Private enSoftErrorType As ShipResponse.SoftErrorTypes = SoftErrorTypes.NONE
        Public Property SoftErrorType() As ShipResponse.SoftErrorTypes
            Get
                Return enSoftErrorType
            End Get
            Set(ByVal Value As ShipResponse.SoftErrorTypes)
                enSoftErrorType = Value
            End Set
        End Property

		''' <summary>
		''' Together with SoftErrorMessage and SoftErrorType, this field forms a second error slot
		''' that is fully independent of ErrorCode. Nothing ties the three soft fields together, so
		''' storing a code without a type leaves the type at NONE, and storing a type leaves the
		''' code at "".
		''' </summary>
		Private strSoftErrorCode As String = ""
        Public Property SoftErrorCode() As String
            Get
                Return strSoftErrorCode
            End Get
            Set(ByVal Value As String)
                strSoftErrorCode = Value
            End Set
        End Property

		Private strSoftErrorMessage As String = ""
        Public Property SoftErrorMessage() As String
            Get
                Return strSoftErrorMessage
            End Get
            Set(ByVal Value As String)
                strSoftErrorMessage = Value
            End Set
        End Property

		Private strCustID As String = ""
		Public Property CustomerID() As String
			Get
				Return strCustID
			End Get
			Set(ByVal Value As String)
				strCustID = Value
			End Set
		End Property

		''' <summary>
		''' Stored as Int32, so a meter value with leading zeros loses them: "00123" reads back as
		''' 123. Values above Int32.MaxValue cannot be held at all. Zero is both the starting value
		''' and the value Clear writes back, so 0 also means "not set".
		''' </summary>
		Private iMeterNumber As Int32 = 0
		Public Property MeterNumber() As Int32
			Get
				Return iMeterNumber
			End Get
			Set(ByVal Value As Int32)
				iMeterNumber = Value
			End Set
		End Property

#End Region

#Region "STANDARD SHIPPING PROPERTIES"

		''' <summary>
		''' The identifier strings in this region are stored exactly as given, with no trimming,
		''' length check or format check, and Clear resets each of them to "".
		''' </summary>
		Private strTrackingNumber As String = ""
        Public Property TrackingNumber() As String
            Get
                Return strTrackingNumber
            End Get
            Set(ByVal Value As String)
                strTrackingNumber = Value
            End Set
        End Property

		Private strCarrierCode As String = ""
        Public Property CarrierCode() As String
            Get
                Return strCarrierCode
            End Get
            Set(ByVal Value As String)
                strCarrierCode = Value
            End Set
        End Property


		''' <summary>
		''' FormID, CODReturnFormID and MasterFormID sit beside their tracking numbers, but the
		''' class never pairs them or checks them against each other. A tracking number can be set
		''' while its form ID is still "", and the reverse.
		''' </summary>
		Private strFormID As String = ""
        Public Property FormID() As String
            Get
                Return strFormID
            End Get
            Set(ByVal Value As String)
                strFormID = Value
            End Set
        End Property

		''' <summary>
		''' The COD return values form their own set, alongside the outbound tracking number, form
		''' ID, label and service commitment. Clear resets the outbound set and the COD return set
		''' together.
		''' </summary>
		Private strCODReturnTrackingNumber As String = ""
        Public Property CODReturnTrackingNumber() As String
            Get
                Return strCODReturnTrackingNumber
            End Get
            Set(ByVal Value As String)
                strCODReturnTrackingNumber = Value
            End Set
        End Property


		Private strCODReturnFormID As String = ""
        Public Property CODReturnFormID() As String
            Get
                Return strCODReturnFormID
            End Get
            Set(ByVal Value As String)
                strCODReturnFormID = Value
            End Set
        End Property


		''' <summary>
		''' Nothing copies TrackingNumber into MasterTrackingNumber or the reverse. Either one can
		''' be empty while the other is set, and readers have to handle both cases.
		''' </summary>
		Private strMasterTrackingNumber As String = ""
        Public Property MasterTrackingNumber() As String
            Get
                Return strMasterTrackingNumber
            End Get
            Set(ByVal Value As String)
                strMasterTrackingNumber = Value
            End Set
        End Property

		Private strMasterFormID As String = ""
        Public Property MasterFormID() As String
            Get
                Return strMasterFormID
            End Get
            Set(ByVal Value As String)
                strMasterFormID = Value
            End Set
        End Property

		Private strServiceTypeDesc As String = ""
        Public Property ServiceTypeDesc() As String
            Get
                Return strServiceTypeDesc
            End Get
            Set(ByVal Value As String)
                strServiceTypeDesc = Value
            End Set
        End Property

		Private strPackagingDesc As String = ""
        Public Property PackagingDesc() As String
            Get
                Return strPackagingDesc
            End Get
            Set(ByVal Value As String)
                strPackagingDesc = Value
            End Set
        End Property

		''' <summary>
		''' Boolean flags start as False and Clear writes False back. A False value therefore cannot
		''' tell "not returned" apart from "returned as false".
		''' </summary>
		Private bDimWeightUsed As Boolean = False	' All rates
        Public Property DimWeightUsed() As Boolean
            Get
                Return bDimWeightUsed
            End Get
            Set(ByVal Value As Boolean)
                bDimWeightUsed = Value
            End Set
        End Property

		Private bOversize As Boolean = False		' SmartPost Rates Only
        Public Property Oversize() As Boolean
            Get
                Return bOversize
            End Get
            Set(ByVal Value As Boolean)
                bOversize = Value
            End Set
        End Property

		Private strRateScale As String = ""
        Public Property RateScale() As String
            Get
                Return strRateScale
            End Get
            Set(ByVal Value As String)
                strRateScale = Value
            End Set
        End Property

		Private strRateZone As String = ""
        Public Property RateZone() As String
            Get
                Return strRateZone
            End Get
            Set(ByVal Value As String)
                strRateZone = Value
            End Set
        End Property

		Private strCurrencyCode As String = ""
        Public Property CurrencyCode() As String
            Get
                Return strCurrencyCode
            End Get
            Set(ByVal Value As String)
                strCurrencyCode = Value
            End Set
        End Property

		''' <summary>
		''' The starting value and the reset value are both 0, so a zero billed weight means either
		''' a real weight of zero or a weight that was never filled in. Per-package weights are kept
		''' separately in the RatedBilledWeight list and are not summed into this field.
		''' </summary>
		Private dBilledWeight As Decimal = 0	' All rates
        Public Property BilledWeight() As Decimal
            Get
                Return dBilledWeight
            End Get
            Set(ByVal Value As Decimal)
                dBilledWeight = Value
            End Set
        End Property

		''' <summary>
		''' A separate field from ShipID further down, with a different starting value: "" here and
		''' "0" there. Clear resets both fields to "".
		''' </summary>
		Private strShipmentID As String = ""	' SmartPost Rates Only
        Public Property ShipmentID() As String
            Get
                Return strShipmentID
            End Get
            Set(ByVal Value As String)
                strShipmentID = Value
            End Set
        End Property

#End Region

#Region "SHIPPING: RATES SECTION"

		''' <summary>
		''' StatusCode and StatusDesc are free text. No enum or lookup restricts what they may hold,
		''' and nothing keeps the description in step with the code.
		''' </summary>
		Private strStatusCode As String = ""
        Public Property StatusCode() As String
            Get
                Return strStatusCode
            End Get
            Set(ByVal Value As String)
                strStatusCode = Value
            End Set
        End Property

		Private strStatusDesc As String = ""
        Public Property StatusDesc() As String
            Get
                Return strStatusDesc
            End Get
            Set(ByVal Value As String)
                strStatusDesc = Value
            End Set
        End Property

		''' <summary>
		''' The shipment-level charges (trans, service, handling and total) each have their own
		''' independent setter, and TotalCharges is never recomputed. For example, setting
		''' TransCharges = 10 and HandlingCharges = 2 on a new or cleared instance leaves
		''' TotalCharges at 0 until it is set directly.
		''' </summary>
		Private dTransCharges As Decimal = 0			' All VERSIONS --> Get Charges
        Public Property TransCharges() As Decimal
            Get
                Return dTransCharges
            End Get
            Set(ByVal Value As Decimal)
                dTransCharges = Value
            End Set
        End Property

		Private dServiceCharges As Decimal = 0		' Rate Version ONLY  ---> Get Charges
        Public Property ServiceCharges() As Decimal
            Get
                Return dServiceCharges
            End Get
            Set(ByVal Value As Decimal)
                dServiceCharges = Value
            End Set
        End Property

		Private dHandlingCharges As Decimal = 0			' All VERSIONS --> Get Charges
        Public Property HandlingCharges() As Decimal
            Get
                Return dHandlingCharges
            End Get
            Set(ByVal Value As Decimal)
                dHandlingCharges = Value
            End Set
        End Property

		Private dTotalCharges As Decimal = 0			' All VERSIONS --> Get Charges
        Public Property TotalCharges() As Decimal
            Get
                Return dTotalCharges
            End Get
            Set(ByVal Value As Decimal)
                dTotalCharges = Value
            End Set
        End Property

		''' <summary>
		''' Held as a whole Int32 with 0 as the starting value and the reset value, so a zero-day
		''' result and "not set" look the same.
		''' </summary>
		Private iDaysToDelivery As Int32 = 0			' Rate Version ONLY  ---> Other Services --> Possible future ver. --> May need to be made unique for other Services
        Public Property DaysToDelivery() As Int32
            Get
                Return iDaysToDelivery
            End Get
            Set(ByVal Value As Int32)
                iDaysToDelivery = Value
            End Set
        End Property

		''' <summary>
		''' Kept as a string rather than a Date or TimeSpan, so no parsing, validation or time-zone
		''' handling happens here. Callers that need a time must convert it themselves.
		''' </summary>
		Private strDeliveryTime As String = ""			' Rate Version ONLY  ---> Other Services --> Possible future ver. --> May need to be made unique for other Services
        Public Property DeliveryTime() As String
            Get
                Return strDeliveryTime
            End Get
            Set(ByVal Value As String)
                strDeliveryTime = Value
            End Set
        End Property


#Region "RATED PACKAGE SECTION"

		''' <summary>
		''' The Rated* lists are untyped ArrayLists, each created empty along with the instance. The
		''' getter returns the live list, so items added through the getter land directly in this
		''' object's list. Elements come back as Object and have to be cast on read, because nothing
		''' here limits them to Decimal.
		''' </summary>
		Private alRatedTransCharges As New ArrayList		' All VERSIONS	--> --> RATED PACKAGE
        Public Property RatedTransCharges() As ArrayList
            Get
                Return alRatedTransCharges
            End Get
            Set(ByVal Value As ArrayList)
                alRatedTransCharges = Value
            End Set
        End Property

        ''' <summary>
        ''' The five Rated lists are separate objects. No code here keeps them the same length or in
        ''' the same package order, so callers that read them side by side by index must fill them
        ''' in step.
        ''' </summary>
        Private alRatedServiceCharges As New ArrayList		' Rate Version ONLY --> RATED PACKAGE
        Public Property RatedServiceCharges() As ArrayList
            Get
                Return alRatedServiceCharges
            End Get
            Set(ByVal Value As ArrayList)
                alRatedServiceCharges = Value
            End Set
        End Property

        Private alRatedHandlingCharges As New ArrayList		' All VERSIONS	--> --> RATED PACKAGE
        Public Property RatedHandlingCharges() As ArrayList
            Get
                Return alRatedHandlingCharges
            End Get
            Set(ByVal Value As ArrayList)
                alRatedHandlingCharges = Value
            End Set
        End Property

        Private alRatedTotalCharges As New ArrayList		' All VERSIONS	--> --> RATED PACKAGE
        Public Property RatedTotalCharges() As ArrayList
            Get
                Return alRatedTotalCharges
            End Get
            Set(ByVal Value As ArrayList)
                alRatedTotalCharges = Value
            End Set
        End Property

        ''' <summary>
        ''' The setter stores whatever reference it is given, either a caller's own ArrayList or
        ''' Nothing. If it is the caller's list, Clear empties that list too. Clear checks each
        ''' Rated list for Nothing before clearing it, so a Nothing here does not make Clear throw.
        ''' </summary>
        Private alRatedBilledWeight As New ArrayList
        Public Property RatedBilledWeight() As ArrayList
            Get
                Return alRatedBilledWeight
            End Get
            Set(ByVal Value As ArrayList)
                alRatedBilledWeight = Value
            End Set
        End Property

#End Region


#Region "SERVICE RATES ACCESSED USING DISCOUNT RATE OBJECT"

		''' <summary>
		''' Declared in the discount region but has no List* twin. Clear resets it to 0 at the start
		''' of its rates block, together with the discount fields.
		''' </summary>
		Private dDimWeight As Decimal = 0				' --> Get Charges
        Public Property DimWeight() As Decimal
            Get
                Return dDimWeight
            End Get
            Set(ByVal Value As Decimal)
                dDimWeight = Value
            End Set
        End Property

		''' <summary>
		''' The Discount* properties mirror the List* properties below, name for name, and each pair
		''' holds the same charge heading taken from the two rate objects. No code here derives one
		''' group from the other, and none checks that a total equals the sum of its parts.
		''' </summary>
		Private dDiscountBase As Decimal = 0
        Public Property DiscountBase() As Decimal
            Get
                Return dDiscountBase
            End Get
            Set(ByVal Value As Decimal)
                dDiscountBase = Value
            End Set
        End Property

		Private dDiscountTotalDiscount As Decimal = 0
        Public Property DiscountTotalDiscount() As Decimal
            Get
                Return dDiscountTotalDiscount
            End Get
            Set(ByVal Value As Decimal)
                dDiscountTotalDiscount = Value
            End Set
        End Property

		Private dDiscountCOD As Decimal = 0
        Public Property DiscountCOD() As Decimal
            Get
                Return dDiscountCOD
            End Get
            Set(ByVal Value As Decimal)
                dDiscountCOD = Value
            End Set
        End Property

		Private dDiscountSaturdayPickup As Decimal = 0
        Public Property DiscountSaturdayPickup() As Decimal
            Get
                Return dDiscountSaturdayPickup
            End Get
            Set(ByVal Value As Decimal)
                dDiscountSaturdayPickup = Value
            End Set
        End Property

		Private dDiscountDeclaredValue As Decimal = 0
        Public Property DiscountDeclaredValue() As Decimal
            Get
                Return dDiscountDeclaredValue
            End Get
            Set(ByVal Value As Decimal)
                dDiscountDeclaredValue = Value
            End Set
        End Property

		Private dDiscountAOD As Decimal = 0
        Public Property DiscountAOD() As Decimal
            Get
                Return dDiscountAOD
            End Get
            Set(ByVal Value As Decimal)
                dDiscountAOD = Value
            End Set
        End Property

		Private dDiscountApptDelivery As Decimal = 0
        Public Property DiscountApptDelivery() As Decimal
            Get
                Return dDiscountApptDelivery
            End Get
            Set(ByVal Value As Decimal)
                dDiscountApptDelivery = Value
            End Set
        End Property

		Private dDiscountAutoPOD As Decimal = 0
        Public Property DiscountAutoPOD() As Decimal
            Get
                Return dDiscountAutoPOD
            End Get
            Set(ByVal Value As Decimal)
                dDiscountAutoPOD = Value
            End Set
        End Property

		Private dDiscountHomeDelivery As Decimal = 0
        Public Property DiscountHomeDelivery() As Decimal
            Get
                Return dDiscountHomeDelivery
            End Get
            Set(ByVal Value As Decimal)
                dDiscountHomeDelivery = Value
            End Set
        End Property

		Private dDiscountCertainDate As Decimal = 0
        Public Property DiscountCertainDate() As Decimal
            Get
                Return dDiscountCertainDate
            End Get
            Set(ByVal Value As Decimal)
                dDiscountCertainDate = Value
            End Set
        End Property

		Private dDiscountEvening As Decimal = 0
        Public Property DiscountEvening() As Decimal
            Get
                Return dDiscountEvening
            End Get
            Set(ByVal Value As Decimal)
                dDiscountEvening = Value
            End Set
        End Property

		Private dDiscountSignature As Decimal = 0
        Public Property DiscountSignature() As Decimal
            Get
                Return dDiscountSignature
            End Get
            Set(ByVal Value As Decimal)
                dDiscountSignature = Value
            End Set
        End Property

		Private dDiscountNonStandardContainer As Decimal = 0
        Public Property DiscountNonStandardContainer() As Decimal
            Get
                Return dDiscountNonStandardContainer
            End Get
            Set(ByVal Value As Decimal)
                dDiscountNonStandardContainer = Value
            End Set
        End Property

		Private dDiscountHazardousMaterials As Decimal = 0
        Public Property DiscountHazardousMaterials() As Decimal
            Get
                Return dDiscountHazardousMaterials
            End Get
            Set(ByVal Value As Decimal)
                dDiscountHazardousMaterials = Value
            End Set
        End Property

		Private dDiscountResidential As Decimal = 0
        Public Property DiscountResidential() As Decimal
            Get
                Return dDiscountResidential
            End Get
            Set(ByVal Value As Decimal)
                dDiscountResidential = Value
            End Set
        End Property

		Private dDiscountVAT As Decimal = 0
        Public Property DiscountVAT() As Decimal
            Get
                Return dDiscountVAT
            End Get
            Set(ByVal Value As Decimal)
                dDiscountVAT = Value
            End Set
        End Property

		Private dDiscountHSTSurcharge As Decimal = 0
        Public Property DiscountHSTSurcharge() As Decimal
            Get
                Return dDiscountHSTSurcharge
            End Get
            Set(ByVal Value As Decimal)
                dDiscountHSTSurcharge = Value
            End Set
        End Property

		Private dDiscountGSTSurcharge As Decimal = 0
        Public Property DiscountGSTSurcharge() As Decimal
            Get
                Return dDiscountGSTSurcharge
            End Get
            Set(ByVal Value As Decimal)
                dDiscountGSTSurcharge = Value
            End Set
        End Property

		Private dDiscountPSTSurcharge As Decimal = 0
        Public Property DiscountPSTSurcharge() As Decimal
            Get
                Return dDiscountPSTSurcharge
            End Get
            Set(ByVal Value As Decimal)
                dDiscountPSTSurcharge = Value
            End Set
        End Property

		Private dDiscountSaturday As Decimal = 0
        Public Property DiscountSaturday() As Decimal
            Get
                Return dDiscountSaturday
            End Get
            Set(ByVal Value As Decimal)
                dDiscountSaturday = Value
            End Set
        End Property

		Private dDiscountDangerousGoods As Decimal = 0
        Public Property DiscountDangerousGoods() As Decimal
            Get
                Return dDiscountDangerousGoods
            End Get
            Set(ByVal Value As Decimal)
                dDiscountDangerousGoods = Value
            End Set
        End Property

		Private dDiscountOutOfPickupArea As Decimal = 0
        Public Property DiscountOutOfPickupArea() As Decimal
            Get
                Return dDiscountOutOfPickupArea
            End Get
            Set(ByVal Value As Decimal)
                dDiscountOutOfPickupArea = Value
            End Set
        End Property

		Private dDiscountOutOfDeliveryArea As Decimal = 0
        Public Property DiscountOutOfDeliveryArea() As Decimal
            Get
                Return dDiscountOutOfDeliveryArea
            End Get
            Set(ByVal Value As Decimal)
                dDiscountOutOfDeliveryArea = Value
            End Set
        End Property

		Private dDiscountInsidePickup As Decimal = 0
        Public Property DiscountInsidePickup() As Decimal
            Get
                Return dDiscountInsidePickup
            End Get
            Set(ByVal Value As Decimal)
                dDiscountInsidePickup = Value
            End Set
        End Property

		Private dDiscountInsideDelivery As Decimal = 0
        Public Property DiscountInsideDelivery() As Decimal
            Get
                Return dDiscountInsideDelivery
            End Get
            Set(ByVal Value As Decimal)
                dDiscountInsideDelivery = Value
            End Set
        End Property

		Private dDiscountPriorityAlert As Decimal = 0
        Public Property DiscountPriorityAlert() As Decimal
            Get
                Return dDiscountPriorityAlert
            End Get
            Set(ByVal Value As Decimal)
                dDiscountPriorityAlert = Value
            End Set
        End Property

		Private dDiscountDeliveryArea As Decimal = 0
        Public Property DiscountDeliveryArea() As Decimal
            Get
                Return dDiscountDeliveryArea
            End Get
            Set(ByVal Value As Decimal)
                dDiscountDeliveryArea = Value
            End Set
        End Property

		Private dDiscountFuel As Decimal = 0
        Public Property DiscountFuel() As Decimal
            Get
                Return dDiscountFuel
            End Get
            Set(ByVal Value As Decimal)
                dDiscountFuel = Value
            End Set
        End Property

		Private dDiscountFICE As Decimal = 0
        Public Property DiscountFICE() As Decimal
            Get
                Return dDiscountFICE
            End Get
            Set(ByVal Value As Decimal)
                dDiscountFICE = Value
            End Set
        End Property

		Private dDiscountOffshore As Decimal = 0
        Public Property DiscountOffshore() As Decimal
            Get
                Return dDiscountOffshore
            End Get
            Set(ByVal Value As Decimal)
                dDiscountOffshore = Value
            End Set
        End Property

		Private dDiscountOther As Decimal = 0
        Public Property DiscountOther() As Decimal
            Get
                Return dDiscountOther
            End Get
            Set(ByVal Value As Decimal)
                dDiscountOther = Value
            End Set
        End Property

		''' <summary>
		''' Stored as given and never summed from the individual surcharge properties above it. If
		''' those properties change after this one is set, the two can disagree.
		''' </summary>
		Private dDiscountTotalSurcharge As Decimal = 0
        Public Property DiscountTotalSurcharge() As Decimal
            Get
                Return dDiscountTotalSurcharge
            End Get
            Set(ByVal Value As Decimal)
                dDiscountTotalSurcharge = Value
            End Set
        End Property

		Private dDiscountNetCharge As Decimal = 0
        Public Property DiscountNetCharge() As Decimal
            Get
                Return dDiscountNetCharge
            End Get
            Set(ByVal Value As Decimal)
                dDiscountNetCharge = Value
            End Set
        End Property

		Private dDiscountShipmentNetCharge As Decimal = 0	' SmartPost Version Only
        Public Property DiscountShipmentNetCharge() As Decimal
            Get
                Return dDiscountShipmentNetCharge
            End Get
            Set(ByVal Value As Decimal)
                dDiscountShipmentNetCharge = Value
            End Set
        End Property

		''' <summary>
		''' Rebate is kept as its own figure, not folded into DiscountNetCharge. Its sign is
		''' whatever the filling code stored.
		''' </summary>
		Private dDiscountTotalRebate As Decimal = 0
        Public Property DiscountTotalRebate() As Decimal
            Get
                Return dDiscountTotalRebate
            End Get
            Set(ByVal Value As Decimal)
                dDiscountTotalRebate = Value
            End Set
        End Property

#End Region


#Region "SERVICE RATES ACCESSED USING LIST RATE OBJECT"

		''' <summary>
		''' The list-rate group has the same shape as the discount group and the same lack of
		''' cross-checks. Clear resets the list group directly after the discount group, so after
		''' Clear both groups read 0 throughout.
		''' </summary>
		Private dListBase As Decimal = 0
        Public Property ListBase() As Decimal
            Get
                Return dListBase
            End Get
            Set(ByVal Value As Decimal)
                dListBase = Value
            End Set
        End Property

		Private dListTotalDiscount As Decimal = 0
        Public Property ListTotalDiscount() As Decimal
            Get
                Return dListTotalDiscount
            End Get
            Set(ByVal Value As Decimal)
                dListTotalDiscount = Value
            End Set
        End Property

		Private dListCOD As Decimal = 0
        Public Property ListCOD() As Decimal
            Get
                Return dListCOD
            End Get
            Set(ByVal Value As Decimal)
                dListCOD = Value
            End Set
        End Property

		Private dListSaturdayPickup As Decimal = 0
        Public Property ListSaturdayPickup() As Decimal
            Get
                Return dListSaturdayPickup
            End Get
            Set(ByVal Value As Decimal)
                dListSaturdayPickup = Value
            End Set
        End Property

		Private dListDeclaredValue As Decimal = 0
        Public Property ListDeclaredValue() As Decimal
            Get
                Return dListDeclaredValue
            End Get
            Set(ByVal Value As Decimal)
                dListDeclaredValue = Value
            End Set
        End Property

		Private dListAOD As Decimal = 0
        Public Property ListAOD() As Decimal
            Get
                Return dListAOD
            End Get
            Set(ByVal Value As Decimal)
                dListAOD = Value
            End Set
        End Property

		Private dListApptDelivery As Decimal = 0
        Public Property ListApptDelivery() As Decimal
            Get
                Return dListApptDelivery
            End Get
            Set(ByVal Value As Decimal)
                dListApptDelivery = Value
            End Set
        End Property

		Private dListAutoPOD As Decimal = 0
        Public Property ListAutoPOD() As Decimal
            Get
                Return dListAutoPOD
            End Get
            Set(ByVal Value As Decimal)
                dListAutoPOD = Value
            End Set
        End Property

		Private dListHomeDelivery As Decimal = 0
        Public Property ListHomeDelivery() As Decimal
            Get
                Return dListHomeDelivery
            End Get
            Set(ByVal Value As Decimal)
                dListHomeDelivery = Value
            End Set
        End Property

		Private dListCertainDate As Decimal = 0
        Public Property ListCertainDate() As Decimal
            Get
                Return dListCertainDate
            End Get
            Set(ByVal Value As Decimal)
                dListCertainDate = Value
            End Set
        End Property

		Private dListEvening As Decimal = 0
        Public Property ListEvening() As Decimal
            Get
                Return dListEvening
            End Get
            Set(ByVal Value As Decimal)
                dListEvening = Value
            End Set
        End Property

		Private dListSignature As Decimal = 0
        Public Property ListSignature() As Decimal
            Get
                Return dListSignature
            End Get
            Set(ByVal Value As Decimal)
                dListSignature = Value
            End Set
        End Property

		Private dListNonStandardContainer As Decimal = 0
        Public Property ListNonStandardContainer() As Decimal
            Get
                Return dListNonStandardContainer
            End Get
            Set(ByVal Value As Decimal)
                dListNonStandardContainer = Value
            End Set
        End Property

		Private dListHazardousMaterials As Decimal = 0
        Public Property ListHazardousMaterials() As Decimal
            Get
                Return dListHazardousMaterials
            End Get
            Set(ByVal Value As Decimal)
                dListHazardousMaterials = Value
            End Set
        End Property

		Private dListResidential As Decimal = 0
        Public Property ListResidential() As Decimal
            Get
                Return dListResidential
            End Get
            Set(ByVal Value As Decimal)
                dListResidential = Value
            End Set
        End Property

		Private dListVAT As Decimal = 0
        Public Property ListVAT() As Decimal
            Get
                Return dListVAT
            End Get
            Set(ByVal Value As Decimal)
                dListVAT = Value
            End Set
        End Property

		Private dListHSTSurcharge As Decimal = 0
        Public Property ListHSTSurcharge() As Decimal
            Get
                Return dListHSTSurcharge
            End Get
            Set(ByVal Value As Decimal)
                dListHSTSurcharge = Value
            End Set
        End Property

		Private dListGSTSurcharge As Decimal = 0
        Public Property ListGSTSurcharge() As Decimal
            Get
                Return dListGSTSurcharge
            End Get
            Set(ByVal Value As Decimal)
                dListGSTSurcharge = Value
            End Set
        End Property

		Private dListPSTSurcharge As Decimal = 0
        Public Property ListPSTSurcharge() As Decimal
            Get
                Return dListPSTSurcharge
            End Get
            Set(ByVal Value As Decimal)
                dListPSTSurcharge = Value
            End Set
        End Property

		Private dListSaturday As Decimal = 0
        Public Property ListSaturday() As Decimal
            Get
                Return dListSaturday
            End Get
            Set(ByVal Value As Decimal)
                dListSaturday = Value
            End Set
        End Property

		Private dListDangerousGoods As Decimal = 0
        Public Property ListDangerousGoods() As Decimal
            Get
                Return dListDangerousGoods
            End Get
            Set(ByVal Value As Decimal)
                dListDangerousGoods = Value
            End Set
        End Property

		Private dListOutOfPickupArea As Decimal = 0
        Public Property ListOutOfPickupArea() As Decimal
            Get
                Return dListOutOfPickupArea
            End Get
            Set(ByVal Value As Decimal)
                dListOutOfPickupArea = Value
            End Set
        End Property

		Private dListOutOfDeliveryArea As Decimal = 0
        Public Property ListOutOfDeliveryArea() As Decimal
            Get
                Return dListOutOfDeliveryArea
            End Get
            Set(ByVal Value As Decimal)
                dListOutOfDeliveryArea = Value
            End Set
        End Property

		Private dListInsidePickup As Decimal = 0
        Public Property ListInsidePickup() As Decimal
            Get
                Return dListInsidePickup
            End Get
            Set(ByVal Value As Decimal)
                dListInsidePickup = Value
            End Set
        End Property

		Private dListInsideDelivery As Decimal = 0
        Public Property ListInsideDelivery() As Decimal
            Get
                Return dListInsideDelivery
            End Get
            Set(ByVal Value As Decimal)
                dListInsideDelivery = Value
            End Set
        End Property

		Private dListPriorityAlert As Decimal = 0
        Public Property ListPriorityAlert() As Decimal
            Get
                Return dListPriorityAlert
            End Get
            Set(ByVal Value As Decimal)
                dListPriorityAlert = Value
            End Set
        End Property

		Private dListDeliveryArea As Decimal = 0
        Public Property ListDeliveryArea() As Decimal
            Get
                Return dListDeliveryArea
            End Get
            Set(ByVal Value As Decimal)
                dListDeliveryArea = Value
            End Set
        End Property

		Private dListFuel As Decimal = 0
        Public Property ListFuel() As Decimal
            Get
                Return dListFuel
            End Get
            Set(ByVal Value As Decimal)
                dListFuel = Value
            End Set
        End Property

		Private dListFICE As Decimal = 0
        Public Property ListFICE() As Decimal
            Get
                Return dListFICE
            End Get
            Set(ByVal Value As Decimal)
                dListFICE = Value
            End Set
        End Property

		Private dListOffshore As Decimal = 0
        Public Property ListOffshore() As Decimal
            Get
                Return dListOffshore
            End Get
            Set(ByVal Value As Decimal)
                dListOffshore = Value
            End Set
        End Property

		Private dListOther As Decimal = 0
        Public Property ListOther() As Decimal
            Get
                Return dListOther
            End Get
            Set(ByVal Value As Decimal)
                dListOther = Value
            End Set
        End Property

		''' <summary>
		''' Like its discount twin, this total is stored as given rather than computed from the
		''' List* surcharges above.
		''' </summary>
		Private dListTotalSurcharge As Decimal = 0
        Public Property ListTotalSurcharge() As Decimal
            Get
                Return dListTotalSurcharge
            End Get
            Set(ByVal Value As Decimal)
                dListTotalSurcharge = Value
            End Set
        End Property

		Private dListNetCharge As Decimal = 0
        Public Property ListNetCharge() As Decimal
            Get
                Return dListNetCharge
            End Get
            Set(ByVal Value As Decimal)
                dListNetCharge = Value
            End Set
        End Property

		Private dListShipmentNetCharge As Decimal = 0		' SmartPost Version Only
        Public Property ListShipmentNetCharge() As Decimal
            Get
                Return dListShipmentNetCharge
            End Get
            Set(ByVal Value As Decimal)
                dListShipmentNetCharge = Value
            End Set
        End Property

		''' <summary>
		''' Last member of the list-rate group. The single shipment-level figures that follow have
		''' no discount/list pairing.
		''' </summary>
		Private dListTotalRebate As Decimal = 0
        Public Property ListTotalRebate() As Decimal
            Get
                Return dListTotalRebate
            End Get
            Set(ByVal Value As Decimal)
                dListTotalRebate = Value
            End Set
        End Property

#End Region

		''' <summary>
		''' A single stored figure. It is not computed here from ListNetCharge and
		''' DiscountNetCharge, and it does not change when either of them changes.
		''' </summary>
		Private dEffectiveNetDiscount As Decimal = 0					' All VERSIONS --> Get Charges
        Public Property EffectiveNetDiscount() As Decimal
            Get
                Return dEffectiveNetDiscount
            End Get
            Set(ByVal Value As Decimal)
                dEffectiveNetDiscount = Value
            End Set
        End Property

		''' <summary>
		''' Has no List* or Discount* twin. It starts at 0 and is reset to 0 together with the other
		''' shipment-level charges.
		''' </summary>
		Private dMTWNetCharge As Decimal = 0									' All VERSIONS --> Get Charges
        Public Property MTWNetCharge() As Decimal
            Get
                Return dMTWNetCharge
            End Get
            Set(ByVal Value As Decimal)
                dMTWNetCharge = Value
            End Set
        End Property

		''' <summary>
		''' Nothing in this class adds any variable handling charge into HandlingCharges or
		''' TotalCharges. Any such addition is made by the code that fills the object, and making it
		''' there as well as in a reader would count the charge twice.
		''' </summary>
		Private dVariableHandlingCharge As Decimal = 0			' May be added to Handling Charges if customer has a Variable Handling Charge assigned to their account	
        Public Property VariableHandlingCharge() As Decimal
            Get
                Return dVariableHandlingCharge
            End Get
            Set(ByVal Value As Decimal)
                dVariableHandlingCharge = Value
            End Set
        End Property

		Private dListVariableHandlingCharge As Decimal = 0					' May be added to Total Charge if customer has a Variable Handling Charge assigned to their account
        Public Property ListVariableHandlingCharge() As Decimal
            Get
                Return dListVariableHandlingCharge
            End Get
            Set(ByVal Value As Decimal)
                dListVariableHandlingCharge = Value
            End Set
        End Property

		''' <summary>
		''' TotalCustomerCharge and its List and Multiweight variants are plain stored totals. None
		''' of them is recalculated when the charges they are built from change.
		''' </summary>
		Private dTotalCustomerCharge As Decimal = 0								' May be added to Total Charge if customer has a Variable Handling Charge assigned to their account		
        Public Property TotalCustomerCharge() As Decimal
            Get
                Return dTotalCustomerCharge
            End Get
            Set(ByVal Value As Decimal)
                dTotalCustomerCharge = Value
            End Set
        End Property

		Private dListTotalCustomerCharge As Decimal = 0						' May be added to Total Net Charge if customer has a Variable Handling Charge assigned to their account		
        Public Property ListTotalCustomerCharge() As Decimal
            Get
                Return dListTotalCustomerCharge
            End Get
            Set(ByVal Value As Decimal)
                dListTotalCustomerCharge = Value
            End Set
        End Property

		''' <summary>
		''' The Multiweight pair is kept apart from VariableHandlingCharge and TotalCustomerCharge,
		''' and nothing copies values between the plain and Multiweight fields.
		''' </summary>
		Private dMultiweightVariableHandlingCharge As Decimal = 0			' May be added to Handling Charges if customer has a Variable Handling Charge assigned to their account	
        Public Property MultiweightVariableHandlingCharge() As Decimal
            Get
                Return dMultiweightVariableHandlingCharge
            End Get
            Set(ByVal Value As Decimal)
                dMultiweightVariableHandlingCharge = Value
            End Set
        End Property

		Private dMultiweightTotalCustomerCharge As Decimal = 0								' May be added to Total Charge if customer has a Variable Handling Charge assigned to their account		
        Public Property MultiweightTotalCustomerCharge() As Decimal
            Get
                Return dMultiweightTotalCustomerCharge
            End Get
            Set(ByVal Value As Decimal)
                dMultiweightTotalCustomerCharge = Value
            End Set
        End Property

		''' <summary>
		''' The collection amount is a Decimal, while the COD handling, service type, packaging and
		''' secured values beside it are free-text strings that are not checked against it.
		''' </summary>
		Private dCODCollectionAmount As Decimal = 0
        Public Property CODCollectionAmount() As Decimal
            Get
                Return dCODCollectionAmount
            End Get
            Set(ByVal Value As Decimal)
                dCODCollectionAmount = Value
            End Set
        End Property

		Private strCODHandling As String = ""
        Public Property CODHandling() As String
            Get
                Return strCODHandling
            End Get
            Set(ByVal Value As String)
                strCODHandling = Value
            End Set
        End Property

		Private strCODServiceTypeDescription As String = ""
        Public Property CODServiceTypeDescription() As String
            Get
                Return strCODServiceTypeDescription
            End Get
            Set(ByVal Value As String)
                strCODServiceTypeDescription = Value
            End Set
        End Property

		Private strCODPackagingDescription As String = ""
        Public Property CODPackagingDescription() As String
            Get
                Return strCODPackagingDescription
            End Get
            Set(ByVal Value As String)
                strCODPackagingDescription = Value
            End Set
        End Property

		Private strCODSecuredDescription As String = ""
        Public Property CODSecuredDescription() As String
            Get
                Return strCODSecuredDescription
            End Get
            Set(ByVal Value As String)
                strCODSecuredDescription = Value
            End Set
        End Property

#End Region


#Region "SHIPPING: DELIVERY SECTION"

		''' <summary>
		''' Routing, station and prefix values in the delivery section are opaque strings and are
		''' only stored and returned.
		''' </summary>
		Private strUrsaRoutingCode As String = ""			' Delivery Version Only
        Public Property UrsaRoutingCode() As String
            Get
                Return strUrsaRoutingCode
            End Get
            Set(ByVal Value As String)
                strUrsaRoutingCode = Value
            End Set
        End Property

		Private strServiceCommitment As String = ""
        Public Property ServiceCommitment() As String
            Get
                Return strServiceCommitment
            End Get
            Set(ByVal Value As String)
                strServiceCommitment = Value
            End Set
        End Property

		Private strDeliveryDay As String = ""
        Public Property DeliveryDay() As String
            Get
                Return strDeliveryDay
            End Get
            Set(ByVal Value As String)
                strDeliveryDay = Value
            End Set
        End Property

		Private strDestinationStationID As String = ""		' Delivery Version Only
        Public Property DestinationStationID() As String
            Get
                Return strDestinationStationID
            End Get
            Set(ByVal Value As String)
                strDestinationStationID = Value
            End Set
        End Property

		''' <summary>
		''' Date is a value type and cannot hold Nothing. With no initializer it starts at
		''' Date.MinValue, and Clear writes Date.MinValue back. Date.MinValue is therefore the "not
		''' set" marker for DeliveryDate, EstDeliveryDate, ShipDate and ReattemptDate.
		''' </summary>
		Private dtDeliveryDate As Date		' Need to set DeliveryDate = "00:00:00" for Ground Requests --> Set according to Delivery Days
        Public Property DeliveryDate() As Date
            Get
                Return dtDeliveryDate
            End Get
            Set(ByVal Value As Date)
                dtDeliveryDate = Value
            End Set
        End Property


		''' <summary>
		''' A separate field from DeliveryDate. Neither is filled from the other, so a response can
		''' carry one, both or neither.
		''' </summary>
		Private dtEstDeliveryDate As Date		' Need to set DeliveryDate = "00:00:00" for Ground Requests --> Set according to Delivery Days
        Public Property EstDeliveryDate() As Date
            Get
                Return dtEstDeliveryDate
            End Get
            Set(ByVal Value As Date)
                dtEstDeliveryDate = Value
            End Set
        End Property

		Private strCODReturnServiceCommitment As String = ""
        Public Property CODReturnServiceCommitment() As String
            Get
                Return strCODReturnServiceCommitment
            End Get
            Set(ByVal Value As String)
                strCODReturnServiceCommitment = Value
            End Set
        End Property

		Private strUrsaPrefixCode As String = ""			' Delivery Version Only
        Public Property UrsaPrefixCode() As String
            Get
                Return strUrsaPrefixCode
            End Get
            Set(ByVal Value As String)
                strUrsaPrefixCode = Value
            End Set
        End Property


		''' <summary>
		''' Kept as a string, so leading zeros in an account number survive, unlike MeterNumber.
		''' </summary>
		Private strFedExGroundAccountNumber As String = ""			' Delivery Version Only
        Public Property FedExGroundAccountNumber() As String
            Get
                Return strFedExGroundAccountNumber
            End Get
            Set(ByVal Value As String)
                strFedExGroundAccountNumber = Value
            End Set
        End Property

		''' <summary>
		''' ManifestOversize, AdditionalHandlingDetected and ManifestOtherOversize are independent
		''' booleans. Setting one never changes another, and Clear resets each to False.
		''' </summary>
		Private bManifestOversize As Boolean = False			' Delivery Version Only
        Public Property ManifestOversize() As Boolean
            Get
                Return bManifestOversize
            End Get
            Set(ByVal Value As Boolean)
                bManifestOversize = Value
            End Set
        End Property

        Private bAdditionalHandlingDetected As Boolean = False			' Delivery Version Only
        Public Property AdditionalHandlingDetected() As Boolean
            Get
                Return bAdditionalHandlingDetected
            End Get
            Set(ByVal Value As Boolean)
                bAdditionalHandlingDetected = Value
            End Set
        End Property

        Private bManifestOtherOversize As Boolean = False			' Delivery Version Only
        Public Property ManifestOtherOversize() As Boolean
            Get
                Return bManifestOtherOversize
            End Get
            Set(ByVal Value As Boolean)
                bManifestOtherOversize = Value
            End Set
        End Property

		''' <summary>
		''' Int32 with 0 for "none", so a real pickup number of 0 cannot be told apart from an unset
		''' one.
		''' </summary>
		Private iGroundManifestPickupNumber As Int32 = 0				' Delivery Version Only
        Public Property GroundManifestPickupNumber() As Int32
            Get
                Return iGroundManifestPickupNumber
            End Get
            Set(ByVal Value As Int32)
                iGroundManifestPickupNumber = Value
            End Set
        End Property

		''' <summary>
		''' Pairs with the File bytes only by convention. Clear sets the name to "" but only zeros
		''' the bytes, so after Clear the name is empty while File still holds an array of its old
		''' length.
		''' </summary>
		Private strFilename As String = ""
        Public Property Filename() As String
            Get
                Return strFilename
            End Get
            Set(ByVal Value As String)
                strFilename = Value
            End Set
        End Property


		''' <summary>
		''' Starts as Nothing. The setter stores the caller's array reference without copying it, so
		''' later writes by the caller show up here, and Clear's zeroing reaches back into the
		''' caller's array.
		''' </summary>
		Private byteFile() As Byte
		Public Property File() As Byte()
			Get
				Return byteFile
			End Get
			Set(ByVal Value() As Byte)
				byteFile = Value
			End Set
		End Property

		''' <summary>
		''' CStr(0) produces "0", so a new instance reports ShipID as "0", while Clear sets it to
		''' "". Code testing whether ShipID is unset has to accept both values.
		''' </summary>
		Private strShipID As String = CStr(0)			' Delivery Version Only, but not currently used by FedEx
		Public Property ShipID() As String
			Get
				Return strShipID
			End Get
			Set(ByVal Value As String)
				strShipID = Value
			End Set
		End Property

		''' <summary>
		''' Holds Date.MinValue until it is set, and holds it again after each Clear.
		''' </summary>
		Private dtShipDate As Date			'--> in Delivery Version, the ShipDate = Actual Ship Date as tendered to the carrier	
        Public Property ShipDate() As Date
            Get
                Return dtShipDate
            End Get
            Set(ByVal Value As Date)
                dtShipDate = Value
            End Set
        End Property


		''' <summary>
		''' Starts as Nothing. Once a label has been set, Clear leaves a non-Nothing array of the
		''' same length filled with zeros; for example, a 4096-byte label becomes 4096 zero bytes. A
		''' check such as OutboundLabel IsNot Nothing therefore does not show whether the current
		''' response carries a label.
		''' </summary>
		Private byteOutboundLabel() As Byte
		Public Property OutboundLabel() As Byte()
			Get
				Return byteOutboundLabel
			End Get
			Set(ByVal Value() As Byte)
				byteOutboundLabel = Value
			End Set
		End Property

		''' <summary>
		''' Follows the same life cycle as OutboundLabel, but it is a separate array and may have a
		''' different length. Clear zeros each label in place, independently of the other.
		''' </summary>
		Private byteCODReturnLabel() As Byte
		Public Property CODReturnLabel() As Byte()
			Get
				Return byteCODReturnLabel
			End Get
			Set(ByVal Value() As Byte)
				byteCODReturnLabel = Value
			End Set
		End Property

		'	The Relationship Group Public Properties are intended for automatted sorting of delivery documents by 
		'	client applications when presenting a large group of deliveries to the user.  Think of a table of 
		'	deliveries at a cosigner.  These can be grouped by Cosigner/Shipment ID in one list, and grouped by 
		'	Service Type in another list, without multiple iterations.  Not all Relationship Group Types will apply
		'	to all shipping customers, but we need to provide support for all of these grouping types.
		'	Carrier	 		Relationship Group Type				Relationship Group Value
		'	---------------------------------------------------------------------
		'	Express			Multiple Piece Shipment				Cosigner	
		'	Express			Reference                       	Customer Reference
		'	Ground			PO Number	                      	Customer PO Number 
		'	Ground			Customer Reference              	Shipper's Reference 
		'	Ground			Invoice Number							Invoice (Commercial Document) Number 
		'	Ground			Shipment ID 	Variable/Generic  ?	Card Name / Shipment ID (as defined by the integration developer) 

		Private iRelationshipGroupCount As Int32 = 0
		''' <summary>
		''' Stored apart from the two relationship arrays and never derived from their lengths.
		''' Clear sets it to 0 but leaves both arrays at their old size, so a count of 0 can sit
		''' beside arrays that still have slots.
		''' </summary>
		Public Property RelationshipGroupCount() As Int32
			Get
				Return iRelationshipGroupCount
			End Get
			Set(ByVal Value As Int32)
				iRelationshipGroupCount = Value
			End Set
		End Property

		''' <summary>
		''' Starts as Nothing. Nothing here checks that this array and RelationshipGroupValue have
		''' the same length, or that either length matches RelationshipGroupCount. Callers that pair
		''' entries by index have to size the two arrays together.
		''' </summary>
		Private enRelationshipGroupType() As ShipResponse.RelationshipTypes
		Public Property RelationshipGroupType() As RelationshipTypes()
			Get
				Return enRelationshipGroupType
			End Get
			Set(ByVal Value() As RelationshipTypes)
				enRelationshipGroupType = Value
			End Set
		End Property

		''' <summary>
		''' After Clear, each element is Nothing rather than "", because Array.Clear writes the
		''' String default into each slot.
		''' </summary>
		Private strRelationshipGroupValue() As String
		Public Property RelationshipGroupValue() As String()
			Get
				Return strRelationshipGroupValue
			End Get
			Set(ByVal Value() As String)
				strRelationshipGroupValue = Value
			End Set
		End Property

#End Region

#End Region


#Region "HEADER PROPERTIES: CARRIER-SPECIFIC"

#Region "FedEx-SHIPPING: DELIVERY SECTION"

		''' <summary>
		''' Destination city, state, postal code and country are separate free strings, with no
		''' format check and no check that they belong together.
		''' </summary>
		Private strDestCountry As String = ""
		Public Property DestCountry() As String
			Get
				Return strDestCountry
			End Get
			Set(ByVal Value As String)
				strDestCountry = Value
			End Set
		End Property

		Private strDestCity As String = ""
		Public Property DestCity() As String
			Get
				Return strDestCity
			End Get
			Set(ByVal Value As String)
				strDestCity = Value
			End Set
		End Property

		Private strDestState As String = ""
		Public Property DestState() As String
			Get
				Return strDestState
			End Get
			Set(ByVal Value As String)
				strDestState = Value
			End Set
		End Property

		Private strDestPostalCode As String = ""
		Public Property DestPostalCode() As String
			Get
				Return strDestPostalCode
			End Get
			Set(ByVal Value As String)
				strDestPostalCode = Value
			End Set
		End Property

		Private strSignedForBy As String = ""			' There were separate fields in the DB for UDStamp and SigInit --> We can combine them in SignedForBy 
        Public Property SignedForBy() As String
            Get
                Return strSignedForBy
            End Get
            Set(ByVal Value As String)
                strSignedForBy = Value
            End Set
        End Property


		Private strLocationCode As String = ""
		Public Property LocationCode() As String
			Get
				Return strLocationCode
			End Get
			Set(ByVal Value As String)
				strLocationCode = Value
			End Set
		End Property

		Private strLocationDescription As String = ""
		Public Property LocationDescription() As String
			Get
				Return strLocationDescription
			End Get
			Set(ByVal Value As String)
				strLocationDescription = Value
			End Set
		End Property

		Private strService As String = ""					'FedEx Delivery Code (UDCode field in Voice History -- DB table)
		Public Property Service() As String
			Get
				Return strService
			End Get
			Set(ByVal Value As String)
				strService = Value
			End Set
		End Property

		''' <summary>
		''' Carries no unit of its own and has to be read together with WeightUnits. For example,
		''' 2.5 means 2.5 kilograms under KGS and 2.5 pounds under LBS, and nothing converts between
		''' the two.
		''' </summary>
		Private dWeightAmount As Decimal = 0
        Public Property WeightAmount() As Decimal
            Get
                Return dWeightAmount
            End Get
            Set(ByVal Value As Decimal)
                dWeightAmount = Value
            End Set
        End Property

		''' <summary>
		''' Has no initializer, so a new instance holds KGS, the enum's zero member. Clear sets LBS,
		''' which means reading this property before anything has been stored gives KGS on a fresh
		''' object but LBS on a cleared one.
		''' </summary>
		Private enWeightUnits As ShipResponse.WeightUnitTypes
		Public Property WeightUnits() As WeightUnitTypes
			Get
				Return enWeightUnits
			End Get
			Set(ByVal Value As WeightUnitTypes)
				enWeightUnits = Value
			End Set
		End Property

		Private strPackageDescription As String = ""
		Public Property PackageDescription() As String
			Get
				Return strPackageDescription
			End Get
			Set(ByVal Value As String)
				strPackageDescription = Value
			End Set
		End Property

		''' <summary>
		''' Date.MinValue until set, and again after Clear, like the other dates in this class.
		''' </summary>
		Private dtReattemptDate As Date
		Public Property ReattemptDate() As Date
			Get
				Return dtReattemptDate
			End Get
			Set(ByVal Value As Date)
				dtReattemptDate = Value
			End Set
		End Property

		''' <summary>
		''' PackageSequence and TotalPieces are strings, so comparing them directly works on text,
		''' not numbers: "10" sorts before "9". Convert them before doing arithmetic or ordering.
		''' </summary>
		Private strPackageSequence As String = ""
        Public Property PackageSequence() As String
            Get
                Return strPackageSequence
            End Get
            Set(ByVal Value As String)
                strPackageSequence = Value
            End Set
        End Property


		Private strTotalPieces As String = ""
        Public Property TotalPieces() As String
            Get
                Return strTotalPieces
            End Get
            Set(ByVal Value As String)
                strTotalPieces = Value
            End Set
        End Property


		''' <summary>
		''' Kept apart from the length of ScanList. For example, if ScanList holds 5 entries and
		''' Clear runs, ScanCount becomes 0 while ScanList still has 5 slots reset to their default.
		''' A loop bounded by Length sees five entries, and a loop bounded by ScanCount sees none.
		''' </summary>
		Private iScanCount As Int32 = 0
		Public Property ScanCount() As Int32
			Get
				Return iScanCount
			End Get
			Set(ByVal Value As Int32)
				iScanCount = Value
			End Set
		End Property

		''' <summary>
		''' Starts as Nothing. The setter stores the caller's array reference as given, so the
		''' caller and this object share the same array.
		''' </summary>
		Private objScanList() As ScanInfo
		Public Property ScanList() As ScanInfo()
			Get
				Return objScanList
			End Get
			Set(ByVal Value() As ScanInfo)
				objScanList = Value
			End Set
		End Property

		''' <summary>
		''' The Closed* lists start empty and Clear only empties them, never replacing them. Unlike
		''' the Rated lists, Clear calls Clear on these without a Nothing check, so if a caller has
		''' set one of them to Nothing, Clear throws NullReferenceException.
		''' </summary>
		Private alClosedMultiweightReports As New ArrayList
        Public Property ClosedMultiweightReports() As ArrayList
            Get
                Return alClosedMultiweightReports
            End Get
            Set(ByVal Value As ArrayList)
                alClosedMultiweightReports = Value
            End Set
        End Property

		''' <summary>
		''' ClosedFileNames and ClosedFiles are separate untyped lists. Any pairing of a name with
		''' its file by index is kept by the filling code, not by this class.
		''' </summary>
		Private alClosedFileNames As New ArrayList
        Public Property ClosedFileNames() As ArrayList
            Get
                Return alClosedFileNames
            End Get
            Set(ByVal Value As ArrayList)
                alClosedFileNames = Value
            End Set
        End Property

		Private alClosedFiles As New ArrayList
        Public Property ClosedFiles() As ArrayList
            Get
                Return alClosedFiles
            End Get
            Set(ByVal Value As ArrayList)
                alClosedFiles = Value
            End Set
        End Property


		''' <summary>
		''' Untyped list like the others, so items come back as Object and have to be cast on read.
		''' </summary>
		Private alClosedHazMatCertificates As New ArrayList
        Public Property ClosedHazMatCertificates() As ArrayList
            Get
                Return alClosedHazMatCertificates
            End Get
            Set(ByVal Value As ArrayList)
                alClosedHazMatCertificates = Value
            End Set
        End Property


		''' <summary>
		''' Last of the five Closed lists, all of which Clear empties in one group.
		''' </summary>
		Private alClosedCODReports As New ArrayList
        Public Property ClosedCODReports() As ArrayList
            Get
                Return alClosedCODReports
            End Get
            Set(ByVal Value As ArrayList)
                alClosedCODReports = Value
            End Set
        End Property


		Private strXML As String = ""


#End Region

#End Region


#Region "METHODS"

		''' <summary>
		''' Resets each property's backing field to an empty value so the instance can be reused.
		''' None of the statements reads another field, so their order has no effect on the outcome.
		''' Arrays are zeroed in place rather than released, and ArrayLists are emptied rather than
		''' replaced.
		''' </summary>
		Public Function Clear() As Boolean

#Region "STANDARD HEADER PROPERTIES"

			' Error fields go back to "", the same values their initializers give.
			strErrorCode = ""
			strErrorMessage = ""
			' Back to NONE, matching the field initializer, not the enum's zero member.
			enSoftErrorType = SoftErrorTypes.NONE
			strSoftErrorCode = ""
			strSoftErrorMessage = ""
			strCustID = ""
			' MeterNumber returns to 0, which is also the value meaning "not set".
			iMeterNumber = 0
#End Region

#Region "STANDARD SHIPPING PROPERTIES"

			' Identifiers and descriptions go back to "", so a reused instance cannot carry a
			' tracking number over from the previous response.
			strTrackingNumber = ""
			strCarrierCode = ""
			strFormID = ""
			strCODReturnTrackingNumber = ""
			strCODReturnFormID = ""
			strMasterTrackingNumber = ""
			strMasterFormID = ""
			strServiceTypeDesc = ""
			strPackagingDesc = ""
			bDimWeightUsed = False	' All rates
			bOversize = False		' SmartPost Rates Only
			strRateScale = ""
			strRateZone = ""
			strCurrencyCode = ""
			dBilledWeight = 0	' All rates
			strShipmentID = ""	' SmartPost Rates Only

#End Region

#Region "SHIPPING: RATES SECTION"

			' DimWeight is reset here along with the discount group, although it sits apart from
			' the Discount* names.
			dDimWeight = 0				' --> Get Charges	
			dDiscountBase = 0
			dDiscountTotalDiscount = 0
			dDiscountCOD = 0
			dDiscountSaturdayPickup = 0
			dDiscountDeclaredValue = 0
			dDiscountAOD = 0
			dDiscountApptDelivery = 0
			dDiscountAutoPOD = 0
			dDiscountHomeDelivery = 0
			dDiscountCertainDate = 0
			dDiscountEvening = 0
			dDiscountSignature = 0
			dDiscountNonStandardContainer = 0
			dDiscountHazardousMaterials = 0
			dDiscountResidential = 0
			dDiscountVAT = 0
			dDiscountHSTSurcharge = 0
			dDiscountGSTSurcharge = 0
			dDiscountPSTSurcharge = 0
			dDiscountSaturday = 0
			dDiscountDangerousGoods = 0
			dDiscountOutOfPickupArea = 0
			dDiscountOutOfDeliveryArea = 0
			dDiscountInsidePickup = 0
			dDiscountInsideDelivery = 0
			dDiscountPriorityAlert = 0
			dDiscountDeliveryArea = 0
			dDiscountFuel = 0
			dDiscountFICE = 0
			dDiscountOffshore = 0
			dDiscountOther = 0
			dDiscountTotalSurcharge = 0
			dDiscountNetCharge = 0
			dDiscountShipmentNetCharge = 0	' SmartPost Version Only
			dDiscountTotalRebate = 0
			' The list group is reset directly after the discount group, so both groups read 0
			' after Clear.
			dListBase = 0
			dListTotalDiscount = 0
			dListCOD = 0
			dListSaturdayPickup = 0
			dListDeclaredValue = 0
			dListAOD = 0
			dListApptDelivery = 0
			dListAutoPOD = 0
			dListHomeDelivery = 0
			dListCertainDate = 0
			dListEvening = 0
			dListSignature = 0
			dListNonStandardContainer = 0
			dListHazardousMaterials = 0
			dListResidential = 0
			dListVAT = 0
			dListHSTSurcharge = 0
			dListGSTSurcharge = 0
			dListPSTSurcharge = 0
			dListSaturday = 0
			dListDangerousGoods = 0
			dListOutOfPickupArea = 0
			dListOutOfDeliveryArea = 0
			dListInsidePickup = 0
			dListInsideDelivery = 0
			dListPriorityAlert = 0
			dListDeliveryArea = 0
			dListFuel = 0
			dListFICE = 0
			dListOffshore = 0
			dListOther = 0
			dListTotalSurcharge = 0
			dListNetCharge = 0
			dListShipmentNetCharge = 0		' SmartPost Version Only
			dListTotalRebate = 0
			' Status text and the shipment-level charges are reset here, after both rate groups.
			strStatusCode = ""
			strStatusDesc = ""
			dTransCharges = 0			' All VERSIONS --> Get Charges
			dServiceCharges = 0		' Rate Version ONLY  ---> Get Charges
			dHandlingCharges = 0			' All VERSIONS --> Get Charges
			dTotalCharges = 0			' All VERSIONS --> Get Charges
			iDaysToDelivery = 0
			strDeliveryTime = ""
			dEffectiveNetDiscount = 0			' All VERSIONS --> Get Charges
			dMTWNetCharge = 0

			' The variable handling and customer-charge totals, including the Multiweight pair, go
			' back to 0.
			dVariableHandlingCharge = 0					' May be added to Handling Charges if customer has a Variable Handling Charge assigned to their account
			dListVariableHandlingCharge = 0				' May be added to Total Charge if customer has a Variable Handling Charge assigned to their account
			dTotalCustomerCharge = 0
			dListTotalCustomerCharge = 0				' May be added to Total Net Charge if customer has a Variable Handling Charge assigned to their account
			dMultiweightVariableHandlingCharge = 0		' May be added to Handling Charges if customer has a Variable Handling Charge assigned to their account
			dMultiweightTotalCustomerCharge = 0			' May be added to Total Charge if customer has a Variable Handling Charge assigned to their account 

			' COD amount back to 0 and the COD description strings back to "".
			dCODCollectionAmount = 0
			strCODHandling = ""
			strCODServiceTypeDescription = ""
			strCODPackagingDescription = ""
			strCODSecuredDescription = ""

#End Region

#Region "SHIPPING: DELIVERY SECTION"

			' Delivery-section strings go back to "", and its flags go back to False below.
			strUrsaRoutingCode = ""			' Delivery Version Only
			strServiceCommitment = ""
			strDeliveryDay = ""
			strDestinationStationID = ""		' Delivery Version Only
			' Date.MinValue is the same value these fields held before first use, so a cleared
			' instance matches a new one for these dates.
			dtDeliveryDate = Date.MinValue		' Need to set DeliveryDate = "00:00:00" for Ground Requests --> Set according to Delivery Days
			dtEstDeliveryDate = Date.MinValue		' Need to set DeliveryDate = "00:00:00" for Ground Requests --> Set according to Delivery Days
			strCODReturnServiceCommitment = ""
			strUrsaPrefixCode = ""			' Delivery Version Only
			strFedExGroundAccountNumber = ""			' Delivery Version Only
			bManifestOversize = False			' Delivery Version Only
			bManifestOtherOversize = False
			bAdditionalHandlingDetected = False
			iGroundManifestPickupNumber = 0				' Delivery Version Only
			strFilename = ""
			' Array.Clear zeros the bytes in place. The reference and length stay the same, so
			' File remains non-Nothing while Filename has just become "".
			If byteFile IsNot Nothing Then Array.Clear(byteFile, 0, byteFile.Length)
			' Sets "", not the "0" a new instance starts with.
			strShipID = ""			' Delivery Version Only, but not currently used by FedEx
			' Back to Date.MinValue, the not-set marker for this field.
			dtShipDate = Date.MinValue			'--> in Delivery Version, the ShipDate = Actual Ship Date as tendered to the carrier	
#End Region

#Region "HEADER PROPERTIES: CARRIER-SPECIFIC"

#Region "FedEx-SHIPPING: DELIVERY SECTION"

			' Destination, signature and location strings are reset first in the carrier-specific
			' block.
			strDestCountry = ""
			strDestCity = ""
			strDestState = ""
			strDestPostalCode = ""
			strSignedForBy = ""
			strLocationCode = ""
			strLocationDescription = ""
			strService = ""					'FedEx Delivery Code (UDCode field in Voice History -- DB table)
			dWeightAmount = 0
			' Reset to LBS, whereas an instance that has never been cleared holds KGS.
			enWeightUnits = WeightUnitTypes.LBS
			strPackageDescription = ""
			dtReattemptDate = Date.MinValue
			strPackageSequence = ""
			strTotalPieces = ""
			' The count goes to 0 while the ScanList array, cleared below, keeps its length.
			iScanCount = 0
			' Array.Clear writes the default of ScanInfo into each slot and keeps the array
			' itself, so its length does not change.
			If objScanList IsNot Nothing Then Array.Clear(objScanList, 0, objScanList.Length)
            ' These five calls have no Nothing check, so Clear throws here if any of the lists has
            ' been set to Nothing.
            alClosedMultiweightReports.Clear()
            alClosedFileNames.Clear()
            alClosedFiles.Clear()
            alClosedHazMatCertificates.Clear()
            alClosedCODReports.Clear()
			' The Rated lists are guarded with IsNot Nothing because their setters accept Nothing.
			If alRatedTransCharges IsNot Nothing Then alRatedTransCharges.Clear()
			If alRatedServiceCharges IsNot Nothing Then alRatedServiceCharges.Clear()
			If alRatedHandlingCharges IsNot Nothing Then alRatedHandlingCharges.Clear()
			If alRatedTotalCharges IsNot Nothing Then alRatedTotalCharges.Clear()
			If alRatedBilledWeight IsNot Nothing Then alRatedBilledWeight.Clear()

			' The count goes to 0, while the two arrays below keep their lengths.
			iRelationshipGroupCount = 0
			' ExpressMPS is value 0, so for example {GroundPO, GroundInvoiceNumber} becomes
			' {ExpressMPS, ExpressMPS}, still two entries long.
			If enRelationshipGroupType IsNot Nothing Then Array.Clear(enRelationshipGroupType, 0, enRelationshipGroupType.Length)
			' Each string slot becomes Nothing, not "".
			If strRelationshipGroupValue IsNot Nothing Then Array.Clear(strRelationshipGroupValue, 0, strRelationshipGroupValue.Length)
			' Labels are zeroed in place rather than released, so after Clear they stay
			' non-Nothing at their old length.
			If byteOutboundLabel IsNot Nothing Then Array.Clear(byteOutboundLabel, 0, byteOutboundLabel.Length)
			If byteCODReturnLabel IsNot Nothing Then Array.Clear(byteCODReturnLabel, 0, byteCODReturnLabel.Length)

#End Region

#End Region

			' True is returned on every path that finishes, so the result never signals failure; a
			' failure would surface as an exception instead.
			Return True
		End Function

#End Region

	End Class

End Namespace
