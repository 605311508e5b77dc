' One client connection: reads its TDS messages, runs them in the connection's own MariaDB session and answers.
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Globalization
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports MySqlConnector

''' <summary>
''' Serves one client connection on its own thread. Run reads whole TDS messages and dispatches them
''' by type: it answers PRELOGIN, opens the connection's MariaDB session from the LOGIN7
''' credentials, and hands batches, RPCs and transaction requests to Execute. Execute and its
''' helpers write every token of one answer into a single TdsWriter, and Send splits it into packets
''' of the size agreed at login. _vars keeps the names of the user variables set by the previous
''' call, so SetVariables can set the stale ones to NULL. Run ends the connection on end of stream,
''' on an unknown message type, on a failed login or on a request that comes before login.
''' </summary>
Friend Class TdsSession
    Private Enum Kind
        Int4
        Int8
        Float
        Dec
        DateTime
        NVarChar
        NVarCharMax
        VarBinaryMax
    End Enum

    Private Shared ReadOnly Identifier As New Regex("^[A-Za-z0-9_$]+$")
    Private Shared ReadOnly Brackets As New Regex("'(?:[^']|'')*'|\[([^\]]*)\]")
    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _spid As Integer
    Private _packetSize As Integer = 4096
    Private _db As MySqlConnection
    Private ReadOnly _vars As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) ' user variables set by the last call
    Private _transaction As Long

    Sub New(client As TcpClient, spid As Integer)
        _client = client
        _client.NoDelay = True
        _stream = client.GetStream()
        _spid = spid
    End Sub

    Sub Run()
        Try
            Do
                Dim type, status As Byte
                Dim msg = ReadMessage(type, status)
                If msg Is Nothing Then Exit Do
                Select Case type
                    Case &H12 ' PRELOGIN
                        Send(PreLoginResponse())
                    Case &H10 ' LOGIN7
                        If Not Login(msg) Then Exit Do
                    Case &H1, &H3, &HE ' SQLBatch, RPC, transaction manager request
                        If _db Is Nothing Then Exit Do
                        Dim response = Execute(type, msg, (status And &H18) <> 0)
                        ' The request has already run in full when an attention is seen here, so
                        ' only its results are dropped, whereas SQL Server stops a request while
                        ' it is still running.
                        If _client.Available > 0 Then ' the client sent an attention while the request ran
                            If ReadMessage(type, status) Is Nothing OrElse type <> &H6 Then Exit Do
                            response = New TdsWriter ' the request is cancelled: its results are dropped
                            response.Done(&HFD, TdsWriter.DoneAttn, 0, 0)
                        End If
                        Send(response)
                    Case &H6 ' attention after the request was answered
                        Dim w As New TdsWriter
                        w.Done(&HFD, TdsWriter.DoneAttn, 0, 0)
                        Send(w)
                    Case Else
                        Exit Do
                End Select
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Log("spid {0}: {1}", _spid, ex)
        Finally
            If _db IsNot Nothing Then _db.Dispose()
            _client.Close()
        End Try
    End Sub

    ' A whole message: the payloads of its packets up to the one with status EOM.
    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim body As New MemoryStream, header(7) As Byte, first = True
        Do
            If Not ReadFull(header) Then Return Nothing
            If first Then
                type = header(0) : status = header(1) : first = False
            End If
            Dim data(((CInt(header(2)) << 8) Or header(3)) - 9) As Byte
            If Not ReadFull(data) Then Return Nothing
            body.Write(data, 0, data.Length)
            If (header(1) And 1) <> 0 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadFull(buffer As Byte()) As Boolean
        Dim pos = 0
        While pos < buffer.Length
            Dim n = _stream.Read(buffer, pos, buffer.Length - pos)
            If n <= 0 Then Return False
            pos += n
        End While
        Return True
    End Function

    ' Sends a tabular result (type 4) in packets of the negotiated size; only the last one has status EOM.
    Private Sub Send(w As TdsWriter)
        Dim data = w.Buf.ToArray(), pos = 0, id = 1, last = False
        Do
            Dim n = Math.Min(_packetSize - 8, data.Length - pos)
            last = pos + n >= data.Length
            Dim packet(n + 7) As Byte
            packet(0) = 4 : packet(1) = If(last, 1, 0)
            packet(2) = (n + 8) >> 8 : packet(3) = (n + 8) And &HFF
            packet(4) = (_spid >> 8) And &HFF : packet(5) = _spid And &HFF : packet(6) = id And &HFF
            Buffer.BlockCopy(data, pos, packet, 8, n)
            _stream.Write(packet, 0, packet.Length)
            pos += n : id += 1
        Loop Until last
    End Sub

    Private Shared Function PreLoginResponse() As TdsWriter
        ' VERSION 12.0.2000, ENCRYPTION = ENCRYPT_NOT_SUP, INSTOPT = ok, THREADID (empty), MARS = off
        Dim values As Byte()() = {New Byte() {12, 0, &H7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim w As New TdsWriter, offset = values.Length * 5 + 1
        For i = 0 To values.Length - 1
            w.U8(i) : w.U8(offset >> 8) : w.U8(offset) : w.U8(0) : w.U8(values(i).Length)
            offset += values(i).Length
        Next
        w.U8(&HFF)
        For Each v In values
            w.Bytes(v)
        Next
        Return w
    End Function

    Private Function Login(msg As Byte()) As Boolean
        Dim field = Function(at As Integer) Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, at), BitConverter.ToUInt16(msg, at + 2) * 2)
        Dim user = field(40), database = field(68)
        Dim pwAt As Integer = BitConverter.ToUInt16(msg, 44), pw(BitConverter.ToUInt16(msg, 46) * 2 - 1) As Byte
        For i = 0 To pw.Length - 1 ' undo the obfuscation: XOR 0xA5, swap the nibbles
            Dim b = msg(pwAt + i) Xor &HA5
            pw(i) = ((b << 4) Or (b >> 4)) And &HFF
        Next
        Dim requested = BitConverter.ToInt32(msg, 8)
        _packetSize = If(requested < 512, 4096, Math.Min(requested, 32767))
        ' Only MariaDB checks the login's password, when the connection opens, whereas SQL Server
        ' verifies its own logins.
        Dim cs As New MySqlConnectionStringBuilder With {
            .Server = MariaDbServer, .Port = CUInt(MariaDbPort), .UserID = user, .Password = Encoding.Unicode.GetString(pw),
            .Database = database, .UseAffectedRows = False, .AllowUserVariables = True, .TreatTinyAsBoolean = False,
            .GuidFormat = MySqlGuidFormat.None, .ConvertZeroDateTime = True, .SslMode = MySqlSslMode.None, .Pooling = False}
        Dim w As New TdsWriter
        Try
            _db = New MySqlConnection(cs.ConnectionString)
            _db.Open()
        Catch ex As Exception
            Log("spid {0}: login of '{1}' refused: {2}", _spid, user, ex.Message)
            If _db IsNot Nothing Then _db.Dispose()
            _db = Nothing
            w.ErrorToken(18456, 14, "Login failed for user '" & user & "'. " & ex.Message, "")
            w.Done(&HFD, TdsWriter.DoneError, 0, 0)
            Send(w)
            Return False
        End Try
        w.EnvChange(1, _db.Database, "master")
        w.EnvChange(7, TdsWriter.Collation, New Byte() {})
        w.EnvChange(4, _packetSize.ToString(), "4096")
        w.LoginAck()
        w.Done(&HFD, 0, 0, 0)
        Send(w)
        Return True
    End Function

    Private Function Execute(type As Byte, msg As Byte(), reset As Boolean) As TdsWriter
        Dim w As New TdsWriter, r As New TdsReader(msg), proc As String = Nothing
        Try
            If _db.State <> ConnectionState.Open Then _db.Open()
            If reset Then ' RESETCONNECTION status bit: a pooled connection is reused
                _db.ResetConnectionAsync().GetAwaiter().GetResult() ' drops every user variable
                _vars.Clear()
            End If
            r.SkipAllHeaders()
            Select Case type
                Case &H1
                    RunSql(Translate(r.UStr((msg.Length - r.Pos) \ 2)), New List(Of KeyValuePair(Of String, Object)), w, False)
                Case &H3
                    Dim nameLen = r.U16(), procId = If(nameLen = &HFFFF, r.U16(), 0)
                    proc = If(nameLen = &HFFFF, "sp_executesql", r.UStr(nameLen))
                    r.U16() ' option flags
                    Dim pars As New List(Of KeyValuePair(Of String, Object))
                    While Not r.AtEnd
                        Dim name = r.BVarChar()
                        ' These flags are ignored and no RETURNVALUE token is ever sent, so output
                        ' parameters are never returned, unlike on SQL Server.
                        r.U8() ' status flags: by reference, default value
                        pars.Add(New KeyValuePair(Of String, Object)(name, r.TypedValue()))
                    End While
                    If procId = 10 OrElse proc.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) Then ' sp_executesql: @stmt, @params (the declarations), then the values
                        Dim sql = Translate(CStr(pars(0).Value))
                        pars.RemoveRange(0, Math.Min(2, pars.Count))
                        RunSql(sql, pars, w, True)
                    ElseIf procId <> 0 Then
                        Throw New NotSupportedException("Procedure id " & procId & " is not supported.")
                    Else
                        RunSql("CALL `" & ProcedureName(proc) & "`()", pars, w, True)
                    End If
                Case &HE
                    RunTransactionRequest(r, w)
            End Select
        Catch ex As Exception
            ' Error numbers are MariaDB's, or 50000 for any other failure, and the class is always
            ' 16, rather than SQL Server's own numbers and severities.
            Dim number = If(TypeOf ex Is MySqlException, DirectCast(ex, MySqlException).Number, 50000)
            Log("spid {0}: error {1}: {2}", _spid, number, ex.Message)
            w.ErrorToken(number, 16, ex.Message, proc)
            w.Done(If(type = &H3, &HFE, &HFD), TdsWriter.DoneError, 0, 0)
        End Try
        Return w
    End Function

    ' "[dbo].[name]", "dbo.name" or "name" -> name, which must be a plain identifier.
    Private Shared Function ProcedureName(proc As String) As String
        Dim parts = proc.Split("."c)
        Dim name = parts(parts.Length - 1).Trim("["c, "]"c, " "c)
        If Not Identifier.IsMatch(name) Then Throw New ArgumentException("'" & proc & "' is not a procedure name this server accepts.")
        Return name
    End Function

    ' T-SQL [name] quoting becomes MariaDB `name` quoting; string literals are left alone.
    Private Shared Function Translate(sql As String) As String
        Return Brackets.Replace(sql, Function(m) If(m.Groups(1).Success, "`" & m.Groups(1).Value.Replace("`", "``") & "`", m.Value))
    End Function

    ' Clears the user variables of the previous call and sets one per parameter, values as command parameters.
    Private Sub SetVariables(pars As List(Of KeyValuePair(Of String, Object)))
        Dim items As New List(Of String), names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Using cmd As New MySqlCommand With {.Connection = _db}
            For Each p In pars
                Dim name = p.Key.TrimStart("@"c)
                If Not Identifier.IsMatch(name) Then Throw New ArgumentException("Parameter name '" & p.Key & "' is not a plain identifier.")
                names.Add(name)
                items.Add("@" & name & " = ?")
                cmd.Parameters.Add(New MySqlParameter With {.Value = If(p.Value, DBNull.Value)})
            Next
            For Each name In _vars
                If Not names.Contains(name) Then items.Add("@" & name & " = NULL")
            Next
            _vars.Clear()
            _vars.UnionWith(names)
            If items.Count = 0 Then Return
            cmd.CommandText = "SET " & String.Join(", ", items)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Runs the SQL; every result set goes back with its rows, then the count of affected rows.
    Private Sub RunSql(sql As String, pars As List(Of KeyValuePair(Of String, Object)), w As TdsWriter, inProc As Boolean)
        SetVariables(pars)
        Dim affected As Integer
        Using cmd As New MySqlCommand(sql, _db), rd = cmd.ExecuteReader()
            Do
                If rd.FieldCount > 0 Then WriteResultSet(rd, w, If(inProc, &HFF, &HFD))
            Loop While rd.NextResult()
            affected = rd.RecordsAffected
        End Using
        Dim status = If(affected >= 0, TdsWriter.DoneCount, 0)
        ' The return status is always 0, whereas SQL Server sends the value of the procedure's
        ' RETURN.
        If inProc Then w.ReturnStatus(0)
        w.Done(If(inProc, &HFE, &HFD), status, &HE0, Math.Max(affected, 0))
    End Sub

    Private Sub RunTransactionRequest(r As TdsReader, w As TdsWriter)
        Dim request = r.U16()
        ' Only begin, commit and rollback have an effect. The isolation level of a begin and every
        ' other request type are ignored and answered with a plain DONE, whereas SQL Server
        ' carries them out.
        Select Case request
            Case 5 ' TM_BEGIN_XACT
                Using cmd As New MySqlCommand("START TRANSACTION", _db)
                    cmd.ExecuteNonQuery()
                End Using
                _transaction += 1
                w.EnvChange(8, BitConverter.GetBytes(_transaction), New Byte() {})
            Case 7, 8 ' TM_COMMIT_XACT, TM_ROLLBACK_XACT
                Using cmd As New MySqlCommand(If(request = 7, "COMMIT", "ROLLBACK"), _db)
                    cmd.ExecuteNonQuery()
                End Using
                w.EnvChange(If(request = 7, 9, 10), New Byte() {}, BitConverter.GetBytes(_transaction))
        End Select
        w.Done(&HFD, 0, 0, 0)
    End Sub

    Private Shared Sub WriteResultSet(rd As MySqlDataReader, w As TdsWriter, doneToken As Integer)
        Dim n = rd.FieldCount, schema = rd.GetSchemaTable(), mark = w.Buf.Length
        Dim kinds(n - 1) As Kind, precisions(n - 1) As Byte, scales(n - 1) As Byte
        Try
            w.U8(&H81) : w.U16(n) ' COLMETADATA
            For i = 0 To n - 1
                Dim col = schema.Rows(i)
                kinds(i) = KindOf(rd.GetFieldType(i), col)
                ' Every column is reported as nullable and as one of eight kinds, not with the
                ' source column's own type and nullability as SQL Server reports them.
                w.I32(0) : w.U16(1) ' user type; flags: nullable
                Select Case kinds(i)
                    Case Kind.Int4 : w.U8(&H26) : w.U8(4)
                    Case Kind.Int8 : w.U8(&H26) : w.U8(8)
                    Case Kind.Float : w.U8(&H6D) : w.U8(8)
                    Case Kind.DateTime : w.U8(&H6F) : w.U8(8)
                    Case Kind.Dec
                        ' above SQL Server's 38 digits: keep the integer digits a .NET Decimal holds (28), then the scale
                        Dim p = Number(col("NumericPrecision"), 38), sc = Number(col("NumericScale"), 0)
                        precisions(i) = CByte(Math.Max(1, Math.Min(38, p)))
                        scales(i) = CByte(If(p <= 38, Math.Min(sc, p), Math.Max(0, Math.Min(sc, 38 - Math.Min(p - sc, 28)))))
                        w.U8(&H6A) : w.U8(17) : w.U8(precisions(i)) : w.U8(scales(i))
                    Case Kind.NVarChar : w.U8(&HE7) : w.U16(8000) : w.Bytes(TdsWriter.Collation)
                    Case Kind.NVarCharMax : w.U8(&HE7) : w.U16(&HFFFF) : w.Bytes(TdsWriter.Collation)
                    Case Kind.VarBinaryMax : w.U8(&HA5) : w.U16(&HFFFF)
                End Select
                w.BVarChar(rd.GetName(i))
            Next
            Dim rows As Long = 0
            While rd.Read()
                w.U8(&HD1) ' ROW
                For i = 0 To n - 1
                    WriteValue(w, kinds(i), precisions(i), scales(i), If(rd.IsDBNull(i), Nothing, rd.GetValue(i)))
                Next
                rows += 1
            End While
            w.Done(doneToken, TdsWriter.DoneMore Or TdsWriter.DoneCount, &HC1, rows)
        Catch
            w.Buf.SetLength(mark) ' no half-written result set before the error token
            Throw
        End Try
    End Sub

    Private Shared Function Number(v As Object, fallback As Long) As Long
        Return If(IsDBNull(v) OrElse v Is Nothing, fallback, Convert.ToInt64(v))
    End Function

    Private Shared Function KindOf(t As Type, col As DataRow) As Kind
        Select Case Type.GetTypeCode(t)
            Case TypeCode.Boolean, TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32 : Return Kind.Int4
            Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64 : Return Kind.Int8
            Case TypeCode.Single, TypeCode.Double : Return Kind.Float
            Case TypeCode.Decimal : Return Kind.Dec
            Case TypeCode.DateTime : Return Kind.DateTime
        End Select
        If t Is GetType(Byte()) Then Return Kind.VarBinaryMax
        ' nvarchar(4000) holds 2000 characters even when each needs a surrogate pair; longer text goes as nvarchar(max)
        Dim size = Number(col("ColumnSize"), 0)
        Return If(size > 0 AndAlso size <= 2000, Kind.NVarChar, Kind.NVarCharMax)
    End Function

    Private Shared Sub WriteValue(w As TdsWriter, k As Kind, precision As Byte, scale As Byte, v As Object)
        Select Case k
            Case Kind.Int4, Kind.Int8, Kind.Float, Kind.Dec, Kind.DateTime
                If v Is Nothing OrElse (k = Kind.DateTime AndAlso DirectCast(v, Date).Year < 1753) Then
                    w.U8(0) ' NULL; also a date before what SQL Server's datetime holds (MariaDB's zero date)
                    Return
                End If
        End Select
        Select Case k
            Case Kind.Int4
                w.U8(4) : w.I32(Convert.ToInt32(v))
            Case Kind.Int8
                w.U8(8)
                If TypeOf v Is ULong Then w.Bytes(BitConverter.GetBytes(CULng(v))) Else w.I64(Convert.ToInt64(v))
            Case Kind.Float
                w.U8(8) : w.Bytes(BitConverter.GetBytes(Convert.ToDouble(v)))
            Case Kind.Dec
                Dim d = SqlDecimal.ConvertToPrecScale(New SqlDecimal(Convert.ToDecimal(v)), precision, scale)
                w.U8(17) : w.U8(If(d.IsPositive, 1, 0))
                For Each part In d.Data
                    w.I32(part)
                Next
            Case Kind.DateTime
                Dim dt = DirectCast(v, Date)
                Dim days = (dt.Date - New Date(1900, 1, 1)).Days
                Dim ticks = CLng(Math.Round(dt.TimeOfDay.Ticks * 3 / 100000.0)) ' in 1/300 s
                If ticks >= 300L * 86400 Then
                    days += 1 : ticks = 0
                End If
                w.U8(8) : w.I32(days) : w.I32(CInt(ticks))
            Case Kind.NVarChar
                If v Is Nothing Then
                    w.U16(&HFFFF)
                Else
                    Dim b = Encoding.Unicode.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture))
                    w.U16(b.Length) : w.Bytes(b)
                End If
            Case Kind.NVarCharMax
                w.Plp(If(v Is Nothing, Nothing, Encoding.Unicode.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture))))
            Case Kind.VarBinaryMax
                w.Plp(If(v Is Nothing OrElse TypeOf v Is Byte(), DirectCast(v, Byte()), Encoding.UTF8.GetBytes(v.ToString())))
        End Select
    End Sub
End Class
