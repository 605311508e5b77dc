''' <summary>
''' Abstract base that makes each entity write itself to XML and load itself back.
''' </summary>
Public MustInherit Class BusinessEntityBase

  Public MustOverride Function ToXml() As String
  Public MustOverride Sub ToXmlString(ByRef xw As System.Xml.XmlTextWriter)
  Public MustOverride Function FromXml(ByVal x As String) As Boolean

End Class
