''' <summary>
''' The report engine (SiteUsageReports, with the report writers brought across from SiteReports) through its factory:
''' each test generates one report of a family from the SharePoint stand-in's farm (SPFR_FARM_FILE,
''' else stubs/SharePoint/SampleFarm.xml) into the report's table on the SQL Server stand-in, as the
''' task runner does (task mode, so collection runs on the calling thread), and reads the rows back.
''' </summary>
Public Class ReportEngineTests
    ''' <summary>
    ''' Shared by every test: it holds the application paths, the SQL server data handed to
    ''' SqlServerStandIn.Use, FarmCopy.xml and the iislogs folder, so files written by one test stay
    ''' there for the next.
    ''' </summary>
    Private Shared ReadOnly Root As String = IO.Path.Combine(IO.Path.GetTempPath(), "spfr-engine-tests")
    ' The application database: the usage reports keep their work tables there.
    Private Shared ReadOnly TestDatabase As String = Pelvera.PELMEDOR.Common.AppDatabaseName

    ''' <summary>
    ''' Folder of the test assembly, turned from its CodeBase URI into a local path; the default
    ''' farm and the audit farm are both found from here through "..".
    ''' </summary>
    Private Shared ReadOnly Bin As String = IO.Path.GetDirectoryName(New Uri(GetType(ReportEngineTests).Assembly.CodeBase).LocalPath)

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this setup runs before every test; the paths
    ''' are set before SqlServerStandIn.Use and the table check, which work under them.
    ''' </summary>
    Public Sub New()
        ' Only an empty or missing SPFR_FARM_FILE is replaced, so a farm file chosen outside the
        ' tests is kept.
        If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("SPFR_FARM_FILE")) Then
            Environment.SetEnvironmentVariable("SPFR_FARM_FILE", IO.Path.Combine(Bin, "..", "stubs", "SharePoint", "SampleFarm.xml"))
        End If
        Pelvera.PELMEDOR.Common.CommonApplicationPath = IO.Path.Combine(Root, "Pelvera", "SharePoint Farm Reporter")
        Pelvera.PELMEDOR.Common.CommonAppDataPath = IO.Path.Combine(Root, "SharePoint Farm Reporter")
        IO.Directory.CreateDirectory(Pelvera.PELMEDOR.Common.CommonApplicationPath)
        IO.Directory.CreateDirectory(IO.Path.Combine(Pelvera.PELMEDOR.Common.CommonAppDataPath, "SharePoint Farm Reporter Settings"))
        ' Cleared before every test so that no table name left by another test or class carries
        ' into this one.
        Pelvera.PELMEDOR.Common.TaskTableName = ""
        SqlServerStandIn.Use(Root)
        ' Makes sure the application database and its common tables exist before any report table
        ' is created in Generate.
        Call New Pelvera.PELMEDOR.DataTableOperations().CheckAndCreateDatabaseAndCommonTables(TestDatabase)
    End Sub

    <Xunit.Fact>
    Public Sub WebApplicationReportFromThe007Writers()
        ' Scope 1 at the web application level; the report is expected to give one row per web
        ' application.
        Dim rows As DataTable = Generate("WEBAPPLICATION", 1, "http://localhost", "Resource Throttling Settings")
        ' CStr throws on a DBNull value, so a row with no web application name fails with an
        ' exception rather than with the assert message.
        Dim names As String() = rows.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Web Application"))).ToArray()
        ' Exactly two rows: the content web application and Central Administration.
        Assert(names.Length = 2, "one row per web application, Central Administration included: " & String.Join(",", names))
        Assert(names.Contains("SharePoint - 80"), String.Join(",", names))
    End Sub

    <Xunit.Fact>
    Public Sub SiteReportWritesEachWeb()
        ' Scope 2 from the root URL must reach both the root web and its sub-web.
        Dim rows As DataTable = Generate("SITE", 2, "http://localhost", "Site Summary")
        Dim urls As String() = rows.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Web URL"))).ToArray()
        Assert(urls.Contains("http://localhost") AndAlso urls.Contains("http://localhost/hr"), String.Join(",", urls))
    End Sub

    <Xunit.Fact>
    Public Sub SiteInventoryOfTheWebApplicationTakesTheSubwebs()
        ' Scope 1 here still has to take the sub-webs, not only the root web.
        Dim rows As DataTable = Generate("SITE", 1, "http://localhost", "Site Inventory")
        Dim urls As String() = rows.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Site URL"))).ToArray()
        Assert(urls.Contains("http://localhost") AndAlso urls.Contains("http://localhost/hr"), String.Join(",", urls))
    End Sub

    <Xunit.Fact>
    Public Sub ListTemplatesOfTheWebApplicationTakeEachSubwebOnce()
        Dim rows As DataTable = Generate("SITE", 1, "http://localhost", "List Templates")
        ' DataTable.Select filters on the sub-web's URL; each of its list templates is expected
        ' once.
        Dim hr As String() = rows.Select("[Web URL] = 'http://localhost/hr'").Select(Function(r) CStr(r("List Template"))).ToArray()
        ' Three rows that are all distinct: a sub-web walked twice would give six rows, or
        ' duplicates, and fail here.
        Assert(hr.Length = 3 AndAlso hr.Distinct().Count() = 3, String.Join(",", hr))
    End Sub

    <Xunit.Fact>
    Public Sub SiteSecuritySaysARootWebInheritsNoPermissions()
        ' Rows(0) must be the root web's row; an empty result throws instead of asserting.
        Dim row As DataRow = Generate("SITE", 3, "http://localhost", "Site Security").Rows(0)
        ' Both flags are joined with "|" so one comparison checks both, giving "False|False" for a
        ' root web.
        Dim inherited As String = row("Inherits Role Assignments").ToString() & "|" & row("Inherits Role Definitions").ToString()
        Assert(inherited = "False|False", inherited)
    End Sub

    <Xunit.Fact>
    Public Sub ContentAlertsTakeNoItemNameFromTheAlertBefore()
        ' The item alert comes before the list alert on the same web.
        Dim farmFile As String = UseFarmCopy(Sub(farm)
                                                 ' The first Alert in the farm file is taken as the
                                                 ' list alert.
                                                 Dim listAlert As XElement = farm.Descendants("Alert").First()
                                                 ' After the removal, the item alert becomes the
                                                 ' first Alert, and the list alert is put back right
                                                 ' after it, so the two change places.
                                                 listAlert.Remove()
                                                 farm.Descendants("Alert").First().AddAfterSelf(listAlert)
                                             End Sub)
        Try
            ' Each row becomes "title|item name". ToString on DBNull gives "", so a list alert
            ' with no item name reads "Shared Documents|".
            Dim names As String() = Generate("SITE", 3, "http://localhost", "Content Alerts").Rows.Cast(Of DataRow)().Select(Function(r) r("Alert Title").ToString() & "|" & r("Item Name").ToString()).ToArray()
            Assert(names.Contains("Shared Documents|"), String.Join(",", names))
        Finally
            ' Restored in Finally so that the later tests read the original farm even when the
            ' assert fails.
            Environment.SetEnvironmentVariable("SPFR_FARM_FILE", farmFile)
        End Try
    End Sub

    <Xunit.Fact>
    Public Sub SiteCollectionInventoryWritesTheUIVersion()
        ' Scope 3 from the root URL lists the site collections with their UI version.
        Dim rows As DataTable = Generate("SITE", 3, "http://localhost", "Site Collection Inventory")
        Dim versions As String() = rows.Rows.Cast(Of DataRow)().Select(Function(r) r("UI version").ToString()).ToArray()
        ' Length > 0 is checked because All is true for an empty array.
        Assert(versions.Length > 0 AndAlso versions.All(Function(v) v = "15"), String.Join(",", versions))
    End Sub

    <Xunit.Fact>
    Public Sub ListReportWritesEachList()
        ' A copy with no change, so that the second UseFarmCopy below edits this copy and not the
        ' original farm file.
        Dim farmFile As String = UseFarmCopy()
        Try
            ' A lambda, so that each call builds and collects the report again and reads the farm
            ' file as it is at that moment.
            Dim lists As Func(Of String()) = Function() Generate("LIST", 1, "http://localhost", "List Summary").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("List Name"))).ToArray()
            Dim before As String() = lists()
            Assert(before.Contains("Shared Documents") AndAlso before.Contains("Announcements"), String.Join(",", before))
            ' A list added to the farm file while the program runs is in the next report.
            UseFarmCopy(Sub(farm) farm.Descendants("List").First().AddAfterSelf(New XElement("List", New XAttribute("Title", "Invoices"), New XAttribute("Url", "Invoices"))))
            Dim after As String() = lists()
            ' The second report must reflect the list added in between, which shows the farm file
            ' is read again for each report.
            Assert(after.Contains("Invoices"), String.Join(",", after))
        Finally
            Environment.SetEnvironmentVariable("SPFR_FARM_FILE", farmFile)
        End Try
    End Sub

    <Xunit.Fact>
    Public Sub ListWorkflowStatusKeepsTheTasksLocalDueDate()
        ' The portal's time zone is UTC-8; the task's due date is already its local time.
        Dim rows As DataTable = Generate("LIST", 1, "http://localhost", "List Workflow Status")
        ' Exactly one task row is expected, and its due date is compared as written in the farm,
        ' with no shift by the portal's offset.
        Dim due As String() = rows.Select("[Task Title] = 'Please approve Budget.xlsx'").Select(Function(r) CDate(r("Due Date")).ToString("yyyy-MM-dd HH:mm")).ToArray()
        Assert(due.Length = 1 AndAlso due(0) = "2026-12-17 17:00", String.Join(",", due))
    End Sub

    <Xunit.Fact>
    Public Sub EffectivePermissionsOfTheNamedUser()
        ' The fifth argument reaches CreateReportCategory as its last argument, naming the user
        ' whose permissions are reported.
        Dim rows As DataTable = Generate("SITE", 3, "http://localhost", "Effective Permissions of sites", "CONTOSO\alice")
        ' Only the root web's rows are kept, where the named user holds Contribute.
        Dim levels As String() = rows.Rows.Cast(Of DataRow)().Where(Function(r) CStr(r("Web URL")) = "http://localhost").Select(Function(r) CStr(r("Permission Levels"))).ToArray()
        Assert(levels.Contains("Contribute"), String.Join(",", levels))
    End Sub

    ''' <summary>
    ''' A site group named in non-Latin letters only, with a level on the web: it is not taken for the named user,
    ''' whose own permissions are written.
    ''' </summary>
    <Xunit.Fact>
    Public Sub EffectivePermissionsTakeNoNonLatinGroupForTheUser()
        ' Three characters outside the Latin alphabet, built from their code points.
        Dim name As String = ChrW(&H427) & ChrW(&H438) & ChrW(&H442)
        Dim farmFile As String = UseFarmCopy(Sub(farm)
                                                 ' The site collection whose Url is the root URL.
                                                 Dim site As XElement = farm.Descendants("Site").First(Function(s) CStr(s.Attribute("Url")) = "http://localhost")
                                                 ' The new group goes after the site's last group,
                                                 ' with an ID of its own and an existing group as its
                                                 ' owner.
                                                 site.Elements("Group").Last().AddAfterSelf(New XElement("Group", New XAttribute("ID", "9"), New XAttribute("Name", name), New XAttribute("Owner", "Portal Owners")))
                                                 ' A Read assignment for that group on the site's
                                                 ' first Web, so the group has a level on the web
                                                 ' being reported.
                                                 site.Element("Web").Elements("RoleAssignment").Last().AddAfterSelf(New XElement("RoleAssignment", New XAttribute("Principal", name), New XAttribute("Roles", "Read")))
                                             End Sub)
        Try
            Dim rows As DataTable = Generate("SITE", 3, "http://localhost", "Effective Permissions of sites", "CONTOSO\alice")
            Dim found As String() = rows.Rows.Cast(Of DataRow)().Where(Function(r) CStr(r("Web URL")) = "http://localhost").Select(Function(r) r("User/Group").ToString() & "|" & r("Permission Levels").ToString()).ToArray()
            ' The user's own Contribute row must be there, and no row may start with the group's
            ' name.
            Assert(found.Contains("CONTOSO\alice|Contribute") AndAlso Not found.Any(Function(f) f.StartsWith(name)), String.Join(",", found))
        Finally
            Environment.SetEnvironmentVariable("SPFR_FARM_FILE", farmFile)
        End Try
    End Sub

    <Xunit.Fact>
    Public Sub ItemEffectivePermissionsWriteEachNestedItemOnce()
        ' After "Q1 Report.docx", adds a folder item (ID 40) that holds a document (ID 41), so "Q2
        ' Report.docx" lies one level down.
        Dim farmFile As String = UseFarmCopy(Sub(farm) farm.Descendants("Item").First(Function(i) CStr(i.Attribute("Name")) = "Q1 Report.docx").AddAfterSelf(New XElement("Item", New XAttribute("ID", "40"), New XAttribute("Name", "2026"), New XAttribute("FileSystemObjectType", "Folder"), New XElement("Item", New XAttribute("ID", "41"), New XAttribute("Name", "Q2 Report.docx"), New XAttribute("ContentType", "Document")))))
        Try
            ' The URL names the library itself; scope 3 with the named user reports each item's
            ' effective permissions.
            Dim rows As DataTable = Generate("LIST", 3, "http://localhost/Shared Documents", "Effective Permissions of list items", "CONTOSO\alice")
            ' Counts the rows for the nested document and for the top-level one.
            Dim nested As Integer = rows.Select("[Item Name] = 'Q2 Report.docx'").Length, top As Integer = rows.Select("[Item Name] = 'Q1 Report.docx'").Length
            ' Equal counts mean the nested document is written once per permission row, like a
            ' top-level item: no more, from a second walk through its folder, and no less.
            Assert(top > 0 AndAlso nested = top, "Q1 " & top & ", Q2 " & nested)
        Finally
            Environment.SetEnvironmentVariable("SPFR_FARM_FILE", farmFile)
        End Try
    End Sub

    <Xunit.Fact>
    Public Sub ItemSecurityUnderAManagedPathNamesTheItemsUrlOnce()
        ' A library under the /sites managed path; every row must name the same item URL.
        Dim rows As DataTable = Generate("LIST", 3, "http://localhost/sites/projects/Shared Documents", "List Item Security")
        ' Distinct collapses the repeated rows of one item, so one URL must remain.
        Dim urls As String() = rows.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Item URL"))).Distinct().ToArray()
        ' The expected URL holds the managed path and the site once: a path segment repeated would
        ' make a second, different URL.
        Assert(urls.Length = 1 AndAlso urls(0) = "http://localhost/sites/projects/Shared Documents/Plan.docx", String.Join(",", urls))
    End Sub

    <Xunit.Fact>
    Public Sub SitePermissionsListTheSiteGroupsWithTheirLevels()
        Dim rows As DataTable = Generate("SITE", 3, "http://localhost", "Site Permissions")
        ' Only rows of SharePoint groups, each as "group|levels", made distinct because one group
        ' can appear on several rows.
        Dim groups As String() = rows.Select("[Account Type] = 'SharePoint group'").Select(Function(r) CStr(r("Groups/Users")) & "|" & CStr(r("Permission Levels"))).Distinct().ToArray()
        Assert(groups.Contains("Portal Owners|Full Control") AndAlso groups.Contains("Portal Visitors|Read"), String.Join(",", groups))
    End Sub

    <Xunit.Fact>
    Public Sub AuditReportReadsTheSiteAuditLog()
        ' The period is "Custom", with its start and end dates passed as strings to
        ' CreateReportCategory.
        Dim rows As DataTable = Generate("SITE", 3, "http://localhost", "Audit Settings Changes", "", "Custom", "2026-01-01", "2026-12-31")
        ' The audit farm is not switched in here, so this count comes from the farm's own site
        ' audit log.
        Assert(rows.Rows.Count = 1, "one audit mask change, got " & rows.Rows.Count)
    End Sub

    ''' <summary>
    ''' The site audit reports other than Audit Settings Changes run only on a site whose audit flags name the
    ''' report's event (CommonFunctions2.CheckAuditSettings2); this farm's site audits searches and views and
    ''' logs a search and a group member change.
    ''' </summary>
    <Xunit.Theory>
    <Xunit.InlineData("Audit Search", "budget|Contoso Portal|CONTOSO\alice")>
    <Xunit.InlineData("Audit Group Member Changes", "")>
    Public Sub SiteAuditReportNeedsItsAuditFlagOnTheSite(ByVal reportName As String, ByVal expected As String)
        ' The audit farm is used only for the duration of this lambda; WithAuditFarm restores the
        ' farm file afterwards.
        WithAuditFarm(Sub()
                ' The same custom range for both reports, so only the site's audit flags decide
                ' whether rows are written.
                Dim rows As DataTable = Generate("SITE", 3, "http://localhost", reportName, "", "Custom", "2026-01-01", "2026-12-31")
                ' Only a search row is expected; the group member change is not audited there.
                Dim found As String = String.Join(",", rows.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Query")) & "|" & CStr(r("Search Scope")) & "|" & CStr(r("Performed By"))))
                ' With no rows, String.Join gives "", which the group member changes case expects.
                Assert(found = expected, found)
            End Sub)
    End Sub

    ''' <summary>
    ''' A site's audit flags name the report's event by its whole name only: ChildDelete is not Delete; All names every event.
    ''' </summary>
    <Xunit.Theory>
    <Xunit.InlineData("ChildDelete", 0)>
    <Xunit.InlineData("Delete", 1)>
    <Xunit.InlineData("All", 1)>
    Public Sub SiteAuditReportReadsTheAuditFlagsByWholeName(ByVal flags As String, ByVal expected As Integer)
        WithAuditFarm(Sub()
                UseFarmCopy(Sub(farm)
                                ' The flags are set on the first site to the value the theory
                                ' names.
                                farm.Descendants("Site").First().SetAttributeValue("AuditFlags", flags)
                                ' A list deletion inside the range: it counts only when the flags
                                ' hold Delete as a whole name or are All.
                                farm.Descendants("Site").First().Add(New XElement("AuditEntry", New XAttribute("Event", "Delete"), New XAttribute("ItemType", "List"), New XAttribute("UserId", "1"), New XAttribute("DocLocation", "Old List"), New XAttribute("Occurred", "2026-11-20T10:00:00")))
                            End Sub)
                Dim rows As DataTable = Generate("SITE", 3, "http://localhost", "Audit Deleted Lists", "", "Custom", "2026-01-01", "2026-12-31")
                ' The expected count is 0 for "ChildDelete" and 1 otherwise.
                Assert(rows.Rows.Count = expected, flags & ": " & rows.Rows.Count)
            End Sub)
    End Sub

    ''' <summary>
    ''' Two member additions, whose event data names the member by id only: neither row takes a name from the entry before.
    ''' </summary>
    <Xunit.Fact>
    Public Sub GroupMemberChangesTakeNoUserNameFromThePreviousEntry()
        WithAuditFarm(Sub()
                UseFarmCopy(Sub(farm)
                                ' SecurityChange flags, so that the group member report runs on
                                ' this site.
                                farm.Descendants("Site").First().SetAttributeValue("AuditFlags", "SecurityChange")
                                ' A second member addition whose event data gives only the group
                                ' and user ids.
                                farm.Descendants("Site").First().Add(New XElement("AuditEntry", New XAttribute("Event", "SecGroupMemberAdd"), New XAttribute("ItemType", "Web"), New XAttribute("UserId", "7"), New XAttribute("DocLocation", ""), New XAttribute("Occurred", "2026-11-16T10:00:00"), New XAttribute("EventData", "<groupid>4</groupid><user>1</user>")))
                            End Sub)
                Dim rows As DataTable = Generate("SITE", 3, "http://localhost", "Audit Group Member Changes", "", "Custom", "2026-01-01", "2026-12-31")
                Dim names As String() = rows.Rows.Cast(Of DataRow)().Select(Function(r) r("User Name").ToString()).ToArray()
                ' Two rows with an empty user name each: a name carried over from the entry before
                ' would make one of them non-empty.
                Assert(names.Length = 2 AndAlso names.All(Function(n) n = ""), String.Join(",", names))
            End Sub)
    End Sub

    ''' <summary>
    ''' The administrator granted Alice Full Control before the range and Design in it: the Design row's old permission
    ''' is the Full Control that the administrator, not Alice, granted.
    ''' </summary>
    <Xunit.Fact>
    Public Sub PermissionChangesShowTheRoleAnotherUserGrantedBeforeAsOld()
        WithAuditFarm(Sub()
                UseFarmCopy(Sub(farm)
                                ' The user is given two roles on the audited web, written
                                ' separated by ";".
                                farm.Descendants("Web").First(Function(w) w.Attribute("ServerRelativeUrl").Value = "/sites/audit").Add(New XElement("RoleAssignment", New XAttribute("Principal", "CONTOSO\alice"), New XAttribute("Roles", "Full Control;Design")))
                                ' An earlier grant by user 1, dated before the range, is put
                                ' before the first SecRoleBindUpdate, so it is read before the
                                ' in-range entry.
                                farm.Descendants("AuditEntry").First(Function(a) a.Attribute("Event").Value = "SecRoleBindUpdate").AddBeforeSelf(New XElement("AuditEntry", New XAttribute("Event", "SecRoleBindUpdate"), New XAttribute("ItemType", "Web"), New XAttribute("UserId", "1"), New XAttribute("DocLocation", "sites/audit/finance"), New XAttribute("Occurred", "2025-06-01T10:00:00"), New XAttribute("EventData", "<roleid>1073741829</roleid><principalid>7</principalid><operation>ensure added</operation>")))
                            End Sub)
                ' The URL names the sub-site, so only that web's entries are reported.
                Dim rows As DataTable = Generate("SITE", 3, "http://localhost/sites/audit/finance", "Audit Permission Changes", "", "Custom", "2026-01-01", "2026-12-31")
                ' Each row is written as "event|old permission|changes in permission".
                Dim found As String = String.Join(",", rows.Rows.Cast(Of DataRow)().Select(Function(r) r("Event").ToString() & "|" & r("Old Permission").ToString() & "|" & r("Changes in Permission").ToString()))
                ' StartsWith checks the first row only; more rows may follow it.
                Assert(found.StartsWith("Add Permission|Full Control|Design"), found)
            End Sub)
    End Sub

    ''' <summary>
    ''' At the audit farm's sub-site: a permission added, then unique permissions on a library, whose row carries
    ''' no permission of its own.
    ''' </summary>
    <Xunit.Fact>
    Public Sub PermissionChangesAuditWritesEachEntrysUrlAndPermission()
        WithAuditFarm(Sub()
                ' The audit farm as it stands, with no change.
                Dim rows As DataTable = Generate("SITE", 3, "http://localhost/sites/audit/finance", "Audit Permission Changes", "", "Custom", "2026-01-01", "2026-12-31")
                ' Each row is written as "URL|event|new permission", and the rows are joined in
                ' their table order.
                Dim found As String = String.Join(",", rows.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Audit URL")) & "|" & CStr(r("Event")) & "|" & CStr(r("New Permission"))))
                ' Two rows in this order; the library's row ends with "|" because its New
                ' Permission is empty.
                Assert(found = "http://localhost/sites/audit/finance|Add Permission|Design,http://localhost/sites/audit/finance/Invoices|Assign unique permissions|", found)
            End Sub)
    End Sub

    ''' <summary>
    ''' A permission level created before the range and modified in it: the modify row's old base permissions are
    ''' those the level was created with, not its own new ones.
    ''' </summary>
    <Xunit.Fact>
    Public Sub PermissionLevelModifyShowsTheEarlierPermissionsAsOld()
        WithAuditFarm(Sub()
                UseFarmCopy(Sub(farm)
                                ' The audited site collection, where both role definition entries
                                ' are added.
                                Dim site As XElement = farm.Descendants("Site").First(Function(s) s.Attribute("Url").Value = "http://localhost/sites/audit")
                                ' The level is created before the range, with the same id and name
                                ' as the later modification.
                                site.Add(New XElement("AuditEntry", New XAttribute("Event", "SecRoleDefCreate"), New XAttribute("ItemType", "Web"), New XAttribute("UserId", "1"), New XAttribute("DocLocation", "sites/audit"), New XAttribute("Occurred", "2025-06-01T10:00:00"), New XAttribute("EventData", "<id>1073741840</id><name>Review</name><perm>1</perm>")))
                                ' The modification inside the range, with other permission values.
                                site.Add(New XElement("AuditEntry", New XAttribute("Event", "SecRoleDefModify"), New XAttribute("ItemType", "Web"), New XAttribute("UserId", "1"), New XAttribute("DocLocation", "sites/audit"), New XAttribute("Occurred", "2026-11-18T10:00:00"), New XAttribute("EventData", "<id>1073741840</id><name>Review</name><perm>2049</perm>")))
                            End Sub)
                ' Scope 3 on the audited site, with the same custom range as the other audit
                ' tests.
                Dim rows As DataTable = Generate("SITE", 3, "http://localhost/sites/audit", "Audit Permission Level Changes", "", "Custom", "2026-01-01", "2026-12-31")
                Dim found As String = String.Join(",", rows.Rows.Cast(Of DataRow)().Select(Function(r) r("Event").ToString() & "|" & r("Old Base Permissions").ToString() & "|" & r("New Base Permissions").ToString()))
                ' Only the in-range Modify row is reported; its old value is what the creation
                ' set, and its new value is what the modification set.
                Assert(found = "Modify|ViewListItems|ViewListItems, ManageLists", found)
            End Sub)
    End Sub

    <Xunit.Fact>
    Public Sub ListAuditReportKeepsToTheCustomRange()
        ' The range begins late enough that only one visited item falls inside it.
        Dim rows As DataTable = Generate("LIST", 1, "http://localhost", "Audit Visited Items", "", "Custom", "2026-12-06", "2026-12-31")
        Dim items As String() = rows.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Item URL"))).ToArray()
        ' Item URLs are relative to the web, so the one visit reads "Shared
        ' Documents/Budget.xlsx".
        Assert(items.Length = 1 AndAlso items(0) = "Shared Documents/Budget.xlsx", String.Join(",", items))
    End Sub

    ''' <summary>
    ''' Two list updates, the first with event data that is not well-formed: the item updated at the second's time still takes its name.
    ''' </summary>
    <Xunit.Fact>
    Public Sub ItemActionsAuditKeepsTheNamesPastUnreadableEventData()
        ' Three entries go before the first AuditEntry, in this order: a list update whose
        ' EventData lacks its closing ">", a well-formed list update, and a ListItem update at the
        ' second one's time.
        Dim farmFile As String = UseFarmCopy(Sub(farm) farm.Descendants("AuditEntry").First().AddBeforeSelf(
            New XElement("AuditEntry", New XAttribute("Event", "Update"), New XAttribute("ItemType", "List"), New XAttribute("UserId", "7"), New XAttribute("DocLocation", "Shared Documents"), New XAttribute("Occurred", "2026-11-05T10:00:00"), New XAttribute("EventData", "<name>Agenda.docx</name")),
            New XElement("AuditEntry", New XAttribute("Event", "Update"), New XAttribute("ItemType", "List"), New XAttribute("UserId", "7"), New XAttribute("DocLocation", "Shared Documents"), New XAttribute("Occurred", "2026-11-06T10:00:00"), New XAttribute("EventData", "<name>Minutes.docx</name>")),
            New XElement("AuditEntry", New XAttribute("Event", "Update"), New XAttribute("ItemType", "ListItem"), New XAttribute("ItemId", "0b5e8c1a-2f3d-4e6a-9b7c-1d2e3f4a5b6c"), New XAttribute("UserId", "7"), New XAttribute("DocLocation", "Shared Documents/Minutes.docx"), New XAttribute("Occurred", "2026-11-06T10:00:00"))))
        ' The date range as the task runner sets it for the list-level lookups.
        Dim collectFor As String = Pelvera.PELMEDOR.Common.CollectDataFor
        ' CollectDataFor is global; the old value is saved above and put back in Finally.
        Pelvera.PELMEDOR.Common.CollectDataFor = "Custom"
        Try
            Dim rows As DataTable = Generate("LIST", 3, "http://localhost/Shared Documents", "Audit Item Actions", "", "Custom", "2026-01-01", "2026-12-31")
            ' Only the ListItem updates; the unreadable entry before must not stop the item from
            ' taking its name.
            Dim names As String() = rows.Select("[Action] = 'Updated' AND [Item Type] = 'ListItem'").Select(Function(r) r("Item Name").ToString()).ToArray()
            Assert(names.Length = 1 AndAlso names(0) = "Minutes.docx", String.Join(",", names))
        Finally
            Pelvera.PELMEDOR.Common.CollectDataFor = collectFor
            Environment.SetEnvironmentVariable("SPFR_FARM_FILE", farmFile)
        End Try
    End Sub

    <Xunit.Fact>
    Public Sub VersionHistoryWritesEachFieldOfEachVersion()
        ' Scope 3 on the library, so each version's changed fields are written.
        Dim rows As DataTable = Generate("LIST", 3, "http://localhost/Shared Documents", "Version History")
        ' Budget.xlsx's Title changes, written as "version id|value".
        Dim titles As String() = rows.Select("[Item URL] = 'Shared Documents/Budget.xlsx' AND [Changed Field] = 'Title'").Select(Function(r) CStr(r("Version ID")) & "|" & CStr(r("Changed Value"))).ToArray()
        ' Two versions, each with its own Title value.
        Assert(titles.Length = 2 AndAlso titles.Contains("1|Budget draft") AndAlso titles.Contains("2|Budget 2027"), String.Join(",", titles))
    End Sub

    <Xunit.Fact>
    Public Sub ListPermissionsNameADomainGroupAsAnADGroup()
        ' Rows for the HR Staff principal on the library.
        Dim rows As DataTable = Generate("LIST", 3, "http://localhost/Shared Documents", "List Permissions")
        Dim types As String() = rows.Select("[Groups/Users] = 'HR Staff'").Select(Function(r) r("Account Type").ToString()).ToArray()
        ' One row, typed "AD group".
        Assert(types.Length = 1 AndAlso types(0) = "AD group", String.Join(",", types))
    End Sub

    ''' <summary>
    ''' A deleted item modified before its deletion: its recycle-bin row carries the last modification's time.
    ''' </summary>
    <Xunit.Fact>
    Public Sub LastDeletedItemsWriteTheLastModifiedDate()
        ' One id that links the recycle-bin item, its Delete change and the Update change added
        ' before it.
        Dim id As String = "5d1c2b3a-4e5f-4a6b-8c7d-9e0f1a2b3c4d"
        Dim farmFile As String = UseFarmCopy(Sub(farm)
                                                 ' The first recycle-bin item takes the shared id.
                                                 farm.Descendants("RecycleBinItem").First().SetAttributeValue("ID", id)
                                                 ' Its Created value lies before the Update change,
                                                 ' so the expected time can only come from the change
                                                 ' log.
                                                 farm.Descendants("RecycleBinItem").First().SetAttributeValue("Created", "2026-10-01T10:00:00")
                                                 ' The Delete change is given the same UniqueId, and
                                                 ' the Update for that item is put just before it.
                                                 Dim deleted As XElement = farm.Descendants("Change").First(Function(c) CStr(c.Attribute("ChangeType")) = "Delete")
                                                 deleted.SetAttributeValue("UniqueId", id)
                                                 deleted.AddBeforeSelf(New XElement("Change", New XAttribute("ObjectType", "Item"), New XAttribute("ChangeType", "Update"), New XAttribute("Time", "2026-11-25T10:00:00Z"), New XAttribute("Web", "/"), New XAttribute("List", "Shared Documents"), New XAttribute("Id", "4"), New XAttribute("UniqueId", id), New XAttribute("User", "Bob Baker")))
                                             End Sub)
        Try
            ' The deleted item must fall within the custom range of the report.
            Dim rows As DataTable = Generate("LIST", 1, "http://localhost", "Last Deleted Items", "", "Custom", "2026-01-01", "2026-12-31")
            ' A DBNull date becomes "", so a missing value fails with a readable message; the time
            ' is turned to UTC before formatting.
            Dim dates As String() = rows.Select("[Item Name] = 'Old Plan.docx'").Select(Function(r) If(IsDBNull(r("Last Modified Date")), "", CDate(r("Last Modified Date")).ToUniversalTime().ToString("yyyy-MM-dd HH:mm"))).ToArray()
            ' One row carrying the Update change's time (its "Z" marks UTC), not the recycle-bin
            ' item's Created time.
            Assert(dates.Length = 1 AndAlso dates(0) = "2026-11-25 10:00", String.Join(",", dates))
        Finally
            Environment.SetEnvironmentVariable("SPFR_FARM_FILE", farmFile)
        End Try
    End Sub

    ''' <summary>
    ''' A visit to a sub-site library's folder through a view, the folder named after the view: the folder is found.
    ''' </summary>
    <Xunit.Fact>
    Public Sub ListVisitsFindTheFolderNamedAfterTheView()
        ' UseIisLog rewrites the log, so the line appended next is the only visit to the library.
        UseIisLog()
        ' The visit opens the library's AllItems view with a RootFolder query pointing at the
        ' Archive folder.
        IO.File.AppendAllLines(IO.Path.Combine(Root, "iislogs", "W3SVC1", "u_ex261210.log"), {
            "2026-12-10 10:00:04 127.0.0.1 GET /hr/Policies/Forms/AllItems.aspx View=%7b0b5e8c1a-2f3d-4e6a-9b7c-1d2e3f4a5b6c%7d&RootFolder=/hr/Policies/Archive 80 CONTOSO\alice 10.0.0.5 Mozilla/5.0 200 0 0 15"})
        ' An Archive folder in the Policies library, so the folder named in RootFolder exists.
        Dim farmFile As String = UseFarmCopy(Sub(farm) farm.Descendants("List").First(Function(l) CStr(l.Attribute("Title")) = "Policies").Add(New XElement("Item", New XAttribute("ID", "2"), New XAttribute("Name", "Archive"), New XAttribute("FileSystemObjectType", "Folder"))))
        Try
            Dim names As String() = Generate("LIST", 3, "http://localhost/hr/Policies", "List Visits").Rows.Cast(Of DataRow)().Select(Function(r) r("Item Name").ToString() & "|" & r("Item URL").ToString()).ToArray()
            ' One row naming the folder, with an Item URL relative to the sub-web.
            Assert(names.Length = 1 AndAlso names(0) = "Archive|/Policies/Archive", String.Join(",", names))
        Finally
            Environment.SetEnvironmentVariable("SPFR_FARM_FILE", farmFile)
        End Try
    End Sub

    <Xunit.Fact>
    Public Sub RecycleBinSummaryWritesEachDeletedItem()
        ' Scope 2 from the root web lists the first-stage recycle-bin items.
        Dim rows As DataTable = Generate("SITE", 2, "http://localhost", "Recycle Bin Summary")
        ' The second-stage item (Draft.txt) is not listed.
        Dim items As String() = rows.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Item Name")) & "|" & CStr(r("Deleted By")) & "|" & CStr(r("Number of Items"))).ToArray()
        ' One row, written as "item|deleted by|number of items".
        Assert(items.Length = 1 AndAlso items(0) = "Old Plan.docx|Bob Baker|1", String.Join(",", items))
    End Sub

    <Xunit.Fact>
    Public Sub ChangeLogReportReadsTheChanges()
        ' Any row at all shows that the change log is read within the range.
        Dim rows As DataTable = Generate("LIST", 1, "http://localhost", "Last Modified Items", "", "Custom", "2026-01-01", "2026-12-31")
        Assert(rows.Rows.Count > 0, "no modified items")
    End Sub

    ''' <summary>
    ''' A task added, whose internal name (1_.000) is not its title: the row names it by its title.
    ''' </summary>
    <Xunit.Fact>
    Public Sub NewlyAddedItemsNameAListItemByItsTitle()
        ' The Tasks list's first item takes an internal name that differs from its title.
        Dim farmFile As String = UseFarmCopy(Sub(farm) farm.Descendants("List").First(Function(l) CStr(l.Attribute("Title")) = "Tasks").Element("Item").SetAttributeValue("Name", "1_.000"))
        Try
            Dim rows As DataTable = Generate("LIST", 1, "http://localhost", "Newly Added Items", "", "Custom", "2026-01-01", "2026-12-31")
            ' LIKE selects the rows under the Tasks list's URL.
            Dim names As String() = rows.Select("[Item URL] LIKE 'Lists/Tasks/%'").Select(Function(r) r("Item Name").ToString()).ToArray()
            Assert(names.Length = 1 AndAlso names(0) = "Please approve Budget.xlsx", String.Join(",", names))
        Finally
            Environment.SetEnvironmentVariable("SPFR_FARM_FILE", farmFile)
        End Try
    End Sub

    <Xunit.Fact>
    Public Sub UsageReportReadsTheIisLogFolders()
        ' The log written by UseIisLog has two requests: one page and one image under /_layouts.
        UseIisLog()
        Dim rows As DataTable = Generate("WEBAPPLICATION", 2, "http://localhost", "Page Visits")
        Dim pages As String() = rows.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Page URL")) & "|" & CStr(r("User"))).ToArray()
        ' Only the page is a visit; the image request under /_layouts gives no row.
        Assert(pages.Length = 1 AndAlso pages(0) = "/SitePages/Home.aspx|CONTOSO\alice", String.Join(",", pages))
    End Sub

    <Xunit.Fact>
    Public Sub PageHitsLeaveThePagesUnderALongerSiteUrl()
        ' A fresh log, to which one hit on /hr and one on /hrx are appended.
        UseIisLog()
        ' /hrx only starts with the text of the sub-site /hr: its page is not one of Human Resources' pages.
        IO.File.AppendAllLines(IO.Path.Combine(Root, "iislogs", "W3SVC1", "u_ex261210.log"), {
            "2026-12-10 10:00:02 127.0.0.1 GET /hr/Pages/Home.aspx - 80 CONTOSO\alice 10.0.0.5 Mozilla/5.0 200 0 0 15",
            "2026-12-10 10:00:03 127.0.0.1 GET /hrx/Pages/Home.aspx - 80 CONTOSO\alice 10.0.0.5 Mozilla/5.0 200 0 0 15"})
        ' Scope 3 on the /hr sub-web reports only its own pages.
        Dim rows As DataTable = Generate("SITE", 3, "http://localhost/hr", "Page Hits")
        Dim pages As String() = rows.Rows.Cast(Of DataRow)().Select(Function(r) r("File Url").ToString()).ToArray()
        ' Compared in lower case, so the case of the written URL does not matter.
        Assert(pages.Length = 1 AndAlso pages(0).ToLowerInvariant() = "/hr/pages/home.aspx", String.Join(",", pages))
    End Sub

    <Xunit.Fact>
    Public Sub PageHitsTakeAnUnderscoreInASiteUrlAsItself()
        ' A fresh log, to which one hit on /hr's page is appended.
        UseIisLog()
        ' A web at /h_ beside /hr: its pattern /h_/% must not take (and flush) /hr's page.
        IO.File.AppendAllLines(IO.Path.Combine(Root, "iislogs", "W3SVC1", "u_ex261210.log"), {
            "2026-12-10 10:00:02 127.0.0.1 GET /hr/Pages/Home.aspx - 80 CONTOSO\alice 10.0.0.5 Mozilla/5.0 200 0 0 15"})
        ' A web at /h_ after /hr. In a SQL LIKE pattern, "_" matches any one character, so /h_/%
        ' would also match /hr/... unless it is taken as itself.
        Dim farmFile As String = UseFarmCopy(Sub(farm) farm.Descendants("Web").First(Function(w) CStr(w.Attribute("ServerRelativeUrl")) = "/hr").AddAfterSelf(New XElement("Web", New XAttribute("ServerRelativeUrl", "/h_"), New XAttribute("Title", "H"), New XAttribute("WebTemplate", "STS"))))
        Try
            Dim pages As String() = Generate("SITE", 3, "http://localhost/hr", "Page Hits").Rows.Cast(Of DataRow)().Select(Function(r) r("File Url").ToString()).ToArray()
            ' /hr's page must still be there, once: taken by /h_'s pattern, it would be gone from
            ' /hr's rows.
            Assert(pages.Length = 1 AndAlso pages(0).ToLowerInvariant() = "/hr/pages/home.aspx", String.Join(",", pages))
        Finally
            Environment.SetEnvironmentVariable("SPFR_FARM_FILE", farmFile)
        End Try
    End Sub

    <Xunit.Fact>
    Public Sub ListHitsReportCountsTheHitsOfEachList()
        ' Scope 1 from the root web counts the hits from the log per list.
        UseIisLog()
        Dim rows As DataTable = Generate("LIST", 1, "http://localhost", "List Hits")
        ' Site Pages' hits and last access, with the date in a fixed format.
        Dim hits As String() = rows.Select("[List Name] = 'Site Pages'").Select(Function(r) CStr(r("Total Hits")) & "|" & CDate(r("Last Accessed Date")).ToString("yyyy-MM-dd")).ToArray()
        ' One hit, on the day of the log.
        Assert(hits.Length = 1 AndAlso hits(0) = "1|2026-12-10", String.Join(",", hits))
    End Sub

    <Xunit.Fact>
    Public Sub ListHitsLeaveTheHitsUnderALongerListUrl()
        ' A list at /Site, whose URL is a prefix of /SitePages.
        UseIisLog()
        ' A list at /Site: the hit on /SitePages/Home.aspx is Site Pages' only.
        Dim farmFile As String = UseFarmCopy(Sub(farm) farm.Descendants("List").First(Function(l) CStr(l.Attribute("Title")) = "Site Pages").AddAfterSelf(New XElement("List", New XAttribute("Title", "Site"), New XAttribute("Url", "Site"))))
        Try
            ' Both the plain and the monthly list hit reports are checked.
            For Each report As String In {"List Hits", "List Hits - Monthly Usage"}
                Dim hits As String() = Generate("LIST", 1, "http://localhost", report).Select("[List Name] = 'Site'").Select(Function(r) CStr(r("Total Hits"))).ToArray()
                ' The /Site list exists in the report but keeps zero hits.
                Assert(hits.Length = 1 AndAlso hits(0) = "0", report & ": " & String.Join(",", hits))
            Next
        Finally
            Environment.SetEnvironmentVariable("SPFR_FARM_FILE", farmFile)
        End Try
    End Sub

    <Xunit.Fact>
    Public Sub UsageReportsLeaveTheHitsOfASiblingWithALongerPath()
        ' A fresh log, with a hit on the /hrdocs sub-web appended.
        UseIisLog()
        ' A web at /hrdocs beside /hr, and listed before it: bob's hit there is not /hr's.
        IO.File.AppendAllLines(IO.Path.Combine(Root, "iislogs", "W3SVC1", "u_ex261210.log"), {
            "2026-12-10 10:00:03 127.0.0.1 GET /hrdocs/SitePages/Home.aspx - 80 CONTOSO\bob 10.0.0.6 Mozilla/5.0 200 0 0 15"})
        ' /hrdocs is put before /hr in the farm, so it is listed first.
        Dim farmFile As String = UseFarmCopy(Sub(farm) farm.Descendants("Web").First(Function(w) CStr(w.Attribute("ServerRelativeUrl")) = "/hr").AddBeforeSelf(New XElement("Web", New XAttribute("ServerRelativeUrl", "/hrdocs"), New XAttribute("Title", "HR Documents"), New XAttribute("WebTemplate", "STS"))))
        Try
            ' Both usage reports must give the hit to /hrdocs.
            For Each report As String In {"Site Usage Summary", "Site Visitors"}
                ' Scope 2 from the root web; only the appended user's rows.
                Dim bob As String() = Generate("SITE", 2, "http://localhost", report).Select("[User] = 'CONTOSO\bob'").Select(Function(r) CStr(r("Web URL"))).ToArray()
                ' One row for that user, under /hrdocs and not /hr.
                Assert(bob.Length = 1 AndAlso bob(0) = "http://localhost/hrdocs", report & ": " & String.Join(",", bob))
            Next
        Finally
            Environment.SetEnvironmentVariable("SPFR_FARM_FILE", farmFile)
        End Try
    End Sub

    <Xunit.Fact>
    Public Sub MonthlyUsageReportCountsTheVisitors()
        ' The usage report is built from the log written by UseIisLog.
        UseIisLog()
        Dim rows As DataTable = Generate("SITE", 3, "http://localhost", "Site Visitors - Monthly Usage")
        ' A DBNull user name becomes "", so CStr does not throw on it.
        Dim users As String() = rows.Rows.Cast(Of DataRow)().Select(Function(r) If(IsDBNull(r("UserName")), "", CStr(r("UserName")))).ToArray()
        Assert(users.Contains("CONTOSO\alice"), String.Join(",", users))
    End Sub

    <Xunit.Fact>
    Public Sub MonthlyPageHitsKeepTheirColumnsWhenTheLogHasNoRecords()
        ' A fresh log with its two header lines and two requests.
        UseIisLog()
        ' Only the header lines: no page hit in the period.
        Dim log As String = IO.Path.Combine(Root, "iislogs", "W3SVC1", "u_ex261210.log")
        ' Take(2) keeps the #Software and #Fields lines only, so the log has no records.
        IO.File.WriteAllLines(log, IO.File.ReadAllLines(log).Take(2))
        ' Only the table's columns are read, so an empty table still passes when the columns are
        ' there.
        Dim columns As String() = Generate("SITE", 1, "http://localhost", "Page Hits - Monthly Usage").Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToArray()
        Assert({"Web URL", "Web Title", "Page URL", "Last Accessed Date"}.All(Function(c) columns.Contains(c)), String.Join(",", columns))
    End Sub

    <Xunit.Fact>
    Public Sub ListHitsFromUsageDataCountEachListsOwnHits()
        ' Usage data, not web server logs (no background call lists the webs in scope).
        Dim settings As String = IO.Path.Combine(Pelvera.PELMEDOR.Common.RetrieveDataFromConfiguration(), "SharePoint Farm Reporter Settings", "CustomSettings.xml")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(settings))
        ' A default CustomConfiguration with AllowIISParsing off, so the list hits come from usage
        ' data and not from the log.
        Dim custom As New Pelvera.PELMEDOR.CustomConfiguration()
        custom.Application.AllowIISParsing = False
        ' The XmlSerializer writes the settings where the report reads them; the file is deleted
        ' in Finally so the later tests parse the logs again.
        Using writer As New IO.StreamWriter(settings)
            Call New Xml.Serialization.XmlSerializer(GetType(Pelvera.PELMEDOR.CustomConfiguration)).Serialize(writer, custom)
        End Using
        ' A list at /Site takes none of Site Pages' usage.
        Dim farmFile As String = UseFarmCopy(Sub(farm) farm.Descendants("List").First(Function(l) CStr(l.Attribute("Title")) = "Site Pages").AddAfterSelf(New XElement("List", New XAttribute("Title", "Site"), New XAttribute("Url", "Site"))))
        Try
            ' Rows written as "list|total hits".
            Dim hits As String() = Generate("LIST", 1, "http://localhost", "List Hits").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("List Name")) & "|" & CStr(r("Total Hits"))).ToArray()
            ' Each list once: the subweb's Policies too, in scope 1.
            Assert(hits.Length = 3 AndAlso hits.Contains("Site Pages|17") AndAlso hits.Contains("Shared Documents|3") AndAlso hits.Contains("Policies|4"), String.Join(",", hits))
        Finally
            Environment.SetEnvironmentVariable("SPFR_FARM_FILE", farmFile)
            IO.File.Delete(settings)
        End Try
    End Sub

    <Xunit.Fact>
    Public Sub ListVisitsLeaveTheVisitsUnderALongerListUrl()
        ' A fresh log, in which the Home.aspx visit is the one record with a page.
        UseIisLog()
        ' A list at /Site: alice's visit to /SitePages/Home.aspx is Site Pages' only.
        Dim farmFile As String = UseFarmCopy(Sub(farm) farm.Descendants("List").First(Function(l) CStr(l.Attribute("Title")) = "Site Pages").AddAfterSelf(New XElement("List", New XAttribute("Title", "Site"), New XAttribute("Url", "Site"))))
        Try
            ' Scope 2 from the root web; the list names of the visit rows.
            Dim lists As String() = Generate("LIST", 2, "http://localhost", "List Visits").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("List Name"))).ToArray()
            ' One row only, for Site Pages; the /Site list, whose URL is a prefix of SitePages,
            ' takes no visit.
            Assert(lists.Length = 1 AndAlso lists(0) = "Site Pages", String.Join(",", lists))
        Finally
            Environment.SetEnvironmentVariable("SPFR_FARM_FILE", farmFile)
        End Try
    End Sub

    <Xunit.Fact>
    Public Sub ListHitsKeepTheHitsOfASiblingWithALongerPath()
        ' A fresh log, to which a hit on /hrdocs's Site Pages is appended.
        UseIisLog()
        ' A web at /hrdocs beside /hr, and listed before it: /hr, not in scope, is read first and
        ' must not take away bob's hit on /hrdocs.
        IO.File.AppendAllLines(IO.Path.Combine(Root, "iislogs", "W3SVC1", "u_ex261210.log"), {
            "2026-12-10 10:00:03 127.0.0.1 GET /hrdocs/SitePages/Home.aspx - 80 CONTOSO\bob 10.0.0.6 Mozilla/5.0 200 0 0 15"})
        ' The /hrdocs web, put before /hr, has its own Site Pages library.
        Dim farmFile As String = UseFarmCopy(Sub(farm) farm.Descendants("Web").First(Function(w) CStr(w.Attribute("ServerRelativeUrl")) = "/hr").AddBeforeSelf(New XElement("Web", New XAttribute("ServerRelativeUrl", "/hrdocs"), New XAttribute("Title", "HR Documents"), New XAttribute("WebTemplate", "STS"), New XElement("List", New XAttribute("Title", "Site Pages"), New XAttribute("Url", "SitePages"), New XAttribute("BaseTemplate", "WebPageLibrary")))))
        Try
            ' Scope 2 on /hrdocs; each row is written as "list|total hits".
            Dim hits As String() = Generate("LIST", 2, "http://localhost/hrdocs", "List Hits").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("List Name")) & "|" & CStr(r("Total Hits"))).ToArray()
            ' /hrdocs' Site Pages keeps its one hit.
            Assert(hits.Contains("Site Pages|1"), String.Join(",", hits))
        Finally
            Environment.SetEnvironmentVariable("SPFR_FARM_FILE", farmFile)
        End Try
    End Sub

    <Xunit.Fact>
    Public Sub InventoryReportWritesEachListsPermissions()
        ' Scope 1 from the root web; the list inventory with one row per permission.
        Dim rows As DataTable = Generate("LIST", 1, "http://localhost", "List Inventory")
        ' Announcements' rows, written as "type|level|who".
        Dim announcements As String() = rows.Select("[List Title] = 'Announcements'").Select(Function(r) CStr(r("Permission Type")) & "|" & CStr(r("Permission Level")) & "|" & CStr(r("Groups/Users"))).ToArray()
        ' Two unique permission rows on Announcements.
        Assert(announcements.Length = 2 AndAlso announcements.Contains("Unique|Full Control|Portal Owners") AndAlso announcements.Contains("Unique|Contribute|Alice Able"), String.Join(",", announcements))
        ' Of the Tasks list's columns, the count takes its one user column (Assigned To).
        Dim tasks As DataRow() = rows.Select("[List Title] = 'Tasks'")
        ' Four rows for Tasks, each counting one column and one item.
        Assert(tasks.Length = 4 AndAlso tasks.All(Function(r) CInt(r("Number of Columns")) = 1 AndAlso CInt(r("Number of List Items")) = 1), "Tasks: " & tasks.Length)
    End Sub

    <Xunit.Fact>
    Public Sub ItemInventoryOfTheConnectedListWritesItsItems()
        ' Scope 3 on the Policies library.
        Dim rows As DataTable = Generate("LIST", 3, "http://localhost/hr/Policies", "List Item Inventory")
        Dim items As String() = rows.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("List Item URL")) & "|" & CStr(r("Permission Level")) & "|" & CStr(r("Groups/Users"))).ToArray()
        ' One document with two rows: one per permission it carries.
        Assert(items.Length = 2 AndAlso items.Contains("Policies/Handbook.docx|Full Control|Portal Owners") AndAlso items.Contains("Policies/Handbook.docx|Design|Alice Able"), String.Join(",", items))
    End Sub

    <Xunit.Fact>
    Public Sub PolicyReportWritesEachSiteCollectionsQuota()
        ' Scope 1 on the web application; one row per site collection.
        Dim rows As DataTable = Generate("WEBAPPLICATION", 1, "http://localhost", "Site Collection Quotas and Locks")
        ' Five columns joined with "|" for each row.
        Dim sites As String() = rows.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", {"Site URL", "Quota Template", "Storage Maximum Level (in MB)", "Current Storage Used (in MB)", "Storage Warning Level (in MB)"}.Select(Function(c) CStr(r(c))))).ToArray()
        ' Both site collections share the quota template and its limits but differ in the storage
        ' they use.
        Assert(sites.Contains("http://localhost|Team Site 500 MB|500|10|400") AndAlso sites.Contains("http://localhost/sites/projects|Team Site 500 MB|500|1|400"), String.Join(",", sites))
    End Sub

    <Xunit.Fact>
    Public Sub ConfigurationReportWritesEachManagedPath()
        ' Scope 1 on the web application; one row per managed path.
        Dim rows As DataTable = Generate("WEBAPPLICATION", 1, "http://localhost", "Managed Paths")
        Dim paths As String() = rows.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Web Application")) & "|" & CStr(r("Number of Managed Paths")) & "|" & CStr(r("Managed Path Name")) & "|" & CStr(r("Managed Path Type"))).ToArray()
        ' Each row repeats the count of 2, next to a path and its type.
        Assert(paths.Length = 2 AndAlso paths.Contains("SharePoint - 80|2|/|ExplicitInclusion") AndAlso paths.Contains("SharePoint - 80|2|/sites|WildcardInclusion"), String.Join(",", paths))
    End Sub

    ''' <summary>
    ''' A member deletion whose event data names no group, after an addition to Portal Members: it takes no group name from the entry before.
    ''' </summary>
    <Xunit.Fact>
    Public Sub GroupMemberChangesTakeNoGroupNameFromThePreviousEntry()
        WithAuditFarm(Sub()
                UseFarmCopy(Sub(farm)
                                ' SecurityChange flags, so that the group member report runs on
                                ' this site.
                                farm.Descendants("Site").First().SetAttributeValue("AuditFlags", "SecurityChange")
                                ' A member deletion whose event data names the user only, with no
                                ' group.
                                farm.Descendants("Site").First().Add(New XElement("AuditEntry", New XAttribute("Event", "SecGroupMemberDel"), New XAttribute("ItemType", "Web"), New XAttribute("UserId", "1"), New XAttribute("DocLocation", ""), New XAttribute("Occurred", "2026-11-16T10:00:00"), New XAttribute("EventData", "<user>7</user>")))
                            End Sub)
                Dim rows As DataTable = Generate("SITE", 3, "http://localhost", "Audit Group Member Changes", "", "Custom", "2026-01-01", "2026-12-31")
                ' OrderBy sorts the rows, so the comparison does not depend on the order in which
                ' they were written.
                Dim groups As String = String.Join(",", rows.Rows.Cast(Of DataRow)().Select(Function(r) r("Action Performed").ToString() & "|" & r("Group Name").ToString()).OrderBy(Function(g) g))
                ' The addition names Portal Members; the deletion's group stays empty instead of
                ' repeating the one before.
                Assert(groups = "Group Member Added|Portal Members,Group Member Deleted|", groups)
            End Sub)
    End Sub

    ''' <summary>
    ''' One W3C log under the folder's W3SVC1 (the web application's IIS instance), and the folder
    ''' named in IISLogFilesDirectory.xml as the settings page saves it.
    ''' </summary>
    Private Shared Sub UseIisLog()
        ' The log folder under Root; its path is written to the settings file below.
        Dim folder As String = IO.Path.Combine(Root, "iislogs")
        ' W3SVC1 is where the log file goes, under the folder named in the settings.
        IO.Directory.CreateDirectory(IO.Path.Combine(folder, "W3SVC1"))
        ' WriteAllLines replaces any earlier log, so each caller starts from these four lines
        ' before appending its own.
        IO.File.WriteAllLines(IO.Path.Combine(folder, "W3SVC1", "u_ex261210.log"), {
            "#Software: Microsoft Internet Information Services 8.5",
            "#Fields: date time s-ip cs-method cs-uri-stem cs-uri-query s-port cs-username c-ip cs(User-Agent) sc-status sc-substatus sc-win32-status time-taken",
            "2026-12-10 10:00:00 127.0.0.1 GET /SitePages/Home.aspx - 80 CONTOSO\alice 10.0.0.5 Mozilla/5.0 200 0 0 15",
            "2026-12-10 10:00:01 127.0.0.1 GET /_layouts/15/images/logo.png - 80 CONTOSO\alice 10.0.0.5 Mozilla/5.0 200 0 0 2"})
        ' The table and column names, with the DataSet name below, give the XML that the reports
        ' read.
        Dim paths As New DataTable("IISLogFilePathTable")
        paths.Columns.Add("Front-end Web Server")
        paths.Columns.Add("IIS log directory")
        ' One front-end server, with the log folder as its IIS log directory.
        paths.Rows.Add("SPWFE01", folder)
        Dim settings As New DataSet("IISLogFilesPath")
        settings.Tables.Add(paths)
        ' Written under CommonAppDataPath, which the constructor set to a folder below Root.
        settings.WriteXml(IO.Path.Combine(Pelvera.PELMEDOR.Common.CommonAppDataPath, "SharePoint Farm Reporter Settings", "IISLogFilesDirectory.xml"))
        ' Global report settings for a period of 30 days, which the usage reports use.
        Pelvera.PELMEDOR.Common.ReportDaysOptionSelected = True
        Pelvera.PELMEDOR.Common.ReportDays = 30
    End Sub

    ''' <summary>
    ''' Runs a test against the audit farm (tests/data/engine/AuditFarm.xml), then points the farm stand-in back
    ''' at the farm it read before.
    ''' </summary>
    Private Shared Sub WithAuditFarm(ByVal test As Action)
        ' The farm file in use is kept here and restored in Finally, even when the test fails.
        Dim farmFile As String = Environment.GetEnvironmentVariable("SPFR_FARM_FILE")
        ' The audit farm file lives beside the tests, found from the assembly's folder.
        Environment.SetEnvironmentVariable("SPFR_FARM_FILE", IO.Path.Combine(Bin, "..", "tests", "data", "engine", "AuditFarm.xml"))
        Try
            test()
        Finally
            Environment.SetEnvironmentVariable("SPFR_FARM_FILE", farmFile)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the farm file, with a change, as a copy that becomes the farm file (on a copy, the same copy);
    ''' returns the farm file it replaced.
    ''' </summary>
    Private Shared Function UseFarmCopy(Optional ByVal change As Action(Of XDocument) = Nothing) As String
        ' On a second call this is already the copy, so the change is applied to the copy.
        Dim farmFile As String = Environment.GetEnvironmentVariable("SPFR_FARM_FILE")
        ' A single fixed path, so every call in a test overwrites the same file.
        Dim copy As String = IO.Path.Combine(Root, "FarmCopy.xml")
        Dim farm As XDocument = XDocument.Load(farmFile)
        If change IsNot Nothing Then change(farm)
        ' File.Delete does not throw when the file does not exist.
        IO.File.Delete(copy & ".saved.xml")
        ' Saved before SPFR_FARM_FILE points at it, so the next report reads the changed farm.
        farm.Save(copy)
        Environment.SetEnvironmentVariable("SPFR_FARM_FILE", copy)
        ' The caller restores this value in its Finally; a second call returns the copy's own
        ' path.
        Return farmFile
    End Function

    ''' <summary>
    ''' Creates the report's table as the main window does, then collects it through the factory as
    ''' the task runner does, and returns the table's rows.
    ''' </summary>
    Private Shared Function Generate(ByVal category As String, ByVal scope As Integer, ByVal url As String, ByVal reportName As String, Optional ByVal user As String = "", Optional ByVal period As String = "Last N Days", Optional ByVal fromDate As String = "", Optional ByVal toDate As String = "") As DataTable
        ' The report chosen in the wizard or the task, as the callers set it before collecting.
        Pelvera.PELMEDOR.Common.GReportName = reportName
        ' GReportName and GReportURL are global and are set before the table name is looked up and
        ' before collection.
        Pelvera.PELMEDOR.Common.GReportURL = url
        ' The table name comes from the category and the report name together.
        Dim table As String = CStr(Pelvera.PELMEDOR.DataTableOperations.GetTableName(category, reportName))
        Dim cn As SqlClient.SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(TestDatabase)
        Try
            ' The table is created before collection, because the report writes its rows into it.
            Pelvera.PELMEDOR.DataTableOperations.CreateRequestedDatabaseTable(cn, reportName, category, table)
            ' Task mode, with a 3650-day limit and the given period, range and user;
            ' "ReportEngineTests" is passed as the caller's name.
            Dim report As SiteUsageReports.IPermissionReporter = SiteUsageReports.ReportFactory.CreateReportCategory(TestDatabase, category, scope, url, "All", 3650, period, fromDate, toDate, False, False, "ReportEngineTests", "Default", "", user)
            ' The report name is set on the reporter before collection, since one category serves
            ' several reports.
            report.SetReportName(reportName)
            ' Collection runs on the calling thread, so the rows are in the table when it returns.
            report.StartDataCollection(False, False)
            ' The table is read while the connection is still open; the Finally only runs after
            ' this query has returned.
            Return Pelvera.PELMEDOR.Data.OpenQuery("SELECT * FROM [" & table & "]", cn, "", False)
        Finally
            ' Closes the connection and clears the task tables even when collection fails.
            cn.Close()
            ' As the task runner does after each report: the usage reports' working tables differ by report.
            Pelvera.PELMEDOR.DataTableOperations.clearTaskTable(TestDatabase, reportName, category)
        End Try
    End Function

    ''' <summary>
    ''' The name hides Xunit.Assert inside this class, so the call below must name it fully.
    ''' </summary>
    Private Shared Sub Assert(ByVal condition As Boolean, ByVal message As String)
        Xunit.Assert.True(condition, message)
    End Sub
End Class
