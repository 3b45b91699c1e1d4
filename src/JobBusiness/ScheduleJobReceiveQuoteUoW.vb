Imports EasyServiceBusiness.JobData
Imports System.Data.SqlClient

Namespace JobBusiness
''' <summary>
''' Stores the vendor's quote text and/or records the ReceivedQuote status in one transaction.
''' </summary>
Public Class ScheduleJobReceiveQuoteUoW
    Private mJobID As Integer
    Private mUserID As Integer
    Private mUsername As String
    Private mQuoteText As String
    ''' <summary>
    ''' Set only by AddQuoteText and AddStatus; Save skips each step whose flag is still False, so
    ''' with neither set it commits an empty transaction.
    ''' </summary>
    Private mUpdateVendorQuote As Boolean
    Private mUpdateStatus As Boolean

    Public Sub New(jobID As Integer, userID As Integer, userName As String)
        mJobID = jobID
        mUserID = userID
        mUsername = userName
        mUpdateStatus = False
        mUpdateVendorQuote = False
    End Sub

    ''' <summary>
    ''' A later call replaces the earlier text, and only the last value is saved.
    ''' </summary>
    Public Sub AddQuoteText(vendorQuote As String)
        mUpdateVendorQuote = True
        mQuoteText = vendorQuote
    End Sub

    Public Sub AddStatus()
        mUpdateStatus = True
    End Sub

    ''' <summary>
    ''' Both steps share one connection and transaction, so a failure in either rolls back both; the
    ''' exception is then rethrown, so a call that returns always returns True.
    ''' </summary>
    Public Function Save() As Boolean
        Dim retVal As Boolean = False
        Using cn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
            cn.Open()
            Using tr As SqlTransaction = cn.BeginTransaction()
                Try

                    ' When both steps are requested, the quote is written first, then the
                    ' ReceivedQuote status row.
                    If mUpdateVendorQuote Then
                        Dim newJob As ScheduledJobDetails = GetScheduledSaveJob()
                        newJob.Save(cn, tr)
                    End If

                    If mUpdateStatus Then
                        JobDetails.InsertJobStatusChange(cn, tr, mJobID, Enums.JobStatus.ReceivedQuote, mUserID)
                    End If

                    ' Commit runs only after every requested step has succeeded, and retVal is set
                    ' after it, so a failed commit still reaches the rollback.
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
    ''' The job is loaded outside the transaction. Only VendorQuoteText is replaced, and every other
    ''' field is saved back as loaded.
    ''' </summary>
    Private Function GetScheduledSaveJob() As ScheduledJobDetails
        Dim job As New ScheduledJobDetails(mJobID)
        job.Load()

        job.VendorQuoteText = mQuoteText

        Return job
    End Function

End Class
End Namespace
