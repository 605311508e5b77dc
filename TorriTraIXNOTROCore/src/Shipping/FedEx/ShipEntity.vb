' Collects one party's contact and address details for a shipping carrier request and renders them
' as two sibling XML elements, Contact and Address. Callers set properties directly or fill them
' from a store Address with LoadFromAddress, then call BuildXML; Clear resets the object for
' reuse. Every field starts as an empty string except Country, which defaults to US both here and
' in Clear. TaxID, PhoneCountryCode, DialNumber, LineNumber, Extenstion and Line3 are held but not
' written by BuildXML.
Imports System
Imports System.Xml
Imports System.IO

Namespace Shipping.FedEx

    Public Class ShipEntity

        Private strPerson As String = ""
        Private strCompany As String = ""
        Private strDepartment As String = ""
        Private strTaxID As String = ""
        Private strPhone As String = ""
        Private strPager As String = ""
        Private strFax As String = ""
        Private strPhoneCountryCode As String = ""
        Private strDialNumber As String = ""
        Private strLineNumber As String = ""
        Private strExtenstion As String = ""
        Private strEmail As String = ""

        Private strLine1 As String = ""
        Private strLine2 As String = ""
        Private strLine3 As String = ""
        Private strCity As String = ""
        Private strState As String = ""
        Private strPostalCode As String = ""
        ''' <summary>
        ''' Clear restores this same US default, so the two values need to stay in step.
        ''' </summary>
        Private strCountry As String = "US"

        Public Property Person() As String
            Get
                Return Me.strPerson
            End Get
            Set(ByVal Value As String)
                Me.strPerson = Value
            End Set
        End Property

        Public Property Company() As String
            Get
                Return Me.strCompany
            End Get
            Set(ByVal Value As String)
                Me.strCompany = Value
            End Set
        End Property

        Public Property Department() As String
            Get
                Return Me.strDepartment
            End Get
            Set(ByVal Value As String)
                Me.strDepartment = Value
            End Set
        End Property

        Public Property TaxID() As String
            Get
                Return Me.strTaxID
            End Get
            Set(ByVal Value As String)
                Me.strTaxID = Value
            End Set
        End Property

        Public Property Phone() As String
            Get
                Return Me.strPhone
            End Get
            Set(ByVal Value As String)
                Me.strPhone = Value
            End Set
        End Property

        Public Property Pager() As String
            Get
                Return Me.strPager
            End Get
            Set(ByVal Value As String)
                Me.strPager = Value
            End Set
        End Property

        Public Property Fax() As String
            Get
                Return Me.strFax
            End Get
            Set(ByVal Value As String)
                Me.strFax = Value
            End Set
        End Property

        Public Property PhoneCountryCode() As String
            Get
                Return Me.strPhoneCountryCode
            End Get
            Set(ByVal Value As String)
                Me.strPhoneCountryCode = Value
            End Set
        End Property

        Public Property DialNumber() As String
            Get
                Return Me.strDialNumber
            End Get
            Set(ByVal Value As String)
                Me.strDialNumber = Value
            End Set
        End Property

        Public Property LineNumber() As String
            Get
                Return Me.strLineNumber
            End Get
            Set(ByVal Value As String)
                Me.strLineNumber = Value
            End Set
        End Property

        Public Property Extenstion() As String
            Get
                Return Me.strExtenstion
            End Get
            Set(ByVal Value As String)
                Me.strExtenstion = Value
            End Set
        End Property

        Public Property Email() As String
            Get
                Return Me.strEmail
            End Get
            Set(ByVal Value As String)
                Me.strEmail = Value
            End Set
        End Property

        Public Property Line1() As String
            Get
                Return Me.strLine1
            End Get
            Set(ByVal Value As String)
                Me.strLine1 = Value
            End Set
        End Property

        Public Property Line2() As String
            Get
                Return Me.strLine2
            End Get
            Set(ByVal Value As String)
                Me.strLine2 = Value
            End Set
        End Property

        Public Property Line3() As String
            Get
                Return Me.strLine3
            End Get
            Set(ByVal Value As String)
                Me.strLine3 = Value
            End Set
        End Property

        Public Property City() As String
            Get
                Return Me.strCity
            End Get
            Set(ByVal Value As String)
                Me.strCity = Value
            End Set
        End Property

        Public Property State() As String
            Get
                Return Me.strState
            End Get
            Set(ByVal Value As String)
                Me.strState = Value
            End Set
        End Property

        Public Property PostalCode() As String
            Get
                Return Me.strPostalCode
            End Get
            Set(ByVal Value As String)
                Me.strPostalCode = Value
            End Set
        End Property

        Public Property Country() As String
            Get
                Return Me.strCountry
            End Get
            Set(ByVal Value As String)
                Me.strCountry = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the object to the state of a new instance, with Country back to US.
        ''' </summary>
        Public Sub Clear()
            Me.strPerson = ""
            Me.strCompany = ""
            Me.strDepartment = ""
            Me.strTaxID = ""
            Me.strPhone = ""
            Me.strPager = ""
            Me.strFax = ""
            Me.strPhoneCountryCode = ""
            Me.strDialNumber = ""
            Me.strLineNumber = ""
            Me.strExtenstion = ""
            Me.strEmail = ""
            Me.strLine1 = ""
            Me.strLine2 = ""
            Me.strLine3 = ""
            Me.strCity = ""
            Me.strState = ""
            Me.strPostalCode = ""
            Me.strCountry = "US"
        End Sub

        ''' <summary>
        ''' Writes through a text writer over an in-memory StringWriter. No XML declaration or
        ''' single root is written, so the text is two sibling elements and has to sit inside an
        ''' enclosing element to form a document.
        ''' </summary>
        Public Function BuildXML() As String

            Dim Writer As XmlTextWriter
            Dim StringOutput As StringWriter
            StringOutput = New StringWriter
            Writer = New XmlTextWriter(StringOutput)

            Writer.WriteStartElement("Contact")
            ' PersonName, PhoneNumber, Line1, City, PostalCode and CountryCode are always written,
            ' even when empty. Company, department, pager, fax, email and Line2 are left out
            ' entirely when empty.
            Writer.WriteElementString("PersonName", Me.strPerson)
            If Me.strCompany <> "" Then
                Writer.WriteElementString("CompanyName", Me.strCompany)
            End If
            If Me.strDepartment <> "" Then
                Writer.WriteElementString("Department", Me.strDepartment)
            End If
            Writer.WriteElementString("PhoneNumber", Me.strPhone)
            If Me.strPager <> "" Then
                Writer.WriteElementString("PagerNumber", Me.strPager)
            End If
            If Me.strFax <> "" Then
                Writer.WriteElementString("FaxNumber", Me.strFax)
            End If
            If Me.strEmail <> "" Then
                Writer.WriteElementString("E-MailAddress", Me.strEmail)
            End If
            Writer.WriteEndElement()

            Writer.WriteStartElement("Address")
            Writer.WriteElementString("Line1", Me.strLine1)
            If Me.strLine2 <> "" Then
                Writer.WriteElementString("Line2", Me.strLine2)
            End If
            Writer.WriteElementString("City", Me.strCity)
            ' Unlike the other optional checks, this calls Length, so State must not be Nothing;
            ' the <> "" tests elsewhere treat Nothing as empty.
            If Me.strState.Length > 0 Then
                Writer.WriteElementString("StateOrProvinceCode", Me.strState)
            End If
            Writer.WriteElementString("PostalCode", Me.strPostalCode)
            Writer.WriteElementString("CountryCode", Me.strCountry)
            Writer.WriteEndElement()

            ' Close also closes the underlying StringWriter, but its StringBuilder is still read
            ' afterwards to get the text.
            Writer.Flush()
            Writer.Close()

            ' With only Line1, City and PostalCode set, Address holds Line1, City, PostalCode and
            ' CountryCode US, with no Line2 or StateOrProvinceCode element.
            Return StringOutput.GetStringBuilder().ToString()

        End Function

        ''' <summary>
        ''' Overwrites person, company, street lines, city, state, postal code and country. Phone
        ''' and fax change only when the source has a value, and department, pager, email, tax and
        ''' dial fields and Line3 are not touched, so earlier values survive. Calling Clear first
        ''' gives a copy with no leftovers.
        ''' </summary>
        Public Sub LoadFromAddress(ByRef a As TorriTra.IXNOTRO.Core.Contacts.Address)
            Dim reg As Content.Region
            Me.strPerson = a.FirstName
            ' Parts First, M and Last give "First M Last"; with no middle initial they give "First
            ' Last". An empty FirstName still leaves a leading space.
            If a.MiddleInitial.Length > 0 Then Me.strPerson += " " & a.MiddleInitial
            Me.strPerson += " " & a.LastName
            Me.strCompany = a.CompanyName
            If a.PhoneNumber.Length > 0 Then Me.strPhone = a.PhoneNumber
            If a.FaxNumber.Length > 0 Then Me.strFax = a.FaxNumber
            Me.strLine1 = a.StreetLine1
            Me.strLine2 = a.StreetLine2
            Me.strCity = a.City
            ' When a state code is present, the Region loaded from that code supplies the
            ' abbreviation. Otherwise the free-text state name is used as is.
            If a.StateCode.Length > 0 Then
                reg = New Content.Region
                reg.Load(a.StateCode)
                Me.strState = reg.Abbreviation
                reg = Nothing
            Else
                Me.strState = a.StateName
            End If
            Me.strPostalCode = a.PostalCode
            ' BuildXML writes this converted value as CountryCode, replacing the US default.
            Me.strCountry = ContentServices.Countries.GetISOCode(a.CountryCode)
        End Sub

    End Class

End Namespace
