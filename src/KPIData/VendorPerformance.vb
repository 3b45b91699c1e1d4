' Builds a per-vendor performance table over three months. Raw counts and KPI totals come from a
' stored procedure, rating and score columns are added, and each vendor row is scored by three
' VendorPerformanceTransform objects, one per month. Load runs the private steps in a fixed order
' because each needs the table the previous step left. Results can be narrowed to one KPI, one
' vendor and one Month1 rating, and the view is sorted by Month1 score.
Imports EasyBuildFinanceBusinessServices
Imports System.Data
Imports System.Data.SqlClient

Namespace KPIData
Public Class VendorPerformance

    Private mFilterKPIID As Integer
    Private mFilterRatingID As Integer
    Private mCompletionCode As String
    Private mArrivalTarget As Integer
    ''' <summary>
    ''' False until Load has finished; Vendors is not filled before then.
    ''' </summary>
    Private mIsValid As Boolean
    Private mDT As DataTable
    Private mVendorID As Integer

    Public ReadOnly Property IsValid As Boolean
        Get
            Return mIsValid
        End Get
    End Property

    Public ReadOnly Property Vendors As DataTable
        Get
            Return mDT
        End Get
    End Property


    ''' <summary>
    ''' Zero for kpiID, ratingID or vendorID means no filter on that value. arrivalTarget and
    ''' completionCode are sent with every query.
    ''' </summary>
    Public Sub New(ByVal kpiID As Integer, ByVal ratingID As Integer, ByVal completionCode As String, arrivalTarget As Integer, vendorID As Integer)
        mFilterKPIID = kpiID
        mFilterRatingID = ratingID

        mCompletionCode = completionCode

        mArrivalTarget = arrivalTarget

        mVendorID = vendorID
    End Sub


#Region "Public"


    Public Sub Load()
        GetRawVendorData()

        ConfigureDT()

        CalculateKPIs()

        ' The filter and sort act on DefaultView only. mDT itself keeps every row, so code that
        ' reads its Rows directly sees all vendors.
        If Not mFilterRatingID = 0 Then
            mDT.DefaultView.RowFilter = "Month1RatingID = " & mFilterRatingID
        End If

        'Sort by score descending
        mDT.DefaultView.Sort = "Score1 DESC"

        ' Marks the added column values as unchanged, so the table carries no pending edits.
        mDT.AcceptChanges()



        mIsValid = True
    End Sub

#End Region


#Region "Private"

    Private Sub GetRawVendorData()
        Dim ds As New DataSet
        Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            Using cm As New SqlCommand("prSEL_DALDEFENVendorByKPI", cn)
                cm.CommandType = CommandType.StoredProcedure
                cm.Connection.Open()

                cm.Parameters.AddWithValue("@ArrivalKPI", mArrivalTarget)
                cm.Parameters.AddWithValue("@CompleteCode", mCompletionCode)
                ' Without @VendorID the query is not narrowed to a single vendor.
                If mVendorID <> 0 Then
                    cm.Parameters.AddWithValue("@VendorID", mVendorID)
                End If

                Using da As New SqlDataAdapter(cm)
                    da.Fill(ds)
                End Using
            End Using
        End Using
        mDT = ds.Tables(0)
    End Sub

    ''' <summary>
    ''' Adds the columns that CalculateKPIs and FillDTWithCombinedScore write into. A month that is
    ''' never scored keeps DBNull there.
    ''' </summary>
    Private Sub ConfigureDT()
        mDT.Columns.Add("Month1RatingID", GetType(Integer))
        mDT.Columns.Add("Month1RatingColour", GetType(String))
        mDT.Columns.Add("Month1RatingName", GetType(String))

        mDT.Columns.Add("Month2RatingID", GetType(Integer))
        mDT.Columns.Add("Month2RatingColour", GetType(String))
        mDT.Columns.Add("Month2RatingName", GetType(String))

        mDT.Columns.Add("Month3RatingID", GetType(Integer))
        mDT.Columns.Add("Month3RatingColour", GetType(String))
        mDT.Columns.Add("Month3RatingName", GetType(String))

        mDT.Columns.Add("Score1", GetType(Decimal))
        mDT.Columns.Add("Score2", GetType(Decimal))
        mDT.Columns.Add("Score3", GetType(Decimal))

        mDT.Columns.Add("Trend", GetType(Integer))

        mDT.Columns.Add("JaggedWarning", GetType(Boolean))
    End Sub

    ''' <summary>
    ''' Loads each KPI's configuration once into all three transforms, then reuses them vendor by
    ''' vendor.
    ''' </summary>
    Private Sub CalculateKPIs()
        Dim KPITransform1 As New VendorPerformanceTransform
        Dim KPITransform2 As New VendorPerformanceTransform
        Dim KPITransform3 As New VendorPerformanceTransform

        'Set up score config
        For Each kpiDescriptorID As Enums.VendorKPIs In [Enum].GetValues(GetType(Enums.VendorKPIs))
            Dim kpi As New VendorKPI(kpiDescriptorID)

            'Get current filter config from db
            kpi.LoadWithRatings()

            KPITransform1.LoadKPI(kpi)
            KPITransform2.LoadKPI(kpi)
            KPITransform3.LoadKPI(kpi)
        Next

        KPITransform1.BuildMasterRatings(mFilterKPIID)
        KPITransform2.BuildMasterRatings(mFilterKPIID)
        KPITransform3.BuildMasterRatings(mFilterKPIID)

        For Each vendor As DataRow In mDT.Rows

            Dim avgPerf1 As Nullable(Of Decimal) = Nothing
            Dim avgPerf2 As Nullable(Of Decimal) = Nothing
            Dim avgPerf3 As Nullable(Of Decimal) = Nothing

            For Each kpiDescriptorID As Enums.VendorKPIs In [Enum].GetValues(GetType(Enums.VendorKPIs))
                ' A KPI excluded by the filter keeps avgPerf as Nothing but is still passed to
                ' LoadData. Each average is the month's KPI total divided by that month's count,
                ' with the enum's number placed in the column name: KPI1Month1 = 18 with
                ' CountMonth1 = 20 gives 0.9. A count of 0 gives Nothing instead of a division.
                If mFilterKPIID = 0 Or mFilterKPIID = kpiDescriptorID Then
                    If CInt(vendor("CountMonth1")) = 0 Then
                        avgPerf1 = Nothing
                    Else
                        avgPerf1 = CDec(vendor("KPI" & kpiDescriptorID & "Month1")) / CDec(vendor("CountMonth1"))
                    End If
                    If CInt(vendor("CountMonth2")) = 0 Then
                        avgPerf2 = Nothing
                    Else
                        avgPerf2 = CDec(vendor("KPI" & kpiDescriptorID & "Month2")) / CDec(vendor("CountMonth2"))
                    End If
                    If CInt(vendor("CountMonth3")) = 0 Then
                        avgPerf3 = Nothing
                    Else
                        avgPerf3 = CDec(vendor("KPI" & kpiDescriptorID & "Month3")) / CDec(vendor("CountMonth3"))
                    End If
                End If

                KPITransform1.LoadData(kpiDescriptorID, avgPerf1)
                KPITransform2.LoadData(kpiDescriptorID, avgPerf2)
                KPITransform3.LoadData(kpiDescriptorID, avgPerf3)

                ' Reset so that a filtered-out KPI on the next pass does not inherit this KPI's
                ' averages.
                avgPerf1 = Nothing
                avgPerf2 = Nothing
                avgPerf3 = Nothing
            Next



            KPITransform1.Transform()

            'Get the trend line for this vendor
            Dim trendBuilder As New TrendLine

            ' Month1 goes into the trend as point 3 and Month3 as point 1, so the trend runs from
            ' Month3 to Month1. A month whose transform is not valid adds no point.
            If KPITransform1.IsValid = True Then
                FillDTWithCombinedScore(KPITransform1, vendor, 1)
                trendBuilder.AddScore(3, KPITransform1.Score)
                ' The jagged-profile flag is taken from Month1 only.
                vendor("JaggedWarning") = KPITransform1.JaggedProfileWarning
            End If

            KPITransform2.Transform()

            If KPITransform2.IsValid = True Then
                FillDTWithCombinedScore(KPITransform2, vendor, 2)
                trendBuilder.AddScore(2, KPITransform2.Score)
            End If

            KPITransform3.Transform()

            If KPITransform3.IsValid = True Then
                FillDTWithCombinedScore(KPITransform3, vendor, 3)
                trendBuilder.AddScore(1, KPITransform3.Score)
            End If

            vendor("Trend") = CInt(trendBuilder.GetTrend())

            ' Clears this vendor's data but keeps the loaded KPI configuration for the next row.
            KPITransform1.ClearData()
            KPITransform2.ClearData()
            KPITransform3.ClearData()
        Next
    End Sub

    ''' <summary>
    ''' monthID picks the column set; for example, 2 writes Month2RatingID, Month2RatingColour,
    ''' Month2RatingName and Score2.
    ''' </summary>
    Private Sub FillDTWithCombinedScore(ByVal kpiTransform As VendorPerformanceTransform, ByVal row As DataRow, ByVal monthID As Integer)
        row("Month" & monthID & "RatingID") = kpiTransform.Rating.ID
        row("Month" & monthID & "RatingColour") = kpiTransform.Rating.Colour
        row("Month" & monthID & "RatingName") = kpiTransform.Rating.Name
        row("Score" & monthID) = kpiTransform.Score
    End Sub

#End Region
End Class
End Namespace
