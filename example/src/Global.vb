Imports TorriTra.IXNOTRO.Core

''' <summary>
''' The example site's application class (Global.asax inherits it): the store settings are loaded into
''' Application state when the site starts; each request runs in the store's culture (SiteCultureCode), which
''' formats the controls' prices. Mono's browser data takes only old Internet Explorer agents for cookie
''' browsers, so the site reports cookie support for every agent, as current browsers have it; the store then
''' writes its cart and remember-me cookies.
''' </summary>
Public Class [Global]
    Inherits System.Web.HttpApplication

    Protected Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        WebAppSettings.Load()
        System.Web.Configuration.HttpCapabilitiesBase.BrowserCapabilitiesProvider = New CookieBrowsersProvider
    End Sub

    Protected Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        Dim culture As Globalization.CultureInfo = Globalization.CultureInfo.CreateSpecificCulture(WebAppSettings.SiteCultureCode)
        Threading.Thread.CurrentThread.CurrentCulture = culture
        Threading.Thread.CurrentThread.CurrentUICulture = culture
    End Sub

    Private Class CookieBrowsersProvider
        Inherits System.Web.Configuration.HttpCapabilitiesDefaultProvider

        Public Overrides Function GetBrowserCapabilities(ByVal request As System.Web.HttpRequest) As System.Web.HttpBrowserCapabilities
            Dim browser As System.Web.HttpBrowserCapabilities = MyBase.GetBrowserCapabilities(request)
            browser.Capabilities("cookies") = "true"
            Return browser
        End Function
    End Class

End Class
