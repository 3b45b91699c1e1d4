-- KPIs (owner: kpi): the EHA dashboard KPI definitions and counts (KPIData.KPI, Dashboard), the operations
-- summary (KPIData.Operations), vendor KPI settings and rating bands (VendorKPI, VendorKPIRating) and the
-- vendor performance figures (VendorPerformance, VendorPerformanceHistory).
-- Jobs come from DALDEFENJobView (30_jobs.sql): WorkTypeID 2 is scheduled work, every other work type is
-- emergency work. Stage times: JRCVD received, DP dispatched, AR arrived, JC completed (JC_Code its code).
-- Times within a target are measured in whole seconds and compared with the target in minutes.

-- ---------------------------------------------------------------------------------------------
-- EHA dashboard KPI definitions. IDs are Enums.KPIs; WorkTypeID is Enums.KPIWorkType
-- (0 scheduled, 1 emergency, 2 both). Percentage targets are fractions.
-- ---------------------------------------------------------------------------------------------
CREATE TABLE MenuEHAKPI (
    ID INTEGER PRIMARY KEY,
    Name nvarchar(100) NOT NULL,
    Target decimal(18,4),
    IsPercentage bit NOT NULL DEFAULT 0,
    WorkTypeID int NOT NULL DEFAULT 2,
    Status bit NOT NULL DEFAULT 1,
    ListOrder int NOT NULL DEFAULT 0,
    ModifiedByID int,
    ModifiedDate datetime
)
GO
-- 4-6 (direct works) have no measure and are off.
INSERT INTO MenuEHAKPI (ID, Name, Target, IsPercentage, WorkTypeID, Status, ListOrder) VALUES
 (7, 'Jobs', NULL, 0, 2, 1, 10),
 (73, 'Emergency Jobs', NULL, 0, 1, 1, 20),
 (74, 'Scheduled Jobs', NULL, 0, 0, 1, 30),
 (71, 'Emergency Jobs Arrived', NULL, 0, 1, 1, 40),
 (72, 'Emergency Jobs Dispatched', NULL, 0, 1, 1, 50),
 (2, 'Arrived Within 60 Minutes', 0.8, 1, 1, 1, 60),
 (3, 'Arrived Within 90 Minutes', 0.95, 1, 1, 1, 70),
 (1, 'Full Repair Rate', 0.8, 1, 1, 1, 80),
 (8, 'Dispatched Within 2 Minutes', 0.9, 1, 1, 1, 90),
 (9, 'Emergency First Visit Jobs', NULL, 0, 1, 1, 100),
 (10, 'Planned First Visit Jobs', NULL, 0, 0, 1, 110),
 (11, 'Spend - Facilities', NULL, 0, 2, 1, 120),
 (4, 'Direct Works Ratio', NULL, 1, 2, 0, 130),
 (5, 'Emergency Direct Works', NULL, 0, 1, 0, 140),
 (6, 'Non-Emergency Direct Works', NULL, 0, 0, 0, 150)
GO

-- The dashboard's period boundaries, from today's local date; weeks start on Monday.
CREATE VIEW EHAKPIDates AS
SELECT date(t) AS Today, date(t, '-1 day') AS Yesterday, date(t, '+1 day') AS Tomorrow,
    date(t, '-' || ((CAST(strftime('%w', t) AS INTEGER) + 6) % 7) || ' days') AS WeekStart,
    date(t, '-' || ((CAST(strftime('%w', t) AS INTEGER) + 6) % 7 + 7) || ' days') AS PreviousWeekStart,
    date(t, 'start of month') AS MonthStart,
    date(t, 'start of month', '-1 month') AS PreviousMonthStart,
    date(t, 'start of year') AS YearStart
FROM (SELECT GETDATE() AS t)
GO

-- One row per job stage reached: Stage 'JR' received, 'DP' dispatched, 'AR' arrived, with Seconds taken
-- from receipt, and 1/0 for each dashboard period the stage time falls in.
CREATE VIEW EHAKPIJobStages AS
SELECT s.JobID, s.ClientCompanyID, s.JobTypeGroupID, s.Emergency, s.Stage, s.Seconds, s.JC_Code,
    CASE WHEN date(s.At) >= d.Today AND date(s.At) < d.Tomorrow THEN 1 ELSE 0 END AS Today,
    CASE WHEN date(s.At) >= d.Yesterday AND date(s.At) < d.Today THEN 1 ELSE 0 END AS Yesterday,
    CASE WHEN date(s.At) >= d.WeekStart AND date(s.At) < d.Tomorrow THEN 1 ELSE 0 END AS WeekToday,
    CASE WHEN date(s.At) >= d.PreviousWeekStart AND date(s.At) < d.WeekStart THEN 1 ELSE 0 END AS LastWeek,
    CASE WHEN date(s.At) >= d.MonthStart AND date(s.At) < d.Tomorrow THEN 1 ELSE 0 END AS MonthToday,
    CASE WHEN date(s.At) >= d.PreviousMonthStart AND date(s.At) < d.MonthStart THEN 1 ELSE 0 END AS LastMonth,
    CASE WHEN date(s.At) >= d.YearStart AND date(s.At) < d.Tomorrow THEN 1 ELSE 0 END AS YTD
FROM (
    SELECT jv.ID AS JobID, jv.ClientCompanyID, jt.JobTypeGroupID,
        CASE WHEN ifnull(jv.WorkTypeID, 1) = 2 THEN 0 ELSE 1 END AS Emergency,
        st.Stage,
        CASE st.Stage WHEN 'DP' THEN jv.DP_DateTime WHEN 'AR' THEN jv.AR_DateTime ELSE jv.JRCVD_DateTime END AS At,
        CAST(strftime('%s', CASE st.Stage WHEN 'DP' THEN jv.DP_DateTime WHEN 'AR' THEN jv.AR_DateTime ELSE jv.JRCVD_DateTime END) AS INTEGER)
            - CAST(strftime('%s', jv.JRCVD_DateTime) AS INTEGER) AS Seconds,
        jv.JC_Code
    FROM DALDEFENJobView jv
    CROSS JOIN (SELECT 'JR' AS Stage UNION ALL SELECT 'DP' UNION ALL SELECT 'AR') st
    LEFT JOIN AttachMenuDALDEFENJobType jt ON jt.ID = jv.JobTypeID
) s
CROSS JOIN EHAKPIDates d
WHERE s.At IS NOT NULL
GO

CREATE PROCEDURE prSEL_MenuEHAKPI @ID int = NULL, @Status bit = NULL, @WorkTypeID int = NULL AS
SELECT ID, Name, Target, IsPercentage, WorkTypeID, Status, ListOrder, ModifiedByID, ModifiedDate
FROM MenuEHAKPI
WHERE (@ID IS NULL OR ID = @ID) AND (@Status IS NULL OR Status = @Status)
  AND (@WorkTypeID IS NULL OR WorkTypeID = @WorkTypeID OR WorkTypeID = 2)
ORDER BY ListOrder, ID
GO

CREATE PROCEDURE prUPD_MenuEHAKPI @ID int, @Name nvarchar(100), @Target decimal(18,4), @WorkTypeID int, @Status bit,
    @ListOrder int, @ModifiedByID int AS
UPDATE MenuEHAKPI SET Name = @Name, Target = @Target, WorkTypeID = @WorkTypeID, Status = @Status, ListOrder = @ListOrder,
    ModifiedByID = @ModifiedByID, ModifiedDate = GETDATE()
WHERE ID = @ID
GO

-- Job counts per period, one row per RecordID (Enums.KPIs): 7 all jobs received, 71 emergency jobs arrived,
-- 72 emergency jobs dispatched, 73 emergency jobs received, 74 scheduled jobs received.
CREATE PROCEDURE prSEL_EHAKPIJobCounts @ClientID int = NULL, @JobTypeGroupID int = NULL AS
SELECT r.RecordID, ifnull(SUM(s.Today), 0) AS Today, ifnull(SUM(s.Yesterday), 0) AS Yesterday,
    ifnull(SUM(s.WeekToday), 0) AS WeekToday, ifnull(SUM(s.LastWeek), 0) AS LastWeek,
    ifnull(SUM(s.MonthToday), 0) AS MonthToday, ifnull(SUM(s.LastMonth), 0) AS LastMonth, ifnull(SUM(s.YTD), 0) AS YTD
FROM (SELECT 7 AS RecordID, 'JR' AS Stage, NULL AS Emergency UNION ALL SELECT 71, 'AR', 1 UNION ALL SELECT 72, 'DP', 1
      UNION ALL SELECT 73, 'JR', 1 UNION ALL SELECT 74, 'JR', 0) r
LEFT JOIN EHAKPIJobStages s ON s.Stage = r.Stage AND (r.Emergency IS NULL OR s.Emergency = r.Emergency)
    AND (@ClientID IS NULL OR s.ClientCompanyID = @ClientID) AND (@JobTypeGroupID IS NULL OR s.JobTypeGroupID = @JobTypeGroupID)
GROUP BY r.RecordID
ORDER BY r.RecordID
GO

-- Emergency jobs that arrived in the period within @ArrivalTime minutes of being received
-- (divided by the dashboard by the emergency jobs arrived, 71).
CREATE PROCEDURE prSEL_EHAKPIArrivalTimeCounts @ClientID int = NULL, @JobTypeGroupID int = NULL, @ArrivalTime int AS
SELECT ifnull(SUM(Today), 0) AS Today, ifnull(SUM(Yesterday), 0) AS Yesterday, ifnull(SUM(WeekToday), 0) AS WeekToday,
    ifnull(SUM(LastWeek), 0) AS LastWeek, ifnull(SUM(MonthToday), 0) AS MonthToday, ifnull(SUM(LastMonth), 0) AS LastMonth,
    ifnull(SUM(YTD), 0) AS YTD
FROM EHAKPIJobStages
WHERE Stage = 'AR' AND Emergency = 1 AND Seconds <= @ArrivalTime * 60
  AND (@ClientID IS NULL OR ClientCompanyID = @ClientID) AND (@JobTypeGroupID IS NULL OR JobTypeGroupID = @JobTypeGroupID)
GO

-- Emergency jobs that arrived in the period and were completed with @CompleteCode (a full repair)
-- (divided by the emergency jobs arrived, 71).
CREATE PROCEDURE prSEL_EHAKPIFullRepairCounts @ClientID int = NULL, @JobTypeGroupID int = NULL, @CompleteCode varchar(50) AS
SELECT ifnull(SUM(Today), 0) AS Today, ifnull(SUM(Yesterday), 0) AS Yesterday, ifnull(SUM(WeekToday), 0) AS WeekToday,
    ifnull(SUM(LastWeek), 0) AS LastWeek, ifnull(SUM(MonthToday), 0) AS MonthToday, ifnull(SUM(LastMonth), 0) AS LastMonth,
    ifnull(SUM(YTD), 0) AS YTD
FROM EHAKPIJobStages
WHERE Stage = 'AR' AND Emergency = 1 AND JC_Code = @CompleteCode
  AND (@ClientID IS NULL OR ClientCompanyID = @ClientID) AND (@JobTypeGroupID IS NULL OR JobTypeGroupID = @JobTypeGroupID)
GO

-- Emergency jobs dispatched in the period within @DispatchTime minutes of being received
-- (divided by the emergency jobs dispatched, 72).
CREATE PROCEDURE prSEL_EHAKPIDispatchTimeCounts @ClientID int = NULL, @JobTypeGroupID int = NULL, @DispatchTime int AS
SELECT ifnull(SUM(Today), 0) AS Today, ifnull(SUM(Yesterday), 0) AS Yesterday, ifnull(SUM(WeekToday), 0) AS WeekToday,
    ifnull(SUM(LastWeek), 0) AS LastWeek, ifnull(SUM(MonthToday), 0) AS MonthToday, ifnull(SUM(LastMonth), 0) AS LastMonth,
    ifnull(SUM(YTD), 0) AS YTD
FROM EHAKPIJobStages
WHERE Stage = 'DP' AND Emergency = 1 AND Seconds <= @DispatchTime * 60
  AND (@ClientID IS NULL OR ClientCompanyID = @ClientID) AND (@JobTypeGroupID IS NULL OR JobTypeGroupID = @JobTypeGroupID)
GO

CREATE PROCEDURE prSEL_EHAKPIImportantDates @Today date = NULL OUTPUT, @Yesterday date = NULL OUTPUT,
    @Tomorrow date = NULL OUTPUT, @WeekStart date = NULL OUTPUT, @PreviousWeekStart date = NULL OUTPUT,
    @MonthStart date = NULL OUTPUT, @PreviousMonthStart date = NULL OUTPUT, @YearStart date = NULL OUTPUT AS
SELECT Today AS [@Today], Yesterday AS [@Yesterday], Tomorrow AS [@Tomorrow], WeekStart AS [@WeekStart],
    PreviousWeekStart AS [@PreviousWeekStart], MonthStart AS [@MonthStart], PreviousMonthStart AS [@PreviousMonthStart],
    YearStart AS [@YearStart]
FROM EHAKPIDates
GO

-- ---------------------------------------------------------------------------------------------
-- Operations: jobs completed between @StartDate and @EndDate (whole days), each flagged OnTime when it
-- arrived within @ArrivalThreshold minutes of its report-required (reference) time and Repaired when
-- completed with @RepairCode; then the totals. JobValue is the job amount, JobCost the vendor price.
-- ---------------------------------------------------------------------------------------------
CREATE PROCEDURE prSEL_DALDEFENJobViewByVendor @StartDate datetime, @EndDate datetime, @ArrivalThreshold int,
    @RepairCode nvarchar(50) = NULL AS
SELECT jv.ID, jv.Job_No, jv.VendorID, v.Name AS Vendor, c.Name AS Client, jv.JobType, jv.Suburb,
    ifnull(jv.JREF_DateTime, jv.JRCVD_DateTime) AS ReportRequired, jv.AR_DateTime AS Arrived,
    jv.JC_DateTime AS Completed, jv.JC_Code,
    CASE WHEN jv.AR_DateTime IS NOT NULL AND CAST(strftime('%s', jv.AR_DateTime) AS INTEGER)
        - CAST(strftime('%s', ifnull(jv.JREF_DateTime, jv.JRCVD_DateTime)) AS INTEGER) <= @ArrivalThreshold * 60
        THEN 1 ELSE 0 END AS OnTime,
    CASE WHEN jv.JC_Code = @RepairCode THEN 1 ELSE 0 END AS Repaired,
    ifnull(jv.JobAmount, 0) AS JobValue, ifnull(jv.VendorPrice, 0) AS JobCost
FROM DALDEFENJobView jv
LEFT JOIN AttachVendorCompany v ON v.ID = jv.VendorID
LEFT JOIN AttachClientCompany c ON c.ID = jv.ClientCompanyID
WHERE date(jv.JC_DateTime) >= date(@StartDate) AND date(jv.JC_DateTime) <= date(@EndDate)
ORDER BY v.Name, jv.JC_DateTime;
SELECT COUNT(*) AS JobCount, ifnull(SUM(JobAmount), 0) AS JobValue, ifnull(SUM(VendorPrice), 0) AS JobCost
FROM DALDEFENJobView
WHERE date(JC_DateTime) >= date(@StartDate) AND date(JC_DateTime) <= date(@EndDate)
GO

-- ---------------------------------------------------------------------------------------------
-- Vendor KPI settings. IDs are Enums.VendorKPIs. Weights of the active KPIs total 1; percentage targets and
-- sensitivities (the width of one rating band) are fractions.
-- ---------------------------------------------------------------------------------------------
CREATE TABLE MenuDALDEFENVendorKPI (
    ID INTEGER PRIMARY KEY,
    Name nvarchar(100) NOT NULL,
    Status bit NOT NULL DEFAULT 1,
    Weight decimal(18,4) NOT NULL DEFAULT 0,
    Target decimal(18,4) NOT NULL DEFAULT 0,
    Sensitivity decimal(18,4) NOT NULL,
    Inverted bit NOT NULL DEFAULT 0,
    IsPercentage bit NOT NULL DEFAULT 0,
    ModifiedByID int,
    ModifiedDate datetime
)
GO
INSERT INTO MenuDALDEFENVendorKPI (ID, Name, Status, Weight, Target, Sensitivity, Inverted, IsPercentage) VALUES
 (1, 'Arrival Time', 1, 0.5, 0.9, 0.05, 0, 1),
 (2, 'Full Repair Rate', 1, 0.5, 0.8, 0.05, 0, 1)
GO

CREATE PROCEDURE prSEL_MenuDALDEFENVendorKPI @ID int = NULL, @Status bit = NULL AS
SELECT ID, Name, Status, Weight, Target, Sensitivity, Inverted, IsPercentage, ModifiedByID, ModifiedDate
FROM MenuDALDEFENVendorKPI
WHERE (@ID IS NULL OR ID = @ID) AND (@Status IS NULL OR Status = @Status)
ORDER BY ID
GO

CREATE PROCEDURE prUPD_MenuDALDEFENVendorKPI @ID int, @Name nvarchar(100), @Status bit, @Weight decimal(18,4),
    @Target decimal(18,4), @Sensitivity decimal(18,4), @Inverted bit, @IsPercentage bit, @ModifiedByID int AS
UPDATE MenuDALDEFENVendorKPI SET Name = @Name, Status = @Status, Weight = @Weight, Target = @Target,
    Sensitivity = @Sensitivity, Inverted = @Inverted, IsPercentage = @IsPercentage, ModifiedByID = @ModifiedByID,
    ModifiedDate = GETDATE()
WHERE ID = @ID
GO

-- Vendor rating bands, best first by ListOrder. Colour is HTML notation (#FF0000 or Red).
CREATE TABLE MenuDALDEFENVendorKPIRating (
    ID INTEGER PRIMARY KEY,
    Name nvarchar(50) NOT NULL,
    Colour nvarchar(20) NOT NULL,
    Status bit NOT NULL DEFAULT 1,
    ListOrder int NOT NULL DEFAULT 0,
    InsertedByID int,
    InsertedDate datetime,
    ModifiedByID int,
    ModifiedDate datetime
)
GO

CREATE PROCEDURE prSEL_MenuDALDEFENVendorKPIRating @ID int = NULL, @Status bit = NULL AS
SELECT ID, Name, Colour, Status, ListOrder, ModifiedByID, ModifiedDate
FROM MenuDALDEFENVendorKPIRating
WHERE (@ID IS NULL OR ID = @ID) AND (@Status IS NULL OR Status = @Status)
ORDER BY ListOrder, ID
GO

-- A new rating is active.
CREATE PROCEDURE prINS_MenuDALDEFENVendorKPIRating @Name nvarchar(50), @ListOrder int, @Colour nvarchar(20),
    @InsertedByID int = NULL AS
INSERT INTO MenuDALDEFENVendorKPIRating (Name, Colour, Status, ListOrder, InsertedByID, InsertedDate, ModifiedByID, ModifiedDate)
VALUES (@Name, @Colour, 1, @ListOrder, @InsertedByID, GETDATE(), @InsertedByID, GETDATE())
GO

CREATE PROCEDURE prUPD_MenuDALDEFENVendorKPIRating @ID int, @Name nvarchar(50), @ListOrder int, @Colour nvarchar(20),
    @Status bit, @ModifiedByID int = NULL AS
UPDATE MenuDALDEFENVendorKPIRating SET Name = @Name, ListOrder = @ListOrder, Colour = @Colour, Status = @Status,
    ModifiedByID = @ModifiedByID, ModifiedDate = GETDATE()
WHERE ID = @ID
GO

-- ---------------------------------------------------------------------------------------------
-- Vendor performance: the vendor's completed emergency jobs by the month they were completed. A job's
-- response is the time from dispatch (receipt if never dispatched) to arrival; NULL if it never arrived.
-- MonthsAgo is 0 for the current month.
-- ---------------------------------------------------------------------------------------------
CREATE VIEW VendorKPIJobs AS
SELECT jv.ID AS JobID, jv.Job_No, jv.VendorID, CAST(strftime('%Y', jv.JC_DateTime) AS INTEGER) AS Year,
    CAST(strftime('%m', jv.JC_DateTime) AS INTEGER) AS Month,
    (CAST(strftime('%Y', GETDATE()) AS INTEGER) * 12 + CAST(strftime('%m', GETDATE()) AS INTEGER))
        - (CAST(strftime('%Y', jv.JC_DateTime) AS INTEGER) * 12 + CAST(strftime('%m', jv.JC_DateTime) AS INTEGER)) AS MonthsAgo,
    jv.JRCVD_DateTime, jv.DP_DateTime, jv.AR_DateTime, jv.JC_DateTime, jv.JC_Code,
    CAST(strftime('%s', jv.AR_DateTime) AS INTEGER) - CAST(strftime('%s', ifnull(jv.DP_DateTime, jv.JRCVD_DateTime)) AS INTEGER) AS ResponseSeconds
FROM DALDEFENJobView jv
WHERE jv.VendorID IS NOT NULL AND jv.JC_DateTime IS NOT NULL AND ifnull(jv.WorkTypeID, 1) <> 2
GO

-- Per vendor over the current month (Month1) and the two before: jobs completed (CountMonthN), of them
-- those that arrived within @ArrivalKPI minutes (KPI1MonthN) and those completed with @CompleteCode
-- (KPI2MonthN); KPI n is Enums.VendorKPIs n.
CREATE PROCEDURE prSEL_DALDEFENVendorByKPI @ArrivalKPI int, @CompleteCode nvarchar(50), @VendorID int = NULL AS
SELECT k.VendorID, v.Name,
    SUM(k.MonthsAgo = 0) AS CountMonth1, SUM(k.MonthsAgo = 1) AS CountMonth2, SUM(k.MonthsAgo = 2) AS CountMonth3,
    SUM(k.MonthsAgo = 0 AND ifnull(k.ResponseSeconds <= @ArrivalKPI * 60, 0)) AS KPI1Month1,
    SUM(k.MonthsAgo = 1 AND ifnull(k.ResponseSeconds <= @ArrivalKPI * 60, 0)) AS KPI1Month2,
    SUM(k.MonthsAgo = 2 AND ifnull(k.ResponseSeconds <= @ArrivalKPI * 60, 0)) AS KPI1Month3,
    SUM(k.MonthsAgo = 0 AND ifnull(k.JC_Code = @CompleteCode, 0)) AS KPI2Month1,
    SUM(k.MonthsAgo = 1 AND ifnull(k.JC_Code = @CompleteCode, 0)) AS KPI2Month2,
    SUM(k.MonthsAgo = 2 AND ifnull(k.JC_Code = @CompleteCode, 0)) AS KPI2Month3
FROM VendorKPIJobs k
LEFT JOIN AttachVendorCompany v ON v.ID = k.VendorID
WHERE k.MonthsAgo BETWEEN 0 AND 2 AND (@VendorID IS NULL OR k.VendorID = @VendorID)
GROUP BY k.VendorID, v.Name
ORDER BY v.Name, k.VendorID
GO

-- One row per month with completed jobs, newest first: arrival-on-time and full-repair rates as fractions.
CREATE PROCEDURE prSEL_DALDEFENVendorPerformance @VendorID int, @ArrivalKPI int, @CompleteCode nvarchar(50) AS
SELECT Year, Month, COUNT(*) AS JobCount,
    SUM(ifnull(ResponseSeconds <= @ArrivalKPI * 60, 0)) AS ArrivedOnTime,
    SUM(ifnull(JC_Code = @CompleteCode, 0)) AS FullRepairs,
    SUM(ifnull(ResponseSeconds <= @ArrivalKPI * 60, 0)) * 1.0 / COUNT(*) AS ArrivalRate,
    SUM(ifnull(JC_Code = @CompleteCode, 0)) * 1.0 / COUNT(*) AS FullRepairRate
FROM VendorKPIJobs
WHERE VendorID = @VendorID
GROUP BY Year, Month
ORDER BY Year DESC, Month DESC
GO

-- The vendor's jobs completed in that month.
CREATE PROCEDURE prSEL_DALDEFENVendorPerformanceByMonth @VendorID int, @Year int, @Month int AS
SELECT JobID, Job_No, JRCVD_DateTime AS Received, DP_DateTime AS Dispatched, AR_DateTime AS Arrived,
    JC_DateTime AS Completed, JC_Code, ResponseSeconds / 60 AS ResponseMinutes
FROM VendorKPIJobs
WHERE VendorID = @VendorID AND Year = @Year AND Month = @Month
ORDER BY JC_DateTime, JobID
GO
