' Picks the stylesheet for the current web request from layered sources. When affiliate themes are
' allowed, an affiliate's stylesheet comes first. When personalized themes are enabled, it is
' always replaced by the session value, else the cookie value, else the store's current
' stylesheet. An empty result also falls back to the store's stylesheet. It needs a live
' HttpContext with session state.
Option Strict On
Option Explicit On 

Imports System.Web

Public NotInheritable Class PersonalizationServices

    Private Sub New()
        '
        'Private constructor to prevent any instance creation
        '
    End Sub

    Public Shared Function GetPersonalizedStyleSheet() As String

        Dim str As String = String.Empty
        Dim affiliateID As Integer
        affiliateID = TorriTra.IXNOTRO.Core.ContactServices.Affiliates.GetCurrentAffiliateID()
        If ((affiliateID > 0) And (WebAppSettings.AllowAffiliateThemes)) Then
            Dim thisAffiliate As TorriTra.IXNOTRO.Core.Contacts.Affiliate = New TorriTra.IXNOTRO.Core.Contacts.Affiliate()
            thisAffiliate = ContactServices.Affiliates.GetAffiliate(affiliateID)
            If Not (thisAffiliate Is Nothing) Then
                If Not (thisAffiliate.StyleSheet = "") Then
                    str = thisAffiliate.StyleSheet
                End If
            End If
        End If
        ' do personalized themes here...
        If (WebAppSettings.AllowPersonalizedThemes) Then
            ' The session value wins over the cookie, so with personalized themes on, the
            ' affiliate stylesheet never survives this branch.
            If System.Web.HttpContext.Current.Session("StyleSheet") Is Nothing Then
                ' ok nothing yet get whatever settings we have setup
                Dim pstyleCookie As HttpCookie
                pstyleCookie = HttpContext.Current.Request.Cookies("IXNOTRO2004PersonalizedStyleSheet")
                If pstyleCookie Is Nothing Then
                    str = WebAppSettings.CurrentStyleSheet
                Else
                    str = pstyleCookie.Value
                End If
                pstyleCookie = Nothing
            Else
                str = CType(System.Web.HttpContext.Current.Session("StyleSheet"), String)
            End If
        End If
        ' Catches an empty value from an empty cookie, or from the affiliate path when nothing set
        ' a stylesheet.
        If (str.Length < 1) Then
            str = WebAppSettings.CurrentStyleSheet
        End If
        Return str
    End Function

End Class 
