Imports System.IO
Imports System.Web
Imports System.Web.SessionState

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helper: makes an HttpContext for the current thread, with a session, as a page request
''' would have it, and removes it again on Dispose.
''' </summary>
Public Class WebRequestScope
    Implements IDisposable

    Public ReadOnly Output As New StringWriter

    ''' <summary>
    ''' Mono's System.Web puts a web configuration system in place when it first starts, and outside
    ''' a hosted site that one finds no appSettings. The test's own configuration is put back, and
    ''' the test's folder stands for the site's folder.
    ''' </summary>
    Shared Sub New()
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        Dim configSystem As Reflection.FieldInfo = GetType(System.Configuration.ConfigurationManager).GetField("configSystem", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim original As Object = configSystem.GetValue(Nothing)
        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(GetType(HttpRuntime).TypeHandle)
        configSystem.SetValue(Nothing, original)
    End Sub

    Public Sub New(Optional ByVal query As String = "", Optional ByVal physicalPath As String = Nothing)
        Dim request As New HttpRequest("default.aspx", "http://127.0.0.1:8080/default.aspx", query)
        Dim context As New HttpContext(request, New HttpResponse(Output))
        If physicalPath IsNot Nothing Then
            ' The application path (Request.PhysicalApplicationPath) is the hosting domain's, read through a worker request.
            AppDomain.CurrentDomain.SetData(".appPath", physicalPath)
            context = New HttpContext(New Hosting.SimpleWorkerRequest("/", physicalPath, "default.aspx", query, Output))
        End If
        Dim session As New HttpSessionStateContainer(Guid.NewGuid.ToString("N"), New SessionStateItemCollection,
            New HttpStaticObjectsCollection, 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False)
        SessionStateUtility.AddHttpSessionStateToContext(context, session)
        HttpContext.Current = context
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        HttpContext.Current = Nothing
    End Sub

End Class
