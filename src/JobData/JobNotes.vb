' Reads and writes job notes, plus a few job lookups, through stored procedures and inline SQL. An
' instance holds one note. The four-argument constructor prepares a new note for SaveNotes or
' Save, and the three-argument one prepares an existing note for UpdateNotes. Before writing, both
' paths cut the text to MaxNoteLength and look up the note type's internal flag with
' GetInternalValue. The shared members need no instance: some work on a caller's connection and
' transaction, and the rest open and dispose their own connection.
Imports EasyServiceBusiness.UserData
Imports EasyServiceBusiness.EHADB
Imports System.Data.SqlClient
Imports EasyServiceBusiness.Enums

Namespace JobData
    Public Class JobNotes
        Private NoteID As Integer
        Private JobViewID As Integer
        Private Notes As String
        Private User As String
        Private NoteTypeID As JobNoteTypes
        Private ProjectID As String
        Private NoteType As String
        Private NoteDescription As String
        Private Report As String

        ''' <summary>
        ''' Save and UpdateNotes cut Notes to this many characters, so a 1,250-character note is
        ''' stored as its first 1,000.
        ''' </summary>
        Protected Const MaxNoteLength As Integer = 1000

        ''' <summary>
        ''' Sets only the job id, so Notes, User and NoteTypeID keep their defaults of Nothing,
        ''' Nothing and the enum's zero value.
        ''' </summary>
        Public Sub New(ByVal gJobViewID As Integer)
            JobViewID = gJobViewID
        End Sub


        ''' <summary>
        ''' Used for inserts; NoteID stays 0 because the insert procedure is not given it.
        ''' </summary>
        Public Sub New(ByVal gJobViewID As Integer, ByVal gNotes As String, ByVal gUser As String, ByVal gNoteTypeID As JobNoteTypes)
            JobViewID = gJobViewID
            Notes = gNotes
            User = gUser
            NoteTypeID = gNoteTypeID
        End Sub

        ''' <summary>
        ''' Used for UpdateNotes, which targets the row by NoteID alone, so JobViewID and User are
        ''' left unset.
        ''' </summary>
        Public Sub New(ByVal gNoteID As Integer, ByVal gNotes As String, ByVal gNoteTypeID As JobNoteTypes)
            NoteID = gNoteID
            Notes = gNotes
            NoteTypeID = gNoteTypeID
        End Sub

        ''' <summary>
        ''' Returns the note type's Internal column. It defaults to True when no row comes back or
        ''' the column is null, and the last row wins if there are several. It opens its own
        ''' connection, so even inside Save it runs outside the caller's transaction.
        ''' </summary>
        Private Shared Function GetInternalValue(ByVal noteTypeID As JobNoteTypes) As Boolean

            Dim isInternal As Boolean = True
            Using sc As New SqlConnection(EasyServiceConn)
                Using sm As New SqlCommand("prSEL_MenuDALDEFENJobNoteType", sc)
                    sm.CommandType = CommandType.StoredProcedure
                    sm.Parameters.AddWithValue("ID", CInt(noteTypeID))
                    sm.Connection.Open()
                    Using dr As SqlDataReader = sm.ExecuteReader(CommandBehavior.CloseConnection)
                        While dr.Read
                            isInternal = IIf(IsDBNull(dr("Internal")), True, dr("Internal"))
                        End While
                    End Using
                End Using
            End Using
            Return isInternal

        End Function

        ''' <summary>
        ''' Any exception from Save propagates here, so the empty string is returned only on
        ''' success; the caller keeps ownership of cn and tr.
        ''' </summary>
        Public Function SaveNotes(ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As String
            Save(cn, tr)
            Return ""

        End Function
        ''' <summary>
        ''' Catches any failure and returns its message instead, so an empty string means the insert
        ''' succeeded; the connection Save opened is disposed by the Using block.
        ''' </summary>
        Public Function SaveNotes() As String

            Dim sErr As String = ""
            Using cn As New SqlConnection(EasyServiceConn)
                Try
                    Save(cn, Nothing)
                Catch ex As Exception
                    sErr = "An error occurred while inserting Notes! Description: " & ex.Message
                End Try
            End Using
            Return sErr
        End Function
        ''' <summary>
        ''' Len treats a Nothing note as 0, so a null note skips truncation. The connection is
        ''' opened only when it is not already open, so a caller's open connection with a running
        ''' transaction is reused and left open.
        ''' </summary>
        Protected Friend Sub Save(ByVal cn As SqlConnection, ByVal tr As SqlTransaction)

            If Len(Notes) > MaxNoteLength Then
                Notes = Left(Notes, MaxNoteLength)
            End If

            Dim isInternal As Boolean = GetInternalValue(NoteTypeID)

            Using cmd As SqlCommand = cn.CreateCommand
                cmd.CommandText = "prINS_DALDEFENJobViewNote"
                ' Calling Open on an already open connection throws, hence the state check.
                If cn.State <> ConnectionState.Open Then
                    cn.Open()
                End If
                ' When the connection has a pending local transaction, SqlClient rejects a command
                ' whose Transaction is not set, so the caller's transaction must be attached here.
                If Not tr Is Nothing Then
                    cmd.Transaction = tr
                End If
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@JobViewID", JobViewID)
                cmd.Parameters.AddWithValue("@Notes", Notes)
                cmd.Parameters.AddWithValue("@Internal", isInternal)
                cmd.Parameters.AddWithValue("@NoteTypeID", NoteTypeID)
                cmd.Parameters.AddWithValue("@AddedBy", User)
                cmd.ExecuteNonQuery()
            End Using

        End Sub

        ''' <summary>
        ''' Has no error handling, so failures reach the caller. A NoteID with no matching row
        ''' updates nothing without error. The internal flag is re-derived from the note type, so a
        ''' manual internal or external setting is overwritten.
        ''' </summary>
        Public Sub UpdateNotes()

            If Len(Notes) > MaxNoteLength Then
                Notes = Left(Notes, MaxNoteLength)
            End If

            Dim isInternal As Boolean = GetInternalValue(NoteTypeID)

            ' Parameter names differ from the column names, so @Note, @NoteType and @NoteID must
            ' match the AddWithValue calls below.
            Dim sql As String = "UPDATE DALDEFENJobViewNote SET Notes = @Note, Internal = @Internal, NoteTypeID = @NoteType WHERE ID = @NoteID"
            Using sc As New SqlConnection(EasyServiceConn)
                Using sm As New SqlCommand(sql, sc)
                    sm.CommandType = CommandType.Text
                    sm.Parameters.AddWithValue("@Note", Notes)
                    sm.Parameters.AddWithValue("@Internal", isInternal)
                    sm.Parameters.AddWithValue("@NoteID", NoteID)
                    sm.Parameters.AddWithValue("@NoteType", CInt(NoteTypeID))
                    sm.Connection.Open()
                    sm.ExecuteNonQuery()
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Removes every note of the given type for the job on the caller's connection, which must
        ''' already be open; tr may be Nothing.
        ''' </summary>
        Public Shared Sub DeleteNotes(ByVal jobID As Integer, ByVal NoteTypeID As Integer, ByVal cn As SqlConnection, ByVal tr As SqlTransaction)
            Using cmd As New SqlCommand("prDEL_DALDEFENJobViewNotesByJobAndType", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Transaction = tr
                cmd.Parameters.AddWithValue("@JobViewID", jobID)
                cmd.Parameters.AddWithValue("@NoteTypeID", NoteTypeID)
                cmd.ExecuteNonQuery()
            End Using

        End Sub

        ''' <summary>
        ''' ExecuteScalar returns an Object that is converted implicitly; when no row comes back it
        ''' returns Nothing, which converts to 0.
        ''' </summary>
        Public Shared Function GetNoteCount(ByVal jobID As Integer, ByVal NoteTypeID As Integer, ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As Integer
            Dim count As Integer
            Using cmd As New SqlCommand("prSEL_DALDEFENJobViewNoteCountByJobAndType", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Transaction = tr
                cmd.Parameters.AddWithValue("@JobViewID", jobID)
                cmd.Parameters.AddWithValue("@NoteTypeID", NoteTypeID)
                count = cmd.ExecuteScalar
            End Using
            Return count
        End Function

        ''' <summary>
        ''' Each restriction parameter is added only when it restricts, so a user with full
        ''' permissions who is not a vendor sends just the job id and the type list. The connection
        ''' is opened before Fill, so Fill leaves it open until the Using block disposes it.
        ''' </summary>
        Public Shared Function GetNoteGridSource( _
                ByVal jobID As Integer, _
                ByVal hasInternalNotePermission As Boolean, _
                ByVal hasViewContractorPrice As Boolean, _
                ByVal isVendor As Boolean, _
                ByVal viewSystem As Boolean, _
                ByVal viewEmail As Boolean, _
                ByVal noteTypeFilter As Integer?) As DataTable

            Dim ds As New DataSet
            Using sc As New SqlConnection(EasyServiceConn)
                Using sm As New SqlCommand("prSEL_DALDEFENJobViewNote", sc)
                    sm.CommandType = CommandType.StoredProcedure
                    sm.Parameters.AddWithValue("@JobViewID", jobID)
                    If Not hasInternalNotePermission Then
                        sm.Parameters.AddWithValue("@Internal", False)
                    End If
                    If Not hasViewContractorPrice Then
                        sm.Parameters.AddWithValue("@ViewCosts", False)
                    End If
                    If isVendor Then
                        sm.Parameters.AddWithValue("@VendorMode", True)
                    End If
                    ' Table-valued parameter carrying the note type ids to include.
                    Dim paramTable As New SqlParameter("@NoteTypeIDs", SqlDbType.Structured)

                    paramTable.Value = GetNoteTypeFilterValues(viewSystem, viewEmail, noteTypeFilter)
                    sm.Parameters.Add(paramTable)
                    sm.Connection.Open()
                    Using da As New SqlDataAdapter(sm)
                        da.Fill(ds)
                    End Using
                End Using
            End Using
            ' Only the first result set of the procedure is returned.
            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' A set noteTypeFilter wins outright: the list holds just that id and both view flags are
        ''' ignored. Otherwise every JobNoteTypes value is considered. For example, viewSystem False
        ''' and viewEmails True sends every value except the ten system types.
        ''' </summary>
        Private Shared Function GetNoteTypeFilterValues(ByVal viewSystem As Boolean, ByVal viewEmails As Boolean, ByVal noteTypeFilter As Integer?) As DataTable

            Dim out As New List(Of Integer)
            If noteTypeFilter.HasValue Then
                out.Add(noteTypeFilter.Value)
            Else
                ' Enumerates every value of the enum, so a newly added type is sent by default
                ' through Case Else.
                Dim src() As Integer = CType([System].Enum.GetValues(GetType(JobNoteTypes)), Integer())
                For Each v In src
                    ' The two email types are sent only when viewEmails is set. The ten types listed
                    ' below are sent only when viewSystem is set. Every other enum value is always
                    ' sent.
                    Select Case v
                        Case JobNoteTypes.Internal_Email_Sent, JobNoteTypes.Email_Sent
                            If viewEmails Then
                                out.Add(v)
                            End If
                        Case JobNoteTypes.ETA_Change, JobNoteTypes.Price_Change, JobNoteTypes.Call_Script, JobNoteTypes.Document, JobNoteTypes.Note_Access_Change, JobNoteTypes.Cost_Change, JobNoteTypes.Lost_Reason, JobNoteTypes.Data_Change, JobNoteTypes.Status_Change, JobNoteTypes.SMS_Sent
                            If viewSystem Then
                                out.Add(v)
                            End If
                        Case Else
                            out.Add(v)
                    End Select
                Next
            End If

            Return Functions.BuildKeyList(out)

        End Function

        ''' <summary>
        ''' Returns the note text and sets isInternal from the row, where a null column gives True.
        ''' If no row matches, it returns an empty string and leaves isInternal as the caller passed
        ''' it.
        ''' </summary>
        Public Shared Function GetNote(ByVal NoteID As Integer, Optional ByRef isInternal As Boolean = False) As String
            Dim Notes As String = ""
            Dim sql As String = "SELECT Notes, Internal FROM DALDEFENJobViewNote WHERE ID = @NoteID"
            Using sc As New SqlConnection(EasyServiceConn)
                Using sm As New SqlCommand(sql, sc)
                    sm.CommandType = CommandType.Text
                    sm.Parameters.AddWithValue("@NoteID", NoteID)
                    sm.Connection.Open()
                    Using dr As SqlDataReader = sm.ExecuteReader(CommandBehavior.CloseConnection)
                        While dr.Read
                            Notes = dr("Notes").ToString
                            isInternal = IIf(IsDBNull(dr("Internal")), True, dr("Internal"))
                        End While
                    End Using
                End Using
            End Using
            Return Notes
        End Function
        Public Shared Function GetEmailSubject(ByVal JobViewID As Integer) As String
            Dim subject As String = ""
            ' In SQL a null plus a string gives null, so a missing Address, Suburb or PostCode
            ' makes the whole Address column null. The inner RTRIM strips trailing spaces before
            ' the postcode is appended.
            Dim sql As String = "SELECT Job_No, RTRIM(RTRIM(Address + ', ' + Suburb) + ', ' + PostCode) as Address FROM DALDEFENJobView WHERE ID = @ID"
            Using sc As New SqlConnection(EasyServiceConn)
                Using sm As New SqlCommand(sql, sc)
                    sm.CommandType = CommandType.Text
                    sm.Parameters.AddWithValue("@ID", JobViewID)
                    sm.Connection.Open()
                    Using dr As SqlDataReader = sm.ExecuteReader(CommandBehavior.CloseConnection)
                        While dr.Read
                            ' A null Address reads as an empty string, so job J100 yields "J100 -
                            ' ", which Trim turns into "J100 -".
                            subject = dr("Job_No") & " - " & dr("Address").ToString
                            subject = Trim(subject)
                        End While
                    End Using
                End Using
            End Using
            Return subject
        End Function

        Public Shared Function GetTitle(ByVal ID As Integer) As String
            Dim title As String = ""
            ' ISNULL guards only Address; a null Job_No makes JobTitle null, and ToString then
            ' returns an empty title.
            Dim sql As String = "SELECT Job_No + ' - ' + ISNULL(Address,'') JobTitle FROM DaldeFenJobView WHERE ID = @ID"
            Using sc As New SqlConnection(EasyServiceConn)
                Using sm As New SqlCommand(sql, sc)
                    sm.CommandType = CommandType.Text
                    sm.Parameters.AddWithValue("@ID", ID)
                    sm.Connection.Open()
                    Using dr As SqlDataReader = sm.ExecuteReader(CommandBehavior.CloseConnection)
                        While dr.Read
                            title = dr("JobTitle").ToString
                        End While
                    End Using
                End Using
            End Using
            Return title
        End Function

        ''' <summary>
        ''' Maps the local user to the other system's user id. A result of 0 is replaced by the
        ''' fixed id 515. Failures, including those from the lookup, come back as a message, and an
        ''' empty string means success.
        ''' </summary>
        Public Shared Function AddEasyBuildJobStatus(ByVal EasyBuildJobID As Integer, ByVal jobStatus As Integer, ByVal userID As Integer) As String
            Dim sErr As String = ""
            Try
                Dim EasyBuildUserID As Integer = AdminUser.GetEasyBuildUserID(userID)

                If EasyBuildUserID = 0 Then EasyBuildUserID = 515
                Using sc As New SqlConnection(EasyServiceConn)
                    Using sm As New SqlCommand("prINS_JobStatus", sc)
                        sm.CommandType = CommandType.StoredProcedure
                        sm.Parameters.AddWithValue("@JobID", EasyBuildJobID)
                        sm.Parameters.AddWithValue("@StatusID", jobStatus)
                        sm.Parameters.AddWithValue("@InsertedByID", EasyBuildUserID)
                        sm.Connection.Open()
                        sm.ExecuteNonQuery()
                    End Using
                End Using
            Catch ex As Exception
                sErr = "Error saving EasyBuild job status : " & ex.Message
            End Try
            Return sErr
        End Function

        Public Shared Function AddEasyBuildJobSubStatus(ByVal EasyBuildJobID As Integer, ByVal jobSubStatus As Integer, ByVal userID As Integer) As String
            Dim sErr As String = ""
            Try
                Dim EasyBuildUserID As Integer = AdminUser.GetEasyBuildUserID(userID)

                If EasyBuildUserID = 0 Then EasyBuildUserID = 515
                Using sc As New SqlConnection(EasyServiceConn)
                    Using sm As New SqlCommand("prINS_JobSubStatus", sc)
                        sm.CommandType = CommandType.StoredProcedure
                        sm.Parameters.AddWithValue("@JobID", EasyBuildJobID)
                        sm.Parameters.AddWithValue("@SubStatusID", jobSubStatus)
                        sm.Parameters.AddWithValue("@InsertedByID", EasyBuildUserID)
                        sm.Connection.Open()
                        sm.ExecuteNonQuery()
                    End Using
                End Using
            Catch ex As Exception
                sErr = "Error saving EasyBuild job sub status : " & ex.Message
            End Try
            Return sErr
        End Function

        ''' <summary>
        ''' Sets Internal to True for one note and returns any failure as a message, with an empty
        ''' string on success.
        ''' </summary>
        Public Shared Function SetNoteInternal(ByVal noteID As Integer) As String

            Dim errMsg As String = String.Empty
            Try
                ' An upper bound of 1 gives two elements, one for each SQL parameter.
                Dim param(1) As SqlParameter
                param(0) = New SqlParameter("@Internal", SqlDbType.Bit)
                param(0).Value = True
                param(1) = New SqlParameter("@ID", SqlDbType.Int)
                param(1).Value = noteID
                SetNoteInternalMode(param)
            Catch ex As Exception
                errMsg = "Error setting note to internal : " & ex.Message
            End Try
            Return errMsg

        End Function

        ''' <summary>
        ''' Same as SetNoteInternal but writes False.
        ''' </summary>
        Public Shared Function SetNoteExternal(ByVal noteID As Integer) As String
            Dim errMsg As String = String.Empty
            Try
                Dim param(1) As SqlParameter
                param(0) = New SqlParameter("@Internal", SqlDbType.Bit)
                param(0).Value = False
                param(1) = New SqlParameter("@ID", SqlDbType.Int)
                param(1).Value = noteID
                SetNoteInternalMode(param)
            Catch ex As Exception
                errMsg = "Error setting note to external : " & ex.Message
            End Try
            Return errMsg
        End Function

        Private Shared Sub SetNoteInternalMode(ByVal params() As SqlParameter)

            Dim sql As String = "UPDATE DALDEFENJobViewNote SET Internal = @Internal WHERE ID = @ID"

            Using sc As New SqlConnection(EasyServiceConn)
                Using sm As New SqlCommand(sql, sc)
                    sm.CommandType = CommandType.Text
                    sm.Parameters.AddRange(params)
                    sm.Connection.Open()
                    sm.ExecuteNonQuery()
                End Using
            End Using

        End Sub

    End Class
End Namespace
