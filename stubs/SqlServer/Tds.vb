' SQL Server stand-in (stub): the TDS 7.4 protocol side of the SQL Server replacement in this folder. It stands in
' for SQL Server's network end towards Mono's managed SqlClient: PRELOGIN (no encryption), LOGIN7, SQL batches, RPC
' (sp_executesql with typed parameters, procedure names), attention; answers are result sets, row counts and errors.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>Reads little-endian values from a message.</summary>
Friend Class Rd
    Public ReadOnly B As Byte()
    Public P As Integer
    Public Sub New(b As Byte(), p As Integer)
        Me.B = b : Me.P = p
    End Sub
    Public Function Bytes(n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Array.Copy(B, P, r, 0, n) : P += n
        Return r
    End Function
    Public Function U8() As Integer
        P += 1 : Return B(P - 1)
    End Function
    Public Function U16() As Integer
        P += 2 : Return BitConverter.ToUInt16(B, P - 2)
    End Function
    Public Function U32() As Long
        P += 4 : Return BitConverter.ToUInt32(B, P - 4)
    End Function
    Public Function Str(chars As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(chars * 2))
    End Function
    ''' <summary>A PLP value (chunked, for MAX types); Nothing for NULL.</summary>
    Public Function Plp() As Byte()
        Dim total = BitConverter.ToUInt64(B, P)
        P += 8
        If total = ULong.MaxValue Then Return Nothing
        Dim m As New MemoryStream()
        Do
            Dim n = CInt(U32())
            If n = 0 Then Return m.ToArray()
            m.Write(Bytes(n), 0, n)
        Loop
    End Function
End Class

''' <summary>Builds a token stream.</summary>
Friend Class Wr
    Public ReadOnly M As New MemoryStream()
    Public Sub U8(v As Integer)
        M.WriteByte(CByte(v And 255))
    End Sub
    Public Sub U16(v As Integer)
        U8(v) : U8(v >> 8)
    End Sub
    Public Sub Raw(b As Byte())
        M.Write(b, 0, b.Length)
    End Sub
    Public Sub BVar(s As String)
        U8(s.Length) : Raw(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub Done(tok As Integer, status As Integer, cmd As Integer, count As Long)
        U8(tok) : U16(status) : U16(cmd) : Raw(BitConverter.GetBytes(count))
    End Sub
    ''' <summary>A token with a 2-byte length before its body.</summary>
    Public Sub Token(tok As Integer, body As Wr)
        U8(tok) : U16(CInt(body.M.Length)) : Raw(body.M.ToArray())
    End Sub
End Class

Public Class TdsSession
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Epoch As New DateTime(1900, 1, 1)
    Private ReadOnly Net As NetworkStream, Eng As Engine
    Private PacketSize As Integer = 4096, User As String = "sa"

    Public Sub New(client As TcpClient, eng As Engine)
        Net = client.GetStream() : Me.Eng = eng
    End Sub

    Public Sub Run()
        Try
            Do
                Dim typ As Integer, msg = ReadMessage(typ), w As New Wr(), size = PacketSize
                If msg Is Nothing Then Exit Do
                Select Case typ
                    Case &H12 : Prelogin(w)
                    Case &H10 : size = Login(msg, w)
                    Case &H1, &H3 : Execute(msg, typ = &H3, w)
                    Case &H6 : w.Done(&HFD, &H20, 0, 0)
                    ' Any other message type ends the session, including bulk load and transaction
                    ' manager requests that SQL Server accepts.
                    Case Else
                        Console.Error.WriteLine("unsupported TDS message type 0x" & typ.ToString("X2")) : Exit Do
                End Select
                Send(w.M.ToArray())
                PacketSize = size
            Loop
        Catch ex As IOException
        Finally
            Net.Dispose()
        End Try
    End Sub

    Private Function ReadMessage(ByRef typ As Integer) As Byte()
        Dim m As New MemoryStream(), h(7) As Byte
        Do
            If Not ReadFull(h) Then Return Nothing
            typ = h(0)
            Dim body((h(2) * 256 + h(3)) - 9) As Byte
            If Not ReadFull(body) Then Return Nothing
            m.Write(body, 0, body.Length)
            If (h(1) And 1) <> 0 Then Return m.ToArray()
        Loop
    End Function

    Private Function ReadFull(b As Byte()) As Boolean
        Dim got = 0
        While got < b.Length
            Dim n = Net.Read(b, got, b.Length - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    Private Sub Send(data As Byte())
        Dim pos = 0, id = 1
        Do
            Dim n = Math.Min(PacketSize - 8, data.Length - pos), last = pos + n >= data.Length
            ' Every packet carries the same fixed SPID on every connection, where SQL Server gives
            ' each session its own.
            Dim h As Byte() = {4, If(last, 1, 0), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 51, CByte(id And 255), 0}
            Net.Write(h, 0, 8) : Net.Write(data, pos, n)
            pos += n : id += 1
        Loop Until pos >= data.Length
        Net.Flush()
    End Sub

    ''' <summary>PRELOGIN answer: VERSION, ENCRYPTION = not supported, INSTOPT = match, MARS = off.</summary>
    Private Shared Sub Prelogin(w As Wr)
        Dim opts = {(0, 6), (1, 1), (2, 1), (4, 1)}, off = opts.Length * 5 + 1
        For Each o In opts
            w.U8(o.Item1) : w.U8(off >> 8) : w.U8(off And 255) : w.U8(0) : w.U8(o.Item2)
            off += o.Item2
        Next
        w.U8(&HFF)
        w.Raw({13, 0, 0, 0, 0, 0, 2, 0, 0})
    End Sub

    ''' <summary>LOGIN7 answer: database, collation and packet size changes, LOGINACK for TDS 7.4, DONE. Returns the packet size.</summary>
    Private Function Login(m As Byte(), w As Wr) As Integer
        Dim f = Function(off As Integer) Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, off), BitConverter.ToUInt16(m, off + 2) * 2)
        Dim size = BitConverter.ToInt32(m, 8), db = f(68)
        If size < 512 OrElse size > 32767 Then size = 4096
        ' No password is read or checked and the login never fails, whereas SQL Server
        ' authenticates the login.
        User = f(40)
        Dim e As New Wr()
        ' Any requested database name is accepted and reported back; SQL Server rejects a login to
        ' a database that does not exist.
        e.U8(1) : e.BVar(If(db = "", "master", db)) : e.BVar("master") : w.Token(&HE3, e)
        e = New Wr() : e.U8(7) : e.U8(5) : e.Raw(Collation) : e.U8(0) : w.Token(&HE3, e)
        e = New Wr() : e.U8(4) : e.BVar(size.ToString(CultureInfo.InvariantCulture)) : e.BVar("4096") : w.Token(&HE3, e)
        e = New Wr() : e.U8(1) : e.Raw({&H74, 0, 0, 4}) : e.BVar("SQL Server stand-in") : e.Raw({13, 0, 0, 1}) : w.Token(&HAD, e)
        w.Done(&HFD, 0, 0, 0)
        Return size
    End Function

    ''' <summary>SQL batch or RPC: runs it on the engine and writes results, counts and errors.</summary>
    Private Sub Execute(m As Byte(), rpc As Boolean, w As Wr)
        Dim r As New Rd(m, BitConverter.ToInt32(m, 0)), c As New Ctx With {.User = User}, err As SqlError = Nothing
        Dim sql As String = Nothing, proc As String = Nothing, ps As New List(Of KeyValuePair(Of String, Object))
        Try
            If Not rpc Then
                sql = Encoding.Unicode.GetString(m, r.P, m.Length - r.P)
            Else
                Dim nl = r.U16()
                ' Of the RPC procedure IDs only that of sp_executesql is recognised. Every other
                ' ID, such as those of the prepare and cursor procedures SQL Server supports,
                ' becomes the placeholder name sp_#.
                proc = If(nl = &HFFFF, If(r.U16() = 10, "sp_executesql", "sp_#"), r.Str(nl))
                r.U16()
                While r.P < m.Length AndAlso m(r.P) <> &HFF AndAlso m(r.P) <> &H80
                    Dim name = r.Str(r.U8())
                    ' The status byte is skipped, so output parameters are never sent back as SQL
                    ' Server would with RETURNVALUE tokens.
                    r.U8()
                    ps.Add(New KeyValuePair(Of String, Object)(If(name = "", Nothing, name), ReadParam(r)))
                End While
                If proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                    sql = CStr(ps(0).Value)
                    For i = 2 To ps.Count - 1
                        c.Vars(ps(i).Key) = ps(i).Value
                    Next
                End If
            End If
            ' One lock on the engine makes all sessions run their batches one at a time, unlike
            ' SQL Server's concurrent execution.
            SyncLock Eng
                ' Only the last part of a procedure name is used, so schema and database
                ' qualifiers are ignored.
                If sql IsNot Nothing Then Eng.Run(sql, c) Else Eng.CallProc(Eng.FindProc(proc.Split("."c).Last().Trim("["c, "]"c)), ps, c)
            End SyncLock
        Catch e As SqlError
            err = e
        Catch e As Exception
            err = New SqlError(50000, e.Message)
        End Try
        If err IsNot Nothing Then Console.Error.WriteLine("error " & err.Number & ": " & err.Message & vbLf & "   in: " & If(sql, "RPC " & proc))
        ' Results are sent only after the whole batch has run, rather than streamed as SQL Server
        ' does.
        For Each res In c.Out
            WriteResult(w, res, If(rpc, &HFF, &HFD))
        Next
        If err IsNot Nothing Then
            Dim e As New Wr()
            e.Raw(BitConverter.GetBytes(err.Number)) : e.U8(1) : e.U8(16)
            e.U16(err.Message.Length) : e.Raw(Encoding.Unicode.GetBytes(err.Message))
            e.BVar("STANDIN") : e.BVar("") : e.Raw(BitConverter.GetBytes(1))
            w.Token(&HAA, e)
        End If
        If rpc Then
            w.U8(&H79) : w.Raw(BitConverter.GetBytes(If(err Is Nothing, CInt(If(c.Ret, 0)), -6)))
            w.Done(&HFE, If(err Is Nothing, 0, 2), &HE0, 0)
        Else
            w.Done(&HFD, If(err Is Nothing, 0, 2), 0, 0)
        End If
    End Sub

    ''' <summary>One RPC parameter value from its TYPE_INFO; strings, numbers, dates as the engine stores them.</summary>
    Private Shared Function ReadParam(r As Rd) As Object
        Dim t = r.U8(), n As Integer
        Select Case t
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24
                r.U8() : n = r.U8()
                If n = 0 Then Return Nothing
                Dim b = r.Bytes(n)
                Select Case t
                    Case &H26 : Return If(n = 1, b(0), If(n = 2, BitConverter.ToInt16(b, 0), If(n = 4, BitConverter.ToInt32(b, 0), BitConverter.ToInt64(b, 0))))
                    Case &H68 : Return If(b(0) <> 0, 1L, 0L)
                    Case &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                    ' Money and decimal parameters become Double, so digits beyond double
                    ' precision are lost, unlike SQL Server's exact types.
                    Case &H6E : Return If(n = 4, BitConverter.ToInt32(b, 0), (CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)) / 10000.0
                    Case &H6F
                        Dim d = If(n = 4, Epoch.AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2)), Epoch.AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) / 0.3)))
                        Return d.ToString(Engine.DateFmt, CultureInfo.InvariantCulture)
                    Case Else : Return New Guid(b).ToString("D").ToUpperInvariant()
                End Select
            Case &H6A, &H6C
                r.U8() : r.U8()
                Dim scale = CByte(r.U8())
                n = r.U8()
                If n = 0 Then Return Nothing
                Dim b = r.Bytes(n), v(11) As Byte
                Array.Copy(b, 1, v, 0, Math.Min(12, n - 1))
                Return CDbl(New Decimal(BitConverter.ToInt32(v, 0), BitConverter.ToInt32(v, 4), BitConverter.ToInt32(v, 8), b(0) = 0, scale))
            Case &H28, &H2A
                Dim scale = If(t = &H2A, r.U8(), 0)
                n = r.U8()
                If n = 0 Then Return Nothing
                Dim b = r.Bytes(n), tl = n - 3, ticks = 0L
                For i = tl - 1 To 0 Step -1
                    ticks = ticks * 256 + b(i)
                Next
                Dim days = b(tl) Or (CInt(b(tl + 1)) << 8) Or (CInt(b(tl + 2)) << 16)
                Return New DateTime(1, 1, 1).AddDays(days).AddTicks(ticks * CLng(Math.Pow(10, 7 - scale))).ToString(Engine.DateFmt, CultureInfo.InvariantCulture)
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD, &H63, &H23, &H22
                Dim b As Byte()
                If t = &H63 OrElse t = &H23 OrElse t = &H22 Then
                    r.U32()
                    If t <> &H22 Then r.Bytes(5)
                    Dim len = r.U32()
                    b = If(len = UInteger.MaxValue, Nothing, r.Bytes(CInt(len)))
                Else
                    Dim max = r.U16()
                    If t <> &HA5 AndAlso t <> &HAD Then r.Bytes(5)
                    If max = &HFFFF Then
                        b = r.Plp()
                    Else
                        n = r.U16() : b = If(n = &HFFFF, Nothing, r.Bytes(n))
                    End If
                End If
                If b Is Nothing Then Return Nothing
                If t = &HA5 OrElse t = &HAD OrElse t = &H22 Then Return b
                ' Non-Unicode text is always decoded as Latin-1, whatever code page the
                ' parameter's collation names.
                Return If(t = &HE7 OrElse t = &HEF OrElse t = &H63, Encoding.Unicode.GetString(b), Encoding.Latin1.GetString(b))
        End Select
        Throw New SqlError(8016, "The RPC parameter type 0x" & t.ToString("X2") & " is not supported by the stand-in.")
    End Function

    ''' <summary>COLMETADATA and ROW tokens for a result set, then its DONE / DONEINPROC with the row count.</summary>
    Private Shared Sub WriteResult(w As Wr, res As StmtResult, doneTok As Integer)
        If res.Names IsNot Nothing Then
            Dim n = res.Names.Count, kinds(n - 1) As String, isMax(n - 1) As Boolean
            For i = 0 To n - 1
                kinds(i) = ColKind(res.Types(i), res.Rows, i)
                For Each row In res.Rows
                    row(i) = Conv(kinds(i), row(i))
                    If TypeOf row(i) Is String Then isMax(i) = isMax(i) OrElse CStr(row(i)).Length > 4000
                    If TypeOf row(i) Is Byte() Then isMax(i) = isMax(i) OrElse CType(row(i), Byte()).Length > 8000
                Next
            Next
            w.U8(&H81) : w.U16(n)
            For i = 0 To n - 1
                w.Raw({0, 0, 0, 0}) : w.U16(1)
                Select Case kinds(i)
                    Case "tinyint" : w.Raw({&H26, 1})
                    Case "smallint" : w.Raw({&H26, 2})
                    Case "int" : w.Raw({&H26, 4})
                    Case "bigint" : w.Raw({&H26, 8})
                    Case "bit" : w.Raw({&H68, 1})
                    Case "float" : w.Raw({&H6D, 8})
                    Case "datetime" : w.Raw({&H6F, 8})
                    Case "varbinary" : w.U8(&HA5) : w.U16(If(isMax(i), &HFFFF, 8000))
                    Case Else : w.U8(&HE7) : w.U16(If(isMax(i), &HFFFF, 8000)) : w.Raw(Collation)
                End Select
                w.BVar(res.Names(i))
            Next
            For Each row In res.Rows
                w.U8(&HD1)
                For i = 0 To n - 1
                    WriteValue(w, kinds(i), isMax(i), row(i))
                Next
            Next
        End If
        w.Done(doneTok, &H1 Or If(res.Count >= 0, &H10, 0), res.Cmd, Math.Max(res.Count, 0))
    End Sub

    ''' <summary>Wire type of a column from the declared type of its table column, else from its values.</summary>
    Private Shared Function ColKind(decl As String, rows As List(Of Object()), i As Integer) As String
        Dim k As String
        Select Case decl.ToLowerInvariant()
            Case "int", "integer" : k = "int"
            Case "bigint", "smallint", "tinyint", "bit", "float", "datetime" : k = decl.ToLowerInvariant()
            ' Decimal and money columns go out as float, and date and datetime2 as datetime, so
            ' precision and range can differ from the types SQL Server would send.
            Case "real", "decimal", "numeric", "money", "smallmoney" : k = "float"
            Case "smalldatetime", "date", "datetime2" : k = "datetime"
            Case "binary", "varbinary", "image", "timestamp", "rowversion" : k = "varbinary"
            Case "" : k = Nothing
            Case Else : k = "nvarchar"
        End Select
        Dim vals = rows.Select(Function(r) r(i)).Where(Function(v) Not (v Is Nothing OrElse TypeOf v Is DBNull)).ToList()
        If k Is Nothing Then
            If vals.Count > 0 AndAlso vals.All(Function(v) TypeOf v Is Long) Then
                k = "int"
            ElseIf vals.Count > 0 AndAlso vals.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) Then
                k = "float"
            ElseIf vals.Count > 0 AndAlso vals.All(Function(v) TypeOf v Is Byte()) Then
                k = "varbinary"
            ElseIf vals.Count > 0 AndAlso vals.All(Function(v) TypeOf v Is String AndAlso DateTime.TryParseExact(CStr(v), Engine.DateFmt, CultureInfo.InvariantCulture, DateTimeStyles.None, Nothing)) Then
                k = "datetime"
            Else
                k = "nvarchar"
            End If
        End If
        If k = "int" AndAlso vals.Any(Function(v) TypeOf v Is Long AndAlso (CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue)) Then k = "bigint"
        For Each v In vals
            Try
                Conv(k, v)
            Catch ex As Exception
                Return "nvarchar"
            End Try
        Next
        Return k
    End Function

    ''' <summary>A stored value as the .NET value of a wire type (throws when it does not fit).</summary>
    Private Shared Function Conv(k As String, v As Object) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
        Dim inv = CultureInfo.InvariantCulture
        Select Case k
            Case "tinyint", "smallint", "int", "bigint"
                Dim d = Convert.ToDouble(v, inv)
                If d <> Math.Floor(d) Then Throw New InvalidCastException()
                Return If(k = "tinyint", CByte(d), If(k = "smallint", CShort(d), If(k = "int", CInt(d), CObj(CLng(d)))))
            Case "bit"
                If TypeOf v IsNot String Then Return Convert.ToDouble(v, inv) <> 0
                Select Case CStr(v).ToLowerInvariant()
                    Case "1", "true" : Return True
                    Case "0", "false" : Return False
                End Select
                Throw New InvalidCastException()
            Case "float" : Return Convert.ToDouble(v, inv)
            Case "datetime"
                If TypeOf v IsNot String Then Throw New InvalidCastException()
                Return DateTime.Parse(CStr(v), inv)
            Case "varbinary" : Return DirectCast(v, Byte())
        End Select
        If TypeOf v Is Byte() Then Return "0x" & Convert.ToHexString(DirectCast(v, Byte()))
        If TypeOf v Is Double Then Return CDbl(v).ToString("R", inv)
        Return Convert.ToString(v, inv)
    End Function

    Private Shared Sub WriteValue(w As Wr, k As String, isMax As Boolean, v As Object)
        Dim b As Byte()
        Select Case k
            Case "tinyint", "smallint", "int", "bigint", "bit", "float"
                If v Is Nothing Then w.U8(0) : Return
                b = If(k = "tinyint", {CByte(v)}, If(k = "smallint", BitConverter.GetBytes(CShort(v)), If(k = "int", BitConverter.GetBytes(CInt(v)), If(k = "bigint", BitConverter.GetBytes(CLng(v)), If(k = "bit", {If(CBool(v), 1, 0)}, BitConverter.GetBytes(CDbl(v)))))))
                w.U8(b.Length) : w.Raw(b)
            Case "datetime"
                If v Is Nothing Then w.U8(0) : Return
                Dim d = CDate(v), days = CInt((d.Date - Epoch).TotalDays), ticks = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                If ticks >= 25920000 Then days += 1 : ticks = 0
                w.U8(8) : w.Raw(BitConverter.GetBytes(days)) : w.Raw(BitConverter.GetBytes(CUInt(ticks)))
            Case Else
                b = If(v Is Nothing, Nothing, If(TypeOf v Is Byte(), DirectCast(v, Byte()), Encoding.Unicode.GetBytes(CStr(v))))
                If isMax Then
                    If b Is Nothing Then w.Raw(BitConverter.GetBytes(ULong.MaxValue)) : Return
                    w.Raw(BitConverter.GetBytes(CLng(b.Length)))
                    If b.Length > 0 Then w.Raw(BitConverter.GetBytes(b.Length)) : w.Raw(b)
                    w.Raw({0, 0, 0, 0})
                ElseIf b Is Nothing Then
                    w.U16(&HFFFF)
                Else
                    w.U16(b.Length) : w.Raw(b)
                End If
        End Select
    End Sub
End Class
