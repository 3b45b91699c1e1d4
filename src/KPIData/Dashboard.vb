' Builds a KPI dashboard table for one client, job type group and optional work-type filter. Load
' first reads every job-count total in one stored-procedure call into mSourceRecords, then fetches
' the list of KPI rows, adds seven period columns and fills each row. Job-count rows copy their
' totals. Other rows get a KPIRecord whose Configure picks a procedure and parameters; its counts
' are divided per period by a job-count total, giving a ratio. Dates separately reads a set of
' period boundary dates from procedure output parameters.
Imports EasyServiceBusiness.KPIData
Imports System.Data.SqlClient

Namespace KPIData
Public Class Dashboard
    Private mClientID As Integer
    Private mWorkType As Boolean?
    Private mGroupID As Integer
    ''' <summary>
    ''' Job-count records keyed by KPI, filled once by LoadSourceKPIRecords; both the direct
    ''' job-count rows and the ratio denominators in LoadKPIIntoRow are looked up here, so it must
    ''' be filled before any row is processed.
    ''' </summary>
    Private mSourceRecords As Dictionary(Of Enums.KPIs, KPIRecord)

    ''' <summary>
    ''' Each constant's value is used three ways: as a column name read from the procedure results,
    ''' as a key inside KPIRecord, and as the name of a column added to the output DataTable.
    ''' Changing a value must keep all three in step.
    ''' </summary>
    Public Class KPIItems
        Public Const Today As String = "Today"
        Public Const Yesterday As String = "Yesterday"
        Public Const WeekToDate As String = "WeekToday"
        Public Const PreviousWeek As String = "LastWeek"
        Public Const MonthToDate As String = "MonthToday"
        Public Const PreviousMonth As String = "LastMonth"
        Public Const YearToDate As String = "YTD"
    End Class

    ''' <summary>
    ''' Holds one KPI's seven period values keyed by the KPIItems constants, plus the procedure name
    ''' and parameters that Configure chose for that KPI.
    ''' </summary>
    Private Class KPIRecord
        Inherits Dictionary(Of String, Decimal)

        Private mID As Enums.KPIs
        Private mStoredProcName As String
        Private mSqlParams As New List(Of SqlParameter)
        Private mHasValue As Boolean = False
        Private mHasConfig As Boolean = False
        ''' <summary>
        ''' True for the raw job-count KPIs, whose values are copied to the row as they stand rather
        ''' than divided.
        ''' </summary>
        Private mIsJobTotals As Boolean = False
        Private mClientID As Integer
        Private mWorkType As Boolean?
        Private mGroupID As Integer

        Public ReadOnly Property IsJobTotals As Boolean
            Get
                Return mIsJobTotals
            End Get
        End Property

        Public ReadOnly Property HasValues As Boolean
            Get
                Return mHasValue
            End Get
        End Property

        Public ReadOnly Property HasConfig As Boolean
            Get
                Return mHasConfig
            End Get
        End Property

        ''' <summary>
        ''' A reliant record is shown as a ratio: each of its period values is divided by the same
        ''' period in the record named by ReliantOn.
        ''' </summary>
        Private mIsReliant As Boolean = False
        Public ReadOnly Property IsReliant As Boolean
            Get
                Return mIsReliant
            End Get
        End Property
        Private mReliantOn As Enums.KPIs
        Public ReadOnly Property ReliantOn As Enums.KPIs
            Get
                Return mReliantOn
            End Get
        End Property

        ''' <summary>
        ''' An ID that is not defined in Enums.KPIs skips Configure, so HasConfig stays False and
        ''' Load returns False without touching the database.
        ''' </summary>
        Public Sub New(ByVal kpiID As Integer, ByVal clientID As Integer, ByVal workType As Boolean?, ByVal jobTypeGroup As Integer)
            mClientID = clientID
            mWorkType = workType
            mGroupID = jobTypeGroup
            If [Enum].IsDefined(GetType(Enums.KPIs), kpiID) Then
                mID = CType(kpiID, Enums.KPIs)
                Configure()
            End If
        End Sub

        Private Sub Configure()
            ' KPIs with an empty Case, and any ID not listed, stay unconfigured, so Dashboard.Load
            ' leaves their period cells empty.
            Select Case mID
                Case Enums.KPIs.Arrival60Mins
                    mStoredProcName = "prSEL_EHAKPIArrivalTimeCounts"
                    AddStandardParameters()
                    Dim p As New SqlParameter("@ArrivalTime", SqlDbType.Int)
                    p.Value = Enums.GHRArrivalTimeKPI
                    mSqlParams.Add(p)
                    mHasConfig = True
                    mIsJobTotals = False
                    ' Arrival counts are divided by the count of arrived emergency jobs.
                    mIsReliant = True
                    mReliantOn = Enums.KPIs.JobCount_Emerg_Arrived

                Case Enums.KPIs.Arrival90Mins
                    mStoredProcName = "prSEL_EHAKPIArrivalTimeCounts"
                    AddStandardParameters()
                    Dim p As New SqlParameter("@ArrivalTime", SqlDbType.Int)
                    p.Value = Enums.GHRSecondArrivalTimeKPI
                    mSqlParams.Add(p)
                    mHasConfig = True
                    mIsJobTotals = False
                    mIsReliant = True
                    mReliantOn = Enums.KPIs.JobCount_Emerg_Arrived

                Case Enums.KPIs.EmergencyFirstVisitJobs

                Case Enums.KPIs.PlannedFirstVisitJobs

                ' Counts jobs with the given complete code; also shown as a ratio over arrived
                ' emergency jobs.
                Case Enums.KPIs.FullRepairRate
                    mStoredProcName = "prSEL_EHAKPIFullRepairCounts"
                    AddStandardParameters()
                    Dim p As New SqlParameter("@CompleteCode", SqlDbType.VarChar)
                    p.Value = "EHFR"
                    mSqlParams.Add(p)
                    mHasConfig = True
                    mIsJobTotals = False
                    mIsReliant = True
                    mReliantOn = Enums.KPIs.JobCount_Emerg_Arrived

                ' The raw job counts share one procedure. Dashboard normally takes these records
                ' from LoadJobCountRecords rather than loading each one separately.
                Case Enums.KPIs.JobCount_All,
                    Enums.KPIs.JobCount_Emerg_All,
                    Enums.KPIs.JobCount_Sched_All,
                    Enums.KPIs.JobCount_Emerg_Arrived,
                    Enums.KPIs.JobCount_Emerg_Dispatched
                    mStoredProcName = "prSEL_EHAKPIJobCounts"
                    AddStandardParameters()
                    mHasConfig = True
                    mIsJobTotals = True
                    mIsReliant = False

                Case Enums.KPIs.SpendFacilities

                ' Dispatch-time counts are divided by dispatched emergency jobs, not arrived ones.
                Case Enums.KPIs.DispatchTime
                    mStoredProcName = "prSEL_EHAKPIDispatchTimeCounts"
                    AddStandardParameters()
                    Dim p As New SqlParameter("@DispatchTime", SqlDbType.Int)
                    p.Value = Enums.GHRDispatchTimeKPI
                    mSqlParams.Add(p)
                    mHasConfig = True
                    mIsJobTotals = False
                    mIsReliant = True
                    mReliantOn = Enums.KPIs.JobCount_Emerg_Dispatched
            End Select
        End Sub

        ''' <summary>
        ''' Adds the client and job type group filters that every configured procedure takes.
        ''' </summary>
        Private Sub AddStandardParameters()
            Dim p As New SqlParameter("@ClientID", SqlDbType.Int)
            ' Comparing an Integer with Nothing compares it with 0, so a client ID of 0 is sent as
            ' SQL NULL.
            If mClientID = Nothing Then
                p.Value = DBNull.Value
            Else
                p.Value = mClientID
            End If
            mSqlParams.Add(p)

            p = New SqlParameter("@JobTypeGroupID", SqlDbType.Int)
            ' Same rule for the group: 0 becomes NULL.
            If mGroupID = Nothing Then
                p.Value = DBNull.Value
            Else
                p.Value = mGroupID
            End If
            mSqlParams.Add(p)
        End Sub

        ''' <summary>
        ''' Runs the configured procedure and stores its seven period columns. Returns True only if
        ''' at least one row was read.
        ''' </summary>
        Public Function Load() As Boolean
            If HasConfig Then
                Using conn As New SqlConnection(DatabaseCore.EasyServiceConn),
                    cmd As New SqlCommand(mStoredProcName, conn)

                    ' CommandBehavior.CloseConnection makes disposing the reader close the
                    ' connection as well.
                    cmd.Connection.Open()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddRange(mSqlParams.ToArray)
                    Using reader = cmd.ExecuteReader(CommandBehavior.CloseConnection)

                        ' A second result row would throw, because Dictionary.Add rejects a key
                        ' that is already present.
                        While reader.Read
                            ' IIf evaluates both arguments, then picks one. A DBNull column
                            ' becomes 0, so a missing count reads as zero.
                            Add(KPIItems.Today, CDec(IIf(IsDBNull(reader(KPIItems.Today)), 0, reader(KPIItems.Today))))
                            Add(KPIItems.Yesterday, CDec(IIf(IsDBNull(reader(KPIItems.Yesterday)), 0, reader(KPIItems.Yesterday))))
                            Add(KPIItems.WeekToDate, CDec(IIf(IsDBNull(reader(KPIItems.WeekToDate)), 0, reader(KPIItems.WeekToDate))))
                            Add(KPIItems.PreviousWeek, CDec(IIf(IsDBNull(reader(KPIItems.PreviousWeek)), 0, reader(KPIItems.PreviousWeek))))
                            Add(KPIItems.MonthToDate, CDec(IIf(IsDBNull(reader(KPIItems.MonthToDate)), 0, reader(KPIItems.MonthToDate))))
                            Add(KPIItems.PreviousMonth, CDec(IIf(IsDBNull(reader(KPIItems.PreviousMonth)), 0, reader(KPIItems.PreviousMonth))))
                            Add(KPIItems.YearToDate, CDec(IIf(IsDBNull(reader(KPIItems.YearToDate)), 0, reader(KPIItems.YearToDate))))
                            mHasValue = True
                        End While

                    End Using
                End Using
            End If

            Return mHasValue
        End Function

        ''' <summary>
        ''' Reads all job-count KPIs in one call. Each result row carries a RecordID and the seven
        ''' period totals.
        ''' </summary>
        Public Shared Function LoadJobCountRecords(ByVal clientID As Integer, ByVal workType As Boolean?, ByVal jobTypeGroup As Integer) As Dictionary(Of Enums.KPIs, KPIRecord)
            Dim retDictionary As New Dictionary(Of Enums.KPIs, KPIRecord)

            Using conn As New SqlConnection(DatabaseCore.EasyServiceConn),
                cmd As New SqlCommand("prSEL_EHAKPIJobCounts", conn)

                cmd.Connection.Open()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Add("@ClientID", SqlDbType.Int)
                cmd.Parameters.Add("@JobTypeGroupID", SqlDbType.Int)
                ' Same 0-to-NULL rule as AddStandardParameters, applied to the parameters built
                ' here.
                If clientID = Nothing Then
                    cmd.Parameters("@ClientID").Value = DBNull.Value
                Else
                    cmd.Parameters("@ClientID").Value = clientID
                End If
                If jobTypeGroup = Nothing Then
                    cmd.Parameters("@JobTypeGroupID").Value = DBNull.Value
                Else
                    cmd.Parameters("@JobTypeGroupID").Value = jobTypeGroup
                End If

                Using reader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                    Dim kpi As Enums.KPIs
                    Dim newRecord As KPIRecord
                    While reader.Read
                        ' Constructing the record runs Configure, so job-count IDs come back with
                        ' IsJobTotals True. An ID the enum does not define gives an unconfigured
                        ' record.
                        kpi = CType(reader("RecordID"), Enums.KPIs)
                        newRecord = New KPIRecord(kpi, clientID, workType, jobTypeGroup)
                        newRecord.Add(KPIItems.Today, CDec(IIf(IsDBNull(reader(KPIItems.Today)), 0, reader(KPIItems.Today))))
                        newRecord.Add(KPIItems.Yesterday, CDec(IIf(IsDBNull(reader(KPIItems.Yesterday)), 0, reader(KPIItems.Yesterday))))
                        newRecord.Add(KPIItems.WeekToDate, CDec(IIf(IsDBNull(reader(KPIItems.WeekToDate)), 0, reader(KPIItems.WeekToDate))))
                        newRecord.Add(KPIItems.PreviousWeek, CDec(IIf(IsDBNull(reader(KPIItems.PreviousWeek)), 0, reader(KPIItems.PreviousWeek))))
                        newRecord.Add(KPIItems.MonthToDate, CDec(IIf(IsDBNull(reader(KPIItems.MonthToDate)), 0, reader(KPIItems.MonthToDate))))
                        newRecord.Add(KPIItems.PreviousMonth, CDec(IIf(IsDBNull(reader(KPIItems.PreviousMonth)), 0, reader(KPIItems.PreviousMonth))))
                        newRecord.Add(KPIItems.YearToDate, CDec(IIf(IsDBNull(reader(KPIItems.YearToDate)), 0, reader(KPIItems.YearToDate))))
                        ' Set directly because no procedure is run through Load for these records.
                        newRecord.mHasValue = True

                        ' A repeated RecordID in the results throws here.
                        retDictionary.Add(kpi, newRecord)
                    End While

                End Using
            End Using

            Return retDictionary
        End Function

    End Class

    ''' <summary>
    ''' Holds period boundary dates returned by a procedure. All values are default dates until Load
    ''' runs.
    ''' </summary>
    Public Class Dates

        Private mToday As Date
        Public ReadOnly Property Today As Date
            Get
                Return mToday
            End Get
        End Property
        Private mYesterday As Date
        Public ReadOnly Property Yesterday As Date
            Get
                Return mYesterday
            End Get
        End Property
        Private mTomorrow As Date
        Public ReadOnly Property Tomorrow As Date
            Get
                Return mTomorrow
            End Get
        End Property
        Private mWeekStart As Date
        Public ReadOnly Property WeekStart As Date
            Get
                Return mWeekStart
            End Get
        End Property
        Private mPrevWeekStart As Date
        Public ReadOnly Property PreviousWeekStart As Date
            Get
                Return mPrevWeekStart
            End Get
        End Property
        Private mMonthStart As Date
        Public ReadOnly Property MonthStart As Date
            Get
                Return mMonthStart
            End Get
        End Property
        Private mPreviousMonthStart As Date
        Public ReadOnly Property PreviousMonthStart As Date
            Get
                Return mPreviousMonthStart
            End Get
        End Property
        Private mYearStart As Date
        Public ReadOnly Property YearStart As Date
            Get
                Return mYearStart
            End Get
        End Property

        ''' <summary>
        ''' Reads eight dates through output parameters; the procedure returns no result set.
        ''' </summary>
        Public Sub Load()
            Using conn As New SqlConnection(DatabaseCore.EasyServiceConn),
                cmd As New SqlCommand("prSEL_EHAKPIImportantDates", conn)
                Dim todayParam As SqlParameter
                Dim yesterdayParam As SqlParameter
                Dim tomorrowParam As SqlParameter
                Dim weekStartParam As SqlParameter
                Dim prevWeekStartParam As SqlParameter
                Dim monthStartParam As SqlParameter
                Dim prevMonthStartParam As SqlParameter
                Dim yearStartParam As SqlParameter

                cmd.Connection.Open()
                cmd.CommandType = CommandType.StoredProcedure

                todayParam = New SqlParameter("@Today", SqlDbType.Date)
                todayParam.Direction = ParameterDirection.Output
                cmd.Parameters.Add(todayParam)

                yesterdayParam = New SqlParameter("@Yesterday", SqlDbType.Date)
                yesterdayParam.Direction = ParameterDirection.Output
                cmd.Parameters.Add(yesterdayParam)

                tomorrowParam = New SqlParameter("@Tomorrow", SqlDbType.Date)
                tomorrowParam.Direction = ParameterDirection.Output
                cmd.Parameters.Add(tomorrowParam)

                weekStartParam = New SqlParameter("@WeekStart", SqlDbType.Date)
                weekStartParam.Direction = ParameterDirection.Output
                cmd.Parameters.Add(weekStartParam)

                prevWeekStartParam = New SqlParameter("@PreviousWeekStart", SqlDbType.Date)
                prevWeekStartParam.Direction = ParameterDirection.Output
                cmd.Parameters.Add(prevWeekStartParam)

                monthStartParam = New SqlParameter("@MonthStart", SqlDbType.Date)
                monthStartParam.Direction = ParameterDirection.Output
                cmd.Parameters.Add(monthStartParam)

                prevMonthStartParam = New SqlParameter("@PreviousMonthStart", SqlDbType.Date)
                prevMonthStartParam.Direction = ParameterDirection.Output
                cmd.Parameters.Add(prevMonthStartParam)

                yearStartParam = New SqlParameter("@YearStart", SqlDbType.Date)
                yearStartParam.Direction = ParameterDirection.Output
                cmd.Parameters.Add(yearStartParam)

                ' Output parameter values are available only after the command has executed.
                cmd.ExecuteNonQuery()

                ' A NULL output would make this cast throw InvalidCastException.
                mToday = CType(todayParam.Value, Date)
                mYesterday = CType(yesterdayParam.Value, Date)
                mTomorrow = CType(tomorrowParam.Value, Date)
                mWeekStart = CType(weekStartParam.Value, Date)
                mPrevWeekStart = CType(prevWeekStartParam.Value, Date)
                mMonthStart = CType(monthStartParam.Value, Date)
                mPreviousMonthStart = CType(prevMonthStartParam.Value, Date)
                mYearStart = CType(yearStartParam.Value, Date)
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Only stores the filters; no database call happens until Load.
    ''' </summary>
    Public Sub New(ByVal clientID As Integer, ByVal workType As Boolean?, ByVal jobTypeGroup As Integer)
        mClientID = clientID
        mWorkType = workType
        mGroupID = jobTypeGroup
        mSourceRecords = New Dictionary(Of Enums.KPIs, KPIRecord)
    End Sub

    ''' <summary>
    ''' Returns the KPI list with seven decimal period columns filled. A cell left unset stays
    ''' DBNull.
    ''' </summary>
    Public Function Load() As DataTable
        ' Must run first. A second Load on the same instance would throw, because these keys are
        ' already in mSourceRecords.
        LoadSourceKPIRecords()

        Dim kpiDataTable As DataTable = GetKPIs()
        ReconfigureDataTable(kpiDataTable)
        ' Each row's ID decides where its values come from. Job-count IDs are read from
        ' mSourceRecords, and any of them absent there raises KeyNotFoundException.
        For Each tRow As DataRow In kpiDataTable.Rows()
            Dim rowID As Integer = ParseRowID(CInt(tRow("ID")))
            Select Case rowID
                Case Enums.KPIs.JobCount_All
                    LoadKPIIntoRow(tRow, mSourceRecords(Enums.KPIs.JobCount_All))
                Case Enums.KPIs.JobCount_Emerg_Arrived
                    LoadKPIIntoRow(tRow, mSourceRecords(Enums.KPIs.JobCount_Emerg_Arrived))
                Case Enums.KPIs.JobCount_Emerg_Dispatched
                    LoadKPIIntoRow(tRow, mSourceRecords(Enums.KPIs.JobCount_Emerg_Dispatched))
                Case Enums.KPIs.JobCount_Emerg_All
                    LoadKPIIntoRow(tRow, mSourceRecords(Enums.KPIs.JobCount_Emerg_All))
                Case Enums.KPIs.JobCount_Sched_All
                    LoadKPIIntoRow(tRow, mSourceRecords(Enums.KPIs.JobCount_Sched_All))
                ' Other KPIs run their own procedure. If it returns no rows, Load returns False
                ' and the row's cells are left empty.
                Case Else
                    Dim thisKPI As New KPIRecord(CInt(tRow("ID")), mClientID, mWorkType, mGroupID)
                    If thisKPI.HasConfig Then
                        If thisKPI.Load Then
                            LoadKPIIntoRow(tRow, thisKPI)
                        End If
                    End If
            End Select
        Next
        ' Marks all row edits as accepted, so the returned table shows no pending changes.
        kpiDataTable.AcceptChanges()

        Return kpiDataTable
    End Function

    ''' <summary>
    ''' Swaps the all-jobs row for a filtered total. For example, with mWorkType = True, a row with
    ''' ID JobCount_All is filled from JobCount_Emerg_All; with False, from JobCount_Sched_All; with
    ''' no value, it is unchanged.
    ''' </summary>
    Private Function ParseRowID(ByVal rowID As Integer) As Integer
        If rowID = Enums.KPIs.JobCount_All Then
            If mWorkType.HasValue Then
                If mWorkType Then
                    Return Enums.KPIs.JobCount_Emerg_All 'Emergency Jobs Only
                Else
                    Return Enums.KPIs.JobCount_Sched_All 'Scheduled Jobs Only
                End If
            Else
                Return rowID
            End If
        Else
            Return rowID
        End If
    End Function

    ''' <summary>
    ''' Copies the shared job-count results into mSourceRecords.
    ''' </summary>
    Private Sub LoadSourceKPIRecords()
        For Each item In KPIRecord.LoadJobCountRecords(mClientID, mWorkType, mGroupID)
            mSourceRecords.Add(item.Key, item.Value)
        Next
    End Sub

    ''' <summary>
    ''' Fetches the KPI rows to show. The first result set becomes the dashboard table.
    ''' </summary>
    Private Function GetKPIs() As DataTable
        Dim ds As New DataSet
        Using conn As New SqlConnection(DatabaseCore.EasyServiceConn),
            cmd As New SqlCommand("prSEL_MenuEHAKPI", conn)

            cmd.CommandType = CommandType.StoredProcedure
            cmd.Connection.Open()
            cmd.Parameters.AddWithValue("@Status", True)
            ' The work-type filter is sent only when one is set; otherwise the parameter is
            ' omitted altogether.
            If mWorkType.HasValue Then
                cmd.Parameters.AddWithValue("@WorkTypeID", mWorkType.Value)
            End If

            Using da As New SqlDataAdapter(cmd)
                da.Fill(ds)
            End Using

        End Using

        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Adds the seven period columns that LoadKPIIntoRow writes into.
    ''' </summary>
    Private Sub ReconfigureDataTable(ByVal dt As DataTable)
        Dim decimalType As Type = GetType(Decimal)
        dt.Columns.Add(New DataColumn(KPIItems.Today, decimalType))
        dt.Columns.Add(New DataColumn(KPIItems.Yesterday, decimalType))
        dt.Columns.Add(New DataColumn(KPIItems.WeekToDate, decimalType))
        dt.Columns.Add(New DataColumn(KPIItems.PreviousWeek, decimalType))
        dt.Columns.Add(New DataColumn(KPIItems.MonthToDate, decimalType))
        dt.Columns.Add(New DataColumn(KPIItems.PreviousMonth, decimalType))
        dt.Columns.Add(New DataColumn(KPIItems.YearToDate, decimalType))
    End Sub

    ''' <summary>
    ''' Writes one record's values into the row, either copied directly or as ratios.
    ''' </summary>
    Private Sub LoadKPIIntoRow(ByVal row As DataRow, ByVal record As KPIRecord)
        If record.IsJobTotals Then
            row(KPIItems.Today) = record(KPIItems.Today)
            row(KPIItems.Yesterday) = record(KPIItems.Yesterday)
            row(KPIItems.WeekToDate) = record(KPIItems.WeekToDate)
            row(KPIItems.PreviousWeek) = record(KPIItems.PreviousWeek)
            row(KPIItems.MonthToDate) = record(KPIItems.MonthToDate)
            row(KPIItems.PreviousMonth) = record(KPIItems.PreviousMonth)
            row(KPIItems.YearToDate) = record(KPIItems.YearToDate)
        ElseIf record.IsReliant Then
            ' Throws KeyNotFoundException if the denominator KPI was not returned by the job-count
            ' procedure.
            Dim reliantRecord = mSourceRecords(record.ReliantOn)
            ' For example, 45 jobs on time out of 60 arrived gives 0.75 for Today. A zero
            ' denominator leaves that cell DBNull instead of dividing.
            If reliantRecord(KPIItems.Today) <> 0 Then
                row(KPIItems.Today) = record(KPIItems.Today) / reliantRecord(KPIItems.Today)
            End If

            If reliantRecord(KPIItems.Yesterday) <> 0 Then
                row(KPIItems.Yesterday) = record(KPIItems.Yesterday) / reliantRecord(KPIItems.Yesterday)
            End If

            If reliantRecord(KPIItems.WeekToDate) <> 0 Then
                row(KPIItems.WeekToDate) = record(KPIItems.WeekToDate) / reliantRecord(KPIItems.WeekToDate)
            End If

            If reliantRecord(KPIItems.PreviousWeek) <> 0 Then
                row(KPIItems.PreviousWeek) = record(KPIItems.PreviousWeek) / reliantRecord(KPIItems.PreviousWeek)
            End If

            If reliantRecord(KPIItems.MonthToDate) <> 0 Then
                row(KPIItems.MonthToDate) = record(KPIItems.MonthToDate) / reliantRecord(KPIItems.MonthToDate)
            End If

            If reliantRecord(KPIItems.PreviousMonth) <> 0 Then
                row(KPIItems.PreviousMonth) = record(KPIItems.PreviousMonth) / reliantRecord(KPIItems.PreviousMonth)
            End If

            If reliantRecord(KPIItems.YearToDate) <> 0 Then
                row(KPIItems.YearToDate) = record(KPIItems.YearToDate) / reliantRecord(KPIItems.YearToDate)
            End If
        End If
    End Sub

End Class
End Namespace
