Imports EasyServiceBusiness.Enums
Imports EasyServiceBusiness.JobBusiness
Imports EasyServiceBusiness.JobData

''' <summary>
''' The job workflows (units of work) of src/JobBusiness: ArrivedUoW, AsbestosResultsUoW,
''' CollectExcessUoW, EmergencyJob, InvoiceCallOutFeeUoW, JobAcceptanceUoW and LostJobUoW, each run
''' from its public calls on a job made through JobDetails.FactoryCreateJob.
''' </summary>
<Collection("Db")>
Public Class WorkflowTests
    Public Sub New(fx As DbFixture)
    End Sub

    Private Shared ReadOnly Property UserID As Integer
        Get
            Return TestJobs.Refs().UserID
        End Get
    End Property

    Private Shared ReadOnly Property Login As String
        Get
            Return TestJobs.Refs().UserName
        End Get
    End Property

    ''' <summary>A new job; workTypeID 1 emergency, 2 scheduled, WorkType 3/4; priorityID as stored.</summary>
    Private Shared Function NewJob(Optional workTypeID As Integer = 1, Optional priorityID As Integer = 1) As JobDetails
        Dim info = TestJobs.NewJobInfo(workTypeID)
        info.PriorityID = priorityID
        Return TestJobs.CreateJob(info:=info)
    End Function

    ' The job's status history, oldest first.
    Private Shared Function History(id As Integer) As Integer()
        Return DbFixture.Table("SELECT StatusID FROM DALDEFENJobViewStatus WHERE JobID = @p0 ORDER BY ID", id).Rows.Cast(Of DataRow).Select(Function(d) CInt(d(0))).ToArray
    End Function

    Private Shared Function Notes(id As Integer, noteType As JobNoteTypes) As String()
        Return Rows("SELECT Notes FROM DALDEFENJobViewNote WHERE JobViewID = @p0 AND NoteTypeID = @p1 ORDER BY ID", id, CInt(noteType))
    End Function

    Private Shared Sub AssertNow(value As Object)
        Assert.NotNull(value)
        Dim d = CDate(value)
        Assert.True(Math.Abs((DateTime.Now - d).TotalMinutes) < 2, "not now: " & d.ToString("s"))
    End Sub

    Private Shared Sub SetVisitTimes(id As Integer)
        DbFixture.Exec("UPDATE DALDEFENJobView SET ER_DateTime = @p1, AR_DateTime = @p1, IN_DateTime = @p1 WHERE ID = @p0", id, Date.Now.AddHours(-1))
    End Sub

    Private Shared Sub AssertVisitTimesCleared(id As Integer)
        For Each c In {"ER_DateTime", "AR_DateTime", "IN_DateTime"}
            Assert.Null(Col(id, c))
        Next
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' ArrivedUoW
    ' ---------------------------------------------------------------------------------------------

    ' Arrival and investigation are stamped; only a call-out-only job gets the Arrived status.
    <Fact>
    Public Sub Arrived_StampsArrivalAndInvestigation_CallOutOnlyGetsArrivedStatus()
        Dim job = NewJob()
        Dim uow As New ArrivedUoW(job.JobID, UserID)
        uow.AddArrivedStatus()
        uow.AddInvestigatedStatus()
        Assert.True(uow.Save())
        AssertNow(Col(job.JobID, "AR_DateTime"))
        AssertNow(Col(job.JobID, "IN_DateTime"))
        Assert.Equal({1}, History(job.JobID))
        Assert.Equal(1, CInt(Col(job.JobID, "Status")))

        Dim callOut = NewJob(WorkType.CallOutOnly)
        uow = New ArrivedUoW(callOut.JobID, UserID)
        uow.AddArrivedStatus()
        uow.Save()
        AssertNow(Col(callOut.JobID, "AR_DateTime"))
        Assert.Null(Col(callOut.JobID, "IN_DateTime"))
        Assert.Equal({1, 10}, History(callOut.JobID))
        Assert.Equal(CInt(JobStatus.Arrived), CInt(Col(callOut.JobID, "Status")))
    End Sub

    ' A visit not completed clears the visit times and moves an Estimated priority on.
    <Fact>
    Public Sub ArrivalNotCompleted_ClearsVisitTimesAndUpdatesEstimatedPriority()
        Dim job = NewJob(priorityID:=JobPriority.Estimated)
        SetVisitTimes(job.JobID)
        Dim uow As New ArrivedUoW(job.JobID, UserID)
        uow.AddArrivalNotCompleted(JobPriority.Urgent)
        Assert.True(uow.Save())
        AssertVisitTimesCleared(job.JobID)
        Assert.Equal(CInt(JobPriority.Urgent), CInt(Col(job.JobID, "PriorityID")))
        Assert.Equal(1, CInt(Col(job.JobID, "WorkTypeID")))
        Assert.Equal(0, Count("DALDEFENJobViewScheduled WHERE JobID = @p0", job.JobID))
    End Sub

    ' Visit rules: Urgent moves only to Arrange, other priorities stay; a wait-and-see job becomes
    ' call-out only with a scheduled row and a Registered row dated when the job was received.
    <Fact>
    Public Sub ArrivalNotCompleted_PriorityRulesAndWaitAndSeeBecomesCallOutOnly()
        Dim cases = {
            (From:=CInt(JobPriority.Urgent), ToPriority:=CInt(JobPriority.Arrange), Expected:=CInt(JobPriority.Arrange)),
            (From:=CInt(JobPriority.Urgent), ToPriority:=CInt(JobPriority.Estimated), Expected:=CInt(JobPriority.Urgent)),
            (From:=1, ToPriority:=CInt(JobPriority.Arrange), Expected:=1)}
        For Each c In cases
            Dim j = NewJob(priorityID:=c.From)
            Dim u As New ArrivedUoW(j.JobID, UserID)
            u.AddArrivalNotCompleted(c.ToPriority)
            u.Save()
            Assert.Equal(c.Expected, CInt(Col(j.JobID, "PriorityID")))
        Next

        Dim job = NewJob(WorkType.WaitAndSee)
        SetVisitTimes(job.JobID)
        Dim uow As New ArrivedUoW(job.JobID, UserID)
        uow.AddArrivalNotCompleted(1)
        uow.Save()
        AssertVisitTimesCleared(job.JobID)
        Assert.Equal(CInt(WorkType.CallOutOnly), CInt(Col(job.JobID, "WorkTypeID")))
        Assert.Equal(1, Count("DALDEFENJobViewScheduled WHERE JobID = @p0", job.JobID))
        Assert.Equal({1, 5}, History(job.JobID))
        Assert.Equal(job.JRCVD, CDate(DbFixture.Scalar("SELECT InsertedDate FROM DALDEFENJobViewStatus WHERE JobID = @p0 AND StatusID = 5", job.JobID)))
    End Sub

    ' OHS, asbestos, dangers and recommendations notes replace the earlier ones; the
    ' asbestos step stamps the report request, clears the received time and records AwaitingTest.
    <Fact>
    Public Sub Hazards_NotesAreReplacedAndStatusesRecorded()
        Dim job = NewJob()
        Dim id = job.JobID
        DbFixture.Exec("UPDATE DALDEFENJobView SET ASBREPRCVD_DateTime = @p1 WHERE ID = @p0", id, Date.Now.AddDays(-1))
        Dim uow As New ArrivedUoW(id, UserID)
        uow.AddOHS()
        uow.AddAsbestos()
        uow.AddDangersFound()
        uow.Save()
        Assert.Equal({"Contractor to complete OH & S SWMS"}, Notes(id, JobNoteTypes.OHS_Note))
        Assert.Equal({"Suspicion of Asbestos|" & Login}, Rows("SELECT Notes, AddedBy FROM DALDEFENJobViewNote WHERE JobViewID = @p0 AND NoteTypeID = 42", id))
        AssertNow(Col(id, "ASBREPREQ_DateTime"))
        Assert.Null(Col(id, "ASBREPRCVD_DateTime"))
        Assert.Equal({1, 15, 20}, History(id))
        Assert.Equal(CInt(JobStatus.DangersFound), CInt(Col(id, "Status")))

        Dim recs As New DataTable
        recs.Columns.Add("Description")
        recs.Rows.Add("Replace hot water unit")
        recs.Rows.Add("Check the roof")
        uow = New ArrivedUoW(id, UserID)
        uow.AddAsbestos()
        uow.AddDangers("Exposed wiring")
        uow.AddRecommendations(recs)
        uow.Save()
        Assert.Equal({"Suspicion of Asbestos", "Exposed wiring"}, Notes(id, JobNoteTypes.Dangers_On_Site))
        Assert.Equal({"Replace hot water unit", "Check the roof"}, Notes(id, JobNoteTypes.Recommendations))

        ' Again with no danger text and one recommendation: the dangers go, the list is replaced.
        recs.Rows.RemoveAt(0)
        uow = New ArrivedUoW(id, UserID)
        uow.AddDangers("")
        uow.AddRecommendations(recs)
        uow.Save()
        Assert.Empty(Notes(id, JobNoteTypes.Dangers_On_Site))
        Assert.Equal({"Check the roof"}, Notes(id, JobNoteTypes.Recommendations))
    End Sub

    ' One history row per follow-up flag, in Save order; the last one is the current status.
    <Fact>
    Public Sub FollowUpStatuses_AreRecordedInSaveOrder()
        Dim job = NewJob()
        Dim uow As New ArrivedUoW(job.JobID, UserID)
        uow.AddAwaitingQuoteStatus()
        uow.AddJobRegisteredStatus()
        uow.AddCallOutFeeOwedStatus()
        uow.AddApprovalRequired()
        uow.Save()
        Assert.Equal({1, 17, 19, 5, 6}, History(job.JobID))
        Assert.Equal(CInt(JobStatus.AwaitingQuote), CInt(Col(job.JobID, "Status")))
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' AsbestosResultsUoW
    ' ---------------------------------------------------------------------------------------------

    ' Result flag, received time and note stored, visit cleared; a call-out job is Registered again.
    <Fact>
    Public Sub AsbestosResults_StoreResultClearVisitAndReRegisterCallOutJob()
        Dim job = NewJob(WorkType.CallOutOnly)
        SetVisitTimes(job.JobID)
        Dim uow As New AsbestosResultsUoW(job.JobID, UserID)
        uow.AddAsbestos(True)
        Assert.True(uow.Save())
        Assert.True(CBool(Col(job.JobID, "AsbestosFound")))
        AssertNow(Col(job.JobID, "ASBREPRCVD_DateTime"))
        AssertVisitTimesCleared(job.JobID)
        Assert.Equal({1, 5}, History(job.JobID))
        Assert.Equal(CInt(JobStatus.Registered), CInt(Col(job.JobID, "Status")))
        Assert.Equal({"An asbestos test has been conducted and its was found that abestos was  present on site|" & Login},
                     Rows("SELECT Notes, AddedBy FROM DALDEFENJobViewNote WHERE JobViewID = @p0 AND NoteTypeID = 49", job.JobID))

        ' Not found, on an emergency job: flag False, no status change.
        Dim other = NewJob()
        uow = New AsbestosResultsUoW(other.JobID, UserID)
        uow.AddAsbestos("False")
        uow.Save()
        Assert.False(CBool(Col(other.JobID, "AsbestosFound")))
        Assert.Equal({1}, History(other.JobID))
        Assert.Contains(" not ", Notes(other.JobID, JobNoteTypes.Asbestos_Note).Single)
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' CollectExcessUoW
    ' ---------------------------------------------------------------------------------------------

    ' A card excess posts an excess invoice (template 3) paid by card, logs the payment
    ' type, stamps the collection time and stores the caller's e-mail on this job.
    <Fact>
    Public Sub CollectExcess_ByCard_PostsPaidExcessInvoiceNoteTimeAndEmail()
        ' An EasyBuild job of its own first, so this job's EasyBuild ID differs from its own ID.
        DbFixture.Exec("INSERT INTO AttachJobDetails (Title) VALUES ('spacer')")
        Dim job = NewJob()
        Assert.NotEqual(job.JobID, job.EasyBuildID)
        Dim uow As New CollectExcessUoW(job.JobID, 4, 100.0, "A LEE", "paid@example.com", UserID, "Clerk")
        Assert.True(uow.Save("EXCESSCOLLECTED"))

        Dim inv = DbFixture.Table("SELECT ID, ProjectID, ReportTemplateID, Amount, AddedBy FROM AttachARInvoice WHERE JobID = @p0", job.EasyBuildID).Rows.Cast(Of DataRow).Single
        Assert.Equal(job.EasyBuildNo, CStr(inv("ProjectID")))
        Assert.Equal(3, CInt(inv("ReportTemplateID")))
        Assert.Equal(100D, CDec(inv("Amount")))
        Assert.Equal(JobRefs.EasyBuildUserID, CInt(inv("AddedBy")))
        Assert.Equal({"1|A LEE|CC" & Date.Now.ToString("yyMMdd") & "|100"},
                     Rows("SELECT PayMethodID, NameOnCard, Reference, CAST(Amount AS int) FROM AttachARReceipt WHERE ARInvoiceID = @p0", inv("ID")))
        Assert.Equal(0D, CDec(DbFixture.Scalar("SELECT Outstanding FROM Attachvw_ARInvoiceList WHERE ID = @p0", inv("ID"))))
        Assert.Equal({"Credit Card|Clerk"}, Rows("SELECT Notes, AddedBy FROM DALDEFENJobViewNote WHERE JobViewID = @p0 AND NoteTypeID = 47", job.JobID))
        AssertNow(Col(job.JobID, "EX_DateTime"))
        Assert.Equal("paid@example.com", CStr(Col(job.JobID, "CallerEmail")))
    End Sub

    ' Excess branches: cash posts nothing, a cheque posts an unpaid invoice; any other method name
    ' only changes the caller's e-mail.
    <Fact>
    Public Sub CollectExcess_CashPostsNothing_ChequePostsInvoiceOnly_OtherNameOnlyEmail()
        Dim cash = NewJob()
        Assert.True(New CollectExcessUoW(cash.JobID, 1, 100.0, "", "cash@example.com", UserID, "Clerk").Save("EXCESSCOLLECTED"))
        Assert.Equal(0, Count("AttachARInvoice WHERE JobID = @p0", cash.EasyBuildID))
        Assert.Equal({"Cash"}, Notes(cash.JobID, JobNoteTypes.Excess_Payment_Type))
        AssertNow(Col(cash.JobID, "EX_DateTime"))

        Dim cheque = NewJob()
        Call New CollectExcessUoW(cheque.JobID, 2, 80.0, "", "chq@example.com", UserID, "Clerk").Save("EXCESSCOLLECTED")
        Assert.Equal({"3|80|80"}, Rows("SELECT ReportTemplateID, CAST(Amount AS int), CAST(Outstanding AS int) FROM Attachvw_ARInvoiceList WHERE JobID = @p0", cheque.EasyBuildID))
        Assert.Equal(0, Count("AttachARReceipt r JOIN AttachARInvoice i ON i.ID = r.ARInvoiceID WHERE i.JobID = @p0", cheque.EasyBuildID))
        Assert.Equal({"Cheque"}, Notes(cheque.JobID, JobNoteTypes.Excess_Payment_Type))

        Dim other = NewJob()
        Call New CollectExcessUoW(other.JobID, 4, 80.0, "", "new@example.com", UserID, "Clerk").Save("EMAIL")
        Assert.Equal("new@example.com", CStr(Col(other.JobID, "CallerEmail")))
        Assert.Null(Col(other.JobID, "EX_DateTime"))
        Assert.Equal(0, Count("AttachARInvoice WHERE JobID = @p0", other.EasyBuildID))
        Assert.Equal({1}, History(other.JobID))
    End Sub

    ' The customer declines: job cancelled and lost (amount 0), EasyBuild job Lost as cancelled.
    <Fact>
    Public Sub CollectExcess_Cancel_CancelsAndLosesJob()
        Dim job = NewJob()
        Assert.True(New CollectExcessUoW(job.JobID, 1, 0.0, "", "gone@example.com", UserID, "Clerk").Save("CANCEL"))
        Assert.Equal("CANCEL", CStr(Col(job.JobID, "JC_Code")))
        Assert.Equal(CInt(JobStatus.Lost), CInt(Col(job.JobID, "Status")))
        Assert.Equal(0D, CDec(Col(job.JobID, "JobAmount")))
        Assert.Contains(CInt(JobStatus.Lost), History(job.JobID))
        Assert.Equal({"Customer decided not to proceed with the job|Clerk"}, Rows("SELECT Notes, AddedBy FROM DALDEFENJobViewNote WHERE JobViewID = @p0 AND NoteTypeID = 9", job.JobID))
        Assert.Equal({$"4|{CInt(LostJobReasons.JobCancelled)}"}, Rows("SELECT StatusID, SubStatusID FROM AttachJobDetails WHERE ID = @p0", job.EasyBuildID))
        Assert.Equal(1, Count("AttachJobStatus WHERE JobID = @p0 AND StatusID = 4", job.EasyBuildID))
        Assert.Equal(1, Count("AttachJobSubStatus WHERE JobID = @p0 AND SubStatusID = @p1", job.EasyBuildID, CInt(LostJobReasons.JobCancelled)))
        Assert.Equal("gone@example.com", CStr(Col(job.JobID, "CallerEmail")))
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' LostJobUoW and EmergencyJob
    ' ---------------------------------------------------------------------------------------------

    ' Lost with a reason: job and EasyBuild job Lost with that sub-status, reason on the
    ' scheduled row, and a note naming the reason and comment.
    <Fact>
    Public Sub LostJob_MarksJobLostWithReason()
        Dim job = NewJob(2)
        Assert.True(New LostJobUoW(job.JobID, UserID, "Dispatcher").Save(LostJobReasons.UnsuccessfulPrice, "Too high"))
        Assert.Equal(CInt(JobStatus.Lost), CInt(Col(job.JobID, "Status")))
        Assert.Equal(0D, CDec(Col(job.JobID, "JobAmount")))
        Assert.Equal(CInt(JobStatus.Lost), History(job.JobID).Last)
        Assert.Equal({"4|36"}, Rows("SELECT StatusID, SubStatusID FROM AttachJobDetails WHERE ID = @p0", job.EasyBuildID))
        Assert.Equal(1, Count("AttachJobSubStatus WHERE JobID = @p0 AND SubStatusID = 36 AND InsertedByID = @p1", job.EasyBuildID, JobRefs.EasyBuildUserID))
        Assert.Equal(36, CInt(DbFixture.Scalar("SELECT LostReasonID FROM DALDEFENJobViewScheduled WHERE JobID = @p0", job.JobID)))
        Assert.Equal({"Dispatcher moved job to lost. Reason: Unsuccessful - Price. Comment: Too high"}, Notes(job.JobID, JobNoteTypes.Lost_Reason))
    End Sub

    ' One entry per status reached, at the latest time it was reached (Lost is written twice).
    <Fact>
    Public Sub StatusEventList_OneEntryPerStatusReached()
        Dim job = NewJob()
        Call New LostJobUoW(job.JobID, UserID, "Dispatcher").Save(LostJobReasons.JobCancelled, "")
        Dim events = EmergencyJob.GetJobStatusEventList(job.JobID)
        Assert.Equal({JobStatus.WIP, JobStatus.Lost}, events.Keys.OrderBy(Function(k) k).ToArray)
        AssertNow(events(JobStatus.Lost))
        Assert.Equal(CDate(DbFixture.Scalar("SELECT MAX(InsertedDate) FROM DALDEFENJobViewStatus WHERE JobID = @p0 AND StatusID = 4", job.JobID)), events(JobStatus.Lost))
    End Sub

    ' A lost job moved to complete: status 2 with a history row and a status-change note.
    <Fact>
    Public Sub LostToComplete_CompletesJobWithHistoryAndNote()
        Dim job = NewJob()
        Call New LostJobUoW(job.JobID, UserID, "Dispatcher").Save(LostJobReasons.JobCancelled, "")
        EmergencyJob.LostToComplete(job.JobID, UserID, "Supervisor")
        Assert.Equal(CInt(JobStatus.Completed), CInt(Col(job.JobID, "Status")))
        Assert.Equal(CInt(JobStatus.Completed), History(job.JobID).Last)
        Assert.Equal({"Job moved from Lost to Complete.|False|Supervisor"},
                     Rows("SELECT Notes, Internal, AddedBy FROM DALDEFENJobViewNote WHERE JobViewID = @p0 AND NoteTypeID = 33 AND Notes LIKE 'Job moved%'", job.JobID))
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' InvoiceCallOutFeeUoW
    ' ---------------------------------------------------------------------------------------------

    Private Shared ReadOnly Wednesday As New Date(2031, 7, 16)   ' a Wednesday; 2031-07-17 is a test holiday

    ''' <summary>A client open 08:00-17:00 and a vendor, each with the three call-out fees.</summary>
    Private Shared Function FeeParties() As (ClientID As Integer, VendorID As Integer)
        Dim client = DbFixture.Insert("INSERT INTO AttachClientCompany (Name) VALUES ('Fee client')")
        DbFixture.Exec("INSERT INTO AttachClientCompanyInternalCompany (ClientCompanyID, CompanyID, StartTimeTicks, FinishTimeTicks) VALUES (@p0, 66, @p1, @p2)",
                       client, TimeSpan.FromHours(8).Ticks, TimeSpan.FromHours(17).Ticks)
        Dim vendor = DbFixture.Insert("INSERT INTO AttachVendorCompany (Name) VALUES ('Fee vendor')")
        For Each f In {("", 150, 120), (" After Hours", 200, 160), (" Public Holidays", 250, 200)}
            DbFixture.Exec("INSERT INTO AttachClientCompanyFee (ClientCompanyID, FeeName, Amount) VALUES (@p0, @p1, @p2)", client, "Zaldenix Call Out Fee" & f.Item1, f.Item2)
            DbFixture.Exec("INSERT INTO AttachVendorCompanyFee (VendorCompanyID, FeeName, Amount) VALUES (@p0, @p1, @p2)", vendor, "Zaldenix Call Out Fee" & f.Item1, f.Item3)
        Next
        Return (client, vendor)
    End Function

    Private Shared Function CallOutJob(reference As Date) As JobDetails
        Dim job = NewJob(WorkType.CallOutOnly)
        DbFixture.Exec("UPDATE DALDEFENJobView SET JREF_DateTime = @p1 WHERE ID = @p0", job.JobID, reference)
        Return job
    End Function

    ' The in-hours fee is invoiced to the client (AR) and the vendor (AP), the practical
    ' completion date and markup are stored, and the job is lost as call-out only.
    <Fact>
    Public Sub InvoiceCallOutFee_InvoicesClientAndVendorAndLosesJob()
        Dim p = FeeParties()
        Dim job = CallOutJob(Wednesday.AddHours(10))
        Dim uow As New InvoiceCallOutFeeUoW(job.JobID, UserID)
        uow.AddCalloutInvoicing(p.ClientID, p.VendorID)
        uow.AddLostStatus()
        Assert.True(uow.Save())

        Assert.Equal({$"{job.EasyBuildNo}|5|150|{JobRefs.EasyBuildUserID}"},
                     Rows("SELECT ProjectID, ReportTemplateID, CAST(Amount AS int), AddedBy FROM AttachARInvoice WHERE JobID = @p0", job.EasyBuildID))
        Assert.Equal({$"{uow.newAPDocumentHeaderID}|{p.VendorID}|120"},
                     Rows("SELECT ID, VendorCompanyID, CAST(Amount AS int) FROM AttachAPDocumentHeader WHERE JobID = @p0", job.EasyBuildID))
        Assert.Equal(Date.Today, CDate(DbFixture.Scalar("SELECT PracticalCompletionDate FROM AttachJobDetailsImportantDates WHERE JobID = @p0", job.EasyBuildID)))
        Assert.Equal(0.25D, CDec(DbFixture.Scalar("SELECT ExpectedMarkup FROM AttachJobDetailsBudget WHERE JobID = @p0", job.EasyBuildID)))

        Assert.Equal(CInt(JobStatus.Lost), CInt(Col(job.JobID, "Status")))
        Assert.Equal(0D, CDec(Col(job.JobID, "JobAmount")))
        Assert.Equal({1, 4}, History(job.JobID))
        Assert.Equal({$"4|{CInt(LostJobReasons.CallOutOnly)}"}, Rows("SELECT StatusID, SubStatusID FROM AttachJobDetails WHERE ID = @p0", job.EasyBuildID))
        Assert.Equal(1, Count("AttachJobSubStatus WHERE JobID = @p0 AND SubStatusID = 40", job.EasyBuildID))
    End Sub

    ' Call-out fee rules: the end of normal hours still counts as in hours; after hours or a weekend takes
    ' the after-hours fee; a weekday holiday the holiday fee. The vendor fee follows the same name.
    <Fact>
    Public Sub InvoiceCallOutFee_FeeNameFollowsHoursWeekendAndHoliday()
        Dim p = FeeParties()
        If Count("AttachPublicHoliday WHERE HolidayDate = '2031-07-17' AND StateID = 2") = 0 Then
            DbFixture.Exec("INSERT INTO AttachPublicHoliday (HolidayDate, StateID, Name) VALUES ('2031-07-17', 2, 'Test holiday')")
        End If
        For Each c In {(Wednesday.AddHours(17), "150|120"), (Wednesday.AddHours(19), "200|160"),
                       (Wednesday.AddDays(3).AddHours(10), "200|160"), (Wednesday.AddDays(1).AddHours(10), "250|200")}
            Dim job = CallOutJob(c.Item1)
            Dim uow As New InvoiceCallOutFeeUoW(job.JobID, UserID)
            uow.AddCalloutInvoicing(p.ClientID, p.VendorID)
            uow.Save()
            Assert.Equal(c.Item2, CStr(DbFixture.Scalar(
                "SELECT CAST(ar.Amount AS int) || '|' || CAST(ap.Amount AS int) FROM AttachARInvoice ar JOIN AttachAPDocumentHeader ap ON ap.JobID = ar.JobID WHERE ar.JobID = @p0", job.EasyBuildID)))
            Assert.Equal({1}, History(job.JobID))
        Next
    End Sub

    ' Call-out fee error paths: no client fee, no vendor fee (the client invoice is rolled back), or a client
    ' without normal hours: Save throws and nothing is posted or lost.
    <Fact>
    Public Sub InvoiceCallOutFee_MissingFeeOrHoursThrowsAndPostsNothing()
        Dim p = FeeParties()
        Dim noFees = DbFixture.Insert("INSERT INTO AttachClientCompany (Name) VALUES ('No fee client')")
        DbFixture.Exec("INSERT INTO AttachClientCompanyInternalCompany (ClientCompanyID, CompanyID, StartTimeTicks, FinishTimeTicks) VALUES (@p0, 66, 0, @p1)", noFees, TimeSpan.FromHours(24).Ticks - 1)
        Dim feeLessVendor = DbFixture.Insert("INSERT INTO AttachVendorCompany (Name) VALUES ('No fee vendor')")
        Dim noHours = DbFixture.Insert("INSERT INTO AttachClientCompany (Name) VALUES ('No hours client')")
        For Each c In {(noFees, p.VendorID, "Client company does not have a call out fee set up"),
                       (p.ClientID, feeLessVendor, "Vendor company does not have a call out fee set up"),
                       (noHours, p.VendorID, "No normal hours of business operation have been entered for this client")}
            Dim job = CallOutJob(Wednesday.AddHours(10))
            Dim uow As New InvoiceCallOutFeeUoW(job.JobID, UserID)
            uow.AddCalloutInvoicing(c.Item1, c.Item2)
            uow.AddLostStatus()
            Dim ex = Assert.ThrowsAny(Of Exception)(Function() uow.Save())
            Assert.Equal(c.Item3, ex.Message)
            Assert.Equal(0, Count("AttachARInvoice WHERE JobID = @p0", job.EasyBuildID))
            Assert.Equal(0, Count("AttachAPDocumentHeader WHERE JobID = @p0", job.EasyBuildID))
            Assert.Equal(1, CInt(Col(job.JobID, "Status")))
        Next
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' JobAcceptanceUoW
    ' ---------------------------------------------------------------------------------------------

    Private Shared Function JobWithVendor(name As String) As JobDetails
        Dim job = NewJob()
        Dim vendorID = DbFixture.Insert("INSERT INTO AttachVendorCompany (Name) VALUES (@p0)", name)
        DbFixture.Exec("INSERT INTO AttachVendorContact (VendorID, ContactName, RemitEmail) VALUES (@p0, 'Vic', 'pay@example.com')", vendorID)
        Assert.Equal("", New JobVendor(job.JobID, vendorID, UserID, 90D).Save())
        Return job
    End Function

    ' The vendor accepts: accepted and en route now, no rejection, a note naming the vendor.
    ' A second response is refused and changes nothing.
    <Fact>
    Public Sub JobAcceptance_VendorAccepts_SecondResponseRefused()
        Dim job = JobWithVendor("Acme Plumbing")
        Dim uow As New JobAcceptanceUoW(job.JobID, UserID)
        uow.AddAcceptance(True)
        Assert.True(uow.Save())
        AssertNow(Col(job.JobID, "AC_DateTime"))
        AssertNow(Col(job.JobID, "ER_DateTime"))
        Assert.Null(Col(job.JobID, "JR_DateTime"))
        Assert.Equal({"Test User of Acme Plumbing accepted the job|" & Login}, Rows("SELECT Notes, AddedBy FROM DALDEFENJobViewNote WHERE JobViewID = @p0 AND NoteTypeID = 33 AND Notes LIKE '%the job'", job.JobID))

        Dim again As New JobAcceptanceUoW(job.JobID, UserID)
        again.AddAcceptance(False)
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() again.Save())
        Assert.Equal("Another user has already accepted or rejected this job", ex.Message)
        Assert.Null(Col(job.JobID, "JR_DateTime"))
        Assert.NotNull(Col(job.JobID, "VendorID"))
    End Sub

    ' The vendor declines: rejection stamped, acceptance and en route cleared, vendor and
    ' tradesman taken off the job (price kept), a note naming the vendor.
    <Fact>
    Public Sub JobAcceptance_VendorDeclines_ClearsVendor()
        Dim job = JobWithVendor("Bolt Electrical")
        Dim uow As New JobAcceptanceUoW(job.JobID, UserID)
        uow.AddAcceptance(False)
        Assert.True(uow.Save())
        AssertNow(Col(job.JobID, "JR_DateTime"))
        Assert.Null(Col(job.JobID, "AC_DateTime"))
        Assert.Null(Col(job.JobID, "ER_DateTime"))
        Assert.Null(Col(job.JobID, "VendorID"))
        Assert.Null(Col(job.JobID, "UserID"))
        Assert.Equal(90D, CDec(Col(job.JobID, "VendorPrice")))
        Assert.Equal({"Test User of Bolt Electrical declined the job"}, Rows("SELECT Notes FROM DALDEFENJobViewNote WHERE JobViewID = @p0 AND NoteTypeID = 33 AND Notes LIKE '%the job'", job.JobID))
    End Sub
End Class
