' Lets the user pick a library URL, file name, file type and overwrite behaviour, then exports the
' current report to a temporary folder and uploads the file to a SharePoint library. Values from
' the first row of the ServerParameters table in ServerSettings.xml prefill the form on load. The
' export reads that same file for SQL server credentials. cmdPublish_Click validates the input and
' calls StatusUpdater.StartProcess, whose ProcessStart event reaches UpdateProcessStatus, then
' Cmd_ExportfromWizard, then UploadFiletoLibrary. The fields _fileName and _fileType are set at
' the click and read during export and upload. The shared GridDisplayFunctions2._currentQuery is
' temporarily edited while the export runs.
Imports Microsoft.Office.Policy
Imports System.IO
Imports System.Xml
Imports Microsoft.SharePoint.Utilities
Imports System.Security.Permissions
Imports Microsoft.SharePoint
Imports Pelvera.PELMEDOR
Imports Pelvera.PELMEDOR.UIManagement
Imports Pelvera.Office.Application.UI
Imports Pelvera.Office.Application.Logging
Imports Pelvera.ReportServices
Imports System.Data.SqlClient
Imports Pelvera.ReportServices.mGlob
Imports SharePointFarmReporterTaskRunner
Imports System.Net

Partial Public Class PublishReportForm
    ''' <summary>
    ''' Set by Cmd_ExportfromWizard from a COUNT over the current grid query, capped at 10 for
    ''' evaluation builds, and passed to the exporter as "Number of Records"; a failed count leaves
    ''' the previous value in place.
    ''' </summary>
    Public RecordCount As Integer

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public _publishTarget As String
    Private _settings As New TreeNodeData
    ''' <summary>
    ''' Wraps _settings, which starts as a new TreeNodeData, so reading Context before it is set
    ''' never returns Nothing.
    ''' </summary>
    Public Property Context() As TreeNodeData
        Get
            Return _settings
        End Get
        Set(ByVal value As TreeNodeData)
            _settings = value
        End Set
    End Property

    ''' <summary>
    ''' Declared WithEvents so that ProcessStart, raised by StartProcess in cmdPublish_Click, is
    ''' handled by UpdateProcessStatus, which performs the actual export and upload.
    ''' </summary>
    Public WithEvents StatusUpdater As New ProcessStatusUpdater(False)

    ''' <summary>
    ''' Prefills the form only when ServerSettings.xml exists and its ServerParameters table has at
    ''' least one row; otherwise all controls keep their designer defaults.
    ''' </summary>
    Private Sub PublishReport_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            Dim settingsData As New DataSet
            Dim serverParameters As New DataTable("ServerParameters")
            Dim settingsFilePath As String = ""
            settingsFilePath = Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml"

            Dim settingsRow As DataRow = Nothing
            Dim fileExists As Boolean = False, hasRows As Boolean = False
            If (File.Exists(settingsFilePath)) Then
                fileExists = True
                settingsData.ReadXml(settingsFilePath)
                serverParameters = settingsData.Tables("ServerParameters")
                If Not serverParameters Is Nothing AndAlso serverParameters.Rows.Count > 0 Then
                    hasRows = True
                    settingsRow = serverParameters.Rows(0)
                End If
            End If

            If fileExists And hasRows Then
                Dim publishFormat As String, publishOption As String
                ' Both the stored path and the stored format must be non-empty to restore the
                ' saved choices; otherwise only the first file type and the report name are set.
                If Not settingsRow("Publish Path").ToString = "" And Not settingsRow("Publish Format").ToString = "" Then
                    PublishToComboBox.Text = settingsRow("Publish Path").ToString
                    publishFormat = settingsRow("Publish Format").ToString
                    publishOption = settingsRow("Publish Option").ToString

                    ' Maps the stored format label to a combo index, for example "Microsoft Excel
                    ' (*.xlsx)" gives index 1; any unrecognised label falls back to index 0.
                    Select Case publishFormat
                        Case "Web Page (*.htm, *.html)"
                            FileTypeComboBox.SelectedIndex = 0
                        Case "Microsoft Excel (*.xlsx)"
                            FileTypeComboBox.SelectedIndex = 1
                        Case "CSV (Comma Delimited) (*.csv)"
                            FileTypeComboBox.SelectedIndex = 2
                        Case Else
                            FileTypeComboBox.SelectedIndex = 0
                    End Select
                    ' A blank or unrecognised stored option, including a missing value, ends up as
                    ' "Do not overwrite".
                    Select Case publishOption
                        Case "Create a new version"
                            CreateNewVersionOption.Checked = True
                        Case "Overwrite"
                            OverwriteOption.Checked = True
                        Case "Do not overwrite"
                            DontOverwriteOption.Checked = True
                        Case Else
                            DontOverwriteOption.Checked = True
                    End Select
                    ExportFileNameTextBox.Text = Common.GReportName
                Else
                    FileTypeComboBox.SelectedItem = FileTypeComboBox.Items(0)
                    'Set the file name as report name.
                    ExportFileNameTextBox.Text = Common.GReportName
                End If
            End If

        Catch ex As Exception
            ' Errors such as malformed XML or a missing column are only logged, so the form still
            ' opens with whatever controls were already filled.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PublishReport", "PublishReport_Load()", ex.Message)
        End Try


    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CloseButton.Click
        ' Closing returns Cancel without exporting anything.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub
    ''' <summary>
    ''' InvalidFileNameChars is the wider set and includes '.', so a user cannot type an extension;
    ''' the extension is always appended from the file type. The other two sets are chosen by file
    ''' type in the second check.
    ''' </summary>
    Private InvalidFileNameChars As String = "~#%&{}/\|<>.*?:""", InvalidNameChars As String = "/\|<>*?:""", InvalidMdbNameChars As String = "/\|<>*?:;"""
    ''' <summary>
    ''' Captured from the type combo at publish time; it is used as the export extension and passed
    ''' to the uploader.
    ''' </summary>
    Private _fileType As String
    ''' <summary>
    ''' Captured at publish time; it names the exported file and, through the text box, the file
    ''' looked up in the library.
    ''' </summary>
    Private _fileName As String
    ''' <summary>
    ''' Checks run in a fixed order: empty name, empty URL, forbidden characters, length, URL
    ''' scheme, and then library reachability. Each failure shows a message and returns before
    ''' StartProcess, so no export starts on invalid input.
    ''' </summary>
    Private Sub cmdPublish_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PublishButton.Click

        Dim charIndex As Integer
        Dim folderUrl As String

        _fileType = FileTypeComboBox.Text
        ' The result is written back into the text box because later checks and the upload's
        ' existence test read the text box, not _fileName.
        _fileName = Common.isTaskNameConatinsSpace(ExportFileNameTextBox.Text)
        Me.ExportFileNameTextBox.Text = _fileName


        PublishToComboBox.Text = Trim(PublishToComboBox.Text)
        If _fileName = "" Then
            MessageBox.Show("Specify a valid file name.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ExportFileNameTextBox.Focus()
            Exit Sub
        End If

        If Trim(PublishToComboBox.Text) = "" Then
            MsgBox("Please select or enter a valid library URL.", MsgBoxStyle.Exclamation, Common.Product._shortName)
            Exit Sub
        End If

        ' Mid is 1-based, so charIndex walks each forbidden character in turn; for example,
        ' "Q1.Report" is rejected because of the '.', and a tab anywhere in the name is rejected
        ' too.
        For charIndex = 1 To Len(InvalidFileNameChars)
            If InStr(_fileName, Mid(InvalidFileNameChars, charIndex, 1)) <> 0 OrElse InStr(_fileName, vbTab) > 0 Then
                MessageBox.Show("File Name cannot contain the following characters: " & vbCrLf & "~ # % & { } / \ | < > . * ? : """, Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                ExportFileNameTextBox.Focus()
                Exit Sub
            End If
        Next

        If (InStr(_fileName, vbTab) > 0) Then
            MessageBox.Show("File Name cannot contain the following characters: " & vbCrLf & "/ \ | < > * ? : """, Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ExportFileNameTextBox.Focus()
            Exit Sub
        End If

        ' Names longer than 100 characters are rejected; exactly 100 is accepted.
        If (_fileName.Length > 100) Then
            MessageBox.Show("File Name length exceeded.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ExportFileNameTextBox.Focus()
            Exit Sub
        End If
        ' A second pass runs on the text box value; only the "MDB" type uses the set that adds
        ' ';'.
        If _fileType <> "MDB" Then
            For charIndex = 1 To Len(InvalidNameChars)
                If InStr(ExportFileNameTextBox.Text, Mid(InvalidNameChars, charIndex, 1)) <> 0 OrElse InStr(ExportFileNameTextBox.Text, vbTab) > 0 Then
                    MessageBox.Show("File Name cannot contain the following characters: " & vbCrLf & "/ \ | < > * ? : """, Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If
            Next
        Else
            For charIndex = 1 To Len(InvalidMdbNameChars)
                If InStr(ExportFileNameTextBox.Text, Mid(InvalidMdbNameChars, charIndex, 1)) <> 0 OrElse InStr(ExportFileNameTextBox.Text, vbTab) > 0 Then
                    MessageBox.Show("File Name cannot contain the following characters: " & vbCrLf & "/ \ | < > * ? : ; """, Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If
            Next
        End If

        ' Removes a single trailing slash, so a URL ending in "/Shared Documents/" becomes one
        ' ending in "/Shared Documents"; a doubled slash keeps one.
        folderUrl = CStr(IIf(Trim(PublishToComboBox.Text).EndsWith("/"), Mid(Trim(PublishToComboBox.Text), 1, Trim(PublishToComboBox.Text).Length - 1), Trim(PublishToComboBox.Text)))

        If Not (LCase(Trim(folderUrl)).StartsWith("http://") Or LCase(Trim(folderUrl)).StartsWith("https://")) Then
            MsgBox("Invalid URI. The format of the URL could not be determined.", MsgBoxStyle.Exclamation, Common.Product._shortName)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PublishReport", "cmdPublish_Click()", "Invalid URI. The format of the URL could not be determined. - " & folderUrl)
            Exit Sub
        End If
        ' Opening the site can be slow; a False result covers a missing folder, an inactive
        ' feature, and any SharePoint error.
        If IsValidFolderURL(folderUrl) = False Then
            MsgBox("Unable to connect to '" & Trim(folderUrl) & "'." & vbCrLf & vbCrLf & "Please enter a valid library URL or ensure you have access to the specified library or folder location.", MsgBoxStyle.Exclamation, Common.Product._shortName)
            Exit Sub
        End If
        ' Raises ProcessStart; the export and upload run from that handler. The upload later
        ' receives the trimmed combo text, which may still end with '/', rather than folderUrl.
        Me.StatusUpdater.StartProcess(Me, "", "")

    End Sub

    ''' <summary>
    ''' Opens the exported file, the site and the web, resolves the target folder, and branches on
    ''' the selected option. The existence test uses the text box name plus "." plus sFileType,
    ''' while the uploaded name is taken from FileSource after its last backslash. The two match
    ''' because the export path is built from _fileName and _fileType, and the text box holds
    ''' _fileName.
    ''' </summary>
    Private Sub UploadFiletoLibrary(ByVal FileSource As String, ByVal sFolderURL As String, ByVal sFileType As String)
        ' Any error jumps to ErrorHandler, which reports it and then resumes at ReleaseAll, so the
        ' site, web and stream are still released.
        On Error GoTo ErrorHandler

        'upload the file to library
        Me.StatusUpdater.OnProcessStatusUpdate("Publishing...")
        Dim targetFolder As SPFolder
        Dim uploadStream As FileStream = Nothing
        uploadStream = File.OpenRead(FileSource)
        Dim site As SPSite = New SPSite(sFolderURL)
        Dim web As SPWeb = site.OpenWeb()
        targetFolder = web.GetFolder(sFolderURL)
        If targetFolder.Exists Then
            ' Uploads only when no file of that name exists; otherwise the dialog stays open with
            ' a message so the user can change the name or the option.
            If Me.DontOverwriteOption.Checked = True Then 'do not overwrite existing file
                If web.GetFile(targetFolder.Url & "/" & ExportFileNameTextBox.Text & "." & sFileType).Exists = False Then
                    web.Files.Add(targetFolder.Url & "/" & Mid(FileSource, InStrRev(FileSource, "\") + 1), uploadStream, True)
                    Me.StatusUpdater.MarqueeStyle = False
                    Me.StatusUpdater.OnProcessStatusUpdate("Published", 100)

                    MsgBox("Published successfully.", 64, Common.Product._shortName)
                    Me.DialogResult = System.Windows.Forms.DialogResult.OK
                    Me.Close()
                Else
                    Me.StatusUpdater.MarqueeStyle = False
                    Me.StatusUpdater.OnProcessStatusUpdate("Unable to publish", 0)
                    MessageBox.Show("File '" & ExportFileNameTextBox.Text & "." & FileTypeComboBox.Text & "' already exists in '" & PublishToComboBox.Text & "'", Common.Product._shortName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
                End If
            ElseIf Me.OverwriteOption.Checked = True Then 'create only one version
                'Delete existing file 
                If web.GetFile(targetFolder.Url & "/" & ExportFileNameTextBox.Text & "." & sFileType).Exists Then
                    ' Deletes the existing file by name within the folder and then adds the new
                    ' one; when no file exists, the upload happens directly.
                    web.GetFolder(targetFolder.Url).Files.Delete(ExportFileNameTextBox.Text & "." & sFileType)
                    web.Files.Add(targetFolder.Url & "/" & Mid(FileSource, InStrRev(FileSource, "\") + 1), uploadStream, True)
                    Me.StatusUpdater.MarqueeStyle = False
                    Me.StatusUpdater.OnProcessStatusUpdate("Published", 100)

                    MsgBox("Published successfully.", 64, Common.Product._shortName)
                    Me.DialogResult = System.Windows.Forms.DialogResult.OK
                    Me.Close()
                Else
                    web.Files.Add(targetFolder.Url & "/" & Mid(FileSource, InStrRev(FileSource, "\") + 1), uploadStream, True)
                    Me.StatusUpdater.OnProcessStatusUpdate("Published", 100)
                    Me.StatusUpdater.MarqueeStyle = False
                    MsgBox("Published successfully.", 64, Common.Product._shortName)
                    Me.DialogResult = System.Windows.Forms.DialogResult.OK
                    Me.Close()
                End If
            ElseIf Me.CreateNewVersionOption.Checked = True Then 'create new version
                ' An existing file is replaced only when it is not checked out; if anyone holds a
                ' checkout, nothing is uploaded and a message asks the user to check it in.
                If web.GetFile(targetFolder.Url & "/" & ExportFileNameTextBox.Text & "." & sFileType).Exists Then
                    If web.GetFile(targetFolder.Url & "/" & ExportFileNameTextBox.Text & "." & sFileType).CheckOutType = Microsoft.SharePoint.SPFile.SPCheckOutType.None Then
                        web.Files.Add(targetFolder.Url & "/" & Mid(FileSource, InStrRev(FileSource, "\") + 1), uploadStream, True)
                        Me.StatusUpdater.OnProcessStatusUpdate("Published", 100)
                        Me.StatusUpdater.MarqueeStyle = False
                        MsgBox("Published successfully.", 64, Common.Product._shortName)
                        Me.DialogResult = System.Windows.Forms.DialogResult.OK
                    Else
                        MessageBox.Show("File '" & ExportFileNameTextBox.Text & "." & FileTypeComboBox.Text & "' already exists in '" & PublishToComboBox.Text & "' and is checked out. Please check-in the file and re-publish the report.", Common.Product._shortName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
                    End If
                Else
                    web.Files.Add(targetFolder.Url & "/" & Mid(FileSource, InStrRev(FileSource, "\") + 1), uploadStream, True)
                    Me.StatusUpdater.MarqueeStyle = False
                    Me.StatusUpdater.OnProcessStatusUpdate("Published", 100)
                    MsgBox("Published successfully.", 64, Common.Product._shortName)
                    Me.DialogResult = System.Windows.Forms.DialogResult.OK
                End If
            End If
        Else
            ' A missing folder sets the result to Cancel; the folder was already confirmed by
            ' IsValidFolderURL, so this covers a folder removed in between.
            Me.StatusUpdater.MarqueeStyle = False
            Me.StatusUpdater.OnProcessStatusUpdate("Unable to publish", 0)
            MessageBox.Show("Unable to find the destination folder. Ensure the folder exists.", sFolderURL, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel

        End If

        ' The site, the web and the local stream are released here, also after an error.
ReleaseAll:
        ' Resume Next lets each release step run even if an earlier one fails, for example when
        ' File.OpenRead threw and uploadStream is still Nothing.
        On Error Resume Next
        If Not web Is Nothing Then
            web.Close()
            web.Dispose()
            web = Nothing
        End If
        If Not site Is Nothing Then
            site.Dispose()
            site = Nothing
        End If
        uploadStream.Close()
        Exit Sub

' Resets the progress display, shows and logs the error together with the combo URL, then clears
' the error and continues at ReleaseAll.
ErrorHandler:
        Me.StatusUpdater.MarqueeStyle = False
        Me.StatusUpdater.OnProcessStatusUpdate("Unable to publish", 0)
        MsgBox(Err.Description, MsgBoxStyle.Exclamation, Common.Product._shortName)
        ErrorLog.ActiveErrorLogWriter.WriteToLog("PublishReport", "UploadFiletoLibrary()", Err.Number & vbTab & Err.Description & vbTab & PublishToComboBox.Text)
        Resume ReleaseAll

    End Sub

    ''' <summary>
    ''' Builds the temp folder, counts records, gathers SQL credentials from ServerSettings.xml,
    ''' runs the ScheduleExporter against the current grid query, uploads the result, then closes
    ''' the connection and deletes the temp folder. Each stage has its own Try, so a failed count or
    ''' failed construction is logged and the later stages still run.
    ''' </summary>
    Private Sub Cmd_ExportfromWizard()


        Try
            Me.StatusUpdater.MarqueeStyle = True
            Me.StatusUpdater.OnProcessStatusUpdate("Exporting...")

            Dim CommonAppPath As String
            ' Adds a backslash only when the path lacks one, giving a path that ends in
            ' "\TempExport"; CreateDirectory does nothing when the folder already exists.
            CommonAppPath = Common.CommonAppDataPath & IIf(Common.CommonAppDataPath.EndsWith("\"), "", "\")
            CommonAppPath = CommonAppPath & "TempExport"
            Directory.CreateDirectory(CommonAppPath)
            Dim strTempExportFolder As String = CommonAppPath

            'Publish options
            Dim strPublishNewVersion As String
            Dim strPublishDontOverwrite As String
            Dim strPublishOverwrite As String

            If CreateNewVersionOption.Checked = True Then
                strPublishNewVersion = "Create a new version"
            ElseIf DontOverwriteOption.Checked = True Then
                strPublishDontOverwrite = "Don't overwrite"
            ElseIf OverwriteOption.Checked = True Then
                strPublishOverwrite = "Overwrite"
            End If

            Me.Refresh()
            Dim oConn As System.Data.SqlClient.SqlConnection = Nothing

            ' Opens the report database; the export and upload run only when a connection comes
            ' back in the Open state.
            oConn = Pelvera.PELMEDOR.Data.OpenConnection(Common.Application._reportDatabasePath, False, "", "")

            If Not oConn Is Nothing Then
                If (oConn.State = ConnectionState.Open) Then
                    'Date and Time options
                    If CommonFunctions.DoesReportHaveNDaysOption(Common.GReportName) Then
                        CommonFunctions.IsChangeLogBasedReport(Common.GReportName)
                    End If

                    Try
                        Dim contextualMessage As String = ""
                        Dim objReportExporter As ScheduleExporter = Nothing
                        Dim objDBSchedulerTempTbl As Object = Nothing
                        Dim dSchedInfo As New DataSet
                        Dim SQLServerName As String = ""
                        Dim UserName As String = ""
                        Dim AuthenticationType As String = ""
                        Dim Userid As String = ""
                        Dim Pwd As String = ""
                        Dim AuthMode As AuthenticationMode
                        ' The table is given its three columns before ReadXml, so when the
                        ' settings file is missing, dtbServerInfo still has a schema, zero rows,
                        ' and therefore an empty server name.
                        Dim dtbServerInfo As New DataTable("ServerParameters")
                        dtbServerInfo.Columns.Add("Server Name")
                        dtbServerInfo.Columns.Add("Authentication Mode")
                        dtbServerInfo.Columns.Add("Username")
                        dSchedInfo.Tables.Add(dtbServerInfo)

                        Dim serverinfofilepath As String = Common.CommonAppDataPath + "\SharePoint Farm Reporter Settings\ServerSettings.xml"
                        If (File.Exists(serverinfofilepath)) Then
                            dSchedInfo.ReadXml(serverinfofilepath)
                            dtbServerInfo = dSchedInfo.Tables.Item("ServerParameters")
                        Else
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "OpenConnection()", "XML file " & serverinfofilepath & " is not available and Database connection cannot be established.")
                        End If

                        If Not dtbServerInfo Is Nothing Then
                            If dtbServerInfo.Rows.Count > 0 Then
                                SQLServerName = CStr(dtbServerInfo.Rows(0).Item("Server Name"))
                                AuthenticationType = CStr(dtbServerInfo.Rows(0).Item("Authentication Mode"))
                                UserName = CStr(dtbServerInfo.Rows(0).Item("Username"))
                                ' Only "SQL Authentication" loads a user ID and password, from the
                                ' stored profile keyed by the saved user name. For any other mode,
                                ' AuthMode keeps its default value and the credentials stay empty.
                                If AuthenticationType = "SQL Authentication" Then
                                    AuthMode = AuthenticationMode.SqlServerAuthentication
                                    If ProfileManagerClass.IsProfileExists(UserName) Then
                                        Dim nc As NetworkCredential
                                        nc = ProfileManagerClass.GetNetworkCredential(UserName)
                                        Userid = nc.UserName
                                        Pwd = nc.Password
                                    Else
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "OpenConnection()", "Stored profile for the username '" & UserName & "' not available.")
                                    End If
                                End If
                            End If
                        End If
                        Try
                            Dim sqlExp As String = ""
                            Dim tablename As Object = Nothing
                            tablename = DataTableOperations.GetTableName(Common.GReportCategory, Common.GReportName)
                            Dim cmd As New SqlClient.SqlCommand(sqlExp, oConn)
                            CommonFunctions.GetUsageReportSettings(Common.IISLogBasedUsageReport, Common.SystemActivityForUsageReport)
                            ' For these four usage reports in IIS-log mode, the "[Last 31 day
                            ' hits]," column is removed from the shared query itself, so the
                            ' change persists beyond this export.
                            If (Common.GReportName = "List Hits" Or Common.GReportName = "Page Hits" Or Common.GReportName = "Site Visitors" Or Common.GReportName = "Site Hits Summary") And Common.IISLogBasedUsageReport = True Then
                                GridDisplayFunctions2._currentQuery = GridDisplayFunctions2._currentQuery.Replace("[Last 31 day hits],", "")
                            End If
                            ' Wraps the grid query as a derived table; for example, "SELECT a FROM
                            ' t" becomes "SELECT COUNT(*) as uniquecount FROM (SELECT a FROM t )
                            ' as Reccount", and any filter string is appended after the alias.
                            sqlExp = "SELECT COUNT(*) as uniquecount FROM (" + GridDisplayFunctions2._currentQuery + " ) as Reccount"

                            If (Common.filterString IsNot Nothing) Then
                                sqlExp = sqlExp & Common.filterString
                            End If

                            cmd.CommandText = sqlExp
                            ' In an evaluation build, a count of 57 is reported as 10; a count of
                            ' 0 leads to the report-specific message below.
                            RecordCount = CInt(cmd.ExecuteScalar)
                            If Common.Product._isEvaluationVersion And RecordCount > 10 Then
                                RecordCount = 10
                            End If

                            ' With no records, a report-specific message is passed to the exporter
                            ' through contextualMessage.
                            If (RecordCount = 0) Then
                                contextualMessage = ReportAnalyzer.GetContextualMessageForNoRecords(Common.GReportName)
                            End If
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("PublishReport", "ExportForPublishing()", "Calculate Record count- " + ex.Message)
                        End Try


                        ' Descriptive metadata handed to the exporter together with the data; the
                        ' record count is stored as text.
                        Dim dictReportPublishingInfo As Dictionary(Of String, String) = Nothing

                        dictReportPublishingInfo = New Dictionary(Of String, String)

                        With dictReportPublishingInfo
                            .Add("Report Category", GridDisplayFunctions2.GetReportGroup(Common.GReportName))
                            .Add("Report Name", Common.GReportName)
                            .Add("Scope", Common.GReportScope)
                            .Add("URL", Common.GReportURL)
                            .Add("Number of Records", RecordCount.ToString())
                        End With

                        ' Monthly usage reports get an ordering clause only for the export. It is
                        ' added after the count query is built, so the COUNT wrapper never
                        ' contains it, and it is removed again after export so the shared query
                        ' returns to its earlier text.
                        If Common.GReportName = "Page Hits - Monthly Usage" Or Common.GReportName = "Site Hits Summary - Monthly Usage" Or Common.GReportName = "Site Visitors - Monthly Usage" Or Common.GReportName = "List Hits - Monthly Usage" Then
                            GridDisplayFunctions2._currentQuery = GridDisplayFunctions2._currentQuery + " order by [Web URL]"
                        End If

                        Try

                            ' Receives the temp folder as the output location, the error-log path,
                            ' the evaluation flag, the chosen file name and type, a timestamp, and
                            ' the metadata dictionary.
                            objReportExporter = New ScheduleExporter("Pelvera's " + Common.Product._fullName, Common.Product._shortName, Common.Product._version, strTempExportFolder, Common.CommonAppDataPath + "\log\sharepointfarmreportererrorlog.txt", Common.Product._isEvaluationVersion, _fileName, DateTime.Now.ToString(), _fileType, objDBSchedulerTempTbl, dictReportPublishingInfo, 10)

                        Catch ex As Exception
                            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("Error in publishing report:", "PublishReport()-Main" + vbTab + "objReportExporter" + Common.GReportName + vbTab + ex.Message)
                        End Try


                        Try
                            ' Runs the current grid query on the SQL server read from the settings
                            ' file, with the chosen authentication and credentials, and passes
                            ' contextualMessage for empty results.
                            objReportExporter.ScheduleReportExportSQL(objDBSchedulerTempTbl, GridDisplayFunctions2._currentQuery, Common.AppDatabaseName, SQLServerName, AuthMode, Userid, Pwd, contextualMessage)
                        Catch ex As Exception
                            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("Error in publishing report:", "PublishReport()-Main" + vbTab + "objReportExporter.ScheduleReportExportSQL" + Common.GReportName + vbTab + ex.Message)
                        End Try

                        If Common.GReportName = "Page Hits - Monthly Usage" Or Common.GReportName = "Site Hits Summary - Monthly Usage" Or Common.GReportName = "Site Visitors - Monthly Usage" Or Common.GReportName = "List Hits - Monthly Usage" Then
                            GridDisplayFunctions2._currentQuery = GridDisplayFunctions2._currentQuery.Replace(" order by [Web URL]", "")
                        End If

                        ' The upload path is built from the same _fileName and _fileType pair the
                        ' exporter used, so it points at the file just written.
                        objReportExporter.EndCustomExportprocess(objDBSchedulerTempTbl)
                        UploadFiletoLibrary(strTempExportFolder & "\" & _fileName & "." & _fileType, PublishToComboBox.Text, _fileType)

                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "Publish Report- Report service", ex.Message)
                    End Try

                End If
            End If
            ' The connection is closed whether or not the export or upload succeeded, because
            ' inner errors are caught before reaching this point.
            If Not oConn Is Nothing Then
                oConn.Close()
                oConn = Nothing
            End If


            'Delete all exports from TempExport folder
            If Directory.Exists(strTempExportFolder) Then
                ' Deletes the whole temp folder recursively after each publish, so each run starts
                ' with an empty folder; a failure here is logged by the outer Catch.
                Directory.Delete(strTempExportFolder, True)
            End If


        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PublishReport", "ExportForPublishing()", Err.Number & vbTab & Err.Description & vbTab & PublishToComboBox.Text)
        End Try

    End Sub

    ''' <summary>
    ''' Runs synchronously on ProcessStart: the marquee is on for the whole export and upload and is
    ''' switched off once they return.
    ''' </summary>
    Private Sub UpdateProcessStatus(ByVal sender As System.Object, ByVal e As Pelvera.Office.Application.UI.ProcessStartEventArgs) Handles StatusUpdater.ProcessStart
        Me.StatusUpdater.MarqueeStyle = True
        Cmd_ExportfromWizard()
        Me.StatusUpdater.MarqueeStyle = False
    End Sub

    ''' <summary>
    ''' Copies the chosen folder path into the combo only on OK; the dialog is disposed whichever
    ''' way it closes.
    ''' </summary>
    Private Sub cmdBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BrowseButton.Click
        Dim urlDialog As New SiteUrlDialog(5)
        urlDialog.ShowDialog()
        If urlDialog.DialogResult = System.Windows.Forms.DialogResult.OK Then
            PublishToComboBox.Text = urlDialog.FolderPath
        End If
        urlDialog.Close()
        urlDialog.Dispose()
        urlDialog = Nothing
    End Sub

    ''' <summary>
    ''' The table-name panel is enabled only when the selected file type text is exactly "MDB".
    ''' </summary>
    Private Sub cmbFileType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FileTypeComboBox.SelectedIndexChanged
        If FileTypeComboBox.Text = "MDB" Then
            PanelTableName.Enabled = True
        Else
            PanelTableName.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Resolves the folder and walks ParentFolder upward until the parent's name is empty, which
    ''' reaches the top-level folder under the web. It then asks SPTasks.IsFeatureActivated about
    ''' the web URL joined with that folder's name. For example, "Shared Documents/Reports/Q" walks
    ''' up to "Shared Documents". iparent stays Nothing when the given folder is already top-level,
    ''' so objFolder's own name is used instead.
    ''' </summary>
    Private Function IsValidFolderURL(ByVal FolderURL As String) As Boolean
        On Error GoTo ErrorHandler
        Dim oSite As SPSite = New SPSite(FolderURL)
        Dim oWeb As SPWeb = oSite.OpenWeb()
        Dim objFolder As SPFolder = Nothing
        Dim iparent As SPFolder = Nothing
        objFolder = oWeb.GetFolder(FolderURL)

        If objFolder.Exists Then
            While objFolder.ParentFolder.Name.ToString <> ""
                iparent = objFolder.ParentFolder
                objFolder = iparent
            End While
            Dim objFolderUrl As String
            If iparent Is Nothing Then
                objFolderUrl = IIf(objFolder.ParentWeb.Url.EndsWith("/"), objFolder.ParentWeb.Url, objFolder.ParentWeb.Url + "/") & objFolder.Name
            Else
                objFolderUrl = IIf(objFolder.ParentWeb.Url.EndsWith("/"), objFolder.ParentWeb.Url, objFolder.ParentWeb.Url + "/") & iparent.Name
            End If

            If SPTasks.IsFeatureActivated(objFolderUrl) Then
                IsValidFolderURL = True
            Else
                IsValidFolderURL = False
            End If
        Else
            IsValidFolderURL = False
        End If

        If Not oWeb Is Nothing Then
            oWeb.Close()
            oWeb.Dispose()
            oWeb = Nothing
        End If
        If Not oSite Is Nothing Then
            oSite.Dispose()
            oSite = Nothing
        End If
        Exit Function
' Errors, such as the SPSite constructor rejecting an unknown URL, are logged; whatever web and
' site were created are released, and the function returns False.
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("PublishReport", "IsValidFolderURL()", Err.Number & vbTab & Err.Description)

        If Not oWeb Is Nothing Then
            oWeb.Close()
            oWeb.Dispose()
            oWeb = Nothing
        End If
        If Not oSite Is Nothing Then
            oSite.Dispose()
            oSite = Nothing
        End If
        Return False
    End Function
End Class
