' Stand-in for Microsoft SQL Server (test/development use only): speaks part of TDS and runs on SQLite.
' This file: the TCP server, TDS packets, PRELOGIN/LOGIN7, SQL batches, RPC, transactions and attention.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' A SQL Server stand-in for tests: listens on 127.0.0.1 only, speaks the part of TDS 7.4 that
''' System.Data.SqlClient uses, and runs the work on a fresh in-memory SQLite database built at
''' Start from dbFolder/*.sql (see the convention in Program.vb).
''' </summary>
Public Class TdsServer
    Implements IDisposable

    Private Class Session
        Public Client As TcpClient
        Public Stream As NetworkStream
        Public Spid As Integer
        Public PacketSize As Integer = 4096
        Public TxId As Long
        Public NegotiatedSize As Integer
        Public Sub Close()
            Try
                Client?.Close()
            Catch
            End Try
        End Sub
    End Class

    Private ReadOnly dbFolder As String
    Private ReadOnly wantedPort As Integer
    Private listener As TcpListener
    Private engine As SqlEngine
    Private ReadOnly gate As New Object()
    Private ReadOnly sessions As New List(Of Session)
    Private ReadOnly txOwners As New HashSet(Of Session)
    Private nextSpid As Integer = 51
    Private nextTxId As Long
    Private _port As Integer
    Private stopping As Boolean

    Public Sub New(dbFolder As String, Optional port As Integer = 0)
        Me.dbFolder = dbFolder
        wantedPort = port
    End Sub

    ''' <summary>The port listened on (known after Start; a free one is picked when 0 was asked for).</summary>
    Public ReadOnly Property Port As Integer
        Get
            Return _port
        End Get
    End Property

    Public Sub Start()
        If listener IsNot Nothing Then Throw New InvalidOperationException("The server is already started.")
        engine = New SqlEngine(dbFolder)
        ' SQL Server listens on its configured addresses and port, but this listens only on the
        ' loopback address, and a port of 0 takes any free port.
        listener = New TcpListener(IPAddress.Loopback, wantedPort)
        listener.Start()
        _port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True, .Name = "TDS accept " & _port}
        t.Start()
    End Sub

    Public Sub [Stop]()
        stopping = True
        Try
            listener?.Stop()
        Catch
        End Try
        Dim all As Session()
        SyncLock gate
            all = sessions.ToArray()
        End SyncLock
        For Each s In all : s.Close() : Next
        SyncLock gate
            engine?.Dispose()
            engine = Nothing
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

    Private Sub AcceptLoop()
        While Not stopping
            Dim s As New Session
            Try
                s.Client = listener.AcceptTcpClient()
                s.Client.NoDelay = True
                s.Stream = s.Client.GetStream()
            Catch ex As Exception
                If stopping Then Exit While
                s.Close()
                Continue While
            End Try
            SyncLock gate
                s.Spid = nextSpid : nextSpid += 1
                sessions.Add(s)
            End SyncLock
            Dim t As New Thread(Sub() Serve(s)) With {.IsBackground = True, .Name = "TDS session " & s.Spid}
            t.Start()
        End While
    End Sub

    Private Sub Serve(s As Session)
        Try
            Do
                Dim type As Byte, status As Byte
                Dim payload = ReadMessage(s, type, status)
                If payload Is Nothing Then Exit Do
                Dim reply = Handle(s, type, status, payload)
                If reply IsNot Nothing Then Send(s, reply)
                If type = &H10 AndAlso s.NegotiatedSize > 0 Then s.PacketSize = s.NegotiatedSize
            Loop
        Catch ex As Exception
            ' a client that goes away is normal; anything else is a stand-in bug worth seeing
            If Not (stopping OrElse TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException) Then
                Console.Error.WriteLine("SQL Server stand-in: session " & s.Spid & " failed: " & ex.ToString())
            End If
        Finally
            SyncLock gate
                If txOwners.Contains(s) Then
                    Try
                        RollbackTx(s)
                    Catch
                    End Try
                End If
                sessions.Remove(s)
            End SyncLock
            s.Close()
        End Try
    End Sub

    ' ---------- packets ----------

    Private Shared Function ReadFull(st As Stream, buf As Byte(), n As Integer) As Boolean
        Dim got = 0
        While got < n
            Dim k = st.Read(buf, got, n - got)
            If k = 0 Then
                If got = 0 Then Return False
                Throw New IOException("connection closed inside a packet")
            End If
            got += k
        End While
        Return True
    End Function

    ''' <summary>Reads one message (all packets up to EOM). Nothing when the client has gone.</summary>
    Private Shared Function ReadMessage(s As Session, ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream, first = True
        Do
            Dim h(7) As Byte
            If Not ReadFull(s.Stream, h, 8) Then
                If first Then Return Nothing
                Throw New IOException("connection closed inside a message")
            End If
            If first Then type = h(0) : status = h(1) : first = False
            Dim len = (CInt(h(2)) << 8) Or h(3)
            If len < 8 Then Throw New IOException("bad TDS packet length")
            Dim body(len - 9) As Byte
            If len > 8 AndAlso Not ReadFull(s.Stream, body, len - 8) Then Throw New IOException("connection closed inside a packet")
            ms.Write(body, 0, len - 8)
            If (h(1) And 1) <> 0 Then Exit Do
        Loop
        Return ms.ToArray()
    End Function

    Private Shared Sub Send(s As Session, payload As Byte())
        Dim maxBody = s.PacketSize - 8
        Dim ms As New MemoryStream
        Dim pos = 0, id = 1
        Do
            Dim n = Math.Min(maxBody, payload.Length - pos)
            Dim last = pos + n >= payload.Length
            Dim len = n + 8
            ms.Write({&H4, CByte(If(last, 1, 0)), CByte(len >> 8), CByte(len And &HFF), CByte((s.Spid >> 8) And &HFF), CByte(s.Spid And &HFF), CByte(id And &HFF), 0}, 0, 8)
            ms.Write(payload, pos, n)
            pos += n : id += 1
            If last Then Exit Do
        Loop
        s.Stream.Write(ms.GetBuffer(), 0, CInt(ms.Length))
    End Sub

    ' ---------- messages ----------

    Private Function Handle(s As Session, type As Byte, status As Byte, payload As Byte()) As Byte()
        Dim w As New TdsWriter
        Select Case type
            Case &H12 : Return PreloginReply()
            Case &H10 : Return LoginReply(s, payload)
            Case &H6
                w.Done(TdsWriter.TokDone, TdsWriter.DoneAttn, 0, 0)
                Return w.ToArray()
        End Select
        Dim procName = ""
        Try
            ' For the reset-connection status bit, SQL Server resets the whole session state, but
            ' here only this session's open transaction is rolled back.
            If (status And &H8) <> 0 Then
                SyncLock gate
                    If txOwners.Contains(s) Then RollbackTx(s)
                End SyncLock
            End If
            Dim r As New TdsReader(payload)
            If payload.Length >= 4 Then r.Pos = BitConverter.ToInt32(payload, 0) ' skip ALL_HEADERS
            Select Case type
                Case &H1
                    Dim text = Encoding.Unicode.GetString(payload, r.Pos, payload.Length - r.Pos)
                    Dim res As ExecResult
                    SyncLock gate
                        ' SQL Server runs sessions side by side, but here every batch, RPC and
                        ' transaction request from any session runs one at a time under the shared
                        ' gate lock on a single SQLite connection.
                        res = Eng().RunBatch(text)
                    End SyncLock
                    Return BatchReply(res)
                Case &H3
                    Return RpcReply(r, procName)
                Case &HE
                    Return TransactionReply(s, r)
                Case Else
                    Throw New NotSupportedException($"TDS packet type 0x{type:X2} is not supported by the stand-in")
            End Select
        Catch ex As Exception When Not (TypeOf ex Is IOException OrElse TypeOf ex Is SocketException)
            w = New TdsWriter
            w.Error(ex.Message, procName)
            w.Done(If(type = &H3, TdsWriter.TokDoneProc, TdsWriter.TokDone), TdsWriter.DoneError, 0, 0)
            Return w.ToArray()
        End Try
    End Function

    Private Function Eng() As SqlEngine
        If engine Is Nothing Then Throw New InvalidOperationException("The server is stopped.")
        Return engine
    End Function

    Private Shared Function PreloginReply() As Byte()
        ' options: VERSION, ENCRYPTION (2 = not supported: no TLS at all), INSTOPT, THREADID, MARS
        Dim data As Byte()() = {New Byte() {15, 0, &H7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim ms As New MemoryStream
        Dim offset = data.Length * 5 + 1
        For k = 0 To data.Length - 1
            ms.Write({CByte(k), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(data(k).Length)}, 0, 5)
            offset += data(k).Length
        Next
        ms.WriteByte(&HFF)
        For Each d In data : ms.Write(d, 0, d.Length) : Next
        Return ms.ToArray()
    End Function

    Private Function LoginReply(s As Session, p As Byte()) As Byte()
        ' Unlike SQL Server, the login is never checked: the user name and password are not read,
        ' and any database name is accepted and echoed back, even one that does not exist.
        Dim size = If(p.Length >= 12, BitConverter.ToInt32(p, 8), 4096)
        If size < 512 OrElse size > 32767 Then size = 4096
        Dim db = "master"
        If p.Length >= 72 Then
            Dim ib = BitConverter.ToUInt16(p, 68), cch = BitConverter.ToUInt16(p, 70)
            If cch > 0 AndAlso ib + cch * 2 <= p.Length Then db = Encoding.Unicode.GetString(p, ib, cch * 2)
        End If
        s.NegotiatedSize = size
        Dim w As New TdsWriter
        w.EnvChangeText(1, db, "master")
        w.EnvChange(7, TdsType.DefaultCollation, Array.Empty(Of Byte)())
        w.EnvChangeText(4, size.ToString(), "4096")
        w.LengthToken(&HAD, Sub(x)
                                x.U8(1) : x.Raw({&H74, 0, 0, 4})
                                x.BVarChar("Microsoft SQL Server") : x.Raw({15, 0, &H7, &HD0})
                            End Sub)
        w.Done(TdsWriter.TokDone, 0, 0, 0)
        Return w.ToArray()
    End Function

    Private Shared Function CurCmd(kind As String) As Integer
        Select Case kind
            Case "SELECT" : Return &HC1
            Case "INSERT" : Return &HC3
            Case "DELETE" : Return &HC4
            Case "UPDATE" : Return &HC5
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>Result sets and DONE tokens (DONE in a batch, DONEINPROC in an RPC).</summary>
    Private Shared Sub WriteOutcomes(w As TdsWriter, res As ExecResult, doneToken As Byte, markLast As Boolean)
        For i = 0 To res.Outcomes.Count - 1
            Dim oc = res.Outcomes(i)
            If oc.Result IsNot Nothing Then w.ColMetadata(oc.Result) : w.Rows(oc.Result)
            Dim last = markLast AndAlso i = res.Outcomes.Count - 1 AndAlso res.ErrorMessage Is Nothing
            Dim st = If(last, 0, TdsWriter.DoneMore) Or If(oc.Count >= 0, TdsWriter.DoneCount, 0)
            w.Done(doneToken, st, CurCmd(oc.Kind), Math.Max(0, oc.Count))
        Next
    End Sub

    Private Shared Function BatchReply(res As ExecResult) As Byte()
        Dim w As New TdsWriter
        WriteOutcomes(w, res, TdsWriter.TokDone, True)
        If res.ErrorMessage IsNot Nothing Then
            w.Error(res.ErrorMessage, "")
            w.Done(TdsWriter.TokDone, TdsWriter.DoneError, 0, 0)
        ElseIf res.Outcomes.Count = 0 Then
            w.Done(TdsWriter.TokDone, 0, 0, 0)
        End If
        Return w.ToArray()
    End Function

    Private Function RpcReply(r As TdsReader, ByRef procName As String) As Byte()
        Dim nameLen = r.U16()
        If nameLen = &HFFFF Then
            Dim id = r.U16()
            procName = If(id = 10, "sp_executesql", "proc id " & id)
            If id <> 10 Then Throw New NotSupportedException("RPC " & procName & " is not supported by the stand-in")
        Else
            procName = r.Chars(nameLen)
            procName = procName.Substring(procName.LastIndexOf("."c) + 1).Trim("["c, "]"c)
        End If
        r.U16() ' option flags
        Dim args As New List(Of CallArg)
        While Not r.AtEnd AndAlso r.Peek() <> &H80 AndAlso r.Peek() <> &HFF
            Dim a As New CallArg With {.Name = r.BVarChar().TrimStart("@"c)}
            Dim st = r.U8()
            a.IsOutput = (st And 1) <> 0
            a.IsDefault = (st And 2) <> 0
            If r.Peek() = &HF3 Then
                r.U8() : ReadTvp(r, a)
            Else
                a.Type = TdsType.Read(r)
                a.Value = a.Type.ReadValue(r)
            End If
            args.Add(a)
        End While
        Dim res As ExecResult
        SyncLock gate
            res = Eng().RunProc(procName, args)
        End SyncLock
        Dim w As New TdsWriter
        WriteOutcomes(w, res, TdsWriter.TokDoneInProc, False)
        If res.ErrorMessage IsNot Nothing Then
            w.Error(res.ErrorMessage, procName)
            w.Done(TdsWriter.TokDoneProc, TdsWriter.DoneError, 0, 0)
            Return w.ToArray()
        End If
        ' SQL Server returns the procedure's RETURN value here, but this always sends 0.
        w.U8(&H79) : w.I32(0) ' RETURNSTATUS 0
        For k = 0 To args.Count - 1
            Dim a = args(k)
            If Not a.IsOutput OrElse a.Type Is Nothing Then Continue For
            Dim v As Object = Nothing
            If Not res.Outputs.TryGetValue(a.Name, v) Then v = a.Value
            Dim t = a.Type.ForReply()
            Dim value = TdsType.Coerce(t, v)
            w.U8(&HAC) : w.U16(k) : w.BVarChar("@" & a.Name) : w.U8(1) : w.I32(0) : w.U16(1)
            t.WriteInfo(w) : t.WriteValue(w, value)
        Next
        w.Done(TdsWriter.TokDoneProc, 0, 0, 0)
        Return w.ToArray()
    End Function

    ''' <summary>A table-valued parameter: type name, column metadata, optional tokens, rows.</summary>
    Private Shared Sub ReadTvp(r As TdsReader, a As CallArg)
        r.BVarChar() : r.BVarChar()
        a.TvpTypeName = r.BVarChar()
        a.TvpColumns = New List(Of String)
        a.TvpRows = New List(Of Object())
        Dim types As New List(Of TdsType), flags As New List(Of Integer)
        Dim n = r.U16()
        If n <> &HFFFF Then
            For k = 1 To n
                r.I32()
                flags.Add(r.U16())
                types.Add(TdsType.Read(r))
                a.TvpColumns.Add(r.BVarChar())
            Next
        End If
        Do ' optional metadata tokens, then TVP_END
            Dim tok = r.U8()
            If tok = 0 Then Exit Do
            If tok = &H10 Then
                r.Skip(r.U16() * 3)
            ElseIf tok = &H11 Then
                r.Skip(r.U16() * 2)
            Else
                Throw New NotSupportedException($"TVP token 0x{tok:X2} is not supported by the stand-in")
            End If
        Loop
        Do
            Dim tok = r.U8()
            If tok = 0 Then Exit Do
            Dim row(types.Count - 1) As Object
            For c = 0 To types.Count - 1
                row(c) = If((flags(c) And &H200) <> 0, DBNull.Value, types(c).ReadValue(r))
            Next
            a.TvpRows.Add(row)
        Loop
    End Sub

    ' ---------- transactions ----------

    Private ReadOnly Property InSqliteTransaction As Boolean
        Get
            Return SQLitePCL.raw.sqlite3_get_autocommit(Eng().Conn.Handle) = 0
        End Get
    End Property

    Private Sub BeginTx(s As Session)
        If Not InSqliteTransaction Then Eng().Exec("BEGIN")
        txOwners.Add(s)
        nextTxId += 1
        s.TxId = nextTxId
    End Sub

    Private Sub CommitTx(s As Session)
        ' SQL Server keeps each session's transaction apart, but here all sessions share one
        ' SQLite transaction, which commits only when the last owning session commits.
        If txOwners.Remove(s) AndAlso txOwners.Count = 0 AndAlso InSqliteTransaction Then
            Try
                Eng().Exec("COMMIT")
            Catch
                If InSqliteTransaction Then Eng().Exec("ROLLBACK")
                Throw
            End Try
        End If
    End Sub

    Private Sub RollbackTx(s As Session)
        If Not txOwners.Contains(s) Then Return
        ' Unlike SQL Server, a rollback by any owner clears every session's ownership and undoes
        ' the shared SQLite transaction, including work done by other sessions.
        txOwners.Clear()
        If engine IsNot Nothing AndAlso InSqliteTransaction Then engine.Exec("ROLLBACK")
    End Sub

    Private Function TransactionReply(s As Session, r As TdsReader) As Byte()
        Dim req = r.U16()
        Dim w As New TdsWriter
        SyncLock gate
            Dim oldId = BitConverter.GetBytes(s.TxId)
            Select Case req
                Case 5 ' TM_BEGIN_XACT
                    BeginTx(s)
                    w.EnvChange(8, BitConverter.GetBytes(s.TxId), Array.Empty(Of Byte)())
                Case 7 ' TM_COMMIT_XACT
                    CommitTx(s)
                    s.TxId = 0
                    w.EnvChange(9, Array.Empty(Of Byte)(), oldId)
                Case 8 ' TM_ROLLBACK_XACT
                    RollbackTx(s)
                    s.TxId = 0
                    w.EnvChange(10, Array.Empty(Of Byte)(), oldId)
                Case Else
                    Throw New NotSupportedException("Transaction manager request " & req & " (savepoints, distributed transactions) is not supported by the stand-in")
            End Select
        End SyncLock
        w.Done(TdsWriter.TokDone, 0, 0, 0)
        Return w.ToArray()
    End Function

End Class
