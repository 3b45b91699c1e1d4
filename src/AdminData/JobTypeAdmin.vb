' Reads and writes job types and job type groups for a company through SQL Server stored
' procedures, and builds the dropdown lists, tables and list-order values that admin screens use.
' The nested JobType and JobTypeGroup classes each hold one record: a caller constructs one with
' an ID or code plus a company, loads it, edits its fields or properties, then saves it. Every
' member opens and disposes its own connection, so no connection is shared between calls. Shared
' members answer one-off lookups, such as mapping a code to an ID or a job type to its group, and
' TryResolveJobType chains those lookups to find a replacement job type that a client operates.
' The outer class holds sort state that SetSorts stores and GetJobTypeData applies, and
' GetNextListOrder proposes the next list position for either record kind.
Imports System.Data.SqlClient

Namespace AdminData

    Public Class JobTypeAdmin

#Region "Variables"
        ''' <summary>
        ''' Sort column stored by SetSorts and read by GetSorts; an empty value means GetJobTypeData
        ''' leaves the table in the order the procedure returned.
        ''' </summary>
        Private mSortColumn As String = ""
        ''' <summary>
        ''' Sort direction appended after the column name; GetSorts replaces an empty value with
        ''' "ASC" and keeps that replacement, so it persists for later calls on the same instance.
        ''' </summary>
        Private mSortOrder As String = ""
#End Region

#Region "Constructors"

#End Region

#Region "Public Functions - NEW"

        ''' <summary>
        ''' One job type record for one company. ID and Code are read-only from outside, so which of
        ''' them is known at first depends on the constructor used; LoadJobType fills the rest from
        ''' the database.
        ''' </summary>
        Public Class JobType
            ''' <summary>
            ''' Database ID; zero until it is set by the ID constructor or by LoadJobType. Save
            ''' sends it as the key of the row to update.
            ''' </summary>
            Private mID As Integer

            ''' <summary>
            ''' Job type code; the code constructor stores it upper-cased, and LoadJobType
            ''' overwrites it with the stored value, or an empty string when that value is null.
            ''' </summary>
            Private mCode As String
            Public Desc As String
            Public Status As Boolean
            Public ListOrder As Integer
            Public InsertedByID As Integer
            Public MaterialSpend As Boolean
            ''' <summary>
            ''' Job type group ID; zero stands for no group and is sent to the database as NULL by
            ''' SaveNew and Save.
            ''' </summary>
            Public GroupID As Integer
            Private mCompanyID As Integer

            ''' <summary>
            ''' Used when the row ID is known, typically before LoadJobType; Code stays Nothing
            ''' until a load fills it.
            ''' </summary>
            Public Sub New(id As Integer, companyID As Integer)
                Me.mID = id
                Me.mCompanyID = companyID
            End Sub

            ''' <summary>
            ''' Used when only the code is known, as for IsJobTypeValid or SaveNew. UCase makes
            ''' differently cased input the same code, e.g. "plm" is stored as "PLM".
            ''' </summary>
            Public Sub New(code As String, companyID As Integer)
                Me.mCode = UCase(code)
                Me.mCompanyID = companyID
            End Sub

            ''' <summary>
            ''' Read-only, so the code can only come from the code constructor or from LoadJobType.
            ''' </summary>
            Public ReadOnly Property Code As String
                Get
                    Return mCode
                End Get
            End Property

            Public ReadOnly Property ID As Integer
                Get
                    Return mID
                End Get
            End Property

            Public Property CompanyID As Integer
                Get
                    Return mCompanyID
                End Get
                Set(value As Integer)
                    mCompanyID = value
                End Set
            End Property

            ''' <summary>
            ''' Fills this object from the first row the select procedure returns for the current ID
            ''' and company, replacing ID and Code with the stored values. Null columns become an
            ''' empty string, zero or False. Returns an empty string on success and also when no row
            ''' comes back, in which case the fields keep their earlier values. Any exception is
            ''' caught and returned as message text instead of being thrown.
            ''' </summary>
            Public Function LoadJobType() As String

                Dim errorMsg As String = ""
                Try
                    Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                        Using objCmd As New SqlCommand("prSEL_MenuDALDEFENJobTypeALL", conn)
                            objCmd.CommandType = CommandType.StoredProcedure
                            objCmd.Parameters.AddWithValue("@ID", Me.mID)
                            objCmd.Parameters.AddWithValue("@CompanyID", Me.mCompanyID)
                            objCmd.Connection.Open()
                            ' CloseConnection ties the connection to the reader, so disposing the
                            ' reader closes the connection even before the outer Using block ends.
                            Using dr As SqlDataReader = objCmd.ExecuteReader(CommandBehavior.CloseConnection)
                                If dr.Read Then
                                    Me.mID = CType(dr.Item("ID"), Integer)
                                    Me.mCode = CType(IIf(IsDBNull(dr.Item("Code")), "",
                                                    dr.Item("Code")), String)
                                    Me.Desc = CType(IIf(IsDBNull(dr.Item("Description")), "",
                                                    dr.Item("Description")), String)
                                    ' AndAlso short-circuits, so the Boolean conversion never runs
                                    ' on a DBNull value, which would throw; a null Status reads as
                                    ' False.
                                    Me.Status = Not IsDBNull(dr.Item("Status")) AndAlso CType(dr.Item("Status"), Boolean)
                                    Me.ListOrder = If(IsDBNull(dr.Item("ListOrder")), 0, CType(dr.Item("ListOrder"), Integer))
                                    Me.MaterialSpend = Not IsDBNull(dr.Item("MaterialSpend")) AndAlso CType(dr.Item("MaterialSpend"), Boolean)
                                    Me.GroupID = CType(IIf(IsDBNull(dr.Item("JobTypeGroupID")), 0,
                                                    dr.Item("JobTypeGroupID")), Integer)
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    errorMsg = "Error loading job type : " & ex.Message
                End Try
                Return errorMsg
            End Function

            ''' <summary>
            ''' Asks the select procedure for rows matching this object's code and company, and
            ''' returns True only when none come back, meaning the code is not yet used by a job
            ''' type of that company. Unlike the load and save methods, database errors are rethrown
            ''' to the caller.
            ''' </summary>
            Public Function IsJobTypeValid() As Boolean
                Try
                    Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                        Using objCmd As New SqlCommand("prSEL_MenuDALDEFENJobTypeALL", conn)
                            objCmd.CommandType = CommandType.StoredProcedure
                            objCmd.Parameters.AddWithValue("@Code", Me.mCode)
                            objCmd.Parameters.AddWithValue("@CompanyID", Me.mCompanyID)
                            objCmd.Connection.Open()
                            Using dr As SqlDataReader = objCmd.ExecuteReader(CommandBehavior.CloseConnection)
                                If dr.Read Then
                                    Return False
                                Else
                                    Return True
                                End If
                            End Using

                        End Using
                    End Using
                Catch ex As Exception
                    Throw ex
                End Try
            End Function

            ''' <summary>
            ''' Inserts a new job type row from the current fields and returns an empty string on
            ''' success or the error text on failure. The new row's ID is not read back, so this
            ''' object's ID stays as it was; a caller that needs the ID must look it up by code
            ''' afterwards.
            ''' </summary>
            Public Function SaveNew() As String
                Dim errorMsg As String = ""

                Try
                    Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                        Using objCmd As New SqlCommand("prINS_MenuDALDEFENJobType", conn)
                            objCmd.CommandType = CommandType.StoredProcedure
                            objCmd.Parameters.AddWithValue("@Code", mCode)
                            objCmd.Parameters.AddWithValue("@Description", Desc)
                            objCmd.Parameters.AddWithValue("@Status", Status)
                            objCmd.Parameters.AddWithValue("@ListOrder", ListOrder)
                            objCmd.Parameters.AddWithValue("@InsertedBy", InsertedByID)
                            objCmd.Parameters.AddWithValue("@MaterialSpend", MaterialSpend)
                            ' Zero means no group: it is sent as NULL so the row has no group
                            ' link, while any other value is sent as given.
                            If GroupID <> 0 Then
                                objCmd.Parameters.AddWithValue("@GroupID", GroupID)
                            Else
                                objCmd.Parameters.AddWithValue("@GroupID", DBNull.Value)
                            End If
                            objCmd.Parameters.AddWithValue("@CompanyID", mCompanyID)
                            objCmd.Connection.Open()
                            objCmd.ExecuteNonQuery()
                        End Using
                    End Using
                Catch ex As Exception
                    errorMsg = "An error occurred inserting Menu Job Type : " & ex.Message
                End Try

                Return errorMsg
            End Function

            ''' <summary>
            ''' Updates the row identified by ID with the description, status, list order, material
            ''' spend flag and group, returning an empty string or the error text. Code, inserter
            ''' and company are not passed. ID has to be set first, by the ID constructor or by
            ''' LoadJobType, for the update to target an existing row.
            ''' </summary>
            Public Function Save() As String
                Dim errorMsg As String = ""

                Try
                    Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                        Using objCmd As New SqlCommand("prUPD_MenuDALDEFENJobType", conn)
                            objCmd.CommandType = CommandType.StoredProcedure
                            objCmd.Parameters.AddWithValue("@ID", mID)
                            objCmd.Parameters.AddWithValue("@Description", Desc)
                            objCmd.Parameters.AddWithValue("@Status", Status)
                            objCmd.Parameters.AddWithValue("@ListOrder", ListOrder)
                            objCmd.Parameters.AddWithValue("@MaterialSpend", MaterialSpend)
                            If GroupID <> 0 Then
                                objCmd.Parameters.AddWithValue("@GroupID", GroupID)
                            Else
                                objCmd.Parameters.AddWithValue("@GroupID", DBNull.Value)
                            End If


                            objCmd.Connection.Open()
                            objCmd.ExecuteNonQuery()
                        End Using
                    End Using
                Catch ex As Exception
                    errorMsg = "An error occurred updating Menu Job Type : " & ex.Message
                End Try

                Return errorMsg
            End Function

            ''' <summary>
            ''' Returns the first result table from a procedure that takes the vendor list as a
            ''' table-valued parameter; the DataTable passed in must match the columns of the SQL
            ''' table type the procedure expects. Errors are rethrown.
            ''' </summary>
            Public Shared Function GetAllJobTypesByVendors(vendorList As DataTable, companyID As Integer) As DataTable
                Try
                    Dim objDS As New DataSet

                    Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                        Using cmd As New SqlCommand("prSEL_DALDEFENJobTypesByVendors", conn)
                            cmd.CommandType = CommandType.StoredProcedure
                            ' Structured marks the value as a table-valued parameter, so the
                            ' DataTable's rows are sent to the server as a table rather than as a
                            ' scalar.
                            cmd.Parameters.Add("@VendorList", SqlDbType.Structured)
                            cmd.Parameters("@VendorList").Value = vendorList
                            cmd.Parameters.AddWithValue("@CompanyID", companyID)
                            cmd.Connection.Open()
                            Using sda As New SqlDataAdapter(cmd)
                                sda.Fill(objDS)
                            End Using
                        End Using
                    End Using
                    Return objDS.Tables(0)
                Catch ex As Exception
                    Throw ex
                End Try
            End Function

            ''' <summary>
            ''' Queries vendor suburb entries for the given suburb, priority, company and job type
            ''' list, passing zero as the vendor ID. Any returned row counts as a conflict and gives
            ''' True; an empty result gives False. Errors are rethrown rather than reported through
            ''' the return value.
            ''' </summary>
            Public Shared Function CheckConflictedPriority(suburbID As Integer, priorityID As Integer, jobTypeList As DataTable, companyID As Integer) As Boolean
                Dim isConflicted As Boolean = False
                Try

                    'Return True if conflicted priority has been setting to different branch
                    Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                        Using objCmd As New SqlCommand("prSEL_VendorSuburbBySuburbPriority", conn)

                            objCmd.CommandType = CommandType.StoredProcedure
                            objCmd.Parameters.AddWithValue("@SuburbID", suburbID)
                            objCmd.Parameters.AddWithValue("@PriorityID", priorityID)
                            objCmd.Parameters.AddWithValue("@VendorID", 0)
                            objCmd.Parameters.AddWithValue("@CompanyID", companyID)
                            objCmd.Parameters.Add("@JobTypeList", SqlDbType.Structured)
                            objCmd.Parameters("@JobTypeList").Value = jobTypeList
                            objCmd.Connection.Open()
                            Using dr As SqlDataReader = objCmd.ExecuteReader(CommandBehavior.CloseConnection)
                                If dr.Read Then
                                    isConflicted = True
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    isConflicted = True
                    Throw ex
                End Try

                Return isConflicted
            End Function

            ''' <summary>
            ''' Returns True when at least one row returned for the code and company has both Status
            ''' and MaterialSpend set, with a null in either column counting as False. For example,
            ''' rows (True, False) and (True, True) give True, while a single row (False, True)
            ''' gives False. No rows give False; errors are rethrown.
            ''' </summary>
            Public Shared Function IsMaterialSpend(JobTypeCode As String, companyID As Integer) As Boolean
                Dim result As Boolean = False

                Try

                    Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                        Using objCmd As New SqlCommand("prSEL_MenuDALDEFENJobTypeALL", conn)
                            objCmd.CommandType = CommandType.StoredProcedure
                            objCmd.Parameters.AddWithValue("@Code", JobTypeCode)
                            objCmd.Parameters.AddWithValue("@CompanyID", companyID)
                            objCmd.Connection.Open()
                            Using dr As SqlDataReader = objCmd.ExecuteReader(CommandBehavior.CloseConnection)
                                While dr.Read
                                    ' The non-short-circuit And joins two tests that are each
                                    ' already guarded by AndAlso, so every side still checks its
                                    ' own column for DBNull before converting it.
                                    If (Not IsDBNull(dr.Item("Status")) AndAlso CType(dr.Item("Status"), Boolean)) And
                                        (Not IsDBNull(dr.Item("MaterialSpend")) AndAlso CType(dr.Item("MaterialSpend"), Boolean)) Then
                                        result = True
                                    End If
                                End While
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    result = True
                    Throw ex
                End Try

                Return result
            End Function

            ''' <summary>
            ''' Maps a job code to its ID for a company through a scalar procedure. There is no Try
            ''' block here, so database errors reach the caller directly.
            ''' </summary>
            Public Shared Function GetJobTypeID(jobType As String, companyID As Integer) As Integer
                Dim retVal As Integer = 0
                Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)

                    Using objCmd As New SqlCommand("prSEL_MenuDALDEFENJobTypeByJobCode", conn)
                        objCmd.Connection.Open()
                        objCmd.CommandType = CommandType.StoredProcedure
                        objCmd.Parameters.AddWithValue("@JobCode", jobType)
                        objCmd.Parameters.AddWithValue("@CompanyID", companyID)
                        Dim jobtypeobject = objCmd.ExecuteScalar()
                        ' ExecuteScalar returns Nothing when no row comes back and DBNull when the
                        ' first column is null. DBNull is handled here, and CInt(Nothing)
                        ' evaluates to 0 in Visual Basic, so both cases end as 0, the value
                        ' callers treat as not found.
                        If IsDBNull(jobtypeobject) Then
                            retVal = 0
                        Else
                            retVal = CInt(jobtypeobject)
                        End If
                    End Using
                End Using
                Return retVal
            End Function

            ''' <summary>
            ''' Finds a replacement job type for a client through the group of the old code. The
            ''' group's code is first tried as a job type code that the client must operate; if no
            ''' job type has that code, the client's job type for the group ID is used and loaded to
            ''' get its code. Returns True only when a replacement is found. newJobTypeCode is empty
            ''' otherwise, but newJobTypeID may still hold a found ID, or keep the caller's value
            ''' when the old code is unknown or has no group.
            ''' </summary>
            Public Shared Function TryResolveJobType(clientID As Integer, oldJobTypeCode As String, companyID As Integer, ByRef newJobTypeID As Integer, ByRef newJobTypeCode As String) As Boolean
                Dim retVal As Boolean = False
                newJobTypeCode = String.Empty
                ' Zero here means the old code is unknown for this company, which ends the search
                ' with False.
                Dim oldJobTypeId As Integer = GetJobTypeID(oldJobTypeCode, companyID)

                If oldJobTypeId <> 0 Then
                    ' Both lookups use the same group procedure: one reads the group's Code
                    ' column, the other the scalar first column as the group ID.
                    Dim newGroupByJobType As String = JobTypeGroup.GetGroupByJobTypeID(oldJobTypeId)
                    Dim newGroupId As Integer = JobTypeGroup.GetGroupIDByJobTypeID(oldJobTypeId)

                    ' An empty group code comes back when the old job type has no group row or the
                    ' group's code is null, and nothing is resolved in that case.
                    If Not newGroupByJobType.Equals(String.Empty) Then
                        ' The group code is reused as a job type code: e.g. an old code in group
                        ' "ROOF" resolves to the company's job type whose code is "ROOF", if one
                        ' exists.
                        newJobTypeID = GetJobTypeID(newGroupByJobType, companyID)
                        If newJobTypeID <> 0 Then
                            ' A job type found by the group code is accepted only when the client
                            ' operates it; otherwise the result is False while newJobTypeID keeps
                            ' the found ID.
                            If ApplicationServices.ClientCompany.DoesClientOperateJobType(clientID, companyID, newJobTypeID) Then
                                retVal = True
                                newJobTypeCode = newGroupByJobType
                            End If
                        Else
                            ' Fallback when no job type shares the group's code: the client's
                            ' configured job type for this group ID, or zero when there is none.
                            newJobTypeID = ApplicationServices.ClientCompany.GetClientJobTypeByJobTypeGroup(clientID, companyID, newGroupId)
                            If newJobTypeID <> 0 Then
                                Dim newJobType As New JobTypeAdmin.JobType(newJobTypeID, companyID)
                                Dim newJobTypeLoadResults As String = newJobType.LoadJobType
                                ' A non-empty message means LoadJobType caught an error; the ID is
                                ' reset so callers do not act on a job type whose code is unknown.
                                If Not newJobTypeLoadResults.Equals(String.Empty) Then
                                    newJobTypeID = 0 ' DAMAGE CONTROL
                                Else
                                    newJobTypeCode = newJobType.Code
                                    retVal = True
                                End If
                            End If
                        End If
                    End If
                End If

                Return retVal
            End Function

            ''' <summary>
            ''' Builds dropdown items of ID and code for the job types the procedure returns for the
            ''' company. The first item has an empty value and text so the list can show no
            ''' selection. Parameters are added after Open, which works because they are only sent
            ''' when the command executes.
            ''' </summary>
            Public Shared Function GetJobTypesForDDL(companyID As Integer) As List(Of EasyLinkListItem)
                Dim lst As New List(Of EasyLinkListItem)
                lst.Add(New EasyLinkListItem("", ""))

                Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using objCmd As New SqlCommand("prSEL_MenuDALDEFENJobType", conn)
                        objCmd.CommandType = CommandType.StoredProcedure
                        objCmd.Connection.Open()
                        objCmd.Parameters.AddWithValue("@CompanyID", companyID)
                        Using dr As SqlDataReader = objCmd.ExecuteReader(CommandBehavior.CloseConnection)
                            While dr.Read
                                lst.Add(New EasyLinkListItem(dr("ID").ToString, dr("Code").ToString))
                            End While
                        End Using
                    End Using
                End Using
                Return lst
            End Function

            ''' <summary>
            ''' Same blank-first dropdown shape as GetJobTypesForDDL, limited to the given client
            ''' company and using the Name column as the text.
            ''' </summary>
            Public Shared Function GetJobTypesByClientForDDL(clientCompanyID As Integer, companyID As Integer) As List(Of EasyLinkListItem)
                Dim lst As New List(Of EasyLinkListItem)
                lst.Add(New EasyLinkListItem("", ""))

                Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using objCmd As New SqlCommand("prSEL_DALDEFENJobTypeByClient", conn)
                        objCmd.CommandType = CommandType.StoredProcedure
                        objCmd.Connection.Open()
                        objCmd.Parameters.AddWithValue("@CompanyID", companyID)
                        objCmd.Parameters.AddWithValue("@ClientCompanyID", clientCompanyID)
                        Using dr As SqlDataReader = objCmd.ExecuteReader(CommandBehavior.CloseConnection)
                            While dr.Read
                                lst.Add(New EasyLinkListItem(dr("ID").ToString, dr("Name").ToString))
                            End While
                        End Using
                    End Using
                End Using
                Return lst
            End Function
        End Class

        ''' <summary>
        ''' One job type group for one company. A new group (ID zero) needs UserID set before Save,
        ''' which maps it to the inserter ID; an existing group is identified by its ID and updated
        ''' in place.
        ''' </summary>
        Public Class JobTypeGroup
            Private mID As Integer
            Private mCode As String
            Private mListOrder As Integer

            Private mStatus As Boolean
            Private mInsertedByID As Integer
            ''' <summary>
            ''' Caller's user ID; read only by Save when inserting, to look up the inserter ID.
            ''' </summary>
            Private mUserID As Integer
            Private mCompanyID As Integer

            Public ReadOnly Property ID As Integer
                Get
                    Return mID
                End Get
            End Property

            Public Property UserID As Integer
                Get
                    Return mUserID
                End Get
                Set(value As Integer)
                    mUserID = value

                End Set
            End Property

            Public Property CompanyID As Integer
                Get
                    Return mCompanyID
                End Get
                Set(value As Integer)
                    mCompanyID = value
                End Set
            End Property

            Property Code As String
                Get
                    Return mCode
                End Get
                Set(value As String)
                    mCode = value
                End Set
            End Property

            Property ListOrder As Integer
                Get
                    Return mListOrder
                End Get
                Set(value As Integer)
                    mListOrder = value
                End Set
            End Property

            Property Status As Boolean
                Get
                    Return mStatus
                End Get
                Set(value As Boolean)
                    mStatus = value
                End Set
            End Property

            ''' <summary>
            ''' Filled by Load from the stored row or by Save from the user lookup; there is no
            ''' setter.
            ''' </summary>
            ReadOnly Property InsertedByID As Integer
                Get
                    Return mInsertedByID
                End Get
            End Property

            ''' <summary>
            ''' Defaults to ID zero, so Save inserts, and to the default company ID held in Enums.
            ''' </summary>
            Sub New()
                mID = 0
                mUserID = 0
                mCompanyID = Enums.ZaldenixCompanyID
            End Sub

            ''' <summary>
            ''' Used to load or update an existing group; UserID starts at zero because only inserts
            ''' need it.
            ''' </summary>
            Sub New(groupID As Integer, companyID As Integer)
                mID = groupID
                mUserID = 0
                mCompanyID = companyID
            End Sub

            ''' <summary>
            ''' Fills code, list order, status and inserter from the select procedure. With ID zero
            ''' it returns a message without touching the database; with no matching row it returns
            ''' an empty string and leaves the fields unchanged; if several rows come back, the last
            ''' one wins. Database and conversion errors are not caught here.
            ''' </summary>
            Function Load() As String
                Dim errorMsg As String = ""

                If mID = 0 Then
                    errorMsg = "No group to load"
                    Return errorMsg
                End If


                Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using objCmd As New SqlCommand("prSEL_MenuJobTypeGroup", conn)
                        objCmd.CommandType = CommandType.StoredProcedure
                        objCmd.Parameters.AddWithValue("@ID", Me.mID)
                        objCmd.Parameters.AddWithValue("@Status", DBNull.Value)
                        objCmd.Parameters.AddWithValue("@CompanyID", mCompanyID)

                        objCmd.Connection.Open()

                        Using dr As SqlDataReader = objCmd.ExecuteReader(CommandBehavior.CloseConnection)

                            While dr.Read
                                mCode = dr.Item("Code")
                                mListOrder = dr.Item("ListOrder")
                                mStatus = dr.Item("Status")
                                ' ReSharper disable once RedundantCast
                                mInsertedByID = CType(dr.Item("InsertedByID"), Integer)
                            End While
                        End Using

                    End Using
                End Using
                Return errorMsg
            End Function

            ''' <summary>
            ''' Validates, then writes: the duplicate code check runs first, then, for a new group,
            ''' the user mapping, then Insert or Update is chosen by whether ID is zero. Returns an
            ''' empty string on success or a message when a check fails; exceptions from Insert or
            ''' Update propagate to the caller.
            ''' </summary>
            Function Save() As String

                Dim errorMsg As String = ""

                ' Runs before the insert/update branch, so both paths reject a code already held
                ' by another group of the same company.
                If CheckDuplicateCodes() Then
                    errorMsg = "Error. Duplicate job type group name"
                    Return errorMsg
                Else

                End If

                If mID = 0 Then
                    If mUserID = 0 Then
                        errorMsg = "Error. No User ID supplied."
                        Return errorMsg
                    Else
                        ' Zero from the lookup stops the insert with a message; a non-zero result
                        ' becomes the stored inserter ID.
                        mInsertedByID = UserData.AdminUser.GetEasyBuildUserID(mUserID)
                        If mInsertedByID = 0 Then
                            errorMsg = "Error. You must have an EasyBuild user account to perform this action."
                            Return errorMsg
                        End If
                    End If
                    Insert()
                Else
                    Update()
                End If
                Return errorMsg
            End Function

            Private Sub Insert()
                Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using objCmd As New SqlCommand("prINS_MenuJobTypeGroup", conn)
                        objCmd.CommandType = CommandType.StoredProcedure
                        objCmd.Parameters.AddWithValue("@Code", mCode)
                        objCmd.Parameters.AddWithValue("@ListOrder", mListOrder)
                        objCmd.Parameters.AddWithValue("@Status", mStatus)
                        objCmd.Parameters.AddWithValue("@InsertedByID", mInsertedByID)
                        objCmd.Parameters.AddWithValue("@CompanyID", mCompanyID)
                        ' Output parameter values are only available after ExecuteNonQuery
                        ' completes, which is why the value is read after that call.
                        Dim paramNewID As SqlParameter = New SqlParameter("@NewID", SqlDbType.Int)
                        paramNewID.Direction = ParameterDirection.Output
                        objCmd.Parameters.Add(paramNewID)
                        objCmd.Connection.Open()
                        objCmd.ExecuteNonQuery()

                        If Not paramNewID.Value Is Nothing Then
                            Me.mID = CInt(paramNewID.Value)
                            Return
                        Else
                        End If

                    End Using
                End Using
            End Sub

            ''' <summary>
            ''' Writes code, list order and status for the row with this ID; company and inserter
            ''' are not sent.
            ''' </summary>
            Private Sub Update()
                Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using objCmd As New SqlCommand("prUPD_MenuJobTypeGroup", conn)
                        objCmd.CommandType = CommandType.StoredProcedure
                        objCmd.Parameters.AddWithValue("@ID", Me.mID)
                        objCmd.Parameters.AddWithValue("@Code", mCode)
                        objCmd.Parameters.AddWithValue("@ListOrder", mListOrder)
                        objCmd.Parameters.AddWithValue("@Status", mStatus)

                        objCmd.Connection.Open()

                        objCmd.ExecuteNonQuery()
                    End Using
                End Using

            End Sub

            ''' <summary>
            ''' Looks up the ID of a group with this code in this company. No row means no
            ''' duplicate, and a row carrying this object's own ID is not a duplicate either, so
            ''' saving a group under its current code is allowed. Example: editing group 5 with a
            ''' code held by group 5 gives False, with one held by group 8 gives True; for a new
            ''' group (ID 0) any match gives True.
            ''' </summary>
            Private Function CheckDuplicateCodes() As Boolean
                Dim isDuplicate As Boolean = True

                Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using objCmd As New SqlCommand("prSEL_MenuJobTypeGroupByCode", conn)
                        objCmd.CommandType = CommandType.StoredProcedure
                        objCmd.Parameters.AddWithValue("@Code", Me.mCode)
                        objCmd.Parameters.AddWithValue("@CompanyID", Me.mCompanyID)
                        objCmd.Connection.Open()
                        Dim scalarResult As Object = objCmd.ExecuteScalar
                        If scalarResult Is Nothing Then
                            isDuplicate = False
                        Else
                            Dim retID As Integer = CType(scalarResult, Integer)
                            If retID = mID Then
                                isDuplicate = False
                            Else
                                isDuplicate = True
                            End If
                        End If

                    End Using
                End Using
                Return isDuplicate
            End Function

            ''' <summary>
            ''' Returns the first column of the first row from the group-by-job-type procedure as
            ''' the group ID; a missing row gives 0 through CInt(Nothing), and a null value gives 0
            ''' explicitly.
            ''' </summary>
            Public Shared Function GetGroupIDByJobTypeID(jobTypeID As Integer) As Integer
                Dim retval As Integer = 0

                Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)

                    Using objCmd As New SqlCommand("prSEL_MenuJobTypeGroupByJobTypeID", conn)
                        objCmd.Connection.Open()
                        objCmd.CommandType = CommandType.StoredProcedure
                        objCmd.Parameters.AddWithValue("@JobTypeID", jobTypeID)
                        Dim jobTypeGroupObject = objCmd.ExecuteScalar()

                        If IsDBNull(jobTypeGroupObject) Then
                            retval = 0
                        Else
                            retval = CInt(jobTypeGroupObject)
                        End If
                    End Using
                End Using

                Return retval
            End Function

            ''' <summary>
            ''' Reads the same procedure as GetGroupIDByJobTypeID but takes the Code column. With
            ''' several rows the last code wins; no row or a null code gives an empty string, which
            ''' TryResolveJobType treats as no group.
            ''' </summary>
            Public Shared Function GetGroupByJobTypeID(jobTypeID As Integer) As String
                Dim retVal As String = ""

                Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using objCMD As New SqlCommand("prSEL_MenuJobTypeGroupByJobTypeID", conn)
                        objCMD.Connection.Open()
                        objCMD.CommandType = CommandType.StoredProcedure
                        objCMD.Parameters.AddWithValue("@JobTypeID", jobTypeID)

                        Using dr As SqlDataReader = objCMD.ExecuteReader(CommandBehavior.CloseConnection)

                            While dr.Read
                                ' IIf evaluates both branches, but reading the column is harmless
                                ' when it holds DBNull; only the chosen value is assigned.
                                retVal = IIf(IsDBNull(dr.Item("Code")), String.Empty, dr.Item("Code"))
                            End While
                        End Using
                    End Using
                End Using

                Return retVal
            End Function

            ''' <summary>
            ''' Blank-first dropdown of the groups for a client company, with ID as the value and
            ''' Name as the text.
            ''' </summary>
            Public Shared Function GetGroupsForDDLByClient(clientID As Integer, companyID As Integer) As List(Of EasyLinkListItem)
                Dim lst As New List(Of EasyLinkListItem)
                lst.Add(New EasyLinkListItem("", ""))

                Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using objCMD As New SqlCommand("prSEL_MenuJobTypeGroupByClient", conn)
                        objCMD.CommandType = CommandType.StoredProcedure
                        objCMD.Connection.Open()
                        objCMD.Parameters.AddWithValue("@ClientCompanyID", clientID)
                        objCMD.Parameters.AddWithValue("@CompanyID", companyID)
                        Using dr As SqlDataReader = objCMD.ExecuteReader(CommandBehavior.CloseConnection)
                            While dr.Read
                                lst.Add(New EasyLinkListItem(dr("ID").ToString, dr("Name").ToString))
                            End While
                        End Using
                    End Using
                End Using

                Return lst
            End Function

            Public Shared Function GetGroupsForDDL(companyID As Integer) As List(Of EasyLinkListItem)
                Dim lst As New List(Of EasyLinkListItem)
                lst.Add(New EasyLinkListItem("", ""))

                Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using objCMD As New SqlCommand("prSEL_MenuJobTypeGroup", conn)

                        objCMD.CommandType = CommandType.StoredProcedure
                        objCMD.Connection.Open()
                        objCMD.Parameters.AddWithValue("@CompanyID", companyID)

                        Using dr As SqlDataReader = objCMD.ExecuteReader(CommandBehavior.CloseConnection)
                            While dr.Read
                                lst.Add(New EasyLinkListItem(dr("ID").ToString, dr("Code").ToString))
                            End While
                        End Using
                    End Using
                End Using

                Return lst
            End Function

        End Class

#End Region

#Region "Public Functions"


        ''' <summary>
        ''' Stores the sort for the next GetJobTypeData call on this instance; sortColumn must be a
        ''' column name of the returned table, since it goes straight into a DataView sort
        ''' expression.
        ''' </summary>
        Public Sub SetSorts(sortColumn As String, sortOrder As String)
            mSortColumn = sortColumn
            mSortOrder = sortOrder
        End Sub

        ''' <summary>
        ''' Builds a DataView sort expression: e.g. column "Code" with an empty order gives "Code
        ''' ASC", and "ListOrder" with "DESC" gives "ListOrder DESC". An empty column gives an empty
        ''' string, meaning no sort.
        ''' </summary>
        Private Function GetSorts() As String

            Dim sorts As String = ""

            If mSortColumn = "" Then
                sorts = ""
            Else
                If mSortOrder = "" Then
                    mSortOrder = "ASC"
                End If
                sorts = mSortColumn & " " & mSortOrder
            End If

            Return sorts

        End Function

        ''' <summary>
        ''' Loads all job types for the company into a table and applies the stored sort to its
        ''' DefaultView. The rows themselves are not reordered; the order shows through the default
        ''' view, which is what data binding reads. Errors are rethrown.
        ''' </summary>
        Public Function GetJobTypeData(companyID As Integer) As DataTable
            Try
                Dim sorts As String
                Dim objDS As New DataSet

                Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using objCmd As New SqlCommand("prSEL_MenuDALDEFENJobTypeALL", conn)
                        objCmd.CommandType = CommandType.StoredProcedure
                        objCmd.Parameters.AddWithValue("@CompanyID", companyID)
                        objCmd.Connection.Open()

                        Using sda As New SqlDataAdapter(objCmd)
                            sda.Fill(objDS)

                            sorts = GetSorts()
                            If sorts <> "" Then
                                objDS.Tables(0).DefaultView.Sort = sorts
                            End If
                        End Using
                    End Using
                End Using
                Return objDS.Tables(0)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Returns all groups for the company as a table; being shared, it ignores the instance's
        ''' sort state.
        ''' </summary>
        Public Shared Function GetJobTypeGroupData(companyID As Integer) As DataTable

            Dim objDS As New DataSet

            Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using objCMD As New SqlCommand("prSEL_MenuJobTypeGroup", conn)
                    objCMD.CommandType = CommandType.StoredProcedure
                    objCMD.Parameters.AddWithValue("@Status", DBNull.Value)
                    objCMD.Parameters.AddWithValue("@CompanyID", companyID)
                    objCMD.Connection.Open()

                    Using sda As New SqlDataAdapter(objCMD)
                        sda.Fill(objDS)


                    End Using
                End Using
            End Using
            Return objDS.Tables(0)
        End Function

        ''' <summary>
        ''' Suggests a list order for a new group or job type: the highest stored ListOrder for the
        ''' company, with nulls read as 0, rounded up to the next multiple of ten and always
        ''' strictly above that highest value.
        ''' </summary>
        Public Shared Function GetNextListOrder(objectType As Enums.JobTypeAdminObject, companyID As Integer) As Integer
            Dim listOrder As Integer
            Dim sqlStr As String = ""
            Dim finalListOrder As Integer = 0


            Select Case objectType
                Case Enums.JobTypeAdminObject.Group
                    sqlStr = "prSEL_MenuJobTypeGroup"
                Case Enums.JobTypeAdminObject.JobType
                    sqlStr = "prSEL_MenuDALDEFENJobType"
            End Select

            Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using objCmd As New SqlCommand(sqlStr, conn)
                    objCmd.CommandType = CommandType.StoredProcedure
                    objCmd.Parameters.AddWithValue("@CompanyID", companyID)
                    objCmd.Connection.Open()

                    Using dr As SqlDataReader = objCmd.ExecuteReader(CommandBehavior.CloseConnection)

                        While dr.Read
                            ' IIf evaluates both branches, but reading a DBNull column value does
                            ' not throw; only the chosen value is converted to Integer.
                            listOrder = IIf(IsDBNull(dr.Item("ListOrder")), 0,
                                               dr.Item("ListOrder"))

                            If listOrder > finalListOrder Then
                                finalListOrder = listOrder
                            End If
                        End While
                    End Using

                End Using
            End Using

            ' Examples: a highest value of 23 leaves remainder 3, so 23 + 7 = 30; a highest of 30
            ' leaves remainder 0, so 40; an empty table leaves 0, giving 10.
            Dim remainder = finalListOrder Mod 10
            If remainder = 0 Then
                Return finalListOrder + 10
            Else
                remainder = 10 - remainder
                Return finalListOrder + remainder
            End If
        End Function

#End Region

    End Class

End Namespace
