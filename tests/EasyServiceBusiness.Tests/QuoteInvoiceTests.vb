Imports System.Data.SqlClient
Imports EasyServiceBusiness.Enums
Imports EasyServiceBusiness.JobData
Imports QH = EasyServiceBusiness.JobData.JobQuote.QuoteHeader
Imports QI = EasyServiceBusiness.JobData.JobQuote.QuoteItem

' Quotes, invoices, scheduled-works details, glass pricing. The Friend
' save members of the scheduled-works classes are reached as a derived class reaches them.
<Collection("Db")>
Public Class QuoteInvoiceTests
    ''' <summary>
    ''' xUnit hands in the shared fixture of the "Db" collection. Taking it as a parameter makes the
    ''' fixture exist before any test here runs, and tests in one collection do not run in parallel
    ''' with each other.
    ''' </summary>
    Public Sub New(fx As DbFixture)
    End Sub

    ''' <summary>
    ''' Returns the job's figures in the order JobAmount, MaterialSpend, VendorPrice, so index 1 is
    ''' materials and index 2 is vendor price. NewQuote takes job amount, vendor, materials, so the
    ''' integration test has to cross the two orders over.
    ''' </summary>
    Private Shared Function Prices(jobID As Integer) As Decimal()
        Dim p As New JobPricing(jobID)
        p.Load()
        Dim v As New JobVendor(jobID)
        ' JobVendor.Load reports failure as a message, so a non-empty result fails the test here
        ' instead of comparing unloaded figures.
        Assert.Equal("", v.Load())
        Return {p.JobAmount, p.MaterialSpend, v.VendorPrice}
    End Function

    ''' <summary>
    ''' Saves the header and all its lines in one call and fails the test on any save message, so
    ''' callers can use QuoteHeaderID straight away.
    ''' </summary>
    Private Shared Function NewQuote(jobID As Integer, typeID As Integer?, jobAmount As Decimal, vendor As Decimal, materials As Decimal, ParamArray items() As QI) As QH
        Dim h As New QH(jobID, typeID, "Quote " & Tag(), jobAmount, vendor, materials, TestJobs.Refs.UserID, items.ToList())
        Assert.Equal("", h.Save())
        Return h
    End Function

    ''' <summary>
    ''' The enum name doubles as the line description, which is why the Labour line later loads back
    ''' as "Labour". Client 10 and vendor 5 per unit apply unless given, and lines left on these
    ''' defaults still show vendor 5 after a re-cost of other headers.
    ''' </summary>
    Private Shared Function Item(type As QuoteItemType, qty As Decimal, Optional client As Decimal = 10D, Optional vendor As Decimal = 5D) As QI
        Return New QI(type.ToString, client, vendor, qty, type, TestJobs.Refs.UserID)
    End Function

    ' ----------------------------------------------------------------------------------
    <Fact>
    Public Sub JobQuote_SavesLoadsAndReportsAdditionalWork()
        ' A fresh job has no quote detail row.
        Dim id = TestJobs.CreateJob().JobID
        ' details starts as "x" so the next asserts prove IsAdditionalWorkRequired writes it back
        ' as "" even when it returns False.
        Dim details As String = "x"
        Assert.False(JobQuote.IsAdditionalWorkRequired(id, details))
        Assert.Equal("", details)

        ' A quote flag of 1 with text is what makes IsAdditionalWorkRequired return True and hand
        ' back that text.
        Assert.Equal("", New JobQuote(id, 1, "Replace the hot water unit", "tester").Save())
        Dim q As New JobQuote(id)
        Assert.Equal("", q.Load())
        Assert.Equal(1, q.Quote)
        Assert.Equal("Replace the hot water unit", q.QuoteDetails)
        Assert.True(JobQuote.IsAdditionalWorkRequired(id, details))
        Assert.Equal("Replace the hot water unit", details)

        ' Saving again replaces the one detail row; empty details are stored as NULL.
        Assert.Equal("", New JobQuote(id, 0, "", "tester").Save())
        ' Loading after the second save shows flag 0 and empty text, and the count below proves
        ' the row was replaced rather than a second one appended.
        q = New JobQuote(id)
        q.Load()
        Assert.Equal(0, q.Quote)
        Assert.Equal("", q.QuoteDetails)
        Assert.False(JobQuote.IsAdditionalWorkRequired(id, details))
        Assert.Equal(1, CInt(DbFixture.Scalar("SELECT COUNT(*) FROM DALDEFENJobQuoteDetail WHERE JobViewID = @p0", id)))
    End Sub

    ' ----------------------------------------------------------------------------------
    <Fact>
    Public Sub QuoteHeader_SavesWithLinesThenLoadsAndLists()
        Dim id = TestJobs.CreateJob().JobID
        ' The extra arguments line up with the glass columns checked later: item 501, size 7,
        ' height 900, width 600, discount 10, vendor discount 4.
        Dim glass As New QI("Clear float 4mm", 120D, 80D, 2D, QuoteItemType.GlassQuotedPrice, TestJobs.Refs.UserID, 501, 7, 900D, 600D, 10D, 4D)
        ' h has no type ID (Nothing), so the type-1 filters further down pick out only g.
        Dim h = NewQuote(id, Nothing, 300D, 150D, 40D, Item(QuoteItemType.OriginalCallout, 1D), Item(QuoteItemType.Labour, 3D, 55D, 25D), glass)
        Assert.True(h.QuoteHeaderID > 0)
        ' g is typed 1 and has zero height, width and discount but a vendor discount of 3, which
        ' is used to show zero values coming back as NULL.
        Dim g = NewQuote(id, 1, 50D, 20D, 0D, New QI("Mirror", 50D, 20D, 1D, QuoteItemType.GlassQuotedPrice, TestJobs.Refs.UserID, 502, 8, 0D, 0D, 0D, 3D))

        Dim loaded As New QH(id, h.QuoteHeaderID)
        loaded.Load()
        Assert.Equal(h.Description, loaded.Description)
        Assert.False(loaded.Accepted)
        ' Load exposes the figures as JobAmount, Materials, VendorCost, matching constructor
        ' values 300, 40 and 150.
        Assert.Equal({300D, 40D, 150D}, {loaded.JobAmount, loaded.Materials, loaded.VendorCost})

        ' False lists headers not yet accepted; the rows come back in save order, h then g.
        Dim open = QH.GetQuoteHeadersDT(id, False)
        Assert.Equal({h.QuoteHeaderID, g.QuoteHeaderID}, open.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ID"))).ToArray())
        Assert.Equal(id, CInt(open.Rows(0)("JobID")))
        ' Nothing has been accepted yet, so the accepted list is empty.
        Assert.Equal(0, QH.GetQuoteHeadersDT(id, True).Rows.Count)
        ' The third argument filters by type ID, so only g (type 1) is returned.
        Assert.Equal(g.QuoteHeaderID, CInt(QH.GetQuoteHeadersDT(id, False, 1).Rows.Cast(Of DataRow).Single()("ID")))
        ' Drop-down items carry the header ID as a string in Value and the description in Text.
        Dim ddl = QH.GetQuoteHeadersForDDL(id, Nothing)
        Assert.Equal({CStr(h.QuoteHeaderID), CStr(g.QuoteHeaderID)}, ddl.Select(Function(x) x.Value).ToArray())
        Assert.Equal(h.Description, ddl(0).Text)

        Dim lines = QI.GetQuoteItemsDT(h.QuoteHeaderID)
        ' Lines come back in insert order, so the type IDs 1, 2, 7 belong to OriginalCallout,
        ' Labour and GlassQuotedPrice as passed to NewQuote.
        Assert.Equal({1, 2, 7}, lines.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("QuoteItemTypeID"))).ToArray())
        ' Rows(1) is the Labour line, which was given a client amount of 55.
        Dim line As New QI(CInt(lines.Rows(1)("ID")))
        line.Load()
        Assert.Equal({"Labour", "55"}, {line.Description, line.ClientAmount.ToString("0.##")})
        Assert.Equal(h.QuoteHeaderID, line.QuoteHeaderID)

        ' Four rows: three lines from h plus one from g. The type-1 filter leaves only g's line.
        Dim byJob = QI.GetQuoteItemsByJobDT(id, False)
        Assert.Equal(4, byJob.Rows.Count)
        Assert.Equal(1, QI.GetQuoteItemsByJobDT(id, False, 1).Rows.Count)
        ' Only glass-priced lines are listed: one from each header, with h's first.
        Dim glassRows = QI.GetGlassQuoteItemsByJobDT(id, False)
        Assert.Equal(2, glassRows.Rows.Count)
        Dim gr = glassRows.Rows(0)
        Assert.Equal({"Clear float 4mm", "501", "7", "900", "600", "10", "4"},
                     {CStr(gr("GlassItemDesc")), CStr(gr("GlassItemID")), CStr(gr("GlassItemSizeID")), CDec(gr("Height")).ToString("0"),
                      CDec(gr("Width")).ToString("0"), CDec(gr("MultiplePanelDiscount")).ToString("0"), CDec(gr("VendorMultiplePanelDiscount")).ToString("0")})
        ' Zero glass values are stored as NULL; a vendor discount stands on its own.
        Assert.True(IsDBNull(glassRows.Rows(1)("Height")) AndAlso IsDBNull(glassRows.Rows(1)("MultiplePanelDiscount")))
        Assert.Equal(3D, CDec(glassRows.Rows(1)("VendorMultiplePanelDiscount")))
    End Sub

    ' A line that fails rolls the header back too.
    <Fact>
    Public Sub QuoteHeader_Save_IsAllOrNothing()
        ' The Nothing entry makes the header save fail. The counts afterwards show that neither
        ' the header nor the valid Labour line stayed in the tables.
        Dim id = TestJobs.CreateJob().JobID
        Dim items As New List(Of QI) From {Item(QuoteItemType.Labour, 1D), Nothing}
        Dim h As New QH(id, Nothing, "Broken", 1D, 1D, 1D, TestJobs.Refs.UserID, items)
        Assert.StartsWith("Error saving Job Quote", h.Save())
        Assert.Equal(0, CInt(DbFixture.Scalar("SELECT COUNT(*) FROM DALDEFENJobQuoteHeader WHERE JobID = @p0", id)))
        ' This checks by whatever QuoteHeaderID h holds after the failure; the zero count holds
        ' whether or not an ID was assigned.
        Assert.Equal(0, CInt(DbFixture.Scalar("SELECT COUNT(*) FROM DALDEFENJobQuoteItem WHERE QuoteHeaderID = @p0", h.QuoteHeaderID)))
    End Sub

    ' ----------------------------------------------------------------------------------
    <Fact>
    Public Sub IntegrateQuote_AddsOnceThenRevertsWithNotes()
        Dim id = TestJobs.CreateJob().JobID
        Dim r = TestJobs.Refs
        Dim h = NewQuote(id, Nothing, 120D, 80D, 30D, Item(QuoteItemType.Labour, 1D))
        ' Baseline figures. The quote's amounts are checked as deltas on top of these, so the
        ' job's starting prices do not matter.
        Dim before = Prices(id)

        ' Add mode adds the quote to the job: JobAmount + 120, MaterialSpend + 30, VendorPrice +
        ' 80. For example, starting from {a, m, v} the figures become {a+120, m+30, v+80}.
        Assert.True(QH.IntegrateQuoteInToJobPrices(id, h.QuoteHeaderID, r.UserName, r.UserID, QuoteIntegrationMode.Add))
        Assert.Equal({before(0) + 120D, before(1) + 30D, before(2) + 80D}, Prices(id))
        ' Each integration writes two notes, prices first and costs second; ordering by ID keeps
        ' that sequence.
        Dim notes = DbFixture.Table("SELECT Notes, NoteTypeID FROM DALDEFENJobViewNote WHERE JobViewID = @p0 AND NoteTypeID IN (2, 8) ORDER BY ID", id)
        Assert.Equal(2, notes.Rows.Count)
        Assert.StartsWith("Job prices changed due to acceptance of quote.", CStr(notes.Rows(0)("Notes")))
        Assert.StartsWith("Job costs changed due to acceptance of quote.", CStr(notes.Rows(1)("Notes")))
        Assert.Equal(8, CInt(notes.Rows(1)("NoteTypeID")))

        ' Acceptance is recorded by this separate call. Once it is set, a second Add is refused
        ' and the prices stay as they were.
        QH.UpdateQuoteAccepted(h.QuoteHeaderID, True)
        Dim loaded As New QH(id, h.QuoteHeaderID)
        loaded.Load()
        Assert.True(loaded.Accepted)
        Assert.Equal(h.QuoteHeaderID, CInt(QH.GetQuoteHeadersDT(id, True).Rows(0)("ID")))
        ' Already accepted: adding again changes nothing.
        Assert.False(QH.IntegrateQuoteInToJobPrices(id, h.QuoteHeaderID, r.UserName, r.UserID, QuoteIntegrationMode.Add))
        Assert.Equal(before(0) + 120D, Prices(id)(0))

        ' Revert with the extra True subtracts the same amounts, restoring the baseline exactly,
        ' and the price note then names a manual override.
        Assert.True(QH.IntegrateQuoteInToJobPrices(id, h.QuoteHeaderID, r.UserName, r.UserID, QuoteIntegrationMode.Revert, True))
        Assert.Equal(before, Prices(id))
        Assert.StartsWith("Job prices changed due to rejection of quote via manual override.",
                          CStr(DbFixture.Scalar("SELECT Notes FROM DALDEFENJobViewNote WHERE JobViewID = @p0 AND NoteTypeID = 2 ORDER BY ID DESC", id)))
        ' The connection-and-transaction overload clears the flag inside InTx; the header then
        ' drops out of the accepted list.
        InTx(Sub(cn, tr) QH.UpdateQuoteAccepted(h.QuoteHeaderID, False, cn, tr))
        Assert.Equal(0, QH.GetQuoteHeadersDT(id, True).Rows.Count)
        ' Not accepted: nothing to revert.
        Assert.False(QH.IntegrateQuoteInToJobPrices(id, h.QuoteHeaderID, r.UserName, r.UserID, QuoteIntegrationMode.Revert))
    End Sub

    ' ----------------------------------------------------------------------------------
    <Fact>
    Public Sub UpdateVendorCosts_RecostsAcceptedLinesPerHeader()
        Dim id = TestJobs.CreateJob().JobID
        ' a: call-out ×1, labour ×3 and materials ×2 at vendor 7. b: admin ×2. c: labour ×4 with
        ' header vendor cost 9. Only a and b get accepted.
        Dim a = NewQuote(id, Nothing, 1D, 0D, 0D, Item(QuoteItemType.OriginalCallout, 1D), Item(QuoteItemType.Labour, 3D), Item(QuoteItemType.Materials, 2D, 10D, 7D))
        Dim b = NewQuote(id, Nothing, 1D, 0D, 0D, Item(QuoteItemType.Admin, 2D))
        Dim c = NewQuote(id, Nothing, 1D, 9D, 0D, Item(QuoteItemType.Labour, 4D))
        Dim total As Decimal
        ' Only a call-out accepted: nothing to re-cost.
        Dim onlyCallout = TestJobs.CreateJob().JobID
        ' A separate job whose only accepted line is a call-out.
        Dim d = NewQuote(onlyCallout, Nothing, 1D, 0D, 0D, Item(QuoteItemType.OriginalCallout, 1D))
        QH.UpdateQuoteAccepted(d.QuoteHeaderID, True)
        ' With only the call-out accepted, UpdateVendorCosts returns False and total comes back as
        ' 0.
        Assert.False(QH.UpdateVendorCosts(onlyCallout, 60D, 25D, total))
        Assert.Equal(0D, total)

        QH.UpdateQuoteAccepted(a.QuoteHeaderID, True)
        QH.UpdateQuoteAccepted(b.QuoteHeaderID, True)
        ' Worked numbers with call-out 60 and hourly 25. For a: call-out 60×1 + labour 25×3 = 135,
        ' while materials keep unit 7 and are not counted. For b: admin 25×2 = 50. Total over
        ' accepted headers is 135 + 50 = 185.
        Assert.True(QH.UpdateVendorCosts(id, 60D, 25D, total))
        Assert.Equal(60D + 75D + 50D, total)
        Dim loaded As New QH(id, a.QuoteHeaderID)
        loaded.Load()
        Assert.Equal(135D, loaded.VendorCost)
        Dim costs = DbFixture.Table("SELECT i.QuoteItemTypeID, i.VendorUnitAmount, h.VendorCost FROM DALDEFENJobQuoteItem i JOIN DALDEFENJobQuoteHeader h ON h.ID = i.QuoteHeaderID WHERE h.JobID = @p0 ORDER BY i.ID", id)
        ' Each string is type:vendor unit:header cost. The last entry is c's unaccepted Labour
        ' line, still at the default 5 with its header at 9.
        Assert.Equal({"1:60:135", "2:25:135", "3:7:135", "6:25:50", "2:5:9"},
                     costs.Rows.Cast(Of DataRow).Select(Function(r) $"{r(0)}:{CDec(r(1)):0.##}:{CDec(r(2)):0.##}").ToArray())
    End Sub

    ' ----------------------------------------------------------------------------------
    <Fact>
    Public Sub DeleteQuoteAndVendorCostUpdates_InCallersTransaction()
        Dim id = TestJobs.CreateJob().JobID
        ' Both headers have type 1; only keep is accepted, so keep's glass line becomes the only
        ' accepted line.
        Dim keep = NewQuote(id, 1, 10D, 1D, 0D, Item(QuoteItemType.GlassQuotedPrice, 1D))
        Dim drop = NewQuote(id, 1, 20D, 2D, 0D, Item(QuoteItemType.GlassQuotedPrice, 1D), Item(QuoteItemType.Labour, 1D))
        QH.UpdateQuoteAccepted(keep.QuoteHeaderID, True)
        ' The first line of keep is its glass-priced line, the one re-costed below.
        Dim lineID = CInt(QI.GetQuoteItemsDT(keep.QuoteHeaderID).Rows(0)("ID"))

        ' All four calls share one connection and transaction. The read inside uses the same
        ' transaction, so it sees the uncommitted 99.
        InTx(Sub(cn, tr)
                 QH.DeleteQuote(drop.QuoteHeaderID, cn, tr)
                 QI.UpdateVendorCost(cn, tr, lineID, 44D, 5D)
                 QH.UpdateVendorCost(cn, tr, keep.QuoteHeaderID, 99D)
                 Assert.Equal(99D, CDec(QH.GetQuoteHeadersDT(cn, id, True, 1, tr).Rows.Cast(Of DataRow).Single()("VendorCost")))
             End Sub)
        ' Deleting the header also removed its two lines.
        Assert.Equal(0, CInt(DbFixture.Scalar("SELECT COUNT(*) FROM DALDEFENJobQuoteItem WHERE QuoteHeaderID = @p0", drop.QuoteHeaderID)))
        Assert.Equal({keep.QuoteHeaderID}, QH.GetQuoteHeadersDT(id, True).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ID"))).ToArray())
        ' The open list is empty: drop was deleted and keep is accepted.
        Assert.Equal(0, QH.GetQuoteHeadersDT(id, False).Rows.Count)
        Dim h As New QH(id, keep.QuoteHeaderID)
        h.Load()
        Assert.Equal(99D, h.VendorCost)
        Assert.True(h.Accepted)
        ' Row 0 is keep's glass line, the only accepted line on the job.
        Dim row = QI.GetQuoteItemsByJobDT(id, True).Rows(0)
        Assert.Equal({44D, 5D}, {CDec(row("VendorUnitAmount")), CDec(row("VendorMultiplePanelDiscountAmount"))})

        ' A zero discount clears it.
        InTx(Sub(cn, tr) QI.UpdateVendorCost(cn, tr, lineID, 40D, 0D))
        Assert.True(IsDBNull(QI.GetQuoteItemsByJobDT(id, True).Rows(0)("VendorMultiplePanelDiscountAmount")))
    End Sub

    ' ----------------------------------------------------------------------------------
    <Fact>
    Public Sub Invoice_CreateAttachTotalRemoveAndState()
        Dim r = TestJobs.Refs
        ' A new vendor, so the vendor filters below can be checked against it alone.
        Dim vendorID = DbFixture.Insert("INSERT INTO AttachVendorCompany (Name) VALUES (@p0)", "Vendor " & Tag())
        Dim j1 = TestJobs.CreateJob().JobID, j2 = TestJobs.CreateJob().JobID
        ' Only j1 gets this vendor (price 50), which later decides what a user linked to the
        ' vendor can see.
        Assert.Equal("", New JobVendor(j1, vendorID, 0, 50D).Save())
        Dim number = "INV" & Tag()

        ' Creates an empty invoice; the result carries an error message and the new InvoiceID.
        Dim created = JobInvoice.SaveInvoiceDetails(number, "tester")
        Assert.Equal("", created.ErrorMessage)
        Dim inv = created.InvoiceID
        Assert.True(inv > 0)
        Dim loaded As New JobInvoice(inv)
        loaded.LoadInvoiceDetails()
        Assert.Equal(number, loaded.InvoiceNumber)
        Assert.True(loaded.InvoiceStatus)
        ' With no jobs attached yet, the invoice status is 0 and the GST value is 0.
        Assert.Equal(0, JobInvoice.GetInvoiceStatus(inv))
        Assert.Equal(0D, JobInvoice.GetInvoicedGSTValue(CStr(inv)))

        ' Changes the number, date text and notes in one update; the date text comes back as a
        ' date on load.
        Assert.Equal("", New JobInvoice(inv, number & "A", "15 March 2026", "First run").UpdateInvoiceDetails())
        loaded.LoadInvoiceDetails()
        Assert.Equal({number & "A", "First run"}, {loaded.InvoiceNumber, loaded.InvoiceNotes})
        Assert.Equal(#3/15/2026#, CDate(loaded.InvoiceDate))
        ' Notes left out (Nothing) are sent as "default", which SQL text cannot take: the message, and no change.
        Assert.StartsWith("An error occurred while updating Invoice details! ", New JobInvoice(inv, "X", "16 March 2026", Nothing).UpdateInvoiceDetails())
        loaded.LoadInvoiceDetails()
        Assert.Equal({number & "A", "First run"}, {loaded.InvoiceNumber, loaded.InvoiceNotes})

        ' Attaches both jobs; SaveInvoiceTotal then sums them onto the invoice.
        Assert.Equal("", New JobInvoice(CStr(j1), inv).SaveJobInvoiceDetails())
        Assert.Equal("", New JobInvoice(CStr(j2), inv).SaveJobInvoiceDetails())
        Assert.Equal("", JobInvoice.SaveInvoiceTotal(inv))
        Dim totals = DbFixture.Table("SELECT TotalInvoiced, TotalGST FROM DALDEFENJobViewInvoice WHERE ID = @p0", inv).Rows(0)
        ' The invoice holds 330 with 30 GST across two jobs, and the export below shows each job
        ' at 165. The GST value is 30/330 ≈ 0.090909, compared at six decimal places.
        Assert.Equal({330D, 30D}, {CDec(totals(0)), CDec(totals(1))})
        Assert.Equal(Math.Round(30D / 330D, 6), Math.Round(JobInvoice.GetInvoicedGSTValue(CStr(inv)), 6))
        ' After the total is saved, the invoice status and the attached job's status both read
        ' Invoiced.
        Assert.Equal(CInt(JobStatus.Invoiced), JobInvoice.GetInvoiceStatus(inv))
        Assert.Equal(CInt(JobStatus.Invoiced), CInt(DbFixture.Scalar("SELECT Status FROM DALDEFENJobView WHERE ID = @p0", j2)))

        ' Lists: all invoices, by vendor / client, the jobs on one invoice limited to the user's vendor, the export.
        Dim ids = Function(dt As DataTable) dt.Rows.Cast(Of DataRow).Select(Function(x) CInt(x("ID"))).ToList()
        ' Every invoice list is filtered the same way; a vendor ID that matches nothing must leave
        ' this invoice out.
        Assert.Contains(inv, ids(JobInvoice.GetInvoiceGridData()))
        Assert.Contains(inv, ids(JobInvoice.GetInvoiceGridData(vendorID)))
        Assert.Contains(inv, ids(JobInvoice.GetInvoiceGridData(0, r.ClientID)))
        Assert.DoesNotContain(inv, ids(JobInvoice.GetInvoiceGridData(vendorID + 100000)))
        ' The test user sees both jobs on the invoice, in any order.
        Assert.Equal({j1, j2}.OrderBy(Function(x) x), ids(JobInvoice.GetInvoiceJobGridData(inv, r.UserID)).OrderBy(Function(x) x))
        ' A user row linked to the vendor; its inserted ID is passed as the user to the job grid.
        Dim vendorUser = DbFixture.Insert("INSERT INTO DALDEFENUsers (UserID, VendorID) VALUES (@p0, @p1)", "v" & Tag(), vendorID)
        ' For the vendor-linked user, only j1, whose vendor matches, is listed.
        Assert.Equal({j1}, ids(JobInvoice.GetInvoiceJobGridData(inv, vendorUser)))
        Dim export As New DataTable
        ' GetInvoiceJobExportSelect gives a stored procedure name, run here directly with the
        ' invoice ID to fill the export table.
        Using cn As New SqlConnection(DatabaseCore.EasyServiceConn), cm As New SqlCommand(JobInvoice.GetInvoiceJobExportSelect(), cn), da As New SqlDataAdapter(cm)
            cm.CommandType = CommandType.StoredProcedure
            cm.Parameters.AddWithValue("@InvoiceID", inv)
            da.Fill(export)
        End Using
        Assert.Equal(2, export.Rows.Count)
        Assert.Equal(165D, CDec(export.Rows(0)("Total")))

        ' Taking a job off recalculates the totals.
        Assert.Equal("", New JobInvoice(CStr(j1), inv).RemoveJob())
        ' RemoveJob sets the job back to Completed and clears its InvoiceID; the invoice total
        ' drops from 330 to 165.
        Assert.Equal(CInt(JobStatus.Completed), CInt(DbFixture.Scalar("SELECT Status FROM DALDEFENJobView WHERE ID = @p0", j1)))
        Assert.Null(DbFixture.Scalar("SELECT InvoiceID FROM DALDEFENJobView WHERE ID = @p0", j1))
        Assert.Equal(165D, CDec(DbFixture.Scalar("SELECT TotalInvoiced FROM DALDEFENJobViewInvoice WHERE ID = @p0", inv)))

        ' Clearing the status is read back through InvoiceStatus on the next load.
        JobInvoice.SetInvoiceStatus(inv, False)
        loaded.LoadInvoiceDetails()
        Assert.False(loaded.InvoiceStatus)
    End Sub

    ' ----------------------------------------------------------------------------------
    Private Class Scheduled
        Inherits ScheduledJobDetails
        Public Sub New(jobID As Integer)
            MyBase.New(jobID)
        End Sub
        ''' <summary>
        ''' Public wrapper so the InTx lambdas can call the inherited Save with the test's
        ''' connection and transaction.
        ''' </summary>
        Public Sub SaveIn(cn As SqlConnection, tr As SqlTransaction)
            Save(cn, tr)
        End Sub
    End Class

    <Fact>
    Public Sub ScheduledDetails_LoadSaveAndStatusHistory()
        ' A job created this way already has a details row: Load finds its ID and the inserting
        ' user, with no appointment date.
        Dim job = TestJobs.CreateJob(2)
        Dim d As New Scheduled(job.JobID)
        d.Load()
        Assert.True(d.ID > 0)
        Assert.Equal(TestJobs.Refs.UserID, d.InsertedByID)
        Assert.Null(d.AppointmentDate)

        d.QuoteAttached = True
        d.ScheduledWorkTypeID = 2
        d.AppointmentDate = #4/20/2026#
        d.AppointmentDateID = 3
        d.VendorQuoteText = "Vendor quote"
        d.ScopeOfWork = "Replace gutters"
        d.ScopeTypeID = 2
        d.AdminHours = 1.5D
        d.AdminRate = 80D
        d.AdminUser = TestJobs.Refs.UserID
        d.QuotePrice = 1200D
        d.QuoteMarkup = 0.25D
        d.HourlyRate = 95D
        d.MaterialsMarkup = 0.15D
        d.PaymentTypeID = 4
        ' Saved within a transaction; a fresh instance then reads the row back.
        InTx(Sub(cn, tr) d.SaveIn(cn, tr))

        Dim e As New Scheduled(job.JobID)
        ' The transaction overload of Load reads back what was saved.
        InTx(Sub(cn, tr) e.Load(cn, tr))
        Assert.Equal(d.ID, e.ID)
        Assert.True(e.QuoteAttached)
        ' ScopeAttached was never set, so it loads as False.
        Assert.False(e.ScopeAttached)
        Assert.Equal(2, e.ScheduledWorkTypeID)
        Assert.Equal(#4/20/2026#, e.AppointmentDate.Value)
        Assert.Equal(3, e.AppointmentDateID.Value)
        Assert.Equal({"Vendor quote", "Replace gutters"}, {e.VendorQuoteText, e.ScopeOfWork})
        Assert.Equal(New Decimal?() {1.5D, 80D, 1200D, 0.25D, 95D, 0.15D}, {e.AdminHours, e.AdminRate, e.QuotePrice, e.QuoteMarkup, e.HourlyRate, e.MaterialsMarkup})
        ' LostReasonID was never set and loads as Nothing.
        Assert.Equal(New Integer?() {2, TestJobs.Refs.UserID, 4, Nothing}, {e.ScopeTypeID, e.AdminUser, e.PaymentTypeID, e.LostReasonID})

        ' Every field is overwritten: cleared values become NULL.
        e.AppointmentDate = Nothing
        ' An empty scope string reads back as "", while the cleared date and price read back as
        ' Nothing.
        e.ScopeOfWork = ""
        e.QuotePrice = Nothing
        InTx(Sub(cn, tr) e.SaveIn(cn, tr))
        Dim f As New Scheduled(job.JobID)
        f.Load()
        Assert.Null(f.AppointmentDate)
        Assert.Equal("", f.ScopeOfWork)
        Assert.Null(f.QuotePrice)
        ' HourlyRate was not touched in the second save, so it keeps 95.
        Assert.Equal(95D, f.HourlyRate.Value)

        ' Status history: the workflow with times reached; Lost only once reached.
        JobDetails.UpdateJobStatus(job.JobID, JobStatus.AwaitingQuote, TestJobs.Refs.UserID)
        Dim hist = ScheduledJobDetails.GetScheduledJobStatusHistoryDT(job.JobID)
        ' The history lists the workflow rows in this order. The second row has a time, and the
        ' third, not yet reached, does not.
        Assert.Equal({5, 6, 7, 8, 9, 10}, hist.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ID"))).ToArray())
        Assert.False(IsDBNull(hist.Rows(1)("StatusChange")))
        Assert.True(IsDBNull(hist.Rows(2)("StatusChange")))
        ' Only after the job is marked Lost does a seventh row, ID 4, appear with a time.
        JobDetails.UpdateJobStatus(job.JobID, JobStatus.Lost, TestJobs.Refs.UserID)
        hist = ScheduledJobDetails.GetScheduledJobStatusHistoryDT(job.JobID)
        Assert.Equal(4, CInt(hist.Rows(6)("ID")))
        Assert.False(IsDBNull(hist.Rows(6)("StatusChange")))
    End Sub

    ' ----------------------------------------------------------------------------------
    Private Class Inclusions
        Inherits ScheduledJobInclusions
        ''' <summary>
        ''' Adds first, then removes, each through a built key list. The test passes an empty list
        ''' for the side it does not need, and that step leaves the links as they were.
        ''' </summary>
        Public Shared Sub Link(cn As SqlConnection, tr As SqlTransaction, jobID As Integer, add As List(Of Integer), remove As List(Of Integer))
            SaveNew(cn, tr, jobID, TestJobs.Refs.UserID, Functions.BuildKeyList(add))
            Delete(cn, tr, jobID, Functions.BuildKeyList(remove))
        End Sub
    End Class

    Private Class SetPrices
        Inherits ScheduledJobSetPriceList
        ''' <summary>
        ''' add maps product ID to quantity for new rows; qty maps product ID to a new quantity for
        ''' existing rows; remove lists product IDs to unlink.
        ''' </summary>
        Public Shared Sub Change(cn As SqlConnection, tr As SqlTransaction, jobID As Integer, add As Dictionary(Of Integer, Integer), qty As Dictionary(Of Integer, Integer), remove As List(Of Integer))
            SaveNew(cn, tr, jobID, TestJobs.Refs.UserID, Functions.BuildForeignKeyList(add))
            Update(cn, tr, jobID, Functions.BuildForeignKeyList(qty))
            Delete(cn, tr, jobID, Functions.BuildKeyList(remove))
        End Sub
    End Class

    <Fact>
    Public Sub ScheduledInclusionsAndSetPrices_AddChangeRemove()
        Dim id = TestJobs.CreateJob(2).JobID
        Dim t = Tag()
        Dim i1 = DbFixture.Insert("INSERT INTO DALDEFENQuoteInclusion (ItemDescription, Status) VALUES (@p0, 1)", "Incl A " & t)
        Dim i2 = DbFixture.Insert("INSERT INTO DALDEFENQuoteInclusion (ItemDescription, Status) VALUES (@p0, 1)", "Incl B " & t)
        Dim p1 = DbFixture.Insert("INSERT INTO DALDEFENSetPriceProduct (ItemDescription, Price, Cost, Status) VALUES (@p0, 100, 60, 1)", "Prod A " & t)
        Dim p2 = DbFixture.Insert("INSERT INTO DALDEFENSetPriceProduct (ItemDescription, Price, Cost, Status) VALUES (@p0, 200, 90, 1)", "Prod B " & t)

        ' A fresh job has no inclusions or set-price products.
        Assert.Empty(ScheduledJobInclusions.GetJobInclusions(id))
        Assert.Empty(ScheduledJobSetPriceList.GetJobSetPriceProducts(id))
        InTx(Sub(cn, tr)
                 Inclusions.Link(cn, tr, id, New List(Of Integer) From {i1, i2}, New List(Of Integer))
                 SetPrices.Change(cn, tr, id, New Dictionary(Of Integer, Integer) From {{p1, 2}, {p2, 1}}, New Dictionary(Of Integer, Integer), New List(Of Integer))
             End Sub)
        ' Inclusion IDs come back in the order they were linked.
        Assert.Equal({i1, i2}, ScheduledJobInclusions.GetJobInclusions(id).ToArray())
        Dim dt = ScheduledJobInclusions.GetJobInclusionsDT(id)
        ' The table lists inclusions with a Selected flag; DataTable.Select picks the row by ID.
        Assert.Equal(1, CInt(dt.Select("ID = " & i1)(0)("Selected")))
        Assert.Equal("Incl A " & t, CStr(dt.Select("ID = " & i1)(0)("ItemDescription")))
        Dim products = ScheduledJobSetPriceList.GetJobSetPriceProducts(id)
        ' Products come back as ID:quantity pairs: p1 with 2 and p2 with 1.
        Assert.Equal({$"{p1}:2", $"{p2}:1"}, products.Select(Function(kv) $"{kv.Key}:{kv.Value}").ToArray())

        InTx(Sub(cn, tr)
                 Inclusions.Link(cn, tr, id, New List(Of Integer), New List(Of Integer) From {i1})
                 ' p1's quantity changes from 2 to 5 and p2 is removed, both in the same
                 ' transaction as unlinking i1.
                 SetPrices.Change(cn, tr, id, New Dictionary(Of Integer, Integer), New Dictionary(Of Integer, Integer) From {{p1, 5}}, New List(Of Integer) From {p2})
             End Sub)
        Assert.Equal({i2}, ScheduledJobInclusions.GetJobInclusions(id).ToArray())
        ' The unlinked inclusion is still listed in the table, but with Selected 0.
        Assert.Equal(0, CInt(ScheduledJobInclusions.GetJobInclusionsDT(id).Select("ID = " & i1)(0)("Selected")))
        Assert.Equal({$"{p1}:5"}, ScheduledJobSetPriceList.GetJobSetPriceProducts(id).Select(Function(kv) $"{kv.Key}:{kv.Value}").ToArray())
    End Sub

    ' ----------------------------------------------------------------------------------
    <Fact>
    Public Sub GlassPrices_ListsAndRecommendations()
        Dim t = Tag()
        Dim vendorID = DbFixture.Insert("INSERT INTO AttachVendorCompany (Name) VALUES (@p0)", "Glazier " & t)
        Dim clientID = DbFixture.Insert("INSERT INTO AttachClientCompany (Name) VALUES (@p0)", "Glass client " & t)
        Dim a = DbFixture.Insert("INSERT INTO AttachGlassItem (Description, GlassItemTypeID) VALUES ('Float 4mm', 1)")
        Dim b = DbFixture.Insert("INSERT INTO AttachGlassItem (Description, GlassItemTypeID) VALUES ('Laminated 6mm', 2)")
        Dim mpd = DbFixture.Insert("INSERT INTO AttachGlassItem (Description, GlassItemTypeID) VALUES ('Extra panel', 7)")
        ' Each tuple is item, size, vendor amount, client amount; the same rows go into both price
        ' tables.
        For Each row In {(a, 1, 100D, 90D), (a, 2, 200D, 180D), (b, 2, 300D, 250D), (mpd, 1, 5D, 4D)}
            DbFixture.Exec("INSERT INTO AttachVendorCompanyGlassPrice (VendorCompanyID, GlassItemID, GlassItemSizeID, Amount) VALUES (@p0, @p1, @p2, @p3)", vendorID, row.Item1, row.Item2, row.Item3)
            DbFixture.Exec("INSERT INTO AttachClientCompanyGlassPrice (ClientCompanyID, GlassItemID, GlassItemSizeID, Amount) VALUES (@p0, @p1, @p2, @p3)", clientID, row.Item1, row.Item2, row.Item4)
        Next

        ' The listed items, every size, plus the rows of the listed types.
        Dim raw = JobGlassPricing.GetVendorCompanyPriceList(vendorID, New List(Of Integer) From {a}, New List(Of Integer) From {7})
        ' Item a appears in both sizes, and mpd comes in through type 7. Item b is left out.
        Assert.Equal({$"{a}:1:100", $"{a}:2:200", $"{mpd}:1:5"}, raw.Rows.Cast(Of DataRow).Select(Function(r) $"{r("GlassItemID")}:{r("GlassItemSizeID")}:{CDec(r("VendorCompanyAmount")):0}").ToArray())
        ' For the client: b's size 2 plus mpd's size 1, giving two rows.
        Assert.Equal(2, JobGlassPricing.GetClientCompanyPriceList(clientID, New List(Of Integer) From {b}, New List(Of Integer) From {7}).Rows.Count)

        Dim recID = DbFixture.Insert("INSERT INTO MenuGlassRecommendation (Description, Status, ListOrder) VALUES (@p0, 1, 1)", "Use safety glass " & t)
        ' Select returns an array, and Single requires exactly one matching recommendation.
        Assert.Single(JobGlassPricing.SelectMenuGlassRecommedations().Select("ID = " & recID))
    End Sub

    ' Surcharge per size by date; a base size with no surcharge row keeps its price, and a
    ' price list with no surcharge rows of the day's type still prices.
    <Fact>
    Public Sub GlassPrices_ReferenceDateAddsTheDaysSurcharge()
        Dim t = Tag()
        Const stateID As Integer = 8
        Dim vendorID = DbFixture.Insert("INSERT INTO AttachVendorCompany (Name) VALUES (@p0)", "Glazier " & t)
        Dim clientID = DbFixture.Insert("INSERT INTO AttachClientCompany (Name) VALUES (@p0)", "Glass client " & t)
        ' The client's in-hours window runs from 8:00 to 17:00, stored as TimeSpan ticks.
        DbFixture.Exec("INSERT INTO AttachClientCompanyInternalCompany (ClientCompanyID, CompanyID, StartTimeTicks, FinishTimeTicks) VALUES (@p0, 66, @p1, @p2)", clientID, TimeSpan.FromHours(8).Ticks, TimeSpan.FromHours(17).Ticks)
        Dim holiday = #3/12/2031 10:00:00 AM#   ' a Wednesday
        ' The holiday is stored as a date only, for the same state passed to the price queries.
        DbFixture.Exec("INSERT INTO AttachPublicHoliday (HolidayDate, StateID, Name) VALUES (@p0, @p1, @p2)", holiday.ToString("yyyy-MM-dd"), stateID, "Holiday " & t)
        Dim a = DbFixture.Insert("INSERT INTO AttachGlassItem (Description, GlassItemTypeID) VALUES ('Float 4mm', 1)")
        Dim b = DbFixture.Insert("INSERT INTO AttachGlassItem (Description, GlassItemTypeID) VALUES ('Laminated 6mm', 2)")
        Dim afterHours = DbFixture.Insert("INSERT INTO AttachGlassItem (Description, GlassItemTypeID) VALUES ('After hours', 5)")
        Dim publicHoliday = DbFixture.Insert("INSERT INTO AttachGlassItem (Description, GlassItemTypeID) VALUES ('Public holiday', 6)")
        ' Type-5 rows (after hours) exist for sizes 1 and 2; the type-6 row (public holiday)
        ' exists for size 1 only.
        For Each row In {(a, 1, 100D), (a, 2, 200D), (b, 2, 300D), (afterHours, 1, 30D), (afterHours, 2, 40D), (publicHoliday, 1, 50D)}
            DbFixture.Exec("INSERT INTO AttachVendorCompanyGlassPrice (VendorCompanyID, GlassItemID, GlassItemSizeID, Amount) VALUES (@p0, @p1, @p2, @p3)", vendorID, row.Item1, row.Item2, row.Item3)
        Next
        ' The client has base prices and a weekend rate only.
        For Each row In {(a, 1, 90D), (a, 2, 180D), (b, 2, 270D), (afterHours, 1, 20D), (afterHours, 2, 25D)}
            DbFixture.Exec("INSERT INTO AttachClientCompanyGlassPrice (ClientCompanyID, GlassItemID, GlassItemSizeID, Amount) VALUES (@p0, @p1, @p2, @p3)", clientID, row.Item1, row.Item2, row.Item3)
        Next

        ' Returns one item's amounts sorted by size and joined with spaces, such as "100 200".
        Dim vendor = Function(d As Date, item As Integer, col As String)
                         Dim dt = JobGlassPricing.GetVendorCompanyReferenceDatePriceList(vendorID, clientID, d, stateID, New List(Of Integer) From {item})
                         Return String.Join(" ", dt.Select("GlassItemID = " & item, "GlassItemSizeID").Select(Function(r) CDec(r(col)).ToString("0")))
                     End Function
        Dim client = Function(d As Date, item As Integer)
                         Dim dt = JobGlassPricing.GetClientCompanyReferenceDatePriceList(clientID, d, stateID, New List(Of Integer) From {item})
                         Return String.Join(" ", dt.Select("GlassItemID = " & item, "GlassItemSizeID").Select(Function(r) CDec(r("ClientCompanyAmount")).ToString("0")))
                     End Function
        Dim weekday = #3/11/2031 10:00:00 AM#, saturday = #3/15/2031 10:00:00 AM#
        ' A weekday at 10:00 is within hours, so only base prices apply.
        Assert.Equal("100 200", vendor(weekday, a, "VendorCompanyAmount"))
        ' Saturday adds the type-5 rows size by size: 100+30 = 130 and 200+40 = 240.
        Assert.Equal("130 240", vendor(saturday, a, "VendorCompanyAmount"))
        Assert.Equal("130 240", vendor(weekday.AddHours(8), a, "VendorCompanyAmount"))      ' 18:00, after hours
        Assert.Equal("100 200", vendor(weekday.AddHours(7), a, "VendorCompanyAmount"))      ' 17:00 still in hours
        ' The holiday at 10:00 is within hours, so the type-6 surcharge applies: 100+50 = 150, and
        ' size 2 stays at 200.
        Assert.Equal("150 200", vendor(holiday, a, "VendorCompanyAmount"))                   ' size 2 has no holiday rate
        ' b has only a size-2 base row: 300+40 = 340, and the size-1 surcharge adds no row of its
        ' own.
        Assert.Equal("340", vendor(saturday, b, "VendorCompanyAmount"))                      ' one base size, two surcharge sizes
        Assert.Equal("90 180", client(weekday, a))
        ' Client Saturday: 90+20 = 110 and 180+25 = 205. For b: 270+25 = 295.
        Assert.Equal("110 205", client(saturday, a))
        Assert.Equal("295", client(saturday, b))
        Assert.Equal("90 180", client(holiday, a))                                             ' no holiday rates at all

        Dim bare = DbFixture.Insert("INSERT INTO AttachVendorCompany (Name) VALUES (@p0)", "Bare glazier " & t)
        DbFixture.Exec("INSERT INTO AttachVendorCompanyGlassPrice (VendorCompanyID, GlassItemID, GlassItemSizeID, Amount) VALUES (@p0, @p1, 1, 100)", bare, a)
        ' A vendor with no surcharge rows still prices on the holiday: the base 100 is returned.
        Assert.Equal(100D, CDec(JobGlassPricing.GetVendorCompanyReferenceDatePriceList(bare, clientID, holiday, stateID, New List(Of Integer) From {a}).Rows(0)("VendorCompanyAmount")))

        ' The surcharge rows themselves stay in the table.
        Dim full = JobGlassPricing.GetVendorCompanyReferenceDatePriceList(vendorID, clientID, saturday, stateID, New List(Of Integer) From {a})
        ' The two type-5 rows for sizes 1 and 2 remain in the result next to the adjusted base
        ' rows.
        Assert.Equal(2, full.Select("GlassItemTypeID = 5").Length)

        ' A size whose surcharge amount is empty keeps its base price.
        Dim c = DbFixture.Insert("INSERT INTO AttachGlassItem (Description, GlassItemTypeID) VALUES ('Toughened 5mm', 3)")
        ' c has a size-3 base of 70, and the matching after-hours size-3 amount is NULL; the
        ' client gets the same with 60.
        DbFixture.Exec("INSERT INTO AttachVendorCompanyGlassPrice (VendorCompanyID, GlassItemID, GlassItemSizeID, Amount) VALUES (@p0, @p1, 3, 70), (@p0, @p2, 3, NULL)", vendorID, c, afterHours)
        DbFixture.Exec("INSERT INTO AttachClientCompanyGlassPrice (ClientCompanyID, GlassItemID, GlassItemSizeID, Amount) VALUES (@p0, @p1, 3, 60), (@p0, @p2, 3, NULL)", clientID, c, afterHours)
        Assert.Equal("70", vendor(saturday, c, "VendorCompanyAmount"))
        Assert.Equal("60", client(saturday, c))
    End Sub
End Class
