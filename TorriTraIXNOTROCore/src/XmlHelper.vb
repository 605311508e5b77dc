''' <summary>
''' Reads one value from an XmlDocument by XPath: each function takes the first matching node's
''' inner text and converts it, returning an empty string or zero when no node matches.
''' </summary>
Public NotInheritable Class XmlHelper
	''' <summary>
	''' Private constructor prevents instantiation, so the shared functions are called through the
	''' type.
	''' </summary>
	Private Sub New()
	End Sub
	Public Shared Function XPathToString(ByRef xdoc As System.Xml.XmlDocument, ByVal xpath As String) As String
		Dim s As String = String.Empty
		Dim xenode As System.Xml.XmlNode = xdoc.SelectSingleNode(xpath)
		If Not xenode Is Nothing Then
			s = xenode.InnerText
		End If
		Return s
	End Function
	Public Shared Function XPathToInteger(ByRef xdoc As System.Xml.XmlDocument, ByVal xpath As String) As Decimal
		Dim i As Integer = 0
		Dim xenode As System.Xml.XmlNode = xdoc.SelectSingleNode(xpath)
		If Not xenode Is Nothing Then
			' Parsing uses the current culture, and text such as "1.5" or a number out of Integer
			' range throws instead of yielding zero.
			i = Integer.Parse(xenode.InnerText)
		End If
		Return i
	End Function
	Public Shared Function XPathToDecimal(ByRef xdoc As System.Xml.XmlDocument, ByVal xpath As String) As Decimal
		Dim d As Decimal = Decimal.Zero
		Dim xenode As System.Xml.XmlNode = xdoc.SelectSingleNode(xpath)
		If Not xenode Is Nothing Then
			' Parsed with the invariant culture's number format; malformed text throws.
			d = Decimal.Parse(xenode.InnerText, System.Globalization.CultureInfo.InvariantCulture)
		End If
		Return d
	End Function
End Class
