Imports System.Data.SqlClient
Imports EasyServiceBusiness.Enums
Imports EasyServiceBusiness.JobData
Imports EasyServiceBusiness.JobImmutables

''' <summary>
''' Belonging to the Db collection means this class shares the single DbFixture database with the
''' other classes in it. Rows therefore pile up across tests, so each test makes its own jobs.
''' </summary>
<Collection("Db")>
Public Class JobDetailsTests
    ''' <summary>
    ''' The fixture is taken only so that xUnit builds it first. Its constructor has already pointed
    ''' DatabaseCore at the running server.
    ''' </summary>
    Public Sub New(fx As DbFixture)
    End Sub

    ''' <summary>
    ''' A freshly loaded instance is returned. Load signals success with an empty string, so any
    ''' message fails the test here.
    ''' </summary>
    Private Shared Function Loaded(id As Integer) As JobDetails
        Dim j As New JobDetails(id)
        Assert.Equal("", j.Load())
        Return j
    End Function

    ''' <summary>
    ''' Stamps taken from the clock by the code under test can't be matched exactly. They are
    ''' accepted if they fall within two minutes of now, in either direction.
    ''' </summary>
    Private Shared Sub AssertNow(value As Object)
        Dim d = CDate(value)
        Assert.True(Math.Abs((DateTime.Now - d).TotalMinutes) < 2, "not now: " & d.ToString("s"))
    End Sub

    ' Job number, EB job, budget, contacts, job row, WIP history, creation note.
    <Fact>
    Public Sub FactoryCreateJob_CreatesEmergencyJobWithEasyBuildJobContactsHistoryAndNote()
        ' r holds the reference values (suburb, job type, client contact, user) that the new job
        ' is expected to point at.
        Dim r = TestJobs.Refs()
        Dim job = TestJobs.CreateJob()

        ' Job numbers are eight digits, and the first four are the current two-digit year and
        ' month.
        Assert.Matches("^\d{8}$", job.JobNo)
        Assert.Equal(Date.Now.ToString("yyMM"), job.JobNo.Substring(0, 4))
        Assert.Equal(JobStatus.WIP, job.StatusID)
        Assert.Equal("WIP", job.Status)
        ' JobAmount is a Double, while the reference price is a Decimal, hence the conversion.
        Assert.Equal(CDbl(JobRefs.Price), job.JobAmount)
        Assert.Equal(JobRefs.ZoneETA, job.ETA)
        Assert.Equal(r.SuburbName, job.Suburb)
        Assert.Equal(r.JobTypeCode, job.JobType)
        Assert.Equal(r.GroupCode, job.JobTypeGroup)

        Dim eb = job.EasyBuildID
        Dim ebRow = JobDetails.GetEasyBuildJobDetails(eb).Rows(0)
        ' The EasyBuild number is the prefix ZS followed by the EasyBuild ID padded to six digits,
        ' so ID 42 gives ZS000042.
        Assert.Equal("ZS" & eb.ToString("000000"), job.EasyBuildNo)
        ' The EasyBuild job's claim number is the new job number, which ties the two records
        ' together.
        Assert.Equal(job.JobNo, CStr(ebRow("ClaimNumber")))
        Assert.Equal(JobRefs.EasyBuildUserID, CInt(ebRow("AddedByID")))
        Assert.Equal(r.ClientContactID, CInt(ebRow("InsuranceContactID")))
        Assert.Equal(CInt(EasyBuildJobStatus.Registered), CInt(ebRow("StatusID")))
        Assert.Equal(JobRefs.Price, CDec(ebRow("QuotedAmount")))
        Assert.Equal(JobRefs.Price, CDec(ebRow("RevisedQuotedAmount")))

        ' The caller is written as the primary contact and the site contact as the job contact:
        ' one row each, in that order.
        Assert.Equal({"Ann|True|False", "Bob|False|True"}, Rows("SELECT FirstName, PrimaryContact, JobContact FROM AttachJobContact WHERE JobID = @p0 ORDER BY ID", eb))

        ' Count takes a table name followed by its WHERE clause. Exactly one status-1 history row,
        ' by the creating user, is expected.
        Assert.Equal(1, Count("DALDEFENJobViewStatus WHERE JobID = @p0 AND StatusID = 1 AND InsertedByID = @p1", job.JobID, r.UserID))
        Dim note = Rows("SELECT NoteTypeID, Internal, Notes FROM DALDEFENJobViewNote WHERE JobViewID = @p0", job.JobID).Single
        ' The creation note has type 33, is not internal, and its text names the creating user and
        ' ends with the description.
        Assert.Matches("^33\|False\|Job created on .* by " & r.UserName & "\. Description: Burst pipe$", note)
        ' An emergency job gets no scheduled row, unlike the scheduled work type in the next test.
        Assert.Equal(0, Count("DALDEFENJobViewScheduled WHERE JobID = @p0", job.JobID))
    End Sub

    ' Registered, unpriced, vendor and tradesman stored, scheduled row.
    <Fact>
    Public Sub FactoryCreateJob_ScheduledWorkTypeIsRegisteredWithVendorAndScheduledRow()
        Dim vendorID = DbFixture.Insert("INSERT INTO AttachVendorCompany (Name) VALUES ('Sched Plumbing')")
        ' Work type 2 is the scheduled kind in these tests. The vendor and the tradesman are given
        ' up front.
        Dim info = TestJobs.NewJobInfo(2)
        info.Vendor = New JobVendor(0) With {.VendorID = vendorID, .UserID = 77}
        Dim job = TestJobs.CreateJob(info:=info)

        ' A scheduled job starts Registered and unpriced, instead of WIP at the looked-up price.
        Assert.Equal(JobStatus.Registered, job.StatusID)
        Assert.Equal(0.0, job.JobAmount)
        Assert.Equal(2, job.workTypeID)
        Assert.Equal(vendorID, job.vendorID)
        ' The tradesman is checked by reading the UserID column straight from the job row.
        Assert.Equal(77, CInt(Col(job.JobID, "UserID")))
        Assert.Equal(1, Count("DALDEFENJobViewScheduled WHERE JobID = @p0", job.JobID))
        ' The history holds a Registered row (5) and no WIP row (1).
        Assert.Equal(1, Count("DALDEFENJobViewStatus WHERE JobID = @p0 AND StatusID = 5", job.JobID))
        Assert.Equal(0, Count("DALDEFENJobViewStatus WHERE JobID = @p0 AND StatusID = 1", job.JobID))
    End Sub

    ' Rules and error paths: numbering runs on, a price lookup failure is not fatal, a client
    ' without a nominated contact stops creation before anything is written, the caller's own
    ' address goes on the caller contact, and a site contact equal to the caller is not added twice.
    <Fact>
    Public Sub FactoryCreateJob_NumberingPriceFailureMissingContactAndSameSiteContact()
        Dim first = TestJobs.CreateJob()
        Dim second = TestJobs.CreateJob()
        ' Job numbers run on from the last one issued, so two jobs created one after the other
        ' differ by one.
        Assert.Equal(CInt(first.JobNo) + 1, CInt(second.JobNo))

        ' A client with a nominated contact but no business hours: the job is made at price 0.
        Dim noHours = DbFixture.Insert("INSERT INTO AttachClientCompany (Name) VALUES ('No hours client')")
        ' The nominated contact lets creation go ahead. The missing business hours are what make
        ' the price lookup fail.
        DbFixture.Exec("INSERT INTO DALDEFENClientContact (ClientID, Name, NominatedZaldenix) VALUES (@p0, 'X', 1)", noHours)
        Dim info = TestJobs.NewJobInfo()
        info.ClientID = noHours
        ' The site contact copies the caller exactly, and the caller is given a street address of
        ' its own.
        info.SiteContactFirstName = info.CallerFirstName : info.SiteContactLastName = info.CallerLastName
        info.SiteContactPhone = info.CallerPhone : info.SiteContactMobile = info.CallerMobile : info.SiteContactEmail = info.CallerEmail
        info.CallerStreetNo = "7" : info.CallerStreetName = "Low" : info.CallerPostcode = "3000" : info.CallerStateID = 1
        ' err starts as "x" so that the empty value after the call proves it was cleared.
        Dim err As String = "x"
        Dim cheap = JobDetails.FactoryCreateJob(info, err, JobCreationSource.EasyLinkWizard)
        Assert.Equal("", err)
        ' The failed price lookup is not an error: the job is created at amount 0 and err stays
        ' empty.
        Assert.Equal(0.0, cheap.JobAmount)
        ' A single contact row carrying the caller's street details shows that the identical site
        ' contact was not added as a second row.
        Assert.Equal({"7|Low|3000|1"}, Rows("SELECT StreetNumber, StreetName, PostCode, StateID FROM AttachJobContact WHERE JobID = @p0", cheap.EasyBuildID))

        ' A client with no nominated contact.
        Dim noContact = DbFixture.Insert("INSERT INTO AttachClientCompany (Name) VALUES ('No contact client')")
        info = TestJobs.NewJobInfo()
        info.ClientID = noContact
        ' A client with no nominated contact makes creation throw, rather than return a message
        ' through err.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() JobDetails.FactoryCreateJob(info, err, JobCreationSource.EasyLinkWizard))
        Assert.Contains("nominated as the JALVIREN contact", ex.Message)
        ' No job row exists for that client, so the check ran before anything was written.
        Assert.Equal(0, Count("DALDEFENJobView WHERE ClientCompanyID = @p0", noContact))
    End Sub

    ' Load every field, the site address line, and save edits.
    <Fact>
    Public Sub LoadSiteAddressAndSave()
        Dim r = TestJobs.Refs()
        Dim id = TestJobs.CreateJob().JobID
        Dim job = Loaded(id)
        Dim gstErr As String = ""
        ' JobAmountGST must equal JobAmount multiplied by this stored number, with the product
        ' taken in Decimal.
        Dim gst = AdminData.Defaults.GetNumberFromDefaults("GST", gstErr)
        Assert.Equal("", gstErr)

        Assert.Equal(CDate(Col(id, "JRCVD_DateTime")), job.JRCVD)
        ' On a fresh job the reference time equals the received time.
        Assert.Equal(job.JRCVD, job.JREF)
        ' CreateDateTime is text: two two-digit date parts, a four-digit year, and a 12-hour time
        ' with its marker.
        Assert.Matches("^\d{2}/\d{2}/\d{4} \d{1,2}:\d{2} (AM|PM)$", job.CreateDateTime)
        ' (no vendor reads as vendor 1)
        Assert.Equal(String.Join("|", {"M-100", "0411000000", r.ClientID, r.JobTypeID, r.SuburbID, JobRefs.StateID, 1, 1}),
                     String.Join("|", {job.MemberNo, job.CallerMobile, job.ClientCompanyID, job.JobTypeID, job.SuburbID, job.StateID, job.PriorityID, job.vendorID}))
        Assert.Equal(CDec(job.JobAmount) * CDec(gst), job.JobAmountGST)
        ' SiteAddress joins street, suburb, state and postcode, with a comma only before the
        ' state.
        Assert.Equal("12 High St " & r.SuburbName & ", NSW 2000", job.SiteAddress)
        ' Certificate is held as the text "False". AcceptanceTime stays Nothing until it is
        ' stamped.
        Assert.Equal("False", job.Certificate)
        Assert.Null(job.AcceptanceTime)

        job.Address = "1 New Rd"
        ' A SuburbID of 0 together with a free-text suburb name round-trips unchanged through Save
        ' and Load.
        job.SuburbID = 0
        job.Suburb = "Freetown"
        ' An empty phone is saved as NULL in the job row, as the check after reloading shows.
        job.CallerPhone = ""
        job.Certificate = "True"
        job.CallerName = "Carl"
        Assert.Equal("", job.Save())

        Dim again = Loaded(id)
        Assert.Equal("1 New Rd|Freetown|0||True|Carl", String.Join("|", {again.Address, again.Suburb, again.SuburbID, again.CallerPhone, again.Certificate, again.CallerName}))
        Assert.Null(Col(id, "CallerPhone"))
        ' A failed load reports a message with this prefix instead of throwing.
        Offline(Sub() Assert.StartsWith("Error occurred while retrieving Job Details. ", New JobDetails(id).Load()))
    End Sub

    ' Stage times written as SQL text literals are read back as dates; clears reset them.
    <Fact>
    Public Sub StageTimes_AreStampedReadBackAndCleared()
        Dim id = TestJobs.CreateJob().JobID
        ' A new job has no arrival stamp, so the getter returns Nothing rather than a default
        ' date.
        Assert.Null(JobDetails.GetArrivalTime(id))

        ' Each of these methods returns an error message or an empty string. Concatenating all six
        ' results checks every one with a single assert.
        Assert.Equal("", JobDetails.UpdateDispatchTime(id) & JobDetails.UpdateEnRouteTime(id) & JobDetails.UpdateArrivalTime(id) &
                     JobDetails.UpdateInvestigationTime(id) & JobDetails.UpdateAsbestosReportRequestedTime(id) & JobDetails.UpdateAsbestosReportReceivedTime(id))
        Dim refDate As New DateTime(2024, 3, 5, 14, 7, 33)
        Dim accepted As New DateTime(2024, 3, 5, 9, 15, 0)
        ' These overloads work on a connection and transaction supplied by the caller; InTx
        ' provides both.
        InTx(Sub(cn, tr)
                 JobDetails.UpdateReferenceDate(id, refDate, cn, tr)
                 JobDetails.UpdateExcessCollectionTime(id, cn, tr)
                 Assert.Equal("", JobDetails.UpdateAcceptanceTime(id, accepted, cn, tr))
                 Assert.Equal("", JobDetails.UpdateRejectionTime(id, accepted.AddMinutes(5), cn, tr))
                 Assert.Equal("", JobDetails.UpdateAsbestosFound(id, True, cn, tr))
             End Sub)

        ' All seven columns stamped with the current time are checked, including the
        ' excess-collection stamp written inside the transaction.
        For Each c In {"DP_DateTime", "ER_DateTime", "AR_DateTime", "IN_DateTime", "ASBREPREQ_DateTime", "ASBREPRCVD_DateTime", "EX_DateTime"}
            AssertNow(Col(id, c))
        Next
        ' The stored reference time keeps the hour and minute but loses the 33 seconds.
        Assert.Equal(New DateTime(2024, 3, 5, 14, 7, 0), CDate(Col(id, "JREF_DateTime")))

        Dim job = Loaded(id)
        Dim arrived = CDate(Col(id, "AR_DateTime"))
        Assert.Equal(New Date?(arrived), JobDetails.GetArrivalTime(id))
        ' The loaded job exposes stage times as HH:mm text derived from the stored columns.
        Assert.Equal(arrived.ToString("HH:mm"), job.ArrivalTime)
        Assert.Equal(CDate(Col(id, "DP_DateTime")).ToString("HH:mm"), job.DispatchTime)
        Assert.Equal("09:15", job.AcceptanceTime)
        ' The rejection time is the acceptance time plus five minutes, so 09:15 gives 09:20.
        Assert.Equal("09:20", job.RejectionTime)
        Assert.Equal(New DateTime(2024, 3, 5, 14, 7, 0), job.JREF)
        Assert.True(job.AsbestosFound)
        Assert.Equal(CDate(Col(id, "ASBREPRCVD_DateTime")), job.AsbestosReportReceivedDateTime)
        Assert.Equal(CDate(Col(id, "ASBREPREQ_DateTime")), job.AsbestosReportRequestedDateTime)

        InTx(Sub(cn, tr)
                 ' Clear methods set their column to NULL, and UpdateAcceptanceTime with Nothing
                 ' clears as well. UpdateEnRouteTime given a value writes that value instead of
                 ' the current time.
                 Assert.Equal("", JobDetails.ClearEnRouteTime(id, cn, tr) & JobDetails.ClearArrivalTime(id, cn, tr) &
                     JobDetails.ClearInvestigationTime(id, cn, tr) & JobDetails.ClearAsbestosReportReceivedTime(id, cn, tr) &
                     JobDetails.UpdateAcceptanceTime(id, Nothing, cn, tr) & JobDetails.UpdateEnRouteTime(id, accepted, cn, tr) &
                     JobDetails.UpdateAsbestosFound(id, False, cn, tr))
             End Sub)
        For Each c In {"AR_DateTime", "IN_DateTime", "ASBREPRCVD_DateTime", "AC_DateTime"}
            Assert.Null(Col(id, c))
        Next
        ' The explicit en-route time has replaced the earlier stamp taken from the clock.
        Assert.Equal(accepted, CDate(Col(id, "ER_DateTime")))
        Assert.Null(JobDetails.GetArrivalTime(id))
        job = Loaded(id)
        Assert.Null(job.AcceptanceTime)
        Assert.False(job.AsbestosFound)
    End Sub

    ' Completion, invoicing, cancel and single-column updates.
    <Fact>
    Public Sub CompletionInvoicingAndSingleColumnUpdates()
        Dim id = TestJobs.CreateJob().JobID
        InTx(Sub(cn, tr)
                 ' Completing a job sets its status, completion code and completion time together.
                 Assert.Equal("", JobDetails.UpdateCompletedTime(id, "FIXED", cn, tr))
                 ' Passing Nothing for the second flag leaves WillingToDoSurvey NULL, as checked
                 ' after loading.
                 JobDetails.UpdateAboutSurvey(cn, tr, id, True, Nothing)
                 Assert.Equal("", JobDetails.UpdateCallerEmail(cn, tr, id, "new@example.com") &
                     JobDetails.UpdatePriority(cn, tr, id, JobPriority.Urgent) & JobDetails.UpdateWorkTypeID(cn, tr, id, WorkType.WaitAndSee))
             End Sub)
        Dim job = Loaded(id)
        Assert.Equal(JobStatus.Completed, job.StatusID)
        Assert.Equal("FIXED", job.CompleteCode)
        Assert.True(job.JC_DateTime.HasValue)
        Assert.Equal(job.JC_DateTime.Value.ToString("HH:mm"), job.CompleteTime)
        AssertNow(job.JC_DateTime.Value)
        Assert.True(CBool(Col(id, "ContactedAboutSurvey")))
        Assert.Null(Col(id, "WillingToDoSurvey"))
        ' Urgent priority reads back as 5, and the WaitAndSee work type as 3.
        Assert.Equal("new@example.com|5|3", String.Join("|", {job.CallerEmail, job.PriorityID, job.workTypeID}))

        ' These overloads open their own connection, so no transaction is needed.
        Assert.Equal("", JobDetails.UpdateETA(id, 95))
        Assert.Equal("", JobDetails.UpdateComment(id, "Gate code 1234"))
        Assert.Equal("", JobDetails.UpdateCompletionCode(id, "RECODE"))
        job = Loaded(id)
        Assert.Equal(95, job.ETA)
        Assert.Equal("Gate code 1234", job.Comments)
        Assert.Equal("RECODE", job.CompleteCode)
        ' An empty comment is stored as NULL rather than as an empty string.
        Assert.Equal("", JobDetails.UpdateComment(id, ""))
        Assert.Null(Col(id, "MDTComment"))

        InTx(Sub(cn, tr)
                 Assert.Equal("", JobDetails.UpdateInvoicedTime(id, cn, tr))
                 JobDetails.UpdateAboutSurvey(cn, tr, id, False, True)
             End Sub)
        ' Invoicing moves the raw Status column to 3 and stamps IV_DateTime.
        Assert.Equal(3, CInt(Col(id, "Status")))
        AssertNow(Col(id, "IV_DateTime"))
        Assert.True(CBool(Col(id, "WillingToDoSurvey")))
        Assert.Equal("", JobDetails.UpdateInvoiceConfirmedTime(id))
        ' Confirming the invoice moves the status to 16, which GetJobStatus returns as text.
        Assert.Equal("16", JobDetails.GetJobStatus(id))
        AssertNow(Col(id, "IC_DateTime"))

        ' Cancelling sets the completion code to CANCEL. The status column stays at 16.
        JobDetails.UpdateToCancelled(id)
        Assert.Equal("CANCEL", Loaded(id).CompleteCode)
        Assert.Equal(16, CInt(Col(id, "Status")))
    End Sub

    ' Resolve a job alone, and a re-allocated child together with its parent when it is the last one open.
    <Fact>
    Public Sub UpdateResolve_CompletesJobAndItsParentWhenAllSiblingsAreDone()
        Dim r = TestJobs.Refs()
        Dim lone = TestJobs.CreateJob().JobID
        ' A job with no relations resolves on its own: status 2, a note naming the resolver, and
        ' one history row.
        Assert.Equal("", JobDetails.UpdateResolve(lone, "resolver", r.UserID))
        Assert.Equal(2, CInt(Col(lone, "Status")))
        Assert.Equal(1, Count("DALDEFENJobViewNote WHERE JobViewID = @p0 AND Notes = 'Job was resolved' AND AddedBy = 'resolver'", lone))
        Assert.Equal(1, Count("DALDEFENJobViewStatus WHERE JobID = @p0 AND StatusID = 2", lone))

        Dim parent = TestJobs.CreateJob().JobID
        Dim child1 = TestJobs.CreateJob()
        Dim child2 = TestJobs.CreateJob()
        ' ReAllocatedTrade is stored as relationship type 1, together with the relating user.
        JobDetails.RelateJobs(parent, child1.JobID, JobRelationshipTypes.ReAllocatedTrade, r.UserID)
        JobDetails.RelateJobs(parent, child2.JobID, JobRelationshipTypes.ReAllocatedTrade, r.UserID)
        Assert.Equal(1, Count("DALDEFENRelatedJobs WHERE ParentJobID = @p0 AND RelatedJobID = @p1 AND RelationshipTypeID = 1 AND InsertedByID = @p2", parent, child1.JobID, r.UserID))

        Assert.Equal("", JobDetails.UpdateResolve(child1.JobID, "resolver", r.UserID))
        Assert.Equal(2, CInt(Col(child1.JobID, "Status")))
        ' The parent stays open while any re-allocated child is still unresolved.
        Assert.Equal(1, CInt(Col(parent, "Status")))          ' child2 is still open

        Assert.Equal("", JobDetails.UpdateResolve(child2.JobID, "resolver", r.UserID))
        ' Resolving the last open child also resolves the parent. The parent's note names that
        ' child's job number.
        Assert.Equal(2, CInt(Col(parent, "Status")))
        Assert.Equal(1, Count("DALDEFENJobViewNote WHERE JobViewID = @p0 AND Notes = @p1", parent, "Job was resolved when related job " & child2.JobNo & " was resolved"))
        Assert.Equal(1, Count("DALDEFENJobViewStatus WHERE JobID = @p0 AND StatusID = 2", parent))
    End Sub

    ' Lost with its EB job; a status transition; a back-dated Registered row.
    <Fact>
    Public Sub StatusChanges_LostTransitionAndBackDatedRegistered()
        Dim r = TestJobs.Refs()
        Dim job = TestJobs.CreateJob()
        ' Marking the job lost zeroes its amount and updates both the job and its EasyBuild job,
        ' with history rows on each side.
        Assert.Equal("", JobDetails.UpdateToLost(job.JobID, job.EasyBuildID, r.UserID))
        Assert.Equal(0D, CDec(Col(job.JobID, "JobAmount")))
        Assert.Equal("4", JobDetails.GetJobStatus(job.JobID))
        Assert.Equal(1, Count("DALDEFENJobViewStatus WHERE JobID = @p0 AND StatusID = 4", job.JobID))
        Assert.Equal(4, CInt(DbFixture.Scalar("SELECT StatusID FROM AttachJobDetails WHERE ID = @p0", job.EasyBuildID)))
        ' The EasyBuild job gets sub-status 22 alongside status 4, each with its own history row.
        Assert.Equal(22, CInt(DbFixture.Scalar("SELECT SubStatusID FROM AttachJobDetails WHERE ID = @p0", job.EasyBuildID)))
        Assert.Equal(1, Count("AttachJobStatus WHERE JobID = @p0 AND StatusID = 4", job.EasyBuildID))
        Assert.Equal(1, Count("AttachJobSubStatus WHERE JobID = @p0 AND SubStatusID = 22", job.EasyBuildID))

        Dim other = TestJobs.CreateJob()
        ' The Arrived transition is recorded in history as status 10, by the acting user.
        JobDetails.UpdateJobStatus(other.JobID, JobStatus.Arrived, r.UserID)
        Assert.Equal(JobStatus.Arrived, Loaded(other.JobID).StatusID)
        Assert.Equal(1, Count("DALDEFENJobViewStatus WHERE JobID = @p0 AND StatusID = 10 AND InsertedByID = @p1", other.JobID, r.UserID))

        Dim back = New DateTime(2024, 1, 2, 8, 30, 0)
        ' A Registered history row can be added with a past date, and it keeps that date.
        InTx(Sub(cn, tr) JobDetails.InsertJobRegisteredStatus(cn, tr, other.JobID, back, r.UserID))
        Assert.Equal(back, CDate(DbFixture.Scalar("SELECT InsertedDate FROM DALDEFENJobViewStatus WHERE JobID = @p0 AND StatusID = 5", other.JobID)))
        ' Adding the back-dated row does not change the job's current status.
        Assert.Equal(JobStatus.Arrived, Loaded(other.JobID).StatusID)
    End Sub

    ' EasyBuild job status, budget, dates, extra fields, notes, documents and reads.
    <Fact>
    Public Sub EasyBuildJobData_WritesAndReads()
        Dim r = TestJobs.Refs()
        Dim job = TestJobs.CreateJob()
        Dim eb = job.EasyBuildID
        Dim pcDate As New DateTime(2024, 6, 1, 10, 0, 0)
        Dim loss As New DateTime(2024, 5, 20)
        ' These arbitrary bytes make a round trip through the document column, compared byte for
        ' byte.
        Dim bytes = New Byte() {1, 2, 3, 250}

        ' Changing the EasyBuild job's status also writes a history row by user 2001.
        Assert.Equal("", JobDetails.UpdateEasyBuildJobStatus(eb, EasyBuildJobStatus.WIP, 2001))
        InTx(Sub(cn, tr)
                 JobDetails.UpdateEasyBuildJobDetailsBudgetMarkup(cn, tr, eb, 0.25D)
                 JobDetails.UpdateEasyBuildJobDetailsImportantDatesPracticalCompletionDate(cn, tr, eb, pcDate)
                 ' The three strings land in PurchaseOrder, PolicyNumber and ClaimNumber, the
                 ' integer in ExternalSourceID, and the last date in DateOfLoss.
                 JobDetails.InsertEasyBuildJobDetailsAdditional(cn, tr, eb, "PO-9", "POL-1", "CLM-1", 3, New DateTime(2024, 6, 5), loss)
                 JobDetails.InsertEasyBuildJobNote(cn, tr, eb, EasyBuildJobNoteType.GlassDetails, "Pane 1", True, False, 2001)
                 JobDetails.InsertEasyBuildJobNote(cn, tr, eb, EasyBuildJobNoteType.GlassDetails, "Pane 2", True, False, 2001)
                 JobDetails.InsertEasyBuildJobDocument(cn, tr, eb, 4, "photo.jpg", bytes, True, 2001)
             End Sub)

        Dim ebRow = JobDetails.GetEasyBuildJobDetails(eb).Rows(0)
        Assert.Equal(CInt(EasyBuildJobStatus.WIP), CInt(ebRow("StatusID")))
        Assert.Equal(1, Count("AttachJobStatus WHERE JobID = @p0 AND StatusID = 6 AND InsertedByID = 2001", eb))
        Assert.Equal(0.25D, CDec(ebRow("ExpectedMarkup")))
        Assert.Equal({"PO-9|POL-1|CLM-1|3"}, Rows("SELECT PurchaseOrder, PolicyNumber, ClaimNumber, ExternalSourceID FROM AttachJobDetails WHERE ID = @p0", eb))
        ' The loaded job reports the EasyBuild record's purchase order.
        Assert.Equal("PO-9", Loaded(job.JobID).PurchaseOrder)
        Dim dates As DataTable = Nothing
        InTx(Sub(cn, tr) dates = JobDetails.GetEasyBuildJobDetailsImportantDates(cn, tr, eb))
        Assert.Equal(loss, CDate(dates.Rows(0)("DateOfLoss")))
        Assert.Equal(pcDate, CDate(dates.Rows(0)("PracticalCompletionDate")))
        ' Glass notes come back in insertion order, separated by a blank line.
        Assert.Equal("Pane 1" & vbCrLf & vbCrLf & "Pane 2", JobDetails.GetEasyBuildGlassDetailsText(eb))
        Assert.Equal(bytes, CType(DbFixture.Scalar("SELECT DocumentFile FROM AttachJobDocument WHERE JobID = @p0 AND FilePath = 'photo.jpg'", eb), Byte()))

        ' An empty order number and no date of loss are stored as NULL.
        InTx(Sub(cn, tr) JobDetails.InsertEasyBuildJobDetailsAdditional(cn, tr, eb, "", "POL-1", "CLM-1", 3, New DateTime(2024, 6, 5), Nothing))
        ' Calling the insert a second time updates the same EasyBuild record. An empty order
        ' number and a missing loss date become NULL.
        Assert.Null(DbFixture.Scalar("SELECT PurchaseOrder FROM AttachJobDetails WHERE ID = @p0", eb))
        Assert.Null(DbFixture.Scalar("SELECT DateOfLoss FROM AttachJobDetailsImportantDates WHERE JobID = @p0", eb))

        Dim site = JobDetails.GetEasyBuildJobSiteAddress(eb).Rows(0)
        ' The site address is returned split into parts; here the street type comes back
        ' separately from the street name.
        Assert.Equal("12|High|St|" & r.SuburbName & "|NSW|2000", String.Join("|", {site("StreetNumber"), site("StreetName"), site("StreetType"), site("Suburb"), site("State"), site("PostCode")}))
        ' The key contact address joins the same parts with spaces only, with no comma, unlike
        ' SiteAddress.
        Assert.Equal("12 High St " & r.SuburbName & " NSW 2000", JobDetails.GetEasyBuildJobKeyContactAddress(eb))
        DbFixture.Exec("INSERT INTO AttachAPDocumentHeader (JobID, Description, Amount) VALUES (@p0, 'Call out', 80)", eb)
        Assert.Equal("Call out", CStr(JobDetails.GetEasyBuildJobAPDocuments(eb).Rows.Cast(Of DataRow).Single()("Description")))
        ' A job with no glass notes gives an empty string rather than Nothing.
        Assert.Equal("", JobDetails.GetEasyBuildGlassDetailsText(TestJobs.CreateJob().EasyBuildID))
    End Sub

    ' Look-ups by job ID / number and the re-allocate completion-code rule.
    <Fact>
    Public Sub LookupsByJob()
        Dim r = TestJobs.Refs()
        Dim job = TestJobs.CreateJob()
        Dim id = job.JobID
        Assert.Equal(job.EasyBuildID, JobDetails.GetEasyBuildJobID(id))
        Assert.Equal(job.EasyBuildNo, JobDetails.GetEasyBuildProjectID(id))
        ' The project directory is company 66's FilePath, which is the company every job created
        ' here belongs to.
        Assert.Equal(CStr(DbFixture.Scalar("SELECT FilePath FROM AttachCompany WHERE ID = 66")), JobDetails.GetEasyBuildProjectDirectory(id))
        Assert.Equal(66, JobDetails.GetJobCompanyID(id))
        Assert.Equal(job.JobNo, JobDetails.GetJobNumber(id))
        Assert.Equal("1", JobDetails.GetJobStatus(id))
        ' With no vendor set this getter returns 0, while the loaded object reports vendor 1.
        Assert.Equal(0, JobDetails.GetJobVendorID(id))
        Assert.Equal(r.ClientID, JobDetails.GetJobClientCompany(id))
        Dim source = JobCreationSource.JALREBEX_Pump
        ' This overload also hands back the job's source through its ByRef argument, replacing the
        ' value that was passed in.
        Assert.Equal(r.ClientID, JobDetails.GetJobClientCompany(job.JobNo, source))
        Assert.Equal(JobCreationSource.EasyLinkWizard, source)

        ' Unknown job: zeros and empty strings.
        Assert.Equal(0, JobDetails.GetEasyBuildJobID(-5))
        ' An unknown job gives an empty string rather than throwing.
        Assert.Equal("", JobDetails.GetEasyBuildProjectID(-5))
        Assert.Equal("", JobDetails.GetJobNumber(-5))

        ' Re-allocate completion code: client 314 and a known source other than the re-allocate wizard.
        Assert.False(JobDetails.CheckAddReallocateCompletionCode(id))
        DbFixture.Exec("UPDATE DALDEFENJobView SET ClientCompanyID = 314 WHERE ID = @p0", id)
        Assert.True(JobDetails.CheckAddReallocateCompletionCode(id))
        DbFixture.Exec("UPDATE DALDEFENJobView SET JobSource = 3 WHERE ID = @p0", id)
        ' Setting the source to 3 turns the rule off again, and a NULL source does as well.
        Assert.False(JobDetails.CheckAddReallocateCompletionCode(id))
        DbFixture.Exec("UPDATE DALDEFENJobView SET JobSource = NULL WHERE ID = @p0", id)
        Assert.False(JobDetails.CheckAddReallocateCompletionCode(id))
    End Sub

    ' Copy a job into a new one with overrides, and relate the two.
    <Fact>
    Public Sub CopyJob_MakesRNumberedCopyWithOverridesAndRelation()
        Dim r = TestJobs.Refs()
        Dim vendorID = DbFixture.Insert("INSERT INTO AttachVendorCompany (Name) VALUES ('Copy Glass')")
        Dim parent = TestJobs.CreateJob()
        ' The vendor and the tradesman are written directly, and the parent is reloaded so that
        ' CopyJob sees them.
        DbFixture.Exec("UPDATE DALDEFENJobView SET VendorID = @p0, UserID = 55 WHERE ID = @p1", vendorID, parent.JobID)
        parent = Loaded(parent.JobID)

        ' Work type 2 makes the copy a scheduled job. The empty member number must not replace the
        ' copied one.
        Dim override As New NewJobData With {.WorkTypeID = 2, .MemberNo = "", .CallerPhone = "0288887777", .UserID = r.UserID, .UserName = r.UserName}
        Dim err As String = ""
        Dim copy = parent.CopyJob(override, JobCreationSource.JobDetailsCopyJob, err)

        ' The copy's number is the parent's number with an R appended.
        Assert.Equal(parent.JobNo & "R", copy.JobNo)
        ' The copy gets its own EasyBuild job instead of sharing the parent's.
        Assert.NotEqual(parent.EasyBuildID, copy.EasyBuildID)
        Assert.Equal(JobStatus.Registered, copy.StatusID)
        Assert.Equal(2, copy.workTypeID)
        Assert.Equal("M-100", copy.MemberNo)              ' an empty override keeps the copied value
        Assert.Equal("0288887777", copy.CallerPhone)      ' a non-empty one wins
        Assert.Equal("12 High St", copy.Address)
        Assert.Equal(r.SuburbID, copy.SuburbID)
        Assert.Equal(JobRefs.ZoneETA, copy.ETA)           ' looked up from the suburb's zone and the job type's group
        Assert.Equal(vendorID, copy.vendorID)
        Assert.Equal(55, CInt(Col(copy.JobID, "UserID")))
        Assert.Equal(1, Count("DALDEFENJobViewScheduled WHERE JobID = @p0", copy.JobID))
        ' The copy's creation note ends with the parent's job number.
        Assert.Equal(1, Count("DALDEFENJobViewNote WHERE JobViewID = @p0 AND Notes LIKE @p1", copy.JobID, "%Parent job: " & parent.JobNo))
        ' Contacts are copied with their names and primary flags, in the same order.
        Assert.Equal({"Ann|Lee|True", "Bob|Site|False"}, Rows("SELECT FirstName, LastName, PrimaryContact FROM AttachJobContact WHERE JobID = @p0 ORDER BY ID", copy.EasyBuildID))
        Assert.Equal(copy.JobNo, CStr(DbFixture.Scalar("SELECT ClaimNumber FROM AttachJobDetails WHERE ID = @p0", copy.EasyBuildID)))

        JobDetails.RelateJobs(parent.JobID, copy.JobID, JobRelationshipTypes.FollowOnScheduledWork, r.UserID)
        Assert.Equal(1, Count("DALDEFENRelatedJobs WHERE ParentJobID = @p0 AND RelatedJobID = @p1 AND RelationshipTypeID = 2", parent.JobID, copy.JobID))

        ' An override JobTypeID of -1 clears the job type; zero and empty values never win.
        Dim merged = parent.CollateJobInfoDTO()
        merged.JobTypeID = r.JobTypeID
        merged.OverrideJobData(New NewJobData With {.JobTypeID = -1, .ETA = 0, .Address = ""})
        Assert.Equal(0, merged.JobTypeID)
        Assert.Equal(JobRefs.ZoneETA, merged.ETA)
        Assert.Equal("12 High St", merged.Address)
        Assert.Equal("Ann", merged.CallerFirstName)
    End Sub

    ' A linked job with no key contact, only a nominated site contact, keeps the job's own caller.
    <Fact>
    Public Sub CopyJob_WithoutKeyContactUsesTheJobsCaller()
        Dim parent = TestJobs.CreateJob()
        ' Clearing the primary flag on every contact leaves the linked job with no key contact.
        DbFixture.Exec("UPDATE AttachJobContact SET PrimaryContact = 0 WHERE JobID = @p0", parent.EasyBuildID)
        Dim err As String = ""
        Dim copy = parent.CopyJob(New NewJobData, JobCreationSource.JobDetailsCopyJob, err)
        Assert.Equal(parent.JobNo & "R", copy.JobNo)
        ' The caller name is the job's own caller's first and last names, joined by a space.
        Assert.Equal("Ann Lee", CStr(Col(copy.JobID, "CallerName")))
        Assert.Equal("Bob Site", copy.SiteContactName)
    End Sub

    ' A direct-works EasyBuild job from a job (no new EasyService job).
    <Fact>
    Public Sub CreateDirectWorksJob_MakesEasyBuildJobWithContacts()
        Dim job = TestJobs.CreateJob()
        Dim ebID = 0
        ' The new EasyBuild ID is returned, and the job is created inside the caller's
        ' transaction.
        InTx(Sub(cn, tr) ebID = job.CreateDirectWorksJob(cn, tr, 2001))

        Dim row = JobDetails.GetEasyBuildJobDetails(ebID).Rows(0)
        Assert.Equal(CInt(EasyBuildJobStatus.Registered), CInt(row("StatusID")))
        ' The insurance contact is pinned to 1163 here, instead of the client contact that
        ' FactoryCreateJob uses.
        Assert.Equal(1163, CInt(row("InsuranceContactID")))
        Assert.Equal(2001, CInt(row("AddedByID")))
        ' The flash notes name both the source EasyBuild number and the job number.
        Assert.Contains(job.EasyBuildNo, row("FlashNotes").ToString)
        Assert.Contains("Easy Service Job " & job.JobNo, row("FlashNotes").ToString)
        Assert.Equal(2, Count("AttachJobContact WHERE JobID = @p0", ebID))
        ' No EasyService job row points at the new EasyBuild job.
        Assert.Equal(0, Count("DALDEFENJobView WHERE EasyBuildID = @p0", ebID))
    End Sub

    ' All three forms make (at most) one scheduled row.
    <Fact>
    Public Sub InsertJobScheduled_AllFormsMakeOneRow()
        Dim r = TestJobs.Refs()
        Dim a = TestJobs.CreateJob().JobID
        Dim b = TestJobs.CreateJob().JobID
        ' This overload reports through its return value, where an empty string means success.
        Assert.Equal("", JobDetails.InsertJobScheduled(a))
        InTx(Sub(cn, tr)
                 ' A second call for job a adds no row, so each job ends up with at most one
                 ' scheduled row.
                 JobDetails.InsertJobScheduled(cn, tr, a, r.UserID)
                 ' This form takes its inserted-by user from the job info, which is the reference
                 ' user, as checked after the transaction.
                 JobDetails.InsertJobScheduled(cn, tr, TestJobs.NewJobInfo(), b)
             End Sub)
        Assert.Equal(1, Count("DALDEFENJobViewScheduled WHERE JobID = @p0", a))
        Assert.Equal(r.UserID, CInt(DbFixture.Scalar("SELECT InsertedByID FROM DALDEFENJobViewScheduled WHERE JobID = @p0", b)))
    End Sub

    ' Drop-down lists and single look-ups, seeded with the Enums.vb IDs.
    <Fact>
    Public Sub LookupLists_DropDownsAndSingleRows()
        Dim notes = JobNoteType.GetJobNoteTypesForDDL(True)
        ' With True, the first item has an empty value, ahead of the real note types.
        Assert.Equal("", notes(0).Value)
        Assert.Contains(notes, Function(i) i.Value = "33" AndAlso i.Text = "Status Change")
        ' Every JobNoteTypes member must appear in the seeded list.
        For Each v In [Enum].GetValues(GetType(JobNoteTypes))
            Assert.Contains(notes, Function(i) i.Value = CInt(v).ToString)
        Next

        ' A random ID between 900 and 989 keeps clear of the enum IDs. INSERT OR IGNORE skips the
        ' row if that ID already exists.
        Dim inactive = 900 + New Random().Next(90)
        DbFixture.Exec("INSERT OR IGNORE INTO MenuDALDEFENLostReason (ID, Name, Status, ListOrder) VALUES (@p0, 'Old reason', 0, 99)", inactive)
        ' True lists only active reasons, while False also includes inactive ones.
        Assert.DoesNotContain(LostReason.GetLostReasonsForDDL(True), Function(i) i.Value = inactive.ToString)
        Assert.Contains(LostReason.GetLostReasonsForDDL(False), Function(i) i.Value = inactive.ToString)
        ' Every LostJobReasons member must load as active and with a name.
        For Each v In [Enum].GetValues(GetType(LostJobReasons))
            Dim reason As New LostReason(CInt(v))
            reason.Load()
            Assert.True(reason.Status)
            Assert.NotEqual("", reason.Name)
        Next

        Assert.Contains(JobImmutables.PaymentType.GetPaymentTypesForDDL(True), Function(i) i.Value = "4" AndAlso i.Text = "Credit Card")
        Dim cash As New JobImmutables.PaymentType(Enums.PaymentType.Cash)
        cash.Load()
        Assert.Equal("Cash", cash.Name)
        ' Cash does not go through the payment gateway, while credit card does.
        Assert.False(JobImmutables.PaymentType.GetUsesPaymentGateway(Enums.PaymentType.Cash))
        Assert.True(JobImmutables.PaymentType.GetUsesPaymentGateway(Enums.PaymentType.CreditCard))

        Assert.Equal(120D, Priority.GetPriorityETA(MenuDALDEFENPriority.Critical))
        Assert.Equal(240D, Priority.GetPriorityETA(JobPriority.Urgent))
        ' An unknown priority gives 0 rather than throwing.
        Assert.Equal(0D, Priority.GetPriorityETA(-1))

        Assert.Contains(ScopeType.GetScopeTypesForDDL(True), Function(i) i.Text = "Set Price")
        ' Scope type 3 maps to the SetPrice price type.
        Assert.Equal(ScheduledJobPriceType.SetPrice, ScopeType.GetSchedulePriceType(3))
    End Sub
End Class
