Imports System.Collections.Generic
Imports System.Configuration
Imports System.Diagnostics
Imports System.Threading
Imports TorriTra.IXNOTRO.Core
Imports TorriTra.IXNOTRO.Core.Orders
Imports TorriTra.IXNOTRO.DataLayer

''' <summary>
''' The web farm jobs, and the example's page, against example sites that each test starts (example/start) on its own
''' ports and stops again.
''' </summary>
Public Class WebFarmTests

    ''' <summary>The web service proxy starts System.Web too: WebRequestScope keeps the test's configuration.</summary>
    Shared Sub New()
        ' Forcing WebRequestScope's shared constructor here, and not at the first New
        ' WebRequestScope, matters because three of these tests never open a scope, yet Example
        ' reads ConfigurationManager.AppSettings and the proxies start System.Web.
        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(GetType(WebRequestScope).TypeHandle)
    End Sub

    ''' <summary>
    ''' Climbs from the test's output folder one parent at a time until a folder holds
    ''' example/start. If none does, GetDirectoryName returns Nothing at the filesystem root and
    ''' Path.Combine throws.
    ''' </summary>
    Private Shared Function Top() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until IO.File.Exists(IO.Path.Combine(dir, "example", "start"))
            ' BaseDirectory ends with a slash, and GetDirectoryName("/a/b/") is "/a/b", so without
            ' the trim the first step would not climb at all.
            dir = IO.Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Return dir
    End Function

    ''' <summary>Runs example/start or example/stop for one port, with the test's database and the given roots.</summary>
    Private Shared Sub Example(ByVal script As String, ByVal port As Integer, Optional ByVal standard As String = Nothing, Optional ByVal secure As String = Nothing, Optional ByVal master As String = Nothing)
        Dim info As New ProcessStartInfo("bash", IO.Path.Combine(Top(), "example", script))
        info.UseShellExecute = False
        ' The keys are copied into an ArrayList first, because removing entries while enumerating
        ' the live key collection would throw. Only names starting with MSBUILD are dropped.
        For Each key As String In New ArrayList(info.EnvironmentVariables.Keys)
            If key.StartsWith("MSBUILD", StringComparison.OrdinalIgnoreCase) Then info.EnvironmentVariables.Remove(key)
        Next
        info.EnvironmentVariables("EXAMPLE_NO_STUBS") = "1"
        info.EnvironmentVariables("EXAMPLE_PORT") = port.ToString
        ' Only the catalog name of the test's own connection string is passed, so each site works
        ' on the same database that LastOrderNumberInDatabase reads.
        info.EnvironmentVariables("EXAMPLE_DB") = New Data.SqlClient.SqlConnectionStringBuilder(ConfigurationManager.AppSettings("ConnectionString")).InitialCatalog
        ' Roots are set only when given, so stop calls carry just the port.
        If standard IsNot Nothing Then info.EnvironmentVariables("EXAMPLE_STANDARD") = standard
        If secure IsNot Nothing Then info.EnvironmentVariables("EXAMPLE_SECURE") = secure
        If master IsNot Nothing Then info.EnvironmentVariables("EXAMPLE_MASTER") = master
        ' WaitForExit blocks until the script ends. A nonzero exit code fails the test at once,
        ' and inside a Finally it also skips the stop call after it.
        Using p As Process = Process.Start(info)
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    Private Shared Function LastOrderNumberShown(ByVal root As String) As String
        Using client As New Net.WebClient
            Dim page As String = client.DownloadString(root & "Default.aspx")
            ' For a page containing id="LastOrderNumber">1042< this returns "1042". With no match,
            ' Groups(1).Value is an empty string.
            Return Text.RegularExpressions.Regex.Match(page, "id=""LastOrderNumber"">(\d+)<").Groups(1).Value
        End Using
    End Function

    Private Shared Function GetOrderNumber(ByVal root As String) As Integer
        Dim service As New WellaNix.WebFarmServices
        ' Overwriting Url lets one generated proxy class reach whichever site root is given.
        service.Url = root & "BVServices/WebFarmServices.asmx"
        Return service.GetOrderNumber()
    End Function

    <Fact>
    Public Sub SavedSettingReloadsOnTheSecureRoot()
        Dim standard As String = "http://127.0.0.1:18081/", secure As String = "http://127.0.0.1:18082/"
        ' This is a shared setting in the test process, so Finally turns it off again before later
        ' tests run.
        WebAppSettings.WebFarmUseApplicationSettingsServices = True
        Try
            ' Both sites are started with the same pair of roots.
            Example("start", 18081, standard, secure)
            Example("start", 18082, standard, secure)
            ' The standard root numbers an order and saves LastOrderNumber in a plain request: the secure root reloads.
            Dim n As Integer = GetOrderNumber(standard)
            Assert.True(n > 0)
            ' The number is compared as text against what the secure site's page shows.
            Assert.Equal(n.ToString, LastOrderNumberShown(secure))
        Finally
            WebAppSettings.WebFarmUseApplicationSettingsServices = False
            Example("stop", 18081)
            Example("stop", 18082)
        End Try
    End Sub

    <Fact>
    Public Sub OrderNumberComesFromTheWebFarmMaster()
        Try
            Example("start", 18083)
            Example("start", 18084, master:="http://127.0.0.1:18083")
            ' This is read before ordering so that the last assertion can prove the asking site's
            ' page did not change.
            Dim before As String = LastOrderNumberShown("http://127.0.0.1:18084/")
            ' The site with WebFarmMaster asks the master, which numbers and saves; its own settings stay as they were.
            Dim n As Integer = GetOrderNumber("http://127.0.0.1:18084/")
            Assert.True(n > 0)
            ' The database must hold the same number the master handed out.
            Assert.Equal(n, LastOrderNumberInDatabase())
            Assert.Equal(n.ToString, LastOrderNumberShown("http://127.0.0.1:18083/"))
            Assert.Equal(before, LastOrderNumberShown("http://127.0.0.1:18084/"))
        Finally
            Example("stop", 18083)
            Example("stop", 18084)
        End Try
    End Sub

    <Fact>
    Public Sub ExamplePageShowsTheSeededCatalogThroughTheControls()
        Try
            Example("start", 18085)
            Using client As New Net.WebClient
                ' These checks match literal HTML fragments, so any change to the controls' markup
                ' or the seeded data fails them.
                Dim page As String = client.DownloadString("http://127.0.0.1:18085/Default.aspx")
                Assert.Contains("title=""Kitchen"">Kitchen</a>", page)
                Assert.Contains(">Copper Kettle</a></div><div class=""SingleProductDisplayPrice"">", page)
                Assert.Contains("<span class=""SitePriceDiscounted"">$21.00</span>", page)
                Assert.Contains(">Porcelain Teapot</a>", page)
                Assert.Contains("images/buttons/AddToCart.gif", page)
                ' the product of the Amazon type shows the stand-in's item
                Assert.Contains(">Stand-in Cookbook, Second Edition</a>", page)
                ' where the search box sends the visitor
                page = client.DownloadString("http://127.0.0.1:18085/Search.aspx?Keyword=kettle")
                ' The lower-case keyword finds "Copper Kettle", so the search is expected to
                ' ignore case and to leave out non-matching products.
                Assert.Contains(">Copper Kettle</a>", page)
                Assert.DoesNotContain("Porcelain Teapot", page)
            End Using
        Finally
            Example("stop", 18085)
        End Try
    End Sub

    Private Shared Function LastOrderNumberInDatabase() As Integer
        ' CInt throws if the stored setting is empty or not numeric.
        Return CInt(New DataFunctions(WebAppSettings.ConnectionString).WebAppSettings_GetSetting("LastOrderNumber"))
    End Function

    <Fact>
    Public Sub LocalOrderNumbersAreDistinctUnderTheMutex()
        ' HttpContext.Current is per thread, so this scope covers only the load; each worker below
        ' opens its own.
        Using New WebRequestScope()
            WebAppSettings.Load()
        End Using
        Dim numbers As New List(Of Integer)
        Dim workers As New List(Of Thread)
        ' Four threads of five calls each give 20 numbers.
        For i As Integer = 1 To 4
            Dim t As New Thread(Sub()
                                    Using New WebRequestScope()
                                        For j As Integer = 1 To 5
                                            Dim n As Integer = OrderNumberGenerator.GenerateNewOrderNumber()
                                            ' List(Of T) is not thread-safe, so adds from the
                                            ' workers are serialized on the list itself.
                                            SyncLock numbers
                                                numbers.Add(n)
                                            End SyncLock
                                        Next
                                    End Using
                                End Sub)
            workers.Add(t)
            t.Start()
        Next
        ' All workers must finish before the results are checked.
        workers.ForEach(Sub(t) t.Join())
        ' A set of 20 means no two of the 20 calls returned the same number.
        Assert.Equal(20, New HashSet(Of Integer)(numbers).Count)
        numbers.Sort()
        ' The last number saved must be the largest. For numbers 101 to 120 the database must hold
        ' 120, which needs no other test numbering orders meanwhile.
        Assert.Equal(numbers(19), LastOrderNumberInDatabase())
    End Sub

End Class
