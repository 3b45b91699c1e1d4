' Asks the database whether a date is a public holiday in a given state, and answers True only
' when the procedure returns a nonzero value.
Imports System.Data.SqlClient

Namespace AdminData
    Public Class PublicHoliday
        Public Shared Function IsDatePublicHoliday(ByVal theDate As Date, ByVal stateID As Integer) As Boolean
            Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using cm As New SqlCommand("prSEL_PublicHolidayCheckDate", cn)
                    cm.CommandType = CommandType.StoredProcedure
                    cm.Parameters.AddWithValue("@CheckDate", theDate)
                    cm.Parameters.AddWithValue("@StateID", stateID)
                    cm.Connection.Open()
                    ' When no row comes back the result is Nothing, which CInt turns into 0, so
                    ' both that case and a null result return False.
                    Dim returnValue As Object = cm.ExecuteScalar
                    If IsDBNull(returnValue) Then Return False

                    If CInt(returnValue) = 0 Then Return False
                    Return True

                End Using
            End Using
        End Function
    End Class

End Namespace
