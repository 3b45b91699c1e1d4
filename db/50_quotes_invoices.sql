-- Quotes, invoices, scheduled-works details and glass pricing (JobQuote, JobInvoice, ScheduledJobDetails,
-- ScheduledJobInclusions, ScheduledJobSetPriceList, JobGlassPricing).
-- Joins to: DALDEFENJobView, DALDEFENJobViewStatus, DALDEFENJobViewScheduled, MenuDALDEFENJobViewStatus
-- (30_jobs.sql); DALDEFENQuoteInclusion, DALDEFENSetPriceProduct, Defaults (15_admin.sql).
-- Dates are stored as text 'yyyy-MM-dd HH:mm:ss'.

-- =============================================================================================
-- Job-level "further work / quote required" text: one row per job (the flag is DALDEFENJobView.Quote)
-- =============================================================================================
CREATE TABLE DALDEFENJobQuoteDetail (
    ID INTEGER PRIMARY KEY,
    JobViewID int NOT NULL UNIQUE,
    Details nvarchar(1000),
    AddedBy nvarchar(20),
    AddedDate datetime
)
GO

CREATE PROCEDURE prUPD_DALDEFENJobQuote @JobViewID int, @Quote bit = 0, @QuoteDetail varchar(1000) = NULL,
    @AddedBy varchar(20) = NULL AS
UPDATE DALDEFENJobView SET Quote = @Quote WHERE ID = @JobViewID;
INSERT INTO DALDEFENJobQuoteDetail (JobViewID, Details, AddedBy, AddedDate) VALUES (@JobViewID, @QuoteDetail, @AddedBy, GETDATE())
    ON CONFLICT (JobViewID) DO UPDATE SET Details = excluded.Details, AddedBy = excluded.AddedBy, AddedDate = excluded.AddedDate;
GO

-- =============================================================================================
-- Quotes: headers (QuoteTypeID 1 = glass quote, NULL = scheduled-works quote) and their lines
-- (QuoteItemTypeID = Enums.QuoteItemType 1-7)
-- =============================================================================================
CREATE TABLE DALDEFENJobQuoteHeader (
    ID INTEGER PRIMARY KEY,
    JobID int NOT NULL,
    QuoteTypeID int,
    Description nvarchar(500),
    Accepted bit NOT NULL DEFAULT 0,
    JobAmount money,
    VendorCost money,
    Materials money,
    InsertedByID int,
    InsertedDate datetime
)
GO
CREATE INDEX IX_DALDEFENJobQuoteHeader_Job ON DALDEFENJobQuoteHeader (JobID)
GO

CREATE TABLE DALDEFENJobQuoteItem (
    ID INTEGER PRIMARY KEY,
    QuoteHeaderID int NOT NULL,
    Description nvarchar(500),
    ClientUnitAmount money,
    VendorUnitAmount money,
    Quantity decimal(18,2),
    QuoteItemTypeID int,
    GlassItemID int,
    GlassItemSizeID int,
    GlassItemHeight decimal(18,2),
    GlassItemWidth decimal(18,2),
    ClientMultiplePanelDiscountAmount money,
    VendorMultiplePanelDiscountAmount money,
    InsertedByID int,
    InsertedDate datetime
)
GO
CREATE INDEX IX_DALDEFENJobQuoteItem_Header ON DALDEFENJobQuoteItem (QuoteHeaderID)
GO

-- A new header, not accepted; its new ID is the scalar result.
CREATE PROCEDURE prINS_DALDEFENJobQuoteHeader @JobID int, @QuoteTypeID int = NULL, @Description nvarchar(500) = NULL,
    @JobAmount money = 0, @VendorAmount money = 0, @Materials money = 0, @InsertedByID int = NULL AS
INSERT INTO DALDEFENJobQuoteHeader (JobID, QuoteTypeID, Description, Accepted, JobAmount, VendorCost, Materials, InsertedByID, InsertedDate)
VALUES (@JobID, @QuoteTypeID, @Description, 0, @JobAmount, @VendorAmount, @Materials, @InsertedByID, GETDATE());
SELECT last_insert_rowid() AS ID;
GO

CREATE PROCEDURE prINS_DALDEFENJobQuoteItem @QuoteHeaderID int, @Description nvarchar(500) = NULL,
    @ClientUnitAmount money = 0, @VendorUnitAmount money = 0, @Quantity decimal(18,2) = 0, @QuoteItemType int = NULL,
    @InsertedByID int = NULL, @GlassItemID int = NULL, @GlassItemSizeID int = NULL, @GlassItemHeight decimal(18,2) = NULL,
    @GlassItemWidth decimal(18,2) = NULL, @ClientMultiplePanelDiscountAmount money = NULL,
    @VendorMultiplePanelDiscountAmount money = NULL AS
INSERT INTO DALDEFENJobQuoteItem (QuoteHeaderID, Description, ClientUnitAmount, VendorUnitAmount, Quantity, QuoteItemTypeID,
    GlassItemID, GlassItemSizeID, GlassItemHeight, GlassItemWidth, ClientMultiplePanelDiscountAmount,
    VendorMultiplePanelDiscountAmount, InsertedByID, InsertedDate)
VALUES (@QuoteHeaderID, @Description, @ClientUnitAmount, @VendorUnitAmount, @Quantity, @QuoteItemType,
    @GlassItemID, @GlassItemSizeID, @GlassItemHeight, @GlassItemWidth, @ClientMultiplePanelDiscountAmount,
    @VendorMultiplePanelDiscountAmount, @InsertedByID, GETDATE());
GO

-- The job's headers; @ID, @Accepted (NULL = both) and @QuoteTypeID narrow the list.
CREATE PROCEDURE prSEL_DALDEFENJobQuoteHeader @JobID int, @ID int = NULL, @Accepted bit = NULL, @QuoteTypeID int = NULL AS
SELECT ID, JobID, QuoteTypeID, Description, Accepted, JobAmount, Materials, VendorCost, InsertedByID, InsertedDate
FROM DALDEFENJobQuoteHeader
WHERE JobID = @JobID AND (@ID IS NULL OR ID = @ID) AND (@Accepted IS NULL OR Accepted = @Accepted)
  AND (@QuoteTypeID IS NULL OR QuoteTypeID = @QuoteTypeID)
ORDER BY ID;
GO

-- Sets only the columns whose parameter is given.
CREATE PROCEDURE prUPD_DALDEFENJobQuoteHeader @QuoteHeaderID int, @Accepted bit = NULL, @VendorCost money = NULL AS
UPDATE DALDEFENJobQuoteHeader SET Accepted = IFNULL(@Accepted, Accepted), VendorCost = IFNULL(@VendorCost, VendorCost)
WHERE ID = @QuoteHeaderID;
GO

CREATE PROCEDURE prDEL_DALDEFENJobQuote @QuoteHeaderID int AS
DELETE FROM DALDEFENJobQuoteItem WHERE QuoteHeaderID = @QuoteHeaderID;
DELETE FROM DALDEFENJobQuoteHeader WHERE ID = @QuoteHeaderID;
GO

-- One line (@QuoteItemID), the lines of one header, or the lines of a job's headers filtered by the
-- header's Accepted and QuoteTypeID; ordered by header.
CREATE PROCEDURE prSEL_DALDEFENJobQuoteItem @QuoteItemID int = NULL, @QuoteHeaderID int = NULL, @JobID int = NULL,
    @Accepted bit = NULL, @QuoteTypeID int = NULL AS
SELECT i.ID, i.QuoteHeaderID, i.Description, i.ClientUnitAmount, i.VendorUnitAmount, i.Quantity, i.QuoteItemTypeID,
    i.GlassItemID, i.GlassItemSizeID, i.GlassItemHeight, i.GlassItemWidth, i.ClientMultiplePanelDiscountAmount,
    i.VendorMultiplePanelDiscountAmount, i.InsertedByID, i.InsertedDate
FROM DALDEFENJobQuoteItem i JOIN DALDEFENJobQuoteHeader h ON h.ID = i.QuoteHeaderID
WHERE (@QuoteItemID IS NULL OR i.ID = @QuoteItemID) AND (@QuoteHeaderID IS NULL OR i.QuoteHeaderID = @QuoteHeaderID)
  AND (@JobID IS NULL OR h.JobID = @JobID) AND (@Accepted IS NULL OR h.Accepted = @Accepted)
  AND (@QuoteTypeID IS NULL OR h.QuoteTypeID = @QuoteTypeID)
ORDER BY i.QuoteHeaderID, i.ID;
GO

-- The job's glass lines (QuoteItemTypeID 7 = GlassQuotedPrice) in the shape the glass quotation grid uses.
CREATE PROCEDURE prSEL_DALDEFENJobGlassQuoteItem @JobID int, @Accepted bit = NULL, @QuoteTypeID int = NULL AS
SELECT i.ID, i.QuoteHeaderID, i.GlassItemID, i.GlassItemSizeID, i.Description AS GlassItemDesc,
    i.ClientUnitAmount AS ClientCompanyUnitPrice, i.VendorUnitAmount AS VendorUnitPrice, i.Quantity,
    i.GlassItemHeight AS Height, i.GlassItemWidth AS Width, i.ClientMultiplePanelDiscountAmount AS MultiplePanelDiscount,
    i.VendorMultiplePanelDiscountAmount AS VendorMultiplePanelDiscount
FROM DALDEFENJobQuoteItem i JOIN DALDEFENJobQuoteHeader h ON h.ID = i.QuoteHeaderID
WHERE h.JobID = @JobID AND i.QuoteItemTypeID = 7 AND (@Accepted IS NULL OR h.Accepted = @Accepted)
  AND (@QuoteTypeID IS NULL OR h.QuoteTypeID = @QuoteTypeID)
ORDER BY i.QuoteHeaderID, i.ID;
GO

CREATE PROCEDURE prUPD_DALDEFENJobQuoteItem @QuoteItemID int, @VendorCost money, @VendorMultiplePanelDiscountAmount money = NULL AS
UPDATE DALDEFENJobQuoteItem SET VendorUnitAmount = @VendorCost, VendorMultiplePanelDiscountAmount = @VendorMultiplePanelDiscountAmount
WHERE ID = @QuoteItemID;
GO

-- =============================================================================================
-- Invoices: a header, and the jobs on it (DALDEFENJobView.InvoiceID)
-- =============================================================================================
CREATE TABLE DALDEFENJobViewInvoice (
    ID INTEGER PRIMARY KEY,
    InvoiceNumber nvarchar(20),
    InvoiceDate datetime,
    Notes nvarchar(1000),
    TotalInvoiced money,            -- GST inclusive
    TotalGST money,
    InvoiceStatus bit,              -- NULL until set (read as True)
    AddedBy nvarchar(20),
    AddedDate datetime
)
GO

CREATE PROCEDURE prINS_DALDEFENJobInvoice @InvoiceNumber varchar(20) = NULL, @AddedBy varchar(20) = NULL,
    @InvoiceID varchar(50) = NULL OUTPUT AS
INSERT INTO DALDEFENJobViewInvoice (InvoiceNumber, InvoiceDate, TotalInvoiced, TotalGST, AddedBy, AddedDate)
VALUES (@InvoiceNumber, GETDATE(), 0, 0, @AddedBy, GETDATE());
SELECT last_insert_rowid() AS [@InvoiceID];
GO

-- One invoice, or all invoices (optionally those carrying a job of the vendor / client company).
CREATE PROCEDURE prSEL_DALDEFENJobViewInvoice @InvoiceID int = NULL, @VendorID int = NULL, @ClientCompanyID int = NULL AS
SELECT i.ID, i.InvoiceNumber, i.InvoiceDate, i.Notes, i.TotalInvoiced, i.TotalGST, i.InvoiceStatus, i.AddedBy, i.AddedDate,
    (SELECT COUNT(*) FROM DALDEFENJobView j WHERE j.InvoiceID = i.ID) AS Jobs
FROM DALDEFENJobViewInvoice i
WHERE (@InvoiceID IS NULL OR i.ID = @InvoiceID)
  AND (@VendorID IS NULL OR EXISTS (SELECT 1 FROM DALDEFENJobView j WHERE j.InvoiceID = i.ID AND j.VendorID = @VendorID))
  AND (@ClientCompanyID IS NULL OR EXISTS (SELECT 1 FROM DALDEFENJobView j WHERE j.InvoiceID = i.ID AND j.ClientCompanyID = @ClientCompanyID))
ORDER BY i.ID DESC;
GO

-- Totals from the jobs on the invoice: GST = job amounts x the GST default, TotalInvoiced includes it.
CREATE PROCEDURE prUPD_DALDEFENJobViewInvoice @InvoiceID int AS
UPDATE DALDEFENJobViewInvoice SET
    TotalGST = (SELECT ROUND(IFNULL(SUM(j.JobAmount), 0) * IFNULL((SELECT Number FROM Defaults WHERE Item = 'GST'), 0), 2)
                FROM DALDEFENJobView j WHERE j.InvoiceID = @InvoiceID),
    TotalInvoiced = (SELECT ROUND(IFNULL(SUM(j.JobAmount), 0) * (1 + IFNULL((SELECT Number FROM Defaults WHERE Item = 'GST'), 0)), 2)
                FROM DALDEFENJobView j WHERE j.InvoiceID = @InvoiceID)
WHERE ID = @InvoiceID;
GO

CREATE PROCEDURE prUPD_DALDEFENJobViewInvoiceState @InvoiceID int, @InvoiceStatus bit AS
UPDATE DALDEFENJobViewInvoice SET InvoiceStatus = @InvoiceStatus WHERE ID = @InvoiceID;
GO

-- The jobs on an invoice, limited to the vendor / client company when given.
CREATE PROCEDURE prSEL_DALDEFENInvoiceJob @InvoiceID int, @VendorID int = NULL, @ClientCompanyID int = NULL AS
SELECT j.ID, j.Job_No, j.Address, j.Suburb, j.PostCode, j.ClientCompanyID, cc.Name AS ClientCompanyName,
    j.VendorID, v.Name AS VendorName, j.JobAmount, j.VendorPrice, j.Status AS StatusID, s.Description AS Status, j.JC_DateTime
FROM DALDEFENJobView j
    LEFT JOIN AttachClientCompany cc ON cc.ID = j.ClientCompanyID
    LEFT JOIN AttachVendorCompany v ON v.ID = j.VendorID
    LEFT JOIN MenuDALDEFENJobViewStatus s ON s.ID = j.Status
WHERE j.InvoiceID = @InvoiceID AND (@VendorID IS NULL OR j.VendorID = @VendorID)
  AND (@ClientCompanyID IS NULL OR j.ClientCompanyID = @ClientCompanyID)
ORDER BY j.Job_No;
GO

-- Export lines of an invoice: one per job, amounts with GST.
CREATE PROCEDURE prSEL_DALDEFENInvoiceJobExport @InvoiceID int AS
SELECT i.InvoiceNumber, i.InvoiceDate, j.Job_No, j.Member_No, j.Address, j.Suburb, j.PostCode, cc.Name AS ClientCompanyName,
    j.JobAmount, ROUND(IFNULL(j.JobAmount, 0) * IFNULL((SELECT Number FROM Defaults WHERE Item = 'GST'), 0), 2) AS GST,
    ROUND(IFNULL(j.JobAmount, 0) * (1 + IFNULL((SELECT Number FROM Defaults WHERE Item = 'GST'), 0)), 2) AS Total
FROM DALDEFENJobView j
    JOIN DALDEFENJobViewInvoice i ON i.ID = j.InvoiceID
    LEFT JOIN AttachClientCompany cc ON cc.ID = j.ClientCompanyID
WHERE j.InvoiceID = @InvoiceID
ORDER BY j.Job_No;
GO

-- =============================================================================================
-- Scheduled works: details row (table in 30_jobs.sql), status history, inclusions, set-price products
-- =============================================================================================
CREATE TABLE DALDEFENJobViewScheduledInclusion (
    ID INTEGER PRIMARY KEY,
    JobID int NOT NULL,
    InclusionID int NOT NULL,       -- DALDEFENQuoteInclusion.ID
    InsertedByID int,
    InsertedDate datetime,
    UNIQUE (JobID, InclusionID)
)
GO

CREATE TABLE DALDEFENJobViewScheduledSetPrice (
    ID INTEGER PRIMARY KEY,
    JobID int NOT NULL,
    SetPriceProductID int NOT NULL, -- DALDEFENSetPriceProduct.ID
    Quantity int,
    InsertedByID int,
    InsertedDate datetime,
    UNIQUE (JobID, SetPriceProductID)
)
GO

CREATE PROCEDURE prSEL_DALDEFENJobViewScheduledByJobID @JobID int AS
SELECT ID, JobID, QuoteAttached, ScopeAttached, EmergencyID, AppointmentDate, AppointmentTimeslotID, VendorQuoteText,
    ScopeOfWork, AdminHours, AdminRate, AdminUser, ScopeTypeID, QuotePrice, QuoteMarkup, HourlyRate, MaterialsMarkup,
    PaymentTypeID, LostReasonID, InsertedByID, InsertedDate
FROM DALDEFENJobViewScheduled WHERE JobID = @JobID;
GO

-- Overwrites every field of row @ID; @Appointment is the AppointmentDate column.
CREATE PROCEDURE prUPD_DALDEFENJobViewScheduled @ID int, @EmergencyID int = NULL, @QuoteAttached bit = NULL,
    @ScopeAttached bit = NULL, @Appointment datetime = NULL, @AppointmentTimeslotID int = NULL,
    @VendorQuoteText nvarchar(2000) = NULL, @ScopeOfWork nvarchar(max) = NULL, @ScopeTypeID int = NULL,
    @AdminHours decimal(18,2) = NULL, @AdminRate decimal(18,2) = NULL, @AdminUser int = NULL,
    @QuotePrice decimal(18,2) = NULL, @QuoteMarkup decimal(18,4) = NULL, @HourlyRate decimal(18,2) = NULL,
    @MaterialsMarkup decimal(18,4) = NULL, @PaymentTypeID int = NULL, @LostReasonID int = NULL AS
UPDATE DALDEFENJobViewScheduled SET EmergencyID = @EmergencyID, QuoteAttached = @QuoteAttached,
    ScopeAttached = @ScopeAttached, AppointmentDate = @Appointment, AppointmentTimeslotID = @AppointmentTimeslotID,
    VendorQuoteText = @VendorQuoteText, ScopeOfWork = @ScopeOfWork, ScopeTypeID = @ScopeTypeID, AdminHours = @AdminHours,
    AdminRate = @AdminRate, AdminUser = @AdminUser, QuotePrice = @QuotePrice, QuoteMarkup = @QuoteMarkup,
    HourlyRate = @HourlyRate, MaterialsMarkup = @MaterialsMarkup, PaymentTypeID = @PaymentTypeID,
    LostReasonID = @LostReasonID
WHERE ID = @ID;
GO

-- The scheduled workflow (Registered, Awaiting Quote, Received Quote, Provided Quote, Scheduled, Arrived,
-- then Lost), each with the latest time the job reached it (NULL if never).
CREATE PROCEDURE prSEL_DALDEFENJobViewStatusByScheduled @JobID int AS
WITH wf (StatusID, Ord) AS (VALUES (5, 1), (6, 2), (7, 3), (8, 4), (9, 5), (10, 6), (4, 7))
SELECT wf.StatusID AS ID, s.Description,
    (SELECT MAX(h.InsertedDate) FROM DALDEFENJobViewStatus h WHERE h.JobID = @JobID AND h.StatusID = wf.StatusID) AS StatusChange
FROM wf JOIN MenuDALDEFENJobViewStatus s ON s.ID = wf.StatusID
ORDER BY wf.Ord;
GO

-- Every active inclusion (and any inactive one still linked), Selected = 1 when linked to the job.
CREATE PROCEDURE prSEL_DALDEFENJobViewScheduledInclusionByJobID @JobID int AS
SELECT q.ID, q.ItemDescription, q.Type, q.Status, CASE WHEN si.ID IS NULL THEN 0 ELSE 1 END AS Selected
FROM DALDEFENQuoteInclusion q
    LEFT JOIN DALDEFENJobViewScheduledInclusion si ON si.InclusionID = q.ID AND si.JobID = @JobID
WHERE q.Status = 1 OR si.ID IS NOT NULL
ORDER BY q.ID;
GO

CREATE PROCEDURE prINS_DALDEFENJobViewScheduledInclusion @JobID int, @InsertedByID int = NULL, @InclusionIDList KeyList READONLY AS
INSERT INTO DALDEFENJobViewScheduledInclusion (JobID, InclusionID, InsertedByID, InsertedDate)
SELECT DISTINCT @JobID, ID, @InsertedByID, GETDATE() FROM InclusionIDList
WHERE ID NOT IN (SELECT InclusionID FROM DALDEFENJobViewScheduledInclusion WHERE JobID = @JobID);
GO

CREATE PROCEDURE prDEL_DALDEFENJobViewScheduledInclusion @JobID int, @InclusionIDList KeyList READONLY AS
DELETE FROM DALDEFENJobViewScheduledInclusion WHERE JobID = @JobID AND InclusionID IN (SELECT ID FROM InclusionIDList);
GO

-- Every active set-price product (and any inactive one still on the job), Selected and Quantity for the job.
CREATE PROCEDURE prSEL_DALDEFENJobViewScheduledSetPriceByJobID @JobID int AS
SELECT p.ID, p.ItemDescription, p.Price, p.Cost, p.Status, CASE WHEN sp.ID IS NULL THEN 0 ELSE 1 END AS Selected, sp.Quantity
FROM DALDEFENSetPriceProduct p
    LEFT JOIN DALDEFENJobViewScheduledSetPrice sp ON sp.SetPriceProductID = p.ID AND sp.JobID = @JobID
WHERE p.Status = 1 OR sp.ID IS NOT NULL
ORDER BY p.ID;
GO

-- @SetPriceIDList: ID = product, ForeignID = quantity.
CREATE PROCEDURE prINS_DALDEFENJobViewScheduledSetPrice @JobID int, @InsertedByID int = NULL, @SetPriceIDList ForeignKeyList READONLY AS
INSERT INTO DALDEFENJobViewScheduledSetPrice (JobID, SetPriceProductID, Quantity, InsertedByID, InsertedDate)
SELECT @JobID, ID, ForeignID, @InsertedByID, GETDATE() FROM SetPriceIDList WHERE true
    ON CONFLICT (JobID, SetPriceProductID) DO UPDATE SET Quantity = excluded.Quantity;
GO

CREATE PROCEDURE prUPD_DALDEFENJobViewScheduledSetPrice @JobID int, @SetPriceIDQtyList ForeignKeyList READONLY AS
UPDATE DALDEFENJobViewScheduledSetPrice
SET Quantity = (SELECT l.ForeignID FROM SetPriceIDQtyList l WHERE l.ID = DALDEFENJobViewScheduledSetPrice.SetPriceProductID)
WHERE JobID = @JobID AND SetPriceProductID IN (SELECT ID FROM SetPriceIDQtyList);
GO

-- @SetPriceIDList: product IDs only.
CREATE PROCEDURE prDEL_DALDEFENJobViewScheduledSetPrice @JobID int, @SetPriceIDList KeyList READONLY AS
DELETE FROM DALDEFENJobViewScheduledSetPrice WHERE JobID = @JobID AND SetPriceProductID IN (SELECT ID FROM SetPriceIDList);
GO

-- =============================================================================================
-- Glass pricing. A glass item has a type; types 5 (after hours / weekend), 6 (public holiday) and
-- 7 (multiple-panel deduction) are per-size rate items (Enums.GlassItemType). Prices are per company,
-- item and size.
-- =============================================================================================
CREATE TABLE AttachGlassItem (
    ID INTEGER PRIMARY KEY,
    Description nvarchar(200),
    GlassItemTypeID int NOT NULL
)
GO

CREATE TABLE AttachClientCompanyGlassPrice (
    ID INTEGER PRIMARY KEY,
    ClientCompanyID int NOT NULL,
    GlassItemID int NOT NULL,
    GlassItemSizeID int NOT NULL,
    Amount money
)
GO

CREATE TABLE AttachVendorCompanyGlassPrice (
    ID INTEGER PRIMARY KEY,
    VendorCompanyID int NOT NULL,
    GlassItemID int NOT NULL,
    GlassItemSizeID int NOT NULL,
    Amount money
)
GO

CREATE TABLE MenuGlassRecommendation (
    ID INTEGER PRIMARY KEY,
    Description nvarchar(500),
    Status bit NOT NULL DEFAULT 1,
    ListOrder int
)
GO

-- The company's prices of the listed items, plus every price of an item whose type is listed.
CREATE PROCEDURE prSEL_ClientCompanyGlassPriceList @ClientCompanyID int, @GlassItemIDs KeyList READONLY,
    @GlassItemTypeIDs KeyList READONLY AS
SELECT p.GlassItemID, g.Description AS GlassItemDesc, p.GlassItemSizeID, g.GlassItemTypeID, p.Amount AS ClientCompanyAmount
FROM AttachClientCompanyGlassPrice p JOIN AttachGlassItem g ON g.ID = p.GlassItemID
WHERE p.ClientCompanyID = @ClientCompanyID
  AND (p.GlassItemID IN (SELECT ID FROM GlassItemIDs) OR g.GlassItemTypeID IN (SELECT ID FROM GlassItemTypeIDs))
ORDER BY p.GlassItemID, p.GlassItemSizeID;
GO

CREATE PROCEDURE prSEL_VendorCompanyGlassPriceList @VendorCompanyID int, @GlassItemIDs KeyList READONLY,
    @GlassItemTypeIDs KeyList READONLY AS
SELECT p.GlassItemID, g.Description AS GlassItemDesc, p.GlassItemSizeID, g.GlassItemTypeID, p.Amount AS VendorCompanyAmount
FROM AttachVendorCompanyGlassPrice p JOIN AttachGlassItem g ON g.ID = p.GlassItemID
WHERE p.VendorCompanyID = @VendorCompanyID
  AND (p.GlassItemID IN (SELECT ID FROM GlassItemIDs) OR g.GlassItemTypeID IN (SELECT ID FROM GlassItemTypeIDs))
ORDER BY p.GlassItemID, p.GlassItemSizeID;
GO

CREATE PROCEDURE prSEL_MenuGlassRecommendation AS
SELECT ID, Description FROM MenuGlassRecommendation WHERE Status = 1 ORDER BY ListOrder, ID;
GO
