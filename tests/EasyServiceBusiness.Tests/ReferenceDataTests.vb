Imports EasyServiceBusiness.AdminData

' Reference data: places, zones, ETA, job types and groups, public holidays, client companies.
' Every test makes its own state, company and code values so the shared database stays usable.
<Collection("Db")>
Public Class ReferenceDataTests
    ''' <summary>
    ''' Counter shared by Tag and NewKey; every call takes the next value through
    ''' Interlocked.Increment, so no two calls in one run get the same number.
    ''' </summary>
    Private Shared seq As Integer = 0

    ''' <summary>
    ''' The fixture is taken only so the Db collection's fixture is injected; the helpers reach the
    ''' database through DbFixture's shared members instead.
    ''' </summary>
    Public Sub New(fx As DbFixture)
    End Sub

    ' A unique short tag for codes and names.
    Private Shared Function Tag(prefix As String) As String
        ' The counter keeps tags distinct within a run, and six upper-cased hex characters of a
        ' fresh GUID keep them distinct across runs on the same database; for example, Tag("S")
        ' with seq at 4 gives "S5" followed by something like "3FA9C1".
        Return prefix & Threading.Interlocked.Increment(seq) & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper()
    End Function

    ' A unique number for company and client IDs that no other area uses.
    Private Shared Function NewKey() As Integer
        ' With seq moving to 3 this yields 700030 to 700039: the counter steps by 10 and the
        ' random digit stays under 10, so keys from one run never meet, while the digit varies
        ' them between runs.
        Return 700000 + Threading.Interlocked.Increment(seq) * 10 + New Random().Next(10)
    End Function

    Private Shared Function State() As Integer
        Return DbFixture.Insert("INSERT INTO AttachMenuCountryState (Name, Code) VALUES (@p0, @p0)", Tag("S"))
    End Function

    ''' <summary>
    ''' The zone is created under the given state, which is how the ETA matrix later groups zones by
    ''' state.
    ''' </summary>
    Private Shared Function Zone(name As String, stateID As Integer) As Integer
        Return DbFixture.Insert("INSERT INTO AttachMenuZone (Name, StateID) VALUES (@p0, @p1)", name, stateID)
    End Function

    ''' <summary>
    ''' zoneID is typed Object so callers can pass Nothing for a suburb without a zone, which is the
    ''' case the warning assertions rely on.
    ''' </summary>
    Private Shared Function Suburb(name As String, postcode As String, stateID As Integer, zoneID As Object) As Integer
        Return DbFixture.Insert("INSERT INTO AttachMenuCountryStateCitySuburb (Name, PostCode, StateID, ZoneID) VALUES (@p0, @p1, @p2, @p3)", name, postcode, stateID, zoneID)
    End Function

    ''' <summary>
    ''' Every helper group gets ListOrder 10, active status and InsertedByID 1; only the code and
    ''' company vary.
    ''' </summary>
    Private Shared Function Group(code As String, companyID As Integer) As Integer
        Return DbFixture.Insert("INSERT INTO AttachMenuJobTypeGroup (Code, ListOrder, Status, InsertedByID, CompanyID) VALUES (@p0, 10, 1, 1, @p1)", code, companyID)
    End Function

    ''' <summary>
    ''' The code doubles as the description, and groupID is Object so Nothing gives an ungrouped job
    ''' type; the defaults make an active job type with no material spend.
    ''' </summary>
    Private Shared Function JobType(code As String, companyID As Integer, groupID As Object, Optional status As Boolean = True, Optional materialSpend As Boolean = False) As Integer
        Return DbFixture.Insert("INSERT INTO AttachMenuDALDEFENJobType (Code, Description, Status, ListOrder, MaterialSpend, JobTypeGroupID, CompanyID) VALUES (@p0, @p0, @p1, 10, @p2, @p3, @p4)", code, status, materialSpend, groupID, companyID)
    End Function

    ''' <summary>
    ''' One ETA row, in minutes, for a zone and job type group pair.
    ''' </summary>
    Private Shared Sub Eta(zoneID As Integer, groupID As Integer, minutes As Integer)
        DbFixture.Exec("INSERT INTO DALDEFENZoneGroupETA (ZoneID, JobTypeGroupID, ETA) VALUES (@p0, @p1, @p2)", zoneID, groupID, minutes)
    End Sub

    ''' <summary>
    ''' The portal URL is built from the name, so ClientLookups can predict it exactly.
    ''' </summary>
    Private Shared Function Client(name As String) As Integer
        Return DbFixture.Insert("INSERT INTO AttachClientCompany (Name, ClientPortalURL) VALUES (@p0, @p1)", name, "https://" & name & ".example")
    End Function

    ''' <summary>
    ''' Links a client to a job type within a company; client-operates checks, job type resolution
    ''' and the client drop-downs all read these rows.
    ''' </summary>
    Private Shared Sub ClientJobType(clientID As Integer, companyID As Integer, jobTypeID As Integer)
        DbFixture.Exec("INSERT INTO AttachClientCompanyJobType (ClientCompanyID, CompanyID, JobTypeID) VALUES (@p0, @p1, @p2)", clientID, companyID, jobTypeID)
    End Sub

    <Fact>
    Public Sub EtaForSuburbAndJobType()
        ' company is only a NewKey number and no company row is inserted; it serves purely to
        ' scope the groups and job types.
        Dim company = NewKey(), st = State()
        Dim z = Zone(Tag("Z"), st)
        ' noZone gets Nothing for its zone and feeds the suburb warning below.
        Dim sub1 = Suburb(Tag("Sub"), "3000", st, z), noZone = Suburb(Tag("Sub"), "3001", st, Nothing)
        Dim g = Group(Tag("G"), company), code = Tag("JT")
        Dim jt = JobType(code, company, g)
        ' GetETA walks suburb to zone and job type to group, then reads this (zone, group) row, so
        ' the expected answer is 45.
        Eta(z, g, 45)

        ' Preset to -1 so the assertion proves the call writes minutes.
        Dim minutes As Integer = -1
        ' The code is passed in lower case yet resolves, so lookup by code ignores case within the
        ' company.
        Assert.Equal("", ApplicationServices.ETA.GetETA(sub1, code.ToLower(), company, minutes))
        Assert.Equal(45, minutes)
        minutes = -1
        ' The ID overload skips code resolution but reaches the same 45.
        Assert.Equal("", ApplicationServices.ETA.GetETA(sub1, jt, minutes))
        Assert.Equal(45, minutes)

        ' A suburb with no zone, a job type with no group, an unknown code, a pair with no ETA.
        Assert.StartsWith("Warning. This suburb is not assigned", ApplicationServices.ETA.GetETA(noZone, jt, minutes))
        ' A fresh job type created with Nothing for its group.
        Assert.StartsWith("Warning. This Job Type is not assigned", ApplicationServices.ETA.GetETA(sub1, JobType(Tag("JT"), company, Nothing), minutes))
        ' Preset to 7 to show that the failing code lookup leaves minutes untouched.
        minutes = 7
        Assert.Equal("Error. Could not resolve Job Type code.", ApplicationServices.ETA.GetETA(sub1, Tag("NONE"), company, minutes))
        Assert.Equal(7, minutes)
        ' A new group with no ETA row: the message carries neither a Warning nor an Error prefix.
        Assert.Equal("No ETA set for this Zone and Trade", ApplicationServices.ETA.GetETA(sub1, JobType(Tag("JT"), company, Group(Tag("G"), company)), minutes))
        ' Unlike the unresolved-code case, which kept 7, this path resets minutes to 0.
        Assert.Equal(0, minutes)
    End Sub

    <Fact>
    Public Sub PriceFollowsHoursHolidaysAndWeekends()
        ' st is a bare number and not a State() row; the holiday row below needs only a StateID
        ' value.
        Dim company = NewKey(), st = NewKey()
        Dim c = Client(Tag("Cl")), g = Group(Tag("G"), company), jt = JobType(Tag("JT"), company, g)
        ' Business hours 08:00 to 17:00 are stored as TimeSpan ticks on the client's link to
        ' company 66.
        DbFixture.Exec("INSERT INTO AttachClientCompanyInternalCompany (ClientCompanyID, CompanyID, StartTimeTicks, FinishTimeTicks) VALUES (@p0, 66, @p1, @p2)",
                       c, TimeSpan.FromHours(8).Ticks, TimeSpan.FromHours(17).Ticks)
        ' Prices are keyed by client and job type group, so any job type in group g takes them:
        ' flat 100/150/200 and hourly 80/120/160 for in hours, out of hours and holidays.
        DbFixture.Exec("INSERT INTO AttachClientCompanyPrice (ClientCompanyID, CompanyID, JobTypeGroupID, InHoursPrice, OutHoursPrice, PublicHolidayPrice, " &
                       "InHoursHourlyRate, OutHoursHourlyRate, PublicHolidayHourlyRate) VALUES (@p0, 66, @p1, 100, 150, 200, 80, 120, 160)", c, g)
        ' The holiday falls on Tuesday 2030-06-04 and applies to state st only.
        DbFixture.Exec("INSERT INTO AttachPublicHoliday (HolidayDate, StateID, Name) VALUES ('2030-06-04', @p0, 'Test day')", st)

        ' Preset to -1 so the first assertion proves price is written.
        Dim price As Double = -1
        ' Monday 2030-06-03; the bounds are exclusive; Saturday; the Tuesday holiday.
        Assert.Equal("", ApplicationServices.Pricing.GetJobPrice(c, jt, #2030-06-03 10:00#, price, st))
        ' Monday 10:00 lies inside 08:00 to 17:00, so the in-hours price of 100 applies.
        Assert.Equal(100.0, price)
        ApplicationServices.Pricing.GetJobPrice(c, jt, #2030-06-03 18:00#, price, st)
        ' 18:00 is after the 17:00 finish, giving the out-of-hours price of 150.
        Assert.Equal(150.0, price)
        ApplicationServices.Pricing.GetJobPrice(c, jt, #2030-06-03 08:00#, price, st)
        ' 08:00 equals the start time exactly and still gets 150.
        Assert.Equal(150.0, price)
        ApplicationServices.Pricing.GetJobPrice(c, jt, #2030-06-08 10:00#, price, st)
        ' Saturday 10:00 falls within the clock hours but is still priced at 150, so the weekend
        ' check overrides the hours.
        Assert.Equal(150.0, price)
        ApplicationServices.Pricing.GetJobPrice(c, jt, #2030-06-04 10:00#, price, st)
        ' The holiday at 10:00 is inside hours yet gets 200, so the holiday check outranks the
        ' in-hours one.
        Assert.Equal(200.0, price)

        ' The hourly rate follows the same selection and returns Decimal: 80 in hours and 160 on
        ' the holiday.
        Assert.Equal(80D, ApplicationServices.Pricing.GetJobHourlyRate(c, jt, #2030-06-03 10:00#, st))
        Assert.Equal(160D, ApplicationServices.Pricing.GetJobHourlyRate(c, jt, #2030-06-04 10:00#, st))
        Dim markup As Double = -1
        ' With no markup set up for this client, the call succeeds and yields 0.
        Assert.Equal("", ApplicationServices.Pricing.GetJobMarkup(c, 100, markup))
        Assert.Equal(0.0, markup)

        ' A client with no hours, and a job type outside any priced group.
        Assert.Equal("No normal hours of business operation have been entered for this client",
                     ApplicationServices.Pricing.GetJobPrice(Client(Tag("Cl")), jt, #2030-06-03 10:00#, price, st))
        ' The failing call resets price to 0; it held 200 from the holiday check.
        Assert.Equal(0.0, price)
        ' A job type whose group has no price row returns an empty message but a price of 0, so
        ' the message alone does not reveal that no price was found.
        Assert.Equal("", ApplicationServices.Pricing.GetJobPrice(c, JobType(Tag("JT"), company, Group(Tag("G"), company)), #2030-06-03 10:00#, price, st))
        Assert.Equal(0.0, price)
        ' An ungrouped job type makes GetJobHourlyRate throw instead of returning 0.
        Assert.Throws(Of Exception)(Function() ApplicationServices.Pricing.GetJobHourlyRate(c, JobType(Tag("JT"), company, Nothing), #2030-06-03 10:00#, st))
    End Sub

    <Fact>
    Public Sub PublicHolidayByStateAndDate()
        ' other is a state key with no holidays at all.
        Dim st = NewKey(), other = NewKey()
        ' The second row is (@p1, @p0), that is today's date for st, so IsTodayPublicHoliday has a
        ' row to find.
        DbFixture.Exec("INSERT INTO AttachPublicHoliday (HolidayDate, StateID) VALUES ('2031-01-27', @p0), (@p1, @p0)", st, Date.Today.ToString("yyyy-MM-dd"))
        ' 23:30 on the holiday still counts, so only the date part is compared.
        Assert.True(ApplicationServices.PublicHoliday.IsDatePublicHoliday(#2031-01-27 23:30#, st))
        Assert.False(ApplicationServices.PublicHoliday.IsDatePublicHoliday(#2031-01-28#, st))
        ' The same date under another state is false, because holidays are held per state.
        Assert.False(ApplicationServices.PublicHoliday.IsDatePublicHoliday(#2031-01-27#, other))
        Assert.True(ApplicationServices.PublicHoliday.IsTodayPublicHoliday(st))
        Assert.False(ApplicationServices.PublicHoliday.IsTodayPublicHoliday(other))
    End Sub

    <Fact>
    Public Sub PlacesResolve()
        Dim st = State(), name = Tag("Sub")
        Dim z = Zone(Tag("Z"), st)
        ' s2 has a distinct name (suffix Z) and no zone; it feeds the zone warning below.
        Dim s1 = Suburb(name, "3100", st, z), s2 = Suburb(name & "Z", "3101", st, Nothing)
        ' A third suburb shares s1's name but has postcode 3999 and no ZoneID column set, so the
        ' name alone is ambiguous and the postcode has to pick s1.
        DbFixture.Exec("INSERT INTO AttachMenuCountryStateCitySuburb (Name, PostCode, StateID) VALUES (@p0, '3999', @p1)", name, st)

        Dim id As Integer = -1, stateID As Integer = 0
        ' The lower-cased name plus postcode 3100 resolves to s1 and also returns its state
        ' through the stateID argument.
        Assert.Equal("", ApplicationServices.Zone.GetSuburbID(name.ToLower(), id, "3100", stateID))
        Assert.Equal(s1, id)
        Assert.Equal(st, stateID)
        ' No suburb of that name has postcode 0000.
        Assert.Equal("Error. Could not resolve suburb.", ApplicationServices.Zone.GetSuburbID(name, id, "0000", stateID))
        ' id is reset to 0 on failure; it held s1 before.
        Assert.Equal(0, id)

        Dim zoneID As Integer = -1
        Assert.Equal("", ApplicationServices.Zone.GetZoneBySuburbID(s1, zoneID))
        Assert.Equal(z, zoneID)
        Assert.StartsWith("Warning", ApplicationServices.Zone.GetZoneBySuburbID(s2, zoneID))
        ' The no-zone warning also resets zoneID to 0.
        Assert.Equal(0, zoneID)
        Assert.Equal("3100", ApplicationServices.Zone.GetPostcodeAJAX(s1).Postcode)
        ' An unknown ID gives an object with an empty postcode rather than an error.
        Assert.Equal("", ApplicationServices.Zone.GetPostcodeAJAX(-5).Postcode)
        ' The zone list is read from its ID column, and the new zone must be among the rows.
        Assert.Contains(z, Zones.GetZoneIDList().Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ID"))))

        Dim code = Tag("St")
        Dim active = DbFixture.Insert("INSERT INTO AttachMenuStreetType (Code, Name, Status) VALUES (@p0, 'Street', 1)", code)
        ' The inactive row uses the fixed code 'OLD', so it may repeat across runs; it is only
        ' ever read back by ID.
        Dim inactive = DbFixture.Insert("INSERT INTO AttachMenuStreetType (Code, Name, Status) VALUES ('OLD', 'Old', 0)")
        Assert.Equal(code, ApplicationServices.Zone.GetStreetTypeCode(active))
        ' The inactive row exists, yet only a Status 1 street type returns its code.
        Assert.Equal("", ApplicationServices.Zone.GetStreetTypeCode(inactive))

        ' Drop-down lists: a blank item, then the state's suburbs by name, with or without postcodes.
        Dim withPc = Zones.GetSuburbsAJAX(st, True)
        Assert.Equal("", withPc.Message)
        ' Each text is the name and postcode joined by a space; the two suburbs sharing the name
        ' come before the one ending in Z.
        Assert.Equal({"", name & " 3100", name & " 3999", name & "Z 3101"}, withPc.Suburbs.Select(Function(i) i.Text))
        ' Item values are suburb IDs as strings; index 0 is the blank item.
        Assert.Equal(CStr(s1), withPc.Suburbs(1).Value)
        Dim plain = Zones.GetSuburbsAJAX(st, False)
        ' The count is still 4 with postcodes off, which includes the blank item.
        Assert.Equal(4, plain.Suburbs.Count)
        ' Without postcodes the text is the bare name.
        Assert.Equal(name, plain.Suburbs(1).Text)
    End Sub

    <Fact>
    Public Sub JobTypeLookupsAndResolution()
        Dim company = NewKey()
        Dim gCode = Tag("G"), g = Group(gCode, company)
        ' jt is active and flagged for material spend.
        Dim code = Tag("JT"), jt = JobType(code, company, g, materialSpend:=True)
        Dim inactive = Tag("JT")
        ' This job type is also flagged for material spend but is inactive; it is used to show
        ' that inactive job types are ignored.
        JobType(inactive, company, g, status:=False, materialSpend:=True)

        Dim id As Integer
        Assert.Equal("", ApplicationServices.JobType.GetJobTypeID(code, company, id))
        Assert.Equal(jt, id)
        ' The same code under another company does not resolve, so codes are scoped by company.
        Assert.StartsWith("Error", ApplicationServices.JobType.GetJobTypeID(code, company + 1, id))
        Dim groupID As Integer, groupCode As String = Nothing
        Assert.Equal("", ApplicationServices.JobType.GetGroupIDByJobtypeID(jt, groupID))
        Assert.Equal(g, groupID)
        Assert.Equal("", ApplicationServices.JobType.GetGroupByJobTypeID(jt, groupCode))
        Assert.Equal(gCode, groupCode)
        ' An ungrouped job type gives a Warning for its group code.
        Assert.StartsWith("Warning", ApplicationServices.JobType.GetGroupByJobTypeID(JobType(Tag("JT"), company, Nothing), groupCode))
        Assert.True(ApplicationServices.JobType.IsMaterialSpend(code, company))
        ' The flag is set on this job type, yet the result is False because the job type is
        ' inactive.
        Assert.False(ApplicationServices.JobType.IsMaterialSpend(inactive, company))

        ' Path 1: the group's code is itself a job type the client operates.
        Dim c = Client(Tag("Cl")), groupAsType = JobType(gCode, company, g)
        ' c operates only the job type named after g's code.
        ClientJobType(c, company, groupAsType)
        Dim newID As Integer, newCode As String = Nothing
        ' Resolving jt's code for c lands on the job type carrying its group's code, with that ID
        ' and code returned through the arguments.
        Assert.True(ApplicationServices.JobType.TryResolveJobType(c, code, company, newID, newCode))
        Assert.Equal(groupAsType, newID)
        Assert.Equal(gCode, newCode)
        ' A fresh client that operates no job types cannot be resolved.
        Assert.False(ApplicationServices.JobType.TryResolveJobType(Client(Tag("Cl")), code, company, newID, newCode))

        ' Path 2: no job type has the group's code; the client's one job type in that group is used.
        Dim g2 = Group(Tag("G"), company), old = Tag("JT"), mine = Tag("JT")
        ' old is in g2 but not linked to any client.
        JobType(old, company, g2)
        Dim mineID = JobType(mine, company, g2)
        ' mine is c's only job type in g2.
        ClientJobType(c, company, mineID)
        ' Resolving old for c falls through to c's single job type in the same group.
        Assert.True(ApplicationServices.JobType.TryResolveJobType(c, old, company, newID, newCode))
        Assert.Equal(mineID, newID)
        Assert.Equal(mine, newCode)
    End Sub

    <Fact>
    Public Sub ClientLookups()
        Dim company = NewKey(), name = Tag("Cl")
        Dim c = Client(name), other = Client(Tag("Cl"))
        Assert.Equal(name, ApplicationServices.ClientCompany.GetName(c))
        Assert.Equal("https://" & name & ".example", ApplicationServices.ClientCompany.GetClientPortalURL(c))

        ' The un-nominated contact is inserted first, so the nominated one is not simply the first
        ' row.
        DbFixture.Exec("INSERT INTO DALDEFENClientContact (ClientID, Name, NominatedZaldenix) VALUES (@p0, 'Not me', 0)", c)
        Dim contact = DbFixture.Insert("INSERT INTO DALDEFENClientContact (ClientID, Name, NominatedZaldenix) VALUES (@p0, 'Nominated', 1)", c)
        Assert.Equal(contact, ApplicationServices.ClientCompany.GetNominatedZaldenixClientContact(c))
        ' A client with no nominated contact gives 0.
        Assert.Equal(0, ApplicationServices.ClientCompany.GetNominatedZaldenixClientContact(other))

        ' g will hold one of c's job types and g2 two of them.
        Dim g = Group(Tag("G"), company), g2 = Group(Tag("G"), company)
        Dim a = JobType(Tag("JT"), company, g), b = JobType(Tag("JT"), company, g2), b2 = JobType(Tag("JT"), company, g2)
        ClientJobType(c, company, a)
        ClientJobType(c, company, b)
        ClientJobType(c, company, b2)
        Assert.True(ApplicationServices.ClientCompany.DoesClientOperateJobType(c, company, a))
        ' The link is scoped by company, so the same job type under company+1 is not operated.
        Assert.False(ApplicationServices.ClientCompany.DoesClientOperateJobType(c, company + 1, a))
        Assert.False(ApplicationServices.ClientCompany.DoesClientOperateJobType(other, company, a))
        Assert.Equal(a, ApplicationServices.ClientCompany.GetClientJobTypeByJobTypeGroup(c, company, g))
        ' With two of c's job types in g2 there is no single answer, and the call gives 0.
        Assert.Equal(0, ApplicationServices.ClientCompany.GetClientJobTypeByJobTypeGroup(c, company, g2))

        ' c is mapped as the emergency client to other as its scheduled client.
        DbFixture.Exec("INSERT INTO DALDEFENClientCompanyWorkTypeMap (EmergencyClientID, ScheduledClientID) VALUES (@p0, @p1)", c, other)
        Assert.Equal(other, ApplicationServices.ClientCompany.GetMappedScheduledWorksClient(c))
        ' other has no row as an emergency client and comes back as itself.
        Assert.Equal(other, ApplicationServices.ClientCompany.GetMappedScheduledWorksClient(other))
    End Sub

    ' The ETA matrix of one company over one state's zones.
    Private Shared Function Cell(pivot As DataTable, zone As String, code As String) As String
        ' Single throws if the zone name is absent or repeated; the cell is read from the column
        ' named after the group code.
        Return CStr(pivot.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("Zone")) = zone)(code))
    End Function

    <Fact>
    Public Sub EtaMatrixMaintenance()
        Dim company = NewKey(), st = State()
        Dim z1Name = Tag("Z"), z2Name = Tag("Z"), aCode = Tag("GA"), bCode = Tag("GB")
        Dim z1 = Zone(z1Name, st), z2 = Zone(z2Name, st)
        Dim ga = Group(aCode, company), gb = Group(bCode, company)

        ' The trade is named by group code, not ID; 30 minutes and user 1 are written for zone z1.
        Assert.Equal("", ETAAdmin.UpdateETA(z1, aCode, 30, 1, company))
        Dim pivot = ETAAdmin.GetETAData(True, company, st)
        ' Pivot mode gives three fixed columns followed by one column per group code of the
        ' company.
        Assert.Equal({"ID", "Zone", "State", aCode, bCode}, pivot.Columns.Cast(Of DataColumn).Select(Function(col) col.ColumnName))
        ' One row per zone of the state, whether or not it has any ETA.
        Assert.Equal(2, pivot.Rows.Count)
        Assert.Equal(CStr(z1), CStr(pivot.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("Zone")) = z1Name)("ID")))
        Assert.Equal("30", Cell(pivot, z1Name, aCode))
        ' Cells with no ETA row hold NullETAValue rather than DBNull.
        Assert.Equal(ETAAdmin.NullETAValue, Cell(pivot, z1Name, bCode))
        Assert.Equal(ETAAdmin.NullETAValue, Cell(pivot, z2Name, aCode))
        Dim raw = ETAAdmin.GetETAData(False, company, st)
        ' Raw mode gives long-form rows of ZoneID, Code and ETA; the IsDBNull guard allows rows
        ' with no ETA.
        Assert.Contains(raw.Rows.Cast(Of DataRow), Function(r) Not IsDBNull(r("ETA")) AndAlso CInt(r("ZoneID")) = z1 AndAlso CStr(r("Code")) = aCode AndAlso CInt(r("ETA")) = 30)

        ' A second UpdateETA updates the cell; an unknown trade writes nothing.
        Assert.Equal("", ETAAdmin.UpdateETA(z1, aCode, 35, 1, company))
        Dim minutes As Integer
        ' GetETAValue takes the group ID and zone ID rather than codes.
        Assert.Equal("", ETAAdmin.GetETAValue(ga, z1, minutes))
        Assert.Equal(35, minutes)
        ' A zone and trade with no ETA row: the message, and 0.
        Assert.Equal("No ETA set for this Zone and Trade", ETAAdmin.GetETAValue(gb, z1, minutes))
        Assert.Equal(0, minutes)
        ' An unknown trade code gives this error and writes nothing.
        Assert.Equal("Error. Could not resolve Trade column.", ETAAdmin.UpdateETA(z1, Tag("NONE"), 5, 1, company))

        ' UpdateAll sets every cell of the state, inserting the missing ones.
        Assert.Equal("", ETAAdmin.UpdateAll(60, 1, company, st))
        pivot = ETAAdmin.GetETAData(True, company, st)
        For Each zn In {z1Name, z2Name}
            For Each code In {aCode, bCode}
                ' Every cell reads 60, including z2 and bCode, which had no row before UpdateAll.
                Assert.Equal("60", Cell(pivot, zn, code))
            Next
        Next

        ' A new group gets the "EasyService ETA Critical" default in every zone, once.
        Dim def = CInt(DbFixture.Scalar("SELECT Number FROM Defaults WHERE Item = 'EasyService ETA Critical'"))
        Dim gc = Group(Tag("GC"), company)
        ' Called twice on purpose; the count check below shows the second call adds no rows.
        Assert.Equal("", ETAAdmin.InitialiseETANewGroup(gc, 1))
        Assert.Equal("", ETAAdmin.InitialiseETANewGroup(gc, 1))
        ' gc was created after UpdateAll, yet z2 now holds the default; InitialiseETANewGroup
        ' takes no company or state.
        Assert.Equal("", ETAAdmin.GetETAValue(gc, z2, minutes))
        Assert.Equal(def, minutes)
        Assert.Equal(1, CInt(DbFixture.Scalar("SELECT COUNT(*) FROM DALDEFENZoneGroupETA WHERE ZoneID = @p0 AND JobTypeGroupID = @p1", z2, gc)))
    End Sub

    <Fact>
    Public Sub JobTypeAndGroupAdmin()
        Dim company = NewKey()
        ' The user's EasyBuildUserID is 4321; the saved group later reports 4321 as InsertedByID,
        ' not this row's ID.
        Dim user = DbFixture.Insert("INSERT INTO DALDEFENUsers (UserID, EasyBuildUserID) VALUES (@p0, 4321)", Tag("u"))

        ' Groups: insert (ID from @NewID), duplicate code, no user, load, update.
        Dim grp As New JobTypeAdmin.JobTypeGroup() With {.CompanyID = company, .Code = Tag("G"), .ListOrder = 37, .Status = True, .UserID = user}
        Assert.Equal("", grp.Save())
        ' Save on a new group fills ID from the inserted row.
        Assert.True(grp.ID > 0)
        Dim dup As New JobTypeAdmin.JobTypeGroup() With {.CompanyID = company, .Code = grp.Code.ToLower(), .Status = True, .UserID = user}
        ' The lower-cased copy of the code still counts as a duplicate, so the check ignores case.
        Assert.Equal("Error. Duplicate job type group name", dup.Save())
        Dim noUser As New JobTypeAdmin.JobTypeGroup() With {.CompanyID = company, .Code = Tag("G"), .Status = True}
        ' UserID is left unset here, which Save rejects.
        Assert.Equal("Error. No User ID supplied.", noUser.Save())
        Dim loaded As New JobTypeAdmin.JobTypeGroup(grp.ID, company)
        Assert.Equal("", loaded.Load())
        Assert.Equal(grp.Code, loaded.Code)
        ' InsertedByID is the EasyBuild user ID of the UserID given at insert.
        Assert.Equal(4321, loaded.InsertedByID)
        loaded.Code = Tag("G")
        loaded.Status = False
        Assert.Equal("", loaded.Save())
        ' The second Save updates the existing row, keeping grp.ID.
        Assert.Equal(loaded.Code, CStr(DbFixture.Scalar("SELECT Code FROM AttachMenuJobTypeGroup WHERE ID = @p0", grp.ID)))
        Assert.Contains(JobTypeAdmin.GetJobTypeGroupData(company).Rows.Cast(Of DataRow), Function(r) CInt(r("ID")) = grp.ID)
        Dim active = Group(Tag("G"), company)
        ' grp is still listed even though its Status was saved as False; the blank item comes
        ' first.
        Assert.Equal({"", CStr(active), CStr(grp.ID)}, JobTypeAdmin.JobTypeGroup.GetGroupsForDDL(company).Select(Function(i) i.Value))
        ' With 37 as the highest group list order in the company, the next one offered is 40.
        Assert.Equal(40, JobTypeAdmin.GetNextListOrder(Enums.JobTypeAdminObject.Group, company))

        ' Job types: validate, save new (code upper-cased), load, save, grid, list order, drop-downs.
        Dim code = Tag("jt").ToLower()
        Dim jt As New JobTypeAdmin.JobType(code, company) With {.Desc = "Roof leak", .Status = True, .ListOrder = 37, .InsertedByID = user, .MaterialSpend = True, .GroupID = active}
        ' Valid before saving.
        Assert.True(jt.IsJobTypeValid())
        Assert.Equal("", jt.SaveNew())
        ' Invalid after saving, once the code already exists.
        Assert.False(jt.IsJobTypeValid())
        ' Lookup uses the upper-cased code, matching what SaveNew stored.
        Dim id = JobTypeAdmin.JobType.GetJobTypeID(code.ToUpper(), company)
        Dim byId As New JobTypeAdmin.JobType(id, company)
        Assert.Equal("", byId.LoadJobType())
        Assert.Equal(code.ToUpper(), byId.Code)
        Assert.Equal(active, byId.GroupID)
        Assert.True(byId.MaterialSpend)
        byId.Desc = "Roof leak (minor)"
        ' GroupID 0 is saved and read back as 0.
        byId.GroupID = 0
        Assert.Equal("", byId.Save())
        Dim again As New JobTypeAdmin.JobType(id, company)
        again.LoadJobType()
        Assert.Equal("Roof leak (minor)", again.Desc)
        Assert.Equal(0, again.GroupID)
        ' The job type list order 37 likewise leads to 40.
        Assert.Equal(40, JobTypeAdmin.GetNextListOrder(Enums.JobTypeAdminObject.JobType, company))

        ' The helper stores this code as given, with no upper-casing.
        JobType("AAA" & code, company, active)
        Dim admin As New JobTypeAdmin()
        admin.SetSorts("Code", "DESC")
        Dim grid = admin.GetJobTypeData(company)
        ' Sorting by Code descending puts the "JT…" code before "AAA…"; these two are the only job
        ' types of this company.
        Assert.Equal({code.ToUpper(), "AAA" & code}, grid.DefaultView.Cast(Of DataRowView).Select(Function(r) CStr(r("Code"))))

        Dim c = Client(Tag("Cl"))
        ClientJobType(c, company, id)
        ' Only job types linked to the client appear, after a blank item.
        Assert.Equal({"", code.ToUpper()}, JobTypeAdmin.JobType.GetJobTypesByClientForDDL(c, company).Select(Function(i) i.Text))
        ' The blank item plus the company's two job types.
        Assert.Equal(3, JobTypeAdmin.JobType.GetJobTypesForDDL(company).Count)
        ClientJobType(c, company, JobType(Tag("JT"), company, active))
        ' Only groups holding a job type the client operates are listed; jt's group is now 0, so
        ' only active appears.
        Assert.Equal({"", CStr(active)}, JobTypeAdmin.JobTypeGroup.GetGroupsForDDLByClient(c, company).Select(Function(i) i.Value))
    End Sub
End Class
