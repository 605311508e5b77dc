' Encoding and decoding of TDS message bodies ([MS-TDS]): TdsReader reads a client message (LOGIN7 fields, RPC
' parameters with their TYPE_INFO and value), TdsWriter builds the server's token stream.
Imports System.Data.SqlTypes

''' <summary>
''' Reads and writes TDS message bodies in little-endian order. TdsReader advances Pos through a
''' client message, decoding LOGIN7 strings and turning each RPC parameter's TYPE_INFO and value
''' into a .NET value, or Nothing for NULL. TdsWriter appends tokens to Buf, building a scratch
''' writer for any token that needs a length prefix. TdsSession uses both and sends Buf in packets.
''' </summary>
Friend Class TdsReader
    Private ReadOnly _b As Byte()
    Public Pos As Integer

    Sub New(data As Byte())
        _b = data
    End Sub

    ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= _b.Length
        End Get
    End Property

    Function Bytes(n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Buffer.BlockCopy(_b, Pos, r, 0, n)
        Pos += n
        Return r
    End Function

    Function U8() As Byte
        Pos += 1
        Return _b(Pos - 1)
    End Function

    Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(_b, Pos - 2)
    End Function

    Function I32() As Integer
        Pos += 4
        Return BitConverter.ToInt32(_b, Pos - 4)
    End Function

    Function I64() As Long
        Pos += 8
        Return BitConverter.ToInt64(_b, Pos - 8)
    End Function

    Function UInt(n As Integer) As Long ' unsigned little-endian integer of n bytes
        Dim v As Long = 0
        For i = n - 1 To 0 Step -1
            v = (v << 8) Or _b(Pos + i)
        Next
        Pos += n
        Return v
    End Function

    Function UStr(chars As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(chars * 2))
    End Function

    Function BVarChar() As String
        Return UStr(U8())
    End Function

    ' ALL_HEADERS (SQLBatch, RPC, TM requests): a total length that counts itself.
    Sub SkipAllHeaders()
        Pos += BitConverter.ToInt32(_b, Pos)
    End Sub

    ' A partially length-prefixed value: total length (or PLP NULL), chunks, terminator.
    Function Plp() As Byte()
        If I64() = -1 Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = I32()
            If n = 0 Then Return ms.ToArray()
            ms.Write(_b, Pos, n)
            Pos += n
        Loop
    End Function

    ' One RPC parameter value: TYPE_INFO then the value. Returns Nothing for NULL.
    Function TypedValue() As Object
        Dim t = U8()
        Select Case t
            Case &H1F : Return Nothing                                   ' NULLTYPE
            Case &H30 : Return FixedValue(&H26, 1)                       ' INT1
            Case &H34 : Return FixedValue(&H26, 2)                       ' INT2
            Case &H38 : Return FixedValue(&H26, 4)                       ' INT4
            Case &H7F : Return FixedValue(&H26, 8)                       ' INT8
            Case &H32 : Return FixedValue(&H68, 1)                       ' BIT
            Case &H3B : Return FixedValue(&H6D, 4)                       ' FLT4
            Case &H3E : Return FixedValue(&H6D, 8)                       ' FLT8
            Case &H7A : Return FixedValue(&H6E, 4)                       ' MONEY4
            Case &H3C : Return FixedValue(&H6E, 8)                       ' MONEY
            Case &H3A : Return FixedValue(&H6F, 4)                       ' DATETIM4
            Case &H3D : Return FixedValue(&H6F, 8)                       ' DATETIME
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24                      ' INTN BITN FLTN MONEYN DATETIMN GUID
                U8()
                Dim n = U8()
                Return If(n = 0, Nothing, FixedValue(t, n))
            Case &H6A, &H6C, &H37, &H3F                                  ' DECIMALN NUMERICN DECIMAL NUMERIC
                U8()
                Dim prec = U8(), scale = U8(), n = U8()
                If n = 0 Then Return Nothing
                Dim positive = U8() = 1
                Dim bits(3) As Integer
                For i = 0 To (n - 1) \ 4 - 1
                    bits(i) = I32()
                Next
                Return New SqlDecimal(prec, scale, positive, bits).Value
            Case &H28                                                    ' DATEN
                Return If(U8() = 0, Nothing, CObj(New DateTime(1, 1, 1).AddDays(UInt(3))))
            Case &H29, &H2A, &H2B                                        ' TIMEN DATETIME2N DATETIMEOFFSETN
                Dim scale = U8(), n = U8()
                If n = 0 Then Return Nothing
                Dim timeLen = n - If(t = &H29, 0, If(t = &H2A, 3, 5))
                Dim time = TimeSpan.FromTicks(UInt(timeLen) * CLng(Math.Pow(10, 7 - scale)))
                If t = &H29 Then Return time
                Dim value = New DateTime(1, 1, 1).AddDays(UInt(3)).Add(time)
                ' The offset is applied and then dropped, so the value reaches MariaDB as a plain
                ' DateTime, whereas SQL Server keeps the offset of a datetimeoffset.
                If t = &H2B Then value = value.AddMinutes(BitConverter.ToInt16(Bytes(2), 0)) ' UTC to the sender's clock
                Return value
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD                      ' NVARCHAR NCHAR VARCHAR CHAR VARBINARY BINARY
                Dim max = U16()
                If t <> &HA5 AndAlso t <> &HAD Then Pos += 5             ' collation
                Dim data As Byte()
                If max = &HFFFF Then
                    data = Plp()
                Else
                    Dim n = U16()
                    data = If(n = &HFFFF, Nothing, Bytes(n))
                End If
                Return Decode(t, data)
            Case &H63, &H23, &H22                                        ' NTEXT TEXT IMAGE
                I32()
                If t <> &H22 Then Pos += 5
                Dim n = I32()
                Return Decode(t, If(n = -1, Nothing, Bytes(n)))
            Case &HF1                                                    ' XML
                If U8() = 1 Then
                    BVarChar() : BVarChar() : UStr(U16())
                End If
                Dim s = CStr(Decode(&HE7, Plp()))
                Return If(s Is Nothing, Nothing, s.TrimStart(ChrW(&HFEFF)))
            Case Else
                ' Types not handled above, such as table-valued or sql_variant parameters, fail
                ' here, whereas SQL Server accepts them.
                Throw New NotSupportedException("TDS parameter type 0x" & t.ToString("X2") & " is not supported.")
        End Select
    End Function

    Private Function FixedValue(t As Integer, n As Integer) As Object
        Select Case t
            Case &H26
                Select Case n
                    Case 1 : Return CInt(U8())
                    Case 2 : Return CInt(BitConverter.ToInt16(Bytes(2), 0))
                    Case 4 : Return I32()
                    Case Else : Return I64()
                End Select
            Case &H68 : Return U8() <> 0
            Case &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(Bytes(4), 0)), BitConverter.ToDouble(Bytes(8), 0))
            Case &H6E
                If n = 4 Then Return CDec(I32()) / 10000D
                Dim hi = CLng(I32()), lo = UInt(4)
                Return CDec((hi << 32) Or lo) / 10000D
            Case &H6F
                If n = 4 Then
                    Dim d = UInt(2), m = UInt(2)
                    Return New DateTime(1900, 1, 1).AddDays(d).AddMinutes(m)
                End If
                Dim days = I32(), ticks = UInt(4)
                Return New DateTime(1900, 1, 1).AddDays(days).AddTicks((ticks * 100000L + 1) \ 3)
            Case Else : Return New Guid(Bytes(16)).ToString() ' GUID
        End Select
    End Function

    Private Shared Function Decode(t As Integer, data As Byte()) As Object
        If data Is Nothing Then Return Nothing
        Select Case t
            Case &HE7, &HEF, &H63 : Return Encoding.Unicode.GetString(data)
            Case &HA7, &HAF, &H23 : Return Encoding.GetEncoding(1252).GetString(data)
            Case Else : Return data
        End Select
    End Function
End Class

Friend Class TdsWriter
    Public Const DoneMore As Integer = &H1, DoneError As Integer = &H2, DoneCount As Integer = &H10, DoneAttn As Integer = &H20
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34} ' Latin1_General_CI_AS
    Public ReadOnly Buf As New MemoryStream

    Sub U8(v As Integer)
        Buf.WriteByte(CByte(v And &HFF))
    End Sub

    Sub Bytes(b As Byte())
        Buf.Write(b, 0, b.Length)
    End Sub

    Sub U16(v As Integer)
        Bytes(BitConverter.GetBytes(CUShort(v And &HFFFF)))
    End Sub

    Sub I32(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Sub I64(v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Sub BVarChar(s As String)
        If s.Length > 255 Then s = s.Substring(0, 255)
        U8(s.Length)
        Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Sub UsVarChar(s As String)
        If s.Length > 65535 Then s = s.Substring(0, 65535)
        U16(s.Length)
        Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Sub Plp(data As Byte())
        If data Is Nothing Then
            I64(-1)
            Return
        End If
        I64(data.Length)
        If data.Length > 0 Then
            I32(data.Length)
            Bytes(data)
        End If
        I32(0)
    End Sub

    ' A token whose body is preceded by a USHORT length.
    Sub Token(type As Integer, body As TdsWriter)
        U8(type)
        U16(CInt(body.Buf.Length))
        Bytes(body.Buf.ToArray())
    End Sub

    Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        Dim b As New TdsWriter
        b.U8(type) : b.BVarChar(newValue) : b.BVarChar(oldValue)
        Token(&HE3, b)
    End Sub

    Sub EnvChange(type As Integer, newValue As Byte(), oldValue As Byte())
        Dim b As New TdsWriter
        b.U8(type) : b.U8(newValue.Length) : b.Bytes(newValue) : b.U8(oldValue.Length) : b.Bytes(oldValue)
        Token(&HE3, b)
    End Sub

    Sub LoginAck()
        Dim b As New TdsWriter
        b.U8(1)                                ' interface: SQL
        b.Bytes({&H74, &H0, &H0, &H4})         ' TDS 7.4
        ' The name and version are the same for every login, whereas SQL Server reports its own
        ' build.
        b.BVarChar("SQL Server stand-in")
        b.Bytes({12, 0, &H7, &HD0})            ' server version 12.0.2000
        Token(&HAD, b)
    End Sub

    Sub ErrorToken(number As Integer, cls As Integer, message As String, proc As String)
        Dim b As New TdsWriter
        b.I32(number) : b.U8(1) : b.U8(cls) : b.UsVarChar(message)
        ' The server name, state and line number are fixed here, whereas SQL Server fills them
        ' from the server and from the failing statement.
        b.BVarChar("127.0.0.1") : b.BVarChar(If(proc, "")) : b.I32(1)
        Token(&HAA, b)
    End Sub

    ' DONE (0xFD), DONEPROC (0xFE) or DONEINPROC (0xFF).
    Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        U8(token) : U16(status) : U16(curCmd) : I64(count)
    End Sub

    Sub ReturnStatus(value As Integer)
        U8(&H79) : I32(value)
    End Sub
End Class
