' Stand-in for Microsoft SQL Server (databases NorsavanNORVARIA, NorsavanControlNORVARIA,
' norsavanConfigure and the per-company T-VAN databases) for the program's System.Data.SqlClient code.
' It listens on 127.0.0.1 (TDS, Tds.vb), runs the T-SQL on SQLite (Engine.vb) and keeps one SQLite
' file <data>/<database>.db per database; every session ATTACHes the other three known databases, so
' three-part names and unqualified names of their tables work from any connection. A database is
' made on first use from schema/<name>.sql; any other name (a T-VAN database named by a BaseDbCn
' connection string) gets schema/TVAN.sql. Procedures are procs/<Name>.sql (CREATE PROCEDURE
' header, then plain SQL; its SELECTs are the result sets). Both folders are embedded in the exe.
'   mono SqlServer.exe [--port 1433] [--data <dir>] [--seed file.sql]
' --seed runs a T-SQL script (USE <db> to pick the database, GO between batches) before listening.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Mono.Data.Sqlite

Public Class Server
    Private _listener As TcpListener, _store As Store, _spid As Integer = 50
    Private ReadOnly _conns As New List(Of TdsConn)
    Public ReadOnly Property Port As Integer

    ''' <summary>Listens on 127.0.0.1:port (0 = any free port, see Port) with the data folder dataDir.</summary>
    Public Sub Start(port As Integer, dataDir As String)
        _store = New Store(dataDir)
        _listener = New TcpListener(IPAddress.Loopback, port)
        _listener.Start()
        _Port = CType(_listener.LocalEndpoint, IPEndPoint).Port
        Dim t As New Thread(AddressOf Accept) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub [Stop]()
        If _listener IsNot Nothing Then _listener.Stop()
        SyncLock _conns
            For Each c In _conns.ToList() : c.Close() : Next
        End SyncLock
        ' The sessions close their SQLite files as their threads end.
        For i = 1 To 250
            SyncLock _conns
                If _conns.Count = 0 Then Exit For
            End SyncLock
            Thread.Sleep(20)
        Next
    End Sub

    ''' <summary>Runs a T-SQL script as a client would (batches split at GO lines); errors throw SqlError.</summary>
    Public Sub RunScript(sql As String, Optional database As String = "master")
        Dim eng As New Engine(_store)
        eng.Open(database)
        Try
            For Each batch In Regex.Split(sql, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                eng.RunBatch(batch, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), New Reply, False)
            Next
        Finally
            eng.Close()
        End Try
    End Sub

    Private Sub Accept()
        Try
            Do
                Dim client = _listener.AcceptTcpClient()
                client.NoDelay = True
                Dim conn As New TdsConn(client, _store, Interlocked.Increment(_spid))
                SyncLock _conns : _conns.Add(conn) : End SyncLock
                Dim t As New Thread(Sub()
                                        conn.Run()
                                        SyncLock _conns : _conns.Remove(conn) : End SyncLock
                                    End Sub) With {.IsBackground = True}
                t.Start()
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Sub
End Class

''' <summary>A procedure of procs/: its parameters and statements.</summary>
Friend Class ProcDef
    Public Name As String, Params As New List(Of ProcParam), Body As List(Of List(Of Tok))
End Class

Friend Class ProcParam
    Public Name As String, Type As String, HasDefault As Boolean, DefaultValue As Object = DBNull.Value, IsOutput As Boolean
End Class

''' <summary>The data folder (one SQLite file per database) and the embedded schema and procedure files.</summary>
Friend Class Store
    Public Shared ReadOnly Known As String() = {"NorsavanNORVARIA", "NorsavanControlNORVARIA", "norsavanConfigure"}
    Private ReadOnly _dir As String
    Private ReadOnly _ready As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _procs As New Dictionary(Of String, ProcDef)(StringComparer.OrdinalIgnoreCase)

    Sub New(dir As String)
        _dir = Path.GetFullPath(If(String.IsNullOrEmpty(dir), "sqldata", dir))
        Directory.CreateDirectory(_dir)
        For Each res In GetType(Store).Assembly.GetManifestResourceNames().Where(Function(n) n.StartsWith("procs/"))
            Dim def = ParseProc(Resource(res))
            _procs(def.Name) = def
        Next
    End Sub

    Function PathOf(canon As String) As String
        Return Path.Combine(_dir, canon & ".db")
    End Function

    Function Proc(name As String) As ProcDef
        Dim def As ProcDef = Nothing
        _procs.TryGetValue(name, def)
        Return def
    End Function

    Private Shared Function Resource(name As String) As String
        Using s = GetType(Store).Assembly.GetManifestResourceStream(name), rd As New StreamReader(s)
            Return rd.ReadToEnd()
        End Using
    End Function

    ''' <summary>The database's name as its file has it, the file made (with its schema) on first use.</summary>
    Function Ensure(name As String) As String
        SyncLock _ready
            Dim canon As String = Nothing
            If _ready.TryGetValue(name, canon) Then Return canon
            If Not Regex.IsMatch(name, "^[A-Za-z0-9_\-]+$") Then Throw New SqlError(911, "Database '" & name & "' does not exist.")
            canon = If(Known.FirstOrDefault(Function(k) k.Equals(name, StringComparison.OrdinalIgnoreCase)),
                       If(Directory.GetFiles(_dir, "*.db").Select(Function(f) Path.GetFileNameWithoutExtension(f)).FirstOrDefault(Function(f) f.Equals(name, StringComparison.OrdinalIgnoreCase)), name))
            Dim schema = If(canon.Equals("master", StringComparison.OrdinalIgnoreCase), "", Resource("schema/" & If(Known.Contains(canon), canon, "TVAN") & ".sql"))
            Using c As New SqliteConnection("Data Source=" & PathOf(canon) & ";Version=3;Journal Mode=Default;"), cmd As New SqliteCommand("PRAGMA journal_mode=WAL;" & schema, c)
                c.Open()
                cmd.ExecuteNonQuery()
            End Using
            _ready(name) = canon : _ready(canon) = canon
            Return canon
        End SyncLock
    End Function

    ''' <summary>CREATE PROCEDURE name @p type [= literal] [OUTPUT], ... AS statements</summary>
    Private Shared Function ParseProc(text As String) As ProcDef
        Dim toks = TSql.Lex(text), sg = TSql.Sig(toks)
        Dim def As New ProcDef, i = sg.FindIndex(Function(t) t.Kw("PROCEDURE") OrElse t.Kw("PROC")) + 1
        While sg(i + 1).Sym(".") : i += 2 : End While
        def.Name = sg(i).Text
        Dim asAt = toks.IndexOf(sg.Skip(i).First(Function(t) t.Kw("AS")))
        For Each part In TSql.SplitTop(toks.Skip(toks.IndexOf(sg(i)) + 1).Take(asAt - toks.IndexOf(sg(i)) - 1).ToList(), ",")
            Dim ps = TSql.Sig(part)
            If ps.Count = 0 Then Continue For
            Dim p As New ProcParam With {.Name = ps(0).Text, .Type = ps(1).Text.ToLowerInvariant()}
            Dim eq = ps.FindIndex(Function(t) t.Sym("="))
            If eq > 0 Then
                p.HasDefault = True
                Dim v = ps(eq + 1), neg = v.Sym("-")
                If neg Then v = ps(eq + 2)
                p.DefaultValue = If(v.Kind = TK.Str, CObj(TSql.Unquote(v.Text)), If(v.Kind = TK.Num, CObj(If(neg, "-", "") & v.Text), DBNull.Value))
            End If
            p.IsOutput = ps.Last().Kw("OUTPUT") OrElse ps.Last().Kw("OUT")
            def.Params.Add(p)
        Next
        def.Body = TSql.Split(toks.Skip(asAt + 1).ToList())
        Return def
    End Function
End Class

Module Program
    Sub Main(args As String())
        Dim port = 1433, dataDir = "sqldata", seed = ""
        For i = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--data" : dataDir = args(i + 1)
                Case "--seed" : seed = args(i + 1)
            End Select
        Next
        Dim srv As New Server
        srv.Start(port, dataDir)
        If seed <> "" Then srv.RunScript(File.ReadAllText(seed))
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & srv.Port & " (data: " & Path.GetFullPath(dataDir) & ")")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
