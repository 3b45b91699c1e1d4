Imports System.Data.SqlClient
Imports System.Text

Namespace VendorData

    ''' <summary>
    ''' Holds one vendor's name and contact phones, filled by Load, alongside shared helpers that
    ''' read and write vendor data through stored procedures or built SQL. Most helpers open their
    ''' own connection from DatabaseCore.EasyServiceConn; UpdateVendorAvailable, AddVendorAvailable
    ''' and the six-argument AddAuditNote instead run on a connection and transaction the caller
    ''' passes in.
    ''' </summary>
    Public Class Vendor
        ''' <summary>
        ''' Key for both Load queries; Load does nothing while it is 0.
        ''' </summary>
        Public ID As Integer
        ''' <summary>
        ''' Load sets these from the database, turning database nulls into empty strings; a field
        ''' stays as it was when its query returns no row.
        ''' </summary>
        Public Name, PhoneAfterHrs, Phone, Mobile As String

        ''' <summary>
        ''' Joins the name and the after-hours phone. For example, Name "Acme" and PhoneAfterHrs
        ''' "5550100" give "Acme (5550100)"; an empty PhoneAfterHrs gives just "Acme".
        ''' </summary>
        Public Function BuildContactString() As String
            ' A Nothing Name starts the builder empty rather than failing.
            Dim ret As New StringBuilder(Me.Name)

            ' VB string equality treats Nothing as equal to String.Empty, so a PhoneAfterHrs that
            ' was never loaded also takes the name-only branch.
            If Me.PhoneAfterHrs = String.Empty Then
                Return ret.ToString()
            Else
                ret.Append(" (")
                ret.Append(Me.PhoneAfterHrs)
                ret.Append(")")
                Return ret.ToString()
            End If
        End Function

        ''' <summary>
        ''' Fills Name from the company query, then the three phone fields from the contact query,
        ''' both keyed on ID.
        ''' </summary>
        Public Sub Load()

            ' The Integer is converted to Boolean, so any nonzero ID, negative ones included, runs
            ' the queries; 0 skips them and leaves every field unchanged.
            If Me.ID Then

                Dim cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using (cn)

                    Dim cm As New SqlCommand("prSEL_VendorCompanyByID", cn)
                    Using (cm)

                        cm.CommandType = CommandType.StoredProcedure

                        cm.Parameters.AddWithValue("@ID", ID)

                        cm.Connection.Open()
                        ' CloseConnection makes disposing this reader close cn. The second command
                        ' below therefore finds the connection closed and can call Open again on
                        ' the same object.
                        Dim dr As SqlDataReader = cm.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
                        Using (dr)

                            ' When several rows come back, each one overwrites Name, so the last
                            ' row read wins.
                            Do While dr.Read
                                Me.Name = IIf(IsDBNull(dr("Name")), "", dr("Name"))
                            Loop

                        End Using
                    End Using

                    ' Reuses cn, which the first reader closed when it was disposed. Without that
                    ' close, the Open call below would throw because the connection would still be
                    ' open.
                    cm = New SqlCommand("prSEL_VendorContactByVendorID", cn)
                    Using (cm)

                        cm.CommandType = CommandType.StoredProcedure

                        cm.Parameters.AddWithValue("@VendorID", ID)

                        cm.Connection.Open()
                        Dim dr As SqlDataReader = cm.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
                        Using (dr)

                            ' Contact rows overwrite all three phones on each pass, so the last
                            ' contact row returned sets them all, even where its values are empty.
                            Do While dr.Read
                                Me.PhoneAfterHrs = IIf(IsDBNull(dr("PhoneAfterHrs")), "", dr("PhoneAfterHrs"))
                                Me.Phone = IIf(IsDBNull(dr("Phone")), "", dr("Phone"))
                                Me.Mobile = IIf(IsDBNull(dr("Mobile")), "", dr("Mobile"))
                            Loop

                        End Using
                    End Using

                End Using

            End If

        End Sub

        ''' <summary>
        ''' Returns SQL text only; GetVendorSearchList runs it. The column list RecordID, Name,
        ''' Suburb, State and OHS is the set that GetVendorSearchList reads, and OHS is needed when
        ''' it filters on certificates.
        ''' </summary>
        Public Shared Function GetVendorGridSelect(ByVal Keyword As String) As String

            Dim searchKeywords() As String
            ' Only the space character splits keywords; tabs or commas stay inside a keyword.
            Dim separators() As Char = New Char(0) {" "c}
            Dim whereClause As String = String.Empty

            ' A Nothing Keyword also compares equal to "", so it adds no filter and every active
            ' named vendor is listed.
            If (Keyword <> "") Then
                ' Doubling each single quote keeps an apostrophe inside a keyword from ending the
                ' SQL string literal. RemoveEmptyEntries drops the gaps left by repeated spaces.
                ' Example: "o'brien  smith" becomes the two entries "o''brien" and "smith".
                searchKeywords = Keyword.Replace("'", "''").Split(separators, StringSplitOptions.RemoveEmptyEntries)
                ' Each keyword must appear somewhere in SearchField, ANDed together. Continuing
                ' the example gives: where T.SearchField like '%o''brien%' and T.SearchField like
                ' '%smith%'. A keyword made only of spaces leaves the array empty, and the clause
                ' becomes like '%%', which matches every row.
                whereClause = String.Format("where T.SearchField like '%{0}%'", String.Join("%' and T.SearchField like '%", searchKeywords))
            End If

            ' The inner query joins only addresses whose AddresstypeID is 1. A vendor without one
            ' still appears, with a null state and suburb, and a vendor with several such
            ' addresses appears once per address. SearchField wraps each part in ISNULL, so it is
            ' never null, and keyword matching can hit the vendor name, state or suburb. Only rows
            ' with Status 1 and a non-null name are included.
            Return "select RecordID, Name, Suburb, State, OHS from ( " & _
                    "SELECT v.ID As RecordID, v.Name, s.Name As State, sub.Name As Suburb, " & _
                    "ISNULL(v.Name,'') + ' ' + ISNULL(s.Name,'') + ' ' + ISNULL(sub.Name,'') As SearchField, " & _
                    "v.BypassOHSCheck AS OHS " & _
                    " FROM  AttachVendorCompany v " & _
                    "LEFT JOIN  AttachVendorAddress va ON v.ID = va.VendorID AND va.AddresstypeID = 1 " & _
                    "LEFT JOIN AttachMenuCountryState s ON va.StateID = s.ID " & _
                    "LEFT JOIN  AttachMenuCountryStateCitySuburb sub ON va.SuburbID = sub.ID " & _
                    "WHERE v.Status = 1 And  v.Name is not null  " & _
                    ") As T " & whereClause & " order by Name"

        End Function

        ''' <summary>
        ''' Search vendor table based on passed sql string
        ''' </summary>
        ''' <param name="strSQL"></param>
        ''' <returns>DataTable with Vendor search results</returns>
        ''' <remarks></remarks>
        Public Shared Function GetVendorSearchList(ByVal strSQL As String, ByVal excludeInValidOhsCert As Boolean) As DataTable

            ' Every exception is caught only to be thrown again, so callers see any failure from
            ' the query or the certificate check.
            Try

                ' The result table has four columns; OHS is read from the query only to decide
                ' filtering and is never copied into the table.
                Dim dt As New DataTable
                Dim col As DataColumn

                col = New DataColumn("RecordID", Type.GetType("System.Int32"))
                dt.Columns.Add(col)

                col = New DataColumn("Name", Type.GetType("System.String"))
                dt.Columns.Add(col)

                col = New DataColumn("Suburb", Type.GetType("System.String"))
                dt.Columns.Add(col)

                col = New DataColumn("State", Type.GetType("System.String"))
                dt.Columns.Add(col)

                Dim cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using (cn)

                    Dim cm As New SqlCommand(strSQL, cn)
                    Using (cm)

                        cm.Connection.Open()
                        ' CloseConnection ties the connection's lifetime to this reader, on top of
                        ' the Using blocks that also release it.
                        Dim dr As SqlDataReader = cm.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
                        Using (dr)

                            Dim valid As Boolean

                            Do While dr.Read

                                ' When filtering, Allocation.CheckVendorCertsOHS is called once
                                ' for every row read, and a row is added only when it returns
                                ' True. With filtering off, every row is copied as is.
                                If excludeInValidOhsCert Then
                                    ' The query passed in must therefore return an OHS column
                                    ' whenever excludeInValidOhsCert is True; GetVendorGridSelect
                                    ' supplies it as v.BypassOHSCheck.
                                    valid = Allocation.CheckVendorCertsOHS(dr.Item("RecordID"), dr.Item("OHS"))
                                    If valid Then
                                        Dim newRow As DataRow = dt.NewRow()
                                        ' RecordID is converted directly, with no null guard,
                                        ' unlike the text columns below.
                                        newRow.Item("RecordID") = CInt(dr.Item("RecordID"))
                                        ' Null text columns become empty strings, so the table
                                        ' never holds DBNull in Name, Suburb or State.
                                        newRow.Item("Name") = IIf(IsDBNull(dr("Name")), "", dr("Name"))
                                        newRow.Item("Suburb") = IIf(IsDBNull(dr("Suburb")), "", dr("Suburb"))
                                        newRow.Item("State") = IIf(IsDBNull(dr("State")), "", dr("State"))
                                        dt.Rows.Add(newRow)
                                    End If
                                Else
                                    Dim newRow As DataRow = dt.NewRow()
                                    newRow.Item("RecordID") = CInt(dr.Item("RecordID"))
                                    newRow.Item("Name") = IIf(IsDBNull(dr("Name")), "", dr("Name"))
                                    newRow.Item("Suburb") = IIf(IsDBNull(dr("Suburb")), "", dr("Suburb"))
                                    newRow.Item("State") = IIf(IsDBNull(dr("State")), "", dr("State"))
                                    dt.Rows.Add(newRow)
                                End If

                            Loop
                            ' Closing here also closes the connection through CloseConnection,
                            ' before the Using blocks dispose everything.
                            dr.Close()

                            Return dt

                        End Using

                    End Using

                End Using

            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Gets a list of vendors who do the required job type for the required suburb
        ''' </summary>
        ''' <param name="suburbID"></param>
        ''' <param name="JobTypeID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetVendorsFromSuburbJobType(ByVal suburbID As Integer, ByVal JobTypeID As Integer, ByVal companyID As Integer) As DataTable

            ' Errors from the procedure or from the per-row checks are rethrown to the caller.
            Try

                Dim cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using (cn)

                    Dim cm As New SqlCommand("prSEL_DALDEFENAllVendorsByJobTypeAndSuburb", cn)
                    Using (cm)

                        cm.CommandType = CommandType.StoredProcedure

                        cm.Parameters.AddWithValue("@SuburbID", suburbID)
                        cm.Parameters.AddWithValue("@JobTypeID", JobTypeID)
                        cm.Parameters.AddWithValue("@CompanyID", companyID)
                        ' The connection is opened before Fill, so the adapter uses it as is and
                        ' leaves it open until the Using block disposes it.
                        cm.Connection.Open()

                        Dim da As New SqlDataAdapter(cm)
                        Using (da)
                            Dim ds As New DataSet
                            da.Fill(ds)
                            ' Only the first result set of the procedure is used. It must include
                            ' VendorID, BypassOHSCheck, IsAvailable and Status for the loop below.
                            Dim vendorTable As DataTable = ds.Tables(0)
                            ' Adds a column that the loop sets on every row, so no row leaves with
                            ' it null.
                            Dim col As New Data.DataColumn("IsValid", System.Type.GetType("System.Boolean"))
                            vendorTable.Columns.Add(col)
                            For Each row As DataRow In vendorTable.Rows
                                ' A vendor is valid only when all three hold: the OHS certificate
                                ' check passes, IsAvailable parses as True, and Status equals 1.
                                ' VB's And does not short-circuit, so the certificate check runs
                                ' for every row, including unavailable or inactive vendors.
                                If Allocation.CheckVendorCertsOHS(row("VendorID"), row("BypassOHSCheck")) And Boolean.Parse(row("IsAvailable")) And Integer.Parse(row("Status")) = 1 Then
                                    row.Item("IsValid") = True
                                Else
                                    row.Item("IsValid") = False
                                End If
                            Next
                            Return vendorTable
                        End Using
                    End Using
                End Using

            Catch ex As Exception
                Throw ex
            End Try

        End Function


        ''' <summary>
        ''' Reports whether the availability row for the vendor says it is available. The company ID
        ''' sent is always 29, whatever the caller's context.
        ''' </summary>
        Public Shared Function GetVendorAvailable(ByVal vendorID As Integer) As Boolean
            Dim isAvailable As Boolean = False

            Try

                Dim cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using (cn)

                    Dim cm As New SqlCommand("prSEL_VendorAvailable", cn)
                    Using (cm)

                        cm.CommandType = CommandType.StoredProcedure

                        cm.Parameters.AddWithValue("@CompanyID", 29)
                        cm.Parameters.AddWithValue("@VendorID", vendorID)
                        cm.Connection.Open()
                        Dim dr As SqlDataReader = cm.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
                        Using (dr)
                            ' Only the first row is read. No row, or a null IsAvailable, leaves
                            ' the result False.
                            If dr.Read Then
                                isAvailable = If(Not IsDBNull(dr("IsAvailable")) AndAlso CBool(dr("IsAvailable")), True, False)
                            End If
                        End Using
                    End Using
                End Using
                Return isAvailable
            Catch ex As Exception
                Throw ex
            End Try

        End Function


        ''' <summary>
        ''' Saves vendor availability, an optional note, and each employee's availability in one
        ''' transaction. It returns an empty string on success or an error message after rolling
        ''' back, and it never throws for failures raised inside the Try block.
        ''' </summary>
        Public Shared Function SaveVendorAvailable(ByVal vendorID As Integer,
                                    ByVal available As Boolean,
                                    ByVal userID As Integer,
                                    ByVal employees As DataTable,
                                    ByVal noteText As String,
                                    ByVal companyID As Integer) As String
            Dim ret As String = String.Empty

            Dim cn As New SqlConnection(DatabaseCore.EasyServiceConn)

            Using (cn)
                cn.Open()
                ' Every write below must join this transaction so that a failure at any step rolls
                ' back the earlier ones.
                Dim trans As SqlTransaction = cn.BeginTransaction

                Using (trans)

                    Try
                        ' The result is 0 when there is no EasyBuild account. That matters only
                        ' for inserts and notes; an existing availability row is updated without
                        ' it.
                        Dim easyBuildUserID As Integer = EasyServiceBusiness.UserData.AdminUser.GetEasyBuildUserID(userID)

                        ' save vendor availability
                        If Vendor.CheckAvailabilityRecordExists(vendorID, companyID) Then
                            Vendor.UpdateVendorAvailable(vendorID, available, companyID, cn, trans)
                        Else
                            ' An insert records who created the row, so it cannot go ahead without
                            ' a nonzero EasyBuild user ID. The throw lands in the Catch below,
                            ' which rolls back and returns the message.
                            If easyBuildUserID = 0 Then Throw New Exception("You must have an EasyBuild user account to perform this action.")
                            Vendor.AddVendorAvailable(vendorID, available, easyBuildUserID, companyID, cn, trans)
                        End If

                        ' save any notes
                        If noteText <> String.Empty Then
                            If easyBuildUserID = 0 Then Throw New Exception("You must have an EasyBuild user account to perform this action.")
                            Vendor.AddAuditNote(vendorID, 1, noteText, easyBuildUserID, cn, trans)
                        End If

                        'save employee availability
                        For Each row As DataRow In employees.Rows
                            Dim employeeID As Integer = CInt(row.Item("employeeID"))
                            Dim employeeAvailable As Boolean = CBool(row.Item("available"))
                            EasyServiceBusiness.UserData.AdminUser.SaveUserAvailable(employeeID, employeeAvailable, cn, trans)
                        Next
                        ' Commit runs only after every step has succeeded; any exception before
                        ' this point skips it.
                        trans.Commit()
                    Catch ex As Exception
                        ' rollback transaction
                        trans.Rollback()

                        ' The exception text is folded into the return value. The caller tells
                        ' success from failure by checking whether the string is empty.
                        ret = "Error saving Vendor information : " & ex.Message
                    End Try

                End Using

            End Using

            Return ret

        End Function

        ''' <summary>
        ''' Asks the count procedure how many availability rows exist for this vendor and company.
        ''' </summary>
        Private Shared Function CheckAvailabilityRecordExists(ByVal vendorID As Integer, companyID As Integer) As Boolean
            Try

                Dim cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using (cn)

                    Dim cm As New SqlCommand("prSEL_VendorAvailableCount", cn)
                    Using (cm)

                        cm.CommandType = CommandType.StoredProcedure

                        cm.Parameters.AddWithValue("@VendorID", vendorID)
                        cm.Parameters.AddWithValue("@CompanyID", companyID)
                        cm.Connection.Open()
                        ' ExecuteScalar's Object result is converted implicitly to the Boolean
                        ' return, so any nonzero count gives True and 0 gives False.
                        Return cm.ExecuteScalar

                    End Using

                End Using

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Runs on the caller's open connection and does not open or close it. A nonzero companyID
        ''' selects which availability row is updated.
        ''' </summary>
        Private Shared Sub UpdateVendorAvailable(ByVal vendorID As Integer, available As Boolean, ByVal companyID As Integer, ByVal cn As SqlConnection, ByVal trans As SqlTransaction)

            Dim cm As New SqlCommand("prUPD_DALDEFENVendorAvailable", cn)
            Using (cm)
                ' SqlClient rejects a command on a connection with a pending local transaction
                ' unless that transaction is assigned, so the command must carry the caller's
                ' transaction. A Nothing transaction runs the command outside any transaction.
                If Not trans Is Nothing Then cm.Transaction = trans

                cm.CommandType = CommandType.StoredProcedure

                cm.Parameters.AddWithValue("@VendorID", vendorID)
                cm.Parameters.AddWithValue("@CompanyID", companyID)
                cm.Parameters.AddWithValue("@Available", available)
                cm.ExecuteNonQuery()

            End Using

        End Sub

        ''' <summary>
        ''' Inserts a new availability row on the caller's open connection. userID must already be
        ''' the EasyBuild user ID, not the application user ID.
        ''' </summary>
        Private Shared Sub AddVendorAvailable(ByVal vendorID As Integer, available As Boolean, ByVal userID As Integer, ByVal companyID As Integer, ByVal cn As SqlConnection, ByVal trans As SqlTransaction)

            Dim cm As New SqlCommand("prINS_VendorAvailable", cn)
            Using (cm)
                If Not trans Is Nothing Then cm.Transaction = trans

                cm.CommandType = CommandType.StoredProcedure

                cm.Parameters.AddWithValue("@VendorID", vendorID)
                cm.Parameters.AddWithValue("@CompanyID", companyID)
                cm.Parameters.AddWithValue("@IsAvailable", available)
                cm.Parameters.AddWithValue("@InsertedBy", userID)
                cm.ExecuteNonQuery()

            End Using

        End Sub

        ''' <summary>
        ''' Adds a job type to a vendor for a company. It returns an empty string on success or a
        ''' message; exceptions are caught and returned as text, not thrown.
        ''' </summary>
        Public Shared Function SaveNewJobType(ByVal VendorID As Integer, ByVal JobTypeID As Integer, ByVal UserID As Integer, ByVal companyID As Integer) As String

            Dim ret As String = ""

            Try
                Dim easybuildUserID As Integer = EasyServiceBusiness.UserData.AdminUser.GetEasyBuildUserID(UserID)
                ' The Integer is tested as a Boolean, so any nonzero EasyBuild user ID goes ahead
                ' and 0 returns the account message without touching the database.
                If easybuildUserID Then

                    Dim cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using (cn)

                        Dim cm As New SqlCommand("prINS_VendorJobType", cn)
                        Using (cm)

                            cm.CommandType = CommandType.StoredProcedure

                            cm.Parameters.AddWithValue("@VendorID", VendorID)
                            cm.Parameters.AddWithValue("@JobTypeID", JobTypeID)
                            cm.Parameters.AddWithValue("@CompanyID", companyID)
                            cm.Parameters.AddWithValue("@InsertedBy", easybuildUserID)

                            cm.Connection.Open()
                            cm.ExecuteNonQuery()

                        End Using

                    End Using

                Else
                    ret = "You must have an EasyBuild user account to perform this action."
                End If

            Catch ex As Exception
                ret = "An error occurred inserting Vendor Job Type : " & ex.Message
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' Adds a suburb with a priority to a vendor for a company. Like SaveNewJobType, it needs a
        ''' nonzero EasyBuild user ID and returns "" on success or a message otherwise.
        ''' </summary>
        Public Shared Function SaveNewSuburb(ByVal VendorID As Integer, ByVal SuburbID As Integer, ByVal PriorityID As Integer, ByVal InsertedBy As Integer, ByVal companyID As Integer) As String

            Dim ret As String = ""
            Try
                Dim easybuildUserID As Integer = EasyServiceBusiness.UserData.AdminUser.GetEasyBuildUserID(InsertedBy)
                If easybuildUserID Then

                    Dim cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using (cn)

                        Dim cm As New SqlCommand("prINS_VendorSuburb", cn)
                        Using (cm)

                            cm.CommandType = CommandType.StoredProcedure

                            cm.Parameters.AddWithValue("@VendorID", VendorID)
                            cm.Parameters.AddWithValue("@SuburbID", SuburbID)
                            cm.Parameters.AddWithValue("@PriorityID", PriorityID)
                            cm.Parameters.AddWithValue("@CompanyID", companyID)
                            cm.Parameters.AddWithValue("@InsertedBy", easybuildUserID)
                            cm.Connection.Open()
                            cm.ExecuteNonQuery()

                        End Using

                    End Using

                Else
                    ret = "You must have an EasyBuild user account to perform this action."
                End If


            Catch ex As Exception
                ret = "An error occurred inserting Vendor Suburb : " & ex.Message
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' Writes an audit note first and deletes the vendor-suburb row by its ID only if the note
        ''' succeeds. The two steps use separate connections and no transaction, so a note can
        ''' remain even when the delete then fails.
        ''' </summary>
        Public Shared Function DeleteSuburb(ByVal ID As Integer, ByVal userID As Integer, ByVal vendorID As Integer, ByVal Note As String) As String

            Dim ret As String = ""
            Try

                ' This overload looks up the EasyBuild user ID itself from userID and returns a
                ' message instead of throwing.
                ret = Vendor.AddAuditNote(vendorID, 1, Note, userID)
                If Not ret.Equals(String.Empty) Then
                    ' The throw is caught by this method's own Catch. The returned text then reads
                    ' "An error occurred deleting Vendor Suburb : " followed by the note's
                    ' message, and the delete never runs.
                    Throw New EasyLinkException(ret)
                End If

                Dim cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using (cn)

                    Dim cm As New SqlCommand("prDEL_VendorSuburb", cn)
                    Using (cm)

                        cm.CommandType = CommandType.StoredProcedure

                        cm.Parameters.AddWithValue("@ID", ID)

                        cm.Connection.Open()
                        cm.ExecuteNonQuery()

                    End Using

                End Using

            Catch ex As Exception
                ret = "An error occurred deleting Vendor Suburb : " & ex.Message
            End Try
            Return ret

        End Function

        ''' <summary>
        ''' The standalone overload: it resolves the EasyBuild user from an application user ID,
        ''' opens its own connection, and reports failures as returned text.
        ''' </summary>
        Private Shared Function AddAuditNote(ByVal VendorID As Integer, ByVal TypeID As Integer, ByVal Note As String, ByVal InsertedBy As Integer) As String
            Dim ret As String = ""

            Try

                ' Formatting to whole seconds and parsing back drops the fractional seconds. For
                ' example, 10:15:30.742 is stored as 10:15:30.
                Dim InsertedDate As Date = CDate(Format(System.DateTime.Now, "yyyy-MM-dd HH:mm:ss"))
                Dim easybuildUserID As Integer = EasyServiceBusiness.UserData.AdminUser.GetEasyBuildUserID(InsertedBy)
                ' Any nonzero EasyBuild user ID continues; 0 returns the account message and
                ' writes nothing.
                If easybuildUserID Then

                    Dim cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    Using (cn)

                        Dim cm As New SqlCommand("prINS_VendorNotes", cn)
                        Using (cm)

                            cm.CommandType = CommandType.StoredProcedure

                            cm.Parameters.AddWithValue("VendorID", VendorID)
                            cm.Parameters.AddWithValue("TypeID", TypeID)
                            cm.Parameters.AddWithValue("Note", Note)
                            cm.Parameters.AddWithValue("InsertedByID", easybuildUserID)
                            cm.Parameters.AddWithValue("InsertedDate", InsertedDate)
                            cm.Connection.Open()
                            cm.ExecuteNonQuery()

                        End Using

                    End Using

                Else
                    ret = "You must have an EasyBuild user account to perform this action."
                End If

            Catch ex As Exception
                ret = "An error occurred inserting a Vendor Audit Note : " & ex.Message
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' The transactional overload. It expects an EasyBuild user ID that has already been
        ''' resolved, runs on the caller's connection and transaction, and lets any exception reach
        ''' the caller so the whole transaction rolls back. Its timestamp keeps full precision,
        ''' unlike the other overload.
        ''' </summary>
        Private Shared Function AddAuditNote(ByVal vendorID As Integer, noteTypeID As Integer, ByVal noteText As String, ByVal easyBuildUserID As Integer, ByVal cn As SqlConnection, ByVal trans As SqlTransaction) As String
            Dim cm As New SqlCommand("prINS_VendorNotes", cn)
            Using (cm)
                If Not trans Is Nothing Then cm.Transaction = trans

                cm.CommandType = CommandType.StoredProcedure

                cm.Parameters.AddWithValue("VendorID", vendorID)
                cm.Parameters.AddWithValue("TypeID", noteTypeID)
                cm.Parameters.AddWithValue("Note", noteText)
                cm.Parameters.AddWithValue("InsertedByID", easyBuildUserID)
                cm.Parameters.AddWithValue("InsertedDate", Date.Now)
                cm.ExecuteNonQuery()

            End Using
            ' Reaching this line means the insert succeeded, so the result is always empty;
            ' failures arrive as exceptions instead.
            Return String.Empty
        End Function

        ''' <summary>
        ''' Updates the suburb and priority of an existing vendor-suburb row, identified by ID. No
        ''' EasyBuild account is checked here, and errors come back as a message.
        ''' </summary>
        Public Shared Function SaveSuburb(ByVal ID As Integer, ByVal vendorID As Integer, ByVal suburbID As Integer, ByVal priorityID As Integer) As String

            Dim ret As String = ""
            Try

                Dim cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using (cn)

                    Dim cm As New SqlCommand("prUPD_VendorSuburb", cn)
                    Using (cm)

                        cm.CommandType = CommandType.StoredProcedure

                        cm.Parameters.AddWithValue("@ID", ID)
                        cm.Parameters.AddWithValue("@SuburbID", suburbID)
                        cm.Parameters.AddWithValue("@VendorID", vendorID)
                        cm.Parameters.AddWithValue("@PriorityID", priorityID)
                        cm.Connection.Open()
                        cm.ExecuteNonQuery()

                    End Using

                End Using

            Catch ex As Exception
                ret = "An error occurred updating the vendor suburb : " & ex.Message
            End Try
            Return ret
        End Function


        ''' <summary>
        ''' Check if the supplied vendor has the specified job type
        ''' </summary>
        ''' <param name="vendorID"></param>
        ''' <param name="jobTypeID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function HasJobType(ByVal vendorID As Integer, ByVal jobTypeID As Integer, ByVal companyID As Integer) As Boolean
            ' Any exception is rethrown to the caller.
            Try

                Dim cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using (cn)

                    Dim cm As New SqlCommand("prSEL_VendorJobTypeCount", cn)
                    Using (cm)

                        cm.CommandType = CommandType.StoredProcedure

                        cm.Parameters.AddWithValue("@VendorID", vendorID)
                        cm.Parameters.AddWithValue("@JobTypeID", jobTypeID)
                        cm.Parameters.AddWithValue("@CompanyID", companyID)
                        cm.Connection.Open()
                        ' The count is converted implicitly to the Boolean return: nonzero means
                        ' the vendor already has the job type.
                        Return cm.ExecuteScalar

                    End Using

                End Using

            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Check if the supplied vendor has the specified suburb
        ''' </summary>
        ''' <param name="vendorID"></param>
        ''' <param name="suburbID"></param>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        Public Shared Function HasSuburb(ByVal vendorID As Integer, ByVal suburbID As Integer, ByVal companyID As Integer) As Boolean

            Try

                Dim cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using (cn)

                    Dim cm As New SqlCommand("prSEL_VendorSuburbCount", cn)
                    Using (cm)

                        cm.CommandType = CommandType.StoredProcedure

                        cm.Parameters.AddWithValue("@VendorID", vendorID)
                        cm.Parameters.AddWithValue("@SuburbID", suburbID)
                        cm.Parameters.AddWithValue("@CompanyID", companyID)
                        cm.Connection.Open()
                        ' A nonzero count means the vendor already serves the suburb for this
                        ' company.
                        Return cm.ExecuteScalar

                    End Using

                End Using

            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Check that the specified SuburbPriority can be added to the specified Vendor
        ''' </summary>
        ''' <param name="vendorID">The ID of the vendor to which the new SuburbPriority is to be added</param>
        ''' <param name="suburbID">The ID of the Suburb of the SuburbPriority to be added and validated</param>
        ''' <param name="priorityID">The ID of the Priority of the SuburbPriority to be added and validated</param>
        ''' <returns>True if the SuburbPriority may be added, else False</returns>
        ''' <remarks></remarks>
        Public Shared Function CheckAddSuburb(ByVal vendorID As Integer, ByVal suburbID As Integer, ByVal priorityID As Integer, ByVal companyID As Integer, ByRef VendorName As String) As Boolean
            ' Starts True and turns False as soon as the procedure returns any row. Each returned
            ' row names another vendor that conflicts with adding this suburb and priority.
            Dim ret As Boolean = True
            Try
                VendorName = ""
                ' The vendor's current job types go to the procedure as a table-valued parameter,
                ' so conflicts are judged against those job types. This is a separate query on its
                ' own connection.
                Dim jobTypeList As DataTable = GetJobTypeList(vendorID, companyID)

                Dim cn As New SqlConnection(DatabaseCore.EasyServiceConn)

                Using (cn)

                    Dim cm As New SqlCommand("prSEL_VendorSuburbBySuburbPriority", cn)

                    Using (cm)

                        cm.CommandType = CommandType.StoredProcedure

                        cm.Parameters.AddWithValue("@SuburbID", suburbID)
                        cm.Parameters.AddWithValue("@PriorityID", priorityID)
                        cm.Parameters.AddWithValue("@VendorID", vendorID)
                        cm.Parameters.AddWithValue("@CompanyID", companyID)
                        ' A Structured parameter sends the DataTable as a table-valued parameter,
                        ' whose columns are matched to the server table type by position.
                        cm.Parameters.Add("@JobTypeList", SqlDbType.Structured)
                        cm.Parameters.Item("@JobTypeList").Value = jobTypeList

                        cm.Connection.Open()

                        Dim dr As SqlDataReader = cm.ExecuteReader(System.Data.CommandBehavior.CloseConnection)

                        Using (dr)

                            Do While dr.Read
                                ' ret is still True only while reading the first row, which is why
                                ' the first name is assigned rather than appended.
                                If ret Then
                                    VendorName = IIf(IsDBNull(dr("VendorName")), "", dr("VendorName"))
                                Else
                                    ' Later names are joined with ", ". For example, rows "Alpha"
                                    ' and "Beta" give VendorName "Alpha, Beta", and the method
                                    ' returns False.
                                    VendorName = VendorName & ", " & IIf(IsDBNull(dr("VendorName")), "", dr("VendorName"))
                                End If

                                ret = False
                            Loop

                        End Using

                    End Using

                End Using
            Catch ex As Exception
                ret = False
                Throw ex
            End Try

            ' True here means no row came back and VendorName is left as "".
            Return ret
        End Function

        ''' <summary>
        ''' Check that the specified JobType can be added to the specified Vendor
        ''' </summary>
        ''' <param name="vendorID">The ID of the vendor to which the new JobType is to be added</param>
        ''' <param name="jobTypeID">The ID of the JobType to be added and validated</param>
        ''' <returns>True if the JobType may be added, else False</returns>
        ''' <remarks></remarks>
        Public Shared Function CheckAddJobType(ByVal vendorID As Integer, ByVal jobTypeID As Integer, ByVal companyID As Integer, ByRef VendorName As String) As Boolean

            ' Mirrors CheckAddSuburb with the roles swapped. The vendor's suburb and priority
            ' pairs are sent, and any row returned names a vendor that conflicts with adding the
            ' job type.
            Dim ret As Boolean = True

            Try

                VendorName = ""
                ' Each row pairs a SuburbID in ID with its PriorityID in ForeignID, matching the
                ' order the @SuburbPriority table type expects.
                Dim suburbList As DataTable = GetSuburbList(vendorID, companyID)

                Dim cn As New SqlConnection(DatabaseCore.EasyServiceConn)

                Using (cn)

                    Dim cm As New SqlCommand("prSEL_VendorByJobTypeAndSuburbPriorityList", cn)

                    Using (cm)

                        cm.CommandType = CommandType.StoredProcedure

                        cm.Parameters.AddWithValue("@JobTypeID", jobTypeID)
                        cm.Parameters.AddWithValue("@VendorID", vendorID)
                        cm.Parameters.AddWithValue("@CompanyID", companyID)
                        cm.Parameters.Add("@SuburbPriority", SqlDbType.Structured)
                        cm.Parameters.Item("@SuburbPriority").Value = suburbList

                        cm.Connection.Open()

                        Dim dr As SqlDataReader = cm.ExecuteReader(System.Data.CommandBehavior.CloseConnection)

                        Using (dr)

                            Do While dr.Read
                                If ret Then
                                    VendorName = IIf(IsDBNull(dr("VendorName")), "", dr("VendorName"))
                                Else
                                    ' Names here are separated by a single space, not ", ". Rows
                                    ' "Alpha" and "Beta" give "Alpha Beta".
                                    VendorName = VendorName & " " & IIf(IsDBNull(dr("VendorName")), "", dr("VendorName"))
                                End If

                                ret = False
                            Loop

                        End Using

                    End Using

                End Using

            Catch ex As Exception
                ret = False
                Throw ex
            End Try

            Return ret

        End Function

        Private Shared Function GetSuburbList(ByVal vendorID As Integer, ByVal companyID As Integer) As DataTable
            Try

                Dim suburbList As New DataTable
                Dim col As DataColumn

                ' Column order is what counts when this table is sent as a table-valued parameter:
                ' ID, then ForeignID.
                col = New DataColumn("ID", Type.GetType("System.Int32"))
                suburbList.Columns.Add(col)

                col = New DataColumn("ForeignID", Type.GetType("System.Int32"))
                suburbList.Columns.Add(col)

                Dim cn As New SqlConnection(DatabaseCore.EasyServiceConn)

                Using (cn)

                    Dim cm As New SqlCommand("prSEL_VendorSuburb", cn)

                    Using (cm)

                        cm.CommandType = CommandType.StoredProcedure
                        cm.Parameters.AddWithValue("@VendorID", vendorID)
                        cm.Parameters.AddWithValue("@CompanyID", companyID)
                        cm.Connection.Open()

                        Dim dr As SqlDataReader = cm.ExecuteReader(System.Data.CommandBehavior.CloseConnection)

                        Using (dr)

                            Do While dr.Read
                                Dim newRow As DataRow = suburbList.NewRow()
                                ' A null SuburbID or PriorityID is stored as 0, not DBNull.
                                newRow.Item("ID") = IIf(IsDBNull(dr("SuburbID")), 0, dr("SuburbID"))
                                newRow.Item("ForeignID") = IIf(IsDBNull(dr("PriorityID")), 0, dr("PriorityID"))
                                suburbList.Rows.Add(newRow)
                            Loop

                        End Using

                    End Using

                End Using

                Return suburbList

            Catch ex As Exception
                Throw ex
            End Try

        End Function

        Public Shared Function GetJobTypeList(ByVal vendorID As Integer, ByVal companyID As Integer) As DataTable

            Try

                Dim jobTypeList As New DataTable
                Dim col As DataColumn

                col = New DataColumn("ID", Type.GetType("System.Int32"))
                jobTypeList.Columns.Add(col)

                Dim cn As New SqlConnection(DatabaseCore.EasyServiceConn)

                Using (cn)

                    Dim cm As New SqlCommand("prSEL_VendorJobType", cn)

                    Using (cm)

                        cm.CommandType = CommandType.StoredProcedure
                        cm.Parameters.AddWithValue("@VendorID", vendorID)
                        cm.Parameters.AddWithValue("@CompanyID", companyID)
                        cm.Connection.Open()

                        Dim dr As SqlDataReader = cm.ExecuteReader(System.Data.CommandBehavior.CloseConnection)

                        Using (dr)

                            Do While dr.Read
                                Dim newRow As DataRow = jobTypeList.NewRow()
                                ' A null JobTypeID becomes 0.
                                newRow.Item("ID") = IIf(IsDBNull(dr("JobTypeID")), 0, dr("JobTypeID"))
                                jobTypeList.Rows.Add(newRow)
                            Loop

                        End Using

                    End Using

                End Using

                Return jobTypeList

            Catch ex As Exception
                Throw ex
            End Try

        End Function


        Public Shared Function GetSuburbPriority(ByVal vendorID As Integer, ByVal suburbID As Integer, ByVal companyID As Integer) As Integer
            Try

                Dim cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using (cn)

                    Dim cm As New SqlCommand("prSEL_VendorSuburb", cn)
                    Using (cm)

                        cm.CommandType = CommandType.StoredProcedure

                        cm.Parameters.AddWithValue("@VendorID", vendorID)
                        cm.Parameters.AddWithValue("@SuburbID", suburbID)
                        cm.Parameters.AddWithValue("@CompanyID", companyID)
                        cm.Connection.Open()

                        ' Stays 0 when no row is returned, so 0 means both "no such row" and "null
                        ' priority".
                        Dim ret As Integer

                        Dim dr As SqlDataReader = cm.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
                        Using (dr)
                            If dr.Read Then
                                ' Only the first row's PriorityID is used.
                                ret = IIf(IsDBNull(dr("PriorityID")), 0, dr("PriorityID"))
                            End If
                        End Using

                        Return ret

                    End Using

                End Using

            Catch ex As Exception
                Throw ex
            End Try
        End Function


        ''' <summary>
        ''' Get the next available priority for the specified suburb
        ''' </summary>
        ''' <param name="suburbID">The ID of the suburb for which the next priority is required</param>
        ''' <returns>The next available priority, else 0 if no priority row matches it</returns>
        ''' <remarks></remarks>
        Public Shared Function GetNextAvailableSuburbPriority(ByVal suburbID As Integer, ByVal companyID As Integer) As Integer
            Try

                Dim cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using (cn)

                    Dim cm As New SqlCommand("prSEL_VendorSuburbMaxPriorityBySuburb", cn)
                    Using (cm)

                        cm.CommandType = CommandType.StoredProcedure
                        cm.Parameters.AddWithValue("@SuburbID", suburbID)
                        cm.Parameters.AddWithValue("@CompanyID", companyID)

                        cm.Connection.Open()
                        ' A suburb with no priorities yet gives DBNull, which becomes 0 here, so
                        ' the next priority is 1.
                        Dim retObj As Object = cm.ExecuteScalar()
                        Dim ret As Integer = If(IsDBNull(retObj), 0, CInt(retObj))
                        ' Example: a highest priority of 2 leads to a lookup for priority 3.
                        ret = ret + 1

                        ' Reuses the open command and connection for a second procedure, so the
                        ' old parameters must be cleared first. CommandType is still
                        ' StoredProcedure from above.
                        cm.Parameters.Clear()
                        cm.CommandText = "prSEL_MenuDALDEFENVendorSuburbPriority"
                        cm.Parameters.AddWithValue("@Priority", ret)
                        ' The CloseConnection behaviour set here closes the connection that was
                        ' opened for the scalar call once this reader is disposed.
                        Dim dr As SqlDataReader = cm.ExecuteReader(System.Data.CommandBehavior.CloseConnection)

                        Using (dr)
                            If dr.Read Then
                                ' Returns the ID column of the priority row that matches the next
                                ' number, not the number itself.
                                Return CInt(dr.Item("ID"))
                            Else
                                ' 0 means no priority row exists for that next number, for example
                                ' when every defined priority is already in use for the suburb.
                                Return 0
                            End If
                        End Using
                    End Using

                End Using

            Catch ex As Exception
                Throw ex
            End Try
        End Function


        ''' <summary>
        ''' Get the hourly rate for the selected Vendor / Client
        ''' </summary>
        ''' <param name="vendorID">The Vendor</param>
        ''' <param name="clientID">The Client</param>
        ''' <returns>The appropriate default price from tblVendor if vendor is not specifically assigned a rate for the selected client (via tblVendorClientprice), else the appropriate hourly rate from tblVendorClientPrice</returns>
        ''' <remarks>Amended 2013-02-13 See below comment</remarks>
        Public Shared Function GetVendorHourlyRate(ByVal vendorID As Integer,
                                                   ByVal clientID As Integer,
                                                   ByVal jobPriceType As Enums.PriceTypes) As Decimal
            ' changed below to try get the client specific price if one exists, then get the default price if not client specific one exists
            ' was the opposite before get the default price then client specific ... the client specific price would just override the default price if was one
            ' the check below exited if there was a default price, so we never retrieved a client specific price's hourly rate
            Dim ret As Decimal = 0

            ' The True argument selects the hourly-rate columns. The lookup stops at the first
            ' source that has a row, even if that row's rate is null: a client-specific row with a
            ' null InHoursHourlyRate gives 0 without consulting the vendor defaults.
            If Not GetClientSpecificVendorJobPrice(vendorID, clientID, jobPriceType, True, ret) Then
                If Not GetDefaultVendorJobPrice(vendorID, jobPriceType, True, ret) Then
                    ret = 0
                End If
            End If

            Return ret
        End Function


        ''' <summary>
        ''' Get the maximum job price for the selected Vendor / Client
        ''' </summary>
        ''' <param name="vendorID">The Vendor</param>
        ''' <param name="clientID">The Client</param>
        ''' <returns>The appropriate vendor-client specific maximum job price, else the default maximum job price if the vendor does not have the maximum job price for the specified client</returns>
        ''' <remarks></remarks>
        Public Shared Function GetVendorJobPrice(ByVal vendorID As Integer,
                                                 ByVal clientID As Integer,
                                                 ByVal jobPriceType As Enums.PriceTypes) As Decimal

            ' Same fallback as GetVendorHourlyRate, but False selects the flat price columns
            ' instead of the hourly rates.
            Dim ret As Decimal = 0

            If Not GetClientSpecificVendorJobPrice(vendorID, clientID, jobPriceType, False, ret) Then
                If Not GetDefaultVendorJobPrice(vendorID, jobPriceType, False, ret) Then
                    ret = 0
                End If
            End If

            Return ret

        End Function


        ''' <summary>
        ''' Reads the vendor's price row for a client and writes the chosen column to price. It
        ''' returns whether any row existed, so callers can fall back to defaults only when there is
        ''' no client-specific row at all.
        ''' </summary>
        Private Shared Function GetClientSpecificVendorJobPrice(ByVal vendorID As Integer,
                                            ByVal clientID As Integer,
                                            ByVal jobPriceType As Enums.PriceTypes,
                                            ByVal getHourlyRatePrice As Boolean,
                                            ByRef price As Decimal) As Boolean

            Dim RecordExists As Boolean = False

            Dim cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            Using (cn)

                Dim cm As New SqlCommand("prSEL_VendorClientPrice", cn)
                Using (cm)

                    cm.CommandType = CommandType.StoredProcedure
                    cm.Parameters.AddWithValue("@VendorID", vendorID)
                    cm.Parameters.AddWithValue("@ClientID", clientID)

                    cm.Connection.Open()
                    Dim dr As SqlDataReader = cm.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
                    Using (dr)

                        ' Every row overwrites price, so with several rows the last one read
                        ' decides the value.
                        Do While dr.Read
                            RecordExists = True
                            If getHourlyRatePrice Then
                                ' A jobPriceType outside the three listed cases matches no branch.
                                ' price is then left at its incoming value, yet the method still
                                ' returns True.
                                Select Case jobPriceType
                                    Case Enums.PriceTypes.InHours
                                        ' A null rate becomes 0, which callers cannot tell apart
                                        ' from a stored rate of 0.
                                        price = IIf(IsDBNull(dr("InHoursHourlyRate")), 0, dr("InHoursHourlyRate"))

                                    Case Enums.PriceTypes.OutHours
                                        price = IIf(IsDBNull(dr("OutHoursHourlyRate")), 0, dr("OutHoursHourlyRate"))

                                    Case Enums.PriceTypes.PublicHoliday
                                        price = IIf(IsDBNull(dr("PublicHolidayHourlyRate")), 0, dr("PublicHolidayHourlyRate"))
                                End Select
                            Else
                                ' The non-hourly branch reads the flat price columns for the same
                                ' three price types.
                                Select Case jobPriceType
                                    Case Enums.PriceTypes.InHours
                                        price = IIf(IsDBNull(dr("InHoursPrice")), 0, dr("InHoursPrice"))

                                    Case Enums.PriceTypes.OutHours
                                        price = IIf(IsDBNull(dr("OutHoursPrice")), 0, dr("OutHoursPrice"))

                                    Case Enums.PriceTypes.PublicHoliday
                                        price = IIf(IsDBNull(dr("PublicHolidayPrice")), 0, dr("PublicHolidayPrice"))
                                End Select
                            End If
                        Loop

                    End Using

                End Using

            End Using

            ' There is no Try block here, so query errors pass straight through
            ' GetVendorHourlyRate or GetVendorJobPrice to their callers.
            Return RecordExists
        End Function

        ''' <summary>
        ''' Reads the vendor's default prices from the same procedure GetVendorAvailable uses,
        ''' always for Enums.ZaldenixCompanyID, and writes the chosen default column to price.
        ''' </summary>
        Private Shared Function GetDefaultVendorJobPrice(ByVal vendorID As Integer,
                                    ByVal jobPriceType As Enums.PriceTypes,
                                    ByVal getHourlyRatePrice As Boolean,
                                    ByRef price As Decimal) As Boolean
            Dim RecordExists As Boolean = False

            Dim cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            Using (cn)

                Dim cm As New SqlCommand("prSEL_VendorAvailable", cn)
                Using (cm)
                    cm.CommandType = CommandType.StoredProcedure

                    cm.Parameters.AddWithValue("@VendorID", vendorID)
                    cm.Parameters.AddWithValue("@CompanyID", Enums.ZaldenixCompanyID)
                    cm.Connection.Open()

                    Dim dr As SqlDataReader = cm.ExecuteReader(System.Data.CommandBehavior.CloseConnection)

                    Using (dr)

                        ' As in the client-specific lookup, each row overwrites price and any row
                        ' at all makes the method return True.
                        Do While dr.Read
                            RecordExists = True
                            If getHourlyRatePrice Then
                                Select Case jobPriceType
                                    Case Enums.PriceTypes.InHours
                                        price = IIf(IsDBNull(dr("DefaultInHoursHourlyRate")), 0, dr("DefaultInHoursHourlyRate"))

                                    Case Enums.PriceTypes.OutHours
                                        price = IIf(IsDBNull(dr("DefaultOutHoursHourlyRate")), 0, dr("DefaultOutHoursHourlyRate"))

                                    Case Enums.PriceTypes.PublicHoliday
                                        price = IIf(IsDBNull(dr("DefaultPublicHolidayHourlyRate")), 0, dr("DefaultPublicHolidayHourlyRate"))
                                End Select
                            Else

                                ' The flat default price columns are chosen when
                                ' getHourlyRatePrice is False.
                                Select Case jobPriceType
                                    Case Enums.PriceTypes.InHours
                                        price = IIf(IsDBNull(dr("DefaultInHoursPrice")), 0, dr("DefaultInHoursPrice"))

                                    Case Enums.PriceTypes.OutHours
                                        price = IIf(IsDBNull(dr("DefaultOutHoursPrice")), 0, dr("DefaultOutHoursPrice"))

                                    Case Enums.PriceTypes.PublicHoliday
                                        price = IIf(IsDBNull(dr("DefaultPublicHolidayPrice")), 0, dr("DefaultPublicHolidayPrice"))
                                End Select

                            End If
                        Loop

                    End Using

                End Using

            End Using

            ' False means the vendor has no row for that company, so both public price methods
            ' return 0.
            Return RecordExists
        End Function

    End Class

End Namespace
