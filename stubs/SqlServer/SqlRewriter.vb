' Stand-in for Microsoft SQL Server (test/development use only): speaks part of TDS and runs on SQLite.
' This file: the T-SQL to SQLite text rewrites, statement splitting and the date helpers.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Friend Enum TokKind
    Space
    Comment
    Str
    Ident   ' [x], "x", `x`
    Var     ' @x, @@x
    Num
    Word
    Op
End Enum

Friend Class Tok
    Public Kind As TokKind
    Public Text As String
    Public Sub New(k As TokKind, t As String)
        Kind = k : Text = t
    End Sub
    Public Function IsWord(ParamArray words As String()) As Boolean
        If Kind <> TokKind.Word Then Return False
        For Each w In words
            If String.Equals(Text, w, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function
    Public Function IsOp(s As String) As Boolean
        Return Kind = TokKind.Op AndAlso Text = s
    End Function
    ''' <summary>The name without brackets or quotes (for words and quoted identifiers).</summary>
    Public ReadOnly Property Name As String
        Get
            If Kind = TokKind.Ident Then Return Text.Substring(1, Text.Length - 2)
            Return Text
        End Get
    End Property
End Class

Friend Module SqlText

    Public Function Tokenize(sql As String) As List(Of Tok)
        Dim toks As New List(Of Tok)
        Dim i = 0, n = sql.Length
        While i < n
            Dim c = sql(i), s = i
            If Char.IsWhiteSpace(c) Then
                While i < n AndAlso Char.IsWhiteSpace(sql(i)) : i += 1 : End While
                toks.Add(New Tok(TokKind.Space, sql.Substring(s, i - s)))
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                While i < n AndAlso sql(i) <> vbLf : i += 1 : End While
                toks.Add(New Tok(TokKind.Comment, sql.Substring(s, i - s)))
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(e < 0, n, e + 2)
                toks.Add(New Tok(TokKind.Comment, sql.Substring(s, i - s)))
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sql(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1 : s = i ' N'...' -> '...'
                i += 1
                While i < n
                    If sql(i) = "'"c Then
                        If i + 1 < n AndAlso sql(i + 1) = "'"c Then i += 2 : Continue While
                        i += 1 : Exit While
                    End If
                    i += 1
                End While
                toks.Add(New Tok(TokKind.Str, sql.Substring(s, i - s)))
            ElseIf c = "["c OrElse c = """"c OrElse c = "`"c Then
                Dim close = If(c = "["c, "]"c, c)
                Dim e = sql.IndexOf(close, i + 1)
                i = If(e < 0, n, e + 1)
                toks.Add(New Tok(TokKind.Ident, sql.Substring(s, i - s)))
            ElseIf c = "@"c Then
                i += 1
                While i < n AndAlso (sql(i) = "@"c) : i += 1 : End While
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "$"c OrElse sql(i) = "#"c) : i += 1 : End While
                toks.Add(New Tok(TokKind.Var, sql.Substring(s, i - s)))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                toks.Add(New Tok(TokKind.Num, sql.Substring(s, i - s)))
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "$"c OrElse sql(i) = "#"c) : i += 1 : End While
                toks.Add(New Tok(TokKind.Word, sql.Substring(s, i - s)))
            Else
                i += 1
                toks.Add(New Tok(TokKind.Op, c.ToString()))
            End If
        End While
        Return toks
    End Function

    Public Function Join(toks As IEnumerable(Of Tok)) As String
        Dim sb As New StringBuilder
        For Each t In toks : sb.Append(t.Text) : Next
        Return sb.ToString()
    End Function

    ''' <summary>Index of the next token that is not space or comment, or -1.</summary>
    Public Function NextSig(toks As List(Of Tok), i As Integer) As Integer
        For j = i + 1 To toks.Count - 1
            If toks(j).Kind <> TokKind.Space AndAlso toks(j).Kind <> TokKind.Comment Then Return j
        Next
        Return -1
    End Function

    Public Function PrevSig(toks As List(Of Tok), i As Integer) As Integer
        For j = i - 1 To 0 Step -1
            If toks(j).Kind <> TokKind.Space AndAlso toks(j).Kind <> TokKind.Comment Then Return j
        Next
        Return -1
    End Function

    ''' <summary>Does the BEGIN at i open a block (trigger body), rather than a transaction?</summary>
    Private Function IsBlockBegin(toks As List(Of Tok), i As Integer) As Boolean
        Dim j = NextSig(toks, i)
        Return j >= 0 AndAlso Not toks(j).IsOp(";") AndAlso Not toks(j).IsWord("TRAN", "TRANSACTION", "DEFERRED", "IMMEDIATE", "EXCLUSIVE")
    End Function

    ''' <summary>Splits text on ';' outside quotes, brackets, comments, parentheses, CASE..END and BEGIN..END.</summary>
    Public Function SplitStatements(sql As String) As List(Of List(Of Tok))
        Dim result As New List(Of List(Of Tok))
        Dim toks = Tokenize(sql)
        Dim cur As New List(Of Tok)
        Dim paren = 0, block = 0
        For i = 0 To toks.Count - 1
            Dim t = toks(i)
            If t.IsOp("(") Then paren += 1
            If t.IsOp(")") Then paren -= 1
            If t.IsWord("CASE") OrElse (t.IsWord("BEGIN") AndAlso IsBlockBegin(toks, i)) Then block += 1
            If t.IsWord("END") AndAlso block > 0 Then block -= 1
            If t.IsOp(";") AndAlso paren <= 0 AndAlso block = 0 Then
                AddStatement(result, cur) : cur = New List(Of Tok)
            Else
                cur.Add(t)
            End If
        Next
        AddStatement(result, cur)
        Return result
    End Function

    Private Sub AddStatement(result As List(Of List(Of Tok)), cur As List(Of Tok))
        If cur.Any(Function(t) t.Kind <> TokKind.Space AndAlso t.Kind <> TokKind.Comment) Then result.Add(cur)
    End Sub

    ''' <summary>Splits a db file into batches on lines that hold only GO.</summary>
    Public Function SplitBatches(text As String) As List(Of String)
        Dim batches As New List(Of String), sb As New StringBuilder
        For Each line In text.Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
            ' Only a line holding just GO ends a batch, so the GO n count form that SQL Server
            ' tools accept is not treated as a separator.
            If line.Trim().Equals("GO", StringComparison.OrdinalIgnoreCase) Then
                batches.Add(sb.ToString()) : sb.Clear()
            Else
                sb.Append(line).Append(vbLf)
            End If
        Next
        batches.Add(sb.ToString())
        Return batches.Where(Function(b) b.Trim() <> "").ToList()
    End Function

    ''' <summary>The first keyword of a statement, upper case ("" if none).</summary>
    Public Function FirstWord(toks As List(Of Tok)) As String
        Dim j = NextSig(toks, -1)
        Return If(j >= 0 AndAlso toks(j).Kind = TokKind.Word, toks(j).Text.ToUpperInvariant(), "")
    End Function

    ''' <summary>SELECT / INSERT / UPDATE / DELETE for a statement (looking past a WITH clause), else "".</summary>
    Public Function CommandKind(toks As List(Of Tok)) As String
        Dim w = FirstWord(toks)
        If w = "WITH" Then
            Dim depth = 0
            For Each t In toks
                If t.IsOp("(") Then depth += 1
                If t.IsOp(")") Then depth -= 1
                If depth = 0 AndAlso t.IsWord("SELECT", "INSERT", "UPDATE", "DELETE", "REPLACE") Then w = t.Text.ToUpperInvariant() : Exit For
            Next
        End If
        Select Case w
            Case "SELECT", "VALUES" : Return "SELECT"
            Case "INSERT", "REPLACE" : Return "INSERT"
            Case "UPDATE", "DELETE" : Return w
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>The T-SQL rewrites for one statement (already split). Returns the new token list.</summary>
    Public Function Rewrite(src As List(Of Tok)) As List(Of Tok)
        Dim t As New List(Of Tok)(src)
        Dim i = 0
        While i < t.Count
            Dim k = t(i)
            Dim nx = NextSig(t, i)
            If (k.IsWord("dbo") OrElse (k.Kind = TokKind.Ident AndAlso k.Name.Equals("dbo", StringComparison.OrdinalIgnoreCase))) AndAlso i + 1 < t.Count AndAlso t(i + 1).IsOp(".") Then
                t.RemoveRange(i, 2) : Continue While
            ElseIf k.IsOp("(") AndAlso i + 2 < t.Count AndAlso t(i + 1).IsWord("max") AndAlso t(i + 2).IsOp(")") Then
                t.RemoveRange(i, 3)
                If i > 0 AndAlso t(i - 1).Kind = TokKind.Space AndAlso i < t.Count AndAlso t(i).Kind = TokKind.Space Then t.RemoveAt(i)
                Continue While
            ElseIf k.IsWord("IDENTITY") Then
                ' The seed and increment in IDENTITY(...) are discarded, so keys follow SQLite
                ' rowid numbering; SQL Server starts at the seed and steps by the increment.
                Dim p = PrevSig(t, i)
                If p >= 0 AndAlso t(p).IsWord("INT", "BIGINT", "SMALLINT") Then t(p) = New Tok(TokKind.Word, "INTEGER")
                Dim last = i
                If nx > 0 AndAlso t(nx).IsOp("(") Then
                    last = nx
                    While last < t.Count - 1 AndAlso Not t(last).IsOp(")") : last += 1 : End While
                End If
                t.RemoveRange(i, last - i + 1) : Continue While
            ElseIf k.Kind = TokKind.Var AndAlso k.Text.Equals("@@IDENTITY", StringComparison.OrdinalIgnoreCase) Then
                t(i) = New Tok(TokKind.Word, "last_insert_rowid()")
            ElseIf k.IsWord("SCOPE_IDENTITY") Then
                ' SCOPE_IDENTITY and @@IDENTITY both become last_insert_rowid, so the scope
                ' difference SQL Server keeps for inserts made by triggers is lost.
                t(i) = New Tok(TokKind.Word, "last_insert_rowid")
            ElseIf k.IsWord("ISNULL") AndAlso nx > 0 AndAlso t(nx).IsOp("(") Then
                ' SQL Server's ISNULL converts its result to the first argument's type, while
                ' ifnull returns the chosen argument's own type.
                t(i) = New Tok(TokKind.Word, "ifnull")
            ElseIf k.IsWord("LEFT", "RIGHT") AndAlso nx > 0 AndAlso t(nx).IsOp("(") Then
                t(i) = New Tok(TokKind.Word, "tsql_" & k.Text.ToLowerInvariant())
            ElseIf k.IsWord("DATEADD", "DATEDIFF") AndAlso nx > 0 AndAlso t(nx).IsOp("(") Then
                Dim a = NextSig(t, nx)
                If a > 0 AndAlso t(a).Kind = TokKind.Word Then t(a) = New Tok(TokKind.Str, "'" & t(a).Text & "'")
            ElseIf k.IsOp("+") Then
                Dim p = PrevSig(t, i)
                ' A + becomes || only beside a string literal, whereas SQL Server also
                ' concatenates string columns and variables; those stay as addition here.
                If (p >= 0 AndAlso t(p).Kind = TokKind.Str) OrElse (nx > 0 AndAlso t(nx).Kind = TokKind.Str) Then t(i) = New Tok(TokKind.Op, "||")
            ElseIf k.Kind = TokKind.Str Then
                Dim iso = AuDateToIso(k.Text.Substring(1, k.Text.Length - 2))
                ' Every literal in d/M/yyyy or d MMMM yyyy form is read day-first and becomes ISO
                ' text, while SQL Server reads such text by the session DATEFORMAT and language.
                If iso IsNot Nothing Then t(i) = New Tok(TokKind.Str, "'" & iso & "'")
            ElseIf k.IsWord("TOP") AndAlso RewriteTop(t, i) Then
                Continue While
            End If
            i += 1
        End While
        If FirstWord(t) = "RAISERROR" Then t.Insert(0, New Tok(TokKind.Word, "SELECT "))
        Return t
    End Function

    ''' <summary>SELECT [DISTINCT] TOP n / TOP (n) -> drop, and append LIMIT n at the end of the enclosing query.</summary>
    Private Function RewriteTop(t As List(Of Tok), i As Integer) As Boolean
        Dim p = PrevSig(t, i)
        ' Only a TOP after SELECT, DISTINCT or ALL is rewritten, so TOP in UPDATE, DELETE or
        ' INSERT, which SQL Server accepts, stays as is; PERCENT and WITH TIES remain in the text.
        If p < 0 OrElse Not t(p).IsWord("SELECT", "DISTINCT", "ALL") Then Return False
        Dim a = NextSig(t, i)
        If a < 0 Then Return False
        Dim lastIdx = a
        If t(a).IsOp("(") Then
            Dim depth = 0
            Do
                If t(lastIdx).IsOp("(") Then depth += 1
                If t(lastIdx).IsOp(")") Then depth -= 1
                If depth = 0 OrElse lastIdx = t.Count - 1 Then Exit Do
                lastIdx += 1
            Loop
        ElseIf t(a).Kind <> TokKind.Num AndAlso t(a).Kind <> TokKind.Var Then
            Return False
        End If
        Dim limit = t.GetRange(a, lastIdx - a + 1)
        t.RemoveRange(i, lastIdx - i + 1)
        ' find the end of the enclosing query: the ')' closing the current level, or the end
        Dim d = 0, e = i
        While e < t.Count
            If t(e).IsOp("(") Then d += 1
            If t(e).IsOp(")") Then
                If d = 0 Then Exit While
                d -= 1
            End If
            e += 1
        End While
        t.Insert(e, New Tok(TokKind.Space, " "))
        t.InsertRange(e, limit)
        t.Insert(e, New Tok(TokKind.Word, " LIMIT "))
        Return True
    End Function

    ' ---------- dates ----------

    Private ReadOnly IsoFormats As String() = {"yyyy-MM-dd", "yyyy-MM-dd HH:mm", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF",
        "yyyy-MM-ddTHH:mm", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ssK", "yyyy-MM-ddTHH:mm:ss.FFFFFFFK"}
    Private ReadOnly AuFormats As String() = {"d MMMM yyyy", "d MMMM yyyy H:mm:ss", "d MMMM yyyy H:mm", "d/M/yyyy", "d/M/yyyy H:mm:ss", "d/M/yyyy H:mm"}
    Private ReadOnly IsoPattern As New Regex("^\d{4}-\d{2}-\d{2}([ T]\d{2}:\d{2}(:\d{2}(\.\d{1,7})?)?)?$", RegexOptions.Compiled)
    Private auCulture As CultureInfo

    Public Function LooksIsoDate(s As String) As Boolean
        Return IsoPattern.IsMatch(s)
    End Function

    ''' <summary>Text in the forms d MMMM yyyy [HH:mm:ss] or d/MM/yyyy [HH:mm:ss] -> 'yyyy-MM-dd HH:mm:ss'; else Nothing.</summary>
    Public Function AuDateToIso(s As String) As String
        If s.Length < 8 OrElse s.Length > 40 OrElse Not Char.IsDigit(s(0)) Then Return Nothing
        Dim d As DateTime
        If DateTime.TryParseExact(s.Trim(), AuFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        Return Nothing
    End Function

    ''' <summary>Parses date text: ISO first, then the Australian forms, then invariant and en-AU parsing.</summary>
    Public Function TryParseDate(v As Object, ByRef d As DateTime) As Boolean
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return False
        If TypeOf v Is DateTime Then d = CType(v, DateTime) : Return True
        If TypeOf v Is DateTimeOffset Then d = CType(v, DateTimeOffset).DateTime : Return True
        Dim s = Convert.ToString(v, CultureInfo.InvariantCulture).Trim()
        If DateTime.TryParseExact(s, IsoFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return True
        If DateTime.TryParseExact(s, AuFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return True
        If DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return True
        Try
            If auCulture Is Nothing Then auCulture = CultureInfo.GetCultureInfo("en-AU")
            Return DateTime.TryParse(s, auCulture, DateTimeStyles.None, d)
        Catch ex As CultureNotFoundException
            Return False
        End Try
    End Function

    Public Function ParseDate(v As Object) As DateTime
        Dim d As DateTime
        If TryParseDate(v, d) Then Return d
        Throw New FormatException("Cannot read '" & Convert.ToString(v, CultureInfo.InvariantCulture) & "' as a date/time.")
    End Function

    ''' <summary>'yyyy-MM-dd HH:mm:ss', with '.fff' only when the milliseconds are not zero.</summary>
    Public Function IsoText(d As DateTime) As String
        Return d.ToString(If(d.Millisecond <> 0, "yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture)
    End Function

End Module
