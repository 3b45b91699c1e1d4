Imports System.Data.SqlClient
Imports System.IO
Imports EasyServiceBusiness.Enums
Imports EasyServiceBusiness.JobData
Imports EasyServiceBusiness.JobBusiness

''' <summary>
''' The parts hung on a job: notes, job lists, attachments, images, e-mail contacts, survey,
''' vendor, pricing and related jobs.
''' </summary>
<Collection("Db")>
Public Class JobPartsTests
    ''' <summary>
    ''' The parameter makes xUnit build the shared DbFixture of the "Db" collection before any test
    ''' here runs. The instance is not kept, because every test reaches the database through
    ''' DbFixture's shared members.
    ''' </summary>
    Public Sub New(fx As DbFixture)
    End Sub

    ''' <summary>
    ''' Takes the highest note ID of the job, so when it is called straight after a save it names
    ''' the note just written. The job must already have at least one note.
    ''' </summary>
    Private Shared Function LastNoteID(jobID As Integer) As Integer
        Return CInt(DbFixture.Scalar("SELECT MAX(ID) FROM DALDEFENJobViewNote WHERE JobViewID = @p0", jobID))
    End Function

    ''' <summary>
    ''' Adds a vendor company and one contact whose name and both e-mail addresses embed the tag.
    ''' Tests can then assert the exact vendor name, contact name and remit address that come back,
    ''' and returns the company ID for JobVendor.
    ''' </summary>
    Private Shared Function NewVendor(tag As String) As Integer
        Dim v = DbFixture.Insert("INSERT INTO AttachVendorCompany (Name) VALUES (@p0)", "Vendor " & tag)
        DbFixture.Exec("INSERT INTO AttachVendorContact (VendorID, ContactName, Email, RemitEmail) VALUES (@p0, @p1, @p2, @p3)",
                       v, "Vic " & tag, "vic" & tag & "@example.com", "pay" & tag & "@example.com")
        Return v
    End Function

    ''' <summary>Hands out at most two bytes a read, as an upload or network stream may.</summary>
    Private Class TrickleStream
        Inherits MemoryStream
        Public Sub New(bytes As Byte())
            MyBase.New(bytes)
        End Sub
        ''' <summary>
        ''' Caps every read at two bytes, so the 5-byte file arrives as reads of 2, 2 and 1 bytes,
        ''' then 0. A saver that stopped after one Read would store only two bytes, and the OpenFile
        ''' round trip would show it.
        ''' </summary>
        Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
            Return MyBase.Read(buffer, offset, Math.Min(count, 2))
        End Function
    End Class

    ' ---------- Notes ----------

    ' Add, read, edit (type decides Internal), flip the flag.
    <Fact>
    Public Sub Note_IsAddedReadEditedAndFlipped()
        Dim id = TestJobs.CreateJob().JobID
        ' An empty string from SaveNotes means success, here and in every note and pricing call
        ' below.
        Assert.Equal("", New JobNotes(id, "Water off at 3pm", "tester", JobNoteTypes.General).SaveNotes())
        Dim noteID = LastNoteID(id)
        ' Starts at True so the False check below proves GetNote wrote the by-reference flag
        ' rather than leaving it.
        Dim internal As Boolean = True
        Assert.Equal("Water off at 3pm", JobNotes.GetNote(noteID, internal))
        Assert.False(internal)
        Assert.Equal("tester", CStr(DbFixture.Scalar("SELECT AddedBy FROM DALDEFENJobViewNote WHERE ID = @p0", noteID)))

        ' The three-argument constructor takes the note's own ID, so UpdateNotes edits that note.
        ' Switching the type to General_Internal both stores type ID 4 and makes GetNote report it
        ' as internal.
        Call New JobNotes(noteID, "Keys under mat", JobNoteTypes.General_Internal).UpdateNotes()
        Assert.Equal("Keys under mat", JobNotes.GetNote(noteID, internal))
        Assert.True(internal)
        Assert.Equal(4, CInt(DbFixture.Scalar("SELECT NoteTypeID FROM DALDEFENJobViewNote WHERE ID = @p0", noteID)))

        ' SetNoteExternal and SetNoteInternal flip only the internal flag; each call is read back
        ' through GetNote.
        Assert.Equal("", JobNotes.SetNoteExternal(noteID))
        JobNotes.GetNote(noteID, internal)
        Assert.False(internal)
        Assert.Equal("", JobNotes.SetNoteInternal(noteID))
        JobNotes.GetNote(noteID, internal)
        Assert.True(internal)
    End Sub

    ' Note rules: caller's transaction (rolled back / committed), 1000-character cut, unknown type is internal, missing note.
    <Fact>
    Public Sub Note_TransactionCutAndUnknownType()
        Dim id = TestJobs.CreateJob().JobID
        Dim before = Count("DALDEFENJobViewNote WHERE JobViewID = @p0", id)
        ' Run with commit:=False, the save goes through the caller's connection and transaction,
        ' so once it is rolled back the count must be unchanged.
        InTx(Sub(cn, tr) Assert.Equal("", New JobNotes(id, "dropped", "tester", JobNoteTypes.General).SaveNotes(cn, tr)), commit:=False)
        Assert.Equal(before, Count("DALDEFENJobViewNote WHERE JobViewID = @p0", id))

        ' 1500 characters and 999, a value that matches no JobNoteTypes member. The note is read
        ' back at exactly 1000 characters and flagged internal.
        InTx(Sub(cn, tr) Call New JobNotes(id, New String("x"c, 1500), "tester", CType(999, JobNoteTypes)).SaveNotes(cn, tr))
        Dim internal As Boolean = False
        Assert.Equal(1000, JobNotes.GetNote(LastNoteID(id), internal).Length)
        Assert.True(internal)

        ' Reset to False so the check below shows that an unknown note ID yields "" and leaves the
        ' flag false.
        internal = False
        Assert.Equal("", JobNotes.GetNote(-1, internal))
        Assert.False(internal)
    End Sub

    ' Count and delete the notes of one type.
    <Fact>
    Public Sub Notes_OfOneTypeAreCountedAndDeleted()
        Dim id = TestJobs.CreateJob().JobID
        ' Two Dangers_On_Site notes and one Recommendations note. The counts of 2 and 1 asserted
        ' below tie type 42 to the first pair and type 43 to the last.
        For Each t In {JobNoteTypes.Dangers_On_Site, JobNoteTypes.Dangers_On_Site, JobNoteTypes.Recommendations}
            Assert.Equal("", New JobNotes(id, "n", "tester", t).SaveNotes())
        Next
        ' The count, delete and recount share one connection and transaction, so the recount sees
        ' the uncommitted delete. The delete also leaves type 43 alone.
        InTx(Sub(cn, tr)
                 Assert.Equal(2, JobNotes.GetNoteCount(id, 42, cn, tr))
                 JobNotes.DeleteNotes(id, 42, cn, tr)
                 Assert.Equal(0, JobNotes.GetNoteCount(id, 42, cn, tr))
                 Assert.Equal(1, JobNotes.GetNoteCount(id, 43, cn, tr))
             End Sub)
        ' Checked again from outside once the transaction has committed.
        Assert.Equal(0, Count("DALDEFENJobViewNote WHERE JobViewID = @p0 AND NoteTypeID = 42", id))
    End Sub

    ' The grid honours the internal / cost / vendor permissions and the type list.
    <Fact>
    Public Sub NoteGrid_FiltersByPermissionAndType()
        Dim id = TestJobs.CreateJob().JobID
        ' Cleared first, so the grid holds only the five notes saved below.
        DbFixture.Exec("DELETE FROM DALDEFENJobViewNote WHERE JobViewID = @p0", id)
        For Each t In {JobNoteTypes.General, JobNoteTypes.General_Internal, JobNoteTypes.Cost_Change, JobNoteTypes.Price_Change, JobNoteTypes.Email_Sent}
            Assert.Equal("", New JobNotes(id, "note " & CInt(t), "tester", t).SaveNotes())
        Next
        ' The cost note made external, so that only the cost permission hides it.
        JobNotes.SetNoteExternal(CInt(DbFixture.Scalar("SELECT ID FROM DALDEFENJobViewNote WHERE JobViewID = @p0 AND NoteTypeID = 8", id)))
        ' Sorts the type IDs, so these comparisons ignore the grid's own row order.
        Dim types = Function(dt As DataTable) String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("NoteTypeID"))).OrderBy(Function(x) x))

        ' With every flag on, all five types show. Traced from the asserts: a False first flag
        ' drops only 4, the internal note, and a False second flag drops only 8. A True third flag
        ' drops 4. False fourth and fifth flags drop 2, 8 and 17. Passing 17 as the last argument
        ' keeps only type 17.
        Dim all = JobNotes.GetNoteGridSource(id, True, True, False, True, True, Nothing)
        Assert.Equal("2,4,8,17,31", types(all))
        ' Email_Sent was saved last, so newest-first ordering puts type 17 on the first row, with
        ' its type name.
        Assert.Equal(17, CInt(all.Rows(0)("NoteTypeID")))              ' newest first
        Assert.Equal("Email Sent", CStr(all.Rows(0)("NoteType")))
        Assert.Equal("2,8,17,31", types(JobNotes.GetNoteGridSource(id, False, True, False, True, True, Nothing)))
        Assert.Equal("2,4,17,31", types(JobNotes.GetNoteGridSource(id, True, False, False, True, True, Nothing)))
        Assert.Equal("2,8,17,31", types(JobNotes.GetNoteGridSource(id, True, True, True, True, True, Nothing)))
        Assert.Equal("4,31", types(JobNotes.GetNoteGridSource(id, True, True, False, False, False, Nothing)))
        Assert.Equal("17", types(JobNotes.GetNoteGridSource(id, True, True, False, False, False, 17)))
    End Sub

    ' E-mail subject and title; "" for a missing job.
    <Fact>
    Public Sub EmailSubjectAndTitle_AreBuiltFromTheJob()
        Dim job = TestJobs.CreateJob()
        Dim r = TestJobs.Refs()
        ' The subject is the job number, then the street, suburb and "2000" of the test job's
        ' address. The title stops after the street. A missing job gives "" for both.
        Assert.Equal(job.JobNo & " - 12 High St, " & r.SuburbName & ", 2000", JobNotes.GetEmailSubject(job.JobID))
        Assert.Equal(job.JobNo & " - 12 High St", JobNotes.GetTitle(job.JobID))
        Assert.Equal("", JobNotes.GetEmailSubject(-1))
        Assert.Equal("", JobNotes.GetTitle(-1))
    End Sub

    ' EasyBuild status and sub-status history rows, by the user's EasyBuild ID or 515.
    <Fact>
    Public Sub EasyBuildStatusHistory_RowsAreAdded()
        Dim job = TestJobs.CreateJob()
        Dim eb = job.EasyBuildID
        ' Given the user's ID, the WIP row is written with StatusID 6 and that user's EasyBuild ID
        ' as InsertedByID.
        Assert.Equal("", JobNotes.AddEasyBuildJobStatus(eb, EasyBuildJobStatus.WIP, TestJobs.Refs().UserID))
        Assert.Equal(1, Count("AttachJobStatus WHERE JobID = @p0 AND StatusID = 6 AND InsertedByID = @p1", eb, TestJobs.JobRefs.EasyBuildUserID))
        ' With a user ID of 0, the sub-status row is written with InsertedByID 515.
        Assert.Equal("", JobNotes.AddEasyBuildJobSubStatus(eb, 22, 0))
        Assert.Equal(1, Count("AttachJobSubStatus WHERE JobID = @p0 AND SubStatusID = 22 AND InsertedByID = 515", eb))
    End Sub

    ' ---------- Job lists ----------

    ' Status drop-down, all or active and viewable only.
    <Fact>
    Public Sub StatusMenu_ListsStatuses()
        ' The two True arguments keep active, viewable statuses only: status 12 is absent here but
        ' present in the unfiltered list.
        Dim viewable = JobList.GetJobListStatus(True, True)
        Assert.Contains(viewable, Function(i) i.Value = "1" AndAlso i.Text = "WIP")
        Assert.DoesNotContain(viewable, Function(i) i.Value = "12")
        Assert.Contains(JobList.GetJobListStatus(False, False), Function(i) i.Value = "12")
    End Sub

    ' Search by keyword, client, status, vendor, scheduled or not, with a sort.
    <Fact>
    Public Sub JobSearch_FiltersAndSorts()
        ' A unique tag as caller name and keyword, so only the two jobs made here match the
        ' search.
        Dim t = Tag()
        Dim jobs As New List(Of JobDetails)
        For Each wt In {1, 2}
            Dim info = TestJobs.NewJobInfo(wt)
            info.FullCallerName = "Zed " & t
            jobs.Add(TestJobs.CreateJob(wt, info))
        Next
        Dim nos = Function(dt As DataTable) String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("JobNo"))))
        ' Vendor 0, the test client, no status, the tag as keyword and a sort of "JobNo DESC"
        ' return both jobs, newest number first.
        Dim both = JobList.GetJobList(0, TestJobs.Refs().ClientID, Nothing, t, "JobNo DESC", Nothing)
        Assert.Equal(jobs(1).JobNo & "," & jobs(0).JobNo, nos(both))
        ' True as the last argument returns both jobs in ascending order, False returns only the
        ' work-type-1 job, and the Registered status returns only the work-type-2 job.
        Assert.Equal(jobs(0).JobNo & "," & jobs(1).JobNo, nos(JobList.GetJobList(Nothing, Nothing, Nothing, t, "JobNo", True)))
        Assert.Equal(jobs(0).JobNo, nos(JobList.GetJobList(Nothing, Nothing, Nothing, t, "", False)))
        Assert.Equal(jobs(1).JobNo, nos(JobList.GetJobList(Nothing, Nothing, JobStatus.Registered, t, Nothing, Nothing)))
        ' A vendor that has no jobs gives an empty result even when the keyword matches.
        Assert.Equal(0, JobList.GetJobList(NewVendor(t), Nothing, Nothing, t, Nothing, Nothing).Rows.Count)
    End Sub

    ' Scheduled lists by status / day / timeslot carry the time each status was reached.
    <Fact>
    Public Sub ScheduledList_CarriesStatusTimes()
        Dim job = TestJobs.CreateJob(2)
        Dim id = job.JobID
        ' A random far-future day, and below a random timeslot ID outside real slots, so no other
        ' job shares this date or slot.
        Dim day = New Date(2040, 1, 1).AddDays(New Random().Next(3000))
        Dim slot = 880000 + New Random().Next(99999)
        DbFixture.Exec("UPDATE DALDEFENJobViewScheduled SET AppointmentDate = @p0, AppointmentTimeslotID = @p1 WHERE JobID = @p2", day.AddHours(9), slot, id)
        ' Setting Scheduled records the time it was reached, which the list reports as Sch_DT.
        ' Quote-requested was never reached, so QRq_DT is null.
        JobDetails.UpdateJobStatus(id, JobStatus.Scheduled, TestJobs.Refs().UserID)

        Dim mine = Function(dt As DataTable) dt.Select("ID = " & id)
        Dim row = mine(JobList.GetScheduledJobList(day)).Single()
        Assert.Equal(job.JobNo, CStr(row("Job_No")))
        Assert.Equal(day.AddHours(9), CDate(row("Appointment")))
        Assert.False(IsDBNull(row("Reg_DT")))
        Assert.False(IsDBNull(row("Sch_DT")))
        Assert.True(IsDBNull(row("QRq_DT")))
        ' Filtering by day and slot finds the job only in its own slot, and a different day misses
        ' it.
        Assert.Single(mine(JobList.GetScheduledJobList(day, slot)))
        Assert.Empty(mine(JobList.GetScheduledJobList(day, slot + 1)))
        Assert.Empty(mine(JobList.GetScheduledJobList(day.AddDays(1))))
        ' The status-list form finds the job under {9} with False, but not when the flag is True
        ' or under {5}.
        Assert.Single(mine(JobList.GetScheduledJobList(New List(Of Integer) From {9}, False)))
        Assert.Empty(mine(JobList.GetScheduledJobList(New List(Of Integer) From {9}, True)))
        Assert.Empty(mine(JobList.GetScheduledJobList(New List(Of Integer) From {5}, False)))

        ' One time per status reached (through EmergencyJob, its caller).
        JobDetails.UpdateJobStatus(id, JobStatus.Scheduled, TestJobs.Refs().UserID)
        ' Scheduled is set a second time above, yet the result is keyed by status, so it still
        ' holds two entries: Registered and Scheduled.
        Dim events = EmergencyJob.GetJobStatusEventList(id)
        Assert.True(events.ContainsKey(JobStatus.Registered))
        Assert.True(events.ContainsKey(JobStatus.Scheduled))
        Assert.Equal(2, events.Count)
    End Sub

    ' The weekly grid counts appointments per timeslot and weekday.
    <Fact>
    Public Sub WeeklyGrid_CountsAppointmentsPerSlotAndDay()
        ' A fresh 23:41 to 23:53 slot with Status 1, so only the appointments made here land in
        ' it.
        Dim slot = DbFixture.Insert("INSERT INTO DALDEFENTimeslot (StartTime, EndTime, Status) VALUES (@p0, @p1, 1)",
                                    New TimeSpan(23, 41, 0).Ticks, New TimeSpan(23, 53, 0).Ticks)
        Try
            ' 2 January 2045 is a Monday, and adding whole weeks keeps it a Monday.
            Dim monday = New Date(2045, 1, 2).AddDays(7 * New Random().Next(500))
            ' Offsets 0, 0 and 6 give two Monday appointments and one Sunday appointment, each at
            ' 23:45, inside the slot. That yields the counts 2,0,0,0,0,0,1.
            For Each d In {0, 0, 6}
                Dim id = TestJobs.CreateJob(2).JobID
                DbFixture.Exec("UPDATE DALDEFENJobViewScheduled SET AppointmentDate = @p0, AppointmentTimeslotID = @p1 WHERE JobID = @p2", monday.AddDays(d).AddHours(23.75), slot, id)
            Next
            Dim row = JobList.GetWeeklyScheduledJobs(monday).Select("ID = " & slot).Single()
            Assert.Equal(Functions.FormatTimespan(New TimeSpan(23, 41, 0), "h:mm tt") & " - " & Functions.FormatTimespan(New TimeSpan(23, 53, 0), "h:mm tt"), CStr(row("TimeSlot")))
            Assert.Equal({2, 0, 0, 0, 0, 0, 1}, {"Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday", "Sunday"}.Select(Function(c) CInt(row(c))).ToArray())
            Assert.Equal(0, CInt(JobList.GetWeeklyScheduledJobs(monday.AddDays(7)).Select("ID = " & slot).Single()("Monday")))
        Finally
            ' Setting the slot's Status to 0 in the Finally block takes it out of later weekly
            ' grids even when an assert fails.
            DbFixture.Exec("UPDATE DALDEFENTimeslot SET Status = 0 WHERE ID = @p0", slot)
        End Try
    End Sub

    ' The export procedure named by GetExportSelect lists the jobs received in the range.
    <Fact>
    Public Sub Export_ListsJobsReceivedInRange()
        Dim job = TestJobs.CreateJob()
        ' GetExportSelect only names the procedure, so the test runs it directly with a start and
        ' end date.
        Dim name = JobList.GetExportSelect("", "")
        Assert.Equal("prSEL_DALDEFENJobExport", name)
        Dim run = Function(from As Date, [to] As Date)
                      Dim dt As New DataTable
                      Using cn As New SqlConnection(DatabaseCore.EasyServiceConn), cm As New SqlCommand(name, cn), da As New SqlDataAdapter(cm)
                          cm.CommandType = CommandType.StoredProcedure
                          cm.Parameters.AddWithValue("@StartDate", from)
                          cm.Parameters.AddWithValue("@EndDate", [to])
                          da.Fill(dt)
                      End Using
                      Return dt.Select("JobID = " & job.JobID)
                  End Function
        ' Equal start and end dates on the received day still include the job, and the two
        ' following days do not.
        Dim row = run(job.JRCVD.Date, job.JRCVD.Date).Single()
        Assert.Equal(job.JobNo, CStr(row("Job_No")))
        Assert.Empty(run(job.JRCVD.Date.AddDays(1), job.JRCVD.Date.AddDays(2)))
    End Sub

    ' ---------- Attachments, image, e-mail contacts ----------

    ' Save (alone and in a transaction), grid, comment, open, delete with its note.
    <Fact>
    Public Sub Attachment_IsSavedListedOpenedAndDeleted()
        Dim id = TestJobs.CreateJob().JobID
        Dim userID = TestJobs.Refs().UserID
        Dim photo As Byte() = {9, 8, 7}
        Dim pdf As Byte() = {1, 2, 0, 255, 3}
        ' The photo is saved in a committed transaction and the quote alone with a comment. The
        ' "Other" file is rolled back, so the grid shows just two rows.
        InTx(Sub(cn, tr) Call New JobDocs(id, userID, JobAttachmentTypes.Photos).SaveDoc(cn, tr, "site/photo.jpeg", photo.Length, New MemoryStream(photo)))
        Call New JobDocs(id, userID, JobAttachmentTypes.Quote).SaveDoc("scans/quote.pdf", pdf.Length, New TrickleStream(pdf), "Signed quote")
        InTx(Sub(cn, tr) Call New JobDocs(id, userID, JobAttachmentTypes.Other).SaveDoc(cn, tr, "gone.txt", 1, New MemoryStream(New Byte() {1})), commit:=False)

        Dim grid = JobDocs.GetDocGridDT(id)
        ' Grid names lose both the folder and the extension: "site/photo.jpeg" becomes "photo".
        Assert.Equal({"photo", "quote"}, grid.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("FileName"))).ToArray())
        ' The second row is the quote, stored with attachment type 3.
        Dim docID = CInt(grid.Rows(1)("ID"))
        Assert.Equal(3, CInt(grid.Rows(1)("AttachmentTypeID")))
        Assert.Equal("Signed quote", JobDocs.GetDocComments(docID, id))
        ' The photo was saved without a comment, so it gives "".
        Assert.Equal("", JobDocs.GetDocComments(CInt(grid.Rows(0)("ID")), id))

        Dim f = JobDocs.OpenFile(docID)
        ' The PDF bytes include 0 and 255 and come back whole, with type ".pdf", length 5 and the
        ' bare name.
        Assert.Equal(pdf, f.FileAtt)
        Assert.Equal({".pdf", "5", "quote"}, {f.FileType, f.FileLength.ToString, f.FileName})
        Assert.Equal(photo, JobDocs.OpenFile(CInt(grid.Rows(0)("ID"))).FileAtt)

        ' The delete takes the user name and writes a type-5 note naming that user and the file.
        Assert.Equal("", New JobDocs(docID, "tester", id).DeleteDoc())
        Assert.Equal(1, JobDocs.GetDocGridDT(id).Rows.Count)
        Assert.Equal(1, Count("DALDEFENJobViewNote WHERE JobViewID = @p0 AND NoteTypeID = 5 AND Notes = 'tester deleted attachment quote'", id))
        ' Gone: nothing to open, nothing to delete.
        Assert.Null(JobDocs.OpenFile(docID).FileAtt)
        ' A second delete of the same ID finds nothing and returns this message instead of "".
        Assert.Equal("Job Audit note failed. Couldn't find job ID.", New JobDocs(docID, "tester", id).DeleteDoc())
    End Sub

    ' A job image by its ID.
    <Fact>
    Public Sub JobImage_IsLoaded()
        Dim id = TestJobs.CreateJob().JobID
        ' The image row is inserted directly, so only JobImage.Load is under test.
        Dim img = DbFixture.Insert("INSERT INTO DALDEFENJobViewImage (JobViewID, FilePath, JobImage) VALUES (@p0, 'img/front.jpg', @p1)", id, New Byte() {4, 5, 6})
        Dim ji As New JobImage(img)
        Dim msg = ji.Load()
        ' The load message is passed as the assert message, so a failure shows it.
        Assert.True(msg = "", msg)
        Assert.Equal("img/front.jpg", ji.FileName)
        Assert.Equal(New Byte() {4, 5, 6}, ji.JobImagePhoto)
    End Sub

    ' The caller, site contact and contractor e-mail addresses of a job.
    <Fact>
    Public Sub EmailContacts_AreListed()
        Dim t = Tag()
        Dim id = TestJobs.CreateJob().JobID
        ' Attaching a vendor adds its contact's e-mail to the list. The other two addresses come
        ' with the job that TestJobs builds.
        Assert.Equal("", New JobVendor(id, NewVendor(t), 0, 100D).Save())
        Dim emails = JobEmail.GetEmailContacts(id).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Email"))).OrderBy(Function(x) x)
        Assert.Equal({"ann@example.com", "bob@example.com", "vic" & t & "@example.com"}, emails.ToArray())
        Assert.Equal(0, JobEmail.GetEmailContacts(-1).Rows.Count)
    End Sub

    ' ---------- Survey, vendor, pricing ----------

    ' Questions of a company's survey type; a survey response and its answers in a transaction.
    <Fact>
    Public Sub Survey_QuestionsAndAnswers()
        ' A random survey type keeps this survey the only one of its type for company 66.
        Dim type = 700000 + New Random().Next(99999)
        Dim survey = DbFixture.Insert("INSERT INTO Survey (SurveyTypeID, CompanyID, Name) VALUES (@p0, 66, 'After job')", type)
        ' The ListOrder 2 question is inserted first, so the question list must come back ordered
        ' by ListOrder rather than by ID.
        Dim q2 = DbFixture.Insert("INSERT INTO SurveyQuestion (SurveyID, Question, ListOrder) VALUES (@p0, 'On time?', 2)", survey)
        Dim q1 = DbFixture.Insert("INSERT INTO SurveyQuestion (SurveyID, Question, ListOrder) VALUES (@p0, 'Polite?', 1)", survey)
        Dim qs = JobSurvey.SelectSurveyQuestionsBySurveyTypeAndCompany(type, 66)
        Assert.Equal({q1, q2}, qs.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ID"))).ToArray())
        Assert.Equal(survey, CInt(qs.Rows(0)("SurveyID")))
        Assert.Equal(0, JobSurvey.SelectSurveyQuestionsBySurveyTypeAndCompany(type, 67).Rows.Count)

        Dim eb = TestJobs.CreateJob().EasyBuildID
        Dim sj As Integer
        InTx(Sub(cn, tr)
                 ' An empty comment is stored as NULL, as the check after the commit shows.
                 sj = JobSurvey.InsertSurveyJob(eb, survey, "", 2001, cn, tr)
                 JobSurvey.InsertSurveyJobQuestionAnswer(sj, q1, 5, cn, tr)
                 JobSurvey.InsertSurveyJobQuestionAnswer(sj, q2, 3, cn, tr)
             End Sub)
        Assert.Equal(1, Count("SurveyJob WHERE ID = @p0 AND JobID = @p1 AND SurveyID = @p2 AND Comments IS NULL AND InsertedByID = 2001", sj, eb, survey))
        ' The answers 5 and 3 sum to 8.
        Assert.Equal(8, CInt(DbFixture.Scalar("SELECT SUM(Answer) FROM SurveyJobQuestionAnswer WHERE SurveyJobID = @p0", sj)))
    End Sub

    ' Vendor, tradesman and price saved and loaded, alone and in a caller's transaction.
    <Fact>
    Public Sub JobVendor_IsSavedAndLoaded()
        Dim t = Tag()
        Dim id = TestJobs.CreateJob().JobID
        Dim vendor = NewVendor(t)
        Dim userID = TestJobs.Refs().UserID
        Assert.Equal("", New JobVendor(id, vendor, userID, 120.5D).Save())
        Dim jv As New JobVendor(id)
        Assert.Equal("", jv.Load())
        Assert.Equal({CStr(vendor), "Vendor " & t, CStr(userID), "Vic " & t, "pay" & t & "@example.com"},
                     {CStr(jv.VendorID), jv.VendorName, CStr(jv.UserID), jv.ContactName, jv.RemitEmail})
        Assert.Equal(120.5D, jv.VendorPrice)

        ' In a transaction: cleared vendor (0 -> NULL) and rejection time, seen by Load in the same transaction.
        DbFixture.Exec("UPDATE DALDEFENJobView SET JR_DateTime = GETDATE() WHERE ID = @p0", id)
        InTx(Sub(cn, tr)
                 ' A vendor of 0 is stored as NULL. With True as the third argument, the save also
                 ' clears JR_DateTime, and Load inside the same transaction maps NULL back to 0
                 ' and "".
                 Assert.Equal("", New JobVendor(id, 0, 0, 0D).Save(cn, tr, True))
                 Dim inTr As New JobVendor(id)
                 Assert.Equal("", inTr.Load(cn, tr))
                 Assert.Equal({"0", ""}, {CStr(inTr.VendorID), inTr.VendorName})
                 Assert.Equal(0D, inTr.VendorPrice)
             End Sub, commit:=False)
        ' After the rollback, the vendor saved earlier is still in place.
        Assert.Equal(vendor, CInt(DbFixture.Scalar("SELECT VendorID FROM DALDEFENJobView WHERE ID = @p0", id)))
        InTx(Sub(cn, tr) Assert.Equal("", New JobVendor(id, 0, 0, 0D).Save(cn, tr, True)))
        Assert.Equal(1, Count("DALDEFENJobView WHERE ID = @p0 AND VendorID IS NULL AND UserID IS NULL AND JR_DateTime IS NULL", id))

        ' With the database out of reach, Load and Save report the failure.
        Offline(Sub()
                    ' With the database out of reach, Load and Save return messages that start
                    ' with these texts instead of "".
                    Assert.StartsWith("Error occurred while retrieving Vendor Details. ", New JobVendor(id).Load())
                    Assert.StartsWith("Error occurred while saving Vendor Details. ", New JobVendor(id, vendor, userID, 1D).Save())
                End Sub)
    End Sub

    ' Amount rounded, material spend only with the 5-argument form, price-change note.
    <Fact>
    Public Sub JobPricing_AmountChangeWithNote()
        Dim job = TestJobs.CreateJob()
        Dim id = job.JobID
        ' 199.996 is stored as 200. The note text shows 150, the old amount passed in, and the new
        ' amount as currency.
        Assert.Equal("", New JobPricing(id, 199.996, "tester", 150).UpdateJobAmount())
        Dim p As New JobPricing(id)
        p.Load()
        Assert.Equal(200D, p.JobAmount)
        Assert.Equal(0D, p.MaterialSpend)
        Assert.Equal(CInt(job.StatusID), p.JobStatus)
        Dim note = "tester updated job amount from " & FormatCurrency(150, 2) & " to " & FormatCurrency(200D, 2)
        Assert.Equal(1, Count("DALDEFENJobViewNote WHERE JobViewID = @p0 AND NoteTypeID = 2 AND Notes = @p1 AND Internal = 0", id, note))

        ' The five-argument form also sets material spend. With False, no second price note is
        ' written, so the count stays at 1.
        Assert.Equal("", New JobPricing(id, 210, 35.5, "tester", 200).UpdateJobAmount(False))
        p.Load()
        Assert.Equal({210D, 35.5D}, {p.JobAmount, p.MaterialSpend})
        Assert.Equal(1, Count("DALDEFENJobViewNote WHERE JobViewID = @p0 AND NoteTypeID = 2", id))
        ' No user: the amount is saved but no note is written.
        Assert.Equal("No username supplied.", New JobPricing(id, 220, "").UpdateJobAmount())
        p.Load()
        Assert.Equal(220D, p.JobAmount)
    End Sub

    ' ---------- Related jobs ----------

    <Fact>
    Public Sub RelatedJobs_ParentSiblingsAndReallocationList()
        Dim userID = TestJobs.Refs().UserID
        Dim parent = TestJobs.CreateJob()
        Dim child1 = TestJobs.CreateJob().JobID
        Dim child2 = TestJobs.CreateJob().JobID
        ' Both children are tied to one parent as ReAllocatedTrade.
        JobDetails.RelateJobs(parent.JobID, child1, JobRelationshipTypes.ReAllocatedTrade, userID)
        JobDetails.RelateJobs(parent.JobID, child2, JobRelationshipTypes.ReAllocatedTrade, userID)

        Dim dt As DataTable = Nothing
        ' Asked for the parent, the list gives both children. Asked for a child, it gives the
        ' parent alone.
        Assert.True(RelatedJobsList.GetJobReallocationDT(parent.JobID, dt))
        Assert.Equal({child1, child2}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ID"))).OrderBy(Function(x) x).ToArray())
        Assert.True(RelatedJobsList.GetJobReallocationDT(child1, dt))
        Assert.Equal(parent.JobID, CInt(dt.Rows.Cast(Of DataRow).Single()("ID")))

        Dim rel As New RelatedJobs(child1, JobRelationshipTypes.ReAllocatedTrade)
        Assert.True(rel.DoIHaveAParent())
        Assert.Equal(parent.JobID, rel.ParentJobID)
        Assert.Equal(parent.JobNo, rel.ParentJobNo)
        ' SiblingJobs counts two entries for a parent with exactly two children.
        Assert.Equal(2, rel.SiblingJobs.Count)
        ' Only child2 blocks completion here. After child2 is completed and the object is
        ' reloaded, the check passes even though child1 itself is still WIP.
        Assert.False(rel.CanParentComplete())                    ' child2 is WIP
        JobDetails.UpdateJobStatus(child2, JobStatus.Completed, userID)
        rel.Load()
        Assert.True(rel.CanParentComplete())
        ' The same child has no parent under a different relationship type.
        Assert.False(New RelatedJobs(child1, JobRelationshipTypes.FollowOnScheduledWork).DoIHaveAParent())

        ' A job with no relations.
        Dim lone As New RelatedJobs(parent.JobID, JobRelationshipTypes.ReAllocatedTrade)
        Assert.False(lone.DoIHaveAParent())
        ' A job with no parent reports 0 and "", and nothing blocks it from completing.
        Assert.Equal({"0", ""}, {CStr(lone.ParentJobID), lone.ParentJobNo})
        Assert.True(lone.CanParentComplete())
        ' A new job with no relations makes GetJobReallocationDT return False.
        Assert.False(RelatedJobsList.GetJobReallocationDT(TestJobs.CreateJob().JobID, dt))
    End Sub
End Class
