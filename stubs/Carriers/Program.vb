' A plain local stand-in for the FedEx, UPS and USPS rate servers, and for FedEx's shipping
' jobs, for tests and the example site. Built for net48 and run with mono:
'     mono CarriersStandIn.exe [port]
' It listens with System.Net.HttpListener on http://127.0.0.1:8091/ (or the given port):
'   POST /fedex      an FDXRateRequest; answers an FDXRateReply (ListCharges, DiscountedCharges);
'                    an FDXSubscriptionRequest: the account's meter number (the account number's
'                    first seven digits); an FDXShipRequest: per package a new tracking number,
'                    its charges as rated, routing with the delivery date, and a blank placeholder
'                    label; a TrackShipmentRequest: each shipment it issued with that tracking (or
'                    master) number, a page each, with the scan it makes for it; an
'                    FDXCloseRequest: a manifest of the date's shipments, now closed; an
'                    FDXShipDeleteRequest: removes the shipment
'   POST /ups/Rate   an AccessRequest document followed by a RatingServiceSelectionRequest
'                    document; answers a RatingServiceSelectionResponse
'   GET  /usps       ?API=Rate or ?API=IntlRate with the RateRequest/IntlRateRequest in XML=;
'                    answers a RateResponse/IntlRateResponse with each package's Postage
' Every rate is computed from the request: charge = base + perLb * weight * zone (rounded to
' cents), base and perLb by service (tables below; FedEx adds base once per package of
' PackageCount). The zone of two US ZIP codes is 1 + |first three digits apart| \ 125 (1-8),
' two addresses of one other country are zone 2, and any two countries zone 9. A request it
' cannot rate gets the carrier's error reply: an unknown postal code (a US ZIP not of 5 digits
' or starting 000, a Canadian code not shaped A9A 9A9), a missing or zero weight, an unknown
' service or country, or (UPS) no access license. So does a FedEx job it cannot serve: a
' missing account number, a meter number not subscribed for the account, an unknown tracking
' number, a closed shipment to delete or a date with nothing to close.
' What it issues (meter numbers, shipments) is kept in memory until it stops.

Public Module Program

    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    Public Function Main(ByVal args As String()) As Integer
        Dim port As Integer = 8091
        If args.Length > 0 AndAlso Not Integer.TryParse(args(0), port) Then
            Console.Error.WriteLine("usage: CarriersStandIn.exe [port]")
            Return 2
        End If
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port.ToString(Inv) & "/")
        listener.Start()
        Console.WriteLine("Carriers stand-in listening on http://127.0.0.1:" & port.ToString(Inv) & "/")
        While True
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                Answer(context)
            Catch ex As Exception
                Console.Error.WriteLine(ex.ToString())
                Try
                    context.Response.Abort()
                Catch
                End Try
            End Try
        End While
        Return 0
    End Function

    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim req As HttpListenerRequest = context.Request
        Dim body As String = ""
        Using sr As New StreamReader(req.InputStream, Encoding.UTF8)
            body = sr.ReadToEnd()
        End Using
        Dim path As String = req.Url.AbsolutePath.TrimEnd("/"c).ToLowerInvariant()
        Dim reply As String
        Dim status As Integer = 200
        Try
            If path = "/fedex" Then
                reply = FedEx(body)
            ElseIf path = "/ups/rate" Then
                reply = Ups(body)
            ElseIf path = "/usps" Then
                reply = Usps(QueryValue(req.Url.Query, "API"), QueryValue(req.Url.Query, "XML"))
            Else
                status = 404
                reply = "<Error><Description>No carrier at " & req.Url.AbsolutePath & "</Description></Error>"
            End If
        Catch ex As XmlException
            status = 400
            reply = "<Error><Number>-1</Number><Source>stand-in</Source><Description>Malformed XML: " & Esc(ex.Message) & "</Description></Error>"
        End Try
        Console.WriteLine(req.HttpMethod & " " & req.Url.AbsolutePath & " -> " & status.ToString(Inv))
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(reply)
        context.Response.StatusCode = status
        context.Response.ContentType = "text/xml; charset=utf-8"
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.OutputStream.Close()
    End Sub

    ' The query value as sent, every character kept (the listener's own parsing drops some).
    Private Function QueryValue(ByVal query As String, ByVal name As String) As String
        For Each pair As String In query.TrimStart("?"c).Split("&"c)
            If pair.StartsWith(name & "=", StringComparison.OrdinalIgnoreCase) Then
                Return Uri.UnescapeDataString(pair.Substring(name.Length + 1).Replace("+", " "))
            End If
        Next
        Return Nothing
    End Function

    ' ---------------------------------------------------------------- rating

    Private Class RateError
        Inherits Exception
        Public ReadOnly Code As String
        Public Sub New(ByVal code As String, ByVal message As String)
            MyBase.New(message)
            Me.Code = code
        End Sub
    End Class

    Private Sub CheckPostal(ByVal country As String, ByVal postal As String)
        postal = If(postal, "").Trim().ToUpperInvariant()
        If country = "US" AndAlso (Not Regex.IsMatch(postal, "^\d{5}(-\d{4})?$") OrElse postal.StartsWith("000")) Then
            Throw New RateError("1004", "Unknown postal code " & postal & " for US")
        End If
        If country = "CA" AndAlso Not Regex.IsMatch(postal, "^[A-Z]\d[A-Z] ?\d[A-Z]\d$") Then
            Throw New RateError("1004", "Unknown postal code " & postal & " for CA")
        End If
        If Not Regex.IsMatch(country, "^[A-Z]{2}$") Then Throw New RateError("1005", "Unknown country code " & country)
    End Sub

    Private Function Zone(ByVal fromCountry As String, ByVal fromPostal As String, ByVal toCountry As String, ByVal toPostal As String) As Integer
        CheckPostal(fromCountry, fromPostal)
        CheckPostal(toCountry, toPostal)
        If fromCountry <> toCountry Then Return 9
        If fromCountry <> "US" Then Return 2
        Return 1 + Math.Abs(CInt(fromPostal.Trim().Substring(0, 3)) - CInt(toPostal.Trim().Substring(0, 3))) \ 125
    End Function

    Private Function Charge(ByVal rates As String, ByVal service As String, ByVal weight As Decimal, ByVal zone As Integer, ByVal pieces As Integer) As Decimal
        If weight <= 0D Then Throw New RateError("1010", "Missing weight")
        Dim m As Match = Regex.Match(rates, "(^|;)" & Regex.Escape(service) & "=([0-9.]+)/([0-9.]+)", RegexOptions.IgnoreCase)
        If Not m.Success Then Throw New RateError("1020", "Unknown service " & service)
        Dim base As Decimal = Decimal.Parse(m.Groups(2).Value, Inv)
        Dim perLb As Decimal = Decimal.Parse(m.Groups(3).Value, Inv)
        Return Math.Round(base * Math.Max(pieces, 1) + perLb * weight * zone, 2)
    End Function

    Private Function Money(ByVal d As Decimal) As String
        Return d.ToString("0.00", Inv)
    End Function

    Private Function Esc(ByVal s As String) As String
        Return System.Security.SecurityElement.Escape(s)
    End Function

    Private Function Text(ByVal n As XmlNode, ByVal xpath As String) As String
        Dim found As XmlNode = n.SelectSingleNode(xpath)
        If found Is Nothing Then Return ""
        Return found.InnerText.Trim()
    End Function

    Private Function Num(ByVal s As String) As Decimal
        Dim d As Decimal = 0D
        Decimal.TryParse(s, NumberStyles.Number, Inv, d)
        Return d
    End Function

    Private Function Load(ByVal xml As String) As XmlDocument
        Dim doc As New XmlDocument()
        doc.XmlResolver = Nothing
        ' NUL is no XML character (Mono's parser would stop at it quietly)
        If xml.IndexOf(ChrW(0)) >= 0 Then Throw New XmlException("Invalid character 0x00 in the document")
        doc.LoadXml(xml)
        Return doc
    End Function

    ' ---------------------------------------------------------------- FedEx

    Private Const FedExRates As String = "PRIORITYOVERNIGHT=30/2.5;STANDARDOVERNIGHT=25/2.2;FIRSTOVERNIGHT=45/3;FEDEX2DAY=15/1.5;" &
        "FEDEXEXPRESSSAVER=12/1.2;FEDEXGROUND=6/0.6;GROUNDHOMEDELIVERY=7/0.6;FEDEX1DAYFREIGHT=90/1.5;FEDEX2DAYFREIGHT=70/1.2;" &
        "FEDEX3DAYFREIGHT=60/1;INTERNATIONALPRIORITY=50/3;INTERNATIONALECONOMY=40/2.5;INTERNATIONALFIRST=80/4;" &
        "INTERNATIONALPRIORITYFREIGHT=150/2;INTERNATIONALECONOMYFREIGHT=120/1.8"

    ' What the FedEx stand-in has issued, kept until it stops: a meter number per subscribed
    ' account, and every shipment not deleted (the ship request itself, with what was given it).
    Private Class Shipment
        Public Number, Master, Account As String
        Public Net As Decimal
        Public Due As Date
        Public Closed As Boolean
        Public Request As XmlNode
    End Class
    Private ReadOnly Meters As New Dictionary(Of String, String)
    Private ReadOnly Shipments As New List(Of Shipment)
    Private LastNumber As Long = 794600000000
    ' A blank 1x1 PNG: the label's placeholder image (an ELTRON label is a blank EPL page).
    Private Const BlankPng As String = "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABAQAAAAA3bvkkAAAACklEQVR4nGNoAAAAggCBd81ytgAAAABJRU5ErkJggg=="

    Private Function FedEx(ByVal body As String) As String
        Dim r As XmlNode = Load(body).DocumentElement
        Dim track As Boolean = r.Name = "TrackShipmentRequest"
        Dim root As String = If(track, "TrackShipmentResponse", r.Name.Replace("Request", "Reply"))
        Dim id As String = Esc(Text(r, "RequestHeader/CustomerTransactionIdentifier") & Text(r, "CustomerTransactionIdentifier"))
        Dim answer As String = If(track, If(id = "", "", "<CustomerTransactionIdentifier>" & id & "</CustomerTransactionIdentifier>"),
            "<ReplyHeader><CustomerTransactionIdentifier>" & id & "</CustomerTransactionIdentifier></ReplyHeader>")
        Try
            Select Case r.Name
                Case "FDXRateRequest"
                    Dim z As Integer = Zone(Text(r, "OriginAddress/CountryCode"), Text(r, "OriginAddress/PostalCode"), Text(r, "DestinationAddress/CountryCode"), Text(r, "DestinationAddress/PostalCode"))
                    answer &= Estimate(Text(r, "Service"), Num(Text(r, "Weight")), z, CInt(Math.Max(1D, Num(Text(r, "PackageCount")))), 0D)
                Case "FDXSubscriptionRequest"
                    Dim account As String = FedExAccount(r, False)
                    CheckPostal(Text(r, "Address/CountryCode"), Text(r, "Address/PostalCode"))
                    Meters(account) = (account & "000000").Substring(0, 7)
                    answer &= "<MeterNumber>" & Meters(account) & "</MeterNumber>"
                Case "FDXShipRequest" : answer &= FedExShip(r)
                Case "TrackShipmentRequest" : answer &= FedExTrack(r)
                Case "FDXCloseRequest" : answer &= FedExClose(r)
                Case "FDXShipDeleteRequest"
                    Dim account As String = FedExAccount(r, True)
                    Dim s As Shipment = Shipments.Find(Function(x) x.Account = account AndAlso x.Number = Text(r, "TrackingNumber"))
                    If s Is Nothing Then Throw New RateError("6010", "Unknown tracking number " & Text(r, "TrackingNumber"))
                    If s.Closed Then Throw New RateError("6011", "Shipment " & s.Number & " is closed")
                    Shipments.Remove(s)
                Case Else
                    Throw New RateError("100", "Unknown request " & r.Name)
            End Select
        Catch ex As RateError
            answer &= "<Error><Code>" & ex.Code & "</Code><Message>" & Esc(ex.Message) & "</Message></Error>"
        End Try
        Return "<?xml version=""1.0"" encoding=""UTF-8""?><" & root & ">" & answer & "</" & root & ">"
    End Function

    ' The EstimatedCharges of a rate or a shipped package: list charges, and 10% off as discounted.
    Private Function Estimate(ByVal service As String, ByVal weight As Decimal, ByVal z As Integer, ByVal pieces As Integer, ByRef net As Decimal) As String
        Dim list As Decimal = Charge(FedExRates, service, weight, z, pieces)
        Dim discount As Decimal = Math.Round(list * 0.1D, 2)
        net = list - discount
        Dim charges As String = "<BaseCharge>{0}</BaseCharge><TotalDiscount>{1}</TotalDiscount><TotalSurcharge>0.00</TotalSurcharge>" &
            "<NetCharge>{2}</NetCharge><ShipmentNetCharge>{2}</ShipmentNetCharge><TotalRebate>{3}</TotalRebate>"
        Return "<EstimatedCharges><DimWeightUsed>false</DimWeightUsed><RateZone>" & z.ToString(Inv) & "</RateZone><CurrencyCode>USD</CurrencyCode>" &
            "<BilledWeight>" & weight.ToString("0.0", Inv) & "</BilledWeight>" &
            "<DiscountedCharges>" & String.Format(charges, Money(list), Money(discount), Money(net), Money(discount)) & "</DiscountedCharges>" &
            "<ListCharges>" & String.Format(charges, Money(list), "0.00", Money(list), "0.00") & "</ListCharges></EstimatedCharges>"
    End Function

    ' The account a request names; past a subscription, also the meter number issued to it.
    Private Function FedExAccount(ByVal r As XmlNode, ByVal metered As Boolean) As String
        Dim account As String = Text(r, "RequestHeader/AccountNumber")
        If Not Regex.IsMatch(account, "^[1-9]\d{0,11}$") Then Throw New RateError("1000", "Missing or invalid account number")
        Dim meter As String = Nothing
        If metered AndAlso Not (Meters.TryGetValue(account, meter) AndAlso meter = Text(r, "RequestHeader/MeterNumber")) Then
            Throw New RateError("1001", "Meter number " & Text(r, "RequestHeader/MeterNumber") & " is not subscribed for account " & account)
        End If
        Return account
    End Function

    ' One package: a new tracking number (the first of a multi-piece shipment is its master),
    ' charges as rated, routing with the delivery date, and the label asked for.
    Private Function FedExShip(ByVal r As XmlNode) As String
        Dim s As New Shipment With {.Account = FedExAccount(r, True), .Request = r}
        Dim day As Date
        If Not Date.TryParseExact(Text(r, "ShipDate"), "yyyy-MM-dd", Inv, DateTimeStyles.None, day) Then Throw New RateError("2000", "Invalid ship date")
        Dim service As String = Text(r, "Service")
        Dim z As Integer = Zone(Text(r, "Origin/Address/CountryCode"), Text(r, "Origin/Address/PostalCode"), Text(r, "Destination/Address/CountryCode"), Text(r, "Destination/Address/PostalCode"))
        Dim charges As String = Estimate(service, Num(Text(r, "Weight")), z, 1, s.Net)
        ' Days in transit: overnight 1, n-day n, saver 3, the rest one a zone (at most 5); no weekends.
        Dim m As Match = Regex.Match(service, "OVERNIGHT|([123])DAY|SAVER")
        Dim days As Integer = If(m.Value = "OVERNIGHT", 1, If(m.Groups(1).Success, CInt(m.Groups(1).Value), If(m.Success, 3, Math.Min(z, 5))))
        s.Due = day
        For i As Integer = 1 To days
            s.Due = s.Due.AddDays(If(s.Due.DayOfWeek = DayOfWeek.Friday, 3, If(s.Due.DayOfWeek = DayOfWeek.Saturday, 2, 1)))
        Next
        LastNumber += 1
        s.Number = LastNumber.ToString(Inv)
        s.Master = If(Text(r, "MultiPiece/MasterTrackingNumber") = "" AndAlso r.SelectSingleNode("MultiPiece") IsNot Nothing, s.Number, Text(r, "MultiPiece/MasterTrackingNumber"))
        Shipments.Add(s)
        Dim postal As String = Text(r, "Destination/Address/PostalCode").ToUpperInvariant()
        Dim label As String = ""
        If r.SelectSingleNode("Label") IsNot Nothing Then
            label = "<Labels><OutboundLabel>" & If(Text(r, "Label/ImageType") = "ELTRON", Convert.ToBase64String(Encoding.ASCII.GetBytes("N" & vbLf & "P1" & vbLf)), BlankPng) & "</OutboundLabel></Labels>"
        End If
        Return "<Tracking><TrackingNumber>" & s.Number & "</TrackingNumber>" & If(s.Master = "", "", "<MasterTrackingNumber>" & Esc(s.Master) & "</MasterTrackingNumber>") & "</Tracking>" &
            charges & "<Routing><UrsaRoutingCode>" & Esc(Text(r, "Destination/Address/CountryCode") & " " & postal.Substring(0, Math.Min(3, postal.Length))) & "</UrsaRoutingCode>" &
            "<ServiceCommitment>" & days.ToString(Inv) & "</ServiceCommitment><DeliveryDay>" & s.Due.ToString("ddd", Inv).ToUpperInvariant() & "</DeliveryDay>" &
            "<DeliveryDate>" & s.Due.ToString("yyyy-MM-dd", Inv) & "</DeliveryDate></Routing>" & label
    End Function

    ' The account's shipments with the number searched (by tracking or master number), one
    ' profile a page: a later page is asked for with the PagingToken of the one before.
    Private Function FedExTrack(ByVal r As XmlNode) As String
        Dim value As String = Text(r, "SearchValue")
        Dim type As String = Text(r, "SearchType")
        If type <> "TrackingNumber" AndAlso type <> "ExpressMPSMaster" Then Throw New RateError("3000", "Search type " & type & " is not served")
        Dim found As List(Of Shipment) = Shipments.FindAll(Function(x) x.Account = Text(r, "ShipperAccountNumber") AndAlso If(type = "TrackingNumber", x.Number, x.Master) = value)
        Dim page As Integer = CInt(Num(Text(r, "PagingToken")))
        If page < 0 OrElse page >= found.Count Then Throw New RateError("3010", "Unknown tracking number " & value)
        Dim s As Shipment = found(page)
        Dim q As XmlNode = s.Request
        ' Its scan: delivered at the destination once due, else picked up at the origin, at the ship time.
        Dim at As String = If(Date.Today >= s.Due, "Destination", "Origin")
        Dim scan As String = "<Scan><ScanDescription>" & If(at = "Origin", "Picked up", "Delivered") & "</ScanDescription>" &
            "<City>" & Esc(Text(q, at & "/Address/City")) & "</City><State>" & Esc(Text(q, at & "/Address/StateOrProvinceCode")) & "</State>" &
            "<CountryCode>" & Esc(Text(q, at & "/Address/CountryCode")) & "</CountryCode><Date>" & If(at = "Origin", Text(q, "ShipDate"), s.Due.ToString("yyyy-MM-dd", Inv)) & "</Date>" &
            "<Time>" & Text(q, "ShipTime") & "</Time></Scan>"
        Return If(page + 1 < found.Count, "<MoreDataFlag>true</MoreDataFlag><PagingToken>" & (page + 1).ToString(Inv) & "</PagingToken>", "<MoreDataFlag>false</MoreDataFlag>") &
            "<TrackProfile><TrackingNumber>" & s.Number & "</TrackingNumber><Carrier>" & Esc(Text(q, "RequestHeader/CarrierCode")) & "</Carrier>" &
            "<ShipDate>" & Text(q, "ShipDate") & "</ShipDate><EstimatedDeliveryDate>" & s.Due.ToString("yyyy-MM-dd", Inv) & "</EstimatedDeliveryDate>" &
            "<DestinationCity>" & Esc(Text(q, "Destination/Address/City")) & "</DestinationCity><DestinationState>" & Esc(Text(q, "Destination/Address/StateOrProvinceCode")) & "</DestinationState>" &
            "<DestinationPostalCode>" & Esc(Text(q, "Destination/Address/PostalCode")) & "</DestinationPostalCode><DestinationCountryCode>" & Esc(Text(q, "Destination/Address/CountryCode")) & "</DestinationCountryCode>" &
            "<Service>" & Esc(Text(q, "Service")) & "</Service><Weight><Value>" & Esc(Text(q, "Weight")) & "</Value><Units>" & Esc(Text(q, "WeightUnits")) & "</Units></Weight>" &
            "<PackageSequenceNumber>" & Math.Max(1D, Num(Text(q, "MultiPiece/PackageSequenceNumber"))).ToString(Inv) & "</PackageSequenceNumber>" &
            "<TotalPieces>" & Math.Max(1D, Num(Text(q, "MultiPiece/PackageCount"))).ToString(Inv) & "</TotalPieces><ScanCount>1</ScanCount>" & scan & "</TrackProfile>"
    End Function

    ' Closes the account's open shipments (of its carrier) shipped on the date: a manifest lists
    ' them, one line each.
    Private Function FedExClose(ByVal r As XmlNode) As String
        Dim account As String = FedExAccount(r, True)
        Dim manifest As New StringBuilder()
        For Each s As Shipment In Shipments
            Dim q As XmlNode = s.Request
            If s.Account = account AndAlso Text(q, "RequestHeader/CarrierCode") = Text(r, "RequestHeader/CarrierCode") AndAlso Text(q, "ShipDate") = Text(r, "Date") AndAlso Not s.Closed Then
                manifest.Append(String.Join(vbTab, s.Number, Text(q, "Service"), Text(q, "Weight") & " " & Text(q, "WeightUnits"),
                    Text(q, "Destination/Address/PostalCode"), Text(q, "Destination/Address/CountryCode"), Money(s.Net)) & vbLf)
                s.Closed = True
            End If
        Next
        If manifest.Length = 0 Then Throw New RateError("4000", "No shipments to close on " & Text(r, "Date"))
        Return "<Manifest><FileName>MANIFEST_" & Esc(Text(r, "Date")) & ".txt</FileName><File>" & Convert.ToBase64String(Encoding.UTF8.GetBytes(manifest.ToString())) & "</File></Manifest>"
    End Function

    ' ---------------------------------------------------------------- UPS

    Private Const UpsRates As String = "01=28/2.4;02=14/1.4;03=5.5/0.55;07=45/3;08=38/2.4;11=20/1.6;12=9/0.9;13=24/2;14=55/3;54=70/3.5;59=18/1.6;65=35/2.6"

    Private Function Ups(ByVal body As String) As String
        ' The body holds two documents: the AccessRequest, then the rate request (whose
        ' declaration names utf-16 although the bytes are UTF-8); each is read as a string.
        Dim split As Integer = body.IndexOf("<?xml", 5, StringComparison.Ordinal)
        If split < 0 Then split = body.IndexOf("<RatingServiceSelectionRequest", StringComparison.Ordinal)
        Try
            If split < 0 Then Throw New RateError("10001", "The XML document is not two documents: AccessRequest and RatingServiceSelectionRequest")
            Dim access As XmlDocument = Load(body.Substring(0, split))
            Dim rate As XmlDocument = Load(body.Substring(split))
            If Text(access.DocumentElement, "AccessLicenseNumber") = "" Then Throw New RateError("250003", "Invalid Access License number")
            Dim s As XmlNode = rate.SelectSingleNode("/RatingServiceSelectionRequest/Shipment")
            If s Is Nothing Then Throw New RateError("10002", "Missing Shipment")
            Dim weight As Decimal = 0D
            Dim pieces As Integer = 0
            For Each p As XmlNode In s.SelectNodes("Package")
                weight += Num(Text(p, "PackageWeight/Weight"))
                pieces += 1
            Next
            Dim z As Integer = Zone(Text(s, "Shipper/Address/CountryCode"), Text(s, "Shipper/Address/PostalCode"), Text(s, "ShipTo/Address/CountryCode"), Text(s, "ShipTo/Address/PostalCode"))
            Dim total As Decimal = Charge(UpsRates, Text(s, "Service/Code"), weight, z, pieces)
            Return "<?xml version=""1.0""?><RatingServiceSelectionResponse><Response><TransactionReference><CustomerContext>Rate Request</CustomerContext></TransactionReference>" &
                "<ResponseStatusCode>1</ResponseStatusCode><ResponseStatusDescription>Success</ResponseStatusDescription></Response>" &
                "<RatedShipment><Service><Code>" & Esc(Text(s, "Service/Code")) & "</Code></Service>" &
                "<BillingWeight><UnitOfMeasurement><Code>LBS</Code></UnitOfMeasurement><Weight>" & weight.ToString("0.0", Inv) & "</Weight></BillingWeight>" &
                "<TotalCharges><CurrencyCode>USD</CurrencyCode><MonetaryValue>" & Money(total) & "</MonetaryValue></TotalCharges></RatedShipment></RatingServiceSelectionResponse>"
        Catch ex As RateError
            Return "<?xml version=""1.0""?><RatingServiceSelectionResponse><Response><ResponseStatusCode>0</ResponseStatusCode><ResponseStatusDescription>Failure</ResponseStatusDescription>" &
                "<Error><ErrorSeverity>Hard</ErrorSeverity><ErrorCode>" & ex.Code & "</ErrorCode><ErrorDescription>" & Esc(ex.Message) & "</ErrorDescription></Error></Response></RatingServiceSelectionResponse>"
        End Try
    End Function

    ' ---------------------------------------------------------------- USPS

    Private Const UspsRates As String = "Express=13/1.5;Priority=4/0.5;First Class=0.6/0.35;Parcel=3.5/0.4;BPM=2/0.2;Library=1.8/0.2;Media=1.9/0.25"
    Private Const UspsIntlRates As String = "Global Express Guaranteed Non-Document Service=50/4;Global Express Mail (EMS)=25/2.5;" &
        "Global Priority Mail - Variable Weight Envelope (Large)=12/1.2;Airmail Parcel Post=15/1.8"
    Private ReadOnly UspsCountries As String() = {"Australia", "Canada", "Germany", "Spain", "France", "United Kingdom (Great Britain)",
        "Ireland", "Italy", "Japan", "Mexico", "Netherlands", "New Zealand", "Brazil", "China"}

    Private Function UspsError(ByVal ex As RateError) As String
        Return "<Error><Number>-2147219" & ex.Code & "</Number><Source>Rate stand-in</Source><Description>" & Esc(ex.Message) & "</Description></Error>"
    End Function

    Private Function Usps(ByVal api As String, ByVal xml As String) As String
        If String.IsNullOrEmpty(xml) Then Return UspsError(New RateError("001", "Missing XML"))
        Dim r As XmlNode = Load(xml).DocumentElement
        Dim out As New StringBuilder()
        If api = "Rate" AndAlso r.Name = "RateRequest" Then
            out.Append("<?xml version=""1.0""?><RateResponse>")
            For Each p As XmlNode In r.SelectNodes("Package")
                Dim id As String = Esc(If(p.Attributes("ID") Is Nothing, "", p.Attributes("ID").Value))
                out.Append("<Package ID=""" & id & """>")
                Try
                    Dim weight As Decimal = Num(Text(p, "Pounds")) + Num(Text(p, "Ounces")) / 16D
                    Dim z As Integer = Zone("US", Text(p, "ZipOrigination"), "US", Text(p, "ZipDestination"))
                    Dim postage As Decimal = Charge(UspsRates, Text(p, "Service"), weight, z, 1)
                    out.Append("<Service>" & Esc(Text(p, "Service")) & "</Service><ZipOrigination>" & Esc(Text(p, "ZipOrigination")) & "</ZipOrigination>" &
                        "<ZipDestination>" & Esc(Text(p, "ZipDestination")) & "</ZipDestination><Pounds>" & Esc(Text(p, "Pounds")) & "</Pounds>" &
                        "<Ounces>" & Esc(Text(p, "Ounces")) & "</Ounces><Zone>" & z.ToString(Inv) & "</Zone><Postage>" & Money(postage) & "</Postage>")
                Catch ex As RateError
                    out.Append(UspsError(ex))
                End Try
                out.Append("</Package>")
            Next
            out.Append("</RateResponse>")
        ElseIf api = "IntlRate" AndAlso r.Name = "IntlRateRequest" Then
            out.Append("<?xml version=""1.0""?><IntlRateResponse>")
            For Each p As XmlNode In r.SelectNodes("Package")
                Dim id As String = Esc(If(p.Attributes("ID") Is Nothing, "", p.Attributes("ID").Value))
                out.Append("<Package ID=""" & id & """>")
                Try
                    Dim weight As Decimal = Num(Text(p, "Pounds")) + Num(Text(p, "Ounces")) / 16D
                    If Array.IndexOf(UspsCountries, Text(p, "Country")) < 0 Then Throw New RateError("002", "Country not recognized: " & Text(p, "Country"))
                    Dim svc As Integer = 0
                    For Each entry As String In UspsIntlRates.Split(";"c)
                        Dim name As String = entry.Substring(0, entry.LastIndexOf("="c))
                        svc += 1
                        out.Append("<Service ID=""" & svc.ToString(Inv) & """><Pounds>" & Esc(Text(p, "Pounds")) & "</Pounds><Ounces>" & Esc(Text(p, "Ounces")) & "</Ounces>" &
                            "<MailType>" & Esc(Text(p, "MailType")) & "</MailType><Country>" & Esc(Text(p, "Country")) & "</Country>" &
                            "<Postage>" & Money(Charge(UspsIntlRates, name, weight, 9, 1)) & "</Postage><SvcDescription>" & Esc(name) & "</SvcDescription></Service>")
                    Next
                Catch ex As RateError
                    out.Append(UspsError(ex))
                End Try
                out.Append("</Package>")
            Next
            out.Append("</IntlRateResponse>")
        Else
            Return UspsError(New RateError("003", "API " & api & " does not take a " & r.Name))
        End If
        Return out.ToString()
    End Function

End Module
