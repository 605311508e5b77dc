''' <summary>
''' Helpers for the UPS XML online tools: the access request that opens every call, the HTTP
''' post that sends a request, and trimming values to the lengths UPS accepts.
''' </summary>
Public NotInheritable Class XmlTools

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The AccessRequest document that precedes every request to the UPS XML tools: the access
    ''' license number, user id and password from the settings, escaped as XML text.
    ''' </summary>
    Public Shared Function BuildAccessKey(ByVal settings As UpsSettings) As String
        If settings Is Nothing Then Throw New ArgumentNullException("settings")
        Dim options As New XmlWriterSettings()
        options.OmitXmlDeclaration = True
        options.Indent = True
        Dim text As New StringBuilder()
        text.Append("<?xml version=""1.0""?>").Append(ControlChars.Lf)
        Using xw As XmlWriter = XmlWriter.Create(text, options)
            xw.WriteStartElement("AccessRequest")
            xw.WriteAttributeString("xml", "lang", Nothing, "en-US")
            xw.WriteElementString("AccessLicenseNumber", NotNull(settings.License))
            xw.WriteElementString("UserId", NotNull(settings.UserID))
            xw.WriteElementString("Password", NotNull(settings.Password))
            xw.WriteEndElement()
        End Using
        Return text.ToString()
    End Function

    ''' <summary>
    ''' Posts the body (sent as UTF-8) to the address and returns the reply's text. A reply with
    ''' an error status still returns its text when it has one, so the caller can read the
    ''' carrier's error document; a failure without a reply throws the WebException.
    ''' </summary>
    Public Shared Function ReadHtmlPage_POST(ByVal url As String, ByVal body As String) As String
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(NotNull(body))
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"
        request.ContentLength = bytes.Length
        Using stream As Stream = request.GetRequestStream()
            stream.Write(bytes, 0, bytes.Length)
        End Using
        Try
            Using response As WebResponse = request.GetResponse()
                Return ReadBody(response)
            End Using
        Catch ex As WebException
            If ex.Response Is Nothing Then Throw
            Using response As WebResponse = ex.Response
                Return ReadBody(response)
            End Using
        End Try
    End Function

    ''' <summary>
    ''' The value cut to at most maxLength characters; Nothing gives an empty string.
    ''' </summary>
    Public Shared Function TrimToLength(ByVal value As String, ByVal maxLength As Integer) As String
        If value Is Nothing Then Return String.Empty
        If maxLength < 0 Then maxLength = 0
        If value.Length <= maxLength Then Return value
        Return value.Substring(0, maxLength)
    End Function

    Private Shared Function ReadBody(ByVal response As WebResponse) As String
        Dim encoding As Encoding = Encoding.UTF8
        Dim http As HttpWebResponse = TryCast(response, HttpWebResponse)
        If http IsNot Nothing AndAlso Not String.IsNullOrEmpty(http.CharacterSet) Then
            Try
                encoding = Encoding.GetEncoding(http.CharacterSet)
            Catch ex As ArgumentException
                encoding = Encoding.UTF8
            End Try
        End If
        Using reader As New StreamReader(response.GetResponseStream(), encoding)
            Return reader.ReadToEnd()
        End Using
    End Function

    Private Shared Function NotNull(ByVal value As String) As String
        If value Is Nothing Then Return String.Empty
        Return value
    End Function

End Class
