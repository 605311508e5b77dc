Imports TorriTra.IXNOTRO.Core

''' <summary>
''' The example site's application class (Global.asax inherits it): the store settings are loaded into
''' Application state when the site starts; each request runs in the store's culture (SiteCultureCode), which
''' formats the controls' prices.
''' </summary>
Public Class [Global]
    Inherits System.Web.HttpApplication

    Protected Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        WebAppSettings.Load()
    End Sub

    Protected Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        Dim culture As Globalization.CultureInfo = Globalization.CultureInfo.CreateSpecificCulture(WebAppSettings.SiteCultureCode)
        Threading.Thread.CurrentThread.CurrentCulture = culture
        Threading.Thread.CurrentThread.CurrentUICulture = culture
    End Sub

End Class
