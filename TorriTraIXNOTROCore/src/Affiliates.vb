#Region " Namespaces "

Imports System.Web

Imports TorriTra.IXNOTRO.Core.Contacts
Imports TorriTra.IXNOTRO.DataLayer

#End Region

Partial Public NotInheritable Class ContactServices

    ''' <summary>
    ''' Affiliate storage and referral tracking. Referral state lives in the session and in a
    ''' cookie named UserCookieName plus "Referrer".
    ''' </summary>
    Public NotInheritable Class Affiliates

#Region " Constructor "

        Private Sub New()
        End Sub

#End Region

#Region " Methods "

        Public Shared Function GetAffiliate(ByVal affiliateID As Integer) As Affiliate

            ' Returns Nothing when the table is missing or has no rows, so callers must check.
            ' Only Address may be null in the row; the other columns are cast directly.
            Dim result As New Affiliate
            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            Dim dt As DataTable = data.Affiliate_Load(affiliateID)
            If Not dt Is Nothing Then
                If dt.Rows.Count > 0 Then
                    Dim row As DataRow = dt.Rows(0)
                    result.ID = CType(row("id"), Integer)
                    result.DisplayName = CType(row("DisplayName"), String)
                    If Not row.IsNull("Address") Then
                        ' Address is stored as XML, the form that Update and CreateNew write
                        ' with ToXml.
                        result.Address.FromXml(CType(row("Address"), String))
                    End If
                    result.CommissionAmount = CType(row("CommissionAmount"), Decimal)
                    result.CommissionType = CType(row("CommissionType"), AffiliateCommissionType)
                    result.ReferralDays = CType(row("ReferralDays"), Integer)
                    result.TaxID = CType(row("TaxID"), String)
                    result.DriversLicenseNumber = CType(row("DriversLicenseNumber"), String)
                    result.WebSiteURL = CType(row("WebSiteURL"), String)
                    result.StyleSheet = CType(row("StyleSheet"), String)
                    row = Nothing
                Else
                    result = Nothing
                End If
            Else
                result = Nothing
            End If
            dt = Nothing
            data.Dispose()
            data = Nothing
            Return result

        End Function

        Public Shared Function ToDataTable() As DataTable

            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            Dim result As DataTable = data.Affiliate_GetAll
            data.Dispose()
            data = Nothing
            Return result

        End Function

        Public Shared Function Delete(ByVal affiliateID As Integer) As Boolean

            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            Dim result As Boolean = False
            result = data.Affiliate_Delete(affiliateID)
            data.Dispose()
            data = Nothing
            Return result

        End Function

        Public Shared Function Update(ByRef a As Affiliate) As Boolean

            Dim result As Boolean = False
            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            ' Any exception is traced and reported as False.
            Try
                result = data.Affiliate_Update(a.ID, a.DisplayName, a.Address.ToXml, a.CommissionAmount, a.CommissionType, _
                                            a.ReferralDays, a.TaxID, a.DriversLicenseNumber, a.WebSiteURL, a.StyleSheet)
            Catch ex As Exception
                Trace.Write(ex.Message)
                result = False
            End Try
            data.Dispose()
            data = Nothing
            Return result

        End Function

        ''' <summary>
        ''' Create a new affiliate with default settings
        ''' </summary>
        ''' <returns>-1 if creation failed.</returns>
        ''' <remarks>Limited error handling</remarks>
        Public Shared Function CreateNew(ByRef a As Affiliate) As Integer

            Dim newID As Integer = -1
            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            Try
                Dim tempID As Integer = -1
                tempID = data.Affiliate_Save(a.DisplayName, a.Address.ToXml, a.CommissionAmount, a.CommissionType, _
                                            a.ReferralDays, a.TaxID, a.DriversLicenseNumber, a.WebSiteURL, a.StyleSheet)
                ' An ID below 1 counts as failure. The throw lands in the local catch, so the
                ' method returns -1 and a.ID is left unchanged.
                If tempID < 1 Then Throw New ArgumentException("Couldn't Save New Affiliate!")
                a.ID = tempID
                newID = tempID
            Catch ex As Exception
                Trace.Write(ex.Message)
            End Try
            data.Dispose()
            data = Nothing
            Return newID

        End Function

        ''' <summary>
        ''' Record or update affiliate referral information for this order.
        ''' Set differing expiration times based on
        ''' Assumption: A shopper visiting with a referrer link (new referrer) resets cookie referrals.
        ''' </summary>
        Public Shared Sub RecordReferral(ByVal affiliateID As Integer)

            ' FavorNewAffiliate always replaces the current referral and restarts its period.
            ' Any other mode keeps an established affiliate that differs from the incoming
            ' one.
            If WebAppSettings.AffiliateConflictResolution = AffiliateConflictMode.FavorNewAffiliate Then

                'This logic assumes that a new referring affiliate SHOULD reset the referral period.
                SetNewAffiliate(affiliateID)
            Else

                'This logic assumes that the current (established) affiliate should maintain not reset.
                Dim currentAffiliateID As Integer = GetCurrentAffiliateID()
                ' An ID below 1 means no referral is active, so the incoming affiliate is set
                ' normally.
                If currentAffiliateID < 1 Or currentAffiliateID = affiliateID Then
                    'A) If no affiliate referrals are currently active or B) Current "referring" affiliate is the same, then act normally.
                    SetNewAffiliate(affiliateID)
                Else
                    'The current "referring" affiliate has differs from the order processed.
                    'Log the referral under the current "referring" affiliate,
                    'but don't reset referral expiration dates.
                    LogReferral(currentAffiliateID)
                    ' The session is pinned to the established affiliate, but no cookie is
                    ' written, so that affiliate's cookie expiry stays as it was.
                    HttpContext.Current.Session("AffiliateID") = currentAffiliateID
                End If

            End If


        End Sub

        ''' <summary>
        ''' Get the ID of any active affiliate referral
        ''' </summary>
        ''' <remarks>Check for session or cookie referral ID. Returns 0 if none found</remarks>
        Public Shared Function GetCurrentAffiliateID() As Integer
            Dim result As Integer = 0
            ' The session value takes precedence over the cookie, and 0 is returned when
            ' neither exists. A cookie value that isn't numeric is treated as no referral and
            ' gives 0.
            If HttpContext.Current.Session("AffiliateID") IsNot Nothing Then
                result = CType(HttpContext.Current.Session("AffiliateID"), Integer)
            Else
                Dim ck As HttpCookie = HttpContext.Current.Request.Cookies(WebAppSettings.UserCookieName & "Referrer")
                If ck IsNot Nothing Then
                    Integer.TryParse(ck.Value, result)
                End If
                ck = Nothing
            End If
            Return result
        End Function

        Public Shared Function GetDefaultLink(ByVal affiliateID As Integer) As String
            Dim result As String = ""
            result = WebAppSettings.SiteStandardRoot
            ' The page name is appended directly, so SiteStandardRoot must end with "/".
            ' Affiliate 7 gives the root followed by "Affiliate.aspx?id=7".
            result &= "Affiliate.aspx?id=" & affiliateID
            Return result
        End Function

        Public Shared Function GetReferrals(ByVal affiliateID As Integer, ByVal startDate As Date, ByVal endDate As Date) As DataTable
            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            Dim result As DataTable = data.Affiliate_GetReferrals(affiliateID, startDate, endDate)
            ' Never returns Nothing. An empty table named "Affiliates" is returned when the
            ' data layer gives none.
            If result Is Nothing Then result = New DataTable("Affiliates")
            data.Dispose()
            data = Nothing
            Return result
        End Function

#End Region

#Region " Private Methods "

        Private Shared Function SetNewAffiliate(ByVal affiliateID As Integer) As Boolean
            Dim result As Boolean
            Dim a As Affiliate = GetAffiliate(affiliateID)
            ' An unknown affiliate ID changes nothing: no session value, cookie or log entry
            ' is written.
            If a IsNot Nothing Then
                'Make affiliate referral active in this session
                HttpContext.Current.Session("AffiliateID") = affiliateID
                'Store this affiliateID in a cookie
                Dim ck As New HttpCookie(WebAppSettings.UserCookieName & "Referrer", a.ID)
                ' A positive ReferralDays sets expiry that many days after now in UTC; for
                ' example, 30 gives 30 days ahead. Zero or less uses Date.MaxValue, so the
                ' cookie does not expire.
                If a.ReferralDays > 0 Then
                    Dim n As Date = DateTime.UtcNow
                    Dim duration As New TimeSpan(a.ReferralDays, 0, 0, 0)
                    n = n.Add(duration)
                    ck.Expires = n
                Else
                    ck.Expires = Date.MaxValue
                End If
                ' A cookie of the same name replaces any earlier referrer cookie, which
                ' restarts the referral period.
                HttpContext.Current.Response.Cookies.Add(ck)

                'Log this referral for reporting purposes.
                LogReferral(affiliateID)
            End If
            a = Nothing
            Return result
        End Function

        Private Shared Function LogReferral(ByVal affiliateID As Integer) As Boolean
            Dim result As Boolean = True
            Dim data As New DataFunctions(WebAppSettings.ConnectionString)
            Dim referer As String = ""
            ' Any error reading the referrer is swallowed, so the referral is still logged
            ' with an empty referrer.
            Try
                If HttpContext.Current.Request.UrlReferrer IsNot Nothing Then referer = HttpContext.Current.Request.UrlReferrer.AbsoluteUri
            Catch ex As Exception
            End Try
            If referer.Length < 1 Then referer = String.Empty
            result = data.Affiliate_LogReferral(affiliateID, referer)
            data.Dispose()
            data = Nothing
            Return result
        End Function

#End Region

    End Class

End Class
