Imports TorriTra.IXNOTRO.Core

''' <summary>
''' The example site's application class (Global.asax inherits it): the store settings are loaded into
''' Application state when the site starts.
''' </summary>
Public Class [Global]
    Inherits System.Web.HttpApplication

    Protected Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        WebAppSettings.Load()
    End Sub

End Class
