''' <summary>
''' Starts what the exports and mails need on this machine when it is not running yet: the SQL
''' Server stand-in (bin/SqlServerStandIn.exe), Python's SMTP debugging server on 127.0.0.1:25
''' (its output goes to a file) and slapd (stubs/Directory/setup-slapd.sh); then puts three rows
''' in a table of a test database.
''' </summary>
Public Class ReportServicesFixture
    Implements IDisposable

    Public Shared ReadOnly SqlPort As Integer = SqlServerStandIn.Port
    Public Shared ReadOnly SqlServer As String = SqlServerStandIn.ServerName
    Public Const Database As String = "SPFRReportServicesTest"
    Public Const Query As String = "SELECT Name, Mail FROM Recipients ORDER BY Name"
    Public ReadOnly SqlUser As String = If(Environment.GetEnvironmentVariable("SPFR_SQL_USER"), "spfr")
    Public ReadOnly SqlPassword As String = If(Environment.GetEnvironmentVariable("SPFR_SQL_PASSWORD"), "spfr")
    Public ReadOnly WorkFolder As String = Path.Combine(Path.GetTempPath(), "spfr-reportservices-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly SmtpLog As String
    Private ReadOnly started As New List(Of Process)

    Public Sub New()
        Directory.CreateDirectory(WorkFolder)
        SmtpLog = Path.Combine(WorkFolder, "smtp.txt")
        Dim bin As String = Path.GetDirectoryName(New Uri(GetType(ReportServicesFixture).Assembly.CodeBase).LocalPath)
        If Not IsListening(SqlPort) Then
            Environment.SetEnvironmentVariable("SPFR_SQL_DATA", Path.Combine(WorkFolder, "sqldata"))
            Start("mono", """" & Path.Combine(bin, "SqlServerStandIn.exe") & """", SqlPort)
        End If
        Start("python3", "-W ignore -u -m smtpd -n -c DebuggingServer 127.0.0.1:25", 25, SmtpLog)
        If Not IsListening(389) Then Process.Start("bash", """" & Path.Combine(bin, "..", "stubs", "Directory", "setup-slapd.sh") & """").WaitForExit()

        Using cn As New SqlConnection("Data Source=" & SqlServer & ";User ID=" & SqlUser & ";Password=" & SqlPassword)
            cn.Open()
            Run(cn, "CREATE DATABASE " & Database, True)
        End Using
        Using cn As New SqlConnection("Data Source=" & SqlServer & ";Initial Catalog=" & Database & ";User ID=" & SqlUser & ";Password=" & SqlPassword)
            cn.Open()
            Run(cn, "DROP TABLE Recipients", True)
            Run(cn, "CREATE TABLE Recipients (Name nvarchar(50), Mail nvarchar(100))")
            Run(cn, "INSERT INTO Recipients (Name, Mail) VALUES ('Alice Admin', 'alice@example.com'), ('Bob Builder', 'bob@example.com'), ('Carol Clerk', 'carol@example.com')")
        End Using
    End Sub

    ''' <summary>
    ''' Runs one statement; with mayFail, an error (the database exists, the table does not) is
    ''' ignored.
    ''' </summary>
    Private Shared Sub Run(ByVal cn As SqlConnection, ByVal statement As String, Optional ByVal mayFail As Boolean = False)
        Try
            Using cmd As New SqlCommand(statement, cn)
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As SqlException When mayFail
        End Try
    End Sub

    Private Sub Start(ByVal exe As String, ByVal args As String, ByVal port As Integer, Optional ByVal output As String = Nothing)
        Dim info As New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardOutput = output IsNot Nothing}
        Dim p As Process = Process.Start(info)
        started.Add(p)
        If output IsNot Nothing Then
            ' The debugging server prints each line of a mail as a Python bytes literal: b'...'.
            AddHandler p.OutputDataReceived, Sub(s, e)
                                                 If e.Data Is Nothing Then Return
                                                 SyncLock started
                                                     File.AppendAllText(output, Regex.Replace(e.Data, "^b(['""])(.*)\1$", "$2") & vbLf)
                                                 End SyncLock
                                             End Sub
            p.BeginOutputReadLine()
        End If
        For i = 1 To 100
            If IsListening(port) Then Return
            Threading.Thread.Sleep(100)
        Next
    End Sub

    Public Function ReadSmtpLog() As String
        SyncLock started
            Return If(File.Exists(SmtpLog), File.ReadAllText(SmtpLog), "")
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SqlConnection.ClearAllPools()
        Using cn As New SqlConnection("Data Source=" & SqlServer & ";User ID=" & SqlUser & ";Password=" & SqlPassword)
            cn.Open()
            Run(cn, "DROP DATABASE " & Database, True)
        End Using
        For Each p In started
            If Not p.HasExited Then p.Kill()
        Next
        Directory.Delete(WorkFolder, True)
    End Sub
End Class

Public Class ReportServicesTests
    Implements IClassFixture(Of ReportServicesFixture)

    Private ReadOnly fx As ReportServicesFixture

    Public Sub New(ByVal fixture As ReportServicesFixture)
        fx = fixture
    End Sub

    ''' <summary>
    ''' The text of an exported file; for a workbook, the cell texts of its sheet.
    ''' </summary>
    Friend Shared Function ReadExport(ByVal file As String) As String
        If Not file.EndsWith(".XLSX", StringComparison.OrdinalIgnoreCase) Then Return IO.File.ReadAllText(file)
        Using doc = SpreadsheetDocument.Open(file, False)
            Return String.Join("|", doc.WorkbookPart.WorksheetParts.First().Worksheet.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Text)().Select(Function(t) t.Text))
        End Using
    End Function

    ''' <summary>
    ''' The main window's export (Pelvera.ReportServices.Main) writes the rows the query returned,
    ''' in each format, and stops at the evaluation record limit the caller passes (2 of 3 rows).
    ''' </summary>
    <Theory>
    <InlineData("CSV", "Report.CSV")>
    <InlineData("HTML", "Report.HTML")>
    <InlineData("XLS", "Report.XLSX")>
    Public Sub ExportWritesQueryRowsUpToEvaluationLimit(ByVal format As String, ByVal fileName As String)
        Dim folder As String = Path.Combine(fx.WorkFolder, format)
        Directory.CreateDirectory(folder)
        Dim exporter As Object = Nothing
        Dim headers As New Dictionary(Of String, String) From {{"Scope", "Farm"}}
        Dim export As New Main("Pelvera's SharePoint Farm Reporter", "SPFR", "1.0", folder, Path.Combine(folder, "error.log"), True, "Report", Now.ToString(), exporter, headers, 2, format, False)
        export.ExportReportsInteractivewithSQL(exporter, ReportServicesFixture.Query, ReportServicesFixture.Database, ReportServicesFixture.SqlServer, mGlob.AuthenticationMode.SqlServerAuthentication, fx.SqlUser, fx.SqlPassword, "No records")
        export.EndCustomExportprocess(exporter)

        Dim text As String = ReadExport(Path.Combine(folder, fileName))
        Assert.Contains("Farm", text)
        Assert.Contains("Mail", text)
        Assert.Contains("alice@example.com", text)
        Assert.Contains("Bob Builder", text)
        Assert.DoesNotContain("Carol Clerk", text)
        Assert.DoesNotContain("No records", text)
    End Sub

    ''' <summary>
    ''' A scheduled mail exports the report and sends it as an attachment to the SMTP server.
    ''' </summary>
    <Fact>
    Public Sub ScheduledMailCarriesExportedReport()
        Dim smtp As String = "127.0.0.1"
        Dim from As String = "reporter@example.com"
        Dim mailer As New Mailer("Pelvera's SharePoint Farm Reporter", "SPFR", "1.0", "Recipients", fx.WorkFolder, Path.Combine(fx.WorkFolder, "mail.log"), False, 10, smtp, from)
        mailer.AddReportHeader("Report Name", "Recipients")
        Dim status As String = ""
        Dim result As EMailStaus = mailer.SendMailInScheduleMode("bob@example.com", "Weekly recipients", "See the report.", "CSV", False, ReportServicesFixture.Query, mGlob.AuthenticationMode.SqlServerAuthentication, ReportServicesFixture.Database, ReportServicesFixture.SqlServer, fx.SqlUser, fx.SqlPassword, "No records", status)

        Assert.Equal(EMailStaus.Success, result)
        Dim received As String = ""
        For i = 1 To 50
            received = fx.ReadSmtpLog()
            If received.Contains("END MESSAGE") Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Contains("Subject: Weekly recipients", received)
        Dim attachment As Match = Regex.Match(received, "filename=""?Recipients\.CSV""?\r?\n(?:[^\r\n]+\r?\n)*\r?\n([A-Za-z0-9+/=\r\n]+)")
        Assert.True(attachment.Success, received)
        Dim csv As String = Text.Encoding.UTF8.GetString(Convert.FromBase64String(attachment.Groups(1).Value.Replace(vbCr, "").Replace(vbLf, "")))
        Assert.Contains("""Carol Clerk"",""carol@example.com""", csv)
    End Sub

    ''' <summary>
    ''' The directory server named in ServerSettings.xml (slapd on 127.0.0.1) resolves a display
    ''' name to its mail address, and an unknown name to nothing.
    ''' </summary>
    <Fact>
    Public Sub DirectoryResolvesDisplayNameToMailAddress()
        Dim settings As String = Path.Combine(fx.WorkFolder, "SharePoint Farm Reporter Settings")
        Directory.CreateDirectory(settings)
        Directory.CreateDirectory(Path.Combine(fx.WorkFolder, "log"))
        Dim table As New DataTable("ServerParameters")
        table.Columns.Add("Directory Server Name")
        table.Rows.Add("127.0.0.1")
        table.WriteXml(Path.Combine(settings, "ServerSettings.xml"))
        Dim ad As New ActiveDirectory("SharePoint Farm Reporter", "SharePoint Farm Reporter", Path.Combine(fx.WorkFolder, "log", "error.txt"))

        Dim mail As String = Nothing
        Assert.True(ad.GetEMailAddressForADObjects("Carol Clerk", mail))
        Assert.Equal("carol@example.com", mail)
        Assert.False(ad.GetEMailAddressForADObjects("Nobody Here", mail))
        Assert.Equal("", mail)
    End Sub

    ''' <summary>
    ''' A CSV cell that holds double quotes keeps them, doubled, inside its quoted field.
    ''' </summary>
    <Fact>
    Public Sub CsvExportDoublesQuotesInCells()
        Dim csv As New CustomCSVExport With {.InputFileName = Path.Combine(fx.WorkFolder, "Quotes.CSV")}
        Dim table As New DataTable()
        table.Columns.Add("Title")
        table.Rows.Add("The ""A"" Team")
        csv.StartReportProcessing()
        csv.AppendDataFromDatatable(table)
        csv.EndReportProcessing()
        Assert.Contains("""The """"A"""" Team""", File.ReadAllLines(csv.InputFileName))
    End Sub

    ''' <summary>
    ''' The CSV export of a grid writes its rows, an empty cell as "", and not the grid's new-row
    ''' placeholder.
    ''' </summary>
    <Fact>
    Public Sub CsvExportOfGridWritesRowsButNotNewRow()
        Dim csv As New CustomCSVExport With {.InputFileName = Path.Combine(fx.WorkFolder, "Grid.CSV")}
        Using grid As New DataGridView()
            grid.Columns.Add("Title", "Title")
            grid.Columns.Add("Owner", "Owner")
            grid.Rows.Add("Sales", Nothing)
            csv.StartReportProcessing()
            csv.AppendDataFromGridView(grid)
            csv.EndReportProcessing()
        End Using
        Dim lines As String() = File.ReadAllLines(csv.InputFileName)
        Assert.Contains("""Sales"",""""", lines)
        Assert.DoesNotContain("""""," & """""", lines)
    End Sub

    ''' <summary>
    ''' An HTML export without rows closes each table it opened once.
    ''' </summary>
    <Fact>
    Public Sub HtmlExportWithoutRowsClosesTablesOnce()
        Dim html As New CustomHTMLExport With {.InputFileName = Path.Combine(fx.WorkFolder, "Empty.HTML")}
        html.StartReportProcessing()
        html.AppendDataFromDataTable(New DataTable())
        html.EndReportProcessing()
        Dim text As String = File.ReadAllText(html.InputFileName)
        Assert.Equal(Regex.Matches(text, "<Table").Count, Regex.Matches(text, "</Table>").Count)
    End Sub

    ''' <summary>
    ''' A query that fails reaches the caller of the export (the task runner counts the task as
    ''' failed), rather than passing for a finished export.
    ''' </summary>
    <Fact>
    Public Sub ExportOfFailingQueryReachesCaller()
        Dim exporter As Object = Nothing
        Dim export As New Main("SPFR", "SPFR", "1.0", fx.WorkFolder, Path.Combine(fx.WorkFolder, "error.log"), True, "Failing", Now.ToString(), exporter, New Dictionary(Of String, String), 2, "CSV", False)
        Assert.ThrowsAny(Of SqlException)(Sub() export.ExportReportsInteractivewithSQL(exporter, "SELECT Name FROM NoSuchTable", ReportServicesFixture.Database, ReportServicesFixture.SqlServer, mGlob.AuthenticationMode.SqlServerAuthentication, fx.SqlUser, fx.SqlPassword))
    End Sub
End Class
