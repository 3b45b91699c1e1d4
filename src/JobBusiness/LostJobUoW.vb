' Moves a job to the lost status in one transaction. The constructor holds the job ID, user ID and
' user name, and Save takes the lost reason and an optional comment. Before opening the
' connection, Save looks up the EasyBuild IDs and the reason name, and loads the scheduled job
' with the reason applied. It then writes the status change, the lost update, the scheduled job
' and a Lost_Reason note, rolling back and rethrowing on any failure.
Imports EasyServiceBusiness.JobData
Imports EasyServiceBusiness.JobImmutables
Imports System.Data.SqlClient

Namespace JobBusiness
Public Class LostJobUoW
    Private mJobID As Integer
    Private mUserID As Integer
    Private mUserName As String

    Public Sub New(jobID As Integer, userID As Integer, userName As String)
        Me.mJobID = jobID
        Me.mUserID = userID
        Me.mUserName = userName
    End Sub

    Public Function Save(lostReasonID As Integer, reasonComment As String) As Boolean
        Dim success As Boolean = False

        Dim easyBuildJobID As Integer = JobDetails.GetEasyBuildJobID(Me.mJobID)
        Dim reasonText As String = GetLostReasonText(lostReasonID)
        Dim easyservicejob As ScheduledJobDetails = GetSaveJob(lostReasonID)

        Dim easyBuildUserID As Integer = ApplicationServices.Permission.GetEasyBuildUserID(Me.mUserID)

        ' When no EasyBuild user ID is found (0), a fixed ID is used instead.
        If (easyBuildUserID = 0) Then
            easyBuildUserID = 1077
        End If

        Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            cn.Open()

            Using tr As SqlTransaction = cn.BeginTransaction()
                Try
                    JobDetails.InsertJobStatusChange(cn, tr, Me.mJobID, Enums.JobStatus.Lost, Me.mUserID)

                    JobDetails.UpdateToLost(cn, tr, Me.mJobID, easyBuildJobID, lostReasonID, easyBuildUserID, Me.mUserID)
                    ' The scheduled job record is written back only when it loaded with a nonzero
                    ' ID.
                    If easyservicejob.ID <> 0 Then
                        easyservicejob.Save(cn, tr)
                    End If
                    Dim noteText As String = Me.GetNoteText(reasonText, reasonComment)

                    Dim notes As New JobNotes(Me.mJobID, noteText, Me.mUserName, Enums.JobNoteTypes.Lost_Reason)
                    notes.Save(cn, tr)
                    tr.Commit()
                    success = True

                Catch ex As Exception
                    success = False
                    tr.Rollback()
                    Throw ex
                End Try
            End Using
        End Using

        Return success
    End Function

    Private Function GetNoteText(reasonText As String, reasonComment As String) As String
        Dim commentHeading As String = String.Empty
        If Not String.IsNullOrEmpty(reasonComment) Then
            commentHeading = "Comment:"
        End If
        ' Example: reason Price with no comment gives "<user> moved job to lost. Reason: Price.  "
        ' with trailing spaces; with comment "Too slow" it ends "Reason: Price. Comment: Too
        ' slow".
        Dim noteText As String = "{0} moved job to lost. Reason: {1}. {2} {3}"
        Return String.Format(noteText, Me.mUserName, reasonText, commentHeading, reasonComment)
    End Function

    Private Function GetLostReasonText(lostReasonID As Integer) As String
        Dim lostReason As New LostReason(lostReasonID)
        lostReason.Load()

        Return lostReason.Name
    End Function

    ''' <summary>
    ''' Loads the scheduled job for mJobID and sets only its LostReasonID; Save writes it inside the
    ''' transaction.
    ''' </summary>
    Private Function GetSaveJob(lostReasonID As Integer) As ScheduledJobDetails
        Dim easyservicejob As New ScheduledJobDetails(mJobID)
        easyservicejob.Load()
        easyservicejob.LostReasonID = lostReasonID
        Return easyservicejob

    End Function
End Class
End Namespace
