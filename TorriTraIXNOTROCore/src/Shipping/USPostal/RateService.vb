Imports System.Web
Imports System.Xml
Imports System.Net
Imports System.IO
Imports System.Text.RegularExpressions

Imports TorriTra.IXNOTRO.Core.Orders

Namespace Shipping.USPostal
	
	''' <summary>
	''' Rates one configured shipping method against the postal rate interface and appends the
	''' resulting customer options to a caller's list. All members are Shared and the class holds no
	''' state.
	''' </summary>
	Public Class RateService
		Public Sub New()
		End Sub

		''' <summary>
		''' Appends zero or more AvailableShippingMethod entries to methods for the given method
		''' type. Returns False only when an exception reaches this level. Each USPS_ helper logs
		''' and swallows its own failures, so a True result can still add nothing.
		''' </summary>
		Public Shared Function Calculate(ByVal currentOrder As Order, ByVal currentMethod As ShipMethod, ByRef methods As ArrayList) As Boolean
			Calculate = False
			Try
				' Domestic versus international is decided from the first package alone, and both
				' "en-US" and "US" count as the United States. A method type that does not belong
				' to the chosen branch adds nothing.
				If (currentOrder.Packages(0).SourceAddress.CountryCode = "en-US" Or currentOrder.Packages(0).SourceAddress.CountryCode = "US") And (currentOrder.Packages(0).DestinationAddress.CountryCode = "en-US" Or currentOrder.Packages(0).DestinationAddress.CountryCode = "US") Then
					Select Case currentMethod.Type
						Case ShippingMethodType2.USPostalServiceBoundPrintedMaterial
							USPS_BoundPrintedMaterial(currentOrder, methods, currentMethod)
						Case ShippingMethodType2.USPostalServiceExpress
							USPS_Express(currentOrder, methods, currentMethod)
						Case ShippingMethodType2.USPostalServiceInternational
							USPS_International(currentOrder, methods, currentMethod)
						Case ShippingMethodType2.USPostalServiceLibrary
							USPS_Library(currentOrder, methods, currentMethod)
						Case ShippingMethodType2.USPostalServiceMedia
							USPS_Media(currentOrder, methods, currentMethod)
						Case ShippingMethodType2.USPostalServiceParcel
							USPS_Parcel(currentOrder, methods, currentMethod)
						Case ShippingMethodType2.USPostalServicePriority
							USPS_Priority(currentOrder, methods, currentMethod)
						Case ShippingMethodType2.USPostalServiceFirstClass
							USPS_FirstClass(currentOrder, methods, currentMethod)
					End Select
				Else
					' International can be chosen in both branches, but USPS_Global returns no
					' usable rates when any package ships inside the US.
					Select Case currentMethod.Type
						Case ShippingMethodType2.USPostalServiceInternational
							USPS_International(currentOrder, methods, currentMethod)
						Case ShippingMethodType2.USPostalServiceGlobalExpress
							USPS_GlobalExpress(currentOrder, methods, currentMethod)
						Case ShippingMethodType2.USPostalServiceGlobalExpressGuaranteed
							USPS_GlobalExpressGuaranteed(currentOrder, methods, currentMethod)
						Case ShippingMethodType2.USPostalServiceGlobalPriorityMail
							USPS_GlobalPriority(currentOrder, methods, currentMethod)
					End Select
				End If
				Calculate = True
			Catch ex As Exception
				EventLog.LogEvent(ex)
				Calculate = False
			End Try
		End Function

		''' <summary>
		''' This and the six domestic helpers that follow share one shape. Each asks for a total
		''' rate, drops the option when the rate is not positive, then adds the store markup.
		''' </summary>
		Private Shared Sub USPS_FirstClass(ByRef o As Order, ByRef validMethods As ArrayList, ByVal currentMethod As ShipMethod)
			Dim method As AvailableShippingMethod
			Try
				method = New AvailableShippingMethod
				method.DisplayName = "US Postal Service - First Class"
				method.ServiceCode = currentMethod.ID
				method.ShippingType = ShippingMethodType2.USPostalServiceFirstClass
				' A value of -1 means no rate or a non-domestic order, and the check below filters
				' it out.
				method.Cost = USPS_Domestic("First Class", o)
				If method.Cost > 0 Then
					If currentMethod.Adjustment <> 0 Then
						If currentMethod.AdjustmentType = ShippingMethodAdjustmentType.DollarAmount Then
							' The markup is applied only after the rate is known to be positive,
							' so a failed lookup never shows up as a price equal to the markup.
							method.Cost += currentMethod.Adjustment
						Else ' 2=percentage
							' Adjustment is a whole percentage. A 12.00 rate with Adjustment 25
							' becomes 12.00 + 3.00 = 15.00, and a negative Adjustment lowers the
							' price.
							method.Cost += (method.Cost * (currentMethod.Adjustment / 100))
						End If
					End If
					validMethods.Add(method)
				End If
				method = Nothing

			Catch ex As Exception
				EventLog.LogEvent(ex)
			End Try
		End Sub
		Private Shared Sub USPS_Express(ByRef o As Order, ByRef validMethods As ArrayList, ByVal currentMethod As ShipMethod)
			Dim method As AvailableShippingMethod
			Try
				method = New AvailableShippingMethod
				method.DisplayName = "US Postal Service - Express"
				method.ServiceCode = currentMethod.ID
				method.ShippingType = ShippingMethodType2.USPostalServiceExpress
				method.Cost = USPS_Domestic("Express", o)
				If method.Cost > 0 Then
					If currentMethod.Adjustment <> 0 Then
						If currentMethod.AdjustmentType = ShippingMethodAdjustmentType.DollarAmount Then
							method.Cost += currentMethod.Adjustment
						Else ' 2=percentage
							method.Cost += (method.Cost * (currentMethod.Adjustment / 100))
						End If
					End If
					validMethods.Add(method)
				End If
				method = Nothing
			Catch ex As Exception
				EventLog.LogEvent(ex)
			End Try
		End Sub
		Private Shared Sub USPS_Priority(ByRef o As Order, ByRef validMethods As ArrayList, ByVal currentMethod As ShipMethod)
			Dim method As AvailableShippingMethod
			Try
				method = New AvailableShippingMethod
				method.DisplayName = "US Postal Service - Priority"
				method.ServiceCode = currentMethod.ID
				method.ShippingType = ShippingMethodType2.USPostalServicePriority
				method.Cost = USPS_Domestic("Priority", o)
				If method.Cost > 0 Then
					If currentMethod.Adjustment <> 0 Then
						If currentMethod.AdjustmentType = ShippingMethodAdjustmentType.DollarAmount Then
							method.Cost += currentMethod.Adjustment
						Else ' 2=percentage
							method.Cost += (method.Cost * (currentMethod.Adjustment / 100))
						End If
					End If
					validMethods.Add(method)
				End If
				method = Nothing
			Catch ex As Exception
				EventLog.LogEvent(ex)
			End Try
		End Sub
		Private Shared Sub USPS_Parcel(ByRef o As Order, ByRef validMethods As ArrayList, ByVal currentMethod As ShipMethod)
			Dim method As AvailableShippingMethod
			Try
				method = New AvailableShippingMethod
				method.DisplayName = "US Postal Service - Parcel"
				method.ServiceCode = currentMethod.ID
				method.ShippingType = ShippingMethodType2.USPostalServiceParcel
				method.Cost = USPS_Domestic("Parcel", o)
				If method.Cost > 0 Then
					If currentMethod.Adjustment <> 0 Then
						If currentMethod.AdjustmentType = ShippingMethodAdjustmentType.DollarAmount Then
							method.Cost += currentMethod.Adjustment
						Else ' 2=percentage
							method.Cost += (method.Cost * (currentMethod.Adjustment / 100))
						End If
					End If
					validMethods.Add(method)
				End If
				method = Nothing
			Catch ex As Exception
				EventLog.LogEvent(ex)
			End Try
		End Sub
		Private Shared Sub USPS_BoundPrintedMaterial(ByRef o As Order, ByRef validMethods As ArrayList, ByVal currentMethod As ShipMethod)
			Dim method As AvailableShippingMethod
			Try
				method = New AvailableShippingMethod
				method.DisplayName = "US Postal Service - Bound Printed Material"
				method.ServiceCode = currentMethod.ID
				method.ShippingType = ShippingMethodType2.USPostalServiceBoundPrintedMaterial
				method.Cost = USPS_Domestic("BPM", o)
				If method.Cost > 0 Then
					If currentMethod.Adjustment <> 0 Then
						If currentMethod.AdjustmentType = ShippingMethodAdjustmentType.DollarAmount Then
							method.Cost += currentMethod.Adjustment
						Else ' 2=percentage
							method.Cost += (method.Cost * (currentMethod.Adjustment / 100))
						End If
					End If
					validMethods.Add(method)
				End If
				method = Nothing
			Catch ex As Exception
				EventLog.LogEvent(ex)
			End Try
		End Sub
		Private Shared Sub USPS_Library(ByRef o As Order, ByRef validMethods As ArrayList, ByVal currentMethod As ShipMethod)
			Dim method As AvailableShippingMethod
			Try
				method = New AvailableShippingMethod
				method.DisplayName = "US Postal Service - Library"
				method.ServiceCode = currentMethod.ID
				method.ShippingType = ShippingMethodType2.USPostalServiceLibrary
				method.Cost = USPS_Domestic("Library", o)
				If method.Cost > 0 Then
					If currentMethod.Adjustment <> 0 Then
						If currentMethod.AdjustmentType = ShippingMethodAdjustmentType.DollarAmount Then
							method.Cost += currentMethod.Adjustment
						Else ' 2=percentage
							method.Cost += (method.Cost * (currentMethod.Adjustment / 100))
						End If
					End If
					validMethods.Add(method)
				End If
				method = Nothing
			Catch ex As Exception
				EventLog.LogEvent(ex)
			End Try
		End Sub
		Private Shared Sub USPS_Media(ByRef o As Order, ByRef validMethods As ArrayList, ByVal currentMethod As ShipMethod)
			Dim method As AvailableShippingMethod
			Try
				method = New AvailableShippingMethod
				method.DisplayName = "US Postal Service - Media"
				method.ServiceCode = currentMethod.ID
				method.ShippingType = ShippingMethodType2.USPostalServiceMedia
				method.Cost = USPS_Domestic("Media", o)
				If method.Cost > 0 Then
					If currentMethod.Adjustment <> 0 Then
						If currentMethod.AdjustmentType = ShippingMethodAdjustmentType.DollarAmount Then
							method.Cost += currentMethod.Adjustment
						Else ' 2=percentage
							method.Cost += (method.Cost * (currentMethod.Adjustment / 100))
						End If
					End If
					validMethods.Add(method)
				End If
				method = Nothing
			Catch ex As Exception
				EventLog.LogEvent(ex)
			End Try
		End Sub
		Private Shared Sub USPS_International(ByRef o As Order, ByRef validMethods As ArrayList, ByVal currentMethod As ShipMethod)
			Try
				' Get available methods from USPS
				Dim globalMethods() As AvailableShippingMethod = USPS_Global(o, 70) ' 70 is the largest package the USPS will ship international
				Dim i As Integer
				For i = 0 To globalMethods.Length - 1
					' Adjust the price
					globalMethods(i).ServiceCode = currentMethod.ID
					globalMethods(i).ShippingType = ShippingMethodType2.USPostalServiceInternational
					If globalMethods(i).Cost > 0 Then
						If currentMethod.Adjustment <> 0 Then
							If currentMethod.AdjustmentType = ShippingMethodAdjustmentType.DollarAmount Then
								globalMethods(i).Cost += currentMethod.Adjustment
							Else ' 2=percentage
								globalMethods(i).Cost += (globalMethods(i).Cost * (currentMethod.Adjustment / 100))
							End If
						End If
						validMethods.Add(globalMethods(i))
					End If

				Next
			Catch ex As Exception
				EventLog.LogEvent(ex)
			End Try
		End Sub

		''' <summary>
		''' Builds one RateRequest covering every package and returns the summed postage. It returns
		''' -1 when a destination is outside the US, when the response cannot be read, when a
		''' package gets an error, or when no Postage element comes back. Request failures are not caught here; they reach the calling
		''' helper's Try.
		''' </summary>
		Private Shared Function USPS_Domestic(ByVal sService As String, ByRef o As Order) As Decimal
			Dim Result As Decimal = -1
			Dim USPS_HTTP_REQ As String = ""
			USPS_HTTP_REQ = WebAppSettings.ShippingUSPostalServer
			USPS_HTTP_REQ &= "?API=Rate&XML="
			Dim usposOption As String = ""
			Dim ms As New System.IO.MemoryStream
			Dim xw As New XmlTextWriter(ms, System.Text.Encoding.UTF8)
			xw.Formatting = Formatting.None
			With xw
				.WriteStartElement("RateRequest")
				.WriteAttributeString("USERID", WebAppSettings.ShippingUSPostalUsername)
				.WriteAttributeString("PASSWORD", WebAppSettings.ShippingUSPostalPassword)

				Dim id As Integer = -1
				Dim pounds As Decimal
				Dim dPounds As Double
				Dim dPoundsB As Integer
				Dim iPoundsB As Integer
				Dim currentPackage As Package
				Dim packageIndex As Integer
				If Not o.Packages Is Nothing Then
					For packageIndex = 0 To o.Packages.Length - 1
						' A single foreign destination aborts the whole domestic rate, and no
						' request is sent.
						If o.Packages(packageIndex).DestinationAddress.CountryCode <> "en-US" AndAlso o.Packages(packageIndex).DestinationAddress.CountryCode <> "US" Then
							' Not domestic - bail out
							Return -1
						End If
						' Get rate for each package
						currentPackage = o.Packages(packageIndex)
						' Weight is read only after these two calls, so anything they refresh on
						' the package is included.
						ShippingServices.Packages.TotalPackageDimensions(currentPackage)
						ShippingServices.Packages.Update(currentPackage)
						pounds = CDec(currentPackage.Weight)
						' Weights under 0.1 lb are raised to 0.1, so an empty or weightless
						' package still gets a rate.
						If pounds < 0.1 Then pounds = 0.1
						dPounds = 0
						' dPoundsB holds whole pounds, rounded down. iPoundsB holds the value from
						' DecimalPoundsToOunces and is sent alongside it.
						dPounds = Math.Floor(CDbl(pounds))
						dPoundsB = 0
						dPoundsB = CInt(dPounds)
						iPoundsB = 0
						iPoundsB = TorriTra.Utilities.Conversions.DecimalPoundsToOunces(pounds)

						Dim packageSize As Decimal = (currentPackage.Length + (2 * currentPackage.Width) + (2 * currentPackage.Height))
						Dim sizeOfPackage As String = ""
						Dim machinable As String = "Regular"
						Select Case sService.ToLower
							Case "parcel", "library", "bpm", "media"
								' This applies only to these four services. A weight from 1
								' through 35 lb inclusive gives "True", and anything else gives
								' "False".
								If pounds > 35 Or pounds < 1 Then
									sizeOfPackage = "False"
								Else
									sizeOfPackage = "True"
								End If
							Case Else
								' Do nothing, any dimension is acceptable
						End Select

						' Handle rates over 70 pounds
						Dim iMaxWeight As Integer = 70 ' 70 is the max weight for domestic
						' Packages of 70 lb or more are split into 70 lb pieces. For example, 150
						' lb is sent as 70, then 70, then 10 lb with the ounce value. Exactly 70
						' lb is sent once, with its ounces.
						Select Case dPoundsB
							Case Is >= iMaxWeight
								Do While dPoundsB > 0 'This handles subsequent packages if user requires more than one for weight on one item
									If dPoundsB > iMaxWeight Then
										' id starts at -1, so Package IDs run 0, 1, 2 and so on
										' across every package and piece in the one request.
										id += 1
										WriteSingleDomesticPackage(xw, id, sService, currentPackage.SourceAddress.PostalCode, currentPackage.DestinationAddress.PostalCode, iMaxWeight, 0, machinable, sizeOfPackage, "None")
										dPoundsB = dPoundsB - iMaxWeight
										If dPoundsB < 0 Then dPoundsB = 0
									Else
										id += 1
										WriteSingleDomesticPackage(xw, id, sService, currentPackage.SourceAddress.PostalCode, currentPackage.DestinationAddress.PostalCode, dPoundsB, iPoundsB, machinable, sizeOfPackage, "None")
										dPoundsB = 0
									End If
								Loop
							Case Else
								id += 1
								WriteSingleDomesticPackage(xw, id, sService, currentPackage.SourceAddress.PostalCode, currentPackage.DestinationAddress.PostalCode, dPoundsB, iPoundsB, machinable, sizeOfPackage, "None")
						End Select
					Next
				End If
			End With
			xw.WriteEndElement()
			xw.Flush()
			xw.Close()
			' The UTF-8 writer puts a byte-order mark before the XML. The next line drops that
			' leading character so the query text starts with "<".
			usposOption = New String(System.Text.Encoding.UTF8.GetChars(ms.ToArray()))
			If Not usposOption.StartsWith("<", StringComparison.Ordinal) Then usposOption = usposOption.Substring(1, usposOption.Length - 1)
			xw = Nothing
			ms = Nothing
			Dim rest As String = "" ' HTTP response
			' The XML is URL-encoded into the query string of a single GET request.
			rest = readHtmlPage(USPS_HTTP_REQ & HttpContext.Current.Server.UrlEncode(usposOption))
			' Credentials are masked before tracing. The base URL traced next carries none.
			HttpContext.Current.Trace.Write("US Postal Request", MaskCredentials(usposOption))
			HttpContext.Current.Trace.Write(USPS_HTTP_REQ)
			HttpContext.Current.Trace.Write("US Postal Response", rest)
			'Process the XML response
			Dim originalAmount As String = ""
			Dim errMsg As String = ""
			Try
				Dim xd As New System.Xml.XmlDocument
				' With no resolver, DTDs and external entities named in the response are not
				' fetched.
				xd.XmlResolver = Nothing
				xd.LoadXml(rest)
				Dim i, ii, jj As Integer
				Dim nodeList As System.Xml.XmlNodeList
				Dim n As System.Xml.XmlNode
				' A top-level Error element means the whole request failed. Its text is only
				' traced, and Result stays -1.
				If xd.DocumentElement.Name = "Error" Then
					' process errors
					nodeList = xd.GetElementsByTagName("Error")
					n = nodeList.Item(0)
					For i = 0 To n.ChildNodes.Count - 1
						Dim node As XmlNode = n.ChildNodes.Item(i)
						Select Case node.Name
							Case "Source"
								' Source, Number and Description are joined with spaces into
								' errMsg, which is traced but never returned.
								errMsg &= " " & node.FirstChild.Value
							Case "Number"
								errMsg &= " " & node.FirstChild.Value
							Case "Description"
								errMsg &= " " & node.FirstChild.Value
							Case "HelpFile"
							Case "HelpContext"
						End Select
					Next
				Else
					' Process errors, pounds, ounces, etc
					nodeList = xd.GetElementsByTagName("Package")
					For i = 0 To nodeList.Count - 1
						n = nodeList.Item(i)
						For ii = 0 To n.ChildNodes.Count - 1
							Dim node As XmlNode = n.ChildNodes.Item(ii)
							Select Case node.Name
								' A per-package error does not stop the loop, but it makes the
								' result -1 below, so no total covers only some packages.
								Case "Error"
									' An error occured
									For jj = 0 To node.ChildNodes.Count - 1
										Dim nn As XmlNode = node.ChildNodes.Item(jj)
										Select Case nn.Name
											Case "Source"
												errMsg &= " " & nn.FirstChild.Value
											Case "Number"
												errMsg &= " " & nn.FirstChild.Value
											Case "Description"
												errMsg &= " " & nn.FirstChild.Value
											Case "HelpFile"
											Case "HelpContext"
										End Select
									Next

								Case "ZipOrigination" ' Ignore these tags
								Case "ZipDestination" ' Ignore these tags
								Case "Pounds" ' Ignore these tags
								Case "Ounces" ' Ignore these tags
								Case "Zone" ' Ignore these tags
								Case "Postage" ' This is the one we want
									' -1 marks "not yet set", so the first Postage replaces it
									' rather than being added to it. For example, postages of 4.05
									' and 6.20 give 10.25.
									If Result = -1 Then
										Result = CDec(Convert.ToDouble(node.FirstChild.Value))
									Else
										Result = CDec(Convert.ToDouble(Result) + Convert.ToDouble(node.FirstChild.Value))
									End If
									' Only the last Postage is kept here. It serves as evidence
									' that at least one rate came back.
									originalAmount = node.FirstChild.Value
								Case "RestrictionCodes" ' Ignore these tags
								Case "RestrictionDescription"
								Case Else
							End Select
						Next
					Next
				End If
			Catch exp As Exception
				' xml error
				HttpContext.Current.Trace.Write("Error With XML: " & exp.Message & " " & exp.Source)
			End Try
			HttpContext.Current.Trace.Write("Total Rate = " & Result)
			HttpContext.Current.Trace.Write("Postage = " & originalAmount)
			HttpContext.Current.Trace.Write("Errors = " & errMsg)
			' With no Postage element at all, or with any error, the result is -1.
			If originalAmount.Length <= 0 OrElse errMsg.Length > 0 Then Result = -1
			Return Result
		End Function
		''' <summary>
		''' Writes one Package element. Machinable is written only for the four services listed
		''' below, and the other values are written as passed.
		''' </summary>
		Private Shared Sub WriteSingleDomesticPackage(ByRef xw As XmlTextWriter, ByVal id As Integer, ByVal service As String, ByVal zipFrom As String, ByVal zipTo As String, ByVal pounds As String, ByVal ounces As String, ByVal size As String, ByVal machinable As String, ByVal container As String)
			With xw
				.WriteStartElement("Package")
				.WriteAttributeString("ID", id.ToString)
				.WriteElementString("Service", service.Trim)
				.WriteElementString("ZipOrigination", zipFrom.Trim)
				.WriteElementString("ZipDestination", zipTo.Trim)
				.WriteElementString("Pounds", pounds)
				.WriteElementString("Ounces", ounces)
				.WriteElementString("Container", container)
				.WriteElementString("Size", size)
				Select Case service.Trim.ToLower
					Case "parcel", "library", "bpm", "media"
						.WriteElementString("Machinable", machinable)
					Case Else
						' Do nothing
				End Select
				.WriteEndElement()
			End With
		End Sub
		''' <summary>
		''' Builds one IntlRateRequest and returns one entry per service offered for the first
		''' Package element, with Cost summed over all Package elements. It returns a one-element
		''' array holding Nothing when any package ships to the US, or when parsing fails before the
		''' array is rebuilt, and no entry when a package gets an error.
		''' </summary>
		Private Shared Function USPS_Global(ByRef o As Order, ByVal maxWeight As Integer) As AvailableShippingMethod()
			Dim Result(0) As AvailableShippingMethod
			Dim USPS_HTTP_REQ As String = ""
			USPS_HTTP_REQ = WebAppSettings.ShippingUSPostalServer
			USPS_HTTP_REQ &= "?API=IntlRate&XML="
			Dim usposOption As String = ""
			Dim ms As New System.IO.MemoryStream
			Dim xw As New XmlTextWriter(ms, System.Text.Encoding.UTF8)
			With xw
				.WriteStartElement("IntlRateRequest")
				.WriteAttributeString("USERID", WebAppSettings.ShippingUSPostalUsername)
				.WriteAttributeString("PASSWORD", WebAppSettings.ShippingUSPostalPassword)
				Dim id As Integer = -1
				Dim pounds As Decimal
				Dim dPounds As Double
				Dim dPoundsB As Integer
				Dim iPoundsB As Integer
				Dim currentPackage As Package
				Dim packageIndex As Integer
				If Not o.Packages Is Nothing Then
					For packageIndex = 0 To o.Packages.Length - 1
						If o.Packages(packageIndex).DestinationAddress.CountryCode = "en-US" Or o.Packages(packageIndex).DestinationAddress.CountryCode = "US" Then
							' DOMESTIC BAILOUT
							Dim i As Integer
							For i = 0 To Result.Length - 1
								Result(i) = Nothing
							Next
							Return Result
						End If
						currentPackage = o.Packages(packageIndex)
						ShippingServices.Packages.TotalPackageDimensions(currentPackage)
						ShippingServices.Packages.Update(currentPackage)
						pounds = CDec(currentPackage.Weight)
						If pounds < 0.1 Then pounds = 0.1
						dPounds = 0
						dPounds = Math.Floor(CDbl(pounds))
						dPoundsB = 0
						dPoundsB = CInt(dPounds)
						iPoundsB = 0
						iPoundsB = TorriTra.Utilities.Conversions.DecimalPoundsToOunces(pounds)
						Dim iMaxWeight As Integer = maxWeight ' Max service type weight

						Dim intlType As String = "Package"
						' The country always comes from the first package's address, even for
						' later packages. The name must match the interface's country list, which
						' is why United Kingdom is renamed.
						Dim country As String = ContentServices.Countries.GetByCode(o.Packages(0).DestinationAddress.CountryCode).DisplayName
						If country = "United Kingdom" Then country = "United Kingdom (Great Britain)"
						id += 1
						Select Case dPoundsB
							' This is the same splitting as the domestic request, but at
							' maxWeight, which each caller picks for its service.
							Case Is >= iMaxWeight
								Do While dPoundsB > 0 'This handles subsequent packages if user requires more than one for weight on one item
									If dPoundsB > iMaxWeight Then
										id += 1
										WriteSingleGlobalPackage(xw, id, intlType, country, iMaxWeight, 0)
										dPoundsB = dPoundsB - iMaxWeight
										If dPoundsB < 0 Then dPoundsB = 0
									Else
										id += 1
										WriteSingleGlobalPackage(xw, id, intlType, country, dPoundsB, iPoundsB)
										dPoundsB = 0
									End If
								Loop
							Case Else
								id += 1
								WriteSingleGlobalPackage(xw, id, intlType, country, dPoundsB, iPoundsB)
						End Select
					Next
				End If
			End With
			xw.WriteEndElement()
			xw.Flush()
			xw.Close()
			usposOption = New String(System.Text.Encoding.UTF8.GetChars(ms.ToArray()))
			If Not usposOption.StartsWith("<", StringComparison.Ordinal) Then usposOption = usposOption.Substring(1, usposOption.Length - 1)
			xw = Nothing
			ms = Nothing
			Dim rest As String = "" ' HTTP response
			rest = readHtmlPage(USPS_HTTP_REQ & HttpContext.Current.Server.UrlEncode(usposOption))
			HttpContext.Current.Trace.Write(MaskCredentials(usposOption))
			HttpContext.Current.Trace.Write(USPS_HTTP_REQ)
			HttpContext.Current.Trace.Write(rest)
			'Process the XML response
			Dim methods As New ArrayList()
			Dim method As AvailableShippingMethod
			Dim errMsg As String = ""
			Try
				Dim xd As New System.Xml.XmlDocument
				xd.XmlResolver = Nothing
				xd.LoadXml(rest)
				Dim i, ii, jj As Integer
				Dim nodeList As System.Xml.XmlNodeList
				Dim n As System.Xml.XmlNode
				If xd.DocumentElement.Name = "Error" Then
					' process errors
					nodeList = xd.GetElementsByTagName("Error")
					n = nodeList.Item(0)
					For i = 0 To n.ChildNodes.Count - 1
						Dim node As XmlNode = n.ChildNodes.Item(i)
						Select Case node.Name
							Case "Source"
								errMsg &= " " & node.FirstChild.Value
							Case "Number"
								errMsg &= " " & node.FirstChild.Value
							Case "Description"
								errMsg &= " " & node.FirstChild.Value
							Case "HelpFile"
							Case "HelpContext"
						End Select
					Next
				Else
					' Process errors, pounds, ounces, etc
					nodeList = xd.GetElementsByTagName("Package")
					For i = 0 To nodeList.Count - 1
						n = nodeList.Item(i)
						For ii = 0 To n.ChildNodes.Count - 1
							' A fresh method is created for each child node. Only a Service child
							' gives it a cost and name, so other nodes fail the Cost > 0 check
							' below.
							method = New AvailableShippingMethod()
							method.ShippingType = ShippingMethodType2.USPostalServiceInternational
							Dim node As XmlNode = n.ChildNodes.Item(ii)
							Select Case node.Name
								Case "Error"
									' An error occured
									For jj = 0 To node.ChildNodes.Count - 1
										Dim nn As XmlNode = node.ChildNodes.Item(jj)
										Select Case nn.Name
											Case "Source"
												errMsg &= " " & nn.FirstChild.Value
											Case "Number"
												errMsg &= " " & nn.FirstChild.Value
											Case "Description"
												errMsg &= " " & nn.FirstChild.Value
											Case "HelpFile"
											Case "HelpContext"
										End Select
									Next

								Case "Service"
									Dim count As Integer = 0
									Dim nn As XmlNode
									For count = 0 To node.ChildNodes.Count - 1
										nn = node.ChildNodes.Item(count)
										Select Case nn.Name
											Case "Postage"
												method.Cost = Decimal.Parse(nn.FirstChild.Value)
											Case "SvcDescription"
												method.DisplayName = nn.FirstChild.Value
										End Select
									Next
									nn = Nothing
								Case "ZipDestination" ' Ignore these tags
								Case "Pounds" ' Ignore these tags
								Case "Ounces" ' Ignore these tags
								Case "Zone" ' Ignore these tags
								Case "Postage" ' Ignore these tags
								Case "RestrictionCodes" ' Ignore these tags
								Case "RestrictionDescription"
								Case Else
							End Select
							If method.Cost > 0 Then
								' Services from the first Package element define the list, and
								' later packages only add cost to the entry with the same
								' DisplayName. For example, EMS at 30.00 for package 0 and 25.00
								' for package 1 gives 55.00. A service missing from the first
								' package is never offered.
								If i = 0 Then
									methods.Add(method)
								Else
									Dim j As Integer = 0
									For j = 0 To methods.Count - 1
										If CType(methods(j), AvailableShippingMethod).DisplayName = method.DisplayName Then
											Dim prevMethod As AvailableShippingMethod = CType(methods(j), AvailableShippingMethod)
											prevMethod.Cost += method.Cost
										End If
									Next
								End If
							End If
						Next
					Next
				End If
				' A package the service could not rate leaves no total to offer.
				If errMsg.Length > 0 Then methods.Clear()
				' Return array
				ReDim Result(methods.Count - 1)
				' With no services, Result was just resized to a zero-length array.
				Dim kk As Integer = 0
				For kk = 0 To methods.Count - 1
					Result(kk) = CType(methods(kk), AvailableShippingMethod)
				Next
			Catch exp As Exception
				' xml error
				HttpContext.Current.Trace.Write("Error With XML: " & exp.Message & " " & exp.Source)
			End Try
			HttpContext.Current.Trace.Write("Errors = " & errMsg)
			Return Result
		End Function
		''' <summary>
		''' Offers only the EMS service. The split weight depends on the destination's display name,
		''' matched exactly after trimming, and unlisted countries use 44.
		''' </summary>
		Private Shared Sub USPS_GlobalExpress(ByRef o As Order, ByRef validMethods As ArrayList, ByVal currentMethod As ShipMethod)
			Try
				' Get available methods from USPS
				Dim MaxWeight As Integer = 44 ' Default 44 for most Global Express countries
				Dim country As String = ContentServices.Countries.GetByCode(o.Packages(0).DestinationAddress.CountryCode).DisplayName.Trim
				Select Case country
					Case "Albania", "Pakistan", "Romania", "Tanzania", "Uganda", "Vanuatu"
						MaxWeight = 22
					Case "Chile", "El Salvador", "Israel", "Taiwan"
						MaxWeight = 33
					Case "Brazil"
						MaxWeight = 50
					Case "Andorra", "Austria", "Belgium", "Canada", "China", "Czech Republic", "Denmark", "Eritrea", "Finland", "France", "French Guiana", "Georgia", "Germany", "Great Britain", "Greece", "Guadeloupe", "Hong Kong", "Ireland", "Italy", "Japan", "Jordan", "Korea", "Liechtenstein", "Luxembourg", "Macao", "Macedonia", "Malaysia", "Malta", "Martinique", "Mexico", "Morocco", "Netherlands", "Norway", "Portugal", "San Marino", "Saudi Arabia", "Singapore", "Slovakia", "Spain", "Sweden", "Switzerland", "Vatican City", "Yemen"
						MaxWeight = 66
					Case "Faroe Islands", "Haiti", "Serbia"
						MaxWeight = 70
					Case Else
						MaxWeight = 44
				End Select
				Dim globalMethods() As AvailableShippingMethod = USPS_Global(o, MaxWeight)
				Dim i As Integer
				For i = 0 To globalMethods.Length - 1
					' This is an exact match on the name the interface returns. Any change in that
					' text drops the option.
					If globalMethods(i).DisplayName = "Global Express Mail (EMS)" Then
						globalMethods(i).ServiceCode = currentMethod.ID		'NOTE: This should be left alone
						globalMethods(i).ShippingType = ShippingMethodType2.USPostalServiceGlobalExpress		'NOTE: This should be left alone
						If globalMethods(i).Cost > 0 Then
							If currentMethod.Adjustment <> 0 Then
								If currentMethod.AdjustmentType = ShippingMethodAdjustmentType.DollarAmount Then
									globalMethods(i).Cost += currentMethod.Adjustment
								Else ' 2=percentage
									globalMethods(i).Cost += (globalMethods(i).Cost * (currentMethod.Adjustment / 100))
								End If
							End If
							validMethods.Add(globalMethods(i))
						End If
					End If
				Next
			Catch ex As Exception
				EventLog.LogEvent(ex)
			End Try

		End Sub
		Private Shared Sub USPS_GlobalExpressGuaranteed(ByRef o As Order, ByRef validMethods As ArrayList, ByVal currentMethod As ShipMethod)
			Try
				' Get available methods from USPS
				Dim globalMethods() As AvailableShippingMethod = USPS_Global(o, 70) ' Note: use the max weight here 70, USPS will give the correct rates for the package given, based on weight
				Dim i As Integer
				For i = 0 To globalMethods.Length - 1
					If globalMethods(i).DisplayName = "Global Express Guaranteed Non-Document Service" Then
						globalMethods(i).DisplayName = "Global Express Guaranteed (GXG)"	'NOTE: This should be left alone
						globalMethods(i).ServiceCode = currentMethod.ID	'NOTE: This should be left alone
						globalMethods(i).ShippingType = ShippingMethodType2.USPostalServiceGlobalExpressGuaranteed	'NOTE: This should be left alone
						If globalMethods(i).Cost > 0 Then
							If currentMethod.Adjustment <> 0 Then
								If currentMethod.AdjustmentType = ShippingMethodAdjustmentType.DollarAmount Then
									globalMethods(i).Cost += currentMethod.Adjustment
								Else ' 2=percentage
									globalMethods(i).Cost += (globalMethods(i).Cost * (currentMethod.Adjustment / 100))
								End If
							End If
							validMethods.Add(globalMethods(i))
						End If
					End If
				Next
			Catch ex As Exception
				EventLog.LogEvent(ex)
			End Try

		End Sub
		Private Shared Sub USPS_GlobalPriority(ByRef o As Order, ByRef validMethods As ArrayList, ByVal currentMethod As ShipMethod)
			Dim globalMethods() As AvailableShippingMethod
			Try
				' Get available methods from USPS
				globalMethods = USPS_Global(o, 4)
				Dim i As Integer
				For i = 0 To globalMethods.Length - 1
					If globalMethods(i).DisplayName.StartsWith("Global Priority Mail - Variable Weight") Then
						globalMethods(i).DisplayName = "Global Priority Mail"
						globalMethods(i).ServiceCode = currentMethod.ID		'NOTE: This should be left alone
						globalMethods(i).ShippingType = ShippingMethodType2.USPostalServiceGlobalPriorityMail		'NOTE: This should be left alone
						If globalMethods(i).Cost > 0 Then
							If currentMethod.Adjustment <> 0 Then
								If currentMethod.AdjustmentType = ShippingMethodAdjustmentType.DollarAmount Then
									globalMethods(i).Cost += currentMethod.Adjustment
								Else ' 2=percentage
									globalMethods(i).Cost += (globalMethods(i).Cost * (currentMethod.Adjustment / 100))
								End If
							End If
							validMethods.Add(globalMethods(i))
						End If
					End If
				Next
			Catch ex As Exception
				EventLog.LogEvent(ex)
			End Try

		End Sub
		Private Shared Sub WriteSingleGlobalPackage(ByRef xw As XmlTextWriter, ByVal id As Integer, ByVal mailType As String, ByVal country As String, ByVal pounds As String, ByVal ounces As String)
			' Sample XML Doc :
			'<IntlRateRequest USERID="YOUR_USER_ID">
			'    <Package ID="0">
			'        <Pounds>1</Pounds>
			'        <Ounces>3</Ounces>
			'        <Machinable>TRUE</Machinable>
			'        <MailType>Package</MailType>
			'        <Country>United Kingdom (Great Britain)</Country>
			'    </Package>
			'</IntlRateRequest>

			' Sample response :
			'<?xml version="1.0"?>
			'<IntlRateResponse>
			'	<Package ID="0">
			'		<Zone>6</Zone>
			'		<Service ID="2">
			'			<Postage>17.95</Postage>
			'			<SvcCommitments>Delivery 3 to 5 Business Days</SvcCommitments>
			'			<SvcDescription>Priority Mail International Flat Rate Envelope</SvcDescription>
			'		</Service>
			'	</Package>
			'</IntlRateResponse>

			With xw
				.WriteStartElement("Package")
				.WriteAttributeString("ID", id.ToString)
				.WriteElementString("Pounds", pounds)
				.WriteElementString("Ounces", ounces)
				.WriteElementString("MailType", mailType.Trim)
				.WriteElementString("Country", country.Trim)
				' Valid Country Names :
				' Albania, Anguilla, Antigua and Barbuda, Argentina, Armenia, 
				' Australia, Bahamas, Bahrain, Bangladesh, Barbados, Belize, 
				' Bermuda, Bolivia, Botswana, Brunei Darussalam, Bulgaria, 
				' Burkina Faso, Cambodia, Cameroon, Cape Verde Islands, Cayman Islands, 
				' Chile, Colombia, Congo (Brazzaville), Cote d'Ivoire(Ivory Coast), Croatia, 
				' Cyprus, Dominica, Dominican Republic, Ecuador, Egypt, 
				' El Salvador, Estonia, Ethiopia, Fiji, Finland, 
				' Gabon, Gambia, Germany, Ghana, Greenland, 
				' Grenada, Guyana, Honduras, Hungary, Iceland, 
				' India, Indonesia, Ireland, Israel, Jamaica, 
				' Kenya, Kuwait, Kyrgyzstan, Latvia, Lebanon, 
				' Liechtenstein, Lithuania, Luxembourg, Macao, Macedonia, 
				' Madagascar, Malaysia, Mali, Malta, Marshall Islands, 
				' Mauritius, Moldova, Monaco, Mongolia, Montserrat, 
				' Morocco, Namibia, Nepal, Netherlands, New Zealand, 
				' Nicaragua, Niger, Nigeria, Norway, Oman, 
				' Pakistan, Panama, Papua New Guinea, Paraguay, Peru, 
				' Philippines, Poland, Portugal, Qatar, Romania, 
				' Russia, Samoa, San Marino, Sao Tome and Principe, Saudi Arabia, 
				' Senegal, Serbia (including Montenegro), Singapore, Slovenia, South Africa, 
				' South Korea, Spain, Sri Lanka, Suriname, Swaziland, 
				' Sweden, Switzerland, Taiwan, Tajikistan, Tanzania, 
				' Thailand, Togo, Tonga, Trinidad and Tobago, Tunisia, 
				' Turkey, Turkmenistan, Turks and Caicos Islands, Tuvalu, Uganda, 
				' Ukraine, United Arab Emirates, United Kingdom (Great Britain), 
				' United States, United States Virgin Islands, Uruguay, Uzbekistan, 
				' Vanuatu, Venezuela, Vietnam, Yemen, Zambia, Zimbabwe
				' Valid MailType Names :
				' Box, Card, Envelope, Flatrate, LargeEnvelope, Package
				.WriteEndElement()
			End With
		End Sub
		Private Shared Function USPostalValid() As Boolean
			Dim result As Boolean = False
			Dim user As String = ""
			user = WebAppSettings.ShippingUSPostalUsername
			Dim pass As String = ""
			pass = WebAppSettings.ShippingUSPostalPassword
			If user.Length > 0 And pass.Length > 0 Then
				result = True
			End If
			Return result
		End Function
		Private Shared Function MaskCredentials(ByVal request As String) As String
			' Hides attribute values written in double quotes; for example, PASSWORD="abc" becomes
			' PASSWORD="****". XmlTextWriter quotes attributes with double quotes by default.
			Return Regex.Replace(request, "(USERID|PASSWORD)=""[^""]*""", "$1=""****""")
		End Function
		''' <summary>
		''' Line breaks and tabs are removed from the whole URL, including any in the configured
		''' server address. The entire response body is returned as text.
		''' </summary>
		Private Shared Function readHtmlPage(ByVal url As String) As String
			url = url.Replace(vbCrLf, "")
			url = url.Replace(vbCr, "")
			url = url.Replace(vbTab, "")
			Dim source As String
			Dim objResponse As WebResponse
			Dim objRequest As WebRequest = WebRequest.Create(url)
			objResponse = objRequest.GetResponse()
			Dim sr As New StreamReader(objResponse.GetResponseStream())
			source &= sr.ReadToEnd()
			sr.Close()
			Return source
		End Function
	End Class
	
End Namespace
