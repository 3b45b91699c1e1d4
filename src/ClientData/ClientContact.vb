' Asks the prSEL_DALDEFENClientContactByNominatedZaldenix stored procedure for a client's
' nominated contact and returns it as an Integer, opening and disposing its own connection from
' DatabaseCore.EasyServiceConn on each call.
Imports System.Data.SqlClient

Namespace ClientData
    Public Class ClientContact


        Public Shared Function GetNominatedZaldenixContact(ByVal clientID As Integer) As Integer
            Using myConn As New SqlConnection(DatabaseCore.EasyServiceConn)

                Using myCmd As New SqlCommand("prSEL_DALDEFENClientContactByNominatedZaldenix", myConn)

                    myCmd.CommandType = Data.CommandType.StoredProcedure
                    myCmd.Parameters.AddWithValue("@ClientID", clientID)

                    Dim paramContactID As New System.Data.SqlClient.SqlParameter("@ContactID", Data.SqlDbType.Int)
                    paramContactID.Direction = Data.ParameterDirection.Output
                    myCmd.Parameters.Add(paramContactID)

                    myCmd.Connection.Open()

                    ' The value comes from ExecuteScalar, the first column of the first row, not
                    ' from the @ContactID output parameter; a database null and an empty result
                    ' both end up as 0 once converted to Integer.
                    Dim result As Object = myCmd.ExecuteScalar()

                    If IsDBNull(result) Then
                        Return Nothing
                    Else
                        Return result
                    End If

                End Using

            End Using

        End Function

    End Class
End Namespace
