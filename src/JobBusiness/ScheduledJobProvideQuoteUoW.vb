' Collects changes to a scheduled job's scope, pricing, note inclusions, customer email, status
' and quote, then writes them together in Save. Each Add method stores its arguments and raises a
' matching flag; calling one twice overwrites the earlier values, and all Add calls must come
' before Save. Save first does its reads and preparation outside the transaction: it looks up the
' admin rate, diffs set prices and notes against stored rows, loads and adjusts the job details,
' and builds the quote. It then opens one connection and transaction for every write, so any
' exception rolls everything back and is rethrown.
Imports EasyServiceBusiness.JobData
Imports EasyServiceBusiness.VendorData
Imports EasyServiceBusiness.CustomerData
Imports EasyServiceBusiness.AdminData
Imports System.Text
Namespace JobBusiness
Public Class ScheduledJobProvideQuoteUoW
    Private mWorkTypeID As Integer
    Private mScopeTypeID As Integer
    Private mScopeOfWork As String
    ''' <summary>
    ''' IDs of the note inclusions the job should end up with; BuildNoteInclusions compares them
    ''' with the stored inclusions.
    ''' </summary>
    Private mNotes As List(Of Integer)
    Private mAdminHours As Decimal
    Private mAdminUser As Integer
    Private mAdminRate As Decimal
    ''' <summary>
    ''' Key is a set price product ID and value is its quantity; this is the full desired list, not
    ''' a delta.
    ''' </summary>
    Private mSetPrices As Dictionary(Of Integer, Integer)
    Private mVendorPrice As Decimal
    Private mMarkup As Decimal
    Private mHourlyRate As Decimal
    Private mMaterialsMarkup As Decimal
    Private mClientID As Integer
    Private mEmailSubject As String
    Private mEmailBody As String
    Private mEmailTo As String
    Private mEmailAttachment As String
    Private mEmailFrom As String
    Private mJobID As Integer
    Private mUserID As Integer
    Private mUserName As String
    ''' <summary>
    ''' Built by BuildJobQuote before the transaction opens and saved inside it, only when a quote
    ''' was added.
    ''' </summary>
    Private mJobQuote As JobData.JobQuote.QuoteHeader
    Private mQuoteStream As System.IO.MemoryStream
    Private mQuoteFilename As String
    'Flags
    Private mAddScopeType As Boolean
    Private mAddNotes As Boolean
    Private mAddSetPrice As Boolean
    Private mAddQuotedPrice As Boolean
    Private mAddTimeAndMaterials As Boolean
    Private mAddCustomerEmail As Boolean
    Private mAddStatus As Boolean
    Private mAddQuote As Boolean

    ''' <summary>
    ''' Every flag starts False, so Save only touches the groups whose Add method was called.
    ''' </summary>
    Public Sub New(ByVal jobID As Integer, ByVal userID As Integer, ByVal userName As String)
        mJobID = jobID
        mUserID = userID
        mUserName = userName
        mAddCustomerEmail = False
        mAddNotes = False
        mAddQuotedPrice = False
        mAddScopeType = False
        mAddSetPrice = False
        mAddTimeAndMaterials = False
        mAddStatus = False
        mAddQuote = False
    End Sub
    Public Sub AddScopeType(ByVal scopeTypeID As Integer, ByVal workTypeID As Integer, ByVal soW As String, ByVal adminHours As Decimal)
        mAddScopeType = True
        mScopeTypeID = scopeTypeID
        mWorkTypeID = workTypeID
        mScopeOfWork = soW
        mAdminHours = adminHours
    End Sub
    Public Sub AddSoWNotes(ByVal notes As List(Of Integer))
        mAddNotes = True
        mNotes = notes
    End Sub
    Public Sub AddSetPrice(ByVal setPrices As Dictionary(Of Integer, Integer))
        mAddSetPrice = True
        mSetPrices = setPrices
    End Sub
    Public Sub AddQuotedPrice(ByVal quotedPrice As Decimal, ByVal markup As Decimal)
        mAddQuotedPrice = True
        mVendorPrice = quotedPrice
        mMarkup = markup
    End Sub
    Public Sub AddTimeAndMaterials(ByVal hourlyRate As Decimal, ByVal materialsMarkup As Decimal, ByVal clientID As Integer)
        mAddTimeAndMaterials = True
        mHourlyRate = hourlyRate
        mMaterialsMarkup = materialsMarkup
        mClientID = clientID
    End Sub
    Public Sub AddCustomerEmail(ByVal emailSubject As String, ByVal emailBody As String, ByVal emailTo As String, ByVal emailFrom As String, ByVal emailAttachmentFilename As String)
        mAddCustomerEmail = True
        mEmailBody = emailBody
        mEmailSubject = emailSubject
        mEmailTo = emailTo
        mEmailFrom = emailFrom
        mEmailAttachment = emailAttachmentFilename
    End Sub
    Public Sub AddStatus()
        mAddStatus = True
    End Sub
    Public Sub AddQuote(ByVal ms As System.IO.MemoryStream, ByVal filename As String)
        mAddQuote = True
        mQuoteStream = ms
        mQuoteFilename = filename
    End Sub

    ''' <summary>
    ''' Returns True on commit; on failure it rolls back and rethrows rather than returning False.
    ''' </summary>
    Public Function Save() As Boolean
        Dim result As Boolean = False
        ' Runs first so that a missing hourly rate throws before any diffing, loading or writing
        ' happens.
        LookupAdminUser()

        Dim newSetPrices As DataTable = Nothing
        Dim alteredSetPrices As DataTable = Nothing
        Dim removedSetPrices As DataTable = Nothing
        If mAddSetPrice Then
            ' The three tables are filled through ByRef parameters and are only used later if
            ' mAddSetPrice is set.
            BuildSetPrices(newSetPrices, removedSetPrices, alteredSetPrices)
        End If

        Dim thisJob As ScheduledJobDetails = GetSaveJob()

        ' Must follow LookupAdminUser, because the admin quote line uses mAdminRate.
        If mAddQuote Then BuildJobQuote()

        Dim AddNoteList As DataTable = Nothing
        Dim RemoveNoteList As DataTable = Nothing
        Dim RemovedNoteItems As List(Of QuoteInclusion) = Nothing
        ' The diff reads the stored inclusions now, before the transaction, so the removed items'
        ' descriptions are still available for the notes written below.
        If mAddNotes Then BuildNoteInclusions(AddNoteList, RemoveNoteList, RemovedNoteItems)

        ' Saving starts here.
        Dim easyBuildID As Integer = JobDetails.GetEasyBuildJobID(mJobID)
        Dim easyBuildUserID As Integer = ApplicationServices.Permission.GetEasyBuildUserID(mUserID)
        Using SqlCon = New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
            SqlCon.Open()
            Using Trans = SqlCon.BeginTransaction
                Try
                    thisJob.Save(SqlCon, Trans)

                    If mAddNotes Then
                        ScheduledJobInclusions.SaveNew(SqlCon, Trans, mJobID, mUserID, AddNoteList)
                        ScheduledJobInclusions.Delete(SqlCon, Trans, mJobID, RemoveNoteList)

                        ' Writes one Data_Change job note per removed inclusion, recording who
                        ' removed it and the inclusion's description.
                        For Each removedItem In RemovedNoteItems
                            Dim note As String = String.Format("{0} removed the note inclusion: ""{1}""", mUserName, removedItem.ItemDescription)
                            Dim jn As New JobNotes(mJobID, note, mUserName, Enums.JobNoteTypes.Data_Change)
                            jn.Save(SqlCon, Trans)
                        Next
                    End If

                    If mAddSetPrice Then
                        ' Applies the diff from BuildSetPrices: added rows are inserted, rows with
                        ' a changed quantity are updated, and rows missing from the new list are
                        ' deleted.
                        ScheduledJobSetPriceList.SaveNew(SqlCon, Trans, mJobID, mUserID, newSetPrices)
                        ScheduledJobSetPriceList.Update(SqlCon, Trans, mJobID, alteredSetPrices)
                        ScheduledJobSetPriceList.Delete(SqlCon, Trans, mJobID, removedSetPrices)
                    End If

                    If mAddCustomerEmail Then
                        Dim note As String = GetEmailNoteText()
                        Dim jn As New JobNotes(mJobID, note, mUserName, Enums.JobNoteTypes.Email_Sent)
                        jn.Save(SqlCon, Trans)
                    End If

                    If mAddStatus Then
                        ' Records the ProvidedQuote status locally and also updates the linked job
                        ' record in the other system, all in the same transaction.
                        JobDetails.InsertJobStatusChange(SqlCon, Trans, mJobID, Enums.JobStatus.ProvidedQuote, mUserID)
                        JobDetails.UpdateEasyBuildJobStatus(SqlCon, Trans, easyBuildID, 5, IIf(easyBuildUserID = 0, 1077, easyBuildUserID))
                    End If

                    If mAddQuote Then
                        mJobQuote.Save(SqlCon, Trans)
                        ' Rewinds the stream so SaveDoc reads it from the beginning, since the
                        ' caller may have just written the PDF into it.
                        mQuoteStream.Position = 0

                        Dim doc As New JobDocs(mJobID, mUserID, Enums.JobAttachmentTypes.Quote)
                        doc.SaveDoc(SqlCon, Trans, mQuoteFilename, mQuoteStream.Length, mQuoteStream, Nothing)
                    End If

                    Trans.Commit()
                    result = True
                Catch ex As Exception
                    result = False
                    Trans.Rollback()
                    Throw ex
                End Try
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Only acts when a scope type was added; the current user becomes the admin user, and their
    ''' hourly rate becomes the admin rate.
    ''' </summary>
    Private Sub LookupAdminUser()
        If mAddScopeType Then
            mAdminUser = mUserID
            Dim adminRate As Decimal? = ApplicationServices.User.GetEmployeeHourlyRate(mUserID)
            If adminRate.HasValue Then
                ' The Nullable value is known to exist here, so the conversion to Decimal cannot
                ' fail.
                mAdminRate = adminRate
            Else
                Throw New DataException("User does not have a recovery hourly rate set in EasyBuild Finance.")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Loads the stored job and overwrites only the fields of the flagged groups, so fields in
    ''' unflagged groups keep their stored values when the job is saved.
    ''' </summary>
    Private Function GetSaveJob() As JobData.ScheduledJobDetails
        Dim thisJob As New JobData.ScheduledJobDetails(mJobID)
        thisJob.Load()

        If mAddScopeType Then
            thisJob.ScopeTypeID = mScopeTypeID
            thisJob.ScopeOfWork = mScopeOfWork
            thisJob.ScheduledWorkTypeID = mWorkTypeID
            thisJob.AdminHours = mAdminHours
            thisJob.AdminRate = mAdminRate
            thisJob.AdminUser = mAdminUser
        End If

        If mAddQuotedPrice Then
            thisJob.QuotePrice = mVendorPrice
            thisJob.QuoteMarkup = mMarkup
        End If

        If mAddTimeAndMaterials Then
            thisJob.HourlyRate = mHourlyRate
            thisJob.MaterialsMarkup = mMaterialsMarkup
        End If

        If mAddQuote Then
            thisJob.QuoteAttached = True
        End If

        Return thisJob
    End Function
    ''' <summary>
    ''' Produces, for example, "From: a\nTo: b\nSubject: c\n\nEmail Body: d", adding an Attachment
    ''' line after Subject only when a filename was given.
    ''' </summary>
    Private Function GetEmailNoteText() As String
        Dim sb As New StringBuilder
        sb.AppendLine("From: " + mEmailFrom)
        sb.AppendLine("To: " + mEmailTo)
        sb.AppendLine("Subject: " + mEmailSubject)
        If Not String.IsNullOrEmpty(mEmailAttachment) Then sb.AppendLine("Attachment: " + mEmailAttachment)
        sb.AppendLine()
        sb.AppendLine("Email Body: " + mEmailBody)

        Return sb.ToString
    End Function
    ''' <summary>
    ''' Turns IDs into a single-column table passed to the data layer; Nothing yields an empty table
    ''' with the same schema. AcceptChanges marks the new rows as Unchanged.
    ''' </summary>
    Private Function BuildKeyList(ByVal items As List(Of Integer)) As DataTable
        Dim dt As DataTable = Functions.CreateKeyList()
        If Not items Is Nothing Then
            For Each n In items

                Dim dr As DataRow = dt.NewRow
                dr.Item("ID") = n
                dt.Rows.Add(dr)
            Next
            dt.AcceptChanges()
        End If
        Return dt
    End Function
    ''' <summary>
    ''' Same as BuildKeyList but with two columns, ID from the dictionary key and ForeignID from the
    ''' value (the quantity for set prices).
    ''' </summary>
    Private Function BuildForeignKeyList(ByVal items As Dictionary(Of Integer, Integer)) As DataTable
        Dim dt As DataTable = Functions.CreateForeignKeyList()
        If Not items Is Nothing Then
            For Each p In items
                Dim dr As DataRow = dt.NewRow
                dr.Item("ID") = p.Key
                dr.Item("ForeignID") = p.Value
                dt.Rows.Add(dr)
            Next
            dt.AcceptChanges()
        End If
        Return dt
    End Function
    ''' <summary>
    ''' Builds quote lines and totals. Example: admin rate 50 × 2 hours gives 100 for both cost and
    ''' price; a vendor price of 1000 with markup 0.1 adds price 1100 and cost 1000; the totals
    ''' become price 1200 and cost 1100, and with a GST of 0.1 the header reads 1,320.00 GST Inc.
    ''' </summary>
    Private Sub BuildJobQuote()
        Dim quoteItems As New List(Of JobQuote.QuoteItem)

        Dim worksUnapprovedPrice As Decimal = 0
        Dim finalBuildPrice As Decimal = 0
        Dim worksCost As Decimal = 0

        Dim errMsg As String = String.Empty
        ' GetNumberFromDefaults reports failure through errMsg, so any non-empty message aborts
        ' the quote.
        Dim GST As Decimal = CDec(Defaults.GetNumberFromDefaults("GST", errMsg))
        If Not errMsg.Equals(String.Empty) Then Throw New DataException("Could not find value for GST : " + errMsg)

        ' Admin Line
        Dim adminItem As New JobQuote.QuoteItem("Job Administration", mAdminRate, mAdminRate, mAdminHours, Enums.QuoteItemType.Admin, mUserID, 0, 0, 0, 0, 0, 0)
        worksCost += mAdminRate * mAdminHours
        worksUnapprovedPrice += mAdminRate * mAdminHours
        quoteItems.Add(adminItem)
        '
        ' Contractor Line
        If mAddQuotedPrice Then
            Dim contractorItem As New JobQuote.QuoteItem("Contractor Quote", mVendorPrice + (mVendorPrice * mMarkup), mVendorPrice, 1, Enums.QuoteItemType.ContractorQuotedPrice, mUserID, 0, 0, 0, 0, 0, 0)
            worksCost += mVendorPrice
            worksUnapprovedPrice += mVendorPrice + (mVendorPrice * mMarkup)
            quoteItems.Add(contractorItem)
        End If
        '
        ' Labour and Material
        If mAddTimeAndMaterials Then
            ' The vendor assigned to the job supplies the recovery rate; Load returns an error
            ' message, which is empty on success.
            Dim contractor As New JobData.JobVendor(mJobID)
            Dim thisMsg As String = contractor.Load
            If Not thisMsg.Equals(String.Empty) Then
                Throw New DataException("Could not load contractor : " + thisMsg)
            End If
            Dim recoveryPriceProViderID As Integer = contractor.VendorID
            Dim recoveryHourlyRate As Decimal = Vendor.GetVendorHourlyRate(recoveryPriceProViderID, mClientID, Enums.PriceTypes.InHours)

            ' The labour and materials lines both have quantity 0 and are left out of the totals;
            ' only the labour line carries the charge and recovery rates.
            Dim labourItem As New JobQuote.QuoteItem("Placeholder", mHourlyRate, recoveryHourlyRate, 0, Enums.QuoteItemType.Labour, mUserID, 0, 0, 0, 0, 0, 0)
            Dim materialsItem As New JobQuote.QuoteItem("PlaceHolder", 0, 0, 0, Enums.QuoteItemType.Materials, mUserID, 0, 0, 0, 0, 0, 0)

            quoteItems.Add(labourItem)
            quoteItems.Add(materialsItem)

        End If
        '  
        'Setprices
        If mAddSetPrice Then
            Dim setPriceForeignKeyList As DataTable = BuildForeignKeyList(mSetPrices)
            ' Each returned product's ID is used to index mSetPrices for its quantity, so every
            ' returned ID is expected to be a key there.
            Dim setPriceItems As List(Of SetPriceProduct) = SetPriceProduct.GetSetPriceProducts(setPriceForeignKeyList)
            For Each sp In setPriceItems
                Dim setPriceQuoteItem As New JobQuote.QuoteItem(sp.ItemDescription, sp.Price, sp.Cost, mSetPrices(sp.ID), Enums.QuoteItemType.SetPriceProduct, mUserID, 0, 0, 0, 0, 0, 0)
                worksCost += sp.Cost * mSetPrices(sp.ID)
                worksUnapprovedPrice += sp.Price * mSetPrices(sp.ID)
                quoteItems.Add(setPriceQuoteItem)
            Next
        End If

        ' finalBuildPrice is never changed above, so the header always passes 0 for it.
        Dim headerDescription As String = FormatCurrency(worksUnapprovedPrice + (worksUnapprovedPrice * GST), -1, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)

        mJobQuote = New JobData.JobQuote.QuoteHeader(mJobID, Nothing, "Scheduled Works Job - " + headerDescription + " GST Inc", worksUnapprovedPrice, worksCost, finalBuildPrice, mUserID, quoteItems)
    End Sub
    ''' <summary>
    ''' Splits the requested note IDs into additions and removals. List.Find returns 0 when nothing
    ''' matches, so a match is only detected for non-zero IDs.
    ''' </summary>
    Private Sub BuildNoteInclusions(ByRef AddKeyList As DataTable, ByRef RemoveKeyList As DataTable, ByRef RemovedNoteItems As List(Of QuoteInclusion))
        Dim addNotes As New List(Of Integer)
        Dim removeNotes As New List(Of Integer)
        Dim existingNotes As List(Of Integer) = JobData.ScheduledJobInclusions.GetJobInclusions(mJobID)

        For Each n In mNotes
            Dim match As Integer = existingNotes.Find(Function(x) x = n)
            If match = 0 Then addNotes.Add(n)
        Next
        For Each n In existingNotes
            Dim match As Integer = mNotes.Find(Function(x) x = n)
            If match = 0 Then removeNotes.Add(n)
        Next

        AddKeyList = BuildKeyList(addNotes)
        RemoveKeyList = BuildKeyList(removeNotes)
        ' Looks up the removed inclusions while they still exist, so Save can quote their
        ' descriptions in job notes.
        RemovedNoteItems = QuoteInclusion.GetQuoteInclusions(RemoveKeyList)
    End Sub
    ''' <summary>
    ''' Example: stored {10:2, 11:1} and requested {10:3, 12:1} give altered {10:3}, new {12:1} and
    ''' removed [11]; an entry with the same quantity in both lists is left untouched.
    ''' </summary>
    Private Sub BuildSetPrices(ByRef newSetPrices As DataTable, ByRef removedSetPrices As DataTable, ByRef alteredSetPrices As DataTable)
        Dim addSetPrice As New Dictionary(Of Integer, Integer)
        Dim alteredSetPrice As New Dictionary(Of Integer, Integer)
        Dim removeSetPrice As New List(Of Integer)

        'Get all the set prices on the job
        Dim existingSetPrices As Dictionary(Of Integer, Integer) = JobData.ScheduledJobSetPriceList.GetJobSetPriceProducts(mJobID)

        'Compare the new prices.

        ' Structure:
        '   key = ID
        '   Value = quantity. 

        For Each newSetPrice In mSetPrices
            Dim existingQuantity As Integer = 0
            If existingSetPrices.TryGetValue(newSetPrice.Key, existingQuantity) Then
                If existingQuantity <> newSetPrice.Value Then alteredSetPrice.Add(newSetPrice.Key, newSetPrice.Value)
            Else
                addSetPrice.Add(newSetPrice.Key, newSetPrice.Value)
            End If
        Next
        'If there are any set prices not in the new prices then mark them as to be deleted
        For Each existingSetPrice In existingSetPrices
            Dim newQuantity As Integer = 0
            If Not mSetPrices.TryGetValue(existingSetPrice.Key, newQuantity) Then removeSetPrice.Add(existingSetPrice.Key)
        Next
        ' New and altered entries keep their quantities, as ForeignID in a two-column table, but
        ' removals need only the ID.
        newSetPrices = BuildForeignKeyList(addSetPrice)
        alteredSetPrices = BuildForeignKeyList(alteredSetPrice)
        removedSetPrices = BuildKeyList(removeSetPrice)
    End Sub
End Class
End Namespace
