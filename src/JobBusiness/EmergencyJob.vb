' Shared helpers for job status. One reads the time each status was reached for a single job; the
' other marks a job resolved and completed, with a note, in one transaction.
Imports EasyServiceBusiness.JobData
Imports EasyServiceBusiness.Enums
Imports System.Data.SqlClient

Namespace JobBusiness
Public Class EmergencyJob

    Public Shared Function GetJobStatusEventList(ByVal jobID As Integer) As Dictionary(Of JobStatus, DateTime)
        ' GetJobStatusValues takes a key table, so the single job ID is wrapped as one row in its
        ' ID column.
        Dim keys As DataTable = Functions.CreateKeyList()
        Dim row As DataRow = keys.NewRow
        row("ID") = jobID
        keys.Rows.Add(row)
        Dim dt As DataTable = JobData.JobList.GetJobStatusValues(keys)
        Return ConvertToDict(dt)
    End Function

    Private Shared Function ConvertToDict(ByVal dt As DataTable) As Dictionary(Of JobStatus, DateTime)
        Dim dict As New Dictionary(Of JobStatus, DateTime)
        For Each row As DataRow In dt.Rows
            ' Dictionary.Add throws on a repeated StatusID, so rows holding the same status twice
            ' make the call fail rather than keep one time.
            dict.Add(CType(row("StatusID"), JobStatus), CType(row("Happened"), Date))
        Next
        Return dict
    End Function

    Public Shared Sub LostToComplete(jobID As Integer, userID As Integer, userName As String)
        ' The job data object carries only the user ID and name, which the note written below
        ' needs.
        Dim jd As New NewJobData
        jd.UserID = userID
        jd.UserName = userName

        Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
            conn.Open()
            Using trans As SqlTransaction = conn.BeginTransaction()
                Try

                    JobDetails.Resolve(jobID, conn, trans)
                    JobDetails.InsertJobStatusChange(conn, trans, jobID, JobStatus.Completed, userID)
                    JobDetails.InsertJobNote(conn, trans, jd, Date.Now, jobID, "Job moved from Lost to Complete.")

                    trans.Commit()
                Catch ex As Exception
                    trans.Rollback()
                    Throw ex
                End Try
            End Using
        End Using
    End Sub

End Class
End Namespace
