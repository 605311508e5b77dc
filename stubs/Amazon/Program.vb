' A plain local stand-in for Amazon's product service (ItemLookup over REST), for tests and
' the example site. Built for net48 and run with mono:
'     mono AmazonStandIn.exe [port] [items.xml]
' It listens with System.Net.HttpListener on http://127.0.0.1:8092/ (or the given port) and
' answers every GET whose query has Operation=ItemLookup by looking ItemId up in the items
' file it ships (items.xml beside the program, or the file given): a known ASIN gets an
' ItemLookupResponse with the item's title, list price, lowest new price and small image
' address; an unknown one gets the reply's Items/Request/Errors/Error. A GET under /images/
' (the items' image addresses) gets a blank placeholder image. Other requests get an error
' document with status 400.

Public Module Program

    Private _items As XmlDocument

    ' A blank (transparent) 1 x 1 GIF picture.
    Private Const BlankGif As String = "R0lGODlhAQABAIAAAAAAAP///yH5BAEAAAAALAAAAAABAAEAAAIBRAA7"

    Public Function Main(ByVal args As String()) As Integer
        Dim port As Integer = 8092
        If args.Length > 0 AndAlso Not Integer.TryParse(args(0), port) Then
            Console.Error.WriteLine("usage: AmazonStandIn.exe [port] [items.xml]")
            Return 2
        End If
        Dim itemsFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "items.xml")
        If args.Length > 1 Then itemsFile = args(1)

        _items = New XmlDocument()
        _items.XmlResolver = Nothing
        _items.Load(itemsFile)

        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port.ToString(CultureInfo.InvariantCulture) & "/")
        listener.Start()
        Console.WriteLine("Amazon stand-in listening on http://127.0.0.1:" & port.ToString(CultureInfo.InvariantCulture) & "/ with " & _items.SelectNodes("/Items/Item").Count & " items")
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
        Dim query As System.Collections.Specialized.NameValueCollection = context.Request.QueryString
        Dim operation As String = query("Operation")
        Dim itemId As String = query("ItemId")
        Dim status As Integer = 200
        Dim body As Byte()
        Dim contentType As String = "text/xml; charset=utf-8"
        If context.Request.Url.AbsolutePath.StartsWith("/images/", StringComparison.OrdinalIgnoreCase) Then
            body = Convert.FromBase64String(BlankGif)
            contentType = "image/gif"
        ElseIf operation <> "ItemLookup" OrElse String.IsNullOrEmpty(itemId) Then
            status = 400
            body = ErrorReply("AWS.MissingParameters", "The request must be Operation=ItemLookup with an ItemId.")
        Else
            ' Amazon's ItemLookup takes a comma-separated list of ids. This stub takes the whole
            ' value as one ASIN, so a list gets the not-valid-value error.
            Dim item As XmlNode = FindItem(itemId.Trim())
            body = LookupReply(query, itemId.Trim(), item)
        End If
        Console.WriteLine(context.Request.HttpMethod & " " & context.Request.RawUrl & " -> " & status.ToString(CultureInfo.InvariantCulture))
        Dim bytes As Byte() = body
        context.Response.StatusCode = status
        context.Response.ContentType = contentType
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.OutputStream.Close()
    End Sub

    Private Function FindItem(ByVal asin As String) As XmlNode
        For Each item As XmlNode In _items.SelectNodes("/Items/Item")
            If String.Equals(Value(item, "ASIN"), asin, StringComparison.OrdinalIgnoreCase) Then Return item
        Next
        Return Nothing
    End Function

    Private Function Value(ByVal item As XmlNode, ByVal name As String) As String
        Dim node As XmlNode = item.SelectSingleNode(name)
        If node Is Nothing Then Return String.Empty
        Return node.InnerText.Trim()
    End Function

    ''' <summary>An ItemLookupResponse: the item, or the request's error for an unknown ASIN.</summary>
    Private Function LookupReply(ByVal query As System.Collections.Specialized.NameValueCollection, ByVal asin As String, ByVal item As XmlNode) As Byte()
        Dim text As New MemoryStream()
        Using xw As XmlWriter = XmlWriter.Create(text, Settings())
            ' Amazon shapes the reply by the request's ResponseGroup. This stub ignores
            ' ResponseGroup and always writes the same elements.
            xw.WriteStartElement("ItemLookupResponse")
            xw.WriteStartElement("OperationRequest")
            xw.WriteStartElement("Arguments")
            For Each key As String In query.AllKeys
                If key Is Nothing Then Continue For
                xw.WriteStartElement("Argument")
                xw.WriteAttributeString("Name", key)
                xw.WriteAttributeString("Value", query(key))
                xw.WriteEndElement()
            Next
            xw.WriteEndElement()
            xw.WriteEndElement()
            xw.WriteStartElement("Items")
            xw.WriteStartElement("Request")
            xw.WriteElementString("IsValid", "True")
            xw.WriteStartElement("ItemLookupRequest")
            xw.WriteElementString("ItemId", asin)
            xw.WriteEndElement()
            If item Is Nothing Then
                xw.WriteStartElement("Errors")
                xw.WriteStartElement("Error")
                xw.WriteElementString("Code", "AWS.InvalidParameterValue")
                xw.WriteElementString("Message", asin & " is not a valid value for ItemId. Please change this value and retry your request.")
                xw.WriteEndElement()
                xw.WriteEndElement()
            End If
            xw.WriteEndElement()
            If item IsNot Nothing Then
                Dim asinFound As String = Value(item, "ASIN")
                xw.WriteStartElement("Item")
                xw.WriteElementString("ASIN", asinFound)
                ' The detail address points at this machine, not at an Amazon product page.
                xw.WriteElementString("DetailPageURL", "http://127.0.0.1/dp/" & asinFound & "?tag=" & Uri.EscapeDataString(If(query("AssociateTag"), "")))
                If Value(item, "SmallImageURL").Length > 0 Then
                    xw.WriteStartElement("SmallImage")
                    xw.WriteElementString("URL", Value(item, "SmallImageURL"))
                    xw.WriteEndElement()
                End If
                xw.WriteStartElement("ItemAttributes")
                xw.WriteElementString("Title", Value(item, "Title"))
                WritePrice(xw, "ListPrice", Value(item, "ListPrice"))
                xw.WriteEndElement()
                If Value(item, "LowestNewPrice").Length > 0 Then
                    xw.WriteStartElement("OfferSummary")
                    WritePrice(xw, "LowestNewPrice", Value(item, "LowestNewPrice"))
                    xw.WriteEndElement()
                End If
                xw.WriteEndElement()
            End If
            xw.WriteEndElement()
            xw.WriteEndElement()
        End Using
        Return text.ToArray()
    End Function

    ''' <summary>UTF-8 without a byte order mark, indented, with an XML declaration.</summary>
    Private Function Settings() As XmlWriterSettings
        Dim options As New XmlWriterSettings()
        options.Encoding = New UTF8Encoding(False)
        options.Indent = True
        Return options
    End Function

    Private Sub WritePrice(ByVal xw As XmlWriter, ByVal name As String, ByVal dollars As String)
        Dim amount As Decimal
        If Not Decimal.TryParse(dollars, NumberStyles.Number, CultureInfo.InvariantCulture, amount) Then Return
        xw.WriteStartElement(name)
        xw.WriteElementString("Amount", Decimal.Truncate(amount * 100D).ToString(CultureInfo.InvariantCulture))
        xw.WriteElementString("CurrencyCode", "USD")
        xw.WriteElementString("FormattedPrice", "$" & amount.ToString("#,##0.00", CultureInfo.InvariantCulture))
        xw.WriteEndElement()
    End Sub

    Private Function ErrorReply(ByVal code As String, ByVal message As String) As Byte()
        Dim text As New MemoryStream()
        Using xw As XmlWriter = XmlWriter.Create(text, Settings())
            xw.WriteStartElement("ItemLookupErrorResponse")
            xw.WriteStartElement("Error")
            xw.WriteElementString("Code", code)
            xw.WriteElementString("Message", message)
            xw.WriteEndElement()
            xw.WriteEndElement()
        End Using
        Return text.ToArray()
    End Function

End Module
