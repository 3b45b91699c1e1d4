' Loads job data from SQL Server stored procedures and shapes it into lists and DataTables. The
' scheduled-job path loads jobs for a set of status IDs and fetches their status history. It
' pivots that history into six timestamp columns per job and copies them back onto each job row.
' The weekly path turns per-timeslot, per-day job counts into a grid with one row per timeslot and
' one column per weekday. Both pivots use GetData to take the largest matching value from a
' filtered table.
Namespace JobData
Public Class JobList

    ''' <summary>
    ''' Index 0 is empty so that indexes 1 to 7 map to Monday through Sunday, matching the loops in
    ''' BuildPivotDTSchema and PivotJobData.
    ''' </summary>
    Private Shared ScheduledColumns() As String = New String() {"", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday", "Sunday"}

#Region "EasyServiceBusinessJobs data loading functions."

    Public Shared Function GetJobListStatus(onlyGetActive As Boolean, onlyGetViewable As Boolean) As List(Of EasyLinkListItem)
        Dim list As New List(Of EasyLinkListItem)
        Using conn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlClient.SqlCommand("prSEL_MenuDALDEFENJobViewStatus", conn)
                cmd.CommandType = CommandType.StoredProcedure
                ' Each filter parameter is sent only when its flag is True, so passing False
                ' leaves that parameter out of the call entirely rather than sending False.
                If onlyGetActive Then cmd.Parameters.AddWithValue("@Status", True)
                If onlyGetViewable Then cmd.Parameters.AddWithValue("@Viewable", True)
                cmd.Connection.Open()
                Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                    Do While dr.Read
                        ' A null ID becomes "0" and a null Description becomes an empty string, so
                        ' every row yields an item.
                        list.Add(New EasyLinkListItem(CStr(IIf(IsDBNull(dr("ID")), 0, dr("ID"))), CStr(IIf(IsDBNull(dr("Description")), String.Empty, dr("Description")))))
                    Loop
                End Using
            End Using
        End Using
        Return list
    End Function

#End Region

#Region "Easy Service Business jobs search function."
    Public Shared Function GetJobList(VendorID As Int32?, ClientCompanyID As Int32?, StatusID As Int32?, Keyword As String, SortType As String, ShowScheduled As Boolean?) As DataTable
        Dim dt As New DataTable()
        Using conn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlClient.SqlCommand("prSEL_DALDEFENJobList", conn)
                cmd.CommandType = CommandType.StoredProcedure
                ' Nothing and 0 are both sent as DBNull, so an ID of 0 means no filter on that
                ' field.
                cmd.Parameters.AddWithValue("@VendorID", IIf(VendorID Is Nothing OrElse VendorID = 0, DBNull.Value, VendorID))
                cmd.Parameters.AddWithValue("@ClientCompanyID", IIf(ClientCompanyID Is Nothing OrElse ClientCompanyID = 0, DBNull.Value, ClientCompanyID))
                cmd.Parameters.AddWithValue("@StatusID", IIf(StatusID Is Nothing OrElse StatusID = 0, DBNull.Value, StatusID))
                ' An empty or Nothing string is also sent as DBNull.
                cmd.Parameters.AddWithValue("@Keyword", IIf(String.IsNullOrEmpty(Keyword), DBNull.Value, Keyword))
                cmd.Parameters.AddWithValue("@SortType", IIf(String.IsNullOrEmpty(SortType), DBNull.Value, SortType))
                ' When ShowScheduled has no value the parameter is omitted; otherwise True is sent
                ' as 1 and False as 0.
                If ShowScheduled.HasValue Then cmd.Parameters.AddWithValue("@ShowScheduled", IIf(ShowScheduled = True, 1, 0))
                cmd.Connection.Open()
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                End Using
            End Using
        End Using
        Return dt
    End Function
#End Region

#Region "Loading Scheduled job data."

    ''' <summary>
    ''' Function that builds the jobs once.
    ''' </summary>
    Public Shared Function GetScheduledJobList(statuses As List(Of Int32), GetTodayOnly As Boolean) As DataTable
        Dim StatusKeys As DataTable = GetStatusKeyList(statuses)
        ' The given statuses and the today flag are used, with no date or timeslot.
        Return GetScheduledJobList(StatusKeys, GetTodayOnly, Nothing, Nothing)
    End Function

    Public Shared Function GetScheduledJobList(ByVal selectedDate As Date) As DataTable
        ' Both date overloads ignore caller statuses and use the fixed set of six active statuses.
        Dim StatusKeys As DataTable = GetAllActiveStatusKeyList()
        Return GetScheduledJobList(StatusKeys, False, selectedDate, Nothing)
    End Function

    Public Shared Function GetScheduledJobList(ByVal selectedDate As Date, ByVal selectedTimeslotID As Integer) As DataTable
        Dim StatusKeys As DataTable = GetAllActiveStatusKeyList()
        Return GetScheduledJobList(StatusKeys, False, selectedDate, selectedTimeslotID)
    End Function

    Private Shared Function GetScheduledJobList(status As DataTable, getTodayOnly As Boolean, selectDate As Date?, selectTimeslotID As Int32?) As DataTable
        ' The steps run in this order: load job rows, collect their IDs, and add six empty date
        ' columns. Then status history for those IDs is fetched and pivoted per job, and copied
        ' into the new columns. AcceptChanges then marks every row unchanged.
        Dim dt As DataTable = LoadJobData(getTodayOnly, status, selectDate, selectTimeslotID)
        Dim jl As DataTable = GetJobsKeyList(dt)
        ReconfigureJobDT(dt)
        Dim sl As DataTable = GetJobStatusValues(jl)
        Dim pd As DataTable = PivotStatusData(sl, jl)
        JoinDataTables(dt, pd)
        dt.AcceptChanges()
        Return dt
    End Function

    Private Shared Function GetStatusKeyList(statuses As List(Of Int32)) As DataTable
        ' Each status becomes one row in the ID column; an empty list gives an empty table, which
        ' is still sent as the structured @Status parameter.
        Dim dt As DataTable = Functions.CreateKeyList()
        For Each status As Int32 In statuses
            Dim dr As DataRow = dt.NewRow()
            dr("ID") = status
            dt.Rows.Add(dr)
        Next
        dt.AcceptChanges()
        Return dt
    End Function

    Private Shared Function GetAllActiveStatusKeyList() As DataTable
        Dim dt As DataTable = Functions.CreateKeyList()
        ' The six statuses are Registered, AwaitingQuote, ReceivedQuote, ProvidedQuote, Scheduled
        ' and Arrived.
        For Each status As Int32 In {Enums.JobStatus.Registered, Enums.JobStatus.AwaitingQuote, Enums.JobStatus.ReceivedQuote, Enums.JobStatus.ProvidedQuote, Enums.JobStatus.Scheduled, Enums.JobStatus.Arrived}
            Dim dr As DataRow = dt.NewRow()
            dr("ID") = status
            dt.Rows.Add(dr)
        Next
        Return dt
    End Function

    Private Shared Function LoadJobData(GetTodayOnly As Boolean, keyList As DataTable, selectedDate As Date?, selectedTimeslotID As Int32?) As DataTable
        Dim ds As New DataSet()
        Using conn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlClient.SqlCommand("prSEL_DALDEFENJobViewScheduled", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Connection.Open()
                Dim param As SqlClient.SqlParameter
                ' The key table is passed as a table-valued parameter.
                param = New SqlClient.SqlParameter("@Status", SqlDbType.Structured)
                param.Value = keyList
                cmd.Parameters.Add(param)
                cmd.Parameters.AddWithValue("@TodayOnly", GetTodayOnly)
                ' The date and timeslot parameters are added only when the caller supplies them.
                If selectedDate IsNot Nothing Then
                    cmd.Parameters.AddWithValue("@SelectedDate", selectedDate.Value)
                End If
                If selectedTimeslotID IsNot Nothing Then
                    cmd.Parameters.AddWithValue("@SelectedTimeslotID", selectedTimeslotID.Value)
                End If
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    da.Fill(ds)
                End Using
            End Using
        End Using
        ' Only the first result set is used.
        Return ds.Tables(0)
    End Function

    Private Shared Function GetJobsKeyList(dt As DataTable) As DataTable
        Dim jl As DataTable = Functions.CreateKeyList()
        For Each dr As DataRow In dt.Rows
            ' Rows with a null ID are skipped; repeated IDs are copied as they are.
            If Not IsDBNull(dr("ID")) Then
                Dim jdr As DataRow = jl.NewRow
                jdr("ID") = dr("ID")
                jl.Rows.Add(jdr)
            End If
        Next
        jl.AcceptChanges()
        Return jl
    End Function

    ''' <summary>
    ''' Sends the job IDs as a table-valued parameter and returns the first result set.
    ''' PivotStatusData reads its JobID, StatusID and Happened columns.
    ''' </summary>
    Protected Friend Shared Function GetJobStatusValues(jobList As DataTable) As DataTable
        Dim ds As New DataSet()
        Using conn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlClient.SqlCommand("prSEL_DALDEFENJobViewStatus", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Connection.Open()
                Dim param As SqlClient.SqlParameter
                param = New SqlClient.SqlParameter("@JobList", SqlDbType.Structured)
                param.Value = jobList
                cmd.Parameters.Add(param)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    da.Fill(ds)
                End Using
            End Using
        End Using
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' The six columns are added in this fixed order, and PivotStatusData writes them by position.
    ''' Reg_DT, for example, is index 1 when JobID sits at index 0.
    ''' </summary>
    Private Shared Sub ReconfigureJobDT(ByRef dt As DataTable)
        dt.Columns.Add(New DataColumn("Reg_DT", GetType(Date)))
        dt.Columns.Add(New DataColumn("QRq_DT", GetType(Date)))
        dt.Columns.Add(New DataColumn("QRc_DT", GetType(Date)))
        dt.Columns.Add(New DataColumn("Qpr_DT", GetType(Date)))
        dt.Columns.Add(New DataColumn("Sch_DT", GetType(Date)))
        dt.Columns.Add(New DataColumn("Arr_DT", GetType(Date)))
    End Sub

    ''' <summary>
    ''' Builds one row per job ID, then fills each date column from the history rows for that job
    ''' and one status.
    ''' </summary>
    Private Shared Function PivotStatusData(statusTimestamps As DataTable, jobIDList As DataTable) As DataTable
        'Create a datatable with a column for each of the status.
        Dim pivotTable As DataTable = BuildStatusPivotDTSchema()

        For Each dr As DataRow In jobIDList.Rows
            Dim pdr As DataRow = pivotTable.NewRow
            pdr("JobID") = dr("ID")
            pivotTable.Rows.Add(pdr)
        Next

        'Loop through the datatable, adding the values for each JobID.
        For Each dr As DataRow In pivotTable.Rows
            If Not IsDBNull(dr("JobID")) Then
                ' Column n holds status ID n + 4. For example, n = 1 reads StatusID 5 into Reg_DT,
                ' n = 3 reads StatusID 7 into QRc_DT, and n = 6 reads StatusID 10 into Arr_DT.
                For n As Integer = 1 To 6
                    Dim filter As String = "JobID = " & CInt(dr("JobID")) & " and StatusID = " & n + 4
                    ' When a status occurred more than once, GetData returns the largest Happened
                    ' value, which is the latest time.
                    Dim val As Date? = GetData(statusTimestamps, filter, "Happened")
                    If val IsNot Nothing Then
                        dr(n) = val.Value
                    Else
                        dr(n) = DBNull.Value
                    End If
                Next
            End If
        Next
        Return pivotTable
    End Function

    Private Shared Sub JoinDataTables(ByRef jobData As DataTable, Statuses As DataTable)
        For Each dr As DataRow In jobData.Rows
            ' Only the first matching pivot row is copied. Jobs with no match, and rows without a
            ' job ID, keep null status times.
            If IsDBNull(dr("ID")) Then Continue For
            ' The filter is built from the integer ID, so it works only for numeric job IDs.
            Dim sdr() As DataRow = Statuses.Select("JobID = " & CInt(dr("ID")))
            If sdr.Count > 0 Then
                ' These columns exist on jobData only because ReconfigureJobDT ran on it before
                ' this call.
                dr("Reg_DT") = sdr(0)("Reg_DT")
                dr("QRq_DT") = sdr(0)("QRq_DT")
                dr("QRc_DT") = sdr(0)("QRc_DT")
                dr("Qpr_DT") = sdr(0)("Qpr_DT")
                dr("Sch_DT") = sdr(0)("Sch_DT")
                dr("Arr_DT") = sdr(0)("Arr_DT")
            End If
        Next
    End Sub

    Private Shared Function BuildStatusPivotDTSchema() As DataTable
        Dim dt As New DataTable()
        ' JobID must be column 0 so the six date columns added next fall at indexes 1 to 6.
        dt.Columns.Add(New DataColumn("JobID", GetType(Int32)))
        ReconfigureJobDT(dt)
        Return dt
    End Function

#End Region

#Region "Weekly Format JOB Listing code."

    Public Shared Function GetWeeklyScheduledJobs(startDate As Date) As DataTable
        ' Loads raw counts starting at startDate, then replaces them with the timeslot-by-weekday
        ' grid.
        Dim dt As DataTable = GetWeeklyScheduledJobData(startDate)
        dt = PivotJobData(dt)
        Return dt
    End Function

    Private Shared Function GetWeeklyScheduledJobData(startDate As Date) As DataTable
        Dim ds As New DataSet()
        Using conn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlClient.SqlCommand("prSEL_DALDEFENJobViewScheduledByTimeslot", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Connection.Open()
                ' The result rows are read by AppointmentTimeslotID, DayValue and Jobs in
                ' PivotJobData.
                cmd.Parameters.AddWithValue("@StartDate", startDate)
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    da.Fill(ds)
                End Using
            End Using
        End Using
        Return ds.Tables(0)
    End Function

    Private Shared Function PivotJobData(rawData As DataTable) As DataTable
        'Configure datatable to start with.
        Dim dt As DataTable = BuildPivotDTSchema()

        'Load list of hours.
        Dim timeSlots As DataTable = AdminData.TimeSlot.GetTimeSlotDT(True)
        Dim times As New List(Of EasyLinkListItem)
        For Each dr As DataRow In timeSlots.Rows
            Dim time As String = Functions.FormatTimespan(CType(dr("StartTimeSpan"), TimeSpan), "h:mm tt") & " - " & Functions.FormatTimespan(CType(dr("EndTimeSpan"), TimeSpan), "h:mm tt")
            times.Add(New EasyLinkListItem(dr("ID").ToString(), time))
        Next
        For Each li As EasyLinkListItem In times
            ' Items with an empty ID are skipped and get no grid row.
            If li.Value <> String.Empty Then
                Dim dr As DataRow = dt.NewRow()
                dr("TimeSlot") = li.Text
                dr("ID") = CInt(li.Value)
                For x As Integer = 1 To 7
                    ' The weekday column x matches DayValue x, except Sunday: x = 7 is looked up
                    ' as DayValue 0. For timeslot 3 and x = 7 the filter is "AppointmentTimeslotID
                    ' = 3 and DayValue = 0", and the result goes into the Sunday column.
                    Dim filter As String = "AppointmentTimeslotID = " & li.Value & " and DayValue = " & IIf(x = 7, 0, x)
                    ' When no row matches, GetData returns Nothing, and CInt turns it into 0, so
                    ' empty cells show 0 rather than null.
                    dr(ScheduledColumns(x)) = CInt(GetData(rawData, filter, "Jobs"))
                Next
                dt.Rows.Add(dr)
            End If
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Returns the maximum value of fieldName across all rows matching filter, or Nothing when none
    ''' match. The values are compared as objects, so the column's values must be of one comparable
    ''' type.
    ''' </summary>
    Private Shared Function GetData(dt As DataTable, filter As String, fieldName As String) As Object
        Dim rows() As DataRow = dt.Select(filter)
        Dim dataList() As Object = (From row In rows Select row.Field(Of Object)(fieldName)).ToArray
        Return If(dataList.Count = 0, Nothing, dataList.Max())
    End Function

    Private Shared Function BuildPivotDTSchema() As DataTable
        Dim pivotTable As New DataTable
        pivotTable.Columns.Add(New DataColumn("ID", GetType(Int32)))
        pivotTable.Columns.Add(New DataColumn("TimeSlot", GetType(String)))
        ' Index 0 of ScheduledColumns is skipped, giving columns ID, TimeSlot, then Monday through
        ' Sunday.
        For i As Integer = 1 To 7
            pivotTable.Columns.Add(New DataColumn(ScheduledColumns(i), GetType(Int32)))
        Next
        Return pivotTable
    End Function

#End Region

#Region "Sorter and search functionality."
    ''' <summary>
    ''' Returns the export procedure name, and the same name is returned for any date arguments.
    ''' </summary>
    Public Shared Function GetExportSelect(StartDate As String, EndDate As String) As String
        Return "prSEL_DALDEFENJobExport"
    End Function
#End Region


End Class
End Namespace
