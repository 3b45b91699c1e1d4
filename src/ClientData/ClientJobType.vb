' Holds the job types a client may use for a given company, loaded as a list from
' prSEL_ClientCompanyJobType. Each public check reloads the list through the private Load and then
' searches it in memory, so every call makes its own database round trip and nothing is cached
' between calls.
Imports System.Data.SqlClient

Namespace ClientData
    Public Class ClientJobType
#Region "Proprties"
        Private mID As Integer
        Public Property ID() As Integer
            Get
                Return mID
            End Get
            Set(ByVal value As Integer)
                mID = value
            End Set
        End Property

        ''' <summary>
        ''' Backs ClientCompanyID despite its name; Load fills it from the ClientCompanyID column.
        ''' </summary>
        Private mClientID As Integer
        Public Property ClientCompanyID() As Integer
            Get
                Return mClientID
            End Get
            Set(ByVal value As Integer)
                mClientID = value
            End Set
        End Property

        ''' <summary>
        ''' Backs JALVIRENCompanyID, filled from the CompanyID column of the procedure's rows.
        ''' </summary>
        Private mCompanyID As Integer
        Public Property JALVIRENCompanyID() As Integer
            Get
                Return mCompanyID
            End Get
            Set(ByVal value As Integer)
                mCompanyID = value
            End Set
        End Property

        Private mJobType As Integer
        Public Property JobTypeID() As Integer
            Get
                Return mJobType
            End Get
            Set(ByVal value As Integer)
                mJobType = value
            End Set
        End Property

        Private mJobTypeGroup As Integer
        Public Property JobTypeGroupID() As Integer
            Get
                Return mJobTypeGroup
            End Get
            Set(ByVal value As Integer)
                mJobTypeGroup = value
            End Set
        End Property
#End Region


#Region "Business Logic"
        ''' <summary>
        ''' Builds one ClientJobType per returned row; an empty result gives an empty list rather
        ''' than Nothing, which the Find calls in the public methods rely on.
        ''' </summary>
        Private Shared Function Load(ByVal clientID As Integer, ByVal companyID As Integer) As List(Of ClientJobType)
            Dim tmpList As New List(Of ClientJobType)

            Using myConn As New SqlConnection(DatabaseCore.EasyServiceConn)

                Using myCmd As New SqlCommand("prSEL_ClientCompanyJobType", myConn)

                    myCmd.CommandType = CommandType.StoredProcedure

                    myCmd.Connection.Open()

                    ' The parameters are added after Open, which works because the command is not
                    ' run until ExecuteReader.
                    myCmd.Parameters.AddWithValue("@ClientID", clientID)
                    myCmd.Parameters.AddWithValue("@CompanyID", companyID)

                    Using tmpReader As SqlDataReader = myCmd.ExecuteReader(CommandBehavior.CloseConnection)

                        While tmpReader.Read
                            Dim tmpClientJobType As New ClientJobType

                            ' IIf evaluates both branches and returns Object; a null column
                            ' becomes 0, and the Object is converted implicitly to the Integer
                            ' property.
                            tmpClientJobType.ID = IIf(IsDBNull(tmpReader("ID")), 0, tmpReader("ID"))
                            tmpClientJobType.ClientCompanyID = IIf(IsDBNull(tmpReader("ClientCompanyID")), 0, tmpReader("ClientCompanyID"))
                            tmpClientJobType.JALVIRENCompanyID = IIf(IsDBNull(tmpReader("CompanyID")), 0, tmpReader("CompanyID"))
                            tmpClientJobType.JobTypeID = IIf(IsDBNull(tmpReader("JobTypeID")), 0, tmpReader("JobTypeID"))
                            tmpClientJobType.JobTypeGroupID = IIf(IsDBNull(tmpReader("JobTypeGroupID")), 0, tmpReader("JobTypeGroupID"))

                            tmpList.Add(tmpClientJobType)
                        End While

                    End Using

                End Using


            End Using

            Return tmpList

        End Function

        ''' <summary>
        ''' True when at least one loaded row has the given JobTypeID; duplicate rows for the same
        ''' job type still give True, and an empty list gives False.
        ''' </summary>
        Public Shared Function DoesClientOperateJobType(ByVal clientID As Integer, ByVal companyID As Integer, ByVal jobTypeID As Integer) As Boolean
            Dim tmpClientJobTypeList As List(Of ClientJobType) = Load(clientID, companyID)

            Dim matchingJobType As ClientJobType

            ' determine whether client can use specific job type
            matchingJobType = tmpClientJobTypeList.Find(Function(jt) jt.JobTypeID = jobTypeID)
            If matchingJobType Is Nothing Then
                Return False
            Else
                Return True
            End If

        End Function

        ''' <summary>
        ''' Resolves a job type group to a single job type: only when exactly one row has that group
        ''' does it return that row's JobTypeID.
        ''' </summary>
        Public Shared Function GetClientJobTypeByJobTypeGroup(ByVal clientID As Integer, _
                                              ByVal companyID As Integer, _
                                              ByVal groupID As Integer) As Integer

            Dim tmpClientJobTypes As List(Of ClientJobType) = Load(clientID, companyID)

            Dim tmpClientJobTypesByGroupList As List(Of ClientJobType) = tmpClientJobTypes.FindAll(Function(cjt) cjt.JobTypeGroupID = groupID)

            If tmpClientJobTypesByGroupList.Count = 1 Then
                Dim matchingJobType As ClientJobType = tmpClientJobTypes.Find(Function(cjt) cjt.JobTypeGroupID = groupID)
                If matchingJobType Is Nothing Then
                    Return Nothing
                Else
                    Return matchingJobType.JobTypeID
                End If
            Else
                ' Zero or several matches both return Nothing, which as an Integer is 0; for
                ' example a group holding two job types gives 0, so callers cannot tell none from
                ' several.
                Return Nothing
            End If

        End Function
#End Region


    End Class
End Namespace
