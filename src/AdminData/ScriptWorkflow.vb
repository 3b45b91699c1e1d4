' Wraps stored-procedure calls for scripted workflows: a workflow header per job type and event
' that points to a start node, and a binary tree of step nodes, each holding a left and right
' child ID and a link to a separate node data record. ScriptWorkflow returns grid tables and looks
' up the script for a job; Workflow loads and saves the header; WorkflowStep loads, saves,
' inserts, relinks and deletes nodes; NavHelper caches each node's tree level to build step
' counters. Every method opens its own connection from DatabaseCore.EasyServiceConn, so no
' connection or transaction spans two calls. State travels in public fields that callers set
' before a save and read after a load. A new node is inserted with no children, and UpdateNodeIDs
' writes the links afterwards.
Imports System.Data.SqlClient
Imports EasyBuildFinanceBusinessServices
Imports System.Drawing.Printing

Namespace AdminData
''' <summary>
''' Instances carry only the sort settings used by the two table getters; IsScriptedJob is shared
''' and needs no instance.
''' </summary>
Public Class ScriptWorkflow

    ''' <summary>
    ''' An empty column means no sort is applied to the returned tables.
    ''' </summary>
    Private mSortColumn As String = ""
    ''' <summary>
    ''' Left empty, GetSorts turns it into ASC the first time it combines the sorts.
    ''' </summary>
    Private mSortOrder As String = ""


    ''' <summary>
    ''' Only stores the values; they take effect on the next call to either table getter and are
    ''' joined into a DataView sort expression, so the column must match a column of the returned
    ''' table.
    ''' </summary>
    Public Sub SetSorts(ByVal sortColumn As String, ByVal sortOrder As String)
        'Sets the sort columns
        mSortColumn = sortColumn
        mSortOrder = sortOrder
    End Sub
    ''' <summary>
    ''' Example: column "Title" with order "" gives "Title ASC"; column "" gives "" whatever the
    ''' order is.
    ''' </summary>
    Private Function GetSorts() As String
        Dim ret As String = ""      '*** Combines the sorts
        
        If mSortColumn = "" Then
            ret = ""
        Else
            ' Writing the default back into the field makes ASC stick for later calls until
            ' SetSorts runs again.
            If mSortOrder = "" Then mSortOrder = "ASC"
            ret = mSortColumn & " " & mSortOrder
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Runs the select procedure with no parameters and returns its first result table. The sort is
    ''' set on the table's DefaultView, so only consumers that bind to that view see sorted rows;
    ''' the Rows collection keeps the order the procedure returned.
    ''' </summary>
    Public Function GetScriptData() As DataTable
        'Returns a datatable for the DataGrid
        Try
            Dim ds As New DataSet
            Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using cmd As New SqlCommand("prSEL_DALDEFENScriptWorkflow", conn)
                    cmd.CommandType = CommandType.StoredProcedure
                    ' Opening first means Fill leaves the connection open, and the Using block
                    ' closes it.
                    conn.Open()
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(ds)
                        '*** Sort the datatable
                        Dim sort As String = GetSorts()
                        ' If the procedure returns no result set, Tables(0) throws and the error
                        ' reaches the caller through the Catch below.
                        If sort <> "" Then ds.Tables(0).DefaultView.Sort = sort
                    End Using
                End Using
            End Using
            Return ds.Tables(0)
        Catch ex As Exception
            ' Errors reach the caller as exceptions here, whereas the Workflow and WorkflowStep
            ' save methods return them as message strings.
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Follows the same pattern as GetScriptData and uses the same stored sort, so a sort column
    ''' set for one table must also exist in this result or the Sort assignment throws.
    ''' </summary>
    Public Function GetScriptStepResponseData() As DataTable
        'Returns all script response data
        Try
            Dim ds As New DataSet
            Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using cmd As New SqlCommand("prSEL_DALDEFENWorkFlowNodeResponseData", conn)
                    cmd.CommandType = CommandType.StoredProcedure
                    conn.Open()
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(ds)
                        '*** Sort the datatable
                        Dim sort As String = GetSorts()
                        If sort <> "" Then ds.Tables(0).DefaultView.Sort = sort
                    End Using
                End Using
            End Using
            Return ds.Tables(0)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the procedure yields at least one row for the job and event. workflowData
    ''' is replaced with a new Workflow before the query, so on False the caller gets a blank object
    ''' rather than its old one. If several rows come back, each overwrites the fields and the last
    ''' row's values remain.
    ''' </summary>
    Public Shared Function IsScriptedJob(jobID As Integer, jobEvent As JobEvents, ByRef workflowData As Workflow) As Boolean
        'Checks whether a script exists for the job and event, and fills the workflow details
        Try
            workflowData = New Workflow
            Dim ret As Boolean = False
            Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using cmd As New SqlCommand("prSEL_DALDEFENScriptWorkflowByJobID", conn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@JobID", jobID)
                    ' The enum goes over as its integer value, e.g. Arrive is sent as 5.
                    cmd.Parameters.AddWithValue("@JobEvent", CInt(jobEvent))
                    cmd.Connection.Open()
                    Using rs As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                        Do While rs.Read
                            ' ID is the only column read without a null check, so a null ID raises
                            ' a cast error that is rethrown to the caller.
                            workflowData.JobID = CInt(rs("ID"))
                            ' IIf evaluates both arguments, so the column is read either way; the
                            ' null check only picks which value is assigned.
                            workflowData.JobNo = IIf(IsDBNull(rs("Job_No")), "", rs("Job_No"))
                            workflowData.JobType = IIf(IsDBNull(rs("JobType")), "", rs("JobType"))
                            workflowData.JobTypeID = IIf(IsDBNull(rs("JobTypeID")), 0, rs("JobTYpeID"))
                            Dim jbEvent As Integer = If(IsDBNull(rs("JobEvent")), 0, rs("JobEvent"))
                            workflowData.Title = IIf(IsDBNull(rs("Title")), "", rs("Title"))
                            workflowData.StartNode = IIf(IsDBNull(rs("StartNodeID")), 0, rs("StartNodeID"))
                            workflowData.Suburb = IIf(IsDBNull(rs("Suburb")), "", rs("Suburb"))
                            ' A null ETA becomes 0.
                            workflowData.ETA = IIf(IsDBNull(rs("ETA")), 0, rs("ETA"))
                            ' A null received time falls back to the current local time, so
                            ' Creation is never left at the default date.
                            workflowData.Creation = If(IsDBNull(rs("JRCVD_DateTime")), Now, rs("JRCVD_DateTime"))
                            workflowData.MemberContact = IIf(IsDBNull(rs("MemberContact")), "", rs("MemberContact"))
                            ' Example: a stored 4 sets ETA_Warning, while 0, 1 or 8 are not
                            ' members, so JobEvent keeps the fresh object's default of 0.
                            If [Enum].IsDefined(GetType(JobEvents), jbEvent) Then workflowData.JobEvent = jbEvent
                            ' Set inside the loop, so any row at all makes the result True.
                            ret = True
                        Loop
                    End Using
                End Using
            End Using
            Return ret
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Serializable record for one workflow, with its own database methods. IsScriptedJob fills the
    ''' job-level fields such as JobNo, Suburb, ETA, MemberContact and Creation, while Load fills
    ''' the header fields such as Status and StartNode. Load and the save methods report failure by
    ''' returning a message string, and an empty string means success.
    ''' </summary>
    <Serializable()> Public Class Workflow
        Public JobTypeID As Integer
        Public JobType As String
        Public JobEvent As JobEvents
        Public JobID As Integer
        Public JobNo As String
        Public Title As String
        Public StartNode As Integer
        Public Suburb As String
        Public ETA As Integer
        Public MemberContact As String
        Public Creation As DateTime
        ''' <summary>
        ''' When True, Save runs a second procedure after the main update.
        ''' </summary>
        Public Status As Boolean

        Public ID As Integer   'Workflow Record ID
        ''' <summary>
        ''' Sent only by SaveNew; it stays 0 unless the caller sets it.
        ''' </summary>
        Public InsertedByID As Integer

        ''' <summary>
        ''' Leaves ID at 0, which is the state used before SaveNew and by IsScriptedJob.
        ''' </summary>
        Public Sub New()

        End Sub
        ''' <summary>
        ''' Sets ID only; Load must be called to fill the other fields.
        ''' </summary>
        Public Sub New(workflowId As Integer)
            ID = workflowId
        End Sub

        Public Function Load() As String
            Dim ret As String = ""
            Try
                Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using cmd As New SqlCommand("prSEL_DALDEFENScriptWorkflow", conn)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@ID", ID)
                        cmd.Connection.Open()
                        Using rs As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                            Do While rs.Read
                                JobTypeID = IIf(IsDBNull(rs("JobTypeID")), 0, rs("JobTypeID"))
                                ' JobType is taken from the Code column here, while IsScriptedJob
                                ' reads it from JobType.
                                JobType = IIf(IsDBNull(rs("Code")), "", rs("Code"))
                                Dim jbEvent As Integer = IIf(IsDBNull(rs("JobEvent")), 0, rs("JobEvent"))
                                ' A null status loads as False, so Save will not run the second
                                ' procedure for it.
                                Status = IIf(IsDBNull(rs("Status")), False, rs("Status"))
                                Title = IIf(IsDBNull(rs("Title")), "", rs("Title"))
                                StartNode = IIf(IsDBNull(rs("StartNodeID")), 0, rs("StartNodeID"))
                                ' An undefined event number leaves JobEvent at whatever it held
                                ' before, not reset to 0.
                                If [Enum].IsDefined(GetType(JobEvents), jbEvent) Then JobEvent = jbEvent
                            Loop
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                ret = "Error loading script workflow : " & ex.Message
            End Try
            Return ret
        End Function
        Public Function Save() As String
            Dim ret As String = ""
            Try
                Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using cmd As New SqlCommand("prUPD_DALDEFENScriptWorkflow", conn)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@ID", ID)
                        cmd.Parameters.AddWithValue("@JobType", JobTypeID)
                        cmd.Parameters.AddWithValue("@JobEvent", JobEvent)
                        cmd.Parameters.AddWithValue("@Title", Title)
                        cmd.Parameters.AddWithValue("@Status", Status)
                        cmd.Connection.Open()
                        cmd.ExecuteNonQuery()
                        ' Runs only when Status is True, after the main update has completed.
                        If Status Then
                            cmd.CommandText = "prUPD_DALDEFENScriptWorkflowStatus"
                            ' Clearing drops @Title and @Status so that only the three parameters
                            ' below are sent to the status procedure.
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@ID", ID)
                            cmd.Parameters.AddWithValue("@JobType", JobTypeID)
                            cmd.Parameters.AddWithValue("@JobEvent", JobEvent)
                            cmd.ExecuteNonQuery()
                        End If
                    End Using
                End Using
            Catch ex As Exception
                ret = "Error saving script : " & ex.Message
            End Try
            Return ret
        End Function
        ''' <summary>
        ''' Inserts a header from the current fields. No ID is sent or read back, so the object's ID
        ''' is unchanged after the insert.
        ''' </summary>
        Public Function SaveNew() As String
            Dim ret As String = ""
            Try
                Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using cmd As New SqlCommand("prINS_DALDEFENScriptWorkflow", conn)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@StartNodeID", StartNode)
                        cmd.Parameters.AddWithValue("@JobType", JobTypeID)
                        cmd.Parameters.AddWithValue("@JobEvent", JobEvent)
                        cmd.Parameters.AddWithValue("@Title", Title)
                        cmd.Parameters.AddWithValue("@Status", Status)
                        cmd.Parameters.AddWithValue("@InsertedBy", InsertedByID)
                        cmd.Connection.Open()
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
            Catch ex As Exception
                ret = "Error saving new script : " & ex.Message
            End Try
            Return ret
        End Function
        ''' <summary>
        ''' Sends only ID and StartNode; other field changes on the object are not saved by this
        ''' call.
        ''' </summary>
        Public Function SaveStartNode() As String
            Dim ret As String = ""
            Try
                Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using cmd As New SqlCommand("prUPD_DALDEFENScriptWorkflowStartNode", conn)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@ID", ID)
                        cmd.Parameters.AddWithValue("@StartNodeID", StartNode)
                        cmd.Connection.Open()
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
            Catch ex As Exception
                ret = "Error updating the script starting step : " & ex.Message
            End Try
            Return ret
        End Function
    End Class



    ''' <summary>
    ''' Serializable step node. LeftID and RightID are child node IDs, and the remaining fields
    ''' belong to the node's data record. Save and SaveNew write the optional texts only when their
    ''' matching Is flag is set and send null otherwise.
    ''' </summary>
    <Serializable()> Public Class WorkflowStep
        Public ID As Integer        'ID is the nodeID parent record in tblEHASCriptWorkflowNode
        ''' <summary>
        ''' 0 means no child: Load maps a null LeftID or RightID to 0, and UpdateNodeIDs maps 0 back
        ''' to null.
        ''' </summary>
        Public LeftID As Integer
        Public RightID As Integer
        Public Title As String
        Public Text As String
        Public IsDecision As Boolean
        ''' <summary>
        ''' Only saved when IsDecision is True, together with DecisonRightText.
        ''' </summary>
        Public DecisionLeftText As String
        Public DecisonRightText As String
        Public IsQuestion As Boolean
        Public Question As String
        Public IsFormatVariable As Boolean
        ''' <summary>
        ''' Only saved when IsFormatVariable is True; otherwise the stored value is cleared to null.
        ''' </summary>
        Public FormatVariable As FormatVariables
        Public IsDescription As Boolean
        Public ContinueOnComplete As Boolean

        Public Sub New(stepID As Integer)
            ID = stepID
        End Sub
        ''' <summary>
        ''' ID 0 marks a step with no node yet; SaveNew returns the new node ID rather than setting
        ''' this field.
        ''' </summary>
        Public Sub New()
            ID = 0
        End Sub

        ''' <summary>
        ''' Reads the node and its data by node ID, replacing nulls with 0, "" or False. When no row
        ''' matches, the fields keep their previous values. Errors are rethrown, unlike Save, which
        ''' returns a message.
        ''' </summary>
        Public Sub Load()
            Try
                Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using cmd As New SqlCommand("prSEL_DALDEFENWorkflowNodeByID", conn)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@NodeID", ID)
                        cmd.Connection.Open()
                        Using rs As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                            Do While rs.Read
                                LeftID = IIf(IsDBNull(rs("LeftID")), 0, rs("LeftID"))
                                RightID = IIf(IsDBNull(rs("RightID")), 0, rs("RightID"))
                                Title = IIf(IsDBNull(rs("NodeTitle")), "", rs("NodeTitle"))
                                Text = IIf(IsDBNull(rs("Text")), "", rs("Text"))
                                IsDecision = IIf(IsDBNull(rs("IsDecision")), False, rs("IsDecision"))
                                DecisionLeftText = IIf(IsDBNull(rs("DecisionLeftText")), "", rs("DecisionLeftText"))
                                DecisonRightText = IIf(IsDBNull(rs("DecisionRightText")), "", rs("DecisionRightText"))
                                IsQuestion = IIf(IsDBNull(rs("IsQuestion")), False, rs("IsQuestion"))
                                Question = IIf(IsDBNull(rs("Question")), "", rs("Question"))
                                IsFormatVariable = IIf(IsDBNull(rs("IsFormatVariable")), False, rs("IsFormatVariable"))
                                ' Read as an integer first so it can be checked against the enum
                                ' before it is assigned.
                                Dim fmtVar As Integer = IIf(IsDBNull(rs("FormatVariable")), 0, rs("FormatVariable"))
                                IsDescription = IIf(IsDBNull(rs("IsDescription")), False, rs("IsDescription"))
                                ContinueOnComplete = IIf(IsDBNull(rs("ContinueOnComplete")), False, rs("ContinueOnComplete"))
                                ' Example: a stored 2 sets ETA, while a null, read as 0, is not a
                                ' member, so FormatVariable keeps its prior value.
                                If [Enum].IsDefined(GetType(FormatVariables), fmtVar) Then FormatVariable = fmtVar
                            Loop
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        Public Function Save() As String
            Dim ret As String = ""
            Dim nodeDataID As Integer = 0
            Try
                Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    ' CommandBehavior.CloseConnection closes the shared connection when this
                    ' reader is disposed, which is why the update below opens it again.
                    Using cmd As New SqlCommand("prSEL_DALDEFENWorkflowNodeByID", conn)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@NodeID", ID)
                        cmd.Connection.Open()
                        Using rs As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                            Do While rs.Read
                                nodeDataID = IIf(IsDBNull(rs("NodeDataID")), 0, rs("NodeDataID"))
                            Loop
                        End Using
                    End Using
                    '*** Update the data for this step
                    Using cmd As New SqlCommand("prUPD_DALDEFENWorkflowNodeData", conn)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@ID", nodeDataID)
                        cmd.Parameters.AddWithValue("@IsDecision", IsDecision)
                        cmd.Parameters.AddWithValue("@IsDescription", IsDescription)
                        cmd.Parameters.AddWithValue("@IsQuestion", IsQuestion)
                        cmd.Parameters.AddWithValue("@IsFormatVariable", IsFormatVariable)
                        cmd.Parameters.AddWithValue("@IsContinue", ContinueOnComplete)
                        cmd.Parameters.AddWithValue("@Text", Text)
                        cmd.Parameters.AddWithValue("@Title", Title)
                        ' Clearing IsDecision before saving sends null for both texts, which wipes
                        ' any stored texts.
                        If IsDecision Then
                            cmd.Parameters.AddWithValue("@LeftText", DecisionLeftText)
                            cmd.Parameters.AddWithValue("@RightText", DecisonRightText)
                        Else
                            cmd.Parameters.AddWithValue("@LeftText", DBNull.Value)
                            cmd.Parameters.AddWithValue("@RightText", DBNull.Value)
                        End If
                        If IsFormatVariable Then
                            cmd.Parameters.AddWithValue("@FormatVariable", CInt(FormatVariable))
                        Else
                            cmd.Parameters.AddWithValue("@FormatVariable", DBNull.Value)
                        End If
                        If IsQuestion Then
                            cmd.Parameters.AddWithValue("@Question", Question)
                        Else
                            cmd.Parameters.AddWithValue("@Question", DBNull.Value)
                        End If
                        ' Needed because the reader above closed the connection.
                        cmd.Connection.Open()
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
            Catch ex As Exception
                ret = "Error updating script step : " & ex.Message
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' Inserts a data record, reads its new ID from an output parameter, then inserts a node
        ''' pointing at it with no children and returns the node ID. It returns 0 when the data ID
        ''' comes back 0 or null, because the node insert is then skipped. The object's ID field is
        ''' not updated, and errors are rethrown.
        ''' </summary>
        Public Function SaveNew(insertedByID As Integer) As Integer
            Dim workflowNodeDataID As Integer = 0
            Dim workflowNodeID As Integer = 0
            Try
                Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using cmd As New SqlCommand("prINS_DALDEFENWorkflowNodeData", conn)
                        '*** Insert a new node data record
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@IsDecision", IsDecision)
                        cmd.Parameters.AddWithValue("@IsDescription", IsDescription)
                        cmd.Parameters.AddWithValue("@IsQuestion", IsQuestion)
                        cmd.Parameters.AddWithValue("@IsFormatVariable", IsFormatVariable)
                        cmd.Parameters.AddWithValue("@IsContinue", ContinueOnComplete)
                        cmd.Parameters.AddWithValue("@Text", Text)
                        cmd.Parameters.AddWithValue("@Title", Title)
                        If IsDecision Then
                            cmd.Parameters.AddWithValue("@LeftText", DecisionLeftText)
                            cmd.Parameters.AddWithValue("@RightText", DecisonRightText)
                        Else
                            cmd.Parameters.AddWithValue("@LeftText", DBNull.Value)
                            cmd.Parameters.AddWithValue("@RightText", DBNull.Value)
                        End If
                        If IsFormatVariable Then
                            cmd.Parameters.AddWithValue("@FormatVariable", CInt(FormatVariable))
                        Else
                            cmd.Parameters.AddWithValue("@FormatVariable", DBNull.Value)
                        End If
                        If IsQuestion Then
                            cmd.Parameters.AddWithValue("@Question", Question)
                        Else
                            cmd.Parameters.AddWithValue("@Question", DBNull.Value)
                        End If
                        ' New data records are always inserted with status True.
                        cmd.Parameters.AddWithValue("@Status", True)
                        cmd.Parameters.AddWithValue("@InsertedBy", insertedByID)
                        ' An output parameter is only populated after ExecuteNonQuery returns, so
                        ' it is read below, after the call.
                        Dim newDataIDParam As New SqlParameter("@NewDataID", SqlDbType.Int)
                        newDataIDParam.Direction = ParameterDirection.Output
                        cmd.Parameters.Add(newDataIDParam)
                        cmd.Connection.Open()
                        cmd.ExecuteNonQuery()
                        Dim newDataID As Object = newDataIDParam.Value
                        ' Example: if the procedure leaves @NewDataID null, this becomes 0, the
                        ' node insert is skipped and the method returns 0.
                        workflowNodeDataID = IIf(IsDBNull(newDataID), 0, newDataID)
                        If workflowNodeDataID <> 0 Then
                            '*** Create a new node on the workflow
                            cmd.Parameters.Clear()
                            cmd.CommandText = "prINS_DALDEFENWorkflowNode"
                            cmd.Parameters.AddWithValue("@NodeDataID", workflowNodeDataID)
                            ' The new node starts unlinked; UpdateNodeIDs sets its children
                            ' afterwards.
                            cmd.Parameters.AddWithValue("@LeftID", DBNull.Value)
                            cmd.Parameters.AddWithValue("@RightID", DBNull.Value)
                            cmd.Parameters.AddWithValue("@InsertedBy", insertedByID)
                            cmd.Parameters.AddWithValue("@Status", True)
                            Dim newNodeIDParam As New SqlParameter("@NewNodeID", SqlDbType.Int)
                            newNodeIDParam.Direction = ParameterDirection.Output
                            cmd.Parameters.Add(newNodeIDParam)
                            cmd.ExecuteNonQuery()
                            Dim newNodeID As Object = newNodeIDParam.Value
                            workflowNodeID = IIf(IsDBNull(newNodeID), 0, newNodeID)
                        End If
                    End Using
                End Using
            Catch ex As Exception
                Throw ex
            End Try
            Return workflowNodeID
        End Function

        ''' <summary>
        ''' Deletes this node and its descendants, except for branches the parent procedure flags
        ''' for keeping. The steps are: list all descendants with their data IDs; ask, for each one
        ''' other than this node, whether the procedure reports a positive count and, if so, treat
        ''' it as a kept root; remove each kept root and its own descendants from the list; then
        ''' send what remains to the delete procedure. Example: if node 10 lists 10, 11, 12 and 13,
        ''' 12 gets a positive reply, and 12's descendants are 12 and 13, then only 10 and 11 are
        ''' deleted. Errors are returned as a message.
        ''' </summary>
        Public Function Delete() As String
            Dim ret As String = ""

            Try
                '*** Creates a table for the child records
                Dim orphansTable As DataTable = Functions.CreateForeignKeyList()
                '*** First fill the DataTable with the records to be deleted
                Using conn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
                    Using cmd As New SqlCommand("prSEL_DALDEFENWorkflowNodeDescendantsByID", conn)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@ID", ID)
                        cmd.Connection.Open()
                        Using rs As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                            Do While rs.Read()
                                '*** Add all the selected records to the child record list
                                Dim dRow As DataRow = orphansTable.NewRow
                                dRow("ID") = rs("ID")
                                dRow("ForeignID") = IIf(IsDBNull(rs("NodeDataID")), 0, rs("NodeDataID"))   'Only record the data so it can be deleted later
                                orphansTable.Rows.Add(dRow)
                            Loop
                        End Using
                    End Using
                    '*** Need to now get the root parents of the selection set
                    Dim parentsList As New List(Of DataRow)
                    Using cmd As New SqlClient.SqlCommand("prSEL_DALDEFENWorkflowNodeParentByID", conn)
                        cmd.CommandType = CommandType.StoredProcedure
                        ' The whole descendant list goes over as a table-valued parameter, using
                        ' the ID and ForeignID columns filled above.
                        cmd.Parameters.Add("@OrphanList", SqlDbType.Structured)
                        cmd.Parameters("@OrphanList").Value = orphansTable
                        ' Added once without a value; each pass of the loop below sets it before
                        ' executing.
                        cmd.Parameters.Add("@ID", SqlDbType.Int)
                        cmd.Connection.Open()
                        '*** Need to iterate the list and if a row is not the current id then check if parents are grayed out, if so add it but we still need to remove all relations not parent grey areas.
                        For Each orphan As DataRow In orphansTable.Rows
                            ' This node itself is never tested, so it is not treated as a kept
                            ' root.
                            If orphan("ID") <> ID Then
                                cmd.Parameters("@ID").Value = orphan("ID")
                                Dim reply As Integer = cmd.ExecuteScalar
                                ' A reply of zero or less leaves the row in the delete set.
                                If reply > 0 Then parentsList.Add(orphan)
                            End If
                        Next
                        ' Closed explicitly because the next block opens the same connection
                        ' again.
                        cmd.Connection.Close()
                    End Using
                    '*** Now mark all children and need to keep the keys for restructuring the workflow
                    Dim keptRows As New List(Of DataRow)
                    Using cmd As New SqlClient.SqlCommand("prSEL_DALDEFENWorkflowNodeDescendantsByID", conn)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.Add("@ID", SqlDbType.Int)
                        ' Readers here don't use CloseConnection, so the connection stays open for
                        ' every kept root in the loop.
                        cmd.Connection.Open()
                        '*** Need to ensure we clear the children from the parent DNTable
                        For Each idRow As DataRow In parentsList
                            ' Kept roots are looked up one at a time, each with its own descendant
                            ' query.
                            cmd.Parameters("@ID").Value = idRow("ID")
                            Using rs As SqlClient.SqlDataReader = cmd.ExecuteReader()
                                '*** Need to track the records we need to delete from the main table
                                orphansTable.Rows.Remove(idRow)
                                Do While rs.Read
                                    ' The ID is joined into the filter text and matches rows still
                                    ' in the delete list.
                                    Dim descendentsArray As DataRow() = orphansTable.Select("ID = " & rs("ID"))
                                    '*** Mark each for deletion, leave the ones that have been deleted before
                                    For Each row As DataRow In descendentsArray
                                        If row.RowState <> DataRowState.Deleted Then keptRows.Add(row)
                                    Next
                                Loop
                            End Using
                        Next
                        cmd.Connection.Close()
                        ' Turns the remaining added rows into unchanged rows before the kept rows
                        ' are removed.
                        orphansTable.AcceptChanges()
                    End Using
                    '*** Get rid of the data rows we are keeping 
                    For Each idRow As DataRow In keptRows
                        ' A row kept twice, or a kept parent already removed above, is detached.
                        If idRow.RowState <> DataRowState.Detached Then orphansTable.Rows.Remove(idRow)
                    Next
                    ' Leaves only the rows to delete, with their data IDs in ForeignID, for the
                    ' delete procedure.
                    orphansTable.AcceptChanges()
                    '*** Just delete the rest
                    Using cmd As New SqlCommand("prDEL_DALDEFENWorkflowNode", conn)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.Add("@NodeList", SqlDbType.Structured)
                        cmd.Parameters("@NodeList").Value = orphansTable
                        cmd.Connection.Open()
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
                ' Reached only when every call succeeded; the object then no longer refers to a
                ' node. On an error, ID keeps its value.
                ID = 0

            Catch ex As Exception
                ret = "Error deleting script steps : " & ex.Message
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' Writes both child links of a node every time, so passing 0 for a side clears that link
        ''' to null. To change one side only, the caller must pass the current value of the other
        ''' side. The id comes in as a string and is passed unchanged. Errors are returned as a
        ''' message.
        ''' </summary>
        Public Shared Function UpdateNodeIDs(id As String, leftID As Integer, rightID As Integer) As String
            Dim ret As String = ""
            Try
                Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using cmd As New SqlCommand("prUPD_DALDEFENWorkflowNode", conn)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@ID", id)
                        If leftID = 0 Then
                            cmd.Parameters.AddWithValue("@LeftID", DBNull.Value)
                        Else
                            cmd.Parameters.AddWithValue("@LeftID", leftID)
                        End If
                        If rightID = 0 Then
                            cmd.Parameters.AddWithValue("@RightID", DBNull.Value)
                        Else
                            cmd.Parameters.AddWithValue("@RightID", rightID)
                        End If
                        cmd.Connection.Open()
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
            Catch ex As Exception
                ret = "Error updating step relationships : " & ex.Message
            End Try
            Return ret
        End Function
        ''' <summary>
        ''' Returns False when the procedure returns any row for this parent and child pair, and
        ''' True when it returns none. Errors are rethrown to the caller.
        ''' </summary>
        Public Shared Function CheckOrphan(parentID As Integer, RightID As Integer) As Boolean
            Dim notOrphan As Boolean = True
            Try
                Using conn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
                    Using cmd As New SqlCommand("prSEL_DALDEFENWorkflowNodeByParentID", conn)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@ParentID", parentID)
                        cmd.Parameters.AddWithValue("@ChildID", RightID)
                        cmd.Connection.Open()
                        Using rs As SqlClient.SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                            Do While rs.Read
                                '*** Identified as orphan, no extra SQL reader if found
                                notOrphan = False
                            Loop
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                notOrphan = False
                Throw ex
            End Try
            Return notOrphan
        End Function
    End Class

    ''' <summary>
    ''' Pairs a step with its parent node ID, a description and two flags; it has no behaviour of
    ''' its own.
    ''' </summary>
    <Serializable()> Public Class StepAction
        Public ParentID As Integer

        Public wfStep As WorkflowStep
        Public Description As String
        Public LeftVal As Boolean
        Public RightVal As Boolean

        Public Sub New(workflowStep As WorkflowStep, parentID As Integer)
            Me.ParentID = parentID
            wfStep = workflowStep
        End Sub

    End Class
    ''' <summary>
    ''' Event data that carries the job ID as a string, the continue flag and the job event.
    ''' </summary>
    Public Class UserScriptCompletedEventArgs
        Inherits EventArgs

        Public JobID As String
        Public ContinueOnComplete As Boolean
        Public JobEvent As JobEvents

        ''' <summary>
        ''' continueProcess is stored as ContinueOnComplete.
        ''' </summary>
        Sub New(jobID As String, continueProcess As Boolean, jobEvent As JobEvents)
            Me.JobID = jobID
            Me.ContinueOnComplete = continueProcess
            Me.JobEvent = jobEvent
        End Sub
    End Class
    ''' <summary>
    ''' Navigation counter for a script tree. Load caches the tree level of every node under RootID,
    ''' and SetCurrentStep and RefineMax look nodes up in that cache, so Load must run first.
    ''' GetNavText formats the counters, and CreatingNewStep bumps them locally without a reload.
    ''' </summary>
    <Serializable()> Public Class NavHelper
        ''' <summary>
        ''' Set only by CreatingNewStep and cleared by SetCurrentStep; it adds a trailing "*" to the
        ''' text.
        ''' </summary>
        Private isNew As Boolean
        Private ID As Integer
        Private nodeStep As Integer
        Private max As Integer
        ''' <summary>
        ''' Deepest level reachable down the current branch; it is shown only while IsRefined is
        ''' True.
        ''' </summary>
        Public BranchMax As Integer
        Public IsRefined As Boolean
        ''' <summary>
        ''' Load resets this to False, and RefineMax does too when the branch depth equals MaxStep.
        ''' </summary>
        Public ShouldRefine As Boolean
        ''' <summary>
        ''' One record per node returned by the tree-level procedure for the root.
        ''' </summary>
        Public Tree As List(Of NavRecord)

        ''' <summary>
        ''' Load queries from this node and sets the current step to it.
        ''' </summary>
        Public Property RootID As Integer
            Get
                Return ID
            End Get
            Set(value As Integer)
                ID = value
            End Set
        End Property

        Public Property CurrentStep As Integer
            Get
                Return nodeStep
            End Get
            Set(value As Integer)
                nodeStep = value
            End Set
        End Property
        Public Property MaxStep As Integer
            Get
                Return max
            End Get
            Set(value As Integer)
                max = value
            End Set
        End Property
        ''' <summary>
        ''' The tree starts empty, so the counters mean nothing until Load runs.
        ''' </summary>
        Public Sub New(rootID As Integer)
            Me.RootID = rootID
            Me.isNew = False
            Me.Tree = New List(Of NavRecord)
            Me.IsRefined = False
        End Sub

        ''' <summary>
        ''' Example: with CurrentStep 3, BranchMax 5 and MaxStep 8, the refined text after a new
        ''' step is "Step 3 of 5(8)*" and the unrefined text is "Step 3 of 8".
        ''' </summary>
        Public Function GetNavText() As String
            Dim ret As String = ""
            If isNew Then ret = "*"
            If IsRefined Then
                Return String.Format("Step {0} of {1}({2})", CurrentStep, BranchMax, MaxStep) & ret
            Else
                Return String.Format("Step {0} of {1}", CurrentStep, MaxStep) & ret
            End If
        End Function

        ''' <summary>
        ''' Refills the cache from the procedure, resets the refine flags and points the current
        ''' step at the root. If the procedure returns no rows, the lookup in SetCurrentStep finds
        ''' no record and the resulting error comes back as the message.
        ''' </summary>
        Public Function Load() As String
            '*** Loads the data used as a navigation aid in the script model
            '*** Need to set the max
            Dim ret As String = ""
            Try
                Tree.Clear()
                Using conn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
                    Using cmd As New SqlCommand("prSEL_DALDEFENWorkflowNodeTreeLevel", conn)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@ID", RootID)
                        cmd.Connection.Open()
                        Using rs As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                            Do While rs.Read
                                Dim navRecord As New NavRecord
                                navRecord.ID = rs("ID")
                                navRecord.TreeLevel = rs("TreeLevel")
                                Tree.Add(navRecord)
                            Loop
                        End Using
                    End Using
                End Using
                '*** No need to refine max if loaded by default
                ShouldRefine = False
                IsRefined = False
                ' Passes the backing field, which holds the same value as RootID.
                SetCurrentStep(ID)
            Catch ex As Exception
                ret = "Error loading the navigation helper : " & ex.Message
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' Sets the current step to the node's cached level and the maximum to the deepest cached
        ''' level, then clears the new-step and refined flags. A node missing from the cache gives
        ''' Nothing from FirstOrDefault, and the exception is rethrown.
        ''' </summary>
        Public Sub SetCurrentStep(nodeID As Integer)
            Try
                CurrentStep = Tree.FirstOrDefault(Function(x As NavRecord) x.ID = nodeID).TreeLevel
                MaxStep = Tree.Max(Function(t As NavRecord) t.TreeLevel)
                isNew = False
                IsRefined = False
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Queries the subtree under nodeID and treats its levels as relative to that node, which
        ''' counts as level 1. It combines that depth with the node's cached level to get the
        ''' deepest step on this branch. Errors, including a node missing from the cache or an empty
        ''' subtree, are returned as a message.
        ''' </summary>
        Public Function RefineMax(nodeID As Integer) As String
            Dim ret As String = ""
            Try
                '*** Refining the max is only possible if down branch traversal occurs
                Dim currentLevel As Integer = Tree.FirstOrDefault(Function(x As NavRecord) x.ID = nodeID).TreeLevel
                Dim tempTable As New List(Of NavRecord)
                Using conn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
                    Using cmd As New SqlCommand("prSEL_DALDEFENWorkflowNodeTreeLevel", conn)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@ID", nodeID)
                        cmd.Connection.Open()
                        Using rs As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                            Do While rs.Read
                                Dim navRecord As New NavRecord
                                navRecord.ID = rs("ID")
                                navRecord.TreeLevel = rs("TreeLevel")
                                tempTable.Add(navRecord)
                            Loop
                        End Using
                    End Using
                End Using
                ' Max throws on an empty list, so a subtree with no rows ends in the message path.
                Dim nodeMax As Integer = tempTable.Max(Function(t As NavRecord) t.TreeLevel)
                BranchMax = currentLevel + nodeMax - 1  'i.e, currentLevel =6, nodeMax = 3 (relative) then branch max = 8
                ' Example: with MaxStep 8 and BranchMax 8 the branch reaches the overall deepest
                ' level, so the plain text is shown and both flags are cleared.
                If BranchMax = MaxStep Then
                    IsRefined = False
                    ShouldRefine = False
                Else
                    ' ShouldRefine is left as it was in this case.
                    IsRefined = True
                End If
            Catch ex As Exception
                ret = "Error refining the maximum branch depth : " & ex.Message
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' Adjusts the counters for a step being added without reloading. Example: "Step 3 of 5(8)"
        ''' becomes "Step 4 of 6(9)*". The next SetCurrentStep or Load recomputes the values from
        ''' the cache and drops the "*".
        ''' </summary>
        Public Sub CreatingNewStep()
            CurrentStep += 1
            MaxStep += 1
            isNew = True
            If IsRefined Then
                BranchMax += 1
            End If
        End Sub

        ''' <summary>
        ''' One node's ID and its depth under the queried root, with the root at level 1 as assumed
        ''' by RefineMax.
        ''' </summary>
        <Serializable()> Public Class NavRecord
            Public ID As Integer
            Public TreeLevel As Integer
        End Class

    End Class

    ''' <summary>
    ''' The values start at 2, so 0 and 1 are not members; the IsDefined checks keep database values
    ''' outside 2 to 7 out of JobEvent fields.
    ''' </summary>
    Public Enum JobEvents As Integer
        Dispatch = 2
        Allocate = 3
        ETA_Warning = 4
        Arrive = 5
        Complete = 6
        ETA_Update = 7
    End Enum

    ''' <summary>
    ''' 0 is not a member, so a null format variable read as 0 is never assigned.
    ''' </summary>
    Public Enum FormatVariables As Integer
        Suburb = 1
        ETA = 2
        Member_Contact_Details = 3
    End Enum


End Class
End Namespace
