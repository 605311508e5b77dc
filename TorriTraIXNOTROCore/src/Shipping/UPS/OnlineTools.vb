' Obtains UPS shipping rates for an order by building XML rating requests, posting them to the
' configured server and reading the charge back from the XML reply. GetUPSRatesForOrder calls
' GetUPSRatesForPackage once per package. Each call picks a numeric service code from the ship
' method type, gets the request body from BuildUPSRateRequestForPackage, posts it after the
' access-key block and parses the reply. The per-package charges are summed, the ship method's
' dollar or percent adjustment is applied, and one combined AvailableShippingMethod is appended to
' the caller's list. WriteSingleUPSPackage writes each Package element for the request builders
' and splits heavy packages into 70-pound pieces.
Imports Microsoft.VisualBasic
Imports System.Web
Imports TorriTra.UPS.OnlineTools
Imports System.IO
Imports System.Xml
Imports System.Web.UI.WebControls

Namespace Shipping.UPS

    ''' <summary>
    ''' Holds only shared members and keeps no state between calls; every value comes from the
    ''' order, the ship method and WebAppSettings at call time.
    ''' </summary>
    Public Class OnlineTools


        ''' <summary>
        ''' Pickup options whose integer values are sent, padded to two digits, as the PickupType
        ''' code of a rate request; Unknown (0) means no PickupType element is written at all.
        ''' </summary>
        Public Enum PickupType
            Unknown = 0
            DailyPickup = 1
            CustomerCounter = 3
            OneTimePickup = 6
            OnCallAir = 7
            LetterCenter = 19
            AirServiceCenter = 20
        End Enum

        ''' <summary>
        ''' Rates every package of the order with one ship method and, on success, adds a single
        ''' combined entry to validMethods. If any package fails to rate, the sub returns before
        ''' adding anything, so the caller gets no entry for this method rather than a partial
        ''' total. Any exception is written to the request trace and swallowed, with the same
        ''' result.
        ''' </summary>
        Public Shared Sub GetUPSRatesForOrder(ByVal o As Orders.Order, ByVal currentMethod As ShipMethod, ByRef validMethods As ArrayList)
            Try
                Dim p As Int32

                ' One slot per package, each filled with the list that GetUPSRatesForPackage
                ' populated; an order with three packages uses indexes 0 to 2.
                Dim packageRates(o.packages.Length - 1) As ArrayList
                For p = 0 To o.packages.Length - 1
                    Dim packageMethods As New ArrayList()
                    ' A True result means exactly one AvailableShippingMethod was added to
                    ' packageMethods, so index 0 of each slot holds that package's charge.
                    If GetUPSRatesForPackage(o, currentMethod, packageMethods, p) Then
                        packageRates(p) = packageMethods
                    Else
                        ' If we get an Error, return w/o doing anything else.
                        Exit Sub
                    End If
                Next

                'We found some rates 'lets add them up
                Dim thisMethod As Shipping.AvailableShippingMethod = New Shipping.AvailableShippingMethod
                ' The combined entry starts at zero and copies its name, id and type from the ship
                ' method, matching what the per-package entries carry.
                thisMethod.Cost = 0
                thisMethod.DisplayName = currentMethod.Name
                thisMethod.ServiceCode = currentMethod.Id
                thisMethod.ShippingType = currentMethod.Type

                Dim tempMethod As Shipping.AvailableShippingMethod
                Dim itemMethod As Shipping.AvailableShippingMethod
                Dim i As Int32
                ' Adds the first entry of each package's list into the combined cost; packages
                ' rated 12.50 and 7.25 give a running total of 19.75.
                For i = 0 To o.packages.Length - 1
                    If packageRates(i) IsNot Nothing AndAlso packageRates(i).Count > 0 Then
                        itemMethod = packageRates(i)(0)
                        tempMethod = thisMethod
                        tempMethod.Cost += itemMethod.Cost
                        itemMethod = Nothing
                    End If
                Next
                ' A zero total counts as no rate, so nothing is added when every package came back
                ' at zero.
                If thisMethod.Cost > 0 Then
                    'Adjust if make sense
                    If currentMethod.Adjustment <> 0 Then
                        ' DollarAmount adds the adjustment as a flat amount: a total of 19.75 with
                        ' an adjustment of 2 gives 21.75, and a negative adjustment lowers the
                        ' cost.
                        If currentMethod.AdjustmentType = ShippingMethodAdjustmentType.DollarAmount Then
                            tempMethod = thisMethod
                            tempMethod.Cost += currentMethod.Adjustment
                        Else
                            'Percent
                            tempMethod = thisMethod
                            ' The percent adjustment is taken from the summed cost: a total of 20
                            ' with Adjustment 10 adds 20 * (10 / 100) = 2, giving 22.
                            tempMethod.Cost += thisMethod.Cost * (currentMethod.Adjustment / 100)
                        End If
                    End If
                    'Add it to the list
                    validMethods.Add(thisMethod)
                End If

            Catch ex As Exception
                ' Failures are only traced, and validMethods is left as it was before the failing
                ' step.
                HttpContext.Current.Trace.Write(ex.Message)
            End Try

        End Sub

        ''' <summary>
        ''' Sends one rate request for a single package. When the reply reports success with a
        ''' charge, it adds one AvailableShippingMethod with that charge to validMethods and returns
        ''' True. Every other outcome returns False and adds nothing: an unreadable reply, an error
        ''' status, a missing charge or an exception anywhere.
        ''' </summary>
        Private Shared Function GetUPSRatesForPackage(ByVal o As Orders.Order, ByVal currentMethod As ShipMethod, ByRef validMethods As ArrayList, ByVal packageID As Int32) As Boolean
            Dim _result As Boolean = False
            Try
                Dim response As String
                Dim postage As String
                Dim responseStatus As String
                ' -1 marks no valid rate; only a rate of zero or more, taken from a successful
                ' reply, produces an entry below.
                Dim upsrate As Decimal = -1
                Dim errors As String = ""
                Dim errorCode As String = ""
                Dim cureType As String
                Dim serviceURL As String = ""
                ' The endpoint is the configured server string with "Rate" appended directly, with
                ' no separator added between them.
                serviceURL = WebAppSettings.ShippingUpsServer
                serviceURL += "Rate"
                Dim upsmessage As String = ""
                Dim upssettings As New UpsSettings
                upssettings.UserID = WebAppSettings.ShippingUpsUsername
                upssettings.Password = WebAppSettings.ShippingUpsPassword
                upssettings.ServerUrl = WebAppSettings.ShippingUpsServer
                upssettings.License = WebAppSettings.ShippingUpsLicense
                ' The posted message is the access-key block built from the credentials, then a
                ' line feed, then the rate request document, so the body carries two XML documents
                ' one after the other.
                upsmessage = XmlTools.BuildAccessKey(upssettings)
                upsmessage += ControlChars.Lf
                'ok we have our header lets get our request
                'build request now
                Select Case currentMethod.Type
                    ' Each ship method type maps to the numeric service code placed in the
                    ' request; this table matches TranslateBVShipMethodToUPSCode, and the two must
                    ' be kept in step. Several types share a code, such as 1 for both
                    ' UPSExpressCanada and UPSNextDayAir. A type not listed here appends no
                    ' request, so only the access-key block is posted.
                    Case Interfaces.ShippingMethodType.UPS3DaySelect
                        upsmessage += BuildUPSRateRequestForPackage(12, o, packageID)

                    Case Interfaces.ShippingMethodType.UPSExpeditedCanada
                        upsmessage += BuildUPSRateRequestForPackage(2, o, packageID)

                    Case Interfaces.ShippingMethodType.UPSExpressCanada
                        upsmessage += BuildUPSRateRequestForPackage(1, o, packageID)

                    Case Interfaces.ShippingMethodType.UPSExpressEurope
                        upsmessage += BuildUPSRateRequestForPackage(7, o, packageID)

                    Case Interfaces.ShippingMethodType.UPSExpressMexico
                        upsmessage += BuildUPSRateRequestForPackage(8, o, packageID)

                    Case Interfaces.ShippingMethodType.UPSExpressPlus
                        upsmessage += BuildUPSRateRequestForPackage(54, o, packageID)

                    Case Interfaces.ShippingMethodType.UPSExpressSaverCanada
                        upsmessage += BuildUPSRateRequestForPackage(13, o, packageID)

                    Case Interfaces.ShippingMethodType.UPSExpressSaverEurope
                        upsmessage += BuildUPSRateRequestForPackage(65, o, packageID)

                    Case Interfaces.ShippingMethodType.UPSExpressSaverUS
                        upsmessage += BuildUPSRateRequestForPackage(65, o, packageID)

                    Case Interfaces.ShippingMethodType.UPSGround
                        upsmessage += BuildUPSRateRequestForPackage(3, o, packageID)

                    Case Interfaces.ShippingMethodType.UPSNextDayAir
                        upsmessage += BuildUPSRateRequestForPackage(1, o, packageID)

                    Case Interfaces.ShippingMethodType.UPSNextDayAirEarlyAM
                        upsmessage += BuildUPSRateRequestForPackage(14, o, packageID)

                    Case Interfaces.ShippingMethodType.UPSNextDayAirSaver
                        upsmessage += BuildUPSRateRequestForPackage(13, o, packageID)

                    Case Interfaces.ShippingMethodType.UPSSecondDayAir
                        upsmessage += BuildUPSRateRequestForPackage(2, o, packageID)

                    Case Interfaces.ShippingMethodType.UPSSecondDayAirAM
                        upsmessage += BuildUPSRateRequestForPackage(59, o, packageID)

                    Case Interfaces.ShippingMethodType.UPSStandard
                        upsmessage += BuildUPSRateRequestForPackage(11, o, packageID)

                    Case Interfaces.ShippingMethodType.UPSWorldwideExpedited
                        upsmessage += BuildUPSRateRequestForPackage(8, o, packageID)

                    Case Interfaces.ShippingMethodType.UPSWorldwideExpress
                        upsmessage += BuildUPSRateRequestForPackage(7, o, packageID)

                    Case Interfaces.ShippingMethodType.UPSWorldwideExpressPlus
                        upsmessage += BuildUPSRateRequestForPackage(54, o, packageID)

                End Select

                response = ""
                ' ReadHtmlPage_POST performs the HTTP POST and returns the reply text that is
                ' parsed below.
                response = XmlTools.ReadHtmlPage_POST(serviceURL, upsmessage)

                'ok we have a response, 
                'lets parse it.
                postage = ""
                cureType = ""
                ' The status starts at "-1", so a reply that never supplies ResponseStatusCode is
                ' treated as a failure.
                responseStatus = "-1"
                Try
                    Dim xmlResponse As New System.Xml.XmlDocument
                    ' With no resolver, the parser does not fetch external DTDs or entities that
                    ' the reply might reference.
                    xmlResponse.XmlResolver = Nothing
                    xmlResponse.LoadXml(response)
                    ' Only a RatingServiceSelectionResponse root is walked; any other root falls
                    ' to Case Else and leaves the status at "-1".
                    Select Case xmlResponse.DocumentElement.Name
                        Case "RatingServiceSelectionResponse"
                            Dim i, i2, i3 As Integer
                            Dim elemList As System.Xml.XmlNodeList
                            elemList = xmlResponse.GetElementsByTagName("RatingServiceSelectionResponse")
                            Dim selection As System.Xml.XmlNode = elemList.Item(0)
                            ' Walks the direct children of the root: Response supplies the status
                            ' and error details, and RatedShipment supplies TotalCharges.
                            For i = 0 To selection.ChildNodes.Count - 1
                                Dim node1 As System.Xml.XmlNode = selection.ChildNodes.Item(i)
                                Select Case node1.Name
                                    Case "Response"
                                        For i2 = 0 To node1.ChildNodes.Count - 1
                                            Dim node2 As System.Xml.XmlNode = node1.ChildNodes(i2)
                                            Select Case node2.Name
                                                Case "ResponseStatusCode"
                                                    ' FirstChild is the element's text node; "1" is the
                                                    ' only value accepted as success further down.
                                                    responseStatus = node2.FirstChild.Value
                                                Case "ResponseStatusDescription"

                                                Case "Error"
                                                    'get all the error messages
                                                    For i3 = 0 To node2.ChildNodes.Count - 1
                                                        Dim node3 As System.Xml.XmlNode = node2.ChildNodes(i3)
                                                        Select Case node3.Name
                                                            Case "ErrorCode"
                                                                errorCode = node3.FirstChild.Value
                                                            Case "ErrorDescription"
                                                                ' When the reply holds several ErrorDescription
                                                                ' values, each one overwrites the last, so only the
                                                                ' final one reaches the trace.
                                                                errors = node3.FirstChild.Value
                                                            Case "ErrorSeverity"

                                                        End Select
                                                    Next
                                            End Select
                                        Next
                                    ' If the reply holds more than one RatedShipment, each
                                    ' TotalCharges overwrites postage, so the last one wins.
                                    Case "RatedShipment"
                                        For i2 = 0 To node1.ChildNodes.Count - 1
                                            Dim node2 As System.Xml.XmlNode = node1.ChildNodes(i2)
                                            Select Case node2.Name
                                                Case "TotalCharges"
                                                    For i3 = 0 To node2.ChildNodes.Count - 1
                                                        Dim node3 As System.Xml.XmlNode = node2.ChildNodes(i3)
                                                        Select Case node3.Name
                                                            Case "MonetaryValue"
                                                                postage = node3.FirstChild.Value
                                                            Case "CurrencyCode"
                                                                cureType = node3.FirstChild.Value
                                                        End Select
                                                    Next

                                            End Select
                                        Next
                                End Select
                            Next
                        ' An unexpected root element is recorded as an error message for the
                        ' trace, and the rate stays -1.
                        Case Else
                            'unknown response lets puke to the screen
                            upsrate = -1
                            errors = "Couldn't find valid XML response from server."
                    End Select
                Catch ex As Exception
                    'there was an error reading the response from UPS.
                    HttpContext.Current.Trace.Write("Error Reading Response: " & ex.Message & " " & ex.Source)
                    ' Any parsing failure, such as an empty or non-XML reply, is rethrown here and
                    ' caught by the outer handler, which returns False.
                    Throw New ArgumentException("Error Reading Response: " & ex.Message)
                End Try
                ' Status, postage and error text are traced before the rate is decided, so a
                ' failed lookup can be diagnosed from the trace alone.
                HttpContext.Current.Trace.Write("UPS Status Code = " & responseStatus)
                HttpContext.Current.Trace.Write("UPS Postage = " & postage)
                HttpContext.Current.Trace.Write("UPS Errors = " & errors)
                ' The charge is used only when the status is exactly "1"; an error status discards
                ' any postage that was read.
                If responseStatus <> "1" Then
                    upsrate = -1
                Else
                    If postage.Length > 0 Then
                        ' The MonetaryValue text is converted to a number, so "23.45" gives 23.45.
                        ' Text that cannot be converted throws into the outer handler, which
                        ' returns False.
                        upsrate = Convert.ToDouble(postage)
                    Else
                        HttpContext.Current.Trace.Write("No UPS Postage Found")
                        upsrate = -1.0
                    End If
                End If
                HttpContext.Current.Trace.Write("UPS Rate = " & upsrate)
                ' A rate of zero passes this test and is reported as success, and
                ' GetUPSRatesForOrder then adds it into its total.
                If upsrate >= 0 Then
                    Dim thisMethod As Shipping.AvailableShippingMethod = New Shipping.AvailableShippingMethod
                    thisMethod.Cost = upsrate
                    thisMethod.DisplayName = currentMethod.Name
                    thisMethod.ServiceCode = currentMethod.Id
                    thisMethod.ShippingType = currentMethod.Type
                    validMethods.Add(thisMethod)
                    _result = True
                    thisMethod = Nothing
                End If
            Catch ex As Exception
                HttpContext.Current.Trace.Write(ex.Message)
                _result = False
            End Try
            Return _result
        End Function


        ''' <summary>
        ''' Builds one rate request covering every package of the order, using the first package's
        ''' source and destination addresses for the whole shipment. Apart from the loop over all
        ''' packages, its output has the same layout as BuildUPSRateRequestForPackage.
        ''' </summary>
        Private Shared Function BuildUPSRateRequest(ByVal serviceCode As Int32, ByRef o As Orders.Order) As String
            Dim strResult As String = ""
            Const commaSpace As String = ", "
            Const spaceDash As String = " - "
            Dim sText As New StringWriter
            Dim xml As New XmlTextWriter(sText)
            xml.Formatting = System.Xml.Formatting.Indented
            xml.Indentation = 3
            xml.WriteStartDocument()
            xml.WriteStartElement("RatingServiceSelectionRequest")
            xml.WriteStartElement("Request")
            xml.WriteStartElement("TransactionReference")
            xml.WriteElementString("CustomerContext", "Rate Request")
            xml.WriteElementString("XpciVersion", "1.0001")
            xml.WriteEndElement()
            xml.WriteElementString("RequestAction", "Rate")
            xml.WriteElementString("RequestOption", "Rate")
            xml.WriteEndElement() 'request
            ' Pickup type codes are sent as two digits: DailyPickup (1) becomes "01", and
            ' LetterCenter (19) stays "19".
            If WebAppSettings.UpsRatesPickupType <> PickupType.Unknown Then
                Dim PickupCode As String = Convert.ToInt32(WebAppSettings.UpsRatesPickupType).ToString
                If PickupCode.Trim.Length < 2 Then
                    PickupCode = "0" & PickupCode
                End If
                xml.WriteStartElement("PickupType")
                xml.WriteElementString("Code", PickupCode)
                xml.WriteEndElement() 'pickup
            End If
            xml.WriteStartElement("Shipment")
            xml.WriteStartElement("Shipper") 'where from
            xml.WriteStartElement("Address")
            ' The shipper is located by postal code when one is present, else by city;
            ' TrimToLength is given 9 for postal codes and 30 for city names.
            If o.Packages(0).SourceAddress.PostalCode.Trim.Length > 0 Then
                xml.WriteElementString("PostalCode", XmlTools.TrimToLength(o.Packages(0).SourceAddress.PostalCode.Trim, 9))
            Else
                xml.WriteElementString("City", XmlTools.TrimToLength(o.Packages(0).SourceAddress.City.Trim, 30))
            End If
            xml.WriteElementString("CountryCode", ContentServices.Countries.GetISOCode(o.Packages(0).SourceAddress.CountryCode))
            xml.WriteEndElement()    'address
            xml.WriteEndElement()  'shipper
            xml.WriteStartElement("ShipTo") 'destination
            xml.WriteStartElement("Address")
            ' The destination uses its postal code, else its city, and writes neither when both
            ' are empty; the country is written only when its code is non-empty.
            If o.Packages(0).DestinationAddress.PostalCode.Length > 0 Then
                xml.WriteElementString("PostalCode", o.Packages(0).DestinationAddress.PostalCode)
            ElseIf o.Packages(0).DestinationAddress.City.Length > 0 Then
                xml.WriteElementString("City", o.Packages(0).DestinationAddress.City)
            End If
            If o.Packages(0).DestinationAddress.CountryCode.Length > 0 Then
                xml.WriteElementString("CountryCode", ContentServices.Countries.GetISOCode(o.Packages(0).DestinationAddress.CountryCode))
            End If
            'If residential then check option
            'Otherwise check companyname if no company name mark it resi too.
            If WebAppSettings.UpsRatesResidential Then
                ' The destination is flagged residential when the setting applies it to all
                ' shipments, or otherwise when it has no company name.
                xml.WriteElementString("ResidentialAddress", "")
            ElseIf o.Packages(0).DestinationAddress.CompanyName.Trim.Length <= 0 Then
                xml.WriteElementString("ResidentialAddress", "")
            End If
            xml.WriteEndElement()    'address
            xml.WriteEndElement()  'shipto
            xml.WriteStartElement("Service")
            ' Service codes are padded to two digits, so 3 becomes "03" while 12 stays "12".
            Dim serviceName = serviceCode.ToString
            If serviceName.Length < 2 Then
                serviceName = "0" & serviceName
            End If
            xml.WriteElementString("Code", serviceName)
            xml.WriteEndElement() 'Service

            'Packages
            Dim shouldNotWrite As Boolean = True
            ' Packages heavier than 70 pounds are described as several pieces of at most 70 pounds
            ' each.
            Const maxLbsWithoutDimensions As Decimal = 70
            For i As Int32 = 0 To o.Packages.Length - 1
                ShippingServices.Packages.TotalPackageDimensions(o.Packages(i))
                ShippingServices.Packages.Update(o.Packages(i))
                ' TotalPackageDimensions and Update run first, so the weight tested here is the
                ' package as those calls leave it.
                If o.Packages(i).Weight <= maxLbsWithoutDimensions Then
                    WriteSingleUPSPackage(xml, o.Packages(i), shouldNotWrite, o.Packages(i).Weight)
                Else
                    ' Splits the weight into 70-pound pieces plus a remainder: 150 pounds gives
                    ' pieces of 70, 70 and 10, and exactly 140 gives two pieces of 70.
                    Dim remaining As New Decimal(o.Packages(i).Weight)
                    Do While remaining > 0
                        If remaining > maxLbsWithoutDimensions Then
                            WriteSingleUPSPackage(xml, o.Packages(i), shouldNotWrite, maxLbsWithoutDimensions)
                            remaining -= maxLbsWithoutDimensions
                            If remaining < 0 Then remaining = 0
                        Else
                            WriteSingleUPSPackage(xml, o.Packages(i), shouldNotWrite, remaining)
                            remaining = 0
                        End If
                    Loop
                End If
            Next

            xml.WriteEndElement() 'shipment
            xml.WriteEndElement() 'root
            xml.WriteEndDocument()
            xml.Flush()
            xml.Close()
            strResult = sText.GetStringBuilder().ToString()
            ' The finished request is written to the trace so it can be compared with the server's
            ' reply.
            HttpContext.Current.Trace.Write("UPS_RateRequest=" & strResult)
            Return strResult
        End Function

        'BuildUPSRateRequestForPackage
        Private Shared Function BuildUPSRateRequestForPackage(ByVal serviceCode As Int32, ByRef o As Orders.Order, ByVal packageID As Int32) As String
            ' Builds the rate request for the one package chosen by packageID, using that
            ' package's own source and destination addresses. GetUPSRatesForPackage posts the
            ' result after the access-key block, one request per package.
            Dim strResult As String = ""
            Const commaSpace As String = ", "
            Const spaceDash As String = " - "
            Dim sText As New StringWriter
            Dim xml As New XmlTextWriter(sText)
            xml.Formatting = System.Xml.Formatting.Indented
            xml.Indentation = 3
            xml.WriteStartDocument()
            xml.WriteStartElement("RatingServiceSelectionRequest")
            xml.WriteStartElement("Request")
            xml.WriteStartElement("TransactionReference")
            xml.WriteElementString("CustomerContext", "Rate Request")
            xml.WriteElementString("XpciVersion", "1.0001")
            xml.WriteEndElement()
            xml.WriteElementString("RequestAction", "Rate")
            xml.WriteElementString("RequestOption", "Rate")
            xml.WriteEndElement() 'request
            ' The optional PickupType comes from settings and is left out when the setting is
            ' Unknown.
            If WebAppSettings.UpsRatesPickupType <> PickupType.Unknown Then
                Dim PickupCode As String = Convert.ToInt32(WebAppSettings.UpsRatesPickupType).ToString
                If PickupCode.Trim.Length < 2 Then
                    PickupCode = "0" & PickupCode
                End If
                xml.WriteStartElement("PickupType")
                xml.WriteElementString("Code", PickupCode)
                xml.WriteEndElement() 'pickup
            End If
            xml.WriteStartElement("Shipment")
            xml.WriteStartElement("Shipper") 'where from
            xml.WriteStartElement("Address")
            ' The shipper address gives the postal code when present (passed to TrimToLength with
            ' 9), otherwise the city (with 30). The converted ISO country code is written in both
            ' cases.
            If o.Packages(packageID).SourceAddress.PostalCode.Trim.Length > 0 Then
                xml.WriteElementString("PostalCode", XmlTools.TrimToLength(o.Packages(packageID).SourceAddress.PostalCode.Trim, 9))
            Else
                xml.WriteElementString("City", XmlTools.TrimToLength(o.Packages(packageID).SourceAddress.City.Trim, 30))
            End If
            xml.WriteElementString("CountryCode", ContentServices.Countries.GetISOCode(o.Packages(packageID).SourceAddress.CountryCode))
            xml.WriteEndElement()    'address
            xml.WriteEndElement()  'shipper
            xml.WriteStartElement("ShipTo") 'destination
            xml.WriteStartElement("Address")
            If o.Packages(packageID).DestinationAddress.PostalCode.Length > 0 Then
                xml.WriteElementString("PostalCode", o.Packages(packageID).DestinationAddress.PostalCode)
            ElseIf o.Packages(packageID).DestinationAddress.City.Length > 0 Then
                xml.WriteElementString("City", o.Packages(packageID).DestinationAddress.City)
            End If
            If o.Packages(packageID).DestinationAddress.CountryCode.Length > 0 Then
                xml.WriteElementString("CountryCode", ContentServices.Countries.GetISOCode(o.Packages(packageID).DestinationAddress.CountryCode))
            End If
            ' The residential flag is sent when the setting forces it for all shipments, or when
            ' the destination has no company name.
            If WebAppSettings.UpsRatesResidential Then
                xml.WriteElementString("ResidentialAddress", "")
            ElseIf o.Packages(packageID).DestinationAddress.CompanyName.Trim.Length <= 0 Then
                xml.WriteElementString("ResidentialAddress", "")
            End If
            xml.WriteEndElement()    'address
            xml.WriteEndElement()  'shipto
            xml.WriteStartElement("Service")
            ' Single-digit service codes get a leading zero, so 3 becomes "03" and 65 stays "65".
            Dim serviceName = serviceCode.ToString
            If serviceName.Length < 2 Then
                serviceName = "0" & serviceName
            End If
            xml.WriteElementString("Code", serviceName)
            xml.WriteEndElement() 'Service

            'Packages
            Dim shouldNotWrite As Boolean = True
            Const maxLbsWithoutDimensions As Decimal = 70
            ' These calls run before the weight is read, so the 70-pound test below sees the
            ' package as they leave it.
            ShippingServices.Packages.TotalPackageDimensions(o.Packages(packageID))
            ShippingServices.Packages.Update(o.Packages(packageID))

            ' A package of up to 70 pounds is written as a single Package element with its own
            ' weight.
            If o.Packages(packageID).Weight <= maxLbsWithoutDimensions Then
                WriteSingleUPSPackage(xml, o.Packages(packageID), shouldNotWrite, o.Packages(packageID).Weight)
            Else
                ' A heavier package becomes several Package elements of 70 pounds plus one for the
                ' rest, so 95 pounds is sent as 70 and 25. Every piece repeats the same packaging
                ' type.
                Dim remaining As New Decimal(o.Packages(packageID).Weight)
                Do While remaining > 0
                    If remaining > maxLbsWithoutDimensions Then
                        WriteSingleUPSPackage(xml, o.Packages(packageID), shouldNotWrite, maxLbsWithoutDimensions)
                        remaining -= maxLbsWithoutDimensions
                        If remaining < 0 Then remaining = 0
                    Else
                        WriteSingleUPSPackage(xml, o.Packages(packageID), shouldNotWrite, remaining)
                        remaining = 0
                    End If
                Loop
            End If

            xml.WriteEndElement() 'shipment
            xml.WriteEndElement() 'root
            xml.WriteEndDocument()
            xml.Flush()
            xml.Close()
            ' The writer is flushed and closed before the text is read, so the closing tags are
            ' present in the returned string.
            strResult = sText.GetStringBuilder().ToString()
            HttpContext.Current.Trace.Write("UPS_RateRequest=" & strResult)
            Return strResult
        End Function


        ''' <summary>
        ''' Returns True only when the user name, password and license settings are all non-empty.
        ''' </summary>
        Private Shared Function UPSValid(ByRef CurrentOrder As Orders.Order) As Boolean
            Dim _result As Boolean = False
            Dim username As String = ""
            Dim password As String = ""
            Dim dev_Key As String = ""
            username = WebAppSettings.ShippingUpsUsername
            password = WebAppSettings.ShippingUpsPassword
            dev_Key = WebAppSettings.ShippingUpsLicense

            If username.Length > 0 And password.Length > 0 And dev_Key.Length > 0 Then
                _result = True
            End If

            Dim totalweight As Decimal = 0
            For i As Int32 = 0 To CurrentOrder.Items.Length - 1
                totalweight += CurrentOrder.Items(i).Weight
            Next
            If totalweight <= 0 Then totalweight = 0.1

            Return _result

        End Function

        ''' <summary>
        ''' Writes one Package element: packaging type, optional dimensions in inches, weight in
        ''' pounds and an optional oversize marker. The weight argument is the piece being written,
        ''' which may be a 70-pound share of a heavier package. pak supplies the dimensions and the
        ''' check for a zero weight.
        ''' </summary>
        Private Shared Sub WriteSingleUPSPackage(ByRef xw As XmlTextWriter, ByRef pak As Package, ByVal skipDimensions As Boolean, ByVal weight As Decimal)
            Dim girth As Decimal = 0.0
            Dim length As Decimal = 0.0
            Dim width As Decimal = 0.0
            Dim height As Decimal = 0.0
            ' A SortedList enumerates in key order, and the keys 1, 2 and 3 are fixed, so length,
            ' width and height come out in that order; the values are not sorted by size.
            Dim sList As New SortedList(2)
            sList.Add(1, pak.Length)
            sList.Add(2, pak.Width)
            sList.Add(3, pak.Height)
            Dim en As IDictionaryEnumerator = sList.GetEnumerator()
            Dim counter As Int32 = 0
            While en.MoveNext()
                counter += 1
                Select Case counter
                    Case 1
                        length = en.Value
                    Case 2
                        width = en.Value
                    Case 3
                        height = en.Value
                End Select
            End While
            en = Nothing

            ' Girth is twice the width plus twice the height, so width 12 and height 10 give 44.
            girth = width + width + height + height
            xw.WriteStartElement("Package")
            xw.WriteStartElement("PackagingType")
            ' "02" is used unless a packaging type is configured; configured values are padded to
            ' two digits, so 2 becomes "02".
            Dim packTypeCode As String = "02"
            If WebAppSettings.UpsRatesPackageType <> PackagingType.Unknown Then
                packTypeCode = Convert.ToInt32(WebAppSettings.UpsRatesPackageType).ToString
                If packTypeCode.Trim.Length < 2 Then
                    packTypeCode = "0" & packTypeCode
                End If
            End If
            xw.WriteElementString("Code", packTypeCode)
            xw.WriteElementString("Description", "Package")
            xw.WriteEndElement() 'packagingtype
            ' Dimensions are written only when they are not skipped and at least one of them is
            ' positive, each rounded to two decimals. Both builders pass True for skipDimensions,
            ' so neither this element nor the oversize marker is written from them.
            If skipDimensions = False Then
                If length > 0 Or height > 0 Or width > 0 Then
                    xw.WriteStartElement("Dimensions")
                    xw.WriteStartElement("UnitOfMeasure")
                    xw.WriteElementString("Code", "IN")
                    xw.WriteEndElement() 'unit of m
                    xw.WriteElementString("Length", Math.Round(length, 2).ToString)
                    xw.WriteElementString("Width", Math.Round(width, 2).ToString)
                    xw.WriteElementString("Height", Math.Round(height, 2).ToString)
                    xw.WriteEndElement() 'dimensions
                End If
            End If
            ' The zero test uses the whole package weight, not the piece; a package with no weight
            ' is sent as 0.1 pounds.
            If pak.Weight > 0 Then
                xw.WriteStartElement("PackageWeight")
                xw.WriteStartElement("UnitOfMeasure")
                xw.WriteElementString("Code", "LBS")
                xw.WriteEndElement() 'unit of s
                ' Math.Round to one decimal rounds halves to even, so 12.34 becomes 12.3 and 12.25
                ' becomes 12.2.
                xw.WriteElementString("Weight", Math.Round(weight, 1).ToString)
                xw.WriteEndElement() 'Weight
            Else
                xw.WriteStartElement("PackageWeight")
                xw.WriteStartElement("UnitOfMeasure")
                xw.WriteElementString("Code", "LBS")
                xw.WriteEndElement() 'unit of s
                xw.WriteElementString("Weight", Math.Round(0.1, 1).ToString)
                xw.WriteEndElement() 'Weight
            End If
            If skipDimensions = False Then
                'OverSized
                Dim desiredOSize As Decimal = girth + length
                ' Length plus girth decides the oversize class. Over 84 but under 108, with the
                ' piece under 30 pounds, gives "1"; otherwise a piece under 70 pounds gives "2";
                ' 70 pounds or more gives "0". For length 50, width 12 and height 10 the sum is
                ' 94, so a 20-pound piece is marked "1".
                If desiredOSize > 84 Then
                    If desiredOSize < 108 And (weight < 30) Then
                        xw.WriteElementString("OversizePackage", "1")
                    ElseIf (weight < 70) Then
                        xw.WriteElementString("OversizePackage", "2")
                    Else
                        xw.WriteElementString("OversizePackage", "0")
                    End If
                End If
            End If
            xw.WriteEndElement() 'package
        End Sub

        ''' <summary>
        ''' Replaces the list contents with 17 currency codes, USD first; each item uses the code as
        ''' both its text and its value.
        ''' </summary>
        Public Shared Sub PopulateListWithCurrencies(ByVal l As ListItemCollection)
            l.Clear()
            l.Add("USD")
            l.Add("AUD")
            l.Add("CAD")
            l.Add("CHF")
            l.Add("DKK")
            l.Add("EUR")
            l.Add("GBP")
            l.Add("GRD")
            l.Add("HKD")
            l.Add("MXN")
            l.Add("MYR")
            l.Add("NOK")
            l.Add("NZD")
            l.Add("SEK")
            l.Add("SGD")
            l.Add("THB")
            l.Add("TWD")
        End Sub

        ''' <summary>
        ''' Maps a ship method type to its numeric service code, the same table
        ''' GetUPSRatesForPackage uses when it builds a request. Several types share a code, such as
        ''' 65 for both UPSExpressSaverEurope and UPSExpressSaverUS.
        ''' </summary>
        Public Shared Function TranslateBVShipMethodToUPSCode(ByVal shipType As TorriTra.IXNOTRO.Interfaces.ShippingMethodType) As Int32
            Dim returnCode As Int32 = 0
            Select Case shipType
                Case Interfaces.ShippingMethodType.UPS3DaySelect
                    returnCode = 12
                Case Interfaces.ShippingMethodType.UPSExpeditedCanada
                    returnCode = 2
                Case Interfaces.ShippingMethodType.UPSExpressCanada
                    returnCode = 1
                Case Interfaces.ShippingMethodType.UPSExpressEurope
                    returnCode = 7
                Case Interfaces.ShippingMethodType.UPSExpressMexico
                    returnCode = 8
                Case Interfaces.ShippingMethodType.UPSExpressPlus
                    returnCode = 54
                Case Interfaces.ShippingMethodType.UPSExpressSaverCanada
                    returnCode = 13
                Case Interfaces.ShippingMethodType.UPSExpressSaverEurope
                    returnCode = 65
                Case Interfaces.ShippingMethodType.UPSExpressSaverUS
                    returnCode = 65
                Case Interfaces.ShippingMethodType.UPSGround
                    returnCode = 3
                Case Interfaces.ShippingMethodType.UPSNextDayAir
                    returnCode = 1
                Case Interfaces.ShippingMethodType.UPSNextDayAirEarlyAM
                    returnCode = 14
                Case Interfaces.ShippingMethodType.UPSNextDayAirSaver
                    returnCode = 13
                Case Interfaces.ShippingMethodType.UPSSecondDayAir
                    returnCode = 2
                Case Interfaces.ShippingMethodType.UPSSecondDayAirAM
                    returnCode = 59
                Case Interfaces.ShippingMethodType.UPSStandard
                    returnCode = 11
                Case Interfaces.ShippingMethodType.UPSWorldwideExpedited
                    returnCode = 8
                Case Interfaces.ShippingMethodType.UPSWorldwideExpress
                    returnCode = 7
                Case Interfaces.ShippingMethodType.UPSWorldwideExpressPlus
                    returnCode = 54
                ' Any type not listed, including non-UPS types, returns 3, the code used for
                ' UPSGround.
                Case Else
                    'Defaulting to ground
                    returnCode = 3
            End Select
            Return returnCode
        End Function

        ''' <summary>
        ''' Maps a numeric service code back to a ship method type. Where several types share a
        ''' code, only one of them comes back: 1 returns UPSNextDayAir and never UPSExpressCanada,
        ''' and 65 returns UPSExpressSaverUS.
        ''' </summary>
        Public Shared Function TranslateUPSCodeToBVShipType(ByVal upsCode As Integer) As Interfaces.ShippingMethodType
            ' Codes not in the list, such as 0 or 99, return UPSStandard.
            Dim returnType As Interfaces.ShippingMethodType = Interfaces.ShippingMethodType.UPSStandard
            Select Case upsCode
                Case 1
                    returnType = Interfaces.ShippingMethodType.UPSNextDayAir
                Case 2
                    returnType = Interfaces.ShippingMethodType.UPSSecondDayAir
                Case 3
                    returnType = Interfaces.ShippingMethodType.UPSGround
                Case 7
                    returnType = Interfaces.ShippingMethodType.UPSWorldwideExpress
                Case 8
                    returnType = Interfaces.ShippingMethodType.UPSWorldwideExpedited
                Case 11
                    returnType = Interfaces.ShippingMethodType.UPSStandard
                Case 12
                    returnType = Interfaces.ShippingMethodType.UPS3DaySelect
                Case 13
                    returnType = Interfaces.ShippingMethodType.UPSNextDayAirSaver
                Case 14
                    returnType = Interfaces.ShippingMethodType.UPSNextDayAirEarlyAM
                Case 54
                    returnType = Interfaces.ShippingMethodType.UPSWorldwideExpressPlus
                Case 59
                    returnType = Interfaces.ShippingMethodType.UPSSecondDayAirAM
                Case 65
                    returnType = Interfaces.ShippingMethodType.UPSExpressSaverUS
            End Select
            Return returnType
        End Function

    End Class

End Namespace
