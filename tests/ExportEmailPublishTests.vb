''' <summary>
''' Export, e-mail and publish of the open report from the main window (AboutDialogs): MainForm2's Export and
''' E-mail handlers and the Publish dialog (PublishReportForm), with the settings in
''' ServerSettings.xml, the SQL Server stand-in, the SMTP debugging server of ReportServicesFixture
''' and the SharePoint stand-in's farm (a copy, so that the published file is saved beside it).
''' </summary>
Public Class ExportEmailPublishTests
    Implements IClassFixture(Of ReportServicesFixture), IDisposable

    Private Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "spfr-exportemailpublish-tests")
    Private ReadOnly fx As ReportServicesFixture
    Private ReadOnly exportFolder As String = Path.Combine(Root, "Exports")
    Private Shared ReadOnly Farm As String = Path.Combine(Root, "Farm.xml")
    Private Shared ReadOnly Rows As String() = {"http://localhost/hr", "http://localhost/it", "http://localhost/sales"}

    Public Sub New(ByVal fixture As ReportServicesFixture)
        fx = fixture
        Dim bin As String = Path.GetDirectoryName(New Uri(GetType(ExportEmailPublishTests).Assembly.CodeBase).LocalPath)
        Directory.CreateDirectory(Root)
        If Not File.Exists(Farm) Then File.Copy(Path.Combine(bin, "SampleFarm.xml"), Farm)
        Common.CommonApplicationPath = Path.Combine(Root, "Pelvera", "SharePoint Farm Reporter")
        Common.CommonAppDataPath = Path.Combine(Root, "SharePoint Farm Reporter")
        Directory.CreateDirectory(Common.CommonApplicationPath)
        Directory.CreateDirectory(Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings"))
        Directory.CreateDirectory(Path.Combine(Common.CommonAppDataPath, "log"))
        Common.TaskTableName = ""
        Common.InitializeApplicationInfo()
        WriteSettings("CSV (Comma Delimited) (*.csv)")
        Call New DataTableOperations().CheckAndCreateDatabaseAndCommonTables(Common.AppDatabaseName)
        Using cn As New SqlConnection("Data Source=" & ReportServicesFixture.SqlServer & ";Initial Catalog=" & Common.AppDatabaseName & ";User ID=" & fx.SqlUser & ";Password=" & fx.SqlPassword)
            cn.Open()
            For Each statement As String In New String() {"DROP TABLE ExportedSiteReport", "CREATE TABLE ExportedSiteReport ([Web URL] nvarchar(200), [Title] nvarchar(100))",
                                                          "INSERT INTO ExportedSiteReport VALUES ('" & Rows(0) & "', 'Human Resources'), ('" & Rows(1) & "', 'IT'), ('" & Rows(2) & "', 'Sales')"}
                Try
                    Call New SqlCommand(statement, cn).ExecuteNonQuery()
                Catch ex As SqlException When statement.StartsWith("DROP")
                End Try
            Next
        End Using
        ' The open report: what a report window leaves for the main window's toolbar.
        Directory.CreateDirectory(exportFolder)
        Common.GReportCategory = "Site"
        Common.GReportName = "Site Summary"
        Common.GReportScope = "All Sites"
        Common.GReportURL = "http://localhost"
        GridFunctions.GetField("_currentQuery").SetValue(Nothing, "SELECT [Web URL], [Title] FROM ExportedSiteReport")
    End Sub

    Private Shared ReadOnly Property GridFunctions As Type
        Get
            Return GetType(AboutDialogs.HelpAbout).Assembly.GetType("AboutDialogs.GridDisplayFunctions2")
        End Get
    End Property

    Private Sub WriteSettings(ByVal exportFormat As String)
        File.Delete(Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings", "ServerSettings.xml"))
        Assert.True(Common.WriteServerSettingsintoXML("", Nothing, 1, ReportServicesFixture.SqlServer, "SQL Authentication", fx.SqlUser, fx.SqlPassword, exportFolder, exportFormat, "127.0.0.1", "", "", "", 2, Nothing, False, "127.0.0.1", "reporter@example.com", "http://localhost/hr/Policies", "CSV (Comma Delimited) (*.csv)", "Overwrite"))
    End Sub

    Private Shared Function Field(Of T)(ByVal target As Object, ByVal name As String) As T
        Return CType(target.GetType().GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(target), T)
    End Function

    Private Shared Sub Click(ByVal target As Object, ByVal handler As String)
        target.GetType().GetMethod(handler, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, New Object() {target, EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Answers the dialogs that show while a click runs: the mail dialog is filled and sent, message
    ''' boxes are confirmed (their texts are kept).
    ''' </summary>
    Private Function AnswerDialogs(ByVal recipient As String) As List(Of String)
        Dim messages As New List(Of String)
        timer = New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each open As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form)().ToArray()
                                       If Not open.Visible Then Continue For
                                       If TypeOf open Is Pelvera.DirectoryServices.EmailSettingsDialog Then
                                           Dim toBox = CType(open.GetType().GetField("ToTextBox", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(open), TextBox)
                                           If toBox.Text = "" Then
                                               toBox.Text = recipient
                                               CType(open.GetType().GetField("FormatComboBox", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(open), ComboBox).Text = "CSV"
                                               CType(open, Pelvera.DirectoryServices.EmailSettingsDialog).AcceptButton.PerformClick()
                                           End If
                                       ElseIf open.GetType().Name = "MessageBoxForm" Then
                                           messages.Add(CStr(open.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(open)))
                                           open.Close()
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Return messages
    End Function

    Private timer As System.Windows.Forms.Timer

    Public Sub Dispose() Implements IDisposable.Dispose
        If timer IsNot Nothing Then timer.Dispose()
    End Sub

    ''' <summary>
    ''' Export writes the report's rows into the export folder of the settings, in the format set
    ''' there.
    ''' </summary>
    <Theory>
    <InlineData("CSV (Comma Delimited) (*.csv)", "CSV")>
    <InlineData("Web Page (*.htm, *.html)", "HTML")>
    <InlineData("Microsoft Excel (*.xlsx)", "XLSX")>
    Public Sub ExportWritesReportRowsInSetFormat(ByVal setting As String, ByVal extension As String)
        WriteSettings(setting)
        Dim file As String = Path.Combine(exportFolder, "Site Summary." & extension)
        If IO.File.Exists(file) Then IO.File.Delete(file)
        Using main As New AboutDialogs.MainForm2()
            Click(main, "ExportButton_Click")
        End Using
        Assert.True(IO.File.Exists(file), String.Join(", ", Directory.GetFiles(exportFolder)))
        Dim text As String = ReportServicesTests.ReadExport(file)
        For Each url As String In Rows
            Assert.Contains(url, text)
        Next
        Assert.Contains("Human Resources", text)
    End Sub

    ''' <summary>
    ''' E-mail mails the report as an attachment through the SMTP server of the settings to the
    ''' recipient's address from the directory server, and the main window tells the user it was
    ''' sent.
    ''' </summary>
    <Fact>
    Public Sub EmailSendsReportAsAttachment()
        Dim messages As List(Of String) = AnswerDialogs("Carol Clerk")
        Using main As New AboutDialogs.MainForm2()
            Click(main, "EmailButton_Click")
        End Using
        Dim received As String = ""
        For i = 1 To 50
            received = fx.ReadSmtpLog()
            If Regex.IsMatch(received, "X-RcptTo: carol@example.com[\s\S]*END MESSAGE") Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Dim attachment As Match = Regex.Match(received, "filename=""?Site Summary\.CSV""?\r?\n(?:[^\r\n]+\r?\n)*\r?\n([A-Za-z0-9+/=\r\n]+)")
        Assert.True(attachment.Success, received)
        Dim csv As String = Text.Encoding.UTF8.GetString(Convert.FromBase64String(attachment.Groups(1).Value.Replace(vbCr, "").Replace(vbLf, "")))
        For Each url As String In Rows
            Assert.Contains(url, csv)
        Next
        Assert.Contains(messages, Function(m) m.Contains("Report e-mailed successfully."))
    End Sub

    ''' <summary>
    ''' A scheduled mail without an SMTP server is not sent, and the mailer says it failed.
    ''' </summary>
    <Fact>
    Public Sub ScheduledMailWithoutSmtpServerFails()
        Dim mailer As New Mailer("Pelvera's SharePoint Farm Reporter", "SPFR", "1.0", "Recipients", fx.WorkFolder, Path.Combine(fx.WorkFolder, "mail.log"), False, 10, "", "reporter@example.com")
        Assert.Equal(EMailStaus.Failure, mailer.SendMailInScheduleMode("bob@example.com", "Weekly recipients", "See the report.", "CSV", False, ReportServicesFixture.Query, mGlob.AuthenticationMode.SqlServerAuthentication, ReportServicesFixture.Database, ReportServicesFixture.SqlServer, fx.SqlUser, fx.SqlPassword, "No records"))
        Assert.Equal(EMailStaus.Failure, mailer.SendMailInScheduleModeUsingMDB("bob@example.com", "Weekly recipients", "See the report.", "CSV", False, ReportServicesFixture.Query, Path.Combine(fx.WorkFolder, "Report.mdb")))
    End Sub

    ''' <summary>
    ''' Publish exports the report and adds it to the farm's document library; the saved farm lists
    ''' it and its content holds the report's rows.
    ''' </summary>
    <Fact>
    Public Sub PublishAddsReportToLibrary()
        Dim messages As List(Of String) = AnswerDialogs("")
        ' The farm's writes are saved beside this test's copy of the farm file.
        Dim farmFile As String = Environment.GetEnvironmentVariable("SPFR_FARM_FILE")
        Environment.SetEnvironmentVariable("SPFR_FARM_FILE", Farm)
        File.Delete(Farm & ".saved.xml")
        If Directory.Exists(Farm & ".files") Then Directory.Delete(Farm & ".files", True)
        Try
            Using publish As New AboutDialogs.PublishReportForm()
                publish.Show()
                Assert.Equal("http://localhost/hr/Policies", Field(Of ComboBox)(publish, "PublishToComboBox").Text)
                Field(Of TextBox)(publish, "ExportFileNameTextBox").Text = "SiteSummaryPublished"
                Click(publish, "cmdPublish_Click")
            End Using
        Finally
            Environment.SetEnvironmentVariable("SPFR_FARM_FILE", farmFile)
        End Try
        Assert.Contains("Name=""SiteSummaryPublished.CSV""", File.ReadAllText(Farm & ".saved.xml"))
        Dim content As String = File.ReadAllText(Path.Combine(Farm & ".files", "hr", "Policies", "SiteSummaryPublished.CSV"))
        For Each url As String In Rows
            Assert.Contains(url, content)
        Next
        Assert.Contains(messages, Function(m) m.Contains("Published successfully."))
    End Sub

    ''' <summary>
    ''' The library URL dialog of Publish takes a library URL with a space, as SharePoint names them.
    ''' </summary>
    <Fact>
    Public Sub LibraryUrlDialogAcceptsUrlWithSpace()
        Dim messages As List(Of String) = AnswerDialogs("")
        Dim dialog As New AboutDialogs.SiteUrlDialog(5)
        dialog.Show()
        CType(GetType(AboutDialogs.TextEntryDialog).GetField("EntryBox", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(dialog), TextBox).Text = "http://localhost/Shared Documents"
        dialog.DialogResult = DialogResult.OK
        dialog.Close()
        System.Windows.Forms.Application.DoEvents()
        Assert.Empty(messages)
        Assert.True(dialog.IsDisposed)
        Assert.Equal("http://localhost/Shared Documents", dialog.FolderPath)
    End Sub
End Class
