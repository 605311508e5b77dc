' Shared helpers for Address objects: a shipping readiness check, a field-by-field copy, an
' HTML-encoded address block, a truncated one-line summary, and an equality test. Every helper is
' Shared and keeps no state, so it works only on the Address objects passed in. ToHtmlString is
' the only helper that reaches beyond the Address. It looks up a Region from a numeric state code
' and logs a failed parse to EventLog. ContactServices and its nested Addresses class both have
' private constructors, so callers use the Shared members directly.
#Region " Namespaces "

Imports System.Text
Imports System.Web

Imports TorriTra.IXNOTRO.Core.Content
Imports TorriTra.IXNOTRO.Core.Contacts

#End Region

Partial Public NotInheritable Class ContactServices

    ''' <summary>
    ''' The private constructor keeps ContactServices from being instantiated, so its nested classes
    ''' are reached only through their Shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Groups the Address helpers. Each member is Shared and reads or writes only the Address
    ''' arguments it is given.
    ''' </summary>
    Public NotInheritable Class Addresses

#Region " Constructor "

        Private Sub New()
        End Sub

#End Region

#Region " Address Utility Methods "

        ''' <summary>
        ''' Common rules to use when determining if an address is
        ''' ready for shipping charges to be calculated.
        ''' </summary>
        ''' <returns>True if ready to authenticate, false otherwise</returns>
        ''' <remarks>
        ''' Minimums for shipping
        ''' 1) At least one letter name.
        ''' 2) A country code.
        ''' 3) A postal code.
        ''' 4) If country is "US" then a state code.
        ''' </remarks>
        Public Shared Function Validate(ByRef a As Address) As Boolean
            ' Every check runs and can only clear the flag, so one blank field gives False.
            ' FirstName, LastName, StreetLine1, CountryCode, CountryName and PostalCode must each
            ' hold a non-space character. A value of only spaces counts as blank because of Trim.
            Dim result As Boolean = True
            If a.FirstName.Trim.Length < 1 Then result = False
            If a.LastName.Trim.Length < 1 Then result = False
            If a.StreetLine1.Trim.Length < 1 Then result = False
            If a.CountryCode.Trim.Length < 1 Then result = False
            If a.CountryName.Trim.Length < 1 Then result = False
            ' The state check applies only when CountryCode is exactly "US" (the countries' code) or
            ' "en-US". That comparison is not trimmed.
            If (a.CountryCode = "US" Or a.CountryCode = "en-US") AndAlso (a.StateCode.Trim.Length < 1) Then result = False
            If a.PostalCode.Trim.Length < 1 Then result = False
            Return result
        End Function

        ''' <summary>
        ''' Assigns the fifteen fields one at a time from source to destination, changing the
        ''' destination object in place. A Nothing source or destination throws, which is caught and
        ''' gives False; any fields assigned before the failure stay changed.
        ''' </summary>
        Public Shared Function Copy(ByVal sourceAddress As Address, ByVal destinationAddress As Address) As Boolean
            Dim result As Boolean = True
            Try
                With destinationAddress
                    .FirstName = sourceAddress.FirstName
                    .MiddleInitial = sourceAddress.MiddleInitial
                    .LastName = sourceAddress.LastName
                    .CompanyName = sourceAddress.CompanyName
                    .StreetLine1 = sourceAddress.StreetLine1
                    .StreetLine2 = sourceAddress.StreetLine2
                    .City = sourceAddress.City
                    .StateCode = sourceAddress.StateCode
                    .StateName = sourceAddress.StateName
                    .PostalCode = sourceAddress.PostalCode
                    .CountryCode = sourceAddress.CountryCode
                    .CountryName = sourceAddress.CountryName
                    .PhoneNumber = sourceAddress.PhoneNumber
                    .FaxNumber = sourceAddress.FaxNumber
                    .WebSiteURL = sourceAddress.WebSiteURL
                End With
            Catch ex As Exception
                result = False
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Builds an HTML block with one line ending in &lt;br&gt; per part, in this order: name,
        ''' optional company, street lines, city line, country, then optional phone, "Fax: " number
        ''' and web site. Each value goes through Encode before it is appended, so markup in user
        ''' data shows as text.
        ''' </summary>
        Public Shared Function ToHtmlString(ByRef a As Address) As String
            Dim sb As New StringBuilder
            sb.Append(Encode(a.FirstName))
            If a.MiddleInitial.Trim.Length > 0 Then
                sb.Append(" " & Encode(a.MiddleInitial))
            End If
            sb.Append(" " & Encode(a.LastName) & "<br>")
            If a.CompanyName.Trim.Length > 0 Then
                sb.Append(Encode(a.CompanyName) & "<br>")
            End If
            sb.Append(Encode(a.StreetLine1) & "<br>")
            If a.StreetLine2.Trim.Length > 0 Then
                sb.Append(Encode(a.StreetLine2) & "<br>")
            End If

            ' The city line prefers a Region found from a numeric StateCode, then StateName, then
            ' city and postal code alone. For example, StateCode "12" parses to 12 and that
            ' Region's Abbreviation is shown, while StateCode "0" shows StateName instead. This
            ' test is on the untrimmed length.
            If a.StateCode.Length > 0 Then
                Dim regionID As Integer = 0
                Try
                    regionID = Integer.Parse(a.StateCode)
                    If regionID > 0 Then
                        Dim addressRegion As Region = New Region(regionID.ToString)
                        If Not addressRegion Is Nothing Then
                            sb.Append(Encode(a.City) & ", " & Encode(addressRegion.Abbreviation) & " " & Encode(a.PostalCode) & "<br>")
                        ElseIf a.StateName.Trim.Length > 0 Then
                            sb.Append(Encode(a.City) & ", " & Encode(a.StateName) & " " & Encode(a.PostalCode) & "<br>")
                        Else
                            sb.Append(Encode(a.City) & ", " & Encode(a.PostalCode) & "<br>")
                        End If
                    Else
                        sb.Append(Encode(a.City) & ", " & Encode(a.StateName) & " " & Encode(a.PostalCode) & "<br>")
                    End If
                Catch exp As Exception
                    ' A StateCode that is not an integer, such as a two-letter code or spaces,
                    ' makes Integer.Parse throw. The exception is logged and the line falls back
                    ' to StateName.
                    EventLog.LogEvent(exp)
                    sb.Append(Encode(a.City) & ", " & Encode(a.StateName) & " " & Encode(a.PostalCode) & "<br>")
                End Try
            ElseIf a.StateName.Trim.Length > 0 Then
                sb.Append(Encode(a.City) & ", " & Encode(a.StateName) & " " & Encode(a.PostalCode) & "<br>")
            Else
                sb.Append(Encode(a.City) & ", " & Encode(a.PostalCode) & "<br>")
            End If
            sb.Append(Encode(a.CountryName) & "<br>")
            If a.PhoneNumber.Trim.Length > 0 Then
                sb.Append(Encode(a.PhoneNumber) & "<br>")
            End If
            If a.FaxNumber.Trim.Length > 0 Then
                sb.Append("Fax: " & Encode(a.FaxNumber) & "<br>")
            End If
            If a.WebSiteURL.Trim.Length > 0 Then
                sb.Append(Encode(a.WebSiteURL) & "<br>")
            End If
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Escapes one value with HttpUtility.HtmlEncode; for example, "A&amp;B &lt;Co&gt;" becomes
        ''' "A&amp;amp;B &amp;lt;Co&amp;gt;".
        ''' </summary>
        Private Shared Function Encode(ByVal value As String) As String
            Return HttpUtility.HtmlEncode(value)
        End Function

        ''' <summary>
        ''' Return truncated name and address on one rather long line of text;
        ''' limited formatting information.
        ''' </summary>
        Public Shared Function ToSummaryString(ByRef a As Address) As String
            ' Worked trace: FirstName "Jonathan", LastName "Richardson", City "Boston", StateName
            ' "Mass" and PostalCode "02134-1234" give "J Richards - Bosto, Mass..02134". Values
            ' over the limit are cut, and values at or under it get ".." appended.
            Dim sb As New StringBuilder
            If a.FirstName.Length > 0 Then
                sb.Append(a.FirstName.Substring(0, 1) & " ")
            End If
            If a.LastName.Length > 8 Then
                sb.Append(a.LastName.Substring(0, 8) & " - ")
            Else
                sb.Append(a.LastName & "..")
            End If
            If a.City.Length > 5 Then
                sb.Append(a.City.Substring(0, 5) & ", ")
            Else
                sb.Append(a.City & "..")
            End If
            If a.StateName.Length > 5 Then
                sb.Append(a.StateName.Substring(0, 5) & " ")
            Else
                sb.Append(a.StateName & "..")
            End If
            If a.PostalCode.Length > 5 Then
                sb.Append(a.PostalCode.Substring(0, 5))
            Else
                sb.Append(a.PostalCode)
            End If
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Returns true if all of the address properties match
        ''' </summary>
        Public Shared Function AreAddressesEqual(ByRef a1 As Address, ByRef a2 As Address) As Boolean
            ' All fifteen fields are compared with no early exit. Under VB string comparison
            ' rules, a Nothing field and an empty string count as equal.
            Dim result As Boolean = True
            If a1.FirstName <> a2.FirstName Then result = False
            If a1.MiddleInitial <> a2.MiddleInitial Then result = False
            If a1.LastName <> a2.LastName Then result = False
            If a1.CompanyName <> a2.CompanyName Then result = False
            If a1.StreetLine1 <> a2.StreetLine1 Then result = False
            If a1.StreetLine2 <> a2.StreetLine2 Then result = False
            If a1.StateName <> a2.StateName Then result = False
            If a1.StateCode <> a2.StateCode Then result = False
            If a1.City <> a2.City Then result = False
            If a1.PostalCode <> a2.PostalCode Then result = False
            If a1.CountryCode <> a2.CountryCode Then result = False
            If a1.CountryName <> a2.CountryName Then result = False
            If a1.PhoneNumber <> a2.PhoneNumber Then result = False
            If a1.FaxNumber <> a2.FaxNumber Then result = False
            If a1.WebSiteURL <> a2.WebSiteURL Then result = False
            Return result
        End Function

#End Region

    End Class

End Class
