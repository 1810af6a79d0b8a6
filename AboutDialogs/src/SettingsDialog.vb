' Runs a settings dialog that pairs a tree of section names with one settings object per section.
' Each object is created once and kept for the dialog's lifetime, so edits survive switching
' between sections. Selecting a tree node builds a new navigator view over the matching object
' inside ContainerView. Apply, OK, Cancel and a switch to another node all first call
' Navigate("finish") on that navigator, and only if it succeeds does SaveSettings write each
' settings object whose IsDirty flag is set. Writes go either through a shared routine keyed by a
' numeric task status or straight to XML files under the common application data folder.
Imports Pelvera.Office.Application.UI
Imports Pelvera.Office.Application.Logging
Imports Pelvera.PELMEDOR
Imports Pelvera.PELMEDOR.Common
Imports Pelvera.PELMEDOR.UIManagement
Public Class SettingsDialog
    ''' <summary>
    ''' Replaced on every tree selection; because the field is WithEvents, assigning a new navigator
    ''' moves the ViewActivated handler onto the new instance.
    ''' </summary>
    Friend WithEvents Navigator As NavigatorBase
    ''' <summary>
    ''' Each section's view is given the same instance every time its node is selected, so values
    ''' and IsDirty persist across switches until SaveSettings clears them.
    ''' </summary>
    Private AuditSettings As New AuditSettings
    Private SqlServerSettings As New SqlServerSettings
    Private DirectoryServerSettings As New DirectoryServerSettings
    Private EmailSettings As New EmailSettings
    Private IISLogFileDirectory As New IisLogSettings
    Private ProfileManagerSettings As New ProfileManagerSettings
    ''' <summary>
    ''' Public, so the caller can read export and publish values after the dialog closes;
    ''' FormClosing does not clear these two.
    ''' </summary>
    Public ExportSettings As New ExportSettings
    Public PublishSettings As New PublishSettings
    ''' <summary>
    ''' Node key requested through the constructor; OnLoad selects the first node when it is empty.
    ''' </summary>
    Private MyActivatedview As String = ""
    ''' <summary>
    ''' Text of the node last selected; Apply and OK use it to decide whether SaveSettings runs.
    ''' </summary>
    Public SelectedViewName As String

    ''' <summary>
    ''' TabToShow is later used with Nodes(key), which matches a node's Key, not its displayed Text.
    ''' </summary>
    Public Sub New(Optional ByVal TabToShow As String = "")
        InitializeComponent()
        MyActivatedview = TabToShow
    End Sub


    ''' <summary>
    ''' Apply is enabled only when the activated view supports finishing.
    ''' </summary>
    Private Sub Navigator_ViewActivated(ByVal sender As Object, ByVal e As Pelvera.Office.Application.UI.ViewActivatedEventArgs) Handles Navigator.ViewActivated
        Try
            If Not e.View Is Nothing Then
                Dim view As IWizardViewTransition
                view = e.View
                ApplyButton.Enabled = view.SupportsFinish
            Else
                ApplyButton.Enabled = False
            End If

            ' The Profile Manager check runs after the SupportsFinish result and overrides it, so
            ' Apply stays disabled for that section.
            Dim view1 As IView
            view1 = e.View
            If view1.ViewName = "Profile Manager" Then
                ApplyButton.Enabled = False
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePoint Farm Reporter SetingsDialog", "Navigator_ViewActivated()", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' With On Error and Resume Next, a failing statement is logged and execution continues with
    ''' the following one, so LockWindowUpdate(0) still runs after, for example, a failing
    ''' StartNavigation.
    ''' </summary>
    Private Sub SettingsTree_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles SettingsTree.AfterSelect
        On Error GoTo EH

        SelectedViewName = ""
        SelectedViewName = SettingsTree.SelectedNode.Text
        ' Freezes redrawing while the old view is replaced; it is released at the end of the
        ' handler.
        GridDisplayFunctions2.LockWindowUpdate(Me.Handle.ToInt32())
        ' Node text that matches no case leaves Navigator as the previous instance, which is then
        ' started again.
        Select Case SelectedViewName
            Case "Audit Settings"
                Navigator = New SettingsView(ContainerView, SelectedViewName, Me.AuditSettings)
            Case "SQL Server Settings"
                Navigator = New SettingsView(ContainerView, SelectedViewName, Me.SqlServerSettings)
            Case "IIS Log Files Directory"
                Navigator = New SettingsView(ContainerView, SelectedViewName, Me.IISLogFileDirectory)
            Case "Email Settings"
                Navigator = New SettingsView(ContainerView, SelectedViewName, Me.EmailSettings)
            Case "Directory Server Settings"
                Navigator = New SettingsView(ContainerView, SelectedViewName, Me.DirectoryServerSettings)
            Case "Profile Manager"
                Navigator = New SettingsView(ContainerView, SelectedViewName, Me.ProfileManagerSettings)
            Case "Export Settings"
                Navigator = New SettingsView(ContainerView, SelectedViewName, Me.ExportSettings)
            Case "Publish Settings"
                Navigator = New SettingsView(ContainerView, SelectedViewName, Me.PublishSettings)

        End Select
        Navigator.StartNavigation()
        ' Focus goes back to the tree so the arrow keys keep moving between sections.
        If SettingsTree.CanFocus Then
            SettingsTree.Focus()
        End If
        GridDisplayFunctions2.LockWindowUpdate(0)
        Exit Sub
EH:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePoint Farm Reporter SettingsDialog", "SettingsTree_AfterSelect()", Err.Description)
        Resume Next
    End Sub
    ''' <summary>
    ''' Setting SelectedNode raises BeforeSelect and AfterSelect, so the first view is built before
    ''' the form appears. Finally makes sure the base OnLoad and the Load event run even if
    ''' selection fails.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Try
            If String.IsNullOrEmpty(MyActivatedview) Then
                SettingsTree.SelectedNode = SettingsTree.Nodes(0)
            Else
                SettingsTree.SelectedNode = SettingsTree.Nodes(MyActivatedview)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePoint Farm Reporter SettingsDialog", "OnLoad()", ex.Message)
        Finally
            MyBase.OnLoad(e)
        End Try
    End Sub

    ''' <summary>
    ''' When Navigate("finish") returns False, nothing is saved and Apply stays as it was.
    ''' </summary>
    Private Sub cmdApply_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ApplyButton.Click

        If Navigator.Navigate("finish") Then
            Cursor.Current = Cursors.WaitCursor
            Dim saved As Boolean = True
            ' SaveSettings has no branch for the audit or profile manager objects, and it is
            ' skipped entirely while either section is selected.
            If Not (SelectedViewName = "Audit Settings" Or SelectedViewName = "Profile Manager") Then
                saved = SaveSettings()
            End If
            Cursor.Current = Cursors.Default
            If Not saved Then
                MessageBox.Show("Settings could not be saved.", Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                ' Apply is disabled after a successful save until a later view activation enables
                ' it again.
                ApplyButton.Enabled = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Works like Apply, but on success it sets DialogResult, which closes a modally shown dialog.
    ''' If finishing fails, the form closes only when the navigator holds no unsaved edits.
    ''' Otherwise it stays open so the user can correct them.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OkButton.Click
        Try
            If Navigator.Navigate("finish") Then
                Cursor.Current = Cursors.WaitCursor
                Dim saved As Boolean = True
                If Not (SelectedViewName = "Audit Settings" Or SelectedViewName = "Profile Manager") Then
                    saved = SaveSettings()
                End If
                If Not saved Then
                    Cursor.Current = Cursors.Default
                    MessageBox.Show("Settings could not be saved.", Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    DialogResult = Windows.Forms.DialogResult.OK
                End If
                ' Resets the cursor on the success path as well; the failure branch reset it
                ' earlier so the message box shows a normal cursor.
                Cursor.Current = Cursors.Default
            Else
                If Not Navigator.IsDirty Then
                    Me.Close()
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePoint Farm Reporter SettingsDialog", "cmdOK_Click()", ex.Message)
        End Try
    End Sub

    'functions to save setings to xml... Returns False when a write failed.
    Private Function SaveSettings() As Boolean

        ' Sections are written in order, and each flag is cleared right after its write. An
        ' exception stops the sequence, so earlier sections stay cleared and later ones stay dirty
        ' for the next save.
        Try
            Dim LoadMonitorSettings, intTaskStatus As Integer

            '----  Write SQL server Settings
            If Me.SqlServerSettings.IsDirty = True Then

                Dim sUserName As String = ""

                ' The third argument selects the section: 1 SQL server, 2 email, 3 directory, 5
                ' export and 6 publish. Each call fills only that section's positional slots and
                ' passes empty strings elsewhere.
                intTaskStatus = 1
                ' SQL values occupy slots 4 to 7 (server, database, authentication mode, user
                ' name).
                Common.WriteServerSettingsintoXML(sUserName, GridDisplayFunctions2.StatusUpdater, intTaskStatus, Me.SqlServerSettings.ServerName, Me.SqlServerSettings.DatabaseName, Me.SqlServerSettings.AuthenticationMode, _
                                                 Me.SqlServerSettings.UserName, "", "", "", "", "", "", 2, Nothing, False, "", "", "", "", "")
                SqlServerSettings.IsDirty = False
            End If

            '---Write EmailSettings
            If Me.EmailSettings.IsDirty = True Then

                LoadMonitorSettings = 2
                ' Email values occupy slots 17 and 18.
                Common.WriteServerSettingsintoXML("", GridDisplayFunctions2.StatusUpdater, LoadMonitorSettings, "", "", "", "", "", "", "", "", "", "", 2, Nothing, False, Me.EmailSettings.SMTPServerName, Me.EmailSettings.SenderEmailAddress, "", "", "")

                ' Copies the email values into the report export file as well; that routine
                ' rethrows, so a failure there makes SaveSettings return False.
                SetTasksReportsExportSettings()

                EmailSettings.IsDirty = False
            End If

            '---Write DirectoryServerSettings
            If Me.DirectoryServerSettings.IsDirty = True Then

                intTaskStatus = 3
                ' Directory values occupy slots 10 to 13 (protocol, server, user name, password).
                Common.WriteServerSettingsintoXML("", GridDisplayFunctions2.StatusUpdater, intTaskStatus, "", "", "", "", "", "", Me.DirectoryServerSettings.Protocol, Me.DirectoryServerSettings.Server, Me.DirectoryServerSettings.UserName, Me.DirectoryServerSettings.Password, 2, Nothing, False, "", "", "", "", "")

                DirectoryServerSettings.IsDirty = False

            End If

            '--Write IIS Directory settings into XML file IISLogFilesDirectory.xml
            If Me.IISLogFileDirectory.IsDirty = True Then
                Dim FilePath As String = ""
                ' The IIS section bypasses the shared routine and writes the first table of its
                ' DataSet straight to its own XML file, replacing any existing content.
                FilePath = IO.Path.Combine(IO.Path.Combine(CommonAppDataPath, "SharePoint Farm Reporter Settings"), "IISLogFilesDirectory.xml")
                Me.IISLogFileDirectory.DS_Temp.Tables(0).WriteXml(FilePath)
                IISLogFileDirectory.IsDirty = False

            End If

            ' --- Wtite Export settings
            If Me.ExportSettings.IsDirty = True Then
                intTaskStatus = 5

                ' Export values occupy slots 8 and 9.
                Common.WriteServerSettingsintoXML("", GridDisplayFunctions2.StatusUpdater, intTaskStatus, "", "", "", "", Me.ExportSettings.ExportPath, Me.ExportSettings.ExportFileType, "", "", "", "", 2, Nothing, False, "", "", "", "", "")
                SetTasksReportsExportSettings()
                Me.ExportSettings.IsDirty = False
            End If

            ' --- Wtite Publish settings
            If Me.PublishSettings.IsDirty = True Then
                intTaskStatus = 6

                ' Publish values occupy slots 19 to 21.
                Common.WriteServerSettingsintoXML("", GridDisplayFunctions2.StatusUpdater, intTaskStatus, "", "", "", "", "", "", "", "", "", "", 2, Nothing, False, "", "", Me.PublishSettings.PublishUrl, Me.PublishSettings.PublishFormat, Me.PublishSettings.PublishOption)
                SetTasksReportsExportSettings()
                Me.PublishSettings.IsDirty = False
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePoint Farm Reporter SettingsDialog", "SaveSettings()", ex.Message)
            Return False
        End Try
        ' Reached only when no write threw.
        Return True

    End Function
    'function to save Email settings in to task report xml file(ReportExportSettings.xml)
    Private Sub SetTasksReportsExportSettings()
        Dim blnShowMessage As Boolean = True
        Dim ds As New DataSet
        Dim dt As New DataTable("ReportExportSettings")
        Dim dr() As DataRow
        Try
            If IO.File.Exists(CommonAppDataPath & "\SharePoint Farm Reporter Settings\ReportExportSettings.xml") Then
                ds.Tables.Add(dt)
                DataTableOperations.GetTaskReportExportSettingsFields(dt)
                ds.ReadXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\ReportExportSettings.xml")
                dt = ds.Tables("ReportExportSettings")
                dr = dt.Select()
                For Each row As DataRow In dr
                    row("SMTP Server Name") = Trim(EmailSettings.SMTPServerName)
                    row("Email Sender Address") = Trim(EmailSettings.SenderEmailAddress)
                Next

                ' Accepts changes before the write, so the saved XML holds the current values as
                ' plain rows.
                dt.AcceptChanges()
                ds.Tables(0).WriteXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\ReportExportSettings.xml")
                dt = Nothing
                ds = Nothing
                blnShowMessage = True
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePoint Farm Reporter SettingsDialog", "SetTasksReportsExportSettings()", ex.Message)
            ' Rethrows after logging so SaveSettings also catches the error, logs it and returns
            ' False.
            Throw
        End Try

    End Sub


    ''' <summary>
    ''' Clearing Navigator also detaches its ViewActivated handler.
    ''' </summary>
    Private Sub PELMEDORSettingsDialog_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        SqlServerSettings = Nothing
        AuditSettings = Nothing
        IISLogFileDirectory = Nothing
        EmailSettings = Nothing
        DirectoryServerSettings = Nothing
        ProfileManagerSettings = Nothing
        Navigator = Nothing
    End Sub

    ''' <summary>
    ''' Runs before the tree switches nodes. During the first selection from OnLoad there is no
    ''' navigator yet, so nothing happens.
    ''' </summary>
    Private Sub SettingsTree_BeforeSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles SettingsTree.BeforeSelect
        Dim strSelectedview As String = ""
        Try
            If Not Me.Navigator Is Nothing Then
                If Navigator.IsDirty = True Then
                    strSelectedview = SettingsTree.SelectedNode.Text
                    ' For the audit section, finishing runs only if the user answers Yes, and the
                    ' navigator's dirty flag is cleared either way, so the switch always proceeds.
                    If strSelectedview = "Audit Settings" Then
                        If MessageBox.Show("Do you want to save settings?", Product._shortName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                            Navigator.Navigate("finish")
                        End If
                        Navigator.IsDirty = False
                    Else
                        ' For other sections, finishing must succeed first; if it fails, the
                        ' switch is cancelled and the user stays on the current section.
                        If Navigator.Navigate("finish") Then
                            If SettingsTree.SelectedNode IsNot Nothing Then
                                If MessageBox.Show("Do you want to save settings?", Product._shortName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                                    ' Saves every dirty settings object, not just this section's.
                                    SaveSettings()
                                End If
                                ' Only the navigator's flag is cleared; answering No leaves the
                                ' settings object's own IsDirty unchanged.
                                Navigator.IsDirty = False
                            End If
                        Else
                            Navigator.IsDirty = True
                            e.Cancel = True
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePoint Farm Reporter Dialog", "SettingsTree_BeforeSelect()", ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Asks about unsaved edits only when the navigator is dirty; answering No closes without
    ''' saving. For the audit section the finish result is ignored and the form closes. For other
    ''' sections a failed finish keeps the form open. An exception is logged and skips Close.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        Dim registerTaskstatus As String = ""
        Dim blnclose As Boolean = True
        Try
            If Not Me.Navigator Is Nothing Then
                If Navigator.IsDirty = True Then
                    If MessageBox.Show("Do you want to save changes?", Product._shortName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                        registerTaskstatus = SettingsTree.SelectedNode.Text
                        If registerTaskstatus = "Audit Settings" Then
                            Navigator.Navigate("finish")
                        Else
                            If Navigator.Navigate("finish") Then
                                SaveSettings()
                            Else
                                Navigator.IsDirty = True
                                blnclose = False
                            End If
                        End If
                    End If
                End If
            End If
            If blnclose = True Then
                Me.Close()
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePoint Farm Reporter SettingsDialog", "cmdCancel_Click()", ex.Message)
        End Try
    End Sub

End Class
