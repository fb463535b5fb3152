' SQL Server stand-in (stub): T-SQL tokens and statement structure for the SQL Server replacement in this folder.
' It stands in for SQL Server's parser: only the shapes of T-SQL that the project sends are recognised.
Imports System.Text

Public Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer
    Public Sub New(num As Integer, msg As String)
        MyBase.New(msg)
        Number = num
    End Sub
End Class

''' <summary>One token. K: W word, Q quoted name, S string, N number, V @variable, P punctuation.</summary>
Public Class Tok
    Public K As Char, T As String
    Public Sub New(k As Char, t As String)
        Me.K = k : Me.T = t
    End Sub
    Public Function W(word As String) As Boolean
        Return K = "W"c AndAlso String.Equals(T, word, StringComparison.OrdinalIgnoreCase)
    End Function
    Public Function P(s As String) As Boolean
        Return K = "P"c AndAlso T = s
    End Function
    Public ReadOnly Property IsName As Boolean
        Get
            Return K = "W"c OrElse K = "Q"c
        End Get
    End Property
End Class

''' <summary>A parsed statement: SQL, IF, TRY, BLOCK, EXEC, DECLARE, SET, RETURN, CREATE or NOOP.</summary>
Public Class Stmt
    Public Kind As String, Toks As List(Of Tok), A As List(Of Stmt), B As List(Of Stmt)
End Class

Public Module Lexer
    Private ReadOnly StmtWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "INSERT", "UPDATE", "DELETE", "IF", "BEGIN", "END", "EXEC", "EXECUTE", "DECLARE", "SET", "PRINT",
        "CREATE", "DROP", "ALTER", "TRUNCATE", "USE", "RETURN", "WHILE", "COMMIT", "ROLLBACK", "ELSE", "GO"}

    Public Function Lex(s As String) As List(Of Tok)
        Dim r As New List(Of Tok), i = 0, n = s.Length
        While i < n
            Dim ch = s(i), j = i + 1
            If Char.IsWhiteSpace(ch) Then
                i += 1 : Continue While
            ElseIf ch = "-"c AndAlso j < n AndAlso s(j) = "-"c Then
                While i < n AndAlso s(i) <> vbLf : i += 1 : End While
                Continue While
            ElseIf ch = "/"c AndAlso j < n AndAlso s(j) = "*"c Then
                Dim e = s.IndexOf("*/", j + 1, StringComparison.Ordinal)
                i = If(e < 0, n, e + 2) : Continue While
            ElseIf (ch = "N"c OrElse ch = "n"c) AndAlso j < n AndAlso s(j) = "'"c Then
                ' The N prefix is dropped, so N'x' and 'x' give the same S token; SQL Server types
                ' the first as nvarchar and the second as varchar.
                i = j : Continue While ' N'...' is the same string
            ElseIf ch = "'"c OrElse ch = "["c OrElse ch = """"c Then
                Dim close = If(ch = "["c, "]"c, ch), sb As New StringBuilder()
                Do
                    If j >= n Then Throw New SqlError(105, "Unclosed quotation mark after the character string '" & sb.ToString() & "'.")
                    If s(j) = close Then
                        If j + 1 < n AndAlso s(j + 1) = close Then
                            sb.Append(close) : j += 2
                        Else
                            Exit Do
                        End If
                    Else
                        sb.Append(s(j)) : j += 1
                    End If
                Loop
                r.Add(New Tok(If(ch = "'"c, "S"c, "Q"c), sb.ToString())) : i = j + 1 : Continue While
            ElseIf Char.IsDigit(ch) OrElse (ch = "."c AndAlso j < n AndAlso Char.IsDigit(s(j))) Then
                While j < n AndAlso (Char.IsDigit(s(j)) OrElse s(j) = "."c) : j += 1 : End While
                If j < n AndAlso (s(j) = "e"c OrElse s(j) = "E"c) Then
                    j += 1
                    If j < n AndAlso (s(j) = "+"c OrElse s(j) = "-"c) Then j += 1
                    While j < n AndAlso Char.IsDigit(s(j)) : j += 1 : End While
                End If
                r.Add(New Tok("N"c, s.Substring(i, j - i)))
            ElseIf Char.IsLetter(ch) OrElse ch = "_"c OrElse ch = "#"c OrElse ch = "@"c Then
                While j < n AndAlso (Char.IsLetterOrDigit(s(j)) OrElse "_@#$".IndexOf(s(j)) >= 0) : j += 1 : End While
                r.Add(New Tok(If(ch = "@"c, "V"c, "W"c), s.Substring(i, j - i)))
            Else
                Dim two = If(j < n, s.Substring(i, 2), "")
                If two = "<>" OrElse two = ">=" OrElse two = "<=" OrElse two = "!=" OrElse two = "||" OrElse two = "!<" OrElse two = "!>" Then j += 1
                r.Add(New Tok("P"c, s.Substring(i, j - i)))
            End If
            i = j
        End While
        Return r
    End Function

    ''' <summary>Index of the parenthesis matching the one at i.</summary>
    Public Function Match(t As List(Of Tok), i As Integer) As Integer
        Dim d = 0
        For k = i To t.Count - 1
            If t(k).P("(") Then d += 1
            If t(k).P(")") Then
                d -= 1
                If d = 0 Then Return k
            End If
        Next
        Throw New SqlError(102, "Incorrect syntax near '('.")
    End Function

    ''' <summary>Index of the word at paren depth 0 from start, or -1 (stops where the enclosing parenthesis closes).</summary>
    Public Function FindTop(t As List(Of Tok), start As Integer, word As String, Optional stopAt As Integer = -1) As Integer
        Dim d = 0
        For k = start To If(stopAt < 0, t.Count, stopAt) - 1
            If t(k).P("(") Then d += 1
            If t(k).P(")") Then d -= 1
            If d < 0 Then Return -1
            If d = 0 AndAlso t(k).W(word) Then Return k
        Next
        Return -1
    End Function

    ''' <summary>Splits t(a..b-1) at commas of depth 0.</summary>
    Public Function SplitTop(t As List(Of Tok), a As Integer, b As Integer) As List(Of List(Of Tok))
        Dim r As New List(Of List(Of Tok)), cur As New List(Of Tok), d = 0
        For k = a To b - 1
            If t(k).P("(") Then d += 1
            If t(k).P(")") Then d -= 1
            If d = 0 AndAlso t(k).P(",") Then
                r.Add(cur) : cur = New List(Of Tok)
            Else
                cur.Add(t(k))
            End If
        Next
        If cur.Count > 0 Then r.Add(cur)
        Return r
    End Function

    ''' <summary>Statements up to END [endWord] (endWord Nothing: to the end of the tokens).</summary>
    Public Function ParseBlock(t As List(Of Tok), ByRef p As Integer, endWord As String) As List(Of Stmt)
        Dim l As New List(Of Stmt)
        While p < t.Count
            If t(p).P(";") Then
                p += 1
            ElseIf endWord IsNot Nothing AndAlso t(p).W("END") Then
                p += 1
                If endWord <> "" AndAlso p < t.Count AndAlso t(p).W(endWord) Then p += 1
                Return l
            Else
                l.Add(ParseStmt(t, p))
            End If
        End While
        If endWord IsNot Nothing Then Throw New SqlError(102, "Incorrect syntax: END expected.")
        Return l
    End Function

    Private Function ParseStmt(t As List(Of Tok), ByRef p As Integer) As Stmt
        Dim s As New Stmt, nx = If(p + 1 < t.Count, t(p + 1), New Tok("P"c, ""))
        If t(p).W("BEGIN") AndAlso nx.W("TRY") Then
            p += 2 : s.Kind = "TRY" : s.A = ParseBlock(t, p, "TRY")
            If Not (p + 1 < t.Count AndAlso t(p).W("BEGIN") AndAlso t(p + 1).W("CATCH")) Then Throw New SqlError(102, "Incorrect syntax: BEGIN CATCH expected.")
            p += 2 : s.B = ParseBlock(t, p, "CATCH")
        ElseIf t(p).W("BEGIN") AndAlso (nx.W("TRAN") OrElse nx.W("TRANSACTION")) Then
            ' BEGIN TRAN opens no transaction here, and COMMIT and ROLLBACK below likewise change
            ' nothing, unlike SQL Server.
            p += 2 : s.Kind = "NOOP"
        ElseIf t(p).W("BEGIN") Then
            p += 1 : s.Kind = "BLOCK" : s.A = ParseBlock(t, p, "")
        ElseIf t(p).W("IF") Then
            p += 1 : s.Kind = "IF" : s.Toks = Take(t, p, "IF")
            s.A = New List(Of Stmt) From {ParseStmt(t, p)}
            If p < t.Count AndAlso t(p).W("ELSE") Then
                p += 1 : s.B = New List(Of Stmt) From {ParseStmt(t, p)}
            End If
        ElseIf t(p).W("CREATE") AndAlso (nx.W("FUNCTION") OrElse nx.W("PROCEDURE") OrElse nx.W("PROC")) Then
            ' CREATE FUNCTION or PROCEDURE is accepted anywhere in a batch and swallows every
            ' remaining token, while SQL Server requires it to be the first statement of its
            ' batch.
            s.Kind = "CREATE" : s.Toks = t.GetRange(p, t.Count - p) : p = t.Count
        Else
            Dim head = t(p).T.ToUpperInvariant()
            s.Toks = Take(t, p, head)
            Select Case head
                Case "EXEC", "EXECUTE", "DECLARE", "SET", "RETURN" : s.Kind = If(head = "EXECUTE", "EXEC", head)
                ' PRINT sends no message and USE switches no database. GO, a client-side separator
                ' that SQL Server itself rejects, is skipped as a no-op.
                Case "PRINT", "USE", "COMMIT", "ROLLBACK", "GO" : s.Kind = "NOOP"
                Case Else : s.Kind = "SQL"
            End Select
        End If
        Return s
    End Function

    ''' <summary>Tokens of one statement (or of an IF condition) up to the start of the next statement.</summary>
    Private Function Take(t As List(Of Tok), ByRef p As Integer, head As String) As List(Of Tok)
        Dim start = p, d = 0, cases = 0, sawSet = False, sawBody = False
        If head <> "IF" Then p += 1
        While p < t.Count
            Dim k = t(p)
            If k.P("(") Then d += 1
            If k.P(")") Then d -= 1
            If d = 0 AndAlso k.P(";") Then Exit While
            If d = 0 AndAlso k.K = "W"c Then
                Dim u = k.T.ToUpperInvariant(), prev = If(p > start, t(p - 1), New Tok("P"c, ""))
                If u = "CASE" Then
                    cases += 1
                ElseIf u = "END" AndAlso cases > 0 Then
                    cases -= 1
                ElseIf u = "ELSE" AndAlso cases > 0 Then
                ElseIf StmtWords.Contains(u) Then
                    Dim boundary = True
                    If u = "SELECT" AndAlso (prev.W("UNION") OrElse prev.W("ALL") OrElse prev.W("EXCEPT") OrElse prev.W("INTERSECT") OrElse prev.W("AS") OrElse prev.P("(") OrElse (head = "INSERT" AndAlso Not sawBody)) Then boundary = False
                    If u = "SET" AndAlso head = "UPDATE" AndAlso Not sawSet Then boundary = False : sawSet = True
                    If (u = "DELETE" OrElse u = "UPDATE") AndAlso prev.W("ON") Then boundary = False
                    If boundary Then Exit While
                End If
                If u = "VALUES" OrElse u = "SELECT" Then sawBody = True
            End If
            p += 1
        End While
        If p = start Then Throw New SqlError(102, "Incorrect syntax near '" & If(p < t.Count, t(p).T, "") & "'.")
        Return t.GetRange(start, p - start)
    End Function
End Module
