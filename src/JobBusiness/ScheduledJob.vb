Imports System.Data.SqlClient
Imports EasyServiceBusiness.JobImmutables
Imports EasyServiceBusiness.JobData

Namespace JobBusiness
''' <summary>
''' Holds shared members only. The private constructor stops instances from being created.
''' </summary>
Public Class ScheduledJob

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Creates a follow-on job only when JobQuote.IsAdditionalWorkRequired returns True, and passes
    ''' on the recommendation text it supplies. Returns True even when no job is needed or the inner
    ''' call returns False.
    ''' </summary>
    Public Shared Function CreateScheduledWorksJob(ByVal cn As SqlConnection, ByVal tr As SqlTransaction,
                                              ByVal jobID As Integer, ByVal jobNo As String, ByVal userID As Integer, ByVal userName As String, ByVal source As Enums.JobCreationSource, ByVal companyID As Integer) As Boolean

        Dim success As Boolean = True
        Dim recommendationText As String = String.Empty

        If JobQuote.IsAdditionalWorkRequired(jobID, recommendationText) Then
            CreateScheduledWorksJob(cn, tr, jobID, jobNo, userID, userName, source, companyID, recommendationText)
        End If

        Return success
    End Function

    ''' <summary>
    ''' Copies the source job into a scheduled works job inside the caller's cn and tr, so the
    ''' caller decides whether to commit or roll back. Returns the new job's ID, or 0 when the source
    ''' job fails to load or CopyJob reports an error. Exceptions propagate.
    ''' </summary>
    Public Shared Function CreateScheduledWorksJob(ByVal cn As SqlConnection, ByVal tr As SqlTransaction,
                                                  ByVal jobID As Integer, ByVal jobNo As String, ByVal userID As Integer,
                                                  ByVal userName As String, ByVal source As Enums.JobCreationSource, ByVal companyID As Integer, ByVal additionalWorksText As String) As Integer

        Dim sourceJob As New JobDetails(jobID)

        ' Load returns an error message. An empty string means the load succeeded.
        Dim errorMsg As String = sourceJob.Load()
        Dim success As Boolean = True
        Dim newJobID As Integer = 0

        If errorMsg.Equals(String.Empty) Then
            Dim newjobdata As New NewJobData()
            Dim jobTypeID As Integer = 0
            Dim jobTypeName As String = String.Empty

            ' When the job type cannot be resolved, the copy still proceeds, with JobTypeID -1 and
            ' the name "Unknown".
            If ApplicationServices.JobType.TryResolveJobType(sourceJob.ClientCompanyID, sourceJob.JobType, companyID, jobTypeID, jobTypeName) Then
                newjobdata.JobTypeID = jobTypeID
                newjobdata.JobType = jobTypeName
            Else
                newjobdata.JobTypeID = -1
                newjobdata.JobType = "Unknown"
            End If

            newjobdata.ClientID = ApplicationServices.ClientCompany.GetMappedScheduledWorksClient(sourceJob.ClientCompanyID)
            newjobdata.Vendor = New JobVendor(sourceJob.JobID)
            newjobdata.Vendor.Load()
            newjobdata.UserID = userID
            newjobdata.UserName = userName
            newjobdata.WorkTypeID = 2 'Works type “Scheduled Without FRA”.

            'Description: “Scheduled job to manage recommendations from job <Job No.>”.
            newjobdata.Description = String.Format("Scheduled job to manage recommendations from job {0}", jobNo)

            'Save the scheduled works job, copy worksHD elements.
            Dim newJob As JobDetails = sourceJob.CopyJob(cn, tr, newjobdata, source, errorMsg)

            ' errorMsg is checked again after CopyJob. The relationship and notes are written only
            ' when it is still empty.
            If errorMsg.Equals(String.Empty) Then
                success = SaveAuditTrail(cn, tr, newJob, sourceJob, userID, userName, additionalWorksText)
                newJobID = newJob.JobID
            Else
                success = False
            End If
        Else
            success = False
        End If

        Return If(success, newJobID, 0)
    End Function

    Private Shared Sub SaveNote(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal jobID As Integer, ByVal noteText As String, ByVal userName As String)
        Dim notes As New JobNotes(jobID, noteText, userName, Enums.JobNoteTypes.Status_Change)
        notes.Save(cn, tr)
    End Sub

    ''' <summary>
    ''' Relates the two jobs and writes one note on each. With old job "J1" and text "Replace
    ''' valve", the new job's note reads "Job J1 recommendations: Replace valve".
    ''' </summary>
    Private Shared Function SaveAuditTrail(ByVal cn As SqlConnection, ByVal tr As SqlTransaction,
                                     ByVal newJob As JobDetails, ByVal oldJob As JobDetails,
                                     ByVal userID As Integer, ByVal userName As String, ByVal additionalWorksNoteText As String) As Boolean
        Dim success As Boolean = False

        Dim jobNote As String = String.Format("A new scheduled works job, {0}, has been created for this job to manage the indicated recommendations", newJob.JobNo)

        additionalWorksNoteText = String.Format("Job {0} recommendations: {1}", oldJob.JobNo, additionalWorksNoteText)

        ' Any failure is rethrown rather than returned, so this returns True or throws.
        Try
            'Add a job relationship between the original works job and the new scheduled works job
            JobDetails.RelateJobs(cn, tr, oldJob.JobID, newJob.JobID, Enums.JobRelationshipTypes.FollowOnScheduledWork, userID)
            'Save a note against the original works job saying a new scheduled works job has been created to manage the indicated recommendations
            SaveNote(cn, tr, oldJob.JobID, jobNote, userName)
            'Save note against the scheduled works job: “Job <Job No.> recommendations: “
            SaveNote(cn, tr, newJob.JobID, additionalWorksNoteText, userName)
            success = True
        Catch ex As Exception
            success = False
            Throw ex
        End Try

        Return success
    End Function

End Class
End Namespace
