-- Users, permissions and vendors (owner: users).
-- Reference tables (suburbs, states, job types, clients) are in 10_reference.sql.

-- An EasyService user. UserID is the login name; ID is the numeric key.
-- Password/Salt: current accounts hold lowercase hex SHA-256(Salt & password); legacy ones
-- have an empty Salt and the hex SHA-1 of the password.
CREATE TABLE DALDEFENUsers (
    ID INTEGER PRIMARY KEY,
    UserID nvarchar(50) NOT NULL,
    Password nvarchar(100),
    Salt nvarchar(100),
    FirstName nvarchar(50),
    LastName nvarchar(50),
    Phone nvarchar(30),
    Mobile nvarchar(30),
    Email nvarchar(100),
    Status bit NOT NULL DEFAULT 1,
    TermsAccepted bit NOT NULL DEFAULT 0,
    ClientCompanyID int,
    VendorID int,
    EasyBuildUserID int,
    HourlyRate decimal(18,2),
    IsAvailable bit NOT NULL DEFAULT 1,
    ForgotPasswordToken nvarchar(100),
    ForgotTokenExpiry datetime,
    LastLoggedIn datetime
)
GO

-- The permission menu: IDs are Enums.UserPermissions, HeaderID is Enums.UserPermissionHeaders.
CREATE TABLE MenuDALDEFENUserPermissionHeader (
    ID INTEGER PRIMARY KEY,
    Name nvarchar(50) NOT NULL
)
GO
CREATE TABLE MenuDALDEFENUserPermission (
    ID INTEGER PRIMARY KEY,
    Name nvarchar(100) NOT NULL,
    HeaderID int NOT NULL,
    Status bit NOT NULL DEFAULT 1
)
GO
-- A permission granted to a user.
CREATE TABLE DALDEFENUserPermission (
    ID INTEGER PRIMARY KEY,
    UserID int NOT NULL,
    PermissionDetailID int NOT NULL,
    UNIQUE (UserID, PermissionDetailID)
)
GO
-- Audit trail of permission changes; ActionID is Enums.UserPermissionAction (1 Add, 2 Remove).
CREATE TABLE DALDEFENUserPermissionHistory (
    ID INTEGER PRIMARY KEY,
    UserID int NOT NULL,
    PermissionDetailID int NOT NULL,
    ActionID int NOT NULL,
    ChangedByID int NOT NULL,
    ChangedDate datetime NOT NULL
)
GO

-- Vendors (contractors).
CREATE TABLE AttachVendorCompany (
    ID INTEGER PRIMARY KEY,
    Name nvarchar(100),
    Status int NOT NULL DEFAULT 1,
    BypassOHSCheck bit NOT NULL DEFAULT 0
)
GO
-- The vendor's contact: phones, remittance e-mail and the assigned (contact) user.
CREATE TABLE AttachVendorContact (
    ID INTEGER PRIMARY KEY,
    VendorID int NOT NULL,
    ContactName nvarchar(100),
    Phone nvarchar(30),
    PhoneAfterHrs nvarchar(30),
    Mobile nvarchar(30),
    Email nvarchar(100),
    RemitEmail nvarchar(100),
    UserID int
)
GO
-- AddressTypeID 1 = the vendor's main address.
CREATE TABLE AttachVendorAddress (
    ID INTEGER PRIMARY KEY,
    VendorID int NOT NULL,
    AddressTypeID int NOT NULL DEFAULT 1,
    Address nvarchar(200),
    SuburbID int,
    StateID int,
    PostCode nvarchar(10)
)
GO
-- Per internal company: the vendor's availability and default prices and hourly rates.
CREATE TABLE DALDEFENVendor (
    ID INTEGER PRIMARY KEY,
    VendorID int NOT NULL,
    CompanyID int NOT NULL,
    IsAvailable bit NOT NULL DEFAULT 1,
    DefaultInHoursPrice decimal(18,2),
    DefaultOutHoursPrice decimal(18,2),
    DefaultPublicHolidayPrice decimal(18,2),
    DefaultInHoursHourlyRate decimal(18,2),
    DefaultOutHoursHourlyRate decimal(18,2),
    DefaultPublicHolidayHourlyRate decimal(18,2),
    InsertedBy int,
    InsertedDate datetime
)
GO
-- A vendor's prices and hourly rates for one client.
CREATE TABLE DALDEFENVendorClientPrice (
    ID INTEGER PRIMARY KEY,
    VendorID int NOT NULL,
    ClientID int NOT NULL,
    InHoursPrice decimal(18,2),
    OutHoursPrice decimal(18,2),
    PublicHolidayPrice decimal(18,2),
    InHoursHourlyRate decimal(18,2),
    OutHoursHourlyRate decimal(18,2),
    PublicHolidayHourlyRate decimal(18,2)
)
GO
-- Job types a vendor does, per internal company.
CREATE TABLE DALDEFENVendorJobType (
    ID INTEGER PRIMARY KEY,
    VendorID int NOT NULL,
    JobTypeID int NOT NULL,
    CompanyID int NOT NULL,
    InsertedBy int,
    InsertedDate datetime
)
GO
-- Suburb priority levels (1 = first call).
CREATE TABLE MenuDALDEFENVendorSuburbPriority (
    ID INTEGER PRIMARY KEY,
    Priority int NOT NULL,
    Name nvarchar(50),
    Status bit NOT NULL DEFAULT 1
)
GO
-- Suburbs a vendor covers, at a priority, per internal company.
CREATE TABLE DALDEFENVendorSuburb (
    ID INTEGER PRIMARY KEY,
    VendorID int NOT NULL,
    SuburbID int NOT NULL,
    PriorityID int NOT NULL,
    CompanyID int NOT NULL,
    InsertedBy int,
    InsertedDate datetime
)
GO
-- OHS certificates a vendor holds.
CREATE TABLE AttachVendorCertificate (
    ID INTEGER PRIMARY KEY,
    VendorID int NOT NULL,
    Name nvarchar(100),
    ExpiryDate datetime,
    Status int NOT NULL DEFAULT 1
)
GO
-- Vendor employees who have done the site induction.
CREATE TABLE AttachVendorCompanyInductedEmployee (
    ID INTEGER PRIMARY KEY,
    VendorID int NOT NULL,
    Name nvarchar(100),
    InductedDate datetime,
    Status int NOT NULL DEFAULT 1
)
GO
-- Vendor audit notes (TypeID 1 = audit).
CREATE TABLE AttachVendorNotes (
    ID INTEGER PRIMARY KEY,
    VendorID int NOT NULL,
    TypeID int NOT NULL,
    Note nvarchar(2000),
    InsertedByID int,
    InsertedDate datetime
)
GO
-- Seed: the permission menu (IDs are Enums.UserPermissions; headers are Enums.UserPermissionHeaders).
INSERT INTO MenuDALDEFENUserPermissionHeader (ID, Name) VALUES (1, 'Job List'), (2, 'Job Details'), (3, 'Invoice'), (4, 'Job Export'), (5, 'Reports'), (6, 'Administration')
GO
INSERT INTO MenuDALDEFENUserPermission (ID, Name, HeaderID) VALUES
(1, 'Access Job List Screen', 1),
(2, 'View Management On Call', 1),
(3, 'Search', 1),
(4, 'Allocate Contractor', 1),
(5, 'Ability View Job EasyBuild', 1),
(6, 'Ability View Job Details', 1),
(7, 'Send SMS', 1),
(8, 'Progress Job', 1),
(9, 'Complete Job', 1),
(10, 'View Completed Jobs', 1),
(11, 'Invoice Job', 1),
(12, 'Create New Invoice', 1),
(13, 'View Invoiced Jobs', 1),
(14, 'View Lost Jobs', 1),
(15, 'Change Lost Job To Complete', 1),
(16, 'Enable Disable Auto Refresh', 1),
(17, 'Access Job Details Screen', 2),
(18, 'Update ETA', 2),
(19, 'Update Comments', 2),
(20, 'Access Notes Tab', 2),
(21, 'Send Email', 2),
(22, 'Add Note', 2),
(23, 'Edit Note', 2),
(24, 'Access Attachments Tab', 2),
(25, 'Add New Attachment', 2),
(26, 'Download Attachment', 2),
(27, 'Access Quotes Tab', 2),
(28, 'Change Contractor Allocation', 2),
(29, 'Edit Quote', 2),
(30, 'Access Price Tab', 2),
(31, 'Change Job Amount', 2),
(32, 'Resolve Job', 2),
(33, 'Access Invoice List', 3),
(34, 'Open Invoice', 3),
(35, 'Edit Invoice', 3),
(36, 'Export Invoice', 3),
(37, 'Print Invoice', 3),
(38, 'Remove Job From Invoice', 3),
(39, 'Access Job Export Screen', 4),
(40, 'Access Reports Screen', 5),
(41, 'Access Admin Dashboard', 6),
(42, 'Access User Admin', 6),
(43, 'Add New User', 6),
(44, 'Edit User', 6),
(45, 'Alter User Permissions', 6),
(46, 'View User Permission Audit', 6),
(47, 'Access Contractor Admin', 6),
(48, 'Edit Vendor Availability', 6),
(49, 'Edit Employee Availabilty', 6),
(50, 'Access JobType Admin', 6),
(51, 'Edit JobTypes', 6),
(52, 'Add New JobTypes', 6),
(53, 'Access Contractor Allocation Admin', 6),
(54, 'Add New Contractor Alloc', 6),
(55, 'ReOrder Contractor Alloc', 6),
(56, 'Remove Contractor Alloc', 6),
(57, 'Access User Script Admin', 6),
(58, 'Add New Script', 6),
(59, 'Edit Script', 6),
(60, 'Edit Script Steps', 6),
(61, 'Delete Attachment', 6),
(62, 'Internal Notes', 6),
(63, 'Override ETA Selection Defaults', 6),
(64, 'Access ETA Admin', 6),
(65, 'Edit ETA Admin', 6),
(66, 'Create Job Type Group', 6),
(67, 'Create New Job', 1),
(68, 'Edit Job Details', 2),
(69, 'Change Notes External', 2),
(70, 'Access Contractor Tab', 2),
(71, 'View Contractor Price', 2),
(72, 'Take Payments', 2),
(73, 'Toggle Quote Acceptance', 2),
(74, 'Access CreditCardTransactions', 2),
(75, 'Access TimeslotAdmin', 6),
(76, 'Access SetPriceAdmin', 6),
(77, 'Access QuoteInclusionsAdmin', 6),
(78, 'Access KPIAdmin', 6),
(79, 'Access KPIDashboard', 6),
(80, 'View Scheduled Jobs', 1)
GO

-- ==================== Users ====================

CREATE PROCEDURE prSEL_DALDEFENUserByID @ID int AS
SELECT ID, UserID, FirstName, LastName, Phone, Mobile, Email, VendorID, ClientCompanyID,
       EasyBuildUserID, HourlyRate, IsAvailable, Status, TermsAccepted, LastLoggedIn
FROM DALDEFENUsers WHERE ID = @ID
GO

-- The credentials of the user with that login name (not case sensitive) and status.
CREATE PROCEDURE prSEL_DALDEFENUserCredentials @UserName nvarchar(50), @Status bit = 1 AS
SELECT ID, UserID, Password, Salt, TermsAccepted, ClientCompanyID
FROM DALDEFENUsers WHERE UserID = @UserName COLLATE NOCASE AND Status = @Status
GO

CREATE PROCEDURE prUPD_DALDEFENUserLastLoggedIn @UserID int, @LastLoggedIn datetime AS
UPDATE DALDEFENUsers SET LastLoggedIn = @LastLoggedIn WHERE ID = @UserID
GO

CREATE PROCEDURE prUPD_DALDEFENUserPassword @UserID int, @Password nvarchar(100), @Salt nvarchar(100) AS
UPDATE DALDEFENUsers SET Password = @Password, Salt = @Salt WHERE ID = @UserID
GO

CREATE PROCEDURE prUPD_DALDEFENUserAvailable @UserID int, @Available bit AS
UPDATE DALDEFENUsers SET IsAvailable = @Available WHERE ID = @UserID
GO

CREATE PROCEDURE prUPD_DALDEFENUsersTerms @UserID int AS
UPDATE DALDEFENUsers SET TermsAccepted = 1 WHERE ID = @UserID
GO

-- Sets the forgotten-password token and its expiry, or clears both when sent NULL.
CREATE PROCEDURE prUPD_DALDEFENUserForgotPassword @UserID int, @ForgotPasswordToken nvarchar(100) = NULL, @TokenExpiry datetime = NULL AS
UPDATE DALDEFENUsers SET ForgotPasswordToken = @ForgotPasswordToken, ForgotTokenExpiry = @TokenExpiry WHERE ID = @UserID
GO

-- The user holding the token; the caller checks the expiry.
CREATE PROCEDURE prSEL_DALDEFENUserByForgotPasswordToken @ForgotPasswordToken nvarchar(100) AS
SELECT ID, UserID, ForgotTokenExpiry FROM DALDEFENUsers
WHERE ForgotPasswordToken IS NOT NULL AND ForgotPasswordToken = @ForgotPasswordToken
GO

-- Active users (employees) of a vendor.
CREATE PROCEDURE prSEL_DALDEFENUsersByVendorID @VendorID int AS
SELECT ID, UserID, FirstName, LastName FROM DALDEFENUsers
WHERE VendorID = @VendorID AND Status = 1
ORDER BY FirstName, LastName, ID
GO

-- ==================== Permissions ====================

-- The whole permission menu; UserID is set where the user holds the permission, else NULL.
CREATE PROCEDURE prSEL_MenuDALDEFENUserPermission @UserID int AS
SELECT m.ID, m.Name, m.HeaderID, h.Name AS GroupName, up.UserID
FROM MenuDALDEFENUserPermission m
JOIN MenuDALDEFENUserPermissionHeader h ON h.ID = m.HeaderID
LEFT JOIN DALDEFENUserPermission up ON up.PermissionDetailID = m.ID AND up.UserID = @UserID
WHERE m.Status = 1
ORDER BY m.HeaderID, m.ID
GO

-- A user's granted permissions, optionally only one header's or only one permission.
CREATE PROCEDURE prSEL_DALDEFENUserPermission @UserID int, @HeaderID int = NULL, @PermissionDetailID int = NULL AS
SELECT up.PermissionDetailID AS ID, m.Name, m.HeaderID
FROM DALDEFENUserPermission up
JOIN MenuDALDEFENUserPermission m ON m.ID = up.PermissionDetailID
WHERE up.UserID = @UserID
  AND (@HeaderID IS NULL OR m.HeaderID = @HeaderID)
  AND (@PermissionDetailID IS NULL OR up.PermissionDetailID = @PermissionDetailID)
ORDER BY up.PermissionDetailID
GO

-- Which of the listed permissions the user holds.
CREATE PROCEDURE prSEL_DALDEFENUserPermissionsByPermissionList @UserID int, @Permissions KeyList READONLY AS
SELECT up.PermissionDetailID FROM DALDEFENUserPermission up
WHERE up.UserID = @UserID AND up.PermissionDetailID IN (SELECT ID FROM Permissions)
ORDER BY up.PermissionDetailID
GO

CREATE PROCEDURE prINS_DALDEFENUserPermission @UserID int, @Permissions KeyList READONLY AS
INSERT INTO DALDEFENUserPermission (UserID, PermissionDetailID)
SELECT DISTINCT @UserID, p.ID FROM Permissions p
WHERE NOT EXISTS (SELECT 1 FROM DALDEFENUserPermission x WHERE x.UserID = @UserID AND x.PermissionDetailID = p.ID)
GO

CREATE PROCEDURE prDEL_DALDEFENUserPermission @UserID int, @Permissions KeyList READONLY AS
DELETE FROM DALDEFENUserPermission WHERE UserID = @UserID AND PermissionDetailID IN (SELECT ID FROM Permissions)
GO

-- One audit row per listed permission; @Action is Enums.UserPermissionAction.
CREATE PROCEDURE prINS_DALDEFENUserPermissionHistory @UserID int, @ChangedBy int, @Action int, @Permissions KeyList READONLY AS
INSERT INTO DALDEFENUserPermissionHistory (UserID, PermissionDetailID, ActionID, ChangedByID, ChangedDate)
SELECT @UserID, p.ID, @Action, @ChangedBy, GETDATE() FROM Permissions p
GO

-- A user's permission audit trail, newest first.
CREATE PROCEDURE prSEL_DALDEFENUserPermissionHistory @UserID int AS
SELECT hst.ID, hst.PermissionDetailID, m.Name AS Permission, h.Name AS GroupName, hst.ActionID,
       CASE hst.ActionID WHEN 1 THEN 'Added' WHEN 2 THEN 'Removed' ELSE '' END AS Action,
       hst.ChangedByID, cb.UserID AS ChangedBy, hst.ChangedDate
FROM DALDEFENUserPermissionHistory hst
LEFT JOIN MenuDALDEFENUserPermission m ON m.ID = hst.PermissionDetailID
LEFT JOIN MenuDALDEFENUserPermissionHeader h ON h.ID = m.HeaderID
LEFT JOIN DALDEFENUsers cb ON cb.ID = hst.ChangedByID
WHERE hst.UserID = @UserID
ORDER BY hst.ChangedDate DESC, hst.ID DESC
GO

-- ==================== Vendors ====================

CREATE PROCEDURE prSEL_VendorCompanyByID @ID int AS
SELECT ID, Name, Status, BypassOHSCheck FROM AttachVendorCompany WHERE ID = @ID
GO

CREATE PROCEDURE prSEL_VendorContactByVendorID @VendorID int AS
SELECT ID, VendorID, ContactName, Phone, PhoneAfterHrs, Mobile, Email, RemitEmail, UserID
FROM AttachVendorContact WHERE VendorID = @VendorID ORDER BY ID
GO

-- The vendor's contact details plus its assigned (contact) user's details.
CREATE PROCEDURE prSEL_DALDEFENUserVendorByContact @VendorID int AS
SELECT v.Name AS VendorName, c.Phone AS VendorPhone, c.PhoneAfterHrs AS VendorAfterHoursPhone,
       u.ID AS UserID, u.FirstName, u.LastName, u.Phone AS UserPhone, u.Mobile AS UserMobile, u.Email
FROM AttachVendorCompany v
LEFT JOIN AttachVendorContact c ON c.VendorID = v.ID
LEFT JOIN DALDEFENUsers u ON u.ID = c.UserID
WHERE v.ID = @VendorID
ORDER BY c.ID
GO

-- The vendor's record for an internal company: availability and default prices.
CREATE PROCEDURE prSEL_VendorAvailable @VendorID int, @CompanyID int AS
SELECT ID, VendorID, CompanyID, IsAvailable, DefaultInHoursPrice, DefaultOutHoursPrice, DefaultPublicHolidayPrice,
       DefaultInHoursHourlyRate, DefaultOutHoursHourlyRate, DefaultPublicHolidayHourlyRate
FROM DALDEFENVendor WHERE VendorID = @VendorID AND CompanyID = @CompanyID
GO

CREATE PROCEDURE prSEL_VendorAvailableCount @VendorID int, @CompanyID int AS
SELECT COUNT(*) FROM DALDEFENVendor WHERE VendorID = @VendorID AND CompanyID = @CompanyID
GO

CREATE PROCEDURE prUPD_DALDEFENVendorAvailable @VendorID int, @CompanyID int, @Available bit AS
UPDATE DALDEFENVendor SET IsAvailable = @Available WHERE VendorID = @VendorID AND CompanyID = @CompanyID
GO

CREATE PROCEDURE prINS_VendorAvailable @VendorID int, @CompanyID int, @IsAvailable bit, @InsertedBy int AS
INSERT INTO DALDEFENVendor (VendorID, CompanyID, IsAvailable, InsertedBy, InsertedDate)
VALUES (@VendorID, @CompanyID, @IsAvailable, @InsertedBy, GETDATE())
GO

CREATE PROCEDURE prINS_VendorNotes @VendorID int, @TypeID int, @Note nvarchar(2000), @InsertedByID int, @InsertedDate datetime AS
INSERT INTO AttachVendorNotes (VendorID, TypeID, Note, InsertedByID, InsertedDate)
VALUES (@VendorID, @TypeID, @Note, @InsertedByID, @InsertedDate)
GO

-- The vendor's price row for one client.
CREATE PROCEDURE prSEL_VendorClientPrice @VendorID int, @ClientID int AS
SELECT ID, VendorID, ClientID, InHoursPrice, OutHoursPrice, PublicHolidayPrice,
       InHoursHourlyRate, OutHoursHourlyRate, PublicHolidayHourlyRate
FROM DALDEFENVendorClientPrice WHERE VendorID = @VendorID AND ClientID = @ClientID
GO

-- ---------- job types and suburb priorities ----------

CREATE PROCEDURE prINS_VendorJobType @VendorID int, @JobTypeID int, @CompanyID int, @InsertedBy int AS
INSERT INTO DALDEFENVendorJobType (VendorID, JobTypeID, CompanyID, InsertedBy, InsertedDate)
VALUES (@VendorID, @JobTypeID, @CompanyID, @InsertedBy, GETDATE())
GO

CREATE PROCEDURE prSEL_VendorJobType @VendorID int, @CompanyID int AS
SELECT ID, VendorID, JobTypeID, CompanyID FROM DALDEFENVendorJobType
WHERE VendorID = @VendorID AND CompanyID = @CompanyID ORDER BY ID
GO

CREATE PROCEDURE prSEL_VendorJobTypeCount @VendorID int, @JobTypeID int, @CompanyID int AS
SELECT COUNT(*) FROM DALDEFENVendorJobType WHERE VendorID = @VendorID AND JobTypeID = @JobTypeID AND CompanyID = @CompanyID
GO

CREATE PROCEDURE prINS_VendorSuburb @VendorID int, @SuburbID int, @PriorityID int, @CompanyID int, @InsertedBy int AS
INSERT INTO DALDEFENVendorSuburb (VendorID, SuburbID, PriorityID, CompanyID, InsertedBy, InsertedDate)
VALUES (@VendorID, @SuburbID, @PriorityID, @CompanyID, @InsertedBy, GETDATE())
GO

CREATE PROCEDURE prUPD_VendorSuburb @ID int, @SuburbID int, @VendorID int, @PriorityID int AS
UPDATE DALDEFENVendorSuburb SET SuburbID = @SuburbID, VendorID = @VendorID, PriorityID = @PriorityID WHERE ID = @ID
GO

CREATE PROCEDURE prDEL_VendorSuburb @ID int AS
DELETE FROM DALDEFENVendorSuburb WHERE ID = @ID
GO

-- The vendor's suburbs with their priorities (one suburb when @SuburbID is given).
CREATE PROCEDURE prSEL_VendorSuburb @VendorID int, @CompanyID int, @SuburbID int = NULL AS
SELECT vs.ID, vs.VendorID, vs.SuburbID, vs.PriorityID, p.Priority, p.Name AS PriorityName
FROM DALDEFENVendorSuburb vs
LEFT JOIN MenuDALDEFENVendorSuburbPriority p ON p.ID = vs.PriorityID
WHERE vs.VendorID = @VendorID AND vs.CompanyID = @CompanyID AND (@SuburbID IS NULL OR vs.SuburbID = @SuburbID)
ORDER BY p.Priority, vs.ID
GO

CREATE PROCEDURE prSEL_VendorSuburbCount @VendorID int, @SuburbID int, @CompanyID int AS
SELECT COUNT(*) FROM DALDEFENVendorSuburb WHERE VendorID = @VendorID AND SuburbID = @SuburbID AND CompanyID = @CompanyID
GO

-- Other vendors (all when @VendorID = 0) that hold the suburb at that priority for any of the listed job types.
CREATE PROCEDURE prSEL_VendorSuburbBySuburbPriority @SuburbID int, @PriorityID int, @VendorID int, @CompanyID int, @JobTypeList KeyList READONLY AS
SELECT vs.ID, vs.VendorID, v.Name AS VendorName, vs.SuburbID, vs.PriorityID
FROM DALDEFENVendorSuburb vs
JOIN AttachVendorCompany v ON v.ID = vs.VendorID
WHERE vs.SuburbID = @SuburbID AND vs.PriorityID = @PriorityID AND vs.CompanyID = @CompanyID AND vs.VendorID <> @VendorID
  AND EXISTS (SELECT 1 FROM DALDEFENVendorJobType jt
              WHERE jt.VendorID = vs.VendorID AND jt.CompanyID = @CompanyID AND jt.JobTypeID IN (SELECT ID FROM JobTypeList))
ORDER BY v.Name
GO

-- Other vendors doing the job type that hold any of the listed suburb (ID) / priority (ForeignID) pairs.
CREATE PROCEDURE prSEL_VendorByJobTypeAndSuburbPriorityList @JobTypeID int, @VendorID int, @CompanyID int, @SuburbPriority ForeignKeyList READONLY AS
SELECT DISTINCT v.ID AS VendorID, v.Name AS VendorName
FROM DALDEFENVendorSuburb vs
JOIN AttachVendorCompany v ON v.ID = vs.VendorID
JOIN SuburbPriority sp ON sp.ID = vs.SuburbID AND sp.ForeignID = vs.PriorityID
WHERE vs.CompanyID = @CompanyID AND vs.VendorID <> @VendorID
  AND EXISTS (SELECT 1 FROM DALDEFENVendorJobType jt
              WHERE jt.VendorID = vs.VendorID AND jt.CompanyID = @CompanyID AND jt.JobTypeID = @JobTypeID)
ORDER BY v.Name
GO

-- The highest priority level in use for the suburb (NULL when none).
CREATE PROCEDURE prSEL_VendorSuburbMaxPriorityBySuburb @SuburbID int, @CompanyID int AS
SELECT MAX(p.Priority) FROM DALDEFENVendorSuburb vs
JOIN MenuDALDEFENVendorSuburbPriority p ON p.ID = vs.PriorityID
WHERE vs.SuburbID = @SuburbID AND vs.CompanyID = @CompanyID
GO

-- The priority menu, or the row of one priority level.
CREATE PROCEDURE prSEL_MenuDALDEFENVendorSuburbPriority @Priority int = NULL AS
SELECT ID, Priority, Name FROM MenuDALDEFENVendorSuburbPriority
WHERE Status = 1 AND (@Priority IS NULL OR Priority = @Priority)
ORDER BY Priority
GO

-- ---------- allocation ----------

-- Every vendor (active or not, available or not) covering the job type in the suburb for the
-- company, in priority order. IsAvailable comes from the vendor's record for the company
-- (DALDEFENVendor), so only vendors with such a record are listed: the caller parses it as a bit.
CREATE PROCEDURE prSEL_DALDEFENAllVendorsByJobTypeAndSuburb @SuburbID int, @JobTypeID int, @CompanyID int AS
SELECT v.ID AS VendorID, v.Name, v.Status, v.BypassOHSCheck, av.IsAvailable, vs.PriorityID, p.Priority
FROM DALDEFENVendorSuburb vs
JOIN AttachVendorCompany v ON v.ID = vs.VendorID
JOIN DALDEFENVendor av ON av.VendorID = v.ID AND av.CompanyID = @CompanyID
LEFT JOIN MenuDALDEFENVendorSuburbPriority p ON p.ID = vs.PriorityID
WHERE vs.SuburbID = @SuburbID AND vs.CompanyID = @CompanyID
  AND EXISTS (SELECT 1 FROM DALDEFENVendorJobType jt
              WHERE jt.VendorID = v.ID AND jt.JobTypeID = @JobTypeID AND jt.CompanyID = @CompanyID)
ORDER BY p.Priority, v.Name
GO

-- The active, available vendors that can be allocated the job type in the suburb, each once,
-- in priority order.
CREATE PROCEDURE prSEL_DALDEFENVendorByJobTypeAndSuburb @SuburbID int, @JobTypeID int, @CompanyID int AS
SELECT v.ID AS VendorID, v.BypassOHSCheck, v.Name, c.PhoneAfterHrs, c.Phone, c.Mobile
FROM DALDEFENVendorSuburb vs
JOIN AttachVendorCompany v ON v.ID = vs.VendorID
JOIN DALDEFENVendor av ON av.VendorID = v.ID AND av.CompanyID = @CompanyID
LEFT JOIN MenuDALDEFENVendorSuburbPriority p ON p.ID = vs.PriorityID
LEFT JOIN AttachVendorContact c ON c.VendorID = v.ID
WHERE vs.SuburbID = @SuburbID AND vs.CompanyID = @CompanyID AND v.Status = 1 AND av.IsAvailable = 1
  AND EXISTS (SELECT 1 FROM DALDEFENVendorJobType jt
              WHERE jt.VendorID = v.ID AND jt.JobTypeID = @JobTypeID AND jt.CompanyID = @CompanyID)
GROUP BY v.ID
ORDER BY MIN(p.Priority), v.Name
GO

-- 1 when any active certificate of the vendor has expired (or expires within a month when asked).
CREATE PROCEDURE prSEL_VendorCertExpired @VendorID int, @CheckExpiryAddMonth bit = 0 AS
SELECT CASE WHEN EXISTS (
    SELECT 1 FROM AttachVendorCertificate
    WHERE VendorID = @VendorID AND Status = 1 AND ExpiryDate IS NOT NULL
      AND ExpiryDate < CASE WHEN @CheckExpiryAddMonth = 1 THEN DATEADD(month, 1, GETDATE()) ELSE GETDATE() END)
  THEN 1 ELSE 0 END AS Expired
GO

CREATE PROCEDURE prSEL_VendorCompanyInductedEmployeeExists @VendorID int AS
SELECT CASE WHEN EXISTS (SELECT 1 FROM AttachVendorCompanyInductedEmployee WHERE VendorID = @VendorID AND Status = 1)
  THEN 1 ELSE 0 END AS InductedEmployeeExists
GO

-- Job types served by any of the listed vendors in the company (JobTypeAdmin).
CREATE PROCEDURE prSEL_DALDEFENJobTypesByVendors @VendorList KeyList READONLY, @CompanyID int AS
SELECT DISTINCT jt.ID, jt.Code, jt.Description, jt.JobTypeGroupID
FROM AttachMenuDALDEFENJobType jt
JOIN DALDEFENVendorJobType vj ON vj.JobTypeID = jt.ID AND vj.CompanyID = @CompanyID
WHERE vj.VendorID IN (SELECT ID FROM VendorList)
ORDER BY jt.Code
GO
