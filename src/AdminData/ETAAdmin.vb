' Reads and saves named settings in a defaults table, and keeps ETA values keyed by zone and trade
' group through stored procedures. Defaults looks up an item by its name and reports failure
' through a ByRef error string rather than an exception. ETAAdmin loads ETA rows for a company,
' optionally for one state, and can pivot them into one row per zone with one column per group
' code, writing "Not Set" where no value exists. Each write method opens one connection and one
' transaction and passes both to the private helpers, then rolls back and returns a message if any
' step throws. UpdateAll uses the pivot's column layout to find the gaps it must fill after
' updating the existing values.
Imports System.Data.SqlClient
Imports EasyServiceBusiness.AdminData

Namespace AdminData

    Public Class Defaults

        Public Const defaultETAThreshold As String = "EasyService ETA Warning Threshold"
        Public Const defaultETAFunction As String = "EasyService ETA Function"
        Public Const defaultETAValue As String = "EasyService ETA Critical"
        Public Const defaultGSTValue As String = "GST"
        Public Const defaultJALVIRENQuotesEmail As String = "JALVIREN Quotes Email"
        Public Const defaultJALVIRENPriceChangeEmails As String = "DALDEFENPricingEmail"
        Public Const defaultZaldenixMIDARAEmail As String = "Zaldenix MIDARA Email"
        Public Const defaultMarkupPercentageValue As String = "EasyService Markup Percentage"

        ''' <summary>
        ''' Returns the Number field of the named item, or 0 when the item is missing, NULL or the
        ''' query fails. Callers must check strError, because a 0 result alone cannot tell a stored
        ''' zero from a failure.
        ''' </summary>
        Public Shared Function GetNumberFromDefaults(ByVal item As String, ByRef strError As String) As Single

            Dim number As Single = 0
            Dim foundItem As Boolean = False

            Try
                ' strError is cleared first, so a non-empty value after the call always means this
                ' lookup failed.
                strError = ""

                ' Open connection.
                Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)

                    ' Create command and add parameters.
                    Using cmd As New SqlCommand("prSEL_DefaultsLookupItem", cn)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@Item", item)

                        ' Open the connection.
                        cmd.Connection.Open()

                        ' Execute the command.
                        Using dr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)

                            ' Process the DataReader.
                            Do While dr.Read
                                ' If the procedure returns several rows, each one overwrites
                                ' number, so the last row read wins. A NULL Number still counts as
                                ' found and gives 0.
                                number = If(IsDBNull(dr("Number")), 0, dr("Number"))
                                foundItem = True
                            Loop
                        End Using
                    End Using
                End Using

                ' A missing item goes through the same catch as a database error, so both end up
                ' in strError with the same prefix while number stays 0.
                If Not foundItem Then
                    Throw New Exception("Could not find item : '" & item & "' in Defaults table.")
                End If

            Catch ex As Exception
                strError = "Defaults table error : " & ex.Message
            End Try

            Return number

        End Function

        ''' <summary>
        ''' Performs the same lookup as GetNumberFromDefaults but reads the Text field. It returns
        ''' an empty string when the item is missing, NULL or the query fails, and only strError
        ''' tells these cases apart.
        ''' </summary>
        Public Shared Function GetTextFromDefaults(ByVal item As String, ByRef strError As String) As String

            Dim text As String = String.Empty
            Dim foundItem As Boolean = False

            Try
                strError = ""

                ' Open connection.
                Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)

                    ' Create command and add parameters.
                    Using cmd As New SqlCommand("prSEL_DefaultsLookupItem", cn)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@Item", item)

                        ' Open the connection.
                        cmd.Connection.Open()

                        ' Execute the command.
                        Using dr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)

                            ' Process the DataReader.
                            Do While dr.Read
                                ' As with numbers, the last row wins and a NULL Text still counts
                                ' as found.
                                text = If(IsDBNull(dr("Text")), String.Empty, dr("Text"))
                                foundItem = True
                            Loop
                        End Using
                    End Using
                End Using

                If Not foundItem Then
                    Throw New Exception("Could not find item : '" & item & "' in Defaults table.")
                End If

            Catch ex As Exception
                strError = "Defaults table error : " & ex.Message
            End Try

            Return text

        End Function

        ''' <summary>
        ''' Unlike the getters, this has no error handling, so a connection or procedure failure is
        ''' thrown to the caller. The Single value is sent as given, with no rounding here.
        ''' </summary>
        Public Shared Sub SaveNumberToDefaults(ByVal item As String, ByVal number As Single)
            ' Open connection.
            Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)

                ' Create command and add parameters.
                Using cmd As New SqlCommand("prUPD_DefaultsNumberByItem", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@Item", item)
                    cmd.Parameters.AddWithValue("@Number", number)

                    ' Execute the command.
                    cmd.Connection.Open()
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

    End Class

    Public Class ETAAdmin

        ''' <summary>
        ''' GetData writes this placeholder into pivot cells that have no ETA row, and
        ''' GetMissingZones compares cells against the same text to find zones that need an insert,
        ''' so both depend on this exact value.
        ''' </summary>
        Public Const NullETAValue As String = "Not Set"
        ''' <summary>
        ''' Index of the first group-code column in the pivot, after the three fixed columns ID,
        ''' Zone and State that PivotTable adds in that order. Changing either side breaks the
        ''' column scan in UpdateAll.
        ''' </summary>
        Public Const FirstDataColumn As Integer = 3

        Public Shared Function GetETAData(ByVal makePivotTable As Boolean, ByVal companyID As Integer, Optional ByVal stateID As Integer = 0) As DataTable
            Dim ds As New DataSet

            ' Open connection.
            Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)

                ' Create command and add parameters.
                Using cmd As New SqlCommand("prSEL_DALDEFENZoneETA", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    If stateID <> 0 Then cmd.Parameters.AddWithValue("@StateID", stateID)
                    cmd.Parameters.AddWithValue("@CompanyID", companyID)

                    ' Open the connection.
                    cmd.Connection.Open()

                    ' Execute the command.
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(ds)
                    End Using
                End Using
            End Using

            ' If there are no records check if this is due to an invalid stateID.
            If ds.Tables(0).Rows.Count = 0 Then
                Dim tempDs As New DataSet
                ' tempDs is filled by reference and replaces ds only when zones were found;
                ' otherwise the original empty result is kept.
                If Not CheckNoRecordsValid(stateID, tempDs) Then
                    ds = tempDs
                End If
            End If

            If makePivotTable Then
                Return PivotTable(ds.Tables(0))
            Else
                Return ds.Tables(0)
            End If

        End Function

        Public Shared Function GetETAValue(ByVal groupID As Integer, ByVal zoneID As Integer, ByRef ETA As Integer) As String
            Dim strErr As String = ""

            Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                Using cmd As New SqlCommand("prSEL_DALDEFENZoneETAByZoneGroup", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Connection.Open()

                    ' Add parameters.
                    cmd.Parameters.AddWithValue("@GroupID", groupID)
                    cmd.Parameters.AddWithValue("@ZoneID", zoneID)

                    ' Execute and process the command.
                    Dim result = cmd.ExecuteScalar()
                    ' No ETA row (Nothing) or a NULL ETA gives a message and ETA = 0. Otherwise the
                    ' scalar is converted implicitly to Integer.
                    If result Is Nothing OrElse IsDBNull(result) Then
                        strErr = "No ETA set for this Zone and Trade"
                        ETA = 0
                    Else
                        ETA = result
                    End If
                End Using
            End Using

            Return strErr

        End Function

        ''' <summary>
        ''' Sets one zone's ETA for the named group code, inserting a row if none exists and
        ''' updating it otherwise, all inside one transaction. Returns an empty string on success.
        ''' </summary>
        Public Shared Function UpdateETA(ByVal zoneID As Integer, ByVal group As String, ByVal newETA As Integer, ByVal userID As Integer, ByVal companyID As Integer) As String
            Dim strErr As String = ""

            Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                cn.Open()
                Using ts As SqlTransaction = cn.BeginTransaction

                    Try
                        ' Get the group ID and check if the Zone already has an ETA value.
                        Dim groupID As Integer = GetGroupID(cn, ts, group, companyID)
                        ' An unknown group code gives a message, but the transaction is still
                        ' committed; nothing has been written by that point.
                        If groupID = 0 Then
                            strErr = "Error. Could not resolve Trade column."
                        Else
                            ' Is there already an ETA?
                            Dim recordExists As Boolean = CheckETARecord(cn, ts, groupID, zoneID)

                            ' Update the ETA value.
                            Update(cn, ts, groupID, zoneID, newETA, recordExists, userID)
                        End If

                        ts.Commit()
                    Catch ex As Exception
                        ts.Rollback()
                        strErr = "Error committing the ETA value : " & ex.Message
                    End Try
                End Using
            End Using

            Return strErr

        End Function

        ''' <summary>
        ''' Sets every existing ETA for the company, or only for one state when stateID is non-zero,
        ''' to ETAValue. It then inserts ETAValue for each zone and group pair that had no row.
        ''' Returns an empty string on success.
        ''' </summary>
        Public Shared Function UpdateAll(ByVal ETAValue As Integer, ByVal userID As Integer, ByVal companyID As Integer, Optional ByVal stateID As Integer = 0) As String
            Dim strErr As String = ""

            ' True exactly when stateID is non-zero; both branches below then pass the same
            ' stateID, with 0 meaning all states.
            Dim updateByState As Boolean = IIf(stateID = 0, False, True)

            ' Get the current ETA values.
            Dim dt As DataTable = If(updateByState, GetETAData(True, companyID, stateID), GetETAData(True, companyID, 0))

            Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                cn.Open()
                Using ts As SqlTransaction = cn.BeginTransaction
                    Try
                        ' Update all existing ETAs.
                        If updateByState Then
                            UpdateETAAll(cn, ts, ETAValue, userID, companyID, stateID)
                        Else
                            UpdateETAAll(cn, ts, ETAValue, userID, companyID, 0)
                        End If

                        ' Update any missing ETAs.
                        InsertMissingETAValues(cn, ts, ETAValue, dt, userID, companyID)

                        ts.Commit()
                    Catch ex As Exception
                        ts.Rollback()
                        strErr = "Error reseting ETA values : " & ex.Message
                    End Try
                End Using
            End Using

            Return strErr

        End Function

        ''' <summary>
        ''' Gives each zone from Zones.GetZoneIDList an ETA row for a newly added group, using the
        ''' number stored under defaultETAValue. Returns an empty string, or the default-lookup or
        ''' insert error.
        ''' </summary>
        Public Shared Function InitialiseETANewGroup(ByVal groupID As Integer, ByVal userID As Integer) As String
            Dim strErr As String = ""
            ' The zone list is read before the default is checked, so it is fetched even when the
            ' default turns out to be missing.
            Dim zoneList As DataTable = Zones.GetZoneIDList()
            ' The Single default is converted implicitly to Integer, rounding halves to even (2.5
            ' becomes 2, 3.5 becomes 4). A missing default leaves strErr set, and nothing is
            ' written.
            Dim ETA As Integer = Defaults.GetNumberFromDefaults(Defaults.defaultETAValue, strErr)

            If strErr = "" Then
                ' Open connection.
                Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
                    cn.Open()
                    Using ts As SqlTransaction = cn.BeginTransaction
                        Try
                            ' Initialise the new ETAs.
                            InsertETAByGroup(cn, ts, ETA, groupID, zoneList, userID)
                            ts.Commit()
                        Catch ex As Exception
                            ts.Rollback()
                            strErr = "Error initialising ETA Values : " & ex.Message
                        End Try
                    End Using
                End Using
            End If

            Return strErr

        End Function

        ''' <summary>
        ''' Turns (Zone, Code, ETA) rows into one row per zone, with columns ID, Zone and State
        ''' followed by one column per distinct non-empty code. Example: rows (A, X, 4), (A, Y, 6)
        ''' and (B, X, 5) give zone A with X=4 and Y=6, and zone B with X=5 and Y="Not Set".
        ''' </summary>
        Private Shared Function PivotTable(ByVal inData As DataTable) As DataTable
            ' Pivot the table so that Zones are the rows and ETAs are columns for each code.

            ' Create new table.
            Dim outData As New DataTable
            Dim zoneCol As String = "Zone"
            Dim codeCol As String = "Code"
            Dim ETACol As String = "ETA"

            'Change NULL values to string.empty
            For Each dr As DataRow In inData.Rows
                If IsDBNull(dr(zoneCol)) Then
                    dr(zoneCol) = String.Empty
                    dr("ID") = 0
                End If
                If IsDBNull(dr(codeCol)) Then
                    dr(codeCol) = String.Empty
                End If
            Next

            ' Get a list of unique Zones.
            Dim zoneValues() As String = (From r In inData Select (r.Field(Of Object)(zoneCol).ToString())).Distinct.ToArray

            ' Get a list of unique Codes.
            Dim codeValues() As String = (From r In inData Select (r.Field(Of Object)(codeCol).ToString())).Distinct.ToArray

            ' Add the three permanent columns.
            outData.Columns.Add("ID")
            outData.Columns.Add(zoneCol)
            outData.Columns.Add("State")

            ' Create the code columns.
            For Each code As String In codeValues
                If code <> String.Empty Then
                    If Not outData.Columns.Contains(code) Then outData.Columns.Add(code)
                End If
            Next

            ' Iterate through each Zone, create a Zone row, and populate the code values using the codeValues row.
            For Each zone As String In zoneValues
                If zone <> String.Empty Then
                    ' Create a row.
                    Dim zoneRow As DataRow = outData.NewRow
                    ' Single quotes are doubled so that a zone name such as St Ann's gives the
                    ' valid filter Zone ='St Ann''s'.
                    Dim zoneFilter As String = zone.Replace("'", "''")
                    zoneRow(zoneCol) = zone
                    ' ID takes the zone's ZoneID value, and State its State value. If several rows
                    ' for the zone disagree, GetData returns the largest value.
                    zoneRow("ID") = GetData(inData, "Zone ='" + zoneFilter + "'", "ZoneID")
                    zoneRow("State") = GetData(inData, "Zone ='" + zoneFilter + "'", "State")
                    ' Fill the extra columns.
                    For Each code As String In codeValues
                        If code <> String.Empty Then
                            ' Get the ETA value for this zoneValue and codeValue.
                            Dim flt As String = zoneCol + " = '" + zoneFilter + "'"
                            flt = flt + " and " + codeCol + " = '" + code + "'"
                            ' A missing (zone, code) pair gets NullETAValue from GetData, and
                            ' duplicate pairs give their largest ETA.
                            zoneRow(code) = GetData(inData, flt, ETACol)
                        End If
                    Next

                    ' Add the new row.
                    outData.Rows.Add(zoneRow)
                End If
            Next

            Return outData

        End Function

        ''' <summary>
        ''' Returns the largest fieldName value among the rows that match the filter, or
        ''' NullETAValue when none match. The Max is taken over Object values with the default
        ''' comparer.
        ''' </summary>
        Private Shared Function GetData(ByVal dt As DataTable, ByVal filter As String, ByVal fieldName As String) As Object
            Dim rows() As DataRow = dt.Select(filter)
            Dim allData() As Object = (From dr In rows Select dr.Field(Of Object)(fieldName)).ToArray

            Return If(allData.Count = 0, NullETAValue, allData.Max())

        End Function

        ''' <summary>
        ''' Loads the zones for stateID into ds and adds empty ID and Code columns so the table can
        ''' go through PivotTable like ETA data. Returns False when any zone was found, which makes
        ''' GetETAData use this zone list, and True when there are none.
        ''' </summary>
        Private Shared Function CheckNoRecordsValid(ByVal stateID As Integer, ByRef ds As DataSet) As Boolean
            ' Normally there will be records in the Dataset, but if there aren't, then check for different reasons.

            ' Assume it is valid.
            Dim isvalid As Boolean = True

            ' Open connection.
            Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)

                ' Create command and add parameters.
                Using cmd As New SqlCommand("prSEL_MenuZoneByStateID", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    ' As in GetETAData, a stateID of 0 leaves @StateID unsent.
                    If stateID <> 0 Then cmd.Parameters.AddWithValue("@StateID", stateID)

                    ' Open the connection.
                    cmd.Connection.Open()

                    ' Execute the command.
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(ds)
                    End Using

                    cn.Close()
                End Using
            End Using

            ' Add extra columns.
            ds.Tables(0).Columns.Add(New DataColumn("ID"))
            ds.Tables(0).Columns.Add(New DataColumn("Code"))

            If ds.Tables(0).Rows.Count > 0 Then isvalid = False

            Return isvalid

        End Function

        ''' <summary>
        ''' Resolves a group code for the company to its ID, using the caller's connection and
        ''' transaction. A NULL result and no row at all both give 0, since CType(Nothing, Integer)
        ''' is 0 in Visual Basic; callers treat 0 as not found.
        ''' </summary>
        Private Shared Function GetGroupID(ByVal cn As SqlConnection, ByVal trans As SqlTransaction, ByVal group As String, ByVal companyID As Integer) As Integer
            Dim groupID As Integer = 0

            Using cmd As New SqlCommand("prSEL_MenuJobTypeGroupByCode", cn, trans)
                Dim result As Object

                If cn.State <> ConnectionState.Open Then cn.Open()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Code", group)
                cmd.Parameters.AddWithValue("@CompanyID", companyID)
                result = cmd.ExecuteScalar()
                If IsDBNull(result) Then
                    groupID = 0
                Else
                    groupID = CType(result, Integer)
                End If
            End Using

            Return groupID

        End Function

        ''' <summary>
        ''' Returns True when the count procedure reports at least one ETA row for the group and
        ''' zone. CInt of a missing scalar gives 0, so no result counts as no record.
        ''' </summary>
        Private Shared Function CheckETARecord(ByVal cn As SqlConnection, ByVal trans As SqlTransaction, ByVal groupID As Integer, ByVal zoneID As Integer) As Boolean
            ' Return True if already exists.

            Dim recordExists As Boolean = True
            Using cmd As New SqlCommand("prSEL_DALDEFENZoneETACountByZoneGroup", cn, trans)
                Dim result As Integer

                If cn.State <> ConnectionState.Open Then cn.Open()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@GroupID", groupID)
                cmd.Parameters.AddWithValue("@ZoneID", zoneID)
                result = CInt(cmd.ExecuteScalar)
                If result > 0 Then
                    recordExists = True
                Else
                    recordExists = False
                End If
            End Using

            Return recordExists

        End Function

        ''' <summary>
        ''' updateRequired picks the procedure: True updates the existing row, and False inserts a
        ''' new one. Both procedures receive the same four parameters.
        ''' </summary>
        Private Shared Sub Update(ByVal cn As SqlConnection, ByVal trans As SqlTransaction, ByVal groupID As Integer, ByVal zoneID As Integer, ByVal newETA As Integer, ByVal updateRequired As Boolean, ByVal userID As Integer)
            Dim sp As String
            If updateRequired Then
                sp = "prUPD_DALDEFENZoneGroupETA"
            Else
                sp = "prINS_DALDEFENZoneGroupETA"
            End If

            Using cmd As New SqlCommand(sp, cn, trans)
                If cn.State <> ConnectionState.Open Then cn.Open()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@GroupID", groupID)
                cmd.Parameters.AddWithValue("@ZoneID", zoneID)
                cmd.Parameters.AddWithValue("@ETA", newETA)
                cmd.Parameters.AddWithValue("@UserID", userID)
                cmd.ExecuteNonQuery()
            End Using

        End Sub

        ''' <summary>
        ''' Sets ETAValue on the company's ETA rows, narrowed to one state when stateID is non-zero.
        ''' UpdateAll adds the missing rows afterwards with InsertMissingETAValues.
        ''' </summary>
        Private Shared Sub UpdateETAAll(ByVal cn As SqlConnection, ByVal trans As SqlTransaction, ByVal ETAValue As Integer, ByVal userID As Integer, ByVal companyID As Integer, Optional ByVal stateID As Integer = 0)

            Using cmd As New SqlCommand("prUPD_DALDEFENZoneGroupETAAll", cn, trans)
                If cn.State <> ConnectionState.Open Then cn.Open()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@ETA", ETAValue)
                cmd.Parameters.AddWithValue("@UserID", userID)
                cmd.Parameters.AddWithValue("@CompanyID", companyID)
                If stateID <> 0 Then cmd.Parameters.AddWithValue("@StateID", stateID)
                cmd.ExecuteNonQuery()
            End Using

        End Sub

        ''' <summary>
        ''' Walks the pivot's group columns from FirstDataColumn onward and treats each column name
        ''' as a group code. Each code is resolved inside the transaction; unknown codes are
        ''' skipped, and a column with no gaps causes no insert.
        ''' </summary>
        Private Shared Sub InsertMissingETAValues(ByVal cn As SqlConnection, ByVal trans As SqlTransaction, ByVal ETAValue As Integer, ByVal currentData As DataTable, ByVal userID As Integer, ByVal companyID As Integer)
            For colIndex As Integer = FirstDataColumn To currentData.Columns.Count - 1
                ' Get the group for the column.
                Dim groupCode = currentData.Columns(colIndex).ColumnName
                Dim groupID As Integer = ETAAdmin.GetGroupID(cn, trans, groupCode, companyID)
                If groupID > 0 Then
                    ' Get the missing zones for this column.
                    Dim missingZones As DataTable = GetMissingZones(colIndex, currentData)
                    If missingZones.Rows.Count > 0 Then
                        ' Update with latest ETA value.
                        ETAAdmin.InsertETAByGroup(cn, trans, ETAValue, groupID, missingZones, userID)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Builds a key list holding the ID of each row whose cell at colIndex equals NullETAValue;
        ''' in the pivot, that ID is the zone's ID. The pivot's columns are strings, so this is a
        ''' text match. The table from Functions.CreateKeyList must have an ID column.
        ''' </summary>
        Private Shared Function GetMissingZones(ByVal colIndex As Integer, ByVal currentData As DataTable) As DataTable
            ' Get all zones that with current value = NULL value.
            Dim missingzones As DataTable = Functions.CreateKeyList()

            For Each dr As DataRow In currentData.Rows
                If dr(colIndex) = NullETAValue Then
                    ' Add the zone to the table.
                    Dim missingRow As DataRow = missingzones.NewRow
                    missingRow("ID") = dr("ID")
                    missingzones.Rows.Add(missingRow)
                End If
            Next

            Return missingzones

        End Function

        Private Shared Sub InsertETAByGroup(ByVal cn As SqlConnection, ByVal trans As SqlTransaction, ByVal ETAValue As Integer, ByVal groupID As Integer, ByVal zones As DataTable, ByVal userID As Integer)
            ' ETAValue, groupID and zones table are all added by value to the DB i.e. @ETA, @GroupID and @Zones. The zones table is added as a Structured parameter.

            Using cmd As New SqlCommand("prINS_DALDEFENZoneGroupETAByGroup", cn, trans)
                If cmd.Connection.State <> ConnectionState.Open Then cmd.Connection.Open()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@ETA", ETAValue)
                cmd.Parameters.AddWithValue("@GroupID", groupID)
                cmd.Parameters.AddWithValue("@UserID", userID)
                Dim sParam As New SqlParameter("@Zones", SqlDbType.Structured)
                sParam.Value = zones
                cmd.Parameters.Add(sParam)
                cmd.ExecuteNonQuery()
            End Using

        End Sub

    End Class

End Namespace
