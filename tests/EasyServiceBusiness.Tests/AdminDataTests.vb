Imports EasyServiceBusiness.AdminData
Imports Workflow = EasyServiceBusiness.AdminData.ScriptWorkflow.Workflow
Imports WorkflowStep = EasyServiceBusiness.AdminData.ScriptWorkflow.WorkflowStep

' Admin data jobs: company and defaults, main menu, quote inclusions, set-price products, time
' slots and call scripts, through the stand-in on rows each test makes.
<Collection("Db")>
Public Class AdminDataTests

    ''' <summary>
    ''' The fixture argument is taken only so xUnit hands this class the shared "Db" collection
    ''' fixture; it is not stored, because every database helper is called through DbFixture's
    ''' shared members.
    ''' </summary>
    Public Sub New(fx As DbFixture)
    End Sub

    ''' <summary>
    ''' Formats a new GUID as 32 hex digits without hyphens and keeps the first 8. Tests append this
    ''' to item names, codes and titles so each test can find its own rows among rows left by other
    ''' tests or earlier runs.
    ''' </summary>
    Private Shared Function Uniq() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>
    ''' Returns Nothing typed as Boolean?, so the calls pick the status-filter overload rather than
    ''' the key-list overload. The tests use it where they do not filter on status.
    ''' </summary>
    Private Shared Function NoStatus() As Boolean?
        Return Nothing
    End Function

    ' ---------- Company and defaults ----------

    <Fact>
    Public Sub CompanyInfoAndStormMode()
        ' Insert returns the new row's ID, which is used as the company ID below. Fax is stored as
        ' NULL and StormMode as 1 so the reads can check both cases.
        Dim id = DbFixture.Insert("INSERT INTO Company (LetterheadName, Name, ACN, Phone, PhoneInternal, Fax, StreetNumber, StreetName, StreetType, Suburb, State, PostCode, StormMode) " &
                                  "VALUES ('Zaldenix Services', 'Zaldenix Pty Ltd', '123 456 789', '03 9000 1000', '100', NULL, '12', 'High', 'St', 'Northcote', 'VIC', '3070', 1)")
        Dim info = Company.GetCompanyInfo(id)
        Assert.Equal("Zaldenix Services", info.LetterHeadName)
        Assert.Equal("Zaldenix Pty Ltd", info.Name)
        Assert.Equal("123 456 789", info.ACN)
        Assert.Equal("03 9000 1000", info.Phone)
        Assert.Equal("100", info.PhoneInternal)
        ' A NULL Fax column comes back as an empty string, not Nothing.
        Assert.Equal("", info.Fax)
        ' The address joins number, street name and street type with spaces, then the suburb after
        ' a space, then a comma before state and postcode: "12", "High", "St", suburb, "VIC",
        ' "3070" give "<12 High St suburb>, VIC 3070".
        Assert.Equal("12 High St Northcote, VIC 3070", info.Address)
        Assert.True(Company.GetCompanyStormMode(id))

        ' NULL storm mode and a missing company read as False; a missing company leaves the fields Nothing.
        Dim plain = DbFixture.Insert("INSERT INTO Company (Name) VALUES ('Plain')")
        Assert.False(Company.GetCompanyStormMode(plain))
        Assert.False(Company.GetCompanyStormMode(-5))
        Assert.Null(Company.GetCompanyInfo(-5).Name)
    End Sub

    <Fact>
    Public Sub CompanyLogoAndSMSCredentials()
        ' The bytes are written as a parameter into the Logo column of company 66. GetJALVIRENLogo
        ' must return the same array, so that getter reads company 66.
        Dim logo = New Byte() {137, 80, 78, 71, 0, 255}
        DbFixture.Exec("UPDATE Company SET Logo = @p0 WHERE ID = 66", logo)
        Assert.Equal(logo, Company.GetJALVIRENLogo())

        ' The SMS login is read from company 29, while the proxy login comes from the Defaults row
        ' whose Item is 'Proxy Credentials' (Text is the user, Text2 the password).
        DbFixture.Exec("UPDATE Company SET SMSUsername = 'smsuser', SMSPassword = 'smspw' WHERE ID = 29")
        DbFixture.Exec("UPDATE Defaults SET [Text] = 'proxyuser', Text2 = 'proxypw' WHERE Item = 'Proxy Credentials'")
        ' The four strings start empty and are filled through the call's by-reference parameters,
        ' in this order: proxy user, proxy password, SMS user, SMS password. An empty return value
        ' means success.
        Dim pu = "", pp = "", su = "", sp = ""
        Assert.Equal("", Company.GetSMSCredentials(pu, pp, su, sp))
        Assert.Equal({"proxyuser", "proxypw", "smsuser", "smspw"}, {pu, pp, su, sp})
    End Sub

    <Fact>
    Public Sub DefaultsReadAndSaveByItem()
        ' A unique item name keeps this Defaults row from matching a seeded item or a row left by
        ' an earlier run.
        Dim item = "Test item " & Uniq()
        DbFixture.Exec("INSERT INTO Defaults (Item, Number, [Text]) VALUES (@p0, 2.5, 'hello')", item)
        ' err starts non-empty so the asserts show that a successful read resets it to "".
        Dim err = "x"
        ' GetNumberFromDefaults returns a Single, so the stored 2.5 is compared as 2.5F.
        Assert.Equal(2.5F, Defaults.GetNumberFromDefaults(item, err))
        Assert.Equal("", err)
        Assert.Equal("hello", Defaults.GetTextFromDefaults(item, err))
        Assert.Equal("", err)
        ' The save finds the row by its Item name, and the next read must return the new value.
        Defaults.SaveNumberToDefaults(item, 0.15F)
        Assert.Equal(0.15F, Defaults.GetNumberFromDefaults(item, err))

        ' The GST rate is seeded as a fraction (JobDetails multiplies the job amount by it).
        Assert.Equal(0.1F, Defaults.GetNumberFromDefaults(Defaults.defaultGSTValue, err))
        Assert.Equal("", err)

        ' A missing item gives 0 / "" and the error text.
        Dim missing = "No such item " & Uniq()
        Assert.Equal(0F, Defaults.GetNumberFromDefaults(missing, err))
        ' On a missing item, err is set to this message, which quotes the item name. After the
        ' text read it holds the same single message, so each read overwrites err rather than
        ' appending to it.
        Assert.Equal("Defaults table error : Could not find item : '" & missing & "' in Defaults table.", err)
        Assert.Equal("", Defaults.GetTextFromDefaults(missing, err))
        Assert.Equal("Defaults table error : Could not find item : '" & missing & "' in Defaults table.", err)
    End Sub

    ' ---------- Main menu ----------

    <Fact>
    Public Sub MainMenuShowsThePermittedItemsGroupedByHeader()
        ' One suffix tags the user ID and both header names, keeping this test's menu rows apart
        ' from the rest.
        Dim u = Uniq()
        ' The UserID column holds a text name. GetMainMenu is called with the numeric key that
        ' Insert returns.
        Dim user = DbFixture.Insert("INSERT INTO DALDEFENUsers (UserID) VALUES (@p0)", "menu" & u)
        ' One multi-row VALUES list reuses @p0 to grant permissions 1 and 33 to the same user.
        DbFixture.Exec("INSERT INTO DALDEFENUserPermission (UserID, PermissionDetailID) VALUES (@p0, 1), (@p0, 33)", user)
        ' Headers come back ordered by ListOrder, so Jobs (-20) is expected before Admin (-10).
        Dim jobs = DbFixture.Insert("INSERT INTO MenuDALDEFENMenuHeader (Name, ListOrder) VALUES (@p0, -20)", "Jobs " & u)
        Dim admin = DbFixture.Insert("INSERT INTO MenuDALDEFENMenuHeader (Name, ListOrder) VALUES (@p0, -10)", "Admin " & u)
        ' The helper inserts a menu item whose Link is "~/" followed by its name. IsDefault is
        ' true only for ListOrder 1. perm and pages may be Nothing, giving a NULL permission or no
        ' page limit.
        Dim item = Function(header As Integer, name As String, order As Integer, perm As Object, type As Integer, pages As String)
                       Return DbFixture.Insert("INSERT INTO MenuDALDEFENMenuItem (HeaderID, Name, Link, ListOrder, PermissionID, MenuItemTypeID, OnlyShowOnPages, IsDefault) " &
                                               "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)", header, name, "~/" & name, order, perm, type, pages, order = 1)
                   End Function
        Dim invoices = item(admin, "Invoices", 2, 33, 1, Nothing)
        ' Help has no permission and type 2, yet it still appears in this user's menu.
        Dim help = item(admin, "Help", 1, Nothing, 2, Nothing)
        Dim reports = item(admin, "Reports", 3, 40, 1, Nothing)          ' not granted
        Dim list = item(jobs, "JobList", 1, 1, 1, "Home,JobList")

        Dim menu = MainMenu.GetMainMenu(user)
        ' Only items under this test's two headers are kept, since the menu also holds seeded
        ' items.
        Dim mine = menu.Items.Where(Function(i) i.HeaderID = jobs OrElse i.HeaderID = admin).ToList()
        ' Items follow header order, then item order: Jobs gives JobList (order 1); Admin gives
        ' Help (1), then Invoices (2). Reports is left out because its permission 40 is not among
        ' the user's grants.
        Assert.Equal({list, help, invoices}, mine.Select(Function(i) i.ID).ToArray())
        Assert.Equal({jobs, admin}, menu.Headers.Where(Function(h) h.ID = jobs OrElse h.ID = admin).Select(Function(h) h.ID).ToArray())
        Assert.Equal("Jobs " & u, menu.Headers.First(Function(h) h.ID = jobs).Name)
        Dim first = mine(0)
        Assert.Equal("~/JobList", first.Link)
        Assert.True(first.IsDefault)
        ' The page name is matched against the comma list "Home,JobList" regardless of case.
        Assert.True(first.ShowOnThisPage("joblist"))
        ' MenuItemTypeID 2 maps to Enums.MenuItemType.ActionButton.
        Assert.Equal(Enums.MenuItemType.ActionButton, mine(1).Type)
        ' An item with NULL OnlyShowOnPages shows on any page name.
        Assert.True(mine(1).ShowOnThisPage("Anything"))

        ' An unknown user gets no menu.
        Assert.Empty(MainMenu.GetMainMenu(-1).Items)
    End Sub

    ' ---------- Quote inclusions and set-price products ----------

    <Fact>
    Public Sub QuoteInclusionsAreSavedLoadedAndListed()
        Dim desc = "Inclusion " & Uniq()
        ' The arguments are description, type and the inserting user's ID. A new inclusion is
        ' saved as active, as the load below shows.
        Dim qi As New QuoteInclusion(desc, "Standard", 7)
        qi.Save()
        qi.Save()
        ' The description holds only letters, digits and a space, so it can go straight into the
        ' DataTable filter without escaping quotes.
        Dim rows = QuoteInclusion.GetQuoteInclusions(NoStatus()).Select("ItemDescription = '" & desc & "'")
        Assert.Equal(2, rows.Length)  ' the insert reads back no ID, so a second Save inserts again
        ' The second copy's ID is kept for the key-list lookup at the end.
        Dim id = CInt(rows(0)("ID")), other = CInt(rows(1)("ID"))

        ' The ID constructor only sets the key; Load fills the other fields from the row.
        Dim loaded As New QuoteInclusion(id)
        loaded.Load()
        Assert.Equal(desc, loaded.ItemDescription)
        Assert.Equal("Standard", loaded.Type)
        Assert.True(loaded.Status)
        Assert.Equal(7, loaded.InsertedByID)
        ' InsertedDate is set when the row is inserted, so only its date part is compared with
        ' today.
        Assert.Equal(Date.Today, loaded.InsertedDate.Date)

        loaded.ItemDescription = desc & " (old)"
        loaded.Type = "Optional"
        loaded.Status = False
        ' For an object that already has an ID, Save updates that row, as the re-read below shows.
        loaded.Save()
        Dim again As New QuoteInclusion(id)
        again.Load()
        Assert.Equal({desc & " (old)", "Optional"}, {again.ItemDescription, again.Type})
        Assert.False(again.Status)
        ' Passing True lists only active rows and False only inactive ones, so the switched-off
        ' row moves between the two lists.
        Assert.Empty(QuoteInclusion.GetQuoteInclusions(True).Select("ID = " & id))
        Assert.Single(QuoteInclusion.GetQuoteInclusions(False).Select("ID = " & id))

        ' The key list is a table of IDs. The unmatched -1 adds nothing, and the result order is
        ' not relied on, so the IDs are sorted before comparing.
        Dim keys = Functions.CreateKeyList()
        keys.Rows.Add(id) : keys.Rows.Add(other) : keys.Rows.Add(-1)
        Dim list = QuoteInclusion.GetQuoteInclusions(keys)
        Assert.Equal({id, other}, list.Select(Function(q) q.ID).OrderBy(Function(x) x).ToArray())
        ' Objects built from the key list carry the Status column too.
        Assert.False(list.First(Function(q) q.ID = id).Status)
    End Sub

    <Fact>
    Public Sub SetPriceProductsAreSavedLoadedAndListed()
        Dim desc = "Product " & Uniq()
        ' The arguments are description, price, cost and the inserting user's ID.
        Dim p As New SetPriceProduct(desc, 199.95D, 120.5D, 7)
        p.Save()
        ' A second product, saved without keeping the object, supplies the other key for the list
        ' lookup below.
        Call New SetPriceProduct(desc & " B", 10D, 5D, 7).Save()
        ' Single fails unless exactly one row matches, which also shows a single Save adds a
        ' single row.
        Dim id = CInt(SetPriceProduct.GetSetPriceProducts(NoStatus()).Select("ItemDescription = '" & desc & "'").Single()("ID"))
        ' Product B is found through the active-only list, so new products are saved as active.
        Dim idB = CInt(SetPriceProduct.GetSetPriceProducts(True).Select("ItemDescription = '" & desc & " B'").Single()("ID"))

        Dim loaded As New SetPriceProduct(id)
        loaded.Load()
        Assert.Equal(desc, loaded.ItemDescription)
        Assert.Equal(199.95D, loaded.Price)
        Assert.Equal(120.5D, loaded.Cost)
        Assert.True(loaded.Status)
        Assert.Equal(7, loaded.InsertedByID)

        ' Changing price and status on a loaded product and saving updates its existing row.
        loaded.Price = 210D
        loaded.Status = False
        loaded.Save()
        Dim again As New SetPriceProduct(id)
        again.Load()
        Assert.Equal(210D, again.Price)
        Assert.False(again.Status)
        Assert.Empty(SetPriceProduct.GetSetPriceProducts(True).Select("ID = " & id))

        ' Quantities ride along in ForeignID; each listed product comes back once.
        Dim keys = Functions.CreateForeignKeyList()
        keys.Rows.Add(id, 3) : keys.Rows.Add(idB, 1)
        Dim list = SetPriceProduct.GetSetPriceProducts(keys)
        Assert.Equal({id, idB}, list.Select(Function(x) x.ID).OrderBy(Function(x) x).ToArray())
        ' Listed products carry their cost as well as their IDs.
        Assert.Equal(120.5D, list.First(Function(x) x.ID = id).Cost)
    End Sub

    ' ---------- Time slots ----------

    <Fact>
    Public Sub TimeSlotsAreSavedListedInOrderAndMatchedByTime()
        ' Slots at odd minutes of the night so that other rows do not get in the way.
        Dim t = Function(h As Integer, m As Integer) New TimeSpan(h, m, 0)
        ' Random.Next(99999) gives 0 to 99998, so the tag runs from 900000 to 999998. It is stored
        ' as InsertedByID and used only to find this test's slots.
        Dim user = 900000 + New Random().Next(99999)
        ' The later slot is saved first, so the listing order has to come from start time rather
        ' than from insert order.
        Call New TimeSlot(t(2, 13), t(2, 29), user).Save()
        Call New TimeSlot(t(1, 57), t(2, 13), user).Save()
        ' False lists every slot; True, used further down, lists active slots only.
        Dim all = TimeSlot.GetTimeSlotDT(False)
        Dim mine = all.Select("InsertedByID = " & user)
        Assert.Equal(2, mine.Length)
        ' Listed by start time, with TimeSpan copies of the ticks.
        Assert.Equal(t(1, 57), mine(0)("StartTimeSpan"))
        Assert.Equal(t(2, 29), mine(1)("EndTimeSpan"))
        ' The order also holds in the whole table, not just in the filtered rows.
        Assert.True(all.Rows.IndexOf(mine(0)) < all.Rows.IndexOf(mine(1)))

        ' The first filtered row is the 01:57 to 02:13 slot.
        Dim slot As New TimeSlot(CInt(mine(0)("ID")))
        slot.Load()
        Assert.Equal(t(1, 57), slot.StartTime)
        ' A new slot is saved as active with the given user as inserter.
        Assert.True(slot.Status)
        Assert.Equal(user, slot.InsertedByID)

        ' The row holding a time, counting a slot's start as inside it.
        Dim active = TimeSlot.GetTimeSlotDT(True)
        ' rowOf gives a slot's index in the active table. GetThresholdRow returns an index in that
        ' same order, so the two can be compared.
        Dim rowOf = Function(id As Object) active.Rows.IndexOf(active.Select("ID = " & id.ToString()).Single())
        ' 02:05 lies inside 01:57 to 02:13. 02:13 is both the first slot's end and the second's
        ' start, and it maps to the second slot.
        Assert.Equal(rowOf(mine(0)("ID")), TimeSlot.GetThresholdRow(Date.Today.Add(t(2, 5))))
        Assert.Equal(rowOf(mine(1)("ID")), TimeSlot.GetThresholdRow(Date.Today.Add(t(2, 13))))

        ' Switched off, a slot leaves the active list.
        slot.EndTime = t(2, 0)
        slot.Status = False
        slot.Save()
        Assert.Empty(TimeSlot.GetTimeSlotDT(True).Select("ID = " & slot.ID))
        Dim reread As New TimeSlot(slot.ID)
        reread.Load()
        Assert.Equal(t(2, 0), reread.EndTime)
        Assert.False(reread.Status)
    End Sub

    ' ---------- Call scripts ----------

    Private Shared Function NewJobType(code As String) As Integer
        ' Each script test makes its own job type under company 66. Its Code is what Workflow.Load
        ' later reports as JobType.
        Return DbFixture.Insert("INSERT INTO AttachMenuDALDEFENJobType (Code, Description, CompanyID) VALUES (@p0, 'Script test', 66)", code)
    End Function

    Private Shared Function FindScript(title As String) As Integer
        ' SaveNew returns only a status string, so the new script's ID is found by its unique
        ' title in the grid data. Single fails on no match or more than one.
        Return CInt(New ScriptWorkflow().GetScriptData().Select("Title = '" & title & "'").Single()("ID"))
    End Function

    ''' <summary>
    ''' Every step gets the text "Say: " plus its title and the branch labels "Yes" and "No".
    ''' SaveNew(7) stores it with inserting user 7 and returns the new step's ID.
    ''' </summary>
    Private Shared Function NewStep(title As String, Optional isDecision As Boolean = False) As Integer
        Dim s As New WorkflowStep() With {.Title = title, .Text = "Say: " & title, .IsDecision = isDecision,
                                          .DecisionLeftText = "Yes", .DecisonRightText = "No"}
        Return s.SaveNew(7)
    End Function

    <Fact>
    Public Sub ScriptIsAuthoredWithAStepTree()
        Dim u = Uniq()
        Dim jt = NewJobType("SCR" & u)
        Dim wf As New Workflow() With {.JobTypeID = jt, .JobEvent = ScriptWorkflow.JobEvents.Dispatch,
                                       .Title = "B script " & u, .Status = True, .InsertedByID = 7}
        ' The tests treat an empty string from SaveNew, Save, Load and Delete as success.
        Assert.Equal("", wf.SaveNew())
        Dim id = FindScript(wf.Title)

        ' Steps: root -> (yes: ask, no: close); ask -> confirm.
        Dim root = NewStep("Greet " & u, True), ask = NewStep("Ask"), close = NewStep("Close"), confirm = NewStep("Confirm")
        ' Step IDs grow in save order.
        Assert.True(root > 0 AndAlso ask > root)
        ' UpdateNodeIDs takes the parent's ID as a string, then the left and right child IDs; 0
        ' leaves that side empty.
        Assert.Equal("", WorkflowStep.UpdateNodeIDs(root.ToString(), ask, close))
        Assert.Equal("", WorkflowStep.UpdateNodeIDs(ask.ToString(), confirm, 0))
        ' Only the ID and StartNode are set on this object, yet the load below still finds the job
        ' type, event and status. So SaveStartNode leaves those columns unchanged.
        wf = New Workflow(id) With {.StartNode = root}
        Assert.Equal("", wf.SaveStartNode())

        Dim loaded As New Workflow(id)
        Assert.Equal("", loaded.Load())
        Assert.Equal({jt, root}, {loaded.JobTypeID, loaded.StartNode})
        ' JobType is the Code of the linked job type, not its description.
        Assert.Equal("SCR" & u, loaded.JobType)
        Assert.Equal(ScriptWorkflow.JobEvents.Dispatch, loaded.JobEvent)
        Assert.True(loaded.Status)

        Dim s As New WorkflowStep(root)
        s.Load()
        Assert.Equal({ask, close}, {s.LeftID, s.RightID})
        Assert.Equal({"Greet " & u, "Say: Greet " & u, "Yes", "No"}, {s.Title, s.Text, s.DecisionLeftText, s.DecisonRightText})
        Assert.True(s.IsDecision)

        ' A step saved as a format-variable question loses its branch labels.
        s.IsDecision = False
        s.IsFormatVariable = True
        s.FormatVariable = ScriptWorkflow.FormatVariables.ETA
        s.IsQuestion = True
        s.Question = "Is the ETA fine?"
        s.ContinueOnComplete = True
        Assert.Equal("", s.Save())
        Dim r As New WorkflowStep(root)
        r.Load()
        Assert.Equal({"", "", "Is the ETA fine?"}, {r.DecisionLeftText, r.DecisonRightText, r.Question})
        Assert.Equal(ScriptWorkflow.FormatVariables.ETA, r.FormatVariable)
        Assert.True(r.IsFormatVariable AndAlso r.IsQuestion AndAlso r.ContinueOnComplete)
        ' Saving the step's content keeps its left and right links.
        Assert.Equal({ask, close}, {r.LeftID, r.RightID})

        ' Grid, sorted through the view.
        Dim other As New Workflow() With {.JobTypeID = jt, .JobEvent = ScriptWorkflow.JobEvents.Arrive, .Title = "A script " & u}
        Assert.Equal("", other.SaveNew())
        Dim sw As New ScriptWorkflow()
        ' An empty direction sorts ascending. The sort applies to the table's DefaultView, not to
        ' its row order.
        sw.SetSorts("Title", "")
        Dim titles = sw.GetScriptData().DefaultView.Cast(Of DataRowView)().Select(Function(v) CStr(v("Title"))).Where(Function(x) x.EndsWith(u)).ToArray()
        Assert.Equal({"A script " & u, "B script " & u}, titles)
        ' With "DESC" the same column sorts in reverse, so "B script" comes before "A script".
        sw.SetSorts("Title", "DESC")
        Assert.Equal("B script " & u, sw.GetScriptData().DefaultView.Cast(Of DataRowView)().Select(Function(v) CStr(v("Title"))).First(Function(x) x.EndsWith(u)))
    End Sub

    <Fact>
    Public Sub OnlyOneScriptIsActivePerJobTypeAndEvent()
        Dim u = Uniq()
        Dim jt = NewJobType("ACT" & u)
        ' The helper saves an active script for this test's job type and the given event, then
        ' returns its ID.
        Dim make = Function(title As String, ev As ScriptWorkflow.JobEvents)
                       Dim w As New Workflow() With {.JobTypeID = jt, .JobEvent = ev, .Title = title & u, .Status = True}
                       Assert.Equal("", w.SaveNew())
                       Return FindScript(title & u)
                   End Function
        Dim status = Function(id As Integer)
                         Dim w As New Workflow(id)
                         w.Load()
                         Return w.Status
                     End Function
        Dim first = make("First ", ScriptWorkflow.JobEvents.Complete)
        Dim otherEvent = make("Other event ", ScriptWorkflow.JobEvents.Allocate)
        Dim second = make("Second ", ScriptWorkflow.JobEvents.Complete)
        ' Saving Second as active for the same job type and Complete event switched First off.
        ' Other event, on Allocate, stays active.
        Assert.Equal({False, True, True}, {status(first), status(otherEvent), status(second)})

        ' Saving the first as active switches the second off again.
        Dim w1 As New Workflow(first)
        w1.Load()
        w1.Title = "First renamed " & u
        w1.Status = True
        ' Saving an existing script as active deactivates the other Complete script and keeps the
        ' new title.
        Assert.Equal("", w1.Save())
        Assert.Equal({True, True, False}, {status(first), status(otherEvent), status(second)})
        Dim again As New Workflow(first)
        again.Load()
        Assert.Equal("First renamed " & u, again.Title)
    End Sub

    <Fact>
    Public Sub DeletingAStepKeepsStepsStillLinkedFromElsewhere()
        Dim u = Uniq()
        ' a -> (b, c); b -> d; d -> e; outside the sub-tree x -> d and y -> e.
        Dim a = NewStep("a" & u), b = NewStep("b"), c = NewStep("c"), d = NewStep("d"), e = NewStep("e"), x = NewStep("x"), y = NewStep("y")
        ' Return values are ignored here; only the links matter.
        WorkflowStep.UpdateNodeIDs(a.ToString(), b, c)
        WorkflowStep.UpdateNodeIDs(b.ToString(), d, 0)
        WorkflowStep.UpdateNodeIDs(d.ToString(), e, 0)
        WorkflowStep.UpdateNodeIDs(x.ToString(), d, 0)
        WorkflowStep.UpdateNodeIDs(y.ToString(), 0, e)
        Dim jt = NewJobType("DEL" & u)
        ' The script starts at a and is saved without a status.
        Dim wf As New Workflow() With {.JobTypeID = jt, .JobEvent = ScriptWorkflow.JobEvents.ETA_Update, .Title = "Del " & u, .StartNode = a}
        Assert.Equal("", wf.SaveNew())
        Dim wfID = FindScript("Del " & u)

        ' b is linked only from a (orphaned without it); d is also linked from x.
        Assert.False(WorkflowStep.CheckOrphan(a, b))
        ' CheckOrphan takes the parent first and the child second, and gives True for d because x
        ' also links to d.
        Assert.True(WorkflowStep.CheckOrphan(b, d))

        ' Each step has its own data row, found through NodeDataID, and the test checks that a's
        ' data row is deleted with it.
        Dim dataOf = Function(id As Integer) DbFixture.Scalar("SELECT NodeDataID FROM DALDEFENWorkflowNode WHERE ID = @p0", id)
        Dim aData = dataOf(a)
        Dim target As New WorkflowStep(a)
        ' Delete removes the step and, on success, sets the object's ID to 0.
        Assert.Equal("", target.Delete())
        Assert.Equal(0, target.ID)

        Dim left = DbFixture.Table("SELECT ID FROM DALDEFENWorkflowNode WHERE ID IN (@p0, @p1, @p2, @p3, @p4, @p5, @p6) ORDER BY ID", a, b, c, d, e, x, y)
        ' Deleting a removes a, b and c. d survives because x links to it, and e survives with d
        ' because y also links to it. That leaves d, e, x and y.
        Assert.Equal({d, e, x, y}, left.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("ID"))).ToArray())
        Assert.Equal(0L, CLng(DbFixture.Scalar("SELECT COUNT(*) FROM DALDEFENWorkflowNodeData WHERE ID = @p0", aData)))
        Dim xs As New WorkflowStep(x)
        xs.Load()
        ' The link from x to d survives the delete.
        Assert.Equal(d, xs.LeftID)
        Dim w As New Workflow(wfID)
        w.Load()
        ' The script whose start node was the deleted step now has StartNode 0.
        Assert.Equal(0, w.StartNode)
    End Sub

    <Fact>
    Public Sub ScriptRunsForAJobEvent()
        Dim u = Uniq()
        Dim jt = NewJobType("RUN" & u)
        ' a -> (b, c); b -> d; c -> d: d is reached at level 3 either way.
        Dim a = NewStep("a" & u, True), b = NewStep("b"), c = NewStep("c"), d = NewStep("d")
        WorkflowStep.UpdateNodeIDs(a.ToString(), b, c)
        WorkflowStep.UpdateNodeIDs(b.ToString(), d, 0)
        ' c reaches d through its right branch, while b reaches it through its left.
        WorkflowStep.UpdateNodeIDs(c.ToString(), 0, d)
        Dim wf As New Workflow() With {.JobTypeID = jt, .JobEvent = ScriptWorkflow.JobEvents.ETA_Warning, .Title = "Run " & u, .Status = True, .StartNode = a}
        Assert.Equal("", wf.SaveNew())
        ' The job's ETA is 90 and its caller fields are set so the script data can be checked
        ' against them.
        Dim job = DbFixture.Insert("INSERT INTO DALDEFENJobView (Job_No, JobTypeID, Suburb, ETA, JRCVD_DateTime, CallerName, CallerPhone) " &
                                   "VALUES (@p0, @p1, 'Northcote', 90, '2026-03-04 09:15:00', 'Ann Lee', '0400 111 222')", "J" & u, jt)

        Dim data As Workflow = Nothing
        ' On a match, IsScriptedJob fills data by reference with job fields and the active
        ' script's fields.
        Assert.True(ScriptWorkflow.IsScriptedJob(job, ScriptWorkflow.JobEvents.ETA_Warning, data))
        Assert.Equal({job, jt, a, 90}, {data.JobID, data.JobTypeID, data.StartNode, data.ETA})
        ' MemberContact is the caller's name and phone joined by a space.
        Assert.Equal({"J" & u, "RUN" & u, "Run " & u, "Northcote", "Ann Lee 0400 111 222"},
                     {data.JobNo, data.JobType, data.Title, data.Suburb, data.MemberContact})
        Assert.Equal(New Date(2026, 3, 4, 9, 15, 0), data.Creation)
        Assert.Equal(ScriptWorkflow.JobEvents.ETA_Warning, data.JobEvent)
        Dim start = data.StartNode
        ' No active script for another event.
        Assert.False(ScriptWorkflow.IsScriptedJob(job, ScriptWorkflow.JobEvents.Arrive, data))
        ' When no script matches, the returned data is reset, so JobID reads 0.
        Assert.Equal(0, data.JobID)

        Dim first As New WorkflowStep(start)
        first.Load()
        Assert.Equal("a" & u, first.Title)
        ' The helper starts at the script's first step. Load measures the deepest level: a, then b
        ' or c, then d, giving 3.
        Dim nav As New ScriptWorkflow.NavHelper(start)
        Assert.Equal("", nav.Load())
        Assert.Equal("Step 1 of 3", nav.GetNavText())
        nav.SetCurrentStep(c)
        ' RefineMax recomputes the maximum along the current step's branch. c sits at level 2 and
        ' its deepest step d is at 3, the same as the script.
        Assert.Equal("", nav.RefineMax(c))
        Assert.Equal("Step 2 of 3", nav.GetNavText())   ' c's branch is as deep as the script
        nav.SetCurrentStep(d)
        Assert.Equal("", nav.RefineMax(d))
        Assert.Equal("Step 3 of 3", nav.GetNavText())
        nav.CreatingNewStep()
        ' Creating a new step after step 3 counts one more level in both numbers and marks the
        ' text with "*".
        Assert.Equal("Step 4 of 4*", nav.GetNavText())
        ' A branch shallower than the script shows both depths.
        Dim e = NewStep("e")
        WorkflowStep.UpdateNodeIDs(d.ToString(), e, 0)
        Dim nav2 As New ScriptWorkflow.NavHelper(a)
        nav2.Load()
        ' Linking e under d adds a fourth level, so a fresh load finds 4.
        Assert.Equal(4, nav2.MaxStep)
        Dim f = NewStep("f")
        ' c now leads to f and d. f has no children, so its branch ends at level 3.
        WorkflowStep.UpdateNodeIDs(c.ToString(), f, d)
        nav2.Load()
        nav2.SetCurrentStep(f)
        Assert.Equal("", nav2.RefineMax(f))
        ' f's branch is 3 deep while the script is 4 deep, so the text adds "(4)" after the branch
        ' depth.
        Assert.Equal("Step 3 of 3(4)", nav2.GetNavText())
        ' A start step that does not exist makes Load return error text.
        Assert.NotEqual("", New ScriptWorkflow.NavHelper(-1).Load())

        ' Recorded answers, in the grid with the script's title.
        DbFixture.Exec("INSERT INTO DALDEFENWorkflowNodeResponse (ScriptWorkflowID, NodeID, JobID, Response, InsertedBy, InsertedDate) VALUES (@p0, @p1, @p2, 'Yes', 7, '2026-03-04 09:20:00')",
                       FindScript("Run " & u), a, job)
        Dim sw As New ScriptWorkflow()
        sw.SetSorts("Title", "ASC")
        ' The response grid joins each answer to its script's Title and the step's NodeTitle, and
        ' is filtered here to this test's job.
        Dim resp = sw.GetScriptStepResponseData().Select("JobID = " & job).Single()
        Assert.Equal({"Run " & u, "a" & u, "Yes"}, {CStr(resp("Title")), CStr(resp("NodeTitle")), CStr(resp("Response"))})
    End Sub
End Class
