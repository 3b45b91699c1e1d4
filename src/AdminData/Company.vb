' Reads company records from the database through stored procedures, each call opening its own
' connection with the shared connection string. The functions return a company's details, its
' storm-mode flag, its logo, and SMS and proxy login values. They are independent and can be
' called in any order. Where a query returns several rows, the functions that loop over the reader
' keep the values from the last row.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Math

Namespace AdminData

    Public Class Company
        ''' <summary>
        ''' Holds company details for callers. The constructor sets only ACN and LetterHeadName,
        ''' leaving every other field Nothing until assigned.
        ''' </summary>
        Public Structure CompanyInfo
            Public ACN As String
            Public LetterHeadName As String
            Public Name As String
            Public Address As String
            Public Phone As String
            Public PhoneInternal As String
            Public Fax As String
            Public Sub New(acnValue As String, fullName As String)
                ACN = acnValue
                LetterHeadName = fullName
            End Sub
        End Structure

        ''' <summary>
        ''' Returns the Logo bytes for the company ID in Enums.ZaldenixCompanyID, or Nothing when
        ''' the procedure returns no rows.
        ''' </summary>
        Public Shared Function GetJALVIRENLogo() As Byte()
            Dim logo As Byte() = Nothing
            Using cn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
                Using cmd As New SqlClient.SqlCommand("prSEL_CompanyLogoByCompanyID", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Connection.Open()
                    cmd.Parameters.AddWithValue("@CompanyID", Enums.ZaldenixCompanyID)
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                        ' If there are several rows, each one overwrites logo, so the last row's
                        ' bytes are returned.
                        Do While dr.Read()
                            logo = CType(dr("Logo"), Byte())
                        Loop
                    End Using
                End Using
            End Using

            Return logo
        End Function

        ''' <summary>
        ''' Returns a CompanyInfo built from the row for companyID. With no matching row, the
        ''' structure comes back with every field Nothing rather than empty strings.
        ''' </summary>
        Public Shared Function GetCompanyInfo(companyID As Int32) As CompanyInfo
            Dim companyInfo As New CompanyInfo

            Using cn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
                Using cmd As New SqlClient.SqlCommand("prSEL_CompanyByID", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@ID", companyID)
                    cmd.Connection.Open()
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                        Do While dr.Read()
                            ' Each DBNull column becomes String.Empty, so a found row never leaves
                            ' a field as Nothing.
                            companyInfo.LetterHeadName = CStr(If(IsDBNull(dr.Item("LetterheadName")), String.Empty, dr.Item("LetterheadName")))
                            companyInfo.Name = CStr(If(IsDBNull(dr.Item("Name")), String.Empty, dr.Item("Name")))
                            companyInfo.ACN = CStr(If(IsDBNull(dr.Item("ACN")), String.Empty, dr.Item("ACN")))
                            companyInfo.Phone = CStr(If(IsDBNull(dr.Item("Phone")), String.Empty, dr.Item("Phone")))
                            companyInfo.PhoneInternal = CStr(If(IsDBNull(dr.Item("PhoneInternal")), String.Empty, dr.Item("PhoneInternal")))
                            companyInfo.Fax = CStr(If(IsDBNull(dr.Item("Fax")), String.Empty, dr.Item("Fax")))
                            Dim streetNumber As String = CStr(IIf(IsDBNull(dr.Item("StreetNumber")), String.Empty, dr.Item("StreetNumber")))
                            Dim streetName As String = CStr(IIf(IsDBNull(dr.Item("StreetName")), String.Empty, dr.Item("StreetName")))
                            Dim streetType As String = CStr(IIf(IsDBNull(dr.Item("StreetType")), String.Empty, dr.Item("StreetType")))
                            Dim suburb As String = CStr(IIf(IsDBNull(dr.Item("Suburb")), String.Empty, dr.Item("Suburb")))
                            Dim state As String = CStr(IIf(IsDBNull(dr.Item("State")), String.Empty, dr.Item("State")))
                            Dim postCode As String = CStr(IIf(IsDBNull(dr.Item("PostCode")), String.Empty, dr.Item("PostCode")))
                            ' The address joins the parts with fixed separators, so blank parts
                            ' leave their spaces in place. For example, "12", "Main", "St",
                            ' "Sydney", "NSW", "2000" gives "12 Main St Sydney, NSW 2000", while a
                            ' missing street number gives " Main St Sydney, NSW 2000".
                            companyInfo.Address =
                                streetNumber & " " &
                                streetName & " " &
                                streetType & " " &
                                suburb & ", " &
                                state & " " &
                                postCode
                        Loop
                    End Using
                End Using
            End Using

            Return companyInfo
        End Function

        ''' <summary>
        ''' Reads the StormMode column of the same company row. It returns False when there is no
        ''' row or the value is DBNull.
        ''' </summary>
        Public Shared Function GetCompanyStormMode(companyID As Int32) As Boolean
            Dim stormMode As Boolean = False

            Using cn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
                Using cmd As New SqlClient.SqlCommand("prSEL_CompanyByID", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@ID", companyID)
                    cmd.Connection.Open()
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                        Do While dr.Read()
                            stormMode = If(IsDBNull(dr.Item("StormMode")), False, CBool(dr.Item("StormMode")))
                        Loop
                    End Using
                End Using
            End Using

            Return stormMode
        End Function

        ''' <summary>
        ''' Fills username and pwd from the company row with ID 29, whatever the caller holds, then
        ''' fills proxyUname and proxyPwd from the "Proxy Credentials" lookup item. It returns an
        ''' empty string on success, otherwise a message. An output whose row is missing keeps its
        ''' incoming value.
        ''' </summary>
        Public Shared Function GetSMSCredentials(ByRef proxyUname As String, ByRef proxyPwd As String, ByRef username As String, ByRef pwd As String) As String
            Dim errorMsg As String = ""

            Try
                Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using cmd As New SqlCommand("prSEL_CompanyByID", cn)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Connection.Open()
                        cmd.Parameters.Add("@ID", SqlDbType.Int)
                        cmd.Parameters("@ID").Value = 29
                        Using dr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                            If dr.Read = True Then
                                username = dr("SMSUsername").ToString
                                pwd = dr("SMSPassword").ToString
                            Else
                                errorMsg = "Could not find SMS Login Credentials."
                            End If
                        End Using

                        ' The same command object is reused for the second lookup. Only its text
                        ' and parameters change.
                        cmd.CommandText = "prSEL_DefaultsLookupItem"
                        ' Removing @ID leaves @Item as the only parameter sent to the second
                        ' procedure.
                        cmd.Parameters.RemoveAt("@ID")
                        cmd.Parameters.AddWithValue("@Item", "Proxy Credentials")
                        ' The connection must be opened again here.
                        ' CommandBehavior.CloseConnection closed it when the first reader was
                        ' disposed.
                        cmd.Connection.Open()
                        Using dr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                            If dr.Read = True Then
                                proxyUname = dr("Text").ToString
                                proxyPwd = dr("Text2").ToString
                            Else
                                ' This assignment replaces any earlier SMS message, so when both
                                ' lookups fail only the proxy message is returned.
                                errorMsg = "Could not find Proxy Credentials."
                            End If
                        End Using
                    End Using
                End Using
            Catch excp As Exception
                ' Any exception becomes the returned message instead of propagating. Outputs
                ' assigned before the failure keep their new values.
                errorMsg = "An error occurred whilst getting the SMS Credentials: " & excp.Message
            End Try

            Return errorMsg
        End Function

    End Class

End Namespace
