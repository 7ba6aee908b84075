' Stand-in for Microsoft SQL Server: the TDS 7.x wire protocol as System.Data.SqlClient speaks it.
' PRELOGIN (answered with encryption NOT_SUP, so nothing is encrypted), LOGIN7 (any user and password;
' the database is the login's database field), SQL batches, RPC requests (procedures by name and
' sp_executesql), ATTENTION and the reset-connection flag of pooled connections. Replies: ENVCHANGE,
' LOGINACK, COLMETADATA/ROW, DONE/DONEINPROC/DONEPROC, RETURNSTATUS, RETURNVALUE and ERROR.
' Results are typed int, bigint, bit, float, decimal, datetime2, nvarchar(max), varbinary(max) and
' uniqueidentifier; text always goes as nvarchar.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>Type of a result column or returned parameter.</summary>
Friend Enum ColKind
    Int
    BigInt
    Bit
    Float
    Dec
    DateTime
    NVar
    Bin
    Guid
End Enum

''' <summary>A result set read from SQLite.</summary>
Friend Class ResultSet
    Public Names As New List(Of String), Kinds As New List(Of ColKind), Scales As New List(Of Integer)
    Public Rows As New List(Of Object())
End Class

''' <summary>One RPC parameter as the client sent it.</summary>
Friend Class RpcParam
    Public Name As String = "", Value As Object = DBNull.Value, IsOutput As Boolean, Kind As ColKind = ColKind.NVar, Scale As Integer
End Class

''' <summary>Little-endian token writer.</summary>
Friend Class TdsBuf
    Public ReadOnly M As New MemoryStream
    Private ReadOnly W As New BinaryWriter(M)
    Public ReadOnly Property Length As Integer
        Get
            Return CInt(M.Length)
        End Get
    End Property
    Sub U8(v As Integer)
        W.Write(CByte(v And &HFF))
    End Sub
    Sub U16(v As Integer)
        W.Write(CUShort(v And &HFFFF))
    End Sub
    Sub I32(v As Integer)
        W.Write(v)
    End Sub
    Sub I64(v As Long)
        W.Write(v)
    End Sub
    Sub Bytes(b As Byte())
        W.Write(b)
    End Sub
    ''' <summary>B_VARCHAR: character count in one byte, then UCS-2.</summary>
    Sub BVar(s As String)
        s = If(s, "")
        U8(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    ''' <summary>US_VARCHAR: character count in two bytes, then UCS-2.</summary>
    Sub UsVar(s As String)
        s = If(s, "")
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
End Class

''' <summary>The reply to one client request, built whole before it is sent.</summary>
Friend Class Reply
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34} ' SQL_Latin1_General_CP1_CI_AS
    Public ReadOnly B As New TdsBuf
    Private _donePos As Integer = -100

    Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        B.U8(token) : _donePos = B.Length : B.U16(status) : B.U16(curCmd) : B.I64(count)
    End Sub
    ''' <summary>End of one statement: DONE, or DONEINPROC inside a procedure; count -1 = no count.</summary>
    Sub StmtDone(inProc As Boolean, count As Long, isSelect As Boolean)
        Done(If(inProc, &HFF, &HFD), &H1 Or If(count >= 0, &H10, 0), If(isSelect, &HC1, &HC5), Math.Max(count, 0))
    End Sub
    Sub DoneProc()
        Done(&HFE, &H1, &HE0, 0)
    End Sub
    ''' <summary>Clears MORE on the last DONE, or adds a final DONE (with ERROR when an error was sent).</summary>
    Sub Finish(isError As Boolean)
        If Not isError AndAlso _donePos + 12 = B.Length Then
            B.M.Position = _donePos : B.U16(B.M.GetBuffer()(_donePos) And &HFE) : B.M.Position = B.Length
        Else
            Done(&HFD, If(isError, &H2, 0), 0, 0)
        End If
    End Sub
    Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        B.U8(&HE3) : B.U16(3 + 2 * (newValue.Length + oldValue.Length)) : B.U8(type) : B.BVar(newValue) : B.BVar(oldValue)
    End Sub
    Sub ReturnStatus(v As Integer)
        B.U8(&H79) : B.I32(v)
    End Sub
    Sub [Error](number As Integer, message As String, proc As String)
        If message.Length > 4000 Then message = message.Substring(0, 4000)
        ' Every error goes out with state 1, severity 16, the server name SqlServerStub and a
        ' fixed position of 1 in the batch, whereas real SQL Server reports each error's own
        ' state, severity, server name and the position in the batch where it arose.
        B.U8(&HAA) : B.U16(4 + 1 + 1 + 2 + 2 * message.Length + 1 + 2 * "SqlServerStub".Length + 1 + 2 * proc.Length + 4)
        B.I32(number) : B.U8(1) : B.U8(16) : B.UsVar(message) : B.BVar("SqlServerStub") : B.BVar(proc) : B.I32(1)
    End Sub
    Sub Result(rs As ResultSet, inProc As Boolean, noCount As Boolean)
        B.U8(&H81) : B.U16(rs.Names.Count)
        For i = 0 To rs.Names.Count - 1
            B.I32(0) : B.U16(1) : TypeInfo(rs.Kinds(i), rs.Scales(i)) : B.BVar(rs.Names(i))
        Next
        For Each row In rs.Rows
            B.U8(&HD1)
            For i = 0 To row.Length - 1
                Value(rs.Kinds(i), rs.Scales(i), row(i))
            Next
        Next
        StmtDone(inProc, If(noCount, -1, rs.Rows.Count), True)
    End Sub
    Sub ReturnValue(ordinal As Integer, p As RpcParam, v As Object)
        B.U8(&HAC) : B.U16(ordinal) : B.BVar(p.Name) : B.U8(1) : B.I32(0) : B.U16(1)
        TypeInfo(p.Kind, p.Scale) : Value(p.Kind, p.Scale, v)
    End Sub

    Sub TypeInfo(k As ColKind, scale As Integer)
        Select Case k
            Case ColKind.Int : B.U8(&H26) : B.U8(4)
            Case ColKind.BigInt : B.U8(&H26) : B.U8(8)
            Case ColKind.Bit : B.U8(&H68) : B.U8(1)
            Case ColKind.Float : B.U8(&H6D) : B.U8(8)
            ' Decimals always go out with precision 38 and the 17-byte maximum length, whatever
            ' the value's own precision, whereas real SQL Server describes a column with its
            ' declared precision and the byte length that precision needs.
            Case ColKind.Dec : B.U8(&H6A) : B.U8(17) : B.U8(38) : B.U8(scale)
            Case ColKind.DateTime : B.U8(&H2A) : B.U8(7)
            Case ColKind.NVar : B.U8(&HE7) : B.U16(&HFFFF) : B.Bytes(Collation)
            Case ColKind.Bin : B.U8(&HA5) : B.U16(&HFFFF)
            Case ColKind.Guid : B.U8(&H24) : B.U8(16)
        End Select
    End Sub

    Sub Value(k As ColKind, scale As Integer, v As Object)
        If v Is Nothing OrElse IsDBNull(v) Then
            If k = ColKind.NVar OrElse k = ColKind.Bin Then B.I64(-1) Else B.U8(0)
            Return
        End If
        Select Case k
            Case ColKind.Int : B.U8(4) : B.I32(Convert.ToInt32(v, CultureInfo.InvariantCulture))
            Case ColKind.BigInt : B.U8(8) : B.I64(Convert.ToInt64(v, CultureInfo.InvariantCulture))
            Case ColKind.Bit : B.U8(1) : B.U8(If(Conv.ToBool(v), 1, 0))
            Case ColKind.Float : B.U8(8) : B.Bytes(BitConverter.GetBytes(Convert.ToDouble(v, CultureInfo.InvariantCulture)))
            Case ColKind.Dec
                Dim d = Convert.ToDecimal(v, CultureInfo.InvariantCulture)
                Dim bits = Decimal.GetBits(Decimal.Round(Math.Abs(d) * CDec(10 ^ scale)))
                B.U8(17) : B.U8(If(d < 0, 0, 1)) : B.I32(bits(0)) : B.I32(bits(1)) : B.I32(bits(2)) : B.I32(0)
            Case ColKind.DateTime
                Dim t = Conv.ToDate(v)
                B.U8(8)
                Dim ticks = t.TimeOfDay.Ticks, days = CInt((t.Date - Date.MinValue).TotalDays)
                For i = 0 To 4 : B.U8(CInt((ticks >> (8 * i)) And &HFF)) : Next
                B.U8(days) : B.U8(days >> 8) : B.U8(days >> 16)
            Case ColKind.NVar, ColKind.Bin
                Dim data = If(k = ColKind.Bin, Conv.ToBytes(v), Encoding.Unicode.GetBytes(Conv.ToText(v)))
                B.I64(data.Length)
                If data.Length > 0 Then B.I32(data.Length) : B.Bytes(data)
                B.I32(0)
            Case ColKind.Guid : B.U8(16) : B.Bytes(If(TypeOf v Is Guid, CType(v, Guid), System.Guid.Parse(v.ToString())).ToByteArray())
        End Select
    End Sub
End Class

''' <summary>Reader over one client message.</summary>
Friend Class TdsRead
    Public ReadOnly D As Byte()
    Public Pos As Integer
    Sub New(d As Byte(), Optional pos As Integer = 0)
        Me.D = d : Me.Pos = pos
    End Sub
    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= D.Length
        End Get
    End Property
    Function U8() As Integer
        Pos += 1 : Return D(Pos - 1)
    End Function
    Function U16() As Integer
        Pos += 2 : Return BitConverter.ToUInt16(D, Pos - 2)
    End Function
    Function I32() As Integer
        Pos += 4 : Return BitConverter.ToInt32(D, Pos - 4)
    End Function
    Function I64() As Long
        Pos += 8 : Return BitConverter.ToInt64(D, Pos - 8)
    End Function
    Function Bytes(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(D, Pos, b, 0, n) : Pos += n : Return b
    End Function
    Function Ucs2(chars As Integer) As String
        Pos += 2 * chars : Return Encoding.Unicode.GetString(D, Pos - 2 * chars, 2 * chars)
    End Function
    ''' <summary>Partly length-prefixed (PLP) value: Nothing for NULL.</summary>
    Function Plp() As Byte()
        If I64() = -1 Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = I32()
            If n = 0 Then Exit Do
            ms.Write(D, Pos, n) : Pos += n
        Loop
        Return ms.ToArray()
    End Function

    ''' <summary>TYPE_INFO and value of one RPC parameter (the nullable types SqlClient sends).</summary>
    Sub ReadTyped(p As RpcParam)
        Dim t = U8(), raw As Byte() = Nothing, isText = False, ansi = False
        Select Case t
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24 ' intN, bitN, floatN, moneyN, datetimeN, uniqueidentifier
                Dim maxLen = U8(), n = U8()
                p.Kind = If(t = &H26, If(maxLen = 8, ColKind.BigInt, ColKind.Int), If(t = &H68, ColKind.Bit, If(t = &H6D, ColKind.Float,
                         If(t = &H6E, ColKind.Dec, If(t = &H6F, ColKind.DateTime, ColKind.Guid)))))
                If t = &H6E Then p.Scale = 4
                If n = 0 Then p.Value = DBNull.Value : Return
                Dim b = Bytes(n)
                Select Case t
                    Case &H26 : p.Value = If(n = 1, CLng(b(0)), If(n = 2, CLng(BitConverter.ToInt16(b, 0)), If(n = 4, CLng(BitConverter.ToInt32(b, 0)), BitConverter.ToInt64(b, 0))))
                    Case &H68 : p.Value = b(0) <> 0
                    Case &H6D : p.Value = If(n = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                    Case &H6E : p.Value = If(n = 4, CLng(BitConverter.ToInt32(b, 0)), (CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)) / 10000D
                    Case &H6F
                        p.Value = If(n = 4, New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2)),
                                     New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0)))
                    Case &H24 : p.Value = New Guid(b)
                End Select
            Case &H6A, &H6C ' decimalN, numericN
                U8() : U8() : p.Scale = U8() : p.Kind = ColKind.Dec
                Dim n = U8()
                If n = 0 Then p.Value = DBNull.Value : Return
                Dim sign = U8(), b = Bytes(n - 1), parts(3) As Integer
                Buffer.BlockCopy(b, 0, parts, 0, Math.Min(b.Length, 12))
                p.Value = New Decimal(parts(0), parts(1), parts(2), sign = 0, CByte(p.Scale))
            Case &H28, &H2A ' date, datetime2
                Dim scale = If(t = &H2A, U8(), 0)
                Dim n = U8()
                p.Kind = ColKind.DateTime
                If n = 0 Then p.Value = DBNull.Value : Return
                Dim b = Bytes(n), ticks As Long = 0
                For i = 0 To n - 4 : ticks = ticks Or (CLng(b(i)) << (8 * i)) : Next
                Dim days = b(n - 3) Or (CInt(b(n - 2)) << 8) Or (CInt(b(n - 1)) << 16)
                p.Value = Date.MinValue.AddDays(days).AddTicks(ticks * CLng(10 ^ (7 - scale)))
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD ' (n)varchar, (n)char, varbinary, binary
                Dim maxLen = U16()
                isText = t <> &HA5 AndAlso t <> &HAD : ansi = t = &HA7 OrElse t = &HAF
                If isText Then Bytes(5)
                If maxLen = &HFFFF Then
                    raw = Plp()
                Else
                    Dim n = U16()
                    If n <> &HFFFF Then raw = Bytes(n)
                End If
            Case &H23, &H63, &H22 ' text, ntext, image
                I32()
                isText = t <> &H22 : ansi = t = &H23
                If isText Then Bytes(5)
                Dim n = I32()
                If n <> -1 Then raw = Bytes(n)
            Case Else
                ' Parameter types not handled above, such as time, datetimeoffset, xml,
                ' sql_variant and table-valued parameters, raise error 8016 in this stub, while
                ' real SQL Server accepts them.
                Throw New SqlError(8016, "The stand-in does not read parameter type 0x" & t.ToString("X2") & " of " & p.Name & ".")
        End Select
        If t = &HA7 OrElse t = &HAF OrElse t = &HE7 OrElse t = &HEF OrElse t = &HA5 OrElse t = &HAD OrElse t = &H23 OrElse t = &H63 OrElse t = &H22 Then
            p.Kind = If(isText, ColKind.NVar, ColKind.Bin)
            If raw Is Nothing Then
                p.Value = DBNull.Value
            ElseIf isText Then
                p.Value = If(ansi, Conv.Ansi.GetString(raw), Encoding.Unicode.GetString(raw))
            Else
                p.Value = raw
            End If
        End If
    End Sub
End Class

''' <summary>One client connection: reads messages and answers them on its own thread.</summary>
Friend Class TdsConn
    Private ReadOnly _client As TcpClient, _s As NetworkStream, _eng As Engine
    Private ReadOnly _spid As Integer
    Private _packetSize As Integer = 4096, _packetId As Integer
    Private _next As Byte(), _nextType, _nextStatus As Integer

    Sub New(client As TcpClient, store As Store, spid As Integer)
        _client = client : _s = client.GetStream() : _spid = spid : _eng = New Engine(store)
    End Sub

    Sub Run()
        Try
            Do
                Dim type, status As Integer
                Dim msg = If(_next, ReadMessage(type, status))
                If _next IsNot Nothing Then type = _nextType : status = _nextStatus : _next = Nothing
                If msg Is Nothing Then Exit Do
                If (status And &H18) <> 0 AndAlso _eng.Conn IsNot Nothing Then _eng.Reset()
                Select Case type
                    Case &H12 : Prelogin()
                    Case &H10 : Login(msg)
                    Case &H1, &H3, &HE : Request(type, msg)
                    Case &H6
                        Dim r As New Reply
                        r.Done(&HFD, &H20, 0, 0) : Send(r)
                End Select
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Catch ex As SocketException
        Catch ex As Exception
            Console.Error.WriteLine("SQL Server stand-in: connection " & _spid & " closed: " & ex.Message)
        Finally
            _eng.Close()
            _client.Close()
        End Try
    End Sub

    Sub Close()
        _client.Close()
    End Sub

    Private Function ReadExact(n As Integer) As Byte()
        Dim b(n - 1) As Byte, got = 0
        While got < n
            Dim k = _s.Read(b, got, n - got)
            If k <= 0 Then Return Nothing
            got += k
        End While
        Return b
    End Function

    ''' <summary>Reads packets up to end-of-message; type and status are those of the first packet.</summary>
    Private Function ReadMessage(ByRef type As Integer, ByRef status As Integer) As Byte()
        Dim ms As New MemoryStream, first = True
        Do
            Dim h = ReadExact(8)
            If h Is Nothing Then Return Nothing
            If first Then type = h(0) : status = h(1) : first = False
            Dim len = (CInt(h(2)) << 8) Or h(3)
            Dim body = ReadExact(len - 8)
            If body Is Nothing Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (h(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    Private Sub Send(r As Reply)
        Dim data = r.B.M.ToArray(), pos = 0, room = _packetSize - 8
        Do
            Dim n = Math.Min(room, data.Length - pos), last = pos + n >= data.Length
            Dim h As Byte() = {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), CByte(_spid >> 8), CByte(_spid And &HFF), CByte(_packetId And &HFF), 0}
            _packetId += 1
            _s.Write(h, 0, 8) : _s.Write(data, pos, n)
            pos += n
            If last Then Exit Do
        Loop
        _s.Flush()
    End Sub

    Private Sub Prelogin()
        ' VERSION 15.0.2000, ENCRYPTION = NOT_SUP, INSTOPT = 0 (instance matches), MARS off.
        Dim r As New Reply
        Dim opts = {New Integer() {0, 6}, New Integer() {1, 1}, New Integer() {2, 1}, New Integer() {4, 1}}, offset = opts.Length * 5 + 1
        For Each o In opts
            r.B.U8(o(0)) : r.B.U8(offset >> 8) : r.B.U8(offset And &HFF) : r.B.U8(0) : r.B.U8(o(1)) : offset += o(1)
        Next
        r.B.U8(&HFF)
        r.B.Bytes({15, 0, 7, &HD0, 0, 0}) : r.B.U8(2) : r.B.U8(0) : r.B.U8(0)
        Send(r)
    End Sub

    Private Sub Login(msg As Byte())
        Dim tdsVersion = BitConverter.ToUInt32(msg, 4)
        _packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(msg, 8)))
        Dim Field = Function(at As Integer) As String
                        Dim ib = BitConverter.ToUInt16(msg, at), cch = BitConverter.ToUInt16(msg, at + 2)
                        Return Encoding.Unicode.GetString(msg, ib, 2 * cch)
                    End Function
        Dim db = Field(68)
        Dim r As New Reply
        Try
            _eng.Host = Field(36)
            _eng.Open(If(db = "", "master", db))
        Catch ex As Exception
            r.Error(4060, "Cannot open database """ & db & """ requested by the login. " & ex.Message, "")
            r.Finish(True) : Send(r) : Return
        End Try
        _eng.LoginDb = _eng.Db
        r.EnvChange(1, _eng.Db, "master")
        ' The collation announced here is the same fixed value for every database, whereas real
        ' SQL Server announces the collation of the database the login opened.
        r.B.U8(&HE3) : r.B.U16(8) : r.B.U8(7) : r.B.U8(5) : r.B.Bytes(Reply.Collation) : r.B.U8(0)
        Dim prog = "Microsoft SQL Server"
        r.B.U8(&HAD) : r.B.U16(1 + 4 + 1 + 2 * prog.Length + 4) : r.B.U8(1)
        r.B.U8(CInt(tdsVersion >> 24)) : r.B.U8(CInt((tdsVersion >> 16) And &HFF)) : r.B.U8(CInt((tdsVersion >> 8) And &HFF)) : r.B.U8(CInt(tdsVersion And &HFF))
        r.B.BVar(prog) : r.B.Bytes({15, 0, 7, &HD0})
        r.EnvChange(4, _packetSize.ToString(), "4096")
        r.Done(&HFD, 0, 0, 0)
        Send(r)
    End Sub

    ''' <summary>SQL batch (1), RPC (3) or transaction manager request (14, answered with an error).</summary>
    Private Sub Request(type As Integer, msg As Byte())
        Dim r As New Reply, failed = False
        Try
            Dim rd As New TdsRead(msg, BitConverter.ToInt32(msg, 0)) ' skip ALL_HEADERS
            If type = &H1 Then
                _eng.RunBatch(Encoding.Unicode.GetString(msg, rd.Pos, msg.Length - rd.Pos), New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), r, False)
            ElseIf type = &H3 Then
                While Not rd.AtEnd
                    Dim name As String, nameLen = rd.U16()
                    If nameLen = &HFFFF Then
                        Dim id = rd.U16()
                        ' Only procedure ID 10 is given its real name (sp_executesql); real SQL
                        ' Server also knows the other well-known IDs, such as sp_prepare and
                        ' sp_execute, which this stub passes on to the engine under a placeholder
                        ' name.
                        name = If(id = 10, "sp_executesql", "sp_procid_" & id)
                    Else
                        name = rd.Ucs2(nameLen)
                    End If
                    rd.U16() ' option flags
                    Dim ps As New List(Of RpcParam)
                    While Not rd.AtEnd AndAlso rd.D(rd.Pos) < &H80
                        Dim p As New RpcParam With {.Name = rd.Ucs2(rd.U8())}
                        p.IsOutput = (rd.U8() And 1) <> 0
                        rd.ReadTyped(p)
                        ps.Add(p)
                    End While
                    If Not rd.AtEnd Then rd.U8() ' batch separator
                    _eng.RunRpc(name, ps, r)
                End While
            Else
                ' SqlClient sends BEGIN, COMMIT and ROLLBACK from SqlConnection.BeginTransaction
                ' and SqlTransaction as these transaction manager requests, so in this stub those
                ' calls always fail with 8525, while real SQL Server carries them out.
                Throw New SqlError(8525, "The stand-in does not support transactions.")
            End If
        Catch ex As SqlError
            r.Error(ex.Number, ex.Message, ex.Proc) : failed = True
        Catch ex As Exception
            r.Error(50000, ex.GetType().Name & ": " & ex.Message, "") : failed = True
        End Try
        r.Finish(failed)
        ' An ATTENTION that came while the request ran cancels it: only DONE with ATTN is sent.
        If _client.Available > 0 Then
            _next = ReadMessage(_nextType, _nextStatus)
            If _nextType = &H6 Then r = New Reply : r.Done(&HFD, &H20, 0, 0) : _next = Nothing
        End If
        Send(r)
    End Sub
End Class
