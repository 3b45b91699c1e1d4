' Stand-in for Microsoft SQL Server (test/development use only): speaks part of TDS 7.4 (what
' System.Data.SqlClient uses) and runs the work on SQLite (Microsoft.Data.Sqlite), in memory.
'
' Run:  dotnet run --project stubs/SqlServer [-- --port N] [--db PATH]
'   port: --port N, else environment variable SQLSERVER_STANDIN_PORT, else 14333 (binds 127.0.0.1 only)
'   db:   --db PATH, else the first "db" folder found walking up from the current directory
' Connect with: Data Source=127.0.0.1,PORT;Initial Catalog=EasyService;User ID=sa;Password=sa;Encrypt=False
' Any login is accepted. No TLS. Tests can also start it in-process: New SqlServerStandIn.TdsServer(dbFolder).Start()
'
' ===== THE CONVENTION for db/*.sql =====
' db/*.sql files are T-SQL-flavoured SQLite, loaded in ordinal file-name order into a fresh in-memory
' database each time the server starts. Each file is split into batches on lines that hold only GO
' (case-insensitive). A batch is one of:
' 1. CREATE TYPE Name AS TABLE (Col1 type, Col2 type, ...)
'      A table type for table-valued parameters; its column names (in order) and definitions are kept.
' 2. CREATE PROCEDURE name (or CREATE PROC; optional dbo. and [brackets]), then a parameter list
'    (optionally in parentheses): @Name type [= default] [OUTPUT|OUT] [READONLY], comma separated,
'    then the keyword AS, then the body (an optional outer BEGIN ... END is stripped).
'      Stored, not run. Procedure names are matched case-insensitively. Defaults are literals:
'      a number, a string ('...' or N'...'), or NULL.
' 3. Anything else: plain SQL run at once (CREATE TABLE, CREATE VIEW, CREATE INDEX, INSERT seed rows,
'    CREATE TRIGGER ... BEGIN ... END), through the same T-SQL rewrites as everything else.
'    Tables should use "ID INTEGER PRIMARY KEY" for identity columns (SQLite's rowid alias);
'    "INT IDENTITY(1,1)" is turned into that, but only INTEGER PRIMARY KEY numbers rows by itself.
'
' Calling a procedure:
' - Each header parameter is bound as the SQLite named parameter @Name (names match without regard
'   to case): the value the caller sent (NULL included); if the caller left it out or sent it as
'   "default" (SqlClient does that for a value of Nothing), the header default; with no header default
'   the call fails as SQL Server's does ("Procedure or function 'X' expects parameter '@Y', which was
'   not supplied."). A parameter the caller sent that is not in the header is bound too (so sp_executesql
'   and loose headers work). An @name used in the body that nothing binds is NULL.
' - SQL text with parameters (sp_executesql) fails in the same way when a parameter comes as "default":
'   "The parameterized query '...' expects the parameter '@Y', which was not supplied.".
' - Table-valued parameters: a parameter declared "@X TypeName READONLY" (or any TVP sent) becomes a
'   TEMP table named X (the name without @) with the type's columns (by position; for an unknown
'   type, the column names SqlClient sent, else Col1..n), filled with the rows sent, dropped after
'   the call. Write "FROM X" in the body ("FROM @X" is also accepted).
' - The body is split into statements on ';' (outside quotes, brackets, comments, parentheses,
'   CASE..END and trigger BEGIN..END) and run in order. Statements starting with SET (NOCOUNT,
'   ISOLATION LEVEL, ...) or PRINT are ignored. There are no T-SQL variables, DECLARE, IF or
'   WHILE: every statement is SQLite SQL. A failing statement stops the call (and a batch); what
'   ran before it stays done (unless the caller's transaction is rolled back).
' - Every statement that returns columns is a result set sent to the caller - EXCEPT a result set
'   whose column names all start with @: its first row sets those OUTPUT parameters and it is not
'   sent, e.g.  SELECT last_insert_rowid() AS [@NewID];   (later statements see @NewID too).
'   OUTPUT parameters not set that way return the value that was passed in (or NULL).
' - Errors: the function RAISERROR(message) throws, so
'     SELECT RAISERROR('Code already used') WHERE EXISTS (SELECT 1 FROM T WHERE Code = @Code);
'   fails the call and the caller gets a SqlException whose Message is that text. When it does not
'   fire, its empty result set is not sent (as long as the column is not given an alias). Any
'   SQLite error also becomes a SqlException (number 50000, class 16).
' - Row counts (for ExecuteNonQuery) are always sent; SET NOCOUNT ON is ignored.
' SQL batches and sp_executesql text (parameterised CommandType.Text) run through the same
' splitting and rewrites, with parameters bound the same way.
' Text that is only a procedure call, "[EXEC] name @a, @b" or "name @P = @a", runs that procedure
' with those arguments (the text's own parameters or literals), as SQL Server does.
'
' Types. Values are stored as SQLite values: integers, bit (0/1), decimal/money and float as REAL,
' strings as TEXT, binary as BLOB, and dates as TEXT: datetime parameters arrive as
' 'yyyy-MM-dd HH:mm:ss' (with .fff only if the milliseconds are not zero; a date-only DateTime
' still gets 00:00:00), SqlDbType.Date as 'yyyy-MM-dd'. Compare dates with date(col) when a column
' may hold both forms. Result columns are typed from the column's declared type: *INT* -> int
' (BIGINT -> bigint), BIT/BOOL -> bit, DECIMAL/NUMERIC/MONEY -> decimal (scale from the declaration,
' 4 for money, 2 if none), REAL/FLOAT/DOUBLE -> float, DATE -> date, DATETIME/SMALLDATETIME/DATETIME2
' -> datetime, BLOB/VARBINARY/IMAGE/BINARY -> varbinary(max), anything else -> nvarchar(max).
' Expression columns (no declared type) are typed from their values: integer -> int (bigint if
' needed), real -> float, blob -> varbinary, text -> datetime if every value is ISO
' yyyy-MM-dd[ HH:mm:ss[.fff]], else nvarchar; all NULL -> nvarchar. A date column value that
' cannot be read as a date fails the statement with a clear error ('' reads as 1900-01-01, as in
' SQL Server). datetime travels as SQL Server's datetime, so milliseconds come back to 1/300 s.
'
' T-SQL rewrites applied to every statement (and to the db files): dbo. prefixes dropped;
' SELECT TOP n / TOP (n) -> LIMIT n at the end of that query; ISNULL(a,b) -> ifnull(a,b);
' a + with a string literal directly on either side -> ||; N'...' -> '...'; (max) in type names
' dropped; IDENTITY(1,1) dropped; @@IDENTITY and SCOPE_IDENTITY() -> last_insert_rowid();
' string literals (and string parameter values) in the forms 'd MMMM yyyy', 'd MMMM yyyy HH:mm:ss',
' 'd/MM/yyyy', 'd/MM/yyyy HH:mm:ss' -> 'yyyy-MM-dd HH:mm:ss'; a statement starting with RAISERROR
' gets SELECT in front. [bracketed] identifiers work as they are.
' Functions registered: GETDATE() (local time 'yyyy-MM-dd HH:mm:ss'), LEN (ignores trailing
' spaces), DATEADD(part, n, d), DATEDIFF(part, a, b) with the part as a bare word
' (day/dd/d, month/mm/m, year/yy/yyyy, hour/hh, minute/mi/n, second/ss/s, week/wk), YEAR(d),
' MONTH(d), DAY(d), CHARINDEX(needle, haystack[, start]), LEFT(s, n), RIGHT(s, n), RAISERROR(msg).
' Dates given to them may be text in any of the forms above.
'
' Transactions: SqlTransaction Begin/Commit/Rollback work. There is one SQLite connection per server;
' a session's BEGIN opens the SQLite transaction if none is open and makes the session an owner;
' COMMIT by the last owner commits; ROLLBACK rolls back for every owner. Other sessions' statements
' meanwhile run inside the open transaction (no blocking). A session that disconnects or is reset
' by the pool while owning a transaction rolls it back. No savepoints, no distributed transactions.
' ======================================
Imports System.IO
Imports System.Threading

Module Program

    Function Main(args As String()) As Integer
        Dim port = 14333
        Dim envPort = Environment.GetEnvironmentVariable("SQLSERVER_STANDIN_PORT")
        If Not String.IsNullOrWhiteSpace(envPort) Then port = Integer.Parse(envPort)
        Dim db As String = Nothing
        For i = 0 To args.Length - 2
            If args(i) = "--port" Then port = Integer.Parse(args(i + 1))
            If args(i) = "--db" Then db = args(i + 1)
        Next
        If db Is Nothing Then
            Dim dir = New DirectoryInfo(Directory.GetCurrentDirectory())
            While dir IsNot Nothing AndAlso Not Directory.Exists(Path.Combine(dir.FullName, "db"))
                dir = dir.Parent
            End While
            If dir IsNot Nothing Then db = Path.Combine(dir.FullName, "db")
        End If
        If db Is Nothing OrElse Not Directory.Exists(db) Then
            Console.Error.WriteLine("No db folder (" & If(db, "none found") & "); starting with an empty database.")
        End If

        Dim server As New TdsServer(db, port)
        Try
            server.Start()
        Catch ex As Exception
            Console.Error.WriteLine("Could not start: " & ex.Message)
            Return 1
        End Try
        Console.WriteLine("listening on 127.0.0.1:" & server.Port)
        Console.Out.Flush()

        Dim done As New ManualResetEventSlim(False)
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               done.Set()
                                           End Sub
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub(sender, e) done.Set()
        done.Wait()
        server.Stop()
        Return 0
    End Function

End Module
