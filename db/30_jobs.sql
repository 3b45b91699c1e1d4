-- Jobs: the EasyService job (DALDEFENJobView) with its status history, notes, scheduled-details row,
-- relations and numbering; the job look-up lists; and the EasyBuild job tables (AttachJobDetails and
-- friends) that the same procedures and SQL text touch.
-- Dates are stored as text 'yyyy-MM-dd HH:mm:ss'.

-- The EasyService job. Columns named as the library's SQL text names them.
CREATE TABLE DALDEFENJobView (
    ID INTEGER PRIMARY KEY,
    Job_No nvarchar(40),
    EasyBuildID int,                -- AttachJobDetails.ID
    ClientCompanyID int,            -- written as @ClientID
    JobSource int,                  -- Enums.JobCreationSource
    JobTypeID int,                  -- NULL: free-text JobType is used
    JobType nvarchar(100),
    Address nvarchar(200),
    SuburbID int,                   -- NULL: free-text Suburb is used
    Suburb nvarchar(100),
    StateID int,
    PostCode nvarchar(10),
    CallerName nvarchar(200),
    CallerPhone nvarchar(50),
    CallerMobile nvarchar(50),
    CallerEmail nvarchar(200),
    SiteContactName nvarchar(200),
    SiteContactPhone nvarchar(50),
    SiteContactMobile nvarchar(50),
    SiteContactEmail nvarchar(200),
    Member_No nvarchar(50),         -- written as @MemberNo
    Certificate bit,
    ETA int,                        -- minutes
    JobAmount money,
    MaterialSpend money,
    VendorPrice money,
    Status int,                     -- current Enums.JobStatus
    WorkTypeID int,                 -- 1 emergency (default), 2 scheduled, Enums.WorkType 3, 4
    PriorityID int,                 -- Enums.MenuDALDEFENPriority 1-3 / JobPriority 4-6
    VendorID int,                   -- AttachVendorCompany.ID
    UserID int,                     -- the tradesman (written as @TradesmanID)
    InvoiceID int,
    Quote bit,
    MDTComment nvarchar(1000),      -- read back as Comments
    JC_Code nvarchar(50),           -- completion code
    AsbestosFound bit,
    ContactedAboutSurvey bit,
    WillingToDoSurvey bit,
    JRCVD_DateTime datetime,        -- received (creation)
    JREF_DateTime datetime,         -- reference
    DP_DateTime datetime,           -- dispatched
    AC_DateTime datetime,           -- accepted by the vendor
    JR_DateTime datetime,           -- rejected by the vendor
    ER_DateTime datetime,           -- en route
    AR_DateTime datetime,           -- arrived
    IN_DateTime datetime,           -- investigation
    ASBREPREQ_DateTime datetime,    -- asbestos report requested
    ASBREPRCVD_DateTime datetime,   -- asbestos report received
    EX_DateTime datetime,           -- excess collected
    JC_DateTime datetime,           -- completed
    IV_DateTime datetime,           -- invoiced
    IC_DateTime datetime            -- invoice confirmed
)
GO
CREATE INDEX IX_DALDEFENJobView_JobNo ON DALDEFENJobView (Job_No)
GO

-- Status history: one row per transition (prINS_DALDEFENJobViewStatus / RegisteredStatus).
CREATE TABLE DALDEFENJobViewStatus (
    ID INTEGER PRIMARY KEY,
    JobID int NOT NULL,             -- DALDEFENJobView.ID
    StatusID int NOT NULL,          -- Enums.JobStatus
    InsertedByID int,
    InsertedDate datetime           -- when the status was reached
)
GO
CREATE INDEX IX_DALDEFENJobViewStatus_Job ON DALDEFENJobViewStatus (JobID)
GO

-- Job notes.
CREATE TABLE DALDEFENJobViewNote (
    ID INTEGER PRIMARY KEY,
    JobViewID int NOT NULL,
    Notes nvarchar(max),
    Internal bit,
    NoteTypeID int,                 -- Enums.JobNoteTypes
    AddedBy nvarchar(100),          -- login name
    DateAdded datetime
)
GO
CREATE INDEX IX_DALDEFENJobViewNote_Job ON DALDEFENJobViewNote (JobViewID)
GO

-- Scheduled-works details: at most one row per job.
CREATE TABLE DALDEFENJobViewScheduled (
    ID INTEGER PRIMARY KEY,
    JobID int NOT NULL UNIQUE,
    EmergencyID int,
    QuoteAttached bit,
    ScopeAttached bit,
    AppointmentDate datetime,
    AppointmentTimeslotID int,
    VendorQuoteText nvarchar(2000),
    ScopeOfWork nvarchar(max),
    ScopeTypeID int,
    AdminHours decimal(18,2),
    AdminRate decimal(18,2),
    AdminUser int,
    QuotePrice decimal(18,2),
    QuoteMarkup decimal(18,4),
    HourlyRate decimal(18,2),
    MaterialsMarkup decimal(18,4),
    PaymentTypeID int,
    LostReasonID int,
    InsertedByID int,
    InsertedDate datetime
)
GO

-- Job relations (Enums.JobRelationshipTypes: 1 ReAllocatedTrade, 2 FollowOnScheduledWork).
CREATE TABLE DALDEFENRelatedJobs (
    ID INTEGER PRIMARY KEY,
    ParentJobID int NOT NULL,
    RelatedJobID int NOT NULL,
    RelationshipTypeID int NOT NULL,
    InsertedByID int,
    InsertedDate datetime
)
GO

-- ---------------------------------------------------------------------------------------------
-- Look-up lists (IDs match Enums.vb)
-- ---------------------------------------------------------------------------------------------
CREATE TABLE MenuDALDEFENJobViewStatus (
    ID INTEGER PRIMARY KEY,         -- Enums.JobStatus
    Description nvarchar(50),
    Status bit,                     -- active
    Viewable bit,
    ListOrder int
)
GO
INSERT INTO MenuDALDEFENJobViewStatus (ID, Description, Status, Viewable, ListOrder) VALUES
 (1, 'WIP', 1, 1, 1), (2, 'Completed', 1, 1, 2), (3, 'Invoiced', 1, 1, 3), (4, 'Lost', 1, 1, 4),
 (5, 'Registered', 1, 1, 5), (6, 'Awaiting Quote', 1, 1, 6), (7, 'Received Quote', 1, 1, 7),
 (8, 'Provided Quote', 1, 1, 8), (9, 'Scheduled', 1, 1, 9), (10, 'Arrived', 1, 1, 10),
 (11, 'WIP Scheduled', 1, 1, 11), (12, 'By Day Timeslot', 1, 0, 12), (13, 'Held', 1, 1, 13),
 (14, 'Enroute', 1, 1, 14), (15, 'Awaiting Test', 1, 1, 15), (16, 'Invoice Confirmed', 1, 1, 16),
 (17, 'Approval Required', 1, 1, 17), (18, 'Quote Required', 1, 1, 18), (19, 'Call Out Fee Owed', 1, 1, 19),
 (20, 'Dangers Found', 1, 1, 20), (21, 'Quote Needed Decision', 1, 1, 21)
GO

CREATE TABLE MenuDALDEFENJobNoteType (
    ID INTEGER PRIMARY KEY,         -- Enums.JobNoteTypes
    Name nvarchar(50),
    Internal bit,                   -- default Internal flag of a note of this type
    Status bit,
    ListOrder int
)
GO
INSERT INTO MenuDALDEFENJobNoteType (ID, Name, Internal, Status, ListOrder) VALUES
 (1, 'ETA Change', 0, 1, 1), (2, 'Price Change', 0, 1, 2), (3, 'Call Script', 1, 1, 3),
 (4, 'General Internal', 1, 1, 4), (5, 'Document', 0, 1, 5), (6, 'Internal Email Sent', 1, 1, 6),
 (7, 'Note Access Change', 1, 1, 7), (8, 'Cost Change', 1, 1, 8), (9, 'Lost Reason', 0, 1, 9),
 (17, 'Email Sent', 0, 1, 17), (30, 'Data Change', 1, 1, 30), (31, 'General', 0, 1, 31),
 (33, 'Status Change', 0, 1, 33), (39, 'SMS Sent', 0, 1, 39), (42, 'Dangers On Site', 0, 1, 42),
 (43, 'Recommendations', 0, 1, 43), (45, 'Additional Comments', 0, 1, 45), (46, 'Task Items', 0, 1, 46),
 (47, 'Excess Payment Type', 0, 1, 47), (48, 'OHS Note', 0, 1, 48), (49, 'Asbestos Note', 0, 1, 49)
GO

-- Lost reasons; their IDs are also the EasyBuild sub-status IDs (Enums.LostJobReasons).
CREATE TABLE MenuDALDEFENLostReason (
    ID INTEGER PRIMARY KEY,
    Name nvarchar(100),
    Status bit,
    ListOrder int,
    InsertedByID int,
    InsertedDate datetime
)
GO
INSERT INTO MenuDALDEFENLostReason (ID, Name, Status, ListOrder, InsertedByID, InsertedDate) VALUES
 (20, 'Used Own Contractor', 1, 1, 1, '2024-01-01 00:00:00'),
 (22, 'Job Cancelled', 1, 2, 1, '2024-01-01 00:00:00'),
 (36, 'Unsuccessful - Price', 1, 3, 1, '2024-01-01 00:00:00'),
 (37, 'Unsuccessful - Timeframe', 1, 4, 1, '2024-01-01 00:00:00'),
 (38, 'Unsuccessful - Quality', 1, 5, 1, '2024-01-01 00:00:00'),
 (39, 'Unable To Meet Requirements', 1, 6, 1, '2024-01-01 00:00:00'),
 (40, 'Call Out Only', 1, 7, 1, '2024-01-01 00:00:00')
GO

CREATE TABLE MenuDALDEFENPaymentType (
    ID INTEGER PRIMARY KEY,         -- Enums.PaymentType
    Name nvarchar(50),
    Status bit,
    ListOrder int,
    UsesPaymentGateway bit
)
GO
INSERT INTO MenuDALDEFENPaymentType (ID, Name, Status, ListOrder, UsesPaymentGateway) VALUES
 (1, 'Cash', 1, 1, 0), (2, 'Cheque', 1, 2, 0), (3, 'Direct Debit', 1, 3, 0), (4, 'Credit Card', 1, 4, 1)
GO

CREATE TABLE MenuDALDEFENPriority (
    ID INTEGER PRIMARY KEY,         -- Enums.MenuDALDEFENPriority 1-3, Enums.JobPriority 4-6
    Name nvarchar(50),
    ETA decimal(18,2),              -- minutes
    Status bit,
    ListOrder int
)
GO
INSERT INTO MenuDALDEFENPriority (ID, Name, ETA, Status, ListOrder) VALUES
 (1, 'Critical', 120, 1, 1), (2, 'Semi Critical', 240, 1, 2), (3, 'Non Critical', 1440, 1, 3),
 (4, 'Estimated', 2880, 1, 4), (5, 'Urgent', 240, 1, 5), (6, 'Arrange', 10080, 1, 6)
GO

CREATE TABLE MenuDALDEFENScopeType (
    ID INTEGER PRIMARY KEY,
    Name nvarchar(50),
    Status bit,
    ListOrder int,
    PriceTypeID int                 -- Enums.ScheduledJobPriceType 1 VendorQuote, 2 T&M, 3 SetPrice
)
GO
INSERT INTO MenuDALDEFENScopeType (ID, Name, Status, ListOrder, PriceTypeID) VALUES
 (1, 'Vendor Quote', 1, 1, 1), (2, 'Time and Materials', 1, 2, 2), (3, 'Set Price', 1, 3, 3)
GO

-- ---------------------------------------------------------------------------------------------
-- EasyBuild job tables
-- ---------------------------------------------------------------------------------------------
-- Internal companies; 66 is Zaldenix (Enums.ZaldenixCompanyID). FilePath = the project directory root.
CREATE TABLE AttachCompany (
    ID INTEGER PRIMARY KEY,
    Name nvarchar(100),
    FilePath nvarchar(260)
)
GO
INSERT INTO AttachCompany (ID, Name, FilePath) VALUES (66, 'Zaldenix', '\\easybuild\projects\Zaldenix')
GO

-- The EasyBuild job, its site address and its current status / sub-status.
CREATE TABLE AttachJobDetails (
    ID INTEGER PRIMARY KEY,
    ProjectID nvarchar(20),
    Title nvarchar(400),
    CompanyID int,
    DivisionID int,
    StatusID int,                   -- Enums.EasyBuildJobStatus
    SubStatusID int,                -- lost-reason IDs
    ScopeID int,
    ProductTypeID int,
    CoverTypeID int,
    BuildingTypeID int,
    OriginatorID int,
    OnSellToID int,
    ReportFee int,
    JobDescription nvarchar(max),
    FlashNotes nvarchar(max),
    ExcessStatusID int,             -- Enums.ExcessStatusTypeID
    ExcessAmount money,
    ReferenceNumber nvarchar(50),
    PolicyNumber nvarchar(50),
    ClaimNumber nvarchar(50),
    PurchaseOrder nvarchar(50),
    QuoteDueDate datetime,
    ExternalSourceID int,
    StreetNumber nvarchar(20),
    StreetName nvarchar(100),
    StreetTypeID int,
    SuburbID int,
    StateID int,
    PostCode nvarchar(10),
    CountryID int,
    CoOrdinatorID int,
    EstimatorID int,
    EstimatorAdminID int,
    ManagerID int,
    OpportunityOwnerID int,
    SupervisorID int,
    InheritedFromID int,
    AddedByID int,
    AdjusterContactID int,
    InsuranceContactID int,
    CatEventID int,
    InsertedDate datetime
)
GO

CREATE TABLE AttachJobDetailsImportantDates (
    JobID INTEGER PRIMARY KEY,      -- AttachJobDetails.ID
    DateOfLoss datetime,
    PracticalCompletionDate datetime
)
GO

CREATE TABLE AttachJobDetailsBudget (
    JobID INTEGER PRIMARY KEY,      -- AttachJobDetails.ID
    QuotedAmount money,
    RevisedQuotedAmount money,
    ExpectedMarkup decimal(18,4)    -- a ratio, e.g. 0.25
)
GO

CREATE TABLE AttachJobStatus (
    ID INTEGER PRIMARY KEY,
    JobID int NOT NULL,
    StatusID int NOT NULL,
    InsertedByID int,
    InsertedDate datetime
)
GO

CREATE TABLE AttachJobSubStatus (
    ID INTEGER PRIMARY KEY,
    JobID int NOT NULL,
    SubStatusID int NOT NULL,
    InsertedByID int,
    InsertedDate datetime
)
GO

-- EasyBuild job contacts. PrimaryContact = the key contact (caller), JobContact = the nominated site contact.
CREATE TABLE AttachJobContact (
    ID INTEGER PRIMARY KEY,
    JobID int NOT NULL,
    TypeID int,
    IndComp int,
    ABN nvarchar(20),
    ClientContactID int,
    Notes nvarchar(1000),
    AddedByID int,
    Fax nvarchar(50),
    Phone2 nvarchar(50),
    CountryID int,
    StreetNumber nvarchar(20),
    StreetName nvarchar(100),
    StreetTypeID int,
    SuburbID int,
    StateID int,
    PostCode nvarchar(10),
    PrimaryContact bit,
    JobContact bit,
    CompanyName nvarchar(200),
    SalutationID int,
    FirstName nvarchar(100),
    LastName nvarchar(100),
    Phone1 nvarchar(50),
    Mobile nvarchar(50),
    Email nvarchar(200),
    InsertedDate datetime
)
GO

CREATE TABLE AttachJobNote (
    ID INTEGER PRIMARY KEY,
    JobID int NOT NULL,
    TypeID int,                     -- e.g. 77 glass details
    Note nvarchar(max),
    ShowToClient bit,
    AddToReport bit,
    VendorID int,
    InsertedByID int,
    InsertedDate datetime
)
GO

CREATE TABLE AttachJobDocument (
    ID INTEGER PRIMARY KEY,
    JobID int NOT NULL,
    TypeID int,
    CaseID int,
    FilePath nvarchar(260),         -- file name
    DocumentFile varbinary(max),
    ShowToClient bit,
    VendorID int,
    InsertedByID int,
    InsertedDate datetime
)
GO

-- =============================================================================================
-- Procedures: the EasyService job
-- =============================================================================================

-- Next job number: yyMM of @JobCreated followed by a 4-digit sequence within that month, counted
-- over the jobs whose JobSource is in @JobSources (copies, which carry an "R" suffix, are skipped).
CREATE PROCEDURE prSEL_DALDEFENNextJobNo @JobCreated datetime, @JobSources KeyList READONLY, @NewJobNo varchar(40) OUTPUT AS
SELECT substr(strftime('%Y%m', @JobCreated), 3) || printf('%04d', IFNULL(MAX(CAST(substr(Job_No, 5) AS INTEGER)), 0) + 1) AS [@NewJobNo]
FROM DALDEFENJobView
WHERE JobSource IN (SELECT ID FROM JobSources)
  AND length(Job_No) = 8 AND substr(Job_No, 1, 4) = substr(strftime('%Y%m', @JobCreated), 3)
  AND Job_No NOT GLOB '*[^0-9]*';
GO

CREATE PROCEDURE prINS_DALDEFENJob @CallerName nvarchar(200) = NULL, @CallerPhone nvarchar(50) = NULL,
    @CallerMobile nvarchar(50) = NULL, @CallerEmail nvarchar(200) = NULL, @SiteContactName nvarchar(200) = NULL,
    @SiteContactPhone nvarchar(50) = NULL, @SiteContactMobile nvarchar(50) = NULL, @SiteContactEmail nvarchar(200) = NULL,
    @ClientID int = NULL, @MemberNo nvarchar(50) = NULL, @JobTypeID int = NULL, @JobType nvarchar(100) = NULL,
    @Address nvarchar(200) = NULL, @SuburbID int = NULL, @Suburb nvarchar(100) = NULL, @PostCode nvarchar(10) = NULL,
    @ETA int = NULL, @StateID int = NULL, @EasyBuildID int = NULL, @Job_No nvarchar(40) = NULL,
    @JRCVD_DateTime datetime = NULL, @JREF_DateTime datetime = NULL, @JobAmount money = NULL, @Status int = NULL,
    @JobSource int = NULL, @WorkTypeID int = NULL, @PriorityID int = NULL, @VendorID int = NULL,
    @TradesmanID int = NULL, @NewJobID int = NULL OUTPUT AS
INSERT INTO DALDEFENJobView (CallerName, CallerPhone, CallerMobile, CallerEmail, SiteContactName, SiteContactPhone,
    SiteContactMobile, SiteContactEmail, ClientCompanyID, Member_No, JobTypeID, JobType, Address, SuburbID, Suburb,
    PostCode, ETA, StateID, EasyBuildID, Job_No, JRCVD_DateTime, JREF_DateTime, JobAmount, Status, JobSource,
    WorkTypeID, PriorityID, VendorID, UserID, Certificate, AsbestosFound)
VALUES (@CallerName, @CallerPhone, @CallerMobile, @CallerEmail, @SiteContactName, @SiteContactPhone,
    @SiteContactMobile, @SiteContactEmail, @ClientID, @MemberNo, NULLIF(@JobTypeID, 0), @JobType, @Address,
    NULLIF(@SuburbID, 0), @Suburb, @PostCode, @ETA, NULLIF(@StateID, 0), NULLIF(@EasyBuildID, 0), @Job_No,
    @JRCVD_DateTime, @JREF_DateTime, @JobAmount, @Status, @JobSource, @WorkTypeID, NULLIF(@PriorityID, 0),
    NULLIF(@VendorID, 0), NULLIF(@TradesmanID, 0), 0, 0);
SELECT last_insert_rowid() AS [@NewJobID];
GO

-- Save: address, caller, site contact, certificate and job type. A SuburbID/StateID/JobTypeID left
-- out (0 in the caller) is stored as NULL, which Load reads back as 0 / the free-text value.
CREATE PROCEDURE prUPD_DALDEFENJobView @ID int, @Address nvarchar(200) = NULL, @Suburb nvarchar(100) = NULL,
    @PostCode nvarchar(10) = NULL, @CallerName nvarchar(200) = NULL, @CallerPhone nvarchar(50) = NULL,
    @MemberNo nvarchar(50) = NULL, @JobType nvarchar(100) = NULL, @Certificate int = 0,
    @CallerMobile nvarchar(50) = NULL, @CallerEmail nvarchar(200) = NULL, @SiteContactName nvarchar(200) = NULL,
    @SiteContactPhone nvarchar(50) = NULL, @SiteContactMobile nvarchar(50) = NULL, @SiteContactEmail nvarchar(200) = NULL,
    @SuburbID int = NULL, @StateID int = NULL, @JobTypeID int = NULL AS
UPDATE DALDEFENJobView SET Address = NULLIF(@Address, ''), Suburb = NULLIF(@Suburb, ''), PostCode = NULLIF(@PostCode, ''),
    CallerName = NULLIF(@CallerName, ''), CallerPhone = @CallerPhone, Member_No = @MemberNo,
    JobType = NULLIF(@JobType, ''), Certificate = @Certificate, CallerMobile = @CallerMobile, CallerEmail = @CallerEmail,
    SiteContactName = @SiteContactName, SiteContactPhone = @SiteContactPhone, SiteContactMobile = @SiteContactMobile,
    SiteContactEmail = @SiteContactEmail, SuburbID = @SuburbID, StateID = @StateID, JobTypeID = @JobTypeID
WHERE ID = @ID;
GO

CREATE PROCEDURE prUPD_DALDEFENJobViewETA @ID int, @ETA int AS
UPDATE DALDEFENJobView SET ETA = @ETA WHERE ID = @ID;
GO

-- A status transition: a history row, and the job's current status follows it.
CREATE PROCEDURE prINS_DALDEFENJobViewStatus @JobID int, @StatusID int, @InsertedByID int = NULL AS
INSERT INTO DALDEFENJobViewStatus (JobID, StatusID, InsertedByID, InsertedDate) VALUES (@JobID, @StatusID, @InsertedByID, GETDATE());
UPDATE DALDEFENJobView SET Status = @StatusID WHERE ID = @JobID;
GO

-- A back-dated Registered (5) history row; the current status is not changed.
CREATE PROCEDURE prINS_DALDEFENJobViewRegisteredStatus @JobID int, @InsertedDate datetime, @InsertedByID int = NULL AS
INSERT INTO DALDEFENJobViewStatus (JobID, StatusID, InsertedByID, InsertedDate) VALUES (@JobID, 5, @InsertedByID, @InsertedDate);
GO

-- The job's scheduled-details row; a second call for the same job leaves the existing row.
CREATE PROCEDURE prINS_DALDEFENJobViewScheduled @JobID int, @InsertedByID int = NULL AS
INSERT INTO DALDEFENJobViewScheduled (JobID, QuoteAttached, ScopeAttached, InsertedByID, InsertedDate)
SELECT @JobID, 0, 0, @InsertedByID, GETDATE()
WHERE NOT EXISTS (SELECT 1 FROM DALDEFENJobViewScheduled WHERE JobID = @JobID);
GO

CREATE PROCEDURE prINS_DALDEFENJobViewNote @JobViewID int, @Notes nvarchar(max) = NULL, @Internal bit = 0,
    @NoteTypeID int = NULL, @AddedBy nvarchar(100) = NULL AS
INSERT INTO DALDEFENJobViewNote (JobViewID, Notes, Internal, NoteTypeID, AddedBy, DateAdded)
VALUES (@JobViewID, @Notes, @Internal, @NoteTypeID, @AddedBy, GETDATE());
GO

CREATE PROCEDURE prINS_DALDEFENRelatedJobs @ParentJobID int, @RelatedJobID int, @RelationshipTypeID int, @InsertedByID int = NULL AS
INSERT INTO DALDEFENRelatedJobs (ParentJobID, RelatedJobID, RelationshipTypeID, InsertedByID, InsertedDate)
VALUES (@ParentJobID, @RelatedJobID, @RelationshipTypeID, @InsertedByID, GETDATE());
GO

-- =============================================================================================
-- Procedures: look-up lists (filter by @ID when given; active rows only when @Status = 1)
-- =============================================================================================
CREATE PROCEDURE prSEL_MenuDALDEFENJobNoteType @ID int = NULL, @Status bit = NULL AS
SELECT ID, Name, Internal, Status, ListOrder FROM MenuDALDEFENJobNoteType
WHERE (@ID IS NULL OR ID = @ID) AND (IFNULL(@Status, 0) = 0 OR Status = 1) ORDER BY ListOrder, ID;
GO
CREATE PROCEDURE prSEL_MenuDALDEFENLostReason @ID int = NULL, @Status bit = NULL AS
SELECT ID, Name, Status, ListOrder, InsertedByID, InsertedDate FROM MenuDALDEFENLostReason
WHERE (@ID IS NULL OR ID = @ID) AND (IFNULL(@Status, 0) = 0 OR Status = 1) ORDER BY ListOrder, ID;
GO
CREATE PROCEDURE prSEL_MenuDALDEFENPaymentType @ID int = NULL, @Status bit = NULL AS
SELECT ID, Name, Status, ListOrder, UsesPaymentGateway FROM MenuDALDEFENPaymentType
WHERE (@ID IS NULL OR ID = @ID) AND (IFNULL(@Status, 0) = 0 OR Status = 1) ORDER BY ListOrder, ID;
GO
CREATE PROCEDURE prSEL_MenuDALDEFENPriority @ID int = NULL, @Status bit = NULL AS
SELECT ID, Name, ETA, Status, ListOrder FROM MenuDALDEFENPriority
WHERE (@ID IS NULL OR ID = @ID) AND (IFNULL(@Status, 0) = 0 OR Status = 1) ORDER BY ListOrder, ID;
GO
CREATE PROCEDURE prSEL_MenuDALDEFENScopeType @ID int = NULL, @Status bit = NULL AS
SELECT ID, Name, Status, ListOrder, PriceTypeID FROM MenuDALDEFENScopeType
WHERE (@ID IS NULL OR ID = @ID) AND (IFNULL(@Status, 0) = 0 OR Status = 1) ORDER BY ListOrder, ID;
GO

-- =============================================================================================
-- Procedures: the EasyBuild job
-- =============================================================================================
-- A new EasyBuild job with its ProjectID ('ZS' + 6-digit ID), important-dates row and first
-- status-history row. IDs of 0 (staff, suburb, state, contacts) are stored as NULL.
CREATE PROCEDURE prINS_Job @Title nvarchar(400) = NULL, @CompanyID int = NULL, @DivisionID int = NULL,
    @StatusID int = NULL, @ScopeID int = NULL, @ProductTypeID int = NULL, @CoverTypeID int = NULL,
    @BuildingTypeID int = NULL, @OriginatorID int = NULL, @OnSellToID int = NULL, @ReportFee int = NULL,
    @JobDescription nvarchar(max) = NULL, @FlashNotes nvarchar(max) = NULL, @ExcessStatusID int = NULL,
    @ExcessAmount money = NULL, @ReferenceNumber nvarchar(50) = NULL, @PolicyNumber nvarchar(50) = NULL,
    @ClaimNumber nvarchar(50) = NULL, @PurchaseOrder nvarchar(50) = NULL, @QuoteDueDate datetime = NULL,
    @StreetNumber nvarchar(20) = NULL, @StreetName nvarchar(100) = NULL, @StreetTypeID int = NULL,
    @SuburbID int = NULL, @StateID int = NULL, @PostCode nvarchar(10) = NULL, @CountryID int = NULL,
    @CoOrdinatorID int = NULL, @EstimatorID int = NULL, @EstimatorAdminID int = NULL, @ManagerID int = NULL,
    @OpportunityOwnerID int = NULL, @SupervisorID int = NULL, @InheritedFromID int = NULL, @AddedByID int = NULL,
    @AdjusterContactID int = NULL, @InsuranceContactID int = NULL, @DateOfLoss datetime = NULL,
    @CatEventID int = NULL, @NewJobID int = NULL OUTPUT AS
INSERT INTO AttachJobDetails (Title, CompanyID, DivisionID, StatusID, ScopeID, ProductTypeID, CoverTypeID,
    BuildingTypeID, OriginatorID, OnSellToID, ReportFee, JobDescription, FlashNotes, ExcessStatusID, ExcessAmount,
    ReferenceNumber, PolicyNumber, ClaimNumber, PurchaseOrder, QuoteDueDate, StreetNumber, StreetName, StreetTypeID,
    SuburbID, StateID, PostCode, CountryID, CoOrdinatorID, EstimatorID, EstimatorAdminID, ManagerID,
    OpportunityOwnerID, SupervisorID, InheritedFromID, AddedByID, AdjusterContactID, InsuranceContactID, CatEventID,
    InsertedDate)
VALUES (@Title, NULLIF(@CompanyID, 0), @DivisionID, @StatusID, @ScopeID, @ProductTypeID, @CoverTypeID,
    @BuildingTypeID, @OriginatorID, @OnSellToID, @ReportFee, @JobDescription, @FlashNotes, @ExcessStatusID, @ExcessAmount,
    @ReferenceNumber, @PolicyNumber, @ClaimNumber, @PurchaseOrder, @QuoteDueDate, @StreetNumber, @StreetName,
    NULLIF(@StreetTypeID, 0), NULLIF(@SuburbID, 0), NULLIF(@StateID, 0), @PostCode, @CountryID,
    NULLIF(@CoOrdinatorID, 0), NULLIF(@EstimatorID, 0), NULLIF(@EstimatorAdminID, 0), NULLIF(@ManagerID, 0),
    NULLIF(@OpportunityOwnerID, 0), NULLIF(@SupervisorID, 0), NULLIF(@InheritedFromID, 0), NULLIF(@AddedByID, 0),
    NULLIF(@AdjusterContactID, 0), NULLIF(@InsuranceContactID, 0), @CatEventID, GETDATE());
SELECT last_insert_rowid() AS [@NewJobID];
UPDATE AttachJobDetails SET ProjectID = 'ZS' || printf('%06d', ID) WHERE ID = @NewJobID;
INSERT INTO AttachJobDetailsImportantDates (JobID, DateOfLoss) VALUES (@NewJobID, @DateOfLoss);
INSERT INTO AttachJobStatus (JobID, StatusID, InsertedByID, InsertedDate) VALUES (@NewJobID, @StatusID, NULLIF(@AddedByID, 0), GETDATE());
GO

-- Extra EasyBuild job fields (the caller names these parameters without "@").
CREATE PROCEDURE prUPD_JobDetailsAdditional @JobID int, @PurchaseOrder nvarchar(50) = NULL, @PolicyNumber nvarchar(50) = NULL,
    @ClaimNumber nvarchar(50) = NULL, @ExternalSourceID int = NULL, @QuoteDueDate datetime = NULL, @DateOfLoss datetime = NULL AS
UPDATE AttachJobDetails SET PurchaseOrder = @PurchaseOrder, PolicyNumber = @PolicyNumber, ClaimNumber = @ClaimNumber,
    ExternalSourceID = @ExternalSourceID, QuoteDueDate = @QuoteDueDate
WHERE ID = @JobID;
INSERT INTO AttachJobDetailsImportantDates (JobID, DateOfLoss) VALUES (@JobID, @DateOfLoss)
    ON CONFLICT (JobID) DO UPDATE SET DateOfLoss = excluded.DateOfLoss;
GO

CREATE PROCEDURE prUPD_DALDEFENJobBudgetQuote @JobID int, @QuotedAmount money = 0, @RevisedQuotedAmount money = 0, @ExpectedMarkup decimal(18,4) = 0 AS
INSERT INTO AttachJobDetailsBudget (JobID, QuotedAmount, RevisedQuotedAmount, ExpectedMarkup)
VALUES (@JobID, @QuotedAmount, @RevisedQuotedAmount, @ExpectedMarkup)
    ON CONFLICT (JobID) DO UPDATE SET QuotedAmount = excluded.QuotedAmount,
        RevisedQuotedAmount = excluded.RevisedQuotedAmount, ExpectedMarkup = excluded.ExpectedMarkup;
GO

CREATE PROCEDURE prUPD_JobDetailsBudgetMarkup @JobID int, @expectedMarkup decimal(18,4) AS
INSERT INTO AttachJobDetailsBudget (JobID, QuotedAmount, RevisedQuotedAmount, ExpectedMarkup) VALUES (@JobID, 0, 0, @expectedMarkup)
    ON CONFLICT (JobID) DO UPDATE SET ExpectedMarkup = excluded.ExpectedMarkup;
GO

CREATE PROCEDURE prUPD_JobDetailsImportantDatesPracticalCompletionDate @JobID int, @PracticalCompletionDate datetime AS
INSERT INTO AttachJobDetailsImportantDates (JobID, PracticalCompletionDate) VALUES (@JobID, @PracticalCompletionDate)
    ON CONFLICT (JobID) DO UPDATE SET PracticalCompletionDate = excluded.PracticalCompletionDate;
GO

CREATE PROCEDURE prUPD_JobDetailsStatus @JobID int, @StatusID int AS
UPDATE AttachJobDetails SET StatusID = @StatusID WHERE ID = @JobID;
GO
CREATE PROCEDURE prINS_JobStatus @JobID int, @StatusID int, @InsertedByID int = NULL AS
INSERT INTO AttachJobStatus (JobID, StatusID, InsertedByID, InsertedDate) SELECT @JobID, @StatusID, @InsertedByID, GETDATE() WHERE @JobID <> 0;
GO
-- Sub-status 0 means "none".
CREATE PROCEDURE prUPD_JobDetailsSubStatus @JobID int, @SubStatusID int AS
UPDATE AttachJobDetails SET SubStatusID = NULLIF(@SubStatusID, 0) WHERE ID = @JobID;
GO
CREATE PROCEDURE prINS_JobSubStatus @JobID int, @SubStatusID int, @InsertedByID int = NULL AS
INSERT INTO AttachJobSubStatus (JobID, SubStatusID, InsertedByID, InsertedDate)
SELECT @JobID, @SubStatusID, @InsertedByID, GETDATE() WHERE @JobID <> 0 AND @SubStatusID <> 0;
GO

CREATE PROCEDURE prINS_JobContact @JobID int, @TypeID int = NULL, @IndComp int = NULL, @ABN nvarchar(20) = NULL,
    @ClientContactID int = NULL, @Notes nvarchar(1000) = NULL, @AddedByID int = NULL, @Fax nvarchar(50) = NULL,
    @Phone2 nvarchar(50) = NULL, @CountryID int = NULL, @StreetNumber nvarchar(20) = NULL, @StreetName nvarchar(100) = NULL,
    @StreetTypeID int = NULL, @SuburbID int = NULL, @StateID int = NULL, @PostCode nvarchar(10) = NULL,
    @PrimaryContact bit = 0, @JobContact bit = 0, @CompanyName nvarchar(200) = NULL, @SalutationID int = NULL,
    @FirstName nvarchar(100) = NULL, @LastName nvarchar(100) = NULL, @Phone1 nvarchar(50) = NULL,
    @Mobile nvarchar(50) = NULL, @Email nvarchar(200) = NULL AS
INSERT INTO AttachJobContact (JobID, TypeID, IndComp, ABN, ClientContactID, Notes, AddedByID, Fax, Phone2, CountryID,
    StreetNumber, StreetName, StreetTypeID, SuburbID, StateID, PostCode, PrimaryContact, JobContact, CompanyName,
    SalutationID, FirstName, LastName, Phone1, Mobile, Email, InsertedDate)
VALUES (@JobID, @TypeID, @IndComp, @ABN, @ClientContactID, @Notes, @AddedByID, @Fax, @Phone2, @CountryID,
    @StreetNumber, @StreetName, NULLIF(@StreetTypeID, 0), NULLIF(@SuburbID, 0), NULLIF(@StateID, 0), @PostCode,
    @PrimaryContact, @JobContact, @CompanyName, NULLIF(@SalutationID, 0), @FirstName, @LastName, @Phone1, @Mobile,
    @Email, GETDATE());
GO

CREATE PROCEDURE prINS_JobNote @JobID int, @TypeID int = NULL, @Note nvarchar(max) = NULL, @ShowToClient bit = 0,
    @AddToReport bit = 0, @VendorID int = NULL, @InsertedByID int = NULL AS
INSERT INTO AttachJobNote (JobID, TypeID, Note, ShowToClient, AddToReport, VendorID, InsertedByID, InsertedDate)
VALUES (@JobID, @TypeID, @Note, @ShowToClient, @AddToReport, @VendorID, @InsertedByID, GETDATE());
GO

CREATE PROCEDURE prINS_JobDocument @JobID int, @TypeID int = NULL, @CaseID int = NULL, @FilePath nvarchar(260) = NULL,
    @DocumentFile varbinary(max) = NULL, @ShowToClient bit = 0, @VendorID int = NULL, @InsertedByID int = NULL AS
INSERT INTO AttachJobDocument (JobID, TypeID, CaseID, FilePath, DocumentFile, ShowToClient, VendorID, InsertedByID, InsertedDate)
VALUES (@JobID, @TypeID, @CaseID, @FilePath, @DocumentFile, @ShowToClient, @VendorID, @InsertedByID, GETDATE());
GO

CREATE PROCEDURE prSEL_JobDetailsByID @ID int AS
SELECT jd.*, b.QuotedAmount, b.RevisedQuotedAmount, b.ExpectedMarkup
FROM AttachJobDetails jd LEFT JOIN AttachJobDetailsBudget b ON b.JobID = jd.ID
WHERE jd.ID = @ID;
GO

CREATE PROCEDURE prSEL_JobDetailsImportantDatesByJobID @JobID int AS
SELECT jd.ID AS JobID, d.DateOfLoss, d.PracticalCompletionDate
FROM AttachJobDetails jd LEFT JOIN AttachJobDetailsImportantDates d ON d.JobID = jd.ID
WHERE jd.ID = @JobID;
GO

-- The EasyBuild job's notes of one type, oldest first.
CREATE PROCEDURE prSEL_JobNotesByJobIDAndTypeID @JobID int, @TypeID int AS
SELECT ID, JobID, TypeID, Note, ShowToClient, AddToReport, VendorID, InsertedByID, InsertedDate
FROM AttachJobNote WHERE JobID = @JobID AND TypeID = @TypeID ORDER BY InsertedDate, ID;
GO

-- Every contact of the EasyBuild job; KeyContact = PrimaryContact, NominatedContact = JobContact.
CREATE PROCEDURE prSEL_JobContactsByJobID @JobID int AS
SELECT ID, JobID, TypeID, PrimaryContact AS KeyContact, JobContact AS NominatedContact, SalutationID, FirstName,
    LastName, StreetNumber, StreetName, StreetTypeID, SuburbID, StateID, PostCode, CompanyName, Phone1, Mobile, Email
FROM AttachJobContact WHERE JobID = @JobID ORDER BY ID;
GO

-- The job read model: the job row joined to its suburb, state, job type and group, client, status
-- and EasyBuild job. AR_DateTime is returned twice (ArrivalTime for Load, AR_DateTime for GetArrivalTime).
CREATE PROCEDURE prSEL_DALDEFENJobViewByID @ID int AS
SELECT jv.ID, jv.Job_No, jd.ProjectID, jv.JRCVD_DateTime AS CreateDateTime, jv.JREF_DateTime AS ReferenceDateTime,
    jv.CallerName, jv.CallerPhone, jv.Member_No, jv.Address, jv.SuburbID, jv.Suburb, sub.Name AS SuburbName,
    jv.StateID, st.Code AS StateName, jv.PostCode,
    jv.DP_DateTime AS DispatchTime, jv.AC_DateTime AS AcceptanceTime, jv.JR_DateTime AS RejectionTime,
    jv.ER_DateTime AS EnRouteTime, jv.AR_DateTime AS ArrivalTime, jv.AR_DateTime,
    jv.ASBREPREQ_DateTime AS AsbestosReportRequestedTime, jv.ASBREPRCVD_DateTime AS AsbestosReportReceivedTime,
    jv.JC_DateTime AS CompleteTime, jv.JC_Code AS CompleteCode, jv.ETA, jv.JobAmount,
    s.Description AS Status, jv.Status AS StatusID, jv.MDTComment AS Comments, jv.MaterialSpend AS Materialspend,
    jv.Certificate, jv.InvoiceID, jv.ClientCompanyID, cc.Name AS ClientCompanyName,
    jv.JobTypeID, jv.JobType, jt.Code AS JobTypeCode, jtg.Code AS JobTypeGroupCode,
    jv.CallerMobile, jv.CallerEmail, jv.SiteContactName, jv.SiteContactPhone, jv.SiteContactMobile, jv.SiteContactEmail,
    jv.VendorPrice, jv.WorkTypeID, jv.VendorID, jd.ExcessAmount, jv.EasyBuildID, jd.PurchaseOrder, jv.PriorityID,
    jv.AsbestosFound
FROM DALDEFENJobView jv
    LEFT JOIN AttachJobDetails jd ON jd.ID = jv.EasyBuildID
    LEFT JOIN AttachMenuCountryStateCitySuburb sub ON sub.ID = jv.SuburbID
    LEFT JOIN AttachMenuCountryState st ON st.ID = jv.StateID
    LEFT JOIN AttachMenuDALDEFENJobType jt ON jt.ID = jv.JobTypeID
    LEFT JOIN AttachMenuJobTypeGroup jtg ON jtg.ID = jt.JobTypeGroupID
    LEFT JOIN AttachClientCompany cc ON cc.ID = jv.ClientCompanyID
    LEFT JOIN MenuDALDEFENJobViewStatus s ON s.ID = jv.Status
WHERE jv.ID = @ID;
GO

-- The EasyBuild job's site address (both procedure names are used by the library).
CREATE VIEW JobSiteAddress AS
SELECT jd.ID AS JobID, jd.StreetNumber, jd.StreetName, jd.StreetTypeID, stt.Code AS StreetType, jd.SuburbID,
    sub.Name AS Suburb, jd.StateID, st.Code AS State, jd.PostCode
FROM AttachJobDetails jd
    LEFT JOIN AttachMenuStreetType stt ON stt.ID = jd.StreetTypeID
    LEFT JOIN AttachMenuCountryStateCitySuburb sub ON sub.ID = jd.SuburbID
    LEFT JOIN AttachMenuCountryState st ON st.ID = jd.StateID
GO
CREATE PROCEDURE prSEL_JobSiteAddressByJobID @JobID int AS
SELECT * FROM JobSiteAddress WHERE JobID = @JobID;
GO
CREATE PROCEDURE prSEL_JobDetailsSiteAddressByJobID @JobID int AS
SELECT * FROM JobSiteAddress WHERE JobID = @JobID;
GO

-- The key (primary) contact's address parts as text.
CREATE PROCEDURE prSEL_JobContactKeyAsString @JobID int AS
SELECT c.StreetNumber, c.StreetName, stt.Code AS StreetType, sub.Name AS Suburb, st.Code AS State, c.PostCode
FROM AttachJobContact c
    LEFT JOIN AttachMenuStreetType stt ON stt.ID = c.StreetTypeID
    LEFT JOIN AttachMenuCountryStateCitySuburb sub ON sub.ID = c.SuburbID
    LEFT JOIN AttachMenuCountryState st ON st.ID = c.StateID
WHERE c.JobID = @JobID AND c.PrimaryContact = 1
ORDER BY c.ID;
GO

-- The EasyBuild job's accounts-payable documents (AttachAPDocumentHeader is in 70_accounting.sql).
CREATE PROCEDURE prSEL_APDocumentsByJobID @JobID int AS
SELECT d.ID, d.JobID, d.ProjectID, d.VendorCompanyID, v.Name AS VendorName, d.Description, d.Amount, d.DocumentDate,
    d.AddedBy, d.Posted
FROM AttachAPDocumentHeader d LEFT JOIN AttachVendorCompany v ON v.ID = d.VendorCompanyID
WHERE d.JobID = @JobID ORDER BY d.DocumentDate, d.ID;
GO
