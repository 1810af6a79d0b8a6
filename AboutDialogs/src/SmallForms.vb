''' <summary>
''' A small dialog with a text box and OK/Cancel, the frame of the simple dialogs below.
''' </summary>
Public Class TextEntryDialog
    Inherits Form

    ''' <summary>
    ''' Protected so that derived dialogs can reach the entry box: FindDialog hands it out and
    ''' SiteUrlDialog reads its text when it closes.
    ''' </summary>
    Protected ReadOnly EntryBox As New TextBox
    Protected ReadOnly OkButtonControl As New Button
    Protected ReadOnly CancelButtonControl As New Button

    ''' <summary>
    ''' The layout is fixed: the text box runs from x 10 to 410, and the buttons line up with its
    ''' right edge (OK 254 to 329, a 6-pixel gap, then Cancel 335 to 410).
    ''' </summary>
    Public Sub New(ByVal title As String, ByVal prompt As String, ByVal text As String)
        Me.Text = title
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(420, 100)
        Dim promptLabel As New Label With {.Text = prompt, .Location = New Point(10, 10), .AutoSize = True}
        EntryBox.SetBounds(10, 32, 400, 20)
        EntryBox.Text = text
        OkButtonControl.Text = "OK"
        ' Setting DialogResult on each button makes a click close the modal dialog with that
        ' result, so no click handlers are needed.
        OkButtonControl.DialogResult = DialogResult.OK
        OkButtonControl.SetBounds(254, 66, 75, 23)
        CancelButtonControl.Text = "Cancel"
        CancelButtonControl.DialogResult = DialogResult.Cancel
        CancelButtonControl.SetBounds(335, 66, 75, 23)
        Controls.AddRange(New Control() {promptLabel, EntryBox, OkButtonControl, CancelButtonControl})
        ' Enter acts as OK and Esc acts as Cancel, including while the text box has focus.
        AcceptButton = OkButtonControl
        CancelButton = CancelButtonControl
    End Sub
End Class

''' <summary>
''' Find: the text to look for in the open report ("*" as a wildcard at either end).
''' </summary>
Public Class FindDialog
    Inherits TextEntryDialog

    Public Sub New(ByVal findText As String)
        MyBase.New("Find", "Find what:", findText)
    End Sub

    ''' <summary>
    ''' Returns the box itself rather than its text, so a caller can read or set the text and
    ''' selection before or after the dialog is shown.
    ''' </summary>
    Public ReadOnly Property FindTextBox() As TextBox
        Get
            Return EntryBox
        End Get
    End Property
End Class

''' <summary>
''' Asks for the URL of a site, a list or a library (the level the caller names).
''' </summary>
Public Class SiteUrlDialog
    Inherits TextEntryDialog

    Private ReadOnly _level As Integer

    Public Sub New(ByVal level As Integer)
        MyBase.New("Select URL", "URL:", "")
        _level = level
    End Sub

    ''' <summary>The URL entered.</summary>
    Public ReadOnly Property FolderPath() As String
        Get
            Return Trim(EntryBox.Text)
        End Get
    End Property

    ''' <summary>
    ''' The check runs only when the dialog is closing with OK. Cancel, Esc and the close box all
    ''' skip it.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' A library URL may hold spaces ("Shared Documents"), so it is parsed rather than checked as escaped.
        Dim parsed As Uri = Nothing
        If DialogResult = DialogResult.OK AndAlso Not Uri.TryCreate(FolderPath, UriKind.Absolute, parsed) Then
            MessageBox.Show("Enter a valid URL.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ' Cancelling the close keeps the dialog open with the entry intact, so the user can
            ' correct it or press Cancel.
            e.Cancel = True
        End If
        ' The base call still raises FormClosing for any handlers, passing the Cancel flag as set
        ' above.
        MyBase.OnFormClosing(e)
    End Sub
End Class

''' <summary>
''' Shows the licence agreement (License.txt beside the program).
''' </summary>
Public Class LicenseAgreementForm
    Inherits Form

    Public Sub New()
        Text = "License Agreement"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(560, 420)
        Dim licenseText As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill}
        ' The file is looked up in the program's directory. If it is missing, the box stays empty
        ' and no error is raised.
        Dim licenseFile As String = System.IO.Path.Combine(Common.Application._directory, "License.txt")
        If System.IO.File.Exists(licenseFile) Then licenseText.Text = System.IO.File.ReadAllText(licenseFile)
        Controls.Add(licenseText)
    End Sub
End Class

''' <summary>
''' The history of the task that the activity viewer shows (TaskHistory.xml of its runs).
''' </summary>
Public Class PartialReportForm
    Inherits Form

    Public Sub New()
        Text = "Partial Report - " & AppMessages.AppRuntimeHelpers.TaskName
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(640, 360)
        Dim grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False}
        Controls.Add(grid)
        Try
            ' There is one history folder per task name under the common application data path.
            ' Searching all directories also picks up TaskHistory.xml in any subfolder.
            Dim historyFolder As String = System.IO.Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings\TaskHistory\" & AppMessages.AppRuntimeHelpers.TaskName)
            If System.IO.Directory.Exists(historyFolder) Then
                Dim history As New DataSet
                For Each file As String In System.IO.Directory.GetFiles(historyFolder, "TaskHistory.xml", System.IO.SearchOption.AllDirectories)
                    ' Every file is read into the same DataSet, so runs whose tables share a name
                    ' add rows to one table rather than creating separate ones.
                    history.ReadXml(file)
                Next
                ' Only the first table is shown. The grid is bound only after every file has been
                ' read, so a failure part way through leaves it unbound.
                If history.Tables.Count > 0 Then grid.DataSource = history.Tables(0)
            End If
        Catch ex As Exception
            ' A read failure is logged with the form and method name, and the window still opens
            ' with an empty grid.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PartialReportForm", "New()", ex.Message)
        End Try
    End Sub
End Class

''' <summary>
''' The custom reports window: hosts the custom report wizard (PageContainer2), or the wizard a
''' caller gives (the task manager's task wizard), with Back, Next and Close.
''' </summary>
Public Class ProgressForm
    Inherits Form

    Public ReadOnly Wizard As WizardTypes.ContainerBase

    Public Sub New()
        ' With no arguments, the window hosts a new custom report wizard titled "Custom Reports".
        Me.New("Custom Reports", New PageContainer2())
    End Sub

    Public Sub New(ByVal title As String, ByVal hostedWizard As WizardTypes.ContainerBase)
        Text = title
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(760, 540)
        Wizard = hostedWizard
        Wizard.Dock = DockStyle.Fill
        ' With RightToLeft flow, the first control added sits rightmost, so the close, next, back
        ' order below shows as "< Back", "Next >", "Close" from left to right.
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34, .FlowDirection = FlowDirection.RightToLeft}
        Dim closeButton As New Button With {.Text = "Close", .DialogResult = DialogResult.Cancel}
        Dim nextButton As New Button With {.Text = "Next >", .Name = "NextButton"}
        Dim backButton As New Button With {.Text = "< Back", .Name = "BackButton"}
        AddHandler nextButton.Click, Sub() Wizard.MoveTo(WizardTypes.MoveDirection.Forward)
        AddHandler backButton.Click, Sub() Wizard.MoveTo(WizardTypes.MoveDirection.Backward)
        ' After each page change, Next is disabled on the last page. Back is disabled on the first
        ' page and on the last page. With three pages, page 0 enables only Next, page 1 enables
        ' both, and page 2 enables neither.
        AddHandler Wizard.PageChanged, Sub(oldPage As WizardTypes.ReportPageBase, newPage As WizardTypes.ReportPageBase)
                                           nextButton.Enabled = Not Wizard.IsLastPage
                                           backButton.Enabled = Not Wizard.IsLastPage AndAlso Wizard.Pages.IndexOf(newPage) > 0
                                           Text = title & " - " & newPage.Title
                                       End Sub
        buttons.Controls.AddRange(New Control() {closeButton, nextButton, backButton})
        ' The wizard is added before the button strip, so it is in front in the z-order. Docking
        ' then lays out the bottom strip first, and the Fill wizard takes the space that is left
        ' instead of running under the buttons.
        Controls.Add(Wizard)
        Controls.Add(buttons)
        CancelButton = closeButton
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        ' Start waits until the base Shown handling has run, so the wizard begins once the window
        ' is on screen. Shown is raised only on the first display.
        Wizard.Start()
    End Sub
End Class

''' <summary>
''' Edits the schedule of a task (ScheduleTaskSettings) and writes it to the scheduler on OK.
''' </summary>
Public Class TaskSettingsDialog
    Inherits Form

    Private ReadOnly _settings As Pelvera.Office.Application.Schedule.ScheduleTaskSettings

    Public Sub New(ByVal settings As Pelvera.Office.Application.Schedule.ScheduleTaskSettings)
        _settings = settings
        Text = "Task Schedule - " & settings.ScheduleTaskName
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(460, 420)
        ' The PropertyGrid edits the caller's settings object directly, so changes are already in
        ' that object whether the dialog ends with OK or Cancel. The save on OK is what writes
        ' them to the scheduler.
        Dim editor As New PropertyGrid With {.SelectedObject = settings, .Dock = DockStyle.Top, .Height = 380}
        Dim okButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
        ' The buttons sit at y 388, just below the 380-pixel grid.
        okButton.SetBounds(300, 388, 75, 23)
        Dim cancelButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
        cancelButton.SetBounds(380, 388, 75, 23)
        Controls.AddRange(New Control() {editor, okButton, cancelButton})
        Me.AcceptButton = okButton
        Me.CancelButton = cancelButton
    End Sub

    ''' <summary>
    ''' Saving happens only on an OK close. If the save throws, the message is shown and logged, and
    ''' the close is cancelled so the user can retry or press Cancel.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If DialogResult = DialogResult.OK Then
            Try
                _settings.SaveScheduleSettings()
            Catch ex As Exception
                MessageBox.Show(ex.Message, Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskSettingsDialog", "SaveScheduleSettings()", ex.Message)
                e.Cancel = True
            End Try
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class

''' <summary>
''' The pages of the settings dialog: the page for the chosen node, filled from and saved into
''' the settings object that the dialog keeps for it.
''' </summary>
Public Class SettingsView
    Inherits Pelvera.Office.Application.UI.NavigatorBase

    ''' <summary>
    ''' viewName picks the page, and settings is cast to the type that page expects. A mismatched
    ''' object throws InvalidCastException, and an unrecognised name adds no view at all.
    ''' </summary>
    Public Sub New(ByVal container As Control, ByVal viewName As String, ByVal settings As Object)
        MyBase.New(container)
        Select Case viewName
            Case "Audit Settings"
                AddView(New AuditSettingsView(viewName, CType(settings, AuditSettings)))
            Case "IIS Log Files Directory"
                AddView(New IisLogFilesDirectoryView(viewName, CType(settings, IisLogSettings)))
            Case "Export Settings"
                AddView(New ExportSettingsView(viewName, CType(settings, ExportSettings)))
            Case "Publish Settings"
                AddView(New PublishSettingsView(viewName, CType(settings, PublishSettings)))
            Case "SQL Server Settings"
                AddView(New SqlServerSettingsView(viewName, CType(settings, SqlServerSettings)))
            Case "Directory Server Settings"
                AddView(New DirectoryServerSettingsView(viewName, CType(settings, DirectoryServerSettings)))
            Case "Email Settings"
                AddView(New EmailServerSettingsView(viewName, CType(settings, EmailSettings)))
            Case "Profile Manager"
                AddView(New ProfileManagerView(viewName, CType(settings, ProfileManagerSettings)))
        End Select
    End Sub
End Class
