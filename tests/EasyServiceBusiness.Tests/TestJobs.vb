Imports EasyServiceBusiness.JobData

''' <summary>
''' Shared helper for tests that need a job: TestJobs.CreateJob() makes one through
''' JobDetails.FactoryCreateJob from a filled NewJobData, on reference rows made once per run
''' (a client with hours, price 150 and a nominated contact, a suburb in a zone, a job type in a
''' group with a zone ETA of 45 minutes, a street type, and a user mapped to EasyBuild user 2001).
''' Every job gets a fresh Job_No; the reference rows are shared, so don't change them.
''' </summary>
Public Module TestJobs
    Public Class JobRefs
        Public ClientID, ClientContactID, GroupID, JobTypeID, ZoneID, SuburbID, StreetTypeID, UserID As Integer
        Public Const StateID As Integer = 2            ' NSW
        Public Const Price As Decimal = 150D
        Public Const ZoneETA As Integer = 45
        Public Const EasyBuildUserID As Integer = 2001
        Public JobTypeCode, GroupCode, SuburbName, UserName As String
    End Class

    Private ReadOnly gate As New Object
    Private mRefs As JobRefs

    ''' <summary>The shared reference rows (made on first use).</summary>
    Public Function Refs() As JobRefs
        SyncLock gate
            If mRefs Is Nothing Then
                Dim r As New JobRefs
                Dim tag = "TJ" & Guid.NewGuid.ToString("N").Substring(0, 8)
                r.ClientID = DbFixture.Insert("INSERT INTO AttachClientCompany (Name) VALUES (@p0)", "Client " & tag)
                ' Open all day, so every creation time is "in hours"; every price type costs the same.
                DbFixture.Exec("INSERT INTO AttachClientCompanyInternalCompany (ClientCompanyID, CompanyID, StartTimeTicks, FinishTimeTicks) VALUES (@p0, 66, 0, @p1)", r.ClientID, TimeSpan.FromHours(24).Ticks - 1)
                r.ClientContactID = DbFixture.Insert("INSERT INTO DALDEFENClientContact (ClientID, Name, NominatedZaldenix) VALUES (@p0, @p1, 1)", r.ClientID, "Contact " & tag)
                r.GroupCode = "G" & tag
                r.GroupID = DbFixture.Insert("INSERT INTO AttachMenuJobTypeGroup (Code, CompanyID) VALUES (@p0, 66)", r.GroupCode)
                r.JobTypeCode = "JT" & tag
                r.JobTypeID = DbFixture.Insert("INSERT INTO AttachMenuDALDEFENJobType (Code, Description, JobTypeGroupID, CompanyID) VALUES (@p0, 'Plumbing', @p1, 66)", r.JobTypeCode, r.GroupID)
                DbFixture.Exec("INSERT INTO AttachClientCompanyPrice (ClientCompanyID, CompanyID, JobTypeGroupID, InHoursPrice, OutHoursPrice, PublicHolidayPrice) VALUES (@p0, 66, @p1, @p2, @p2, @p2)", r.ClientID, r.GroupID, JobRefs.Price)
                r.ZoneID = DbFixture.Insert("INSERT INTO AttachMenuZone (Name, StateID) VALUES (@p0, 2)", "Zone " & tag)
                r.SuburbName = "Northside" & tag
                r.SuburbID = DbFixture.Insert("INSERT INTO AttachMenuCountryStateCitySuburb (Name, PostCode, StateID, ZoneID) VALUES (@p0, '2000', 2, @p1)", r.SuburbName, r.ZoneID)
                DbFixture.Exec("INSERT INTO DALDEFENZoneGroupETA (ZoneID, JobTypeGroupID, ETA) VALUES (@p0, @p1, @p2)", r.ZoneID, r.GroupID, JobRefs.ZoneETA)
                r.StreetTypeID = DbFixture.Insert("INSERT INTO AttachMenuStreetType (Code, Name) VALUES ('St', 'Street')")
                r.UserName = "user" & tag
                r.UserID = DbFixture.Insert("INSERT INTO DALDEFENUsers (UserID, FirstName, LastName, EasyBuildUserID) VALUES (@p0, 'Test', 'User', @p1)", r.UserName, JobRefs.EasyBuildUserID)
                mRefs = r
            End If
            Return mRefs
        End SyncLock
    End Function

    ''' <summary>A filled NewJobData: caller Ann Lee, a different site contact Bob Site, site 12 High St.</summary>
    Public Function NewJobInfo(Optional workTypeID As Integer = 1) As NewJobData
        Dim r = Refs()
        Return New NewJobData With {
            .FullCallerName = "Ann Lee", .CallerFirstName = "Ann", .CallerLastName = "Lee",
            .CallerPhone = "0299990000", .CallerMobile = "0411000000", .CallerEmail = "ann@example.com",
            .FullSiteContactName = "Bob Site", .SiteContactFirstName = "Bob", .SiteContactLastName = "Site",
            .SiteContactPhone = "0299991111", .SiteContactMobile = "0411111111", .SiteContactEmail = "bob@example.com",
            .ClientID = r.ClientID, .MemberNo = "M-100", .JobTypeID = r.JobTypeID, .JobType = r.JobTypeCode,
            .Address = "12 High St", .StreetNo = "12", .StreetName = "High", .StreetTypeID = r.StreetTypeID,
            .SuburbID = r.SuburbID, .Suburb = r.SuburbName, .Postcode = "2000", .StateID = JobRefs.StateID, .StateName = "NSW",
            .FullSiteAddress = "12 High St " & r.SuburbName & " NSW 2000", .Description = "Burst pipe",
            .JobDescription = "Burst pipe in kitchen", .ETA = JobRefs.ZoneETA,
            .UserID = r.UserID, .UserName = r.UserName, .WorkTypeID = workTypeID, .PriorityID = 1}
    End Function

    ''' <summary>Creates a job (work type 1 emergency, 2 scheduled) through FactoryCreateJob and returns it loaded.</summary>
    Public Function CreateJob(Optional workTypeID As Integer = 1, Optional info As NewJobData = Nothing) As JobDetails
        If info Is Nothing Then info = NewJobInfo(workTypeID)
        Dim err As String = ""
        Return JobDetails.FactoryCreateJob(info, err, Enums.JobCreationSource.EasyLinkWizard)
    End Function

    ''' <summary>A short unique text for names and codes.</summary>
    Public Function Tag() As String
        Return Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    ''' <summary>One column of a job's DALDEFENJobView row.</summary>
    Public Function Col(jobID As Integer, column As String) As Object
        Return DbFixture.Scalar("SELECT " & column & " FROM DALDEFENJobView WHERE ID = @p0", jobID)
    End Function

    Public Function Count(sql As String, ParamArray values() As Object) As Integer
        Return CInt(DbFixture.Scalar("SELECT COUNT(*) FROM " & sql, values))
    End Function

    ''' <summary>Each row of the query as its values joined by "|".</summary>
    Public Function Rows(sql As String, ParamArray values() As Object) As String()
        Return DbFixture.Table(sql, values).Rows.Cast(Of DataRow).Select(Function(d) String.Join("|", d.ItemArray)).ToArray
    End Function

    ''' <summary>Runs work in a transaction of its own, then commits it (or rolls it back).</summary>
    Public Sub InTx(work As Action(Of System.Data.SqlClient.SqlConnection, System.Data.SqlClient.SqlTransaction), Optional commit As Boolean = True)
        Using cn As New System.Data.SqlClient.SqlConnection(DatabaseCore.EasyServiceConn)
            cn.Open()
            Using tr = cn.BeginTransaction()
                work(cn, tr)
                If commit Then tr.Commit() Else tr.Rollback()
            End Using
        End Using
    End Sub

    ''' <summary>Runs work with the library pointed at a loopback port where nothing listens.</summary>
    Public Sub Offline(work As Action)
        Dim conn = DatabaseCore.EasyServiceConn
        Dim closed As New System.Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        closed.Start()
        DatabaseCore.EasyServiceConn = $"Data Source=127.0.0.1,{CType(closed.LocalEndpoint, Net.IPEndPoint).Port};Connect Timeout=1"
        closed.Stop()
        Try
            work()
        Finally
            DatabaseCore.EasyServiceConn = conn
        End Try
    End Sub
End Module
