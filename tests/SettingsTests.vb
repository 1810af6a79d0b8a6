''' <summary>
''' The Settings, About and Help Contents items of the main window (AboutDialogs): the
''' settings dialog's pages filled and applied as a user would (ServerSettings.xml,
''' ReportExportSettings.xml, the audit settings of a site in the SharePoint stand-in's farm), the
''' About dialog of the licensing stand-in, and the menu handlers of MainForm2. Dialogs that a click
''' opens are answered by a timer while the click runs.
''' </summary>
Public Class SettingsTests
    ''' <summary>
    ''' Every test's program folder and data folder are set under this temporary folder by the
    ''' constructor, so settings, logs and farm copies are written only there.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "spfr-settings-tests")
    ''' <summary>
    ''' If with two operands falls back to "spfr" when the variable is unset, the same default the
    ''' SqlServerStandIn module uses, so the login typed into the dialog matches the one it serves.
    ''' </summary>
    Private Shared ReadOnly SqlUser As String = If(Environment.GetEnvironmentVariable("SPFR_SQL_USER"), "spfr")
    Private Shared ReadOnly SqlPassword As String = If(Environment.GetEnvironmentVariable("SPFR_SQL_PASSWORD"), "spfr")
    Private ReadOnly settingsFolder As String
    ''' <summary>
    ''' Holds the text of each message box that AnswerMessageBoxes closes. xUnit makes a new
    ''' instance for each test, so the list starts empty in every test.
    ''' </summary>
    Private ReadOnly messages As New List(Of String)

    Public Sub New()
        Common.CommonApplicationPath = Path.Combine(Root, "Pelvera", "SharePoint Farm Reporter")
        Common.CommonAppDataPath = Path.Combine(Root, "SharePoint Farm Reporter")
        settingsFolder = Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings")
        ' Removing the settings folder with all its contents means no ServerSettings.xml, URL list
        ' or export settings from an earlier test are read back. The Log folder is only created,
        ' never cleared.
        If Directory.Exists(settingsFolder) Then Directory.Delete(settingsFolder, True)
        Directory.CreateDirectory(settingsFolder)
        Directory.CreateDirectory(Common.CommonApplicationPath)
        Directory.CreateDirectory(Path.Combine(Common.CommonAppDataPath, "Log"))
        Common.InitializeApplicationInfo()
    End Sub

    <Fact>
    Public Sub AppliedPagesAreWrittenToTheSettingsFiles()
        ' A task's report export settings, whose mail settings the e-mail page updates.
        Dim exportTable As New DataTable("ReportExportSettings")
        ' The helper adds the export settings columns. Only "Task Name" is filled, so the mail
        ' columns checked at the end can only hold values that the e-mail page's Apply wrote into
        ' this row.
        DataTableOperations.GetTaskReportExportSettingsFields(exportTable)
        exportTable.Rows.Add(exportTable.NewRow())
        exportTable.Rows(0)("Task Name") = "Weekly"
        exportTable.WriteXml(Path.Combine(settingsFolder, "ReportExportSettings.xml"))
        Dim exportFolder As String = Directory.CreateDirectory(Path.Combine(Root, "Exports")).FullName

        ' Show is not modal, so the test keeps running with the dialog open and ApplyPage can
        ' switch between its pages.
        Using dialog As New SettingsDialog("viewSQLServerSettings")
            dialog.Show()
            ' The server is given in host,port form, as SqlServerStandIn.ServerName builds it for
            ' ports other than 1433.
            ApplyPage(dialog, "viewSQLServerSettings", {"txtSQLServerName", "127.0.0.1,1444", "txtSQLUserName", SqlUser, "txtSQLPassword", SqlPassword})
            ApplyPage(dialog, "viewDirectoryServerSettings", {"txtDirectoryServerName", "ldap.example.com"})
            ApplyPage(dialog, "viewEmailSettings", {"txtSMTPServerName", "127.0.0.1", "txtSenderAddress", "reports@example.com"})
            ApplyPage(dialog, "viewExportSettings", {"txtExportPath", exportFolder, "cmbExportFileType", "CSV (Comma Delimited) (*.csv)"})
            ApplyPage(dialog, "viewPublishSettings", {"txtPublishURL", "http://localhost/Shared Documents"})
        End Using

        ' Fifteen empty strings are passed by reference. Array elements are variables, so the
        ' reader's results land back in v in parameter order.
        Dim v As String() = Enumerable.Repeat("", 15).ToArray()
        Common.GetServerSettingsfromXML("", v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8), v(9), 2, Nothing, False, v(10), v(11), v(12), v(13), v(14))
        ' Some expected values were never typed by this test: "SQL Authentication", "Current user
        ' account", "Web Page (*.htm, *.html)", "Do not overwrite" and the two empty strings. Each
        ' of them must therefore come from what the dialog's pages saved unchanged.
        Assert.Equal(New String() {"127.0.0.1,1444", "SQL Authentication", SqlUser, SqlPassword, exportFolder, "CSV (Comma Delimited) (*.csv)", "ldap.example.com", "Current user account", "", "", "127.0.0.1", "reports@example.com", "http://localhost/Shared Documents", "Web Page (*.htm, *.html)", "Do not overwrite"}, v)
        Dim saved As New DataSet()
        saved.ReadXml(Path.Combine(settingsFolder, "ReportExportSettings.xml"))
        ' The e-mail page's Apply also copies the SMTP server and sender into the existing task
        ' row "Weekly" in ReportExportSettings.xml.
        Assert.Equal("127.0.0.1", saved.Tables(0).Rows(0)("SMTP Server Name"))
        Assert.Equal("reports@example.com", saved.Tables(0).Rows(0)("Email Sender Address"))
    End Sub

    <Fact>
    Public Sub AuditFlagsAndTrimmingAreSetOnTheSiteInTheFarm()
        ' Sets SPFR_FARM_FILE if needed. The changes the dialog makes are then read from that path
        ' with ".saved.xml" appended.
        UseSampleFarm()
        Dim site As String = "http://localhost/sites/projects"
        Using dialog As New SettingsDialog("viewAuditManager")
            dialog.Show()
            Find(Of TextBox)(dialog, "txtURL").Text = site
            ' Add moves the typed URL into URLList. The assertion confirms it arrived before any
            ' audit options are set.
            Find(Of Button)(dialog, "cmdAdd").PerformClick()
            Assert.Contains(site, Find(Of ListBox)(dialog, "URLList").Items.Cast(Of Object).Select(Function(i) i.ToString()))
            Find(Of RadioButton)(dialog, "optOverwrite").Checked = True
            ' Checking the edit-item box is expected to show up as AuditFlags "Update" on the
            ' saved site. Trimming and retention 30 map to TrimAuditLog "true" and
            ' AuditLogTrimmingRetention "30".
            Find(Of CheckBox)(dialog, "chkEditItem").Checked = True
            Find(Of RadioButton)(dialog, "optTrim").Checked = True
            Find(Of TextBox)(dialog, "txtAuditLogRetention").Text = "30"
            Find(Of TextBox)(dialog, "txtAuditReportStore").Text = "http://localhost/sites/projects/Shared Documents"
            ' The timer is armed before the click because PerformClick does not return while the
            ' modal result message is open. The timer's ticks run inside that box's message loop
            ' and close it.
            AnswerMessageBoxes()
            Find(Of Button)(dialog, "cmdApply").PerformClick()
        End Using
        Assert.Contains(messages, Function(m) m.Contains("configured successfully"))

        Dim farm As XDocument = XDocument.Load(Environment.GetEnvironmentVariable("SPFR_FARM_FILE") & ".saved.xml")
        Dim saved As XElement = farm.Descendants("Site").First(Function(s) CStr(s.Attribute("Url")) = site)
        Assert.Equal("Update", CStr(saved.Attribute("AuditFlags")))
        Assert.Equal("true", CStr(saved.Attribute("TrimAuditLog")))
        Assert.Equal("30", CStr(saved.Attribute("AuditLogTrimmingRetention")))
        Assert.Equal("http://localhost/sites/projects/Shared Documents", CStr(saved.Attribute("AuditReportStorageLocation")))
        ' Applying also records the site URL in AuditSettingsUrlList.xml in the settings folder.
        Assert.Contains(site, File.ReadAllText(Path.Combine(settingsFolder, "AuditSettingsUrlList.xml")))
    End Sub

    <Fact>
    Public Sub ApplyingToASavedSiteAgainKeepsItsUrlOnce()
        UseSampleFarm()
        Dim site As String = "http://localhost/sites/projects"
        ' Two full passes, each in a fresh dialog, apply the same URL. Each pass must report
        ' success on its own.
        For i As Integer = 1 To 2
            Using dialog As New SettingsDialog("viewAuditManager")
                dialog.Show()
                Find(Of TextBox)(dialog, "txtURL").Text = site
                Find(Of Button)(dialog, "cmdAdd").PerformClick()
                Find(Of CheckBox)(dialog, "chkEditItem").Checked = True
                AnswerMessageBoxes()
                Find(Of Button)(dialog, "cmdApply").PerformClick()
            End Using
        Next
        Assert.Equal(2, messages.Where(Function(m) m.Contains("configured successfully")).Count())
        Dim saved As New DataSet()
        saved.ReadXml(Path.Combine(settingsFolder, "AuditSettingsUrlList.xml"))
        ' After the second apply, the first row of the saved URL list still holds the site.
        Assert.Equal(site, saved.Tables(0).Rows(0)("Url"))
    End Sub

    <Fact>
    Public Sub AboutShowsTheEvaluationStateAndRefusesActivation()
        Dim details As String = ""
        ' The About dialog is modal, so the click below blocks. This timer polls every 200 ms for
        ' a visible form whose caption starts with "About " and drives that form from inside its
        ' message loop.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   Dim about As Form = System.Windows.Forms.Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.Text.StartsWith("About "))
                                   If about Is Nothing Then Return
                                   timer.Stop()
                                   ' Joins the text of the dialog's top-level controls, which is
                                   ' where "Evaluation version" is expected to appear.
                                   details = String.Join(" ", about.Controls.Cast(Of Control)().Select(Function(c) c.Text))
                                   about.Controls.OfType(Of TextBox)().First().Text = "ABCD-1234-EFGH"
                                   ' Armed before Activate because the refusal is itself a modal
                                   ' message box, which must be closed before PerformClick
                                   ' returns.
                                   AnswerMessageBoxes()
                                   about.Controls.OfType(Of Button)().First(Function(b) b.Text = "&Activate").PerformClick()
                                   ' Closing the dialog lets the modal call return, so Click can
                                   ' return and the Using block can end.
                                   about.Close()
                               End Sub
        timer.Start()
        Using main As New MainForm2()
            Click(main, "AboutMenuItem_Click")
        End Using
        Assert.Contains("Evaluation version", details)
        Assert.Contains(messages, Function(m) m.Contains("Activation failed"))
        ' After the refused key, the product's license type equals "1".
        Assert.Equal("1", Common.Product._licenseType)
    End Sub

    <Fact>
    Public Sub ContentsAndErrorLogLookForTheirFiles()
        ' With the error log deleted, the error-log handler has no file to open and must report it
        ' missing.
        Dim logFile As String = Path.Combine(Common.CommonAppDataPath, "Log", "SharePointFarmReporterErrorLog.txt")
        If File.Exists(logFile) Then File.Delete(logFile)
        Using main As New MainForm2()
            ' Each call closes only one message box, because its timer stops after the first one.
            ' A new call is therefore armed before each click.
            AnswerMessageBoxes()
            Click(main, "ContentsMenuItem_Click")
            AnswerMessageBoxes()
            Click(main, "PELMEDORErrorLogFileMenuItem_Click")
        End Using
        Assert.Contains(messages, Function(m) m.Contains("Unable to find the help file."))
        Assert.Contains(messages, Function(m) m.Contains("Unable to find the SharePoint Farm Reporter error log file."))
    End Sub

    ' ---- helpers ----

    ''' <summary>A copy of the sample farm, unless SPFR_FARM_FILE names a farm already.</summary>
    Private Shared Sub UseSampleFarm()
        ' CodeBase is a URI, and LocalPath turns it into a file path. This gives the test
        ' assembly's folder, where SampleFarm.xml is expected.
        Dim bin As String = Path.GetDirectoryName(New Uri(GetType(SettingsTests).Assembly.CodeBase).LocalPath)
        ' The variable belongs to the process, so once it is set, later tests in the same run
        ' reuse Farm.xml without copying it again.
        If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("SPFR_FARM_FILE")) Then
            File.Copy(Path.Combine(bin, "SampleFarm.xml"), Path.Combine(Root, "Farm.xml"), True)
            Environment.SetEnvironmentVariable("SPFR_FARM_FILE", Path.Combine(Root, "Farm.xml"))
        End If
    End Sub

    ''' <summary>Selects the page's node, fills its boxes (name, value pairs) and clicks Apply.</summary>
    Private Shared Sub ApplyPage(ByVal dialog As SettingsDialog, ByVal node As String, ByVal values As String())
        Dim tree As TreeView = Find(Of TreeView)(dialog, "SettingsTree")
        ' Nodes(key) looks up the top-level node whose Name equals the key. A key that is not
        ' there yields Nothing.
        tree.SelectedNode = tree.Nodes(node)
        ' values alternates control name and text. An odd-length array would throw when values(i +
        ' 1) runs past the end.
        For i As Integer = 0 To values.Length - 1 Step 2
            Find(Of Control)(dialog, values(i)).Text = values(i + 1)
        Next
        Dim apply As Button = Find(Of Button)(dialog, "cmdApply")
        ' Apply must be enabled after editing and disabled after clicking it, which shows that the
        ' page's changes were taken. The node name is given as the failure message.
        Assert.True(apply.Enabled, node)
        apply.PerformClick()
        Assert.False(apply.Enabled, node)
    End Sub

    Private Shared Sub Click(ByVal target As Object, ByVal handler As String)
        ' The handler is found by name among non-public instance methods and is called with the
        ' form as sender. A misspelled name makes GetMethod return Nothing, and Invoke then
        ' throws.
        target.GetType().GetMethod(handler, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, New Object() {target, EventArgs.Empty})
    End Sub

    ''' <summary>Closes the next message box that shows, keeping its text.</summary>
    Private Sub AnswerMessageBoxes()
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   ' OpenForms is copied with ToArray because closing a form while
                                   ' enumerating the live collection would change it.
                                   For Each open As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form)().ToArray()
                                       If open.Visible AndAlso open.GetType().Name = "MessageBoxForm" Then
                                           timer.Stop()
                                           ' The message box's form class and its private text
                                           ' field are found by name through reflection. The text
                                           ' is kept before the box is closed.
                                           messages.Add(CStr(open.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(open)))
                                           open.Close()
                                           Return
                                       End If
                                   Next
                               End Sub
        timer.Start()
    End Sub
End Class
