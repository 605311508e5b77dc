' Holds one postal and contact address and converts it to and from an XML string whose root
' element is Address. Most text setters uppercase their input when the UpperCaseAllAddresses
' setting is on. FromXml writes the protected fields directly, so loaded values keep whatever
' casing the XML had. ToXml wraps ToXmlString in a complete XML document, and FromXml reads the
' same element names back, so a name changed in one must change in the other. Failures in either
' direction are logged to EventLog, not thrown.
Option Strict On
Option Explicit On 

Imports TorriTra.IXNOTRO.Interfaces
Imports TorriTra.IXNOTRO.DataLayer
Imports TorriTra.Utilities
Imports System.Xml
Imports System.Xml.XPath
Imports System.IO
Imports System.Xml.Serialization
Imports Microsoft.ApplicationBlocks.ExceptionManagement
Imports System.Web

Namespace Contacts

    ' The class itself.
    <Serializable(), XmlTypeAttribute(Namespace:="http://schemas.store.example/2004/05/17/Contacts/Address")> _
    Public Class Address
        Inherits BusinessEntityBase
        Implements IAddress


#Region " Member Variables "

        ''' <summary>
        ''' Fields are Protected so subclasses can set them directly, which skips the uppercasing
        ''' that the property setters apply.
        ''' </summary>
        Protected _ID As Integer
        Protected _FirstName As String
        Protected _MiddleInitial As String
        Protected _LastName As String
        Protected _CompanyName As String
        Protected _StreetLine1 As String
        Protected _StreetLine2 As String
        Protected _City As String
        Protected _StateName As String
        Protected _StateCode As String
        Protected _PostalCode As String
        Protected _CountryName As String
        Protected _CountryCode As String
        Protected _PhoneNumber As String
        Protected _FaxNumber As String
        Protected _WebSiteURL As String

#End Region

#Region " Public Properties "
        ''' <summary>
        ''' Written as the ID element; it is -1 after construction.
        ''' </summary>
        Public Property ID() As Integer Implements IAddress.ID
            Get
                Return _ID
            End Get
            Set(ByVal Value As Integer)
                _ID = Value
            End Set
        End Property
        Public Property FirstName() As String Implements IAddress.FirstName
            Get
                Return _FirstName
            End Get
            Set(ByVal Value As String)
                ' The value is stored first and then replaced by its uppercase form when
                ' WebAppSettings.UpperCaseAllAddresses is True. The setting is read on each
                ' assignment, so values already stored keep their casing if the setting changes
                ' later.
                _FirstName = Value
                If WebAppSettings.UpperCaseAllAddresses = True Then
                    _FirstName = _FirstName.ToUpper()
                End If
            End Set
        End Property
        Public Property MiddleInitial() As String Implements IAddress.MiddleInitial
            Get
                Return _MiddleInitial
            End Get
            Set(ByVal Value As String)
                _MiddleInitial = Value
                If WebAppSettings.UpperCaseAllAddresses = True Then
                    _MiddleInitial = _MiddleInitial.ToUpper()
                End If
            End Set
        End Property
        Public Property LastName() As String Implements IAddress.LastName
            Get
                Return _LastName
            End Get
            Set(ByVal Value As String)
                ' Last name follows the same uppercase rule and, like FirstName, is always emitted
                ' by ToXmlString, even when empty.
                _LastName = Value
                If WebAppSettings.UpperCaseAllAddresses = True Then
                    _LastName = _LastName.ToUpper()
                End If
            End Set
        End Property
        Public Property CompanyName() As String Implements IAddress.CompanyName
            Get
                Return _CompanyName
            End Get
            Set(ByVal Value As String)
                _CompanyName = Value
                If WebAppSettings.UpperCaseAllAddresses = True Then
                    _CompanyName = _CompanyName.ToUpper()
                End If
            End Set
        End Property
        Public Property StreetLine1() As String Implements IAddress.StreetLine1
            Get
                Return _StreetLine1
            End Get
            Set(ByVal Value As String)
                _StreetLine1 = Value
                If WebAppSettings.UpperCaseAllAddresses = True Then
                    _StreetLine1 = _StreetLine1.ToUpper()
                End If
            End Set
        End Property
        Public Property StreetLine2() As String Implements IAddress.StreetLine2
            Get
                Return _StreetLine2
            End Get
            Set(ByVal Value As String)
                _StreetLine2 = Value
                If WebAppSettings.UpperCaseAllAddresses = True Then
                    _StreetLine2 = _StreetLine2.ToUpper()
                End If
            End Set
        End Property

        Public Property City() As String Implements IAddress.City
            Get
                Return _City
            End Get
            Set(ByVal Value As String)
                ' City is always emitted by ToXmlString even when empty, while StateName and the
                ' later fields are written only when they have text.
                _City = Value
                If WebAppSettings.UpperCaseAllAddresses = True Then
                    _City = _City.ToUpper()
                End If
            End Set
        End Property
        Public Property StateName() As String Implements IAddress.StateName
            Get
                Return _StateName
            End Get
            Set(ByVal Value As String)
                _StateName = Value
                If WebAppSettings.UpperCaseAllAddresses = True Then
                    _StateName = _StateName.ToUpper()
                End If
            End Set
        End Property
        Public Property StateCode() As String Implements IAddress.StateCode
            Get
                Return _StateCode
            End Get
            Set(ByVal Value As String)
                ' Codes are stored exactly as given and never uppercased, unlike StateName.
                _StateCode = Value
            End Set
        End Property

        Public Property PostalCode() As String Implements IAddress.PostalCode
            Get
                Return _PostalCode
            End Get
            Set(ByVal Value As String)
                _PostalCode = Value
                If WebAppSettings.UpperCaseAllAddresses = True Then
                    _PostalCode = _PostalCode.ToUpper()
                End If
            End Set
        End Property
        Public Property CountryName() As String Implements IAddress.CountryName
            Get
                Return _CountryName
            End Get
            Set(ByVal Value As String)
                _CountryName = Value
                If WebAppSettings.UpperCaseAllAddresses = True Then
                    _CountryName = _CountryName.ToUpper()
                End If
            End Set
        End Property
        Public Property CountryCode() As String Implements IAddress.CountryCode
            Get
                Return _CountryCode
            End Get
            Set(ByVal Value As String)
                ' Stored as given, like StateCode; only the name-style fields follow the uppercase
                ' setting.
                _CountryCode = Value
            End Set
        End Property
        Public Property PhoneNumber() As String Implements IAddress.PhoneNumber
            Get
                Return _PhoneNumber
            End Get
            Set(ByVal Value As String)
                ' Phone and fax numbers are never uppercased.
                _PhoneNumber = Value
            End Set
        End Property
        Public Property FaxNumber() As String Implements IAddress.FaxNumber
            Get
                Return _FaxNumber
            End Get
            Set(ByVal Value As String)
                _FaxNumber = Value
            End Set
        End Property
        Public Property WebSiteURL() As String Implements IAddress.WebSiteURL
            Get
                Return _WebSiteURL
            End Get
            Set(ByVal Value As String)
                _WebSiteURL = Value
                ' The web site address is uppercased too when the setting is on.
                If WebAppSettings.UpperCaseAllAddresses = True Then
                    _WebSiteURL = _WebSiteURL.ToUpper()
                End If
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Every string starts as String.Empty, not Nothing, because ToXmlString reads .Length on
        ''' the optional fields and would throw a NullReferenceException on Nothing. ID starts at
        ''' -1.
        ''' </summary>
        Public Sub New()
            _ID = -1
            _FirstName = String.Empty
            _MiddleInitial = String.Empty
            _LastName = String.Empty
            _CompanyName = String.Empty
            _StreetLine1 = String.Empty
            _StreetLine2 = String.Empty
            _City = String.Empty
            _StateName = String.Empty
            _StateCode = String.Empty
            _PostalCode = String.Empty
            _CountryName = String.Empty
            _CountryCode = String.Empty
            _PhoneNumber = String.Empty
            _FaxNumber = String.Empty
            _WebSiteURL = String.Empty
        End Sub

#Region " Public Function "
        ''' <summary>
        ''' Builds a full XML document around the Address element from ToXmlString, writing into a
        ''' StringWriter whose buffer becomes the result. On any exception the error is logged and
        ''' an empty string is returned.
        ''' </summary>
        Public Overrides Function ToXml() As String
            Dim x As String = String.Empty
            Try

                Dim strWriter As New StringWriter()
                Dim writer As New XmlTextWriter(strWriter)

                ' Three-space indentation changes only the layout; FromXml does not depend on
                ' whitespace.
                writer.Formatting = Formatting.Indented
                writer.Indentation = 3

                writer.WriteStartDocument()

                Call ToXmlString(writer)

                ' The writer is flushed and closed before the StringWriter buffer is read, so all
                ' pending output is in the buffer.
                writer.WriteEndDocument()
                writer.Flush()
                writer.Close()

                x = strWriter.GetStringBuilder().ToString()
                strWriter.Close()

            Catch ex As Exception
                EventLog.LogEvent(ex)
            End Try
            Return x

        End Function

        ''' <summary>
        ''' Parses x and, when the root is Address, overwrites all sixteen fields from their child
        ''' elements and returns True. Empty or whitespace-only input, or a different root, returns
        ''' False and leaves the object unchanged. A Nothing argument or malformed XML throws inside
        ''' the Try, is logged, and returns False; an exception after some fields were assigned
        ''' leaves those new values in place.
        ''' </summary>
        Public Overrides Function FromXml(ByVal x As String) As Boolean
            Dim i As Boolean = False

            Try

                If x.Trim().Length > 0 Then
                    Dim doc As XmlDocument = New XmlDocument()
                    ' With no resolver, LoadXml does not fetch external DTDs or entities that the
                    ' input refers to.
                    doc.XmlResolver = Nothing
                    doc.LoadXml(x)

                    If Not doc.SelectSingleNode("/Address") Is Nothing Then

                        'Get Data HERE....
                        _ID = Convert.ToInt32(XmlHelper.XPathToInteger(doc, "/Address/ID"))
                        ' Values go straight into the fields and bypass the setters, so the
                        ' uppercase setting is not applied to loaded data.
                        _FirstName = XmlHelper.XPathToString(doc, "/Address/FirstName")
                        _MiddleInitial = XmlHelper.XPathToString(doc, "/Address/MiddleInitial")
                        _LastName = XmlHelper.XPathToString(doc, "/Address/LastName")
                        _CompanyName = XmlHelper.XPathToString(doc, "/Address/CompanyName")
                        ' The element name StreeLine1 matches what ToXmlString writes; the two
                        ' must change together.
                        _StreetLine1 = XmlHelper.XPathToString(doc, "/Address/StreeLine1")
                        _StreetLine2 = XmlHelper.XPathToString(doc, "/Address/StreetLine2")
                        _City = XmlHelper.XPathToString(doc, "/Address/City")
                        _StateName = XmlHelper.XPathToString(doc, "/Address/StateName")
                        _StateCode = XmlHelper.XPathToString(doc, "/Address/StateCode")
                        _PostalCode = XmlHelper.XPathToString(doc, "/Address/PostalCode")
                        _CountryName = XmlHelper.XPathToString(doc, "/Address/CountryName")
                        _CountryCode = XmlHelper.XPathToString(doc, "/Address/CountryCode")
                        _PhoneNumber = XmlHelper.XPathToString(doc, "/Address/PhoneNumber")
                        _FaxNumber = XmlHelper.XPathToString(doc, "/Address/FaxNumber")
                        ' The element is named WebSiteUrl in both directions, not with the
                        ' property's casing.
                        _WebSiteURL = XmlHelper.XPathToString(doc, "/Address/WebSiteUrl")
                        i = True

                    End If

                End If
            Catch ex As Exception
                EventLog.LogEvent(ex)
                i = False
            End Try
            Return i
        End Function


        ''' <summary>
        ''' Writes one Address element onto the caller's writer, which ToXml also uses. ID,
        ''' FirstName, LastName, StreetLine1 and City are always written, even when empty, and every
        ''' other field is written only when non-empty. For example, an address with no company
        ''' produces no CompanyName element, and a later FromXml reads it back through XmlHelper.
        ''' </summary>
        Public Overrides Sub ToXmlString(ByRef xw As XmlTextWriter)

            xw.WriteStartElement("Address")

            ' A new address with ID -1 is written as -1.
            xw.WriteElementString("ID", CStr(_ID))
            xw.WriteElementString("FirstName", _FirstName)
            If _MiddleInitial.Length > 0 Then xw.WriteElementString("MiddleInitial", _MiddleInitial)
            xw.WriteElementString("LastName", _LastName)
            If _CompanyName.Length > 0 Then xw.WriteElementString("CompanyName", _CompanyName)
            xw.WriteElementString("StreeLine1", _StreetLine1)
            If _StreetLine2.Length > 0 Then xw.WriteElementString("StreetLine2", _StreetLine2)
            xw.WriteElementString("City", _City)
            If _StateName.Length > 0 Then xw.WriteElementString("StateName", _StateName)
            If _StateCode.Length > 0 Then xw.WriteElementString("StateCode", _StateCode)
            If _PostalCode.Length > 0 Then xw.WriteElementString("PostalCode", _PostalCode)
            If _CountryName.Length > 0 Then xw.WriteElementString("CountryName", _CountryName)
            If _CountryCode.Length > 0 Then xw.WriteElementString("CountryCode", _CountryCode)
            If _PhoneNumber.Length > 0 Then xw.WriteElementString("PhoneNumber", _PhoneNumber)
            If _FaxNumber.Length > 0 Then xw.WriteElementString("FaxNumber", _FaxNumber)
            If _WebSiteURL.Length > 0 Then xw.WriteElementString("WebSiteUrl", _WebSiteURL)

            xw.WriteEndElement()

        End Sub

#End Region


    End Class

End Namespace
