' Reads and writes job quote data in SQL Server through stored procedures and one inline query, at
' three levels: a job-level quote flag with free-text details, quote headers carrying job amount,
' materials and vendor cost totals, and the line items under each header. A header and its items
' are inserted in one transaction, header first, so that its new ID can be stamped on every item
' before that item is inserted. Accepting or reverting a quote adds or subtracts the header totals
' in the job's pricing and vendor records and writes job notes describing the change. Repricing
' vendor costs rewrites accepted item costs and header totals inside one transaction. Most methods
' open their own connection from DatabaseCore.EasyServiceConn, while overloads taking a connection
' and transaction let callers group several writes.
Imports System.Data.SqlClient

Namespace JobData
    ''' <summary>
    ''' Holds the job-level quote flag and details for one job view row. Its instance methods report
    ''' failure as a returned message instead of throwing, and an empty string means success.
    ''' </summary>
    Public Class JobQuote
        Private JobViewID As Integer
        ''' <summary>
        ''' Set to 1 when the loaded Quote column reads True and to 0 otherwise; it stays 0 when the
        ''' column is null or no row is found.
        ''' </summary>
        Public Quote As Integer = 0
        Public QuoteDetails As String
        Private User As String

        ''' <summary>
        ''' Use this constructor before Load; Quote stays 0 and QuoteDetails stays Nothing until
        ''' Load fills them.
        ''' </summary>
        Public Sub New(ByVal gJobViewID As Integer)
            JobViewID = gJobViewID
        End Sub

        ''' <summary>
        ''' Use this constructor before Save, which writes all four values.
        ''' </summary>
        Public Sub New(ByVal gJobViewID As Integer, ByVal gQuote As Integer, ByVal gQuoteDetails As String, ByVal gUser As String)
            JobViewID = gJobViewID
            Me.Quote = gQuote
            Me.QuoteDetails = gQuoteDetails
            User = gUser
        End Sub

        ''' <summary>
        ''' Returns an empty string on success or an error message; every exception is caught here,
        ''' so the caller must check the result rather than rely on a throw.
        ''' </summary>
        Public Function Load() As String
            Dim response As String = ""
            Dim SQL As String
            Dim cn As SqlConnection
            Dim cm As SqlCommand
            Dim dr As SqlDataReader

            Try
                ' The LEFT JOIN keeps the job view row even when it has no quote detail row, in
                ' which case QuoteDetails comes back null.
                SQL = "SELECT jv.Quote, jq.Details QuoteDetails " & _
                      "FROM DALDEFENJobView jv LEFT JOIN DALDEFENJobQuoteDetail jq ON jq.JobViewID = jv.ID " & _
                      "WHERE jv.ID = @ID"
                cn = New SqlConnection(DatabaseCore.EasyServiceConn)
                Using cn
                    cm = New SqlCommand(SQL, cn)
                    Using cm
                        cm.Connection.Open()
                        cm.CommandType = CommandType.Text
                        cm.Parameters.AddWithValue("@ID", JobViewID)

                        ' CloseConnection ties closing the connection to closing the reader, in
                        ' addition to the enclosing Using blocks.
                        dr = cm.ExecuteReader(CommandBehavior.CloseConnection)
                        Using dr
                            ' If several detail rows match one job view, each pass overwrites the
                            ' fields, so the last row read wins; with no rows both fields keep
                            ' their prior values.
                            While dr.Read()
                                ' A null Quote leaves the field as it was rather than resetting
                                ' it; a True bit becomes 1, anything else 0.
                                If Not IsDBNull(dr.Item("Quote")) Then Quote = CInt(IIf(dr.Item("Quote") = True, 1, 0))
                                ' A null Details value becomes an empty string through ToString,
                                ' not Nothing.
                                QuoteDetails = dr.Item("QuoteDetails").ToString
                            End While
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                response = "Error occurred while retrieving Quote Details. Description: " + ex.Message
            End Try

            Return response
        End Function

        ''' <summary>
        ''' Writes the flag, details and user through the update procedure; like Load, it returns an
        ''' error message instead of throwing.
        ''' </summary>
        Public Function Save() As String
            Dim response As String = String.Empty
            Dim cn As SqlConnection
            Dim cm As SqlCommand

            Try
                cn = New SqlConnection(DatabaseCore.EasyServiceConn)
                Using cn
                    cm = New SqlCommand("prUPD_DALDEFENJobQuote", cn)
                    Using cm
                        cm.CommandType = CommandType.StoredProcedure
                        cm.Connection.Open()

                        cm.Parameters.Add("@JobViewID", SqlDbType.Int)
                        cm.Parameters("@JobViewID").Value = JobViewID

                        ' The integer Quote is sent as a SQL bit, so 0 is sent as false and 1 as
                        ' true.
                        cm.Parameters.Add("@Quote", SqlDbType.Bit)
                        cm.Parameters("@Quote").Value = Quote

                        cm.Parameters.Add("@QuoteDetail", SqlDbType.VarChar, 1000)
                        ' Empty details are sent as NULL; in Visual Basic a Nothing string
                        ' compares equal to an empty one, so an unset QuoteDetails is sent as NULL
                        ' too.
                        cm.Parameters("@QuoteDetail").Value = IIf(QuoteDetails = "", DBNull.Value, QuoteDetails)

                        cm.Parameters.Add("@AddedBy", SqlDbType.VarChar, 20)
                        cm.Parameters("@AddedBy").Value = User

                        cm.ExecuteNonQuery()
                    End Using
                End Using
            Catch ex As Exception
                response = "Error occurred while saving Quote Details. Description: " + ex.Message
            End Try

            Return response
        End Function

        ''' <summary>
        ''' Loads the quote data for the given ID and reports whether the quote flag is set,
        ''' returning the details through the ByRef argument. Unlike Load, failure is raised: a
        ''' non-empty Load message is thrown as a DataException. The argument is cleared first, so
        ''' it is empty whenever False is returned.
        ''' </summary>
        Public Shared Function IsAdditionalWorkRequired(jobID As Integer, ByRef additionalWorkDetails As String) As Boolean
            additionalWorkDetails = String.Empty

            Dim jobQuoteData As New JobQuote(jobID)
            Dim response As String = jobQuoteData.Load()
            If Not response.Equals(String.Empty) Then Throw New DataException(response)

            ' For example, a row with a true Quote bit and details text returns True with that
            ' text; a null or false bit returns False with an empty string.
            If jobQuoteData.Quote = 1 Then
                additionalWorkDetails = jobQuoteData.QuoteDetails
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' A quote header for a job, with its totals and, when built for saving, its line items.
        ''' The header is inserted before the items so that its generated ID can be written onto
        ''' them.
        ''' </summary>
        Public Class QuoteHeader
            Private mID As Integer
            ''' <summary>
            ''' Nullable so that a header with no quote type is saved as NULL.
            ''' </summary>
            Private mQuoteTypeID As Integer?
            Private mDesc As String
            Private mAccepted As Boolean
            Private mJobAmount As Decimal
            Private mVendorAmount As Decimal
            Private mMaterials As Decimal
            Private mJobID As Integer
            Private mInsertedByID As Integer
            Private mInsertedDate As Date
            Private mUserName As String

            ''' <summary>
            ''' Only the first constructor supplies the items; Save iterates over them after the
            ''' header insert.
            ''' </summary>
            Private mItems As List(Of QuoteItem)

            Public ReadOnly Property QuoteHeaderID As Integer
                Get
                    Return mID
                End Get
            End Property

            Public ReadOnly Property Description As String
                Get
                    Return mDesc
                End Get
            End Property

            Public ReadOnly Property Accepted As Boolean
                Get
                    Return mAccepted
                End Get
            End Property

            Public ReadOnly Property JobAmount As Decimal
                Get
                    Return mJobAmount
                End Get
            End Property

            Public ReadOnly Property Materials As Decimal
                Get
                    Return mMaterials
                End Get
            End Property

            Public ReadOnly Property VendorCost As Decimal
                Get
                    Return mVendorAmount
                End Get
            End Property

            ''' <summary>
            ''' Builds a new header for insertion; its ID stays 0 until Save assigns the one
            ''' returned by the insert.
            ''' </summary>
            Public Sub New(jobID As Integer, QuoteTypeID As Integer?, Desc As String, jobAmount As Decimal, vendorAmount As Decimal, materials As Decimal, userID As Integer, items As List(Of QuoteItem))
                mJobID = jobID
                mQuoteTypeID = QuoteTypeID
                mDesc = Desc
                mJobAmount = jobAmount
                mVendorAmount = vendorAmount
                mMaterials = materials
                mInsertedByID = userID
                mItems = items
            End Sub

            ''' <summary>
            ''' Identifies an existing header for Load, which fills the description, accepted flag
            ''' and amounts.
            ''' </summary>
            Public Sub New(jobID As Integer, quoteID As Integer)
                mJobID = jobID
                mID = quoteID
            End Sub

            ''' <summary>
            ''' Runs the header and item inserts in one transaction. Any exception rolls all of them
            ''' back and becomes the returned message, so an empty string means everything was
            ''' committed.
            ''' </summary>
            Public Function Save() As String
                Dim response As String = String.Empty

                Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    cn.Open()

                    Using tr = cn.BeginTransaction
                        Try
                            Save(cn, tr)
                            tr.Commit()
                        Catch ex As Exception
                            tr.Rollback()
                            response = "Error saving Job Quote : " & ex.Message
                        End Try
                    End Using
                End Using

                Return response
            End Function

            ''' <summary>
            ''' Does the inserts on a caller's connection and transaction without committing, so a
            ''' caller can include the quote in a larger unit of work. A zero header ID aborts
            ''' before any item is written.
            ''' </summary>
            Public Sub Save(cn As SqlConnection, tr As SqlTransaction)
                Dim id As Integer = SaveHeader(cn, tr)
                ' The ID is stored even when it is zero, before the check below throws.
                mID = id

                If id = 0 Then
                    Throw New DataException("No Job Quote Header ID created")
                End If

                For Each item As QuoteItem In mItems
                    ' Each item needs the header ID before saving, because QuoteItem.Save throws
                    ' when it is 0.
                    item.QuoteHeaderID = id
                    item.Save(cn, tr)
                Next
            End Sub

            ''' <summary>
            ''' Fills the header's fields by job ID and header ID; with several rows the last one
            ''' read wins, and with none the fields keep their values.
            ''' </summary>
            Public Sub Load()
                Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using cm As New SqlCommand("prSEL_DALDEFENJobQuoteHeader", cn)
                        cm.CommandType = CommandType.StoredProcedure
                        cm.Connection.Open()
                        cm.Parameters.AddWithValue("@JobID", mJobID)
                        cm.Parameters.AddWithValue("@ID", mID)
                        ' NULL is sent for @Accepted here, while GetQuoteHeadersDT always sends a
                        ' Boolean.
                        cm.Parameters.AddWithValue("@Accepted", DBNull.Value)

                        Using reader As SqlDataReader = cm.ExecuteReader(CommandBehavior.CloseConnection)
                            While reader.Read
                                ' Null columns fall back to an empty description, False and zero
                                ' amounts; IIf returns Object, which Visual Basic converts
                                ' implicitly to each field's type.
                                mDesc = IIf(IsDBNull(reader.Item("Description")), String.Empty, reader.Item("Description"))
                                mAccepted = IIf(IsDBNull(reader.Item("Accepted")), False, reader.Item("Accepted"))
                                mJobAmount = IIf(IsDBNull(reader.Item("JobAmount")), 0, reader.Item("JobAmount"))
                                mMaterials = IIf(IsDBNull(reader.Item("Materials")), 0, reader.Item("Materials"))
                                mVendorAmount = IIf(IsDBNull(reader.Item("VendorCost")), 0, reader.Item("VendorCost"))
                            End While
                        End Using
                    End Using
                End Using
            End Sub

            Public Shared Function GetQuoteHeadersDT(jobID As Integer, accepted As Boolean, Optional QuoteTypeID As Integer = 0) As DataTable
                Dim ds As New DataSet

                Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using cm As New SqlCommand("prSEL_DALDEFENJobQuoteHeader", cn)
                        cm.CommandType = CommandType.StoredProcedure
                        cm.Connection.Open()

                        cm.Parameters.AddWithValue("@JobID", jobID)
                        cm.Parameters.AddWithValue("@Accepted", accepted)
                        If QuoteTypeID > 0 Then
                            cm.Parameters.AddWithValue("@QuoteTypeID", QuoteTypeID)
                        End If
                        Using da As New SqlDataAdapter(cm)
                            da.Fill(ds)
                        End Using
                    End Using
                End Using

                Return ds.Tables(0)
            End Function

            ''' <summary>
            ''' Runs the same query on a caller-supplied connection, optionally enlisted in the
            ''' caller's transaction.
            ''' </summary>
            Public Shared Function GetQuoteHeadersDT(cn As SqlConnection, jobID As Integer, accepted As Boolean, Optional QuoteTypeID As Integer = 0, Optional tr As SqlTransaction = Nothing) As DataTable
                Dim ds As New DataSet

                Using cm As New SqlCommand("prSEL_DALDEFENJobQuoteHeader", cn, tr)
                    cm.CommandType = CommandType.StoredProcedure
                    ' A closed connection is opened here and left open for the caller to close; an
                    ' open one (with the caller's transaction tr) is used as it is.
                    If cn.State <> ConnectionState.Open Then cm.Connection.Open()

                    cm.Parameters.AddWithValue("@JobID", jobID)
                    cm.Parameters.AddWithValue("@Accepted", accepted)
                    If QuoteTypeID > 0 Then
                        cm.Parameters.AddWithValue("@QuoteTypeID", QuoteTypeID)
                    End If
                    Using da As New SqlDataAdapter(cm)
                        da.Fill(ds)
                    End Using
                End Using

                Return ds.Tables(0)
            End Function

            ''' <summary>
            ''' Builds drop-down entries from each header row's ID and Description, both as strings.
            ''' A Nothing accepted value is sent as a NULL bit rather than being left out.
            ''' </summary>
            Public Shared Function GetQuoteHeadersForDDL(jobID As Integer, accepted As Boolean?) As List(Of EasyLinkListItem)
                Dim HeadersList As List(Of EasyLinkListItem) = New List(Of EasyLinkListItem)()

                Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using cm As New SqlCommand("prSEL_DALDEFENJobQuoteHeader", cn)
                        cm.CommandType = CommandType.StoredProcedure
                        cm.Connection.Open()

                        cm.Parameters.AddWithValue("@JobID", jobID)
                        Dim SqlParamAccepted As SqlParameter = New SqlParameter("@Accepted", SqlDbType.Bit)
                        If accepted.HasValue Then
                            SqlParamAccepted.Value = accepted.Value
                        Else
                            SqlParamAccepted.Value = DBNull.Value
                        End If

                        cm.Parameters.Add(SqlParamAccepted)

                        Using dr As SqlDataReader = cm.ExecuteReader(CommandBehavior.CloseConnection)
                            While dr.Read()
                                HeadersList.Add(New EasyLinkListItem(dr("ID").ToString, dr("Description").ToString))
                            End While
                        End Using
                    End Using
                End Using

                Return HeadersList
            End Function

            ''' <summary>
            ''' Does a single update on a fresh connection outside any transaction; the inner
            ''' overload opens it and the Using block closes it.
            ''' </summary>
            Public Shared Sub UpdateQuoteAccepted(quoteHeaderID As Integer, accepted As Boolean)
                Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    UpdateQuoteAccepted(cn, Nothing, quoteHeaderID, accepted)
                End Using
            End Sub

            ''' <summary>
            ''' Only forwards to the protected overload, whose argument order differs.
            ''' </summary>
            Public Shared Sub UpdateQuoteAccepted(quoteHeaderID As Integer, accepted As Boolean, cn As SqlConnection, tr As SqlTransaction)
                UpdateQuoteAccepted(cn, tr, quoteHeaderID, accepted)
            End Sub

            ''' <summary>
            ''' Sets a header's accepted flag through the update procedure. It opens the connection
            ''' if closed and attaches the transaction to the command when one is given.
            ''' </summary>
            Protected Friend Shared Sub UpdateQuoteAccepted(cn As SqlConnection, tr As SqlTransaction, quoteHeaderID As Integer, accepted As Boolean)
                Using cm As SqlCommand = cn.CreateCommand
                    If cm.Connection.State <> ConnectionState.Open Then cm.Connection.Open()
                    If tr IsNot Nothing Then cm.Transaction = tr

                    cm.CommandText = "prUPD_DALDEFENJobQuoteHeader"
                    cm.CommandType = CommandType.StoredProcedure
                    cm.Parameters.AddWithValue("@QuoteHeaderID", quoteHeaderID)
                    cm.Parameters.AddWithValue("@Accepted", accepted)

                    cm.ExecuteNonQuery()
                End Using
            End Sub

            ''' <summary>
            ''' Looks up accepted items for the job named in the first header row and returns True
            ''' if any of them is not an original callout. Only that first row's JobID is used, so
            ''' the items cover the whole job, not just the headers in the table. quoteItems is
            ''' replaced only when the table has rows and the JobID parses; otherwise it keeps the
            ''' caller's value and False is returned.
            ''' </summary>
            Public Shared Function HasAcceptedQuotes(ByVal quoteHeaders As DataTable, ByRef quoteItems As DataTable) As Boolean
                Dim hasAcceptedQuoteItems As Boolean = False

                If quoteHeaders.Rows.Count > 0 Then
                    Dim JobID As Integer = 0
                    If Integer.TryParse(quoteHeaders.Rows(0).Item("JobID"), JobID) Then
                        quoteItems = JobData.JobQuote.QuoteItem.GetQuoteItemsByJobDT(JobID, True)
                        hasAcceptedQuoteItems = JobData.JobQuote.QuoteItem.HasAcceptedQuotes(quoteItems)
                    End If
                End If

                Return hasAcceptedQuoteItems
            End Function

            ''' <summary>
            ''' Moves one header's totals into or out of the job's prices and vendor cost, then
            ''' writes price and cost notes. Add proceeds only for a header not yet accepted and
            ''' adds its amounts; Revert proceeds only for an accepted header and subtracts them.
            ''' The return value says whether anything was applied. The header's own accepted flag
            ''' is not changed here, and each failed save step throws.
            ''' </summary>
            Public Shared Function IntegrateQuoteInToJobPrices(jobID As Integer, quoteHeaderID As Integer, uName As String, userID As Integer, integrationMode As Enums.QuoteIntegrationMode, Optional usedOverride As Boolean = False) As Boolean
                Dim quoteItems As DataTable = JobData.JobQuote.QuoteItem.GetQuoteItemsDT(quoteHeaderID)

                'Add over the job data (prices / costs) based on the specific accepted Quote Header
                Dim JobPrice As New JobPricing(jobID)
                ' The current job amount and materials are read first; they are both the base for
                ' the new totals and the "from" values in the note.
                JobPrice.Load()

                Dim JobVendor As New JobVendor(jobID)
                ' A vendor load failure comes back as a non-empty message and is raised before
                ' anything is written.
                Dim response As String = JobVendor.Load()
                If Not response.Equals(String.Empty) Then
                    Throw New Exception(response)
                End If

                Dim header As New JobQuote.QuoteHeader(jobID, quoteHeaderID)
                header.Load()

                Dim integrationsuccessful As Boolean = False

                ' Any mode other than Add or Revert leaves integrationsuccessful False, so nothing
                ' is written.
                Select Case integrationMode
                    Case Enums.QuoteIntegrationMode.Add
                        If header.Accepted Then
                            integrationsuccessful = False
                        Else
                            ' For Add mode, an unaccepted header is the case that gets
                            ' integrated, so True here means proceed.
                            integrationsuccessful = True 'This is not a mistake
                        End If
                    Case Enums.QuoteIntegrationMode.Revert
                        If header.Accepted Then
                            integrationsuccessful = True
                        Else
                            integrationsuccessful = False
                        End If
                End Select

                If integrationsuccessful Then
                    Dim headerVendorCost As Decimal = header.VendorCost
                    Dim headerMaterials As Decimal = header.Materials
                    Dim headerJobAmount As Decimal = header.JobAmount
                    ' Nothing assigned to a Decimal is zero, so these start at 0 until a mode sets
                    ' them.
                    Dim newVendorAmount As Decimal = Nothing
                    Dim newMaterials As Decimal = Nothing
                    Dim newJobAmount As Decimal = Nothing
                    Dim integrationType As String = String.Empty

                    Select Case integrationMode
                        Case Enums.QuoteIntegrationMode.Add
                            ' Example in Add mode: job amount 200 with header amount 150 gives
                            ' 350, and vendor price 80 with header vendor cost 30 gives 110.
                            ' Revert on the same figures gives 50 and 50.
                            newVendorAmount = JobVendor.VendorPrice + headerVendorCost
                            newMaterials = JobPrice.MaterialSpend + headerMaterials
                            newJobAmount = JobPrice.JobAmount + headerJobAmount
                            integrationType = "acceptance"
                        Case Enums.QuoteIntegrationMode.Revert
                            newVendorAmount = JobVendor.VendorPrice - headerVendorCost
                            newMaterials = JobPrice.MaterialSpend - headerMaterials
                            newJobAmount = JobPrice.JobAmount - headerJobAmount
                            integrationType = "rejection"
                    End Select

                    ' The old job amount is passed alongside the new values, each converted to
                    ' Double for this JobPricing constructor.
                    Dim JP As New JobPricing(jobID, CType(newJobAmount, Double), CType(newMaterials, Double), uName, CType(JobPrice.JobAmount, Double))
                    response = JP.UpdateJobAmount(False)
                    If Not response.Equals(String.Empty) Then
                        Throw New Exception(response)
                    End If

                    ' The vendor and user IDs are kept from the loaded record; only the vendor
                    ' price changes.
                    Dim vend As New JobVendor(jobID, JobVendor.VendorID, JobVendor.UserID, newVendorAmount)
                    response = vend.Save(False)
                    If Not response.Equals(String.Empty) Then
                        Throw New Exception(response)
                    Else
                        ' In both formats {0} is acceptance or rejection and the last placeholder
                        ' is the override suffix; the amounts between are the from and to values.
                        Dim priceChangeMsgFormat As String = "Job prices changed due to {0} of quote{5}." & vbCrLf & "Job amount changed from {1} to {2}." & vbCrLf & "Materials changed from {3} to {4}."
                        Dim costChangeMsgFormat As String = "Job costs changed due to {0} of quote{3}." & vbCrLf & "Vendor Cost changed from {1} to {2}"

                        Dim overrideFormat As String = String.Empty

                        ' The suffix stays empty unless the caller flags a manual override, so it
                        ' simply vanishes from the note.
                        If usedOverride Then
                            overrideFormat = " via manual override"
                        End If

                        ' The price note is written whenever integration proceeds, even when the
                        ' header's job amount and materials are both zero.
                        Dim priceMessage As String = String.Format(priceChangeMsgFormat, integrationType, FormatCurrency(JobPrice.JobAmount), FormatCurrency(newJobAmount), FormatCurrency(JobPrice.MaterialSpend), FormatCurrency(newMaterials), overrideFormat)
                        Dim jobNote As New JobNotes(jobID, priceMessage, uName, Enums.JobNoteTypes.Price_Change)
                        response = jobNote.SaveNotes
                        If Not response.Equals(String.Empty) Then
                            Throw New Exception(response)
                        Else
                            ' A cost note is written only when the vendor price actually changed,
                            ' that is, when the header's vendor cost is non-zero.
                            If Not JobVendor.VendorPrice = newVendorAmount Then
                                Dim costMessage As String = String.Format(costChangeMsgFormat, integrationType, FormatCurrency(JobVendor.VendorPrice), FormatCurrency(newVendorAmount), overrideFormat)
                                jobNote = New JobNotes(jobID, costMessage, uName, Enums.JobNoteTypes.Cost_Change)
                                response = jobNote.SaveNotes
                                If Not response.Equals(String.Empty) Then
                                    Throw New Exception(response)
                                End If
                            End If
                        End If
                    End If
                End If

                ' True only when the mode matched the header's accepted state and every save and
                ' note succeeded; a failed save throws instead of returning False.
                Return integrationsuccessful
            End Function

            ''' <summary>
            ''' Should only be called when EasyAction is changing!
            ''' </summary>
            Public Shared Function UpdateVendorCosts(jobID As Integer, vendorCalloutCost As Decimal, vendorRate As Decimal, ByRef totalVendorCost As Decimal) As Boolean
                ' Reprices every accepted non-materials item of the job: original callout items
                ' take vendorCalloutCost and the rest take vendorRate. Each header's vendor cost
                ' becomes the sum of rate times quantity over its repriced items, and
                ' totalVendorCost returns the sum over all headers. Returns False without writing
                ' anything when the job has no accepted item other than an original callout.
                totalVendorCost = 0D

                ' The header table is only used by HasAcceptedQuotes to find the job ID, and that
                ' call replaces quoteItems with the job's accepted items.
                Dim quoteheaders As DataTable = JobQuote.QuoteHeader.GetQuoteHeadersDT(jobID, True)
                Dim quoteItems As New DataTable

                If QuoteHeader.HasAcceptedQuotes(quoteheaders, quoteItems) Then
                    'Update the accepted quote items
                    Dim HeaderTotal As Decimal = 0D
                    Dim currentHeaderID As Integer = 0

                    Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                        cn.Open()
                        Using tr As SqlTransaction = cn.BeginTransaction
                            Try
                                ' Headers are totalled by watching QuoteHeaderID change between
                                ' consecutive rows, so each header's rows must be adjacent; a
                                ' header whose rows were split would have its cost written more
                                ' than once, with the last write holding only its last run.
                                For Each dr As DataRow In quoteItems.Rows
                                    If currentHeaderID <> CInt(dr.Item("QuoteHeaderID")) Then
                                        ' On the first row currentHeaderID is still 0, so nothing
                                        ' is written, and adding the zero HeaderTotal leaves the
                                        ' total unchanged.
                                        If currentHeaderID <> 0 Then
                                            'update the last header
                                            UpdateVendorCost(cn, tr, currentHeaderID, HeaderTotal)
                                        End If
                                        totalVendorCost += HeaderTotal
                                        currentHeaderID = CInt(dr.Item("QuoteHeaderID"))
                                        HeaderTotal = 0D
                                    End If

                                    'don't update materials item costs
                                    If CInt(dr.Item("QuoteItemTypeID")) <> Enums.QuoteItemType.Materials Then
                                        ' Example: a header with one callout of quantity 1 and a
                                        ' labour item of quantity 2, with vendorCalloutCost 50 and
                                        ' vendorRate 30, totals 50 + 60 = 110.
                                        If CInt(dr.Item("QuoteItemTypeID")) <> Enums.QuoteItemType.OriginalCallout Then
                                            'update any other type of vendor
                                            JobData.JobQuote.QuoteItem.UpdateVendorCost(cn, tr, CInt(dr.Item("ID")), vendorRate, 0D)
                                            HeaderTotal += vendorRate * CDec(dr.Item("Quantity"))
                                        Else
                                            JobData.JobQuote.QuoteItem.UpdateVendorCost(cn, tr, CInt(dr.Item("ID")), vendorCalloutCost, 0D)
                                            HeaderTotal += vendorCalloutCost * CDec(dr.Item("Quantity"))
                                        End If
                                    End If
                                Next

                                ' The loop only writes a header when the next one starts, so the
                                ' final header is written here.
                                If currentHeaderID <> 0 Then
                                    'update the last header
                                    UpdateVendorCost(cn, tr, currentHeaderID, HeaderTotal)
                                End If

                                tr.Commit()

                            Catch ex As Exception
                                ' Any failing update rolls back all item and header changes in
                                ' this run, and the exception goes on to the caller.
                                tr.Rollback()
                                Throw ex
                            End Try
                        End Using
                    End Using

                    ' The final header's total is added after the transaction; earlier headers
                    ' were added inside the loop. With the example above as the only header,
                    ' totalVendorCost ends at 110.
                    totalVendorCost += HeaderTotal

                    Return True
                End If

                Return False
            End Function

            ''' <summary>
            ''' Runs the delete procedure for one header on the caller's connection, opening it if
            ''' closed and enlisting the transaction when one is given.
            ''' </summary>
            Public Shared Sub DeleteQuote(QuoteHeaderID As Integer, cn As SqlConnection, tr As SqlTransaction)
                Using cm As SqlCommand = cn.CreateCommand
                    If cm.Connection.State <> ConnectionState.Open Then cm.Connection.Open()
                    If tr IsNot Nothing Then cm.Transaction = tr

                    cm.CommandText = "prDEL_DALDEFENJobQuote"
                    cm.CommandType = CommandType.StoredProcedure
                    cm.Parameters.AddWithValue("@QuoteHeaderID", QuoteHeaderID)

                    cm.ExecuteNonQuery()
                End Using
            End Sub

            ''' <summary>
            ''' Inserts the header and returns the first column of the first row the procedure
            ''' yields as the new ID, or 0 when it yields no rows, which Save treats as failure.
            ''' </summary>
            Private Function SaveHeader(cn As SqlConnection, trans As SqlTransaction) As Integer
                Dim ID As Integer = 0

                If Not cn.State = ConnectionState.Open Then cn.Open()

                Using cm As SqlCommand = cn.CreateCommand
                    If Not trans Is Nothing Then cm.Transaction = trans
                    cm.CommandText = "prINS_DALDEFENJobQuoteHeader"
                    cm.CommandType = CommandType.StoredProcedure
                    cm.Parameters.AddWithValue("@JobID", mJobID)
                    ' A missing quote type goes to the database as NULL.
                    cm.Parameters.AddWithValue("@QuoteTypeID", IIf(mQuoteTypeID Is Nothing, DBNull.Value, mQuoteTypeID))
                    cm.Parameters.AddWithValue("@Description", mDesc)
                    cm.Parameters.AddWithValue("@JobAmount", mJobAmount)
                    cm.Parameters.AddWithValue("@VendorAmount", mVendorAmount)
                    cm.Parameters.AddWithValue("@Materials", mMaterials)
                    cm.Parameters.AddWithValue("@InsertedByID", mInsertedByID)

                    Dim response As Object = cm.ExecuteScalar

                    If Not response Is Nothing Then
                        ID = CInt(response)
                    End If
                End Using

                Return ID
            End Function

            ''' <summary>
            ''' Overwrites one header's vendor cost; UpdateVendorCosts calls it inside its
            ''' transaction with the summed item costs.
            ''' </summary>
            Public Shared Sub UpdateVendorCost(cn As SqlConnection, tr As SqlTransaction, quoteHeaderID As Integer, vendorCost As Decimal)
                Using cm As SqlCommand = New SqlCommand("prUPD_DALDEFENJobQuoteHeader", cn)
                    If Not tr Is Nothing Then cm.Transaction = tr
                    cm.CommandType = CommandType.StoredProcedure
                    If Not cn.State = ConnectionState.Open Then cm.Connection.Open()
                    cm.Parameters.AddWithValue("@QuoteHeaderID", quoteHeaderID)
                    cm.Parameters.AddWithValue("@VendorCost", vendorCost)

                    cm.ExecuteNonQuery()
                End Using
            End Sub
        End Class

        ''' <summary>
        ''' One line of a quote: unit client and vendor amounts with a quantity and item type, plus
        ''' optional glass-item sizes and multi-panel discounts.
        ''' </summary>
        Public Class QuoteItem
            Private mID As Integer
            Private mHeaderID As Integer
            Private mDesc As String
            Private mClientAmount As Decimal
            Private mVendorAmount As Decimal
            Private mQuantity As Decimal
            ''' <summary>
            ''' The item type drives repricing in UpdateVendorCosts: materials are skipped and
            ''' original callouts get the callout cost.
            ''' </summary>
            Private mItemType As Enums.QuoteItemType

            ''' <summary>
            ''' Save writes these glass and discount fields, sending zero as NULL; Load reads back
            ''' only the glass item and size IDs.
            ''' </summary>
            Private mGlassItemID As Integer
            Private mGlassItemSizeID As Integer
            Private mGlassItemHeight As Decimal
            Private mGlassItemWidth As Decimal
            Private mClientMultiplePanelDiscountAmount As Decimal
            Private mVendorMultiplePanelDiscountAmount As Decimal

            Private mInsertedByID As Integer


            ''' <summary>
            ''' Settable so that QuoteHeader.Save can stamp the header's new ID on each item before
            ''' inserting it.
            ''' </summary>
            Public Property QuoteHeaderID As Integer
                Get
                    Return mHeaderID
                End Get
                Set(value As Integer)
                    mHeaderID = value
                End Set
            End Property

            Public ReadOnly Property Description As String
                Get
                    Return mDesc
                End Get
            End Property

            Public ReadOnly Property ClientAmount As Decimal
                Get
                    Return mClientAmount
                End Get
            End Property

            ''' <summary>
            ''' Builds an item for insertion; the header ID stays 0 and must be set before Save.
            ''' Optional values default to zero, which Save stores as NULL.
            ''' </summary>
            Public Sub New(desc As String, clientAmount As Decimal, vendorAmount As Decimal, qty As Decimal, type As Enums.QuoteItemType, userID As Integer, _
                           Optional GlassItemID As Integer = 0, _
                           Optional GlassItemSizeID As Integer = 0, _
                           Optional GlassItemHeight As Decimal = 0D, _
                           Optional GlassItemWidth As Decimal = 0D, _
                           Optional ClientMultiplePanelDiscountAmount As Decimal = 0D, _
                           Optional VendorMultiplePanelDiscountAmount As Decimal = 0D _
                           )
                mDesc = desc
                mClientAmount = clientAmount
                mVendorAmount = vendorAmount
                mQuantity = qty
                mItemType = type

                mInsertedByID = userID
                mGlassItemID = GlassItemID
                mGlassItemSizeID = GlassItemSizeID
                mGlassItemHeight = GlassItemHeight
                mGlassItemWidth = GlassItemWidth
                mClientMultiplePanelDiscountAmount = ClientMultiplePanelDiscountAmount
                mVendorMultiplePanelDiscountAmount = VendorMultiplePanelDiscountAmount
            End Sub

            ''' <summary>
            ''' Identifies an existing item for Load.
            ''' </summary>
            Public Sub New(quoteItemID As Integer)
                mID = quoteItemID
            End Sub

            ''' <summary>
            ''' Reads one item by ID; null columns become zero or an empty description, and with
            ''' several rows the last one read wins.
            ''' </summary>
            Public Sub Load()
                Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using cm As New SqlCommand("prSEL_DALDEFENJobQuoteItem", cn)
                        cm.CommandType = CommandType.StoredProcedure
                        cm.Parameters.AddWithValue("@QuoteItemID", mID)
                        cm.Connection.Open()

                        Using dr As SqlDataReader = cm.ExecuteReader(CommandBehavior.CloseConnection)
                            While dr.Read()
                                mClientAmount = IIf(IsDBNull(dr.Item("ClientUnitAmount")), 0, dr.Item("ClientUnitAmount"))
                                mDesc = IIf(IsDBNull(dr.Item("Description")), String.Empty, dr.Item("Description"))
                                mQuantity = IIf(IsDBNull(dr.Item("Quantity")), 0, dr.Item("Quantity"))
                                mHeaderID = IIf(IsDBNull(dr.Item("QuoteHeaderID")), 0, dr.Item("QuoteHeaderID"))
                                mItemType = IIf(IsDBNull(dr.Item("QuoteItemTypeID")), 0, dr.Item("QuoteItemTypeID"))
                                mVendorAmount = IIf(IsDBNull(dr.Item("VendorUnitAmount")), 0, dr.Item("VendorUnitAmount"))
                                mGlassItemID = IIf(IsDBNull(dr.Item("GlassItemID")), 0, dr.Item("GlassItemID"))
                                mGlassItemSizeID = IIf(IsDBNull(dr.Item("GlassItemSizeID")), 0, dr.Item("GlassItemSizeID"))
                            End While
                        End Using
                    End Using
                End Using
            End Sub

            ''' <summary>
            ''' Returns the items of one header on a connection it opens and closes itself.
            ''' </summary>
            Public Shared Function GetQuoteItemsDT(headerID As Integer) As DataTable
                Dim ds As New DataSet

                Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using cm As New SqlCommand("prSEL_DALDEFENJobQuoteItem", cn)
                        cm.CommandType = CommandType.StoredProcedure
                        cm.Connection.Open()

                        cm.Parameters.AddWithValue("@QuoteHeaderID", headerID)

                        Using da As New SqlDataAdapter(cm)
                            da.Fill(ds)
                        End Using
                    End Using
                End Using

                Return ds.Tables(0)
            End Function

            ''' <summary>
            ''' Opens a connection, delegates to the overload without a transaction, and disposes
            ''' the connection when the Using block exits, including on the return.
            ''' </summary>
            Public Shared Function GetQuoteItemsByJobDT(jobID As Integer, accepted As Boolean, Optional QuoteTypeID As Integer = 0) As DataTable
                Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    cn.Open()
                    Return GetQuoteItemsByJobDT(cn, jobID, accepted, QuoteTypeID, Nothing)
                End Using
            End Function

            ''' <summary>The quote items of a job on the caller's open connection and its transaction (or Nothing).</summary>
            Public Shared Function GetQuoteItemsByJobDT(cn As SqlConnection, jobID As Integer, accepted As Boolean, QuoteTypeID As Integer, tr As SqlTransaction) As DataTable
                Dim ds As New DataSet

                Using cm As New SqlCommand("prSEL_DALDEFENJobQuoteItem", cn, tr)
                    cm.CommandType = CommandType.StoredProcedure
                    cm.Parameters.AddWithValue("@JobID", jobID)
                    cm.Parameters.AddWithValue("@Accepted", accepted)
                    ' Zero or less leaves @QuoteTypeID out, as in the header queries.
                    If QuoteTypeID > 0 Then
                        cm.Parameters.AddWithValue("@QuoteTypeID", QuoteTypeID)
                    End If
                    Using da As New SqlDataAdapter(cm)
                        da.Fill(ds)
                    End Using
                End Using

                Return ds.Tables(0)
            End Function

            ''' <summary>
            ''' Uses the same filters as GetQuoteItemsByJobDT but runs the glass item procedure, on
            ''' its own connection.
            ''' </summary>
            Public Shared Function GetGlassQuoteItemsByJobDT(jobID As Integer, accepted As Boolean, Optional QuoteTypeID As Integer = 0) As DataTable
                Dim ds As New DataSet

                Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using cm As New SqlCommand("prSEL_DALDEFENJobGlassQuoteItem", cn)
                        cm.CommandType = CommandType.StoredProcedure
                        cm.Connection.Open()

                        cm.Parameters.AddWithValue("@JobID", jobID)
                        cm.Parameters.AddWithValue("@Accepted", accepted)
                        If QuoteTypeID > 0 Then
                            cm.Parameters.AddWithValue("@QuoteTypeID", QuoteTypeID)
                        End If
                        Using da As New SqlDataAdapter(cm)
                            da.Fill(ds)
                        End Using
                    End Using
                End Using

                Return ds.Tables(0)
            End Function

            ''' <summary>
            ''' Sets one item's vendor cost; a discount of zero is sent as NULL, so
            ''' UpdateVendorCosts, which passes 0, always sends NULL for it.
            ''' </summary>
            Public Shared Sub UpdateVendorCost(cn As SqlConnection, tr As SqlTransaction, quoteItemID As Integer, vendorCost As Decimal, MultiplePanelDiscountAmount As Decimal)
                Using cm As SqlCommand = New SqlCommand("prUPD_DALDEFENJobQuoteItem", cn)
                    If Not tr Is Nothing Then cm.Transaction = tr
                    cm.CommandType = CommandType.StoredProcedure
                    If Not cn.State = ConnectionState.Open Then cm.Connection.Open()
                    cm.Parameters.AddWithValue("@QuoteItemID", quoteItemID)
                    cm.Parameters.AddWithValue("@VendorCost", vendorCost)
                    cm.Parameters.AddWithValue("@VendorMultiplePanelDiscountAmount", IIf(MultiplePanelDiscountAmount = 0, DBNull.Value, MultiplePanelDiscountAmount))

                    cm.ExecuteNonQuery()
                End Using
            End Sub

            ''' <summary>
            ''' Inserts the item on the caller's connection and transaction; it refuses to run
            ''' without a header ID, which QuoteHeader.Save supplies.
            ''' </summary>
            Protected Friend Sub Save(cn As SqlConnection, trans As SqlTransaction)
                If mHeaderID = 0 Then Throw New Exception("No quote header ID value")
                If Not cn.State = ConnectionState.Open Then cn.Open()

                Using cm As SqlCommand = cn.CreateCommand
                    If Not trans Is Nothing Then cm.Transaction = trans
                    cm.CommandText = "prINS_DALDEFENJobQuoteItem"
                    cm.CommandType = CommandType.StoredProcedure
                    cm.Parameters.AddWithValue("@QuoteHeaderID", mHeaderID)
                    cm.Parameters.AddWithValue("@Description", mDesc)
                    cm.Parameters.AddWithValue("@ClientUnitAmount", mClientAmount)
                    cm.Parameters.AddWithValue("@VendorUnitAmount", mVendorAmount)
                    cm.Parameters.AddWithValue("@Quantity", mQuantity)
                    cm.Parameters.AddWithValue("@QuoteItemType", CInt(mItemType))
                    cm.Parameters.AddWithValue("@InsertedByID", mInsertedByID)

                    ' Zero in any optional glass or discount field is stored as NULL, so zero and
                    ' absent are saved the same way.
                    cm.Parameters.AddWithValue("@GlassItemID", IIf(mGlassItemID = 0, DBNull.Value, mGlassItemID))
                    cm.Parameters.AddWithValue("@GlassItemSizeID", IIf(mGlassItemSizeID = 0, DBNull.Value, mGlassItemSizeID))
                    cm.Parameters.AddWithValue("@GlassItemHeight", IIf(mGlassItemHeight = 0, DBNull.Value, mGlassItemHeight))
                    cm.Parameters.AddWithValue("@GlassItemWidth", IIf(mGlassItemWidth = 0, DBNull.Value, mGlassItemWidth))
                    cm.Parameters.AddWithValue("@ClientMultiplePanelDiscountAmount", IIf(mClientMultiplePanelDiscountAmount = 0, DBNull.Value, mClientMultiplePanelDiscountAmount))
                    cm.Parameters.AddWithValue("@VendorMultiplePanelDiscountAmount", IIf(mVendorMultiplePanelDiscountAmount = 0, DBNull.Value, mVendorMultiplePanelDiscountAmount))

                    cm.ExecuteNonQuery()
                End Using
            End Sub

            ''' <summary>
            ''' True as soon as one row has a parseable type other than original callout; rows whose
            ''' type does not parse are skipped, and an empty table gives False. For example, a
            ''' callout item plus a materials item gives True, while a callout alone gives False.
            ''' </summary>
            Protected Friend Shared Function HasAcceptedQuotes(quoteItems As DataTable) As Boolean
                Dim acceptedQuotes As Boolean = False

                For Each dr As DataRow In quoteItems.Rows
                    Dim itemType As Integer = 0
                    If Integer.TryParse(dr.Item("QuoteItemTypeID"), itemType) Then
                        If Not itemType = Enums.QuoteItemType.OriginalCallout Then
                            acceptedQuotes = True
                            Exit For
                        End If
                    End If
                Next

                Return acceptedQuotes
            End Function
        End Class

    End Class
End Namespace
