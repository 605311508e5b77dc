Imports System.Web.Services
Imports TorriTra.IXNOTRO.Core

''' <summary>
''' The server side of the web farm proxy (TorriTra.IXNOTRO.Core.WellaNix.WebFarmServices), answering at
''' BVServices/WebFarmServices.asmx and bvservices/WebFarmServices.asmx of the site.
''' </summary>
<WebService(Namespace:="http://schemas.storefront.example/2005/03/22/WebFarmServices")> _
<WebServiceBinding(Name:="WebFarmServicesSoap")> _
Public Class WebFarmServices
    Inherits System.Web.Services.WebService

    ''' <summary>Reloads this site's store settings from the database into Application state.</summary>
    <WebMethod()> _
    Public Sub ReloadWebAppSettings()
        WebAppSettings.Load()
    End Sub

    ''' <summary>Hands out the next order number, made here as OrderNumberGenerator makes it locally.</summary>
    <WebMethod()> _
    Public Function GetOrderNumber() As Integer
        Return Orders.OrderNumberGenerator.GenerateNewOrderNumber()
    End Function

End Class
