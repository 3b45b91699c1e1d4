' Stores the start and end of a daily time slot as tick counts and exposes them as TimeSpan
' values. Instances load by ID and save through stored procedures. Save inserts when the ID is 0
' and updates otherwise. Shared helpers read all slots or only active ones into a DataTable with
' added TimeSpan columns, check the active slots for gaps or overlaps between neighbours, and find
' which active slot contains a given time of day. GetThresholdRow depends on GetTimeSlotDT for
' both its data and its row order.
Option Explicit On

Imports System
Imports System.Linq
Imports System.Data
Imports System.Data.SqlClient

Namespace AdminData
    Public Class TimeSlot

#Region " Instance Fields "
        Private mID As Integer
        ''' <summary>
        ''' Times are kept as TimeSpan ticks, the same form the procedures read and write; for
        ''' example 9:00 is 9 × 36,000,000,000 = 324,000,000,000 ticks.
        ''' </summary>
        Private mStart As Long
        Private mEnd As Long
        Private mStatus As Boolean
        Private mInsertedByID As Integer
        Private mInsertedDate As DateTime
#End Region

#Region " Public Properties "
        Public Property ID() As Integer
            Get
                Return mID
            End Get
            Set(ByVal Value As Integer)
                mID = Value
            End Set
        End Property
        ''' <summary>
        ''' Converts between the stored ticks and a TimeSpan on every get and set, so the field and
        ''' the property always agree.
        ''' </summary>
        Public Property StartTime() As TimeSpan
            Get
                Return TimeSpan.FromTicks(mStart)
            End Get
            Set(ByVal Value As TimeSpan)
                mStart = Value.Ticks
            End Set
        End Property
        Public Property EndTime() As TimeSpan
            Get
                Return TimeSpan.FromTicks(mEnd)
            End Get
            Set(ByVal Value As TimeSpan)
                mEnd = Value.Ticks
            End Set
        End Property
        Public Property Status() As Boolean
            Get
                Return mStatus
            End Get
            Set(ByVal Value As Boolean)
                mStatus = Value
            End Set
        End Property
        Public Property InsertedByID() As Integer
            Get
                Return mInsertedByID
            End Get
            Set(ByVal Value As Integer)
                mInsertedByID = Value
            End Set
        End Property
        Public Property InsertedDate() As DateTime
            Get
                Return mInsertedDate
            End Get
            Set(ByVal Value As DateTime)
                mInsertedDate = Value
            End Set
        End Property
#End Region

#Region " Constructors "
        Public Sub New(ByVal timeSlotID As Integer)
            Me.mID = timeSlotID
        End Sub

        ''' <summary>
        ''' The ID is set to 0 so that Save inserts. Status stays False, and AddNew does not send
        ''' it.
        ''' </summary>
        Public Sub New(ByVal timeStart As TimeSpan, ByVal timeEnd As TimeSpan, ByVal userID As Integer)
            mStart = timeStart.Ticks
            mEnd = timeEnd.Ticks
            mInsertedByID = userID
            mID = 0
        End Sub

#End Region

#Region " Public Methods "
        Public Sub Load()
            Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using cmd As New SqlCommand("prSEL_DALDEFENTimeslot", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Connection.Open()
                    cmd.Parameters.AddWithValue("@ID", mID)
                    Using dr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                        While dr.Read
                            mID = CInt(IIf(IsDBNull(dr.Item("ID")), 0, dr.Item("ID")))
                            ' The StartTime and EndTime columns hold ticks, so they are read as
                            ' Long and not as a time type. DBNull becomes 0, which is midnight.
                            mStart = CLng(IIf(IsDBNull(dr.Item("StartTime")), 0, dr.Item("StartTime")))
                            mEnd = CLng(IIf(IsDBNull(dr.Item("EndTime")), 0, dr.Item("EndTime")))
                            mStatus = CBool(IIf(IsDBNull(dr.Item("Status")), False, dr.Item("Status")))

                            mInsertedByID = CInt(IIf(IsDBNull(dr.Item("InsertedByID")), 0, dr.Item("InsertedByID")))
                            mInsertedDate = CDate(IIf(IsDBNull(dr.Item("InsertedDate")), New DateTime, dr.Item("InsertedDate")))
                        End While
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Both branches share one connection opened here; the transaction argument is always
        ''' Nothing.
        ''' </summary>
        Public Sub Save()
            Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                cn.Open()
                If Me.mID = 0 Then
                    AddNew(cn, Nothing)
                Else
                    Update(cn, Nothing)
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Produces text such as "9:00 AM - 10:00 AM", using the shared Functions.FormatTimespan
        ''' helper.
        ''' </summary>
        Public Function GetFormattedTimeslot() As String
            Return Functions.FormatTimespan(Me.StartTime, "h:mm tt") & " - " & Functions.FormatTimespan(Me.EndTime, "h:mm tt")
        End Function

        Public Shared Function GetTimeSlotDT(onlyGetActive As Boolean) As DataTable
            Dim ds As New DataSet
            Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using cmd As New SqlCommand("prSEL_DALDEFENTimeslot", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Connection.Open()
                    If onlyGetActive Then cmd.Parameters.AddWithValue("@Status", True)
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(ds)
                    End Using
                End Using
            End Using

            ' The tick columns are copied into TimeSpan columns so that callers such as
            ' GetThresholdRow can compare times directly.
            Dim myDC As DataColumn = New DataColumn("StartTimeSpan", GetType(TimeSpan))
            ds.Tables(0).Columns.Add(myDC)

            myDC = New DataColumn("EndTimeSpan", GetType(TimeSpan))
            ds.Tables(0).Columns.Add(myDC)

            For Each dr As DataRow In ds.Tables(0).Rows
                dr("StartTimeSpan") = TimeSpan.FromTicks(CType(dr("StartTime"), Long))
                dr("EndTimeSpan") = TimeSpan.FromTicks(CType(dr("EndTime"), Long))
            Next

            ' Setting the new columns marks every row as modified; accepting the changes returns
            ' them to Unchanged so the added values don't look like user edits.
            ds.Tables(0).AcceptChanges()

            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Walks the rows in table order, skips inactive ones, and compares each active slot's
        ''' start with the end of the previous active slot. It stops at the first mismatch and
        ''' returns its warning, or an empty string when all active slots meet exactly.
        ''' </summary>
        Public Shared Function ValidateTimeslots(dt As DataTable) As String
            Dim WarningMsg As String = String.Empty
            Dim previousEndTicks As Long = 0
            For Each row As DataRow In dt.Rows
                If CBool(row("Status")) Then
                    ' The first active row only records its end time; there is nothing earlier to
                    ' compare it with.
                    If previousEndTicks = 0 Then
                        previousEndTicks = CLng(row("EndTime"))
                    Else
                        Dim tickValue As Long = 0
                        ' Previous end minus current start: 10:00 end and 10:30 start gives a
                        ' negative value, a gap; 10:00 end and 9:30 start gives a positive value,
                        ' an overlap; 10:00 and 10:00 gives 0, which is accepted.
                        tickValue = CLng(previousEndTicks - row("StartTime"))
                        If tickValue < 0 Then
                            WarningMsg = "Warning! There are gaps in your time slot definitions."
                            Exit For
                        ElseIf tickValue > 0 Then
                            WarningMsg = "Warning! Your time slot definitions overlap."
                            Exit For
                        End If

                        previousEndTicks = CLng(row("EndTime"))
                    End If
                End If
            Next
            Return WarningMsg
        End Function

        ''' <summary>
        ''' Returns the index of the matching row within the active-only table from GetTimeSlotDT,
        ''' not a slot ID. It returns -1 when no active slot contains the time.
        ''' </summary>
        Public Shared Function GetThresholdRow(thresholdTime As DateTime) As Integer
            Dim rowNum As Integer = -1
            ' Only hour and minute are kept, so 9:59:45 is tested as 9:59; the date part is
            ' ignored.
            Dim thresholdTimeOfDay As New TimeSpan(thresholdTime.Hour, thresholdTime.Minute, 0)
            Dim dt As DataTable = GetTimeSlotDT(True)
            For i = 0 To dt.Rows.Count - 1
                ' The start is inside the slot and the end is not. For a 9:00–10:00 slot, 9:00
                ' matches but 10:00 does not (it belongs to a slot starting at 10:00).
                If thresholdTimeOfDay >= CType(dt.Rows.Item(i).Item("StartTimeSpan"), TimeSpan) And thresholdTimeOfDay < CType(dt.Rows.Item(i).Item("EndTimeSpan"), TimeSpan) Then
                    rowNum = i
                    Exit For
                End If
            Next
            Return rowNum
        End Function
#End Region

#Region " Private Methods "
        ''' <summary>
        ''' The connection is opened only if the caller has not opened it already. The new row's
        ''' status is left to the procedure, since none is sent.
        ''' </summary>
        Private Sub AddNew(ByVal cn As SqlConnection, ByVal tr As SqlTransaction)
            Using cmd As New SqlCommand("prINS_DALDEFENTimeslot", cn)
                If Not cmd.Connection.State = ConnectionState.Open Then cmd.Connection.Open()
                If Not tr Is Nothing Then cmd.Transaction = tr
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@StartTime", mStart)
                cmd.Parameters.AddWithValue("@EndTime", mEnd)
                cmd.Parameters.AddWithValue("@InsertedByID", mInsertedByID)

                cmd.ExecuteNonQuery()
            End Using
        End Sub
        ''' <summary>
        ''' Sends ID, times and status, but not InsertedByID, so the inserting user can't be changed
        ''' after the insert.
        ''' </summary>
        Private Sub Update(ByVal cn As SqlConnection, ByVal tr As SqlTransaction)
            Using cmd As New SqlCommand("prUPD_DALDEFENTimeslot", cn)
                If Not cmd.Connection.State = ConnectionState.Open Then cmd.Connection.Open()
                If Not tr Is Nothing Then cmd.Transaction = tr
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@ID", mID)
                cmd.Parameters.AddWithValue("@StartTime", mStart)
                cmd.Parameters.AddWithValue("@EndTime", mEnd)
                cmd.Parameters.AddWithValue("@Status", mStatus)

                cmd.ExecuteNonQuery()
            End Using
        End Sub
#End Region

    End Class
End Namespace
