' Stand-in for Microsoft SQL Server (test/development use only): speaks part of TDS and runs on SQLite.
' This file: the SQLite side - loading db/*.sql, stored procedures, table types, running statements,
' result-set typing and the T-SQL functions registered on the connection.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Friend Class ProcParam
    Public Name As String          ' without @
    Public TypeName As String
    Public DefaultValue As Object = DBNull.Value
    Public HasDefault As Boolean
    Public IsOutput As Boolean
    Public IsReadOnly As Boolean
End Class

Friend Class ProcDef
    Public Name As String
    Public Params As New List(Of ProcParam)
    Public Statements As New List(Of List(Of Tok))
End Class

Friend Class TableType
    Public Name As String
    Public ColumnDefs As String
    Public ColumnNames As New List(Of String)
End Class

''' <summary>A parameter as the caller sent it (value already in SQLite form), or a TVP.</summary>
Friend Class CallArg
    Public Name As String = ""      ' without @
    Public Value As Object = DBNull.Value
    Public IsDefault As Boolean
    Public IsOutput As Boolean
    Public Type As TdsType
    Public TvpTypeName As String
    Public TvpColumns As List(Of String)
    Public TvpRows As List(Of Object())
End Class

Friend Class ResultSet
    Public Names As String()
    Public Types As TdsType()
    Public Rows As New List(Of Object())
End Class

Friend Class Outcome
    Public Result As ResultSet      ' Nothing for a statement without columns
    Public Kind As String           ' SELECT / INSERT / UPDATE / DELETE / ""
    Public Count As Long = -1
End Class

Friend Class ExecResult
    Public Outcomes As New List(Of Outcome)
    Public ErrorMessage As String
    Public Outputs As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
End Class

Friend Class SqlEngine
    Implements IDisposable

    Public ReadOnly Conn As SqliteConnection
    Private ReadOnly procs As New Dictionary(Of String, ProcDef)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly tableTypes As New Dictionary(Of String, TableType)(StringComparer.OrdinalIgnoreCase)
    Private raised As String

    Public Sub New(dbFolder As String)
        Conn = New SqliteConnection("Data Source=:memory:")
        Conn.Open()
        RegisterFunctions()
        If dbFolder IsNot Nothing AndAlso Directory.Exists(dbFolder) Then
            For Each f In Directory.GetFiles(dbFolder, "*.sql").OrderBy(Function(x) Path.GetFileName(x), StringComparer.Ordinal)
                For Each batch In SplitBatches(File.ReadAllText(f))
                    Try
                        LoadBatch(batch)
                    Catch ex As Exception
                        Throw New InvalidOperationException($"{Path.GetFileName(f)}: {ex.Message}{vbLf}in batch:{vbLf}{batch.Trim()}", ex)
                    End Try
                Next
            Next
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Conn.Dispose()
    End Sub

    ' ---------- loading ----------

    Private Shared Function NameAfter(t As List(Of Tok), ByRef i As Integer) As String
        ' reads [dbo.]name starting after index i; leaves i on the last name token
        Dim name As String = Nothing
        Dim j = NextSig(t, i)
        While j >= 0 AndAlso (t(j).Kind = TokKind.Word OrElse t(j).Kind = TokKind.Ident)
            name = t(j).Name : i = j
            If j + 1 < t.Count AndAlso t(j + 1).IsOp(".") Then j = NextSig(t, j + 1) Else Exit While
        End While
        Return name
    End Function

    Private Sub LoadBatch(batch As String)
        Dim t = Tokenize(batch)
        Dim i = NextSig(t, -1)
        If i >= 0 AndAlso t(i).IsWord("CREATE", "ALTER") Then
            Dim j = NextSig(t, i)
            If j >= 0 AndAlso t(j).IsWord("OR") Then j = NextSig(t, NextSig(t, j))
            If j >= 0 AndAlso t(j).IsWord("PROC", "PROCEDURE") Then LoadProc(t, j) : Return
            If j >= 0 AndAlso t(j).IsWord("TYPE") Then LoadType(t, j) : Return
        End If
        For Each st In SplitStatements(batch)
            Using cmd = Conn.CreateCommand()
                cmd.CommandText = Join(Rewrite(st))
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    Private Sub LoadType(t As List(Of Tok), i As Integer)
        Dim tt As New TableType With {.Name = NameAfter(t, i)}
        Dim open = i
        While open < t.Count AndAlso Not t(open).IsOp("(") : open += 1 : End While
        Dim close = MatchParen(t, open)
        Dim inner = t.GetRange(open + 1, close - open - 1)
        tt.ColumnDefs = Join(Rewrite(inner))
        For Each piece In SplitCommas(inner)
            Dim f = NextSig(piece, -1)
            If f >= 0 AndAlso Not piece(f).IsWord("PRIMARY", "UNIQUE", "CHECK", "INDEX", "CONSTRAINT", "FOREIGN") Then tt.ColumnNames.Add(piece(f).Name)
        Next
        ' A second CREATE TYPE with the same name quietly replaces the first one here. SQL Server
        ' refuses to create a type that already exists.
        tableTypes(tt.Name) = tt
    End Sub

    Private Sub LoadProc(t As List(Of Tok), i As Integer)
        Dim p As New ProcDef With {.Name = NameAfter(t, i)}
        Dim asIdx = i + 1, depth = 0
        While asIdx < t.Count
            If t(asIdx).IsOp("(") Then depth += 1
            If t(asIdx).IsOp(")") Then depth -= 1
            If depth = 0 AndAlso t(asIdx).IsWord("AS") Then Exit While
            asIdx += 1
        End While
        If asIdx >= t.Count Then Throw New InvalidOperationException("CREATE PROCEDURE " & p.Name & ": no AS found")
        Dim header = t.GetRange(i + 1, asIdx - i - 1)
        Dim f = NextSig(header, -1), l = PrevSig(header, header.Count)
        If f >= 0 AndAlso header(f).IsOp("(") AndAlso MatchParen(header, f) = l Then header = header.GetRange(f + 1, l - f - 1)
        For Each piece In SplitCommas(header)
            Dim sig = piece.Where(Function(x) x.Kind <> TokKind.Space AndAlso x.Kind <> TokKind.Comment).ToList()
            If sig.Count = 0 Then Continue For
            If sig(0).Kind <> TokKind.Var Then Throw New InvalidOperationException("CREATE PROCEDURE " & p.Name & ": bad parameter " & Join(piece))
            Dim pp As New ProcParam With {.Name = sig(0).Text.Substring(1)}
            Dim k = 1, typeToks As New List(Of String)
            While k < sig.Count AndAlso Not sig(k).IsOp("=") AndAlso Not sig(k).IsWord("OUTPUT", "OUT", "READONLY")
                typeToks.Add(sig(k).Name) : k += 1
            End While
            pp.TypeName = String.Join("", typeToks).Replace("dbo.", "", StringComparison.OrdinalIgnoreCase)
            If k < sig.Count AndAlso sig(k).IsOp("=") Then
                k += 1 : pp.HasDefault = True
                Dim neg = False
                If k < sig.Count AndAlso sig(k).IsOp("-") Then neg = True : k += 1
                If k < sig.Count Then
                    Dim d = sig(k)
                    If d.Kind = TokKind.Str Then
                        Dim s = d.Text.Substring(1, d.Text.Length - 2).Replace("''", "'")
                        pp.DefaultValue = If(AuDateToIso(s), s)
                    ElseIf d.Kind = TokKind.Num Then
                        Dim l64 As Long
                        If Long.TryParse(d.Text, NumberStyles.Integer, CultureInfo.InvariantCulture, l64) Then pp.DefaultValue = If(neg, -l64, l64) Else pp.DefaultValue = Double.Parse(d.Text, CultureInfo.InvariantCulture) * If(neg, -1, 1)
                    End If
                    k += 1
                End If
            End If
            For Each w In sig.Skip(k)
                If w.IsWord("OUTPUT", "OUT") Then pp.IsOutput = True
                If w.IsWord("READONLY") Then pp.IsReadOnly = True
            Next
            p.Params.Add(pp)
        Next
        ' body: strip an outer BEGIN ... END
        Dim body = t.GetRange(asIdx + 1, t.Count - asIdx - 1)
        Dim b = NextSig(body, -1)
        If b >= 0 AndAlso body(b).IsWord("BEGIN") Then
            Dim e = PrevSig(body, body.Count)
            If e >= 0 AndAlso body(e).IsOp(";") Then e = PrevSig(body, e)
            Dim d = 0, matchEnd = -1
            For x = b To body.Count - 1
                If body(x).IsWord("BEGIN", "CASE") Then d += 1
                If body(x).IsWord("END") Then
                    d -= 1
                    If d = 0 Then matchEnd = x : Exit For
                End If
            Next
            If matchEnd = e Then body = body.GetRange(b + 1, e - b - 1)
        End If
        For Each st In SplitStatements(Join(body))
            p.Statements.Add(Rewrite(st))
        Next
        ' A CREATE PROCEDURE for a name already loaded replaces the earlier definition without
        ' error, while SQL Server fails because the object exists. ALTER PROCEDURE likewise needs
        ' no existing procedure here, unlike SQL Server.
        procs(p.Name) = p
    End Sub

    Private Shared Function MatchParen(t As List(Of Tok), open As Integer) As Integer
        Dim d = 0
        For x = open To t.Count - 1
            If t(x).IsOp("(") Then d += 1
            If t(x).IsOp(")") Then
                d -= 1
                If d = 0 Then Return x
            End If
        Next
        Return t.Count - 1
    End Function

    Private Shared Function SplitCommas(t As List(Of Tok)) As List(Of List(Of Tok))
        Dim res As New List(Of List(Of Tok)), cur As New List(Of Tok), d = 0
        For Each x In t
            If x.IsOp("(") Then d += 1
            If x.IsOp(")") Then d -= 1
            If d = 0 AndAlso x.IsOp(",") Then res.Add(cur) : cur = New List(Of Tok) Else cur.Add(x)
        Next
        res.Add(cur)
        Return res
    End Function

    ' ---------- running ----------

    Public Function RunBatch(sql As String) As ExecResult
        Dim direct = DirectCall(sql, New List(Of CallArg))
        If direct IsNot Nothing Then Return direct
        Dim res As New ExecResult
        raised = Nothing
        Try
            Dim stmts = SplitStatements(sql).Select(Function(s) Rewrite(s)).ToList()
            RunStatements(stmts, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), New HashSet(Of String)(StringComparer.OrdinalIgnoreCase), res)
        Catch ex As Exception
            res.ErrorMessage = ErrorText(ex)
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Text that calls a stored procedure ("[EXEC] name @a, @b" or "name @P = @a"): runs the procedure with
    ''' the arguments taken from the text's own parameters or literals; Nothing for any other text.
    ''' </summary>
    Private Function DirectCall(text As String, args As List(Of CallArg)) As ExecResult
        Dim m = Regex.Match(text, "^\s*(?:EXEC(?:UTE)?\s+)?(?:\[?dbo\]?\.)?\[?(\w+)\]?\s*(.*?)\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim p As ProcDef = Nothing
        If Not m.Success OrElse Not procs.TryGetValue(m.Groups(1).Value, p) Then Return Nothing
        Dim callArgs As New List(Of CallArg)
        Dim parts = If(m.Groups(2).Value = "", Array.Empty(Of String)(), m.Groups(2).Value.Split(","c))
        For i = 0 To parts.Length - 1
            Dim part = parts(i).Trim()
            Dim name = If(i < p.Params.Count, p.Params(i).Name, "")
            Dim eq = part.IndexOf("="c)
            If eq > 0 AndAlso part.StartsWith("@") Then name = part.Substring(1, eq - 1).Trim() : part = part.Substring(eq + 1).Trim()
            If part.StartsWith("@") Then
                Dim src = args.FirstOrDefault(Function(a) a.Name.Equals(part.Substring(1), StringComparison.OrdinalIgnoreCase))
                callArgs.Add(If(src Is Nothing, New CallArg With {.Name = name}, New CallArg With {.Name = name, .Value = src.Value, .Type = src.Type, .TvpColumns = src.TvpColumns, .TvpRows = src.TvpRows, .TvpTypeName = src.TvpTypeName}))
            ElseIf part.Equals("NULL", StringComparison.OrdinalIgnoreCase) Then
                callArgs.Add(New CallArg With {.Name = name})
            Else
                Dim l As Long
                ' A literal argument that is not a whole number, such as 2.5, is passed on as the
                ' text '2.5'. SQL Server would pass a numeric value.
                callArgs.Add(New CallArg With {.Name = name, .Value = If(Long.TryParse(part, l), CObj(l), part.Trim("'"c))})
            End If
        Next
        Return RunProc(p.Name, callArgs)
    End Function

    Public Function RunProc(procName As String, args As List(Of CallArg)) As ExecResult
        Dim res As New ExecResult
        Dim binds As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim tvps As New Dictionary(Of String, CallArg)(StringComparer.OrdinalIgnoreCase)
        Dim stmts As List(Of List(Of Tok))
        Dim rest As IEnumerable(Of CallArg) = args
        raised = Nothing
        Try
            Dim p As ProcDef = Nothing
            If procName.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                If args.Count = 0 Then Throw New InvalidOperationException("sp_executesql needs a statement")
                Dim unsupplied = args.Skip(2).FirstOrDefault(Function(x) x.IsDefault)
                If unsupplied IsNot Nothing Then Throw New InvalidOperationException("The parameterized query '" & Convert.ToString(args(1).Value) & Convert.ToString(args(0).Value) & "' expects the parameter '@" & unsupplied.Name & "', which was not supplied.")
                Dim direct = DirectCall(Convert.ToString(args(0).Value), args.Skip(2).ToList())
                If direct IsNot Nothing Then Return direct
                stmts = SplitStatements(Convert.ToString(args(0).Value)).Select(Function(s) Rewrite(s)).ToList()
                rest = args.Skip(2)
            ElseIf procs.TryGetValue(procName, p) Then
                stmts = p.Statements
                For Each pp In p.Params
                    Dim a = args.FirstOrDefault(Function(x) x.Name.Equals(pp.Name, StringComparison.OrdinalIgnoreCase))
                    If pp.IsReadOnly OrElse (a IsNot Nothing AndAlso a.TvpRows IsNot Nothing) Then
                        tvps(pp.Name) = If(a, New CallArg With {.Name = pp.Name})
                        If a IsNot Nothing AndAlso tableTypes.ContainsKey(pp.TypeName) Then a.TvpTypeName = pp.TypeName
                        If a Is Nothing Then tvps(pp.Name).TvpTypeName = pp.TypeName
                    ElseIf a Is Nothing OrElse a.IsDefault Then
                        If Not pp.HasDefault Then Throw New InvalidOperationException("Procedure or function '" & procName & "' expects parameter '@" & pp.Name & "', which was not supplied.")
                        binds(pp.Name) = pp.DefaultValue
                    Else
                        binds(pp.Name) = a.Value
                    End If
                Next
                ' Arguments the header does not declare are bound as extra values here. SQL Server
                ' rejects a call that passes a parameter the procedure does not have.
                rest = args.Where(Function(x) Not p.Params.Any(Function(pp) pp.Name.Equals(x.Name, StringComparison.OrdinalIgnoreCase)))
            Else
                Throw New InvalidOperationException("Could not find stored procedure '" & procName & "'.")
            End If
            For Each a In rest
                If a.TvpRows IsNot Nothing Then tvps(a.Name) = a Else binds(a.Name) = If(a.Value, DBNull.Value)
            Next
            For Each a In tvps.Values : CreateTvpTable(a) : Next
            RunStatements(stmts, binds, New HashSet(Of String)(tvps.Keys, StringComparer.OrdinalIgnoreCase), res)
        Catch ex As Exception
            res.ErrorMessage = ErrorText(ex)
        Finally
            For Each name In tvps.Keys
                Try
                    Exec("DROP TABLE IF EXISTS temp." & Quote(name))
                Catch
                End Try
            Next
        End Try
        Return res
    End Function

    Private Shared Function Quote(name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function

    Friend Sub Exec(sql As String, ParamArray values As Object())
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = sql
            For x = 0 To values.Length - 1 : cmd.Parameters.AddWithValue("@p" & x, If(values(x), DBNull.Value)) : Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub CreateTvpTable(a As CallArg)
        Dim tt As TableType = Nothing
        Dim typeName = If(a.TvpTypeName, "")
        If typeName.Contains("."c) Then typeName = typeName.Substring(typeName.LastIndexOf("."c) + 1)
        typeName = typeName.Trim("["c, "]"c)
        Dim cols As List(Of String)
        Dim nCols = If(a.TvpColumns IsNot Nothing, a.TvpColumns.Count, 0)
        Exec("DROP TABLE IF EXISTS temp." & Quote(a.Name))
        If tableTypes.TryGetValue(typeName, tt) Then
            cols = tt.ColumnNames
            Exec("CREATE TEMP TABLE " & Quote(a.Name) & " (" & tt.ColumnDefs & ")")
        Else
            ' A TVP whose type was never declared with CREATE TYPE still gets a table here, built
            ' from the column names SqlClient sent. SQL Server would fail the call because it
            ' cannot find the type.
            cols = Enumerable.Range(0, nCols).Select(Function(x) If(String.IsNullOrEmpty(a.TvpColumns(x)), "Col" & (x + 1), a.TvpColumns(x))).ToList()
            If cols.Count = 0 Then cols.Add("Col1")
            Exec("CREATE TEMP TABLE " & Quote(a.Name) & " (" & String.Join(", ", cols.Select(AddressOf Quote)) & ")")
        End If
        If a.TvpRows Is Nothing OrElse a.TvpRows.Count = 0 Then Return
        Dim n = Math.Min(cols.Count, nCols)
        Dim sql = "INSERT INTO temp." & Quote(a.Name) & " (" & String.Join(", ", cols.Take(n).Select(AddressOf Quote)) & ") VALUES (" &
                  String.Join(", ", Enumerable.Range(0, n).Select(Function(x) "@p" & x)) & ")"
        For Each row In a.TvpRows
            Exec(sql, row.Take(n).ToArray())
        Next
    End Sub

    Private Function ErrorText(ex As Exception) As String
        If raised IsNot Nothing Then
            Dim m = raised : raised = Nothing : Return m
        End If
        If TypeOf ex Is SqliteException Then
            Dim m = ex.Message
            ' "SQLite Error 1: 'near "x": syntax error'." -> the inner text
            Dim a = m.IndexOf("'"c), b = m.LastIndexOf("'"c)
            If m.StartsWith("SQLite Error", StringComparison.Ordinal) AndAlso a > 0 AndAlso b > a Then Return m.Substring(a + 1, b - a - 1)
            Return m
        End If
        Return ex.Message
    End Function

    Private Sub RunStatements(stmts As List(Of List(Of Tok)), binds As Dictionary(Of String, Object), tvpNames As HashSet(Of String), res As ExecResult)
        For Each st In stmts
            Dim fw = FirstWord(st)
            If fw = "SET" OrElse fw = "PRINT" Then Continue For
            Dim toks As New List(Of Tok)(st)
            Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For x = 0 To toks.Count - 1
                If toks(x).Kind = TokKind.Var AndAlso Not toks(x).Text.StartsWith("@@") Then
                    Dim name = toks(x).Text.Substring(1)
                    If tvpNames.Contains(name) Then
                        toks(x) = New Tok(TokKind.Ident, "temp." & Quote(name))
                    Else
                        toks(x) = New Tok(TokKind.Var, "@" & name.ToLowerInvariant())
                        used.Add(name.ToLowerInvariant())
                    End If
                End If
            Next
            Dim oc As New Outcome With {.Kind = CommandKind(toks)}
            Using cmd = Conn.CreateCommand()
                cmd.CommandText = Join(toks)
                For Each u In used
                    Dim v As Object = Nothing
                    ' An @name that nothing binds runs as NULL here. SQL Server would fail the
                    ' statement with "Must declare the scalar variable".
                    If Not binds.TryGetValue(u, v) OrElse v Is Nothing Then v = DBNull.Value
                    cmd.Parameters.AddWithValue("@" & u, v)
                Next
                Using rdr = cmd.ExecuteReader()
                    If rdr.FieldCount > 0 Then
                        Dim rs As New ResultSet With {.Names = New String(rdr.FieldCount - 1) {}, .Types = New TdsType(rdr.FieldCount - 1) {}}
                        Dim decl = DeclaredTypes(cmd.CommandText, rdr.FieldCount)
                        For c = 0 To rdr.FieldCount - 1 : rs.Names(c) = rdr.GetName(c) : Next
                        While rdr.Read()
                            Dim row(rdr.FieldCount - 1) As Object
                            rdr.GetValues(row)
                            rs.Rows.Add(row)
                        End While
                        ' SELECT RAISERROR(...) WHERE ... that did not fire: not a result set for the caller
                        If rs.Names.All(Function(nm) nm.StartsWith("RAISERROR(", StringComparison.OrdinalIgnoreCase)) Then Continue For
                        If rs.Names.All(Function(nm) nm.StartsWith("@")) Then
                            If rs.Rows.Count > 0 Then
                                For c = 0 To rs.Names.Length - 1
                                    res.Outputs(rs.Names(c).Substring(1)) = rs.Rows(0)(c)
                                    binds(rs.Names(c).Substring(1)) = rs.Rows(0)(c)
                                Next
                            End If
                            Continue For
                        End If
                        For c = 0 To rs.Names.Length - 1
                            rs.Types(c) = If(decl(c) IsNot Nothing, TypeFromDecl(decl(c), rs.Rows, c), InferType(rs.Rows, c))
                            For Each row In rs.Rows
                                Try
                                    row(c) = TdsType.Coerce(rs.Types(c), row(c))
                                Catch ex As Exception
                                    Throw New InvalidOperationException($"Column '{rs.Names(c)}': {ex.Message}")
                                End Try
                            Next
                        Next
                        oc.Result = rs
                        oc.Kind = "SELECT"
                        oc.Count = rs.Rows.Count
                    End If
                    If oc.Result Is Nothing AndAlso oc.Kind <> "" AndAlso oc.Kind <> "SELECT" Then oc.Count = Math.Max(0, rdr.RecordsAffected)
                End Using
            End Using
            res.Outcomes.Add(oc)
        Next
    End Sub

    ''' <summary>The declared type of each result column that comes straight from a table column, else Nothing.</summary>
    Private Function DeclaredTypes(sql As String, n As Integer) As String()
        Dim res(n - 1) As String
        Dim stmt As SQLitePCL.sqlite3_stmt = Nothing
        If SQLitePCL.raw.sqlite3_prepare_v2(Conn.Handle, sql, stmt) = 0 AndAlso stmt IsNot Nothing Then
            Using stmt
                For c = 0 To Math.Min(n, SQLitePCL.raw.sqlite3_column_count(stmt)) - 1
                    res(c) = SQLitePCL.raw.sqlite3_column_decltype(stmt, c).utf8_to_string()
                Next
            End Using
        End If
        Return res
    End Function

    Private Shared Function FitsInt32(rows As List(Of Object()), c As Integer) As Boolean
        For Each r In rows
            If TypeOf r(c) Is Long AndAlso (CLng(r(c)) > Integer.MaxValue OrElse CLng(r(c)) < Integer.MinValue) Then Return False
        Next
        Return True
    End Function

    Private Shared Function TypeFromDecl(decl As String, rows As List(Of Object()), c As Integer) As TdsType
        Dim d = decl.ToUpperInvariant().Trim()
        ' SMALLINT and TINYINT columns also come back as int here, not as SQL Server's smallint
        ' and tinyint.
        If d.Contains("INT") Then Return If(d.Contains("BIGINT") OrElse Not FitsInt32(rows, c), TdsType.BigInt, TdsType.Int)
        If d.Contains("BIT") OrElse d.Contains("BOOL") Then Return TdsType.Bit
        If d.Contains("DEC") OrElse d.Contains("NUMERIC") OrElse d.Contains("MONEY") Then
            ' DECIMAL or NUMERIC declared with no precision gets scale 2 here. In SQL Server such
            ' a column is decimal(18,0), so its values would be whole numbers there.
            Dim scale = If(d.Contains("MONEY"), 4, 2)
            Dim m = Regex.Match(d, "\(\s*(\d+)\s*(,\s*(\d+)\s*)?\)")
            If m.Success Then scale = If(m.Groups(3).Success, Integer.Parse(m.Groups(3).Value), 0)
            Return TdsType.Dec(CByte(Math.Min(scale, 38)))
        End If
        ' REAL is sent as an 8-byte float here, whereas SQL Server's real is a 4-byte float(24).
        If d.Contains("REAL") OrElse d.Contains("FLOA") OrElse d.Contains("DOUB") Then Return TdsType.Float
        If d = "DATE" Then Return TdsType.DateOnly
        ' A TIMESTAMP column is treated as datetime here. In SQL Server, timestamp is a synonym
        ' for rowversion, an 8-byte binary value.
        If d.Contains("DATETIME") OrElse d.Contains("TIMESTAMP") Then Return TdsType.DateTime
        If d.Contains("BLOB") OrElse d.Contains("BINARY") OrElse d.Contains("IMAGE") Then Return TdsType.VarBinary
        Return TdsType.NVarChar
    End Function

    Private Shared Function InferType(rows As List(Of Object()), c As Integer) As TdsType
        Dim ints = 0, reals = 0, texts = 0, blobs = 0, dates = 0
        For Each r In rows
            Dim v = r(c)
            If TypeOf v Is Long Then
                ints += 1
            ElseIf TypeOf v Is Double Then
                reals += 1
            ElseIf TypeOf v Is String Then
                texts += 1
                If LooksIsoDate(CStr(v)) Then dates += 1
            ElseIf TypeOf v Is Byte() Then
                blobs += 1
            End If
        Next
        If texts > 0 Then Return If(texts = dates AndAlso ints + reals + blobs = 0, TdsType.DateTime, TdsType.NVarChar)
        If blobs > 0 Then Return If(ints + reals = 0, TdsType.VarBinary, TdsType.NVarChar)
        If reals > 0 Then Return TdsType.Float
        If ints > 0 Then Return If(FitsInt32(rows, c), TdsType.Int, TdsType.BigInt)
        Return TdsType.NVarChar
    End Function

    ' ---------- T-SQL functions ----------

    Private Shared Function IsNull(v As Object) As Boolean
        Return v Is Nothing OrElse TypeOf v Is DBNull
    End Function

    Private Shared Function Part(p As Object) As String
        Select Case Convert.ToString(p).Trim().ToLowerInvariant()
            Case "day", "dd", "d" : Return "day"
            Case "month", "mm", "m" : Return "month"
            Case "year", "yy", "yyyy" : Return "year"
            Case "hour", "hh" : Return "hour"
            Case "minute", "mi", "n" : Return "minute"
            Case "second", "ss", "s" : Return "second"
            Case "week", "wk", "ww" : Return "week"
            ' Date parts that SQL Server accepts, such as quarter, dayofyear, weekday and
            ' millisecond, throw here.
            Case Else : Throw New InvalidOperationException("Unsupported date part '" & Convert.ToString(p) & "'")
        End Select
    End Function

    Private Shared Function DateAdd(p As Object, n As Object, d As Object) As Object
        If IsNull(n) OrElse IsNull(d) Then Return DBNull.Value
        Dim dt = ParseDate(d), k = Part(p), num = Convert.ToDouble(n, CultureInfo.InvariantCulture)
        Dim r As DateTime
        Select Case k
            Case "day" : r = dt.AddDays(Math.Truncate(num))
            Case "week" : r = dt.AddDays(7 * Math.Truncate(num))
            Case "month" : r = dt.AddMonths(CInt(Math.Truncate(num)))
            Case "year" : r = dt.AddYears(CInt(Math.Truncate(num)))
            Case "hour" : r = dt.AddHours(Math.Truncate(num))
            Case "minute" : r = dt.AddMinutes(Math.Truncate(num))
            Case Else : r = dt.AddSeconds(Math.Truncate(num))
        End Select
        Dim dateOnlyIn = TypeOf d Is String AndAlso CStr(d).Trim().Length <= 10 AndAlso LooksIsoDate(CStr(d).Trim())
        If dateOnlyIn AndAlso r.TimeOfDay = TimeSpan.Zero Then Return r.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        Return IsoText(r)
    End Function

    Private Shared Function DateDiff(p As Object, a As Object, b As Object) As Object
        If IsNull(a) OrElse IsNull(b) Then Return DBNull.Value
        Dim x = ParseDate(a), y = ParseDate(b)
        Select Case Part(p)
            Case "day" : Return CLng((y.Date - x.Date).TotalDays)
            Case "week" : Return CLng((y.Date.AddDays(-CInt(y.DayOfWeek)) - x.Date.AddDays(-CInt(x.DayOfWeek))).TotalDays / 7)
            Case "month" : Return CLng((y.Year - x.Year) * 12 + y.Month - x.Month)
            Case "year" : Return CLng(y.Year - x.Year)
            Case "hour" : Return CLng(Math.Floor((y - x.Date).TotalHours) - Math.Floor((x - x.Date).TotalHours))
            Case "minute" : Return CLng(Math.Floor((y - x.Date).TotalMinutes) - Math.Floor((x - x.Date).TotalMinutes))
            Case Else : Return CLng(Math.Floor((y - x.Date).TotalSeconds) - Math.Floor((x - x.Date).TotalSeconds))
        End Select
    End Function

    Private Function Raise(msg As Object) As Object
        raised = If(IsNull(msg), "RAISERROR", Convert.ToString(msg, CultureInfo.InvariantCulture))
        Throw New InvalidOperationException(raised)
    End Function

    Private Sub RegisterFunctions()
        ' GETDATE() returns local time as text, to the whole second. SQL Server's GETDATE() is a
        ' datetime value with milliseconds (to 1/300 s), so two calls within one second compare
        ' equal here but usually not there.
        Conn.CreateFunction(Of Object)("GETDATE", Function() DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
        Conn.CreateFunction(Of Object, Object)("LEN", Function(s) If(IsNull(s), DBNull.Value, CObj(CLng(Convert.ToString(s, CultureInfo.InvariantCulture).TrimEnd(" "c).Length))))
        Conn.CreateFunction(Of Object, Object, Object, Object)("DATEADD", AddressOf DateAdd)
        Conn.CreateFunction(Of Object, Object, Object, Object)("DATEDIFF", AddressOf DateDiff)
        Conn.CreateFunction(Of Object, Object)("YEAR", Function(d) If(IsNull(d), DBNull.Value, CObj(CLng(ParseDate(d).Year))))
        Conn.CreateFunction(Of Object, Object)("MONTH", Function(d) If(IsNull(d), DBNull.Value, CObj(CLng(ParseDate(d).Month))))
        Conn.CreateFunction(Of Object, Object)("DAY", Function(d) If(IsNull(d), DBNull.Value, CObj(CLng(ParseDate(d).Day))))
        Dim charIndex = Function(needle As Object, hay As Object, start As Object) As Object
                            If IsNull(needle) OrElse IsNull(hay) Then Return DBNull.Value
                            Dim s = Math.Max(0, If(IsNull(start), 1, Convert.ToInt32(start)) - 1)
                            Dim h = Convert.ToString(hay, CultureInfo.InvariantCulture)
                            If s > h.Length Then Return 0L
                            ' The search here is always ordinal and case-insensitive, while SQL
                            ' Server follows the collation of the arguments. An empty needle gives
                            ' the start position here (CHARINDEX('', 'abc') gives 1), whereas SQL
                            ' Server returns 0.
                            Return CLng(h.IndexOf(Convert.ToString(needle, CultureInfo.InvariantCulture), s, StringComparison.OrdinalIgnoreCase) + 1)
                        End Function
        Conn.CreateFunction(Of Object, Object, Object)("CHARINDEX", Function(a, b) charIndex(a, b, Nothing))
        Conn.CreateFunction(Of Object, Object, Object, Object)("CHARINDEX", charIndex)
        Conn.CreateFunction(Of Object, Object, Object)("tsql_left", Function(s, n)
                                                                        If IsNull(s) OrElse IsNull(n) Then Return DBNull.Value
                                                                        Dim t = Convert.ToString(s, CultureInfo.InvariantCulture)
                                                                        ' A negative length gives an empty string here. SQL
                                                                        ' Server's LEFT raises "Invalid length parameter
                                                                        ' passed to the left function".
                                                                        Return t.Substring(0, Math.Max(0, Math.Min(t.Length, Convert.ToInt32(n))))
                                                                    End Function)
        Conn.CreateFunction(Of Object, Object, Object)("tsql_right", Function(s, n)
                                                                         If IsNull(s) OrElse IsNull(n) Then Return DBNull.Value
                                                                         Dim t = Convert.ToString(s, CultureInfo.InvariantCulture)
                                                                         ' A negative length likewise gives '' here, where
                                                                         ' SQL Server's RIGHT raises an invalid-length error.
                                                                         Dim k = Math.Max(0, Math.Min(t.Length, Convert.ToInt32(n)))
                                                                         Return t.Substring(t.Length - k)
                                                                     End Function)
        Conn.CreateFunction(Of Object, Object)("RAISERROR", AddressOf Raise)
        ' Severity and state are ignored, so every RAISERROR fails the call here. In SQL Server, a
        ' severity of 10 or below only sends an informational message and the call goes on.
        Conn.CreateFunction(Of Object, Object, Object)("RAISERROR", Function(m, a) Raise(m))
        Conn.CreateFunction(Of Object, Object, Object, Object)("RAISERROR", Function(m, a, b) Raise(m))
    End Sub

End Class
