' Reads a job's scheduled inclusion rows either as a whole table or as the list of IDs marked
' selected, and inserts or deletes a set of inclusion IDs for that job. The two readers open and
' close their own connections. The two writers run on a caller's connection and optional
' transaction, opening the connection if needed but never closing it, so several changes can
' commit together. The ID sets reach the server as table-valued parameters built by the caller.
Imports System.data.SqlClient

Namespace JobData
    Public Class ScheduledJobInclusions

#Region " Data Retrieval Functions "

        ''' <summary>
        ''' Returns the procedure's first result set as it comes, selected and unselected rows
        ''' alike.
        ''' </summary>
        Public Shared Function GetJobInclusionsDT(ByVal jobID As Integer) As DataTable

            Dim ds As New DataSet

            Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using cmd As New SqlCommand("prSEL_DALDEFENJobViewScheduledInclusionByJobID", cn)
                    cmd.Connection.Open()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@JobID", jobID)

                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(ds)
                    End Using
                End Using
            End Using

            Return ds.Tables(0)

        End Function

        ''' <summary>
        ''' Calls the same procedure as GetJobInclusionsDT but keeps, in reader order, only the IDs
        ''' of rows whose Selected column is true.
        ''' </summary>
        Public Shared Function GetJobInclusions(ByVal jobID As Integer) As List(Of Integer)

            Dim idList As New List(Of Integer)

            Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using cmd As New SqlCommand("prSEL_DALDEFENJobViewScheduledInclusionByJobID", cn)
                    cmd.Connection.Open()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@JobID", jobID)

                    ' CloseConnection closes the connection as soon as the reader is disposed,
                    ' ahead of the outer Using.
                    Using reader As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                        Do While reader.Read
                            ' A null Selected counts as False, and a selected row with a null ID
                            ' is skipped; for rows (5, True), (7, Selected null), (9, False) the
                            ' result is {5}.
                            If CBool(IIf(IsDBNull(reader.Item("Selected")), False, reader.Item("Selected"))) Then
                                If Not IsDBNull(reader.Item("ID")) Then idList.Add(CInt(reader.Item("ID")))
                            End If
                        Loop
                    End Using

                End Using
            End Using

            Return idList

        End Function

#End Region

#Region " Data Manipulation Functions "

        Protected Friend Shared Sub SaveNew(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal jobID As Integer, ByVal userID As Integer, ByVal inclusionNotesList As DataTable)

            Using cmd As SqlCommand = cn.CreateCommand
                If Not cn.State = ConnectionState.Open Then cmd.Connection.Open()
                If tr IsNot Nothing Then cmd.Transaction = tr
                cmd.CommandText = "prINS_DALDEFENJobViewScheduledInclusion"
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@JobID", jobID)
                cmd.Parameters.AddWithValue("@InsertedByID", userID)
                ' The DataTable goes as a table-valued parameter, so its columns must match the
                ' table type the procedure declares.
                Dim idListParam As New SqlParameter("@InclusionIDList", SqlDbType.Structured)
                idListParam.Value = inclusionNotesList
                cmd.Parameters.Add(idListParam)

                cmd.ExecuteNonQuery()
            End Using

        End Sub

        ''' <summary>
        ''' Same shape as SaveNew minus the user ID; the same table-valued parameter name carries
        ''' the inclusion IDs to remove for the job.
        ''' </summary>
        Protected Friend Shared Sub Delete(ByVal cn As SqlConnection, ByVal trans As SqlTransaction, ByVal jobID As Integer, ByVal noteIDKeyList As DataTable)

            Using cmd As SqlCommand = cn.CreateCommand
                If Not cn.State = ConnectionState.Open Then cmd.Connection.Open()
                If Not trans Is Nothing Then cmd.Transaction = trans
                cmd.CommandText = "prDEL_DALDEFENJobViewScheduledInclusion"
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@JobID", jobID)
                Dim idListParam As New SqlParameter("@InclusionIDList", SqlDbType.Structured)
                idListParam.Value = noteIDKeyList
                cmd.Parameters.Add(idListParam)

                cmd.ExecuteNonQuery()
            End Using

        End Sub

#End Region

    End Class

End Namespace
