' Records a job's completion in one database transaction. Callers construct it with the job and
' user IDs, then call any of AddTasks, AddRecommendations and AddCompletedStatus, each of which
' stores values and sets a flag. Save then looks up the EasyBuild IDs and loads the user and job
' before opening the connection. It runs only the flagged sections, in a fixed order (tasks,
' recommendations, completion), and rolls back and rethrows on any exception.
Imports EasyServiceBusiness.JobImmutables
Imports EasyServiceBusiness.UserData
Imports EasyServiceBusiness.JobData
Imports System.Data.SqlClient

Namespace JobBusiness
Public Class JobCompletionUoW
    Private mJobViewID As Integer
    Private mRepairType As String
    Private mTaskItems As Array
    Private mAdditionalComments As String
    Private mRecommendations As Array

    Private mUserID As Integer

    ''' <summary>
    ''' Each flag is set by its Add method and never cleared, so a second Save repeats the same
    ''' sections; calling an Add method again replaces its stored values.
    ''' </summary>
    Private mAddTasks As Boolean
    Private mAddRecommendations As Boolean
    Private mAddCompletedStatus As Boolean

    Public Sub New(ByVal jobViewID As Integer, ByVal UserID As Integer)
        Me.mJobViewID = jobViewID
        Me.mUserID = UserID
    End Sub

    Public Sub AddTasks(ByVal TaskItems As Array, ByVal AdditionalComments As String)
        mAddTasks = True
        Me.mTaskItems = TaskItems
        Me.mAdditionalComments = AdditionalComments
    End Sub

    Public Sub AddRecommendations(ByVal Recommendations As Array)
        mAddRecommendations = True
        Me.mRecommendations = Recommendations
    End Sub

    Public Sub AddCompletedStatus(ByVal RepairType As String)
        mAddCompletedStatus = True
        mRepairType = RepairType
    End Sub

    ''' <summary>
    ''' Save returns True when the transaction commits; any failure rolls back and rethrows, so it
    ''' never returns False normally.
    ''' </summary>
    Public Function Save() As Boolean
        Dim i As Integer = 0
        Dim saveSuccessful As Boolean = False
        Dim easyBuildUserID As Integer

        ' These lookups and loads run before the transaction starts, so nothing they read is
        ' rolled back with it.
        easyBuildUserID = ApplicationServices.Permission.GetEasyBuildUserID(mUserID)
        Dim easyBuildJobID As Integer = JobData.JobDetails.GetEasyBuildJobID(Me.mJobViewID)

        Dim currentUser As New AdminUser(mUserID)
        currentUser.LoadUser()

        Dim job As New JobDetails(Me.mJobViewID)
        job.Load()

        Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            cn.Open()

            Using tr As SqlTransaction = cn.BeginTransaction()
                Try
                    If mAddTasks Then
                        ' Old comment and task notes are deleted first so the new set replaces
                        ' them; an empty comment or a Nothing array just clears the old notes.
                        JobData.JobNotes.DeleteNotes(Me.mJobViewID, Enums.JobNoteTypes.Additional_Comments, cn, tr)
                        JobData.JobNotes.DeleteNotes(Me.mJobViewID, Enums.JobNoteTypes.Task_Items, cn, tr)

                        ' Concatenating with an empty string turns Nothing into an empty string,
                        ' so null and empty comments both skip the insert.
                        If "" & Me.mAdditionalComments <> "" Then
                            Dim AdditionalCommentsNote As New JobData.JobNotes(Me.mJobViewID, Me.mAdditionalComments, currentUser.LoginName, Enums.JobNoteTypes.Additional_Comments)

                            AdditionalCommentsNote.SaveNotes(cn, tr)
                        End If

                        If Not Me.mTaskItems Is Nothing Then
                            For i = 0 To mTaskItems.Length - 1
                                Dim taskNote As New JobData.JobNotes(Me.mJobViewID, CType(Me.mTaskItems(i), String), currentUser.LoginName, Enums.JobNoteTypes.Task_Items)

                                taskNote.SaveNotes(cn, tr)
                            Next
                        End If
                    End If

                    If mAddRecommendations Then
                        If Not Me.mRecommendations Is Nothing Then
                            Dim recommendationTextCum As String = ""

                            For i = 0 To Me.mRecommendations.Length - 1
                                ' Each recommendation becomes its own note and is also appended
                                ' with a CRLF, e.g. {"A","B"} gives "A" CRLF "B" CRLF as the
                                ' follow-on job's recommendation text.
                                recommendationTextCum &= Me.mRecommendations(i) & vbCrLf
                                Dim recommendationsNote As New JobData.JobNotes(Me.mJobViewID, CType(Me.mRecommendations(i), String), currentUser.LoginName, Enums.JobNoteTypes.Recommendations)

                                recommendationsNote.SaveNotes(cn, tr)
                            Next
                            ' Appending F to the job number labels the follow-on job, e.g. 1234
                            ' gives 1234F in its description; this overload returns the new job's
                            ' ID, or 0 when the copy fails.
                            Dim jobID As Integer = ScheduledJob.CreateScheduledWorksJob(cn, tr, Me.mJobViewID, job.JobNo & "F", Me.mUserID, currentUser.LoginName,
                                            Enums.JobCreationSource.EasyLinkCompleteAutoCreate, Enums.ZaldenixCompanyID, recommendationTextCum)
                            JobDetails.UpdateJobStatus(jobID, Enums.JobStatus.QuoteNeededDecision, mUserID, cn, tr)
                        End If
                    End If

                    If mAddCompletedStatus Then
                        ' Sets the EasyBuild practical completion date to today's date, marks the
                        ' EasyBuild job completed under the resolved EasyBuild user, then records
                        ' the completed time with the repair type.
                        JobData.JobDetails.UpdateEasyBuildJobDetailsImportantDatesPracticalCompletionDate(cn, tr, easyBuildJobID, Today)
                        JobData.JobDetails.UpdateEasyBuildJobStatus(cn, tr, easyBuildJobID, Enums.EasyBuildJobStatus.Completed, easyBuildUserID)
                        JobDetails.UpdateCompletedTime(Me.mJobViewID, Me.mRepairType, cn, tr)
                        'set practical completion date to today
                    End If

                    tr.Commit()
                    saveSuccessful = True
                Catch ex As Exception
                    tr.Rollback()
                    Throw ex
                End Try
            End Using
        End Using

        Return saveSuccessful
    End Function
End Class

End Namespace
