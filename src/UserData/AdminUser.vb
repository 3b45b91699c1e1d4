Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Text

Namespace UserData
   ''' <summary>
   ''' An EasyService user: the login name written on job notes, contact details, the vendor or
   ''' client company the user belongs to, and the shared look-ups and password helpers.
   ''' </summary>
   Public Class AdminUser
      Public Property ID As Integer
      Public Property LoginName As String
      Public Property FirstName As String
      Public Property LastName As String
      Public Property Phone As String
      Public Property Mobile As String
      Public Property Email As String
      Public Property VendorID As Integer
      Public Property ClientCompanyID As Integer

      Public Sub New(ByVal userID As Integer)
         ID = userID
      End Sub

      ''' <summary>
      ''' Fills the user's details by ID. With no row the properties keep their defaults.
      ''' </summary>
      Public Sub LoadUser()
         Dim dr As DataRow = GetUserRow(ID)
         If dr Is Nothing Then Return
         LoginName = dr("UserID").ToString()
         FirstName = dr("FirstName").ToString()
         LastName = dr("LastName").ToString()
         Phone = dr("Phone").ToString()
         Mobile = dr("Mobile").ToString()
         Email = dr("Email").ToString()
         VendorID = CInt(IIf(IsDBNull(dr("VendorID")), 0, dr("VendorID")))
         ClientCompanyID = CInt(IIf(IsDBNull(dr("ClientCompanyID")), 0, dr("ClientCompanyID")))
      End Sub

      ''' <summary>
      ''' The EasyBuild Finance user linked to this user, or 0 when there is none.
      ''' </summary>
      Public Shared Function GetEasyBuildUserID(ByVal userID As Integer) As Integer
         Dim dr As DataRow = GetUserRow(userID)
         If dr Is Nothing OrElse IsDBNull(dr("EasyBuildUserID")) Then Return 0
         Return CInt(dr("EasyBuildUserID"))
      End Function

      ''' <summary>
      ''' The employee's recovery hourly rate set in EasyBuild Finance, or Nothing when not set.
      ''' </summary>
      Public Shared Function GetEmployeeHourlyRate(ByVal userID As Integer) As Decimal?
         Dim dr As DataRow = GetUserRow(userID)
         If dr Is Nothing OrElse IsDBNull(dr("HourlyRate")) Then Return Nothing
         Return CDec(dr("HourlyRate"))
      End Function

      Public Shared Function GetEmailAddress(ByVal userID As Integer) As String
         Dim dr As DataRow = GetUserRow(userID)
         If dr Is Nothing Then Return String.Empty
         Return dr("Email").ToString()
      End Function

      Public Shared Sub SetLastLoggedIn(ByVal userID As Integer, ByVal loggedIn As DateTime)
         Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlCommand("prUPD_DALDEFENUserLastLoggedIn", cn)
               cmd.CommandType = CommandType.StoredProcedure
               cmd.Parameters.AddWithValue("@UserID", userID)
               cmd.Parameters.AddWithValue("@LastLoggedIn", loggedIn)
               cmd.Connection.Open()
               cmd.ExecuteNonQuery()
            End Using
         End Using
      End Sub

      ''' <summary>
      ''' Stores a new salt and the password hashed with it, so the next login takes the SHA-256 path.
      ''' </summary>
      Public Shared Sub UpdateUserPassword(ByVal password As String, ByVal userID As Integer)
         Dim salt As String = GetNewSalt()
         Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlCommand("prUPD_DALDEFENUserPassword", cn)
               cmd.CommandType = CommandType.StoredProcedure
               cmd.Parameters.AddWithValue("@UserID", userID)
               cmd.Parameters.AddWithValue("@Password", HashPassword(password, salt))
               cmd.Parameters.AddWithValue("@Salt", salt)
               cmd.Connection.Open()
               cmd.ExecuteNonQuery()
            End Using
         End Using
      End Sub

      ''' <summary>
      ''' Sets the user's availability inside the caller's transaction.
      ''' </summary>
      Public Shared Sub SaveUserAvailable(ByVal userID As Integer, ByVal available As Boolean, ByVal cn As SqlConnection, ByVal trans As SqlTransaction)
         Using cmd As New SqlCommand("prUPD_DALDEFENUserAvailable", cn, trans)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@UserID", userID)
            cmd.Parameters.AddWithValue("@Available", available)
            cmd.ExecuteNonQuery()
         End Using
      End Sub

      ''' <summary>
      ''' Lowercase hex SHA-256 of the UTF-8 bytes of salt followed by password, as LoginDetails checks it.
      ''' </summary>
      Public Shared Function HashPassword(ByVal password As String, ByVal salt As String) As String
         Dim hash() As Byte = SHA256.HashData(Encoding.UTF8.GetBytes(salt & password))
         Return Convert.ToHexString(hash).ToLowerInvariant()
      End Function

      Public Shared Function GetNewSalt() As String
         Return Convert.ToBase64String(RandomNumberGenerator.GetBytes(24))
      End Function

      Private Shared Function GetUserRow(ByVal userID As Integer) As DataRow
         Dim dt As New DataTable
         Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlCommand("prSEL_DALDEFENUserByID", cn)
               cmd.CommandType = CommandType.StoredProcedure
               cmd.Parameters.AddWithValue("@ID", userID)
               Using da As New SqlDataAdapter(cmd)
                  da.Fill(dt)
               End Using
            End Using
         End Using
         If dt.Rows.Count = 0 Then Return Nothing
         Return dt.Rows(0)
      End Function
   End Class
End Namespace
