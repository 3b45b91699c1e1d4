Imports System.Data
Imports Core

Namespace UserData
   ''' <summary>
   ''' Management and Administration of User Permissions
   ''' </summary>
   ''' <remarks></remarks>
   Public Class UserAdminPermissions

      ''' <summary>
      ''' Plain data holder built once per row by GetAllUserPermissions. PermissionID and GroupID
      ''' are only assigned after the raw database integers pass an Enum.IsDefined check, and UserID
      ''' is 0 when the row carries a null user.
      ''' </summary>
      Public Class Permission
         Public PermissionID As Enums.UserPermissions
         Public PermissionName As String
         Public GroupID As Enums.UserPermissionHeaders
         Public GroupName As String
         Public UserID As Integer
      End Class

      ''' <summary>
      ''' Returns all the User Permission records for the specified User
      ''' </summary>
      ''' <param name="userID">User ID</param>
      ''' <returns></returns>
      ''' <remarks></remarks>
      Public Shared Function GetAllUserPermissions(ByVal userID As Integer) As List(Of Permission)
         ' Each row becomes one Permission. Any ID or HeaderID without a matching enum member
         ' aborts the whole load with an exception, so a partial list is never returned.
         Dim perms As New List(Of Permission)

         Using cn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlClient.SqlCommand("prSEL_MenuDALDEFENUserPermission", cn)
               Dim heading As Integer
               Dim perm As Permission
               Dim permValue As Integer

               cmd.CommandType = CommandType.StoredProcedure
               cmd.Parameters.AddWithValue("@UserID", userID)

               cmd.Connection.Open()
               Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                  Do While dr.Read
                     perm = New Permission
                     ' The raw integers are kept apart from the enum fields so they can be
                     ' validated before the cast.
                     permValue = CInt(dr("ID"))
                     perm.PermissionName = CStr(dr("Name"))
                     heading = CInt(dr("HeaderID"))
                     perm.GroupName = CStr(dr("GroupName"))
                     ' A null UserID column maps to 0 instead of making CInt fail on DBNull.
                     perm.UserID = CInt(If(IsDBNull(dr("UserID")), 0, dr("UserID")))

                     ' CType from Integer to an enum accepts any number, so this check is what
                     ' rejects unknown values. For example, if the row's ID is 9999 and the enum
                     ' has no member with that value, the exception message ends in Value : 9999.
                     If [Enum].IsDefined(GetType(Enums.UserPermissions), permValue) Then
                        perm.PermissionID = CType(permValue, Enums.UserPermissions)
                     Else
                        Throw New TypeLoadException("User Permission loaded from database not in UserPermissions enum. Value : " & permValue.ToString)
                     End If

                     If [Enum].IsDefined(GetType(Enums.UserPermissionHeaders), heading) Then
                        perm.GroupID = CType(heading, Enums.UserPermissionHeaders)
                     Else
                        Throw New TypeLoadException("User Permission Header loaded from database not in UserPermissionHeaders enum. Value : " & heading.ToString)
                     End If

                     perms.Add(perm)
                  Loop
               End Using
            End Using
         End Using

         Return perms
      End Function

      ''' <summary>
      ''' Saves User Permissions, updating appropriate audit records
      ''' </summary>
      ''' <param name="newPermissions">New Permissions</param>
      ''' <param name="removePermissions">Permissions to be removed</param>
      ''' <param name="ChangedBy">Change performed by</param>
      ''' <param name="userID">User ID</param>
      ''' <returns>Empty string on success. Otherwise error message.</returns>
      ''' <remarks></remarks>
      Public Shared Function Save(ByVal newPermissions As DataTable, ByVal removePermissions As DataTable, ByVal changedBy As Integer, ByVal userID As Integer) As String
         ' An empty string signals success. Callers must inspect the returned text, because
         ' failures are caught rather than thrown.
         Dim res As String = ""

         Using cn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
            ' The connection has to be open before BeginTransaction can start a local transaction
            ' on it.
            cn.Open()

            Using trn = cn.BeginTransaction
               Try
                  ' All four steps share one connection and one transaction, and each helper sets
                  ' the transaction on its command. SqlClient refuses to run a command on a
                  ' connection with a pending local transaction unless the command's Transaction
                  ' is set. Inserts and their audit rows run first, then deletions and theirs, so
                  ' any failure undoes every change and every audit row together.
                  SaveNew(newPermissions, userID, cn, trn)
                  SaveAuditHistory(newPermissions, changedBy, Enums.UserPermissionAction.Add, userID, cn, trn)
                  DeleteRemoved(removePermissions, userID, cn, trn)
                  SaveAuditHistory(removePermissions, changedBy, Enums.UserPermissionAction.Remove, userID, cn, trn)
                  trn.Commit()

               Catch ex As Exception
                  ' Rollback undoes every step that ran. The exception's message is folded into
                  ' the returned text, and the exception itself is not rethrown.
                  trn.Rollback()
                  res = "Internal error saving permissions : " & ex.Message
               End Try
            End Using

         End Using

         Return res
      End Function

      ''' <summary>
      ''' Saves the new Permissions
      ''' </summary>
      ''' <param name="newPermissions">List of new Permissions</param>
      ''' <param name="userID">User ID</param>
      ''' <param name="cn">Connection</param>
      ''' <param name="trans">Transaction</param>
      ''' <remarks></remarks>
      Private Shared Sub SaveNew(ByVal newPermissions As DataTable, ByVal userID As Integer, ByVal cn As SqlClient.SqlConnection, ByVal trans As SqlClient.SqlTransaction)
         ' The whole DataTable is sent in one call as a table-valued parameter, so its columns
         ' must line up with the table type the stored procedure declares. An empty table still
         ' runs the procedure.
         Using cmd As New SqlClient.SqlCommand("prINS_DALDEFENUserPermission", cn)
             Dim para As SqlClient.SqlParameter

             cmd.Transaction = trans
             cmd.CommandType = CommandType.StoredProcedure
             cmd.Parameters.AddWithValue("@UserID", userID)
             para = New SqlClient.SqlParameter("@Permissions", SqlDbType.Structured)
             para.Value = newPermissions
             cmd.Parameters.Add(para)

             ' Save hands over a connection that is already open, so this branch is normally
             ' skipped. Calling Open on an open connection would throw InvalidOperationException.
             If cmd.Connection.State <> ConnectionState.Open Then
                cmd.Connection.Open()
             End If

             cmd.ExecuteNonQuery()
          End Using
      End Sub

      ''' <summary>
      ''' Removes any Permissions that the User no longer requires
      ''' </summary>
      ''' <param name="removePermissions">List of Permissions to be removed</param>
      ''' <param name="userID">User ID</param>
      ''' <param name="cn">Connection</param>
      ''' <param name="trans">Transaction</param>
      ''' <remarks></remarks>
      Private Shared Sub DeleteRemoved(ByVal removePermissions As DataTable, ByVal userID As Integer, ByVal cn As SqlClient.SqlConnection, ByVal trans As SqlClient.SqlTransaction)
         ' Mirrors SaveNew but uses the delete procedure. It takes the same @UserID and
         ' table-valued @Permissions and runs inside the caller's transaction, so it commits or
         ' rolls back with the inserts.
         Using cmd As New SqlClient.SqlCommand("prDEL_DALDEFENUserPermission", cn)
            Dim para As SqlClient.SqlParameter

            cmd.Transaction = trans
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@UserID", userID)
            para = New SqlClient.SqlParameter("@Permissions", SqlDbType.Structured)
            para.Value = removePermissions
            cmd.Parameters.Add(para)

            ' This is the same guard as in SaveNew; under Save the connection is already open.
            If cmd.Connection.State <> ConnectionState.Open Then
               cmd.Connection.Open()
            End If

            cmd.ExecuteNonQuery()
         End Using
      End Sub

      ''' <summary>
      ''' Saves Audit History for User Permissions
      ''' </summary>
      ''' <param name="changedPermissions">Changed Permissions</param>
      ''' <param name="changedBy">Changed By</param>
      ''' <param name="action">Changed Action</param>
      ''' <param name="userID">User ID</param>
      ''' <param name="cn">Connection</param>
      ''' <param name="trans">Transaction</param>
      ''' <remarks></remarks>
      Private Shared Sub SaveAuditHistory(ByVal changedPermissions As DataTable, ByVal changedBy As Integer, ByVal action As Integer, ByVal userID As Integer, ByVal cn As SqlClient.SqlConnection, ByVal trans As SqlClient.SqlTransaction)
         ' Save calls this twice, once with the added rows and Add and once with the removed rows
         ' and Remove. The action arrives as the enum's underlying integer, so both audit calls
         ' share one procedure.
         Using cmd As New SqlClient.SqlCommand("prINS_DALDEFENUserPermissionHistory", cn)
            Dim para As SqlClient.SqlParameter

            ' Without the transaction set, the audit insert would fail on the connection that Save
            ' holds in a transaction.
            cmd.Transaction = trans
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@UserID", userID)
            cmd.Parameters.AddWithValue("@ChangedBy", changedBy)
            cmd.Parameters.AddWithValue("@Action", action)
            para = New SqlClient.SqlParameter("@Permissions", SqlDbType.Structured)
            para.Value = changedPermissions
            cmd.Parameters.Add(para)

            If cmd.Connection.State <> ConnectionState.Open Then
               cmd.Connection.Open()
            End If

            cmd.ExecuteNonQuery()
         End Using
      End Sub

      ''' <summary>
      ''' Returns the Audit history for a specified User
      ''' </summary>
      ''' <param name="userID">User ID</param>
      ''' <param name="sortColumn">Sort Column</param>
      ''' <param name="sortDir">Sort Direction</param>
      ''' <returns>Audit History</returns>
      ''' <remarks></remarks>
      Public Shared Function GetAuditHistory(ByVal userID As Integer, ByVal sortColumn As String, ByVal sortDir As String) As DataTable
         ' Fill loads the procedure's result sets into the DataSet. Because the connection is
         ' opened explicitly first, Fill leaves it open and the Using block closes it.
         Dim ds As New DataSet()

         Using cn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlClient.SqlCommand("prSEL_DALDEFENUserPermissionHistory", cn)
               cmd.CommandType = CommandType.StoredProcedure
               cmd.Parameters.AddWithValue("@UserID", userID)

               cmd.Connection.Open()
               Using da As New SqlClient.SqlDataAdapter(cmd)
                  da.Fill(ds)
               End Using
            End Using
         End Using

         ' Only the DefaultView is sorted, not the table's rows, so callers must read through
         ' DefaultView to see the order. The sort text joins column and direction: for example,
         ' Name and DESC give Name DESC. An empty sortDir leaves a trailing space and sorts
         ' ascending. The column must exist in the result, or assigning Sort throws.
         If sortColumn <> "" Then
            ds.Tables(0).DefaultView.Sort = sortColumn & " " & sortDir
         End If

         ' Only the first result set is returned, and it carries the sort settings on its view.
         Return ds.Tables(0)
      End Function

      ''' <summary>
      ''' Loads all the User Permissions for specified User and Permission Group
      ''' </summary>
      ''' <param name="userID">User ID</param>
      ''' <param name="headerID">Permission Header ID</param>
      ''' <returns>List of User Permissions</returns>
      ''' <remarks></remarks>
      Public Shared Function GetUserPermissions(ByVal userID As Integer, ByVal headerID As Enums.UserPermissionHeaders) As List(Of Enums.UserPermissions)
         ' Uses the same procedure as the single-argument overload, with @HeaderID added as the
         ' enum's integer value. Rows are validated one by one, and any unknown ID throws and
         ' discards the list.
         Dim perms As New List(Of Enums.UserPermissions)

         Using cn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlClient.SqlCommand("prSEL_DALDEFENUserPermission", cn)
               Dim value As Integer

               cmd.CommandType = CommandType.StoredProcedure
               cmd.Parameters.AddWithValue("@UserID", userID)
               cmd.Parameters.AddWithValue("@HeaderID", CInt(headerID))

               cmd.Connection.Open()
               Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                  Do While dr.Read
                     value = CInt(dr("ID"))
                     If [Enum].IsDefined(GetType(Enums.UserPermissions), value) Then
                        perms.Add(CType(value, Enums.UserPermissions))
                     Else
                        Throw New TypeLoadException("User Permission loaded from database not in UserPermissions enum. Value : " & value.ToString)
                     End If

                  Loop
               End Using
            End Using
         End Using

         Return perms
      End Function

      ''' <summary>
      ''' Loads all the User Permissions for specified User
      ''' </summary>
      ''' <param name="userID">User ID</param>
      ''' <returns>List of User Permissions</returns>
      ''' <remarks></remarks>
      Public Shared Function GetUserPermissions(ByVal userID As Integer) As List(Of Enums.UserPermissions)
         ' Sends only @UserID to the same procedure used by the other overloads and by
         ' UserHasPermission. The result is just the validated IDs, without names or groups.
         Dim perms As New List(Of Enums.UserPermissions)

         Using cn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlClient.SqlCommand("prSEL_DALDEFENUserPermission", cn)
               Dim value As Integer

               cmd.CommandType = CommandType.StoredProcedure
               cmd.Parameters.AddWithValue("@UserID", userID)

               cmd.Connection.Open()
               Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                  Do While dr.Read
                     value = CInt(dr("ID"))
                     If [Enum].IsDefined(GetType(Enums.UserPermissions), value) Then
                        perms.Add(CType(value, Enums.UserPermissions))
                     Else
                        Throw New TypeLoadException("User Permission loaded from database not in UserPermissions enum. Value : " & value.ToString)
                     End If

                  Loop
               End Using
            End Using
         End Using

         Return perms
      End Function

      ''' <summary>
      ''' Loads all the User Permissions for specified User and speficied Permissions
      ''' </summary>
      ''' <param name="userID">User ID</param>
      ''' <param name="permissions">Permission List</param>
      ''' <returns>List of User Permissions</returns>
      ''' <remarks></remarks>
      Public Shared Function GetUserPermissions(ByVal userID As Integer, ByVal permissions As DataTable) As List(Of Enums.UserPermissions)
         ' Sends the requested permissions as a table-valued parameter and reads the
         ' PermissionDetailID column rather than ID, so this procedure's result shape differs from
         ' the other overloads.
         Dim perms As New List(Of Enums.UserPermissions)

         Using cn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlClient.SqlCommand("prSEL_DALDEFENUserPermissionsByPermissionList", cn)
               Dim value As Integer
               Dim para As SqlClient.SqlParameter

               cmd.CommandType = CommandType.StoredProcedure
               cmd.Parameters.AddWithValue("@UserID", userID)
               para = New SqlClient.SqlParameter("@Permissions", SqlDbType.Structured)
               para.Value = permissions
               cmd.Parameters.Add(para)

               cmd.Connection.Open()
               Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                  Do While dr.Read
                     value = CInt(dr("PermissionDetailID"))
                     ' Any value without an enum member throws, so one bad row fails the whole
                     ' call.
                     If [Enum].IsDefined(GetType(Enums.UserPermissions), value) Then
                        perms.Add(CType(value, Enums.UserPermissions))
                     Else
                        Throw New TypeLoadException("User Permission loaded from database not in UserPermissions enum. Value : " & value.ToString)
                     End If
                  Loop
               End Using
            End Using
         End Using

         Return perms
      End Function

      ''' <summary>
      ''' Checks whether the user has permission to view the specified section or function
      ''' </summary>
      ''' <param name="userid">User ID</param>
      ''' <param name="permission">Requested Permission Detail ID</param>
      ''' <returns></returns>
      ''' <remarks></remarks>
      Public Shared Function UserHasPermission(ByVal userid As Integer, ByVal permission As Enums.UserPermissions) As Boolean
         ' Reuses the same procedure with @PermissionDetailID added. ExecuteScalar gives the first
         ' column of the first row, or Nothing when no row comes back, so the answer depends only
         ' on whether a row is returned, not on its value.
         Using cn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
            Using cmd As New SqlClient.SqlCommand("prSEL_DALDEFENUserPermission", cn)
               Dim result As Object
               cmd.CommandType = CommandType.StoredProcedure
               cmd.Parameters.AddWithValue("@UserID", userid)
               cmd.Parameters.AddWithValue("@PermissionDetailID", CInt(permission))

               cmd.Connection.Open()
               result = cmd.ExecuteScalar()
               ' A row whose first column is null yields DBNull rather than Nothing, so it still
               ' counts as True.
               If result Is Nothing Then
                  Return False
               Else
                  Return True
               End If

            End Using
         End Using

      End Function

   End Class
End Namespace
