' Reads glass price lists for a client or vendor company through stored procedures, passing glass
' item and item type IDs as table-valued parameters built by GetKeyList. The reference-date
' variants first classify a date as normal hours, weekend or after hours, or public holiday. They
' then request the matching item types and add each surcharge row's amount onto the other rows of
' the same glass size in the returned table. A further method reads menu glass recommendations.
' Every method is shared and opens and closes its own connection.
Imports System.Data.SqlClient
Imports EasyServiceBusiness.DatabaseCore
Imports EasyBuildFinanceBusinessServices

Namespace JobData
Public Class JobGlassPricing

    ''' <summary>
    ''' Runs prSEL_ClientCompanyGlassPriceList with the company ID and both ID lists, each sent as a
    ''' one-column table from GetKeyList, and returns the first table the fill produced. A list that
    ''' is Nothing makes GetKeyList throw, and an empty list sends an empty table. If the procedure
    ''' returns no result set, Tables(0) throws.
    ''' </summary>
    Public Shared Function GetClientCompanyPriceList(ClientCompanyID As Integer, GlassItemIDs As List(Of Integer), GlassItemTypeIDs As List(Of Integer)) As DataTable
        Dim ds As New DataSet
        Using bc As New SqlConnection(EasyServiceConn)
            Using cmd As New SqlCommand("prSEL_ClientCompanyGlassPriceList", bc)
                cmd.CommandType = CommandType.StoredProcedure
                ' The outer Using closes and disposes this opened connection after the fill, also
                ' when the fill fails.
                cmd.Connection.Open()
                Dim paramClientCompanyID As New SqlParameter("@ClientCompanyID", SqlDbType.Int)
                With paramClientCompanyID
                    .Value = ClientCompanyID
                End With
                cmd.Parameters.Add(paramClientCompanyID)
                ' Structured marks a table-valued parameter, and its value is the DataTable built
                ' by GetKeyList.
                Dim ParamGlassItemIDs As New SqlParameter("@GlassItemIDs", SqlDbType.Structured)
                With ParamGlassItemIDs
                    .Value = GetKeyList(GlassItemIDs)
                End With
                cmd.Parameters.Add(ParamGlassItemIDs)
                Dim ParamGlassItemTypeIDs As New SqlParameter("@GlassItemTypeIDs", SqlDbType.Structured)
                With ParamGlassItemTypeIDs
                    .Value = GetKeyList(GlassItemTypeIDs)
                End With
                cmd.Parameters.Add(ParamGlassItemTypeIDs)
                Using da As New SqlDataAdapter(cmd)
                    da.Fill(ds)
                End Using
            End Using
        End Using
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Same flow as GetClientCompanyPriceList, run against prSEL_VendorCompanyGlassPriceList and
    ''' keyed by the vendor company.
    ''' </summary>
    Public Shared Function GetVendorCompanyPriceList(VendorCompanyID As Integer, GlassItemIDs As List(Of Integer), GlassItemTypeIDs As List(Of Integer)) As DataTable
        Dim ds As New DataSet
        Using bc As New SqlConnection(EasyServiceConn)
            Using cmd As New SqlCommand("prSEL_VendorCompanyGlassPriceList", bc)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Connection.Open()
                Dim paramVendorCompanyID As New SqlParameter("@VendorCompanyID", SqlDbType.Int)
                With paramVendorCompanyID
                    .Value = VendorCompanyID
                End With
                cmd.Parameters.Add(paramVendorCompanyID)
                Dim ParamGlassItemIDs As New SqlParameter("@GlassItemIDs", SqlDbType.Structured)
                With ParamGlassItemIDs
                    .Value = GetKeyList(GlassItemIDs)
                End With
                cmd.Parameters.Add(ParamGlassItemIDs)
                Dim ParamGlassItemTypeIDs As New SqlParameter("@GlassItemTypeIDs", SqlDbType.Structured)
                With ParamGlassItemTypeIDs
                    .Value = GetKeyList(GlassItemTypeIDs)
                End With
                cmd.Parameters.Add(ParamGlassItemTypeIDs)
                Using da As New SqlDataAdapter(cmd)
                    da.Fill(ds)
                End Using
            End Using
        End Using
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the vendor price list with the surcharge for the reference date folded into the item
    ''' rows. After-hours status is judged against the client company's normal hours, so both
    ''' company IDs are needed. Any failure, including an error string from GetNormalHours, is
    ''' rethrown as a new exception with the original as InnerException.
    ''' </summary>
    Public Shared Function GetVendorCompanyReferenceDatePriceList(VendorCompanyID As Integer, ClientCompanyID As Integer, ReferenceDate As Date, StateID As Integer, GlassItemIDs As List(Of Integer)) As DataTable
        Try
            ' Saturday and Sunday count as after hours without looking at the time.
            Dim weekendOrAfterHours As Boolean = (ReferenceDate.DayOfWeek = DayOfWeek.Saturday) Or (ReferenceDate.DayOfWeek = DayOfWeek.Sunday)
            Dim isPublicHoliday As Boolean = ApplicationServices.PublicHoliday.IsDatePublicHoliday(ReferenceDate, StateID)
            If Not weekendOrAfterHours And Not isPublicHoliday Then
                Dim startNormalHours As TimeSpan
                Dim endNormalHours As TimeSpan
                ' GetNormalHours fills both bounds by reference and returns a non-empty string on
                ' error, which is turned into an exception here.
                Dim errorString As String = ApplicationServices.ClientCompany.GetNormalHours(ClientCompanyID, startNormalHours, endNormalHours)
                If errorString <> String.Empty Then Throw New Exception(errorString)
                Dim referenceTime As TimeSpan = ReferenceDate.TimeOfDay
                ' Both bounds are inclusive. With normal hours 08:00 to 17:00, a reference time of
                ' 17:00 stays normal and 17:00:01 is after hours.
                If referenceTime < startNormalHours Or referenceTime > endNormalHours Then weekendOrAfterHours = True
            End If
            ' Rows of these three types are kept out of the set of rows that receive a surcharge.
            Const NormalGlassItemTypeID As Integer = 7
            Const WeekendGlassItemTypeID As Integer = Enums.GlassItemType.AfterHours
            Const PublicHolidayGlassItemTypeID As Integer = Enums.GlassItemType.PublicHolidays
            Dim GlassItemTypeIDs As New List(Of Integer)
            Dim AfterHoursGlassItemTypeID As Integer = 0
            Dim arrayIterator As Integer = 0
            Dim arrayLastIterator As Integer = 0
            ' The normal type is always requested, and at most one surcharge type is added. A
            ' public holiday takes precedence, so a holiday on a Saturday uses the public holiday
            ' type.
            GlassItemTypeIDs.Add(NormalGlassItemTypeID)
            If isPublicHoliday Then
                AfterHoursGlassItemTypeID = PublicHolidayGlassItemTypeID
            ElseIf weekendOrAfterHours Then
                AfterHoursGlassItemTypeID = WeekendGlassItemTypeID
            End If
            ' Zero means neither holiday nor after hours, so only the normal type is requested and
            ' no amounts are changed.
            If Not AfterHoursGlassItemTypeID = 0 Then GlassItemTypeIDs.Add(AfterHoursGlassItemTypeID)
            Dim dt As Data.DataTable = GetVendorCompanyPriceList(VendorCompanyID, GlassItemIDs, GlassItemTypeIDs)
            ' Rows of any other type, sorted by size, are the ones whose amounts may be increased.
            Dim filteredDataRows As Data.DataRow() = dt.Select("GlassItemTypeID <> " & NormalGlassItemTypeID & " And GlassItemTypeID <> " & WeekendGlassItemTypeID & " And GlassItemTypeID <> " & PublicHolidayGlassItemTypeID, "GlassItemSizeID")
            If Not AfterHoursGlassItemTypeID = 0 Then
                ' The surcharge rows are also sorted by size, so the cursor arrayIterator usually
                ' stays aligned without a rescan.
                Dim filteredDataRowsAfterHours As Data.DataRow() = dt.Select("GlassItemTypeID = " & AfterHoursGlassItemTypeID, "GlassItemSizeID")
                Dim loopIterator As Integer
                If filteredDataRowsAfterHours.Length > 0 Then
                    If Not filteredDataRows Is Nothing Then
                        For loopIterator = 0 To filteredDataRows.Count - 1
                            ' arrayIterator keeps its position from the previous item row. Only
                            ' when the sizes differ is the surcharge list scanned from the start
                            ' for the first row of that size. For example, item sizes 1, 1, 2
                            ' against surcharge sizes 1, 2 match index 0, then 0, then a scan
                            ' moves the cursor to 1. If no size matches, the cursor stays where it
                            ' was, the check below fails, and that row gets no surcharge.
                            If filteredDataRows(loopIterator)("GlassItemSizeID") <> filteredDataRowsAfterHours(arrayIterator)("GlassItemSizeID") Then
                                For arrayLastIterator = 0 To filteredDataRowsAfterHours.Count - 1
                                    If filteredDataRows(loopIterator)("GlassItemSizeID") = filteredDataRowsAfterHours(arrayLastIterator)("GlassItemSizeID") Then
                                        arrayIterator = arrayLastIterator
                                        Exit For
                                    End If
                                Next
                            End If
                            If filteredDataRows(loopIterator)("GlassItemSizeID") = filteredDataRowsAfterHours(arrayIterator)("GlassItemSizeID") Then
                                ' The amount is added to the row inside dt, so the returned table
                                ' holds the summed price. For example, 120 base plus 30 surcharge
                                ' gives 150. An empty amount on either row leaves the price as is.
                                If Not IsDBNull(filteredDataRows(loopIterator)("VendorCompanyAmount")) AndAlso Not IsDBNull(filteredDataRowsAfterHours(arrayIterator)("VendorCompanyAmount")) Then filteredDataRows(loopIterator)("VendorCompanyAmount") += filteredDataRowsAfterHours(arrayIterator)("VendorCompanyAmount")
                            End If
                        Next
                    End If
                End If
            End If
            ' The returned table still holds the normal and surcharge rows themselves alongside
            ' the increased item rows.
            Return dt
        Catch ex As Exception
            Throw New Exception("Error in retreiving vendor glass prices" & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Client counterpart of GetVendorCompanyReferenceDatePriceList, with the same date
    ''' classification and cursor matching. The surcharge is applied to ClientCompanyAmount from the
    ''' client price list.
    ''' </summary>
    Public Shared Function GetClientCompanyReferenceDatePriceList(ClientCompanyID As Integer, ReferenceDate As Date, StateID As Integer, GlassItemIDs As List(Of Integer)) As DataTable
        Try
            Dim weekendOrAfterHours As Boolean = (ReferenceDate.DayOfWeek = DayOfWeek.Saturday) Or (ReferenceDate.DayOfWeek = DayOfWeek.Sunday)
            Dim isPublicHoliday As Boolean = ApplicationServices.PublicHoliday.IsDatePublicHoliday(ReferenceDate, StateID)
            If Not weekendOrAfterHours And Not isPublicHoliday Then
                Dim startNormalHours As TimeSpan
                Dim endNormalHours As TimeSpan
                Dim errorString As String = ApplicationServices.ClientCompany.GetNormalHours(ClientCompanyID, startNormalHours, endNormalHours)
                If errorString <> String.Empty Then Throw New Exception(errorString)
                Dim referenceTime As TimeSpan = ReferenceDate.TimeOfDay
                If referenceTime < startNormalHours Or referenceTime > endNormalHours Then weekendOrAfterHours = True
            End If
            Const NormalGlassItemTypeID As Integer = 7
            Const WeekendGlassItemTypeID As Integer = Enums.GlassItemType.AfterHours
            Const PublicHolidayGlassItemTypeID As Integer = Enums.GlassItemType.PublicHolidays
            Dim GlassItemTypeIDs As New List(Of Integer)
            Dim AfterHoursGlassItemTypeID As Integer = 0
            Dim arrayIterator As Integer = 0
            GlassItemTypeIDs.Add(NormalGlassItemTypeID)
            If isPublicHoliday Then
                AfterHoursGlassItemTypeID = PublicHolidayGlassItemTypeID
            ElseIf weekendOrAfterHours Then
                AfterHoursGlassItemTypeID = WeekendGlassItemTypeID
            End If
            If Not AfterHoursGlassItemTypeID = 0 Then GlassItemTypeIDs.Add(AfterHoursGlassItemTypeID)
            Dim dt As Data.DataTable = GetClientCompanyPriceList(ClientCompanyID, GlassItemIDs, GlassItemTypeIDs)
            Dim filteredDataRows As Data.DataRow() = dt.Select("GlassItemTypeID <> " & NormalGlassItemTypeID & " And GlassItemTypeID <> " & WeekendGlassItemTypeID & " And GlassItemTypeID <> " & PublicHolidayGlassItemTypeID, "GlassItemSizeID")
            If Not AfterHoursGlassItemTypeID = 0 Then
                Dim filteredDataRowsAfterHours As Data.DataRow() = dt.Select("GlassItemTypeID = " & AfterHoursGlassItemTypeID, "GlassItemSizeID")
                Dim loopIterator As Integer
                If filteredDataRowsAfterHours.Length > 0 Then
                    If Not filteredDataRows Is Nothing Then
                        For loopIterator = 0 To filteredDataRows.Count - 1
                            ' arrayIterator persists across item rows here as in the vendor
                            ' method, while the scan variable is local to this loop.
                            If filteredDataRows(loopIterator)("GlassItemSizeID") <> filteredDataRowsAfterHours(arrayIterator)("GlassItemSizeID") Then
                                For arrayLastIterator As Integer = 0 To filteredDataRowsAfterHours.Count - 1
                                    If filteredDataRows(loopIterator)("GlassItemSizeID") = filteredDataRowsAfterHours(arrayLastIterator)("GlassItemSizeID") Then
                                        arrayIterator = arrayLastIterator
                                        Exit For
                                    End If
                                Next
                            End If
                            If filteredDataRows(loopIterator)("GlassItemSizeID") = filteredDataRowsAfterHours(arrayIterator)("GlassItemSizeID") Then
                                ' Adds the surcharge into the item row held by dt, so 80 plus 20
                                ' gives 100. If either ClientCompanyAmount is DBNull, the row
                                ' keeps its value.
                                If Not IsDBNull(filteredDataRows(loopIterator)("ClientCompanyAmount")) AndAlso Not IsDBNull(filteredDataRowsAfterHours(arrayIterator)("ClientCompanyAmount")) Then filteredDataRows(loopIterator)("ClientCompanyAmount") += filteredDataRowsAfterHours(arrayIterator)("ClientCompanyAmount")
                            End If
                        Next
                    End If
                End If
            End If
            Return dt
        Catch ex As Exception
            Throw New Exception("Error in retreiving client company glass prices" & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Copies the IDs in order, duplicates included, into a new key table. A Nothing list throws at
    ''' the For Each, and an empty list yields a table with no rows. AcceptChanges leaves every row
    ''' Unchanged before the table is sent.
    ''' </summary>
    Private Shared Function GetKeyList(IDs As List(Of Integer)) As DataTable
        Dim dt As DataTable = CreateKeyList()
        Dim dr As DataRow
        For Each ID As Integer In IDs
            dr = dt.NewRow
            dr("ID") = ID
            dt.Rows.Add(dr)
        Next
        dt.AcceptChanges()
        Return dt
    End Function

    ''' <summary>
    ''' Builds the single Int32 ID column shape that every ID list parameter is sent with.
    ''' </summary>
    Private Shared Function CreateKeyList() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add(New DataColumn("ID", Type.GetType("System.Int32")))
        Return dt
    End Function


    ''' <summary>
    ''' Runs prSEL_MenuGlassRecommendation with no parameters and returns its first result table.
    ''' </summary>
    Public Shared Function SelectMenuGlassRecommedations() As DataTable
        Dim ds As New DataSet
        Using bc As New SqlConnection(EasyServiceConn)
            Using cmd As New SqlCommand("prSEL_MenuGlassRecommendation", bc)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Connection.Open()
                Using da As New SqlDataAdapter(cmd)
                    da.Fill(ds)
                End Using
            End Using
        End Using
        Return ds.Tables(0) 'Return the datatable from the dataset
    End Function


End Class
End Namespace
