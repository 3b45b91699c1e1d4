' Builds the list of users assigned to one vendor. A stored procedure returns their IDs, and each
' ID becomes an AdminUser that loads its own details. The vendor ID is fixed at construction, and
' each call to GetEmployeeList rebuilds the list and keeps it in a private field.
Imports System.Data
Imports System.Data.SqlClient
Imports EasyServiceBusiness.UserData

Namespace VendorData
    Public Class VendorUsers
#Region "Constructors"
        Public Sub New(ByVal vendorID As Integer)
            mVendorID = vendorID
        End Sub
#End Region
#Region "Variables"
        Private mVendorID As Integer ' Key
        Private mEmployees As List(Of AdminUser)
#End Region
#Region "Methods"
        ''' <summary>
        ''' Get list of all users assigned to the vendor
        ''' </summary>
        Public Function GetEmployeeList() As List(Of AdminUser)
            Try
                Using conn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using cmd As New SqlCommand("prSEL_DALDEFENUsersByVendorID", conn)
                        cmd.CommandType = Data.CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@VendorID", mVendorID)
                        cmd.Connection.Open()
                        Using reader As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                            ' A new list is made per call, so lists returned earlier are left
                            ' untouched. No rows give an empty list.
                            mEmployees = New List(Of AdminUser)
                            While reader.Read
                                ' CInt throws on a null or non-numeric ID. LoadUser runs for each
                                ' ID before the next row is read.
                                Dim employee As New AdminUser(CInt(reader("ID")))
                                employee.LoadUser()
                                mEmployees.Add(employee)
                            End While
                            reader.Close()
                            Return mEmployees
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                ' Every failure reaches the caller, but Throw ex restarts the exception's stack
                ' trace at this line.
                Throw ex
            End Try
        End Function
#End Region
    End Class
End Namespace
