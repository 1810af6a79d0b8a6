''' <summary>
''' The task runner (Display): SharePointFarmReporterTaskRunner.exe "&lt;task&gt;" 1 runs a task saved
''' in the files the task wizard (ReportSelection DatabaseManager) writes, against the SQL Server and SMTP
''' stand-ins that ReportServicesFixture starts and a copy of the sample farm (SPFR_FARM_FILE).
''' </summary>
Public Class TaskRunnerTests
    Implements IClassFixture(Of ReportServicesFixture)

    ''' <summary>
    ''' The format text used for export, publish and e-mail attachment alike; the test then looks
    ''' for the runner's output files with the pattern *.CSV.
    ''' </summary>
    Private Const CsvFormat As String = "CSV (Comma Delimited) (*.csv)"
    Private ReadOnly servers As ReportServicesFixture
    ''' <summary>
    ''' CodeBase is a URI, so LocalPath turns it into a file path; the runner executable and
    ''' SampleFarm.xml are both taken from this folder.
    ''' </summary>
    Private ReadOnly bin As String = Path.GetDirectoryName(New Uri(GetType(TaskRunnerTests).Assembly.CodeBase).LocalPath)
    Private ReadOnly work As String
    ''' <summary>
    ''' "N" formats the GUID as 32 hex digits without hyphens, so the name is "Runner" plus 8 hex
    ''' digits; each test gets its own work folder, history folder and e-mail subject, because xUnit
    ''' builds a new instance per test.
    ''' </summary>
    Private ReadOnly taskName As String = "Runner" & Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly settingsFolder As String

    Public Sub New(ByVal fixture As ReportServicesFixture)
        servers = fixture
        work = Path.Combine(fixture.WorkFolder, taskName)
        Directory.CreateDirectory(Path.Combine(work, "farm"))
        File.Copy(Path.Combine(bin, "SampleFarm.xml"), Path.Combine(work, "farm", "SampleFarm.xml"))
        ' Without a configuration file the runner's data folder is the product folder in the public
        ' documents folder, which the Windows stand-in takes from SPFR_COMMON_DOCUMENTS.
        Common.CommonAppDataPath = Path.Combine(work, "docs", "SharePoint Farm Reporter")
        settingsFolder = Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings"
        Directory.CreateDirectory(settingsFolder)
        SaveTask()
    End Sub

    ''' <summary>
    ''' The server settings and a task of two reports with export, publish and e-mail set, in the
    ''' columns and files that the task wizard writes.
    ''' </summary>
    Private Sub SaveTask(Optional ByVal publishUrl As String = "http://localhost/Shared Documents")
        Dim publishFormat As String = CsvFormat, publishOption As String = "Overwrite"
        ' The server settings are written twice: once with an empty file name and once into the
        ' task's -RUNNOW.xml file. The Assert fails the test if either write returns False.
        For Each settingsFile As String In New String() {"", settingsFolder & "\SharePoint Farm Reporter-" & taskName & "-RUNNOW.xml"}
            ' Putting publishUrl in parentheses passes it by value, so the call cannot change it
            ' even if that parameter is ByRef.
            Assert.True(Common.WriteServerSettingsintoXML(settingsFile, Nothing, 1, ReportServicesFixture.SqlServer, "SQL Authentication", servers.SqlUser, servers.SqlPassword, "", "", "", "", "", "", 2, Nothing, False, "127.0.0.1", "spfr@localhost", (publishUrl), publishFormat, publishOption))
        Next
        Dim reports As New DataTable("ReportSettings"), delivery As New DataTable("ReportExportSettings")
        ' Both tables go into one DataSet so that WriteXml uses the DataSet's name as the root
        ' element rather than DocumentElement.
        Call New DataSet().Tables.AddRange({reports, delivery})
        ' The columns come from the same routines the application uses, so the saved XML has
        ' exactly the columns the runner reads.
        DataTableOperations.GetTaskReportSettingsFields(reports)
        DataTableOperations.GetTaskReportExportSettingsFields(delivery)
        ' There are two reports, each adding one settings row and one delivery row, which is why
        ' the tests expect two exported files, two e-mails and two history rows.
        For Each report As String() In {New String() {"Site Summary", "Connected site and its sub-sites", "Not Applicable"}, New String() {"List Summary", "All lists in the connected site", "All"}}
            ' The values fill the columns by position, so their number and order must match the
            ' column list GetTaskReportSettingsFields builds.
            reports.Rows.Add(taskName, report(0), "http://localhost", report(1), report(2), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "0", "Yes")
            Dim row As DataRow = delivery.NewRow()
            row("Task Name") = taskName : row("Report Name") = report(0) : row("Delivery Options") = "Export,Publish" : row("IsDeliverReport") = "Yes"
            row("Export Path") = Path.Combine(work, "export") : row("Export Format") = CsvFormat
            row("Publish Path") = publishUrl : row("Publish Format") = CsvFormat : row("Publish Option") = publishOption
            ' The mask starts with the report name, which is what the assertions rely on when they
            ' pick files with StartsWith.
            row("File Options") = "Multiple Files" : row("File Name Mask") = "<ReportName> <DateandTimeStamp>"
            row("Header Name Masks") = "Report Name: <Report Name>" & vbNewLine & "URL: <URL>" & vbNewLine & "Number of records: <Number of records>"
            row("Email Outbound Address") = "admin@localhost" : row("Email Subject") = "Report of " & taskName : row("Email Body Text") = "Attached."
            row("Email Attachment Format") = CsvFormat : row("Zip Status") = "0"
            delivery.Rows.Add(row)
        Next
        ' Both files are overwritten on each call, so calling SaveTask again with another publish
        ' URL replaces the task the constructor saved.
        reports.WriteXml(settingsFolder & "\ReportSettings.xml")
        delivery.WriteXml(settingsFolder & "\ReportExportSettings.xml")
    End Sub

    Private Function RunTask() As Integer
        ' The runner is started under mono with the quoted executable path, the quoted task name
        ' and the argument 1.
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(bin, "SharePointFarmReporterTaskRunner.exe") & """ """ & taskName & """ 1") With {.UseShellExecute = False, .WorkingDirectory = bin}
        ' The runner process gets this test's copy of the farm and a documents folder whose
        ' product subfolder is the same folder as settingsFolder's parent.
        start.EnvironmentVariables("SPFR_FARM_FILE") = Path.Combine(work, "farm", "SampleFarm.xml")
        start.EnvironmentVariables("SPFR_COMMON_DOCUMENTS") = Path.Combine(work, "docs")
        Using runner As Process = Process.Start(start)
            ' The wait is 180000 ms, three minutes; a hung runner fails the assertion, and
            ' ExitCode is only read after the process has ended.
            Assert.True(runner.WaitForExit(180000), "the task runner did not end")
            Return runner.ExitCode
        End Using
    End Function

    Private Function Files(ByVal folder As String, ByVal pattern As String) As String()
        ' A missing folder gives an empty array instead of an exception, so Assert.Empty passes
        ' when the runner wrote nothing.
        If Not Directory.Exists(folder) Then Return New String() {}
        Return Directory.GetFiles(folder, pattern, SearchOption.AllDirectories)
    End Function

    Private Function ReadHistory() As DataTable
        Dim saved As New DataSet, history As New DataTable("TaskHistory")
        saved.Tables.Add(history)
        DataTableOperations.GetTasksHistoryFields(history)
        ' The columns are defined before ReadXml so the rows load into the known schema. The
        ' search is recursive under the task's history folder, and Single fails unless exactly one
        ' TaskHistory.xml exists.
        saved.ReadXml(Files(settingsFolder & "\TaskHistory\" & taskName, "TaskHistory.xml").Single())
        Return history
    End Function

    <Fact>
    Public Sub TaskIsExportedPublishedMailedAndRecorded()
        Assert.Equal(0, RunTask())

        Dim exported As String() = Files(Path.Combine(work, "export", taskName), "*.CSV")
        Assert.Equal(2, exported.Length)
        Assert.Contains("http://localhost/hr", File.ReadAllText(exported.Single(Function(f) Path.GetFileName(f).StartsWith("Site Summary"))))
        Assert.Contains("""Shared Documents""", File.ReadAllText(exported.Single(Function(f) Path.GetFileName(f).StartsWith("List Summary"))))
        ' The farm stand-in keeps a published file beside the farm file.
        Assert.Equal(exported.Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f), Files(Path.Combine(work, "farm"), "*.CSV").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        ' Splitting the SMTP log on the subject text gives one more part than there are matches,
        ' so 3 means both reports' mails arrived. The loop polls up to 50 times at 200 ms, about
        ' 10 seconds, before the final assertion.
        For wait As Integer = 1 To 50
            If servers.ReadSmtpLog().Split(New String() {"Subject: Report of " & taskName}, StringSplitOptions.None).Length = 3 Then Exit For
            Threading.Thread.Sleep(200)
        Next
        Assert.Equal(3, servers.ReadSmtpLog().Split(New String() {"Subject: Report of " & taskName}, StringSplitOptions.None).Length)

        Dim history As DataTable = ReadHistory()
        ' History rows are expected in the same order as the reports were saved.
        Assert.Equal(New String() {"Site Summary", "List Summary"}, history.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Report Name"))))
        Assert.All(history.Rows.Cast(Of DataRow), Sub(r) Assert.Equal("Completed Successfully.", r("Report Status")))
        Assert.All(history.Rows.Cast(Of DataRow), Sub(r) Assert.Equal("Completed Successfully.", r("Task Status")))
    End Sub

    ''' <summary>
    ''' A report that is exported but cannot be published (a library the farm lacks) is recorded
    ''' with the publish failure, not as completed, and the task as incomplete.
    ''' </summary>
    <Fact>
    Public Sub PublishFailureIsRecordedDespiteExport()
        SaveTask("http://localhost/No Such Library")
        ' Even with the publish failure, the runner is expected to exit with 0 and still export
        ' both files.
        Assert.Equal(0, RunTask())
        Assert.Equal(2, Files(Path.Combine(work, "export", taskName), "*.CSV").Length)
        Dim history As DataTable = ReadHistory()
        Dim statuses As List(Of String) = history.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Report Status"))).ToList()
        Assert.Equal(2, statuses.Count)
        Assert.All(statuses, Sub(status) Assert.Contains("Unable to publish", status))
        Assert.All(history.Rows.Cast(Of DataRow), Sub(r) Assert.Equal("Incomplete.", r("Task Status")))
    End Sub

    <Fact>
    Public Sub ExpiredEvaluationRunsNoTask()
        ' This is the license manager's first-run file under the common application data folder,
        ' which is outside the test's work folder, so it is changed and then restored.
        Dim firstRun As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera\SharePoint Farm Reporter", LicenseComponents.LicenseManager.FirstRunFileName)
        Dim recorded As String = If(File.Exists(firstRun), File.ReadAllText(firstRun), Nothing)
        Directory.CreateDirectory(Path.GetDirectoryName(firstRun))
        ' The first run is written as 40 days before today in yyyy-MM-dd form, which this test
        ' expects to count as an expired evaluation.
        File.WriteAllText(firstRun, Date.Today.AddDays(-40).ToString("yyyy-MM-dd"))
        Try
            RunTask()
        Finally
            ' The Finally block puts back the earlier content, or deletes the file if it did not
            ' exist, so other tests see the license state they started with even if RunTask
            ' throws.
            If recorded Is Nothing Then File.Delete(firstRun) Else File.WriteAllText(firstRun, recorded)
        End Try
        ' The exit code is ignored; the test only checks that no export files and no history were
        ' written.
        Assert.Empty(Files(Path.Combine(work, "export"), "*"))
        Assert.Empty(Files(settingsFolder & "\TaskHistory", "*"))
    End Sub
End Class
