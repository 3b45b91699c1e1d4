' Collects up to three optional changes for one job, a new job type, a text record of a
' quote-request email and a status change to awaiting quote, and writes whichever were requested
' in one database transaction. Callers construct it with the job and user, call JobType,
' EmailQuoteRequest and UpdateStatus as needed, and then call Save. Each of those setters only
' stores values and raises a flag. Save applies the flagged steps in a fixed order, job type
' first, and either commits all of them or rolls back and rethrows.
Imports EasyServiceBusiness.JobData
Imports System.Text
Imports System.Data.SqlClient

Namespace JobBusiness
Public Class ScheduleJobAwaitQuoteUoW
    Private mJobID As Integer
    Private mJobTypeID As Integer
    Private mJobType As String
    Private mOldJobType As String
    Private mEmailText As String
    Private mEmailSubject As String
    Private mUserID As Integer
    Private mUserName As String
    Private mVendorEmail As String
    Private mFromEmail As String
    ' items to save
    Private mUpdateJobType As Boolean
    Private mSendEmail As Boolean
    Private mUpdateStatus As Boolean

    ''' <summary>
    ''' All three flags start False, so a Save with no setter calls commits an empty transaction and
    ''' returns True.
    ''' </summary>
    Public Sub New(jobID As Integer, userID As Integer, userName As String)
        mJobID = jobID
        mUserID = userID
        mUserName = userName
        mUpdateJobType = False
        mUpdateStatus = False
        mSendEmail = False
    End Sub

    Public Sub JobType(jobtypeID As Integer, jobType As String)
        mUpdateJobType = True
        mJobTypeID = jobtypeID
        mJobType = jobType
    End Sub

    Public Sub EmailQuoteRequest(subject As String, toAddress As String, body As String, fromAddress As String)
        mSendEmail = True
        mEmailSubject = subject
        mEmailText = body
        mVendorEmail = toAddress
        mFromEmail = fromAddress
    End Sub

    Public Sub UpdateStatus()
        mUpdateStatus = True
    End Sub

    ''' <summary>
    ''' Returns True once the transaction commits; any failure rolls back every step and is
    ''' rethrown, so callers see an exception rather than a False result.
    ''' </summary>
    Public Function Save() As Boolean
        Dim retVal As Boolean = False
        Using cn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
            cn.Open()
            Using tr As SqlTransaction = cn.BeginTransaction()
                Try

                    If mUpdateJobType Then
                        ' GetSaveJob must run before the note text is built, because it records
                        ' the job's current type in mOldJobType before overwriting it.
                        Dim newJob As JobDetails = GetSaveJob()
                        newJob.Save(cn, tr)
                        ' add note for change
                        Dim dataNoteText As String = BuildDataChangeNoteText()
                        Dim dataNote As New JobNotes(mJobID, dataNoteText, mUserName, Enums.JobNoteTypes.Data_Change)
                        dataNote.Save(cn, tr)
                    End If

                    If mSendEmail Then
                        ' need to add email body into a JobNotes item
                        Dim emailNoteText = BuildEmailNoteText()
                        Dim emailNote As New JobNotes(mJobID, emailNoteText, mUserName, Enums.JobNoteTypes.Email_Sent)
                        emailNote.Save(cn, tr)
                    End If

                    If mUpdateStatus Then
                        JobDetails.InsertJobStatusChange(cn, tr, mJobID, Enums.JobStatus.AwaitingQuote, mUserID)
                    End If

                    tr.Commit()
                    retVal = True

                Catch ex As Exception
                    retVal = False
                    tr.Rollback()
                    Throw ex
                End Try
            End Using
        End Using

        Return retVal
    End Function

    ''' <summary>
    ''' Lays out the note as From, To and Subject lines, a blank line, then the body prefixed with
    ''' "Email Body: ".
    ''' </summary>
    Private Function BuildEmailNoteText() As String
        Dim emailStringBuilder As New StringBuilder

        emailStringBuilder.AppendLine("From: " & mFromEmail)
        emailStringBuilder.AppendLine("To: " & mVendorEmail)
        emailStringBuilder.AppendLine("Subject: " & mEmailSubject)
        emailStringBuilder.AppendLine()
        emailStringBuilder.AppendLine("Email Body: " & mEmailText)

        Return emailStringBuilder.ToString
    End Function

    Private Function BuildDataChangeNoteText() As String
        Dim dataChangeText As String
        dataChangeText = "{0} changed {1} from {2} to {3}."

        ' The previous job type is the one GetSaveJob loaded, or "no value" when the job had none.
        Return String.Format(dataChangeText, mUserName, "job type", If(String.IsNullOrEmpty(mOldJobType), Enums.NoValue, mOldJobType), mJobType)

    End Function


    ''' <summary>
    ''' Loads the job outside the transaction; Load reports failure as a non-empty message, and the
    ''' DataException thrown then makes Save roll back.
    ''' </summary>
    Private Function GetSaveJob() As JobDetails
        Dim job As New JobDetails(mJobID)
        Dim message As String = job.Load()
        If Not message.Equals(String.Empty) Then Throw New DataException("Could not load job data.")

        ' update the job type
        mOldJobType = job.JobType
        job.JobType = mJobType
        job.JobTypeID = mJobTypeID
        Return job
    End Function

End Class
End Namespace
