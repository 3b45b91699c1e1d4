' Reads, writes and creates job records in the DALDEFENJobView table and in the linked job rows
' reached through EasyBuildID. An instance is built from a job ID and filled by Load from
' prSEL_DALDEFENJobViewByID. Save writes part of it back, and CopyJob or CreateDirectWorksJob use
' it as the source of a NewJobData for a new job. Shared methods change one column or status at a
' time, read single values, or run the creation chain FactoryCreateJob, CreateJob and the Insert
' helpers, which share one connection and transaction so the caller can commit or roll back the
' whole job. PrepareConnection opens a closed connection and PrepareCommand attaches the
' transaction and sets StoredProcedure, so callers running plain SQL must set CommandType.Text
' after it.
Imports System.Data.SqlClient
Imports EasyServiceBusiness.Enums

Namespace JobData
    ''' <summary>
    ''' One job loaded by its ID through prSEL_DALDEFENJobViewByID. Shared members act on a job ID
    ''' directly. Overloads taking cn and tr join the caller's transaction, while those without them
    ''' open and close their own connection.
    ''' </summary>
    Public Class JobDetails
        ''' <summary>
        ''' Key for every instance query and update. It is set only by the constructor and exposed
        ''' read-only through JobID, so an instance always stays bound to the job it was created
        ''' for.
        ''' </summary>
        Private mJobViewID As Integer
        ''' <summary>
        ''' Filled from Job_No by Load. CopyJob builds the new job number by appending R to it, so
        ''' the instance must be loaded first.
        ''' </summary>
        Public JobNo As String
        Public EasyBuildNo As String
        ''' <summary>
        ''' Display text produced by GetDisplayDateTime; the raw value of the same column goes to
        ''' JRCVD.
        ''' </summary>
        Public CreateDateTime As String
        Public JobType As String
        Private mCallerName As String
        Public CallerPhone As String
        Public MemberNo As String
        Public Address As String
        Public Suburb As String
        Public PostCode As String
        ''' <summary>
        ''' These time fields hold only hours and minutes as HH:mm text, so the date part is
        ''' dropped; ArrivalDateTime and JC_DateTime keep the full value for arrival and completion.
        ''' </summary>
        Public DispatchTime As String
        Public AcceptanceTime As String
        Public RejectionTime As String
        Public EnRouteTime As String
        Public ArrivalTime As String
        ''' <summary>
        ''' Display form of the arrival column, including the date, unlike ArrivalTime.
        ''' </summary>
        Public ArrivalDateTime As String
        Public CompleteTime As String
        Public CompleteCode As String
        ''' <summary>
        ''' Zero when the ETA column is null.
        ''' </summary>
        Public ETA As Integer
        Public JobAmount As Double
        ''' <summary>
        ''' Status column as text; StatusID holds the same row's StatusID column as a JobStatus
        ''' value.
        ''' </summary>
        Public Status As String
        Public Comments As String
        Public Materialspend As String
        ''' <summary>
        ''' Kept as text. Save sends 1 only when it equals True exactly, and 0 for anything else,
        ''' including Nothing.
        ''' </summary>
        Public Certificate As String
        ''' <summary>
        ''' InvoiceID and ClientCompanyID are 0 when the column is null. CollateJobInfoDTO copies
        ''' ClientCompanyID into NewJobData.ClientID, which drives the price, markup and client
        ''' contact lookups.
        ''' </summary>
        Public InvoiceID As Integer
        Public ClientCompanyID As Integer
        Public StateName As String
        ''' <summary>
        ''' StateID, SuburbID and JobTypeID use 0 for no value, and Save leaves the matching
        ''' parameter out when it is 0.
        ''' </summary>
        Public StateID As Integer
        Public SuburbID As Integer
        Public JobTypeID As Integer
        Public ClientCompany As String
        Public CallerMobile As String
        Public CallerEmail As String
        Public SiteContactName As String
        Public SiteContactPhone As String
        Public SiteContactMobile As String
        Public SiteContactEmail As String
        Public JobTypeGroup As String
        ''' <summary>
        ''' Falls back to JobStatus.Registered when the column is null.
        ''' </summary>
        Public StatusID As JobStatus
        ''' <summary>
        ''' Zero when VendorPrice is null.
        ''' </summary>
        Public VendorPrice As Decimal
        ''' <summary>
        ''' Derived at the end of Load as JobAmount times the GST default, e.g. JobAmount 200 with a
        ''' default of 0.1 gives 20. It is not set when the default lookup reports an error.
        ''' </summary>
        Public JobAmountGST As Decimal
        ''' <summary>
        ''' Raw create and reference times; a null column leaves DateTime.MinValue on a new
        ''' instance.
        ''' </summary>
        Public JRCVD, JREF As DateTime
        ''' <summary>
        ''' Nullable so that an unfinished job reads as Nothing rather than a minimum date.
        ''' </summary>
        Public JC_DateTime As Nullable(Of DateTime)
        ''' <summary>
        ''' workTypeID and vendorID default to 1, not 0, when their columns are null. A work type of
        ''' 2 takes separate branches throughout the creation code.
        ''' </summary>
        Public workTypeID As Integer
        Public vendorID As Integer
        Public ExcessAmount As Double
        ''' <summary>
        ''' Link to the row in the job details tables; 0 when null. GetEasyBuildJobID reads the same
        ''' column without loading the whole job.
        ''' </summary>
        Public EasyBuildID As Integer
        Public PurchaseOrder As String
        Public PriorityID As Integer
        ''' <summary>
        ''' Left at DateTime.MinValue on a new instance when the columns are null.
        ''' </summary>
        Public AsbestosReportRequestedDateTime, AsbestosReportReceivedDateTime As DateTime
        Public AsbestosFound As Boolean

        ''' <summary>
        ''' Read-only view of the constructor's ID; CollateVendorInfo and CollateEasyBuildInfo pass
        ''' it to their lookups.
        ''' </summary>
        Public ReadOnly Property JobID() As Integer
            Get
                Return mJobViewID
            End Get
        End Property

        Public Property CallerName() As String
            Get
                Return mCallerName
            End Get
            Set(ByVal value As String)
                mCallerName = value
            End Set
        End Property

        ''' <summary>
        ''' Joins the loaded parts with a comma before the state, and RTrim strips trailing spaces
        ''' before the postcode is added. With Address 1 Main St, Suburb Town, an empty StateName
        ''' and PostCode 2000, the result is 1 Main St Town, 2000. CollateJobInfoDTO builds its own
        ''' version without the comma.
        ''' </summary>
        Public ReadOnly Property SiteAddress() As String
            Get
                Return RTrim(Address & " " & Suburb & ", " & StateName) & " " & PostCode
            End Get
        End Property

        ''' <summary>
        ''' Only stores the ID. No database work happens until Load is called, so every other field
        ''' starts at its type default.
        ''' </summary>
        Public Sub New(ByVal gJobViewID As Integer)
            mJobViewID = gJobViewID
        End Sub

        ''' <summary>
        ''' Opens a connection for this call only and hands it to Load(cn, Nothing); the Using
        ''' closes it on return. That overload catches its own errors, so this Catch covers failures
        ''' outside it, such as building the connection.
        ''' </summary>
        Public Function Load() As String
            Dim strError As String = ""
            Try
                Using cn As New SqlClient.SqlConnection(EasyServiceConn)
                    strError = Load(cn, Nothing)
                End Using

            Catch ex As Exception
                strError = "Error loading job details : " & ex.Message
            End Try

            Return strError
        End Function

        ''' <summary>
        ''' Runs the by-ID procedure, copies each column into the public fields, then works out
        ''' JobAmountGST. Every row read overwrites the fields, so with several rows the last one
        ''' wins, and with none the fields keep their earlier values. Returns an empty string on
        ''' success, the defaults lookup error when GST cannot be read, or the exception text.
        ''' </summary>
        Public Function Load(ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As String
            Dim strError As String = String.Empty
            Dim tmpTime As Date
            Dim gstPercentage As Decimal
            Try
                Using cm As New SqlCommand("prSEL_DALDEFENJobViewByID", cn)
                    cm.CommandType = CommandType.StoredProcedure

                    cm.Parameters.AddWithValue("@ID", mJobViewID)

                    ' Opens the caller's connection only when needed and never closes it, so the
                    ' caller stays the owner of cn.
                    If cm.Connection.State <> ConnectionState.Open Then cm.Connection.Open()
                    ' Needed when cn has a pending transaction, because SqlClient refuses to run a
                    ' command on such a connection without it. FactoryCreateJob relies on this to
                    ' read back rows it has not committed yet.
                    If tr IsNot Nothing Then cm.Transaction = tr
                    Using rdr As SqlDataReader = cm.ExecuteReader()
                        While rdr.Read
                            JobNo = rdr("Job_No").ToString
                            EasyBuildNo = rdr("ProjectID").ToString

                            ' CStr turns the date into text with the current culture before
                            ' GetDisplayDateTime formats it; JRCVD keeps the original value.
                            If Not IsDBNull(rdr("CreateDateTime")) Then
                                CreateDateTime = GetDisplayDateTime(CStr(rdr("CreateDateTime")))
                                JRCVD = rdr("CreateDateTime")
                            End If

                            If Not IsDBNull(rdr("ReferenceDateTime")) Then JREF = rdr("ReferenceDateTime")

                            mCallerName = rdr("CallerName").ToString
                            CallerPhone = rdr("CallerPhone").ToString
                            MemberNo = rdr("Member_No").ToString

                            Address = rdr("Address").ToString
                            ' A null SuburbID means the address holds a free-text suburb, so the
                            ' Suburb column is used and SuburbID becomes 0. Otherwise the
                            ' looked-up SuburbName wins. Save sends @SuburbID only in the second
                            ' case.
                            If IsDBNull(rdr("SuburbID")) Then
                                Suburb = rdr("Suburb").ToString
                                SuburbID = 0
                            Else
                                ' IIf evaluates both branches before choosing. That is harmless
                                ' here because reading a DBNull column does not throw, but an
                                ' expression that fails on DBNull must not be placed in an IIf
                                ' branch.
                                Suburb = IIf(IsDBNull(rdr("SuburbName")), "", rdr("SuburbName"))
                                SuburbID = IIf(IsDBNull(rdr("SuburbID")), 0, rdr("SuburbID"))
                            End If
                            StateID = IIf(IsDBNull(rdr("StateID")), 0, rdr("StateID"))
                            StateName = IIf(IsDBNull(rdr("StateName")), "", rdr("StateName"))
                            PostCode = rdr("PostCode").ToString


                            ' Only the time of day is kept in the HH:mm fields.
                            If Not IsDBNull(rdr("DispatchTime")) Then
                                tmpTime = rdr("DispatchTime")
                                DispatchTime = tmpTime.ToString("HH:mm")
                            End If
                            ' Acceptance and rejection are cleared to Nothing when null. Dispatch,
                            ' en-route, arrival and completion instead keep any value from an
                            ' earlier Load of the same instance.
                            If Not IsDBNull(rdr("AcceptanceTime")) Then
                                tmpTime = rdr("AcceptanceTime")
                                AcceptanceTime = tmpTime.ToString("HH:mm")
                            Else
                                AcceptanceTime = Nothing
                            End If

                            If Not IsDBNull(rdr("RejectionTime")) Then
                                tmpTime = rdr("RejectionTime")
                                RejectionTime = tmpTime.ToString("HH:mm")
                            Else
                                RejectionTime = Nothing
                            End If

                            If Not IsDBNull(rdr("EnRouteTime")) Then
                                tmpTime = rdr("EnRouteTime")
                                EnRouteTime = tmpTime.ToString("HH:mm")
                            End If

                            If Not IsDBNull(rdr("ArrivalTime")) Then
                                tmpTime = rdr("ArrivalTime")
                                ArrivalTime = tmpTime.ToString("HH:mm")
                            End If
                            ' Same column as above, kept whole for display.
                            If Not IsDBNull(rdr("ArrivalTime")) Then
                                ArrivalDateTime = GetDisplayDateTime(CStr(rdr("ArrivalTime")))
                            End If
                            If Not IsDBNull(rdr("AsbestosReportRequestedTime")) Then
                                AsbestosReportRequestedDateTime = rdr("AsbestosReportRequestedTime")
                            End If

                            If Not IsDBNull(rdr("AsbestosReportReceivedTime")) Then
                                AsbestosReportReceivedDateTime = rdr("AsbestosReportReceivedTime")
                            End If

                            ' A completed job fills both the CompleteTime text and JC_DateTime; an
                            ' open job sets JC_DateTime to Nothing.
                            If Not IsDBNull(rdr("CompleteTime")) Then
                                tmpTime = rdr("CompleteTime")
                                CompleteTime = tmpTime.ToString("HH:mm")

                                'New property for Job Data object
                                JC_DateTime = rdr("CompleteTime")
                            Else
                                JC_DateTime = Nothing
                            End If
                            CompleteCode = rdr("CompleteCode").ToString

                            If Not IsDBNull(rdr("ETA")) Then
                                ETA = rdr("ETA")
                            Else
                                ETA = 0
                            End If

                            If Not IsDBNull(rdr("JobAmount")) Then
                                JobAmount = rdr("JobAmount")
                            Else
                                JobAmount = 0
                            End If

                            Status = rdr("Status").ToString
                            Comments = rdr("Comments").ToString
                            Materialspend = rdr("Materialspend").ToString
                            Certificate = rdr("Certificate").ToString

                            ' If() short-circuits, so CInt only runs on a non-null value.
                            InvoiceID = If(IsDBNull(rdr("InvoiceID")), 0, CInt(rdr("InvoiceID")))
                            ClientCompanyID = If(IsDBNull(rdr("ClientCompanyID")), 0, CInt(rdr("ClientCompanyID")))

                            ' Same pattern as the suburb: without a JobTypeID the free-text
                            ' JobType is kept and JobTypeID is 0; with one, JobTypeCode is shown.
                            If IsDBNull(rdr("JobTypeID")) Then
                                JobType = rdr("JobType").ToString
                                JobTypeID = 0
                            Else
                                JobType = IIf(IsDBNull(rdr("JobTypeCode")), "", rdr("JobTypeCode"))
                                JobTypeID = IIf(IsDBNull(rdr("JobTypeID")), 0, rdr("JobTypeID"))
                            End If

                            ClientCompany = IIf(IsDBNull(rdr("ClientCompanyName")), "", rdr("ClientCompanyName"))
                            CallerMobile = IIf(IsDBNull(rdr("CallerMobile")), "", rdr("CallerMobile"))
                            CallerEmail = IIf(IsDBNull(rdr("CallerEmail")), "", rdr("CallerEmail"))

                            SiteContactName = IIf(IsDBNull(rdr("SiteContactName")), "", rdr("SiteContactName"))
                            SiteContactPhone = IIf(IsDBNull(rdr("SiteContactPhone")), "", rdr("SiteContactPhone"))
                            SiteContactMobile = IIf(IsDBNull(rdr("SiteContactMobile")), "", rdr("SiteContactMobile"))
                            SiteContactEmail = IIf(IsDBNull(rdr("SiteContactEmail")), "", rdr("SiteContactEmail"))
                            JobTypeGroup = IIf(IsDBNull(rdr("JobTypeGroupCode")), "", rdr("JobTypeGroupCode"))
                            ' The stored number is cast straight to the enum, so a value without a
                            ' named member is kept as an unnamed JobStatus.
                            StatusID = If(IsDBNull(rdr("StatusID")), JobStatus.Registered, CType(rdr("StatusID"), JobStatus))
                            VendorPrice = IIf(IsDBNull(rdr("VendorPrice")), 0, rdr("VendorPrice"))
                            ' Defaults of 1, not 0, for a null work type or vendor.
                            workTypeID = IIf(IsDBNull(rdr("WorkTypeID")), 1, rdr("WorkTypeID"))
                            vendorID = IIf(IsDBNull(rdr("VendorID")), 1, rdr("VendorID"))
                            ExcessAmount = IIf(IsDBNull(rdr("ExcessAmount")), 0, rdr("ExcessAmount"))
                            EasyBuildID = IIf(IsDBNull(rdr("EasyBuildID")), 0, rdr("EasyBuildID"))
                            PurchaseOrder = IIf(IsDBNull(rdr("PurchaseOrder")), "", rdr("PurchaseOrder"))
                            PriorityID = IIf(IsDBNull(rdr("PriorityID")), 0, rdr("PriorityID"))
                            ' CBool is needed because IIf returns Object.
                            AsbestosFound = CBool(IIf(IsDBNull(rdr("AsbestosFound")), False, rdr("AsbestosFound")))
                        End While
                    End Using
                End Using

                ' Read after the reader is closed. The lookup reports failure through strError,
                ' which then becomes the return value, and JobAmountGST is left unchanged.
                gstPercentage = AdminData.Defaults.GetNumberFromDefaults("GST", strError)
                If strError = "" Then
                    JobAmountGST = JobAmount * gstPercentage
                End If

            Catch ex As Exception
                ' Any failure above ends here, including a column name the result set does not
                ' contain. Fields already assigned keep their new values.
                strError = "Error occurred while retrieving Job Details. Description: " & ex.Message
            End Try

            Return strError

        End Function

        ''' <summary>
        ''' Wraps Save(cn, Nothing) on a fresh connection. That overload throws instead of returning
        ''' text, so its failures are turned into the message here. Returns an empty string on
        ''' success.
        ''' </summary>
        Public Function Save() As String
            Dim strError As String = ""
            Try
                Using cn As New SqlConnection(EasyServiceConn)
                    Call Save(cn, Nothing)
                End Using

            Catch ex As Exception
                strError = "Error updating job details : " & ex.Message
            End Try

            Return strError

        End Function

        ''' <summary>
        ''' Writes back only the address, caller, site contact, job type and certificate fields,
        ''' plus the three IDs when they are non-zero. Status, times, amounts and the other fields
        ''' are not sent. Throws on failure and leaves cn open for the caller.
        ''' </summary>
        Protected Friend Sub Save(ByVal cn As SqlConnection, ByVal tr As SqlTransaction)
            Dim cm As SqlCommand = cn.CreateCommand
            Try
                cm.CommandText = "prUPD_DALDEFENJobView"

                If cn.State = ConnectionState.Open Then
                Else
                    cn.Open()
                End If

                If tr Is Nothing Then
                Else
                    cm.Transaction = tr
                End If

                cm.CommandType = CommandType.StoredProcedure

                cm.Parameters.AddWithValue("@ID", mJobViewID)

                ' Address, Suburb, PostCode and JobType are passed as they are. SqlClient treats a
                ' parameter whose value is Nothing as not supplied, so these should hold text
                ' before Save.
                cm.Parameters.AddWithValue("@Address", Address)
                cm.Parameters.AddWithValue("@Suburb", Suburb)
                cm.Parameters.AddWithValue("@PostCode", PostCode)

                cm.Parameters.AddWithValue("@CallerName", mCallerName)
                ' In VB a Nothing string equals String.Empty, so both Nothing and empty text
                ' become NULL for these optional contact fields.
                cm.Parameters.AddWithValue("@CallerPhone", IIf(CallerPhone = String.Empty, DBNull.Value, CallerPhone))
                cm.Parameters.AddWithValue("@MemberNo", IIf(MemberNo = String.Empty, DBNull.Value, MemberNo))
                cm.Parameters.AddWithValue("@JobType", JobType)
                cm.Parameters.AddWithValue("@Certificate", If(Certificate = "True", 1, 0))
                cm.Parameters.AddWithValue("@CallerMobile", IIf(CallerMobile = String.Empty, DBNull.Value, CallerMobile))
                cm.Parameters.AddWithValue("@CallerEmail", IIf(CallerEmail = String.Empty, DBNull.Value, CallerEmail))
                cm.Parameters.AddWithValue("@SiteContactName", IIf(SiteContactName = String.Empty, DBNull.Value, SiteContactName))
                cm.Parameters.AddWithValue("@SiteContactPhone", IIf(SiteContactPhone = String.Empty, DBNull.Value, SiteContactPhone))
                cm.Parameters.AddWithValue("@SiteContactMobile", IIf(SiteContactMobile = String.Empty, DBNull.Value, SiteContactMobile))
                cm.Parameters.AddWithValue("@SiteContactEmail", IIf(SiteContactEmail = String.Empty, DBNull.Value, SiteContactEmail))

                ' A zero ID is left out of the call rather than sent as 0; the same applies to
                ' StateID and JobTypeID below.
                If SuburbID = 0 Then
                Else
                    cm.Parameters.AddWithValue("@SuburbID", SuburbID)
                End If

                If StateID = 0 Then
                Else
                    cm.Parameters.AddWithValue("@StateID", StateID)
                End If

                If JobTypeID = 0 Then
                Else
                    cm.Parameters.AddWithValue("@JobTypeID", JobTypeID)
                End If

                cm.ExecuteNonQuery()

            Finally
                ' Disposes the command whether or not the call threw; the connection is not
                ' touched.
                If cm Is Nothing Then
                Else
                    cm.Dispose()
                End If
            End Try

        End Sub

#Region "Update Timestamps"
        ''' <summary>
        ''' Sets JREF_DateTime to the given date. There is no Catch, so failures go to the caller,
        ''' who should roll back trans.
        ''' </summary>
        Public Shared Sub UpdateReferenceDate(ByVal jobViewID As Integer, ByVal ReferenceDate As DateTime, ByVal cn As SqlClient.SqlConnection, ByVal trans As SqlClient.SqlTransaction)

            ' The date is turned into text with CStr, passed through GetDateTime and quoted by
            ' SafeStr with True before it is placed in the statement; the job ID is appended as a
            ' number.
            Dim SQLstr As String = "UPDATE DALDEFENJobView SET JREF_DateTime = " & SafeStr(GetDateTime(CStr(ReferenceDate)), True) & " WHERE ID=" & jobViewID

            ' Opens cn if it is closed.
            PrepareConnection(cn)
            Using cm As SqlCommand = cn.CreateCommand
                PrepareCommand(cm, trans)

                cm.CommandText = SQLstr
                ' Must follow PrepareCommand, which sets StoredProcedure; in the other order the
                ' UPDATE text would be run as a procedure name.
                cm.CommandType = CommandType.Text
                cm.ExecuteNonQuery()

            End Using

        End Sub

        ''' <summary>
        ''' Stamps DP_DateTime with the current time on its own connection, outside any transaction,
        ''' and returns an error message instead of throwing.
        ''' </summary>
        Public Shared Function UpdateDispatchTime(ByVal JobViewID As Integer) As String
            Dim strError As String = ""
            Dim strSQL As String
            Try
                ' DateTime.Now is the clock of the machine running this code, not the database's
                ' clock. The other stamping methods below take their time the same way.
                strSQL = "UPDATE DALDEFENJobView SET DP_DateTime = " & SafeStr(GetDateTime(CStr(DateTime.Now)), True) & " WHERE ID=" & JobViewID

                Using cn As New SqlClient.SqlConnection(EasyServiceConn)
                    Using cm As New SqlClient.SqlCommand(strSQL, cn)
                        cm.Connection.Open()
                        cm.ExecuteNonQuery()

                    End Using
                End Using

            Catch ex As Exception
                strError = "Error while updating Dispatch time. Desc:" & ex.Message
            End Try

            Return strError

        End Function

        ''' <summary>
        ''' Stamps EX_DateTime with the current time on the caller's connection and transaction.
        ''' Unlike the function overloads, it throws on failure.
        ''' </summary>
        Public Shared Sub UpdateExcessCollectionTime(ByVal jobViewID As Integer, ByVal cn As SqlConnection, ByVal trans As SqlTransaction)

            Dim SQLstr As String = "UPDATE DALDEFENJobView SET EX_DateTime = " & SafeStr(GetDateTime(CStr(DateTime.Now)), True) & " WHERE ID=" & jobViewID

            PrepareConnection(cn)

            'Execute query
            Using cm As SqlCommand = cn.CreateCommand
                PrepareCommand(cm, trans)
                cm.CommandText = SQLstr
                cm.CommandType = CommandType.Text
                cm.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Returns error text rather than throwing. A caller using trans must check the result and
        ''' roll back itself, because the transaction is not touched here on failure.
        ''' </summary>
        Public Shared Function UpdateEnRouteTime(ByVal JobViewID As Integer, ByVal cn As SqlClient.SqlConnection, ByVal trans As SqlClient.SqlTransaction) As String
            Dim strError As String = ""
            Try
                Dim SQLstr As String = "UPDATE DALDEFENJobView SET ER_DateTime = " & SafeStr(GetDateTime(CStr(DateTime.Now)), True) & " WHERE ID=" & JobViewID

                PrepareConnection(cn)

                'Execute query
                Using cm As SqlCommand = cn.CreateCommand
                    PrepareCommand(cm, trans)
                    cm.CommandText = SQLstr
                    cm.CommandType = CommandType.Text
                    cm.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                strError = "Error while updating EnRoute time. Desc:" & ex.Message
            End Try

            Return strError
        End Function

        ''' <summary>
        ''' Sets ER_DateTime to the given time, or back to null for Nothing.
        ''' </summary>
        Public Shared Function UpdateEnRouteTime(ByVal JobViewID As Integer, ByVal value As Date?, ByVal cn As SqlConnection, ByVal trans As SqlTransaction) As String
            ' Delegates with the column name and the label used in its error text.
            Return UpdateStageTime("ER_DateTime", "EnRoute", JobViewID, value, cn, trans)
        End Function

        ''' <summary>
        ''' Sets or clears AC_DateTime through the shared helper; Nothing writes NULL.
        ''' </summary>
        Public Shared Function UpdateAcceptanceTime(ByVal JobViewID As Integer, ByVal value As Date?, ByVal cn As SqlConnection, ByVal trans As SqlTransaction) As String
            Return UpdateStageTime("AC_DateTime", "Acceptance", JobViewID, value, cn, trans)
        End Function

        ''' <summary>
        ''' Same for JR_DateTime.
        ''' </summary>
        Public Shared Function UpdateRejectionTime(ByVal JobViewID As Integer, ByVal value As Date?, ByVal cn As SqlConnection, ByVal trans As SqlTransaction) As String
            Return UpdateStageTime("JR_DateTime", "Rejection", JobViewID, value, cn, trans)
        End Function

        ''' <summary>
        ''' Builds one UPDATE for the named column, with the value and ID as parameters. The column
        ''' name is placed in the SQL text, so it comes only from the fixed names in the three
        ''' wrappers above; stage is used only in the error message.
        ''' </summary>
        Private Shared Function UpdateStageTime(ByVal column As String, ByVal stage As String, ByVal JobViewID As Integer, ByVal value As Date?, ByVal cn As SqlConnection, ByVal trans As SqlTransaction) As String
            Dim strError As String = ""
            Try
                PrepareConnection(cn)

                Using cm As SqlCommand = cn.CreateCommand
                    PrepareCommand(cm, trans)
                    cm.CommandText = "UPDATE DALDEFENJobView SET " & column & " = @Value WHERE ID = @ID"
                    cm.CommandType = CommandType.Text
                    ' CObj gives If() a common Object type for the date and DBNull. A value of
                    ' Nothing writes NULL, which is how the wrappers clear a stage time.
                    cm.Parameters.AddWithValue("@Value", If(value.HasValue, CObj(value.Value), DBNull.Value))
                    cm.Parameters.AddWithValue("@ID", JobViewID)
                    cm.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                strError = "Error while updating " & stage & " time. Desc:" & ex.Message
            End Try

            Return strError
        End Function

        ''' <summary>
        ''' Writes NULL to ER_DateTime, giving the same result as UpdateEnRouteTime with a value of
        ''' Nothing, with its own error text.
        ''' </summary>
        Public Shared Function ClearEnRouteTime(ByVal JobViewID As Integer, ByVal cn As SqlClient.SqlConnection, ByVal trans As SqlClient.SqlTransaction) As String
            Dim strError As String = ""
            Try
                Dim SQLstr As String = "UPDATE DALDEFENJobView SET ER_DateTime = null WHERE ID=" & JobViewID

                PrepareConnection(cn)

                'Execute query
                Using cm As SqlCommand = cn.CreateCommand
                    PrepareCommand(cm, trans)
                    cm.CommandText = SQLstr
                    cm.CommandType = CommandType.Text
                    cm.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                strError = "Error while clearing EnRoute time. Desc:" & ex.Message
            End Try

            Return strError
        End Function

        ''' <summary>
        ''' Own-connection form of the en-route stamp, with no transaction.
        ''' </summary>
        Public Shared Function UpdateEnRouteTime(ByVal JobViewID As Integer) As String
            Dim strError As String = ""
            Dim strSQL As String
            Try
                strSQL = "UPDATE DALDEFENJobView SET ER_DateTime = " & SafeStr(GetDateTime(CStr(DateTime.Now)), True) & " WHERE ID=" & JobViewID

                Using cn As New SqlClient.SqlConnection(EasyServiceConn)
                    Using cm As New SqlClient.SqlCommand(strSQL, cn)
                        cm.Connection.Open()
                        cm.ExecuteNonQuery()

                    End Using
                End Using

            Catch ex As Exception
                strError = "Error while updating EnRoute time. Desc:" & ex.Message
            End Try

            Return strError

        End Function

        ''' <summary>
        ''' Reads AR_DateTime from the same procedure that Load uses, without building an instance.
        ''' Returns Nothing when the job has no row or the column is null; exceptions are passed on.
        ''' </summary>
        Public Shared Function GetArrivalTime(ByVal JobViewID As Integer) As Nullable(Of Date)
            Dim tmpTime As Nullable(Of Date) = Nothing

            Try
                Using cn As New SqlConnection(EasyServiceConn)
                    Using cm As New SqlCommand("prSEL_DALDEFENJobViewByID", cn)
                        cm.CommandType = CommandType.StoredProcedure
                        cm.Parameters.AddWithValue("@ID", JobViewID)
                        cm.Connection.Open()
                        Using rdr As SqlDataReader = cm.ExecuteReader(CommandBehavior.CloseConnection)
                            While rdr.Read
                                ' IIf yields Object, and an Object of Nothing converts to an empty
                                ' Nullable(Of Date).
                                tmpTime = IIf(IsDBNull(rdr("AR_DateTime")), Nothing, rdr("AR_DateTime"))
                            End While
                        End Using
                    End Using
                End Using

                Return tmpTime

            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Stamps AR_DateTime within the caller's transaction and returns error text instead of
        ''' throwing.
        ''' </summary>
        Public Shared Function UpdateArrivalTime(ByVal JobViewID As Integer, ByVal cn As SqlClient.SqlConnection, ByVal tr As SqlClient.SqlTransaction) As String
            Dim strError As String = ""
            Try
                Dim SQLstr As String = "UPDATE DALDEFENJobView SET AR_DateTime = " & SafeStr(GetDateTime(CStr(DateTime.Now)), True) & " WHERE ID=" & JobViewID

                PrepareConnection(cn)

                'Execute query
                Using cm As SqlCommand = cn.CreateCommand
                    PrepareCommand(cm, tr)
                    cm.CommandText = SQLstr
                    cm.CommandType = CommandType.Text
                    cm.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                strError = "Error while updating Arrival time. Desc:" & ex.Message
            End Try

            Return strError
        End Function

        ''' <summary>
        ''' Own-connection form of the arrival stamp.
        ''' </summary>
        Public Shared Function UpdateArrivalTime(ByVal JobViewID As Integer) As String
            Dim strError As String = ""
            Dim strSQL As String
            Try
                strSQL = "UPDATE DALDEFENJobView SET AR_DateTime = " & SafeStr(GetDateTime(CStr(DateTime.Now)), True) & " WHERE ID=" & JobViewID

                Using cn As New SqlClient.SqlConnection(EasyServiceConn)
                    Using cm As New SqlClient.SqlCommand(strSQL, cn)
                        cm.Connection.Open()
                        cm.ExecuteNonQuery()

                    End Using
                End Using

            Catch ex As Exception
                strError = "Error while updating Arrival time. Desc:" & ex.Message
            End Try

            Return strError

        End Function

        ''' <summary>
        ''' Writes NULL to AR_DateTime on the caller's connection and transaction.
        ''' </summary>
        Public Shared Function ClearArrivalTime(ByVal JobViewID As Integer, ByVal cn As SqlClient.SqlConnection, ByVal tr As SqlClient.SqlTransaction) As String
            Dim strError As String = ""
            Try
                Dim SQLstr As String = "UPDATE DALDEFENJobView SET AR_DateTime = null WHERE ID=" & JobViewID

                PrepareConnection(cn)

                'Execute query
                Using cm As SqlCommand = cn.CreateCommand
                    PrepareCommand(cm, tr)
                    cm.CommandText = SQLstr
                    cm.CommandType = CommandType.Text
                    cm.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                strError = "Error while clearing arrival time. Desc:" & ex.Message
            End Try

            Return strError
        End Function

        ''' <summary>
        ''' Stamps IN_DateTime within the caller's transaction and returns error text instead of
        ''' throwing.
        ''' </summary>
        Public Shared Function UpdateInvestigationTime(ByVal JobViewID As Integer, ByVal cn As SqlClient.SqlConnection, ByVal tr As SqlClient.SqlTransaction) As String
            Dim strError As String = ""
            Try
                Dim SQLstr As String = "UPDATE DALDEFENJobView SET IN_DateTime = " & SafeStr(GetDateTime(CStr(DateTime.Now)), True) & " WHERE ID=" & JobViewID

                PrepareConnection(cn)

                'Execute query
                Using cm As SqlCommand = cn.CreateCommand
                    PrepareCommand(cm, tr)
                    cm.CommandText = SQLstr
                    cm.CommandType = CommandType.Text
                    cm.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                strError = "Error while updating Investigation time. Desc:" & ex.Message
            End Try

            Return strError
        End Function

        ''' <summary>
        ''' Own-connection form of the IN_DateTime stamp.
        ''' </summary>
        Public Shared Function UpdateInvestigationTime(ByVal JobViewID As Integer) As String
            Dim strError As String = ""
            Dim strSQL As String
            Try
                strSQL = "UPDATE DALDEFENJobView SET IN_DateTime = " & SafeStr(GetDateTime(CStr(DateTime.Now)), True) & " WHERE ID=" & JobViewID

                Using cn As New SqlClient.SqlConnection(EasyServiceConn)
                    Using cm As New SqlClient.SqlCommand(strSQL, cn)
                        cm.Connection.Open()
                        cm.ExecuteNonQuery()

                    End Using
                End Using

            Catch ex As Exception
                strError = "Error while updating Investigation time. Desc:" & ex.Message
            End Try

            Return strError

        End Function

        ''' <summary>
        ''' Writes NULL to IN_DateTime on the caller's connection.
        ''' </summary>
        Public Shared Function ClearInvestigationTime(ByVal JobViewID As Integer, ByVal cn As SqlClient.SqlConnection, ByVal tr As SqlClient.SqlTransaction) As String
            Dim strError As String = ""
            Try
                Dim SQLstr As String = "UPDATE DALDEFENJobView SET IN_DateTime = null WHERE ID=" & JobViewID

                PrepareConnection(cn)

                'Execute query
                Using cm As SqlCommand = cn.CreateCommand
                    PrepareCommand(cm, tr)
                    cm.CommandText = SQLstr
                    cm.CommandType = CommandType.Text
                    cm.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                strError = "Error while updating Investigation time. Desc:" & ex.Message
            End Try

            Return strError
        End Function

        ''' <summary>
        ''' Stamps ASBREPREQ_DateTime within the caller's transaction. Load reads the value back
        ''' into AsbestosReportRequestedDateTime through the AsbestosReportRequestedTime column.
        ''' </summary>
        Public Shared Function UpdateAsbestosReportRequestedTime(ByVal JobViewID As Integer, ByVal cn As SqlClient.SqlConnection, ByVal tr As SqlClient.SqlTransaction) As String
            Dim strError As String = ""
            Try
                Dim SQLstr As String = "UPDATE DALDEFENJobView SET ASBREPREQ_DateTime = " & SafeStr(GetDateTime(CStr(DateTime.Now)), True) & " WHERE ID=" & JobViewID

                PrepareConnection(cn)

                'Execute query
                Using cm As SqlCommand = cn.CreateCommand
                    PrepareCommand(cm, tr)
                    cm.CommandText = SQLstr
                    cm.CommandType = CommandType.Text
                    cm.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                strError = "Error while updating Investigation time. Desc:" & ex.Message
            End Try

            Return strError
        End Function

        ''' <summary>
        ''' Own-connection form of the ASBREPREQ_DateTime stamp.
        ''' </summary>
        Public Shared Function UpdateAsbestosReportRequestedTime(ByVal JobViewID As Integer) As String
            Dim strError As String = ""
            Dim strSQL As String
            Try
                strSQL = "UPDATE DALDEFENJobView SET ASBREPREQ_DateTime = " & SafeStr(GetDateTime(CStr(DateTime.Now)), True) & " WHERE ID=" & JobViewID

                Using cn As New SqlClient.SqlConnection(EasyServiceConn)
                    Using cm As New SqlClient.SqlCommand(strSQL, cn)
                        cm.Connection.Open()
                        cm.ExecuteNonQuery()

                    End Using
                End Using

            Catch ex As Exception
                strError = "Error while updating completed time. Desc:" & ex.Message
            End Try

            Return strError

        End Function

        ''' <summary>
        ''' Stamps ASBREPRCVD_DateTime within the caller's transaction.
        ''' </summary>
        Public Shared Function UpdateAsbestosReportReceivedTime(ByVal JobViewID As Integer, ByVal cn As SqlClient.SqlConnection, ByVal tr As SqlClient.SqlTransaction) As String
            Dim strError As String = ""
            Try
                Dim SQLstr As String = "UPDATE DALDEFENJobView SET ASBREPRCVD_DateTime = " & SafeStr(GetDateTime(CStr(DateTime.Now)), True) & " WHERE ID=" & JobViewID

                PrepareConnection(cn)

                'Execute query
                Using cm As SqlCommand = cn.CreateCommand
                    PrepareCommand(cm, tr)
                    cm.CommandText = SQLstr
                    cm.CommandType = CommandType.Text
                    cm.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                strError = "Error while updating Investigation time. Desc:" & ex.Message
            End Try

            Return strError
        End Function

        ''' <summary>
        ''' Own-connection form of the ASBREPRCVD_DateTime stamp.
        ''' </summary>
        Public Shared Function UpdateAsbestosReportReceivedTime(ByVal JobViewID As Integer) As String
            Dim strError As String = ""
            Dim strSQL As String
            Try
                strSQL = "UPDATE DALDEFENJobView SET ASBREPRCVD_DateTime = " & SafeStr(GetDateTime(CStr(DateTime.Now)), True) & " WHERE ID=" & JobViewID

                Using cn As New SqlClient.SqlConnection(EasyServiceConn)
                    Using cm As New SqlClient.SqlCommand(strSQL, cn)
                        cm.Connection.Open()
                        cm.ExecuteNonQuery()

                    End Using
                End Using

            Catch ex As Exception
                strError = "Error while updating completed time. Desc:" & ex.Message
            End Try

            Return strError

        End Function

        ''' <summary>
        ''' Writes NULL to ASBREPRCVD_DateTime on the caller's connection.
        ''' </summary>
        Public Shared Function ClearAsbestosReportReceivedTime(ByVal JobViewID As Integer, ByVal cn As SqlClient.SqlConnection, ByVal tr As SqlClient.SqlTransaction) As String
            Dim strError As String = ""
            Try
                Dim SQLstr As String = "UPDATE DALDEFENJobView SET ASBREPRCVD_DateTime = null WHERE ID=" & JobViewID

                PrepareConnection(cn)

                'Execute query
                Using cm As SqlCommand = cn.CreateCommand
                    PrepareCommand(cm, tr)
                    cm.CommandText = SQLstr
                    cm.CommandType = CommandType.Text
                    cm.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                strError = "Error while clearing Asbestos Report Received time. Desc:" & ex.Message
            End Try

            Return strError
        End Function

        ''' <summary>
        ''' The flag is written into the statement text as the literal 1 or 0.
        ''' </summary>
        Public Shared Function UpdateAsbestosFound(ByVal JobViewID As Integer, ByVal AsbestosFound As Boolean, ByVal cn As SqlClient.SqlConnection, ByVal tr As SqlClient.SqlTransaction) As String
            Dim strError As String = ""
            Try
                Dim SQLstr As String = "UPDATE DALDEFENJobView SET AsbestosFound = " & IIf(AsbestosFound, "1", "0") & " WHERE ID=" & JobViewID

                PrepareConnection(cn)

                'Execute query
                Using cm As SqlCommand = cn.CreateCommand
                    PrepareCommand(cm, tr)
                    cm.CommandText = SQLstr
                    cm.CommandType = CommandType.Text
                    cm.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                strError = "Error while updating asbestos found flag. Desc:" & ex.Message
            End Try

            Return strError
        End Function

        ''' <summary>
        ''' The inner overload opens this connection through PrepareConnection. Its result is
        ''' returned from inside the Using, which still closes the connection. The inner method
        ''' catches its own errors, so this Catch covers connection creation.
        ''' </summary>
        Public Shared Function UpdateInvoiceConfirmedTime(ByVal JobViewID As Integer) As String
            Dim strError As String = ""
            Try
                Using cn As New SqlClient.SqlConnection(EasyServiceConn)
                    Return UpdateInvoiceConfirmedTime(JobViewID, cn, Nothing)
                End Using
            Catch ex As Exception
                strError = "Error while updating completed time. Desc:" & ex.Message
            End Try

            Return strError
        End Function

        Public Shared Function UpdateInvoiceConfirmedTime(ByVal JobViewID As Integer, ByVal cn As SqlClient.SqlConnection, ByVal trans As SqlClient.SqlTransaction) As String
            Dim strError As String = ""
            Try
                ' IC_DateTime and Status 16 are set in one statement, so either both change or
                ' neither does.
                Dim SQLstr As String = "UPDATE DALDEFENJobView SET IC_DateTime = " & SafeStr(GetDateTime(CStr(DateTime.Now)), True) & ", Status = 16 WHERE ID=" & JobViewID

                PrepareConnection(cn)

                'Execute query
                Using cm As SqlCommand = cn.CreateCommand
                    PrepareCommand(cm, trans)
                    cm.CommandText = SQLstr
                    cm.CommandType = CommandType.Text
                    cm.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                strError = "Error while updating Awaiting Invoice time. Desc:" & ex.Message
            End Try

            Return strError
        End Function

        ''' <summary>
        ''' Sets the completion time, completion code and Status 2 in one statement. No status
        ''' history row is added here, unlike UpdateResolve.
        ''' </summary>
        Public Shared Function UpdateCompletedTime(ByVal JobViewID As Integer, ByVal CompletionCode As String, ByVal cn As SqlClient.SqlConnection, ByVal tr As SqlClient.SqlTransaction) As String
            Dim strError As String = ""
            Try
                ' The code is quoted by SafeStr before it goes into the statement text.
                Dim SQLstr As String = "UPDATE DALDEFENJobView SET JC_DateTime = " & SafeStr(GetDateTime(CStr(DateTime.Now)), True) & ", JC_Code = " & SafeStr(CompletionCode, True) & ", Status = 2 WHERE ID=" & JobViewID

                PrepareConnection(cn)

                'Execute query
                Using cm As SqlCommand = cn.CreateCommand
                    PrepareCommand(cm, tr)
                    cm.CommandText = SQLstr
                    cm.CommandType = CommandType.Text
                    cm.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                strError = "Error while updating completed time. Desc:" & ex.Message
            End Try

            Return strError

        End Function

        ''' <summary>
        ''' Stamps IV_DateTime and Status 3 together in one statement.
        ''' </summary>
        Public Shared Function UpdateInvoicedTime(ByVal JobViewID As Integer, ByVal cn As SqlClient.SqlConnection, ByVal tr As SqlClient.SqlTransaction) As String
            Dim strError As String = ""
            Try
                Dim SQLstr As String = "UPDATE DALDEFENJobView SET IV_DateTime = " & SafeStr(GetDateTime(CStr(DateTime.Now)), True) & ", Status=3 WHERE ID=" & JobViewID

                PrepareConnection(cn)

                'Execute query
                Using cm As SqlCommand = cn.CreateCommand
                    PrepareCommand(cm, tr)
                    cm.CommandText = SQLstr
                    cm.CommandType = CommandType.Text
                    cm.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                strError = "Error while updating completed time. Desc:" & ex.Message
            End Try

            Return strError
        End Function

        ''' <summary>
        ''' Completes a job, and its parent when that is allowed, writing a note and a Completed
        ''' history row for each, all inside one transaction. Related jobs and the job number are
        ''' read before the transaction starts, so failures there, or in opening the connection, are
        ''' thrown to the caller rather than returned as text.
        ''' </summary>
        Public Shared Function UpdateResolve(ByVal JobViewID As Integer, ByVal userName As String, ByVal userID As Integer) As String
            Dim strError As String = String.Empty

            ' Loads the ReAllocatedTrade relationships that tell whether this job has a parent and
            ' whether the parent may complete.
            Dim relatedJobList = New RelatedJobs(JobViewID, JobRelationshipTypes.ReAllocatedTrade)
            Call relatedJobList.Load()

            ' Only UserName is set, so notes written with noteJobInfo take their author from it.
            Dim noteJobInfo = New JobData.NewJobData
            noteJobInfo.UserName = userName

            Dim noteText As String = "Job was resolved"
            ' Fetched up front on a separate connection; it names this job in the parent's note.
            Dim jobNumber As String = GetJobNumber(JobViewID)

            Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                cn.Open()
                Using tr = cn.BeginTransaction

                    Try
                        ' Whichever branch runs, this job is resolved first.
                        If relatedJobList.DoIHaveAParent() Then

                            If relatedJobList.CanParentComplete() Then
                                ' This job must be completed first so that the parent
                                ' will be allowed to complete, followed by the parent
                                Resolve(JobViewID, cn, tr)
                                InsertJobNote(cn, tr, noteJobInfo, DateTime.Now, JobViewID, noteText)
                                ' The history row carries the application user ID, while the note
                                ' carries only the user name.
                                InsertJobStatusChange(cn, tr, JobViewID, JobStatus.Completed, userID)

                                Resolve(relatedJobList.ParentJobID, cn, tr)
                                ' E.g. with job number J100 the parent's note reads: Job was
                                ' resolved when related job J100 was resolved.
                                noteText = noteText & " when related job " & jobNumber & " was resolved"
                                InsertJobNote(cn, tr, noteJobInfo, DateTime.Now, relatedJobList.ParentJobID, noteText)
                                InsertJobStatusChange(cn, tr, relatedJobList.ParentJobID, JobStatus.Completed, userID)
                            Else
                                ' The parent cannot complete because a there are related jobs
                                ' which are not complete. Complete only this job
                                Resolve(JobViewID, cn, tr)
                                InsertJobNote(cn, tr, noteJobInfo, DateTime.Now, JobViewID, noteText)
                                InsertJobStatusChange(cn, tr, JobViewID, JobStatus.Completed, userID)
                            End If

                        Else
                            ' This job has no parent, just complete it
                            Resolve(JobViewID, cn, tr)
                            InsertJobNote(cn, tr, noteJobInfo, DateTime.Now, JobViewID, noteText)
                            InsertJobStatusChange(cn, tr, JobViewID, JobStatus.Completed, userID)

                        End If

                        ' Commits the job and parent changes together; any throw above skips this
                        ' line.
                        tr.Commit()

                    Catch ex As Exception
                        strError = "Error while updating status to Completed. Desc:" & ex.Message
                        ' Rolls back every resolve, note and history row written in this call.
                        tr.Rollback()
                    End Try
                End Using
            End Using

            Return strError
        End Function

        ''' <summary>
        ''' Sets Status to 2 only. Callers add the note and history row themselves inside the same
        ''' transaction.
        ''' </summary>
        Protected Friend Shared Sub Resolve(ByVal jobViewID As Integer, ByVal cn As SqlConnection, ByVal trans As SqlTransaction)

            Dim SQLstr As String = "UPDATE DALDEFENJobView SET Status=2 WHERE ID = @JobID"

            PrepareConnection(cn)

            'Execute query
            Using cm As SqlCommand = cn.CreateCommand
                PrepareCommand(cm, trans)
                cm.CommandText = SQLstr
                cm.CommandType = CommandType.Text

                cm.Parameters.AddWithValue("@JobID", jobViewID)

                cm.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Sets the completion code to CANCEL on its own connection. The Status column and history
        ''' are left as they are, and failures are thrown.
        ''' </summary>
        Public Shared Sub UpdateToCancelled(ByVal JobViewID As Integer)

            Dim strSQL As String = "UPDATE DALDEFENJobView SET JC_Code = 'CANCEL' WHERE ID = @ID"

            Using cn As New SqlClient.SqlConnection(EasyServiceConn)
                Using cm As New SqlClient.SqlCommand(strSQL, cn)
                    cm.CommandType = CommandType.Text

                    'Insert values
                    cm.Parameters.AddWithValue("@ID", JobViewID)

                    cm.Connection.Open()
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Same CANCEL update within the caller's transaction.
        ''' </summary>
        Public Shared Sub UpdateToCancelled(ByVal jobViewID As Integer, ByVal cn As SqlConnection, ByVal trans As SqlTransaction)

            Dim strSQL As String = "UPDATE DALDEFENJobView SET JC_Code = 'CANCEL' WHERE ID = @ID"

            PrepareConnection(cn)

            'Execute query
            Using cm As SqlCommand = cn.CreateCommand
                PrepareCommand(cm, trans)
                cm.CommandText = strSQL
                cm.CommandType = Data.CommandType.Text

                'Insert values
                cm.Parameters.AddWithValue("@ID", jobViewID)

                cm.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Marks the job lost in its own transaction, after first mapping the application user to
        ''' the linked-job user. Errors inside the transaction are rolled back and returned as text.
        ''' An error in the user mapping or in opening the connection is thrown.
        ''' </summary>
        Public Shared Function UpdateToLost(ByVal JobViewID As Integer, ByVal easyBuildID As Integer, ByVal userID As Integer) As String
            Dim strError As String = String.Empty
            Dim easybuildUserID = ApplicationServices.Permission.GetEasyBuildUserID(userID)
            ' A mapping result of 0 is replaced by a fixed fallback user ID, so the linked-job
            ' calls still get an author.
            If easybuildUserID = 0 Then
                easybuildUserID = 1077
            End If

            Using cn As New SqlConnection(EasyServiceConn)
                cn.Open()
                Using tr = cn.BeginTransaction

                    Try
                        ' Passes a fixed sub-status ID of 22 for the linked job.
                        UpdateToLost(cn, tr, JobViewID, easyBuildID, 22, easybuildUserID, userID)
                        tr.Commit()

                    Catch ex As Exception
                        tr.Rollback()
                        strError = "Error while updating to Lost. Desc:" & ex.Message
                    End Try
                End Using
            End Using

            Return strError
        End Function

        ''' <summary>
        ''' Runs in order on cn: zero the amount and set Status 4, add a Lost history row, then the
        ''' two linked-job status calls and the two sub-status calls. It throws on failure. Only a
        ''' non-null tr makes these writes succeed or fail together.
        ''' </summary>
        Public Shared Sub UpdateToLost(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal jobViewID As Integer, ByVal easyBuildJobID As Integer, easyBuildSubStatusID As Integer, easybuildUserID As Integer, ByVal userID As Integer)

            Using cm As SqlCommand = cn.CreateCommand
                ' Open the connection if necessary
                If cm.Connection.State <> ConnectionState.Open Then cm.Connection.Open()

                ' The empty Then part means the command joins tr only when one is given; with
                ' Nothing, each write below commits on its own.
                If tr Is Nothing Then Else cm.Transaction = tr

                cm.CommandType = CommandType.Text
                ' JobAmount is cleared along with the status change.
                cm.CommandText = "UPDATE DALDEFENJobView SET JobAmount = 0, Status=4 WHERE ID = @ID"
                cm.Parameters.AddWithValue("@ID", jobViewID)
                cm.ExecuteNonQuery()

            End Using

            ' Same cn and tr, so the history row rolls back with the update.
            InsertJobStatusChange(cn, tr, jobViewID, JobStatus.Lost, userID)

            ' Uses the linked-job user ID, not the application user ID.
            UpdateEasyBuildJobStatus(cn, tr, easyBuildJobID, EasyBuildJobStatus.Lost, easybuildUserID)
            UpdateEasyBuildJobSubStatus(cn, tr, easyBuildJobID, easyBuildSubStatusID, easybuildUserID)

        End Sub

        ''' <summary>
        ''' Calls prUPD_JobDetailsStatus and then prINS_JobStatus, both with the same status ID;
        ''' only the second receives easybuildUserID.
        ''' </summary>
        Protected Friend Shared Sub UpdateEasyBuildJobStatus(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal easyBuildJobID As Integer, statusID As Integer, easybuildUserID As Integer)

            Using cm As SqlCommand = cn.CreateCommand
                ' Open the connection if necessary
                If cm.Connection.State <> ConnectionState.Open Then cm.Connection.Open()

                If tr Is Nothing Then Else cm.Transaction = tr

                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "prUPD_JobDetailsStatus"
                cm.Parameters.AddWithValue("@JobID", easyBuildJobID)
                cm.Parameters.AddWithValue("@StatusID", statusID)
                cm.ExecuteNonQuery()
            End Using

            Using cm As SqlCommand = cn.CreateCommand
                ' Open the connection if necessary
                If cm.Connection.State <> ConnectionState.Open Then cm.Connection.Open()

                If tr Is Nothing Then Else cm.Transaction = tr

                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "prINS_JobStatus"
                cm.Parameters.AddWithValue("@JobID", easyBuildJobID)
                cm.Parameters.AddWithValue("@StatusID", statusID)
                cm.Parameters.AddWithValue("@InsertedByID", easybuildUserID)
                cm.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Same two-call pattern as the status method, using prUPD_JobDetailsSubStatus and
        ''' prINS_JobSubStatus.
        ''' </summary>
        Private Shared Sub UpdateEasyBuildJobSubStatus(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal easyBuildJobID As Integer, subStatusID As Integer, easyBuildUserID As Integer)

            Using cm As SqlCommand = cn.CreateCommand
                ' Open the connection if necessary
                If cm.Connection.State <> ConnectionState.Open Then cm.Connection.Open()

                If tr Is Nothing Then Else cm.Transaction = tr

                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "prUPD_JobDetailsSubStatus"
                cm.Parameters.AddWithValue("@JobID", easyBuildJobID)
                cm.Parameters.AddWithValue("@SubStatusID", subStatusID)
                cm.ExecuteNonQuery()
            End Using

            Using cm As SqlCommand = cn.CreateCommand
                ' Open the connection if necessary
                If cm.Connection.State <> ConnectionState.Open Then cm.Connection.Open()

                If tr Is Nothing Then Else cm.Transaction = tr

                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "prINS_JobSubStatus"
                cm.Parameters.AddWithValue("@JobID", easyBuildJobID)
                cm.Parameters.AddWithValue("@SubStatusID", subStatusID)
                cm.Parameters.AddWithValue("@InsertedByID", easyBuildUserID)
                cm.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Passes the expected markup to prUPD_JobDetailsBudgetMarkup for a linked-job ID, on the
        ''' caller's connection and transaction.
        ''' </summary>
        Public Shared Sub UpdateEasyBuildJobDetailsBudgetMarkup(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal easyBuildJobID As Integer, ExpectedMarkup As Decimal)

            Using cm As SqlCommand = cn.CreateCommand
                ' Open the connection if necessary
                If cm.Connection.State <> ConnectionState.Open Then cm.Connection.Open()

                If tr Is Nothing Then Else cm.Transaction = tr

                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "prUPD_JobDetailsBudgetMarkup"
                cm.Parameters.AddWithValue("@JobID", easyBuildJobID)
                cm.Parameters.AddWithValue("@expectedMarkup", ExpectedMarkup)
                cm.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Passes the practical completion date for a linked-job ID. No history call is made.
        ''' </summary>
        Public Shared Sub UpdateEasyBuildJobDetailsImportantDatesPracticalCompletionDate(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal easyBuildJobID As Integer, ByVal PracticalCompletionDate As Date)

            Using cm As SqlCommand = cn.CreateCommand
                ' Open the connection if necessary
                If cm.Connection.State <> ConnectionState.Open Then cm.Connection.Open()

                If tr Is Nothing Then Else cm.Transaction = tr

                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "prUPD_JobDetailsImportantDatesPracticalCompletionDate"
                cm.Parameters.AddWithValue("@JobID", easyBuildJobID)
                cm.Parameters.AddWithValue("@PracticalCompletionDate", PracticalCompletionDate)
                cm.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Own-transaction wrapper. The enum is passed as its number to the Integer parameter, and
        ''' failures are rolled back and returned as text. An error in opening the connection is
        ''' thrown.
        ''' </summary>
        Public Shared Function UpdateEasyBuildJobStatus(ByVal easyBuildJobID As Integer, toEasyBuildJobStatus As EasyBuildJobStatus, ByVal easyBuildUserID As Integer) As String
            Dim strError As String = String.Empty

            Using cn As New SqlConnection(EasyServiceConn)
                cn.Open()
                Using tr = cn.BeginTransaction

                    Try
                        UpdateEasyBuildJobStatus(cn, tr, easyBuildJobID, toEasyBuildJobStatus, easyBuildUserID)
                        tr.Commit()

                    Catch ex As Exception
                        tr.Rollback()
                        strError = "Error while updating the easy build job status. Desc:" & ex.Message
                    End Try
                End Using
            End Using

            Return strError
        End Function

        ''' <summary>
        ''' Writes both survey columns in one statement; a WillingToDoSurvey of Nothing is stored as
        ''' NULL.
        ''' </summary>
        Public Shared Sub UpdateAboutSurvey(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal jobViewID As Integer, ByVal ContactedAboutSurvey As Boolean, ByVal WillingToDoSurvey As Nullable(Of Boolean))

            Using cm As SqlCommand = cn.CreateCommand
                ' Open the connection if necessary
                If cm.Connection.State <> ConnectionState.Open Then cm.Connection.Open()

                If tr Is Nothing Then Else cm.Transaction = tr

                cm.CommandType = CommandType.Text
                cm.CommandText = "UPDATE DALDEFENJobView SET ContactedAboutSurvey = @ContactedAboutSurvey, WillingToDoSurvey=@WillingToDoSurvey WHERE ID = @ID"
                cm.Parameters.AddWithValue("@ID", jobViewID)
                cm.Parameters.AddWithValue("@ContactedAboutSurvey", ContactedAboutSurvey)
                cm.Parameters.AddWithValue("@WillingToDoSurvey", IIf(WillingToDoSurvey Is Nothing, DBNull.Value, WillingToDoSurvey))
                cm.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Joins every GlassDetails note of the linked job into one string, separated by a blank
        ''' line; e.g. notes A and B give A, two line breaks, then B. Returns an empty string when
        ''' there are none. The ID is a linked-job ID, not a DALDEFENJobView ID.
        ''' </summary>
        Public Shared Function GetEasyBuildGlassDetailsText(ByVal ebJobID As Integer) As String
            Dim strNotes As String = ""

            Using cn As New SqlConnection(EasyServiceConn)
                Using cm As New SqlClient.SqlCommand("prSEL_JobNotesByJobIDAndTypeID", cn)
                    cm.CommandType = CommandType.StoredProcedure
                    cm.Connection.Open()
                    cm.Parameters.AddWithValue("@JobID", ebJobID)
                    cm.Parameters.AddWithValue("@TypeID", EasyBuildJobNoteType.GlassDetails)
                    Using rdr As SqlDataReader = cm.ExecuteReader(CommandBehavior.CloseConnection)
                        While rdr.Read()
                            ' Appending an empty string makes Nothing compare as empty, so the
                            ' separator is added only before the second and later notes.
                            If strNotes & "" = "" Then Else strNotes = strNotes & vbCrLf & vbCrLf
                            strNotes = strNotes & rdr("Note")
                        End While
                    End Using
                End Using
            End Using

            Return strNotes

        End Function

        ''' <summary>
        ''' Perform a job status update
        ''' </summary>
        ''' <param name="jobID">Unique reference to the job</param>
        ''' <param name="toStatus">Status to transition to</param>
        ''' <param name="userID">Current application user id</param>
        Public Shared Sub UpdateJobStatus(jobID As Integer, toStatus As JobStatus, userID As Integer, ByVal cn As SqlConnection, ByVal tr As SqlTransaction)
            ' This writes no UPDATE to DALDEFENJobView itself; it only calls prINS_DALDEFENJobViewStatus
            ' under the caller's transaction.
            InsertJobStatusChange(cn, tr, jobID, toStatus, userID)
        End Sub

        ''' <summary>
        ''' Perform a job status update
        ''' </summary>
        ''' <param name="jobID">Unique reference to the job</param>
        ''' <param name="toStatus">Status to transition to</param>
        ''' <param name="userID">Current application user id</param>
        Public Shared Sub UpdateJobStatus(jobID As Integer, toStatus As JobStatus, userID As Integer)
            ' Writes a status history row in its own transaction and rolls back and rethrows on
            ' failure. As in the other overload, the Status column itself is not updated.
            Using cn As New SqlConnection(EasyServiceConn)
                cn.Open()
                Using tr = cn.BeginTransaction
                    Try
                        InsertJobStatusChange(cn, tr, jobID, toStatus, userID)
                        tr.Commit()
                    Catch ex As Exception
                        tr.Rollback()
                        Throw ex
                    End Try
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Updates the ETA through prUPD_DALDEFENJobViewETA on its own connection and returns error
        ''' text instead of throwing.
        ''' </summary>
        Public Shared Function UpdateETA(ByVal JobViewID As Integer, ByVal ETA As Integer) As String
            Dim strError As String = ""
            Try
                Using cn As New SqlClient.SqlConnection(EasyServiceConn)
                    Using cm As New SqlClient.SqlCommand("prUPD_DALDEFENJobViewETA", cn)
                        cm.CommandType = CommandType.StoredProcedure
                        cm.Parameters.AddWithValue("@ID", JobViewID)
                        cm.Parameters.AddWithValue("@ETA", ETA)

                        cm.Connection.Open()
                        cm.ExecuteNonQuery()
                    End Using
                End Using

            Catch ex As Exception
                strError = "Error while updating ETA. Desc:" & ex.Message
            End Try

            Return strError
        End Function

        ''' <summary>
        ''' Writes MDTComment, quoted by SafeStr, on its own connection. This is a different column
        ''' name from the Comments value that Load reads.
        ''' </summary>
        Public Shared Function UpdateComment(ByVal JobViewID As Integer, ByVal Comment As String) As String
            Dim strError As String = ""
            Dim strSQL As String
            Try
                strSQL = "UPDATE DALDEFENJobView SET MDTComment = " & SafeStr(Comment, True) & " WHERE ID=" & JobViewID

                Using cn As New SqlClient.SqlConnection(EasyServiceConn)
                    Using cm As New SqlClient.SqlCommand(strSQL, cn)
                        cm.Connection.Open()
                        cm.ExecuteNonQuery()

                    End Using
                End Using

            Catch ex As Exception
                strError = "Error while updating Comments. Desc:" & ex.Message
            End Try

            Return strError

        End Function

        ''' <summary>
        ''' Parameterised update of JC_Code only; status and history are left alone.
        ''' </summary>
        Public Shared Function UpdateCompletionCode(ByVal jobViewID As Integer, ByVal JCCode As String) As String
            Dim strError As String = ""
            Dim strSQL As String
            Try
                strSQL = "UPDATE DALDEFENJobView SET JC_Code = @JCCode WHERE ID = @ID"

                Using cn As New SqlClient.SqlConnection(EasyServiceConn)
                    Using cm As New SqlClient.SqlCommand(strSQL, cn)
                        cm.CommandType = CommandType.Text
                        cm.Parameters.AddWithValue("@JCCode", JCCode)
                        cm.Parameters.AddWithValue("@ID", jobViewID)
                        cm.Connection.Open()
                        cm.ExecuteNonQuery()

                    End Using
                End Using

            Catch ex As Exception
                strError = "Error while updating completion code. Desc : " & ex.Message
            End Try

            Return strError

        End Function

        ''' <summary>
        ''' Same update on the caller's connection. It returns error text instead of throwing, so
        ''' callers using tr must check the result and roll back.
        ''' </summary>
        Public Shared Function UpdateCompletionCode(ByVal cn As SqlClient.SqlConnection, ByVal tr As SqlClient.SqlTransaction, ByVal jobViewID As Integer, ByVal JCCode As String) As String
            Dim strError As String = ""
            Dim strSQL As String
            Try
                strSQL = "UPDATE DALDEFENJobView SET JC_Code = @JCCode WHERE ID = @ID"

                Using cm As SqlCommand = cn.CreateCommand
                    If cm.Connection.State <> ConnectionState.Open Then
                        cm.Connection.Open()
                    End If
                    If tr IsNot Nothing Then
                        cm.Transaction = tr
                    End If
                    cm.CommandType = CommandType.Text

                    cm.CommandText = strSQL
                    cm.Parameters.AddWithValue("@JCCode", JCCode)
                    cm.Parameters.AddWithValue("@ID", jobViewID)

                    cm.ExecuteNonQuery()

                End Using

            Catch ex As Exception
                strError = "Error while updating completion code. Desc : " & ex.Message
            End Try

            Return strError

        End Function

        ''' <summary>
        ''' Sets CallerEmail by parameter. SqlClient treats a value of Nothing as not supplied, so
        ''' callers pass a string.
        ''' </summary>
        Public Shared Function UpdateCallerEmail(ByVal cn As SqlClient.SqlConnection, ByVal tr As SqlClient.SqlTransaction, ByVal jobViewID As Integer, ByVal CallerEmail As String) As String
            Dim strError As String = ""
            Dim strSQL As String
            Try
                strSQL = "UPDATE DALDEFENJobView SET CallerEmail = @CallerEmail WHERE ID = @ID"

                Using cm As SqlCommand = cn.CreateCommand
                    If cm.Connection.State <> ConnectionState.Open Then
                        cm.Connection.Open()
                    End If
                    If tr IsNot Nothing Then
                        cm.Transaction = tr
                    End If
                    cm.CommandType = CommandType.Text

                    cm.CommandText = strSQL
                    cm.Parameters.AddWithValue("@CallerEmail", CallerEmail)
                    cm.Parameters.AddWithValue("@ID", jobViewID)

                    cm.ExecuteNonQuery()

                End Using

            Catch ex As Exception
                strError = "Error while updating caller email. Desc : " & ex.Message
            End Try

            Return strError

        End Function

        ''' <summary>
        ''' Updates PriorityID on the caller's connection; errors come back as text.
        ''' </summary>
        Public Shared Function UpdatePriority(ByVal cn As SqlClient.SqlConnection, ByVal tr As SqlClient.SqlTransaction, ByVal jobViewID As Integer, ByVal PriorityID As Integer) As String
            Dim strError As String = ""
            Dim strSQL As String
            Try
                strSQL = "UPDATE DALDEFENJobView SET PriorityID = @PriorityID WHERE ID = @ID"

                Using cm As SqlCommand = cn.CreateCommand
                    If cm.Connection.State <> ConnectionState.Open Then
                        cm.Connection.Open()
                    End If
                    If tr IsNot Nothing Then
                        cm.Transaction = tr
                    End If
                    cm.CommandType = CommandType.Text

                    cm.CommandText = strSQL
                    cm.Parameters.AddWithValue("@PriorityID", PriorityID)
                    cm.Parameters.AddWithValue("@ID", jobViewID)

                    cm.ExecuteNonQuery()

                End Using

            Catch ex As Exception
                strError = "Error while updating priority. Desc : " & ex.Message
            End Try

            Return strError

        End Function

        ''' <summary>
        ''' Updates WorkTypeID on the caller's connection. A value of 2 is the one the creation code
        ''' treats separately.
        ''' </summary>
        Public Shared Function UpdateWorkTypeID(ByVal cn As SqlClient.SqlConnection, ByVal tr As SqlClient.SqlTransaction, ByVal jobViewID As Integer, ByVal WorkTypeID As Integer) As String
            Dim strError As String = ""
            Dim strSQL As String
            Try
                strSQL = "UPDATE DALDEFENJobView SET WorkTypeID = @WorkTypeID WHERE ID = @ID"

                Using cm As SqlCommand = cn.CreateCommand
                    If cm.Connection.State <> ConnectionState.Open Then
                        cm.Connection.Open()
                    End If
                    If tr IsNot Nothing Then
                        cm.Transaction = tr
                    End If
                    cm.CommandType = CommandType.Text

                    cm.CommandText = strSQL
                    cm.Parameters.AddWithValue("@WorkTypeID", WorkTypeID)
                    cm.Parameters.AddWithValue("@ID", jobViewID)

                    cm.ExecuteNonQuery()

                End Using

            Catch ex As Exception
                strError = "Error while updating priority. Desc : " & ex.Message
            End Try

            Return strError

        End Function

        ''' <summary>
        ''' Returns the EasyBuildID column for the job, or 0 when the job has no row or the column
        ''' is null.
        ''' </summary>
        Public Shared Function GetEasyBuildJobID(ByVal JobViewID As Integer) As Integer
            Dim tmpID As Integer = 0
            Dim strSQL As String

            Using cn As New SqlClient.SqlConnection(EasyServiceConn)
                strSQL = "SELECT EasyBuildID FROM DALDEFENJobView WHERE ID = @ID"
                Using cm As New SqlClient.SqlCommand(strSQL, cn)
                    cm.CommandType = CommandType.Text

                    'Insert values
                    cm.Parameters.AddWithValue("@ID", JobViewID)

                    cm.Connection.Open()

                    Using rdr As SqlClient.SqlDataReader = cm.ExecuteReader(CommandBehavior.CloseConnection)
                        While rdr.Read
                            tmpID = If(IsDBNull(rdr("EasyBuildID")), 0, CInt(rdr("EasyBuildID")))
                        End While

                    End Using
                End Using
            End Using

            Return tmpID

        End Function

        ''' <summary>
        ''' Returns the linked job's ProjectID. Gives an empty string when the job or its link is
        ''' missing, because the inner join then returns no row.
        ''' </summary>
        Public Shared Function GetEasyBuildProjectID(ByVal JobViewID As Integer) As String
            Dim tmpID As String = ""
            Dim strSQL As String = "SELECT jd.ProjectID FROM DALDEFENJobView jv INNER JOIN AttachJobDetails jd ON jv.EasyBuildID = jd.ID WHERE jv.ID = " & JobViewID

            Using cn As New SqlClient.SqlConnection(EasyServiceConn)
                Using cm As New SqlClient.SqlCommand(strSQL, cn)
                    cm.Connection.Open()
                    Using rdr As SqlClient.SqlDataReader = cm.ExecuteReader(CommandBehavior.CloseConnection)
                        While rdr.Read
                            tmpID = rdr("ProjectID").ToString
                        End While

                    End Using
                End Using
            End Using

            Return tmpID

        End Function

        ''' <summary>
        ''' Takes two round trips: first the linked ID, then prSEL_JobDetailsByID for CompanyID. A
        ''' job without a link queries with ID 0, and any missing row or null gives 0.
        ''' </summary>
        Public Shared Function GetJobCompanyID(ByVal jobID As Integer) As Integer
            Dim compID As Integer
            Dim ebJobID = GetEasyBuildJobID(jobID)
            compID = 0
            Using cn As New SqlConnection(EasyServiceConn)
                Using cm As New SqlCommand("prSEL_JobDetailsByID", cn)
                    cm.CommandType = CommandType.StoredProcedure
                    cm.Connection.Open()
                    cm.Parameters.AddWithValue("@ID", ebJobID)
                    Using rdr As SqlDataReader = cm.ExecuteReader(CommandBehavior.CloseConnection)
                        While rdr.Read
                            compID = If(IsDBNull(rdr("CompanyID")), 0, rdr("CompanyID"))
                        End While
                    End Using
                End Using
            End Using
            Return compID
        End Function

        ''' <summary>
        ''' Returns Job_No, or an empty string when there is no row; UpdateResolve uses it in note
        ''' text.
        ''' </summary>
        Public Shared Function GetJobNumber(ByVal JobViewID As Integer) As String
            Dim tmpStr As String = ""
            Dim strSQL As String = "SELECT Job_No FROM DALDEFENJobView WHERE ID = " & JobViewID

            Using cn As New SqlClient.SqlConnection(EasyServiceConn)
                Using cm As New SqlClient.SqlCommand(strSQL, cn)
                    cm.Connection.Open()
                    Using rdr As SqlClient.SqlDataReader = cm.ExecuteReader(CommandBehavior.CloseConnection)
                        While rdr.Read
                            ' The reader matches column names case-insensitively when there is no
                            ' exact match, so Job_no finds Job_No.
                            tmpStr = rdr("Job_no").ToString
                        End While

                    End Using
                End Using
            End Using

            Return tmpStr

        End Function

        ''' <summary>
        ''' Returns the Status column as text, or an empty string when no row exists.
        ''' </summary>
        Public Shared Function GetJobStatus(ByVal JobViewID As Integer) As String
            Dim tmpStr As String = ""
            Dim strSQL As String = "SELECT Status FROM DALDEFENJobView WHERE ID = " & JobViewID

            Using cn As New SqlClient.SqlConnection(EasyServiceConn)
                Using cm As New SqlClient.SqlCommand(strSQL, cn)
                    cm.Connection.Open()
                    Using rdr As SqlClient.SqlDataReader = cm.ExecuteReader(CommandBehavior.CloseConnection)
                        While rdr.Read
                            tmpStr = rdr("Status").ToString
                        End While

                    End Using
                End Using
            End Using

            Return tmpStr

        End Function

        ''' <summary>
        ''' Follows the job to its linked job and on to the company record, and returns FilePath, or
        ''' an empty string when any link is missing. The connection is created inline and closed
        ''' and disposed by hand at the end.
        ''' </summary>
        Public Shared Function GetEasyBuildProjectDirectory(ByVal JobViewID As Integer) As String
            Dim cm As New SqlClient.SqlCommand
            Dim rdr As SqlClient.SqlDataReader

            Dim tmpPath As String = ""
            Dim strSQL As String = "SELECT FilePath FROM DALDEFENJobView jv INNER JOIN AttachJobDetails jd ON jv.EasyBuildID = jd.ID INNER JOIN AttachCompany c ON c.ID = jd.CompanyID WHERE jv.ID = " & JobViewID
            cm = New SqlClient.SqlCommand(strSQL, New SqlClient.SqlConnection(EasyServiceConn))
            cm.Connection.Open()
            rdr = cm.ExecuteReader()
            While rdr.Read
                tmpPath = rdr("FilePath").ToString
            End While
            rdr.Close()
            cm.Connection.Close()
            cm.Connection.Dispose()
            cm.Dispose()

            Return tmpPath

        End Function

        ''' <summary>
        ''' Returns VendorID, or 0 when it is null or no row exists. Returning inside the Using
        ''' blocks still closes the reader and the connection.
        ''' </summary>
        Public Shared Function GetJobVendorID(ByVal JobViewID As Integer) As Integer
            Dim strSQL As String = "SELECT VendorID FROM DALDEFENJobView WHERE ID = " & JobViewID

            Using cn As New SqlClient.SqlConnection(EasyServiceConn)
                Using cm As New SqlClient.SqlCommand(strSQL, cn)
                    cm.Connection.Open()
                    Using rdr As SqlClient.SqlDataReader = cm.ExecuteReader(CommandBehavior.CloseConnection)
                        Dim tmpInt As Integer
                        While rdr.Read
                            tmpInt = IIf(IsDBNull(rdr("VendorID")), 0, rdr("VendorID"))
                        End While
                        Return tmpInt
                    End Using
                End Using
            End Using

        End Function

        ''' <summary>
        ''' Looks a job up by number. jobSource is written only when the stored JobSource is
        ''' non-zero, so the caller's value stays as the default for a missing row or a null or zero
        ''' source.
        ''' </summary>
        Public Shared Function GetJobClientCompany(ByVal JobNo As String, ByRef jobSource As JobCreationSource) As Integer
            Dim strSQL As String = "SELECT ClientCompanyID, JobSource FROM DALDEFENJobView WHERE Job_No = @JobNo"

            ' Declared as VarChar with size 40, instead of letting AddWithValue pick the type.
            Dim jobNoParameter As New SqlParameter("@JobNo", SqlDbType.VarChar, 40)
            jobNoParameter.Value = JobNo
            Dim intSource As Integer = 0
            Dim clientID As Integer = LookupClientCompany(strSQL, jobNoParameter, intSource)
            If Not intSource = 0 Then
                jobSource = intSource
            End If

            Return clientID

        End Function

        ''' <summary>
        ''' Passes a literal 0 for the ByRef source, so the looked-up JobSource is discarded.
        ''' </summary>
        Public Shared Function GetJobClientCompany(ByVal JobID As Integer) As Integer

            Dim strSQL As String = "SELECT ClientCompanyID, JobSource FROM DALDEFENJobView WHERE ID = @JobID"

            Dim jobIDParameter As New SqlParameter("@JobID", SqlDbType.Int)
            jobIDParameter.Value = JobID

            Return LookupClientCompany(strSQL, jobIDParameter, 0)
        End Function

        ''' <summary>
        ''' True only when the job's JobSource is non-zero, its client is JALREBEX_Client and the
        ''' source is anything but ReallocateTradeWizard. For that client, a ReallocateTradeWizard
        ''' source gives False, and so does a missing or zero source.
        ''' </summary>
        Public Shared Function CheckAddReallocateCompletionCode(ByVal jobID As Integer) As Boolean
            Dim strSQL As String = "SELECT ClientCompanyID, JobSource FROM DALDEFENJobView WHERE ID = @JobID"

            Dim jobIDParameter As New SqlParameter("@JobID", SqlDbType.Int)
            jobIDParameter.Value = jobID

            Dim jobSource = 0
            Dim clientID = LookupClientCompany(strSQL, jobIDParameter, jobSource)
            If jobSource <> 0 Then
                Dim source = CType(jobSource, JobCreationSource)
                If clientID = JALREBEX_Client And source <> JobCreationSource.ReallocateTradeWizard Then
                    Return True
                End If
            End If

            Return False
        End Function

        ''' <summary>
        ''' Runs the given one-row query and returns ClientCompanyID, writing JobSource to the ByRef
        ''' argument. Both are 0 for null columns and keep their starting values when no row comes
        ''' back. SqlClient lets a SqlParameter belong to only one collection, so each caller builds
        ''' a new one.
        ''' </summary>
        Private Shared Function LookupClientCompany(ByVal strSQL As String, ByVal p As SqlParameter, ByRef JobSource As Integer) As Integer
            Dim clientID As Integer = 0

            Using cn As New SqlClient.SqlConnection(EasyServiceConn)
                Using cm As New SqlClient.SqlCommand(strSQL, cn)
                    cm.Parameters.Add(p)
                    cm.Connection.Open()
                    cm.CommandType = CommandType.Text

                    Using rdr As SqlClient.SqlDataReader = cm.ExecuteReader(CommandBehavior.CloseConnection)
                        While rdr.Read
                            clientID = IIf(IsDBNull(rdr("ClientCompanyID")), 0, rdr("ClientCompanyID"))
                            JobSource = IIf(IsDBNull(rdr("JobSource")), 0, rdr("JobSource"))
                        End While
                    End Using

                End Using
            End Using

            Return clientID

        End Function

        ''' <summary>
        ''' Runs the copy in its own ReadCommitted transaction, then commits and returns the new
        ''' job, or rolls back and rethrows. strError carries the non-fatal price, markup or reload
        ''' message from FactoryCreateJob.
        ''' </summary>
        Public Function CopyJob(ByVal OverrideInfo As NewJobData, ByVal source As JobCreationSource, ByRef strError As String) As JobData.JobDetails

            Using cn As New SqlConnection(EasyServiceConn)
                cn.Open()
                Using tr = cn.BeginTransaction(IsolationLevel.ReadCommitted)
                    Try
                        Dim copiedJob = CopyJob(cn, tr, OverrideInfo, source, strError)
                        tr.Commit()
                        Return copiedJob
                    Catch ex As Exception
                        tr.Rollback()
                        Throw ex
                    End Try
                End Using
            End Using

        End Function

        ''' <summary>
        ''' Needs a loaded instance: CollateJobInfoDTO reads the public fields and makes its own
        ''' lookups on separate connections, outside tr. The new number is the current one with R
        ''' appended, e.g. J100 becomes J100R, and a copy of that becomes J100RR. Because the number
        ''' is non-empty, CreateJob does not draw a new one.
        ''' </summary>
        Public Function CopyJob(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal OverrideInfo As NewJobData, ByVal source As JobCreationSource, ByRef strError As String) As JobData.JobDetails

            Dim newJobInfo As NewJobData = CollateJobInfoDTO()

            ' Applied after collation, so the override step runs on the fully collated data.
            newJobInfo.OverrideJobData(OverrideInfo)

            Dim newJobNo = JobNo & "R"

            Return FactoryCreateJob(cn, tr, newJobInfo, strError, source, newJobNo)

        End Function

        ''' <summary>
        ''' Copies the loaded fields into a new NewJobData, then adds an ETA, the vendor and data
        ''' from the linked job. Each lookup uses its own connection, and a vendor load error is
        ''' thrown as a DataException.
        ''' </summary>
        Public Function CollateJobInfoDTO() As NewJobData
            Dim jobInfo As New NewJobData
            With jobInfo

                .Address = Address
                .CallerEmail = CallerEmail
                .CallerMobile = CallerMobile
                .CallerPhone = CallerPhone
                .ClientID = ClientCompanyID
                ' The description names the parent job number and ends up in the creation note
                ' that InsertJobNote writes.
                .Description = String.Format("Job created via re-allocate trade process. Parent job: {0}", JobNo)

                ' GetETA reports failure with a non-empty message. The ETA then falls back to the
                ' critical ETA value from the defaults.
                Dim seconds = 0
                Dim msg = ApplicationServices.ETA.GetETA(SuburbID, JobTypeID, seconds)
                If Not msg = String.Empty Then
                    msg = String.Empty
                    seconds = CInt(AdminData.Defaults.GetNumberFromDefaults("EasyService ETA Critical", msg))
                End If
                .ETA = seconds

                ' The caller name is copied whole; separate first and last names come later from
                ' the linked job's contacts.
                .FullCallerName = mCallerName
                ' Space-separated with no comma, e.g. 1 Main St Town StateName 2000. It becomes
                ' the linked job's title in InsertEasyBuildJob.
                .FullSiteAddress = Address & " " & Suburb & " " & StateName & " " & PostCode
                .FullSiteContactName = SiteContactName
                .MemberNo = MemberNo
                .Postcode = PostCode

                .SiteContactEmail = SiteContactEmail
                .SiteContactMobile = SiteContactMobile
                .SiteContactPhone = SiteContactPhone

                .StateID = StateID
                .StateName = StateName
                .Suburb = Suburb
                .SuburbID = SuburbID
                .WorkTypeID = workTypeID
                .PriorityID = PriorityID

                ' Loads this job's current vendor into info.Vendor; InsertJob uses it only for
                ' work type 2.
                CollateVendorInfo(jobInfo, JobID)

                ' Must run after the caller fields above are set, because it copies CallerEmail,
                ' CallerMobile and CallerPhone into the site contact when there is no separate
                ' site contact.
                CollateEasyBuildInfo(jobInfo)

                ' Fills the site contact name from the split names when the loaded one is empty;
                ' e.g. Ann and Lee give Ann Lee.
                If jobInfo.FullSiteContactName Is Nothing OrElse jobInfo.FullSiteContactName.Equals(String.Empty) Then
                    jobInfo.FullSiteContactName = jobInfo.SiteContactFirstName & " " & jobInfo.SiteContactLastName
                End If

            End With

            Return jobInfo
        End Function

        ''' <summary>
        ''' Own-transaction form of the creation chain: commits and returns the new job, or rolls
        ''' back and rethrows. Leaving the optional newJobNo empty makes CreateJob draw the next
        ''' number.
        ''' </summary>
        Public Shared Function FactoryCreateJob(ByVal info As NewJobData, ByRef strError As String, ByVal jobSource As JobCreationSource, Optional ByVal newJobNo As String = "") As JobDetails

            Dim newJob As JobData.JobDetails = Nothing
            Using cn As New SqlConnection(EasyServiceConn)
                cn.Open()
                Using tr = cn.BeginTransaction(IsolationLevel.ReadCommitted)
                    Try
                        newJob = FactoryCreateJob(cn, tr, info, strError, jobSource, newJobNo)
                        tr.Commit()
                    Catch ex As Exception
                        tr.Rollback()
                        newJob = Nothing
                        Throw ex
                    End Try
                End Using
            End Using

            Return newJob
        End Function

        ''' <summary>
        ''' The steps run in a fixed order: price, markup, user and client-contact lookups, then the
        ''' inserts, then a reload. Every write shares cn and tr, so a throw anywhere lets the
        ''' caller roll back the whole new job. A failed price lookup is not fatal: the price
        ''' becomes 0. strError is then overwritten by the markup lookup, so on return it holds the
        ''' markup result, or the reload's error when the new job fails to load.
        ''' </summary>
        Public Shared Function FactoryCreateJob(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal info As NewJobData, ByRef strError As String, ByVal jobSource As JobCreationSource, Optional ByVal newJobNo As String = "") As JobDetails
            Dim jobPrice As Double = 0
            Dim markup As Double = 0
            ' Taken once, so pricing, the job number and the received and reference times all
            ' share one instant.
            Dim jobCreationDT As DateTime = Date.Now

            ' Work type 2 is created without a price, so no price lookup happens.
            If info.WorkTypeID = 2 Then
                jobPrice = 0
            Else
                ' Get the job price
                strError = GetJobPrice(info, jobCreationDT, jobPrice, info.StateID)
                ' A failed price lookup leaves the price at 0, and its message is replaced by the
                ' markup result.
                If Not strError = "" Then
                    jobPrice = 0
                End If
            End If

            ' Get the markup
            strError = GetMarkup(info.ClientID, jobPrice, markup)
            ' A failed markup lookup gives a markup of 0.
            If Not strError = "" Then
                markup = 0
            End If

            ' Maps the application user to the linked-job user; 0 means no mapping, so the default
            ' from NewJobConsts is used.
            Dim addedBy = ApplicationServices.Permission.GetEasyBuildUserID(info.UserID)
            If addedBy = 0 Then
                addedBy = NewJobConsts.AddedByDefault
            End If

            ' Thrown before any insert, so nothing has been written yet when creation stops here.
            Dim clientContactID = ApplicationServices.ClientCompany.GetNominatedZaldenixClientContact(info.ClientID)
            If clientContactID = 0 Then
                Throw New Exception("Could not find the client contact nominated as the JALVIREN contact.")
            End If

            ' Returns the new DALDEFENJobView ID.
            Dim newJobID = CreateJob(cn, tr, info, jobPrice, markup, addedBy, jobCreationDT, clientContactID, jobSource, newJobNo)

            Dim newJob = New JobDetails(newJobID)

            ' The reload must use the same connection and transaction. The new rows are not
            ' committed yet, so other connections cannot see them. Its error, if any, is returned.
            Dim loadError As String = newJob.Load(cn, tr)
            If loadError <> "" Then strError = loadError

            Return newJob

        End Function

        ''' <summary>
        ''' Inserts in dependency order: number, linked job, budget, contacts, job row, scheduled
        ''' row or status history, then the note. The linked job comes first because the budget, the
        ''' contacts and the job row all need its ID.
        ''' </summary>
        Private Shared Function CreateJob(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal info As NewJobData, ByVal price As Double, markup As Double, AddedBy As Integer, jobCreationDT As DateTime, clientContactID As Integer, jobSource As JobCreationSource, newJobNo As String) As Integer
            Dim newJobID = 0

            ' Drawn inside tr when no number is given, so it belongs to the same transaction as
            ' the inserts.
            If newJobNo = String.Empty Then newJobNo = GetNextJobNo(cn, tr, jobCreationDT)

            Dim EasyBuildJobID = InsertEasyBuildJob(cn, tr, info, AddedBy, newJobNo, clientContactID)

            ' Stores price and markup through UpdateMarkup, using the linked ID just created.
            UpdateMarkup(cn, tr, EasyBuildJobID, markup, price)

            ' Make the caller a contact
            InsertEasyBuildJobContact(cn, tr, EasyBuildJobID, info, AddedBy, False, IsCallerAddress(info))

            ' Is the site contact different from the caller ? ?
            If IsSiteContactDifferent(info) Then
                InsertEasyBuildJobContact(cn, tr, EasyBuildJobID, info, AddedBy, True, False)
            End If

            'Insert the Job
            newJobID = InsertJob(cn, tr, info, price, jobCreationDT, EasyBuildJobID, newJobNo, jobSource)

            ' Work type 2 gets a scheduled row and a Registered history entry; every other type
            ' gets a WIP entry. The Status column itself is set separately by InsertJob, to the
            ' same status.
            If info.WorkTypeID = 2 Then

                ' For work type 2, the scheduled row is added before the history row.
                InsertJobScheduled(cn, tr, info, newJobID)

                InsertJobStatusChange(cn, tr, newJobID, JobStatus.Registered, info.UserID)

            Else
                InsertJobStatusChange(cn, tr, newJobID, JobStatus.WIP, info.UserID)

            End If

            ' Add the job note.
            InsertJobNote(cn, tr, info, jobCreationDT, newJobID)

            Return newJobID
        End Function

        Private Shared Function GetJobPrice(ByVal jobInfo As NewJobData, ByVal jobCreatedDT As DateTime, ByRef price As Double, ByVal stateID As Integer) As String
            Return ApplicationServices.Pricing.GetJobPrice(jobInfo.ClientID, jobInfo.JobTypeID, jobCreatedDT, price, stateID)
        End Function

        Private Shared Function GetMarkup(ByVal clientID As Integer, ByVal price As Double, ByRef markup As Double) As String
            Return ApplicationServices.Pricing.GetJobMarkup(clientID, price, markup)
        End Function

        ''' <summary>
        ''' Asks prSEL_DALDEFENNextJobNo for the next number, passing the creation time and a table
        ''' of the creation sources to consider. Throws when the output is NULL or empty, so a
        ''' successful return always holds a non-empty number.
        ''' </summary>
        Private Shared Function GetNextJobNo(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal jobCreationDT As DateTime) As String
            Dim newJobNo As String = ""
            Dim jobSources = GetJobSourcesForNextJobNo()

            PrepareConnection(cn)

            ' Created before the Try so that the Finally can dispose it.
            Dim cm As SqlCommand = cn.CreateCommand
            Try

                PrepareCommand(cm, tr)

                cm.CommandText = "prSEL_DALDEFENNextJobNo"
                cm.Parameters.AddWithValue("@JobCreated", jobCreationDT)

                ' Sent as a table-valued parameter; the DataTable has an ID column with one row
                ' per source.
                Dim jobSourcesParam = New SqlParameter("@JobSources", SqlDbType.Structured)
                jobSourcesParam.Value = jobSources
                cm.Parameters.Add(jobSourcesParam)

                Dim newJobNoOutput = New SqlParameter("@NewJobNo", SqlDbType.VarChar)
                newJobNoOutput.Direction = ParameterDirection.Output
                ' Output VarChar parameters need a size; 40 limits the returned number to 40
                ' characters.
                newJobNoOutput.Size = 40
                cm.Parameters.Add(newJobNoOutput)

                cm.ExecuteNonQuery()

                ' A NULL output and an empty string each stop the creation with an exception,
                ' which lets the caller roll back.
                If IsDBNull(newJobNoOutput.Value) Then Throw New Exception("Could not create next JALVIREN Job Number")

                newJobNo = newJobNoOutput.Value

                If newJobNo = String.Empty Then Throw New Exception("Could not create next JALVIREN Job Number")

            Finally
                If cm Is Nothing Then
                Else
                    cm.Dispose()
                End If
            End Try

            Return newJobNo
        End Function

        ''' <summary>
        ''' Inserts the linked job through prINS_Job and returns its new ID from the output
        ''' parameter. The status is always Registered here, excess is set from info, and the new
        ''' job number is stored as the claim number.
        ''' </summary>
        Private Shared Function InsertEasyBuildJob(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal info As NewJobData, ByVal addedBy As Integer, ByVal newJobNo As String, ByVal insuranceContactID As Integer) As Integer
            Dim EasyBuildJobID As Integer = 0

            PrepareConnection(cn)

            ' default to none
            Dim excessAmountValue As Decimal = 0
            Dim excessStatus As Integer = ExcessStatusTypeID.NotRequired

            ' do they have excess
            If info.ExcessAmount > 0 Then
                excessStatus = ExcessStatusTypeID.ExcessCollected
                excessAmountValue = info.ExcessAmount
            End If

            Using cm As SqlCommand = cn.CreateCommand
                PrepareCommand(cm, tr)

                cm.CommandText = "prINS_Job"
                cm.Parameters.AddWithValue("@Title", info.FullSiteAddress)
                cm.Parameters.AddWithValue("@CompanyID", info.CompanyID)
                cm.Parameters.AddWithValue("@DivisionID", DivisionTypeID.ServiceAndMultiTrade)

                cm.Parameters.AddWithValue("@StatusID", EasyBuildJobStatus.Registered)

                cm.Parameters.AddWithValue("@ScopeID", NewJobConsts.ScopeID)
                cm.Parameters.AddWithValue("@ProductTypeID", NewJobConsts.ProductTypeID)
                cm.Parameters.AddWithValue("@CoverTypeID", NewJobConsts.CoverTypeID)
                cm.Parameters.AddWithValue("@BuildingTypeID", NewJobConsts.BuildingTypeID)
                cm.Parameters.AddWithValue("@OriginatorID", NewJobConsts.OriginatorID)
                cm.Parameters.AddWithValue("@OnSellToID", DBNull.Value)
                cm.Parameters.AddWithValue("@ReportFee", 0)

                cm.Parameters.AddWithValue("@JobDescription", IIf(String.IsNullOrEmpty(info.JobDescription), DBNull.Value, info.JobDescription))
                cm.Parameters.AddWithValue("@FlashNotes", IIf(String.IsNullOrEmpty(info.FlashNotes), DBNull.Value, info.FlashNotes))

                cm.Parameters.AddWithValue("@ExcessStatusID", excessStatus)
                cm.Parameters.AddWithValue("@ExcessAmount", excessAmountValue)

                cm.Parameters.AddWithValue("@ReferenceNumber", DBNull.Value)
                cm.Parameters.AddWithValue("@PolicyNumber", DBNull.Value)
                cm.Parameters.AddWithValue("@ClaimNumber", newJobNo)
                cm.Parameters.AddWithValue("@PurchaseOrder", DBNull.Value)
                cm.Parameters.AddWithValue("@QuoteDueDate", DBNull.Value)

                cm.Parameters.AddWithValue("@StreetNumber", info.StreetNo)
                cm.Parameters.AddWithValue("@StreetName", info.StreetName)
                ' A StreetTypeID of 0 means no street type and is sent as NULL.
                cm.Parameters.AddWithValue("@StreetTypeID", IIf(info.StreetTypeID = 0, DBNull.Value, info.StreetTypeID))
                cm.Parameters.AddWithValue("@SuburbID", info.SuburbID)
                cm.Parameters.AddWithValue("@StateID", info.StateID)
                cm.Parameters.AddWithValue("@PostCode", info.Postcode)
                cm.Parameters.AddWithValue("@CountryID", NewJobConsts.CountryID)

                ' The coordinator, manager and supervisor helpers return the same result for every
                ' input: 0, NewJobConsts.ManagerID and 0.
                cm.Parameters.AddWithValue("@CoOrdinatorID", GetCoordinatorID(info.WorkTypeID))
                cm.Parameters.AddWithValue("@EstimatorID", 0)
                cm.Parameters.AddWithValue("@EstimatorAdminID", 0)
                cm.Parameters.AddWithValue("@ManagerID", GetManagerID(info.WorkTypeID))
                cm.Parameters.AddWithValue("@OpportunityOwnerID", 0)
                cm.Parameters.AddWithValue("@SupervisorID", GetSupervisorID(info.ClientID))
                cm.Parameters.AddWithValue("@InheritedFromID", 0)
                cm.Parameters.AddWithValue("@AddedByID", addedBy)
                cm.Parameters.AddWithValue("@AdjusterContactID", DBNull.Value)
                cm.Parameters.AddWithValue("@InsuranceContactID", insuranceContactID)
                cm.Parameters.AddWithValue("@DateOfLoss", DBNull.Value)
                cm.Parameters.AddWithValue("@CatEventID", DBNull.Value)

                Dim newJobIDParam = New SqlParameter("@NewJobID", SqlDbType.Int)
                newJobIDParam.Direction = ParameterDirection.Output
                cm.Parameters.Add(newJobIDParam)

                cm.ExecuteNonQuery()

                ' A NULL output means no ID came back; the throw lets the caller roll back.
                If IsDBNull(newJobIDParam.Value) Then Throw New Exception("EasyBuild Job ID not returned")
                EasyBuildJobID = newJobIDParam.Value
            End Using

            Return EasyBuildJobID

        End Function

        ''' <summary>
        ''' Needs a loaded instance (EasyBuildID and JobNo). It also needs the linked job to return
        ''' a details row and an important-dates row; Rows(0) throws when either is missing. Only
        ''' the linked job and its contacts are created here; no DALDEFENJobView row, budget or note.
        ''' </summary>
        Public Function CreateDirectWorksJob(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal addedBy As Integer) As Integer
            ' Both reads use cn and tr, and Rows(0) below needs each of them to return a row.
            Dim ebJobDT = GetEasyBuildJobDetails(cn, tr, Me.EasyBuildID)
            Dim ebDatesDT = GetEasyBuildJobDetailsImportantDates(cn, tr, Me.EasyBuildID)
            Dim DateOfLoss As Nullable(Of DateTime)

            Dim info As New NewJobData
            info.WorkTypeID = 2
            ' The title is taken from the existing linked job rather than from this job's address.
            info.FullSiteAddress = ebJobDT.Rows(0)!Title
            ' The ! operator looks up the column by name in the row.
            info.FlashNotes = "This job was created as further works were required after Easy Build Job " & ebJobDT.Rows(0)!ProjectID & " (Easy Service Job " & JobNo & ")"
            ' Collated after info is built; OverrideJobData then applies info to the collated
            ' data.
            Dim newJobInfo As NewJobData = CollateJobInfoDTO()
            newJobInfo.OverrideJobData(info)

            ' A null DateOfLoss becomes Nothing and is sent as NULL.
            DateOfLoss = IIf(IsDBNull(ebDatesDT.Rows(0)("DateOfLoss")), Nothing, ebDatesDT.Rows(0)("DateOfLoss"))
            ' Uses the fixed direct-works client contact as the insurance contact, instead of the
            ' client's nominated contact.
            Dim ebJobID = InsertEasyBuildDirectWorksJob(cn, tr, newJobInfo, DateOfLoss, addedBy, NewJobConsts.DirectWorksClientContact)

            ' Make the caller a contact
            InsertEasyBuildJobContact(cn, tr, ebJobID, newJobInfo, addedBy, False, IsCallerAddress(newJobInfo))

            ' Is the site contact different from the caller ? ?
            If IsSiteContactDifferent(newJobInfo) Then
                InsertEasyBuildJobContact(cn, tr, ebJobID, newJobInfo, addedBy, True, False)
            End If

            Return ebJobID
        End Function

        ''' <summary>
        ''' Like InsertEasyBuildJob, with these differences: the status depends on the work type,
        ''' the originator and claim number are NULL, all staff IDs are 0, excess is NotRequired
        ''' with 0, and DateOfLoss is passed in.
        ''' </summary>
        Private Shared Function InsertEasyBuildDirectWorksJob(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal info As NewJobData, ByVal DateOfLoss As Nullable(Of DateTime), ByVal addedBy As Integer, ByVal insuranceContactID As Integer) As Integer
            Dim EasyBuildJobID As Integer = 0

            PrepareConnection(cn)

            Using cm As SqlCommand = cn.CreateCommand
                PrepareCommand(cm, tr)

                cm.CommandText = "prINS_Job"
                cm.Parameters.AddWithValue("@Title", info.FullSiteAddress)
                cm.Parameters.AddWithValue("@CompanyID", info.CompanyID)
                cm.Parameters.AddWithValue("@DivisionID", DivisionTypeID.ServiceAndMultiTrade)

                ' CreateDirectWorksJob sets WorkTypeID to 2 in its override data, which selects
                ' Registered here.
                If info.WorkTypeID = 2 Then
                    cm.Parameters.AddWithValue("@StatusID", EasyBuildJobStatus.Registered)
                Else
                    cm.Parameters.AddWithValue("@StatusID", EasyBuildJobStatus.ReadyToQuote)
                End If

                cm.Parameters.AddWithValue("@ScopeID", NewJobConsts.ScopeID)
                cm.Parameters.AddWithValue("@ProductTypeID", NewJobConsts.ProductTypeID)
                cm.Parameters.AddWithValue("@CoverTypeID", NewJobConsts.CoverTypeID)
                cm.Parameters.AddWithValue("@BuildingTypeID", NewJobConsts.BuildingTypeID)
                cm.Parameters.AddWithValue("@OriginatorID", DBNull.Value)
                cm.Parameters.AddWithValue("@OnSellToID", DBNull.Value)
                cm.Parameters.AddWithValue("@ReportFee", 0)

                cm.Parameters.AddWithValue("@JobDescription", IIf(String.IsNullOrEmpty(info.JobDescription), DBNull.Value, info.JobDescription))
                cm.Parameters.AddWithValue("@FlashNotes", IIf(String.IsNullOrEmpty(info.FlashNotes), DBNull.Value, info.FlashNotes))

                cm.Parameters.AddWithValue("@ExcessStatusID", ExcessStatusTypeID.NotRequired)
                cm.Parameters.AddWithValue("@ExcessAmount", 0)

                cm.Parameters.AddWithValue("@ReferenceNumber", DBNull.Value)
                cm.Parameters.AddWithValue("@PolicyNumber", DBNull.Value)
                cm.Parameters.AddWithValue("@ClaimNumber", DBNull.Value)
                cm.Parameters.AddWithValue("@PurchaseOrder", DBNull.Value)
                cm.Parameters.AddWithValue("@QuoteDueDate", DBNull.Value)

                cm.Parameters.AddWithValue("@StreetNumber", info.StreetNo)
                cm.Parameters.AddWithValue("@StreetName", info.StreetName)
                cm.Parameters.AddWithValue("@StreetTypeID", IIf(info.StreetTypeID = 0, DBNull.Value, info.StreetTypeID))
                cm.Parameters.AddWithValue("@SuburbID", info.SuburbID)
                cm.Parameters.AddWithValue("@StateID", info.StateID)
                cm.Parameters.AddWithValue("@PostCode", info.Postcode)
                cm.Parameters.AddWithValue("@CountryID", NewJobConsts.CountryID)

                cm.Parameters.AddWithValue("@CoOrdinatorID", 0)
                cm.Parameters.AddWithValue("@EstimatorID", 0)
                cm.Parameters.AddWithValue("@EstimatorAdminID", 0)
                cm.Parameters.AddWithValue("@ManagerID", 0)
                cm.Parameters.AddWithValue("@OpportunityOwnerID", 0)
                cm.Parameters.AddWithValue("@SupervisorID", 0)
                cm.Parameters.AddWithValue("@InheritedFromID", 0)
                cm.Parameters.AddWithValue("@AddedByID", addedBy)
                cm.Parameters.AddWithValue("@AdjusterContactID", DBNull.Value)
                cm.Parameters.AddWithValue("@InsuranceContactID", insuranceContactID)
                ' An empty DateOfLoss is sent as NULL.
                cm.Parameters.AddWithValue("@DateOfLoss", IIf(Not DateOfLoss.HasValue, DBNull.Value, DateOfLoss))
                cm.Parameters.AddWithValue("@CatEventID", DBNull.Value)

                Dim newJobIDParam = New SqlParameter("@NewJobID", SqlDbType.Int)
                newJobIDParam.Direction = ParameterDirection.Output
                cm.Parameters.Add(newJobIDParam)

                cm.ExecuteNonQuery()

                If IsDBNull(newJobIDParam.Value) Then Throw New Exception("EasyBuild Job ID not returned")
                EasyBuildJobID = newJobIDParam.Value

            End Using

            Return EasyBuildJobID

        End Function

        ''' <summary>
        ''' Writes the extra reference fields of an existing linked job. The parameter names lack
        ''' the @ prefix, which SqlClient accepts.
        ''' </summary>
        Public Shared Sub InsertEasyBuildJobDetailsAdditional(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal EasyBuildJobID As Integer, ByVal OrderNumber As String, _
                                                                ByVal PolicyNumber As String, ByVal ClaimNumber As String, ByVal ExternalSourceID As Integer, _
                                                                ByVal QuoteDueDate As Date, ByVal IncidentDate As Nullable(Of DateTime))
            PrepareConnection(cn)

            Using cm As SqlCommand = cn.CreateCommand
                PrepareCommand(cm, tr)

                cm.CommandText = "prUPD_JobDetailsAdditional"
                cm.CommandType = CommandType.StoredProcedure

                cm.Parameters.AddWithValue("JobID", EasyBuildJobID)

                ' OrderNumber must not be Nothing, since its Length is read; empty text is stored
                ' as NULL.
                cm.Parameters.AddWithValue("PurchaseOrder", IIf(OrderNumber.Length > 0, OrderNumber, DBNull.Value))
                cm.Parameters.AddWithValue("PolicyNumber", PolicyNumber)
                cm.Parameters.AddWithValue("ClaimNumber", ClaimNumber)
                cm.Parameters.AddWithValue("ExternalSourceID", ExternalSourceID)
                cm.Parameters.AddWithValue("QuoteDueDate", QuoteDueDate)
                cm.Parameters.AddWithValue("DateOfLoss", IIf(Not IncidentDate.HasValue, DBNull.Value, IncidentDate))

                cm.ExecuteNonQuery()

            End Using

        End Sub

        ''' <summary>
        ''' Adds a note to a linked job with VendorID NULL, on the caller's connection and
        ''' transaction, and throws on failure.
        ''' </summary>
        Public Shared Function InsertEasyBuildJobNote(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal EasyBuildJobID As Integer,
                                         ByVal TypeID As Integer, ByVal Note As String, ByVal ShowToClient As Boolean,
                                         ByVal AddToReport As Boolean, ByVal InsertedByID As Integer) As Boolean

            PrepareConnection(cn)

            Using cm As SqlCommand = cn.CreateCommand
                PrepareCommand(cm, tr)

                cm.CommandText = "prINS_JobNote"
                cm.CommandType = CommandType.StoredProcedure

                cm.Parameters.AddWithValue("JobID", EasyBuildJobID)
                cm.Parameters.AddWithValue("@TypeID", TypeID)
                cm.Parameters.AddWithValue("@Note", Note)
                cm.Parameters.AddWithValue("@ShowToClient", ShowToClient)
                cm.Parameters.AddWithValue("@AddToReport", AddToReport)
                cm.Parameters.AddWithValue("@VendorID", DBNull.Value)
                cm.Parameters.AddWithValue("@InsertedByID", InsertedByID)

                cm.ExecuteNonQuery()

            End Using

        End Function

        Public Shared Function InsertEasyBuildJobDocument(ByVal cn As SqlClient.SqlConnection, ByVal tr As SqlTransaction, ByVal EasyBuildJobID As Integer, ByVal typeID As Integer, ByVal fileName As String, ByRef file() As Byte, ByVal showToClient As Boolean, ByVal InsertedByID As Integer) As Boolean

            PrepareConnection(cn)

            Using cm As SqlClient.SqlCommand = cn.CreateCommand
                PrepareCommand(cm, tr)

                cm.CommandText = "prINS_JobDocument"
                cm.CommandType = CommandType.StoredProcedure

                cm.Parameters.AddWithValue("JobID", EasyBuildJobID)
                cm.Parameters.AddWithValue("@TypeID", typeID)
                cm.Parameters.AddWithValue("@CaseID", DBNull.Value)
                cm.Parameters.AddWithValue("@FilePath", fileName)
                cm.Parameters.AddWithValue("@DocumentFile", file)
                cm.Parameters.AddWithValue("@ShowToClient", showToClient)
                cm.Parameters.AddWithValue("@VendorID", DBNull.Value)
                cm.Parameters.AddWithValue("@InsertedByID", InsertedByID)

                cm.ExecuteNonQuery()

            End Using

        End Function

        ''' <summary>
        ''' Own-connection form; the DataTable stays usable after the connection is closed.
        ''' </summary>
        Public Shared Function GetEasyBuildJobDetails(ByVal ebJobID As Integer) As DataTable
            Using cn As New SqlClient.SqlConnection(EasyServiceConn)
                Return GetEasyBuildJobDetails(cn, Nothing, ebJobID)
            End Using
        End Function

        ''' <summary>
        ''' Fills a DataSet from the procedure and returns its first table. A procedure that returns
        ''' no result set makes Tables(0) throw, while an unknown job gives an empty table.
        ''' </summary>
        Public Shared Function GetEasyBuildJobDetails(ByVal cn As SqlClient.SqlConnection, ByVal tr As SqlClient.SqlTransaction, ByVal ebJobID As Integer) As DataTable
            Dim strSQL As String
            Dim ds As New DataSet

            strSQL = "prSEL_JobDetailsByID"
            PrepareConnection(cn)

            Using cm As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSQL, cn)
                ' Joins tr when given; cn stays open, owned by the caller.
                PrepareCommand(cm, tr)
                cm.CommandType = CommandType.StoredProcedure
                cm.Parameters.AddWithValue("@ID", ebJobID)
                Using da As New SqlClient.SqlDataAdapter(cm)
                    da.Fill(ds)
                End Using
            End Using

            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Own-connection form of the site address query.
        ''' </summary>
        Public Shared Function GetEasyBuildJobSiteAddress(ByVal ebJobID As Integer) As DataTable
            Using cn As New SqlClient.SqlConnection(EasyServiceConn)
                Return GetEasyBuildJobSiteAddress(cn, Nothing, ebJobID)
            End Using
        End Function

        ''' <summary>
        ''' Returns the first result set of prSEL_JobSiteAddressByJobID for a linked-job ID.
        ''' </summary>
        Public Shared Function GetEasyBuildJobSiteAddress(ByVal cn As SqlClient.SqlConnection, ByVal tr As SqlClient.SqlTransaction, ByVal ebJobID As Integer) As DataTable
            Dim strSQL As String
            Dim ds As New DataSet

            strSQL = "prSEL_JobSiteAddressByJobID"
            PrepareConnection(cn)

            Using cm As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSQL, cn)
                PrepareCommand(cm, tr)
                cm.CommandType = CommandType.StoredProcedure
                cm.Parameters.AddWithValue("@JobID", ebJobID)
                Using da As New SqlClient.SqlDataAdapter(cm)
                    da.Fill(ds)
                End Using
            End Using

            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' CreateDirectWorksJob calls this within its transaction and reads Rows(0), so the linked
        ''' job needs a dates row.
        ''' </summary>
        Public Shared Function GetEasyBuildJobDetailsImportantDates(ByVal cn As SqlClient.SqlConnection, ByVal tr As SqlClient.SqlTransaction, ByVal ebJobID As Integer) As DataTable
            Dim strSQL As String
            Dim ds As New DataSet

            strSQL = "prSEL_JobDetailsImportantDatesByJobID"
            PrepareConnection(cn)

            Using cm As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSQL, cn)
                PrepareCommand(cm, tr)
                cm.CommandType = CommandType.StoredProcedure
                cm.Parameters.AddWithValue("@JobID", ebJobID)
                Using da As New SqlClient.SqlDataAdapter(cm)
                    da.Fill(ds)
                End Using
            End Using

            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Own-connection form of the AP document query.
        ''' </summary>
        Public Shared Function GetEasyBuildJobAPDocuments(ByVal ebJobID As Integer) As DataTable
            Using cn As New SqlClient.SqlConnection(EasyServiceConn)
                Return GetEasyBuildJobAPDocuments(cn, Nothing, ebJobID)
            End Using
        End Function

        ''' <summary>
        ''' Returns the first result set of prSEL_APDocumentsByJobID for a linked-job ID.
        ''' </summary>
        Public Shared Function GetEasyBuildJobAPDocuments(ByVal cn As SqlClient.SqlConnection, ByVal tr As SqlClient.SqlTransaction, ByVal ebJobID As Integer) As DataTable
            Dim strSQL As String
            Dim ds As New DataSet

            strSQL = "prSEL_APDocumentsByJobID"
            PrepareConnection(cn)

            Using cm As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSQL, cn)
                PrepareCommand(cm, tr)
                cm.CommandType = CommandType.StoredProcedure
                cm.Parameters.AddWithValue("@JobID", ebJobID)
                Using da As New SqlClient.SqlDataAdapter(cm)
                    da.Fill(ds)
                End Using
            End Using

            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Builds one line from the first row only, trimming after each join so that empty parts
        ''' leave no gaps. E.g. no street number, Main, St, no suburb, state X and 2000 give Main St
        ''' X 2000. Returns an empty string when there is no row.
        ''' </summary>
        Public Shared Function GetEasyBuildJobKeyContactAddress(ByVal ebJobID As Integer) As String
            Dim tmpAddress As String = ""
            Dim streetNo As String = String.Empty, streetName As String = String.Empty, streetType As String = String.Empty, suburbName As String = String.Empty, state As String = String.Empty, postCodeText As String = String.Empty

            Using cn As New SqlConnection(EasyServiceConn)
                Using cm As New SqlCommand("prSEL_JobContactKeyAsString", cn)
                    cm.CommandType = CommandType.StoredProcedure
                    cm.Parameters.AddWithValue("@JobID", ebJobID)
                    cm.Connection.Open()
                    Using rdr As SqlDataReader = cm.ExecuteReader(CommandBehavior.CloseConnection)
                        If rdr.Read Then
                            streetNo = IIf(IsDBNull(rdr("StreetNumber")), String.Empty, rdr("StreetNumber"))
                            streetName = IIf(IsDBNull(rdr("StreetName")), String.Empty, rdr("StreetName"))
                            streetType = IIf(IsDBNull(rdr("StreetType")), String.Empty, rdr("StreetType"))
                            suburbName = IIf(IsDBNull(rdr("Suburb")), String.Empty, rdr("Suburb"))
                            state = IIf(IsDBNull(rdr("State")), String.Empty, rdr("State"))
                            postCodeText = IIf(IsDBNull(rdr("PostCode")), String.Empty, rdr("PostCode"))

                            tmpAddress = Trim(Trim(Trim(Trim(Trim(streetNo & " " & streetName) & " " & streetType) & " " & suburbName) & " " & state) & " " & postCodeText)
                        End If
                    End Using
                End Using
            End Using

            Return tmpAddress
        End Function

        Private Shared Sub UpdateMarkup(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal EBJobID As Integer, ByVal markup As Double, ByVal price As Double)

            PrepareConnection(cn)

            Using cm As SqlCommand = cn.CreateCommand
                PrepareCommand(cm, tr)

                cm.CommandText = "prUPD_DALDEFENJobBudgetQuote"
                cm.Parameters.AddWithValue("@JobID", EBJobID)
                cm.Parameters.AddWithValue("@QuotedAmount", price)
                cm.Parameters.AddWithValue("@RevisedQuotedAmount", price)
                cm.Parameters.AddWithValue("@ExpectedMarkup", markup)
                cm.ExecuteNonQuery()

            End Using

        End Sub

        ''' <summary>
        ''' Adds one contact to a linked job with a fixed contact type ID of 13 and country ID 1.
        ''' isSiteContact selects the site contact's name and numbers and marks the row as the job
        ''' contact; otherwise the caller becomes the primary contact. useCallerAddress selects the
        ''' caller's address over the site address.
        ''' </summary>
        Private Shared Sub InsertEasyBuildJobContact(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal EBJobID As Integer, ByVal info As NewJobData, ByVal addedBy As Integer, ByVal isSiteContact As Boolean, ByVal useCallerAddress As Boolean)
            Dim cm As SqlCommand

            PrepareConnection(cn)

            cm = cn.CreateCommand
            Try
                PrepareCommand(cm, tr)

                cm.CommandText = "prINS_JobContact"
                cm.Parameters.AddWithValue("@JobID", EBJobID)
                cm.Parameters.AddWithValue("@TypeID", 13)
                cm.Parameters.AddWithValue("@IndComp", DBNull.Value)
                cm.Parameters.AddWithValue("@ABN", DBNull.Value)
                cm.Parameters.AddWithValue("@ClientContactID", DBNull.Value)
                cm.Parameters.AddWithValue("@Notes", DBNull.Value)
                cm.Parameters.AddWithValue("@AddedByID", addedBy)
                cm.Parameters.AddWithValue("@Fax", DBNull.Value)
                cm.Parameters.AddWithValue("@Phone2", DBNull.Value)
                cm.Parameters.AddWithValue("@CountryID", 1)

                ' CreateJob and CreateDirectWorksJob pass IsCallerAddress for the caller and False
                ' for the site contact, so the site contact always uses the site address.
                If useCallerAddress Then
                    cm.Parameters.AddWithValue("@StreetNumber", info.CallerStreetNo)
                    cm.Parameters.AddWithValue("@StreetName", info.CallerStreetName)
                    cm.Parameters.AddWithValue("@StreetTypeID", IIf(info.CallerStreetTypeID = 0, DBNull.Value, info.CallerStreetTypeID))
                    cm.Parameters.AddWithValue("@SuburbID", info.CallerSuburbID)
                    cm.Parameters.AddWithValue("@StateID", info.CallerStateID)
                    cm.Parameters.AddWithValue("@PostCode", info.CallerPostcode)
                Else
                    cm.Parameters.AddWithValue("@StreetNumber", info.StreetNo)
                    cm.Parameters.AddWithValue("@StreetName", info.StreetName)
                    cm.Parameters.AddWithValue("@StreetTypeID", IIf(info.StreetTypeID = 0, DBNull.Value, info.StreetTypeID))
                    cm.Parameters.AddWithValue("@SuburbID", info.SuburbID)
                    cm.Parameters.AddWithValue("@StateID", info.StateID)
                    cm.Parameters.AddWithValue("@PostCode", info.Postcode)

                End If

                ' The site contact row has PrimaryContact 0 and JobContact 1; the caller row has
                ' the reverse.
                If isSiteContact Then

                    cm.Parameters.AddWithValue("@PrimaryContact", 0)
                    cm.Parameters.AddWithValue("@JobContact", 1)
                    cm.Parameters.AddWithValue("@CompanyName", "")
                    cm.Parameters.AddWithValue("@SalutationID", IIf(info.SiteContactSalutationID = 0, DBNull.Value, info.SiteContactSalutationID))

                    cm.Parameters.AddWithValue("@FirstName", info.SiteContactFirstName)
                    cm.Parameters.AddWithValue("@LastName", info.SiteContactLastName)

                    cm.Parameters.AddWithValue("@Phone1", info.SiteContactPhone)
                    cm.Parameters.AddWithValue("@Mobile", info.SiteContactMobile)

                    cm.Parameters.AddWithValue("@Email", info.SiteContactEmail)

                Else
                    cm.Parameters.AddWithValue("@PrimaryContact", 1)
                    cm.Parameters.AddWithValue("@JobContact", 0)
                    cm.Parameters.AddWithValue("@CompanyName", "")
                    cm.Parameters.AddWithValue("@SalutationID", IIf(info.CallerSalutationID = 0, DBNull.Value, info.CallerSalutationID))
                    cm.Parameters.AddWithValue("@FirstName", info.CallerFirstName)
                    cm.Parameters.AddWithValue("@LastName", info.CallerLastName)

                    cm.Parameters.AddWithValue("@Phone1", info.CallerPhone)
                    cm.Parameters.AddWithValue("@Mobile", info.CallerMobile)

                    cm.Parameters.AddWithValue("@Email", info.CallerEmail)

                End If
                cm.ExecuteNonQuery()

            Finally
                If cm Is Nothing Then
                Else
                    cm.Dispose()
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Inserts the DALDEFENJobView row and returns its ID from the output parameter. Optional
        ''' text becomes NULL when empty, a JobTypeID of 0 becomes NULL, and the Status column is
        ''' set from the work type.
        ''' </summary>
        Private Shared Function InsertJob(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal info As NewJobData, ByVal price As Double, _
                                                                                               ByVal jobCreated As DateTime, ByVal EBJobID As Integer, ByVal job_No As String, _
                                                                                               ByVal jobSource As JobCreationSource) As Integer

            Dim newJobID As Integer

            newJobID = 0
            Try

                PrepareConnection(cn)

                Dim statusID As Integer = 0
                ' Work type 2 starts as Registered and every other work type as WIP; CreateJob
                ' writes a history row with the same status.
                If info.WorkTypeID = 2 Then
                    statusID = JobStatus.Registered ' To be confirmed for Direct Works
                Else
                    statusID = JobStatus.WIP
                End If

                Using cm As SqlCommand = cn.CreateCommand
                    PrepareCommand(cm, tr)

                    cm.CommandText = "prINS_DALDEFENJob"
                    ' A Nothing string also equals String.Empty in VB, so it is sent as NULL.
                    cm.Parameters.AddWithValue("@CallerName", IIf(info.FullCallerName = String.Empty, DBNull.Value, info.FullCallerName))
                    cm.Parameters.AddWithValue("@CallerPhone", IIf(info.CallerPhone = String.Empty, DBNull.Value, info.CallerPhone))
                    cm.Parameters.AddWithValue("@CallerMobile", IIf(info.CallerMobile = String.Empty, DBNull.Value, info.CallerMobile))
                    cm.Parameters.AddWithValue("@CallerEmail", IIf(info.CallerEmail = String.Empty, DBNull.Value, info.CallerEmail))
                    cm.Parameters.AddWithValue("@SiteContactName", IIf(info.FullSiteContactName = String.Empty, DBNull.Value, info.FullSiteContactName))
                    cm.Parameters.AddWithValue("@SiteContactPhone", IIf(info.SiteContactPhone = String.Empty, DBNull.Value, info.SiteContactPhone))
                    cm.Parameters.AddWithValue("@SiteContactMobile", IIf(info.SiteContactMobile = String.Empty, DBNull.Value, info.SiteContactMobile))
                    cm.Parameters.AddWithValue("@SiteContactEmail", IIf(info.SiteContactEmail = String.Empty, DBNull.Value, info.SiteContactEmail))
                    cm.Parameters.AddWithValue("@ClientID", info.ClientID)
                    cm.Parameters.AddWithValue("@MemberNo", IIf(info.MemberNo = String.Empty, DBNull.Value, info.MemberNo))
                    cm.Parameters.AddWithValue("@JobTypeID", IIf(info.JobTypeID = 0, DBNull.Value, info.JobTypeID))
                    cm.Parameters.AddWithValue("@JobType", info.JobType)

                    cm.Parameters.AddWithValue("@Address", info.Address)
                    cm.Parameters.AddWithValue("@SuburbID", info.SuburbID)
                    cm.Parameters.AddWithValue("@Suburb", info.Suburb)
                    cm.Parameters.AddWithValue("@PostCode", info.Postcode)

                    cm.Parameters.AddWithValue("@ETA", info.ETA)
                    cm.Parameters.AddWithValue("@StateID", info.StateID)
                    cm.Parameters.AddWithValue("@EasyBuildID", EBJobID)
                    cm.Parameters.AddWithValue("@Job_No", job_No)
                    ' The received and reference times both start as the creation time already
                    ' used for pricing and the job number.
                    cm.Parameters.AddWithValue("@JRCVD_DateTime", jobCreated)
                    cm.Parameters.AddWithValue("@JREF_DateTime", jobCreated)
                    cm.Parameters.AddWithValue("@JobAmount", price)
                    cm.Parameters.AddWithValue("@Status", statusID)
                    cm.Parameters.AddWithValue("@JobSource", CInt(jobSource))
                    cm.Parameters.AddWithValue("@WorkTypeID", info.WorkTypeID)
                    cm.Parameters.AddWithValue("@PriorityID", info.PriorityID)

                    ' Vendor and tradesman are sent only for work type 2 when a vendor is present,
                    ' and IDs of 0 become NULL. And evaluates both sides, which is harmless here
                    ' because neither side dereferences Vendor.
                    If info.WorkTypeID = 2 And Not info.Vendor Is Nothing Then
                        cm.Parameters.AddWithValue("@VendorID", IIf(info.Vendor.VendorID = 0, DBNull.Value, info.Vendor.VendorID))
                        cm.Parameters.AddWithValue("@TradesmanID", IIf(info.Vendor.UserID = 0, DBNull.Value, info.Vendor.UserID))
                    End If

                    Dim newJobIDParam = New SqlParameter("@NewJobID", SqlDbType.Int)
                    newJobIDParam.Direction = ParameterDirection.Output
                    cm.Parameters.Add(newJobIDParam)

                    cm.ExecuteNonQuery()

                    ' A NULL output throws, so the caller rolls back the linked job and the
                    ' contacts already inserted.
                    If IsDBNull(newJobIDParam.Value) Then Throw New Exception("EasyLink Job ID not returned")
                    newJobID = newJobIDParam.Value

                End Using

            Catch ex As Exception
                Throw ex
            End Try

            Return newJobID
        End Function

        Public Shared Function InsertJobScheduled(ByVal newJobID As Integer) As String
            Dim strError As String
            Try

                Using cn As New SqlClient.SqlConnection(EasyServiceConn)
                    cn.Open()
                    Using tr = cn.BeginTransaction(IsolationLevel.ReadCommitted)
                        Dim info As New NewJobData
                        InsertJobScheduled(cn, tr, info, newJobID)
                        tr.Commit()
                    End Using
                End Using

            Catch ex As Exception
                strError = "Could not make the job a scheduled job - " & ex.Message
                Return strError
            End Try

            strError = ""
            Return strError
        End Function

        ''' <summary>
        ''' Adds the scheduled row with info.UserID as the author.
        ''' </summary>
        Public Shared Sub InsertJobScheduled(ByVal cn As SqlClient.SqlConnection, ByVal tran As SqlClient.SqlTransaction, ByVal info As NewJobData, ByVal newJobID As Integer)

            PrepareConnection(cn)

            Using cm As SqlClient.SqlCommand = cn.CreateCommand
                PrepareCommand(cm, tran)

                cm.CommandText = "prINS_DALDEFENJobViewScheduled"
                cm.Parameters.AddWithValue("@JobID", newJobID)
                cm.Parameters.AddWithValue("@InsertedByID", info.UserID)

                cm.ExecuteNonQuery()

            End Using

        End Sub

        ''' <summary>
        ''' Same insert, with the author given directly.
        ''' </summary>
        Public Shared Sub InsertJobScheduled(ByVal cn As SqlClient.SqlConnection, ByVal tran As SqlClient.SqlTransaction, ByVal JobID As Integer, ByVal InsertedByID As Integer)

            PrepareConnection(cn)

            Using cm As SqlClient.SqlCommand = cn.CreateCommand
                PrepareCommand(cm, tran)

                cm.CommandText = "prINS_DALDEFENJobViewScheduled"
                cm.Parameters.AddWithValue("@JobID", JobID)
                cm.Parameters.AddWithValue("@InsertedByID", InsertedByID)

                cm.ExecuteNonQuery()

            End Using

        End Sub

        ''' <summary>
        ''' Adds a Registered status entry with an explicit date and author through its own
        ''' procedure.
        ''' </summary>
        Public Shared Sub InsertJobRegisteredStatus(ByVal cn As SqlClient.SqlConnection, ByVal tran As SqlClient.SqlTransaction, ByVal jobID As Integer, ByVal InsertedDate As DateTime, ByVal InsertedByID As Integer)

            PrepareConnection(cn)

            Using cm As SqlClient.SqlCommand = cn.CreateCommand
                PrepareCommand(cm, tran)

                cm.CommandText = "prINS_DALDEFENJobViewRegisteredStatus"
                cm.Parameters.AddWithValue("@JobID", jobID)
                cm.Parameters.AddWithValue("@InsertedDate", InsertedDate)
                cm.Parameters.AddWithValue("@InsertedByID", InsertedByID)

                cm.ExecuteNonQuery()

            End Using

        End Sub

        ''' <summary>
        ''' Insert a new job note
        ''' </summary>
        ''' <param name="cn">SqlConnection object</param>
        ''' <param name="tr">SqlTransaction object</param>
        ''' <param name="info">NewJobData object</param>
        ''' <param name="jobCreated">Date job was created</param>
        ''' <param name="jobID">Unique Job reference to add note to</param>
        Protected Friend Shared Sub InsertJobNote(ByVal cn As SqlClient.SqlConnection, ByVal tr As SqlClient.SqlTransaction, ByVal info As NewJobData, ByVal jobCreated As DateTime, ByVal jobID As Integer, Optional ByVal noteText As String = "")
            ' Determine the text for the job creation note (if not passed in)
            Dim noteToInsert As String
            ' With no text given, builds the creation note: weekday, day, month name and year,
            ' then the 12-hour time with AM or PM, the user name and info.Description. Day and
            ' month names follow the current culture.
            If noteText = String.Empty Then
                noteToInsert = String.Format("Job created on {0} at {1} by {2}. Description: {3}", jobCreated.ToString("dddd, d MMMM yyyy"), jobCreated.ToString("h:mm tt"), info.UserName, info.Description)
            Else
                noteToInsert = noteText
            End If

            ' Add the details to the note
            PrepareConnection(cn)

            Using cm As SqlClient.SqlCommand = cn.CreateCommand
                PrepareCommand(cm, tr)

                cm.CommandText = "prINS_DALDEFENJobViewNote"
                cm.Parameters.AddWithValue("@JobViewID", jobID)
                cm.Parameters.AddWithValue("@Notes", noteToInsert)
                cm.Parameters.AddWithValue("@Internal", False)
                ' Every note from this method has the Status_Change type, including the creation
                ' note and the resolve notes.
                cm.Parameters.AddWithValue("@NoteTypeID", JobNoteTypes.Status_Change)
                cm.Parameters.AddWithValue("@AddedBy", info.UserName)

                cm.ExecuteNonQuery()

            End Using

        End Sub

        ''' <summary>
        ''' Adds a status history row only; the Status column is written elsewhere.
        ''' </summary>
        Protected Friend Shared Sub InsertJobStatusChange(ByVal cn As SqlClient.SqlConnection, ByVal tran As SqlClient.SqlTransaction, ByVal jobID As Integer, ByVal status As JobStatus, ByVal userID As Integer)

            PrepareConnection(cn)

            Using cm As SqlClient.SqlCommand = cn.CreateCommand
                PrepareCommand(cm, tran)

                cm.CommandText = "prINS_DALDEFENJobViewStatus"
                cm.Parameters.AddWithValue("@JobID", jobID)
                cm.Parameters.AddWithValue("@StatusID", CInt(status))
                cm.Parameters.AddWithValue("@InsertedByID", userID)

                cm.ExecuteNonQuery()

            End Using

        End Sub

        ''' <summary>
        ''' Opens cn only when it is closed and hands it back; callers ignore the returned value.
        ''' </summary>
        Private Shared Function PrepareConnection(ByVal cn As SqlConnection) As SqlConnection
            ' Open the connection if necessary
            If cn.State = ConnectionState.Open Then Else cn.Open()

            Return cn
        End Function

        ''' <summary>
        ''' Attaches tr when given and sets StoredProcedure; callers running plain SQL set
        ''' CommandType.Text afterwards.
        ''' </summary>
        Private Shared Function PrepareCommand(ByVal cmd As SqlCommand, ByVal tr As SqlTransaction) As SqlCommand

            If tr Is Nothing Then Else cmd.Transaction = tr
            cmd.CommandType = CommandType.StoredProcedure
            Return cmd
        End Function

        ''' <summary>
        ''' False only when the salutation, first and last name, mobile, phone and email all match.
        ''' E.g. the same name with a different mobile gives True, and the caller then adds a
        ''' separate site contact. Nothing and empty text compare as equal.
        ''' </summary>
        Private Shared Function IsSiteContactDifferent(ByVal info As NewJobData) As Boolean
            Return Not (info.CallerSalutationID = info.SiteContactSalutationID And info.CallerFirstName = info.SiteContactFirstName And info.CallerLastName = info.SiteContactLastName And
                        info.SiteContactMobile = info.CallerMobile And info.CallerPhone = info.SiteContactPhone And info.SiteContactEmail = info.CallerEmail)
        End Function

        ''' <summary>
        ''' True when the caller has a street name; the caller contact then uses the caller's
        ''' address instead of the site's.
        ''' </summary>
        Private Shared Function IsCallerAddress(ByVal info As NewJobData) As Boolean
            Return Not String.IsNullOrEmpty(info.CallerStreetName)

        End Function

        ''' <summary>
        ''' Every case returns 0.
        ''' </summary>
        Private Shared Function GetSupervisorID(ByVal clientID As Integer) As Integer

            Select Case clientID
                Case JALREBEX_Client
                    Return 0
                Case DALDEFENDirect_Client
                    Return 0
                Case Else
                    Return 0
            End Select

        End Function

        ''' <summary>
        ''' Both branches return NewJobConsts.ManagerID.
        ''' </summary>
        Private Shared Function GetManagerID(ByVal workTypeID As Integer) As Integer
            If workTypeID = 2 Then
                Return NewJobConsts.ManagerID
            Else
                Return NewJobConsts.ManagerID
            End If
        End Function
        ''' <summary>
        ''' Both branches return 0.
        ''' </summary>
        Private Shared Function GetCoordinatorID(ByVal workTypeID As Integer) As Integer
            If workTypeID = 2 Then
                Return 0
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Loads the job's current vendor into info.Vendor, and throws a DataException carrying the
        ''' load message when that message is not empty.
        ''' </summary>
        Private Shared Sub CollateVendorInfo(ByRef info As NewJobData, ByVal jobID As Integer)
            info.Vendor = New JobVendor(jobID)
            Dim vendorLoadError = info.Vendor.Load()
            If Not vendorLoadError.Equals(String.Empty) Then Throw New Data.DataException(vendorLoadError)
        End Sub

        ''' <summary>
        ''' Resolves the linked ID once, then fills the site, contact and company data in that
        ''' order, each on its own connection.
        ''' </summary>
        Private Sub CollateEasyBuildInfo(ByRef info As NewJobData)
            Dim ebJobID As Integer = GetEasyBuildJobID(Me.JobID)
            CollateEBJobSiteInfo(info, ebJobID)
            CollateEBJobContactInfo(info, ebJobID)
            CollateEBJobInfo(info, ebJobID)
        End Sub

        ''' <summary>
        ''' Sets info.CompanyID from the linked job, using 0 for null; with no row it keeps its
        ''' earlier value.
        ''' </summary>
        Private Sub CollateEBJobInfo(ByRef info As NewJobData, ByVal ebJobID As Integer)

            Using cn As New SqlConnection(EasyServiceConn)
                Using cm As New SqlCommand("prSEL_JobDetailsByID", cn)
                    cm.CommandType = CommandType.StoredProcedure
                    cm.Connection.Open()
                    cm.Parameters.AddWithValue("@ID", ebJobID)
                    Using rdr As SqlDataReader = cm.ExecuteReader(CommandBehavior.CloseConnection)
                        While rdr.Read
                            info.CompanyID = If(IsDBNull(rdr("CompanyID")), 0, rdr("CompanyID"))
                        End While
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Copies the street number, street name and street type ID of the linked job's site, using
        ''' empty text or 0 for nulls.
        ''' </summary>
        Private Sub CollateEBJobSiteInfo(ByRef info As NewJobData, ByVal ebJobID As Integer)

            Using cn As New SqlConnection(EasyServiceConn)
                Using cm As New SqlCommand("prSEL_JobDetailsSiteAddressByJobID", cn)
                    cm.CommandType = CommandType.StoredProcedure
                    cm.Parameters.AddWithValue("@JobID", ebJobID)
                    cm.Connection.Open()
                    Using rdr As SqlDataReader = cm.ExecuteReader(CommandBehavior.CloseConnection)
                        While rdr.Read
                            info.StreetNo = IIf(IsDBNull(rdr("StreetNumber")), String.Empty, rdr("StreetNumber"))
                            info.StreetName = IIf(IsDBNull(rdr("StreetName")), String.Empty, rdr("StreetName"))
                            info.StreetTypeID = IIf(IsDBNull(rdr("StreetTypeID")), 0, rdr("StreetTypeID"))
                        End While
                    End Using
                End Using
            End Using

        End Sub
        ''' <summary>
        ''' Walks every linked-job contact. A key contact fills the caller fields and a nominated
        ''' contact fills the site contact names; a row can be both, and when several rows match,
        ''' the last one wins. The key contact's CompanyName is kept as a fallback full name.
        ''' </summary>
        Private Sub CollateEBJobContactInfo(ByRef info As NewJobData, ByVal ebJobID As Integer)
            Dim SiteDifferent As Boolean = False
            Dim fullCallerName As String = String.Empty
            Using cn As New SqlConnection(EasyServiceConn)
                Using cm As New SqlClient.SqlCommand("prSEL_JobContactsByJobID", cn)
                    cm.CommandType = CommandType.StoredProcedure
                    cm.Parameters.AddWithValue("@JobID", ebJobID)
                    cm.Connection.Open()
                    Using rdr As SqlDataReader = cm.ExecuteReader(CommandBehavior.CloseConnection)
                        While rdr.Read
                            Dim keyContact As Boolean = IIf(IsDBNull(rdr("KeyContact")), False, rdr("KeyContact"))
                            Dim nomContact As Boolean = IIf(IsDBNull(rdr("NominatedContact")), False, rdr("NominatedContact"))

                            If keyContact Then
                                info.CallerSalutationID = IIf(IsDBNull(rdr("SalutationID")), 0, rdr("SalutationID"))
                                info.CallerFirstName = IIf(IsDBNull(rdr("FirstName")), String.Empty, rdr("FirstName"))
                                info.CallerLastName = IIf(IsDBNull(rdr("LastName")), String.Empty, rdr("LastName"))
                                info.CallerStreetNo = IIf(IsDBNull(rdr("StreetNumber")), String.Empty, rdr("StreetNumber"))
                                info.CallerStreetName = IIf(IsDBNull(rdr("StreetName")), String.Empty, rdr("StreetName"))
                                info.CallerStreetTypeID = IIf(IsDBNull(rdr("StreetTypeID")), 0, rdr("StreetTypeID"))
                                info.CallerSuburbID = IIf(IsDBNull(rdr("SuburbID")), 0, rdr("SuburbID"))
                                info.CallerStateID = IIf(IsDBNull(rdr("StateID")), 0, rdr("StateID"))
                                info.CallerPostcode = IIf(IsDBNull(rdr("PostCode")), String.Empty, rdr("PostCode"))
                                fullCallerName = IIf(IsDBNull(rdr("CompanyName")), String.Empty, rdr("CompanyName"))
                            End If

                            If nomContact Then
                                SiteDifferent = True
                                info.SiteContactSalutationID = IIf(IsDBNull(rdr("SalutationID")), 0, rdr("SalutationID"))
                                info.SiteContactFirstName = IIf(IsDBNull(rdr("FirstName")), String.Empty, rdr("FirstName"))
                                info.SiteContactLastName = IIf(IsDBNull(rdr("LastName")), String.Empty, rdr("LastName"))
                            End If
                        End While
                    End Using
                End Using
            End Using

            ' Use the complete name if the caller name is not provided in detail
            If info.CallerSalutationID = 0 And String.IsNullOrEmpty(info.CallerFirstName) And String.IsNullOrEmpty(info.CallerLastName) Then
                ' Used only when the key contact had no salutation or name parts. One word becomes
                ' the last name, two give first and last, and more give the first word as the
                ' first name and the rest as the last name, e.g. Ann Marie Lee gives Ann and Marie
                ' Lee.
                If Not fullCallerName.Equals(String.Empty) Then

                    Dim nameParts() As String = Split(fullCallerName, " ")
                    If nameParts.Count = 1 Then
                        info.CallerLastName = nameParts(0)
                    ElseIf nameParts.Count = 2 Then
                        info.CallerFirstName = nameParts(0)
                        info.CallerLastName = nameParts(1)
                    Else
                        info.CallerFirstName = nameParts(0)
                        ' Joins the remaining words with a trailing space, which RTrim removes
                        ' afterwards.
                        For i = 1 To nameParts.Count - 1
                            info.CallerLastName &= nameParts(i) & " "
                        Next
                        info.CallerLastName = RTrim(info.CallerLastName)
                    End If
                End If
            End If

            ' Make the site contact the same as the caller if they are the same person
            If Not SiteDifferent Then
                ' Copies the caller's salutation, names and contact numbers to the site contact,
                ' so IsSiteContactDifferent returns False unless these values are changed later,
                ' and only one contact is added.
                info.SiteContactSalutationID = info.CallerSalutationID
                info.SiteContactFirstName = info.CallerFirstName
                info.SiteContactLastName = info.CallerLastName
                info.SiteContactEmail = info.CallerEmail
                info.SiteContactMobile = info.CallerMobile
                info.SiteContactPhone = info.CallerPhone
            End If

        End Sub

        ''' <summary>
        ''' Associate two jobs with a type of relationship
        ''' </summary>
        ''' <param name="parentJobID">Unique id of the parent to the related job</param>
        ''' <param name="relatedJobID">Unique id of the related job</param>
        ''' <param name="relateType">Type of relationship</param>
        ''' <param name="userID">Current authenticated user id</param>
        Public Shared Sub RelateJobs(ByVal parentJobID As Integer, ByVal relatedJobID As Integer, ByVal relateType As JobRelationshipTypes, ByVal userID As Integer)
            ' Own-connection form; the inner overload opens the connection and the Using closes
            ' it.
            Using cn As New SqlConnection(EasyServiceConn)
                Call RelateJobs(cn, Nothing, parentJobID, relatedJobID, relateType, userID)
            End Using
        End Sub

        ''' <summary>
        ''' Associate two jobs with a type of relationship
        ''' </summary>
        ''' <param name="cn">Connection to the database</param>
        ''' <param name="tr">Current database transaction in progress</param>
        ''' <param name="parentJobID">Unique id of the parent to the related job</param>
        ''' <param name="relatedJobID">Unique id of the related job</param>
        ''' <param name="relateType">Type of relationship</param>
        ''' <param name="userID">Current authenticated user id</param>
        Protected Friend Shared Sub RelateJobs(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal parentJobID As Integer, ByVal relatedJobID As Integer, ByVal relateType As JobRelationshipTypes, ByVal userID As Integer)
            ' Adds one prINS_DALDEFENRelatedJobs row linking the two jobs, with the relationship
            ' type passed as its number; it throws on failure.
            Using cm As SqlCommand = cn.CreateCommand
                If cm.Connection.State <> ConnectionState.Open Then
                    cm.Connection.Open()
                End If
                If tr IsNot Nothing Then
                    cm.Transaction = tr
                End If
                cm.CommandType = CommandType.StoredProcedure

                cm.CommandText = "prINS_DALDEFENRelatedJobs"
                cm.Parameters.AddWithValue("@ParentJobID", parentJobID)
                cm.Parameters.AddWithValue("@RelatedJobID", relatedJobID)
                cm.Parameters.AddWithValue("@RelationshipTypeID", CInt(relateType))
                cm.Parameters.AddWithValue("@InsertedByID", userID)

                cm.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Builds the source table for GetNextJobNo with six rows; AcceptChanges marks them
        ''' unchanged before the table is sent.
        ''' </summary>
        Private Shared Function GetJobSourcesForNextJobNo() As DataTable
            Dim dtJobSources As DataTable

            dtJobSources = CreateKeyList()

            Dim row = dtJobSources.NewRow
            row("ID") = CInt(JobCreationSource.EasyLinkWizard)
            dtJobSources.Rows.Add(row)

            row = dtJobSources.NewRow
            row("ID") = CInt(JobCreationSource.EasyLinkWizardCopy)
            dtJobSources.Rows.Add(row)

            row = dtJobSources.NewRow
            row("ID") = CInt(JobCreationSource.EasyLinkCompleteAutoCreate)
            dtJobSources.Rows.Add(row)

            row = dtJobSources.NewRow
            row("ID") = CInt(JobCreationSource.EasyLinkPlusCompleteAutoCreate)
            dtJobSources.Rows.Add(row)

            row = dtJobSources.NewRow
            row("ID") = CInt(JobCreationSource.JobDetailsCopyJob)
            dtJobSources.Rows.Add(row)

            row = dtJobSources.NewRow
            row("ID") = CInt(JobCreationSource.EasyServiceIAGEmailImporter)
            dtJobSources.Rows.Add(row)

            dtJobSources.AcceptChanges()
            Return dtJobSources

        End Function
#End Region
    End Class

End Namespace
