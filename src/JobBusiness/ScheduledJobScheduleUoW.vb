' Gathers the optional steps that move one job into its scheduled state and writes them through
' Save. Callers create it for a job and user, call any of the Add methods to store values and
' raise flags, then call Save. Save first integrates an approved quote into the job prices before
' any transaction opens, and only if that succeeds opens one transaction for the rest: work type,
' quote acceptance, the job record, notes, status rows and the scope document. GetSaveJob must run
' before GetAppointmentChangeNoteText, because it decides whether the appointment is changing and
' keeps the old values in shared fields.
Imports EasyServiceBusiness.JobData
Imports EasyServiceBusiness.AdminData
Imports System.Text
Imports System.Data.SqlClient
Imports System.IO
Imports EasyServiceBusiness.JobData.JobQuote

Namespace JobBusiness
Public Class ScheduledJobScheduleUoW
    Private mJobID As Integer
    Private mUserID As Integer
    Private mUserName As String
    Private mEmailSubject As String
    Private mEmailBody As String
    Private mEmailTo As String
    Private mEmailFrom As String
    Private mEmailAttachment As String
    Private mAppointmentDate As Date
    Private mAppointmentTimeslotID As Integer
    Private mOldAppointmentDate As Date
    Private mOldAppointmentTimeslotID As Integer
    ''' <summary>
    ''' Set only by GetSaveJob; True when an existing appointment is replaced by a different date or
    ''' timeslot, which is what triggers the change note.
    ''' </summary>
    Private mChangingAppointment As Boolean
    Private mPaymentTypeID As Integer
    Private mQuoteHeaderID As Integer
    Private mScopeStream As MemoryStream
    Private mScopeFilename As String
    ' flags for things to do in save
    Private mAddEmail As Boolean
    Private mAddAppointment As Boolean
    Private mAddChangeJobToScheduledWorkType As Boolean
    Private mAddPaymentType As Boolean
    Private mAddStatus As Boolean
    Private mAddESScheduledStatusOnly As Boolean
    Private mAddApproveQuote As Boolean
    Private mAddScope As Boolean

    ''' <summary>
    ''' Every flag starts False, so Save runs only the steps whose Add method was called.
    ''' </summary>
    Public Sub New(jobID As Integer, userID As Integer, username As String)
        mJobID = jobID
        mUserID = userID
        mUserName = username

        ' set flags to do nothing in save
        mAddEmail = False
        mAddChangeJobToScheduledWorkType = False
        mAddAppointment = False
        mAddPaymentType = False
        mAddStatus = False
        mAddESScheduledStatusOnly = False
        mAddApproveQuote = False
        mAddScope = False

        mChangingAppointment = False
    End Sub

    Public Sub AddChangeJobToScheduledWorkType()
        mAddChangeJobToScheduledWorkType = True
    End Sub

    Public Sub AddEmail(emailBody As String, emailSubject As String, emailTo As String, emailFrom As String,
                        emailAttachmentName As String)
        mAddEmail = True
        mEmailBody = emailBody
        mEmailSubject = emailSubject
        mEmailTo = emailTo
        mEmailFrom = emailFrom
        mEmailAttachment = emailAttachmentName
    End Sub

    Public Sub AddAppointment(appointmentDate As Date, appointmentTimeslotID As Integer)
        mAddAppointment = True
        mAppointmentDate = appointmentDate
        mAppointmentTimeslotID = appointmentTimeslotID
    End Sub

    Public Sub AddPaymentType(paymentTypeID As Integer)
        mAddPaymentType = True
        mPaymentTypeID = paymentTypeID
    End Sub

    Public Sub AddStatus()
        mAddStatus = True
    End Sub

    ''' <summary>
    ''' Unlike AddStatus, this adds only the job's Scheduled status row and leaves the linked
    ''' EasyBuild job status alone.
    ''' </summary>
    Public Sub AddESScheduledStatusOnly()
        mAddESScheduledStatusOnly = True
    End Sub

    Public Sub AddQuoteApproval(quoteHeaderID As Integer)
        mAddApproveQuote = True
        mQuoteHeaderID = quoteHeaderID
    End Sub

    ''' <summary>
    ''' The stream reference is stored and rewound later in Save before being written, so the caller
    ''' must not dispose it before Save.
    ''' </summary>
    Public Sub AddScope(ms As MemoryStream, filename As String)
        mAddScope = True
        mScopeStream = ms
        mScopeFilename = filename
    End Sub

    ''' <summary>
    ''' Returns False only when quote integration reports failure, in which case nothing else is
    ''' written; otherwise it returns True after commit or rethrows after rollback.
    ''' </summary>
    Public Function Save() As Boolean
        Dim retVal As Boolean = True

        ' do approval of quote first
        If mAddApproveQuote Then
            retVal = QuoteHeader.IntegrateQuoteInToJobPrices(mJobID, mQuoteHeaderID, mUserName, mUserID, Enums.QuoteIntegrationMode.Add, False)
        End If

        If retVal Then
            ' Both EasyBuild IDs are looked up before the connection opens and are used only by
            ' the AddStatus step.
            Dim easyBuildJobID As Integer = JobDetails.GetEasyBuildJobID(mJobID)

            Dim easyBuildUserID As Integer = ApplicationServices.Permission.GetEasyBuildUserID(mUserID)
            ' A lookup result of 0 falls back to the fixed user ID 1077.
            If easyBuildUserID = 0 Then easyBuildUserID = 1077
            Using cn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
                cn.Open()
                Using tr As SqlTransaction = cn.BeginTransaction
                    Try

                        If mAddChangeJobToScheduledWorkType Then
                            Dim jobDetail = New JobDetails(mJobID)
                            jobDetail.Load(cn, tr)
                            ' Only a job whose work type ID is 1 is moved to 2 and given a
                            ' scheduled record; any other work type is left as is, so a repeat
                            ' call does nothing more.
                            If jobDetail.workTypeID = 1 Then
                                JobDetails.UpdateWorkTypeID(cn, tr, mJobID, 2)
                                JobDetails.InsertJobScheduled(cn, tr, mJobID, mUserID)
                            End If

                        End If

                        If mAddApproveQuote Then
                            QuoteHeader.UpdateQuoteAccepted(cn, tr, mQuoteHeaderID, True)
                        End If


                        If mAddPaymentType Or mAddAppointment Or mAddScope Then
                            ' GetSaveJob loads the job inside this transaction and applies every
                            ' flagged field to it, so one save of the job record covers
                            ' appointment, payment type and the scope flag.
                            Dim saveJob As ScheduledJobDetails = GetSaveJob(cn, tr)
                            saveJob.Save(cn, tr)

                            ' need to add a data change note
                            If mAddAppointment And mChangingAppointment Then
                                Dim dataNoteText = GetAppointmentChangeNoteText(saveJob)
                                Dim dataNote As New JobNotes(mJobID, dataNoteText, mUserName, Enums.JobNoteTypes.Data_Change)
                                dataNote.Save(cn, tr)
                            End If
                        End If

                        If mAddEmail Then
                            ' need to add email body into a JobNotes item
                            Dim emailNoteText = GetEmailNoteText()
                            Dim emailNote As New JobNotes(mJobID, emailNoteText, mUserName, Enums.JobNoteTypes.Email_Sent)
                            emailNote.Save(cn, tr)
                        End If

                        If mAddStatus Then
                            ' AddStatus and AddESScheduledStatusOnly both insert a Scheduled
                            ' status row, so flagging both inserts it twice.
                            JobDetails.InsertJobStatusChange(cn, tr, mJobID, Enums.JobStatus.Scheduled, mUserID)
                            JobDetails.UpdateEasyBuildJobStatus(cn, tr, easyBuildJobID, Enums.EasyBuildJobStatus.WIP, easyBuildUserID)
                        End If

                        If mAddESScheduledStatusOnly Then
                            JobDetails.InsertJobStatusChange(cn, tr, mJobID, Enums.JobStatus.Scheduled, mUserID)
                        End If

                        If mAddScope Then
                            ' Rewinds the stream so the document is read from its first byte; its
                            ' length is passed to SaveDoc as text.
                            mScopeStream.Position = 0
                            Dim doc As New JobDocs(mJobID, mUserID, Enums.JobAttachmentTypes.Scope)
                            doc.SaveDoc(cn, tr, mScopeFilename, CStr(mScopeStream.Length), mScopeStream, Nothing)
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
        End If


        Return retVal
    End Function

    ''' <summary>
    ''' Same layout as the quote-request email note, plus an Attachment line only when an attachment
    ''' name was given.
    ''' </summary>
    Private Function GetEmailNoteText() As String
        Dim emailStringBuilder As New StringBuilder

        emailStringBuilder.AppendLine("From: " & mEmailFrom)
        emailStringBuilder.AppendLine("To: " & mEmailTo)
        emailStringBuilder.AppendLine("Subject: " & mEmailSubject)

        If Not String.IsNullOrEmpty(mEmailAttachment) Then
            emailStringBuilder.AppendLine("Attachment: " & mEmailAttachment)
        End If

        emailStringBuilder.AppendLine()
        emailStringBuilder.AppendLine("Email Body: " & mEmailBody)

        Return emailStringBuilder.ToString
    End Function

    Private Function GetSaveJob(cn As SqlConnection, tr As SqlTransaction) As ScheduledJobDetails
        Dim job As New ScheduledJobDetails(mJobID)
        job.Load(cn, tr)

        If mAddAppointment Then
            ' check if the date is different, if it is, we need to add a data change note
            If job.AppointmentDate.HasValue AndAlso job.AppointmentDateID.HasValue Then

                If job.AppointmentDate.Value = mAppointmentDate AndAlso job.AppointmentDateID.Value = mAppointmentTimeslotID Then
                    ' we are saving the same as what we already had
                    mChangingAppointment = False
                Else
                    ' we are changing their appointment
                    mOldAppointmentDate = job.AppointmentDate.Value
                    mOldAppointmentTimeslotID = job.AppointmentDateID.Value
                    mChangingAppointment = True
                End If

            Else
                ' this is the first time we are setting the appointment 
                mChangingAppointment = False
            End If

            ' The new appointment is written to the job whether or not it differs from the stored
            ' one.
            job.AppointmentDate = mAppointmentDate
            job.AppointmentDateID = mAppointmentTimeslotID
        End If

        If mAddPaymentType Then
            job.PaymentTypeID = mPaymentTypeID
        End If

        If mAddScope = True Then
            job.ScopeAttached = True
        End If

        Return job
    End Function

    ''' <summary>
    ''' Loads both timeslots and renders each appointment as weekday, day number, full month name
    ''' and four-digit year, using the current culture's names, followed by the formatted timeslot,
    ''' then fills the shared change sentence.
    ''' </summary>
    Private Function GetAppointmentChangeNoteText(job As ScheduledJobDetails) As String
        Dim dataChangeText As String
        Dim oldAppointmentText As String
        Dim oldTimeSlot As TimeSlot
        Dim newTimeSlot As TimeSlot
        Dim newAppointmentText As String

        dataChangeText = "{0} changed {1} from {2} to {3}."

        oldTimeSlot = New TimeSlot(mOldAppointmentTimeslotID)
        oldTimeSlot.Load()

        ' The job passed in already holds the new appointment from GetSaveJob, so this Value read
        ' has a value.
        newTimeSlot = New TimeSlot(job.AppointmentDateID.Value)
        newTimeSlot.Load()

        oldAppointmentText = mOldAppointmentDate.ToString("dddd d MMMM yyyy") & " " & oldTimeSlot.GetFormattedTimeslot
        newAppointmentText = job.AppointmentDate.Value.ToString("dddd d MMMM yyyy") & " " & newTimeSlot.GetFormattedTimeslot

        Return String.Format(dataChangeText, mUserName, "Appointment", oldAppointmentText, newAppointmentText)

    End Function


End Class
End Namespace
