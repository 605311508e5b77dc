''' <summary>
''' Looks items up in Amazon's product service with an ItemLookup REST request. The service
''' address is the appSettings value "AmazonWebServicesURL", so a run can point it at a local
''' stand-in.
''' </summary>
Public NotInheritable Class AmazonWebServices3

    Public Const ServiceUrlSetting As String = "AmazonWebServicesURL"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The item with this ASIN, or Nothing when the service reports an error for it (an
    ''' unknown ASIN), returns no item, cannot be reached, or no service address is set.
    ''' </summary>
    Public Shared Function FindAmazonProduct(ByVal asin As String, ByVal associateID As String) As AmazonProduct
        If asin Is Nothing OrElse asin.Trim().Length = 0 Then Return Nothing
        Dim serviceUrl As String = System.Configuration.ConfigurationManager.AppSettings(ServiceUrlSetting)
        If serviceUrl Is Nothing OrElse serviceUrl.Trim().Length = 0 Then Return Nothing

        Dim url As New StringBuilder(serviceUrl.Trim())
        If serviceUrl.IndexOf("?"c) < 0 Then url.Append("?"c) Else url.Append("&"c)
        url.Append("Service=AWSECommerceService&Operation=ItemLookup")
        url.Append("&ItemId=").Append(Uri.EscapeDataString(asin.Trim()))
        url.Append("&AssociateTag=").Append(Uri.EscapeDataString(If(associateID, String.Empty)))
        url.Append("&ResponseGroup=Medium")

        Dim reply As New XmlDocument()
        reply.XmlResolver = Nothing
        Try
            Dim request As HttpWebRequest = CType(WebRequest.Create(url.ToString()), HttpWebRequest)
            request.Method = "GET"
            request.Timeout = 15000
            Using response As WebResponse = request.GetResponse()
                Using stream As Stream = response.GetResponseStream()
                    reply.Load(stream)
                End Using
            End Using
        Catch ex As WebException
            Return Nothing
        Catch ex As XmlException
            Return Nothing
        End Try
        Return ReadItem(reply)
    End Function

    ''' <summary>
    ''' Reads the first Items/Item of an ItemLookupResponse. Element names are matched without
    ''' their XML namespace, since the service's replies carry a versioned default namespace.
    ''' </summary>
    Private Shared Function ReadItem(ByVal reply As XmlDocument) As AmazonProduct
        Dim root As XmlElement = reply.DocumentElement
        If root Is Nothing OrElse Child(root, "Error") IsNot Nothing Then Return Nothing
        Dim items As XmlElement = Child(root, "Items")
        If items Is Nothing Then Return Nothing
        If Child(Child(Child(items, "Request"), "Errors"), "Error") IsNot Nothing Then Return Nothing
        Dim item As XmlElement = Child(items, "Item")
        If item Is Nothing Then Return Nothing

        Dim product As New AmazonProduct()
        product.Asin = Text(Child(item, "ASIN"))
        Dim attributes As XmlElement = Child(item, "ItemAttributes")
        product.ProductName = Text(Child(attributes, "Title"))
        product.ListPrice = Price(Child(attributes, "ListPrice"))
        Dim offered As XmlElement = Child(Child(item, "OfferSummary"), "LowestNewPrice")
        If offered Is Nothing Then
            offered = Child(Child(Child(Child(item, "Offers"), "Offer"), "OfferListing"), "Price")
        End If
        If offered IsNot Nothing Then
            product.OurPrice = Price(offered)
        Else
            product.OurPrice = product.ListPrice
        End If
        product.ImageURLSmall = Text(Child(Child(item, "SmallImage"), "URL"))
        Return product
    End Function

    ''' <summary>
    ''' A price element's value: its Amount in cents when present, else its FormattedPrice
    ''' ("$12.99") without the currency sign and thousands separators; 0 when neither reads.
    ''' </summary>
    Private Shared Function Price(ByVal element As XmlElement) As Decimal
        If element Is Nothing Then Return 0D
        Dim cents As Long
        If Long.TryParse(Text(Child(element, "Amount")), NumberStyles.Integer, CultureInfo.InvariantCulture, cents) Then
            Return cents / 100D
        End If
        Dim digits As New StringBuilder()
        For Each c As Char In Text(Child(element, "FormattedPrice"))
            If Char.IsDigit(c) OrElse c = "."c Then digits.Append(c)
        Next
        Dim value As Decimal
        If Decimal.TryParse(digits.ToString(), NumberStyles.Number, CultureInfo.InvariantCulture, value) Then Return value
        Return 0D
    End Function

    Private Shared Function Child(ByVal parent As XmlElement, ByVal localName As String) As XmlElement
        If parent Is Nothing Then Return Nothing
        For Each node As XmlNode In parent.ChildNodes
            If node.NodeType = XmlNodeType.Element AndAlso node.LocalName = localName Then Return CType(node, XmlElement)
        Next
        Return Nothing
    End Function

    Private Shared Function Text(ByVal element As XmlElement) As String
        If element Is Nothing Then Return String.Empty
        Return element.InnerText.Trim()
    End Function

End Class
