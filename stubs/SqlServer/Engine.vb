' Stand-in for Microsoft SQL Server: runs the program's T-SQL on SQLite. A batch is split into
' statements (at ";" and at a new SELECT/INSERT/UPDATE/DELETE/EXEC/SET/USE/DECLARE/RETURN, since
' the program also joins statements with bare line breaks). Each statement is rewritten to SQLite:
' N'..' -> '..', [name] -> "name", db.dbo.name and db..name -> db.name (the database ATTACHed),
' dbo.name -> name, WITH(NOLOCK) dropped, TOP(n)/TOP n -> LIMIT n, GETDATE() -> local time text,
' HOST_NAME() -> the client's host, ISNULL -> IFNULL, LEN -> LENGTH, "+" next to a string literal
' -> "||", DELETE t -> DELETE FROM t. @variables are bound as SQLite parameters. EXEC calls a
' procedure of procs/ (positional or @name= arguments, OUTPUT, DEFAULT); SET @v = expr, DECLARE,
' SET NOCOUNT, USE and RETURN are handled here.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>An error sent to the client as an ERROR token (SqlClient throws SqlException).</summary>
Public Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer
    Public Proc As String = ""
    Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

Friend Enum TK
    Space
    Word
    QName
    Str
    Var
    Num
    Sym
End Enum

Friend Class Tok
    Public ReadOnly Kind As TK, Text As String
    Sub New(kind As TK, text As String)
        Me.Kind = kind : Me.Text = text
    End Sub
    Function U() As String
        Return Text.ToUpperInvariant()
    End Function
    Function Sym(s As String) As Boolean
        Return Kind = TK.Sym AndAlso Text = s
    End Function
    Function Kw(s As String) As Boolean
        Return Kind = TK.Word AndAlso String.Equals(Text, s, StringComparison.OrdinalIgnoreCase)
    End Function
End Class

''' <summary>Value conversions between SqlClient, T-SQL types and SQLite.</summary>
Friend Module Conv
    ''' <summary>Code page of the server collation (1252); Latin-1 where Mono lacks it.</summary>
    Public ReadOnly Ansi As Encoding = GetAnsi()
    Private ReadOnly DateFormats As String() = {"yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd H:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm", "yyyy-MM-dd",
        "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy/MM/dd", "yyyy/MM/dd H:mm:ss.FFFFFFF", "yyyyMMdd", "d/M/yyyy", "d/M/yyyy H:mm:ss.FFFFFFF"}
    Private ReadOnly DateText As New Regex("^\d{4}-\d{2}-\d{2}( \d{2}:\d{2}(:\d{2}(\.\d+)?)?)?$")

    Private Function GetAnsi() As Encoding
        Try
            Return Encoding.GetEncoding(1252)
        Catch ex As Exception
            Return Encoding.GetEncoding(28591)
        End Try
    End Function

    Function ToBool(v As Object) As Boolean
        If TypeOf v Is Boolean Then Return CBool(v)
        If TypeOf v Is String Then
            Dim s = CStr(v).Trim()
            If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return True
            If s.Equals("false", StringComparison.OrdinalIgnoreCase) OrElse s = "" Then Return False
        End If
        Return Convert.ToDouble(v, CultureInfo.InvariantCulture) <> 0
    End Function

    Function ToDate(v As Object) As Date
        If TypeOf v Is Date Then Return CDate(v)
        Dim s = Convert.ToString(v, CultureInfo.InvariantCulture).Trim(), d As Date
        If s = "" Then Return New Date(1900, 1, 1)
        If Date.TryParseExact(s, DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, d) OrElse
           Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Throw New SqlError(241, "Conversion failed when converting date and/or time from character string.")
    End Function

    Function ToText(v As Object) As String
        If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        If TypeOf v Is Byte() Then Return Ansi.GetString(CType(v, Byte()))
        If TypeOf v Is Guid Then Return v.ToString().ToUpperInvariant()
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    Function ToBytes(v As Object) As Byte()
        If TypeOf v Is Byte() Then Return CType(v, Byte())
        If TypeOf v Is Guid Then Return CType(v, Guid).ToByteArray()
        Return Ansi.GetBytes(ToText(v))
    End Function

    ''' <summary>A value as SQLite stores it: dates as 'yyyy-MM-dd HH:mm:ss.fff' text, bits as 0/1.</summary>
    Function ToLite(v As Object) As Object
        If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is Date OrElse TypeOf v Is Guid Then Return ToText(v)
        If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return Convert.ToDouble(v)
        If TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then Return Convert.ToInt64(v)
        Return v
    End Function

    ''' <summary>A procedure argument converted to the parameter's declared type, as SQL Server converts it.</summary>
    Function Coerce(v As Object, type As String) As Object
        If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
        Select Case type
            Case "bit" : Return If(ToBool(v), 1L, 0L)
            Case "int", "bigint", "smallint", "tinyint"
                If TypeOf v Is String Then
                    Dim s = CStr(v).Trim(), n As Long
                    If s = "" Then Return 0L
                    If Not Long.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then Throw New SqlError(245, "Conversion failed when converting the varchar value '" & s & "' to data type " & type & ".")
                    Return n
                End If
                If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
                Return Convert.ToInt64(Math.Truncate(Convert.ToDouble(v, CultureInfo.InvariantCulture)))
            ' Decimal, numeric and money arguments become Double, so they lose the exact decimal
            ' precision that SQL Server keeps for these types.
            Case "float", "real", "decimal", "numeric", "money", "smallmoney"
                If TypeOf v Is String Then
                    Dim d As Double
                    If Not Double.TryParse(CStr(v).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Throw New SqlError(8114, "Error converting data type varchar to " & type & ".")
                    Return d
                End If
                Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
            Case "date" : Return ToDate(v).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            Case "datetime", "datetime2", "smalldatetime" : Return ToText(ToDate(v))
            Case "varbinary", "binary", "image" : Return ToBytes(v)
            ' Text arguments are not cut to the parameter's declared length, whereas SQL Server
            ' silently truncates a value that is too long for a varchar or nvarchar parameter.
            Case Else : Return ToText(v)
        End Select
    End Function

    Private Function KindOfValue(v As Object, typed As Boolean) As ColKind
        Select Case True
            Case TypeOf v Is Boolean : Return ColKind.Bit
            Case TypeOf v Is Integer, TypeOf v Is Short, TypeOf v Is Byte : Return ColKind.Int
            Case TypeOf v Is Long : Return ColKind.BigInt
            Case TypeOf v Is Double, TypeOf v Is Single : Return ColKind.Float
            Case TypeOf v Is Decimal : Return ColKind.Dec
            Case TypeOf v Is Date : Return ColKind.DateTime
            Case TypeOf v Is Byte() : Return ColKind.Bin
            Case TypeOf v Is Guid : Return ColKind.Guid
            Case Not typed AndAlso TypeOf v Is String AndAlso DateText.IsMatch(CStr(v)) : Return ColKind.DateTime
        End Select
        Return ColKind.NVar
    End Function

    ''' <summary>Column type from its values; a column without a declared type (an expression) whose
    ''' texts all look like dates is a datetime.</summary>
    Sub SetKind(rs As ResultSet, i As Integer, decl As String, fieldType As Type)
        Dim typed = decl <> ""
        Dim kinds = rs.Rows.Where(Function(r) Not IsDBNull(r(i))).Select(Function(r) KindOfValue(r(i), typed)).Distinct().ToList()
        Dim k As ColKind
        If kinds.Count = 0 Then
            k = If(fieldType Is Nothing OrElse fieldType Is GetType(Object) OrElse fieldType Is GetType(String), ColKind.NVar, KindOfValue(If(fieldType Is GetType(Byte()), New Byte() {}, Activator.CreateInstance(fieldType)), True))
        ElseIf kinds.Count = 1 Then
            k = kinds(0)
        ElseIf kinds.All(Function(x) x = ColKind.Int OrElse x = ColKind.BigInt OrElse x = ColKind.Bit) Then
            k = ColKind.BigInt
        ElseIf kinds.All(Function(x) x = ColKind.Int OrElse x = ColKind.BigInt OrElse x = ColKind.Dec) Then
            k = ColKind.Dec
        ElseIf kinds.All(Function(x) x = ColKind.Int OrElse x = ColKind.BigInt OrElse x = ColKind.Dec OrElse x = ColKind.Float) Then
            k = ColKind.Float
        Else
            k = ColKind.NVar
        End If
        Dim scale = 0
        If k = ColKind.Dec Then
            Dim m = Regex.Match(decl, ",\s*(\d+)\s*\)")
            If m.Success Then
                scale = CInt(m.Groups(1).Value)
            ElseIf decl.ToLowerInvariant().Contains("money") Then
                scale = 4
            Else
                scale = rs.Rows.Where(Function(r) TypeOf r(i) Is Decimal).Select(Function(r) (Decimal.GetBits(CDec(r(i)))(3) >> 16) And &HFF).DefaultIfEmpty(0).Max()
            End If
        End If
        rs.Kinds.Add(k) : rs.Scales.Add(Math.Min(scale, 18))
    End Sub
End Module

''' <summary>T-SQL text: tokens, statements, and the rewrite to SQLite.</summary>
Friend Module TSql
    Private ReadOnly Hints As String() = {"NOLOCK", "READUNCOMMITTED", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "READPAST", "NOWAIT", "TABLOCK"}

    Function Lex(sql As String) As List(Of Tok)
        Dim l As New List(Of Tok), i = 0, n = sql.Length
        While i < n
            Dim c = sql(i), j = i + 1
            If Char.IsWhiteSpace(c) Then
                While j < n AndAlso Char.IsWhiteSpace(sql(j)) : j += 1 : End While
                l.Add(New Tok(TK.Space, " "))
            ElseIf c = "-"c AndAlso j < n AndAlso sql(j) = "-"c Then
                j = sql.IndexOf(ChrW(10), i) : If j < 0 Then j = n
                l.Add(New Tok(TK.Space, " "))
            ElseIf c = "/"c AndAlso j < n AndAlso sql(j) = "*"c Then
                j = sql.IndexOf("*/", i + 2, StringComparison.Ordinal) : j = If(j < 0, n, j + 2)
                l.Add(New Tok(TK.Space, " "))
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso j < n AndAlso sql(j) = "'"c) Then
                Dim s = If(c = "'"c, i, i + 1)
                j = s + 1
                Do
                    Dim q = sql.IndexOf("'"c, j)
                    If q < 0 Then Throw New SqlError(105, "Unclosed quotation mark after the character string '" & sql.Substring(s + 1) & "'.")
                    j = q + 1
                    If j < n AndAlso sql(j) = "'"c Then j += 1 Else Exit Do
                Loop
                l.Add(New Tok(TK.Str, sql.Substring(s, j - s)))
            ElseIf c = "["c OrElse c = """"c Then
                Dim close = If(c = "["c, "]"c, """"c), sb As New StringBuilder
                Do
                    Dim q = sql.IndexOf(close, j)
                    If q < 0 Then Throw New SqlError(105, "Unclosed quotation mark before " & sql.Substring(i))
                    sb.Append(sql, j, q - j) : j = q + 1
                    If j < n AndAlso sql(j) = close Then sb.Append(close) : j += 1 Else Exit Do
                Loop
                l.Add(New Tok(TK.QName, sb.ToString()))
            ElseIf c = "@"c OrElse c = "_"c OrElse c = "#"c OrElse Char.IsLetter(c) Then
                While j < n AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse "_@#$".IndexOf(sql(j)) >= 0) : j += 1 : End While
                l.Add(New Tok(If(c = "@"c, TK.Var, TK.Word), sql.Substring(i, j - i)))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso j < n AndAlso Char.IsDigit(sql(j))) Then
                While j < n AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "."c) : j += 1 : End While
                l.Add(New Tok(TK.Num, sql.Substring(i, j - i)))
            Else
                If j < n AndAlso {"<>", "!=", ">=", "<=", "||"}.Contains(sql.Substring(i, 2)) Then j += 1
                l.Add(New Tok(TK.Sym, sql.Substring(i, j - i)))
            End If
            i = j
        End While
        Return l
    End Function

    Function Sig(toks As List(Of Tok)) As List(Of Tok)
        Return toks.Where(Function(t) t.Kind <> TK.Space).ToList()
    End Function

    ''' <summary>Statements of a batch.</summary>
    Function Split(toks As List(Of Tok)) As List(Of List(Of Tok))
        Dim res As New List(Of List(Of Tok)), cur As New List(Of Tok), depth = 0
        For Each t In toks
            If t.Sym("(") Then depth += 1
            If t.Sym(")") Then depth -= 1
            If depth = 0 AndAlso t.Sym(";") Then
                If Sig(cur).Count > 0 Then res.Add(cur)
                cur = New List(Of Tok) : Continue For
            End If
            If depth = 0 AndAlso t.Kind = TK.Word AndAlso StartsStatement(t.U, Sig(cur)) Then
                res.Add(cur) : cur = New List(Of Tok)
            End If
            cur.Add(t)
        Next
        If Sig(cur).Count > 0 Then res.Add(cur)
        Return res
    End Function

    Private Function StartsStatement(w As String, sig As List(Of Tok)) As Boolean
        If sig.Count = 0 Then Return False
        Dim first = sig(0).U, prev = sig.Last().U
        Select Case w
            Case "EXEC", "EXECUTE", "USE", "DECLARE", "RETURN", "INSERT", "UPDATE", "DELETE" : Return True
            Case "SET" : Return Not (first = "UPDATE" AndAlso Not sig.Skip(1).Any(Function(t) t.Kw("SET")))
            Case "SELECT"
                If {"UNION", "ALL", "EXCEPT", "INTERSECT"}.Contains(prev) Then Return False
                Return Not (first = "INSERT" AndAlso Not sig.Any(Function(t) t.Kw("VALUES")))
        End Select
        Return False
    End Function

    ''' <summary>Splits at a symbol (",") outside parentheses.</summary>
    Function SplitTop(toks As List(Of Tok), sep As String) As List(Of List(Of Tok))
        Dim res As New List(Of List(Of Tok)) From {New List(Of Tok)}, depth = 0
        For Each t In toks
            If t.Sym("(") Then depth += 1
            If t.Sym(")") Then depth -= 1
            If depth = 0 AndAlso t.Sym(sep) Then res.Add(New List(Of Tok)) Else res.Last().Add(t)
        Next
        Return res
    End Function

    Function Unquote(s As String) As String
        Return s.Substring(1, s.Length - 2).Replace("''", "'")
    End Function

    Function Lit(s As String) As String
        Return "'" & s.Replace("'", "''") & "'"
    End Function

    Private Function Q(t As Tok) As String
        Return If(t.Kind = TK.QName, """" & t.Text.Replace("""", """""") & """", t.Text)
    End Function

    Private Function NextSig(st As List(Of Tok), i As Integer) As Integer
        For j = i + 1 To st.Count - 1
            If st(j).Kind <> TK.Space Then Return j
        Next
        Return -1
    End Function

    Private Function PrevSig(st As List(Of Tok), i As Integer) As Integer
        For j = i - 1 To 0 Step -1
            If st(j).Kind <> TK.Space Then Return j
        Next
        Return -1
    End Function

    Private Function CloseParen(st As List(Of Tok), open As Integer) As Integer
        Dim depth = 0
        For j = open To st.Count - 1
            If st(j).Sym("(") Then depth += 1
            If st(j).Sym(")") Then depth -= 1 : If depth = 0 Then Return j
        Next
        Throw New SqlError(102, "Incorrect syntax: missing ')'.")
    End Function

    ''' <summary>The statement in SQLite's dialect.</summary>
    Function Rewrite(st As List(Of Tok), eng As Engine) As String
        Dim sb As New StringBuilder, depth = 0, limits As New Dictionary(Of Integer, String)
        Dim first = NextSig(st, -1), i = 0
        While i < st.Count
            Dim t = st(i), nx = NextSig(st, i)
            Select Case t.Kind
                Case TK.Space : sb.Append(" "c)
                Case TK.Str, TK.Var, TK.Num : sb.Append(t.Text)
                Case TK.Sym
                    If t.Text = "(" Then depth += 1
                    If t.Text = ")" Then
                        If limits.ContainsKey(depth) Then sb.Append(" LIMIT " & limits(depth)) : limits.Remove(depth)
                        depth -= 1
                    End If
                    Dim pv = PrevSig(st, i)
                    Dim nearStr = (pv >= 0 AndAlso st(pv).Kind = TK.Str) OrElse (nx >= 0 AndAlso st(nx).Kind = TK.Str)
                    ' Only a "+" that is directly next to a string literal becomes "||". A "+"
                    ' between two string variables or columns stays SQLite addition, which turns
                    ' both sides into numbers, whereas SQL Server joins the two strings.
                    sb.Append(If(t.Text = "+" AndAlso nearStr, "||", t.Text))
                Case Else
                    Dim parts As New List(Of Tok) From {t}, j = i + 1
                    While j < st.Count AndAlso st(j).Sym(".")
                        j += 1
                        If j < st.Count AndAlso (st(j).Kind = TK.Word OrElse st(j).Kind = TK.QName OrElse st(j).Sym("*")) Then
                            parts.Add(st(j)) : j += 1
                        Else
                            parts.Add(Nothing)
                        End If
                    End While
                    If parts.Count >= 3 Then
                        sb.Append(eng.Schema(parts(parts.Count - 3).Text) & "." & Q(parts.Last()))
                        i = j : Continue While
                    ElseIf parts.Count = 2 Then
                        sb.Append(If(t.Kw("dbo"), Q(parts(1)), Q(t) & "." & Q(parts(1))))
                        i = j : Continue While
                    End If
                    Dim isCall = nx >= 0 AndAlso st(nx).Sym("(")
                    If t.Kw("WITH") AndAlso isCall Then
                        Dim c = CloseParen(st, nx)
                        If st.GetRange(nx + 1, c - nx - 1).All(Function(x) x.Kind = TK.Space OrElse x.Sym(",") OrElse (x.Kind = TK.Word AndAlso Hints.Contains(x.U))) Then
                            i = c + 1 : Continue While
                        End If
                        sb.Append(t.Text)
                    ElseIf t.Kw("TOP") Then
                        If isCall Then
                            Dim c = CloseParen(st, nx)
                            limits(depth) = Rewrite(st.GetRange(nx + 1, c - nx - 1), eng) : i = c + 1
                        Else
                            limits(depth) = st(nx).Text : i = nx + 1
                        End If
                        Continue While
                    ElseIf isCall AndAlso (t.Kw("GETDATE") OrElse t.Kw("HOST_NAME")) Then
                        ' GETDATE() becomes local-time text with milliseconds, so comparisons and
                        ' date arithmetic on it follow SQLite's text rules, not SQL Server's
                        ' datetime type.
                        sb.Append(If(t.Kw("GETDATE"), "strftime('%Y-%m-%d %H:%M:%f','now','localtime')", Lit(eng.Host)))
                        i = CloseParen(st, nx) + 1 : Continue While
                    ElseIf isCall AndAlso t.Kw("ISNULL") Then
                        sb.Append("ifnull")
                    ElseIf isCall AndAlso t.Kw("LEN") Then
                        ' SQL Server's LEN does not count trailing spaces, but SQLite's length
                        ' does, so 'ab ' gives 2 there and 3 here.
                        sb.Append("length")
                    ElseIf i = first AndAlso t.Kw("DELETE") AndAlso nx >= 0 AndAlso Not st(nx).Kw("FROM") Then
                        sb.Append("DELETE FROM")
                    Else
                        sb.Append(Q(t))
                    End If
            End Select
            i += 1
        End While
        If limits.ContainsKey(0) Then sb.Append(" LIMIT " & limits(0))
        Return sb.ToString()
    End Function
End Module

''' <summary>State of one batch or procedure call.</summary>
Friend Class Ctx
    Public Vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Public R As Reply, InProc As Boolean, Status As Integer, Returned As Boolean
End Class

''' <summary>One argument of a procedure call.</summary>
Friend Class Arg
    Public Name As String, Value As Object = DBNull.Value, IsOutput As Boolean, IsDefault As Boolean
    Public OutVar As String, OutValue As Object = DBNull.Value, Param As ProcParam
End Class

''' <summary>A client session: its SQLite connection (the current database as main, the others attached).</summary>
Friend Class Engine
    Public Conn As SqliteConnection, Db As String = "", LoginDb As String = "", Host As String = ""
    Private ReadOnly _store As Store
    Private ReadOnly _attached As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private _noCount As Boolean

    Sub New(store As Store)
        _store = store
    End Sub

    Sub Open(name As String)
        Dim canon = _store.Ensure(name)
        Close()
        Conn = New SqliteConnection("Data Source=" & _store.PathOf(canon) & ";Version=3;Journal Mode=Default;")
        Conn.Open()
        Using cmd As New SqliteCommand("PRAGMA busy_timeout=30000", Conn)
            cmd.ExecuteNonQuery()
        End Using
        Db = canon : _attached.Clear()
        For Each k In Store.Known
            If Not k.Equals(Db, StringComparison.OrdinalIgnoreCase) Then Schema(k)
        Next
    End Sub

    Sub Close()
        If Conn IsNot Nothing Then Conn.Dispose() : Conn = Nothing
    End Sub

    ''' <summary>sp_reset_connection: back to the login database, NOCOUNT off.</summary>
    Sub Reset()
        _noCount = False
        ' Only NOCOUNT and the current database are reset. SQL Server's sp_reset_connection also
        ' drops temporary tables and restores the other SET options.
        If Not Db.Equals(LoginDb, StringComparison.OrdinalIgnoreCase) Then Open(LoginDb)
    End Sub

    ''' <summary>SQLite schema name of a database (ATTACHed on first use).</summary>
    Function Schema(name As String) As String
        Dim canon = _store.Ensure(name)
        If canon.Equals(Db, StringComparison.OrdinalIgnoreCase) Then Return "main"
        ' SQLite allows only a limited number of attached databases, 10 by default, while SQL
        ' Server names other databases without such a limit.
        If _attached.Add(canon) Then
            Using cmd As New SqliteCommand("ATTACH DATABASE @f AS """ & canon & """", Conn)
                cmd.Parameters.AddWithValue("@f", _store.PathOf(canon))
                cmd.ExecuteNonQuery()
            End Using
        End If
        Return """" & canon & """"
    End Function

    Sub RunBatch(sql As String, vars As Dictionary(Of String, Object), r As Reply, inProc As Boolean)
        Dim ctx As New Ctx With {.Vars = vars, .R = r, .InProc = inProc}
        For Each st In TSql.Split(TSql.Lex(sql))
            If ctx.Returned Then Exit For
            RunStmt(st, ctx)
        Next
    End Sub

    ''' <summary>One RPC request: sp_executesql, sp_reset_connection or a procedure of procs/.</summary>
    Sub RunRpc(name As String, ps As List(Of RpcParam), r As Reply)
        Dim proc = TSql.Sig(TSql.Lex(name)).Where(Function(t) t.Kind = TK.Word OrElse t.Kind = TK.QName).Last().Text
        If proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Dim vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            ' The second argument of sp_executesql, the parameter declaration list, is skipped.
            ' Values keep the types the client sent rather than being converted to the declared
            ' types.
            For i = 2 To ps.Count - 1
                vars(ps(i).Name) = ps(i).Value
            Next
            RunBatch(Conv.ToText(ps(0).Value), vars, r, True)
            r.ReturnStatus(0)
            For i = 2 To ps.Count - 1
                If ps(i).IsOutput Then r.ReturnValue(i, ps(i), vars(ps(i).Name))
            Next
        ElseIf proc.Equals("sp_reset_connection", StringComparison.OrdinalIgnoreCase) Then
            Reset()
        Else
            Dim args = ps.Select(Function(p) New Arg With {.Name = p.Name, .Value = p.Value, .IsOutput = p.IsOutput}).ToList()
            r.ReturnStatus(CallProc(proc, args, New Ctx With {.R = r}))
            For i = 0 To ps.Count - 1
                If ps(i).IsOutput Then r.ReturnValue(i, ps(i), args(i).OutValue)
            Next
        End If
        r.DoneProc()
    End Sub

    Private Sub RunStmt(st As List(Of Tok), ctx As Ctx)
        Dim sg = TSql.Sig(st)
        If sg.Count = 0 Then Return
        Try
            Select Case If(sg(0).Kind = TK.Word, sg(0).U, "")
                Case "SET"
                    If sg.Count >= 3 AndAlso sg(1).Kind = TK.Var AndAlso sg(2).Sym("=") Then
                        ctx.Vars(sg(1).Text) = Eval(After(st, sg(2)), ctx)
                    ElseIf sg.Count >= 3 AndAlso sg(1).Kw("NOCOUNT") Then
                        _noCount = sg(2).Kw("ON")
                    End If
                Case "DECLARE"
                    For Each part In TSql.SplitTop(After(st, sg(0)), ",")
                        Dim ps = TSql.Sig(part), eq = ps.FirstOrDefault(Function(t) t.Sym("="))
                        ' The declared type is never applied. The variable holds whatever value
                        ' its initializer gives, or NULL, whereas SQL Server converts the value to
                        ' the declared type.
                        If ps.Count > 0 Then ctx.Vars(ps(0).Text) = If(eq Is Nothing, DBNull.Value, Eval(After(part, eq), ctx))
                    Next
                Case "USE"
                    Dim old = Db
                    Open(sg(1).Text)
                    ctx.R.EnvChange(1, Db, old) : ctx.R.StmtDone(ctx.InProc, -1, False)
                Case "EXEC", "EXECUTE" : ExecStmt(st, sg, ctx)
                Case "RETURN"
                    ctx.Status = If(sg.Count > 1, CInt(Convert.ToDouble(Eval(After(st, sg(0)), ctx), CultureInfo.InvariantCulture)), 0)
                    ctx.Returned = True
                Case "IF", "WHILE", "BEGIN", "GOTO"
                    ' SQL Server runs control-flow statements, including BEGIN TRANSACTION, but
                    ' here they fail with error 156.
                    Throw New SqlError(156, "The stand-in does not run " & sg(0).U & " statements.")
                Case Else : RunSql(st, ctx)
            End Select
        Catch ex As SqliteException
            Dim m = Regex.Match(ex.Message, "no such (table|column): (\S+)")
            If m.Success AndAlso m.Groups(1).Value = "table" Then Throw New SqlError(208, "Invalid object name '" & m.Groups(2).Value & "'.")
            If m.Success Then Throw New SqlError(207, "Invalid column name '" & m.Groups(2).Value & "'.")
            ' Any other SQLite failure is reported as error 50000 with SQLite's message, not as
            ' the specific number SQL Server would raise.
            Throw New SqlError(50000, ex.Message.Replace("SQLite error" & vbLf, "SQLite: ").Trim())
        End Try
    End Sub

    Private Shared Function After(st As List(Of Tok), t As Tok) As List(Of Tok)
        Return st.Skip(st.IndexOf(t) + 1).ToList()
    End Function

    Private Sub Bind(cmd As SqliteCommand, toks As List(Of Tok), ctx As Ctx)
        For Each name In toks.Where(Function(t) t.Kind = TK.Var).Select(Function(t) t.Text).Distinct()
            Dim v As Object = Nothing
            If Not ctx.Vars.TryGetValue(name, v) Then Throw New SqlError(137, "Must declare the scalar variable """ & name & """.")
            cmd.Parameters.AddWithValue(name, Conv.ToLite(v))
        Next
    End Sub

    Private Sub RunSql(st As List(Of Tok), ctx As Ctx)
        Using cmd As New SqliteCommand(TSql.Rewrite(st, Me), Conn)
            Bind(cmd, st, ctx)
            Using rd = cmd.ExecuteReader()
                If rd.FieldCount = 0 Then
                    ctx.R.StmtDone(ctx.InProc, If(_noCount, -1, rd.RecordsAffected), False)
                    Return
                End If
                Dim rs As New ResultSet, n = rd.FieldCount
                Dim decl = Enumerable.Range(0, n).Select(Function(i) rd.GetDataTypeName(i)).ToList()
                Dim types = Enumerable.Range(0, n).Select(Function(i) rd.GetFieldType(i)).ToList()
                For i = 0 To n - 1 : rs.Names.Add(rd.GetName(i)) : Next
                While rd.Read()
                    Dim row(n - 1) As Object
                    For i = 0 To n - 1 : row(i) = SafeGet(rd, i) : Next
                    rs.Rows.Add(row)
                End While
                For i = 0 To n - 1 : Conv.SetKind(rs, i, If(decl(i), ""), types(i)) : Next
                ctx.R.Result(rs, ctx.InProc, _noCount)
            End Using
        End Using
    End Sub

    ''' <summary>A value that Mono.Data.Sqlite cannot read as its declared type (e.g. '' in a datetime column) reads as NULL.</summary>
    Private Shared Function SafeGet(rd As SqliteDataReader, i As Integer) As Object
        Try
            Return rd.GetValue(i)
        Catch ex As FormatException
            Return DBNull.Value
        End Try
    End Function

    ''' <summary>A scalar expression, evaluated by SQLite.</summary>
    Private Function Eval(toks As List(Of Tok), ctx As Ctx) As Object
        Dim sg = TSql.Sig(toks)
        If sg.Count = 1 AndAlso sg(0).Kind = TK.Str Then Return TSql.Unquote(sg(0).Text)
        If sg.Count = 1 AndAlso sg(0).Kw("NULL") Then Return DBNull.Value
        Using cmd As New SqliteCommand("SELECT " & TSql.Rewrite(toks, Me), Conn)
            Bind(cmd, toks, ctx)
            Using rd = cmd.ExecuteReader()
                Return If(rd.Read(), SafeGet(rd, 0), DBNull.Value)
            End Using
        End Using
    End Function

    ''' <summary>EXEC [@ret =] [db.][dbo.]name [[@p =] value [OUTPUT]], ...</summary>
    Private Sub ExecStmt(st As List(Of Tok), sg As List(Of Tok), ctx As Ctx)
        Dim retVar As String = Nothing, k = 1
        If sg.Count > 2 AndAlso sg(1).Kind = TK.Var AndAlso sg(2).Sym("=") Then retVar = sg(1).Text : k = 3
        Dim j = st.IndexOf(sg(k)), proc = ""
        While j < st.Count AndAlso (st(j).Kind = TK.Word OrElse st(j).Kind = TK.QName OrElse st(j).Sym("."))
            If Not st(j).Sym(".") Then proc = st(j).Text
            j += 1
        End While
        Dim args As New List(Of Arg)
        For Each part In TSql.SplitTop(st.Skip(j).ToList(), ",")
            Dim ps = TSql.Sig(part)
            If ps.Count = 0 Then Continue For
            Dim a As New Arg, vt = part
            If ps.Count >= 2 AndAlso ps(0).Kind = TK.Var AndAlso ps(1).Sym("=") Then a.Name = ps(0).Text : vt = After(part, ps(1))
            Dim vs = TSql.Sig(vt)
            If vs.Count > 1 AndAlso (vs.Last().Kw("OUTPUT") OrElse vs.Last().Kw("OUT")) Then
                a.IsOutput = True : vt = vt.Take(vt.IndexOf(vs.Last())).ToList() : vs.RemoveAt(vs.Count - 1)
            End If
            If vs.Count = 1 AndAlso vs(0).Kw("DEFAULT") Then
                a.IsDefault = True
            ElseIf vs.Count = 1 AndAlso vs(0).Kind = TK.Var Then
                If Not ctx.Vars.TryGetValue(vs(0).Text, a.Value) Then Throw New SqlError(137, "Must declare the scalar variable """ & vs(0).Text & """.")
                a.OutVar = vs(0).Text
            Else
                a.Value = Eval(vt, ctx)
            End If
            args.Add(a)
        Next
        Dim status = CallProc(proc, args, ctx)
        For Each a In args
            If a.IsOutput AndAlso a.OutVar IsNot Nothing Then ctx.Vars(a.OutVar) = a.OutValue
        Next
        If retVar IsNot Nothing Then ctx.Vars(retVar) = CLng(status)
        ctx.R.ReturnStatus(status) : ctx.R.DoneProc()
    End Sub

    ''' <summary>Runs a procedure of procs/ with its parameters bound; returns its RETURN status.</summary>
    Private Function CallProc(name As String, args As List(Of Arg), outer As Ctx) As Integer
        Dim def = _store.Proc(name)
        If def Is Nothing Then Throw New SqlError(2812, "Could not find stored procedure '" & name & "'.")
        Dim pc As New Ctx With {.R = outer.R, .InProc = True}, pos = 0
        For Each a In args
            Dim p As ProcParam
            If String.IsNullOrEmpty(a.Name) Then
                If pos >= def.Params.Count Then Throw New SqlError(8144, "Procedure or function " & def.Name & " has too many arguments specified.")
                p = def.Params(pos) : pos += 1
            Else
                p = def.Params.FirstOrDefault(Function(x) x.Name.Equals(a.Name, StringComparison.OrdinalIgnoreCase))
                If p Is Nothing Then Throw New SqlError(8145, a.Name & " is not a parameter for procedure " & def.Name & ".")
            End If
            If a.IsOutput AndAlso Not p.IsOutput Then Throw New SqlError(8162, "The formal parameter """ & p.Name & """ was not declared as an OUTPUT parameter, but the actual parameter passed in requested output.")
            a.Param = p
            pc.Vars(p.Name) = Conv.Coerce(If(a.IsDefault, p.DefaultValue, a.Value), p.Type)
        Next
        For Each p In def.Params
            If pc.Vars.ContainsKey(p.Name) Then Continue For
            If Not p.HasDefault Then Throw New SqlError(201, "Procedure or function '" & def.Name & "' expects parameter '" & p.Name & "', which was not supplied.")
            pc.Vars(p.Name) = Conv.Coerce(p.DefaultValue, p.Type)
        Next
        Try
            For Each st In def.Body
                If pc.Returned Then Exit For
                RunStmt(st, pc)
            Next
        Catch ex As SqlError
            If ex.Proc = "" Then ex.Proc = def.Name
            Throw
        End Try
        For Each a In args
            If a.IsOutput Then a.OutValue = pc.Vars(a.Param.Name)
        Next
        Return pc.Status
    End Function
End Class
