Imports System.Collections.Specialized
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Text
Imports EasyServiceBusiness.UserData
Imports EasyServiceBusiness.VendorData

''' <summary>
''' Placing the class in the "Db" xUnit collection keeps its tests from running in parallel with
''' other classes of that collection. Every test writes rows with unique names into the shared
''' database, so tests never depend on each other's data.
''' </summary>
<Collection("Db")>
Public Class UserVendorTests
    ''' <summary>
    ''' The company ID used for vendor rows, job types, vendor coverage and prices. It matches the
    ''' 66 written into TestJobs' reference rows, so the allocation test's job and these vendors
    ''' meet under one company.
    ''' </summary>
    Private Const Company As Integer = 66

    ''' <summary>
    ''' The fixture is requested only so xUnit creates it before the tests run. The tests reach the
    ''' database through DbFixture's Shared helpers, so nothing is stored here.
    ''' </summary>
    Public Sub New(fx As DbFixture)
    End Sub

    ''' <summary>
    ''' Eight hex characters of a new GUID. They are appended to logins, names and codes so rows
    ''' from earlier runs never collide, and so lookups by name find only this test's rows.
    ''' </summary>
    Private Shared Function Uniq() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>
    ''' Gives the SHA-1 of the UTF-8 bytes as 40 hex characters. ToHexString returns upper case, so
    ''' the result is lowered to match the stored legacy form.
    ''' </summary>
    Private Shared Function Sha1Hex(s As String) As String
        Return Convert.ToHexString(SHA1.HashData(Encoding.UTF8.GetBytes(s))).ToLowerInvariant()
    End Function

    ''' <summary>A user with a salted SHA-256 password (or a legacy SHA-1 one when salt is "").</summary>
    Private Shared Function MakeUser(login As String, password As String, Optional salt As String = "s@lt",
                                     Optional vendorID As Object = Nothing, Optional ebID As Object = Nothing,
                                     Optional email As String = "user@example.com", Optional mobile As String = "0400 000 001") As Integer
        ' An empty salt stores an unsalted SHA-1 hex password, which is the legacy form that
        ' ValidateLogin upgrades. Any other salt stores AdminUser.HashPassword's salted form.
        Dim hash = If(salt = "", Sha1Hex(password), AdminUser.HashPassword(password, salt))
        ' The login goes into the UserID column, and the last name "Smith" plus the login makes
        ' display names unique, such as "Fred Smithvcu1a2b3c4d". ClientCompanyID is NULL, so
        ' logins report ClientID "0". HourlyRate 85.5 is what GetEmployeeHourlyRate is expected to
        ' return.
        Return DbFixture.Insert("INSERT INTO DALDEFENUsers (UserID, Password, Salt, FirstName, LastName, Phone, Mobile, Email, VendorID, ClientCompanyID, EasyBuildUserID, HourlyRate) " &
                                "VALUES (@p0, @p1, @p2, 'Fred', @p3, '03 9000 0000', @p4, @p5, @p6, NULL, @p7, 85.5)",
                                login, hash, salt, "Smith" & login, mobile, email, vendorID, ebID)
    End Function

    ''' <summary>
    ''' Makes a vendor company with one contact and, unless available is Nothing, a DALDEFENVendor
    ''' row under Company. That row holds default prices 100/150/200 and hourly rates 60/90/120 for
    ''' in hours, out of hours and public holidays. The price test falls back to these defaults.
    ''' </summary>
    Private Shared Function MakeVendor(name As String, Optional bypassOHS As Boolean = True, Optional status As Integer = 1,
                                       Optional available As Object = True, Optional afterHrs As String = "1300 111 222") As Integer
        ' Status 1 is the open vendor the searches return, and status 0 is filtered out as closed.
        ' BypassOHSCheck defaults to True, so vendors pass the OHS check without certificates.
        Dim id = DbFixture.Insert("INSERT INTO AttachVendorCompany (Name, Status, BypassOHSCheck) VALUES (@p0, @p1, @p2)", name, status, bypassOHS)
        ' Tests read these values back. Phone is expected as VendorPhone and Mobile as
        ' Vendor.Mobile. The after-hours number is expected in BuildContactString's "(1300 111
        ' 222)", and passing Nothing leaves just the name.
        DbFixture.Exec("INSERT INTO AttachVendorContact (VendorID, ContactName, Phone, PhoneAfterHrs, Mobile) VALUES (@p0, 'Boss', '03 1111 2222', @p1, '0411 222 333')", id, afterHrs)
        ' Passing Nothing skips the row entirely. Availability tests use this to make
        ' SaveVendorAvailable insert the row, and the price test uses it to get a 0 price with no
        ' defaults.
        If available IsNot Nothing Then
            DbFixture.Exec("INSERT INTO DALDEFENVendor (VendorID, CompanyID, IsAvailable, DefaultInHoursPrice, DefaultOutHoursPrice, DefaultPublicHolidayPrice, DefaultInHoursHourlyRate, DefaultOutHoursHourlyRate, DefaultPublicHolidayHourlyRate) " &
                           "VALUES (@p0, @p1, @p2, 100, 150, 200, 60, 90, 120)", id, Company, available)
        End If
        Return id
    End Function

    ''' <summary>The ID of the suburb-priority menu row of that level, made when missing.</summary>
    Private Shared Function PriorityRow(level As Integer) As Integer
        ' Priority levels are shared menu rows, so one is inserted only when no row has that
        ' level. Repeated runs and other tests then reuse it rather than adding duplicates.
        DbFixture.Exec("INSERT INTO MenuDALDEFENVendorSuburbPriority (Priority, Name) SELECT @p0, @p1 WHERE NOT EXISTS (SELECT 1 FROM MenuDALDEFENVendorSuburbPriority WHERE Priority = @p0)", level, "Priority " & level)
        ' Vendor suburb rows store this menu row ID as PriorityID, not the level number.
        Return CInt(DbFixture.Scalar("SELECT ID FROM MenuDALDEFENVendorSuburbPriority WHERE Priority = @p0", level))
    End Function

    ''' <summary>
    ''' A vendor needs both rows under the same company to count for a suburb and job type: the job
    ''' type it does, and the suburb at a priority. The vendor lists for a suburb and the allocation
    ''' list are built from these rows.
    ''' </summary>
    Private Shared Sub Cover(vendorID As Integer, suburbID As Integer, jobTypeID As Integer, priority As Integer)
        DbFixture.Exec("INSERT INTO DALDEFENVendorJobType (VendorID, JobTypeID, CompanyID) VALUES (@p0, @p1, @p2)", vendorID, jobTypeID, Company)
        DbFixture.Exec("INSERT INTO DALDEFENVendorSuburb (VendorID, SuburbID, PriorityID, CompanyID) VALUES (@p0, @p1, @p2, @p3)", vendorID, suburbID, PriorityRow(priority), Company)
    End Sub

    ''' <summary>
    ''' The suburb gets state 1 and no zone. The keyword search expects a vendor address in it to
    ''' report state "Victoria".
    ''' </summary>
    Private Shared Function MakeSuburb(name As String, Optional postCode As String = "3101") As Integer
        Return DbFixture.Insert("INSERT INTO AttachMenuCountryStateCitySuburb (Name, PostCode, StateID) VALUES (@p0, @p1, 1)", name, postCode)
    End Function

    ''' <summary>
    ''' The code doubles as the description, and the type has no group.
    ''' </summary>
    Private Shared Function MakeJobType(code As String) As Integer
        Return DbFixture.Insert("INSERT INTO AttachMenuDALDEFENJobType (Code, Description, CompanyID) VALUES (@p0, @p0, @p1)", code, Company)
    End Function

    ''' <summary>
    ''' Reads one column from every row in table order, so assertions on the array also check the
    ''' order the query returned.
    ''' </summary>
    Private Shared Function Col(Of T)(dt As DataTable, name As String) As T()
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) CType(r(name), T)).ToArray()
    End Function

    ''' <summary>
    ''' Wraps IDs in the key-list DataTable that Functions.BuildKeyList builds. JobTypeAdmin's
    ''' queries take this as a parameter.
    ''' </summary>
    Private Shared Function Keys(ParamArray ids() As Integer) As DataTable
        Return Functions.BuildKeyList(ids.ToList())
    End Function

    ' ==================== Users ====================

    <Fact>
    Public Sub LoginChecksSaltedAndLegacyPasswords()
        Dim login = "sal" & Uniq()
        Dim id = MakeUser(login, "Secret1!")
        Dim creds As NameValueCollection = Nothing
        ' The login is passed in upper case and still matches. creds is filled by reference with
        ' the session values checked below.
        Assert.True(LoginDetails.ValidateLogin(login.ToUpper(), "Secret1!", creds))
        Assert.Equal(id.ToString(), creds("UserID"))
        Assert.Equal(login, creds("UserName"))
        ' Terms is "False" until UpdateAcceptTerms runs, and ClientID "0" comes from the NULL
        ' ClientCompanyID.
        Assert.Equal("False", creds("Terms"))
        Assert.Equal("0", creds("ClientID"))
        Assert.Equal("5", creds("Rating"))
        ' A successful login stamps LastLoggedIn. The refusal test checks that a failed one leaves
        ' it NULL.
        Assert.NotNull(DbFixture.Scalar("SELECT LastLoggedIn FROM DALDEFENUsers WHERE ID = @p0", id))

        ' Legacy SHA-1 account: accepted once, then re-hashed with a new salt.
        Dim old = "leg" & Uniq()
        Dim oldID = MakeUser(old, "pass", salt:="")
        Assert.True(LoginDetails.ValidateLogin(old, "pass", creds))
        ' After the first successful legacy login the salt is no longer empty.
        Dim salt = CStr(DbFixture.Scalar("SELECT Salt FROM DALDEFENUsers WHERE ID = @p0", oldID))
        Assert.False(String.IsNullOrEmpty(salt))
        ' The stored password now equals the salted hash of the same password with the new salt,
        ' so the SHA-1 form is gone.
        Assert.Equal(AdminUser.HashPassword("pass", salt), CStr(DbFixture.Scalar("SELECT Password FROM DALDEFENUsers WHERE ID = @p0", oldID)))
        ' The second login goes through the salted path. Its Rating of "1" differs from the "5"
        ' the first account got.
        Assert.True(LoginDetails.ValidateLogin(old, "pass", creds))
        Assert.Equal("1", creds("Rating"))
    End Sub

    <Fact>
    Public Sub LoginRefusesWrongPasswordUnknownAndInactiveUsers()
        Dim login = "bad" & Uniq()
        Dim id = MakeUser(login, "Right1")
        Dim creds As NameValueCollection = Nothing
        ' The password check is case-sensitive: "right1" fails against "Right1", and the failure
        ' leaves LastLoggedIn NULL.
        Assert.False(LoginDetails.ValidateLogin(login, "right1", creds))
        Assert.Null(DbFixture.Scalar("SELECT LastLoggedIn FROM DALDEFENUsers WHERE ID = @p0", id))
        Assert.False(LoginDetails.ValidateLogin("nobody" & Uniq(), "Right1", creds))
        ' creds is non-Nothing here but empty, so a failed lookup hands back a collection with no
        ' values.
        Assert.Equal(0, creds.Count)
        Dim legacy = "lbad" & Uniq()
        Dim legacyID = MakeUser(legacy, "pass", salt:="")
        ' A wrong password on a legacy account leaves the salt empty, so the upgrade happens only
        ' after a match.
        Assert.False(LoginDetails.ValidateLogin(legacy, "Pass", creds))
        Assert.Equal("", CStr(DbFixture.Scalar("SELECT Salt FROM DALDEFENUsers WHERE ID = @p0", legacyID)))
        ' Status 0 makes a correct password fail as well.
        DbFixture.Exec("UPDATE DALDEFENUsers SET Status = 0 WHERE ID = @p0", id)
        Assert.False(LoginDetails.ValidateLogin(login, "Right1", creds))
    End Sub

    <Fact>
    Public Sub ForgottenPasswordTokenRoundTrip()
        Dim login = "fgt" & Uniq()
        Dim id = MakeUser(login, "x")
        Dim userID = 0, exists = False, emailOk = False
        ' GetValidUser returns the user and sets its ID, whether it exists and whether its email
        ' is usable, all through ByRef arguments.
        Dim u = LoginDetails.GetValidUser(login, userID, exists, emailOk)
        Assert.Equal(id, userID)
        Assert.True(exists)
        Assert.True(emailOk)
        Assert.Equal("user@example.com", u.Email)

        ' The page name after the last slash of the given login address is replaced by
        ' Admin/ForgottenPassword.aspx. A token of 64 lowercase hex characters is then appended as
        ' the query.
        Dim link = LoginDetails.GenerateResetPasswordLink(id, "https://host/app/Login.aspx")
        Assert.Matches("^https://host/app/Admin/ForgottenPassword\.aspx\?token=[0-9a-f]{64}$", link)
        ' Adding 6 skips the characters of "token=".
        Dim token = link.Substring(link.IndexOf("token=") + 6)
        Dim found = 0, expiry As Date
        Assert.True(LoginDetails.GetUserIDFromToken(token, found, expiry))
        Assert.Equal(id, found)
        ' The window of 23 to 25 hours accepts an expiry of about one day after issue without
        ' depending on the exact clock.
        Assert.InRange(expiry, Date.Now.AddHours(23), Date.Now.AddHours(25))

        ' Saving an empty token with no expiry clears the reset. The old token then no longer
        ' resolves, and the expiry column becomes NULL.
        LoginDetails.SaveForgotPasswordToken(id, "", Nothing)
        Assert.False(LoginDetails.GetUserIDFromToken(token, found, expiry))
        Assert.Null(DbFixture.Scalar("SELECT ForgotTokenExpiry FROM DALDEFENUsers WHERE ID = @p0", id))
    End Sub

    <Fact>
    Public Sub ForgottenPasswordUnknownUserAndBadEmail()
        ' The outputs start from non-default values to show that an unknown login overwrites all
        ' three: 0, False, False.
        Dim userID = 5, exists = True, emailOk = True
        LoginDetails.GetValidUser("ghost" & Uniq(), userID, exists, emailOk)
        Assert.Equal(0, userID)
        Assert.False(exists)
        Assert.False(emailOk)
        Dim login = "nomail" & Uniq()
        ' A user whose email is not a valid address still exists but is reported as having no
        ' usable email.
        MakeUser(login, "x", email:="not an email")
        LoginDetails.GetValidUser(login, userID, exists, emailOk)
        Assert.True(exists)
        Assert.False(emailOk)
        Dim found = 0, expiry As Date
        ' A well-formed 64-character token that was never issued is rejected.
        Assert.False(LoginDetails.GetUserIDFromToken(New String("a"c, 64), found, expiry))
    End Sub

    <Fact>
    Public Sub AcceptTermsSetsTheFlag()
        Dim login = "trm" & Uniq()
        Dim id = MakeUser(login, "pw12")
        ' The flag shows up as Terms "True" on the next login.
        LoginDetails.UpdateAcceptTerms(id)
        Dim creds As NameValueCollection = Nothing
        Assert.True(LoginDetails.ValidateLogin(login, "pw12", creds))
        Assert.Equal("True", creds("Terms"))
    End Sub

    <Fact>
    Public Sub PermissionsSaveWithAuditTrail()
        ' This user's ID is expected as ChangedByID on every audit row written below.
        Dim admin = MakeUser("adm" & Uniq(), "x")
        Dim id = MakeUser("prm" & Uniq(), "x")
        ' The list has one entry per UserPermissions value even for a user with none. Entries the
        ' user lacks carry UserID 0.
        Dim all = UserAdminPermissions.GetAllUserPermissions(id)
        Assert.Equal([Enum].GetValues(GetType(Enums.UserPermissions)).Length, all.Count)
        Assert.All(all, Sub(p) Assert.Equal(0, p.UserID))

        Dim add = Functions.BuildKeyList(New List(Of Integer) From {1, 3, 42})
        ' Save takes the keys to add, the keys to remove, the changing user and the target user,
        ' and returns "" on success. CreateKeyList supplies an empty list.
        Assert.Equal("", UserAdminPermissions.Save(add, Functions.CreateKeyList(), admin, id))
        Assert.Equal("", UserAdminPermissions.Save(Functions.CreateKeyList(), Functions.BuildKeyList(New List(Of Integer) From {3}), admin, id))
        all = UserAdminPermissions.GetAllUserPermissions(id)
        ' After adding 1, 3 and 42 and then removing 3, the user's entries are these two, in this
        ' order.
        Assert.Equal({Enums.UserPermissions.Access_Job_List_Screen, Enums.UserPermissions.Access_User_Admin},
                     all.Where(Function(p) p.UserID = id).Select(Function(p) p.PermissionID).ToArray())
        Dim userAdmin = all.Single(Function(p) p.PermissionID = Enums.UserPermissions.Access_User_Admin)
        ' Each entry carries its header group. Here Access_User_Admin sits under Administration.
        Assert.Equal(Enums.UserPermissionHeaders.Administration, userAdmin.GroupID)

        Dim hist = UserAdminPermissions.GetAuditHistory(id, "PermissionDetailID", "DESC")
        ' Four rows: the three additions plus the one removal.
        Assert.Equal(4, hist.Rows.Count)
        ' The rows are read through DefaultView.ToTable, where the requested descending sort on
        ' PermissionDetailID is applied.
        Dim sorted = hist.DefaultView.ToTable()
        ' 3 appears twice because it was added and later removed.
        Assert.Equal({42, 3, 3, 1}, Col(Of Integer)(sorted, "PermissionDetailID"))
        ' Exactly one row has ActionID 2, matching the single removal among the four changes.
        Assert.Equal(1, hist.Select("ActionID = 2").Length)
        Assert.All(hist.Rows.Cast(Of DataRow), Sub(r) Assert.Equal(admin, CInt(r("ChangedByID"))))
    End Sub

    <Fact>
    Public Sub PermissionsSaveRollsBackOnError()
        Dim id = MakeUser("prb" & Uniq(), "x")
        Dim bad As New DataTable   ' no columns: the remove step fails after the add step ran
        Dim msg = UserAdminPermissions.Save(Functions.BuildKeyList(New List(Of Integer) From {7}), bad, id, id)
        ' The failure comes back as a message with this prefix rather than an exception. Because
        ' everything is rolled back, neither permission 7 nor its audit row remains.
        Assert.StartsWith("Internal error saving permissions : ", msg)
        Assert.Empty(UserAdminPermissions.GetUserPermissions(id))
        Assert.Equal(0, UserAdminPermissions.GetAuditHistory(id, "", "").Rows.Count)
    End Sub

    <Fact>
    Public Sub UserPermissionsByHeaderListAndSingle()
        Dim id = MakeUser("prc" & Uniq(), "x")
        ' The user grants the four permissions to itself in one save.
        UserAdminPermissions.Save(Functions.BuildKeyList(New List(Of Integer) From {1, 17, 41, 79}), Functions.CreateKeyList(), id, id)
        Dim mine = UserAdminPermissions.GetUserPermissions(id)
        Assert.Equal(4, mine.Count)
        ' HasPermission checks the list already loaded rather than querying again.
        Assert.True(ApplicationServices.Permission.HasPermission(mine, Enums.UserPermissions.Access_Job_Details_Screen))
        Assert.False(ApplicationServices.Permission.HasPermission(mine, Enums.UserPermissions.Search))
        ' Filtering by the JobDetails header leaves only the one granted permission in that group.
        Assert.Equal({Enums.UserPermissions.Access_Job_Details_Screen},
                     UserAdminPermissions.GetUserPermissions(id, Enums.UserPermissionHeaders.JobDetails).ToArray())
        ' Filtering by the main-menu key list leaves these three of the four granted permissions,
        ' in this order.
        Assert.Equal({Enums.UserPermissions.Access_Job_List_Screen, Enums.UserPermissions.Access_Admin_Dashboard, Enums.UserPermissions.Access_KPIDashboard},
                     UserAdminPermissions.GetUserPermissions(id, ApplicationServices.Permission.CreateMainMenuPermissionsKeyList()).ToArray())
        ' UserHasPermission looks up a single permission for a user ID.
        Assert.True(UserAdminPermissions.UserHasPermission(id, Enums.UserPermissions.Access_Admin_Dashboard))
        Assert.False(UserAdminPermissions.UserHasPermission(id, Enums.UserPermissions.Search))
    End Sub

    <Fact>
    Public Sub AdminUserLoadsAndServesLookups()
        Dim vendorID = MakeVendor("AU Vendor " & Uniq())
        Dim login = "adu" & Uniq()
        ' The user is linked to the vendor and has EasyBuild ID 4321. Both are read back below.
        Dim id = MakeUser(login, "old", vendorID:=vendorID, ebID:=4321)
        ' The constructor takes only the ID, and LoadUser fills the properties from the database.
        Dim u As New AdminUser(id)
        u.LoadUser()
        Assert.Equal(login, u.LoginName)
        Assert.Equal(vendorID, u.VendorID)

        Dim v = 0, c = 0
        ' Returns True and the vendor ID for a vendor-linked user. A user with no vendor and no
        ' client returns False.
        Assert.True(ApplicationServices.Permission.GetUserVendorClient(id, v, c))
        Assert.Equal(vendorID, v)
        Dim plain = MakeUser("pln" & Uniq(), "x")
        Assert.False(ApplicationServices.Permission.GetUserVendorClient(plain, v, c))
        Assert.True(ApplicationServices.Permission.CheckUserExists(id))
        Assert.False(ApplicationServices.Permission.CheckUserExists(-1))
        Assert.Equal(4321, ApplicationServices.Permission.GetEasyBuildUserID(id))
        ' A user with no EasyBuild account gives 0.
        Assert.Equal(0, ApplicationServices.Permission.GetEasyBuildUserID(plain))
        ' The rate is nullable: 85.5 from MakeUser, and Nothing once the column is NULL.
        Assert.Equal(85.5D, ApplicationServices.User.GetEmployeeHourlyRate(id).Value)
        DbFixture.Exec("UPDATE DALDEFENUsers SET HourlyRate = NULL WHERE ID = @p0", plain)
        Assert.Null(ApplicationServices.User.GetEmployeeHourlyRate(plain))
        Assert.Equal("user@example.com", ApplicationServices.User.GetEmailAddress(id))
        ' An unknown ID gives "" rather than Nothing.
        Assert.Equal("", ApplicationServices.User.GetEmailAddress(-1))

        ' The new password replaces the old hash, so the old password stops working.
        AdminUser.UpdateUserPassword("new", id)
        Dim creds As NameValueCollection = Nothing
        Assert.False(LoginDetails.ValidateLogin(login, "old", creds))
        Assert.True(LoginDetails.ValidateLogin(login, "new", creds))

        ' Availability is written inside the caller's transaction.
        Using cn As New SqlConnection(DatabaseCore.EasyServiceConn)
            cn.Open()
            Using tr = cn.BeginTransaction()
                ' This write is rolled back, so id keeps the IsAvailable value of True checked
                ' after the block.
                AdminUser.SaveUserAvailable(id, False, cn, tr)
                tr.Rollback()
            End Using
            Using tr = cn.BeginTransaction()
                ' This write is committed, so plain reads as unavailable afterwards.
                AdminUser.SaveUserAvailable(plain, False, cn, tr)
                tr.Commit()
            End Using
        End Using
        Assert.True(CBool(DbFixture.Scalar("SELECT IsAvailable FROM DALDEFENUsers WHERE ID = @p0", id)))
        Assert.False(CBool(DbFixture.Scalar("SELECT IsAvailable FROM DALDEFENUsers WHERE ID = @p0", plain)))
    End Sub

    <Fact>
    Public Sub PostCodeOfCityAndSuburb()
        ' The city row holds postcode 3000. GetPostCode picks the city or suburb table by contact
        ' type and returns "" for an unknown ID.
        Dim city = DbFixture.Insert("INSERT INTO AttachMenuCountryStateCity (Name, StateID, PostCode) VALUES (@p0, 1, '3000')", "City" & Uniq())
        Assert.Equal("3000", ContactAddress.GetPostCode(city, Enums.ContactType.City))
        Assert.Equal("3999", ContactAddress.GetPostCode(MakeSuburb("Sub" & Uniq(), "3999"), Enums.ContactType.Suburb))
        Assert.Equal("", ContactAddress.GetPostCode(-1, Enums.ContactType.Suburb))
    End Sub

    ' ==================== Vendors ====================

    <Fact>
    Public Sub VendorNameAndContactString()
        Dim name = "Acme " & Uniq()
        Dim v As New Vendor With {.ID = MakeVendor(name)}
        ' Load fills the name and the contact's mobile from the vendor's company and contact rows.
        v.Load()
        Assert.Equal(name, v.Name)
        Assert.Equal("0411 222 333", v.Mobile)
        ' The after-hours phone is appended in brackets. A vendor without one gives just its name.
        Assert.Equal(name & " (1300 111 222)", v.BuildContactString())
        Dim plain As New Vendor With {.ID = MakeVendor(name & "b", afterHrs:=Nothing)}
        plain.Load()
        Assert.Equal(name & "b", plain.BuildContactString())
        Assert.Equal(name, ApplicationServices.Vendor.GetName(v.ID))
    End Sub

    <Fact>
    Public Sub VendorKeywordSearch()
        Dim u = Uniq()
        Dim suburb = MakeSuburb("Kew" & u)
        ' Only the plumber gets an address, in suburb Kew plus the tag, with state 1.
        Dim plumber = MakeVendor("Zeb" & u & " Plumbing")
        DbFixture.Exec("INSERT INTO AttachVendorAddress (VendorID, AddressTypeID, SuburbID, StateID) VALUES (@p0, 1, @p1, 1)", plumber, suburb)
        MakeVendor("Zeb" & u & " Electrical", bypassOHS:=False)
        MakeVendor("Zeb" & u & " Closed", status:=0)
        MakeVendor("O'Neil" & u)

        ' The lower-case keyword matches "Zeb" names. The closed vendor (status 0) is left out,
        ' and the two open ones come back ordered by name.
        Dim dt = Vendor.GetVendorSearchList(Vendor.GetVendorGridSelect("zeb" & u), False)
        Assert.Equal({"Zeb" & u & " Electrical", "Zeb" & u & " Plumbing"}, Col(Of String)(dt, "Name"))
        ' Two keywords separated by two spaces must both match, one on the name and one on the
        ' suburb. Only the plumber has an address in Kew.
        Dim one = Vendor.GetVendorSearchList(Vendor.GetVendorGridSelect("zeb" & u & "  kew" & u), False).Rows.Cast(Of DataRow).Single()
        Assert.Equal(plumber, CInt(one("RecordID")))
        Assert.Equal("Kew" & u, CStr(one("Suburb")))
        ' The address's state 1 is reported as "Victoria".
        Assert.Equal("Victoria", CStr(one("State")))
        ' Excluding vendors that fail the OHS check drops the one with no bypass and no inducted employee.
        Assert.Equal(plumber, CInt(Vendor.GetVendorSearchList(Vendor.GetVendorGridSelect("zeb" & u), True).Rows.Cast(Of DataRow).Single()("RecordID")))
        ' A keyword containing an apostrophe still finds the vendor.
        Assert.Equal(1, Vendor.GetVendorSearchList(Vendor.GetVendorGridSelect("o'neil" & u), False).Rows.Count)
    End Sub

    <Fact>
    Public Sub VendorCertificatesAndInduction()
        Dim bypass = MakeVendor("Ohs" & Uniq())
        ' With bypass set and no certificates, the check passes.
        Assert.True(Allocation.CheckVendorCertsOHS(bypass, True))
        Dim strict = MakeVendor("Ohs" & Uniq(), bypassOHS:=False)
        ' Without bypass, no inducted employee and no certificate, the check fails.
        Assert.False(Allocation.CheckVendorCertsOHS(strict, False))
        DbFixture.Exec("INSERT INTO AttachVendorCompanyInductedEmployee (VendorID, Name, InductedDate) VALUES (@p0, 'Ann', '2024-01-01')", strict)
        DbFixture.Exec("INSERT INTO AttachVendorCertificate (VendorID, Name, ExpiryDate) VALUES (@p0, 'Public liability', @p1)", strict, Date.Today.AddMonths(6))
        ' One inducted employee plus an unexpired certificate makes the strict vendor pass.
        Assert.True(Allocation.CheckVendorCertsOHS(strict, False))
        DbFixture.Exec("INSERT INTO AttachVendorCertificate (VendorID, Name, ExpiryDate) VALUES (@p0, 'Work cover', @p1)", bypass, Date.Today.AddDays(-1))
        ' An expired certificate makes the bypass vendor fail even with bypass set.
        Assert.False(Allocation.CheckVendorCertsOHS(bypass, True))
    End Sub

    <Fact>
    Public Sub VendorsForSuburbAndJobTypeWithValidity()
        Dim u = Uniq()
        Dim suburb = MakeSuburb("Sub" & u), jt = MakeJobType("JT" & u)
        Dim good = MakeVendor("A" & u), away = MakeVendor("B" & u, available:=False), closed = MakeVendor("C" & u, status:=0)
        Dim noOhs = MakeVendor("D" & u, bypassOHS:=False), otherTrade = MakeVendor("E" & u)
        ' Four vendors cover the suburb for the job type at levels 1 to 4. The fifth covers it
        ' only for another job type.
        Cover(good, suburb, jt, 1) : Cover(away, suburb, jt, 2) : Cover(closed, suburb, jt, 3) : Cover(noOhs, suburb, jt, 4)
        Cover(otherTrade, suburb, MakeJobType("JX" & u), 1)
        Dim dt = Vendor.GetVendorsFromSuburbJobType(suburb, jt, Company)
        ' The fifth vendor is absent, and the rest come back in priority order.
        Assert.Equal({good, away, closed, noOhs}, Col(Of Integer)(dt, "VendorID"))
        ' Only the first is valid. The others fail on availability, status and OHS respectively.
        Assert.Equal({True, False, False, False}, Col(Of Boolean)(dt, "IsValid"))
    End Sub

    <Fact>
    Public Sub VendorAvailabilityWithNote()
        ' The vendor has no DALDEFENVendor row, so the first save has to create one.
        Dim vendorID = MakeVendor("Av" & Uniq(), available:=Nothing)
        ' The boss's EasyBuild ID 777 is what the note records as its author.
        Dim boss = MakeUser("avb" & Uniq(), "x", ebID:=777)
        Dim emp = MakeUser("ave" & Uniq(), "x", vendorID:=vendorID)
        ' SaveVendorAvailable reads each employee's new availability from these two columns.
        Dim staff As New DataTable
        staff.Columns.Add("employeeID", GetType(Integer))
        staff.Columns.Add("available", GetType(Boolean))
        staff.Rows.Add(emp, False)

        ' GetVendorAvailable reads company 29, so the availability is saved under 29.
        Assert.Equal("", Vendor.SaveVendorAvailable(vendorID, False, boss, staff, "Away on leave", 29))
        Assert.False(Vendor.GetVendorAvailable(vendorID))
        ' The employee's own IsAvailable follows the staff table.
        Assert.False(CBool(DbFixture.Scalar("SELECT IsAvailable FROM DALDEFENUsers WHERE ID = @p0", emp)))
        ' The note is stored with TypeID 1, and InsertedByID is the EasyBuild ID 777, not the
        ' user's row ID.
        Assert.Equal(777, CInt(DbFixture.Scalar("SELECT InsertedByID FROM AttachVendorNotes WHERE VendorID = @p0 AND Note = 'Away on leave' AND TypeID = 1", vendorID)))
        staff.Rows(0)("available") = True
        ' An empty note with a True availability also succeeds and restores both flags.
        Assert.Equal("", Vendor.SaveVendorAvailable(vendorID, True, boss, staff, "", 29))
        Assert.True(Vendor.GetVendorAvailable(vendorID))
        Assert.True(CBool(DbFixture.Scalar("SELECT IsAvailable FROM DALDEFENUsers WHERE ID = @p0", emp)))
    End Sub

    <Fact>
    Public Sub VendorAvailabilityNeedsEasyBuildAccountAndRollsBack()
        Dim vendorID = MakeVendor("Avx" & Uniq(), available:=Nothing)
        Dim clerk = MakeUser("avc" & Uniq(), "x")
        Dim staff As New DataTable
        staff.Columns.Add("employeeID", GetType(Integer))
        staff.Columns.Add("available", GetType(Boolean))
        Const NoAccount = "Error saving Vendor information : You must have an EasyBuild user account to perform this action."
        ' A user without an EasyBuild ID gets this message, and no vendor row is created.
        Assert.Equal(NoAccount, Vendor.SaveVendorAvailable(vendorID, True, clerk, staff, "", 29))
        Assert.Equal(0, CInt(DbFixture.Scalar("SELECT COUNT(*) FROM DALDEFENVendor WHERE VendorID = @p0", vendorID)))
        ' An existing row is updated first; the note then fails and the update is rolled back.
        DbFixture.Exec("INSERT INTO DALDEFENVendor (VendorID, CompanyID, IsAvailable) VALUES (@p0, 29, 1)", vendorID)
        Assert.Equal(NoAccount, Vendor.SaveVendorAvailable(vendorID, False, clerk, staff, "note", 29))
        ' The vendor still reads as available, so the update to False did not stay.
        Assert.True(Vendor.GetVendorAvailable(vendorID))
    End Sub

    <Fact>
    Public Sub VendorJobTypesAndSuburbPriorities()
        Dim u = Uniq()
        Dim user = MakeUser("vjs" & u, "x", ebID:=778)
        Dim suburb = MakeSuburb("Pri" & u), jt = MakeJobType("PJ" & u)
        Dim vendorID = MakeVendor("V" & u)
        ' Saving a job type for a user with EasyBuild ID 778 returns "".
        Assert.Equal("", Vendor.SaveNewJobType(vendorID, jt, user, Company))
        Assert.True(Vendor.HasJobType(vendorID, jt, Company))
        ' Job types are held per company, so the same vendor has none under company 67.
        Assert.False(Vendor.HasJobType(vendorID, jt, Company + 1))
        Assert.Equal({jt}, Col(Of Integer)(Vendor.GetJobTypeList(vendorID, Company), "ID"))

        ' Both levels must exist before asking for the next free priority.
        Dim levels = {PriorityRow(1), PriorityRow(2)}
        ' For a suburb nobody covers yet, the next free priority is the level 1 row.
        Dim p1 = Vendor.GetNextAvailableSuburbPriority(suburb, Company)
        Assert.Equal(levels(0), p1)
        ' The last argument receives conflicting vendor names and is not needed here.
        Assert.True(Vendor.CheckAddSuburb(vendorID, suburb, p1, Company, ""))
        Assert.Equal("", Vendor.SaveNewSuburb(vendorID, suburb, p1, user, Company))
        Assert.True(Vendor.HasSuburb(vendorID, suburb, Company))
        Assert.Equal(p1, Vendor.GetSuburbPriority(vendorID, suburb, Company))
        Dim p2 = Vendor.GetNextAvailableSuburbPriority(suburb, Company)
        ' Once this vendor takes level 1, the next free priority for the suburb becomes level 2.
        Assert.Equal(levels(1), p2)

        Dim rowID = CInt(DbFixture.Scalar("SELECT ID FROM DALDEFENVendorSuburb WHERE VendorID = @p0", vendorID))
        ' SaveSuburb changes the priority of an existing coverage row, found by its row ID.
        Assert.Equal("", Vendor.SaveSuburb(rowID, vendorID, suburb, p2))
        Assert.Equal(p2, Vendor.GetSuburbPriority(vendorID, suburb, Company))
        ' Deleting the suburb also writes the given note, which is stored under the user's
        ' EasyBuild ID 778.
        Assert.Equal("", Vendor.DeleteSuburb(rowID, user, vendorID, "Removed suburb Pri" & u))
        Assert.False(Vendor.HasSuburb(vendorID, suburb, Company))
        Assert.Equal(778, CInt(DbFixture.Scalar("SELECT InsertedByID FROM AttachVendorNotes WHERE VendorID = @p0", vendorID)))
    End Sub

    <Fact>
    Public Sub VendorSuburbConflictsAndNoEasyBuildAccount()
        Dim u = Uniq()
        Dim suburb = MakeSuburb("Con" & u), jt = MakeJobType("CJ" & u)
        Dim holder = MakeVendor("Holder" & u), rival = MakeVendor("Rival" & u), other = MakeVendor("Other" & u)
        ' The holder offers the job type and covers the suburb at level 1. The rival offers the
        ' same job type but no suburb.
        Cover(holder, suburb, jt, 1)
        DbFixture.Exec("INSERT INTO DALDEFENVendorJobType (VendorID, JobTypeID, CompanyID) VALUES (@p0, @p1, @p2)", rival, jt, Company)
        Dim holders = "x"
        ' The rival cannot take level 1 for this suburb because a vendor with the same job type
        ' holds it. The holders argument is overwritten with the holder's name.
        Assert.False(Vendor.CheckAddSuburb(rival, suburb, PriorityRow(1), Company, holders))
        Assert.Equal("Holder" & u, holders)
        ' Level 2 is free, and the holder's own level-1 slot does not conflict with itself.
        Assert.True(Vendor.CheckAddSuburb(rival, suburb, PriorityRow(2), Company, ""))
        Assert.True(Vendor.CheckAddSuburb(holder, suburb, PriorityRow(1), Company, ""))
        ' The other vendor covers the suburb at level 1 but offers no job types yet.
        DbFixture.Exec("INSERT INTO DALDEFENVendorSuburb (VendorID, SuburbID, PriorityID, CompanyID) VALUES (@p0, @p1, @p2, @p3)", other, suburb, PriorityRow(1), Company)
        Dim names = "x"
        ' Adding the holder's job type would clash at that suburb and level, so the holder's name
        ' is returned.
        Assert.False(Vendor.CheckAddJobType(other, jt, Company, names))
        Assert.Equal("Holder" & u, names)
        ' A job type nobody else has at that slot is allowed, and the names are reset to "".
        Assert.True(Vendor.CheckAddJobType(other, MakeJobType("CK" & u), Company, names))
        Assert.Equal("", names)

        ' JobTypeAdmin's view of the same rows.
        Dim types = AdminData.JobTypeAdmin.JobType.GetAllJobTypesByVendors(Keys(holder, rival), Company)
        ' Both vendors offer the same job type, and it is listed once.
        Assert.Equal({"CJ" & u}, Col(Of String)(types, "Code"))
        ' Level 1 conflicts for this job type at the suburb, and level 2 does not.
        Assert.True(AdminData.JobTypeAdmin.JobType.CheckConflictedPriority(suburb, PriorityRow(1), Keys(jt), Company))
        Assert.False(AdminData.JobTypeAdmin.JobType.CheckConflictedPriority(suburb, PriorityRow(2), Keys(jt), Company))

        Dim clerk = MakeUser("noeb" & u, "x")
        Const NoAccount = "You must have an EasyBuild user account to perform this action."
        ' Without an EasyBuild account these saves return the bare message. The delete returns it
        ' behind its own prefix.
        Assert.Equal(NoAccount, Vendor.SaveNewJobType(other, jt, clerk, Company))
        Assert.Equal(NoAccount, Vendor.SaveNewSuburb(rival, suburb, PriorityRow(2), clerk, Company))
        Dim rowID = CInt(DbFixture.Scalar("SELECT ID FROM DALDEFENVendorSuburb WHERE VendorID = @p0", holder))
        Assert.Equal("An error occurred deleting Vendor Suburb : " & NoAccount, Vendor.DeleteSuburb(rowID, clerk, holder, "gone"))
        ' Nothing changed: the holder keeps its suburb, and the other vendor gained no job type.
        Assert.True(Vendor.HasSuburb(holder, suburb, Company))
        Assert.False(Vendor.HasJobType(other, jt, Company))
    End Sub

    <Fact>
    Public Sub VendorPriceForClientElseDefault()
        Dim vendorID = MakeVendor("Pr" & Uniq())
        Dim client = DbFixture.Insert("INSERT INTO AttachClientCompany (Name) VALUES (@p0)", "Client" & Uniq())
        Dim otherClient = DbFixture.Insert("INSERT INTO AttachClientCompany (Name) VALUES (@p0)", "Client" & Uniq())
        DbFixture.Exec("INSERT INTO DALDEFENVendorClientPrice (VendorID, ClientID, InHoursPrice, OutHoursPrice, PublicHolidayPrice, InHoursHourlyRate, OutHoursHourlyRate, PublicHolidayHourlyRate) " &
                       "VALUES (@p0, @p1, 110, 160, 210, 65, 95, 125)", vendorID, client)
        ' A client price row overrides the vendor's defaults.
        Assert.Equal(110D, Vendor.GetVendorJobPrice(vendorID, client, Enums.PriceTypes.InHours))
        Assert.Equal(125D, Vendor.GetVendorHourlyRate(vendorID, client, Enums.PriceTypes.PublicHoliday))
        ' Another client falls back to the vendor defaults: 150 out of hours and 60 per hour in
        ' hours.
        Assert.Equal(150D, Vendor.GetVendorJobPrice(vendorID, otherClient, Enums.PriceTypes.OutHours))
        Assert.Equal(60D, Vendor.GetVendorHourlyRate(vendorID, otherClient, Enums.PriceTypes.InHours))
        Dim bare = MakeVendor("Pr" & Uniq(), available:=Nothing)
        ' With neither a client price nor a DALDEFENVendor row, the price is 0.
        Assert.Equal(0D, Vendor.GetVendorJobPrice(bare, client, Enums.PriceTypes.InHours))

        ' The wrappers work out the price type from the client's hours (8:00-17:00) and the date.
        DbFixture.Exec("INSERT INTO AttachClientCompanyInternalCompany (ClientCompanyID, CompanyID, StartTimeTicks, FinishTimeTicks) VALUES (@p0, 66, @p1, @p2)",
                       client, TimeSpan.FromHours(8).Ticks, TimeSpan.FromHours(17).Ticks)
        ' 3 March 2031 is a Monday. At 10:00 it falls inside the 8:00 to 17:00 hours, which gives
        ' the in-hours price of 110.
        Dim monday = New Date(2031, 3, 3, 10, 0, 0)
        Assert.Equal(110D, ApplicationServices.Vendor.GetVendorPrice(vendorID, client, monday, 1))
        ' Five days later is Saturday at 10:00, which gives the out-of-hours price of 160.
        Assert.Equal(160D, ApplicationServices.Vendor.GetVendorPrice(vendorID, client, monday.AddDays(5), 1))
        ' Monday at 19:00 is after 17:00, which gives the out-of-hours hourly rate of 95.
        Assert.Equal(95D, ApplicationServices.Vendor.GetVendorHourlyRate(vendorID, client, monday.AddHours(9), 1))
        ' The other client has no hours row, and the wrapper returns 0 even though vendor defaults
        ' exist.
        Assert.Equal(0D, ApplicationServices.Vendor.GetVendorPrice(vendorID, otherClient, monday, 1))
    End Sub

    <Fact>
    Public Sub VendorContactAndAssignedUser()
        Dim vendorID = MakeVendor("Vc" & Uniq())
        Dim contact As New VendorContact(vendorID)
        contact.Load()
        ' With no UserID on the contact row, Load fills only the vendor's phones and leaves
        ' UserIsLoaded False.
        Assert.False(contact.UserIsLoaded)
        Assert.Equal("03 1111 2222", contact.VendorPhone)
        Dim userID = MakeUser("vcu" & Uniq(), "x", vendorID:=vendorID)
        DbFixture.Exec("UPDATE AttachVendorContact SET UserID = @p0 WHERE VendorID = @p1", userID, vendorID)
        ' Loading again after the contact row gains a UserID also loads that user's name and
        ' email.
        contact.Load()
        Assert.True(contact.UserIsLoaded)
        Assert.Equal(userID, contact.UserID)
        Assert.Equal("1300 111 222", contact.VendorAfterHoursPhone)
        Assert.StartsWith("Fred Smithvcu", contact.UserName)
        Assert.Equal("user@example.com", contact.UserEmail)
    End Sub

    <Fact>
    Public Sub VendorEmployeeList()
        Dim vendorID = MakeVendor("Ve" & Uniq())
        Dim a = MakeUser("vea" & Uniq(), "x", vendorID:=vendorID)
        Dim b = MakeUser("veb" & Uniq(), "x", vendorID:=vendorID)
        Dim gone = MakeUser("vec" & Uniq(), "x", vendorID:=vendorID)
        ' An employee with Status 0 is left out of the list.
        DbFixture.Exec("UPDATE DALDEFENUsers SET Status = 0 WHERE ID = @p0", gone)
        Dim staff = New VendorUsers(vendorID).GetEmployeeList()
        ' Both sides are sorted because the list's order is not part of what is checked.
        Assert.Equal({a, b}.OrderBy(Function(x) x), staff.Select(Function(x) x.ID).OrderBy(Function(x) x))
        Assert.All(staff, Sub(x) Assert.Equal(vendorID, x.VendorID))
        ' An unknown vendor gives an empty list rather than Nothing.
        Assert.Empty(New VendorUsers(-1).GetEmployeeList())
    End Sub

    <Fact>
    Public Sub AllocationListForAJob()
        Dim r = TestJobs.Refs()
        Dim job = TestJobs.CreateJob()
        Dim u = Uniq()
        ' All three vendors cover the job's suburb and job type. Only the first is valid: one
        ' fails OHS and one is unavailable.
        Dim first = MakeVendor("Al1" & u), noOhs = MakeVendor("Al2" & u, bypassOHS:=False), away = MakeVendor("Al3" & u, available:=False)
        Cover(first, r.SuburbID, r.JobTypeID, 1) : Cover(noOhs, r.SuburbID, r.JobTypeID, 2) : Cover(away, r.SuburbID, r.JobTypeID, 3)
        Dim mob = MakeUser("al" & u, "x", vendorID:=first)
        ' The second employee has no mobile, so the list shows the office phone instead.
        Dim land = MakeUser("am" & u, "x", vendorID:=first, mobile:="")

        ' Received on day 14: under this machine's culture too, the time is read as that date.
        DbFixture.Exec("UPDATE DALDEFENJobView SET JRCVD_DateTime = '2026-12-14 09:00' WHERE ID = @p0", job.JobID)
        Dim ds As DataSet = Nothing
        ' The user is passed as text, together with the company the vendors were set up under.
        Dim alloc As New Allocation(job.JobID, CStr(r.UserID), Company)
        ' GetVendorList fills the DataSet by reference and returns "" on success. CreatedDT is
        ' read from the received time.
        Assert.Equal("", alloc.GetVendorList(ds))
        Assert.Equal(#12/14/2026 9:00 AM#, alloc.CreatedDT)
        ' Only valid vendors are listed, so the single row is the first vendor, shown with its
        ' after-hours phone.
        Dim v = ds.Tables("Vendors").Rows.Cast(Of DataRow).Single()
        Assert.Equal(first, CInt(v("ID")))
        Assert.Equal("Al1" & u & " (1300 111 222)", CStr(v("Vendor")))
        ' Employees hang off the vendor row through the VendorEmployees relation. Each is shown
        ' with the mobile, or the phone when the mobile is empty.
        Dim staff = v.GetChildRows("VendorEmployees").ToDictionary(Function(e) CInt(e("ID")), Function(e) CStr(e("Employee")))
        Assert.Equal("Fred Smithal" & u & " (0400 000 001)", staff(mob))
        Assert.Equal("Fred Smitham" & u & " (03 9000 0000)", staff(land))

        ds = New DataSet
        ' For a job that does not exist, the message starts with this prefix and the DataSet is
        ' set to Nothing.
        Assert.StartsWith("Allocate Contractor: ", New Allocation(-1, "", Company).GetVendorList(ds))
        Assert.Null(ds)
    End Sub

End Class
