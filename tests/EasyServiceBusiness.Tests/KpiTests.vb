Imports EasyServiceBusiness.KPIData

''' <summary>
''' KPIs: dashboard definitions and counts, operations summary, vendor KPI settings, rating bands and
''' vendor performance. Jobs are made through TestJobs.CreateJob for clients and vendors of these tests'
''' own, then given the stage times each test needs. Ratings: five active bands made once (Excellent,
''' Good, Fair, Poor, Fail at list orders 10-50); tests that change shared settings put them back.
''' </summary>
<Collection("Db")>
Public Class KpiTests
    ''' <summary>
    ''' The fixture parameter is accepted only so xUnit hands this class the shared "Db" collection
    ''' fixture. The body keeps no reference to it, and every database call below goes through
    ''' DbFixture's shared members.
    ''' </summary>
    Public Sub New(fx As DbFixture)
    End Sub

    ''' <summary>
    ''' Lock taken by Ratings, DashData and VendorData, so each lazily built data set is created at
    ''' most once even if two tests ask for it at the same moment.
    ''' </summary>
    Private Shared ReadOnly gate As New Object
    ''' <summary>
    ''' Stays Nothing until Ratings first runs. It then holds the active rating list. Tests that
    ''' need to alter it work on a Copy, so the cached table is never edited in place.
    ''' </summary>
    Private Shared mRatings As DataTable
    Private Shared mDash As Integer()        ' client, group, other group
    Private Shared mVendors As Integer()     ' vendor with 3 months, vendor with month 1 only

    ''' <summary>
    ''' Creates a job type group, then a job type inside it. The job type ID is returned and the
    ''' group ID comes back through the ByRef parameter, because dashboard filters take the group
    ''' while jobs take the type. Both codes share one Tag() suffix, with the prefixes KG and KT.
    ''' </summary>
    Private Shared Function NewJobType(ByRef groupID As Integer) As Integer
        Dim t = Tag()
        groupID = DbFixture.Insert("INSERT INTO AttachMenuJobTypeGroup (Code, CompanyID) VALUES (@p0, 66)", "KG" & t)
        Return DbFixture.Insert("INSERT INTO AttachMenuDALDEFENJobType (Code, Description, JobTypeGroupID, CompanyID) VALUES (@p0, 'Plumbing', @p1, 66)", "KT" & t, groupID)
    End Function

    ''' <summary>
    ''' Creates a client company with one contact and links it to company 66. The link's time window
    ''' runs from tick 0 to TimeSpan.FromHours(24).Ticks - 1, which is 864,000,000,000 - 1 =
    ''' 863,999,999,999 ticks, the last tick of the day, so the window spans the whole day.
    ''' </summary>
    Private Shared Function NewClient() As Integer
        Dim c = DbFixture.Insert("INSERT INTO AttachClientCompany (Name) VALUES (@p0)", "KPI client " & Tag())
        DbFixture.Exec("INSERT INTO AttachClientCompanyInternalCompany (ClientCompanyID, CompanyID, StartTimeTicks, FinishTimeTicks) VALUES (@p0, 66, 0, @p1)", c, TimeSpan.FromHours(24).Ticks - 1)
        DbFixture.Exec("INSERT INTO DALDEFENClientContact (ClientID, Name, NominatedZaldenix) VALUES (@p0, 'Contact', 1)", c)
        Return c
    End Function

    ''' <summary>A job made through FactoryCreateJob, then given these stage times, code, vendor and amounts.</summary>
    Private Shared Function NewJob(clientID As Integer, jobTypeID As Integer, received As Date, Optional dispatchMins As Integer? = Nothing,
                                   Optional arriveMins As Integer? = Nothing, Optional completed As Date? = Nothing, Optional code As String = Nothing,
                                   Optional vendorID As Integer? = Nothing, Optional workType As Integer = 1,
                                   Optional amount As Decimal? = Nothing, Optional cost As Decimal? = Nothing) As Integer
        ' The same workType goes to both NewJobInfo and CreateJob. By the test summaries, 1 (the
        ' default) gives the emergency jobs and 2 the scheduled ones.
        Dim info = TestJobs.NewJobInfo(workType)
        info.ClientID = clientID
        info.JobTypeID = jobTypeID
        Dim job = TestJobs.CreateJob(workType, info)
        ' The CType to Date? is needed. Without it, If would type its result as Date, and Nothing
        ' would become Date.MinValue instead of a database NULL. Example: received 08:00 with
        ' dispatchMins 5 gives 08:05, and with no dispatchMins gives NULL.
        Dim dp As Date? = If(dispatchMins.HasValue, received.AddMinutes(dispatchMins.Value), CType(Nothing, Date?))
        Dim ar As Date? = If(arriveMins.HasValue, received.AddMinutes(arriveMins.Value), CType(Nothing, Date?))
        ' Overwrites whatever times CreateJob set. Receipt goes into both JRCVD_DateTime and
        ' JREF_DateTime, and every omitted optional is written as NULL, so a job built with only a
        ' receipt time has no dispatch, arrival or completion. Parameters @p0 to @p8 follow the
        ' argument order after the SQL.
        DbFixture.Exec("UPDATE DALDEFENJobView SET JRCVD_DateTime = @p1, JREF_DateTime = @p1, DP_DateTime = @p2, AR_DateTime = @p3, JC_DateTime = @p4, " &
                       "JC_Code = @p5, VendorID = @p6, JobAmount = @p7, VendorPrice = @p8 WHERE ID = @p0",
                       job.JobID, received, dp, ar, completed, code, vendorID, amount, cost)
        Return job.JobID
    End Function

    ''' <summary>
    ''' Returns Nothing when no row has that ID. The Assert.Null checks on KPIs dropped by a
    ''' work-type filter depend on this.
    ''' </summary>
    Private Shared Function KpiRow(dt As DataTable, id As Integer) As DataRow
        Return dt.AsEnumerable().FirstOrDefault(Function(r) CInt(r("ID")) = id)
    End Function

    ''' <summary>The five active rating bands, made through VendorKPIRating once.</summary>
    Private Shared Function Ratings() As DataTable
        SyncLock gate
            If mRatings Is Nothing Then
                ' Bands are created only when the database has no active rating at all. If active
                ' ratings already exist, they are cached as found, and the five-band assumptions
                ' in later tests rest on them.
                If VendorKPIRating.GetRatingList(True).Rows.Count = 0 Then
                    Dim bands = {"Excellent", "Good", "Fair", "Poor", "Fail"}
                    Dim colours = {"#00B050", "#92D050", "#FFC000", "#FF6600", "Red"}
                    For i = 0 To 4
                        ' List orders come out as (i + 1) * 10, that is 10, 20, 30, 40, 50, so
                        ' Excellent sorts first and Fail last. The last argument becomes
                        ' ModifiedByID, as the new-rating test shows with 3.
                        Dim band As New VendorKPIRating(bands(i), (i + 1) * 10, colours(i), 1)
                        band.Save()
                    Next
                End If
                ' Re-read after saving so the cache carries the database IDs of the new bands.
                ' Later rating changes made by tests are not reflected here.
                mRatings = VendorKPIRating.GetRatingList(True)
            End If
            Return mRatings
        End SyncLock
    End Function

    ''' <summary>
    ''' Client with jobs received today in group G1: A arrives in 50 min (dispatched in 1, EHFR), B in 80
    ''' (dispatched in 5), C in 120 (dispatched in 1), D not dispatched, E scheduled; and F in group G2
    ''' (dispatched in 1, arrives in 10, EHFR).
    ''' </summary>
    Private Shared Function DashData() As Integer()
        SyncLock gate
            If mDash Is Nothing Then
                Dim g1, g2 As Integer
                ' Two separate groups, so a group filter can keep job F out (group G1) or show it
                ' alone (group G2).
                Dim jt1 = NewJobType(g1), jt2 = NewJobType(g2)
                Dim c = NewClient()
                Dim t = Date.Today
                ' Jobs are received at 01:00 to 06:00 today. That puts every one of them inside
                ' Today, WeekToday, MonthToday and YTD, and none in Yesterday.
                NewJob(c, jt1, t.AddHours(1), 1, 50, code:="EHFR")
                NewJob(c, jt1, t.AddHours(2), 5, 80, code:="MS")
                NewJob(c, jt1, t.AddHours(3), 1, 120)
                NewJob(c, jt1, t.AddHours(4))
                ' Job E is the only workType 2 job. It is what the scheduled-only figures count,
                ' and it has no stage times.
                NewJob(c, jt1, t.AddHours(5), workType:=2)
                NewJob(c, jt2, t.AddHours(6), 1, 10, code:="EHFR")
                ' Order matters: callers read d(0) as the client, d(1) as group G1 and d(2) as
                ' group G2.
                mDash = {c, g1, g2}
            End If
            Return mDash
        End SyncLock
    End Function

    ''' <summary>
    ''' Vendor V, completed emergency jobs: this month 2 (both arrive 30 min after dispatch, one of them
    ''' 80 min after receipt; one EHFR) plus a scheduled job; last month and the month before 2 each
    ''' (on time, EHFR). Vendor V2: this month 1 (on time, EHFR).
    ''' </summary>
    Private Shared Function VendorData() As Integer()
        SyncLock gate
            If mVendors Is Nothing Then
                ' Called first so the five rating bands exist before any VendorPerformance run
                ' assigns rating names and colours.
                Ratings()
                Dim g As Integer
                Dim jt = NewJobType(g), c = NewClient()
                Dim v = DbFixture.Insert("INSERT INTO AttachVendorCompany (Name) VALUES (@p0)", "KPI vendor " & Tag())
                Dim v2 = DbFixture.Insert("INSERT INTO AttachVendorCompany (Name) VALUES (@p0)", "KPI vendor " & Tag())
                ' 08:00 on the first of the current month. Earlier months are reached with
                ' AddMonths, so every job falls inside its month whatever today's date is.
                Dim m1 = New Date(Date.Today.Year, Date.Today.Month, 1).AddHours(8)
                ' Dispatched 08:05, arrives 08:35 (30 min after dispatch, 35 after receipt),
                ' completed 11:00 with EHFR.
                NewJob(c, jt, m1, 5, 35, m1.AddHours(3), "EHFR", v)
                ' Dispatched 08:50, arrives 09:20: 80 min after receipt but still 30 after
                ' dispatch. The MS code makes it the job that does not count toward the repair
                ' figure.
                NewJob(c, jt, m1, 50, 80, m1.AddHours(3), "MS", v)
                ' A scheduled job for the same vendor and month. Month 1 counts stay at 2, which
                ' shows scheduled work is left out.
                NewJob(c, jt, m1, 5, 35, m1.AddHours(3), "MS", v, workType:=2)
                For Each m In {m1.AddMonths(-1), m1.AddMonths(-2)}
                    NewJob(c, jt, m, 5, 35, m.AddHours(3), "EHFR", v)
                    NewJob(c, jt, m, 5, 35, m.AddHours(3), "EHFR", v)
                Next
                ' Vendor v2 has a single job: dispatched 08:05, arriving 15 min later. With no
                ' earlier months, there is nothing to compare its trend against.
                NewJob(c, jt, m1, 5, 20, m1.AddHours(3), "EHFR", v2)
                mVendors = {v, v2}
            End If
            Return mVendors
        End SyncLock
    End Function

    <Fact>
    Public Sub KpiDefinitions_LoadSaveAndList()
        ' KPI 2 is read from existing definition data, not created here, so these values check
        ' what Load maps from the stored row.
        Dim k As New KPI(2)
        k.Load()
        Assert.Equal("Arrived Within 60 Minutes", k.Name)
        Assert.Equal(0.8D, k.Target)
        Assert.True(k.IsPercentage)
        Assert.Equal(1, k.WorkTypeID)
        Assert.True(k.Status)
        Assert.Equal(60, k.ListOrder)

        ' KPI 11 is edited in place. The Finally block writes its stored values back with SQL, so
        ' a failed assertion cannot leave a changed definition for other tests.
        Dim s As New KPI(11)
        s.Load()
        Try
            s.Name = "Facilities spend"
            s.Target = 1500D
            s.WorkTypeID = 1
            s.Status = False
            s.ListOrder = 5
            s.ModifiedByID = 42
            s.Save()
            Dim r As New KPI(11)
            r.Load()
            Assert.Equal("Facilities spend", r.Name)
            Assert.Equal(1500D, r.Target)
            Assert.Equal(1, r.WorkTypeID)
            Assert.False(r.Status)
            Assert.Equal(5, r.ListOrder)
            Assert.Equal(42, r.ModifiedByID)
            ' ModifiedDate is not set by the test, so Save must stamp it. The two-minute window
            ' allows for clock differences between this machine and the database.
            Assert.True(Math.Abs((Date.Now - r.ModifiedDate).TotalMinutes) < 2)

            Dim active = KPI.GetKPIList(True).AsEnumerable().Select(Function(x) CInt(x("ID"))).ToList()
            Dim all = KPI.GetKPIList(False).AsEnumerable().Select(Function(x) CInt(x("ID"))).ToList()
            Assert.DoesNotContain(11, active)
            ' KPI 4 must be absent from the active list without this test changing it.
            Assert.DoesNotContain(4, active)
            Assert.Equal(11, all(0))                          ' ordered by ListOrder
            ' Exact order of the active list by ListOrder. KPI 11, now inactive, drops out of it.
            Assert.Equal({7, 73, 74, 71, 72, 2, 3, 1, 8, 9, 10}, active.ToArray())
        Finally
            ' Restored directly with SQL instead of through Save, so the restore does not depend
            ' on the code under test.
            DbFixture.Exec("UPDATE MenuEHAKPI SET Name = 'Spend - Facilities', Target = NULL, WorkTypeID = 2, Status = 1, ListOrder = 120 WHERE ID = 11")
        End Try
    End Sub

    <Fact>
    Public Sub Dashboard_CountsAndRatiosForClientAndGroup()
        Dim d = DashData()
        ' Arguments are client, work-type filter (Nothing for all) and group. Group G1 holds jobs
        ' A to E.
        Dim dt = New Dashboard(d(0), Nothing, d(1)).Load()

        ' Worked figures for group G1. KPI 7 counts A to E (5), KPI 73 the four emergency jobs and
        ' KPI 74 the one scheduled job. KPIs 71 and 72 are 3, matching A, B and C, the jobs with
        ' dispatch and arrival times. KPI 2 is 1/3 because only A arrives within 60 of the three
        ' arrivals. KPI 3 is 2/3, with A and B counted and C not.
        Dim expected As New Dictionary(Of Integer, Decimal) From {
            {7, 5D}, {73, 4D}, {74, 1D}, {71, 3D}, {72, 3D}, {2, 1D / 3D}, {3, 2D / 3D}, {1, 1D / 3D}, {8, 2D / 3D}}
        For Each kv In expected
            Dim row = KpiRow(dt, kv.Key)
            ' All jobs were received today, so each cumulative period must give the same value as
            ' Today.
            For Each period In {"Today", "WeekToday", "MonthToday", "YTD"}
                Assert.Equal(kv.Value, CDec(row(period)))
            Next
        Next
        ' Count KPIs report zero for an empty period, while ratio KPIs report DBNull.
        Assert.Equal(0D, CDec(KpiRow(dt, 7)("Yesterday")))
        Assert.True(IsDBNull(KpiRow(dt, 2)("Yesterday")))          ' no arrivals: no ratio
        Assert.True(IsDBNull(KpiRow(dt, 9)("Today")))              ' no configuration: empty
        Assert.Equal("Arrived Within 60 Minutes", CStr(KpiRow(dt, 2)("Name")))
        ' Load must return the table with its changes accepted, so its rows read as Unchanged.
        Assert.Equal(DataRowState.Unchanged, dt.Rows(0).RowState)
    End Sub

    <Fact>
    Public Sub Dashboard_WorkTypeAndGroupFilters()
        Dim d = DashData()

        ' All groups: F (group 2) joins in.
        Dim all = New Dashboard(d(0), Nothing, 0).Load()
        ' With group 0, job F joins: 6 jobs in total. KPI 2 becomes 2/4 because A and F arrive
        ' within 60 of the four arrivals.
        Assert.Equal(6D, CDec(KpiRow(all, 7)("Today")))
        Assert.Equal(2D / 4D, CDec(KpiRow(all, 2)("Today")))
        ' Group G2 holds only F, which arrives in 10 minutes, giving a ratio of 1.
        Assert.Equal(1D, CDec(KpiRow(New Dashboard(d(0), Nothing, d(2)).Load(), 2)("Today")))
        ' All clients: at least this client's jobs.
        Assert.True(CDec(KpiRow(New Dashboard(0, Nothing, 0).Load(), 7)("Today")) >= 6D)

        ' Emergency: the job row shows emergency jobs; scheduled-only KPIs are left out.
        Dim em = New Dashboard(d(0), True, d(1)).Load()
        ' True selects emergency work. Job E is the only one dropped, so the job count falls from
        ' 5 to 4 while KPI 2 stays at 1/3, since E never arrived.
        Assert.Equal(4D, CDec(KpiRow(em, 7)("Today")))
        Assert.Null(KpiRow(em, 74))
        Assert.Null(KpiRow(em, 10))
        Assert.NotNull(KpiRow(em, 11))                              ' "both" KPIs stay
        ' Unchanged from the unfiltered 1/3, because the excluded job had no arrival.
        Assert.Equal(1D / 3D, CDec(KpiRow(em, 2)("Today")))

        ' Scheduled.
        Dim sc = New Dashboard(d(0), False, d(1)).Load()
        ' False selects scheduled work. Only job E is counted, and KPI 2, an arrival ratio, is
        ' absent from this table.
        Assert.Equal(1D, CDec(KpiRow(sc, 7)("Today")))
        Assert.Equal(1D, CDec(KpiRow(sc, 74)("Today")))
        Assert.Null(KpiRow(sc, 2))
        Assert.NotNull(KpiRow(sc, 10))
    End Sub

    <Fact>
    Public Sub DashboardDates_AreThePeriodBoundaries()
        Dim d As New Dashboard.Dates
        d.Load()
        Dim t = Date.Today
        ' Monday-based week start. (DayOfWeek + 6) Mod 7 is the number of days back to Monday. For
        ' example, Sunday (0) goes back 6 days and Wednesday (3) goes back 2.
        Dim ws = t.AddDays(-((CInt(t.DayOfWeek) + 6) Mod 7))
        Assert.Equal(t, d.Today)
        Assert.Equal(t.AddDays(-1), d.Yesterday)
        Assert.Equal(t.AddDays(1), d.Tomorrow)
        Assert.Equal(DayOfWeek.Monday, d.WeekStart.DayOfWeek)
        Assert.Equal(ws, d.WeekStart)
        Assert.Equal(ws.AddDays(-7), d.PreviousWeekStart)
        Assert.Equal(New Date(t.Year, t.Month, 1), d.MonthStart)
        Assert.Equal(New Date(t.Year, t.Month, 1).AddMonths(-1), d.PreviousMonthStart)
        Assert.Equal(New Date(t.Year, 1, 1), d.YearStart)
    End Sub

    ''' <summary>Each period holds the jobs from its start day up to the day before the next boundary.</summary>
    <Fact>
    Public Sub Dashboard_PeriodEdgesAndZeroDivisors()
        Dim d As New Dashboard.Dates
        d.Load()
        Dim g As Integer
        Dim jt = NewJobType(g), c = NewClient()
        ' Each boundary is paired with the instant one second before it. Yesterday.AddHours(23.99)
        ' is 23:59:24 yesterday. YearStart minus one second belongs to last year and Tomorrow to
        ' no period, so both must be excluded everywhere.
        Dim times = {d.Today, d.Yesterday.AddHours(23.99), d.WeekStart, d.WeekStart.AddSeconds(-1), d.PreviousWeekStart,
                     d.PreviousWeekStart.AddSeconds(-1), d.MonthStart, d.MonthStart.AddSeconds(-1), d.PreviousMonthStart,
                     d.PreviousMonthStart.AddSeconds(-1), d.YearStart, d.YearStart.AddSeconds(-1), d.Tomorrow}
        For Each x In times
            NewJob(c, jt, x)                                     ' received only: nothing arrives
        Next
        ' Every period is read as the half-open range [start, end), with Tomorrow as the end of
        ' the to-date periods.
        Dim periods As New Dictionary(Of String, Date()) From {
            {"Today", {d.Today, d.Tomorrow}}, {"Yesterday", {d.Yesterday, d.Today}},
            {"WeekToday", {d.WeekStart, d.Tomorrow}}, {"LastWeek", {d.PreviousWeekStart, d.WeekStart}},
            {"MonthToday", {d.MonthStart, d.Tomorrow}}, {"LastMonth", {d.PreviousMonthStart, d.MonthStart}},
            {"YTD", {d.YearStart, d.Tomorrow}}}

        ' The new group g contains only these 13 jobs, so the counts are not disturbed by DashData
        ' or other tests.
        Dim dt = New Dashboard(c, Nothing, g).Load()
        For Each p In periods
            ' The expectation is computed from the same times list, so the test holds on any run
            ' date, including when boundaries coincide, such as on a Monday or the first of the
            ' month.
            Dim inside = times.Where(Function(x) x >= p.Value(0) AndAlso x < p.Value(1)).Count()
            Assert.Equal(CDec(inside), CDec(KpiRow(dt, 7)(p.Key)))
            ' No job is dispatched or arrives, so KPI 71 is zero and the ratio KPIs 2 and 8 have a
            ' zero divisor and stay DBNull.
            Assert.Equal(0D, CDec(KpiRow(dt, 71)(p.Key)))
            Assert.True(IsDBNull(KpiRow(dt, 2)(p.Key)))
            Assert.True(IsDBNull(KpiRow(dt, 8)(p.Key)))
        Next
    End Sub

    <Fact>
    Public Sub Operations_SummarisesJobsCompletedInRange()
        Dim g As Integer
        Dim jt = NewJobType(g), c = NewClient()
        ' Completed 3/10 12:00 and arrives 45 min after receipt. Together with a, job b (completed
        ' 3/12 23:30) must be included, while the 3/9 23:59 and 3/13 00:00 jobs must not. This
        ' shows the range covers whole days from the first date through the last.
        Dim a = NewJob(c, jt, #3/10/2003 8:00#, 10, 45, #3/10/2003 12:00#, "EHFR", amount:=400D, cost:=250D)
        Dim b = NewJob(c, jt, #3/11/2003 8:00#, 10, 120, #3/12/2003 23:30#, "MS", amount:=600D, cost:=350D)
        NewJob(c, jt, #3/9/2003 8:00#, 10, 45, #3/9/2003 23:59#, "EHFR", amount:=999D, cost:=1D)
        NewJob(c, jt, #3/13/2003 8:00#, 10, 45, #3/13/2003 0:00#, "EHFR", amount:=999D, cost:=1D)

        ' Arguments are first day, last day, on-time limit in minutes and the code counted as
        ' repaired.
        Dim ops As New Operations(#3/10/2003#, #3/12/2003#, 60, "EHFR")
        ops.Load()

        Assert.Equal({a, b}, ops.JobsDT.AsEnumerable().Select(Function(r) CInt(r("ID"))).OrderBy(Function(x) x).ToArray())
        Dim ra = ops.JobsDT.Select("ID = " & a)(0), rb = ops.JobsDT.Select("ID = " & b)(0)
        ' Job a arrives 45 min after receipt, within 60, so it is on time. Job b takes 120 minutes
        ' and is not. Job a's EHFR code marks it repaired, while b's MS code does not.
        Assert.Equal(1, CInt(ra("OnTime")))
        Assert.Equal(0, CInt(rb("OnTime")))
        Assert.Equal(1, CInt(ra("Repaired")))
        Assert.Equal(0, CInt(rb("Repaired")))

        ' Sales 400 + 600 = 1000 and costs 250 + 350 = 600. Cost share is 600/1000 = 0.6, margin
        ' is 400 and margin share is 0.4. Markup is 400/600, and the averages over two jobs are
        ' 500 and 300.
        Assert.Equal(1000D, ops.Sales)
        Assert.Equal(600D, ops.Costs)
        Assert.Equal(0.6D, ops.CostsAsPercentage.Value)
        Assert.Equal(400D, ops.Margin)
        Assert.Equal(0.4D, ops.MarginAsPercentage.Value)
        Assert.Equal(400D / 600D, ops.Markup.Value)
        Assert.Equal(500D, ops.AverageJobValue.Value)
        Assert.Equal(300D, ops.AverageJobCost.Value)
        ' SalesDT rows come in a fixed order. Only the three ratio rows are flagged IsPercent.
        Assert.Equal({"Sales Generated", "Cost of Goods", "Cost of Goods %", "Margin", "Margin %", "Markup", "Average job value", "Average job cost"},
                     ops.SalesDT.AsEnumerable().Select(Function(r) CStr(r("Metric"))).ToArray())
        Assert.Equal({1000D, 600D, 0.6D, 400D, 0.4D, 400D / 600D, 500D, 300D}, ops.SalesDT.AsEnumerable().Select(Function(r) CDec(r("Value"))).ToArray())
        Assert.Equal({False, False, True, False, True, True, False, False}, ops.SalesDT.AsEnumerable().Select(Function(r) CBool(r("IsPercent"))).ToArray())
    End Sub

    <Fact>
    Public Sub Operations_RangeWithNoJobs_LeavesRatiosEmpty()
        ' No jobs exist in this range, so every divisor is zero.
        Dim ops As New Operations(#1/1/2002#, #1/31/2002#, 60, "EHFR")
        ops.Load()
        Assert.Equal(0, ops.JobsDT.Rows.Count)
        Assert.Equal(0D, ops.Sales)
        Assert.Equal(0D, ops.Margin)
        ' Ratios and averages are Nothing rather than zero when there is nothing to divide by.
        Assert.Null(ops.CostsAsPercentage)
        Assert.Null(ops.MarginAsPercentage)
        Assert.Null(ops.Markup)
        Assert.Null(ops.AverageJobValue)
        Assert.Null(ops.AverageJobCost)
        ' SalesDT still has all eight rows. Undefined ratios are stored as DBNull, while the sales
        ' total stays 0.
        Assert.Equal(8, ops.SalesDT.Rows.Count)
        Assert.True(IsDBNull(ops.SalesDT.Rows(2)("Value")))
        Assert.True(IsDBNull(ops.SalesDT.Rows(7)("Value")))
        Assert.Equal(0D, CDec(ops.SalesDT.Rows(0)("Value")))
    End Sub

    <Fact>
    Public Sub VendorKpi_LoadSaveListAndWeightCheck()
        Dim k As New VendorKPI(1)
        k.Load()
        Assert.Equal("Arrival Time", k.Name)
        Assert.True(k.Status)
        Assert.Equal(0.5D, k.Weight)
        Assert.Equal(0.9D, k.Target)
        Assert.Equal(0.05D, k.Sensitivity)
        Assert.False(k.IsInverted)
        Assert.True(k.IsPercentage)

        Dim msg As String = Nothing
        ' With the stored data, the two active KPIs weigh 0.5 each. They total exactly 100%, so
        ' the check passes with an empty message.
        Assert.True(VendorKPI.DetermineCorrectWeight(VendorKPI.GetVendorKPIList(True), msg))
        Assert.Equal("", msg)
        Dim ddl = VendorKPI.GetKPIsForDDL()
        ' The drop-down list starts with a blank entry, followed by the KPIs in ID order.
        Assert.Equal({"", "1", "2"}, ddl.Select(Function(x) x.Value).ToArray())
        Assert.Equal({"", "Arrival Time", "Full Repair Rate"}, ddl.Select(Function(x) x.Text).ToArray())

        Dim r As New VendorKPI(2)
        r.Load()
        Try
            ' KPI 2's weight goes to 0.6, so the active weights sum to 0.5 + 0.6 = 1.1, and the
            ' weight check must report more than 100%.
            r.Weight = 0.6D
            r.Target = 0.85D
            r.Sensitivity = 0.1D
            r.ModifiedByID = 9
            r.IsInverted = True
            r.IsPercentage = False
            r.Save()
            Dim back As New VendorKPI(2)
            back.Load()
            Assert.Equal(0.6D, back.Weight)
            Assert.Equal(0.85D, back.Target)
            Assert.Equal(0.1D, back.Sensitivity)
            Assert.Equal(9, back.ModifiedByID)
            Assert.True(back.IsInverted)
            Assert.False(back.IsPercentage)
            Assert.False(VendorKPI.DetermineCorrectWeight(VendorKPI.GetVendorKPIList(False), msg))
            Assert.Contains("greater than 100%", msg)

            ' Only active KPIs count.
            back.Status = False
            back.Save()
            Assert.Equal(1, VendorKPI.GetVendorKPIList(True).Rows.Count)
            Assert.False(VendorKPI.DetermineCorrectWeight(VendorKPI.GetVendorKPIList(False), msg))
            Assert.Contains("less than 100%", msg)
        Finally
            ' Restores KPI 2's stored values with SQL, including Status, so the active weights
            ' total 100% again for other tests.
            DbFixture.Exec("UPDATE MenuDALDEFENVendorKPI SET Status = 1, Weight = 0.5, Target = 0.8, Sensitivity = 0.05, Inverted = 0, IsPercentage = 1 WHERE ID = 2")
        End Try
    End Sub

    <Fact>
    Public Sub VendorKpi_RatingPreviews()
        Dim bands = Ratings()
        Dim maxVal As Decimal
        Dim stored = VendorKPI.GetRatingsPreview(1, maxVal)          ' 90% target, 5% bands
        ' Percentage KPIs have a ceiling of 1.
        Assert.Equal(1D, maxVal)
        Assert.Equal(bands.AsEnumerable().Select(Function(r) CInt(r("ID"))).ToArray(), stored.AsEnumerable().Select(Function(r) CInt(r("ID"))).ToArray())
        ' With a 0.9 target and 0.05 steps, the best band starts at 0.9 + 0.05 = 0.95. Each lower
        ' band starts one step further down (0.9, 0.85, 0.8), and the last runs from 0.
        Assert.Equal({0.95D, 0.9D, 0.85D, 0.8D, 0D}, stored.AsEnumerable().Select(Function(r) CDec(r("StartRange"))).ToArray())
        Assert.Equal({1D, 0.95D, 0.9D, 0.85D, 0.8D}, stored.AsEnumerable().Select(Function(r) CDec(r("EndRange"))).ToArray())
        Assert.True(stored.AsEnumerable().All(Function(r) CBool(r("IsPercentage"))))

        ' Not a percentage, target 10, step 2. Band starts are 12, 10, 8 and 6, then 0. The
        ' ceiling returned is 20, twice the target here.
        Dim plain = VendorKPI.GetDynamicRatingsPreview(False, False, 10D, 2D, maxVal)
        Assert.Equal(20D, maxVal)
        Assert.Equal({12D, 10D, 8D, 6D, 0D}, plain.AsEnumerable().Select(Function(r) CDec(r("StartRange"))).ToArray())
        Assert.Equal({20D, 12D, 10D, 8D, 6D}, plain.AsEnumerable().Select(Function(r) CDec(r("EndRange"))).ToArray())

        ' Inverted, so lower is better. The best band runs from 8 down to 0, and each following
        ' band moves up a step, with the worst band spanning 14 to 20.
        Dim inverted = VendorKPI.GetDynamicRatingsPreview(False, True, 10D, 2D, maxVal)
        Assert.Equal({8D, 10D, 12D, 14D, 20D}, inverted.AsEnumerable().Select(Function(r) CDec(r("StartRange"))).ToArray())
        Assert.Equal({0D, 8D, 10D, 12D, 14D}, inverted.AsEnumerable().Select(Function(r) CDec(r("EndRange"))).ToArray())
    End Sub

    <Fact>
    Public Sub VendorKpiRating_SaveNewSaveListAndValidate()
        ' The count comes from the cached active list taken before this rating is added.
        Dim before = Ratings().Rows.Count
        ' With the five bands at 10 to 50, the next free list order is 60.
        Assert.Equal(60, VendorKPIRating.GetNextListOrder())
        Dim name = "Rating " & Tag()
        Dim n As New VendorKPIRating(name, VendorKPIRating.GetNextListOrder(), "#123456", 3)
        n.Save()
        ' Looks up the new rating through the full list by its unique name. Single fails if the
        ' save made no row or made two.
        Dim id = VendorKPIRating.GetRatingList(False).AsEnumerable().Where(Function(r) CStr(r("Name")) = name).Select(Function(r) CInt(r("ID"))).Single()
        Try
            Dim r As New VendorKPIRating(id)
            r.Load()
            Assert.Equal(name, r.Name)
            Assert.Equal("#123456", r.ColourHexValue)
            ' The red channel matches the first byte pair of the stored hex value.
            Assert.Equal(&H12, CInt(r.Colour.R))
            Assert.True(r.Status)                                    ' new ratings are active
            Assert.Equal(60, r.ListOrder)
            Assert.Equal(3, r.ModifiedByID)
            Assert.Equal(70, VendorKPIRating.GetNextListOrder())
            Assert.Equal(id, CInt(VendorKPIRating.GetRatingList(True).AsEnumerable().Last()("ID")))

            r.ListOrder = 55
            ' A named colour is stored by its name, "Red", not as a hex string, as the assertion
            ' below shows.
            r.Colour = System.Drawing.Color.Red
            r.ModifiedByID = 4
            r.Save()
            Dim back As New VendorKPIRating(id)
            back.Load()
            Assert.Equal(55, back.ListOrder)
            Assert.Equal("Red", back.ColourHexValue)
            Assert.Equal(4, back.ModifiedByID)
            Assert.Equal(70, VendorKPIRating.GetNextListOrder())     ' 55 rounds to 60, plus 10

            Dim ddl = VendorKPIRating.GetRatingsForDDL()
            Assert.Equal("", ddl(0).Value)
            ' The count is one blank entry, plus the ratings active before, plus the new one.
            Assert.Equal(before + 2, ddl.Count)
            Assert.Contains(ddl, Function(x) x.Value = id.ToString() AndAlso x.Text = name)
        Finally
            ' The rating is deactivated rather than deleted, so the active count returns to its
            ' earlier value while the full list keeps one extra row.
            Dim off As New VendorKPIRating(id)
            off.Load()
            off.Status = False
            off.Save()
        End Try
        Assert.Equal(before, VendorKPIRating.GetRatingList(True).Rows.Count)
        Assert.Equal(before + 1, VendorKPIRating.GetRatingList(False).Rows.Count)
    End Sub

    <Fact>
    Public Sub VendorKpiRating_ValidateNeedsThreeActive()
        ' Works on a copy so the shared cached table keeps all five bands active.
        Dim all = Ratings().Copy()
        Assert.Equal("", VendorKPIRating.ValidateRatings(all))
        all.Rows(0)("Status") = False
        all.Rows(1)("Status") = False
        ' Disabling two of five bands leaves three active, the least that passes.
        Assert.Equal("", VendorKPIRating.ValidateRatings(all))
        all.Rows(2)("Status") = False
        Assert.Contains("At least 3 vendor ratings", VendorKPIRating.ValidateRatings(all))
        ' Clone copies the columns but no rows, so an empty table fails for lack of active
        ' ratings.
        Assert.Contains("At least 3 vendor ratings", VendorKPIRating.ValidateRatings(all.Clone()))
    End Sub

    <Fact>
    Public Sub VendorPerformance_RanksVendorsWithTrendAndJaggedWarning()
        Dim v = VendorData()
        ' Arguments are KPI (0 for all), rating filter (0 for all), repaired code, on-time minutes
        ' and vendor (0 for all).
        Dim p As New VendorPerformance(0, 0, "EHFR", 60, 0)
        p.Load()
        Assert.True(p.IsValid)
        Dim rv = p.Vendors.Select("VendorID = " & v(0))(0), rv2 = p.Vendors.Select("VendorID = " & v(1))(0)

        ' In month 1 the two emergency jobs are counted and the scheduled job is not. Both arrive
        ' 30 min after dispatch, within 60, so KPI1 is 2. Only one has EHFR, so KPI2 is 1. Earlier
        ' months are all 2.
        Assert.Equal({2, 2, 2, 2, 2, 2, 1, 2, 2}, {"CountMonth1", "CountMonth2", "CountMonth3", "KPI1Month1", "KPI1Month2", "KPI1Month3",
                     "KPI2Month1", "KPI2Month2", "KPI2Month3"}.Select(Function(col) CInt(rv(col))).ToArray())
        ' Month 1: arrival 100% scores the full 0.5; repairs 50% is in the bottom band and scores 0.
        Assert.Equal(0.5D, CDec(rv("Score1")))
        ' Months 2 and 3 are fully on time and repaired, so both KPIs land in the top band and
        ' each month scores 1.
        Assert.Equal(1D, CDec(rv("Score2")))
        Assert.Equal(1D, CDec(rv("Score3")))
        Assert.Equal("Fair", CStr(rv("Month1RatingName")))
        Assert.Equal("#FFC000", CStr(rv("Month1RatingColour")))
        Assert.Equal("Excellent", CStr(rv("Month2RatingName")))
        ' The score falls from 1 in month 2 to 0.5 in month 1. The warning is set here, where one
        ' KPI sits in the best band and the other in the worst.
        Assert.Equal(CInt(Enums.VendorPerformanceTrend.Downwards), CInt(rv("Trend")))
        Assert.True(CBool(rv("JaggedWarning")))

        Assert.Equal(1D, CDec(rv2("Score1")))
        ' Vendor v2 has no month 2 jobs, so its score and rating are DBNull, and with nothing to
        ' compare the trend is NoChange.
        Assert.True(IsDBNull(rv2("Score2")))
        Assert.True(IsDBNull(rv2("Month2RatingID")))
        Assert.Equal(CInt(Enums.VendorPerformanceTrend.NoChange), CInt(rv2("Trend")))
        Assert.False(CBool(rv2("JaggedWarning")))

        ' Best score first in the view.
        Dim order = p.Vendors.DefaultView.Cast(Of DataRowView).Select(Function(x) CInt(x("VendorID"))).ToList()
        ' The view sorts v2 (score 1) ahead of v (score 0.5).
        Assert.True(order.IndexOf(v(1)) < order.IndexOf(v(0)))
    End Sub

    <Fact>
    Public Sub VendorPerformance_FiltersOnVendorKpiAndRating()
        Dim v = VendorData()
        ' Row 0 of the cached list is Excellent, because the bands were made with the lowest list
        ' order first.
        Dim excellent = CInt(Ratings().Rows(0)("ID"))

        Dim byRating As New VendorPerformance(0, excellent, "EHFR", 60, 0)
        byRating.Load()
        Dim shown = byRating.Vendors.DefaultView.Cast(Of DataRowView).Select(Function(x) CInt(x("VendorID"))).ToList()
        Assert.Contains(v(1), shown)
        Assert.DoesNotContain(v(0), shown)
        ' The rating filter acts on DefaultView only, so Rows still holds the vendors left out of
        ' the view.
        Assert.True(shown.Count < byRating.Vendors.Rows.Count)

        ' Arrival only: month 1 scores 100%, no jagged profile.
        Dim arrival As New VendorPerformance(Enums.VendorKPIs.ArrivalTime, 0, "EHFR", 60, v(0))
        arrival.Load()
        Assert.Equal(1, arrival.Vendors.Rows.Count)
        Assert.Equal(1D, CDec(arrival.Vendors.Rows(0)("Score1")))
        Assert.False(CBool(arrival.Vendors.Rows(0)("JaggedWarning")))

        ' Repairs as an inverted KPI (low is good): month 1's 50% lies in the best band, below the target.
        Dim repairs As New VendorKPI(Enums.VendorKPIs.RepairRate)
        repairs.Load()
        repairs.IsInverted = True
        repairs.Save()
        Try
            Dim inverted As New VendorPerformance(Enums.VendorKPIs.RepairRate, 0, "EHFR", 60, v(0))
            inverted.Load()
            ' Inverted, month 1's 50% repair rate is below the 0.8 target and falls in the best
            ' band, scoring 1.
            Assert.Equal(1D, CDec(inverted.Vendors.Rows(0)("Score1")))
        Finally
            ' Reset with SQL in Finally so the KPI is not left inverted for other tests.
            DbFixture.Exec("UPDATE MenuDALDEFENVendorKPI SET Inverted = 0 WHERE ID = 2")
        End Try

        ' A 20-minute target: nobody arrives in time, so month 1 is 0 and the trend falls further.
        Dim strict As New VendorPerformance(0, 0, "EHFR", 20, v(0))
        strict.Load()
        ' Arrival is 0% and repairs 50%, so both KPIs fall in the bottom band, the score is 0 and
        ' the rating is Fail.
        Assert.Equal(0, CInt(strict.Vendors.Rows(0)("KPI1Month1")))
        Assert.Equal(0D, CDec(strict.Vendors.Rows(0)("Score1")))
        Assert.Equal("Fail", CStr(strict.Vendors.Rows(0)("Month1RatingName")))
    End Sub

    <Fact>
    Public Sub VendorPerformanceHistory_MonthlyRatingsAndDetail()
        Dim v = VendorData()
        ' There is one row per month with jobs, newest first: the current month, then the two
        ' before it.
        Dim hist = VendorPerformanceHistory.GetVendorPerformance(v(0), 60, "EHFR")
        Assert.Equal(3, hist.Rows.Count)
        Dim m1 = hist.Rows(0), m2 = hist.Rows(1)
        Assert.Equal(Date.Today.Year, CInt(m1("Year")))
        Assert.Equal(Date.Today.Month, CInt(m1("Month")))
        Assert.Equal(1D, CDec(m1("ArrivalRate")))
        Assert.Equal(0.5D, CDec(m1("FullRepairRate")))
        ' Month 1: arrival 1 is Excellent and repair 0.5 is Fail, which gives an overall Fair,
        ' matching the 0.5 score in the ranking test.
        Assert.Equal({"Excellent", "Fail", "Fair"}, {CStr(m1("KPI1RatingName")), CStr(m1("KPI2RatingName")), CStr(m1("OverallRatingName"))})
        Assert.Equal({"Excellent", "Excellent", "Excellent"}, {CStr(m2("KPI1RatingName")), CStr(m2("KPI2RatingName")), CStr(m2("OverallRatingName"))})
        Assert.Equal(Date.Today.AddMonths(-1).Month, CInt(m2("Month")))

        ' The detail for month 1 lists only the two emergency jobs. The scheduled job is left out.
        Dim detail = VendorPerformanceHistory.GetVendorPerformanceDetail(v(0), CInt(m1("Year")), CInt(m1("Month")))
        Assert.Equal(2, detail.Rows.Count)
        Assert.Equal({"EHFR", "MS"}, detail.AsEnumerable().Select(Function(r) CStr(r("JC_Code"))).OrderBy(Function(x) x).ToArray())
        ' A month in which the vendor has no jobs returns an empty table.
        Assert.Equal(0, VendorPerformanceHistory.GetVendorPerformanceDetail(v(1), 2001, 1).Rows.Count)
    End Sub
End Class
