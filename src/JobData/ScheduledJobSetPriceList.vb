' Reads and writes the scheduled set-price products attached to a job through stored procedures.
' The read opens its own connection and returns a map from product ID to quantity for the selected
' rows. The insert, update and delete helpers work on a connection and optional transaction
' supplied by the caller, so several changes can commit or roll back together. Each helper passes
' the whole set-price list as one table-valued parameter.
Imports System.Data.SqlClient

Namespace JobData
Public Class ScheduledJobSetPriceList

    ''' <summary>
    ''' Rows that are not selected, or that have no ID, are skipped, and a missing quantity counts
    ''' as 1. A repeated ID makes Dictionary.Add throw. For example, rows (5, selected, null
    ''' quantity) and (6, not selected, 3) yield {5: 1}.
    ''' </summary>
    Public Shared Function GetJobSetPriceProducts(ByVal jobID As Integer) As Dictionary(Of Integer, Integer)
        Dim dicProducts As New Dictionary(Of Integer, Integer)

        Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlCommand("prSEL_DALDEFENJobViewScheduledSetPriceByJobID", cn)
                cmd.Connection.Open()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@JobID", jobID)

                ' CloseConnection closes the connection when the reader is disposed, before the
                ' outer Using blocks end.
                Using reader As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                    Do While reader.Read
                        Dim selected As Boolean = IIf(IsDBNull(reader("Selected")), False, reader("Selected"))
                        If selected = True Then
                            If (Not IsDBNull(reader("ID"))) Then
                                dicProducts.Add(reader("ID"), IIf(IsDBNull(reader("Quantity")), 1, reader("Quantity")))
                            End If
                        End If
                    Loop
                End Using
            End Using
        End Using
        Return dicProducts
    End Function


#Region "insert, Update, Delete"

    Protected Friend Shared Sub SaveNew(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal jobID As Integer, ByVal userID As Integer, ByVal setPriceList As DataTable)
        Using cmd As SqlCommand = cn.CreateCommand
            ' An already open connection is reused as it is. A connection opened here is not
            ' closed by this method, so the caller stays responsible for closing it.
            If (cn.State <> ConnectionState.Open) Then
                cmd.Connection.Open()
            End If

            If (Not tr Is Nothing) Then
                ' Without a transaction, the procedure runs outside any caller transaction.
                cmd.Transaction = tr
            End If

            cmd.CommandText = "prINS_DALDEFENJobViewScheduledSetPrice"

            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@JobID", jobID)
            cmd.Parameters.AddWithValue("@InsertedByID", userID)

            ' The DataTable's columns must match the procedure's table type in count, order and
            ' type, or execution fails.
            Dim setPriceListParam As New SqlParameter("@SetPriceIDList", SqlDbType.Structured)
            setPriceListParam.Value = setPriceList
            cmd.Parameters.Add(setPriceListParam)


            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Protected Friend Shared Sub Update(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal jobID As Integer, ByVal setPriceList As DataTable)
        Using cmd As SqlCommand = cn.CreateCommand
            If (cn.State <> ConnectionState.Open) Then
                cmd.Connection.Open()
            End If

            If (Not tr Is Nothing) Then
                cmd.Transaction = tr
            End If

            cmd.CommandText = "prUPD_DALDEFENJobViewScheduledSetPrice"
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@JobID", jobID)
            ' Update sends its table under a different parameter name than SaveNew and Delete, so
            ' its DataTable must match this procedure's own table type.
            Dim setPriceListParam As New SqlParameter("@SetPriceIDQtyList", SqlDbType.Structured)
            setPriceListParam.Value = setPriceList
            cmd.Parameters.Add(setPriceListParam)

            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Protected Friend Shared Sub Delete(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal jobID As Integer, ByVal setPriceList As DataTable)
        Using cmd As SqlCommand = cn.CreateCommand
            If (cn.State <> ConnectionState.Open) Then
                cmd.Connection.Open()
            End If

            If (Not tr Is Nothing) Then
                cmd.Transaction = tr
            End If

            cmd.CommandText = "prDEL_DALDEFENJobViewScheduledSetPrice"
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@JobID", jobID)
            Dim setPriceListParam As New SqlParameter("@SetPriceIDList", SqlDbType.Structured)
            setPriceListParam.Value = setPriceList
            cmd.Parameters.Add(setPriceListParam)

            cmd.ExecuteNonQuery()
        End Using
    End Sub

#End Region


End Class
End Namespace
