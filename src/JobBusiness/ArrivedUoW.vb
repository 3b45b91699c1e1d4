' Applies a chosen set of arrival-stage updates to one job as a single database transaction. A
' caller creates the object for a job and user, calls any of the Add methods to switch on steps
' and hold their data, then calls Save once. Save loads the user and job first. It then runs each
' switched-on step in a fixed order on one connection and transaction: the arrival reset and
' priority, then notes, then status changes and times. Any exception rolls back every step and is
' rethrown, so Save either returns True or throws.
Imports System.Data.SqlClient
Imports EasyServiceBusiness.Enums
Imports EasyServiceBusiness.JobData
Imports EasyServiceBusiness.UserData
Imports EasyBuildFinanceBusinessServices.Invoicing

Namespace JobBusiness
Public Class ArrivedUoW
    Public newAPDocumentHeaderID As Integer
    Dim mJobViewID As Integer
    Dim mDangersDescription As String
    Dim mdtRecommendations As DataTable
    Dim mPriorityID As Integer
    Dim mUserID As Integer

    Dim mAddInvestigatedStatus As Boolean
    Dim mAddCallOutFeeOwedStatus As Boolean
    Dim mAddAwaitingQuoteStatus As Boolean
    Dim mAddJobRegisteredStatus As Boolean
    Dim mAddAsbestos As Boolean
    Dim mAddDangers As Boolean
    Dim mAddDangersFound As Boolean
    Dim mAddRecommendations As Boolean
    Dim mAddApprovalRequired As Boolean
    Dim mAddOHS As Boolean
    Dim mAddArrivalNotCompleted As Boolean
    Dim mAddArrivedStatus As Boolean


    Public Sub New(ByVal jobViewID As Integer, ByVal UserID As Integer)
        mJobViewID = jobViewID
        mUserID = UserID
    End Sub

    Public Sub AddArrivedStatus()
        mAddArrivedStatus = True
    End Sub

    Public Sub AddOHS()
        mAddOHS = True
    End Sub

    Public Sub AddInvestigatedStatus()
        mAddInvestigatedStatus = True
    End Sub

    Public Sub AddAsbestos()
        mAddAsbestos = True
    End Sub
    Public Sub AddDangers(ByVal DangersDescription As String)
        mAddDangers = True
        mDangersDescription = DangersDescription
    End Sub
    Public Sub AddDangersFound()
        mAddDangersFound = True
    End Sub
    Public Sub AddRecommendations(ByVal dtRecommendations As DataTable)
        mAddRecommendations = True
        mdtRecommendations = dtRecommendations
    End Sub
    Public Sub AddApprovalRequired()
        mAddApprovalRequired = True
    End Sub

    Public Sub AddCallOutFeeOwedStatus()
        mAddCallOutFeeOwedStatus = True
    End Sub
    Public Sub AddJobRegisteredStatus()
        mAddJobRegisteredStatus = True
    End Sub
    Public Sub AddAwaitingQuoteStatus()
        mAddAwaitingQuoteStatus = True
    End Sub
    ''' <summary>
    ''' PriorityID is the priority to move to. Save applies it only under the rules at the priority
    ''' check, so calling this does not guarantee a change.
    ''' </summary>
    Public Sub AddArrivalNotCompleted(ByVal PriorityID As Integer)
        mAddArrivalNotCompleted = True
        mPriorityID = PriorityID

    End Sub


    Public Function Save() As Boolean
        Dim easyBuildID, easyBuildUserID As Integer
        Dim ok As Boolean = False

        ' The user's LoginName signs every note written below, and the job's PriorityID,
        ' workTypeID and JRCVD drive the branches. Both objects are loaded before the transaction
        ' opens, and the branches read these loaded objects.
        easyBuildUserID = ApplicationServices.Permission.GetEasyBuildUserID(mUserID)
        easyBuildID = JobDetails.GetEasyBuildJobID(mJobViewID)
        Dim user As New UserData.AdminUser(mUserID)
        user.LoadUser()
        Dim job As New JobDetails(mJobViewID)
        job.Load()

        Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
            conn.Open()
            Using trans As SqlTransaction = conn.BeginTransaction()
                Try

                    ' Undoes an arrival by clearing the en route, arrival and investigation times.
                    ' This runs before the arrived and investigated steps further down, so
                    ' flagging those too leaves fresh times set.
                    If mAddArrivalNotCompleted Then
                        JobDetails.ClearEnRouteTime(mJobViewID, conn, trans)
                        JobDetails.ClearArrivalTime(mJobViewID, conn, trans)
                        JobDetails.ClearInvestigationTime(mJobViewID, conn, trans)

                        ' A priority change is applied only from Estimated, to any other priority,
                        ' or from Urgent to Arrange. For example, Urgent with a requested Arrange
                        ' changes. Urgent with a requested Estimated stays as it is, and so does
                        ' any current priority other than these two.
                        If mPriorityID <> job.PriorityID Then
                            Select Case job.PriorityID
                                Case JobPriority.Estimated
                                    JobDetails.UpdatePriority(conn, trans, mJobViewID, mPriorityID)
                                Case JobPriority.Urgent
                                    If mPriorityID = JobPriority.Arrange Then
                                        JobDetails.UpdatePriority(conn, trans, mJobViewID, mPriorityID)
                                    End If
                            End Select
                        End If
                        ' A wait-and-see job whose arrival was not completed becomes
                        ' call-out-only. It also gets a scheduled record and a registered status,
                        ' which is passed the job's JRCVD value.
                        If job.workTypeID = WorkType.WaitAndSee Then
                            JobDetails.UpdateWorkTypeID(conn, trans, mJobViewID, WorkType.CallOutOnly)
                            JobDetails.InsertJobScheduled(conn, trans, mJobViewID, mUserID)
                            JobDetails.InsertJobRegisteredStatus(conn, trans, mJobViewID, job.JRCVD, mUserID)
                        End If
                    End If


                    If mAddOHS Then
                        Dim Note As New JobData.JobNotes(mJobViewID, "Contractor to complete OH & S SWMS", user.LoginName, Enums.JobNoteTypes.OHS_Note)
                        Note.SaveNotes(conn, trans)
                    End If
                    If mAddAsbestos Then
                        ' Dangers notes are replaced, not added to: earlier ones are deleted
                        ' before the asbestos note is written. The job then waits on a test, with
                        ' the report request time set and any received time cleared.
                        JobNotes.DeleteNotes(mJobViewID, Enums.JobNoteTypes.Dangers_On_Site, conn, trans)
                        Dim Note As New JobData.JobNotes(mJobViewID, "Suspicion of Asbestos", user.LoginName, Enums.JobNoteTypes.Dangers_On_Site)
                        Note.SaveNotes(conn, trans)
                        JobDetails.UpdateAsbestosReportRequestedTime(mJobViewID, conn, trans)
                        JobDetails.ClearAsbestosReportReceivedTime(mJobViewID, conn, trans)
                        JobDetails.UpdateJobStatus(mJobViewID, Enums.JobStatus.AwaitingTest, mUserID, conn, trans)
                    End If

                    If mAddDangers Then
                        ' This step runs after the asbestos step, which has already deleted these
                        ' notes; deleting again would lose its asbestos note.
                        If Not mAddAsbestos Then JobNotes.DeleteNotes(mJobViewID, Enums.JobNoteTypes.Dangers_On_Site, conn, trans)
                        ' Concatenating with an empty string turns Nothing into empty text, so a
                        ' missing or empty description writes no note. The old dangers notes are
                        ' still removed, which leaves the job with none unless asbestos was
                        ' flagged.
                        If "" + mDangersDescription <> "" Then
                            Dim Note As New JobData.JobNotes(mJobViewID, mDangersDescription, user.LoginName, Enums.JobNoteTypes.Dangers_On_Site)
                            Note.SaveNotes(conn, trans)
                        End If
                    End If

                    If mAddRecommendations Then
                        ' Recommendations are replaced as a set: each row's Description column
                        ' becomes one note, and an empty table just clears the old ones.
                        JobNotes.DeleteNotes(mJobViewID, Enums.JobNoteTypes.Recommendations, conn, trans)
                        For i As Integer = 0 To mdtRecommendations.Rows.Count - 1
                            Dim Note As New JobData.JobNotes(mJobViewID, mdtRecommendations.Rows(i)("Description"), user.LoginName, Enums.JobNoteTypes.Recommendations)
                            Note.SaveNotes(conn, trans)
                        Next
                    End If

                    If mAddDangersFound Then
                        JobDetails.UpdateJobStatus(mJobViewID, Enums.JobStatus.DangersFound, mUserID, conn, trans)
                    End If

                    If mAddApprovalRequired Then
                        JobDetails.UpdateJobStatus(mJobViewID, Enums.JobStatus.ApprovalRequired, mUserID, conn, trans)
                    End If

                    ' The arrival time is always stamped here, but the Arrived status is set only
                    ' for call-out-only jobs, judged on the workTypeID loaded at the start.
                    If mAddArrivedStatus Then
                        JobDetails.UpdateArrivalTime(mJobViewID, conn, trans)
                        If job.workTypeID = WorkType.CallOutOnly Then
                            JobDetails.UpdateJobStatus(mJobViewID, Enums.JobStatus.Arrived, mUserID, conn, trans)
                        End If
                    End If


                    If mAddInvestigatedStatus Then
                        JobDetails.UpdateInvestigationTime(mJobViewID, conn, trans)
                    End If

                    If mAddCallOutFeeOwedStatus Then
                        JobDetails.UpdateJobStatus(mJobViewID, Enums.JobStatus.CallOutFeeOwed, mUserID, conn, trans)
                    End If


                    If mAddJobRegisteredStatus Then
                        JobDetails.UpdateJobStatus(mJobViewID, Enums.JobStatus.Registered, mUserID, conn, trans)
                    End If


                    If mAddAwaitingQuoteStatus Then
                        JobDetails.UpdateJobStatus(mJobViewID, Enums.JobStatus.AwaitingQuote, mUserID, conn, trans)
                    End If

                    trans.Commit()
                    ok = True

                Catch ex As Exception
                    trans.Rollback()
                    Throw ex
                End Try
            End Using
        End Using
        Return ok
    End Function

End Class
End Namespace
