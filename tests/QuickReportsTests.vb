''' <summary>
''' Quick Reports in the main window (AboutDialogs): a report chosen in the wizard (ReportSelection) is opened by
''' MainForm2 (its table created, its report window shown as an MDI child), generated through the
''' report engine (SiteUsageReports) from the SharePoint stand-in's farm and shown in the window's grid; then the
''' toolbar's Quick Filter, Find, Custom View and Refresh work on it, Modify reopens the wizard, and
''' permission errors met while collecting are alerted and listed. The main window is the program's
''' own default instance (My.Forms.MainForm2), which the report windows reach; its toolbar buttons
''' are clicked, and the dialogs they open are answered as a user would.
''' </summary>
Public Class QuickReportsTests
    Private Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "spfr-quickreports-tests")
    Private Shared ReadOnly SqlUser As String = If(Environment.GetEnvironmentVariable("SPFR_SQL_USER"), "spfr")
    Private Shared ReadOnly SqlPassword As String = If(Environment.GetEnvironmentVariable("SPFR_SQL_PASSWORD"), "spfr")

    Public Sub New()
        Dim bin As String = Path.GetDirectoryName(New Uri(GetType(QuickReportsTests).Assembly.CodeBase).LocalPath)
        If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("SPFR_FARM_FILE")) Then
            Environment.SetEnvironmentVariable("SPFR_FARM_FILE", Path.Combine(bin, "SampleFarm.xml"))
        End If
        Common.CommonApplicationPath = Path.Combine(Root, "Pelvera", "SharePoint Farm Reporter")
        Common.CommonAppDataPath = Path.Combine(Root, "SharePoint Farm Reporter")
        Directory.CreateDirectory(Common.CommonApplicationPath)
        Directory.CreateDirectory(Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings"))
        Common.TaskTableName = ""
        Common.InitializeApplicationInfo()
        ' The evaluation check as the program's start runs it: the main window's first show then
        ' opens the About dialog, whichever tests ran before.
        Assert.True(Common.InitializeEvalCheck(False))
        SqlServerStandIn.Use(Root)
        Call New DataTableOperations().CheckAndCreateDatabaseAndCommonTables(Common.AppDatabaseName)
        ' Each test starts without the filter and custom view that an earlier one saved.
        Using cn = Data.OpenConnection(Common.AppDatabaseName, False, "", "QuickReportsTests")
            Data.ExecuteQuery("DELETE FROM FilterTable", cn, "")
            Data.ExecuteQuery("DELETE FROM ReportCustomizeTable", cn, "")
        End Using
        Common.GIsCustomView = False
    End Sub

    <Theory>
    <InlineData("Site Collection Summary", "optAllWebApplications", "", "Site Collection URL", "http://localhost/sites/projects")>
    <InlineData("Site Summary", "optConnectedandSubSites", "http://localhost", "Web URL", "http://localhost/hr")>
    <InlineData("List Summary", "optAllListsinConnectedandSubSites", "http://localhost", "List Name", "Announcements")>
    Public Sub ReportOfEachCategoryIsGeneratedAndShown(ByVal report As String, ByVal scopeOption As String, ByVal url As String, ByVal column As String, ByVal expected As String)
        Dim main As Form = OpenReport(report, scopeOption, url)
        Dim grid As DataGridView = ReportGrid(main)
        Assert.Contains(expected, ColumnValues(grid, column))
        Assert.Equal("Number of rows: " & grid.Rows.Count, StatusText(main))
        ' The toolbar's actions on the open report are shown and enabled.
        For Each button As String In New String() {"FilterButton", "FindButton", "CustomizeButton", "RefreshButton"}
            Dim item As ToolStripItem = CType(Member(main, button), ToolStripItem)
            Assert.True(item.Available AndAlso item.Enabled, button)
        Next
    End Sub

    <Fact>
    Public Sub QuickFilterFindAndCustomViewWorkOnTheOpenReport()
        Dim main As Form = OpenReport("Site Summary", "optConnectedandSubSites", "http://localhost")
        ' Quick Filter: Web URL = http://localhost/hr leaves that row only.
        QuickFilter(main, "Web URL", "=", "http://localhost/hr")
        Dim grid As DataGridView = ReportGrid(main)
        Assert.Equal(New String() {"http://localhost/hr"}, ColumnValues(grid, "Web URL"))
        Assert.Equal("Number of rows: 1", StatusText(main))
        ' The saved filter reopens with its value, and OK there keeps the same row.
        WhenShown(Of Form)(Sub(filter) Find(Of Button)(filter, "cmdOK").PerformClick(), "QuickFilterForm")
        Click(main, "FilterButton")
        grid = ReportGrid(main)
        Assert.Equal(New String() {"http://localhost/hr"}, ColumnValues(grid, "Web URL"))

        ' Find highlights the matching cells.
        WhenShown(Of AboutDialogs.FindDialog)(
            Sub(dialog)
                dialog.FindTextBox.Text = "*localhost/hr*"
                dialog.DialogResult = DialogResult.OK
            End Sub)
        AnswerMessageBox(DialogResult.OK)
        Click(main, "FindButton")
        Dim highlighted As Integer = grid.Rows.Cast(Of DataGridViewRow).Sum(Function(r) r.Cells.Cast(Of DataGridViewCell).Count(Function(c) c.Style.BackColor = Color.LightYellow))
        Assert.True(highlighted >= 1, "no cell highlighted")

        ' Custom View: only the checked columns stay.
        WhenShown(Of AboutDialogs.CustomViewForm)(
            Sub(view)
                Dim tree As TreeView = Find(Of TreeView)(view, "FieldsTreeView")
                For Each node As TreeNode In tree.Nodes
                    node.Checked = node.Text = "Web URL" OrElse node.Text = "Title"
                Next
                Find(Of Button)(view, "cmdOK").PerformClick()
            End Sub)
        Click(main, "CustomizeButton")
        grid = ReportGrid(main)
        Dim shown As String() = grid.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).Select(Function(c) c.Name).ToArray()
        Assert.Contains("Web URL", shown)
        Assert.DoesNotContain("Web Application", shown)
    End Sub

    <Fact>
    Public Sub QuickFilterEqualsMatchesAValueWithABracket()
        Dim main As Form = OpenReport("Site Summary", "optConnectedandSubSites", "http://localhost")
        Using cn = Data.OpenConnection(Common.AppDatabaseName, False, "", "QuickReportsTests")
            Data.ExecuteQuery("UPDATE SiteSummaryTable SET [Web Title] = 'Human Resources [HR]' WHERE [Web URL] = 'http://localhost/hr'", cn, "")
        End Using
        QuickFilter(main, "Web Title", "=", "Human Resources [HR]")
        Assert.Equal(New String() {"http://localhost/hr"}, ColumnValues(ReportGrid(main), "Web URL"))
    End Sub

    <Fact>
    Public Sub QuickFilterTakesADateWrittenWithTheMonthName()
        Dim main As Form = OpenReport("Site Summary", "optConnectedandSubSites", "http://localhost")
        Using cn = Data.OpenConnection(Common.AppDatabaseName, False, "", "QuickReportsTests")
            Data.ExecuteQuery("UPDATE SiteSummaryTable SET [Created Date] = '2010-03-01T00:00:00'", cn, "")
            Data.ExecuteQuery("UPDATE SiteSummaryTable SET [Created Date] = '2020-06-15T00:00:00' WHERE [Web URL] = 'http://localhost/hr'", cn, "")
        End Using
        QuickFilter(main, "Created Date", ">", "15 January 2015")
        Assert.Equal(New String() {"http://localhost/hr"}, ColumnValues(ReportGrid(main), "Web URL"))
    End Sub

    <Fact>
    Public Sub AuditReportTakesThePeriodChosenOnItsScopePage()
        ' The audit farm's site logs a search on 2026-12-07 (see ReportEngineTests).
        Dim farmFile As String = Environment.GetEnvironmentVariable("SPFR_FARM_FILE")
        Environment.SetEnvironmentVariable("SPFR_FARM_FILE", Path.Combine(Path.GetDirectoryName(New Uri(GetType(QuickReportsTests).Assembly.CodeBase).LocalPath), "..", "tests", "data", "engine", "AuditFarm.xml"))
        Try
            Dim shownName As String = Nothing
            Dim main As Form = OpenReport("Audit Search", "optConnectedSiteOnly", "http://localhost",
                period:=Sub(page)
                            shownName = Find(Of Label)(page, "lblSiteReportName").Text
                            Find(Of ComboBox)(page, "cmb_N_Days").Text = "Custom Date"
                            Find(Of DateTimePicker)(page, "StartDatePicker").Value = #12/7/2026#
                            Find(Of DateTimePicker)(page, "EndDatePicker").Value = #12/8/2026#
                        End Sub)
            Assert.Equal("Audit Search", shownName)
            Assert.Equal(New String() {"budget"}, ColumnValues(ReportGrid(main), "Query"))
            Assert.Equal(" Between " & #12/7/2026# & " and " & #12/8/2026#, CType(Member(main.ActiveMdiChild, "LastLabel"), Label).Text)
        Finally
            Environment.SetEnvironmentVariable("SPFR_FARM_FILE", farmFile)
        End Try
    End Sub

    <Fact>
    Public Sub ModifyReopensTheWizardAndRegenerates()
        Dim main As Form = OpenReport("Site Summary", "optConnectedandSubSites", "http://localhost")
        Dim report As Form = main.ActiveMdiChild
        ' The same report with another scope is regenerated in its window: the wizard opens on its
        ' scope page with the report's URL.
        WhenShown(Of ReportWizardForm)(
            Sub(wizard)
                Assert.Equal("http://localhost", Find(Of ComboBox)(wizard, "cmbSiteURL").Text)
                Find(Of RadioButton)(wizard.ReportPage.GetCurrentPage(), "optConnectedSiteOnly").Checked = True
                Find(Of Button)(wizard, "Finish_Button").PerformClick()
            End Sub)
        CType(Member(report, "ModifyButton"), Button).PerformClick()
        RaiseAnswerError()
        Assert.Equal(New String() {"http://localhost"}, ColumnValues(ReportGrid(main), "Web URL"))
        Assert.Equal("Number of rows: 1", StatusText(main))

        ' Another report chosen in the wizard opens in a new window in place of this one.
        WhenShown(Of ReportWizardForm)(
            Sub(wizard)
                wizard.ReportPage.MoveTo(MoveDirection.Backward)
                ChooseReport(wizard, "List Summary", "optAllListsinConnectedandSubSites", "http://localhost")
            End Sub)
        CType(Member(report, "ModifyButton"), Button).PerformClick()
        RaiseAnswerError()
        WaitFor(Function() TypeOf main.ActiveMdiChild Is ListReportForm AndAlso ReportGrid(main).RowCount > 0)
        Assert.True(report.IsDisposed)
        Assert.Contains("Announcements", ColumnValues(ReportGrid(main), "List Name"))
    End Sub

    <Fact>
    Public Sub RefreshRegeneratesTheReportData()
        Dim main As Form = OpenReport("Site Summary", "optConnectedandSubSites", "http://localhost")
        Using cn = Data.OpenConnection(Common.AppDatabaseName, False, "", "QuickReportsTests")
            Data.ExecuteQuery("DELETE FROM SiteSummaryTable", cn, "")
        End Using
        Click(main, "RefreshButton")
        Dim grid As DataGridView = ReportGrid(main)
        Assert.Contains("http://localhost/hr", ColumnValues(grid, "Web URL"))
        Assert.Equal("Number of rows: " & grid.Rows.Count, StatusText(main))
    End Sub

    <Fact>
    Public Sub PermissionErrorsAreAlertedAndListed()
        ' bob reads the projects site and contributes to the portal, without the rights the
        ' collection needs there (the farm's own user lacks them on the projects site only).
        Environment.SetEnvironmentVariable("SPFR_CURRENT_USER", "CONTOSO\bob")
        Try
            Dim alerted As String() = Nothing
            Dim main As Form = OpenReport("Site Collection Summary", "optAllWebApplications", "",
                Sub(alert)
                    WhenShown(Of ErrorReportForm)(Sub(errors) alerted = ErrorUrls(errors))
                    CType(Member(alert, "ViewButton"), Button).PerformClick()
                End Sub)
            Assert.Contains("http://localhost/sites/projects", alerted)
            Assert.Contains("http://localhost", alerted)
            Assert.True(CType(Member(main, "ErrorButton"), ToolStripItem).Visible)

            Dim listed As String() = Nothing
            WhenShown(Of ErrorReportForm)(Sub(errors) listed = ErrorUrls(errors))
            Click(main, "ErrorButton")
            Assert.Equal(alerted, listed)
        Finally
            Environment.SetEnvironmentVariable("SPFR_CURRENT_USER", Nothing)
        End Try
    End Sub

    ''' <summary>The Web URL column of the error report, which is then closed.</summary>
    Private Shared Function ErrorUrls(ByVal errors As ErrorReportForm) As String()
        Dim urls As String() = ColumnValues(CType(Member(errors, "ErrorReportsGrid"), DataGridView), "Web URL")
        CType(Member(errors, "CloseButton"), Button).PerformClick()
        Return urls
    End Function

    ' ---- helpers ----

    ''' <summary>The program's main window, the default instance that the report windows reach.</summary>
    Private Shared Function MainWindow() As Form
        Dim myProject As Type = GetType(AboutDialogs.HelpAbout).Assembly.GetType("AboutDialogs.My.MyProject")
        Dim forms As Object = myProject.GetProperty("Forms", BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(Nothing)
        Dim main As Form = CType(forms.GetType().GetProperty("MainForm2", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(forms), Form)
        If Not main.IsHandleCreated Then
            main.WindowState = FormWindowState.Normal
            Dim unused As IntPtr = main.Handle
        End If
        Return main
    End Function

    Private Shared Function Member(ByVal target As Object, ByVal name As String) As Object
        Dim t As Type = target.GetType()
        While t IsNot Nothing
            Dim f As FieldInfo = t.GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.DeclaredOnly)
            If f IsNot Nothing Then Return f.GetValue(target)
            Dim p As PropertyInfo = t.GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.DeclaredOnly)
            If p IsNot Nothing Then Return p.GetValue(target)
            t = t.BaseType
        End While
        Throw New MissingMemberException(target.GetType().Name, name)
    End Function

    ''' <summary>
    ''' Chooses a report in the Quick Reports wizard (scope option and URL) and lets the main window
    ''' open it as it does after the wizard.
    ''' </summary>
    Private Shared Function OpenReport(ByVal reportName As String, ByVal scopeOption As String, ByVal url As String, Optional ByVal alert As Action(Of ErrorMessageForm) = Nothing, Optional ByVal period As Action(Of ReportPageBase) = Nothing) As Form
        Dim main As Form = MainWindow()
        WhenShown(Of ReportWizardForm)(Sub(wizard) ChooseReport(wizard, reportName, scopeOption, url, period))
        ' The error alert that shows when the collection met permission errors.
        Dim alertTimer As Timer = WhenShown(Of ErrorMessageForm)(If(alert, Sub(f) f.Close()))
        If Not main.Visible Then
            ' The first start of the window shows the About dialog of the evaluation copy (closed
            ' here as a user closes it), then opens the wizard by itself.
            WhenShown(Of Form)(Sub(about) about.Close(), "LicenseDialog")
            main.Show()
        Else
            Click(main, "QuickReportsButton")
        End If
        RaiseAnswerError()
        WaitFor(Function() main.ActiveMdiChild IsNot Nothing AndAlso main.ActiveMdiChild.Visible AndAlso ReportGrid(main).RowCount > 0)
        alertTimer.Dispose()
        Return main
    End Function

    Private Shared Sub ChooseReport(ByVal wizard As ReportWizardForm, ByVal reportName As String, ByVal scopeOption As String, ByVal url As String, Optional ByVal period As Action(Of ReportPageBase) = Nothing)
        Dim tree As TreeView = Find(Of TreeView)(wizard.ReportPage, "Tvw_Reports")
        tree.SelectedNode = FindNode(tree.Nodes, reportName)
        wizard.ReportPage.MoveTo(MoveDirection.Forward)
        Dim scopePage As ReportPageBase = wizard.ReportPage.GetCurrentPage()
        Find(Of RadioButton)(scopePage, scopeOption).Checked = True
        For Each box As String In New String() {"cmbSiteURL", "cmbListURL", "cmbVirtualServer"}
            If url <> "" AndAlso scopePage.Controls.Find(box, True).Length > 0 Then Find(Of ComboBox)(scopePage, box).Text = url
        Next
        If scopePage.Controls.Find("cmbListTypes", True).Length > 0 Then Find(Of ComboBox)(scopePage, "cmbListTypes").Text = "All"
        If period IsNot Nothing Then period(scopePage)
        Find(Of Button)(wizard, "Finish_Button").PerformClick()
    End Sub

    ''' <summary>Sets one condition in the Quick Filter dialog and applies it to the open report.</summary>
    Private Shared Sub QuickFilter(ByVal main As Form, ByVal field As String, ByVal operation As String, ByVal value As String)
        WhenShown(Of Form)(
            Sub(filter)
                Find(Of ComboBox)(filter, "cmbFieldName").Text = field
                Find(Of ComboBox)(filter, "cmbOperator").Text = operation
                Find(Of TextBox)(filter, "txtFilter").Text = value
                Find(Of Button)(filter, "cmdOK").PerformClick()
            End Sub, "QuickFilterForm")
        Click(main, "FilterButton")
    End Sub

    Private Shared Sub Click(ByVal main As Form, ByVal button As String)
        CType(Member(main, button), ToolStripItem).PerformClick()
        System.Windows.Forms.Application.DoEvents()
        RaiseAnswerError()
    End Sub

    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim until As Date = Now.AddSeconds(60)
        Do
            System.Windows.Forms.Application.DoEvents()
            Try
                If condition() Then Return
            Catch ex As Exception
            End Try
            Threading.Thread.Sleep(50)
        Loop While Now < until
    End Sub

    Private Shared Function ReportGrid(ByVal main As Form) As DataGridView
        Dim child As Form = main.ActiveMdiChild
        For Each name As String In New String() {"ServerGrid", "SiteGrid", "ListGrid"}
            Dim f As FieldInfo = child.GetType().GetField("_" & name, BindingFlags.Instance Or BindingFlags.NonPublic)
            If f IsNot Nothing Then Return CType(Member(child, name), DataGridView)
        Next
        Throw New InvalidOperationException("no report grid")
    End Function

    Private Shared Function ColumnValues(ByVal grid As DataGridView, ByVal column As String) As String()
        Return grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) Convert.ToString(r.Cells(column).Value)).ToArray()
    End Function

    Private Shared Function StatusText(ByVal main As Form) As String
        Return CType(Member(main, "LblQuickReportsRowCount"), ToolStripStatusLabel).Text
    End Function
End Class
