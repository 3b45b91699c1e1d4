' Holds one vendor KPI's settings, reads and writes them through stored procedures, and turns its
' Target and Sensitivity into rating bands that are used to score a vendor. The shared preview
' functions fetch the rating list, add StartRange, EndRange and IsPercentage columns to it, and
' let DetermineRatingRanges fill those columns. LoadWithRatings runs the same path for a loaded
' KPI and keeps the rows as ExpandedKPIRatingsRange objects. GetWeightedAverage must be called
' after it, because DetermineRating and DetermineScore read that list. Percentage KPIs are stored
' as fractions, so whole-percent inputs are divided by 100 on the way in.
Imports System.Data.SqlClient

Namespace KPIData
  Public Class VendorKPI
    ''' <summary>
    ''' Names of the columns that ReconfigureRatingDT adds to the rating table; Load also reads
    ''' ShowPercentage as a column name.
    ''' </summary>
    Public Const EndRange As String = "EndRange"
    Public Const StartRange As String = "StartRange"
    Public Const ShowPercentage As String = "IsPercentage"

    Private mID As Integer
    Private mName As String
    Private mStatus As Boolean
    Private mWeight As Decimal
    Private mTarget As Decimal
    Private mSensitivity As Decimal
    Private mInverted As Boolean
    Private mPercentage As Boolean
    Private mUserID As Integer
    Private mModified As Date
    ''' <summary>
    ''' Bands in rating-table row order, where row 0 earns the most full bands; stays Nothing until
    ''' LoadWithRatings runs.
    ''' </summary>
    Private mExpandedRatings As List(Of ExpandedKPIRatingsRange)
    ''' <summary>
    ''' Weight divided by the number of bands, set by LoadWithRatings; stays 0 when there are no
    ''' bands.
    ''' </summary>
    Private mBottomRatedScoreThreshold As Decimal

    Public Property ID As Integer
      Get
        Return mID
      End Get
      Set(value As Integer)
        mID = value
      End Set
    End Property

    Public Property Name As String
      Get
        Return mName
      End Get
      Set(value As String)
        mName = value
      End Set
    End Property

    Public Property Status As Boolean
      Get
        Return mStatus
      End Get
      Set(value As Boolean)
        mStatus = value
      End Set
    End Property

    Public Property Weight As Decimal
      Get
        Return mWeight
      End Get
      Set(value As Decimal)
        mWeight = value
      End Set
    End Property

    Public Property Target As Decimal
      Get
        Return mTarget
      End Get
      Set(value As Decimal)
        mTarget = value
      End Set
    End Property

    Public Property Sensitivity As Decimal
      Get
        Return mSensitivity
      End Get
      Set(value As Decimal)
        mSensitivity = value
      End Set
    End Property

    Public Property IsInverted As Boolean
      Get
        Return mInverted
      End Get
      Set(value As Boolean)
        mInverted = value
      End Set
    End Property

    Public Property IsPercentage As Boolean
      Get
        Return mPercentage
      End Get
      Set(value As Boolean)
        mPercentage = value
      End Set
    End Property

    Public Property ModifiedByID As Integer
      Get
        Return mUserID
      End Get
      Set(value As Integer)
        mUserID = value
      End Set
    End Property

    Public Property ModifiedDate As Date
      Get
        Return mModified
      End Get
      Set(value As Date)
        mModified = value
      End Set
    End Property

    Protected Friend ReadOnly Property Ratings As List(Of ExpandedKPIRatingsRange)
      Get
        Return mExpandedRatings
      End Get
    End Property

    Protected Friend ReadOnly Property LowestRatingScoreThreshold As Decimal
      Get
        Return mBottomRatedScoreThreshold
      End Get
    End Property

    Public Sub New(kpiID As Integer)
      ID = kpiID
    End Sub

    ''' <summary>
    ''' Runs the select procedure for ID. Each row read overwrites every property, so the last row
    ''' wins, and with no rows the object keeps its current values. Null columns fall back to 0,
    ''' False, an empty string or Date.MinValue.
    ''' </summary>
    Public Sub Load()
      Using cn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn),
            cmd As New SqlCommand("prSEL_MenuDALDEFENVendorKPI", cn)
        cn.Open()
        cmd.CommandType = System.Data.CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@ID", ID)

        ' CloseConnection makes disposing the reader close the connection too.
        Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
          While dr.Read
            Me.ID = IIf(IsDBNull(dr.Item("ID")), 0, dr.Item("ID"))
            Name = IIf(IsDBNull(dr.Item("Name")), String.Empty, dr.Item("Name"))
            Status = IIf(IsDBNull(dr.Item("Status")), False, dr.Item("Status"))
            Weight = IIf(IsDBNull(dr.Item("Weight")), 0, dr.Item("Weight"))
            Target = IIf(IsDBNull(dr.Item("Target")), 0, dr.Item("Target"))
            Sensitivity = IIf(IsDBNull(dr.Item("Sensitivity")), 0, dr.Item("Sensitivity"))
            IsInverted = IIf(IsDBNull(dr.Item("Inverted")), False, dr.Item("Inverted"))
            IsPercentage = IIf(IsDBNull(dr.Item(ShowPercentage)), False, dr.Item(ShowPercentage))
            ModifiedByID = IIf(IsDBNull(dr.Item("ModifiedByID")), 0, dr.Item("ModifiedByID"))
            ModifiedDate = IIf(IsDBNull(dr.Item("ModifiedDate")), Date.MinValue, dr.Item("ModifiedDate"))
          End While
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Opens a fresh connection and saves with no transaction; Update opens the connection because
    ''' it is still closed.
    ''' </summary>
    Public Sub Save()
      Using cn As New SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
        Update(cn, Nothing)
      End Using
    End Sub

    ''' <summary>
    ''' Sends every field except ModifiedDate to the update procedure. The connection is opened only
    ''' if needed, so a caller may pass an open connection and a transaction to enlist in.
    ''' </summary>
    Private Overloads Sub Update(cn As SqlConnection, tr As SqlTransaction)
      Using cmd As New SqlClient.SqlCommand("prUPD_MenuDALDEFENVendorKPI", cn)
        If cmd.Connection.State <> ConnectionState.Open Then cmd.Connection.Open()
        If tr IsNot Nothing Then cmd.Transaction = tr
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.AddWithValue("@ID", mID)
        cmd.Parameters.AddWithValue("@Name", mName)
        cmd.Parameters.AddWithValue("@Status", mStatus)
        cmd.Parameters.AddWithValue("@Weight", mWeight)
        cmd.Parameters.AddWithValue("@Target", mTarget)
        cmd.Parameters.AddWithValue("@Sensitivity", mSensitivity)
        cmd.Parameters.AddWithValue("@Inverted", mInverted)
        cmd.Parameters.AddWithValue("@IsPercentage", mPercentage)
        cmd.Parameters.AddWithValue("@ModifiedByID", mUserID)

        cmd.ExecuteNonQuery()
      End Using
    End Sub

    Public Shared Function GetVendorKPIList(onlyGetActive As Boolean) As DataTable
      Dim ds As New DataSet

      Using cn As New SqlConnection(DatabaseCore.EasyServiceConn),
            cmd As New SqlCommand("prSEL_MenuDALDEFENVendorKPI", cn)
        cn.Open()
        cmd.CommandType = CommandType.StoredProcedure

        If onlyGetActive Then cmd.Parameters.AddWithValue("@Status", True)

        Using da As New SqlDataAdapter(cmd)
          da.Fill(ds)
        End Using
      End Using

      Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Weights are fractions where 1 means 100%, so the active rows must sum to exactly 1. For
    ''' example, 0.4 + 0.35 + 0.25 passes, while 0.4 + 0.35 gives the less-than warning. Inactive
    ''' rows are ignored.
    ''' </summary>
    Public Shared Function DetermineCorrectWeight(dt As DataTable, ByRef errorMessage As String) As Boolean
      errorMessage = String.Empty
      Dim totalWeight As Decimal = 0D

      For Each row As DataRow In dt.Rows
        ' CBool and CDec throw on a DBNull Status or Weight.
        If CBool(row.Item("Status")) Then totalWeight += CDec(row.Item("Weight"))
      Next

      If totalWeight < 1 Then
        errorMessage = "Warning. The combined weighting of the active KPIs is less than 100%"
        Return False
      ElseIf totalWeight > 1 Then
        errorMessage = "Warning. The combined weighting of the active KPIs is greater than 100%"
        Return False
      Else
        Return True
      End If
    End Function

    ''' <summary>
    ''' Builds bands from the stored KPI, using Target and Sensitivity as read, so a percentage
    ''' KPI's fractions are used as they are. AcceptChanges marks the filled rows unchanged.
    ''' </summary>
    Public Shared Function GetRatingsPreview(kpiID As Integer, ByRef maxVal As Decimal) As DataTable
      Dim kpi As New VendorKPI(kpiID)
      kpi.Load()

      Dim dt As DataTable = VendorKPIRating.GetRatingList(True)
      ReconfigureRatingDT(dt)

      DetermineRatingRanges(dt, kpi, maxVal)
      dt.AcceptChanges()
      Return dt
    End Function

    ''' <summary>
    ''' Previews unsaved settings. A throwaway KPI carries the inputs, so the change
    ''' DetermineRatingRanges makes to Target touches nothing else. For a percentage KPI, target and
    ''' sensitivity arrive as whole percents; for example, 95 becomes 0.95.
    ''' </summary>
    Public Shared Function GetDynamicRatingsPreview(isPercentage As Boolean, seekLow As Boolean, target As Decimal, sensitivity As Decimal, ByRef maxVal As Decimal) As DataTable
      Dim dt As DataTable = VendorKPIRating.GetRatingList(True)
      ReconfigureRatingDT(dt)

      Dim kpi As New VendorKPI(0) With {.IsInverted = seekLow, .IsPercentage = isPercentage}
      If isPercentage Then
        kpi.Target = target / 100
        kpi.Sensitivity = sensitivity / 100
      Else
        kpi.Target = target
        kpi.Sensitivity = sensitivity
      End If

      DetermineRatingRanges(dt, kpi, maxVal)
      dt.AcceptChanges()
      Return dt

    End Function

    ''' <summary>
    ''' Items for a drop-down list: a blank first entry, then each active KPI as ID and Name.
    ''' </summary>
    Public Shared Function GetKPIsForDDL() As List(Of EasyLinkListItem)
      Dim ddl As New List(Of EasyLinkListItem)
      ddl.Add(New EasyLinkListItem("", ""))
      Dim dt As DataTable = GetVendorKPIList(True)

      For Each dr As DataRow In dt.Rows
        ddl.Add(New EasyLinkListItem(dr.Item("ID").ToString, dr.Item("Name").ToString))
      Next
      Return ddl
    End Function

    ''' <summary>
    ''' Adds the three columns that DetermineRatingRanges fills. A second call on the same table
    ''' throws, because those column names already exist.
    ''' </summary>
    Private Shared Sub ReconfigureRatingDT(ratings As DataTable)
      Dim col As New DataColumn(StartRange, GetType(Decimal))
      ratings.Columns.Add(col)
      col = New DataColumn(EndRange, GetType(Decimal))
      ratings.Columns.Add(col)
      col = New DataColumn(ShowPercentage, GetType(Boolean))
      ratings.Columns.Add(col)
    End Sub

    ''' <summary>
    ''' Gives each rating row a band one Sensitivity wide, stepping from Target, and returns the top
    ''' of the scale in maxVal. It shifts kpi.Target by one Sensitivity, so callers pass a KPI they
    ''' do not reuse. With no rows, nothing is set.
    ''' </summary>
    Private Shared Sub DetermineRatingRanges(ratings As DataTable, kpi As VendorKPI, ByRef maxVal As Decimal)

      If kpi.IsPercentage Then
        ' Percentage KPIs are fractions, so the scale tops out at 1. Otherwise it reaches five
        ' Sensitivity steps past Target; for example, Target 10 and Sensitivity 2 give 20.
        maxVal = 1
      Else
        maxVal = kpi.Target + (kpi.Sensitivity * 5)
      End If

      Dim startingRange As Decimal
      Dim endingRange As Decimal

      ' Inverted KPIs treat low values as better, so each band runs from a higher start down to a
      ' lower end.
      If kpi.IsInverted Then
        If ratings.Rows.Count > 2 Then
          ' Example with Target 10, Sensitivity 2, five rows and maxVal 20: Target becomes 8 and
          ' the rows get 8 to 6, 10 to 8, 12 to 10, 14 to 12 and 16 to 14. Row 0 is then stretched
          ' to end at 0, and the last row to start at 20.
          kpi.Target = kpi.Target - kpi.Sensitivity

          For i As Integer = 0 To ratings.Rows.Count - 1
            startingRange = kpi.Target + (i * kpi.Sensitivity)
            endingRange = (kpi.Target + (i * kpi.Sensitivity)) - kpi.Sensitivity
            ratings.Rows(i).Item(StartRange) = startingRange
            ratings.Rows(i).Item(EndRange) = endingRange
            ratings.Rows(i).Item(ShowPercentage) = kpi.IsPercentage
          Next

          ratings.Rows(0).Item(EndRange) = 0
          ratings.Rows(ratings.Rows.Count - 1).Item(StartRange) = maxVal

        ElseIf ratings.Rows.Count = 2 Then
          ' With two rows, Target is the only split: row 1 covers Target down to 0, and row 0
          ' covers maxVal down to Target.
          ratings.Rows(1).Item(StartRange) = kpi.Target
          ratings.Rows(1).Item(EndRange) = 0
          ratings.Rows(0).Item(StartRange) = maxVal
          ratings.Rows(0).Item(EndRange) = kpi.Target
          ratings.Rows(0).Item(ShowPercentage) = kpi.IsPercentage
          ratings.Rows(1).Item(ShowPercentage) = kpi.IsPercentage
        ElseIf ratings.Rows.Count = 1 Then
          ' A single row spans the whole scale.
          ratings.Rows(0).Item(StartRange) = maxVal
          ratings.Rows(0).Item(EndRange) = 0
          ratings.Rows(0).Item(ShowPercentage) = kpi.IsPercentage
        End If

      Else
        If ratings.Rows.Count > 2 Then
          ' The same example, not inverted: Target becomes 12 and the rows get 12 to 14, 10 to 12,
          ' 8 to 10, 6 to 8 and 4 to 6. Row 0 is stretched to end at 20, and the last row to start
          ' at 0. Neighbouring bands share their edge values.
          kpi.Target = kpi.Target + kpi.Sensitivity

          For i As Integer = 0 To ratings.Rows.Count - 1
            startingRange = kpi.Target - (i * kpi.Sensitivity)
            endingRange = (kpi.Target - (i * kpi.Sensitivity)) + kpi.Sensitivity
            ratings.Rows(i).Item(StartRange) = startingRange
            ratings.Rows(i).Item(EndRange) = endingRange
            ratings.Rows(i).Item(ShowPercentage) = kpi.IsPercentage
          Next

          ratings.Rows(0).Item(EndRange) = maxVal
          ratings.Rows(ratings.Rows.Count - 1).Item(StartRange) = 0

        ElseIf ratings.Rows.Count = 2 Then
          ' Two rows split at Target: row 1 runs from 0 up to Target, and row 0 from Target up to
          ' maxVal.
          ratings.Rows(1).Item(StartRange) = 0
          ratings.Rows(1).Item(EndRange) = kpi.Target
          ratings.Rows(0).Item(StartRange) = kpi.Target
          ratings.Rows(0).Item(EndRange) = maxVal
          ratings.Rows(0).Item(ShowPercentage) = kpi.IsPercentage
          ratings.Rows(1).Item(ShowPercentage) = kpi.IsPercentage
        ElseIf ratings.Rows.Count = 1 Then
          ratings.Rows(0).Item(StartRange) = 0
          ratings.Rows(0).Item(EndRange) = maxVal
          ratings.Rows(0).Item(ShowPercentage) = kpi.IsPercentage
        End If

      End If

    End Sub

    ''' <summary>
    ''' Keeps row order, which DetermineRating and GetRatingBand rely on.
    ''' </summary>
    Private Function TransformRatings(dt As DataTable) As List(Of ExpandedKPIRatingsRange)
      Dim ratings As New List(Of ExpandedKPIRatingsRange)

      For Each row As DataRow In dt.Rows
        ratings.Add(New ExpandedKPIRatingsRange(row))
      Next

      Return ratings

    End Function

    ''' <summary>
    ''' Find returns the first band in list order that holds the value, so a shared edge such as 12
    ''' goes to the earlier row. It returns Nothing when the value lies outside every band. Inverted
    ''' bands have their start above their end, hence the flipped comparisons.
    ''' </summary>
    Private Function DetermineRating(kpiValue As Decimal) As ExpandedKPIRatingsRange
      If mInverted Then Return mExpandedRatings.Find(Function(x) kpiValue <= x.RangeStart And kpiValue >= x.RangeEnd) Else Return mExpandedRatings.Find(Function(x) kpiValue >= x.RangeStart And kpiValue <= x.RangeEnd)
    End Function

    'This function will determine a vendors score for a KPI based on the value of that KPI.
    'This is the score the vendor will receive against total possible KPI weight. 
    Private Function DetermineScore(kpiValue As Decimal, rating As ExpandedKPIRatingsRange, kpiWeight As Decimal) As Decimal

      ' The score is full credit for every band after the achieved one, plus a share of one band
      ' for how far the value reaches into its own band. Example: five bands and weight 0.2 give a
      ' scorePerBand of 4. The value 11 lands in the second band, 10 to 12, so three full bands
      ' give 12; being 1 into the band adds half of 4, and 14 / 100 returns 0.14 of the possible
      ' 0.2.
      Dim numberOfBands As Integer = mExpandedRatings.Count
      Dim achievedRating As Integer = GetRatingBand(rating)     'get the band of the rating the value returned
      Dim scorePerBand As Decimal = (kpiWeight / numberOfBands) * 100
      Dim fullBandsScore As Decimal = 0D
      ' Adds one scorePerBand for each position after achievedRating, n minus achievedRating in
      ' all, so the first row gets n minus 1.
      For band As Integer = numberOfBands To 1 Step -1
        If achievedRating < band Then fullBandsScore += scorePerBand Else Exit For
      Next

      ' The bottom band's start was forced to 0 (for an inverted KPI, the worst band's start was
      ' raised to maxVal), so it is measured as if it were one Sensitivity wide.
      Dim rangeStart As Decimal = IIf(rating.RangeStart = 0D, rating.RangeEnd - Sensitivity, rating.RangeStart)
      ' Example: the inverted band 20 to 14 with Sensitivity 2 is measured from 16, so a value of
      ' 15 earns half a band.
      If mInverted AndAlso rating.RangeStart = mExpandedRatings.Max(Function(x) x.RangeStart) Then rangeStart = rating.RangeEnd + Sensitivity
      Dim rangeEnd As Decimal
      If mPercentage Then rangeEnd = IIf(rating.RangeEnd = 1D, rating.RangeStart + Sensitivity, rating.RangeEnd)

      ' Credit grows from the band's start towards the better band: upwards, or for an inverted
      ' KPI (start above end) downwards.
      Dim distanceIntoBand As Decimal = IIf(mInverted, rangeStart - kpiValue, kpiValue - rangeStart)
      ' Values beyond rangeStart, on the worse side, earn no partial credit.
      If distanceIntoBand < 0 Then distanceIntoBand = 0D
      Dim sens As Decimal = mSensitivity
      If mPercentage Then
        distanceIntoBand *= 100
        rangeStart *= 100
        rangeEnd *= 100
        sens *= 100
      End If

      ' A zero Sensitivity makes this Decimal division throw. The cap limits a value far inside a
      ' stretched band to one band's credit; for example, 20 in the band 12 to 20 gives four full
      ' bands plus 4, so 20 / 100 is the full weight of 0.2.
      Dim ratingFraction As Decimal = distanceIntoBand / sens
      If ratingFraction > 1 Then ratingFraction = 1
      Dim partialBandScore As Decimal = ratingFraction * scorePerBand
      ' Dividing by 100 undoes the scaling of scorePerBand, so the result is a share of kpiWeight.
      Return (fullBandsScore + partialBandScore) / 100

    End Function

    ''' <summary>
    ''' Returns the 1-based position of the band, matched by ID. If no ID matches, it returns the
    ''' band count, and it returns 0 for an empty list.
    ''' </summary>
    Private Function GetRatingBand(rating As ExpandedKPIRatingsRange) As Integer
      Dim currentBand As Integer = 0
      For Each rateRange As ExpandedKPIRatingsRange In mExpandedRatings
        currentBand += 1
        If rateRange.ID = rating.ID Then Exit For
      Next
      Return currentBand
    End Function

    ''' <summary>
    ''' Must run before GetWeightedAverage. A percentage KPI's stored fractions are turned back into
    ''' whole percents because GetDynamicRatingsPreview divides them by 100 again: 0.95 becomes 95,
    ''' then 0.95 once more. Building the bands on that throwaway KPI leaves this object's Target
    ''' unshifted.
    ''' </summary>
    Protected Friend Sub LoadWithRatings()
      Load()
      Dim dt As DataTable
      Dim maxVal As Decimal = 0D

      Dim dynValue As Decimal = Target
      Dim dynSensitivity As Decimal = Sensitivity

      If IsPercentage Then
        dynValue *= 100
        dynSensitivity *= 100
      End If

      dt = GetDynamicRatingsPreview(IsPercentage, IsInverted, dynValue, dynSensitivity, maxVal)
      mExpandedRatings = TransformRatings(dt)

      ' Equals one band's share of the weight, the same value DetermineScore uses as scorePerBand
      ' before it scales by 100.
      If mExpandedRatings.Count > 0 Then mBottomRatedScoreThreshold = mWeight / mExpandedRatings.Count
    End Sub

    ''' <summary>
    ''' Copies Weight and IsInverted into the result. A value gets its band and score, while a
    ''' missing value leaves Rating unset and sets Score to Nothing.
    ''' </summary>
    Protected Friend Function GetWeightedAverage(kpiValue As Decimal?) As KPIWeightedAverage
      'This function will determine a vendors score for a KPI based on the value of that KPI.
      'This is the score the vendor will receive against total possible KPI weight. 

      Dim kpiScore As New KPIWeightedAverage

      kpiScore.Weight = Me.Weight
      kpiScore.IsInverted = Me.IsInverted

      If kpiValue IsNot Nothing Then   'we have a value from the source (review results from another source)
        kpiScore.Rating = Me.DetermineRating(kpiValue.Value)
        ' A value outside every band, such as a negative one or one above maxVal, has no rating
        ' and stops the scoring with an exception.
        If kpiScore.Rating Is Nothing Then Throw New Exception(String.Format("Could not determine a rating for value {0} for KPI {1}", kpiValue.Value, mName))
        kpiScore.Score = DetermineScore(CType(kpiValue, Decimal), kpiScore.Rating, Weight)

      Else  'there is no entry for this review KPI, thus indicating a vendor failure point

        kpiScore.Score = Nothing

      End If

      Return kpiScore

    End Function
  End Class
End Namespace
