Imports System.Data.SqlClient
Imports System.Drawing
Imports EasyBuildFinanceBusinessServices.DatabaseCore
Imports EasyBuildFinanceBusinessServices.ExpandedKPIRatingRanges

Namespace KPIData
    Public Class KPI
        Private mID As Integer
        Private mName As String
        Private mTarget As Decimal
        Private mPercentage As Boolean
        Private mWorkType As Integer
        Private mStatus As Boolean
        Private mListOrder As Integer
        Private mUserID As Integer
        Private mModified As Date

        ''' <summary>
        ''' Gets or sets the KPI's ID.
        ''' </summary>
        ''' <value>The KPI's ID.</value>
        Public Property ID() As Integer
            Get
                Return Me.mID
            End Get
            Set(value As Integer)
                Me.mID = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the KPI name.
        ''' </summary>
        ''' <value>The KPI name.</value>
        Public Property Name() As String
            Get
                Return Me.mName
            End Get
            Set(value As String)
                Me.mName = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the KPI's target.
        ''' </summary>
        ''' <value>The KPI's target.</value>
        Public Property Target() As Decimal
            Get
                Return Me.mTarget
            End Get
            Set(value As Decimal)
                Me.mTarget = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the ID of the work type to which this KPI applies (I.e. regular or EME).
        ''' </summary>
        ''' <value>The ID of the work type to which this KPI applies.</value>
        Public Property WorkTypeID() As Integer
            Get
                Return Me.mWorkType
            End Get
            Set(value As Integer)
                Me.mWorkType = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets a flag indicating whether or not the KPI's performance can be measured in comparison to its target percentage.
        ''' </summary>
        ''' <value>A flag indicating whether or not the KPI's performance can be measured in comparison to its target percentage.</value>
        Public Property IsPercentage() As Boolean
            Get
                Return Me.mPercentage
            End Get
            Set(value As Boolean)
                Me.mPercentage = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets a flag indicating whether or not the KPI is in use.
        ''' </summary>
        ''' <value>A flag indicating whether or not the KPI is in use.</value>
        Public Property Status() As Boolean
            Get
                Return Me.mStatus
            End Get
            Set(value As Boolean)
                Me.mStatus = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the KPI's list order.
        ''' </summary>
        ''' <value>The KPI's list order.</value>
        Public Property ListOrder() As Integer
            Get
                Return Me.mListOrder
            End Get
            Set(value As Integer)
                Me.mListOrder = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the ID of the user performing the modification.
        ''' </summary>
        ''' <value>The ID of the user performing the modification.</value>
        Public Property ModifiedByID() As Integer
            Get
                Return Me.mUserID
            End Get
            Set(value As Integer)
                Me.mUserID = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the date the modification was made.
        ''' </summary>
        ''' <value>The date the modification was made.</value>
        Public Property ModifiedDate() As Date
            Get
                Return Me.mModified
            End Get
            Set(value As Date)
                Me.mModified = value
            End Set
        End Property

        ''' <summary>
        ''' Default constructor.
        ''' </summary>
        ''' <param name="kpiID">The ID of the KPI to load.</param>
        Public Sub New(ByVal kpiID As Integer)
            Me.mID = kpiID
        End Sub

        ''' <summary>
        ''' Populates this object with data from the database.
        ''' </summary>
        Public Sub Load()
            Using cn As New SqlConnection(EasyServiceConn)
                Using cm As New SqlCommand("prSEL_MenuEHAKPI", cn)
                    With cm
                        .CommandType = CommandType.StoredProcedure
                        .Connection.Open()

                        .Parameters.AddWithValue("@ID", Me.mID)

                        Using dr As SqlDataReader = .ExecuteReader(CommandBehavior.CloseConnection)
                            ' Every returned row overwrites the fields, so the last row wins. If
                            ' no row comes back, the fields keep their previous values, including
                            ' the ID given to the constructor.
                            While dr.Read()
                                ' IIf evaluates both branches, so the column is read even when it
                                ' is null. The null case only chooses the fallback value.
                                Me.mID = IIf(IsDBNull(dr.Item("ID")), 0, dr.Item("ID"))
                                Me.mName = IIf(IsDBNull(dr.Item("Name")), String.Empty, dr.Item("Name"))
                                Me.mTarget = IIf(IsDBNull(dr.Item("Target")), 0, dr.Item("Target"))
                                Me.mPercentage = IIf(IsDBNull(dr.Item("IsPercentage")), False, dr.Item("IsPercentage"))
                                ' A null WorkTypeID falls back to False, which converts to 0 when
                                ' stored in the Integer field.
                                Me.mWorkType = IIf(IsDBNull(dr.Item("WorkTypeID")), False, dr.Item("WorkTypeID"))
                                Me.mStatus = IIf(IsDBNull(dr.Item("Status")), False, dr.Item("Status"))
                                Me.mListOrder = IIf(IsDBNull(dr.Item("ListOrder")), 0, dr.Item("ListOrder"))
                                Me.mUserID = IIf(IsDBNull(dr.Item("ModifiedByID")), 0, dr.Item("ModifiedByID"))
                                ' Date.MinValue stands in for a null ModifiedDate.
                                Me.mModified = IIf(IsDBNull(dr.Item("ModifiedDate")), Date.MinValue, dr.Item("ModifiedDate"))
                            End While
                        End Using
                    End With
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Saves the object's data to the database.
        ''' </summary>
        Public Sub Save()
            Using cn As New SqlConnection(EasyServiceConn)
                ' The connection is passed unopened and with no transaction, so Update opens it
                ' and the command runs outside any transaction.
                Me.Update(cn, Nothing)
            End Using
        End Sub

        ''' <summary>
        ''' Loads the list of KPIs within the system.
        ''' </summary>
        ''' <returns>A DataTable object containing the list of KPIs.</returns>
        Public Shared Function GetKPIList(ByVal onlyGetActiveKPIs As Boolean) As DataTable
            Dim ds As New DataSet

            Using cn As New SqlConnection(EasyServiceConn)
                Using cm As New SqlCommand("prSEL_MenuEHAKPI", cn)
                    With cm
                        .CommandType = CommandType.StoredProcedure
                        .Connection.Open()

                        ' When all KPIs are wanted, @Status is omitted entirely rather than sent
                        ' as False, so the procedure's own handling of a missing status applies.
                        If onlyGetActiveKPIs Then
                            .Parameters.AddWithValue("@Status", True)
                        End If

                        Using da As New SqlDataAdapter(cm)
                            da.Fill(ds)
                        End Using
                    End With
                End Using
            End Using

            ' Expects the procedure to return at least one result set. Only the first is returned.
            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Adds/updates this KPI's record in the database.
        ''' </summary>
        ''' <param name="cn">The SqlConnection over which to save the object to the database.</param>
        ''' <param name="tr">The SqlTransaction object.</param>
        Private Sub Update(ByVal cn As SqlConnection, ByVal tr As SqlTransaction)
            Using cm As New SqlCommand("prUPD_MenuEHAKPI", cn)
                With cm
                    ' A connection the caller has already opened is reused. Only a closed one is
                    ' opened here.
                    If .Connection.State <> ConnectionState.Open Then .Connection.Open()
                    ' The command joins a transaction only when one is supplied. Otherwise it runs
                    ' on its own.
                    If Not tr Is Nothing Then .Transaction = tr

                    .CommandType = CommandType.StoredProcedure

                    ' IsPercentage and ModifiedDate are not sent, so changes to those properties
                    ' are not persisted by this call.
                    .Parameters.AddWithValue("@ID", Me.mID)
                    .Parameters.AddWithValue("@Name", Me.mName)
                    .Parameters.AddWithValue("@Target", Me.mTarget)
                    .Parameters.AddWithValue("@WorkTypeID", Me.mWorkType)
                    .Parameters.AddWithValue("@Status", Me.mStatus)
                    .Parameters.AddWithValue("@ListOrder", Me.mListOrder)
                    .Parameters.AddWithValue("@ModifiedByID", Me.mUserID)

                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

    End Class


    ''' <summary>
    ''' Plain holder for one KPI's rating, score, weight and inversion flag. No calculation happens
    ''' in this class.
    ''' </summary>
    Public Class KPIWeightedAverage
        Private mRating As ExpandedKPIRatingsRange
        Private mScore As Decimal?
        Private mWeight As Decimal
        Private mInverted As Boolean

        ''' <summary>
        ''' Gets or sets the rating of the KPI.
        ''' </summary>
        Public Property Rating() As ExpandedKPIRatingsRange
            Get
                Return Me.mRating
            End Get
            Set(value As ExpandedKPIRatingsRange)
                Me.mRating = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the KPI score as a percentage.
        ''' </summary>
        Public Property Score() As Decimal?
            Get
                Return Me.mScore
            End Get
            Set(value As Decimal?)
                Me.mScore = value
            End Set
        End Property

        ''' <summary>
        ''' Gets ot sets the weight of the score in calculating the overall weighted average of a Vendor.
        ''' </summary>
        Public Property Weight() As Decimal
            Get
                Return Me.mWeight
            End Get
            Set(value As Decimal)
                Me.mWeight = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets a flag indicating whether or not the associated KPI is of the Lower Is Better type.
        ''' </summary>
        Public Property IsInverted() As Boolean
            Get
                Return Me.mInverted
            End Get
            Set(value As Boolean)
                Me.mInverted = value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' Summarises completed jobs for a date range. Call Load before reading any property; until
    ''' then the tables are Nothing and the figures are zero or Nothing.
    ''' </summary>
    Public Class Operations
        Private mStart As Date
        Private mEnd As Date
        Private mJobs As DataTable
        Private mSalesData As DataTable
        Private mSales As Decimal
        Private mCosts As Decimal
        Private mCostsPercent As Decimal?
        Private mMargin As Decimal
        Private mMarginPercent As Decimal?
        Private mMarkup As Decimal?
        Private mAvgValue As Decimal?
        Private mAvgCost As Decimal?
        Private mArrivalThreshold As Integer
        Private mRepairCode As String

        ''' <summary>
        ''' Gets the underlying DataTable of completed jobs.
        ''' </summary>
        Public ReadOnly Property JobsDT() As DataTable
            Get
                Return Me.mJobs
            End Get
        End Property

        ''' <summary>
        ''' Gets the underlying DataTable containing sales data.
        ''' </summary>
        Public ReadOnly Property SalesDT() As DataTable
            Get
                Return Me.mSalesData
            End Get
        End Property

        ''' <summary>
        ''' Gets the sales generated.
        ''' </summary>
        Public ReadOnly Property Sales() As Decimal
            Get
                Return Me.mSales
            End Get
        End Property

        ''' <summary>
        ''' Gets the cost of goods.
        ''' </summary>
        Public ReadOnly Property Costs() As Decimal
            Get
                Return Me.mCosts
            End Get
        End Property

        ''' <summary>
        ''' Gets the cost of goods as a percentage of sales generated.
        ''' </summary>
        Public ReadOnly Property CostsAsPercentage() As Decimal?
            Get
                Return Me.mCostsPercent
            End Get
        End Property

        ''' <summary>
        ''' Gets the total margin.
        ''' </summary>
        Public ReadOnly Property Margin() As Decimal
            Get
                Return Me.mMargin
            End Get
        End Property

        ''' <summary>
        ''' Gets the total margin as a percentage of sales generated.
        ''' </summary>
        Public ReadOnly Property MarginAsPercentage() As Decimal?
            Get
                Return Me.mMarginPercent
            End Get
        End Property

        ''' <summary>
        ''' Gets the mark-up.
        ''' </summary>
        Public ReadOnly Property Markup() As Decimal?
            Get
                Return Me.mMarkup
            End Get
        End Property

        ''' <summary>
        ''' Gets the average job value.
        ''' </summary>
        Public ReadOnly Property AverageJobValue() As Decimal?
            Get
                Return Me.mAvgValue
            End Get
        End Property

        ''' <summary>
        ''' Gets the average job cost.
        ''' </summary>
        Public ReadOnly Property AverageJobCost() As Decimal?
            Get
                Return Me.mAvgCost
            End Get
        End Property

        ''' <summary>
        ''' Default constructor.
        ''' </summary>
        ''' <param name="startDate">The start of the date range from which to load jobs.</param>
        ''' <param name="endDate">The end of the date range from which to load jobs.</param>
        ''' <param name="arrivalThreshold">The difference between Report Required Date and the initial Site Arrival in order to count a job as "on time".</param>
        ''' <param name="repairCode">The repair code under which to search for jobs.</param>
        Public Sub New(ByVal startDate As Date, ByVal endDate As Date, ByVal arrivalThreshold As Integer, ByVal repairCode As String)
            Me.mStart = startDate
            Me.mEnd = endDate
            Me.mArrivalThreshold = arrivalThreshold
            Me.mRepairCode = repairCode
        End Sub

        ''' <summary>
        ''' Loads the list of completed jobs within the given date range as well as sales analysis data.
        ''' </summary>
        Public Sub Load()
            Dim ds As New DataSet

            Using cn As New SqlConnection(EasyServiceConn)
                Using cm As New SqlCommand("prSEL_DALDEFENJobViewByVendor", cn)
                    With cm
                        .CommandType = CommandType.StoredProcedure
                        .Connection.Open()

                        .Parameters.AddWithValue("@StartDate", Me.mStart)
                        .Parameters.AddWithValue("@EndDate", Me.mEnd)
                        ' The constructor's arrival threshold is sent as @ArrivalThreshold, the
                        ' number the procedure uses to decide whether a job counts as on time.
                        .Parameters.AddWithValue("@ArrivalThreshold", Me.mArrivalThreshold)
                        .Parameters.AddWithValue("@RepairCode", Me.mRepairCode)

                        Using da As New SqlDataAdapter(cm)
                            da.Fill(ds)
                        End Using
                    End With
                End Using
            End Using

            ' The first result set is exposed as-is through JobsDT.
            Me.mJobs = ds.Tables(0)
            ' The procedure's second result set carries the totals in its first row. If that set
            ' has no rows, the sales properties keep their defaults and SalesDT stays Nothing.
            If Not ds.Tables(1) Is Nothing Then
                If ds.Tables(1).Rows.Count > 0 Then
                    ' A null JobCount becomes 0, which makes the averages Nothing rather than
                    ' dividing by zero.
                    Dim count As Integer = IIf(IsDBNull(ds.Tables(1).Rows(0).Item("JobCount")), 0, ds.Tables(1).Rows(0).Item("JobCount"))
                    Me.mSales = IIf(IsDBNull(ds.Tables(1).Rows(0).Item("JobValue")), 0, ds.Tables(1).Rows(0).Item("JobValue"))
                    Me.mCosts = IIf(IsDBNull(ds.Tables(1).Rows(0).Item("JobCost")), 0, ds.Tables(1).Rows(0).Item("JobCost"))

                    Me.PopulateSalesProperties(count)
                    Me.BuildSalesDataTable()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Populates the remaining public properties dealing with sales data.
        ''' </summary>
        ''' <param name="jobCount">The total jobs being analysed.</param>
        Private Sub PopulateSalesProperties(ByVal jobCount As Integer)
            ' Percentages are fractions of sales, not multiplied by 100. With sales 1000 and costs
            ' 600, CostsAsPercentage is 0.6 and MarginAsPercentage is 0.4. Zero sales leaves both
            ' as Nothing instead of dividing by zero.
            If Me.mSales = 0 Then
                Me.mCostsPercent = Nothing
                Me.mMarginPercent = Nothing
            Else
                Me.mCostsPercent = (Me.mCosts / Me.mSales)
                Me.mMarginPercent = 1 - (Me.mCosts / Me.mSales)
            End If

            ' Margin is always set, even when sales or costs are zero. With the figures above it
            ' is 400.
            Me.mMargin = (Me.mSales - Me.mCosts)

            ' Markup is margin over costs, so 400 / 600 ≈ 0.6667. Zero costs leaves it as Nothing.
            If Me.mCosts = 0 Then
                Me.mMarkup = Nothing
            Else
                Me.mMarkup = (Me.mMargin / Me.mCosts)
            End If

            ' With 4 jobs, sales 1000 and costs 600, the averages are 250 and 150. A zero job
            ' count leaves both as Nothing.
            If jobCount = 0 Then
                Me.mAvgCost = Nothing
                Me.mAvgValue = Nothing
            Else
                Me.mAvgValue = (Me.mSales / jobCount)
                Me.mAvgCost = (Me.mCosts / jobCount)
            End If
        End Sub

        ''' <summary>
        ''' Populates the sales data DataTable.
        ''' </summary>
        Private Sub BuildSalesDataTable()
            Me.mSalesData = Me.GetSalesDTSchema
            Dim newDr As DataRow

            newDr = Me.mSalesData.NewRow
            newDr("Metric") = "Sales Generated"
            newDr("Value") = Me.mSales
            newDr("IsPercent") = False
            Me.mSalesData.Rows.Add(newDr)

            newDr = Me.mSalesData.NewRow
            newDr("Metric") = "Cost of Goods"
            newDr("Value") = Me.mCosts
            newDr("IsPercent") = False
            Me.mSalesData.Rows.Add(newDr)

            newDr = Me.mSalesData.NewRow
            newDr("Metric") = "Cost of Goods %"
            ' When the nullable figure has no value, Value is left as DBNull, which the schema
            ' allows. The row is still added, so the table always has the same eight rows in the
            ' same order.
            If Me.mCostsPercent.HasValue Then newDr("Value") = Me.mCostsPercent.Value
            newDr("IsPercent") = True
            Me.mSalesData.Rows.Add(newDr)

            newDr = Me.mSalesData.NewRow
            newDr("Metric") = "Margin"
            newDr("Value") = Me.mMargin
            newDr("IsPercent") = False
            Me.mSalesData.Rows.Add(newDr)

            newDr = Me.mSalesData.NewRow
            newDr("Metric") = "Margin %"
            If Me.mMarginPercent.HasValue Then newDr("Value") = Me.mMarginPercent.Value
            newDr("IsPercent") = True
            Me.mSalesData.Rows.Add(newDr)

            newDr = Me.mSalesData.NewRow
            newDr("Metric") = "Markup"
            ' Markup is flagged as a percentage even though it is a ratio to costs rather than to
            ' sales.
            If Me.mMarkup.HasValue Then newDr("Value") = Me.mMarkup.Value
            newDr("IsPercent") = True
            Me.mSalesData.Rows.Add(newDr)

            newDr = Me.mSalesData.NewRow
            newDr("Metric") = "Average job value"
            If Me.mAvgValue.HasValue Then newDr("Value") = Me.mAvgValue.Value
            newDr("IsPercent") = False
            Me.mSalesData.Rows.Add(newDr)

            newDr = Me.mSalesData.NewRow
            newDr("Metric") = "Average job cost"
            If Me.mAvgCost.HasValue Then newDr("Value") = Me.mAvgCost.Value
            newDr("IsPercent") = False
            Me.mSalesData.Rows.Add(newDr)

            ' Rows are marked Unchanged so consumers see no pending additions.
            Me.mSalesData.AcceptChanges()
        End Sub

        ''' <summary>
        ''' Gets the schema of the sales data DataTable.
        ''' </summary>
        ''' <returns>A DataTable containing the desired schema.</returns>
        Private Function GetSalesDTSchema() As DataTable
            Dim dt As New DataTable

            dt.Columns.Add("Metric", GetType(String))
            dt.Columns.Add("Value", GetType(Decimal))
            ' Value must accept DBNull because the percentage, markup and average rows are left
            ' empty when their figures are Nothing.
            dt.Columns("Value").AllowDBNull = True
            dt.Columns.Add("IsPercent", GetType(Boolean))

            Return dt
        End Function

    End Class


    ''' <summary>
    ''' Fits a least-squares line through (month ID, score) points and classifies its slope. Scores
    ''' are held as whole percentages.
    ''' </summary>
    Public Class TrendLine
        Private mPoints As List(Of Point)

        ''' <summary>
        ''' Default constructor.
        ''' </summary>
        Public Sub New()
            Me.mPoints = New List(Of Point)
        End Sub

        ''' <summary>
        ''' Adds a score.
        ''' </summary>
        ''' <param name="monthID">The score's month.</param>
        ''' <param name="score">The score as a percentage.</param>
        Public Sub AddScore(ByVal monthID As Integer, ByVal score As Decimal)
            Dim pt As Point

            ' Resets the structure so X and Y start at zero before being set.
            pt = Nothing
            pt.X = monthID
            ' Point.Y is an Integer, so the scaled score is rounded with banker's rounding on
            ' assignment. A score of 0.875 gives 87.5 and is stored as 88, while 0.845 gives 84.5
            ' and is stored as 84. A score too large for Integer after scaling throws
            ' OverflowException.
            pt.Y = (score * 100)

            Me.mPoints.Add(pt)
        End Sub

        ''' <summary>
        ''' Calculates and gets the Vendor's performance trend.
        ''' </summary>
        ''' <returns>An Enums.VendorPerformanceTrend value indicating the Vendor's performance trend.</returns>
        Public Function GetTrend() As Enums.VendorPerformanceTrend
            ' A single point has no slope (the denominator would be zero), so fewer than two
            ' scores always report no change.
            If Me.mPoints.Count < 2 Then
                Return Enums.VendorPerformanceTrend.NoChange
            End If

            Dim theta As Decimal = Me.CalculateGradient
            ' The thresholds are in percentage points per unit of month ID, because Y was scaled
            ' by 100 in AddScore. A slope of exactly 10 or −10 counts as no change.
            If theta > 10 Then
                Return Enums.VendorPerformanceTrend.Upwards
            Else
                If theta < -10 Then
                    Return Enums.VendorPerformanceTrend.Downwards
                Else
                    Return Enums.VendorPerformanceTrend.NoChange
                End If
            End If
        End Function

        ''' <summary>
        ''' Calculates the gradient (theta) of a straight line rendered from a set of points.
        ''' </summary>
        ''' <returns>The calculated gradient as a Decimal.</returns>
        Private Function CalculateGradient() As Decimal
            Dim sumXY As Decimal = Me.GetSumXY
            Dim sumX As Decimal = Me.GetSumX
            Dim sumY As Decimal = Me.GetSumY
            Dim sumXSquared As Decimal = Me.GetSumXSquared
            Dim n As Decimal = CDec(Me.mPoints.Count)
            Dim denom As Decimal
            Dim numerator As Decimal

            numerator = (sumXY - ((sumX * sumY) / n))
            denom = (sumXSquared - ((sumX * sumX) / n))

            ' Ordinary least-squares slope: (ΣXY − ΣXΣY/n) / (ΣX² − (ΣX)²/n). For points (1,50),
            ' (2,70), (3,90): ΣX 6, ΣY 210, ΣXY 460, ΣX² 14, n 3, so numerator 460 − 420 = 40,
            ' denominator 14 − 12 = 2, slope 20. The denominator is zero when every point has the
            ' same month ID, and Decimal division by zero throws DivideByZeroException.
            Return numerator / denom
        End Function

        ''' <summary>
        ''' Gets the sum of all the two related variables (x and y).
        ''' </summary>
        ''' <returns>The sum of all related variables as a Decimal.</returns>
        Private Function GetSumXY() As Decimal
            Dim r As Decimal = 0.0

            For Each p As Point In Me.mPoints
                ' X and Y are Integers, so the product is formed in Integer arithmetic before it
                ' is added to the Decimal total.
                r += (p.X * p.Y)
            Next

            Return r
        End Function

        ''' <summary>
        ''' Gets the sum of all the variables labelled X.
        ''' </summary>
        ''' <returns>The sum of all X variables as a Decimal.</returns>
        Private Function GetSumX() As Decimal
            Dim r As Decimal = 0.0

            For Each p As Point In Me.mPoints
                r += p.X
            Next

            Return r
        End Function

        ''' <summary>
        ''' Gets the sum of all the variables labelled Y.
        ''' </summary>
        ''' <returns>The sum of all Y variables as a Decimal.</returns>
        Private Function GetSumY() As Decimal
            Dim r As Decimal = 0.0

            For Each p As Point In Me.mPoints
                r += p.Y
            Next

            Return r
        End Function

        ''' <summary>
        ''' Gets the sum of the squares of all the X variables.
        ''' </summary>
        ''' <returns>The sum of the squares of all X variables as a Decimal.</returns>
        Private Function GetSumXSquared() As Decimal
            Dim r As Decimal = 0.0

            For Each p As Point In Me.mPoints
                r += (p.X * p.X)
            Next

            Return r
        End Function

    End Class

End Namespace
