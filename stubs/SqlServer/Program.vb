' SqlServerStandIn: a stand-in for SQL Server, for running and testing the data layer where SQL Server cannot run.
' It listens on 127.0.0.1 and speaks enough of TDS 7.4 (the public spec [MS-TDS]) for the System.Data.SqlClient
' that Mono ships: PRELOGIN (no encryption), LOGIN7, RPC (stored procedures by name, sp_executesql), SQLBatch,
' attention and transaction-manager requests. Every call is handed to MariaDB through MySqlConnector, one MariaDB
' session per client connection, logged in as the SQL login's user on the SQL login's database:
'   - each RPC parameter becomes a MariaDB user variable of the same name (@Name), set through command parameters;
'     the variables of the previous call are cleared first; then the procedure runs as CALL name();
'   - every MariaDB result set goes back as a TDS result set, the affected-row count in the final DONE token;
'   - a MariaDB error goes back as a SQL error (SqlException on the client) and the session goes on.
' It knows no procedure, table or row of any application: it only translates.
'
' Usage: mono SqlServerStandIn.exe [port] [mariadb]
'   port     TCP port to listen on, on 127.0.0.1 (default 1433)
'   mariadb  MariaDB server as host:port, or the path of its unix socket
'            (default: the environment variable SQLSTANDIN_MARIADB, else 127.0.0.1:3306)
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Public MariaDbServer As String = "127.0.0.1"
    Public MariaDbPort As Integer = 3306

    Function Main(args As String()) As Integer
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), 1433)
        Dim target As String = If(args.Length > 1, args(1), Environment.GetEnvironmentVariable("SQLSTANDIN_MARIADB"))
        If Not String.IsNullOrEmpty(target) Then
            Dim colon = target.LastIndexOf(":"c)
            If target.StartsWith("/") OrElse colon < 0 Then
                MariaDbServer = target
            Else
                MariaDbServer = target.Substring(0, colon)
                MariaDbPort = Integer.Parse(target.Substring(colon + 1))
            End If
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Log("SQL Server stand-in on 127.0.0.1:{0}, MariaDB at {1}", port,
                          If(MariaDbServer.StartsWith("/"), MariaDbServer, MariaDbServer & ":" & MariaDbPort))
        Dim spid As Integer = 50
        Do
            Dim client = listener.AcceptTcpClient()
            spid = If(spid >= 32000, 51, spid + 1)
            Dim session As New TdsSession(client, spid)
            Dim t As New Thread(AddressOf session.Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Function

    ' One line to stderr; a closed or broken stderr never stops the server.
    Sub Log(format As String, ParamArray args As Object())
        Try
            Console.Error.WriteLine(format, args)
        Catch
        End Try
    End Sub
End Module
