Imports System.Globalization
Imports EasyServiceBusiness.AdminData
Imports EasyServiceBusiness.KPIData

' Jobs that need no database: string/date helpers and in-memory rules.
Public Class FunctionsTests
    ' Runs body under the invariant culture (CDate, MonthName and "tt" follow the current culture).
    Private Shared Sub Invariant(body As Action)
        ' The caller's culture is kept here so that the Finally block can put it back.
        ' CurrentCulture belongs to the thread, so a body that threw would otherwise leave
        ' invariant formatting in place for later tests on that thread.
        Dim old = CultureInfo.CurrentCulture
        CultureInfo.CurrentCulture = CultureInfo.InvariantCulture
        Try
            body()
        Finally
            CultureInfo.CurrentCulture = old
        End Try
    End Sub

    ' One row per first index; column types follow the first row's values.
    Private Shared Function Table(cols As String, rows As Object(,)) As DataTable
        ' The table is built in memory with the same columns the rules read, so those rules can be
        ' tested without the database fixture.
        Dim dt As New DataTable
        Dim names = cols.Split(","c)
        For c = 0 To names.Length - 1
            ' Each column's type is taken from row 0. A Nothing in row 0, or an array with no
            ' rows, throws here, and later rows must hold values that the column can accept.
            dt.Columns.Add(names(c), rows(0, c).GetType())
        Next
        For r = 0 To rows.GetLength(0) - 1
            ' Row r is copied into a local that the lambda closes over. ToArray runs the Select at
            ' once, so each Rows.Add gets that row's values in column order.
            Dim row = r
            dt.Rows.Add(Enumerable.Range(0, names.Length).Select(Function(c) rows(row, c)).ToArray())
        Next
        Return dt
    End Function

    <Fact>
    Public Sub SafeStrQuotesAndNulls()
        ' A single quote is doubled and the whole value is wrapped in quotes, giving text that can
        ' be used as a SQL string literal.
        Assert.Equal("'O''Brien'", CStr(Functions.SafeStr("O'Brien")))
        ' By default both the empty string and Nothing become the unquoted word NULL, not a quoted
        ' empty literal.
        Assert.Equal("NULL", CStr(Functions.SafeStr("")))
        Assert.Equal("NULL", CStr(Functions.SafeStr(Nothing)))
        ' With False as the second argument, an empty string stays a quoted empty literal instead
        ' of turning into NULL.
        Assert.Equal("''", CStr(Functions.SafeStr("", False)))
    End Sub

    <Fact>
    Public Sub KeyListsHoldTheGivenIDs()
        ' Duplicates are kept and the input order is preserved, so three inputs give three rows:
        ' 5, 7, 5.
        Dim keys = Functions.BuildKeyList(New List(Of Integer) From {5, 7, 5})
        Assert.Equal(GetType(Integer), keys.Columns("ID").DataType)
        Assert.Equal({5, 7, 5}, keys.AsEnumerable().Select(Function(r) r.Field(Of Integer)("ID")).ToArray())
        ' GetChanges returning Nothing shows that the rows were accepted. The table therefore
        ' reads as unchanged instead of as three pending inserts.
        Assert.Null(keys.GetChanges())

        ' Nothing gives an empty table that still has its single ID column, so the shape is the
        ' same as for a filled list.
        Dim empty = Functions.BuildKeyList(Nothing)
        Assert.Equal(0, empty.Rows.Count)
        Assert.Equal(1, empty.Columns.Count)

        ' Each dictionary entry becomes one row, with the key in ID and the value in ForeignID.
        ' Like the plain key list, the rows are accepted afterwards.
        Dim pairs = Functions.BuildForeignKeyList(New Dictionary(Of Integer, Integer) From {{1, 10}, {2, 20}})
        Assert.Equal({"ID", "ForeignID"}, pairs.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal({"1:10", "2:20"}, pairs.AsEnumerable().Select(Function(r) r(0).ToString() & ":" & r(1).ToString()).ToArray())
        Assert.Null(pairs.GetChanges())
        Assert.Equal(0, Functions.BuildForeignKeyList(Nothing).Rows.Count)
        ' CreateForeignKeyList gives the empty shape on its own, and ForeignID is an Integer
        ' column just as ID is.
        Assert.Equal(GetType(Integer), Functions.CreateForeignKeyList().Columns("ForeignID").DataType)
    End Sub

    <Fact>
    Public Sub RatePasswordScoresLengthDigitsCaseAndSymbols()
        ' Eight characters with upper case, lower case and a digit rate Good. The same mix at
        ' three characters drops to ReallyAwful, so length counts as well as the character
        ' classes.
        Assert.Equal(Enums.PasswordStrength.Good, Functions.RatePassword("Abcdefg1"))
        Assert.Equal(Enums.PasswordStrength.ReallyAwful, Functions.RatePassword("Ab1"))
        Assert.Equal(Enums.PasswordStrength.Bad, Functions.RatePassword("abcd"))
        ' Adding one symbol to four lower-case letters lifts Bad to GettingThere. A hyphen counts
        ' as a symbol just as '!' does.
        Assert.Equal(Enums.PasswordStrength.GettingThere, Functions.RatePassword("abcd!"))
        Assert.Equal(Enums.PasswordStrength.GettingThere, Functions.RatePassword("abcd-"))
        ' Sixteen characters using all four classes reach the top grade.
        Assert.Equal(Enums.PasswordStrength.AsGoodAsItGets, Functions.RatePassword("Abcdefghijklmn1#"))
        ' Letters outside ASCII count as neither case.
        Assert.Equal(Enums.PasswordStrength.Bad, Functions.RatePassword("ÄéÖü"))
    End Sub

    <Fact>
    Public Sub IsEmailAddressAcceptsOnlyParsableAddresses()
        Assert.True(Functions.IsEmailAddress("jo.smith@example.com"))
        ' Text that cannot be parsed as an address gives False rather than an exception. Nothing
        ' is handled the same way.
        Assert.False(Functions.IsEmailAddress("jo.smith at example"))
        Assert.False(Functions.IsEmailAddress(Nothing))
    End Sub

    <Fact>
    Public Sub FormatTimespanGivesTimeOfDay()
        Invariant(Sub()
                      Assert.Equal("01:30", Functions.FormatTimespan(New TimeSpan(1, 30, 0), "HH:mm"))
                      ' 26 hours wraps past midnight and prints as 02:00. Only the part of the
                      ' span within one day is shown.
                      Assert.Equal("02:00", Functions.FormatTimespan(TimeSpan.FromHours(26), "HH:mm"))
                      ' A negative span has no time of day, so an ArgumentException or a subtype
                      ' of it is expected.
                      Assert.ThrowsAny(Of ArgumentException)(Sub() Functions.FormatTimespan(TimeSpan.FromMinutes(-1), "HH:mm"))
                  End Sub)
    End Sub

    <Fact>
    Public Sub GetStartOfWeekStepsBackToMonday()
        Dim wed As New DateTime(2024, 1, 3, 10, 15, 0)
        ' A Wednesday steps back two days to Monday and keeps its time of day of 10:15.
        Assert.Equal(New DateTime(2024, 1, 1, 10, 15, 0), Functions.GetStartOfWeek(wed))
        ' The Sunday at the end of the same week steps back six days. This shows that weeks run
        ' Monday to Sunday.
        Assert.Equal(New DateTime(2024, 1, 1), Functions.GetStartOfWeek(New DateTime(2024, 1, 7)))
    End Sub

    <Fact>
    Public Sub GetEasyBuildURLPicksTestOrLive()
        ' The test-mode result is checked against the format string itself, so its text is not
        ' pinned. The live form is pinned exactly.
        Assert.Equal(String.Format(Enums.EasyBuildTestURL, 42), Functions.GetEasyBuildURL(True, 42))
        Assert.Equal("http://easybuild.example/Job/JobDetails.aspx?ID=42", Functions.GetEasyBuildURL(False, 42))
    End Sub

    <Fact>
    Public Sub DateTimeFunctionsFormatOneMoment()
        Invariant(Sub()
                      ' One moment is fed to every formatter. Its 47 seconds never appear: outputs
                      ' that print seconds show 09:05:00.
                      Const s = "2024-03-05 09:05:47"
                      Assert.Equal("5 Mar 24", DateTimeFunctions.GetSmallDate(s))
                      Assert.Equal("5 March 2024", DateTimeFunctions.GetDate(s))
                      Assert.Equal("09:05:00", DateTimeFunctions.GetTime(s))
                      Assert.Equal("5 March 2024 09:05:00", DateTimeFunctions.GetDateTime(s))
                      ' The display form puts the day before the month, both with two digits, and
                      ' ends with an AM/PM marker.
                      Assert.Equal("05/03/2024 09:05 AM", DateTimeFunctions.GetDisplayDateTime(s))
                      Assert.Equal("5/Mar/2024 09:05 AM", DateTimeFunctions.GetCalendarDateTime(s))
                  End Sub)
    End Sub

    <Fact>
    Public Sub DateTimeFunctionsTwelveHourClockAndEmptyInput()
        Invariant(Sub()
                      ' The pinned outputs show midnight as 00, noon as 12 and 23 as 11 PM. Hours
                      ' above 12 are reduced by 12, while hour 0 is left as it is.
                      Assert.Equal("00:00 AM", DateTimeFunctions.GetCalendarTime("2024-03-05 00:00"))
                      Assert.Equal("12:30 PM", DateTimeFunctions.GetCalendarTime("2024-03-05 12:30"))
                      Assert.Equal("11:59 PM", DateTimeFunctions.GetCalendarTime("2024-03-05 23:59"))
                      ' Each formatter in this list returns an empty string for empty input
                      ' instead of trying to parse it.
                      For Each f In New Func(Of String, String)() {AddressOf DateTimeFunctions.GetSmallDate, AddressOf DateTimeFunctions.GetDate,
                              AddressOf DateTimeFunctions.GetDateTime, AddressOf DateTimeFunctions.GetTime, AddressOf DateTimeFunctions.GetDisplayDate,
                              AddressOf DateTimeFunctions.GetDisplayDateTime, AddressOf DateTimeFunctions.GetCalendarDateTime}
                          Assert.Equal("", f(""))
                      Next
                      ' GetCalendarDate has no such empty-input case and throws
                      ' InvalidCastException. Any formatter given unparsable text throws the same.
                      Assert.Throws(Of InvalidCastException)(Sub() DateTimeFunctions.GetCalendarDate(""))
                      Assert.Throws(Of InvalidCastException)(Sub() DateTimeFunctions.GetSmallDate("not a date"))
                  End Sub)
    End Sub

    <Fact>
    Public Sub TrendLineClassifiesTheSlope()
        Dim t As New TrendLine
        ' Scores of 50, 70 and 90 on a percent scale make a slope of +20 points per step, which is
        ' past the 10-point band, so the trend is Upwards.
        t.AddScore(1, 0.5D) : t.AddScore(2, 0.7D) : t.AddScore(3, 0.9D)
        Assert.Equal(Enums.VendorPerformanceTrend.Upwards, t.GetTrend())
    End Sub

    <Fact>
    Public Sub TrendLineThresholdsRoundingAndDegenerateInput()
        ' The array holds flat (x, score) pairs: even indices are x positions and odd indices are
        ' the scores.
        Dim trend = Function(pts As Decimal()) As Enums.VendorPerformanceTrend
                        Dim t As New TrendLine
                        For i = 0 To pts.Length - 1 Step 2
                            t.AddScore(CInt(pts(i)), pts(i + 1))
                        Next
                        Return t.GetTrend()
                    End Function
        ' No points and a single point both give NoChange rather than failing.
        Assert.Equal(Enums.VendorPerformanceTrend.NoChange, trend({}))
        Assert.Equal(Enums.VendorPerformanceTrend.NoChange, trend({1D, 0.9D}))
        ' A fall from 90 to 70 is -20 points per step, which is outside the band, so the trend is
        ' Downwards.
        Assert.Equal(Enums.VendorPerformanceTrend.Downwards, trend({1D, 0.9D, 2D, 0.7D}))
        ' A slope of exactly +/-10 points is no change; 11 is.
        Assert.Equal(Enums.VendorPerformanceTrend.NoChange, trend({1D, 0.5D, 2D, 0.6D}))
        Assert.Equal(Enums.VendorPerformanceTrend.NoChange, trend({1D, 0.6D, 2D, 0.5D}))
        ' 61 minus 50 is 11 points, which is just outside the band.
        Assert.Equal(Enums.VendorPerformanceTrend.Upwards, trend({1D, 0.5D, 2D, 0.61D}))
        ' 60.5 is stored as 60 (banker's rounding), so the slope stays 10.
        Assert.Equal(Enums.VendorPerformanceTrend.NoChange, trend({1D, 0.5D, 2D, 0.605D}))
        ' Two points at the same x make the slope's denominator zero, and the division throws.
        Assert.Throws(Of DivideByZeroException)(Sub() trend.Invoke({2D, 0.5D, 2D, 0.9D}))
    End Sub

    <Fact>
    Public Sub TimeSlotsFormatAndMustJoinUp()
        ' Slot times print on a 12-hour clock with no leading zero on the hour.
        Invariant(Sub() Assert.Equal("8:30 AM - 5:00 PM",
                      New TimeSlot(New TimeSpan(8, 30, 0), New TimeSpan(17, 0, 0), 1).GetFormattedTimeslot()))
        ' Slot times are held as TimeSpan tick counts, so h turns hours into ticks. For example,
        ' 10.25 is 10:15.
        Dim h = Function(hours As Double) TimeSpan.FromHours(hours).Ticks
        ' Each case lists its slots in start order, with the columns Status, StartTime and
        ' EndTime.
        Dim slots = Function(rows As Object(,)) Table("Status,StartTime,EndTime", rows)
        Dim gap = "Warning! There are gaps in your time slot definitions."
        Dim overlap = "Warning! Your time slot definitions overlap."
        ' An inactive slot is skipped, even when it does not join up.
        Assert.Equal("", TimeSlot.ValidateTimeslots(slots({{True, h(8), h(10)}, {False, h(9), h(11)}, {True, h(10), h(12)}})))
        ' The span from 10:00 to 10:15 is covered by no slot, so the result is the gap warning.
        Assert.Equal(gap, TimeSlot.ValidateTimeslots(slots({{True, h(8), h(10)}, {True, h(10.25), h(12)}})))
        ' The second slot starts at 9:45, before the first ends at 10:00, so the result is the
        ' overlap warning.
        Assert.Equal(overlap, TimeSlot.ValidateTimeslots(slots({{True, h(8), h(10)}, {True, h(9.75), h(12)}})))
        ' Stops at the first problem.
        Assert.Equal(overlap, TimeSlot.ValidateTimeslots(slots({{True, h(8), h(10)}, {True, h(9), h(11)}, {True, h(12), h(13)}})))
        ' The only slot after the active one is inactive, so there is nothing to join and no
        ' warning.
        Assert.Equal("", TimeSlot.ValidateTimeslots(slots({{True, h(8), h(10)}, {False, h(13), h(14)}})))
    End Sub

    <Fact>
    Public Sub PermissionsCheckAndMainMenuList()
        Dim perms As New List(Of Enums.UserPermissions) From {Enums.UserPermissions.Search, Enums.UserPermissions.Send_SMS}
        ' The check is whether the permission appears in the list: one listed value is found and
        ' one unlisted value is not.
        Assert.True(ApplicationServices.Permission.HasPermission(perms, Enums.UserPermissions.Send_SMS))
        Assert.False(ApplicationServices.Permission.HasPermission(perms, Enums.UserPermissions.Complete_Job))

        Dim menu = ApplicationServices.Permission.CreateMainMenuPermissionsKeyList()
        ' The main-menu key list holds exactly these seven IDs, in this order. Adding a menu
        ' permission means updating this array.
        Assert.Equal({1, 33, 39, 40, 41, 67, 79}, menu.AsEnumerable().Select(Function(r) r.Field(Of Integer)("ID")).ToArray())
    End Sub

    <Fact>
    Public Sub OverrideJobDataReplacesOnlyGivenValues()
        Dim job As New JobData.NewJobData With {.CallerFirstName = "Ann", .Suburb = "Hobart", .ETA = 30, .ClientID = 4,
            .CompanyID = 7, .ExcessAmount = 100D, .JobTypeID = 9}
        Dim vendor As New JobData.JobVendor(0) With {.UserID = 3, .VendorID = 8, .VendorName = "Acme"}
        ' Empty strings, zero numbers and a zero CompanyID leave the existing values alone. A
        ' non-empty Suburb and a non-zero ClientID replace them, and JobTypeID -1 clears the job
        ' type to 0.
        job.OverrideJobData(New JobData.NewJobData With {.CallerFirstName = "", .Suburb = "Perth", .ETA = 0, .ClientID = 5,
            .CompanyID = 0, .ExcessAmount = 0D, .JobTypeID = -1, .Vendor = vendor})
        Assert.Equal("Ann", job.CallerFirstName)
        Assert.Equal("Perth", job.Suburb)
        Assert.Equal(30, job.ETA)
        Assert.Equal(5, job.ClientID)
        Assert.Equal(7, job.CompanyID)
        Assert.Equal(100D, job.ExcessAmount)
        Assert.Equal(0, job.JobTypeID)
        ' The vendor is copied into a new object rather than shared, so the job does not hold the
        ' override's instance.
        Assert.NotSame(vendor, job.Vendor)
        Assert.Equal("3/8/Acme", $"{job.Vendor.UserID}/{job.Vendor.VendorID}/{job.Vendor.VendorName}")

        ' A fresh override carries the default CompanyID 66 and no vendor.
        job.OverrideJobData(New JobData.NewJobData With {.ETA = 45})
        Assert.Equal(45, job.ETA)
        ' 66 is non-zero, so it replaces 7, unlike the explicit 0 in the first override.
        Assert.Equal(66, job.CompanyID)
        ' An override with no vendor leaves the previously copied vendor in place.
        Assert.Equal("Acme", job.Vendor.VendorName)
    End Sub

    <Fact>
    Public Sub VendorKPIWeightsOfActiveKPIsMustTotalOne()
        Dim kpis = Function(rows As Object(,)) Table("Status,Weight", rows)
        Dim msg As String = "x"
        ' Only rows whose Status is True are summed. Four quarters make exactly 1, and the
        ' inactive 0.5 is ignored.
        Assert.True(VendorKPI.DetermineCorrectWeight(kpis({{True, 0.25D}, {True, 0.25D}, {True, 0.25D}, {True, 0.25D}, {False, 0.5D}}), msg))
        ' msg started as "x", so the empty value shows that success clears it rather than leaving
        ' it alone.
        Assert.Equal("", msg)
        ' 0.5 plus 0.4 is 0.9, which is short of 1. On the next call, 0.5 plus 0.6 is 1.1, which
        ' is over.
        Assert.False(VendorKPI.DetermineCorrectWeight(kpis({{True, 0.5D}, {True, 0.4D}}), msg))
        Assert.Contains("less than 100%", msg)
        Assert.False(VendorKPI.DetermineCorrectWeight(kpis({{True, 0.5D}, {True, 0.6D}}), msg))
        Assert.Contains("greater than 100%", msg)
    End Sub

    <Fact>
    Public Sub VendorKPIRatingsNeedThreeEnabled()
        ' Three of four rows are enabled, which meets the minimum. Disabled rows do not count.
        Assert.Equal("", VendorKPIRating.ValidateRatings(Table("Status", {{True}, {True}, {False}, {True}})))
        Assert.StartsWith("Warning. At least 3 vendor ratings", VendorKPIRating.ValidateRatings(Table("Status", {{True}, {True}, {False}})))
    End Sub

    <Fact>
    Public Sub MenuItemShowsOnListedPagesOnly()
        Dim item As New MainMenu.MenuItem
        ' With no pages listed, the item shows on every page.
        item.AddCommaDelimitedPages("")
        Assert.True(item.ShowOnThisPage("Anything"))
        ' Once pages are listed, only those match, and the comparison ignores case.
        item.AddCommaDelimitedPages("Home,JobList")
        Assert.True(item.ShowOnThisPage("joblist"))
        Assert.False(item.ShowOnThisPage("Admin"))
    End Sub
End Class
