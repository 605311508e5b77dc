Imports System.Data.SqlClient
Imports TorriTra.IXNOTRO.DataLayer
Imports TorriTra.Utilities

Public NotInheritable Class EventLog

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Log an event in the event log.
    ''' </summary>
    ''' <param name="timestamp">Standard date object</param>
    ''' <param name="source">Event source string (limited to 50 characters)</param>
    ''' <param name="message">Event message string (no size limit)</param>
    ''' <returns>Returns true is successful, if the event cannot be logged, this function will throw an exception.</returns>
    <Obsolete("Use the LogEvent method without timestamp instead", True)> _
    Public Shared Function LogEvent(ByVal timestamp As Date, ByVal source As String, ByVal message As String) As Boolean
        ' The Obsolete attribute is marked as an error, so any call to this overload fails to
        ' compile.
        Dim Data As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
        Dim bResult As Boolean = False

        bResult = Data.LogEvent(timestamp, source, message)

        Data = Nothing

        Return bResult
    End Function

    ''' <summary>
    ''' Log an event in the event log.
    ''' </summary>
    ''' <param name="source">Event source string (limited to 50 characters)</param>
    ''' <param name="message">Event message string (no size limit)</param>
    ''' <returns>Returns true is successful, if the event cannot be logged, this function will throw an exception.</returns>
    Public Shared Function LogEvent(ByVal source As String, ByVal message As String) As Boolean
        ' Each call creates its own DataFunctions from the configured connection string, and
        ' nothing is kept between calls.
        Dim Data As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
        Dim bResult As Boolean = False

        ' The timestamp is the server's local time at the moment of the call.
        bResult = Data.LogEvent(Now(), source, message)

        Data = Nothing

        Return bResult
    End Function

    ''' <summary>
    ''' ex must not be Nothing. The stored text is the message, a space, then the stack trace in
    ''' square brackets followed by a trailing space. ex.Source becomes the log source.
    ''' </summary>
    Public Shared Function LogEvent(ByVal ex As System.Exception)
        Dim Data As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
        Dim bResult As Boolean = False

        bResult = Data.LogEvent(Now(), ex.Source, ex.Message & " [" & ex.StackTrace & "] ")

        Data = Nothing

        Return bResult
    End Function

    ''' <summary>
    ''' Returns all events listing in the events log ordered by most recent first.
    ''' </summary>
    ''' <returns>Datatable - No records in the events table will return a datatatable with 0 rows, not null!</returns>
    Public Shared Function GetEvents() As DataTable
        Dim Data As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
        Dim dt As DataTable

        dt = Data.GetEvents()

        Data = Nothing

        Return dt
    End Function

    ''' <summary>
    ''' Deletes a specific log entry based on EventID.
    ''' </summary>
    Public Shared Function DeleteEvent(ByVal eventID As String) As Boolean
        Dim Data As TorriTra.IXNOTRO.DataLayer.DataFunctions
        Dim bResult As Boolean = False

        Data = New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
        ' eventID must convert to an integer, so text such as abc throws. CInt rounds halves
        ' to even, so 2.5 deletes event 2.
        bResult = Data.DeleteEvent(CInt(eventID))
        Data = Nothing

        Return bResult
    End Function

    ''' <summary>
    ''' Deletes all records in the event log.
    ''' </summary>
    Public Shared Function ClearAllEvents() As Boolean
        Dim Data As New TorriTra.IXNOTRO.DataLayer.DataFunctions(WebAppSettings.ConnectionString)
        Dim bResult As Boolean

        ' Removes every row with no filter.
        bResult = Data.ClearAllEvents()
        Data = Nothing

        Return bResult
    End Function

End Class
