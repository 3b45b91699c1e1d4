Imports System.Data
Imports System.Data.SqlClient

Namespace UserData
''' <summary>
''' Holds a shared lookup that reads a post code from one of two location tables, chosen by the
''' contact type.
''' </summary>
Public Class ContactAddress

    ''' <summary>
    ''' Gets the Post Code for a specified Contact
    ''' </summary>
    ''' <param name="ID">City or Suburb ID</param>
    ''' <param name="Type">Type of Contact</param>
    ''' <returns>Post Code</returns>
    ''' <remarks></remarks>
    Public Shared Function GetPostCode(ByVal ID As Integer, ByVal Type As Enums.ContactType) As String

        Dim strsql As String = String.Empty
        Dim res As String = String.Empty

        ' The type only chooses the table; both queries take the same @ID parameter, which is
        ' bound below as an integer.
        Select Case Type
            Case Enums.ContactType.City
                strsql = "SELECT postcode FROM AttachMenuCountryStateCity WHERE ID = @ID"
            Case Enums.ContactType.Suburb
                strsql = "SELECT postcode FROM AttachMenuCountryStateCitySuburb WHERE ID = @ID"
        End Select

        Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlCommand(strsql, cn)
                cmd.CommandType = CommandType.Text
                cmd.Parameters.AddWithValue("@ID", ID)

                cmd.Connection.Open()
                ' CloseConnection closes the connection when the reader is disposed. If several
                ' rows match, each one overwrites res, so the last row read is returned.
                Using dr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                    While dr.Read
                        res = dr("postcode").ToString
                    End While
                End Using
            End Using
        End Using

        ' An empty string comes back when no row matches the ID.
        Return res
    End Function

End Class
End Namespace
