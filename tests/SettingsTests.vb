Imports System.Web
Imports TorriTra.IXNOTRO.Core
Imports TorriTra.IXNOTRO.DataLayer

''' <summary>
''' These tests read and write the shared settings, event log and component settings tables; several
''' put values back by hand at the end.
''' </summary>
Public Class SettingsTests

    <Fact>
    Public Sub SettingsLoadIntoTheApplicationAndUpdateBothPlaces()
        ' Read before any request scope, so the typed property works without an HttpContext. Load
        ' then copies the settings into application state under Images_SmallWidth, where the value
        ' is compared.
        Dim width As Integer = WebAppSettings.ImagesSmallWidth
        Using New WebRequestScope()
            Assert.True(WebAppSettings.Load())
            Assert.Equal(width.ToString, HttpContext.Current.Application("Images_SmallWidth"))
            ' UpdateSetting changes both the application value and the stored one: the new width
            ' is still read after the scope ends.
            Assert.True(WebAppSettings.UpdateSetting("Images_SmallWidth", (width + 7).ToString))
            Assert.Equal(width + 7, WebAppSettings.ImagesSmallWidth)
        End Using
        Assert.Equal(width + 7, WebAppSettings.ImagesSmallWidth)
        ' Restored through the property setter.
        WebAppSettings.ImagesSmallWidth = width
        Assert.Equal(width, WebAppSettings.ImagesSmallWidth)

        Dim rows As DataRow() = WebAppSettings.ToDataTable().Select("SettingName = 'Images_SmallWidth'")
        ' Column 1 of ToDataTable holds the value as text.
        Assert.Equal(width.ToString, rows(0)(1))
        ' A name that exists nowhere reads as an empty string, not Nothing.
        Assert.Equal("", WebAppSettings.GetSetting("NoSuchSetting" & Guid.NewGuid.ToString("N")))
    End Sub

    <Fact>
    Public Sub TypedSettingsReadBackWhatWasWritten()
        ' The originals are kept so both settings can be put back at the end.
        Dim charge As Boolean = WebAppSettings.ChargeAtCheckout
        Dim range As Orders.OrderSearchDateRange = WebAppSettings.DefaultOrderManagerDateRange
        WebAppSettings.ChargeAtCheckout = Not charge
        WebAppSettings.DefaultOrderManagerDateRange = Orders.OrderSearchDateRange.Last60Days
        Assert.Equal(Not charge, WebAppSettings.ChargeAtCheckout)
        Assert.Equal(Orders.OrderSearchDateRange.Last60Days, WebAppSettings.DefaultOrderManagerDateRange)
        WebAppSettings.ChargeAtCheckout = charge
        WebAppSettings.DefaultOrderManagerDateRange = range
    End Sub

    <Fact>
    Public Sub EventLogWritesListsAndDeletes()
        ' The unique marker lets the LIKE filter pick exactly this test's three entries out of a
        ' shared log.
        Dim marker As String = Guid.NewGuid.ToString("N")
        Assert.True(EventLog.LogEvent("Tests", "message " & marker))
        Assert.True(EventLog.LogEvent(New InvalidOperationException("exception " & marker)))
        ' Call lets a method run on a new instance as a statement.
        Call New Exceptions.GarbeTorEventLogPublisher().Publish(New ApplicationException("published " & marker), Nothing, Nothing)
        Dim mine As DataRow() = EventLog.GetEvents().Select("Message LIKE '%" & marker & "%'")
        Assert.Equal(3, mine.Length)
        Assert.True(EventLog.DeleteEvent(CStr(mine(0)("ID"))))
        ' A second delete of the same ID returns False.
        Assert.False(EventLog.DeleteEvent(CStr(mine(0)("ID"))))
        Assert.Equal(2, EventLog.GetEvents().Select("Message LIKE '%" & marker & "%'").Length)
        ' Empties the whole log, other tests' entries included.
        Assert.True(EventLog.ClearAllEvents())
        Assert.Equal(0, EventLog.GetEvents().Rows.Count)
    End Sub

    ''' <summary>
    ''' A second save under Login replaces the first, so GetAllSettings holds two keys. The raw
    ''' value read through DataFunctions differs from the clear text the provider returns.
    ''' </summary>
    <Fact>
    Public Sub ComponentSettingsAreStoredEncryptedAndReadBackClear()
        Dim component As String = "Test" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim provider As New ComponentConfigurationProvider
        Assert.True(provider.SaveSetting(component, "Login", "merchant"))
        Assert.True(provider.SaveSetting(component, "Login", "merchant2"))
        Assert.True(provider.SaveSetting(component, "Key", "k3y"))
        Assert.Equal("merchant2", provider.GetSetting(component, "Login"))
        Dim all As Hashtable = provider.GetAllSettings(component)
        Assert.Equal(2, all.Count)
        Assert.Equal("k3y", all("Key"))
        Dim stored As String = New DataFunctions(WebAppSettings.ConnectionString).ComponentSettings_GetSetting(component, "Key")
        Assert.NotEqual("k3y", stored)
        Assert.Equal(WebAppSettings.ConnectionString, provider.GetConnectionString())
    End Sub

    <Fact>
    Public Sub AFailedCallIsReportedOnTheRequest()
        ' A missing stored procedure does not throw. ExecuteDataSet returns a DataSet with no
        ' tables, puts the SqlException on the request and adds one entry to ErrorList, and a
        ' later call on a new DataFunctions still reads settings.
        Dim helper As New SQLDataHelper
        helper.ConnectionString = WebAppSettings.ConnectionString
        Dim req As New DataRequest
        req.Command = "ixnotro_NoSuchProcedure_s"
        req.CommandType = CommandType.StoredProcedure
        req.AddParameter("@ID", 1)
        Dim ds As DataSet = helper.ExecuteDataSet(req)
        Assert.Equal(0, ds.Tables.Count)
        Assert.IsType(Of SqlClient.SqlException)(req.Exception)
        Assert.Equal(1, helper.ErrorList.Count)
        Assert.True(New DataFunctions(WebAppSettings.ConnectionString).WebAppSettings_GetAllSettings().Rows.Count > 0)
    End Sub

    <Fact>
    Public Sub AClosedReaderGivesBackItsConnection()
        ' one pooled connection: the second reader gets it only if closing the first let it go
        Dim helper As New SQLDataHelper
        ' Max Pool Size=1 leaves a single connection. If Close did not return it, the second
        ' ExecuteReader would wait and fail after the 3-second Connect Timeout.
        helper.ConnectionString = WebAppSettings.ConnectionString & ";Max Pool Size=1;Connect Timeout=3"
        For i As Integer = 1 To 2
            Dim req As New DataRequest
            req.Command = "ixnotro_WebAppSetting_s"
            req.CommandType = CommandType.StoredProcedure
            req.AddParameter("@SettingName", "AdminOrderReceiptFrom")
            Dim reader As IDataReader = helper.ExecuteReader(req)
            Assert.True(reader.Read())
            reader.Close()
        Next
    End Sub

End Class
