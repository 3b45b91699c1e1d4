' Brings a job's stored inclusion IDs in line with a newly selected list. Save reads the current
' IDs, builds one key table of IDs to add and one of IDs to remove, and applies both in a single
' transaction that rolls back and rethrows on failure. For example, stored {3, 5} and selected {5,
' 7} insert 7 and delete 3.
Imports EasyServiceBusiness.JobData
Imports System.Data.SqlClient

Namespace JobBusiness
Public Class UpdateNotesUoW
    Private mJobID As Integer
    Private mUserID As Integer
    Private mUsername As String

    Private mNewSelected As List(Of Integer)
    Private mOldSelected As List(Of Integer)

    Private mToBeInserted As DataTable
    Private mToBeDeleted As DataTable


    Public Sub New(jobID As Integer, userID As Integer, userName As String)
        mJobID = jobID
        mUserID = userID
        mUsername = userName
    End Sub

    ''' <summary>
    ''' The current list is read before the transaction opens; a Nothing selection fails in the
    ''' first loop.
    ''' </summary>
    Public Function Save(selectedInclusions As List(Of Integer)) As Boolean
        mNewSelected = selectedInclusions
        mOldSelected = ScheduledJobInclusions.GetJobInclusions(mJobID)

        BuildInsertKeyList()
        BuildDeleteKeyList()

        Return SaveChanges()


    End Function



    Private Function SaveChanges() As Boolean
        Dim retVal As Boolean = False
        Using cn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
            cn.Open()
            Using tr As SqlTransaction = cn.BeginTransaction()
                Try
                    ScheduledJobInclusions.SaveNew(cn, tr, mJobID, mUserID, mToBeInserted)
                    ScheduledJobInclusions.Delete(cn, tr, mJobID, mToBeDeleted)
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

    Private Sub BuildInsertKeyList()
        mToBeInserted = Functions.CreateKeyList()

        For Each n As Integer In mNewSelected
            Dim inclusionID As Integer = n
            ' List.Find returns Integer's default 0 when nothing matches, so 0 means the ID is not
            ' stored yet; a selected ID appearing twice is added twice.
            If mOldSelected.Find(Function(x) x = inclusionID) = 0 Then
                Dim r As DataRow = mToBeInserted.NewRow
                r.Item("ID") = inclusionID
                mToBeInserted.Rows.Add(r)
            End If
        Next
        ' AcceptChanges marks the added rows Unchanged before the table is handed on.
        mToBeInserted.AcceptChanges()
    End Sub

    Private Sub BuildDeleteKeyList()
        mToBeDeleted = Functions.CreateKeyList()

        For Each n As Integer In mOldSelected
            Dim inclusionID As Integer = n
            ' Same test in the other direction: a stored ID with no match in the new selection is
            ' queued for deletion.
            If mNewSelected.Find(Function(x) x = inclusionID) = 0 Then
                Dim r As DataRow = mToBeDeleted.NewRow
                r.Item("ID") = inclusionID
                mToBeDeleted.Rows.Add(r)
            End If
        Next
        mToBeDeleted.AcceptChanges()
    End Sub

End Class
End Namespace
