-- Parts hung on a job: notes (grid, count, delete), job lists (status menu, search, scheduled lists,
-- weekly appointment grid, status times, export), attachments, job images, e-mail contacts,
-- the customer survey and related jobs. The job, its status history, notes table, note types and
-- relations are in 30_jobs.sql; users and vendors in 20_users_vendors.sql.
-- Dates are stored as text 'yyyy-MM-dd HH:mm:ss'.

-- A job's attachments (AttachmentTypeID = Enums.JobAttachmentTypes). FileType keeps the dot (".pdf").
CREATE TABLE DALDEFENJobViewDoc (
    ID INTEGER PRIMARY KEY,
    JobViewID int NOT NULL,
    FileName nvarchar(100),
    FileAttachment varbinary(max),
    FileType nvarchar(5),
    FileLength int,
    AttachmentTypeID int,
    Comments nvarchar(max),
    InsertedByID int,               -- DALDEFENUsers.ID
    InsertedDate datetime
)
GO
CREATE INDEX IX_DALDEFENJobViewDoc_Job ON DALDEFENJobViewDoc (JobViewID)
GO

-- Photos of a job.
CREATE TABLE DALDEFENJobViewImage (
    ID INTEGER PRIMARY KEY,
    JobViewID int NOT NULL,
    FilePath nvarchar(260),
    JobImage varbinary(max),
    InsertedDate datetime
)
GO

-- Customer surveys (EasyBuild): a survey per internal company and survey type, its questions,
-- and the answers given for a job (JobID = the EasyBuild job ID).
CREATE TABLE Survey (
    ID INTEGER PRIMARY KEY,
    SurveyTypeID int NOT NULL,
    CompanyID int NOT NULL,         -- AttachCompany.ID
    Name nvarchar(100),
    Status bit NOT NULL DEFAULT 1
)
GO
CREATE TABLE SurveyQuestion (
    ID INTEGER PRIMARY KEY,
    SurveyID int NOT NULL,
    Question nvarchar(500),
    ListOrder int,
    Status bit NOT NULL DEFAULT 1
)
GO
CREATE TABLE SurveyJob (
    ID INTEGER PRIMARY KEY,
    JobID int NOT NULL,
    SurveyID int NOT NULL,
    Comments nvarchar(max),
    InsertedByID int,
    InsertedDate datetime
)
GO
CREATE TABLE SurveyJobQuestionAnswer (
    ID INTEGER PRIMARY KEY,
    SurveyJobID int NOT NULL,
    QuestionID int NOT NULL,
    Answer int
)
GO

-- =============================================================================================
-- Notes
-- =============================================================================================
-- The notes grid: the job's notes whose type is in @NoteTypeIDs, newest first. @Internal = 0 drops
-- internal notes, @ViewCosts = 0 drops Cost_Change (8) notes, @VendorMode = 1 (a vendor's view)
-- drops internal notes too.
CREATE PROCEDURE prSEL_DALDEFENJobViewNote @JobViewID int, @Internal bit = NULL, @ViewCosts bit = NULL,
    @VendorMode bit = 0, @NoteTypeIDs KeyList READONLY AS
SELECT n.ID, n.JobViewID, n.DateAdded, n.NoteTypeID, t.Name AS NoteType, n.Notes, n.AddedBy, n.Internal
FROM DALDEFENJobViewNote n
    LEFT JOIN MenuDALDEFENJobNoteType t ON t.ID = n.NoteTypeID
WHERE n.JobViewID = @JobViewID
  AND n.NoteTypeID IN (SELECT ID FROM NoteTypeIDs)
  AND (@Internal IS NULL OR @Internal = 1 OR IFNULL(n.Internal, 1) = 0)
  AND (@ViewCosts IS NULL OR @ViewCosts = 1 OR n.NoteTypeID <> 8)
  AND (IFNULL(@VendorMode, 0) = 0 OR IFNULL(n.Internal, 1) = 0)
ORDER BY n.DateAdded DESC, n.ID DESC;
GO

CREATE PROCEDURE prDEL_DALDEFENJobViewNotesByJobAndType @JobViewID int, @NoteTypeID int AS
DELETE FROM DALDEFENJobViewNote WHERE JobViewID = @JobViewID AND NoteTypeID = @NoteTypeID;
GO

CREATE PROCEDURE prSEL_DALDEFENJobViewNoteCountByJobAndType @JobViewID int, @NoteTypeID int AS
SELECT COUNT(*) AS NoteCount FROM DALDEFENJobViewNote WHERE JobViewID = @JobViewID AND NoteTypeID = @NoteTypeID;
GO

-- =============================================================================================
-- Job lists
-- =============================================================================================
-- Job statuses for a drop-down; @Status = 1 active only, @Viewable = 1 viewable only.
CREATE PROCEDURE prSEL_MenuDALDEFENJobViewStatus @Status bit = NULL, @Viewable bit = NULL AS
SELECT ID, Description, Status, Viewable, ListOrder FROM MenuDALDEFENJobViewStatus
WHERE (IFNULL(@Status, 0) = 0 OR Status = 1) AND (IFNULL(@Viewable, 0) = 0 OR Viewable = 1)
ORDER BY ListOrder, ID;
GO

-- Job search. NULL filters are no filter. @Keyword matches the job number, caller, member number
-- and site address. @ShowScheduled = 1 lists scheduled-works jobs (work type 2) too, 0 leaves them
-- out. @SortType: JobNo, CreateTime, Caller, Contractor or Status, optionally followed by " DESC";
-- otherwise newest first.
CREATE PROCEDURE prSEL_DALDEFENJobList @VendorID int = NULL, @ClientCompanyID int = NULL, @StatusID int = NULL,
    @Keyword nvarchar(100) = NULL, @SortType nvarchar(50) = NULL, @ShowScheduled int = NULL AS
SELECT jv.ID AS JobID, jv.Job_No AS JobNo, jv.JRCVD_DateTime AS CreateTime, jv.CallerName AS Caller,
    IFNULL(jv.Address, '') || ', ' || IFNULL(jv.Suburb, '') || ' ' || IFNULL(jv.PostCode, '') || ' - ' || IFNULL(jv.JobType, '') AS JobData,
    v.Name AS Contractor,
    (SELECT COUNT(*) FROM DALDEFENJobViewDoc d WHERE d.JobViewID = jv.ID) AS Documents,
    (SELECT COUNT(*) FROM DALDEFENJobViewNote n WHERE n.JobViewID = jv.ID AND n.NoteTypeID = 39) AS SMS,
    s.Description AS Status, jv.Status AS StatusID, jv.WorkTypeID, jv.VendorID, jv.ClientCompanyID, cc.Name AS ClientCompanyName
FROM DALDEFENJobView jv
    LEFT JOIN AttachVendorCompany v ON v.ID = jv.VendorID
    LEFT JOIN MenuDALDEFENJobViewStatus s ON s.ID = jv.Status
    LEFT JOIN AttachClientCompany cc ON cc.ID = jv.ClientCompanyID
WHERE (@VendorID IS NULL OR jv.VendorID = @VendorID)
  AND (@ClientCompanyID IS NULL OR jv.ClientCompanyID = @ClientCompanyID)
  AND (@StatusID IS NULL OR jv.Status = @StatusID)
  AND (@Keyword IS NULL OR jv.Job_No LIKE '%' || @Keyword || '%' OR jv.CallerName LIKE '%' || @Keyword || '%'
       OR jv.Member_No LIKE '%' || @Keyword || '%' OR jv.Address LIKE '%' || @Keyword || '%'
       OR jv.Suburb LIKE '%' || @Keyword || '%' OR jv.PostCode LIKE '%' || @Keyword || '%')
  AND (@ShowScheduled IS NULL OR @ShowScheduled = 1 OR IFNULL(jv.WorkTypeID, 1) <> 2)
ORDER BY
    CASE WHEN @SortType LIKE 'JobNo%' AND @SortType NOT LIKE '% DESC' THEN jv.Job_No END,
    CASE WHEN @SortType LIKE 'JobNo% DESC' THEN jv.Job_No END DESC,
    CASE WHEN @SortType LIKE 'CreateTime%' AND @SortType NOT LIKE '% DESC' THEN jv.JRCVD_DateTime END,
    CASE WHEN @SortType LIKE 'CreateTime% DESC' THEN jv.JRCVD_DateTime END DESC,
    CASE WHEN @SortType LIKE 'Caller%' AND @SortType NOT LIKE '% DESC' THEN jv.CallerName END,
    CASE WHEN @SortType LIKE 'Caller% DESC' THEN jv.CallerName END DESC,
    CASE WHEN @SortType LIKE 'Contractor%' AND @SortType NOT LIKE '% DESC' THEN v.Name END,
    CASE WHEN @SortType LIKE 'Contractor% DESC' THEN v.Name END DESC,
    CASE WHEN @SortType LIKE 'Status%' AND @SortType NOT LIKE '% DESC' THEN s.ListOrder END,
    CASE WHEN @SortType LIKE 'Status% DESC' THEN s.ListOrder END DESC,
    jv.JRCVD_DateTime DESC, jv.ID DESC;
GO

-- Scheduled-works jobs (those with a scheduled-details row) whose current status is in @Status;
-- only today's appointments when @TodayOnly = 1; only appointments on @SelectedDate (and in
-- @SelectedTimeslotID) when given. The caller adds the status-time columns itself.
CREATE PROCEDURE prSEL_DALDEFENJobViewScheduled @Status KeyList READONLY, @TodayOnly bit = 0,
    @SelectedDate datetime = NULL, @SelectedTimeslotID int = NULL AS
SELECT jv.ID, jv.Job_No, sd.AppointmentDate AS Appointment, sd.AppointmentTimeslotID, jv.CallerName AS Caller,
    jv.Address, jv.Suburb, st.Description AS Status, jv.Status AS StatusID, v.Name AS Contractor,
    sd.QuoteAttached AS Quote, sd.ScopeAttached AS Scope, jv.VendorID, jv.ClientCompanyID
FROM DALDEFENJobView jv
    INNER JOIN DALDEFENJobViewScheduled sd ON sd.JobID = jv.ID
    LEFT JOIN MenuDALDEFENJobViewStatus st ON st.ID = jv.Status
    LEFT JOIN AttachVendorCompany v ON v.ID = jv.VendorID
WHERE jv.Status IN (SELECT ID FROM Status)
  AND (IFNULL(@TodayOnly, 0) = 0 OR date(sd.AppointmentDate) = date(GETDATE()))
  AND (@SelectedDate IS NULL OR date(sd.AppointmentDate) = date(@SelectedDate))
  AND (@SelectedTimeslotID IS NULL OR sd.AppointmentTimeslotID = @SelectedTimeslotID)
ORDER BY sd.AppointmentDate, jv.ID;
GO

-- When each listed job last reached each status: one row per (JobID, StatusID).
CREATE PROCEDURE prSEL_DALDEFENJobViewStatus @JobList KeyList READONLY AS
SELECT JobID, StatusID, MAX(InsertedDate) AS Happened
FROM DALDEFENJobViewStatus
WHERE JobID IN (SELECT ID FROM JobList)
GROUP BY JobID, StatusID
ORDER BY JobID, StatusID;
GO

-- Scheduled jobs with an appointment in the 7 days from @StartDate, counted per timeslot and
-- weekday (DayValue 0 = Sunday, 1-6 = Monday-Saturday).
CREATE PROCEDURE prSEL_DALDEFENJobViewScheduledByTimeslot @StartDate datetime AS
SELECT sd.AppointmentTimeslotID, CAST(strftime('%w', sd.AppointmentDate) AS INTEGER) AS DayValue, COUNT(*) AS Jobs
FROM DALDEFENJobViewScheduled sd
WHERE sd.AppointmentTimeslotID IS NOT NULL
  AND date(sd.AppointmentDate) >= date(@StartDate) AND date(sd.AppointmentDate) < date(@StartDate, '+7 days')
GROUP BY sd.AppointmentTimeslotID, CAST(strftime('%w', sd.AppointmentDate) AS INTEGER);
GO

-- The job export (the caller runs it by name): jobs received between @StartDate and @EndDate
-- (whole days; NULL = open-ended).
CREATE PROCEDURE prSEL_DALDEFENJobExport @StartDate datetime = NULL, @EndDate datetime = NULL AS
SELECT jv.ID AS JobID, jv.Job_No, jv.JRCVD_DateTime AS CreateTime, cc.Name AS Client, jv.Member_No,
    jv.CallerName, jv.Address, jv.Suburb, jv.PostCode, jv.JobType, s.Description AS Status,
    v.Name AS Contractor, jv.JobAmount, jv.MaterialSpend, jv.VendorPrice, jv.InvoiceID,
    jv.AR_DateTime AS ArrivalTime, jv.JC_DateTime AS CompleteTime
FROM DALDEFENJobView jv
    LEFT JOIN AttachClientCompany cc ON cc.ID = jv.ClientCompanyID
    LEFT JOIN MenuDALDEFENJobViewStatus s ON s.ID = jv.Status
    LEFT JOIN AttachVendorCompany v ON v.ID = jv.VendorID
WHERE (@StartDate IS NULL OR date(jv.JRCVD_DateTime) >= date(@StartDate))
  AND (@EndDate IS NULL OR date(jv.JRCVD_DateTime) <= date(@EndDate))
ORDER BY jv.JRCVD_DateTime, jv.ID;
GO

-- =============================================================================================
-- Attachments, images, e-mail contacts
-- =============================================================================================
-- The job's attachments (only attachment @ID when given). The file name comes first.
CREATE PROCEDURE prSEL_DALDEFENJobViewDoc @JobID int, @ID int = NULL AS
SELECT d.FileName, d.ID, d.JobViewID, d.FileType, d.FileLength, d.AttachmentTypeID, IFNULL(d.Comments, '') AS Comments,
    d.InsertedByID, u.FirstName || ' ' || u.LastName AS InsertedBy, d.InsertedDate
FROM DALDEFENJobViewDoc d
    LEFT JOIN DALDEFENUsers u ON u.ID = d.InsertedByID
WHERE d.JobViewID = @JobID AND (@ID IS NULL OR d.ID = @ID)
ORDER BY d.InsertedDate, d.ID;
GO

CREATE PROCEDURE prSEL_DALDEFENJobViewDocAttachment @DocID int AS
SELECT FileAttachment, FileType, FileLength, FileName FROM DALDEFENJobViewDoc WHERE ID = @DocID;
GO

CREATE PROCEDURE prINS_DALDEFENJobDoc @JobViewID int, @FileName nvarchar(100) = NULL, @FileAttachment varbinary(max) = NULL,
    @FileType nvarchar(5) = NULL, @FileLength int = NULL, @AttachmentTypeID int = NULL, @Comments nvarchar(max) = NULL,
    @InsertedByID int = NULL AS
INSERT INTO DALDEFENJobViewDoc (JobViewID, FileName, FileAttachment, FileType, FileLength, AttachmentTypeID, Comments, InsertedByID, InsertedDate)
VALUES (@JobViewID, @FileName, @FileAttachment, @FileType, @FileLength, @AttachmentTypeID, @Comments, @InsertedByID, GETDATE());
GO

-- Deletes the attachment and returns the job it belonged to (no row when there was none).
CREATE PROCEDURE prDEL_DALDEFENJobViewDoc @AttachmentID int AS
SELECT JobViewID FROM DALDEFENJobViewDoc WHERE ID = @AttachmentID;
DELETE FROM DALDEFENJobViewDoc WHERE ID = @AttachmentID;
GO

CREATE PROCEDURE prSEL_DALDEFENJobViewImageByID @ID int AS
SELECT ID, JobViewID, FilePath, JobImage FROM DALDEFENJobViewImage WHERE ID = @ID;
GO

-- Who can be e-mailed about a job: the caller, the site contact, the vendor's contact and the
-- tradesman, where an address is known.
CREATE PROCEDURE prSEL_DALDEFENEmailContactsByJobViewID @ID int AS
SELECT 'Caller' AS ContactType, CallerName AS Name, CallerEmail AS Email FROM DALDEFENJobView
WHERE ID = @ID AND IFNULL(CallerEmail, '') <> ''
UNION ALL
SELECT 'Site Contact', SiteContactName, SiteContactEmail FROM DALDEFENJobView
WHERE ID = @ID AND IFNULL(SiteContactEmail, '') <> ''
UNION ALL
SELECT 'Contractor', c.ContactName, IFNULL(NULLIF(c.Email, ''), c.RemitEmail)
FROM DALDEFENJobView jv INNER JOIN AttachVendorContact c ON c.VendorID = jv.VendorID
WHERE jv.ID = @ID AND IFNULL(NULLIF(c.Email, ''), IFNULL(c.RemitEmail, '')) <> ''
UNION ALL
SELECT 'Tradesman', u.FirstName || ' ' || u.LastName, u.Email
FROM DALDEFENJobView jv INNER JOIN DALDEFENUsers u ON u.ID = jv.UserID
WHERE jv.ID = @ID AND IFNULL(u.Email, '') <> '';
GO

-- =============================================================================================
-- Customer survey
-- =============================================================================================
CREATE PROCEDURE prSEL_SurveyQuestionsBySurveyTypeAndCompany @SurveyTypeID int, @CompanyID int AS
SELECT q.ID, q.SurveyID, q.Question, q.ListOrder
FROM SurveyQuestion q INNER JOIN Survey s ON s.ID = q.SurveyID
WHERE s.SurveyTypeID = @SurveyTypeID AND s.CompanyID = @CompanyID AND s.Status = 1 AND q.Status = 1
ORDER BY q.ListOrder, q.ID;
GO

CREATE PROCEDURE prINS_SurveyJob @JobID int, @SurveyID int, @Comments nvarchar(max) = NULL, @InsertedByID int = NULL AS
INSERT INTO SurveyJob (JobID, SurveyID, Comments, InsertedByID, InsertedDate) VALUES (@JobID, @SurveyID, @Comments, @InsertedByID, GETDATE());
SELECT last_insert_rowid() AS ID;
GO

CREATE PROCEDURE prINS_SurveyJobQuestionAnswer @QuestionID int, @Answer int = NULL, @SurveyJobID int AS
INSERT INTO SurveyJobQuestionAnswer (SurveyJobID, QuestionID, Answer) VALUES (@SurveyJobID, @QuestionID, @Answer);
GO

-- =============================================================================================
-- Related jobs
-- =============================================================================================
-- The jobs linked to @JobID by re-allocation (type 1): its parent and its children.
CREATE PROCEDURE prSEL_DALDEFENJobViewByReallocation @JobID int AS
SELECT jv.ID, jv.Job_No, jv.Status AS StatusID, s.Description AS Status, 'Parent' AS Relationship, r.InsertedDate
FROM DALDEFENRelatedJobs r INNER JOIN DALDEFENJobView jv ON jv.ID = r.ParentJobID
    LEFT JOIN MenuDALDEFENJobViewStatus s ON s.ID = jv.Status
WHERE r.RelatedJobID = @JobID AND r.RelationshipTypeID = 1
UNION ALL
SELECT jv.ID, jv.Job_No, jv.Status, s.Description, 'Child', r.InsertedDate
FROM DALDEFENRelatedJobs r INNER JOIN DALDEFENJobView jv ON jv.ID = r.RelatedJobID
    LEFT JOIN MenuDALDEFENJobViewStatus s ON s.ID = jv.Status
WHERE r.ParentJobID = @JobID AND r.RelationshipTypeID = 1;
GO

-- @Count: how many parents @JobID has for the relationship; @ParentJobID / @ParentJobNo: that
-- parent (0 / '' when none). Rows: every child of the parent, @JobID included (Status = status ID).
CREATE PROCEDURE prSEL_DALDEFENRelatedJobsByCountParent @JobID int, @RelationshipTypeID int,
    @Count int = 0 OUTPUT, @ParentJobID int = 0 OUTPUT, @ParentJobNo varchar(20) = '' OUTPUT AS
SELECT COUNT(*) AS [@Count], IFNULL(MAX(r.ParentJobID), 0) AS [@ParentJobID], IFNULL(MAX(p.Job_No), '') AS [@ParentJobNo]
FROM DALDEFENRelatedJobs r LEFT JOIN DALDEFENJobView p ON p.ID = r.ParentJobID
WHERE r.RelatedJobID = @JobID AND r.RelationshipTypeID = @RelationshipTypeID;
SELECT jv.ID, jv.Status, jv.Job_No
FROM DALDEFENRelatedJobs r INNER JOIN DALDEFENJobView jv ON jv.ID = r.RelatedJobID
WHERE r.ParentJobID = @ParentJobID AND r.RelationshipTypeID = @RelationshipTypeID
ORDER BY jv.ID;
GO
