' Answers questions about jobs linked to a given job. RelatedJobsList returns the reallocation
' rows for a job as a DataTable. RelatedJobs runs one stored procedure that returns sibling rows
' through a reader and the parent count, parent ID and parent job number through output
' parameters. DoIHaveAParent and CanParentComplete call Load the first time either is used and
' reuse the cached result after that. The output parameters are read only after the reader is
' disposed, because SqlClient fills them only once the results are consumed.
Imports EasyServiceBusiness.JobListCore
Imports EasyBuildFinanceBusiness

Namespace JobData
Public Class RelatedJobsList
    ''' <summary>
    ''' jobList is always replaced with the first result table; the return value only reports
    ''' whether that table has rows.
    ''' </summary>
    Public Shared Function GetJobReallocationDT(jobID As Integer, ByRef jobList As DataTable) As Boolean
        Dim ds As New DataSet
        Using cn As New SqlClient.SqlConnection(EasyServiceConn),
              cmd As New SqlClient.SqlCommand("prSEL_DALDEFENJobViewByReallocation", cn)

            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.AddWithValue("@JobID", jobID)

            cmd.Connection.Open()

            Using da As New SqlClient.SqlDataAdapter(cmd)
                da.Fill(ds)
            End Using
        End Using

        jobList = ds.Tables(0)

        If jobList.Rows.Count > 0 Then Return True Else Return False
    End Function
End Class

Public Class RelatedJobs
    Private mID As Integer
    ''' <summary>
    ''' Set only at the end of a successful Load. An exception during Load leaves it False, so the
    ''' next query retries.
    ''' </summary>
    Private mLoaded As Boolean
    Private mParentJobID As Integer
    Private mParentJobNo As String
    ''' <summary>
    ''' A count above 0 means the job has a parent.
    ''' </summary>
    Private mParentCount As Integer
    Private mRelationshipType As Enums.JobRelationshipTypes
    Private mSiblings As List(Of SiblingJob)

    Public ReadOnly Property ID As Integer
        Get
            Return mID
        End Get
    End Property

    Public ReadOnly Property ParentJobID As Integer
        Get
            Return mParentJobID
        End Get
    End Property

    Public ReadOnly Property ParentJobNo As String
        Get
            Return mParentJobNo
        End Get
    End Property

    ''' <summary>
    ''' Changing this after a load does not clear the cached result; call Load again for the new
    ''' type to take effect.
    ''' </summary>
    Public Property RelationshipType As Enums.JobRelationshipTypes
        Get
            Return mRelationshipType
        End Get
        Set(value As Enums.JobRelationshipTypes)
            mRelationshipType = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the same list instance each time, which Load clears and refills. Reading it does not
    ''' trigger Load, so it is empty until a load has run.
    ''' </summary>
    Public ReadOnly Property SiblingJobs As List(Of SiblingJob)
        Get
            Return mSiblings
        End Get
    End Property

    Public Sub New(jobID As Integer, relationship As Enums.JobRelationshipTypes)
        mID = jobID

        mRelationshipType = relationship

        mSiblings = New List(Of SiblingJob)

        mLoaded = False

    End Sub

#Region "Methods"
    Public Sub Load()
        ' Clearing first keeps repeated loads from duplicating siblings.
        mSiblings.Clear()

        Using cn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn),
              cmd As New SqlClient.SqlCommand("prSEL_DALDEFENRelatedJobsByCountParent", cn)

            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@JobID", mID)
            cmd.Parameters.AddWithValue("@RelationshipTypeID", CInt(mRelationshipType))
            Dim paramCount As New SqlClient.SqlParameter("@Count", SqlDbType.Int)
            paramCount.Direction = ParameterDirection.Output
            cmd.Parameters.Add(paramCount)
            Dim paramParentJobID As New SqlClient.SqlParameter("@ParentJobID", SqlDbType.Int)
            paramParentJobID.Direction = ParameterDirection.Output
            cmd.Parameters.Add(paramParentJobID)
            Dim paramParentJobNo As New SqlClient.SqlParameter("@ParentJobNo", SqlDbType.VarChar, 20)
            paramParentJobNo.Direction = ParameterDirection.Output
            cmd.Parameters.Add(paramParentJobNo)

            cmd.Connection.Open()

            ' CloseConnection closes the connection as soon as the reader is disposed, before the
            ' output parameters are read.
            Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)

                Dim newJob As SiblingJob

                While reader.Read()
                    newJob = New SiblingJob

                    ' NULL columns map to 0 or an empty string instead of DBNull.
                    newJob.ID = IIf(IsDBNull(reader.Item("ID")), 0, reader.Item("ID"))
                    newJob.Status = IIf(IsDBNull(reader.Item("Status")), 0, reader.Item("Status"))
                    newJob.JobNo = IIf(IsDBNull(reader.Item("Job_No")), String.Empty, reader.Item("Job_No"))

                    mSiblings.Add(newJob)
                End While

            End Using

            ' Output values are read here, after the reader block ends, because they are not
            ' populated until then.
            mParentCount = paramCount.Value
            mParentJobID = paramParentJobID.Value
            mParentJobNo = paramParentJobNo.Value

        End Using
        mLoaded = True

    End Sub

    Public Function DoIHaveAParent() As Boolean

        If Not mLoaded Then Load()

        If mParentCount > 0 Then Return True Else Return False

    End Function

    Public Function CanParentComplete() As Boolean

        If Not mLoaded Then Load()

        ' A list with a single entry is taken to hold only this job, so there is nothing that can
        ' block completion.
        If mSiblings.Count = 1 Then Return True

        Dim hasSiblingWIP As Boolean = False

        ' The job itself, where the ID equals mID, is skipped. For example, with siblings 10 (this
        ' job, WIP) and 11 (WIP) the result is False; if 11 is not WIP, it is True. An empty list
        ' also gives True.
        For Each sibling As SiblingJob In mSiblings
            If sibling.ID <> mID Then
                If sibling.Status = Enums.JobStatus.WIP Then
                    hasSiblingWIP = True
                    Exit For
                End If
            End If
        Next

        If hasSiblingWIP Then Return False Else Return True

    End Function
#End Region

    Public Class SiblingJob
        Private mID As Integer
        Private mStatus As Enums.JobStatus
        Private mJobNo As String

        Public Property ID As Integer
            Get
                Return mID
            End Get
            Set(value As Integer)
                mID = value
            End Set
        End Property

        Public Property Status As Enums.JobStatus
            Get
                Return mStatus
            End Get
            Set(value As Enums.JobStatus)
                mStatus = value
            End Set
        End Property

        Public Property JobNo As String
            Get
                Return mJobNo
            End Get
            Set(value As String)
                mJobNo = value
            End Set
        End Property

        ''' <summary>
        ''' The Integer status is converted implicitly to JobStatus.
        ''' </summary>
        Public Sub New(ByVal jobID As Integer, ByVal jobStatus As Integer, ByVal jobCode As String)
            mID = jobID
            mStatus = jobStatus
            mJobNo = jobCode
        End Sub

        ''' <summary>
        ''' Used by Load, which then fills the fields through the properties.
        ''' </summary>
        Public Sub New()

        End Sub
    End Class
End Class
End Namespace
