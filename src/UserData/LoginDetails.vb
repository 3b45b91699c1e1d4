Imports System.Data.Sqlclient
Imports System.Data
Imports System.Security.Cryptography
Imports System.Text
Imports Core

Namespace UserData
   Public Class LoginDetails

      ''' <summary>
      ''' Validates the users credentials from the login page
      ''' </summary>
      ''' <param name="userName">User Name entered</param>
      ''' <param name="password">Password entered</param>
      ''' <returns>True if valid, otherwise false</returns>
      ''' <remarks></remarks>
      Public Shared Function ValidateLogin(ByVal userName As String, ByVal password As String, ByRef storedCredentials As Specialized.NameValueCollection) As Boolean
         Dim res = False

         storedCredentials = GetCredentials(userName)

         If storedCredentials.Count > 0 Then
            If storedCredentials("Salt").Equals(String.Empty) Then
               res = ValidateBySHA1(password, storedCredentials)
               If res = True Then
                  UpdatePassword(password, CInt(storedCredentials("UserID")))
               Else
                  res = False
               End If
            Else
               res = ValidateBySHA256(password, storedCredentials)
            End If
         Else
            res = False
         End If


         If res = True Then
            AdminUser.SetLastLoggedIn(CInt(storedCredentials("UserID")), DateTime.Now)
            storedCredentials.Add("Rating", CInt(Functions.RatePassword(password)).ToString)
         End If

         Return res
      End Function

      Public Shared Function GetValidUser(ByVal username As String, ByRef userID As Integer, ByRef userExists As Boolean, ByRef emailExists As Boolean) As AdminUser
         Dim emailAddress As String = String.Empty
         Dim credentials As Specialized.NameValueCollection = GetCredentials(username)
         Dim user As New AdminUser(userID)
         If credentials.Count > 0 Then
            userID = CInt(credentials.Item("UserID"))
            user.ID = userID
            user.LoadUser()
            emailAddress = user.Email
            userExists = True
            emailExists = Functions.IsEmailAddress(emailAddress)
         Else
            userExists = False
            emailExists = False
            userID = 0
         End If

         Return user
      End Function

      ''' <summary>
      ''' Generates the Reset Password url as well as the token for forgot password
      ''' </summary>
      ''' <param name="userID">User ID for token reference</param>
      ''' <param name="url">Url to parse and add ForgotPassword page to</param>
      ''' <returns>Reset Password Url</returns>
      ''' <remarks>Also saves the token to the database</remarks>
      Public Shared Function GenerateResetPasswordLink(ByVal userID As Integer, ByVal url As String) As String
         Dim res As String = String.Empty
         Dim token As String

         res = url.Replace("Login.aspx", String.Empty)
         res = res.Replace("login.aspx", String.Empty)
         res &= "Admin/ForgottenPassword.aspx?token={0}"
         token = AdminUser.GetNewSalt()
         token = AdminUser.HashPassword("", token)

         res = String.Format(res, token)

         Dim expiry As DateTime = DateTime.Now.AddDays(1)

         SaveForgotPasswordToken(userID, token, expiry)

         Return res
      End Function


      Public Shared Sub UpdateAcceptTerms(ByVal UserID As Integer)
         Using cn As New System.Data.SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)

            Using cmd As New System.Data.SqlClient.SqlCommand("prUPD_DALDEFENUsersTerms", cn)

               cmd.CommandType = System.Data.CommandType.StoredProcedure
               cmd.Parameters.AddWithValue("@UserID", UserID)


               cmd.Connection.Open()
               cmd.ExecuteNonQuery()

            End Using
         End Using
      End Sub


      ''' <summary>
      ''' Returns the User ID and if the token has expired, or an empty string if invalid
      ''' </summary>
      ''' <param name="token">Token to check</param>
      ''' <param name="userID">Reference to user ID that is filled in when the method is called</param>
      ''' <param name="expiry">Reference to the expiry of the token filled in when the method is called</param>
      ''' <returns>True if token is OK, otherwise false</returns>
      ''' <remarks></remarks>
      Public Shared Function GetUserIDFromToken(ByVal token As String, ByRef userID As Integer, ByRef expiry As DateTime) As Boolean
         Dim retVal As Boolean = False

         Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlCommand("prSEL_DALDEFENUserByForgotPasswordToken", cn)
               cmd.Connection.Open()
               cmd.CommandType = CommandType.StoredProcedure
               cmd.Parameters.AddWithValue("@ForgotPasswordToken", token)
               Using dr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                  Do While dr.Read()
                     retVal = True

                     userID = CInt(IIf(IsDBNull(dr.Item("ID")), 0, dr.Item("ID")))
                     expiry = CDate(IIf(IsDBNull(dr.Item("ForgotTokenExpiry")), Date.MinValue, dr.Item("ForgotTokenExpiry")))
                  Loop
               End Using
            End Using
         End Using

         Return retVal
      End Function

      ''' <summary>
      ''' Saves the forgot password token to the database
      ''' </summary>
      ''' <param name="userID">User ID</param>
      ''' <param name="token">Generated token</param>
      ''' <param name="tokenExpiry">Expiry Date/Time of token or nothing to clear the token</param>
      ''' <remarks></remarks>
      Public Shared Sub SaveForgotPasswordToken(ByVal userID As Integer, ByVal token As String, ByVal tokenExpiry As Nullable(Of DateTime))
         Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            UpdateUserPasswordToken(cn, Nothing, userID, token, tokenExpiry)
         End Using
      End Sub

      ''' <summary>
      ''' Updates the User Password
      ''' </summary>
      ''' <param name="password">New Password</param>
      ''' <param name="userID">User ID</param>
      ''' <remarks></remarks>
      Private Shared Sub UpdatePassword(ByVal password As String, ByVal userID As Integer)
         AdminUser.UpdateUserPassword(password, userID)
      End Sub

      ''' <summary>
      ''' Validates the password by SHA1
      ''' </summary>
      ''' <param name="password">Password</param>
      ''' <param name="storedCredentials">Stored Credentials</param>
      ''' <returns>True if Valid, otherwise false</returns>
      ''' <remarks></remarks>
      Private Shared Function ValidateBySHA1(ByVal password As String, ByVal storedCredentials As Specialized.NameValueCollection) As Boolean
         Dim hasher As New SHA1CryptoServiceProvider
         Dim bytes() As Byte = UTF8Encoding.UTF8.GetBytes(password)
         bytes = hasher.ComputeHash(bytes)
         Dim hashedPassword As String = String.Empty
         For Each b As Byte In bytes
            hashedPassword &= b.ToString("x2")
         Next
         If storedCredentials("Password").Equals(hashedPassword) Then
            Return True
         End If
         Return False
      End Function

      ''' <summary>
      ''' Validates the password by SHA256
      ''' </summary>
      ''' <param name="password">Password</param>
      ''' <param name="storedCredentials">Stored Credentials</param>
      ''' <returns>True if Valid, otherwise false</returns>
      ''' <remarks></remarks>
      Private Shared Function ValidateBySHA256(ByVal password As String, ByVal storedCredentials As Specialized.NameValueCollection) As Boolean
         Dim hasher As New SHA256CryptoServiceProvider
         Dim bytes() As Byte = Encoding.UTF8.GetBytes(storedCredentials("Salt") & password)
         bytes = hasher.ComputeHash(bytes)
         Dim hashedPassword As String = String.Empty
         For Each b As Byte In bytes
            hashedPassword &= b.ToString("x2")
         Next
         If storedCredentials("Password").Equals(hashedPassword) Then
            Return True
         End If
         Return False
      End Function

      ''' <summary>
      ''' Retrieves the User Credentials for a specified user name
      ''' </summary>
      ''' <param name="userName">User Name</param>
      ''' <returns>name-value collection of Salt and Password</returns>
      ''' <remarks></remarks>
      Private Shared Function GetCredentials(ByVal userName As String) As Specialized.NameValueCollection
         Dim credentials As New Specialized.NameValueCollection

         Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlCommand("prSEL_DALDEFENUserCredentials", cn)
               cmd.CommandType = CommandType.StoredProcedure
               cmd.Parameters.AddWithValue("@UserName", userName)
               cmd.Parameters.AddWithValue("@Status", True)

               cmd.Connection.Open()
               Using dr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                  Do While dr.Read
                     credentials.Add("Password", dr("Password").ToString())
                     credentials.Add("Salt", CStr(IIf(IsDBNull(dr("Salt")), String.Empty, dr("Salt"))))
                     credentials.Add("UserID", dr("ID").ToString())
                     credentials.Add("UserName", dr("UserID").ToString())
                     credentials.Add("Terms", CStr(IIf(IsDBNull(dr("TermsAccepted")), False, dr("TermsAccepted").ToString)))
                     credentials.Add("ClientID", CStr(IIf(IsDBNull(dr("ClientCompanyID")), 0, dr("ClientCompanyID"))))
                  Loop
               End Using
            End Using
         End Using

         Return credentials
      End Function

      ''' <summary>
      ''' Updates the User Password Token Details
      ''' </summary>
      ''' <param name="cn">SqlConnection</param>
      ''' <param name="tr">SqlTransaction or nothing if there isnt one</param>
      ''' <param name="userID">User ID</param>
      ''' <param name="token">Forgot Password Token</param>
      ''' <param name="expiry">Expiry Date or Nothing</param>
      ''' <remarks></remarks>
      Private Shared Sub UpdateUserPasswordToken(ByVal cn As SqlConnection, ByVal tr As SqlTransaction, ByVal userID As Integer, ByVal token As String, ByVal expiry As Nullable(Of DateTime))
         Using cmd As New SqlCommand("prUPD_DALDEFENUserForgotPassword", cn)
            If cmd.Connection.State <> ConnectionState.Open Then
               cmd.Connection.Open()
            End If
            If tr IsNot Nothing Then
               cmd.Transaction = tr
            End If
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@UserID", userID)
            cmd.Parameters.AddWithValue("@ForgotPasswordToken", IIf(String.IsNullOrEmpty(token), DBNull.Value, token))
            If expiry.HasValue Then
               cmd.Parameters.AddWithValue("@TokenExpiry", expiry.Value)
            Else
               cmd.Parameters.AddWithValue("@TokenExpiry", DBNull.Value)
            End If
            cmd.ExecuteNonQuery()
         End Using
      End Sub

   End Class
End Namespace
