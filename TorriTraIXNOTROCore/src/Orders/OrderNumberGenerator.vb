' Produces new order numbers one at a time under a named mutex. Each number comes either from a
' web-farm master server or from the locally stored last order number, stepped by a random amount.
Imports TorriTra.Utilities
Imports TorriTra.IXNOTRO.Interfaces
Imports TorriTra.IXNOTRO.DataLayer
Namespace Orders

    Public Class OrderNumberGenerator

        Private Sub New()
        End Sub

        Public Shared Function GenerateNewOrderNumber() As Integer
            Dim createdNew As Boolean
            ' The mutex name includes SiteStandardRoot, so each site gets its own lock, shared by
            ' processes on the machine. If this call created the mutex it already owns it;
            ' otherwise WaitOne blocks until the holder releases it.
            Dim orderMutex As New System.Threading.Mutex(True, "OrderNumber" & WebAppSettings.SiteStandardRoot, createdNew)
            Try
                If Not (createdNew) Then
                    orderMutex.WaitOne()
                End If

                ' Finally still runs after the Return, so the mutex is released and closed on
                ' every path that leaves the Try.
                Return CreateUniqueNumber()
            Finally
                orderMutex.ReleaseMutex()
                orderMutex.Close()
            End Try
        End Function

        Private Shared Function CreateUniqueNumber() As Integer
            Dim i As Integer = 0
            Dim WebFarmMasterAddress As String = ""

            Dim UseRemote As Boolean

            UseRemote = False

            ' Outside a request the configuration is not read, so numbering is always local.
            If System.Web.HttpContext.Current Is Nothing Then
                'Running outside of a web context (from Windows Shutdown, for example).
            Else
                Try
                    If Not System.Configuration.ConfigurationSettings.AppSettings("WebFarmMaster") Is Nothing Then
                        WebFarmMasterAddress = System.Configuration.ConfigurationSettings.AppSettings("WebFarmMaster")
                    End If
                Catch ex As Exception
                    TorriTra.IXNOTRO.Core.EventLog.LogEvent(ex)
                End Try

                If WebFarmMasterAddress <> "" Then
                    UseRemote = True
                End If

            End If


            If UseRemote Then
                i = GetOrderNumberFromRemote(WebFarmMasterAddress)
            Else
                i = WebAppSettings.LastOrderNumber()
                ' The new number is the last one plus a random step from the configured step
                ' settings. It is stored back as the new last number while the lock is held.
                i += TorriTra.Utilities.RandomNumbers.RandomInteger(WebAppSettings.OrderNumberStepHigh, WebAppSettings.OrderNumberStepLow)
                WebAppSettings.LastOrderNumber = i
            End If

            Return i
        End Function

        Private Shared Function GetOrderNumberFromRemote(ByVal serverUrl As String) As Integer
            Dim i As Integer = 0

            Try

                If Not serverUrl.EndsWith("/") Then serverUrl &= "/"
                Dim wsUrl As String = serverUrl & "bvservices/WebFarmServices.asmx"
                Dim service As New TorriTra.IXNOTRO.Core.WellaNix.WebFarmServices
                service.Url = wsUrl
                i = service.GetOrderNumber

            Catch ex As Exception
                ' A remote failure is logged and yields 0 as the order number.
                i = 0
                EventLog.LogEvent(ex)
            End Try

            Return i
        End Function

    End Class

End Namespace ' TorriTra.IXNOTRO.Core.Orders
