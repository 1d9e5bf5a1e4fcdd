' Stand-in for SQL Server's network layer: the TDS 7.4 messages (packets, PRELOGIN, LOGIN7, RPC
' parameters and the response tokens) in the subset the System.Data.SqlClient client uses. No TLS.
Imports System.Net.Sockets
Imports System.Numerics

''' <summary>
''' Imitates the SQL Server end of a TDS connection for the client library: ReadMessage reassembles
''' a request from its packets, the Parse functions decode login and RPC bodies, TdsWriter builds
''' the response tokens in memory, and SendMessage splits that buffer back into packets sized to the
''' negotiated packet size.
''' </summary>
Public Module Tds
    ' Reads one message (all its packets); EndOfStreamException when the client closed.
    Public Function ReadMessage(ns As NetworkStream, ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream, h(7) As Byte
        Do
            ns.ReadExactly(h)
            If ms.Length = 0 Then type = h(0) : status = h(1)
            Dim body(h(2) * 256 + h(3) - 9) As Byte
            ns.ReadExactly(body)
            ms.Write(body)
            If (h(1) And 1) = 1 Then Return ms.ToArray()
        Loop
    End Function

    Public Sub SendMessage(ns As NetworkStream, type As Byte, data As Byte(), packetSize As Integer)
        Dim max = packetSize - 8, pos = 0, id As Byte = 1
        Do
            Dim n = Math.Min(max, data.Length - pos)
            Dim last = pos + n >= data.Length
            Dim p(n + 7) As Byte
            p(0) = type : p(1) = If(last, 1, 0) : p(2) = CByte((n + 8) >> 8) : p(3) = CByte((n + 8) And 255)
            p(6) = id : id = CByte((id + 1) And 255)
            Buffer.BlockCopy(data, pos, p, 8, n)
            ns.Write(p, 0, p.Length)
            pos += n
            If last Then Exit Do
        Loop
        ns.Flush()
    End Sub

    ' PRELOGIN answer: VERSION (at offset 11, 6 bytes) and ENCRYPTION (at 17, 1 byte) = not supported.
    Public Function PreloginReply() As Byte()
        Return {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 255, CByte(Settings.MajorVersion), 0, 7, 208, 0, 0, 2}
    End Function

    ' LOGIN7 fields: user, password (decoded), database, host, app, packet size, SSPI used.
    Public Function ParseLogin(d As Byte()) As (User As String, Pwd As String, Db As String, Host As String, App As String, PacketSize As Integer, Sspi As Boolean, Pid As Integer)
        Dim f = Function(o As Integer, decode As Boolean) As String
                    Dim off = BitConverter.ToUInt16(d, o), n = BitConverter.ToUInt16(d, o + 2) * 2
                    Dim b(n - 1) As Byte
                    Buffer.BlockCopy(d, off, b, 0, n)
                    If decode Then
                        For i = 0 To n - 1
                            Dim x = b(i) Xor &HA5
                            b(i) = CByte(((x << 4) And &HF0) Or ((x >> 4) And &HF))
                        Next
                    End If
                    Return Encoding.Unicode.GetString(b)
                End Function
        Return (f(40, False), f(44, True), f(68, False), f(36, False), f(48, False), BitConverter.ToInt32(d, 8),
                BitConverter.ToUInt16(d, 80) > 0, BitConverter.ToInt32(d, 16))
    End Function

    ' RPC request: procedure name (or "sp_executesql" for id 10) and its parameters.
    Public Function ParseRpc(d As Byte()) As (Proc As String, Pars As List(Of (Name As String, Value As Object)))
        Dim r As New BinaryReader(New MemoryStream(d))
        r.BaseStream.Position = r.ReadInt32() ' skips ALL_HEADERS
        Dim n = r.ReadUInt16(), proc As String
        If n = &HFFFF Then
            Dim id = r.ReadUInt16()
            ' A real SQL Server understands the whole range of well-known procedure ids, such as
            ' sp_prepare or sp_cursor; this stub names only id 10 and labels every other id as
            ' "proc" followed by the number.
            proc = If(id = 10, "sp_executesql", "proc" & id)
        Else
            proc = Encoding.Unicode.GetString(r.ReadBytes(n * 2))
        End If
        r.ReadUInt16() ' option flags
        Dim pars As New List(Of (String, Object))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim b = r.ReadByte()
            Dim name = Encoding.Unicode.GetString(r.ReadBytes(b * 2))
            r.ReadByte() ' status flags
            pars.Add((name, ReadValue(r)))
        End While
        Return (proc, pars)
    End Function

    Private Function ReadPlp(r As BinaryReader) As Byte()
        If r.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = r.ReadInt32()
            If n = 0 Then Return ms.ToArray()
            ms.Write(r.ReadBytes(n), 0, n)
        Loop
    End Function

    ' One typed value (TYPE_INFO + data) as the client sends RPC parameters.
    Private Function ReadValue(r As BinaryReader) As Object
        Dim t = r.ReadByte()
        Select Case t
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                r.ReadByte()
                Dim n = r.ReadByte()
                If n = 0 Then Return Nothing
                Dim b = r.ReadBytes(n)
                Select Case t
                    Case &H26 : Return If(n = 1, CLng(b(0)), If(n = 2, CLng(BitConverter.ToInt16(b, 0)), If(n = 4, CLng(BitConverter.ToInt32(b, 0)), BitConverter.ToInt64(b, 0))))
                    Case &H68 : Return b(0) <> 0
                    Case &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                    Case Else : Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0))
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                r.ReadByte() : r.ReadByte()
                Dim scale = r.ReadByte(), n = r.ReadByte()
                If n = 0 Then Return Nothing
                Dim sign = r.ReadByte()
                Dim v = CDec(New BigInteger(r.ReadBytes(n - 1).Append(CByte(0)).ToArray())) / CDec(Math.Pow(10, scale))
                Return If(sign = 1, v, -v)
            Case &HE7, &HA5 ' NVARCHAR (String), VARBINARY (Byte())
                Dim max = r.ReadUInt16()
                If t = &HE7 Then r.ReadBytes(5) ' collation
                Dim b As Byte()
                If max = &HFFFF Then
                    b = ReadPlp(r)
                Else
                    Dim n = r.ReadUInt16()
                    b = If(n = &HFFFF, Nothing, r.ReadBytes(n))
                End If
                If b Is Nothing OrElse t = &HA5 Then Return b
                Return Encoding.Unicode.GetString(b)
            Case Else
                ' A real SQL Server accepts many more parameter types, such as varchar, datetime2
                ' or uniqueidentifier; this stub rejects every type outside the eight listed with
                ' error 8016.
                Throw New SqlError(8016, $"The incoming tabular data stream (TDS) remote procedure call (RPC) protocol stream is incorrect. Parameter type 0x{t:X2} is not supported by this server.")
        End Select
    End Function
End Module

' Collects the response tokens of one request.
Public Class TdsWriter
    Public ReadOnly Buf As New MemoryStream
    Private lastDone As Long = -1
    Public Shared ReadOnly CollationBytes As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Sub B(x As Integer)
        Buf.WriteByte(CByte(x And 255))
    End Sub
    Public Sub U16(x As Integer)
        B(x) : B(x >> 8)
    End Sub
    Public Sub I32(x As Integer)
        Buf.Write(BitConverter.GetBytes(x), 0, 4)
    End Sub
    Public Sub I64(x As Long)
        Buf.Write(BitConverter.GetBytes(x), 0, 8)
    End Sub
    Public Sub Bytes(x As Byte())
        Buf.Write(x, 0, x.Length)
    End Sub
    Public Sub BVarChar(s As String)
        B(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub USVarChar(s As String)
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    ' Token with a 2-byte length prefix written by body.
    Private Sub Sized(token As Integer, body As Action)
        B(token)
        Dim p = Buf.Position
        U16(0)
        body()
        Dim e = Buf.Position, n = CInt(e - p - 2)
        Buf.Position = p : U16(n) : Buf.Position = e
    End Sub

    Public Sub EnvChange(type As Integer, newV As String, oldV As String)
        Sized(&HE3, Sub()
                        B(type) : BVarChar(newV) : BVarChar(oldV)
                    End Sub)
    End Sub
    Public Sub EnvCollation()
        Sized(&HE3, Sub()
                        B(7) : B(5) : Bytes(CollationBytes) : B(0)
                    End Sub)
    End Sub

    Public Sub Message(isError As Boolean, number As Integer, state As Integer, cls As Integer, msg As String)
        Sized(If(isError, &HAA, &HAB), Sub()
                                           I32(number) : B(state) : B(cls) : USVarChar(msg)
                                           BVarChar(Settings.ServerName) : B(0) : I32(1)
                                       End Sub)
    End Sub

    Public Sub LoginAck()
        Sized(&HAD, Sub()
                        B(1) : Bytes({&H74, 0, 0, 4}) : BVarChar("Microsoft SQL Server")
                        Bytes({CByte(Settings.MajorVersion), 0, 7, 208})
                    End Sub)
    End Sub

    Public Sub ReturnStatus(v As Integer)
        B(&H79) : I32(v)
    End Sub

    ' DONE (FD), DONEPROC (FE) or DONEINPROC (FF). status: 1 more, 2 error, 0x10 count, 0x20 attention.
    Public Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        lastDone = Buf.Position + 1
        B(token) : U16(status) : U16(curCmd) : I64(count)
    End Sub

    ' Clears the "more" bit of the last DONE token: the response ends there.
    Public Sub Finish()
        If lastDone < 0 Then Done(&HFD, 0, 0, 0) : Return
        Dim e = Buf.Position
        Buf.Position = lastDone
        Dim lo = Buf.ReadByte()
        Buf.Position = lastDone : B(lo And Not 1)
        Buf.Position = e
    End Sub

    Public Sub ColMetadata(rs As ResultSet)
        B(&H81) : U16(rs.Columns.Count)
        For Each c In rs.Columns
            I32(0) : U16(If(c.Computed, 1, 9)) ' user type, flags: nullable (+ updatable unknown for table columns)
            Select Case c.Type
                Case "int" : B(&H26) : B(4)
                Case "bigint" : B(&H26) : B(8)
                Case "bit" : B(&H68) : B(1)
                Case "float" : B(&H6D) : B(8)
                Case "datetime" : B(&H6F) : B(8)
                Case "decimal" : B(&H6A) : B(17) : B(38) : B(c.Scale)
                Case "varbinary" : B(&HA5) : U16(If(c.Max, &HFFFF, 8000))
                Case Else : B(&HE7) : U16(If(c.Max, &HFFFF, 8000)) : Bytes(CollationBytes)
            End Select
            BVarChar(c.Name)
        Next
    End Sub

    Public Sub Row(rs As ResultSet, values As Object())
        B(&HD1)
        For i = 0 To rs.Columns.Count - 1
            Dim c = rs.Columns(i), v = values(i)
            Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
            Select Case c.Type
                Case "int", "bigint", "bit", "float", "datetime"
                    Dim n = If(c.Type = "int", 4, If(c.Type = "bit", 1, 8))
                    If isNull Then B(0) : Continue For
                    B(n)
                    Select Case c.Type
                        Case "int" : I32(CInt(v))
                        Case "bigint" : I64(CLng(v))
                        Case "bit" : B(If(CBool(v), 1, 0))
                        Case "float" : Bytes(BitConverter.GetBytes(CDbl(v)))
                        Case Else
                            Dim d = CDate(v), base = New DateTime(1900, 1, 1)
                            I32(CInt(Math.Floor((d - base).TotalDays)))
                            I32(CInt(Math.Round((d - d.Date).TotalMilliseconds * 0.3)))
                    End Select
                Case "decimal"
                    If isNull Then B(0) : Continue For
                    Dim x = Math.Round(CDec(v) * CDec(Math.Pow(10, c.Scale)))
                    Dim mag = BigInteger.Abs(New BigInteger(x)).ToByteArray()
                    B(17) : B(If(x < 0, 0, 1))
                    Dim m(15) As Byte
                    Array.Copy(mag, m, Math.Min(16, mag.Length)) : Bytes(m)
                Case Else
                    Dim data As Byte() = Nothing
                    If Not isNull Then data = If(c.Type = "varbinary", CType(v, Byte()), Encoding.Unicode.GetBytes(CStr(v)))
                    If c.Max Then
                        If data Is Nothing Then I64(-1) : Continue For
                        I64(data.Length)
                        If data.Length > 0 Then I32(data.Length) : Bytes(data)
                        I32(0)
                    Else
                        If data Is Nothing Then U16(&HFFFF) Else U16(data.Length) : Bytes(data)
                    End If
            End Select
        Next
    End Sub
End Class
