' Combines a vendor's per-KPI results into one overall score and a rating band. Callers load KPI
' definitions with LoadKPI, build the overall bands with BuildMasterRatings, which needs the
' ArrivalTime KPI loaded, and supply one value per KPI with LoadData before calling Transform.
' ClearData resets the loaded values and results, so the same KPI setup can be reused for another
' set of values.
Namespace KPIData

    Public Class VendorPerformanceTransform

        Private mKPILookup As New Dictionary(Of Enums.VendorKPIs, VendorKPI)
        Private mRating As ExpandedKPIRatingsRange
        Private mData As New Dictionary(Of Enums.VendorKPIs, Decimal?)
        Private mScore As Decimal
        Private mValid As Boolean = False
        Private mOverallRatings As New List(Of ExpandedKPIRatingsRange)
        Private mKPIScores As Dictionary(Of Enums.VendorKPIs, KPIWeightedAverage)
        ''' <summary>
        ''' Set when any KPI's score falls below that KPI's LowestRatingScoreThreshold, and exposed
        ''' as JaggedProfileWarning.
        ''' </summary>
        Private mRedWarning As Boolean = False

        Protected Friend ReadOnly Property IsValid As Boolean
            Get
                Return mValid
            End Get
        End Property

        Protected Friend ReadOnly Property Score As Decimal
            Get
                Return mScore
            End Get
        End Property

        Protected Friend ReadOnly Property Rating As ExpandedKPIRatingsRange
            Get
                Return mRating
            End Get
        End Property

        Protected Friend ReadOnly Property IndividualKPIScores As Dictionary(Of Enums.VendorKPIs, KPIWeightedAverage)
            Get
                Return mKPIScores
            End Get
        End Property

        Protected Friend ReadOnly Property JaggedProfileWarning As Boolean
            Get
                Return mRedWarning
            End Get
        End Property

        Protected Friend Sub New()

        End Sub

        Protected Friend Sub LoadKPI(vendorKPI As VendorKPI)
            mKPILookup.Add(vendorKPI.ID, vendorKPI)
        End Sub

        ''' <summary>
        ''' Splits 0 to 1 into equal bands, one per ArrivalTime rating, with the first rating taking
        ''' the top band; with 4 ratings the bands are 0.75–1, 0.5–0.75, 0.25–0.5 and 0–0.25.
        ''' </summary>
        Protected Friend Sub BuildMasterRatings(filterKPIID As Integer)
            Dim number_ratings As Decimal = mKPILookup.Item(Enums.VendorKPIs.ArrivalTime).Ratings.Count()
            Dim range As Decimal = CDec(1) / number_ratings
            Dim current_range As Decimal = 1

            For Each arrivalRating As ExpandedKPIRatingsRange In mKPILookup.Item(Enums.VendorKPIs.ArrivalTime).Ratings
                Dim r As New ExpandedKPIRatingsRange
                r.ID = arrivalRating.ID
                r.Name = arrivalRating.Name
                r.Colour = arrivalRating.Colour
                r.IsPercentage = True
                r.RangeStart = current_range - range
                r.RangeEnd = current_range
                current_range = current_range - range
                mOverallRatings.Add(r)
            Next

        End Sub

        ''' <summary>
        ''' Add throws if the KPI already has a value, so ClearData must run before loading the next
        ''' set.
        ''' </summary>
        Protected Friend Sub LoadData(kpiID As Enums.VendorKPIs, value As Decimal?)
            mData.Add(kpiID, value)
        End Sub

        Protected Friend Sub Transform()
            mKPIScores = New Dictionary(Of Enums.VendorKPIs, KPIWeightedAverage)
            For Each k In mKPILookup.Keys
                ' Every loaded KPI needs a matching LoadData entry, or Item throws
                ' KeyNotFoundException.
                Dim r = mKPILookup.Item(k).GetWeightedAverage(mData.Item(k))
                mKPIScores.Add(k, r)
                If r.Score.HasValue Then
                    If r.Score < mKPILookup.Item(k).LowestRatingScoreThreshold Then mRedWarning = True
                End If
            Next
            ' KPIs without a score are left out of both sums. Scores are added as they are and
            ' divided by the total weight of the scored KPIs, so scores 0.3 and 0.2 with weights
            ' 0.5 and 0.3 give 0.5 / 0.8 = 0.625.
            Dim sum_weights As Decimal = 0
            Dim sum_values As Decimal = 0
            For Each r In mKPIScores.Values
                If r.Score.HasValue Then
                    sum_weights += r.Weight
                    sum_values += r.Score.Value
                End If
            Next
            ' With no scored KPIs the result is invalid, and mScore and mRating keep their earlier
            ' values.
            If sum_weights = 0 Then
                mValid = False
            Else
                sum_values /= sum_weights
                mScore = sum_values
                ' Find returns the first matching band, so a score on a shared boundary goes to
                ' the higher band. A score outside 0 to 1 matches no band and leaves the result
                ' invalid.
                mRating = mOverallRatings.Find(Function(x) mScore >= x.RangeStart And mScore <= x.RangeEnd)
                If mRating Is Nothing Then
                    mValid = False
                Else
                    mValid = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' KPI definitions, overall bands and the last IndividualKPIScores are kept.
        ''' </summary>
        Protected Friend Sub ClearData()
            mData.Clear()
            mValid = False
            mScore = 0
            mRating = Nothing
            mRedWarning = False
        End Sub

    End Class

End Namespace
