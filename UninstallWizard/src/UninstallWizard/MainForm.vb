Namespace UninstallWizard
''' <summary>
''' The wizard shell that My.Application shows: CleanupOptionsView through a NavigatorBase, with
''' Back, Next, Finish and Cancel as the view's IWizardViewTransition allows. Finish carries out the
''' chosen cleanup and marks the uninstall that the shutdown runs.
''' </summary>
Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Shared with CleanupOptionsView: the view writes the user's choices here, and CleanUp and
    ''' FinishButton_Click read them afterwards.
    ''' </summary>
    Private _uninstallInformation As New ApplicationState
    Private _navigator As NavigatorBase

    Public Sub New()
        InitializeComponent()
        ' The navigator shows its views inside ViewPanel.
        _navigator = New NavigatorBase(ViewPanel)
        ' The handler is attached before any view is added or navigation starts, so no activation
        ' raised by those calls goes unhandled.
        AddHandler _navigator.ViewActivated, AddressOf Navigator_ViewActivated
        _navigator.AddView(New CleanupOptionsView("CleanupOptionsView", _uninstallInformation))
        _navigator.StartNavigation()
    End Sub

    Private Sub Navigator_ViewActivated(ByVal sender As Object, ByVal e As ViewActivatedEventArgs)
        TitleLabel.Text = e.View.Title
        DescriptionLabel.Text = e.View.Description
        Dim transition As IWizardViewTransition = TryCast(e.View, IWizardViewTransition)
        ' A view that does not implement IWizardViewTransition gets Back and Next disabled but
        ' Finish and Cancel enabled, so the wizard can still be ended from it.
        BackButton.Enabled = transition IsNot Nothing AndAlso transition.SupportsBack
        NextButton.Enabled = transition IsNot Nothing AndAlso transition.SupportsNext
        FinishButton.Enabled = transition Is Nothing OrElse transition.SupportsFinish
        CancelWizardButton.Enabled = transition Is Nothing OrElse transition.SupportsCancel
    End Sub

    Private Sub BackButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BackButton.Click
        _navigator.Navigate("back")
    End Sub

    Private Sub NextButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles NextButton.Click
        _navigator.Navigate("next")
    End Sub

    ''' <summary>
    ''' The view saves its choices into the ApplicationState.
    ''' </summary>
    Private Sub FinishButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles FinishButton.Click
        ' Navigate returns False when the view refuses to finish; the wizard then stays open and
        ' nothing is deleted.
        If Not _navigator.Navigate("finish") Then Exit Sub
        Cursor = Cursors.WaitCursor
        CleanUp()
        Cursor = Cursors.Default
        ' Set only after CleanUp has run, so the product is uninstalled at shutdown only once its
        ' data has been removed.
        If _uninstallInformation.UninstallProduct Then My.Application._shouldUninstall = True
        Close()
    End Sub

    Private Sub CancelWizardButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CancelWizardButton.Click
        ' The form closes only if the active view accepts the cancel.
        If _navigator.Navigate("cancel") Then Close()
    End Sub

    ''' <summary>
    ''' Tasks, history and logs: the application's databases and tables go first, while
    ''' ServerSettings.xml still names the server, then the task settings, the TaskHistory folder
    ''' and the Log folder. Exported reports: the Export folder. A failed step is logged and the
    ''' next one still runs.
    ''' </summary>
    Private Sub CleanUp()
        Dim dataPath As String = ApplicationState.AppDataDirectory
        If _uninstallInformation.CleanupWorkerFiles Then
            Try
                ' Each row's "name" column identifies one database to drop.
                For Each database As DataRow In Data.GetAllApplicationDatabases().Rows
                    Data.DeleteDB(CStr(database("name")))
                Next
                ' A database named in CustomSettings.xml keeps its name apart from the pattern
                ' above; its tables are dropped instead.
                Dim databaseName As String = CommonFunctions.GetDatabaseName()
                ' An empty name from CustomSettings.xml skips the table drop.
                If databaseName <> "" AndAlso Data.DoesDatabaseExists(databaseName) Then
                    Dim cn As SqlClient.SqlConnection = Data.OpenConnection(databaseName)
                    ' "%" is passed as the table name pattern, the SQL LIKE wildcard for any name.
                    Data.DeleteSQLTablesForTheGivenPattern(cn, "%", "CleanUpProcessView")
                    ' OpenConnection may yield Nothing, so Close is guarded.
                    If cn IsNot Nothing Then cn.Close()
                End If
            Catch ex As Exception
                ' One Try covers all the database steps, so the first failure skips the remaining
                ' databases and the table drop; it is logged and file cleanup continues.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CleanUpProcessView", "CleanUp()", ex.Message)
            End Try
            ' Each pattern has its own Try, so a file that fails to delete for one pattern still
            ' lets the later patterns run; "*-RUNNOW.xml" matches, for example,
            ' "Task1-RUNNOW.xml".
            For Each pattern As String In New String() {"TaskProperties.xml", "ReportSettings.xml", "ReportExportSettings.xml", "*-RUNNOW.xml"}
                Try
                    If Directory.Exists(dataPath & "\SharePoint Farm Reporter Settings") Then
                        For Each settingsFile As String In Directory.GetFiles(dataPath & "\SharePoint Farm Reporter Settings", pattern)
                            File.Delete(settingsFile)
                        Next
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CleanUpProcessView", "CleanUp()", pattern, ex.Message)
                End Try
            Next
            DeleteFolder(dataPath & "\SharePoint Farm Reporter Settings\TaskHistory")
            DeleteFolder(dataPath & "\Log")
        End If
        ' Independent of CleanupWorkerFiles: exported reports can be removed even when tasks and
        ' logs are kept.
        If _uninstallInformation.CleanupExportedReports Then DeleteFolder(dataPath & "\Export")
    End Sub

    Private Sub DeleteFolder(ByVal folder As String)
        Try
            ' The True argument deletes the folder with all its contents; a folder that does not
            ' exist is skipped without logging.
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Catch ex As Exception
            ' The error is logged and not rethrown, so CleanUp goes on to its next step.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CleanUpProcessView", "DeleteFolder()", folder, ex.Message)
        End Try
    End Sub

    Private Sub InitializeComponent()
        Me.HeaderPanel = New System.Windows.Forms.Panel()
        Me.TitleLabel = New System.Windows.Forms.Label()
        Me.DescriptionLabel = New System.Windows.Forms.Label()
        Me.ViewPanel = New System.Windows.Forms.Panel()
        Me.BackButton = New System.Windows.Forms.Button()
        Me.NextButton = New System.Windows.Forms.Button()
        Me.FinishButton = New System.Windows.Forms.Button()
        Me.CancelWizardButton = New System.Windows.Forms.Button()
        Me.HeaderPanel.SuspendLayout()
        Me.SuspendLayout()
        Me.HeaderPanel.BackColor = System.Drawing.Color.White
        Me.HeaderPanel.Controls.Add(Me.TitleLabel)
        Me.HeaderPanel.Controls.Add(Me.DescriptionLabel)
        Me.HeaderPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.HeaderPanel.Name = "HeaderPanel"
        Me.HeaderPanel.Size = New System.Drawing.Size(600, 56)
        Me.TitleLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.TitleLabel.Location = New System.Drawing.Point(12, 9)
        Me.TitleLabel.Name = "TitleLabel"
        Me.TitleLabel.Size = New System.Drawing.Size(570, 18)
        Me.DescriptionLabel.Location = New System.Drawing.Point(24, 30)
        Me.DescriptionLabel.Name = "DescriptionLabel"
        Me.DescriptionLabel.Size = New System.Drawing.Size(558, 18)
        Me.ViewPanel.Location = New System.Drawing.Point(9, 64)
        Me.ViewPanel.Name = "ViewPanel"
        Me.ViewPanel.Size = New System.Drawing.Size(582, 247)
        Me.BackButton.Location = New System.Drawing.Point(270, 322)
        Me.BackButton.Name = "BackButton"
        Me.BackButton.Size = New System.Drawing.Size(75, 25)
        Me.BackButton.Text = "< &Back"
        Me.NextButton.Location = New System.Drawing.Point(351, 322)
        Me.NextButton.Name = "NextButton"
        Me.NextButton.Size = New System.Drawing.Size(75, 25)
        Me.NextButton.Text = "&Next >"
        Me.FinishButton.Location = New System.Drawing.Point(432, 322)
        Me.FinishButton.Name = "FinishButton"
        Me.FinishButton.Size = New System.Drawing.Size(75, 25)
        Me.FinishButton.Text = "&Finish"
        Me.CancelWizardButton.Location = New System.Drawing.Point(513, 322)
        Me.CancelWizardButton.Name = "CancelWizardButton"
        Me.CancelWizardButton.Size = New System.Drawing.Size(75, 25)
        Me.CancelWizardButton.Text = "Cancel"
        Me.CancelButton = Me.CancelWizardButton
        Me.ClientSize = New System.Drawing.Size(600, 358)
        Me.Controls.Add(Me.HeaderPanel)
        Me.Controls.Add(Me.ViewPanel)
        Me.Controls.Add(Me.BackButton)
        Me.Controls.Add(Me.NextButton)
        Me.Controls.Add(Me.FinishButton)
        Me.Controls.Add(Me.CancelWizardButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "MainForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SharePoint Farm Reporter Uninstall Wizard"
        Me.HeaderPanel.ResumeLayout(False)
        Me.ResumeLayout(False)
    End Sub

    Private WithEvents HeaderPanel As System.Windows.Forms.Panel
    Private WithEvents TitleLabel As System.Windows.Forms.Label
    Private WithEvents DescriptionLabel As System.Windows.Forms.Label
    Private WithEvents ViewPanel As System.Windows.Forms.Panel
    ''' <summary>
    ''' WithEvents lets the Handles clauses on the button Click handlers bind to these controls.
    ''' </summary>
    Private WithEvents BackButton As System.Windows.Forms.Button
    Private WithEvents NextButton As System.Windows.Forms.Button
    Private WithEvents FinishButton As System.Windows.Forms.Button
    Private WithEvents CancelWizardButton As System.Windows.Forms.Button
End Class
End Namespace
