' Gives a month-by-month history of one vendor's ratings, scoring only arrival time and repair
' rate, plus a raw drill-down for a single month. GetVendorPerformance loads the rows, adds rating
' columns, then fills them using one VendorPerformanceTransform that is configured once and
' cleared after each row. The steps must run in that order because scoring writes into the added
' columns. GetVendorPerformanceDetail is a separate query and does no scoring.
Imports System.Data
Imports System.Data.SqlClient
Imports EasyBuildFinanceBusinessServices

Namespace KPIData
Public Class VendorPerformanceHistory

    ''' <summary>
    ''' Monthly historical view of rating scores for each KPI (Lead times + Repair rates)
    ''' </summary>
    Public Shared Function GetVendorPerformance(vendorID As Integer, arrivalTime As Integer, completeCode As String) As DataTable
        'Load raw data from database
        Dim dt As DataTable = LoadVendorData(vendorID, arrivalTime, completeCode)

        'Build user friendly table
        ReconfigureTable(dt)

        'Calculate KPI scores
        ProcessPerformanceData(dt)

        ' Marks the filled rating columns as unchanged before the table is returned.
        dt.AcceptChanges()
        Return dt
    End Function

    ''' <summary>
    ''' Returns the procedure's first result table for the given vendor, year and month, without
    ''' adding or scoring columns.
    ''' </summary>
    Public Shared Function GetVendorPerformanceDetail(vendorID As Integer, year As Integer, month As Integer) As DataTable
        Dim ds As New DataSet

        Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            Using cm As New SqlCommand("prSEL_DALDEFENVendorPerformanceByMonth", cn)
                cm.CommandType = CommandType.StoredProcedure

                '' Add Parameters to SPROC
                cm.Parameters.AddWithValue("@VendorID", vendorID)
                cm.Parameters.AddWithValue("@Year", year)
                cm.Parameters.AddWithValue("@Month", month)

                cm.Connection.Open()

                Using da As New SqlDataAdapter(cm)
                    da.Fill(ds)
                End Using
            End Using
        End Using

        Return ds.Tables(0)
    End Function

#Region "Data Retrieval"

    Private Shared Function LoadVendorData(ByVal vendorID As Integer, arrivalTime As Integer, completeCode As String) As DataTable
        Dim ds As New DataSet

        Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            Using cm As New SqlCommand("prSEL_DALDEFENVendorPerformance", cn)
                cm.CommandType = CommandType.StoredProcedure

                '' Add Parameters to SPROC
                cm.Parameters.AddWithValue("@VendorID", vendorID)
                cm.Parameters.AddWithValue("@ArrivalKPI", arrivalTime)
                cm.Parameters.AddWithValue("@CompleteCode", completeCode)

                cm.Connection.Open()

                Using da As New SqlDataAdapter(cm)
                    da.Fill(ds)
                End Using
            End Using
        End Using

        Return ds.Tables(0)
    End Function

#End Region

#Region "Table Configuration"

    ''' <summary>
    ''' KPI1 columns hold the arrival-time rating, KPI2 the repair-rate rating, and Overall the
    ''' combined rating. They stay DBNull for rows that are not scored.
    ''' </summary>
    Private Shared Sub ReconfigureTable(ByVal dt As DataTable)
        dt.Columns.Add("KPI1RatingID", GetType(Integer))
        dt.Columns.Add("KPI1RatingColour", GetType(String))
        dt.Columns.Add("KPI1RatingName", GetType(String))
        dt.Columns.Add("KPI2RatingID", GetType(Integer))
        dt.Columns.Add("KPI2RatingColour", GetType(String))
        dt.Columns.Add("KPI2RatingName", GetType(String))
        dt.Columns.Add("OverallRatingID", GetType(Integer))
        dt.Columns.Add("OverallRatingColour", GetType(String))
        dt.Columns.Add("OverallRatingName", GetType(String))
    End Sub

    ''' <summary>
    ''' Each row is already one month, so ArrivalRate and FullRepairRate go to the transform
    ''' directly, with no division by counts as in VendorPerformance.
    ''' </summary>
    Private Shared Sub ProcessPerformanceData(ByVal dt As DataTable)
        'Load Configuration for each KPI
        Dim KPITransform As New VendorPerformanceTransform

        'Set up score config
        For Each kpiDescriptorID As Enums.VendorKPIs In [Enum].GetValues(GetType(Enums.VendorKPIs))
            Dim kpi As New VendorKPI(kpiDescriptorID)

            'Use defaults for past data
            kpi.LoadWithRatings()

            KPITransform.LoadKPI(kpi)
        Next
        ' 0 is the value VendorPerformance passes when no KPI filter is set, so every KPI counts
        ' here.
        KPITransform.BuildMasterRatings(0)

        'Process all vendor data, creating a kpi score for each month
        For Each vendor As DataRow In dt.Rows
            KPITransform.LoadData(Enums.VendorKPIs.ArrivalTime, CDec(vendor("ArrivalRate")))
            KPITransform.LoadData(Enums.VendorKPIs.RepairRate, CDec(vendor("FullRepairRate")))

            KPITransform.Transform()

            ' A row whose transform is not valid is left without ratings.
            If KPITransform.IsValid = True Then
                AddScoresToVendorRow(vendor, KPITransform)
            End If

            ' Clears this row's data so it does not carry into the next month; the configuration
            ' stays loaded.
            KPITransform.ClearData()
        Next
    End Sub

    ''' <summary>
    ''' Reads the per-KPI ratings by enum key and the combined rating from the same transform, so it
    ''' must run after Transform and before ClearData.
    ''' </summary>
    Private Shared Sub AddScoresToVendorRow(ByVal vendor As DataRow, ByVal transform As VendorPerformanceTransform)
        vendor("KPI1RatingID") = transform.IndividualKPIScores(Enums.VendorKPIs.ArrivalTime).Rating.ID
        vendor("KPI1RatingColour") = transform.IndividualKPIScores(Enums.VendorKPIs.ArrivalTime).Rating.Colour
        vendor("KPI1RatingName") = transform.IndividualKPIScores(Enums.VendorKPIs.ArrivalTime).Rating.Name

        vendor("KPI2RatingID") = transform.IndividualKPIScores(Enums.VendorKPIs.RepairRate).Rating.ID
        vendor("KPI2RatingColour") = transform.IndividualKPIScores(Enums.VendorKPIs.RepairRate).Rating.Colour
        vendor("KPI2RatingName") = transform.IndividualKPIScores(Enums.VendorKPIs.RepairRate).Rating.Name

        vendor("OverallRatingID") = transform.Rating.ID
        vendor("OverallRatingColour") = transform.Rating.Colour
        vendor("OverallRatingName") = transform.Rating.Name
    End Sub

#End Region

End Class

End Namespace
