''' <summary>
''' The report wizards of ReportSelection driven through their own pages against the SharePoint stand-in's
''' sample farm: the Quick Reports wizard's choice as the report windows read it, and a task saved
''' by the task wizard.
''' </summary>
Public Class ReportSelectionTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test and disposes it afterwards, so every
    ''' test gets its own empty settings folder, named by a fresh GUID, and tests never share files.
    ''' </summary>
    Private ReadOnly _appData As String = Path.Combine(Path.GetTempPath(), "spfr-reportselection-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _previousAppData As String = Common.CommonAppDataPath
    ''' <summary>
    ''' Only the task wizard test sets this variable, but every Dispose restores the saved value.
    ''' When it was unset, the saved value is Nothing, and restoring Nothing removes the variable
    ''' again.
    ''' </summary>
    Private ReadOnly _previousJobs As String = Environment.GetEnvironmentVariable("SPFR_SCHEDULER_DIR")

    Public Sub New()
        Directory.CreateDirectory(_appData)
        Common.CommonAppDataPath = _appData
        ' A farm file already named in the environment wins; otherwise SampleFarm.xml beside the
        ' test assembly is used. Dispose leaves this variable set, so later instances find it set
        ' and skip this step.
        If Environment.GetEnvironmentVariable("SPFR_FARM_FILE") Is Nothing Then
            Environment.SetEnvironmentVariable("SPFR_FARM_FILE", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SampleFarm.xml"))
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Common.CommonAppDataPath = _previousAppData
        Environment.SetEnvironmentVariable("SPFR_SCHEDULER_DIR", _previousJobs)
        ' A cleanup failure, such as a file still held open in the folder, is swallowed so that it
        ' cannot fail a test that already passed.
        Try
            Directory.Delete(_appData, True)
        Catch
        End Try
    End Sub

    <Fact>
    Public Sub QuickReportsWizardGivesTheChosenReportScopeAndUrl()
        Const siteUrl As String = "http://localhost/hr"
        Using wizard As New ReportWizardForm()
            wizard.Show()
            Dim tree As TreeView = Find(Of TreeView)(wizard.ReportPage, "Tvw_Reports")
            tree.SelectedNode = FindNode(tree.Nodes, "Site Summary")
            ' Leaving the report tree with Site Summary selected is what brings up the
            ' scope-and-URL page checked on the next lines.
            wizard.ReportPage.MoveTo(MoveDirection.Forward)
            Dim scopePage As ReportPageBase = wizard.ReportPage.GetCurrentPage()
            Assert.IsType(Of SiteAreaScopeUrlPage)(scopePage)
            Find(Of RadioButton)(scopePage, "optConnectedSiteOnly").Checked = True
            Find(Of ComboBox)(scopePage, "cmbSiteURL").Text = siteUrl
            Find(Of Button)(wizard, "Finish_Button").PerformClick()

            Assert.Equal(DialogResult.OK, wizard.DialogResult)
            ' The report windows take the choice from SelectedOptions, and for Site Summary they
            ' should see category SITE at level 3 with the typed URL.
            Dim chosen As TreeNodeData = CType(wizard.SelectedOptions().Clone(), TreeNodeData)
            Assert.Equal("Site Summary", chosen.GetReportName())
            Assert.Equal("SITE", chosen.GetReportCategory())
            Assert.Equal(3, chosen.GetReportLevel())
            Assert.Equal(siteUrl, chosen.ReportUrl())
            ' The wizard also publishes the choice through the shared Common fields, which later
            ' windows read.
            Assert.Equal("Site Summary", Common.GReportName)
            Assert.Equal(siteUrl, Common.GReportURL)
        End Using
    End Sub

    <Fact>
    Public Sub DateFilterAfterADayLeavesThatDayOut()
        ' This shared flag is reset first, so the criteria form starts in the same state whatever
        ' an earlier test left.
        DatabaseManager.ReportLoadedFromFile = False
        Using criteria As New CriteriaForm2("SITE", "Site Summary", "http://localhost/hr", NewTaskGrid(), "")
            criteria.Show()
            Dim field As ComboBox = Find(Of ComboBox)(criteria, "cmbField")
            ' IndexOf gives -1 when the list lacks the entry, and setting SelectedIndex to -1
            ' selects nothing.
            field.SelectedIndex = field.Items.IndexOf("Created Date")
            Find(Of ComboBox)(criteria, "cmbOperator").Text = ">"
            Find(Of TextBox)(criteria, "txtFilterValue").Text = "1/5/2026"
            Find(Of Button)(criteria, "cmdAND").PerformClick()
            ' A greater-than filter on 1/5/2026 is written against 11:59:59 PM of that day.
            ' Records created at any time on 1/5 therefore fall outside it, and only later days
            ' match.
            Assert.Equal("[Created Date] > #1/5/2026 11:59:59 PM#", CStr(Find(Of ListBox)(criteria, "lstCriteria").Items(0)))
        End Using
    End Sub

    <Fact>
    Public Sub QuickReportsWizardReopensAtTheReportPickedBefore()
        ' The remembered name is shared state, so it is cleared first. The second wizard's
        ' selection can then only come from the pick made in the first one.
        LoadLastGeneratedReportName.lastSelectedReportName = Nothing
        Using wizard As New ReportWizardForm()
            wizard.Show()
            Dim tree As TreeView = Find(Of TreeView)(wizard.ReportPage, "Tvw_Reports")
            tree.SelectedNode = FindNode(tree.Nodes, "Site Summary")
        End Using
        ' The first wizard was disposed with Site Summary selected, and nothing else set the
        ' remembered name in between.
        Using wizard As New ReportWizardForm()
            wizard.Show()
            Assert.Equal("Site Summary", Find(Of TreeView)(wizard.ReportPage, "Tvw_Reports").SelectedNode.Text)
        End Using
    End Sub

    ''' <summary>
    ''' The task's report grid as the window hosting the task wizard keeps it: one column per value
    ''' the wizard's pages and DatabaseManager read and write, the report name first.
    ''' </summary>
    Private Shared Function NewTaskGrid() As DataGridView
        ' With AllowUserToAddRows off, the grid has no placeholder new row, so it holds only the
        ' rows the wizard itself adds.
        Dim grid As New DataGridView With {.AllowUserToAddRows = False}
        For Each name As String In {"ReportName", "Scope", "URL", "ListTemplate", "GroupBy", "CollectDataFor", "Days", "Criteria",
                                    "Metadata Settings", "Name", "Accounts", "StartDate", "EndDate", "DeliveryOption", "ExportPath",
                                    "ExportFormat", "Deliver report on no record", "PublishPath", "PublishFormat", "PublishOption",
                                    "FileSettings", "FileNameMask", "HeaderNameMasks", "SMTPServerName", "EmailSenderAddress",
                                    "EmailOutboundAddress", "EmailSubject", "EmailBodyText", "EmailAttachmentFormat", "ZipStatus"}
            ' The column name doubles as its header, so code that looks a column up by name finds
            ' it.
            grid.Columns.Add(name, name)
        Next
        Return grid
    End Function

    <Fact>
    Public Sub TaskWizardSavesTheTaskAndSchedulesIt()
        Dim jobs As String = Path.Combine(_appData, "jobs")
        Environment.SetEnvironmentVariable("SPFR_SCHEDULER_DIR", jobs)
        Dim exports As String = Path.Combine(_appData, "exports")
        ' The export folder exists before the delivery page receives its path.
        Directory.CreateDirectory(exports)
        Using host As New Form()
            ' The container is hosted in a plain form and shown before Start is called, as a
            ' window hosting the task wizard would do.
            Dim wizard As New PageContainer(NewTaskGrid(), False, False) With {.Dock = DockStyle.Fill}
            host.Controls.Add(wizard)
            host.Show()
            wizard.Start()

            Dim tree As TreeView = Find(Of TreeView)(wizard.CurrentPage, "tvwReports")
            tree.SelectedNode = FindNode(tree.Nodes, "Site Summary")
            ' MoveTo returns whether the page let the wizard move. Asserting every step makes a
            ' rejected page fail at that step instead of later.
            Assert.True(wizard.MoveTo(MoveDirection.Forward))

            Assert.IsType(Of ScopeAndUrlPage)(wizard.CurrentPage)
            Find(Of RadioButton)(wizard.CurrentPage, "optConnectedSiteOnly").Checked = True
            Find(Of ComboBox)(wizard.CurrentPage, "cmbSiteURL").Text = "http://localhost/hr"
            Assert.True(wizard.MoveTo(MoveDirection.Forward))

            Assert.IsType(Of CriteriaPage)(wizard.CurrentPage)
            ' The criteria page is passed with no criteria added.
            Assert.True(wizard.MoveTo(MoveDirection.Forward))

            Find(Of CheckBox)(wizard.CurrentPage, "chkExport").Checked = True
            Find(Of TextBox)(wizard.CurrentPage, "txtExportPath").Text = exports
            ' Index 2 is the third entry of the list.
            Find(Of ComboBox)(wizard.CurrentPage, "cmbExportFileType").SelectedIndex = 2
            Assert.True(wizard.MoveTo(MoveDirection.Forward))

            Find(Of TextBox)(wizard.CurrentPage, "TaskNameBox").Text = "Weekly HR"
            Find(Of CheckBox)(wizard.CurrentPage, "ScheduleCheckBox").Checked = True
            ' Moving forward from the task name page saves the task, and the status page reports
            ' whether saving succeeded.
            Assert.True(wizard.MoveTo(MoveDirection.Forward))
            Assert.True(CType(wizard.CurrentPage, ReportStatusPage).Saved)
        End Using

        ' The files are read only after the Using block has closed the host form.
        Dim settings As String = _appData & "\SharePoint Farm Reporter Settings\"
        Assert.Contains("Weekly HR", File.ReadAllText(settings & "TaskProperties.xml"))
        Dim reports As String = File.ReadAllText(settings & "ReportSettings.xml")
        Assert.Contains("Site Summary", reports)
        Assert.Contains("http://localhost/hr", reports)
        Assert.Contains(exports, File.ReadAllText(settings & "ReportExportSettings.xml"))
        ' The job file is named after the task, and it must name the task runner and the task.
        Dim job As String = File.ReadAllText(Path.Combine(jobs, "Weekly HR.job"))
        Assert.Contains("SharePointFarmReporterTaskRunner.exe", job)
        Assert.Contains("Weekly HR", job)
    End Sub

    <Theory>
    <InlineData("Page Hits - Monthly Usage")>
    <InlineData("List Hits - Monthly Usage")>
    Public Sub MonthlyUsageReportOpensOnLastNDays(ByVal report As String)
        Dim settings As String = Path.Combine(_appData, "SharePoint Farm Reporter Settings")
        Directory.CreateDirectory(settings)
        ' The column name "Front-end Web Server" appears with each space written as _x0020_, as
        ' DataSet XML encodes it.
        File.WriteAllText(Path.Combine(settings, "IISLogFilesDirectory.xml"), "<IISLogFilesPath><IISLogFilePathTable><Front-end_x0020_Web_x0020_Server>WFE</Front-end_x0020_Web_x0020_Server></IISLogFilePathTable></IISLogFilesPath>")
        Using wizard As New ReportWizardForm()
            wizard.Show()
            Dim tree As TreeView = Find(Of TreeView)(wizard.ReportPage, "Tvw_Reports")
            tree.SelectedNode = FindNode(tree.Nodes, report)
            wizard.ReportPage.MoveTo(MoveDirection.Forward)
            ' For both usage reports, the page after the tree must open with the day range set to
            ' Last N Days.
            Assert.Equal("Last N Days", Find(Of ComboBox)(wizard.ReportPage.GetCurrentPage(), "cmb_N_Days").Text)
        End Using
    End Sub

    <Fact>
    Public Sub UserSelectionWithNothingPreselectedOpensOnAllUsers()
        ' The form is only constructed, never shown. The two Nothing arguments mean no users are
        ' preselected.
        Using form As New UserSelectionForm("http://localhost/hr", 3, "Effective Permissions of sites", Nothing, Nothing, "", False)
            Assert.Equal(0, form._userTable.Rows.Count)
            Assert.True(Find(Of RadioButton)(form, "AllUsersRadioButton").Checked)
        End Using
    End Sub

    <Fact>
    Public Sub TaskWizardKeepsTheSubSitesScopeAfterGoingBack()
        Using host As New Form()
            Dim wizard As New PageContainer(NewTaskGrid(), False, False) With {.Dock = DockStyle.Fill}
            host.Controls.Add(wizard)
            host.Show()
            wizard.Start()
            Dim tree As TreeView = Find(Of TreeView)(wizard.CurrentPage, "tvwReports")
            tree.SelectedNode = FindNode(tree.Nodes, "Site Summary")
            Assert.True(wizard.MoveTo(MoveDirection.Forward))
            ' PerformClick checks the option through a Click, as a user would, whereas the other
            ' tests set Checked directly.
            Find(Of RadioButton)(wizard.CurrentPage, "optConnectedandSubSites").PerformClick()
            Find(Of ComboBox)(wizard.CurrentPage, "cmbSiteURL").Text = "http://localhost/hr"
            Assert.True(wizard.MoveTo(MoveDirection.Forward))
            ' Going back and then changing only the URL must not reset the sub-sites option chosen
            ' before.
            Assert.True(wizard.MoveTo(MoveDirection.Backward))
            Find(Of ComboBox)(wizard.CurrentPage, "cmbSiteURL").Text = "http://localhost"
            Assert.True(wizard.MoveTo(MoveDirection.Forward))
            Dim rows As DataRowCollection = ReportManager.CurrentReport.ScopeAndUrlTable.Rows
            ' The last row of the table is taken here, and it must still hold the sub-sites scope
            ' after the second Forward.
            Assert.Equal("Connected site and its sub-sites", rows(rows.Count - 1)(0).ToString())
        End Using
    End Sub
End Class
