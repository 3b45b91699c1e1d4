' Records a vendor user's acceptance or rejection of a job, with its times, vendor assignment and
' status note, in one transaction. A caller creates it with a job view and user, calls
' AddAcceptance with the decision, then calls Save; without AddAcceptance, Save only loads the job
' and commits.
Imports System.Data.SqlClient
Imports EasyServiceBusiness.UserData

Namespace JobBusiness

    Public Class JobAcceptanceUoW
        Private mJobViewID As Integer
        Private mUserID As Integer
        Private mAddAcceptance As Boolean
        Private mAcceptanceFlag As Boolean

        Public Sub New(ByVal jobViewID As Integer, ByVal userID As Integer)
            mJobViewID = jobViewID
            mUserID = userID
        End Sub

        Public Sub AddAcceptance(ByVal AcceptanceFlag As Boolean)
            mAddAcceptance = True
            mAcceptanceFlag = AcceptanceFlag
        End Sub

        Public Function Save() As Boolean

            Dim bSuccess As Boolean = False
            Dim user = New AdminUser(mUserID)
            user.LoadUser()

            Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                cn.Open()
                Using tr = cn.BeginTransaction
                    Try

                        'Load job details
                        Dim jd As New JobData.JobDetails(mJobViewID)
                        ' The job is loaded through the same transaction as the updates, so the
                        ' check below reads the state they build on.
                        jd.Load(cn, tr)

                        'Add the acceptance times and background statuses
                        If mAddAcceptance = True Then
                            ' A job with either time already set cannot be decided again; the
                            ' exception rolls the transaction back and reaches the caller.
                            If jd.AcceptanceTime IsNot Nothing Or jd.RejectionTime IsNot Nothing Then
                                Throw New Exception("Another user has already accepted or rejected this job")
                            Else
                                ' Accepting stamps the acceptance and en-route times with the
                                ' current time and clears any rejection time.
                                If mAcceptanceFlag = True Then
                                    JobData.JobDetails.UpdateAcceptanceTime(mJobViewID, Now, cn, tr)
                                    JobData.JobDetails.UpdateRejectionTime(mJobViewID, Nothing, cn, tr)
                                    JobData.JobDetails.UpdateEnRouteTime(mJobViewID, Now, cn, tr)
                                    Dim cVendor As New JobData.JobVendor(mJobViewID)
                                    cVendor.Load(cn, tr)
                                    Dim cNotes As New JobData.JobNotes(mJobViewID, user.FirstName & " " & user.LastName & " of " & cVendor.VendorName & " accepted the job", user.LoginName, Enums.JobNoteTypes.Status_Change)
                                    cNotes.SaveNotes(cn, tr)
                                Else
                                    ' Declining clears the acceptance and en-route times, sets the
                                    ' rejection time, and unassigns the vendor by saving vendor
                                    ' and user IDs of 0.
                                    JobData.JobDetails.UpdateAcceptanceTime(mJobViewID, Nothing, cn, tr)
                                    JobData.JobDetails.UpdateRejectionTime(mJobViewID, Now, cn, tr)
                                    JobData.JobDetails.UpdateEnRouteTime(mJobViewID, Nothing, cn, tr)

                                    Dim cVendor As New JobData.JobVendor(mJobViewID)
                                    cVendor.Load(cn, tr)
                                    cVendor.VendorID = 0
                                    cVendor.UserID = 0
                                    cVendor.Save(cn, tr, False)

                                    Dim cNotes As New JobData.JobNotes(mJobViewID, user.FirstName & " " & user.LastName & " of " & cVendor.VendorName & " declined the job", user.LoginName, Enums.JobNoteTypes.Status_Change)
                                    cNotes.SaveNotes(cn, tr)
                                End If
                            End If
                        End If

                        tr.Commit()
                        bSuccess = True
                    Catch ex As Exception
                        ' Save therefore either commits and returns True or rolls back and
                        ' rethrows.
                        bSuccess = False
                        tr.Rollback()

                        Throw ex
                    End Try
                End Using
            End Using

            Return bSuccess

        End Function

    End Class

End Namespace
