-- Reference data: states, cities, suburbs, zones, street types, job types and groups, the zone x group
-- ETA matrix, public holidays and client companies (ApplicationServices, AdminData ETA/JobType/Zones/
-- PublicHoliday, ClientData). Other areas join to these tables:
--   AttachMenuCountryState (ID, Name, Code)              state, e.g. 1 'Victoria' 'VIC' (Enums.States)
--   AttachMenuCountryStateCitySuburb (ID, Name, PostCode, StateID, CityID, ZoneID)
--   AttachMenuDALDEFENJobType (ID, Code, Description, JobTypeGroupID, CompanyID, ...)
--   AttachMenuJobTypeGroup (ID, Code, CompanyID, ...)
--   AttachClientCompany (ID, Name, ClientPortalURL)
--   DALDEFENClientContact (ID, ClientID, Name, NominatedZaldenix)
-- Text codes and names compare without regard to case, as under SQL Server's default collation.

CREATE TABLE AttachMenuCountryState (
    ID INTEGER PRIMARY KEY,
    Name nvarchar(50) COLLATE NOCASE,
    Code nvarchar(10) COLLATE NOCASE
);

CREATE TABLE AttachMenuCountryStateCity (
    ID INTEGER PRIMARY KEY,
    Name nvarchar(100) COLLATE NOCASE,
    StateID int,
    PostCode nvarchar(10)
);

CREATE TABLE AttachMenuZone (
    ID INTEGER PRIMARY KEY,
    Name nvarchar(100) COLLATE NOCASE,
    StateID int
);

CREATE TABLE AttachMenuCountryStateCitySuburb (
    ID INTEGER PRIMARY KEY,
    Name nvarchar(100) COLLATE NOCASE,
    PostCode nvarchar(10),
    StateID int,
    CityID int,
    ZoneID int
);

CREATE TABLE AttachMenuStreetType (
    ID INTEGER PRIMARY KEY,
    Code nvarchar(20) COLLATE NOCASE,
    Name nvarchar(50) COLLATE NOCASE,
    Status bit NOT NULL DEFAULT 1
);

CREATE TABLE AttachMenuJobTypeGroup (
    ID INTEGER PRIMARY KEY,
    Code nvarchar(50) COLLATE NOCASE NOT NULL,
    ListOrder int NOT NULL DEFAULT 0,
    Status bit NOT NULL DEFAULT 1,
    InsertedByID int NOT NULL DEFAULT 0,
    InsertedDate datetime,
    CompanyID int NOT NULL
);

CREATE TABLE AttachMenuDALDEFENJobType (
    ID INTEGER PRIMARY KEY,
    Code nvarchar(50) COLLATE NOCASE NOT NULL,
    Description nvarchar(255),
    Status bit NOT NULL DEFAULT 1,
    ListOrder int NOT NULL DEFAULT 0,
    MaterialSpend bit NOT NULL DEFAULT 0,
    JobTypeGroupID int,
    CompanyID int NOT NULL,
    InsertedBy int,
    InsertedDate datetime
);

CREATE TABLE DALDEFENZoneGroupETA (
    ID INTEGER PRIMARY KEY,
    ZoneID int NOT NULL,
    JobTypeGroupID int NOT NULL,
    ETA int NOT NULL,
    InsertedByID int,
    InsertedDate datetime,
    ModifiedByID int,
    ModifiedDate datetime,
    UNIQUE (ZoneID, JobTypeGroupID)
);

CREATE TABLE AttachPublicHoliday (
    ID INTEGER PRIMARY KEY,
    HolidayDate date NOT NULL,
    StateID int NOT NULL,
    Name nvarchar(100)
);

CREATE TABLE AttachClientCompany (
    ID INTEGER PRIMARY KEY,
    Name nvarchar(100) COLLATE NOCASE,
    ClientPortalURL nvarchar(255)
);

-- The client's normal business hours under an internal company, as .NET TimeSpan ticks of the time of day.
CREATE TABLE AttachClientCompanyInternalCompany (
    ID INTEGER PRIMARY KEY,
    ClientCompanyID int NOT NULL,
    CompanyID int NOT NULL,
    StartTimeTicks bigint,
    FinishTimeTicks bigint
);

-- The client's prices and hourly rates per job type group.
CREATE TABLE AttachClientCompanyPrice (
    ID INTEGER PRIMARY KEY,
    ClientCompanyID int NOT NULL,
    CompanyID int NOT NULL,
    JobTypeGroupID int NOT NULL,
    InHoursPrice money,
    OutHoursPrice money,
    PublicHolidayPrice money,
    InHoursHourlyRate money,
    OutHoursHourlyRate money,
    PublicHolidayHourlyRate money
);

CREATE TABLE AttachClientCompanyJobType (
    ID INTEGER PRIMARY KEY,
    ClientCompanyID int NOT NULL,
    CompanyID int NOT NULL,
    JobTypeID int NOT NULL
);

CREATE TABLE DALDEFENClientCompanyWorkTypeMap (
    ID INTEGER PRIMARY KEY,
    EmergencyClientID int NOT NULL,
    ScheduledClientID int
);

CREATE TABLE DALDEFENClientContact (
    ID INTEGER PRIMARY KEY,
    ClientID int NOT NULL,
    Name nvarchar(100),
    NominatedZaldenix bit NOT NULL DEFAULT 0
);

-- Enums.States
INSERT INTO AttachMenuCountryState (ID, Name, Code) VALUES
    (1, 'Victoria', 'VIC'),
    (2, 'New South Wales', 'NSW'),
    (3, 'Queensland', 'QLD'),
    (4, 'Western Australia', 'WA'),
    (5, 'South Australia', 'SA'),
    (6, 'Northern Territory', 'NT'),
    (7, 'Australian Capital Territory', 'ACT'),
    (8, 'Tasmania', 'TAS');
GO

-- ---------- Places ----------

CREATE PROCEDURE prSEL_MenuCountryStateCitySuburbByID @ID int
AS
SELECT ID, Name, PostCode, StateID, CityID, ZoneID
FROM AttachMenuCountryStateCitySuburb
WHERE ID = @ID;
GO

CREATE PROCEDURE prSEL_MenuCountryStateCitySuburbByName @Name nvarchar(100), @PostCode nvarchar(10) = NULL
AS
SELECT ID, Name, PostCode, StateID
FROM AttachMenuCountryStateCitySuburb
WHERE Name = @Name AND (@PostCode IS NULL OR PostCode = @PostCode)
ORDER BY ID;
GO

-- The state's suburbs with the postcode appended to the name.
CREATE PROCEDURE prSEL_MenuCountryStateCitySuburbByStateID @StateID int
AS
SELECT ID, Name || ifnull(' ' || PostCode, '') AS name
FROM AttachMenuCountryStateCitySuburb
WHERE StateID = @StateID
ORDER BY Name, PostCode;
GO

-- The state's suburbs, names only.
CREATE PROCEDURE prSEL_MenuCountryStateCitySuburbByStateIDDS @StateID int
AS
SELECT ID, Name AS name
FROM AttachMenuCountryStateCitySuburb
WHERE StateID = @StateID
ORDER BY Name, PostCode;
GO

CREATE PROCEDURE prSEL_MenuZone
AS
SELECT ID, Name, StateID FROM AttachMenuZone ORDER BY ID;
GO

-- Zones of a state (all when @StateID is left out); no ID or Code column, the caller adds those.
CREATE PROCEDURE prSEL_MenuZoneByStateID @StateID int = NULL
AS
SELECT z.ID AS ZoneID, z.Name AS Zone, s.Code AS State
FROM AttachMenuZone z LEFT JOIN AttachMenuCountryState s ON s.ID = z.StateID
WHERE (@StateID IS NULL OR z.StateID = @StateID)
ORDER BY z.Name;
GO

-- ---------- Zone x job type group ETA ----------

-- The ETA grid: one row per ETA, one Zone-less row per group of the company with no ETA in scope
-- (so every trade gets a column), one Code-less row per zone in scope with no ETA.
CREATE PROCEDURE prSEL_DALDEFENZoneETA @StateID int = NULL, @CompanyID int
AS
SELECT z.ID AS ID, z.ID AS ZoneID, z.Name AS Zone, s.Code AS State, g.Code AS Code, e.ETA AS ETA
FROM DALDEFENZoneGroupETA e
JOIN AttachMenuZone z ON z.ID = e.ZoneID
JOIN AttachMenuJobTypeGroup g ON g.ID = e.JobTypeGroupID
LEFT JOIN AttachMenuCountryState s ON s.ID = z.StateID
WHERE g.CompanyID = @CompanyID AND (@StateID IS NULL OR z.StateID = @StateID)
UNION ALL
SELECT NULL, NULL, NULL, NULL, g.Code, NULL
FROM AttachMenuJobTypeGroup g
WHERE g.CompanyID = @CompanyID
  AND NOT EXISTS (SELECT 1 FROM DALDEFENZoneGroupETA e JOIN AttachMenuZone z ON z.ID = e.ZoneID
                  WHERE e.JobTypeGroupID = g.ID AND (@StateID IS NULL OR z.StateID = @StateID))
UNION ALL
SELECT z.ID, z.ID, z.Name, s.Code, NULL, NULL
FROM AttachMenuZone z LEFT JOIN AttachMenuCountryState s ON s.ID = z.StateID
WHERE (@StateID IS NULL OR z.StateID = @StateID)
  AND NOT EXISTS (SELECT 1 FROM DALDEFENZoneGroupETA e JOIN AttachMenuJobTypeGroup g ON g.ID = e.JobTypeGroupID
                  WHERE e.ZoneID = z.ID AND g.CompanyID = @CompanyID);
GO

-- The ETA of the zone and group; no row when none is set.
CREATE PROCEDURE prSEL_DALDEFENZoneETAByZoneGroup @GroupID int, @ZoneID int
AS
SELECT ETA FROM DALDEFENZoneGroupETA WHERE ZoneID = @ZoneID AND JobTypeGroupID = @GroupID;
GO

CREATE PROCEDURE prSEL_DALDEFENZoneETACountByZoneGroup @GroupID int, @ZoneID int
AS
SELECT COUNT(*) AS ETACount FROM DALDEFENZoneGroupETA WHERE ZoneID = @ZoneID AND JobTypeGroupID = @GroupID;
GO

CREATE PROCEDURE prINS_DALDEFENZoneGroupETA @GroupID int, @ZoneID int, @ETA int, @UserID int
AS
INSERT INTO DALDEFENZoneGroupETA (ZoneID, JobTypeGroupID, ETA, InsertedByID, InsertedDate)
VALUES (@ZoneID, @GroupID, @ETA, @UserID, GETDATE());
GO

CREATE PROCEDURE prUPD_DALDEFENZoneGroupETA @GroupID int, @ZoneID int, @ETA int, @UserID int
AS
UPDATE DALDEFENZoneGroupETA SET ETA = @ETA, ModifiedByID = @UserID, ModifiedDate = GETDATE()
WHERE ZoneID = @ZoneID AND JobTypeGroupID = @GroupID;
GO

-- Every existing ETA of the company's groups, or of its groups in one state's zones.
CREATE PROCEDURE prUPD_DALDEFENZoneGroupETAAll @ETA int, @UserID int, @CompanyID int, @StateID int = NULL
AS
UPDATE DALDEFENZoneGroupETA SET ETA = @ETA, ModifiedByID = @UserID, ModifiedDate = GETDATE()
WHERE JobTypeGroupID IN (SELECT ID FROM AttachMenuJobTypeGroup WHERE CompanyID = @CompanyID)
  AND (@StateID IS NULL OR ZoneID IN (SELECT ID FROM AttachMenuZone WHERE StateID = @StateID));
GO

-- One ETA for the group in each listed zone; zones that already have one are left as they are.
CREATE PROCEDURE prINS_DALDEFENZoneGroupETAByGroup @ETA int, @GroupID int, @UserID int, @Zones KeyList READONLY
AS
INSERT INTO DALDEFENZoneGroupETA (ZoneID, JobTypeGroupID, ETA, InsertedByID, InsertedDate)
SELECT DISTINCT z.ID, @GroupID, @ETA, @UserID, GETDATE()
FROM Zones z
WHERE NOT EXISTS (SELECT 1 FROM DALDEFENZoneGroupETA e WHERE e.ZoneID = z.ID AND e.JobTypeGroupID = @GroupID);
GO

-- ---------- Job types and groups ----------

CREATE PROCEDURE prSEL_MenuDALDEFENJobTypeALL @ID int = NULL, @Code nvarchar(50) = NULL, @CompanyID int
AS
SELECT ID, Code, Description, Status, ListOrder, MaterialSpend, JobTypeGroupID, CompanyID
FROM AttachMenuDALDEFENJobType
WHERE CompanyID = @CompanyID AND (@ID IS NULL OR ID = @ID) AND (@Code IS NULL OR Code = @Code)
ORDER BY ListOrder, Code;
GO

CREATE PROCEDURE prINS_MenuDALDEFENJobType @Code nvarchar(50), @Description nvarchar(255) = NULL, @Status bit = 1,
    @ListOrder int = 0, @InsertedBy int = NULL, @MaterialSpend bit = 0, @GroupID int = NULL, @CompanyID int
AS
INSERT INTO AttachMenuDALDEFENJobType (Code, Description, Status, ListOrder, MaterialSpend, JobTypeGroupID, CompanyID, InsertedBy, InsertedDate)
VALUES (@Code, @Description, @Status, @ListOrder, @MaterialSpend, @GroupID, @CompanyID, @InsertedBy, GETDATE());
GO

CREATE PROCEDURE prUPD_MenuDALDEFENJobType @ID int, @Description nvarchar(255) = NULL, @Status bit, @ListOrder int,
    @MaterialSpend bit, @GroupID int = NULL
AS
UPDATE AttachMenuDALDEFENJobType
SET Description = @Description, Status = @Status, ListOrder = @ListOrder, MaterialSpend = @MaterialSpend, JobTypeGroupID = @GroupID
WHERE ID = @ID;
GO

CREATE PROCEDURE prSEL_MenuDALDEFENJobTypeByJobCode @JobCode nvarchar(50), @CompanyID int = NULL
AS
SELECT ID FROM AttachMenuDALDEFENJobType
WHERE Code = @JobCode AND (@CompanyID IS NULL OR CompanyID = @CompanyID)
ORDER BY ID;
GO

-- The company's active job types, for drop-downs.
CREATE PROCEDURE prSEL_MenuDALDEFENJobType @CompanyID int
AS
SELECT ID, Code, Description, ListOrder
FROM AttachMenuDALDEFENJobType
WHERE CompanyID = @CompanyID AND Status = 1
ORDER BY ListOrder, Code;
GO

-- The active job types the client operates under the company.
CREATE PROCEDURE prSEL_DALDEFENJobTypeByClient @CompanyID int, @ClientCompanyID int
AS
SELECT DISTINCT jt.ID, jt.Code AS Name, jt.ListOrder
FROM AttachClientCompanyJobType cjt
JOIN AttachMenuDALDEFENJobType jt ON jt.ID = cjt.JobTypeID
WHERE cjt.ClientCompanyID = @ClientCompanyID AND cjt.CompanyID = @CompanyID AND jt.Status = 1
ORDER BY jt.ListOrder, jt.Code;
GO

-- The company's groups, filtered by ID and status when given.
CREATE PROCEDURE prSEL_MenuJobTypeGroup @ID int = NULL, @Status bit = NULL, @CompanyID int
AS
SELECT ID, Code, ListOrder, Status, InsertedByID, CompanyID
FROM AttachMenuJobTypeGroup
WHERE CompanyID = @CompanyID AND (@ID IS NULL OR ID = @ID) AND (@Status IS NULL OR Status = @Status)
ORDER BY ListOrder, Code;
GO

CREATE PROCEDURE prINS_MenuJobTypeGroup @Code nvarchar(50), @ListOrder int, @Status bit, @InsertedByID int,
    @CompanyID int, @NewID int OUTPUT
AS
INSERT INTO AttachMenuJobTypeGroup (Code, ListOrder, Status, InsertedByID, InsertedDate, CompanyID)
VALUES (@Code, @ListOrder, @Status, @InsertedByID, GETDATE(), @CompanyID);
SELECT last_insert_rowid() AS [@NewID];
GO

CREATE PROCEDURE prUPD_MenuJobTypeGroup @ID int, @Code nvarchar(50), @ListOrder int, @Status bit
AS
UPDATE AttachMenuJobTypeGroup SET Code = @Code, ListOrder = @ListOrder, Status = @Status WHERE ID = @ID;
GO

CREATE PROCEDURE prSEL_MenuJobTypeGroupByCode @Code nvarchar(50), @CompanyID int
AS
SELECT ID, Code FROM AttachMenuJobTypeGroup WHERE Code = @Code AND CompanyID = @CompanyID ORDER BY ID;
GO

-- The job type's group: ID first, then Code.
CREATE PROCEDURE prSEL_MenuJobTypeGroupByJobTypeID @JobTypeID int
AS
SELECT g.ID, g.Code
FROM AttachMenuDALDEFENJobType jt JOIN AttachMenuJobTypeGroup g ON g.ID = jt.JobTypeGroupID
WHERE jt.ID = @JobTypeID;
GO

-- The groups of the job types the client operates under the company.
CREATE PROCEDURE prSEL_MenuJobTypeGroupByClient @ClientCompanyID int, @CompanyID int
AS
SELECT DISTINCT g.ID, g.Code AS Name, g.ListOrder
FROM AttachClientCompanyJobType cjt
JOIN AttachMenuDALDEFENJobType jt ON jt.ID = cjt.JobTypeID
JOIN AttachMenuJobTypeGroup g ON g.ID = jt.JobTypeGroupID
WHERE cjt.ClientCompanyID = @ClientCompanyID AND cjt.CompanyID = @CompanyID AND g.Status = 1
ORDER BY g.ListOrder, g.Code;
GO

-- ---------- Public holidays ----------

-- The number of the state's public holidays on the date part of @CheckDate.
CREATE PROCEDURE prSEL_PublicHolidayCheckDate @CheckDate datetime, @StateID int
AS
SELECT COUNT(*) AS Holidays FROM AttachPublicHoliday
WHERE date(HolidayDate) = date(@CheckDate) AND StateID = @StateID;
GO

-- ---------- Client companies ----------

CREATE PROCEDURE prSEL_ClientCompanyByID @ID int
AS
SELECT ID, Name, ClientPortalURL FROM AttachClientCompany WHERE ID = @ID;
GO

CREATE PROCEDURE prSEL_ClientCompanyInternalCompanyByClientID @ClientID int, @CompanyID int
AS
SELECT ClientCompanyID, CompanyID, StartTimeTicks, FinishTimeTicks
FROM AttachClientCompanyInternalCompany
WHERE ClientCompanyID = @ClientID AND CompanyID = @CompanyID
ORDER BY ID;
GO

CREATE PROCEDURE prSEL_ClientCompanyPrice @ClientCompanyID int, @CompanyID int, @GroupID int
AS
SELECT InHoursPrice, OutHoursPrice, PublicHolidayPrice
FROM AttachClientCompanyPrice
WHERE ClientCompanyID = @ClientCompanyID AND CompanyID = @CompanyID AND JobTypeGroupID = @GroupID
ORDER BY ID;
GO

CREATE PROCEDURE prSEL_ClientCompanyHourlyRate @ClientCompanyID int, @CompanyID int, @GroupID int
AS
SELECT InHoursHourlyRate, OutHoursHourlyRate, PublicHolidayHourlyRate
FROM AttachClientCompanyPrice
WHERE ClientCompanyID = @ClientCompanyID AND CompanyID = @CompanyID AND JobTypeGroupID = @GroupID
ORDER BY ID;
GO

-- The job types the client may use under the company, with each job type's group.
CREATE PROCEDURE prSEL_ClientCompanyJobType @ClientID int, @CompanyID int
AS
SELECT cjt.ID, cjt.ClientCompanyID, cjt.CompanyID, cjt.JobTypeID, jt.JobTypeGroupID
FROM AttachClientCompanyJobType cjt LEFT JOIN AttachMenuDALDEFENJobType jt ON jt.ID = cjt.JobTypeID
WHERE cjt.ClientCompanyID = @ClientID AND cjt.CompanyID = @CompanyID
ORDER BY cjt.ID;
GO

CREATE PROCEDURE prSEL_DALDEFENClientContactByNominatedZaldenix @ClientID int, @ContactID int = NULL OUTPUT
AS
SELECT ID FROM DALDEFENClientContact
WHERE ClientID = @ClientID AND NominatedZaldenix = 1
ORDER BY ID LIMIT 1;
GO

CREATE PROCEDURE prSEL_DALDEFENClientCompanyWorkTypeMap @EmergencyClientID int
AS
SELECT EmergencyClientID, ScheduledClientID FROM DALDEFENClientCompanyWorkTypeMap
WHERE EmergencyClientID = @EmergencyClientID
ORDER BY ID;
GO
