' Returns one job's email contacts as a DataTable, filled by a stored procedure that takes the job
' ID as @ID.
Namespace JobData
Public Class JobEmail

    Public Shared Function GetEmailContacts(ByVal jobID As Integer) As DataTable
        Dim dt As New DataTable
        Using cn As New SqlClient.SqlConnection(EasyServiceConn)
            Using cmd As New SqlClient.SqlCommand("prSEL_DALDEFENEmailContactsByJobViewID", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@ID", jobID)
                cmd.Connection.Open()
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' The connection is already open, so Fill leaves it open and the Using block
                    ' closes it.
                    da.Fill(dt)
                End Using
            End Using
        End Using
        Return dt
    End Function


End Class
End Namespace
