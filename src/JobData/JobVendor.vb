' Reads and writes the vendor, user and price held on one job view row. Load and Save each have a
' parameterless form that creates its own connection and hands it to the overload taking a
' connection and transaction, so each SQL statement is written once and can also run inside a
' caller's transaction. No method throws: every failure is caught and returned as a message
' string, and an empty string means success, so callers must check the result. Save writes back
' whatever the public fields hold, whether they were loaded or set through the constructor.
Imports System.Data.SqlClient

Namespace JobData
''' <summary>
''' Vendor assignment for one DALDEFENJobView row, keyed by the job view ID given to the constructor.
''' </summary>
Public Class JobVendor
    ''' <summary>
    ''' VendorName has no initializer and stays Nothing until Load runs. A value of 0 in VendorID or
    ''' UserID is written as NULL by Save.
    ''' </summary>
    Public VendorID As Integer = 0, VendorName As String
    Public UserID As Integer = 0
    Public VendorPrice As Decimal = 0.0
    Public ContactName As String = ""
    Public RemitEmail As String = ""

    ''' <summary>
    ''' Set only by the constructors; it is the key in the WHERE clause of both Load and Save.
    ''' </summary>
    Private jobViewID As Integer

#Region "Constructors"
    Public Sub New(gJobViewID As Integer)
        jobViewID = gJobViewID
    End Sub

    ''' <summary>
    ''' Lets a caller prepare values for Save without calling Load first.
    ''' </summary>
    Public Sub New(gJobViewID As Integer, gVendorID As Integer, gUserID As Integer, gVendorPrice As Decimal)
        jobViewID = gJobViewID

        VendorID = gVendorID
        UserID = gUserID
        VendorPrice = gVendorPrice
    End Sub
#End Region

#Region "Methods"
    Public Function Load() As String

        Dim errMessage As String = String.Empty
        Try

            Using cn As New SqlConnection(EasyServiceConn)

                ' The new connection is passed closed, so the overload opens it itself.
                errMessage = Load(cn, Nothing)

            End Using

        Catch ex As Exception

            errMessage = "Error occurred while retrieving Vendor Details. Description: " & ex.Message

        End Try

        Return errMessage

    End Function

    ''' <summary>
    ''' A closed cn is opened below and closed again by CloseConnection when the reader is disposed;
    ''' an open cn (the caller's, with its transaction tr) is left open.
    ''' </summary>
    Public Function Load(cn As SqlConnection, tr As SqlTransaction) As String

        Dim errMessage As String = String.Empty
        Try

            Dim strSQL As String
            ' The LEFT JOINs keep the job row when it has no vendor or contact. A vendor with
            ' several contact rows yields several rows, and because there is no ORDER BY, the
            ' contact whose values are kept last is not fixed.
            strSQL = "SELECT v.ID VendorID, v.Name AS VendorName, jv.UserID, jv.VendorPrice, vcon.ContactName, vcon.RemitEmail" & _
                        " FROM DALDEFENJobView jv" & _
                        " LEFT JOIN AttachVendorCompany v ON v.ID = jv.VendorID" & _
                        " LEFT JOIN AttachVendorContact vcon ON vcon.VendorID = jv.VendorID" & _
                        " WHERE jv.ID = @ID"

            Using cmd As New SqlCommand(strSQL, cn)
                cmd.CommandType = CommandType.Text

                cmd.Parameters.AddWithValue("@ID", jobViewID)
                cmd.Transaction = tr
                Dim opened As Boolean = cn.State <> ConnectionState.Open
                If opened Then cmd.Connection.Open()
                Using reader As SqlDataReader = cmd.ExecuteReader(IIf(opened, System.Data.CommandBehavior.CloseConnection, System.Data.CommandBehavior.Default))
                    ' If no row matches, the fields keep their earlier values and the method still
                    ' returns an empty string.
                    While reader.Read()
                        ' A NULL VendorID leaves the current field value in place rather than
                        ' resetting it to 0.
                        If Not IsDBNull(reader.Item("VendorID")) Then VendorID = CType(reader.Item("VendorID"), Integer)
                        ' ToString on DBNull gives "", so VendorName becomes empty, not Nothing,
                        ' when there is no vendor.
                        VendorName = reader.Item("VendorName").ToString()
                        ContactName = reader.Item("ContactName").ToString()
                        RemitEmail = reader.Item("RemitEmail").ToString()
                        If Not IsDBNull(reader.Item("UserID")) Then UserID = CType(reader.Item("UserID"), Integer)
                        ' IIf returns Object, which is converted to Decimal on assignment; a NULL
                        ' price becomes 0.
                        VendorPrice = IIf(IsDBNull(reader.Item("VendorPrice")), 0, reader.Item("VendorPrice"))
                    End While
                End Using
            End Using

        Catch ex As Exception

            errMessage = "Error occurred while retrieving Vendor Details. Description: " & ex.Message

        End Try

        Return errMessage

    End Function

    ''' <summary>
    ''' Unlike the parameterless Load, this opens the connection first, because the Save overload
    ''' never opens it.
    ''' </summary>
    Public Function Save(Optional ByVal ClearJobRejectedTime As Boolean = False) As String

        Dim errMessage As String = String.Empty
        Try

            Using cn As New SqlConnection(EasyServiceConn)
                cn.Open()
                errMessage = Save(cn, Nothing, ClearJobRejectedTime)
            End Using

        Catch ex As Exception

            errMessage = "Error occurred while saving Vendor Details. Description: " & ex.Message

        End Try

        Return errMessage

    End Function

    ''' <summary>
    ''' cn must already be open; tr is applied only when it is given.
    ''' </summary>
    Public Function Save(ByVal cn As SqlConnection,
                          ByVal tr As SqlTransaction,
                          Optional ByVal ClearJobRejectedTime As Boolean = False) As String

        Dim errMessage As String = String.Empty
        Try

            Dim strSQL As String
            ' The JR_DateTime clause is a fixed literal, added only when ClearJobRejectedTime is
            ' True.
            strSQL = "UPDATE DALDEFENJobView" & _
                            " SET VendorID = @VendorID" & _
                            ", UserID = @UserID" & _
                            ", VendorPrice = @VendorPrice" &
                            IIf(ClearJobRejectedTime, ", JR_DateTime = null", "") &
                      " WHERE ID = @ID"

            Using cmd As New SqlCommand(strSQL, cn)
                If Not tr Is Nothing Then cmd.Transaction = tr

                cmd.CommandType = CommandType.Text

                cmd.Parameters.Add("@ID", SqlDbType.Int)
                cmd.Parameters("@ID").Value = jobViewID

                cmd.Parameters.Add("@VendorID", SqlDbType.Int)
                ' An Integer equals Nothing when it is 0, so VendorID 0 is stored as NULL, while
                ' 15 is stored as 15.
                cmd.Parameters("@VendorID").Value = IIf(VendorID = Nothing, DBNull.Value, VendorID)

                cmd.Parameters.Add("@UserID", SqlDbType.Int)
                cmd.Parameters("@UserID").Value = IIf(UserID = Nothing, DBNull.Value, UserID)

                ' The price is always sent as a value; 0 is written as 0, not NULL.
                cmd.Parameters.AddWithValue("@VendorPrice", VendorPrice)

                cmd.ExecuteNonQuery()
            End Using

        Catch ex As Exception

            errMessage = "Error occurred while saving Vendor Details. Description: " & ex.Message

        End Try

        Return errMessage

    End Function
#End Region

End Class
End Namespace
