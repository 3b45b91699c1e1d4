' Holds one job's scheduled-work record. The constructor records the job ID. Load reads the record
' through a stored procedure keyed by that job ID. Save writes it back through an update procedure
' keyed by the row ID that Load read. Load can open its own connection or join a caller's
' connection and transaction, while Save runs only on a caller's connection, so the usual order is
' construct, load, edit properties, then save. Nullable fields travel as Nothing in memory and
' DBNull in the database in both directions, except the two text fields, which hold String.Empty
' when their column is null. A shared function separately returns the job's status-history table
' after one conditional row removal.
Imports System.Data.SqlClient

Namespace JobData
    Public Class ScheduledJobDetails

#Region "Members"
        Private mID As Integer
        Private mJobID As Integer
        ''' <summary>
        ''' A vendor quote is attached.
        ''' </summary>
        Private mQuoteAttached As Boolean
        ''' <summary>
        ''' A scope is attached.
        ''' </summary>
        Private mScopeAttached As Boolean
        ''' <summary>
        ''' A new date or asap date.
        ''' </summary>
        Private mWorkTypeID As Integer
        Private mAppointmentDate As Nullable(Of Date)
        ''' <summary>
        ''' Exposed through the AppointmentDateID property; Load fills it from the
        ''' AppointmentTimeslotID column and Save writes it back under a parameter of the same name.
        ''' </summary>
        Private mAppointmentTimeslotID As Nullable(Of Integer)
        ''' <summary>
        ''' Both text fields become String.Empty when their column is null, and Save turns an empty
        ''' value back into DBNull, so null and empty text cannot be told apart after a round trip.
        ''' </summary>
        Private mVendorQuoteText As String
        Private mScopeOfWork As String
        Private mScopeTypeID As Nullable(Of Integer)
        Private mAdminRate As Nullable(Of Decimal)
        Private mAdminHours As Nullable(Of Decimal)
        Private mAdminUser As Nullable(Of Integer)
        Private mQuotePrice As Nullable(Of Decimal)
        Private mQuoteMarkup As Nullable(Of Decimal)
        Private mHourlyRate As Nullable(Of Decimal)
        Private mMaterialsMarkup As Nullable(Of Decimal)
        Private mPaymentTypeID As Nullable(Of Integer)
        Private mLostReasonID As Nullable(Of Integer)

        ''' <summary>
        ''' The two insert fields are only read by Load and never sent by Save; they default to 0
        ''' and Date.MinValue when their columns are null.
        ''' </summary>
        Private mInsertedByID As Integer
        Private mInsertedDate As Date

#End Region

#Region "Properties"

        Public ReadOnly Property ID As Integer
            Get
                Return mID
            End Get
        End Property

        Public ReadOnly Property JobID As Integer
            Get
                Return mJobID
            End Get
        End Property

        Public Property QuoteAttached As Boolean
            Get
                Return mQuoteAttached
            End Get
            Set(value As Boolean)
                mQuoteAttached = value
            End Set
        End Property

        Public Property ScopeAttached As Boolean
            Get
                Return mScopeAttached
            End Get
            Set(value As Boolean)
                mScopeAttached = value
            End Set
        End Property

        Public Property ScheduledWorkTypeID As Integer
            Get
                Return mWorkTypeID
            End Get
            Set(value As Integer)
                mWorkTypeID = value
            End Set
        End Property

        Public Property AppointmentDate As Nullable(Of Date)
            Get
                Return mAppointmentDate
            End Get
            Set(value As Nullable(Of Date))
                mAppointmentDate = value
            End Set
        End Property

        ''' <summary>
        ''' Despite its name this gets and sets the appointment timeslot ID, not a date.
        ''' </summary>
        Public Property AppointmentDateID As Nullable(Of Integer)
            Get
                Return mAppointmentTimeslotID
            End Get
            Set(value As Nullable(Of Integer))
                mAppointmentTimeslotID = value
            End Set
        End Property

        Public Property VendorQuoteText As String
            Get
                Return mVendorQuoteText
            End Get
            Set(value As String)
                mVendorQuoteText = value
            End Set
        End Property

        Public Property ScopeOfWork As String
            Get
                Return mScopeOfWork
            End Get
            Set(value As String)
                mScopeOfWork = value
            End Set
        End Property

        Public Property ScopeTypeID As Nullable(Of Integer)
            Get
                Return mScopeTypeID
            End Get
            Set(value As Nullable(Of Integer))
                mScopeTypeID = value
            End Set
        End Property

        Public Property AdminHours As Nullable(Of Decimal)
            Get
                Return mAdminHours
            End Get
            Set(value As Nullable(Of Decimal))
                mAdminHours = value
            End Set
        End Property

        Public Property AdminRate As Nullable(Of Decimal)
            Get
                Return mAdminRate
            End Get
            Set(value As Nullable(Of Decimal))
                mAdminRate = value
            End Set
        End Property

        Public Property AdminUser As Nullable(Of Integer)
            Get
                Return mAdminUser
            End Get
            Set(value As Nullable(Of Integer))
                mAdminUser = value
            End Set
        End Property

        Public Property QuotePrice As Nullable(Of Decimal)
            Get
                Return mQuotePrice
            End Get
            Set(value As Nullable(Of Decimal))
                mQuotePrice = value
            End Set
        End Property

        Public Property QuoteMarkup As Nullable(Of Decimal)
            Get
                Return mQuoteMarkup
            End Get
            Set(value As Nullable(Of Decimal))
                mQuoteMarkup = value
            End Set
        End Property

        Public Property HourlyRate As Nullable(Of Decimal)
            Get
                Return mHourlyRate
            End Get
            Set(value As Nullable(Of Decimal))
                mHourlyRate = value
            End Set
        End Property

        Public Property MaterialsMarkup As Nullable(Of Decimal)
            Get
                Return mMaterialsMarkup
            End Get
            Set(value As Nullable(Of Decimal))
                mMaterialsMarkup = value
            End Set
        End Property

        Public Property PaymentTypeID As Nullable(Of Integer)
            Get
                Return mPaymentTypeID
            End Get
            Set(value As Nullable(Of Integer))
                mPaymentTypeID = value
            End Set
        End Property

        Public Property LostReasonID As Nullable(Of Integer)
            Get
                Return mLostReasonID
            End Get
            Set(value As Nullable(Of Integer))
                mLostReasonID = value
            End Set
        End Property

        Public ReadOnly Property InsertedByID As Integer
            Get
                Return mInsertedByID
            End Get
        End Property

        Public ReadOnly Property InsertedDate As Date
            Get
                Return mInsertedDate
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Only records the job ID; every other field keeps its type default until Load runs.
        ''' </summary>
        Public Sub New(ByVal jobID As Integer)
            mJobID = jobID
        End Sub

#Region "Load"

        ''' <summary>
        ''' Opens a connection of its own, which the Using block closes when done, and reads without
        ''' a transaction.
        ''' </summary>
        Public Sub Load()

            Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                cn.Open()
                Call Me.Load(cn, Nothing)
            End Using

        End Sub

        ''' <summary>
        ''' The caller's connection must already be open, because this overload runs the command
        ''' without opening it; tr is attached only when given, so the read can share a caller's
        ''' transaction.
        ''' </summary>
        Public Sub Load(ByVal cn As SqlConnection, ByVal tr As SqlTransaction)
            Using cmd As New SqlCommand("prSEL_DALDEFENJobViewScheduledByJobID", cn)
                If tr IsNot Nothing Then cmd.Transaction = tr
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@JobID", mJobID)

                Using reader As SqlDataReader = cmd.ExecuteReader
                    ' Every returned row overwrites all fields, so with several rows the last one
                    ' wins, and with none the object keeps whatever values it held before.
                    Do While reader.Read
                        ' IIf evaluates both branches, so the column is read either way; the null
                        ' check only chooses which value the conversion receives.
                        mID = CInt(IIf(IsDBNull(reader.Item("ID")), 0, reader.Item("ID")))
                        mQuoteAttached = CBool(IIf(IsDBNull(reader.Item("QuoteAttached")), False, reader.Item("QuoteAttached")))
                        mScopeAttached = CBool(IIf(IsDBNull(reader.Item("ScopeAttached")), False, reader.Item("ScopeAttached")))
                        mWorkTypeID = CInt(IIf(IsDBNull(reader.Item("EmergencyID")), 0, reader.Item("EmergencyID")))
                        If IsDBNull(reader.Item("AppointmentDate")) Then
                            mAppointmentDate = Nothing
                        Else
                            mAppointmentDate = CType(reader.Item("AppointmentDate"), Date?)
                        End If
                        If IsDBNull(reader.Item("AppointmentTimeslotID")) Then
                            mAppointmentTimeslotID = Nothing
                        Else
                            mAppointmentTimeslotID = CType(reader.Item("AppointmentTimeslotID"), Integer?)
                        End If
                        mVendorQuoteText = CStr(IIf(IsDBNull(reader.Item("VendorQuoteText")), String.Empty, reader.Item("VendorQuoteText")))
                        mScopeOfWork = CStr(IIf(IsDBNull(reader.Item("ScopeOfWork")), String.Empty, reader.Item("ScopeOfWork")))
                        ' For a null column IIf yields Nothing, which CType turns into an empty
                        ' Decimal?; for a column value of 2.5 it yields a boxed 2.5 and HasValue
                        ' becomes True. Save later maps an empty value back to DBNull.
                        mAdminHours = CType(IIf(IsDBNull(reader.Item("AdminHours")), Nothing, reader.Item("AdminHours")), Decimal?)
                        mAdminRate = CType(IIf(IsDBNull(reader.Item("AdminRate")), Nothing, reader.Item("AdminRate")), Decimal?)
                        mAdminUser = CType(IIf(IsDBNull(reader.Item("AdminUser")), Nothing, reader.Item("AdminUser")), Integer?)
                        mScopeTypeID = CType(IIf(IsDBNull(reader.Item("ScopeTypeID")), Nothing, reader.Item("ScopeTypeID")), Integer?)

                        mQuotePrice = CType(IIf(IsDBNull(reader.Item("QuotePrice")), Nothing, reader.Item("QuotePrice")), Decimal?)
                        mQuoteMarkup = CType(IIf(IsDBNull(reader.Item("QuoteMarkup")), Nothing, reader.Item("QuoteMarkup")), Decimal?)
                        mHourlyRate = CType(IIf(IsDBNull(reader.Item("HourlyRate")), Nothing, reader.Item("HourlyRate")), Decimal?)
                        mMaterialsMarkup = CType(IIf(IsDBNull(reader.Item("MaterialsMarkup")), Nothing, reader.Item("MaterialsMarkup")), Decimal?)
                        mPaymentTypeID = CType(IIf(IsDBNull(reader.Item("PaymentTypeID")), Nothing, reader.Item("PaymentTypeID")), Integer?)
                        mLostReasonID = CType(IIf(IsDBNull(reader.Item("LostReasonID")), Nothing, reader.Item("LostReasonID")), Integer?)

                        mInsertedByID = CInt(IIf(IsDBNull(reader.Item("InsertedByID")), 0, reader.Item("InsertedByID")))
                        ' A null insert date loads as Date.MinValue, since this field is not
                        ' nullable and cannot hold an empty value.
                        mInsertedDate = CDate(IIf(IsDBNull(reader.Item("InsertedDate")), Date.MinValue, reader.Item("InsertedDate")))
                    Loop
                End Using
            End Using
        End Sub

#End Region

#Region "Save"

        ''' <summary>
        ''' Updates the existing row identified by mID rather than inserting one; Protected Friend
        ''' limits callers to this assembly or derived types, which must supply the connection and
        ''' optional transaction.
        ''' </summary>
        Protected Friend Sub Save(ByVal cn As SqlConnection, ByVal tr As SqlTransaction)

            Using cmd As SqlCommand = cn.CreateCommand
                ' Opens the caller's connection if it is not open but never closes it, leaving
                ' that to the caller.
                If cmd.Connection.State <> ConnectionState.Open Then cmd.Connection.Open()
                If tr IsNot Nothing Then cmd.Transaction = tr
                cmd.CommandText = "prUPD_DALDEFENJobViewScheduled"
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@ID", mID)
                cmd.Parameters.AddWithValue("@EmergencyID", mWorkTypeID)
                cmd.Parameters.AddWithValue("@QuoteAttached", mQuoteAttached)
                cmd.Parameters.AddWithValue("@ScopeAttached", mScopeAttached)
                ' Each nullable field follows the same pattern, sending its value when present and
                ' DBNull otherwise, because ADO.NET treats a parameter whose value is Nothing as
                ' not supplied.
                If mAppointmentDate.HasValue Then
                    cmd.Parameters.AddWithValue("@Appointment", mAppointmentDate.Value)
                Else
                    cmd.Parameters.AddWithValue("@Appointment", DBNull.Value)
                End If
                If mAppointmentTimeslotID.HasValue Then
                    cmd.Parameters.AddWithValue("@AppointmentTimeslotID", mAppointmentTimeslotID)
                Else
                    cmd.Parameters.AddWithValue("@AppointmentTimeslotID", DBNull.Value)
                End If
                ' Nothing and empty text both send DBNull; longer text is cut by Left to its first
                ' 2000 characters, so a 2500-character quote stores only the first 2000.
                If String.IsNullOrEmpty(mVendorQuoteText) Then
                    cmd.Parameters.AddWithValue("@VendorQuoteText", DBNull.Value)
                Else
                    cmd.Parameters.AddWithValue("@VendorQuoteText", Left(mVendorQuoteText, 2000))
                End If
                If String.IsNullOrEmpty(mScopeOfWork) Then
                    cmd.Parameters.AddWithValue("@ScopeOfWork", DBNull.Value)
                Else
                    ' Unlike the quote text, the scope text is sent at full length.
                    cmd.Parameters.AddWithValue("@ScopeOfWork", mScopeOfWork)
                End If
                If mScopeTypeID.HasValue Then
                    cmd.Parameters.AddWithValue("@ScopeTypeID", mScopeTypeID.Value)
                Else
                    cmd.Parameters.AddWithValue("@ScopeTypeID", DBNull.Value)
                End If

                If mAdminHours.HasValue Then
                    cmd.Parameters.AddWithValue("@AdminHours", mAdminHours.Value)
                Else
                    cmd.Parameters.AddWithValue("@AdminHours", DBNull.Value)
                End If
                If mAdminRate.HasValue Then
                    cmd.Parameters.AddWithValue("@AdminRate", mAdminRate.Value)
                Else
                    cmd.Parameters.AddWithValue("@AdminRate", DBNull.Value)
                End If
                If mAdminUser.HasValue Then
                    cmd.Parameters.AddWithValue("@AdminUser", mAdminUser.Value)
                Else
                    cmd.Parameters.AddWithValue("@AdminUser", DBNull.Value)
                End If
                If mQuotePrice.HasValue Then
                    cmd.Parameters.AddWithValue("@QuotePrice", mQuotePrice.Value)
                Else
                    cmd.Parameters.AddWithValue("@QuotePrice", DBNull.Value)
                End If
                If mQuoteMarkup.HasValue Then
                    cmd.Parameters.AddWithValue("@QuoteMarkup", mQuoteMarkup.Value)
                Else
                    cmd.Parameters.AddWithValue("@QuoteMarkup", DBNull.Value)
                End If
                If mHourlyRate.HasValue Then
                    cmd.Parameters.AddWithValue("@HourlyRate", mHourlyRate.Value)
                Else
                    cmd.Parameters.AddWithValue("@HourlyRate", DBNull.Value)
                End If
                If mMaterialsMarkup.HasValue Then
                    cmd.Parameters.AddWithValue("@MaterialsMarkup", mMaterialsMarkup.Value)
                Else
                    cmd.Parameters.AddWithValue("@MaterialsMarkup", DBNull.Value)
                End If
                If mPaymentTypeID.HasValue Then
                    cmd.Parameters.AddWithValue("@PaymentTypeID", mPaymentTypeID.Value)
                Else
                    cmd.Parameters.AddWithValue("@PaymentTypeID", DBNull.Value)
                End If
                If mLostReasonID.HasValue Then
                    cmd.Parameters.AddWithValue("@LostReasonID", mLostReasonID.Value)
                Else
                    cmd.Parameters.AddWithValue("@LostReasonID", DBNull.Value)
                End If

                ' No result is read back, so the object's fields are not refreshed from the
                ' database after the update.
                cmd.ExecuteNonQuery()
            End Using

        End Sub

#End Region

#Region " Data Retrieval Functions "

        ''' <summary>
        ''' Opens its own connection, fills a DataSet from the status procedure, and returns the
        ''' first table after one conditional removal.
        ''' </summary>
        Public Shared Function GetScheduledJobStatusHistoryDT(ByVal jobID As Integer) As DataTable

            Dim ds As New DataSet
            Dim foundRows() As DataRow
            Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using cmd As New SqlCommand("prSEL_DALDEFENJobViewStatusByScheduled", cn)
                    cmd.Connection.Open()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@JobID", jobID)

                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(ds)
                    End Using
                End Using
            End Using

            ' The filter is a DataTable expression that matches rows whose ID column equals 4.
            foundRows = ds.Tables(0).Select("ID = 4")
            ' The row is dropped only when exactly one row matches and its StatusChange is null;
            ' with zero or two matches, or a non-null StatusChange, the table is returned
            ' unchanged.
            If foundRows.Count = 1 Then
                If IsDBNull(foundRows(0).Item("StatusChange")) Then
                    ds.Tables(0).Rows.Remove(foundRows(0))
                End If
            End If
            ' Commits pending row states so the returned table reports no outstanding changes; the
            ' removed row has already left the collection.
            ds.Tables(0).AcceptChanges()

            Return ds.Tables(0)

        End Function

#End Region

    End Class

End Namespace
