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

    Public Sub New(Optional ByVal query As String = "", Optional ByVal physicalPath As String = Nothing, Optional ByVal userAgent As String = Nothing)
        Dim request As New HttpRequest("default.aspx", "http://127.0.0.1:8080/default.aspx", query)
        Dim context As New HttpContext(request, New HttpResponse(Output))
        If userAgent IsNot Nothing Then
            context = New HttpContext(New BrowserRequest(query, Output, userAgent))
        ElseIf physicalPath IsNot Nothing Then
            ' The application path (Request.PhysicalApplicationPath) is the hosting domain's, read through a worker request.
            AppDomain.CurrentDomain.SetData(".appPath", physicalPath)
            context = New HttpContext(New Hosting.SimpleWorkerRequest("/", physicalPath, "default.aspx", query, Output))
        End If
        Dim session As New HttpSessionStateContainer(Guid.NewGuid.ToString("N"), New SessionStateItemCollection,
            New HttpStaticObjectsCollection, 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False)
        SessionStateUtility.AddHttpSessionStateToContext(context, session)
        HttpContext.Current = context
    End Sub

    ''' <summary>A request that a browser sends: its User-Agent header is given.</summary>
    Private Class BrowserRequest
        Inherits Hosting.SimpleWorkerRequest

        Private ReadOnly _userAgent As String

        Public Sub New(ByVal query As String, ByVal output As TextWriter, ByVal userAgent As String)
            MyBase.New("/", AppDomain.CurrentDomain.BaseDirectory, "default.aspx", query, output)
            _userAgent = userAgent
        End Sub

        Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
            If index = HeaderUserAgent Then Return _userAgent
            Return MyBase.GetKnownRequestHeader(index)
        End Function

        ' Outside a hosted domain the base request maps no path, and a new cookie reads the site's configuration.
        Public Overrides Function MapPath(ByVal path As String) As String
            Return IO.Path.Combine(GetAppPathTranslated(), path.TrimStart("/"c))
        End Function
    End Class

    Public Sub Dispose() Implements IDisposable.Dispose
        HttpContext.Current = Nothing
    End Sub

End Class
