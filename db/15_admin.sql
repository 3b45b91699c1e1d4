-- Admin data (owner: admin): company details and logo, the Defaults settings table, the main menu,
-- quote inclusion notes, set-price products, appointment time slots and call scripts (workflows
-- with their binary step tree). The ETA matrix and job types are in another file.
-- Dates are stored as text 'yyyy-MM-dd HH:mm:ss'.

-- ---------------------------------------------------------------------------------------------
-- Company and Defaults
-- ---------------------------------------------------------------------------------------------
-- The EasyService company record: letterhead, contact details, storm mode, SMS gateway login, logo.
CREATE TABLE Company (
    ID INTEGER PRIMARY KEY,
    LetterheadName nvarchar(200),
    Name nvarchar(200),
    ACN nvarchar(20),
    Phone nvarchar(30),
    PhoneInternal nvarchar(30),
    Fax nvarchar(30),
    StreetNumber nvarchar(20),
    StreetName nvarchar(100),
    StreetType nvarchar(20),
    Suburb nvarchar(100),
    State nvarchar(10),
    PostCode nvarchar(10),
    StormMode bit,
    SMSUsername nvarchar(100),
    SMSPassword nvarchar(100),
    Logo varbinary(max)
)
GO
-- The companies the code names: 66 is Zaldenix (Enums.ZaldenixCompanyID, whose logo
-- GetJALVIRENLogo reads); 29 holds the SMS gateway login that GetSMSCredentials reads.
INSERT INTO Company (ID, Name) VALUES (66, 'Zaldenix'), (29, NULL)
GO

-- System settings by item name: a number, a text and a second text (e.g. a password).
CREATE TABLE Defaults (
    ID INTEGER PRIMARY KEY,
    Item nvarchar(100) NOT NULL UNIQUE,
    Number decimal(18,4),
    [Text] nvarchar(500),
    Text2 nvarchar(500)
)
GO
-- Items the code reads by name. GST is a fraction (JobDetails: JobAmount * GST; the quote header
-- shows price + price * GST). The ETA default is in seconds (JobDetails, ETAAdmin's new cells). The proxy login (Text = user, Text2 = password) is filled in on site.
INSERT INTO Defaults (Item, Number, [Text], Text2) VALUES
 ('GST', 0.1, NULL, NULL),
 ('EasyService ETA Critical', 7200, NULL, NULL),
 ('Proxy Credentials', NULL, NULL, NULL)
GO

CREATE PROCEDURE prSEL_CompanyByID @ID int AS
SELECT ID, LetterheadName, Name, ACN, Phone, PhoneInternal, Fax, StreetNumber, StreetName, StreetType,
       Suburb, State, PostCode, StormMode, SMSUsername, SMSPassword
FROM Company WHERE ID = @ID;
GO

CREATE PROCEDURE prSEL_CompanyLogoByCompanyID @CompanyID int AS
SELECT Logo FROM Company WHERE ID = @CompanyID AND Logo IS NOT NULL;
GO

CREATE PROCEDURE prSEL_DefaultsLookupItem @Item nvarchar(100) AS
SELECT ID, Item, Number, [Text], Text2 FROM Defaults WHERE Item = @Item;
GO

CREATE PROCEDURE prUPD_DefaultsNumberByItem @Item nvarchar(100), @Number real AS
UPDATE Defaults SET Number = @Number WHERE Item = @Item;
GO

-- ---------------------------------------------------------------------------------------------
-- Main menu: headers and items; an item with a PermissionID shows only to users granted it
-- (DALDEFENUserPermission), one without shows to every user.
-- ---------------------------------------------------------------------------------------------
CREATE TABLE MenuDALDEFENMenuHeader (
    ID INTEGER PRIMARY KEY,
    Name nvarchar(100) NOT NULL,
    ListOrder int
)
GO
CREATE TABLE MenuDALDEFENMenuItem (
    ID INTEGER PRIMARY KEY,
    HeaderID int,                   -- MenuDALDEFENMenuHeader.ID
    Name nvarchar(100) NOT NULL,
    Link nvarchar(300),
    ListOrder int,
    MenuItemTypeID int NOT NULL DEFAULT 1,  -- Enums.MenuItemType: 1 HyperLink, 2 ActionButton
    IsDefault bit NOT NULL DEFAULT 0,
    OnlyShowOnPages nvarchar(500),  -- comma list of page names, no spaces; NULL/'' = every page
    NeverShowInSubMenu bit NOT NULL DEFAULT 0,
    PermissionID int,               -- MenuDALDEFENUserPermission.ID (Enums.UserPermissions)
    Status bit NOT NULL DEFAULT 1
)
GO

-- Grouped by header (header order, then header ID) so GetMainMenu starts a header on each change.
CREATE PROCEDURE prSEL_MenuDALDEFENMenuByUserID @UserID int AS
SELECT h.ID AS HeaderID, h.Name AS HeaderName, h.ListOrder AS HeaderListOrder,
       i.ID AS ItemID, i.ListOrder AS ItemListOrder, i.Name, i.Link, i.MenuItemTypeID, i.IsDefault,
       i.OnlyShowOnPages, i.NeverShowInSubMenu
FROM MenuDALDEFENMenuItem i
LEFT JOIN MenuDALDEFENMenuHeader h ON h.ID = i.HeaderID
WHERE i.Status = 1
  AND EXISTS (SELECT 1 FROM DALDEFENUsers u WHERE u.ID = @UserID AND u.Status = 1)
  AND (i.PermissionID IS NULL
       OR EXISTS (SELECT 1 FROM DALDEFENUserPermission p WHERE p.UserID = @UserID AND p.PermissionDetailID = i.PermissionID))
ORDER BY IFNULL(h.ListOrder, 999), IFNULL(h.ID, 0), IFNULL(i.ListOrder, 999), i.ID;
GO

-- ---------------------------------------------------------------------------------------------
-- Quote inclusion notes
-- ---------------------------------------------------------------------------------------------
CREATE TABLE DALDEFENQuoteInclusion (
    ID INTEGER PRIMARY KEY,
    ItemDescription nvarchar(1000),
    Type nvarchar(50),
    Status bit NOT NULL DEFAULT 1,
    InsertedByID int,
    InsertedDate datetime
)
GO

CREATE PROCEDURE prSEL_DALDEFENQuoteInclusion @ID int = NULL, @Status bit = NULL AS
SELECT ID, ItemDescription, Status, Type, InsertedByID, InsertedDate
FROM DALDEFENQuoteInclusion
WHERE (@ID IS NULL OR ID = @ID) AND (@Status IS NULL OR Status = @Status)
ORDER BY ID;
GO

CREATE PROCEDURE prSEL_DALDEFENQuoteInclusionsByIDList @InclusionList KeyList READONLY AS
SELECT ID, ItemDescription, Status, Type, InsertedByID, InsertedDate
FROM DALDEFENQuoteInclusion
WHERE ID IN (SELECT ID FROM InclusionList)
ORDER BY ID;
GO

CREATE PROCEDURE prINS_DALDEFENQuoteInclusion @ItemDescription nvarchar(1000) = NULL, @Type nvarchar(50) = NULL,
    @InsertedByID int AS
INSERT INTO DALDEFENQuoteInclusion (ItemDescription, Type, Status, InsertedByID, InsertedDate)
VALUES (@ItemDescription, @Type, 1, @InsertedByID, GETDATE());
GO

CREATE PROCEDURE prUPD_DALDEFENQuoteInclusion @ItemDescription nvarchar(1000) = NULL, @Type nvarchar(50) = NULL,
    @Status bit, @ID int AS
UPDATE DALDEFENQuoteInclusion SET ItemDescription = @ItemDescription, Type = @Type, Status = @Status
WHERE ID = @ID;
GO

-- ---------------------------------------------------------------------------------------------
-- Set-price products (prices and costs exclude GST)
-- ---------------------------------------------------------------------------------------------
CREATE TABLE DALDEFENSetPriceProduct (
    ID INTEGER PRIMARY KEY,
    ItemDescription nvarchar(500),
    Price money,
    Cost money,
    Status bit NOT NULL DEFAULT 1,
    InsertedByID int,
    InsertedDate datetime
)
GO

CREATE PROCEDURE prSEL_DALDEFENSetPriceProduct @ID int = NULL, @Status bit = NULL AS
SELECT ID, ItemDescription, Status, Price, Cost, InsertedByID, InsertedDate
FROM DALDEFENSetPriceProduct
WHERE (@ID IS NULL OR ID = @ID) AND (@Status IS NULL OR Status = @Status)
ORDER BY ID;
GO

-- ForeignID (the quantity) is not needed here; each listed product comes back once.
CREATE PROCEDURE prSEL_DALDEFENSetPriceProductsByIDList @ProductList ForeignKeyList READONLY AS
SELECT ID, ItemDescription, Cost, Price, Status, InsertedByID, InsertedDate
FROM DALDEFENSetPriceProduct
WHERE ID IN (SELECT ID FROM ProductList)
ORDER BY ID;
GO

CREATE PROCEDURE prINS_DALDEFENSetPriceProduct @ItemDescription nvarchar(500) = NULL, @Price money, @Cost money,
    @InsertedByID int AS
INSERT INTO DALDEFENSetPriceProduct (ItemDescription, Price, Cost, Status, InsertedByID, InsertedDate)
VALUES (@ItemDescription, @Price, @Cost, 1, @InsertedByID, GETDATE());
GO

CREATE PROCEDURE prUPD_DALDEFENSetPriceProduct @ItemDescription nvarchar(500) = NULL, @Price money, @Cost money,
    @Status bit, @ID int AS
UPDATE DALDEFENSetPriceProduct SET ItemDescription = @ItemDescription, Price = @Price, Cost = @Cost, Status = @Status
WHERE ID = @ID;
GO

-- ---------------------------------------------------------------------------------------------
-- Appointment time slots: StartTime/EndTime are TimeSpan ticks of the time of day.
-- ---------------------------------------------------------------------------------------------
CREATE TABLE DALDEFENTimeslot (
    ID INTEGER PRIMARY KEY,
    StartTime bigint NOT NULL,
    EndTime bigint NOT NULL,
    Status bit NOT NULL DEFAULT 1,
    InsertedByID int,
    InsertedDate datetime
)
GO

-- In start-time order: ValidateTimeslots and GetThresholdRow walk the rows in order.
CREATE PROCEDURE prSEL_DALDEFENTimeslot @ID int = NULL, @Status bit = NULL AS
SELECT ID, StartTime, EndTime, Status, InsertedByID, InsertedDate
FROM DALDEFENTimeslot
WHERE (@ID IS NULL OR ID = @ID) AND (@Status IS NULL OR Status = @Status)
ORDER BY StartTime, EndTime, ID;
GO

CREATE PROCEDURE prINS_DALDEFENTimeslot @StartTime bigint, @EndTime bigint, @InsertedByID int AS
INSERT INTO DALDEFENTimeslot (StartTime, EndTime, Status, InsertedByID, InsertedDate)
VALUES (@StartTime, @EndTime, 1, @InsertedByID, GETDATE());
GO

CREATE PROCEDURE prUPD_DALDEFENTimeslot @ID int, @StartTime bigint, @EndTime bigint, @Status bit AS
UPDATE DALDEFENTimeslot SET StartTime = @StartTime, EndTime = @EndTime, Status = @Status WHERE ID = @ID;
GO

-- ---------------------------------------------------------------------------------------------
-- Call scripts: a script (job type + job event) starts at a node; each node points at its data
-- row (the step's content) and at up to two next nodes (LeftID/RightID: the decision branches).
-- ---------------------------------------------------------------------------------------------
CREATE TABLE DALDEFENScriptWorkflow (
    ID INTEGER PRIMARY KEY,
    JobTypeID int,
    JobEvent int,                   -- ScriptWorkflow.JobEvents
    Title nvarchar(200),
    Status bit NOT NULL DEFAULT 0,  -- one active script per job type and event
    StartNodeID int,                -- DALDEFENWorkflowNode.ID
    InsertedBy int,
    InsertedDate datetime
)
GO
CREATE TABLE DALDEFENWorkflowNodeData (
    ID INTEGER PRIMARY KEY,
    NodeTitle nvarchar(200),
    [Text] nvarchar(4000),
    IsDecision bit NOT NULL DEFAULT 0,
    DecisionLeftText nvarchar(200),
    DecisionRightText nvarchar(200),
    IsQuestion bit NOT NULL DEFAULT 0,
    Question nvarchar(1000),
    IsFormatVariable bit NOT NULL DEFAULT 0,
    FormatVariable int,             -- ScriptWorkflow.FormatVariables
    IsDescription bit NOT NULL DEFAULT 0,
    ContinueOnComplete bit NOT NULL DEFAULT 0,
    Status bit NOT NULL DEFAULT 1,
    InsertedBy int,
    InsertedDate datetime
)
GO
CREATE TABLE DALDEFENWorkflowNode (
    ID INTEGER PRIMARY KEY,
    NodeDataID int,                 -- DALDEFENWorkflowNodeData.ID
    LeftID int,                     -- next node (left branch), NULL for none
    RightID int,                    -- next node (right branch), NULL for none
    Status bit NOT NULL DEFAULT 1,
    InsertedBy int,
    InsertedDate datetime
)
GO
-- The answers recorded while a script is run for a job.
CREATE TABLE DALDEFENWorkflowNodeResponse (
    ID INTEGER PRIMARY KEY,
    ScriptWorkflowID int,
    NodeID int,
    JobID int,                      -- DALDEFENJobView.ID
    Response nvarchar(1000),
    InsertedBy int,
    InsertedDate datetime
)
GO

CREATE PROCEDURE prSEL_DALDEFENScriptWorkflow @ID int = NULL AS
SELECT w.ID, w.JobTypeID, jt.Code, w.JobEvent, w.Title, w.Status, w.StartNodeID, w.InsertedBy, w.InsertedDate
FROM DALDEFENScriptWorkflow w
LEFT JOIN AttachMenuDALDEFENJobType jt ON jt.ID = w.JobTypeID
WHERE @ID IS NULL OR w.ID = @ID
ORDER BY w.ID;
GO

-- The job's details with the active script for its job type and the event; no row if none.
CREATE PROCEDURE prSEL_DALDEFENScriptWorkflowByJobID @JobID int, @JobEvent int AS
SELECT j.ID, j.Job_No, IFNULL(jt.Code, j.JobType) AS JobType, j.JobTypeID,
       w.ID AS WorkflowID, w.JobEvent, w.Title, w.StartNodeID,
       j.Suburb, j.ETA, j.JRCVD_DateTime,
       TRIM(IFNULL(j.CallerName, '') || ' ' || IFNULL(j.CallerPhone, '')) AS MemberContact
FROM DALDEFENJobView j
JOIN DALDEFENScriptWorkflow w ON w.JobTypeID = j.JobTypeID AND w.JobEvent = @JobEvent AND w.Status = 1
LEFT JOIN AttachMenuDALDEFENJobType jt ON jt.ID = j.JobTypeID
WHERE j.ID = @JobID
ORDER BY w.ID;
GO

-- A new active script becomes the only active one for its job type and event.
CREATE PROCEDURE prINS_DALDEFENScriptWorkflow @StartNodeID int = NULL, @JobType int, @JobEvent int,
    @Title nvarchar(200) = NULL, @Status bit, @InsertedBy int = NULL AS
INSERT INTO DALDEFENScriptWorkflow (JobTypeID, JobEvent, Title, Status, StartNodeID, InsertedBy, InsertedDate)
VALUES (@JobType, @JobEvent, @Title, @Status, NULLIF(@StartNodeID, 0), @InsertedBy, GETDATE());
UPDATE DALDEFENScriptWorkflow SET Status = 0
WHERE @Status = 1 AND JobTypeID = @JobType AND JobEvent = @JobEvent AND ID <> last_insert_rowid();
GO

CREATE PROCEDURE prUPD_DALDEFENScriptWorkflow @ID int, @JobType int, @JobEvent int, @Title nvarchar(200) = NULL,
    @Status bit AS
UPDATE DALDEFENScriptWorkflow SET JobTypeID = @JobType, JobEvent = @JobEvent, Title = @Title, Status = @Status
WHERE ID = @ID;
GO

-- Makes @ID the single active script for the job type and event.
CREATE PROCEDURE prUPD_DALDEFENScriptWorkflowStatus @ID int, @JobType int, @JobEvent int AS
UPDATE DALDEFENScriptWorkflow SET Status = CASE WHEN ID = @ID THEN 1 ELSE 0 END
WHERE ID = @ID OR (JobTypeID = @JobType AND JobEvent = @JobEvent);
GO

CREATE PROCEDURE prUPD_DALDEFENScriptWorkflowStartNode @ID int, @StartNodeID int AS
UPDATE DALDEFENScriptWorkflow SET StartNodeID = NULLIF(@StartNodeID, 0) WHERE ID = @ID;
GO

CREATE PROCEDURE prSEL_DALDEFENWorkFlowNodeResponseData AS
SELECT r.ID, r.ScriptWorkflowID, w.Title, r.JobID, j.Job_No, r.NodeID, d.NodeTitle, r.Response,
       r.InsertedBy, r.InsertedDate
FROM DALDEFENWorkflowNodeResponse r
LEFT JOIN DALDEFENScriptWorkflow w ON w.ID = r.ScriptWorkflowID
LEFT JOIN DALDEFENJobView j ON j.ID = r.JobID
LEFT JOIN DALDEFENWorkflowNode n ON n.ID = r.NodeID
LEFT JOIN DALDEFENWorkflowNodeData d ON d.ID = n.NodeDataID
ORDER BY r.ID;
GO

CREATE PROCEDURE prSEL_DALDEFENWorkflowNodeByID @NodeID int AS
SELECT n.ID, n.NodeDataID, n.LeftID, n.RightID, n.Status, d.NodeTitle, d.[Text], d.IsDecision, d.DecisionLeftText,
       d.DecisionRightText, d.IsQuestion, d.Question, d.IsFormatVariable, d.FormatVariable, d.IsDescription,
       d.ContinueOnComplete
FROM DALDEFENWorkflowNode n
LEFT JOIN DALDEFENWorkflowNodeData d ON d.ID = n.NodeDataID
WHERE n.ID = @NodeID;
GO

CREATE PROCEDURE prINS_DALDEFENWorkflowNodeData @IsDecision bit, @IsDescription bit, @IsQuestion bit,
    @IsFormatVariable bit, @IsContinue bit, @Text nvarchar(4000) = NULL, @Title nvarchar(200) = NULL,
    @LeftText nvarchar(200) = NULL, @RightText nvarchar(200) = NULL, @FormatVariable int = NULL,
    @Question nvarchar(1000) = NULL, @Status bit = 1, @InsertedBy int = NULL, @NewDataID int = NULL OUTPUT AS
INSERT INTO DALDEFENWorkflowNodeData (NodeTitle, [Text], IsDecision, DecisionLeftText, DecisionRightText, IsQuestion,
    Question, IsFormatVariable, FormatVariable, IsDescription, ContinueOnComplete, Status, InsertedBy, InsertedDate)
VALUES (@Title, @Text, @IsDecision, @LeftText, @RightText, @IsQuestion, @Question, @IsFormatVariable,
    @FormatVariable, @IsDescription, @IsContinue, @Status, @InsertedBy, GETDATE());
SELECT last_insert_rowid() AS [@NewDataID];
GO

CREATE PROCEDURE prUPD_DALDEFENWorkflowNodeData @ID int, @IsDecision bit, @IsDescription bit, @IsQuestion bit,
    @IsFormatVariable bit, @IsContinue bit, @Text nvarchar(4000) = NULL, @Title nvarchar(200) = NULL,
    @LeftText nvarchar(200) = NULL, @RightText nvarchar(200) = NULL, @FormatVariable int = NULL,
    @Question nvarchar(1000) = NULL AS
UPDATE DALDEFENWorkflowNodeData SET NodeTitle = @Title, [Text] = @Text, IsDecision = @IsDecision,
    DecisionLeftText = @LeftText, DecisionRightText = @RightText, IsQuestion = @IsQuestion, Question = @Question,
    IsFormatVariable = @IsFormatVariable, FormatVariable = @FormatVariable, IsDescription = @IsDescription,
    ContinueOnComplete = @IsContinue
WHERE ID = @ID;
GO

CREATE PROCEDURE prINS_DALDEFENWorkflowNode @NodeDataID int, @LeftID int = NULL, @RightID int = NULL,
    @InsertedBy int = NULL, @Status bit = 1, @NewNodeID int = NULL OUTPUT AS
INSERT INTO DALDEFENWorkflowNode (NodeDataID, LeftID, RightID, Status, InsertedBy, InsertedDate)
VALUES (@NodeDataID, NULLIF(@LeftID, 0), NULLIF(@RightID, 0), @Status, @InsertedBy, GETDATE());
SELECT last_insert_rowid() AS [@NewNodeID];
GO

-- @ID arrives as text (WorkflowStep.UpdateNodeIDs takes the node ID as a String).
CREATE PROCEDURE prUPD_DALDEFENWorkflowNode @ID int, @LeftID int = NULL, @RightID int = NULL AS
UPDATE DALDEFENWorkflowNode SET LeftID = NULLIF(@LeftID, 0), RightID = NULLIF(@RightID, 0)
WHERE ID = CAST(@ID AS INTEGER);
GO

-- The node itself and every node reachable from it through LeftID/RightID, each once.
CREATE PROCEDURE prSEL_DALDEFENWorkflowNodeDescendantsByID @ID int AS
WITH RECURSIVE d(ID) AS (
    SELECT ID FROM DALDEFENWorkflowNode WHERE ID = @ID
    UNION
    SELECT c.ID FROM d
    JOIN DALDEFENWorkflowNode p ON p.ID = d.ID
    JOIN DALDEFENWorkflowNode c ON c.ID = p.LeftID OR c.ID = p.RightID
)
SELECT n.ID, n.NodeDataID FROM DALDEFENWorkflowNode n WHERE n.ID IN (SELECT ID FROM d) ORDER BY n.ID;
GO

-- How many nodes outside the list still link to @ID (> 0: keep @ID and its sub-tree).
CREATE PROCEDURE prSEL_DALDEFENWorkflowNodeParentByID @OrphanList ForeignKeyList READONLY, @ID int AS
SELECT COUNT(*) AS Parents FROM DALDEFENWorkflowNode
WHERE (LeftID = @ID OR RightID = @ID) AND ID NOT IN (SELECT ID FROM OrphanList WHERE ID IS NOT NULL);
GO

-- A row when @ChildID would be orphaned: no node other than @ParentID links to it.
CREATE PROCEDURE prSEL_DALDEFENWorkflowNodeByParentID @ParentID int, @ChildID int AS
SELECT n.ID FROM DALDEFENWorkflowNode n
WHERE n.ID = @ChildID
  AND NOT EXISTS (SELECT 1 FROM DALDEFENWorkflowNode p
                  WHERE p.ID <> @ParentID AND (p.LeftID = @ChildID OR p.RightID = @ChildID));
GO

-- Deletes the listed nodes and their data rows, clearing links and start nodes that pointed at them.
CREATE PROCEDURE prDEL_DALDEFENWorkflowNode @NodeList ForeignKeyList READONLY AS
UPDATE DALDEFENWorkflowNode SET LeftID = NULL WHERE LeftID IN (SELECT ID FROM NodeList);
UPDATE DALDEFENWorkflowNode SET RightID = NULL WHERE RightID IN (SELECT ID FROM NodeList);
UPDATE DALDEFENScriptWorkflow SET StartNodeID = NULL WHERE StartNodeID IN (SELECT ID FROM NodeList);
DELETE FROM DALDEFENWorkflowNode WHERE ID IN (SELECT ID FROM NodeList);
DELETE FROM DALDEFENWorkflowNodeData
WHERE ID IN (SELECT ForeignID FROM NodeList)
  AND ID NOT IN (SELECT NodeDataID FROM DALDEFENWorkflowNode WHERE NodeDataID IS NOT NULL);
GO

-- Each node reachable from @ID with its depth (@ID = 1), the shortest path where several lead to it.
CREATE PROCEDURE prSEL_DALDEFENWorkflowNodeTreeLevel @ID int AS
WITH RECURSIVE t(ID, TreeLevel) AS (
    SELECT ID, 1 FROM DALDEFENWorkflowNode WHERE ID = @ID
    UNION
    SELECT c.ID, t.TreeLevel + 1 FROM t
    JOIN DALDEFENWorkflowNode p ON p.ID = t.ID
    JOIN DALDEFENWorkflowNode c ON c.ID = p.LeftID OR c.ID = p.RightID
    WHERE t.TreeLevel < (SELECT COUNT(*) FROM DALDEFENWorkflowNode)
)
SELECT ID, MIN(TreeLevel) AS TreeLevel FROM t GROUP BY ID ORDER BY MIN(TreeLevel), ID;
GO
