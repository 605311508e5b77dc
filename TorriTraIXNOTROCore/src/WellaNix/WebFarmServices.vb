Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WellaNix
''' <summary>
''' SOAP client proxy for the WebFarmServices service, using document/literal wrapped messages, with
''' a synchronous and a Begin/End asynchronous form of each operation.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code"), System.Web.Services.WebServiceBindingAttribute(Name:="WebFarmServicesSoap", [Namespace]:="http://schemas.storefront.example/2005/03/22/WebFarmServices")> _
Public Class WebFarmServices
  Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

  Public Sub New()
    MyBase.New()
    ' Defaults to a local address; callers reaching another server set Url after construction.
    Me.Url = "http://localhost/ixnotro2004/bvservices/WebFarmServices.asmx"
  End Sub

  <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.storefront.example/2005/03/22/WebFarmServices/ReloadWebAppSetti" & _
      "ngs", RequestNamespace:="http://schemas.storefront.example/2005/03/22/WebFarmServices", ResponseNamespace:="http://schemas.storefront.example/2005/03/22/WebFarmServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
  Public Sub ReloadWebAppSettings()
    ' Invoke finds the SOAP metadata by the method name, so the string must match this method's
    ' name exactly. The operation takes no arguments, hence the empty array.
    Me.Invoke("ReloadWebAppSettings", New Object(-1) {})
  End Sub

  Public Function BeginReloadWebAppSettings(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    ' The caller must pass the returned IAsyncResult to EndReloadWebAppSettings to finish the call
    ' and surface any SOAP fault.
    Return Me.BeginInvoke("ReloadWebAppSettings", New Object(-1) {}, callback, asyncState)
  End Function

  Public Sub EndReloadWebAppSettings(ByVal asyncResult As System.IAsyncResult)
    Me.EndInvoke(asyncResult)
  End Sub

  <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.storefront.example/2005/03/22/WebFarmServices/GetOrderNumber", RequestNamespace:="http://schemas.storefront.example/2005/03/22/WebFarmServices", ResponseNamespace:="http://schemas.storefront.example/2005/03/22/WebFarmServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
  Public Function GetOrderNumber() As Integer
    Dim results() As Object = Me.Invoke("GetOrderNumber", New Object(-1) {})
    ' The first result element carries the operation's return value, which is unboxed to Integer.
    Return CType(results(0), Integer)
  End Function

  Public Function BeginGetOrderNumber(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    Return Me.BeginInvoke("GetOrderNumber", New Object(-1) {}, callback, asyncState)
  End Function

  Public Function EndGetOrderNumber(ByVal asyncResult As System.IAsyncResult) As Integer
    ' Blocks until the call begun by BeginGetOrderNumber completes, then returns the same value
    ' the synchronous form would.
    Dim results() As Object = Me.EndInvoke(asyncResult)
    Return CType(results(0), Integer)
  End Function
End Class
End Namespace
