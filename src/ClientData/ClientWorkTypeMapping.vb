' Maps an emergency-works client to the client that handles its scheduled works, using
' prSEL_DALDEFENClientCompanyWorkTypeMap.
Imports System.Data.SqlClient

Namespace ClientData
    Public Class ClientWorkTypeMapping

        Public Shared Function GetMappedScheduledWorksClient(ByVal emergencyWorksClientID As Integer) As Integer
            Dim retVal As Integer = 0

            Using myConn As New SqlConnection(DatabaseCore.EasyServiceConn)

                Using myCmd As New SqlCommand("prSEL_DALDEFENClientCompanyWorkTypeMap", myConn)
                    myCmd.Connection.Open()
                    myCmd.CommandType = CommandType.StoredProcedure

                    myCmd.Parameters.AddWithValue("@EmergencyClientID", emergencyWorksClientID)

                    Using tmpReader As SqlDataReader = myCmd.ExecuteReader(CommandBehavior.CloseConnection)
                        While tmpReader.Read

                            ' With several rows the last one wins, and a null becomes 0.
                            retVal = IIf(IsDBNull(tmpReader("ScheduledClientID")), 0, tmpReader("ScheduledClientID"))

                        End While
                    End Using

                End Using

            End Using

            ' No rows, a null or a stored 0 all fall back to the input, so a client with no
            ' mapping maps to itself: input 42 with no row returns 42.
            If retVal = 0 Then retVal = emergencyWorksClientID

            Return retVal

        End Function

    End Class
End Namespace
