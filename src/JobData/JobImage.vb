' Loads one job image record by ID into public fields, namely its file path and optional image
' bytes, and reports failure as a returned message instead of throwing.
Imports System.Data.SqlClient


Namespace JobData
Public Class JobImage

    Private JobImageID As Integer
    Public FileName As String
    Public JobImagePhoto As Byte()


    Public Sub New(ByVal gID As Integer)

        JobImageID = gID
    End Sub

    Public Function Load() As String

        Dim cmd As New SqlCommand
        Dim sdr As SqlDataReader = Nothing
        Dim errMsg As String = ""

        Try

            Dim sqlString As String
            sqlString = "prSEL_DALDEFENJobViewImageByID @ID"
            cmd = New SqlCommand(sqlString, New SqlConnection(DatabaseCore.EasyServiceConn))
            cmd.Connection.Open()

            cmd.Parameters.Add("@ID", SqlDbType.Int)
            cmd.Parameters("@ID").Value = JobImageID

            sdr = cmd.ExecuteReader

            While sdr.Read

                FileName = sdr("FilePath").ToString()

                If IsDBNull(sdr("JobImage")) Then

                    JobImagePhoto = Nothing

                Else

                    JobImagePhoto = sdr("JobImage")
                End If

            End While

        Catch ex As Exception

            errMsg = "Error retrieving Job Image. Description = " & ex.Message
        Finally

            cmd.Connection?.Close()
            cmd.Connection?.Dispose()
            cmd.Dispose()
            If sdr IsNot Nothing Then sdr.Close()
        End Try

        Return errMsg

    End Function

End Class
End Namespace
