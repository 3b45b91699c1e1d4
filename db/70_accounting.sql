-- Accounting (EasyBuild Finance) tables that the accounting stand-in
-- (stubs/EasyBuildFinanceBusinessServices) posts to: AR invoices with their lines and receipts,
-- AP documents, and the client and vendor fees looked up by name.

CREATE TABLE AttachARInvoice (
    ID INTEGER PRIMARY KEY,
    JobID int,                      -- AttachJobDetails.ID
    ProjectID nvarchar(20),
    ReportTemplateID int,           -- 3 = excess quick invoice
    Description nvarchar(200),
    Amount money,                   -- total of the lines less ExcessDeduction
    ExcessDeduction money,
    InvoiceDate datetime,
    AddedBy int,
    Posted bit
)
GO

CREATE TABLE AttachARInvoiceItem (
    ID INTEGER PRIMARY KEY,
    ARInvoiceID int,
    Description nvarchar(200),
    Amount money
)
GO

CREATE TABLE AttachARReceipt (
    ID INTEGER PRIMARY KEY,
    ARInvoiceID int,
    PayMethodID int,                -- 1 = credit card
    NameOnCard nvarchar(100),
    Reference nvarchar(50),
    Amount money,
    ReceiptDate datetime,
    AddedBy int
)
GO

CREATE TABLE AttachAPDocumentHeader (
    ID INTEGER PRIMARY KEY,
    JobID int,                      -- AttachJobDetails.ID
    ProjectID nvarchar(20),
    VendorCompanyID int,
    Description nvarchar(200),
    Amount money,
    DocumentDate datetime,
    AddedBy int,
    Posted bit
)
GO

CREATE TABLE AttachClientCompanyFee (
    ID INTEGER PRIMARY KEY,
    ClientCompanyID int,
    FeeName nvarchar(100),
    Amount money
)
GO

CREATE TABLE AttachVendorCompanyFee (
    ID INTEGER PRIMARY KEY,
    VendorCompanyID int,
    FeeName nvarchar(100),
    Amount money
)
GO

CREATE VIEW Attachvw_ARInvoiceList AS
SELECT i.ID, i.JobID, i.ProjectID, i.ReportTemplateID, i.Description, i.Amount, i.ExcessDeduction,
       i.InvoiceDate, i.Posted,
       i.Amount - ifnull((SELECT SUM(r.Amount) FROM AttachARReceipt r WHERE r.ARInvoiceID = i.ID), 0) AS Outstanding
FROM AttachARInvoice i
GO
