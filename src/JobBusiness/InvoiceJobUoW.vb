' Gathers the steps for finishing a glass job and runs them in one database transaction. A caller
' creates it with a job view and user, calls any Add methods to record arguments and raise flags,
' then calls Save. Save runs the flagged steps in a fixed order: replace and accept the glass
' quote, apply vendor costs and post the client invoice, mark the job invoiced, attach the
' warranty PDF, then store survey answers and a note. Invoicing reads the quote back and fails
' when none exists, and any failure rolls every step back before the exception reaches the caller.
Imports EasyServiceBusiness.JobData.JobQuote
Imports System.Data.SqlClient
Imports System.IO
Imports EasyServiceBusiness.UserData

Namespace JobBusiness
    Public Class InvoiceJobUoW

        Private mJobViewID As Integer
        Private mClientCompanyID As Integer
        Private mVendorCompanyID As Integer
        Private mStateID As Integer
        Private mSurveyComment As String
        Private mdtSurveyQuestions As DataTable
        Private mGenerateInvoices As Boolean
        Private mUserID As Integer
        Private mContactedAboutSurvey As Boolean
        Private mWillingToDoSurvey As Boolean
        Private mdtQuotationItems As DataTable
        ''' <summary>
        ''' Shared by AddQuotation and AddGenerateInvoice; whichever is called last supplies the
        ''' date used both for the job's reference date update and for the vendor price lookup.
        ''' </summary>
        Private mReferenceDate As DateTime
        Private mWarrantyReport As MemoryStream
        ''' <summary>
        ''' One flag per Add method; Save runs a step only when its flag is True, and nothing clears
        ''' the flags, so calling Save twice repeats every recorded step.
        ''' </summary>
        Private mAddQuotation As Boolean
        Private mAddGenerateInvoice As Boolean
        Private mAddInvoicedStatus As Boolean
        Private mAddWarrantyReport As Boolean
        Private mAddSurveyResponses As Boolean

        ''' <summary>
        ''' Reset to 0 at the start of each Save.
        ''' </summary>
        Public newAPDocumentHeaderID As Integer
        ''' <summary>
        ''' Set during invoice generation to the amount passed as the excess deduction, so the
        ''' caller can read it after Save; it keeps its previous value when invoicing is not
        ''' requested.
        ''' </summary>
        Public ExcessAmount As Decimal

        Public Sub New(ByVal jobViewID As Integer, ByVal UserID As Integer)
            mJobViewID = jobViewID
            mUserID = UserID
        End Sub

        ''' <summary>
        ''' Only records the rows; CreateQuotation later reads GlassItemDesc,
        ''' ClientCompanyUnitPrice, VendorUnitPrice and Quantity from every row, plus the size,
        ''' dimension and MultiplePanelDiscount columns from glass rows.
        ''' </summary>
        Public Sub AddQuotation(ByVal dtQuotationItems As DataTable, ByVal ReferenceDate As DateTime)
            mAddQuotation = True
            mdtQuotationItems = dtQuotationItems
            mReferenceDate = ReferenceDate
        End Sub

        ''' <summary>
        ''' The client company, vendor company and state recorded here select the price list used by
        ''' UpdateQuotationWithVendorCosts.
        ''' </summary>
        Public Sub AddGenerateInvoice(ByVal ClientCompanyID As Integer, ByVal VendorCompanyID As Integer, ByVal StateID As Integer, ByVal ReferenceDate As DateTime)
            mAddGenerateInvoice = True
            mStateID = StateID
            mClientCompanyID = ClientCompanyID
            mVendorCompanyID = VendorCompanyID
            mReferenceDate = ReferenceDate
        End Sub

        Public Sub AddInvoicedStatus()
            mAddInvoicedStatus = True
        End Sub

        ''' <summary>
        ''' The stream is kept, not read, until Save, so the caller must leave it open until then.
        ''' </summary>
        Public Sub AddWarrantyReport(ByVal WarrantyReport As MemoryStream)
            mAddWarrantyReport = True
            mWarrantyReport = WarrantyReport
        End Sub

        Public Sub AddSurveyResponses(ByVal ContactedAboutSurvey As Boolean, ByVal WillingToDoSurvey As Boolean, ByVal dtSurveyQuestions As DataTable)
            mAddSurveyResponses = True
            mContactedAboutSurvey = ContactedAboutSurvey
            mWillingToDoSurvey = WillingToDoSurvey
            mdtSurveyQuestions = dtSurveyQuestions
        End Sub

        Public Function Save() As Boolean
            Dim bSuccess As Boolean = False
            Dim GlassInvoiceTotal As Decimal
            ' These lookups and the user load run before the connection opens, so they are not
            ' part of the transaction below.
            Dim EasyBuildUserID As Integer = ApplicationServices.Permission.GetEasyBuildUserID(mUserID)
            Dim EasyBuildJobID As Integer = JobData.JobDetails.GetEasyBuildJobID(mJobViewID)
            Dim User = New AdminUser(mUserID)
            User.LoadUser()

            Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                cn.Open()
                ' Every helper receives this connection and transaction, so all steps of one Save
                ' commit or roll back together.
                Using tr = cn.BeginTransaction
                    Try
                        newAPDocumentHeaderID = 0
                        'Load job details
                        Dim jd As New JobData.JobDetails(mJobViewID)
                        jd.Load()

                        'Add quotes for glass
                        If mAddQuotation = True Then
                            ' Old quotes are deleted before the new one is built, so the quote
                            ' lookup during invoicing finds the freshly accepted quote.
                            JobData.JobDetails.UpdateReferenceDate(mJobViewID, mReferenceDate, cn, tr)
                            DeleteExistingQuotations(cn, tr)
                            CreateQuotation(cn, tr)
                        End If

                        'Add AR and AP invoicing
                        If mAddGenerateInvoice = True Then
                            'Update vendor cost
                            Dim VendorCostAmount As Double = UpdateQuotationWithVendorCosts(mReferenceDate, mStateID, cn, tr)

                            'Load up quote
                            Dim dtQ As DataTable = JobData.JobQuote.QuoteHeader.GetQuoteHeadersDT(cn, mJobViewID, True, 1, tr)
                            ' Vendor costs are written first and the quote header is read
                            ' afterward; the first returned row is taken as the glass quote, and
                            ' an empty result aborts the whole transaction.
                            If dtQ.Rows.Count = 0 Then Throw New Exception("No glass quote was present to use in creating invoices")
                            Dim GlassQuotedAmount As Decimal = dtQ.Rows(0)("JobAmount")
                            'get the glass deposit values and call the new invoice function if we have excess deduction
                            GlassInvoiceTotal = 0
                            ' Sums existing invoices for this job's project number with report
                            ' template 3; single quotes in the project number are doubled because
                            ' it sits inside a quoted filter string. Example: invoices of 150 and
                            ' 100 give 250, which then replaces the job's own excess amount.
                            Dim dtARD As DataTable = EasyBuildFinanceBusinessServices.Invoicing.EBInvoiceBase.SelectARInvoiceListDS("WHERE Attachvw_ARInvoiceList.ProjectID = '" & Replace(jd.EasyBuildNo, "'", "''") & "' AND Attachvw_ARInvoiceList.ReportTemplateID = 3", cn, tr)
                            If dtARD.Rows.Count > 0 Then
                                GlassInvoiceTotal = dtARD.Compute("Sum(Amount)", "")
                            End If
                            If GlassInvoiceTotal > 0 Then
                                ExcessAmount = GlassInvoiceTotal
                            Else
                                ExcessAmount = jd.ExcessAmount
                            End If

                            ' A positive excess selects the invoice call that also takes a
                            ' deduction; zero or a negative value falls back to a single line for
                            ' the full quoted amount.
                            If ExcessAmount > 0 Then
                                EasyBuildFinanceBusinessServices.Invoicing.EBInvoiceBase.CreateAndPostARInvoiceOneItemWithExcessDeduction(EasyBuildJobID, _
                                5, "Glass Works", "Glass Works", GlassQuotedAmount, _
                                    ExcessAmount, EasyBuildUserID, cn, tr)
                            Else
                                ' Either branch is followed by the budget markup update: (quoted −
                                ' vendor cost) / vendor cost rounded to four places, e.g. 280
                                ' quoted over a 140 cost gives 1.0; it is skipped when the vendor
                                ' cost is zero, which avoids dividing by zero.
                                EasyBuildFinanceBusinessServices.Invoicing.EBInvoiceBase.CreateAndPostARInvoiceOneItem(EasyBuildJobID, _
                                5, "Glass Works", "Glass Works", GlassQuotedAmount, _
                                    EasyBuildUserID, cn, tr)
                            End If

                            'update the job budget mark up here (none over a zero vendor cost)

                            If VendorCostAmount <> 0 Then JobData.JobDetails.UpdateEasyBuildJobDetailsBudgetMarkup(cn, tr, EasyBuildJobID, Math.Round((GlassQuotedAmount - VendorCostAmount) / VendorCostAmount, 4))

                        End If

                        'Add status change to invoiced
                        If mAddInvoicedStatus = True Then
                            ' Stamps the invoiced time on the job view and moves the linked job to
                            ' the Invoiced status under the mapped user.
                            JobData.JobDetails.UpdateInvoicedTime(mJobViewID, cn, tr)
                            JobData.JobDetails.UpdateEasyBuildJobStatus(cn, tr, EasyBuildJobID, Enums.EasyBuildJobStatus.Invoiced, EasyBuildUserID)
                        End If

                        'Add the warranty report
                        If mAddWarrantyReport = True Then
                            Dim cWarranty As New JobData.JobDocs(mJobViewID, mUserID, Enums.JobAttachmentTypes.Warranty)
                            ' The name carries only the current minute and second, e.g. a save at
                            ' 14:05:09 gives Warranty_0509.pdf.
                            Dim WarrantyFileNo As String = "Warranty_" & DateTime.Now.ToString("mmss") & ".pdf"
                            ' Rewinds the stream, which is often left at its end after being
                            ' written, so SaveDoc receives the whole content.
                            mWarrantyReport.Position = 0
                            cWarranty.SaveDoc(cn, tr, WarrantyFileNo, mWarrantyReport.Length, mWarrantyReport, Nothing)
                        End If

                        'Add the survey responses
                        If mAddSurveyResponses = True Then

                            ' Willingness is passed only when the customer was contacted;
                            ' otherwise Nothing goes in its place.
                            JobData.JobDetails.UpdateAboutSurvey(cn, tr, mJobViewID, mContactedAboutSurvey, IIf(mContactedAboutSurvey = True, mWillingToDoSurvey, Nothing))
                            ' The contacted text ends with a space so a willing or unwilling
                            ' clause can be appended, giving e.g. "Customer was contacted about
                            ' doing a survey and was willing to participate".
                            Dim JobNoteText As String = IIf(mContactedAboutSurvey, "Customer was contacted about doing a survey ", "Customer could not be contacted about doing a survey")
                            If mContactedAboutSurvey = True Then
                                JobNoteText &= IIf(mWillingToDoSurvey, "and was willing to participate", "but was not willing to participate")
                            End If
                            Dim cNotes As New JobData.JobNotes(mJobViewID, JobNoteText, User.LoginName, Enums.JobNoteTypes.General_Internal)
                            cNotes.SaveNotes(cn, tr)

                            ' Survey answers are stored against the linked job ID and mapped user,
                            ' not the job view ID.
                            SaveSurveyResponses(EasyBuildJobID, EasyBuildUserID, cn, tr)
                        End If

                        ' Commit follows only after every flagged step succeeds, and bSuccess is
                        ' set after it, so Save either returns True or throws.
                        tr.Commit()
                        bSuccess = True
                    Catch ex As Exception
                        ' Rollback undoes every step of this call, including the quote deletions,
                        ' before the exception is rethrown.
                        tr.Rollback()
                        Throw ex
                    End Try
                End Using
            End Using

            Return bSuccess
        End Function

        ''' <summary>
        ''' Builds one quote item per row and a total that applies each row's multiple panel
        ''' discount to all but the first panel of each size and item pair. Example: 3 panels at 100
        ''' with a discount of 10 add 3 × 90 = 270, then 10 back for the first panel, giving 280; a
        ''' later row with the same pair and 2 panels adds only 180.
        ''' </summary>
        Protected Sub CreateQuotation(ByVal cn As SqlConnection, ByVal tr As SqlTransaction)

            Dim iLoop As Integer
            Dim Q As JobData.JobQuote.QuoteHeader
            Dim item As JobData.JobQuote.QuoteItem
            Dim liQ As New List(Of JobData.JobQuote.QuoteItem)
            Dim TotalPrice As Decimal = 0
            Dim sGlassUnit As String
            ' Holds the ~size~item~ keys already seen, so the discount is added back at most once
            ' per pair across all rows.
            Dim lGlassUnit As New List(Of String)

            For iLoop = 0 To mdtQuotationItems.Rows.Count - 1
                ' Rows with a null GlassItemID are treated as other charges, with zero glass
                ' fields and no discount.
                If IsDBNull(mdtQuotationItems.Rows(iLoop)("GlassItemID")) = False Then
                    sGlassUnit = "~" & mdtQuotationItems.Rows(iLoop)("GlassItemSizeID") & "~" & mdtQuotationItems.Rows(iLoop)("GlassItemID") & "~"
                    item = New JobData.JobQuote.QuoteItem(mdtQuotationItems.Rows(iLoop)("GlassItemDesc"), mdtQuotationItems.Rows(iLoop)("ClientCompanyUnitPrice"), mdtQuotationItems.Rows(iLoop)("VendorUnitPrice"), mdtQuotationItems.Rows(iLoop)("Quantity"), Enums.QuoteItemType.GlassQuotedPrice, mUserID, mdtQuotationItems.Rows(iLoop)("GlassItemID"), mdtQuotationItems.Rows(iLoop)("GlassItemSizeID"), mdtQuotationItems.Rows(iLoop)("Height"), mdtQuotationItems.Rows(iLoop)("Width"), mdtQuotationItems.Rows(iLoop)("MultiplePanelDiscount"), 0)
                    'We need to remove the multi panel discount for calculating the quotation (Otherwise deductible will default to trigger below value)
                    'Note: Quotation and AR Invoice total will not match after removing MPD
                    TotalPrice += Math.Round(CDec(mdtQuotationItems.Rows(iLoop)("Quantity")) * (CDec(mdtQuotationItems.Rows(iLoop)("ClientCompanyUnitPrice")) - CDec(mdtQuotationItems.Rows(iLoop)("MultiplePanelDiscount"))), 2)
                    'Checking for existing multi panel unit, if existing, then the multi panel discount should not added
                    'to total quotation amount
                    If Not lGlassUnit.Contains(sGlassUnit) Then
                        TotalPrice += CDec(mdtQuotationItems.Rows(iLoop)("MultiplePanelDiscount"))
                        lGlassUnit.Add(sGlassUnit)
                    End If
                Else
                    'Other charges
                    item = New JobData.JobQuote.QuoteItem(mdtQuotationItems.Rows(iLoop)("GlassItemDesc"), mdtQuotationItems.Rows(iLoop)("ClientCompanyUnitPrice"), mdtQuotationItems.Rows(iLoop)("VendorUnitPrice"), mdtQuotationItems.Rows(iLoop)("Quantity"), Enums.QuoteItemType.GlassQuotedPrice, mUserID, 0, 0, 0, 0, 0, 0)
                    ' Other charges add quantity times client unit price, rounded to two places
                    ' per line.
                    TotalPrice += Math.Round(CDec(mdtQuotationItems.Rows(iLoop)("Quantity")) * CDec(mdtQuotationItems.Rows(iLoop)("ClientCompanyUnitPrice")), 2)
                End If
                liQ.Add(item)
            Next

            'Create the Quote object and save the quote to the database
            Q = New JobData.JobQuote.QuoteHeader(mJobViewID, 1, "Glass Quotation", TotalPrice, 0, 0, mUserID, liQ)
            Q.Save(cn, tr)

            'Accept the quote
            JobData.JobQuote.QuoteHeader.UpdateQuoteAccepted(Q.QuoteHeaderID, True, cn, tr)

        End Sub

        ''' <summary>
        ''' Deletes every header returned by the same lookup arguments Save uses before invoicing.
        ''' </summary>
        Protected Sub DeleteExistingQuotations(ByVal cn As SqlConnection, ByVal tr As SqlTransaction)
            Dim dtQ As DataTable
            Dim iLoop As Integer

            'Delete any existing quotations
            dtQ = JobData.JobQuote.QuoteHeader.GetQuoteHeadersDT(cn, mJobViewID, True, 1, tr)
            For iLoop = 0 To dtQ.Rows.Count - 1
                JobData.JobQuote.QuoteHeader.DeleteQuote(dtQ.Rows(iLoop)("ID"), cn, tr)
            Next

        End Sub

        ''' <summary>
        ''' Prices each quote item from the vendor's price list for the reference date, writes unit
        ''' cost and discount back to each glass item, stores the total on the quote header and
        ''' returns it. Example: 3 panels at 50 with a deduction of 5 give 150 − 2 × 5 = 140, since
        ''' the first panel of a pair pays full price. Returns 0 and writes nothing when the job has
        ''' no quote items.
        ''' </summary>
        Protected Function UpdateQuotationWithVendorCosts(ByVal ReferenceDate As DateTime, ByVal StateID As Integer, ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As Double
            Try
                Dim dt As DataTable
                Dim iLoop As Integer
                Dim dtG As DataTable
                Dim quoteHeaderID As Object
                Dim VendorCostAmount As Double
                Dim glassItemIDs As List(Of Integer)
                Dim rowPrice() As DataRow
                Dim LineAmount As Double
                Dim Quantity As Double
                Dim UnitAmount As Double
                Dim QuoteSizeID As String
                Dim lDeductions As List(Of String)

                dt = JobData.JobQuote.QuoteItem.GetQuoteItemsByJobDT(cn, mJobViewID, True, 1, tr)
                VendorCostAmount = 0

                If dt.Rows.Count > 0 Then
                    ' All items are taken to share the first row's quote header, which receives
                    ' the total.
                    quoteHeaderID = dt.Rows(0)("QuoteHeaderID")

                    'Load glass pricing by date.
                    glassItemIDs = New List(Of Integer)
                    For iLoop = 0 To dt.Rows.Count - 1
                        If IsDBNull(dt.Rows(iLoop)("GlassItemID")) = False Then
                            glassItemIDs.Add(dt.Rows(iLoop)("GlassItemID"))
                        End If
                    Next
                    ' The price list is fetched once for all glass item IDs, then filtered per row
                    ' in memory.
                    dtG = JobData.JobGlassPricing.GetVendorCompanyReferenceDatePriceList(mVendorCompanyID, mClientCompanyID, ReferenceDate, StateID, glassItemIDs)
                    lDeductions = New List(Of String)
                    For iLoop = 0 To dt.Rows.Count - 1
                        If IsDBNull(dt.Rows(iLoop)("GlassItemID")) = False Then
                            ' A glass item without a matching price row aborts the calculation and
                            ' with it the whole Save.
                            rowPrice = dtG.Select("GlassItemID = " & dt.Rows(iLoop)("GlassItemID") & " And GlassItemSizeID = " & dt.Rows(iLoop)("GlassItemSizeID"))
                            If rowPrice.Length > 0 Then
                                Quantity = dt.Rows(iLoop)("Quantity")
                                UnitAmount = rowPrice(0)("VendorCompanyAmount")
                                LineAmount = Quantity * UnitAmount
                                Dim Deduction As Double = 0
                                'Application specific code that provides the correct vendor cost
                                'field item price(s) from the price list object grid dataset
                                Dim rowPriceD() As DataRow = dtG.Select("GlassItemTypeID = " & Enums.GlassItemType.MultiplesDiscount & " And GlassItemSizeID = " & dt.Rows(iLoop)("GlassItemSizeID"))
                                ' The discount row is matched by size and the multiples discount
                                ' type only, not by glass item; with no match the deduction is 0.
                                If rowPriceD.Length > 0 Then
                                    Deduction = rowPriceD(0)("VendorCompanyAmount")
                                End If

                                ' Counts the panels that get the discount: all of them, minus one
                                ' the first time this size and item key is met across the job's
                                ' rows.
                                Dim Occurences As Double = Quantity
                                QuoteSizeID = "~" & dt.Rows(iLoop)("GlassItemSizeID").ToString & "~" & dt.Rows(iLoop)("GlassItemID").ToString & "~"
                                If Not lDeductions.Contains(QuoteSizeID) Then
                                    lDeductions.Add(QuoteSizeID)
                                    Occurences -= 1
                                End If
                                LineAmount -= (Occurences * Deduction)

                                JobData.JobQuote.QuoteItem.UpdateVendorCost(cn, tr, dt.Rows(iLoop)("ID"), UnitAmount, Deduction)
                                VendorCostAmount += LineAmount

                            Else
                                Throw New Exception("Vendor prices have not been set up for all glass items quoted")
                            End If
                        Else
                            ' Non-glass items add their stored vendor unit amount times quantity,
                            ' with no discount.
                            VendorCostAmount += dt.Rows(iLoop)("VendorUnitAmount") * dt.Rows(iLoop)("Quantity")
                        End If
                    Next
                    JobData.JobQuote.QuoteHeader.UpdateVendorCost(cn, tr, quoteHeaderID, VendorCostAmount)
                End If
                Return VendorCostAmount

            Catch ex As Exception
                ' The original error is kept as the inner exception.
                Throw New Exception("Failure to apply vendor costs to the job quote", ex)
            End Try

        End Function

        ''' <summary>
        ''' Does nothing when no survey rows are given; otherwise creates one survey record from the
        ''' first row's SurveyID, so all rows must belong to one survey, then inserts one answer per
        ''' row from its ID and Answer columns.
        ''' </summary>
        Protected Sub SaveSurveyResponses(ByVal JobID As Integer, ByVal InsertedByID As Integer, _
                                 ByVal cn As SqlConnection, ByVal tr As SqlTransaction)

            If Not mdtSurveyQuestions Is Nothing AndAlso mdtSurveyQuestions.Rows.Count > 0 Then
                Dim iLoop As Integer
                Dim dRow As DataRow
                Dim iSurveyJobID As Integer = JobData.JobSurvey.InsertSurveyJob(JobID, _
                                                    mdtSurveyQuestions.Rows(0).Item("SurveyID"), _
                                                            mSurveyComment, _
                                                            InsertedByID, cn, tr)

                For iLoop = 0 To mdtSurveyQuestions.Rows.Count - 1
                    dRow = mdtSurveyQuestions.Rows(iLoop)
                    JobData.JobSurvey.InsertSurveyJobQuestionAnswer(iSurveyJobID, _
                                               dRow.Item("ID"), _
                                               dRow.Item("Answer"), _
                                               cn, tr)

                Next
            End If

        End Sub

    End Class

End Namespace
