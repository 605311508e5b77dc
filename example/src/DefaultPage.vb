Imports System.Web.UI.WebControls
Imports TorriTra.IXNOTRO.Core

''' <summary>
''' The example's one page (Default.aspx): a few store settings read through WebAppSettings.
''' </summary>
Public Class DefaultPage
    Inherits System.Web.UI.Page

    Protected SiteName As Label
    Protected SiteCultureCode As Label
    Protected LastOrderNumber As Label
    Protected SiteStandardRoot As Label
    Protected SiteSecureRoot As Label

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        SiteName.Text = Server.HtmlEncode(WebAppSettings.SiteName)
        SiteCultureCode.Text = Server.HtmlEncode(WebAppSettings.SiteCultureCode)
        LastOrderNumber.Text = WebAppSettings.LastOrderNumber.ToString
        SiteStandardRoot.Text = Server.HtmlEncode(WebAppSettings.SiteStandardRoot)
        SiteSecureRoot.Text = Server.HtmlEncode(WebAppSettings.SiteSecureRoot)
    End Sub

End Class
