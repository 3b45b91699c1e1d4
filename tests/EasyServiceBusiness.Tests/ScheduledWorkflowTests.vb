Imports System.IO
Imports EasyServiceBusiness.Enums
Imports EasyServiceBusiness.JobBusiness
Imports EasyServiceBusiness.JobData
Imports QH = EasyServiceBusiness.JobData.JobQuote.QuoteHeader
Imports QI = EasyServiceBusiness.JobData.JobQuote.QuoteItem

''' <summary>
''' Glass invoicing, completion and the scheduled-works pipeline, each run from its public calls on a job made by FactoryCreateJob.
''' </summary>
<Collection("Db")>
Public Class ScheduledWorkflowTests
    ''' <summary>
    ''' The fixture is taken only so the Db collection's fixture is injected.
    ''' </summary>
    Public Sub New(fx As DbFixture)
    End Sub

    Private Shared ReadOnly RefDate As Date = #3/11/2031 10:00:00 AM#   ' a Tuesday, in the client's hours

    ''' <summary>
    ''' Every unit of work is built for the test user from TestJobs.Refs.
    ''' </summary>
    Private Shared ReadOnly Property User As Integer
        Get
            Return TestJobs.Refs.UserID
        End Get
    End Property

    Private Shared Function Notes(jobID As Integer, type As JobNoteTypes) As String()
        ' Rows yields one string per row with columns joined by "|", as the Split calls elsewhere
        ' show; ordering by ID keeps the notes in insertion order.
        Return Rows("SELECT Notes FROM DALDEFENJobViewNote WHERE JobViewID = @p0 AND NoteTypeID = @p1 ORDER BY ID", jobID, CInt(type))
    End Function

    Private Shared Function History(jobID As Integer) As String
        ' Status IDs in insertion order, comma-joined; assertions check only the last entry with
        ' EndsWith.
        Return String.Join(",", Rows("SELECT StatusID FROM DALDEFENJobViewStatus WHERE JobID = @p0 ORDER BY ID", jobID))
    End Function

    Private Shared Function EbStatus(job As JobDetails) As Integer
        ' Reads the status of the linked EasyBuild job row through job.EasyBuildID.
        Return CInt(DbFixture.Scalar("SELECT StatusID FROM AttachJobDetails WHERE ID = @p0", job.EasyBuildID))
    End Function

    Private Shared Function Pdf(content As String) As MemoryStream
        Dim ms As New MemoryStream
        ' A "%PDF " header plus the content makes small distinct byte streams; callers compare
        ' them with Length and ToArray.
        Dim bytes = System.Text.Encoding.ASCII.GetBytes("%PDF " & content)
        ms.Write(bytes, 0, bytes.Length)
        Return ms
    End Function

    ' ------------------------------------------------------------------------------ glass invoicing

    ''' <summary>A vendor pricing glass item A at 60 (size 1) with a multiple-panel deduction of 5.</summary>
    Private Shared Function Glass() As (Vendor As Integer, Item As Integer)
        ' The vendor name is made unique with Tag().
        Dim vendorID = DbFixture.Insert("INSERT INTO AttachVendorCompany (Name) VALUES (@p0)", "Glazier " & Tag())
        Dim item = DbFixture.Insert("INSERT INTO AttachGlassItem (Description, GlassItemTypeID) VALUES ('Float 4mm', 1)")
        ' Priced at 5 under size 1, the same size as the glass, this item is where the vendor's
        ' multiple-panel deduction comes from.
        Dim mpd = DbFixture.Insert("INSERT INTO AttachGlassItem (Description, GlassItemTypeID) VALUES ('Multiples', 7)")
        DbFixture.Exec("INSERT INTO AttachVendorCompanyGlassPrice (VendorCompanyID, GlassItemID, GlassItemSizeID, Amount) VALUES (@p0, @p1, 1, 60), (@p0, @p2, 1, 5)", vendorID, item, mpd)
        Return (vendorID, item)
    End Function

    ''' <summary>
    ''' Two panels of item/size 1 at 100 with a discount of 10 each (90 + 10 + 90 = 190), and a call-out
    ''' charge of 2 x 25 (vendor 10): 240 quoted.
    ''' </summary>
    Private Shared Function QuoteRows(item As Integer) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("GlassItemID", GetType(Integer))
        dt.Columns.Add("GlassItemSizeID", GetType(Integer))
        dt.Columns.Add("GlassItemDesc", GetType(String))
        For Each c In {"ClientCompanyUnitPrice", "VendorUnitPrice", "Quantity", "Height", "Width", "MultiplePanelDiscount"}
            dt.Columns.Add(c, GetType(Decimal))
        Next
        dt.Rows.Add(item, 1, "Float 4mm", 100D, 50D, 1D, 600D, 900D, 10D)
        dt.Rows.Add(item, 1, "Float 4mm", 100D, 50D, 1D, 600D, 900D, 10D)
        ' The call-out row has no glass item, size or dimensions; its vendor price of 10 per unit
        ' is used as given, which gives 2 x 10 = 20 in the vendor cost.
        dt.Rows.Add(DBNull.Value, DBNull.Value, "Call out", 25D, 10D, 2D, DBNull.Value, DBNull.Value, DBNull.Value)
        Return dt
    End Function

    ''' <summary>
    ''' Each quote runs in its own unit of work, and Save must report success.
    ''' </summary>
    Private Shared Sub Quote(job As JobDetails, item As Integer, refDate As Date)
        Dim uow As New InvoiceJobUoW(job.JobID, User)
        uow.AddQuotation(QuoteRows(item), refDate)
        Assert.True(uow.Save())
    End Sub

    ''' <summary>
    ''' The unit of work is returned so callers can read ExcessAmount after Save.
    ''' </summary>
    Private Shared Function Invoice(job As JobDetails, vendorID As Integer) As InvoiceJobUoW
        Dim uow As New InvoiceJobUoW(job.JobID, User)
        uow.AddGenerateInvoice(TestJobs.Refs.ClientID, vendorID, JobRefs.StateID, RefDate)
        Assert.True(uow.Save())
        Return uow
    End Function

    Private Shared Function ArInvoices(job As JobDetails) As String()
        ' Template 5 rows are the glass invoices; each row reads description|amount|excess to two
        ' decimals.
        Return Rows("SELECT Description, printf('%.2f|%.2f', Amount, ExcessDeduction) FROM AttachARInvoice WHERE JobID = @p0 AND ReportTemplateID = 5 ORDER BY ID", job.EasyBuildID)
    End Function

    <Fact>
    Public Sub InvoiceJob_Quotation_LeavesOneAcceptedGlassQuoteAndTheReferenceDate()
        Dim job = TestJobs.CreateJob()
        Dim g = Glass()
        ' The first quotation is dated a day before RefDate.
        Quote(job, g.Item, RefDate.AddDays(-1))
        Quote(job, g.Item, RefDate)

        ' Single shows that the second quotation left exactly one header for the job.
        Dim header = Rows("SELECT ID, QuoteTypeID, Accepted, Description, printf('%.2f', JobAmount) FROM DALDEFENJobQuoteHeader WHERE JobID = @p0", job.JobID).Single.Split("|"c)
        Assert.Equal({"1", "True", "Glass Quotation", "240.00"}, header.Skip(1))
        ' Both panels carry client unit 100 with a discount of 10; the call-out row has 25 and no
        ' discount.
        Assert.Equal({$"{g.Item}|1|7|100.00|10.00", $"{g.Item}|1|7|100.00|10.00", "||7|25.00|0.00"},
                     Rows("SELECT GlassItemID, GlassItemSizeID, QuoteItemTypeID, printf('%.2f', ClientUnitAmount), printf('%.2f', ClientMultiplePanelDiscountAmount) FROM DALDEFENJobQuoteItem WHERE QuoteHeaderID = @p0 ORDER BY ID", header(0)))
        ' The job's reference date follows the later quotation, RefDate.
        Assert.Equal(RefDate, CDate(Col(job.JobID, "JREF_DateTime")))
    End Sub

    ' Invoicing with an excess already collected: two excess invoices (template 3) on the job's project.
    <Fact>
    Public Sub InvoiceJob_GenerateInvoice_CostsTheQuoteAndInvoicesNetOfTheCollectedExcess()
        Dim job = TestJobs.CreateJob()
        Dim g = Glass()
        Quote(job, g.Item, RefDate)
        ' Two earlier excess invoices, 80 and 20, sit on the job's EasyBuild project.
        DbFixture.Exec("INSERT INTO AttachARInvoice (JobID, ProjectID, ReportTemplateID, Amount) VALUES (@p0, @p1, 3, 80), (@p0, @p1, 3, 20)", job.EasyBuildID, job.EasyBuildNo)

        Dim uow = Invoice(job, g.Vendor)

        ' ExcessAmount is the sum of the collected excess invoices: 80 + 20 = 100.
        Assert.Equal(100D, uow.ExcessAmount)
        ' The first panel of a pair carries no deduction, the second one: 60 + 55 + 2 x 10 = 135.
        Assert.Equal({"60.00|5.00", "60.00|5.00", "10.00|0.00"}, Rows("SELECT printf('%.2f', i.VendorUnitAmount), printf('%.2f', i.VendorMultiplePanelDiscountAmount) FROM DALDEFENJobQuoteItem i JOIN DALDEFENJobQuoteHeader h ON h.ID = i.QuoteHeaderID WHERE h.JobID = @p0 ORDER BY i.ID", job.JobID))
        Assert.Equal(135D, CDec(DbFixture.Scalar("SELECT VendorCost FROM DALDEFENJobQuoteHeader WHERE JobID = @p0", job.JobID)))
        ' Amount is 240 − 100 = 140, with 100 recorded as the excess deduction.
        Assert.Equal({"Glass Works|140.00|100.00"}, ArInvoices(job))
        ' The single invoice item still carries the full quoted 240.
        Assert.Equal({"Glass Works|240.00"}, Rows("SELECT it.Description, printf('%.2f', it.Amount) FROM AttachARInvoiceItem it JOIN AttachARInvoice i ON i.ID = it.ARInvoiceID WHERE i.JobID = @p0 AND i.ReportTemplateID = 5", job.EasyBuildID))
        ' Matches (240 − 135) / 135 = 0.7778.
        Assert.Equal(0.7778D, CDec(DbFixture.Scalar("SELECT ExpectedMarkup FROM AttachJobDetailsBudget WHERE JobID = @p0", job.EasyBuildID)))
    End Sub

    ' Invoicing branches: no excess invoices falls back to the job's own excess, no excess at all posts a
    ' plain invoice; a missing quote or an unpriced glass item fails the whole Save.
    <Fact>
    Public Sub InvoiceJob_GenerateInvoice_ExcessFallbackPlainInvoiceAndFailures()
        Dim g = Glass()
        Dim info = TestJobs.NewJobInfo()
        ' The job carries its own excess of 50 and has no excess invoices.
        info.ExcessAmount = 50
        Dim withExcess = TestJobs.CreateJob(info:=info)
        Quote(withExcess, g.Item, RefDate)
        Assert.Equal(50D, Invoice(withExcess, g.Vendor).ExcessAmount)
        ' 240 − 50 = 190.
        Assert.Equal({"Glass Works|190.00|50.00"}, ArInvoices(withExcess))

        Dim plain = TestJobs.CreateJob()
        Quote(plain, g.Item, RefDate)
        Assert.Equal(0D, Invoice(plain, g.Vendor).ExcessAmount)
        ' With no excess anywhere, the full 240 is invoiced with 0 deducted.
        Assert.Equal({"Glass Works|240.00|0.00"}, ArInvoices(plain))

        ' No vendor cost (the glass priced at 0, no other charge): invoiced, the markup left as it was.
        Dim free = DbFixture.Insert("INSERT INTO AttachVendorCompany (Name) VALUES (@p0)", "Free glazier " & Tag())
        ' This vendor prices only the glass, at 0, with no multiples row.
        DbFixture.Exec("INSERT INTO AttachVendorCompanyGlassPrice (VendorCompanyID, GlassItemID, GlassItemSizeID, Amount) VALUES (@p0, @p1, 1, 0)", free, g.Item)
        Dim costless = TestJobs.CreateJob()
        Dim glassOnly = QuoteRows(g.Item)
        ' Dropping the call-out row leaves two panels only: 190 to the client and a vendor cost of
        ' 0.
        glassOnly.Rows.RemoveAt(2)
        Dim quoting As New InvoiceJobUoW(costless.JobID, User)
        quoting.AddQuotation(glassOnly, RefDate)
        Assert.True(quoting.Save())
        ' Captured before invoicing to show that invoicing leaves it as it was.
        Dim markup = DbFixture.Scalar("SELECT ExpectedMarkup FROM AttachJobDetailsBudget WHERE JobID = @p0", costless.EasyBuildID)
        Invoice(costless, free)
        Assert.Equal({"Glass Works|190.00|0.00"}, ArInvoices(costless))
        Assert.Equal(markup, DbFixture.Scalar("SELECT ExpectedMarkup FROM AttachJobDetailsBudget WHERE JobID = @p0", costless.EasyBuildID))

        Dim noQuote = TestJobs.CreateJob()
        ' Invoicing a job with no glass quote throws.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Invoice(noQuote, g.Vendor))
        Assert.Equal("No glass quote was present to use in creating invoices", ex.Message)
        ' The failure posts no glass invoice.
        Assert.Empty(ArInvoices(noQuote))

        ' Quotation and invoice in one Save: the unpriced item rolls the new quote back too.
        Dim unpriced = TestJobs.CreateJob()
        ' Captured to show that the failed Save does not move the reference date.
        Dim received = Col(unpriced.JobID, "JREF_DateTime")
        Dim other = DbFixture.Insert("INSERT INTO AttachGlassItem (Description, GlassItemTypeID) VALUES ('Unpriced', 1)")
        Dim uow As New InvoiceJobUoW(unpriced.JobID, User)
        uow.AddQuotation(QuoteRows(other), RefDate)
        ' Quotation and invoice are queued in the same unit of work.
        uow.AddGenerateInvoice(TestJobs.Refs.ClientID, g.Vendor, JobRefs.StateID, RefDate)
        ex = Assert.ThrowsAny(Of Exception)(Sub() uow.Save())
        ' The pricing error reaches the caller wrapped, as the InnerException of the thrown
        ' exception.
        Assert.Equal("Vendor prices have not been set up for all glass items quoted", ex.InnerException.Message)
        ' The quotation from the same Save is gone too.
        Assert.Equal(0, CInt(DbFixture.Scalar("SELECT COUNT(*) FROM DALDEFENJobQuoteHeader WHERE JobID = @p0", unpriced.JobID)))
        Assert.Equal(received, Col(unpriced.JobID, "JREF_DateTime"))
    End Sub

    <Fact>
    Public Sub InvoiceJob_InvoicedStatus_SetsInvoicedHereAndInEasyBuild()
        Dim job = TestJobs.CreateJob()
        Dim uow As New InvoiceJobUoW(job.JobID, User)
        uow.AddInvoicedStatus()
        Assert.True(uow.Save())

        Assert.Equal(CInt(JobStatus.Invoiced), CInt(Col(job.JobID, "Status")))
        ' IV_DateTime is set to the current time; two minutes allow for clock drift.
        Assert.True(Math.Abs((Now - CDate(Col(job.JobID, "IV_DateTime"))).TotalMinutes) < 2)
        Assert.Equal(CInt(EasyBuildJobStatus.Invoiced), EbStatus(job))
        ' Exactly one EasyBuild status row with StatusID 9 is written, and it is inserted by the
        ' EasyBuild user, not the local user.
        Assert.Equal(1, CInt(DbFixture.Scalar("SELECT COUNT(*) FROM AttachJobStatus WHERE JobID = @p0 AND StatusID = 9 AND InsertedByID = @p1", job.EasyBuildID, JobRefs.EasyBuildUserID)))
    End Sub

    <Fact>
    Public Sub InvoiceJob_WarrantyReport_AttachesThePdf()
        Dim job = TestJobs.CreateJob()
        Dim report = Pdf("warranty")
        Dim uow As New InvoiceJobUoW(job.JobID, User)
        uow.AddWarrantyReport(report)
        Assert.True(uow.Save())

        Dim doc = Rows("SELECT FileName, FileType, FileLength, AttachmentTypeID, InsertedByID FROM DALDEFENJobViewDoc WHERE JobViewID = @p0", job.JobID).Single
        ' The file name is Warranty_ followed by four digits, type .pdf, the stream's length,
        ' attachment type 8 and the acting user.
        Assert.Matches($"^Warranty_\d{{4}}\|\.pdf\|{report.Length}\|8\|{User}$", doc)
        ' The stored bytes match the stream exactly.
        Assert.Equal(report.ToArray, CType(DbFixture.Scalar("SELECT FileAttachment FROM DALDEFENJobViewDoc WHERE JobViewID = @p0", job.JobID), Byte()))
    End Sub

    <Fact>
    Public Sub InvoiceJob_SurveyResponses_StoresFlagsNoteAndAnswersUnderTheEasyBuildJob()
        Dim job = TestJobs.CreateJob()
        Dim surveyID = DbFixture.Insert("INSERT INTO Survey (SurveyTypeID, CompanyID, Name) VALUES (1, 66, @p0)", "Survey " & Tag())
        Dim q1 = DbFixture.Insert("INSERT INTO SurveyQuestion (SurveyID, Question, ListOrder) VALUES (@p0, 'Prompt?', 1)", surveyID)
        Dim q2 = DbFixture.Insert("INSERT INTO SurveyQuestion (SurveyID, Question, ListOrder) VALUES (@p0, 'Tidy?', 2)", surveyID)
        Dim answers As New DataTable
        answers.Columns.Add("SurveyID", GetType(Integer))
        ' ID holds the question ID; one row per answer.
        answers.Columns.Add("ID", GetType(Integer))
        answers.Columns.Add("Answer", GetType(Integer))
        answers.Rows.Add(surveyID, q1, 5)
        answers.Rows.Add(surveyID, q2, 3)

        Dim uow As New InvoiceJobUoW(job.JobID, User)
        ' Both flags are True: the customer was contacted and was willing.
        uow.AddSurveyResponses(True, True, answers)
        Assert.True(uow.Save())

        Assert.Equal("True|True", String.Join("|", Col(job.JobID, "ContactedAboutSurvey"), Col(job.JobID, "WillingToDoSurvey")))
        Assert.Equal({"Customer was contacted about doing a survey and was willing to participate"}, Notes(job.JobID, JobNoteTypes.General_Internal))
        Dim surveyJob = Rows("SELECT ID, SurveyID, InsertedByID FROM SurveyJob WHERE JobID = @p0", job.EasyBuildID).Single.Split("|"c)
        ' The SurveyJob row hangs off the EasyBuild job ID and is inserted by the EasyBuild user.
        Assert.Equal({CStr(surveyID), CStr(JobRefs.EasyBuildUserID)}, surveyJob.Skip(1))
        Assert.Equal({$"{q1}|5", $"{q2}|3"}, Rows("SELECT QuestionID, Answer FROM SurveyJobQuestionAnswer WHERE SurveyJobID = @p0 ORDER BY ID", surveyJob(0)))

        ' Not contacted: willingness is not stored, no survey rows.
        Dim other = TestJobs.CreateJob()
        uow = New InvoiceJobUoW(other.JobID, User)
        ' willing is passed as True but is dropped because contacted is False; an empty answers
        ' table is accepted.
        uow.AddSurveyResponses(False, True, New DataTable)
        Assert.True(uow.Save())
        ' WillingToDoSurvey reads empty, so nothing was stored for it.
        Assert.Equal("False|", String.Join("|", Col(other.JobID, "ContactedAboutSurvey"), Col(other.JobID, "WillingToDoSurvey")))
        Assert.Equal({"Customer could not be contacted about doing a survey"}, Notes(other.JobID, JobNoteTypes.General_Internal))
        Assert.Equal(0, CInt(DbFixture.Scalar("SELECT COUNT(*) FROM SurveyJob WHERE JobID = @p0", other.EasyBuildID)))
    End Sub

    ' ------------------------------------------------------------------------------ completion

    ' Saving tasks again replaces the earlier task and comment notes.
    <Fact>
    Public Sub JobCompletion_Tasks_ReplaceTheTaskAndCommentNotes()
        Dim job = TestJobs.CreateJob()
        Dim uow As New JobCompletionUoW(job.JobID, User)
        uow.AddTasks(New String() {"Isolated water"}, "First visit")
        Assert.True(uow.Save())
        uow = New JobCompletionUoW(job.JobID, User)
        uow.AddTasks(New String() {"Replaced pipe", "Tested"}, "All good")
        Assert.True(uow.Save())

        ' Only the second Save's comment remains.
        Assert.Equal({"All good"}, Notes(job.JobID, JobNoteTypes.Additional_Comments))
        ' The second Save's tasks replace the first, in the given order.
        Assert.Equal({"Replaced pipe", "Tested"}, Notes(job.JobID, JobNoteTypes.Task_Items))
    End Sub

    <Fact>
    Public Sub JobCompletion_Recommendations_RaiseARelatedScheduledWorksJobNeedingAQuoteDecision()
        Dim job = TestJobs.CreateJob()
        Dim uow As New JobCompletionUoW(job.JobID, User)
        uow.AddRecommendations(New String() {"Replace gutters", "Paint fence"})
        Assert.True(uow.Save())

        Assert.Equal({"Replace gutters", "Paint fence"}, Notes(job.JobID, JobNoteTypes.Recommendations))
        ' The new job is found through its relationship row of type 2 under the parent.
        Dim newID = CInt(DbFixture.Scalar("SELECT RelatedJobID FROM DALDEFENRelatedJobs WHERE ParentJobID = @p0 AND RelationshipTypeID = 2", job.JobID))
        Dim child As New JobDetails(newID)
        Assert.Equal("", child.Load())
        ' The child's number is the parent's with R appended.
        Assert.Equal(job.JobNo & "R", child.JobNo)
        Assert.Equal(2, child.workTypeID)
        Assert.Equal(JobStatus.QuoteNeededDecision, child.StatusID)
        Assert.EndsWith(",21", History(newID))
        Assert.Contains($"A new scheduled works job, {child.JobNo}, has been created for this job to manage the indicated recommendations", Notes(job.JobID, JobNoteTypes.Status_Change))
        ' The child's note names the parent and lists each recommendation followed by a CRLF.
        Assert.Contains($"Job {job.JobNo} recommendations: Replace gutters" & vbCrLf & "Paint fence" & vbCrLf, Notes(newID, JobNoteTypes.Status_Change))
    End Sub

    <Fact>
    Public Sub JobCompletion_CompletedStatus_CompletesWithTheCodeHereAndInEasyBuild()
        Dim job = TestJobs.CreateJob()
        Dim uow As New JobCompletionUoW(job.JobID, User)
        uow.AddCompletedStatus("REPAIRED")
        Assert.True(uow.Save())

        ' Status and completion code are written together.
        Assert.Equal("2|REPAIRED", String.Join("|", Col(job.JobID, "Status"), Col(job.JobID, "JC_Code")))
        Assert.True(Math.Abs((Now - CDate(Col(job.JobID, "JC_DateTime"))).TotalMinutes) < 2)
        Assert.Equal(CInt(EasyBuildJobStatus.Completed), EbStatus(job))
        ' EasyBuild's practical completion date is set to today.
        Assert.Equal(Today, CDate(DbFixture.Scalar("SELECT PracticalCompletionDate FROM AttachJobDetailsImportantDates WHERE JobID = @p0", job.EasyBuildID)))
    End Sub

    ' ------------------------------------------------------------------------------ scheduled works

    Private Shared Function Scheduled(Optional vendorID As Integer = 0) As JobDetails
        ' NewJobInfo(2) gives the scheduled-works job info.
        Dim info = TestJobs.NewJobInfo(2)
        ' A vendor is attached only when an ID is given.
        If vendorID <> 0 Then info.Vendor = New JobVendor(0) With {.VendorID = vendorID}
        Return TestJobs.CreateJob(info:=info)
    End Function

    Private Shared Function Sched(jobID As Integer, columns As String) As String
        ' The column list is spliced into the SQL, and Single requires exactly one scheduled row
        ' for the job.
        Return Rows("SELECT " & columns & " FROM DALDEFENJobViewScheduled WHERE JobID = @p0", jobID).Single
    End Function

    <Fact>
    Public Sub AwaitQuote_ChangesJobTypeLogsTheRequestAndAwaitsTheQuote()
        Dim job = Scheduled()
        Dim code = "JT" & Tag()
        ' The new job type sits in the reference group under company 66.
        Dim typeID = DbFixture.Insert("INSERT INTO AttachMenuDALDEFENJobType (Code, Description, JobTypeGroupID, CompanyID) VALUES (@p0, 'Roofing', @p1, 66)", code, TestJobs.Refs.GroupID)

        ' "sam" is the name written into the notes.
        Dim uow As New ScheduleJobAwaitQuoteUoW(job.JobID, User, "sam")
        uow.JobType(typeID, code)
        uow.EmailQuoteRequest("Quote please", "vendor@example.com", "Please quote.", "office@example.com")
        uow.UpdateStatus()
        Assert.True(uow.Save())

        ' The job type ID and code change together, and the address stays as created.
        Assert.Equal($"{typeID}|{code}|12 High St", String.Join("|", Col(job.JobID, "JobTypeID"), Col(job.JobID, "JobType"), Col(job.JobID, "Address")))
        ' The note names the old code from TestJobs.Refs and the new one.
        Assert.Equal({$"sam changed job type from {TestJobs.Refs.JobTypeCode} to {code}."}, Notes(job.JobID, JobNoteTypes.Data_Change))
        ' The email note lists From, To and Subject, a blank line, then the body, and ends with a
        ' line break.
        Assert.Equal({String.Join(Environment.NewLine, "From: office@example.com", "To: vendor@example.com", "Subject: Quote please", "", "Email Body: Please quote.", "")},
                     Notes(job.JobID, JobNoteTypes.Email_Sent))
        Assert.Equal(CInt(JobStatus.AwaitingQuote), CInt(Col(job.JobID, "Status")))
        Assert.EndsWith(",6", History(job.JobID))
    End Sub

    <Fact>
    Public Sub ReceiveQuote_StoresTheVendorQuoteTextAndRecordsReceived()
        Dim job = Scheduled()
        ' 1990 + 13 = 2003 characters.
        Dim text = New String("q"c, 1990) & "0123456789ABC"
        Dim uow As New ScheduleJobReceiveQuoteUoW(job.JobID, User, "sam")
        uow.AddQuoteText(text)
        uow.AddStatus()
        Assert.True(uow.Save())

        ' Only the first 2000 characters are kept, which drops "ABC".
        Assert.Equal(text.Substring(0, 2000), Sched(job.JobID, "VendorQuoteText"))
        Assert.Equal(CInt(JobStatus.ReceivedQuote), CInt(Col(job.JobID, "Status")))
        Assert.EndsWith(",7", History(job.JobID))
    End Sub

    <Fact>
    Public Sub ProvideQuote_StoresScopePricesInclusionsSetPricesAndTheQuoteWithItsPdf()
        Dim t = Tag()
        Dim r = TestJobs.Refs
        Dim vendorID = DbFixture.Insert("INSERT INTO AttachVendorCompany (Name) VALUES (@p0)", "Builder " & t)
        ' This vendor's hourly rates for the client are 70, 95 and 120.
        DbFixture.Exec("INSERT INTO DALDEFENVendorClientPrice (VendorID, ClientID, InHoursPrice, OutHoursPrice, PublicHolidayPrice, InHoursHourlyRate, OutHoursHourlyRate, PublicHolidayHourlyRate) VALUES (@p0, @p1, 0, 0, 0, 70, 95, 120)", vendorID, r.ClientID)
        ' The acting user's hourly rate of 80 becomes the admin rate on the quote.
        Dim admin = DbFixture.Insert("INSERT INTO DALDEFENUsers (UserID, FirstName, LastName, HourlyRate) VALUES (@p0, 'Ada', 'Admin', 80)", "ada" & t)
        Dim incl = Enumerable.Range(1, 3).Select(Function(i) DbFixture.Insert("INSERT INTO DALDEFENQuoteInclusion (ItemDescription, Type, Status) VALUES (@p0, 'Note', 1)", $"Inclusion {i} {t}")).ToArray
        Dim p1 = DbFixture.Insert("INSERT INTO DALDEFENSetPriceProduct (ItemDescription, Price, Cost, Status) VALUES (@p0, 100, 60, 1)", "Downpipe " & t)
        Dim p2 = DbFixture.Insert("INSERT INTO DALDEFENSetPriceProduct (ItemDescription, Price, Cost, Status) VALUES (@p0, 50, 30, 1)", "Bracket " & t)
        Dim job = Scheduled(vendorID)
        ' Only the third inclusion is attached beforehand.
        DbFixture.Exec("INSERT INTO DALDEFENJobViewScheduledInclusion (JobID, InclusionID) VALUES (@p0, @p1)", job.JobID, incl(2))
        ' Both set-price products are attached with quantity 1.
        DbFixture.Exec("INSERT INTO DALDEFENJobViewScheduledSetPrice (JobID, SetPriceProductID, Quantity) VALUES (@p0, @p1, 1), (@p0, @p2, 1)", job.JobID, p1, p2)

        Dim uow As New ScheduledJobProvideQuoteUoW(job.JobID, admin, "ada")
        ' Scope type 1, emergency 2, the scope text and 1.5 admin hours.
        uow.AddScopeType(1, 2, "Replace gutters", 1.5D)
        ' The first two inclusions are selected, so the third is detached.
        uow.AddSoWNotes(New List(Of Integer) From {incl(0), incl(1)})
        ' Only p1 is kept, at quantity 2, so p2 is removed.
        uow.AddSetPrice(New Dictionary(Of Integer, Integer) From {{p1, 2}})
        uow.AddQuotedPrice(500D, 0.2D)
        uow.AddTimeAndMaterials(90D, 0.15D, r.ClientID)
        uow.AddCustomerEmail("Your quote", "Attached.", "ann@example.com", "office@example.com", "Quote.pdf")
        Dim quotePdf = Pdf("quote")
        uow.AddQuote(quotePdf, "Quote.pdf")
        uow.AddStatus()
        Assert.True(uow.Save())

        ' The admin rate of 80 comes from the user's HourlyRate.
        Assert.Equal($"1|2|Replace gutters|1.50|80.00|{admin}|500.00|0.2000|90.00|0.1500|True",
                     Sched(job.JobID, "ScopeTypeID, EmergencyID, ScopeOfWork, printf('%.2f', AdminHours), printf('%.2f', AdminRate), AdminUser, printf('%.2f', QuotePrice), printf('%.4f', QuoteMarkup), printf('%.2f', HourlyRate), printf('%.4f', MaterialsMarkup), QuoteAttached"))
        Assert.Equal({CStr(incl(0)), CStr(incl(1))}, Rows("SELECT InclusionID FROM DALDEFENJobViewScheduledInclusion WHERE JobID = @p0 ORDER BY InclusionID", job.JobID))
        ' Only the removal leaves a data-change note; the two added inclusions leave none.
        Assert.Equal({$"ada removed the note inclusion: ""Inclusion 3 {t}"""}, Notes(job.JobID, JobNoteTypes.Data_Change))
        Assert.Equal({$"{p1}|2"}, Rows("SELECT SetPriceProductID, Quantity FROM DALDEFENJobViewScheduledSetPrice WHERE JobID = @p0", job.JobID))

        ' Admin 1.5 x 80, contractor 500 + 20%, labour and materials placeholders, 2 downpipes.
        Dim header = Rows("SELECT ID, IFNULL(QuoteTypeID, 'NULL'), Accepted, printf('%.2f|%.2f', JobAmount, VendorCost), Description FROM DALDEFENJobQuoteHeader WHERE JobID = @p0", job.JobID).Single.Split("|"c)
        ' JobAmount 120 + 600 + 0 + 0 + 200 = 920; VendorCost 120 + 500 + 0 + 0 + 120 = 740; the
        ' header has no quote type and is not accepted.
        Assert.Equal({"NULL", "False", "920.00", "740.00"}, header.Skip(1).Take(4))
        Assert.StartsWith("Scheduled Works Job - ", header(5))
        ' 600 is 500 plus 20%; the placeholder shows the job hourly rate of 90 against the
        ' vendor's in-hours rate of 70 at quantity 0; the downpipes are 2 x 100 client and 2 x 60
        ' cost.
        Assert.Equal({"6|Job Administration|80.00|80.00|1.50", "5|Contractor Quote|600.00|500.00|1.00", "2|Placeholder|90.00|70.00|0.00", "3|PlaceHolder|0.00|0.00|0.00", $"4|Downpipe {t}|100.00|60.00|2.00"},
                     Rows("SELECT QuoteItemTypeID, Description, printf('%.2f|%.2f|%.2f', ClientUnitAmount, VendorUnitAmount, Quantity) FROM DALDEFENJobQuoteItem WHERE QuoteHeaderID = @p0 ORDER BY ID", header(0)))
        ' The file name loses its extension, which goes into FileType; attachment type 3, inserted
        ' by the admin.
        Assert.Equal({$"Quote|.pdf|3|{admin}"}, Rows("SELECT FileName, FileType, AttachmentTypeID, InsertedByID FROM DALDEFENJobViewDoc WHERE JobViewID = @p0", job.JobID))
        Assert.Equal(quotePdf.ToArray, CType(DbFixture.Scalar("SELECT FileAttachment FROM DALDEFENJobViewDoc WHERE JobViewID = @p0", job.JobID), Byte()))
        ' The sent email note names the attachment.
        Assert.Contains("Attachment: Quote.pdf", Notes(job.JobID, JobNoteTypes.Email_Sent).Single)
        Assert.Equal(CInt(JobStatus.ProvidedQuote), CInt(Col(job.JobID, "Status")))
        Assert.EndsWith(",8", History(job.JobID))
    End Sub

    ' Scope rule: without a recovery hourly rate the scope step stops the Save before any write.
    <Fact>
    Public Sub ProvideQuote_UserWithoutHourlyRate_WritesNothing()
        Dim job = Scheduled()
        Dim uow As New ScheduledJobProvideQuoteUoW(job.JobID, User, "sam")
        uow.AddScopeType(1, 2, "Replace gutters", 1D)
        uow.AddStatus()
        Assert.Throws(Of DataException)(Sub() uow.Save())
        ' Both scope columns are still empty, so nothing reached the scheduled row.
        Assert.Equal("|", Sched(job.JobID, "ScopeTypeID, ScopeOfWork"))
        ' The queued status change did not happen either.
        Assert.Equal(CInt(JobStatus.Registered), CInt(Col(job.JobID, "Status")))
    End Sub

    Private Shared Function Timeslot(fromHour As Integer, toHour As Integer) As Integer
        ' Start and end are stored as TimeSpan ticks.
        Return DbFixture.Insert("INSERT INTO DALDEFENTimeslot (StartTime, EndTime, Status) VALUES (@p0, @p1, 1)", TimeSpan.FromHours(fromHour).Ticks, TimeSpan.FromHours(toHour).Ticks)
    End Function

    <Fact>
    Public Sub Schedule_ApprovesTheQuoteBooksTheAppointmentAttachesTheScopeAndSchedules()
        Dim job = Scheduled()
        Dim quote As New QH(job.JobID, Nothing, "Works " & Tag(), 920D, 740D, 35D, User, New List(Of QI) From {New QI("Contractor Quote", 600D, 500D, 1D, QuoteItemType.ContractorQuotedPrice, User)})
        ' Saving the quote fills QuoteHeaderID, which approval uses below.
        Assert.Equal("", quote.Save())
        Dim slot = Timeslot(8, 12)
        Dim appointment = #4/14/2031#
        Dim scope = Pdf("scope")

        Dim uow As New ScheduledJobScheduleUoW(job.JobID, User, "sam")
        uow.AddQuoteApproval(quote.QuoteHeaderID)
        uow.AddAppointment(appointment, slot)
        uow.AddPaymentType(2)
        uow.AddEmail("See you then.", "Booked", "ann@example.com", "office@example.com", "")
        uow.AddStatus()
        uow.AddScope(scope, "Scope.pdf")
        ' Approval, appointment, payment type, email, status and scope are all applied by one
        ' Save.
        Assert.True(uow.Save())

        Assert.True(CBool(DbFixture.Scalar("SELECT Accepted FROM DALDEFENJobQuoteHeader WHERE ID = @p0", quote.QuoteHeaderID)))
        ' Approval copies the quote's amounts into the job: 920 job amount, 35 material spend and
        ' 740 vendor price.
        Assert.Equal("920.00|35.00|740.00", Rows("SELECT printf('%.2f|%.2f|%.2f', JobAmount, MaterialSpend, VendorPrice) FROM DALDEFENJobView WHERE ID = @p0", job.JobID).Single)
        ' Approval writes exactly one price-change note.
        Assert.Single(Notes(job.JobID, JobNoteTypes.Price_Change))
        Assert.Equal($"{appointment}|{slot}|2|True", Sched(job.JobID, "AppointmentDate, AppointmentTimeslotID, PaymentTypeID, ScopeAttached"))
        ' Attachment type 4 marks the scope document.
        Assert.Equal({$"Scope|.pdf|4"}, Rows("SELECT FileName, FileType, AttachmentTypeID FROM DALDEFENJobViewDoc WHERE JobViewID = @p0", job.JobID))
        Assert.Equal(scope.ToArray, CType(DbFixture.Scalar("SELECT FileAttachment FROM DALDEFENJobViewDoc WHERE JobViewID = @p0", job.JobID), Byte()))
        Assert.StartsWith(String.Join(Environment.NewLine, "From: office@example.com", "To: ann@example.com", "Subject: Booked", "", "Email Body: See you then."), Notes(job.JobID, JobNoteTypes.Email_Sent).Single)
        Assert.Equal(CInt(JobStatus.Scheduled), CInt(Col(job.JobID, "Status")))
        Assert.EndsWith(",9", History(job.JobID))
        ' The EasyBuild job moves to WIP.
        Assert.Equal(CInt(EasyBuildJobStatus.WIP), EbStatus(job))
    End Sub

    ' Schedule rules: a quote already approved stops the Save; a new appointment leaves a change note;
    ' a scope alone marks the scope attached; an emergency job moves to scheduled works.
    <Fact>
    Public Sub Schedule_RepeatApprovalAppointmentChangeScopeAloneAndWorkTypeChange()
        Dim job = Scheduled()
        ' A quote with no items is enough for approval.
        Dim quote As New QH(job.JobID, Nothing, "Works " & Tag(), 100D, 60D, 0D, User, New List(Of QI))
        Assert.Equal("", quote.Save())
        Dim early = Timeslot(7, 9), late = Timeslot(13, 17)
        Dim uow As New ScheduledJobScheduleUoW(job.JobID, User, "sam")
        uow.AddQuoteApproval(quote.QuoteHeaderID)
        uow.AddAppointment(#4/14/2031#, early)
        Assert.True(uow.Save())

        uow = New ScheduledJobScheduleUoW(job.JobID, User, "sam")
        uow.AddQuoteApproval(quote.QuoteHeaderID)
        uow.AddStatus()
        ' Approving an already accepted quote makes Save return False, and the queued status
        ' change is not applied.
        Assert.False(uow.Save())
        ' The job amount is unchanged at 100.
        Assert.Equal("100.00", Rows("SELECT printf('%.2f', JobAmount) FROM DALDEFENJobView WHERE ID = @p0", job.JobID).Single)
        Assert.Equal(CInt(JobStatus.Registered), CInt(Col(job.JobID, "Status")))

        uow = New ScheduledJobScheduleUoW(job.JobID, User, "sam")
        uow.AddAppointment(#4/16/2031#, late)
        Assert.True(uow.Save())
        Dim note = Notes(job.JobID, JobNoteTypes.Data_Change).Single
        ' Both dates in the note use the "dddd d MMMM yyyy" format.
        Assert.StartsWith("sam changed Appointment from " & #4/14/2031#.ToString("dddd d MMMM yyyy"), note)
        Assert.Contains(" to " & #4/16/2031#.ToString("dddd d MMMM yyyy"), note)
        ' The appointment date and timeslot are both replaced.
        Assert.Equal($"{#4/16/2031#}|{late}", Sched(job.JobID, "AppointmentDate, AppointmentTimeslotID"))

        uow = New ScheduledJobScheduleUoW(job.JobID, User, "sam")
        uow.AddScope(Pdf("scope"), "Scope.pdf")
        Assert.True(uow.Save())
        ' A scope-only Save still sets ScopeAttached.
        Assert.Equal("True", Sched(job.JobID, "ScopeAttached"))

        ' Default CreateJob makes an emergency job with no scheduled row.
        Dim emergency = TestJobs.CreateJob()
        uow = New ScheduledJobScheduleUoW(emergency.JobID, User, "sam")
        uow.AddChangeJobToScheduledWorkType()
        Assert.True(uow.Save())
        Assert.Equal(2, CInt(Col(emergency.JobID, "WorkTypeID")))
        ' The work type change also creates the job's scheduled row, exactly one.
        Assert.Equal(1, CInt(DbFixture.Scalar("SELECT COUNT(*) FROM DALDEFENJobViewScheduled WHERE JobID = @p0", emergency.JobID)))
    End Sub

    <Fact>
    Public Sub UpdateNotes_AttachesTheSelectedInclusionsAndDetachesTheRest()
        Dim t = Tag()
        Dim incl = Enumerable.Range(1, 3).Select(Function(i) DbFixture.Insert("INSERT INTO DALDEFENQuoteInclusion (ItemDescription, Type, Status) VALUES (@p0, 'Note', 1)", $"Inclusion {i} {t}")).ToArray
        Dim job = Scheduled()
        ' The first two inclusions are attached beforehand.
        DbFixture.Exec("INSERT INTO DALDEFENJobViewScheduledInclusion (JobID, InclusionID) VALUES (@p0, @p1), (@p0, @p2)", job.JobID, incl(0), incl(1))

        ' Selecting the second and third inclusions detaches the first and attaches the third.
        Assert.True(New UpdateNotesUoW(job.JobID, User, "sam").Save(New List(Of Integer) From {incl(1), incl(2)}))

        Assert.Equal({CStr(incl(1)), CStr(incl(2))}, Rows("SELECT InclusionID FROM DALDEFENJobViewScheduledInclusion WHERE JobID = @p0 ORDER BY InclusionID", job.JobID))
        ' The newly attached inclusion records the acting user.
        Assert.Equal(User, CInt(DbFixture.Scalar("SELECT InsertedByID FROM DALDEFENJobViewScheduledInclusion WHERE JobID = @p0 AND InclusionID = @p1", job.JobID, incl(2))))
    End Sub
End Class
