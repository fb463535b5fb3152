' SQL Server stand-in (stub): the query engine of the SQL Server replacement in this folder. It stands in for SQL
' Server itself: the T-SQL the project sends is run statement by statement, each translated to SQLite and executed
' on one in-memory SQLite database (Microsoft.Data.Sqlite) that is loaded from the database script at start;
' the script's functions and stored procedures run their T-SQL bodies on each call.
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>Outcome of one statement: a result set (Names not Nothing) and/or a row count for a DONE token.</summary>
Public Class StmtResult
    Public Names As List(Of String), Types As List(Of String), Rows As New List(Of Object())
    Public Cmd As Integer, Count As Long = -1
End Class

''' <summary>State of one batch (or function call): variables, @@ROWCOUNT, results, RETURN value.</summary>
Public Class Ctx
    Public Vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Public RowCount As Long, User As String = "sa", Ret As Object, Returned As Boolean
    Public Out As New List(Of StmtResult)
End Class

''' <summary>A stored procedure: its parameters (name, of a text type, default expression or Nothing) and body.</summary>
Public Class Proc
    Public Name As String, Body As List(Of Stmt), Pars As New List(Of (Name As String, Text As Boolean, Def As List(Of Tok)))
End Class

Public Class Engine
    Public Const DateFmt As String = "yyyy-MM-dd HH:mm:ss.fff"
    Private ReadOnly Db As New SqliteConnection("Data Source=:memory:")
    Private ReadOnly TextCols As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly NumCols As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Texty As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"char", "nchar", "varchar", "nvarchar", "text", "ntext", "uniqueidentifier", "sysname", "xml"}
    Private ReadOnly StrFns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"LTRIM", "RTRIM", "UPPER", "LOWER", "tsql_left", "tsql_right", "SUBSTRING", "REPLACE", "CHAR", "NCHAR", "REPLICATE"}
    Private ReadOnly Procs As New Dictionary(Of String, Proc)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly NotAliases As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"END", "NULL", "AND", "OR", "NOT", "THEN", "ELSE", "DESC", "ASC"}

    Public Sub New()
        Db.Open()
        ' GETDATE here yields text in the yyyy-MM-dd HH:mm:ss.fff form, not a datetime value as in
        ' SQL Server, so SQLite compares and sorts such dates as strings.
        Db.CreateFunction("getdate", Function() Now.ToString(DateFmt, CultureInfo.InvariantCulture))
        Db.CreateFunction("len", Function(s As Object) If(IsNull(s), Nothing, CObj(Str(s).TrimEnd(" "c).Length)))
        ' A negative length is clamped to 0 and gives an empty string here, while SQL Server's
        ' LEFT and RIGHT raise an invalid length error.
        Db.CreateFunction("tsql_left", Function(s As Object, n As Object) If(IsNull(s) OrElse IsNull(n), Nothing, CObj(Str(s).Substring(0, Math.Clamp(CInt(n), 0, Str(s).Length)))))
        Db.CreateFunction("tsql_right", Function(s As Object, n As Object) If(IsNull(s) OrElse IsNull(n), Nothing, CObj(Str(s).Substring(Str(s).Length - Math.Clamp(CInt(n), 0, Str(s).Length)))))
        Db.CreateFunction("hashbytes", Function(alg As Object, v As Object) HashBytes(Str(alg), v))
    End Sub

    Private Shared Function IsNull(v As Object) As Boolean
        Return v Is Nothing OrElse TypeOf v Is DBNull
    End Function

    Private Shared Function Str(v As Object) As String
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>HASHBYTES: an nvarchar value is hashed as its UTF-16 bytes, as SQL Server does.</summary>
    Private Shared Function HashBytes(alg As String, v As Object) As Object
        If IsNull(v) Then Return Nothing
        ' Every non-binary value is hashed as UTF-16, including values from varchar columns. SQL
        ' Server hashes varchar values in their single-byte code page, so those digests differ
        ' from SQL Server's.
        Dim b = If(TypeOf v Is Byte(), DirectCast(v, Byte()), Encoding.Unicode.GetBytes(Str(v)))
        ' Only these four names are accepted. SQL Server also takes MD2, MD4 and SHA, which raise
        ' error 8153 here.
        Select Case alg.ToUpperInvariant()
            Case "MD5" : Return MD5.HashData(b)
            Case "SHA1" : Return SHA1.HashData(b)
            Case "SHA2_256" : Return SHA256.HashData(b)
            Case "SHA2_512" : Return SHA512.HashData(b)
        End Select
        Throw New SqlError(8153, "Invalid algorithm '" & alg & "' for HASHBYTES.")
    End Function

    ''' <summary>Runs a database script split into batches on GO lines, as sqlcmd does. Returns the number of failed batches.</summary>
    Public Function LoadScript(path As String) As Integer
        Dim errs = 0, n = 0
        ' Only a bare GO line splits batches. A sqlcmd GO followed by a repeat count does not
        ' match and stays inside the batch text.
        For Each batch In Regex.Split(File.ReadAllText(path), "^[ \t]*GO[ \t]*\r?$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            n += 1
            Try
                Run(batch, New Ctx())
            Catch e As Exception
                errs += 1 : Console.Error.WriteLine("script batch " & n & ": " & e.Message)
            End Try
        Next
        Return errs
    End Function

    ''' <summary>Executes one T-SQL batch; results are added to c.Out. Errors are thrown as SqlError.</summary>
    Public Sub Run(sql As String, c As Ctx)
        Dim t = Lex(sql), p = 0
        ExecList(ParseBlock(t, p, Nothing), c)
    End Sub

    Private Sub ExecList(l As List(Of Stmt), c As Ctx)
        For Each s In l
            If c.Returned Then Exit Sub
            ExecStmt(s, c)
        Next
    End Sub

    Private Sub ExecStmt(s As Stmt, c As Ctx)
        Select Case s.Kind
            Case "BLOCK" : ExecList(s.A, c)
            Case "TRY"
                Dim failed = False
                Try
                    ExecList(s.A, c)
                Catch e As SqlError
                    failed = True
                End Try
                If failed Then c.RowCount = 0 : ExecList(s.B, c)
            Case "IF"
                Dim cond = Lex("CASE WHEN") : cond.AddRange(s.Toks) : cond.AddRange(Lex("THEN 1 ELSE 0 END"))
                If Convert.ToInt64(Eval(cond, c)) = 1 Then
                    ExecList(s.A, c)
                ElseIf s.B IsNot Nothing Then
                    ExecList(s.B, c)
                End If
            Case "EXEC"
                Dim t = StripDbo(s.Toks), pr = FindProc(If(t.Count > 1, t(1).T, "")), args As New List(Of KeyValuePair(Of String, Object))
                For Each a In SplitTop(t, 2, t.Count)
                    Dim named = a.Count > 2 AndAlso a(0).K = "V"c AndAlso a(1).P("=")
                    args.Add(New KeyValuePair(Of String, Object)(If(named, a(0).T, Nothing), Eval(a.GetRange(If(named, 2, 0), a.Count - If(named, 2, 0)), c)))
                Next
                CallProc(pr, args, c)
            Case "DECLARE"
                For Each d In SplitTop(s.Toks, 1, s.Toks.Count)
                    If d.Count = 0 OrElse d(0).K <> "V"c Then Throw New SqlError(102, "Incorrect syntax near 'DECLARE'.")
                    Dim eq = d.FindIndex(Function(x) x.P("="))
                    c.Vars(d(0).T) = If(eq > 0, Eval(d.GetRange(eq + 1, d.Count - eq - 1), c), Nothing)
                Next
            Case "SET"
                ' Any other SET form, such as SET NOCOUNT ON, is ignored, so row counts are still
                ' reported. A variable assignment also leaves @@ROWCOUNT unchanged, whereas SQL
                ' Server sets it to 1.
                If s.Toks.Count > 2 AndAlso s.Toks(1).K = "V"c AndAlso s.Toks(2).P("=") Then c.Vars(s.Toks(1).T) = Eval(s.Toks.GetRange(3, s.Toks.Count - 3), c)
            Case "RETURN"
                If s.Toks.Count > 1 Then c.Ret = Eval(s.Toks.GetRange(1, s.Toks.Count - 1), c)
                c.Returned = True
            Case "CREATE" : If s.Toks(1).W("FUNCTION") Then CreateFunction(StripDbo(s.Toks)) Else CreateProcedure(StripDbo(s.Toks))
            Case "SQL" : RunSql(s.Toks, c)
        End Select
    End Sub

    ''' <summary>Value of a scalar expression.</summary>
    Private Function Eval(expr As List(Of Tok), c As Ctx) As Object
        Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim t = Lex("SELECT")
        t.AddRange(expr)
        Using cmd = MakeCmd(Translate(t, c, used), used, c)
            Dim v = Exec(Function() cmd.ExecuteScalar())
            Return If(IsNull(v), Nothing, v)
        End Using
    End Function

    Private Function MakeCmd(sql As String, used As HashSet(Of String), c As Ctx) As SqliteCommand
        Dim cmd = Db.CreateCommand()
        cmd.CommandText = sql
        For Each v In used
            If Not c.Vars.ContainsKey(v) Then Throw New SqlError(137, "Must declare the scalar variable """ & v & """.")
            Dim val = c.Vars(v)
            ' Decimal variables are passed as Double, so exact decimal values can lose precision,
            ' unlike SQL Server's decimal arithmetic.
            If TypeOf val Is Decimal Then val = CDbl(val)
            cmd.Parameters.AddWithValue(v, If(val, DBNull.Value))
        Next
        Return cmd
    End Function

    ''' <summary>Runs a SQLite call and turns its errors into the SQL Server errors the client expects.</summary>
    Private Shared Function Exec(Of T)(f As Func(Of T)) As T
        Try
            Return f()
        Catch e As SqliteException
            Dim m = e.Message, g = Function(p As String) Regex.Match(m, p & "\s*([^'\s]+)").Groups(1).Value
            If m.Contains("UNIQUE constraint failed") Then Throw New SqlError(2627, "Violation of UNIQUE KEY constraint. Cannot insert duplicate key (" & g("failed:") & ").")
            If m.Contains("NOT NULL constraint failed") Then Throw New SqlError(515, "Cannot insert the value NULL into column '" & g("failed:") & "'; column does not allow nulls.")
            If m.Contains("no such table") Then Throw New SqlError(208, "Invalid object name '" & g("table:") & "'.")
            If m.Contains("no such column") Then Throw New SqlError(207, "Invalid column name '" & g("column:") & "'.")
            If m.Contains("no such function") Then Throw New SqlError(195, "'" & g("function:") & "' is not a recognized built-in function name.")
            If m.Contains("syntax error") Then Throw New SqlError(102, "Incorrect syntax near '" & Regex.Match(m, "near ""([^""]*)""").Groups(1).Value & "'.")
            Throw New SqlError(50000, m)
        End Try
    End Function

    Private Sub RunSql(toks As List(Of Tok), c As Ctx)
        Dim t = StripDbo(toks), head = If(t(0).P("("), "SELECT", t(0).T.ToUpperInvariant())
        Select Case head
            Case "CREATE"
                If t.Count > 2 AndAlso t(1).W("TABLE") Then CreateTable(t) : Return
            Case "ALTER", "DROP", "TRUNCATE"
                Throw New SqlError(50000, head & " is not supported by the stand-in; write keys and defaults inside CREATE TABLE.")
        End Select
        Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase), sql = Translate(t, c, used)
        Using cmd = MakeCmd(sql, used, c)
            If head = "SELECT" OrElse head = "WITH" Then
                Dim r As New StmtResult With {.Cmd = &HC1, .Names = New List(Of String), .Types = New List(Of String)}
                Using rd = Exec(Function() cmd.ExecuteReader())
                    Dim has = Exec(Function() rd.Read())
                    For i = 0 To rd.FieldCount - 1
                        Dim nm = rd.GetName(i), ty = ""
                        r.Names.Add(If(nm = "__c" OrElse nm.Contains("("c) OrElse nm.Contains("'"c), "", nm))
                        Try
                            ty = rd.GetDataTypeName(i)
                        Catch ex As Exception
                        End Try
                        r.Types.Add(If(ty = "INTEGER" OrElse ty = "REAL" OrElse ty = "TEXT" OrElse ty = "BLOB", "", ty))
                    Next
                    While has
                        Dim row(rd.FieldCount - 1) As Object
                        rd.GetValues(row)
                        r.Rows.Add(row)
                        has = Exec(Function() rd.Read())
                    End While
                End Using
                r.Count = r.Rows.Count : c.RowCount = r.Count : c.Out.Add(r)
            Else
                Dim n = Exec(Function() cmd.ExecuteNonQuery())
                Dim code = If(head = "INSERT", &HC3, If(head = "UPDATE", &HC5, If(head = "DELETE", &HC4, 0)))
                If code <> 0 Then c.RowCount = n : c.Out.Add(New StmtResult With {.Cmd = code, .Count = n})
            End If
        End Using
    End Sub

    ''' <summary>CREATE TABLE: T-SQL column types kept as declared types, text columns compare without case,
    ''' IDENTITY becomes an AUTOINCREMENT key starting at its seed, table-level foreign keys and checks are left out.</summary>
    Private Sub CreateTable(t As List(Of Tok))
        Dim po = t.FindIndex(Function(x) x.P("("))
        Dim name = t(po - 1).T, items As New List(Of String), idCol As String = Nothing, seed = 1L
        Dim parts = SplitTop(t, po + 1, Match(t, po))
        For Each it In parts
            If it(0).W("CONSTRAINT") Then it = it.GetRange(2, it.Count - 2)
            If it(0).W("FOREIGN") OrElse it(0).W("CHECK") Then Continue For
            If it(0).W("PRIMARY") OrElse it(0).W("UNIQUE") Then
                Dim kc = Cols(it)
                If it(0).W("PRIMARY") AndAlso kc.Count = 1 AndAlso String.Equals(kc(0), idCol, StringComparison.OrdinalIgnoreCase) Then Continue For
                items.Add(If(it(0).W("PRIMARY") AndAlso idCol Is Nothing, "PRIMARY KEY (", "UNIQUE (") & String.Join(", ", kc.Select(Function(x) """" & x & """")) & ")")
                Continue For
            End If
            Dim col = it(0).T, ty = it(1).T.ToLowerInvariant(), sb As New StringBuilder(), k = 2
            If Texty.Contains(ty) Then TextCols.Add(col) Else NumCols.Add(col)
            If k < it.Count AndAlso it(k).P("(") Then k = Match(it, k) + 1
            ' SQLite's NOCASE folds only ASCII letters, so 'É' and 'é' still compare unequal. SQL
            ' Server's case-insensitive collations treat them as equal.
            sb.Append("""" & col & """ " & ty & If(Texty.Contains(ty), " COLLATE NOCASE", ""))
            While k < it.Count
                Dim w = it(k).T.ToUpperInvariant()
                Select Case w
                    Case "IDENTITY"
                        idCol = col
                        ' Only the seed is read. An increment in IDENTITY(seed, increment) is
                        ' ignored, and AUTOINCREMENT always steps by one.
                        If k + 1 < it.Count AndAlso it(k + 1).P("(") Then seed = CLng(String.Concat(SplitTop(it, k + 2, Match(it, k + 1))(0).Select(Function(x) x.T))) : k = Match(it, k + 1)
                    Case "NOT" : sb.Append(" NOT NULL") : k += 1
                    Case "PRIMARY" : sb.Append(" PRIMARY KEY") : k += 1
                    Case "UNIQUE" : sb.Append(" UNIQUE")
                    Case "CONSTRAINT", "COLLATE" : k += 1
                    Case "DEFAULT"
                        Dim e = k + 1
                        If it(e).P("(") Then
                            e = Match(it, e)
                        ElseIf e + 1 < it.Count AndAlso it(e + 1).P("(") Then
                            e = Match(it, e + 1)
                        ElseIf it(e).P("-") Then
                            e += 1
                        End If
                        sb.Append(" DEFAULT (" & Translate(it.GetRange(k + 1, e - k), New Ctx(), Nothing) & ")") : k = e
                End Select
                k += 1
            End While
            ' The IDENTITY column always becomes INTEGER PRIMARY KEY here, whatever its declared
            ' type. SQL Server makes an identity column a key only when it is declared as one.
            items.Add(If(col = idCol, """" & col & """ INTEGER PRIMARY KEY AUTOINCREMENT", sb.ToString()))
        Next
        Using cmd = Db.CreateCommand()
            cmd.CommandText = "CREATE TABLE """ & name & """ (" & String.Join(", ", items) & ")"
            Exec(Function() cmd.ExecuteNonQuery())
            If idCol IsNot Nothing AndAlso seed <> 1 Then
                cmd.CommandText = "INSERT INTO sqlite_sequence (name, seq) VALUES ('" & name.Replace("'", "''") & "', " & (seed - 1) & ")"
                cmd.ExecuteNonQuery()
            End If
        End Using
    End Sub

    ''' <summary>Column names of the first parenthesised list in a key or index definition.</summary>
    Private Shared Function Cols(it As List(Of Tok)) As List(Of String)
        Dim po = it.FindIndex(Function(x) x.P("("))
        Return SplitTop(it, po + 1, Match(it, po)).Select(Function(x) x(0).T).ToList()
    End Function

    ''' <summary>CREATE FUNCTION name(@a type, ...) RETURNS type AS BEGIN ... RETURN expr END: the body runs on each call.</summary>
    Private Sub CreateFunction(t As List(Of Tok))
        Dim po = t.FindIndex(Function(x) x.P("(")), pc = Match(t, po), a = FindTop(t, pc + 1, "AS"), p = a + 1
        If a < 0 OrElse t(pc + 2).W("TABLE") Then Throw New SqlError(50000, "Only scalar functions are supported by the stand-in.")
        Dim names = SplitTop(t, po + 1, pc).Select(Function(x) x(0).T).ToArray()
        Dim body = ParseBlock(t, p, Nothing)
        Db.CreateFunction(t(po - 1).T, Function(args As Object()) CallFunction(names, body, args))
    End Sub

    Private Function CallFunction(names As String(), body As List(Of Stmt), args As Object()) As Object
        Dim c As New Ctx()
        For i = 0 To names.Length - 1
            ' Arguments keep their SQLite values, and the declared parameter types are not
            ' applied. SQL Server converts each argument to its parameter's type.
            c.Vars(names(i)) = If(i < args.Length AndAlso Not IsNull(args(i)), args(i), Nothing)
        Next
        ExecList(body, c)
        Return c.Ret
    End Function

    ''' <summary>CREATE PROC[EDURE] name [(]@a type [= default] [OUTPUT], ...[)] AS body: kept by name; its body runs on each EXEC.</summary>
    Private Sub CreateProcedure(t As List(Of Tok))
        Dim a = FindTop(t, 3, "AS"), p = a + 1, b = 3, pr As New Proc With {.Name = t(2).T}
        If a < 0 Then Throw New SqlError(156, "Incorrect syntax near the keyword 'PROCEDURE'.")
        If Procs.ContainsKey(pr.Name) Then Throw New SqlError(2714, "There is already an object named '" & pr.Name & "' in the database.")
        If t(3).P("(") AndAlso Match(t, 3) = a - 1 Then b = 4 : a -= 1
        For Each it In SplitTop(t, b, a)
            Dim eq = it.FindIndex(Function(x) x.P("=")), def = If(eq > 0, it.Skip(eq + 1).TakeWhile(Function(x) Not x.W("OUTPUT") AndAlso Not x.W("OUT")).ToList(), Nothing)
            ' The OUTPUT marker is dropped, so a procedure's output parameters are never written
            ' back to the caller's variables, unlike in SQL Server.
            pr.Pars.Add((it(0).T, Texty.Contains(it(1).T), def))
        Next
        pr.Body = ParseBlock(t, p, Nothing)
        Procs(pr.Name) = pr
    End Sub

    Public Function FindProc(name As String) As Proc
        Dim pr As Proc = Nothing
        If Not Procs.TryGetValue(name, pr) Then Throw New SqlError(2812, "Could not find stored procedure '" & name & "'.")
        Return pr
    End Function

    ''' <summary>Runs a stored procedure: the arguments (by position, or by name when Key is set) are bound to its
    ''' parameters as values, missing ones take their defaults; its results and RETURN value go to the caller.</summary>
    Public Sub CallProc(pr As Proc, args As List(Of KeyValuePair(Of String, Object)), c As Ctx)
        Dim pc As New Ctx With {.User = c.User, .Out = c.Out}
        For i = 0 To args.Count - 1
            Dim k = If(args(i).Key, If(i < pr.Pars.Count, pr.Pars(i).Name, ""))
            ' An unknown named argument also gets error 8144 here. SQL Server reports error 8145
            ' instead, saying the name is not a parameter of the procedure.
            If Not pr.Pars.Any(Function(x) x.Name.Equals(k, StringComparison.OrdinalIgnoreCase)) Then Throw New SqlError(8144, "Procedure or function " & pr.Name & " has too many arguments specified.")
            pc.Vars(k) = args(i).Value
        Next
        For Each x In pr.Pars
            If pc.Vars.ContainsKey(x.Name) Then
                If x.Text AndAlso pc.Vars(x.Name) IsNot Nothing Then pc.Vars(x.Name) = Str(pc.Vars(x.Name))
            ElseIf x.Def IsNot Nothing Then
                pc.Vars(x.Name) = Eval(x.Def, New Ctx())
            Else
                Throw New SqlError(201, "Procedure or function '" & pr.Name & "' expects parameter '" & x.Name & "', which was not supplied.")
            End If
        Next
        ExecList(pr.Body, pc)
        c.RowCount = pc.RowCount : c.Ret = If(pc.Ret, 0L)
    End Sub

    ' ---------------- translation of one statement or expression to SQLite ----------------

    Private Shared Function StripDbo(toks As List(Of Tok)) As List(Of Tok)
        Dim t As New List(Of Tok)
        For i = 0 To toks.Count - 1
            If toks(i).IsName AndAlso toks(i).T.Equals("dbo", StringComparison.OrdinalIgnoreCase) AndAlso i + 2 < toks.Count AndAlso toks(i + 1).P(".") AndAlso toks(i + 2).IsName Then
                i += 1
            Else
                t.Add(toks(i))
            End If
        Next
        Return t
    End Function

    Private Function Translate(toks As List(Of Tok), c As Ctx, used As HashSet(Of String)) As String
        Dim t = StripDbo(toks)
        Rewrite(t, c)
        Top(t)
        Concat(t, c)
        Aliases(t)
        ParenUnion(t)
        UpdateFrom(t)
        Dim sb As New StringBuilder()
        For Each k In t
            Select Case k.K
                Case "Q"c : sb.Append("""" & k.T.Replace("""", """""") & """")
                Case "S"c : sb.Append("'" & DateNorm(k.T).Replace("'", "''") & "'")
                Case "V"c : sb.Append(k.T) : used?.Add(k.T)
                Case Else : sb.Append(k.T)
            End Select
            sb.Append(" ")
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Dates written as SQL Server reads them ('15 Jan 2026', '2026-01-15T10:00:00.000') become the stored form.</summary>
    Private Shared Function DateNorm(s As String) As String
        Dim d As DateTime
        If s.Length < 10 OrElse s.Length > 23 OrElse Not Char.IsDigit(s(0)) Then Return s
        ' Any string literal in these formats is rewritten, not just literals used as dates. For
        ' example, inserting '15 Jan 2026' into a varchar column stores '2026-01-15 00:00:00.000'
        ' here, while SQL Server keeps the text as written.
        If DateTime.TryParseExact(s, {"d MMM yyyy", "d MMM yyyy hh:mm tt", "d MMM yyyy h:mm tt", "d MMM yyyy HH:mm", "yyyy-MM-ddTHH:mm:ss.fff", "yyyy-MM-ddTHH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d.ToString(DateFmt, CultureInfo.InvariantCulture)
        Return s
    End Function

    ''' <summary>Function and variable names that differ between T-SQL and SQLite.</summary>
    Private Sub Rewrite(t As List(Of Tok), c As Ctx)
        For i = t.Count - 1 To 0 Step -1
            Dim k = t(i), call_ = i + 1 < t.Count AndAlso t(i + 1).P("(")
            If k.W("ISNULL") Then
                k = New Tok("W"c, "IFNULL")
            ElseIf (k.W("SCOPE_IDENTITY") AndAlso call_) OrElse (k.K = "V"c AndAlso k.T.Equals("@@IDENTITY", StringComparison.OrdinalIgnoreCase)) Then
                ' With no insert yet on the connection, last_insert_rowid gives 0, where SQL
                ' Server's SCOPE_IDENTITY and @@IDENTITY give NULL. Both also read the same value
                ' here, while in SQL Server they can differ.
                k = New Tok("W"c, "last_insert_rowid") : If Not call_ Then t.InsertRange(i + 1, Lex("()"))
            ElseIf k.K = "V"c AndAlso k.T.Equals("@@ROWCOUNT", StringComparison.OrdinalIgnoreCase) Then
                k = New Tok("N"c, c.RowCount.ToString(CultureInfo.InvariantCulture))
            ElseIf (k.W("LEFT") OrElse k.W("RIGHT")) AndAlso call_ Then
                k = New Tok("W"c, "tsql_" & k.T.ToLowerInvariant())
            ElseIf k.W("SYSTEM_USER") OrElse k.W("CURRENT_USER") OrElse k.W("SESSION_USER") Then
                k = New Tok("S"c, c.User)
            ElseIf (k.W("ORIGINAL_LOGIN") OrElse k.W("SUSER_SNAME")) AndAlso call_ AndAlso i + 2 < t.Count AndAlso t(i + 2).P(")") Then
                k = New Tok("S"c, c.User) : t.RemoveRange(i + 1, 2)
            End If
            t(i) = k
        Next
    End Sub

    ''' <summary>SELECT [DISTINCT] TOP n ... becomes ... LIMIT n at the end of that SELECT.</summary>
    Private Shared Sub Top(t As List(Of Tok))
        Dim i = t.FindIndex(Function(x) x.W("TOP"))
        While i > 0
            Dim n As List(Of Tok), e = i + 1
            If t(e).P("(") Then
                e = Match(t, e) : n = t.GetRange(i + 2, e - i - 2)
            Else
                n = New List(Of Tok) From {t(e)}
            End If
            t.RemoveRange(i, e - i + 1)
            Dim d = 0, k = i
            While k < t.Count
                If t(k).P("(") Then d += 1
                If t(k).P(")") Then d -= 1
                If d < 0 OrElse (d = 0 AndAlso t(k).P(";")) Then Exit While
                k += 1
            End While
            t.InsertRange(k, n) : t.Insert(k, New Tok("W"c, "LIMIT"))
            i = t.FindIndex(Function(x) x.W("TOP"))
        End While
    End Sub

    ''' <summary>String + becomes ||: a chain of a + b + c is text when one of its operands is text
    ''' (a string, a text column of the script, a text variable or a string function).</summary>
    Private Sub Concat(t As List(Of Tok), c As Ctx)
        Dim pluses As New List(Of Integer)
        For i = 1 To t.Count - 2
            If t(i).P("+") AndAlso Not (t(i - 1).K = "P"c AndAlso Not t(i - 1).P(")")) Then pluses.Add(i)
        Next
        Dim j = 0
        While j < pluses.Count
            Dim chain As New List(Of Integer) From {pluses(j)}, isText = Stringy(t, LeftStart(t, pluses(j)), pluses(j) - 1, c)
            Do
                Dim re = RightEnd(t, chain.Last)
                isText = isText OrElse Stringy(t, chain.Last + 1, re, c)
                If j + 1 < pluses.Count AndAlso pluses(j + 1) = re + 1 Then
                    j += 1 : chain.Add(pluses(j))
                Else
                    Exit Do
                End If
            Loop
            If isText Then chain.ForEach(Sub(x) t(x) = New Tok("P"c, "||"))
            j += 1
        End While
    End Sub

    Private Shared Function LeftStart(t As List(Of Tok), i As Integer) As Integer
        Dim s = i - 1
        If t(s).P(")") Then
            Dim d = 0
            Do
                If t(s).P(")") Then d += 1
                If t(s).P("(") Then d -= 1
                If d = 0 Then Exit Do
                s -= 1
            Loop
            If s > 0 AndAlso t(s - 1).K = "W"c AndAlso Not NotFn(t(s - 1)) Then s -= 1
        Else
            While s >= 2 AndAlso t(s - 1).P(".") AndAlso t(s - 2).IsName : s -= 2 : End While
        End If
        Return s
    End Function

    Private Shared Function RightEnd(t As List(Of Tok), i As Integer) As Integer
        Dim e = i + 1
        If e >= t.Count Then Return i
        If t(e).P("(") Then Return Match(t, e)
        If t(e).K = "W"c AndAlso e + 1 < t.Count AndAlso t(e + 1).P("(") Then Return Match(t, e + 1)
        While e + 2 < t.Count AndAlso t(e + 1).P(".") AndAlso t(e + 2).IsName : e += 2 : End While
        Return e
    End Function

    Private Shared Function NotFn(k As Tok) As Boolean
        Return k.W("IN") OrElse k.W("EXISTS") OrElse k.W("AND") OrElse k.W("OR") OrElse k.W("NOT") OrElse k.W("THEN") OrElse k.W("ELSE") OrElse k.W("WHEN") OrElse k.W("ON") OrElse k.W("AS") OrElse k.W("SELECT")
    End Function

    Private Function Stringy(t As List(Of Tok), a As Integer, b As Integer, c As Ctx) As Boolean
        If a > b OrElse a < 0 Then Return False
        Dim k = t(a)
        If k.K = "S"c Then Return True
        If k.K = "V"c Then Return c.Vars.ContainsKey(k.T) AndAlso TypeOf c.Vars(k.T) Is String
        If k.P("(") Then Return t.GetRange(a, b - a + 1).Any(Function(x) x.K = "S"c OrElse x.P("||"))
        If k.K = "W"c AndAlso a + 1 <= b AndAlso t(a + 1).P("(") Then
            If StrFns.Contains(k.T) Then Return True
            If k.W("IFNULL") OrElse k.W("COALESCE") Then Return Stringy(t, a + 2, RightEnd(t, a + 1) - 1, c)
            Return False
        End If
        Return t(b).IsName AndAlso TextCols.Contains(t(b).T) AndAlso Not NumCols.Contains(t(b).T)
    End Function

    ''' <summary>Select-list items get the names SQL Server gives them: a column as written, "alias = expr"
    ''' as its alias, and an expression without alias no name.</summary>
    Private Sub Aliases(t As List(Of Tok))
        Dim ins As New List(Of (At As Integer, Name As String)), ends = New String() {"FROM", "WHERE", "GROUP", "ORDER", "HAVING", "UNION", "EXCEPT", "INTERSECT", "INTO", "LIMIT"}
        For s = 0 To t.Count - 1
            If Not t(s).W("SELECT") Then Continue For
            Dim k = s + 1, d = 0
            If k < t.Count AndAlso (t(k).W("DISTINCT") OrElse t(k).W("ALL")) Then k += 1
            Dim start = k
            Do
                Dim atEnd = k >= t.Count
                If Not atEnd Then
                    If t(k).P("(") Then d += 1
                    If t(k).P(")") Then d -= 1
                    atEnd = d < 0 OrElse (d = 0 AndAlso (t(k).P(";") OrElse ends.Any(Function(x) t(k).W(x))))
                End If
                If atEnd OrElse (d = 0 AndAlso t(k).P(",")) Then
                    Dim it = t.GetRange(start, k - start), n = it.Count
                    If n > 2 AndAlso it(0).IsName AndAlso it(1).P("=") Then
                        ins.Add((start, "=" & it(0).T))
                    ElseIf n > 0 AndAlso n Mod 2 = 1 AndAlso Enumerable.Range(0, n).All(Function(x) If(x Mod 2 = 0, it(x).IsName, it(x).P("."))) Then
                        ins.Add((k, If(NotAliases.Contains(it(n - 1).T) AndAlso it(n - 1).K = "W"c, "__c", it(n - 1).T)))
                    ElseIf n > 1 AndAlso Not it(n - 1).P("*") AndAlso Not (it(n - 1).IsName AndAlso Not NotAliases.Contains(it(n - 1).T) AndAlso (it(n - 2).W("AS") OrElse it(n - 2).K = "S"c OrElse it(n - 2).K = "N"c OrElse it(n - 2).IsName OrElse it(n - 2).P(")"))) AndAlso Not (it(n - 1).K = "S"c AndAlso it(n - 2).W("AS")) Then
                        ins.Add((k, "__c"))
                    ElseIf n = 1 AndAlso Not it(0).P("*") AndAlso Not it(0).IsName Then
                        ins.Add((k, "__c"))
                    End If
                    If atEnd Then Exit Do
                    start = k + 1
                End If
                k += 1
            Loop
        Next
        For Each x In ins.OrderByDescending(Function(y) y.At)
            If x.Name.StartsWith("="c) Then
                ' alias = expr: move the name behind the expression
                Dim e = x.At + 2, d = 0
                While e < t.Count
                    If t(e).P("(") Then d += 1
                    If t(e).P(")") Then d -= 1
                    If d < 0 OrElse (d = 0 AndAlso (t(e).P(",") OrElse t(e).P(";") OrElse ends.Any(Function(w) t(e).W(w)))) Then Exit While
                    e += 1
                End While
                t.InsertRange(e, {New Tok("W"c, "AS"), New Tok("Q"c, x.Name.Substring(1))})
                t.RemoveRange(x.At, 2)
            Else
                t.InsertRange(x.At, {New Tok("W"c, "AS"), New Tok("Q"c, x.Name)})
            End If
        Next
    End Sub

    ''' <summary>(SELECT ... UNION ALL SELECT ...) ORDER BY t.col becomes SELECT * FROM (...) ORDER BY col.</summary>
    Private Shared Sub ParenUnion(t As List(Of Tok))
        If t.Count < 3 OrElse Not t(0).P("(") OrElse Not t(1).W("SELECT") Then Return
        Dim c = Match(t, 0)
        For k = t.Count - 3 To c + 1 Step -1
            If t(k).IsName AndAlso t(k + 1).P(".") AndAlso t(k + 2).IsName Then t.RemoveRange(k, 2)
        Next
        t.InsertRange(0, Lex("SELECT * FROM"))
    End Sub

    ''' <summary>UPDATE x SET ... FROM ... JOIN ...: SQLite joins the target itself, so the target's own entry
    ''' leaves the FROM list and its join condition moves to WHERE; SET targets lose their qualifiers.</summary>
    Private Shared Sub UpdateFrom(t As List(Of Tok))
        If t.Count < 4 OrElse Not t(0).W("UPDATE") OrElse FindTop(t, 0, "SET") < 0 Then Return
        Dim s = FindTop(t, 0, "SET"), f = FindTop(t, s + 1, "FROM"), w = FindTop(t, Math.Max(f, s) + 1, "WHERE")
        Dim setEnd = If(f > 0, f, If(w > 0, w, t.Count))
        For k = setEnd - 4 To s + 1 Step -1
            If (k = s + 1 OrElse t(k - 1).P(",")) AndAlso t(k).IsName AndAlso t(k + 1).P(".") AndAlso t(k + 2).IsName AndAlso t(k + 3).P("=") Then t.RemoveRange(k, 2) : setEnd -= 2 : f -= 2 : w -= 2
        Next
        If f < 0 Then Return
        Dim fromEnd = If(w > f, w, t.Count)
        ' FROM items: (join words, table reference, ON condition)
        Dim items As New List(Of (J As List(Of Tok), R As List(Of Tok), C As List(Of Tok))), d = 0, part = 1
        items.Add((New List(Of Tok), New List(Of Tok), New List(Of Tok)))
        For k = f + 1 To fromEnd - 1
            Dim x = t(k)
            If x.P("(") Then d += 1
            If x.P(")") Then d -= 1
            Dim joinWord = d = 0 AndAlso (x.W("INNER") OrElse x.W("LEFT") OrElse x.W("RIGHT") OrElse x.W("FULL") OrElse x.W("CROSS") OrElse x.W("OUTER") OrElse x.W("JOIN") OrElse x.P(","))
            If joinWord AndAlso part <> 0 Then items.Add((New List(Of Tok), New List(Of Tok), New List(Of Tok))) : part = 0
            If d = 0 AndAlso x.W("ON") AndAlso part = 1 Then
                part = 2
            ElseIf joinWord Then
                items.Last.J.Add(x)
                If x.W("JOIN") OrElse x.P(",") Then part = 1
            Else
                If part = 1 Then items.Last.R.Add(x) Else items.Last.C.Add(x)
            End If
        Next
        Dim target = t(1).T
        Dim hit = items.FindIndex(Function(it) (it.R.Count > 1 AndAlso it.R.Last.T.Equals(target, StringComparison.OrdinalIgnoreCase)) OrElse (it.R.Count = 1 AndAlso it.R(0).T.Equals(target, StringComparison.OrdinalIgnoreCase)))
        If hit < 0 Then Return
        Dim conds As New List(Of List(Of Tok)), tgt = items(hit).R
        If items(hit).C.Count > 0 Then conds.Add(items(hit).C)
        items.RemoveAt(hit)
        If hit = 0 AndAlso items.Count > 0 Then
            If items(0).C.Count > 0 Then conds.Add(items(0).C)
            items(0) = (New List(Of Tok), items(0).R, New List(Of Tok))
        End If
        If w > f Then conds.Add(t.GetRange(w + 1, t.Count - w - 1))
        Dim r As New List(Of Tok) From {t(0), tgt(0)}
        If tgt.Count > 1 Then r.Add(New Tok("W"c, "AS")) : r.Add(tgt.Last)
        r.AddRange(t.GetRange(s, f - s))
        If items.Count > 0 Then r.Add(t(f))
        For Each it In items
            r.AddRange(it.J) : r.AddRange(it.R)
            If it.C.Count > 0 Then r.Add(New Tok("W"c, "ON")) : r.AddRange(it.C)
        Next
        For i = 0 To conds.Count - 1
            r.Add(New Tok("W"c, If(i = 0, "WHERE", "AND"))) : r.Add(New Tok("P"c, "(")) : r.AddRange(conds(i)) : r.Add(New Tok("P"c, ")"))
        Next
        t.Clear() : t.AddRange(r)
    End Sub
End Class
