' Records the outcome of an asbestos test on a job in one database transaction. The caller creates
' the object, calls AddAsbestos with the result, then calls Save. If AddAsbestos was not called,
' Save commits an empty transaction and returns True. Any exception rolls back and is rethrown.
Imports System.Data.SqlClient
Imports EasyServiceBusiness.Enums
Imports EasyServiceBusiness.JobData
Imports EasyServiceBusiness.UserData


Namespace JobBusiness
Public Class AsbestosResultsUoW

    Dim mJobViewID As Integer
    Dim mUserID As Integer

    Dim mAddAsbestos As Boolean
    Dim mAsbestosFound As Boolean


    Public Sub New(ByVal jobViewID As Integer, ByVal UserID As Integer)
        mJobViewID = jobViewID
        mUserID = UserID
    End Sub

    ''' <summary>
    ''' The untyped argument is converted by CType to Boolean. Numbers, Nothing and text such as
    ''' "True" or "False" convert; anything else throws here, before Save runs.
    ''' </summary>
    Public Sub AddAsbestos(ByVal AsbestosFound)
        mAddAsbestos = True
        mAsbestosFound = CType(AsbestosFound, Boolean)
    End Sub


    Public Function Save() As Boolean
        Dim easyBuildID, easyBuildUserID As Integer
        Dim ok As Boolean = False

        ' User and job are loaded before the connection opens. The note is signed with the user's
        ' LoginName, and the status branch reads the loaded workTypeID.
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

                    If mAddAsbestos Then
                        ' IIf picks empty text when asbestos was found and the word not otherwise,
                        ' so one template gives both readings of the note.
                        Dim NoteText As String = "An asbestos test has been conducted and its was found that abestos was " & IIf(mAsbestosFound, "", " not ") & " present on site"
                        Dim note As New JobData.JobNotes(mJobViewID, NoteText, user.LoginName, JobNoteTypes.Asbestos_Note)
                        note.SaveNotes(conn, trans)
                        ' After the result is stored and the report is marked received, the en
                        ' route, arrival and investigation times are cleared, leaving the job with
                        ' no recorded visit. Call-out-only jobs also go back to Registered.
                        JobDetails.UpdateAsbestosFound(mJobViewID, mAsbestosFound, conn, trans)
                        JobDetails.UpdateAsbestosReportReceivedTime(mJobViewID, conn, trans)
                        JobDetails.ClearEnRouteTime(mJobViewID, conn, trans)
                        JobDetails.ClearArrivalTime(mJobViewID, conn, trans)
                        JobDetails.ClearInvestigationTime(mJobViewID, conn, trans)
                        If job.workTypeID = WorkType.CallOutOnly Then
                            JobDetails.UpdateJobStatus(mJobViewID, JobStatus.Registered, mUserID, conn, trans)
                        End If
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
