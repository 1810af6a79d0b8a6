' Provides a wizard page that edits SharePoint site collection audit settings: the user builds a
' list of site collection URLs (typed, browsed, or read back from a saved list), loads one site's
' current audit mask and log-trimming settings into the event check boxes and trimming controls,
' and writes the chosen settings back. Long-running work is not called directly; buttons and Save
' call StartProcess on the shared status updater with a process name, and the ProcessStart handler
' dispatches that name to ConfigureAuditSettings, GetSiteAuditSettings, ReadWriteUrlList or
' AddUrlToList. Sites whose audit flags update successfully are added to a comma-separated list in
' an XML file, which the second tab reads back. Tab index 0 is the add-URL tab and index 1 the
' configured-URL tab, and most methods branch on it. Edits raise dirty flags on the view, the
' navigator and the shared wizard context, and Save clears them.
Imports Pelvera.PELMEDOR
Imports Microsoft.SharePoint
Imports Pelvera.Office.Application.UI
Imports Pelvera.Office.Application.Logging
Imports Microsoft.Office.RecordsManagement.Reporting

Partial Public Class AuditSettingsView
    Implements Pelvera.Office.Application.UI.IWizardViewTransition

#Region "variables"
    ''' <summary>
    ''' Replaced in the constructor by the wizard's shared context; its IsModified flag is kept in
    ''' step with this view's IsDirty so the wizard knows unsaved audit edits exist.
    ''' </summary>
    Private wizardContext As New WizardContext
    ''' <summary>
    ''' Gates the change-tracking handlers: until a URL has been added, the saved list loaded, or
    ''' audit info requested, check box and text changes do not mark the view dirty.
    ''' </summary>
    Private auditInfoLoaded As Boolean = False
    ''' <summary>
    ''' The single URL most recently configured from a selection; ReadWriteUrlList appends it to the
    ''' saved list and the audit update logs include it.
    ''' </summary>
    Private currentUrl As String
#End Region

#Region "Initializing Status Update Components"

    ''' <summary>
    ''' All long-running steps go through this updater: StartProcess is given a process name, and
    ''' the ProcessStart handler below maps that name to the method that does the work, so those
    ''' names must match exactly.
    ''' </summary>
    Private WithEvents processStatusUpdater As New Pelvera.Office.Application.UI.ProcessStatusUpdater(False)

    ''' <summary>
    ''' The context passed in overwrites the field's initial instance, so this view and the wizard
    ''' share one context object.
    ''' </summary>
    Friend Sub New(ByVal viewName As String, ByRef context As WizardContext)
        MyBase.New(viewName)
        wizardContext = context
        InitializeComponent()
    End Sub

    Public ReadOnly Property SupportsBack() As Boolean Implements Pelvera.Office.Application.UI.IWizardViewTransition.SupportsBack
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsCancel() As Boolean Implements Pelvera.Office.Application.UI.IWizardViewTransition.SupportsCancel
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Finish is offered only while there are unsaved changes; Save resets IsDirty, which turns
    ''' Finish off again.
    ''' </summary>
    Public ReadOnly Property SupportsFinish() As Boolean Implements Pelvera.Office.Application.UI.IWizardViewTransition.SupportsFinish
        Get
            Return IsDirty
        End Get
    End Property

    Public ReadOnly Property SupportsNext() As Boolean Implements Pelvera.Office.Application.UI.IWizardViewTransition.SupportsNext
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ValidateOnBack() As Boolean Implements Pelvera.Office.Application.UI.IWizardViewTransition.ValidateOnBack
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Blocks leaving the page unless the list on the visible tab holds at least one URL; the
    ''' message and False return apply the same rule to either tab.
    ''' </summary>
    Public Overrides Function Validate() As Boolean
        If UrlsTabControl.SelectedIndex = 0 Then
            If UrlListBox.Items.Count = 0 Then
                MsgBox("Please select or enter a valid top level site collection URL.", MsgBoxStyle.Exclamation, Pelvera.PELMEDOR.Common.Product._shortName)
                Return False
            End If
        ElseIf UrlsTabControl.SelectedIndex = 1 AndAlso ConfiguredUrlListBox.Items.Count = 0 Then
            MsgBox("Please select or enter a valid top level site collection URL.", MsgBoxStyle.Exclamation, Pelvera.PELMEDOR.Common.Product._shortName)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs the audit update only when the visible tab's list has URLs, then clears the event check
    ''' boxes. The Finally block resets the view, navigator and wizard context dirty flags even if
    ''' the update threw, so a failed save still leaves the page clean.
    ''' </summary>
    Public Overrides Sub Save()
        Try
            If UrlsTabControl.SelectedIndex = 0 Then
                If UrlListBox.Items.Count > 0 Then
                    ' Goes through the status updater, whose ProcessStart handler routes "Update
                    ' Audit Events" to ConfigureAuditSettings.
                    processStatusUpdater.StartProcess(Me, "Update Audit Events", Nothing)
                End If
            ElseIf UrlsTabControl.SelectedIndex = 1 AndAlso ConfiguredUrlListBox.Items.Count > 0 Then
                processStatusUpdater.StartProcess(Me, "Update Audit Events", Nothing)
            End If
            ClearEventCheckBoxes()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettingsView", "Save()", ex.Message)
        Finally
            MyBase.Save()
            Me.IsDirty = False
            wizardContext.IsModified = False
            Me.Navigator.SendInvalidateRequest(Me)
            Me.IsDirty = False
            Me.Navigator.IsDirty = False
            MyBase.Save()
        End Try
    End Sub

    ''' <summary>
    ''' Syncs the add-tab buttons to whatever is already in UrlListBox; selecting the last item
    ''' gives ConfigureAuditSettings and GetSiteAuditSettings a selection to read.
    ''' </summary>
    Public Overrides Sub Load()
        MyBase.Load()
        If UrlListBox.Items.Count = 0 Then
            RemoveButton.Visible = False
            GetAuditInfoButton.Enabled = False
            ClearEventCheckBoxes()
        Else
            RemoveButton.Visible = True
            GetAuditInfoButton.Enabled = True
            UrlListBox.SelectedIndex = UrlListBox.Items.Count - 1
        End If
    End Sub

    ''' <summary>
    ''' Validation and adding happen in AddUrlToList, reached through the "Add URL" process name.
    ''' </summary>
    Private Sub AddButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddButton.Click
        processStatusUpdater.StartProcess(Me, "Add URL", Nothing)
    End Sub

    ''' <summary>
    ''' After removing the selected URL, the last remaining item is selected again, so a single-site
    ''' configure always has a selection; an empty list hides Remove and disables the buttons that
    ''' need a URL.
    ''' </summary>
    Private Sub RemoveButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoveButton.Click
        If UrlListBox.SelectedItem IsNot Nothing Then
            UrlListBox.Items.Remove(UrlListBox.SelectedItem)
        End If

        If UrlListBox.Items.Count = 0 Then
            RemoveButton.Visible = False
            GetAuditInfoButton.Enabled = False
            ApplyToAllCheckBox.Enabled = False
            ClearEventCheckBoxes()
        Else
            RemoveButton.Visible = True
            GetAuditInfoButton.Enabled = True
            ApplyToAllCheckBox.Enabled = True
            UrlListBox.SelectedIndex = UrlListBox.Items.Count - 1
        End If
        UrlTextBox.Focus()
    End Sub

    ''' <summary>
    ''' Adds a URL picked in the dialog to the add tab, skipping duplicates (DoesUrlExist shows its
    ''' own message), and then marks the page dirty.
    ''' </summary>
    Private Sub BrowseUrlButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BrowseUrlButton.Click
        Dim urlDialog As New SiteUrlDialog(2)
        urlDialog.ShowDialog()
        Try
            If urlDialog.DialogResult = System.Windows.Forms.DialogResult.OK Then
                ' Switches to the add tab first, because that is the list the browsed URL goes
                ' into and the list the later button-state checks read.
                UrlsTabControl.SelectedIndex = 0
                If Not DoesUrlExist(urlDialog.FolderPath) Then
                    UrlListBox.Items.Add(urlDialog.FolderPath)
                    UrlListBox.SelectedIndex = UrlListBox.Items.Count - 1
                    Me.IsDirty = True
                    wizardContext.IsModified = True
                    Me.Navigator.IsDirty = True
                    Me.Navigator.SendInvalidateRequest(Me)
                End If
            End If

            ' The dialog is closed and disposed whether or not OK was pressed.
            If urlDialog IsNot Nothing Then
                urlDialog.Close()
                urlDialog.Dispose()
                urlDialog = Nothing
            End If

            If UrlListBox.Items.Count >= 1 Then
                RemoveButton.Visible = True
                GetAuditInfoButton.Enabled = True
                ApplyToAllCheckBox.Enabled = True
            Else
                RemoveButton.Visible = False
                GetAuditInfoButton.Enabled = False
                ApplyToAllCheckBox.Enabled = False
            End If
            UrlTextBox.Focus()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettingsView", "cmdBrowse_click()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Starts "Get Audit Events" only when the visible tab has a selected URL; otherwise it tells
    ''' the user to pick one.
    ''' </summary>
    Private Sub GetAuditInfoButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GetAuditInfoButton.Click
        auditInfoLoaded = False
        Try
            If UrlsTabControl.SelectedIndex = 0 Then
                If UrlListBox.SelectedItem IsNot Nothing Then
                    processStatusUpdater.StartProcess(Me, "Get Audit Events", Nothing)
                Else
                    MsgBox("Please select the site collection URL to retrieve the audit settings details.", MsgBoxStyle.Exclamation, Pelvera.PELMEDOR.Common.Product._shortName)
                End If
            ElseIf UrlsTabControl.SelectedIndex = 1 Then
                If ConfiguredUrlListBox.SelectedItem IsNot Nothing Then
                    processStatusUpdater.StartProcess(Me, "Get Audit Events", Nothing)
                Else
                    MsgBox("Please select the site collection URL to retrieve the audit settings details.", MsgBoxStyle.Exclamation, Pelvera.PELMEDOR.Common.Product._shortName)
                End If
            End If

            ' Turning on auditInfoLoaded here lets later check box and trimming edits mark the
            ' page dirty.
            auditInfoLoaded = True
            Me.IsDirty = True
            Me.Navigator.IsDirty = True
            wizardContext.IsModified = True
            UrlTextBox.Focus()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePoint Farm Reporter SettingsDialog", "cmdGetAuditInfo_Click()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the View check box, so clicking its label behaves like clicking the box.
    ''' </summary>
    Private Sub ViewLabel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If ViewCheckBox.Checked Then
            ViewCheckBox.Checked = False
        Else
            ViewCheckBox.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' On the add tab the Get button depends on UrlListBox having items; switching to the
    ''' configured tab reloads the saved URL list through the "Audited URLs" process and hides the
    ''' add-only controls.
    ''' </summary>
    Private Sub UrlsTabControl_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UrlsTabControl.SelectedIndexChanged
        Try
            ' Disabled first so each branch only has to enable it when its list has something
            ' usable.
            GetAuditInfoButton.Enabled = False
            If UrlsTabControl.SelectedIndex = 0 Then

                If UrlListBox.Items.Count >= 1 Then
                    GetAuditInfoButton.Enabled = True
                    RemoveButton.Visible = True
                    ApplyToAllCheckBox.Visible = True
                    ApplyToAllCheckBox.Enabled = True
                Else
                    ApplyToAllCheckBox.Visible = True
                    ApplyToAllCheckBox.Enabled = False
                End If

            ElseIf UrlsTabControl.SelectedIndex = 1 Then
                Me.processStatusUpdater.StartProcess(Me, "Audited URLs", Nothing)
                RemoveButton.Visible = False
                ApplyToAllCheckBox.Visible = False
                ' On the configured tab the Get button needs both items and a selection;
                ' ReadWriteUrlList(True) selects the last loaded URL, which normally satisfies
                ' this.
                If ConfiguredUrlListBox.Items.Count >= 1 AndAlso ConfiguredUrlListBox.SelectedItems.Count > 0 Then
                    GetAuditInfoButton.Enabled = True
                End If

            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettings", "URLsTab_SelectedIndexChanged() - Get Site Audit Info", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Enables the Get button once any configured URL is selected; it never disables it here.
    ''' </summary>
    Private Sub ConfiguredUrlListBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConfiguredUrlListBox.SelectedIndexChanged
        If ConfiguredUrlListBox.SelectedItem IsNot Nothing Then
            GetAuditInfoButton.Enabled = True
        End If
    End Sub

    'Applying audit settings to the selected sites
    Public Sub ConfigureAuditSettings()
        ' Reached from the "Update Audit Events" process. On the add tab it configures every
        ' listed URL when Apply To All is checked, or only the selected one; on the configured tab
        ' it configures the selected saved URL. The success box is shown only when no exception
        ' escapes.
        Try
            processStatusUpdater.MarqueeStyle = True

            If UrlsTabControl.SelectedIndex() = 0 Then
                If UrlListBox.Items.Count > 0 Then
                    If ApplyToAllCheckBox.Checked Then
                        For Each siteUrl As String In UrlListBox.Items
                            ConfigureSite(siteUrl)
                        Next
                    Else
                        ' Needs a selected item; Load, AddUrlToList and RemoveButton_Click select
                        ' the last item whenever the list is not empty.
                        currentUrl = UrlListBox.SelectedItem.ToString
                        ConfigureSite(currentUrl)
                    End If
                    ' Apply To All is a one-shot choice and is cleared after each run.
                    ApplyToAllCheckBox.Checked = False
                End If

                '=> Updating Audit Info
            ElseIf UrlsTabControl.SelectedIndex = 1 Then
                If ConfiguredUrlListBox.Items.Count > 0 Then
                    currentUrl = ConfiguredUrlListBox.SelectedItem.ToString()
                    ConfigureSite(currentUrl)
                End If
                '=> Updating Audit Info
            End If

            ' The marquee is turned off on both the success and the error path.
            processStatusUpdater.MarqueeStyle = False
            processStatusUpdater.OnProcessStatusUpdate("Process completed successfully.", 100)
            System.Windows.Forms.MessageBox.Show(Me, "Audit settings for selected site collections configured successfully.", Pelvera.PELMEDOR.Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            processStatusUpdater.MarqueeStyle = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettings", "ConfigureAuditSettings()", "Adding URLs", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens one site collection, writes the chosen audit flags and, for single-site runs, the
    ''' log-trimming settings. On Error Resume Next means failures do not throw; each step checks
    ''' Err.Number, logs, and skips what depends on it. The SPSite is closed and disposed at the end
    ''' in every case.
    ''' </summary>
    Public Sub ConfigureSite(ByVal siteUrl As String)
        On Error Resume Next

        Dim siteAudit As Microsoft.SharePoint.SPAudit = Nothing
        Dim site As Microsoft.SharePoint.SPSite = Nothing

        processStatusUpdater.OnProcessStatusUpdate("Configuring audit settings for '" & siteUrl & "'")

        ' Clears any earlier error so the check after the SPSite constructor sees only its own
        ' failure.
        Err.Clear()

        site = New SPSite(siteUrl)

        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettings", "GetSiteAuditInfo() - Open Site", (Err.Number & vbTab & Err.Description & vbTab & siteUrl))
        ElseIf site IsNot Nothing Then
            'Audit

            siteAudit = site.Audit
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettings", "GetSiteAuditInfo() - Get Site Audit Info", (Err.Number & vbTab & Err.Description & vbTab & siteUrl))
            Else

                ' Only a site whose flags were saved is added to the saved URL list.
                If UpdateAuditEvents(siteAudit) Then
                    ReadWriteUrlList(False)
                End If
                ' Trimming settings are applied only in single-site mode, so Apply To All changes
                ' audit events alone.
                If Not ApplyToAllCheckBox.Checked Then
                    UpdateAuditLogTrimming(site)
                End If
            End If
        End If

        If site IsNot Nothing Then
            site.Close()
            site.Dispose()
            site = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Keeps the saved URL list in the XML file as one row whose Url column holds all URLs joined
    ''' by commas. With loadOnly it fills ConfiguredUrlListBox from that row; otherwise it merges
    ''' new URLs into the row and rewrites the file. Example: stored "a,b", currentUrl "c", Apply To
    ''' All off, so "c" is not in the split array and the row becomes "a,b,c".
    ''' </summary>
    Public Sub ReadWriteUrlList(Optional ByVal loadOnly As Boolean = False)
        Dim rowExists As Boolean = False
        Dim urlText As String = ""
        Dim settingsDataSet As New System.Data.DataSet("AuditSettings")
        Dim urlRow As System.Data.DataRow = Nothing
        Dim urls() As String = Nothing
        Dim urlTable As New System.Data.DataTable("AuditSettingsUrlList")

        Try
            processStatusUpdater.MarqueeStyle = True

            'Open xml
            settingsDataSet.Tables.Add(urlTable)
            ' Defines the table's columns before ReadXml, so the file's rows load into the
            ' expected schema.
            DataTableOperations.GetAuditSettingsFields(urlTable)

            If System.IO.File.Exists(Pelvera.PELMEDOR.Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\AuditSettingsUrlList.xml") Then
                Try
                    processStatusUpdater.OnProcessStatusUpdate("Reading URLs from XML file...")
                    ' A read failure is logged by the inner Catch, leaving rowExists False, so a
                    ' write afterwards adds a new row instead of updating one.
                    settingsDataSet.ReadXml(Pelvera.PELMEDOR.Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\AuditSettingsUrlList.xml")
                    ' Only row 0 is used; the whole list lives in that one comma-separated cell.
                    urlTable = settingsDataSet.Tables("AuditSettingsUrlList")
                    If (urlTable IsNot Nothing) And urlTable.Rows.Count > 0 Then
                        urlRow = urlTable.Rows(0)
                        urlText = urlRow.Item("Url")
                        urls = urlText.Split(","c)

                        If loadOnly Then
                            If (urls.Length > 0) Then
                                For i As Integer = 0 To urls.Length - 1
                                    If Not String.IsNullOrEmpty(urls(i)) Then
                                        ' FindStringExact skips URLs already in the configured
                                        ' list, so reloading when switching tabs does not add
                                        ' duplicates.
                                        If ConfiguredUrlListBox.FindStringExact(urls(i)) < 0 Then
                                            ConfiguredUrlListBox.Items.Add(urls(i))
                                        End If
                                    End If
                                Next
                                ' Loading saved URLs counts as loading audit info: it turns on
                                ' change tracking, marks the page dirty and selects the last URL
                                ' so the Get button can act on it.
                                If ConfiguredUrlListBox.Items.Count > 0 Then
                                    auditInfoLoaded = True
                                    Me.IsDirty = True
                                    wizardContext.IsModified = True
                                    Me.Navigator.IsDirty = True
                                    Me.Navigator.SendInvalidateRequest(Me)
                                    ConfiguredUrlListBox.SelectedIndex = ConfiguredUrlListBox.Items.Count - 1
                                End If
                            End If
                        End If
                    End If
                    ' Set even when the file had no rows; then the write below updates Rows(0),
                    ' which needs an existing row.
                    rowExists = True
                    urlRow = Nothing
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettings", "1-ReadOrWriteAuditSettingsURL()", "Reading URLs", ex.Message)
                End Try
            End If

            'Write info into xml
            If Not loadOnly AndAlso UrlListBox.Items.Count > 0 Then
                processStatusUpdater.OnProcessStatusUpdate("Writing URLs into XML file...")
                If urls IsNot Nothing Then
                    ' Compared against the split stored values, so only a URL not already saved is
                    ' appended.
                    Dim currentUrlIndex As Integer = System.Array.IndexOf(urls, currentUrl)
                    ' With "Apply to all" checked, every URL in UrlListBox that is not yet saved is
                    ' appended, not only the site just configured.
                    If ApplyToAllCheckBox.Checked Then
                        For Each urlItem As Object In UrlListBox.Items
                            If System.Array.IndexOf(urls, urlItem.ToString) < 0 Then
                                urlText = String.Format("{0},{1}", urlText, urlItem.ToString)
                            End If
                        Next
                    Else
                        If currentUrlIndex < 0 Then
                            urlText = urlText + "," + currentUrl
                        End If
                    End If
                Else
                    If ApplyToAllCheckBox.Checked Then
                        For Each urlItem As Object In UrlListBox.Items
                            urlText = String.Format("{0},{1}", urlText, urlItem.ToString)
                        Next
                    Else
                        urlText = urlText + "," + currentUrl
                    End If
                End If

                ' Appending onto an empty urlText leaves a leading comma: with no saved file and
                ' currentUrl "c", urlText becomes ",c" and is trimmed to "c".
                If urlText.StartsWith(",") Then
                    urlText = urlText.Substring(1)
                End If

                If rowExists = True Then
                    urlRow = urlTable.Rows(0)
                    urlTable.Rows(0).Item("Url") = urlText
                Else
                    urlRow = urlTable.NewRow
                    urlRow.Item("Url") = urlText
                    urlTable.Rows.Add(urlRow)
                End If

                ' Writes only the one table back over the same file, replacing its previous
                ' contents.
                settingsDataSet.Tables(0).WriteXml(Pelvera.PELMEDOR.Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\AuditSettingsUrlList.xml")
                processStatusUpdater.OnProcessStatusUpdate("URLs written into XML file.")
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettings", "2-ReadOrWriteAuditSettingsURL()", ex.Message, urlText)

        Finally
            processStatusUpdater.MarqueeStyle = False
            urlText = ""
            urlRow = Nothing
            urlTable = Nothing
            settingsDataSet = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Builds the audit mask from the event check boxes and saves it to the site. With "do not
    ''' overwrite" selected, the site's current flags are the starting point and the checked events
    ''' are added on; otherwise AuditFlag starts at the enum default of zero, so the site's flags
    ''' are replaced by exactly the checked events. Returns False only when Update fails.
    ''' </summary>
    Public Function UpdateAuditEvents(ByVal siteAudit As Microsoft.SharePoint.SPAudit) As Boolean
        Dim succeeded As Boolean = True

        On Error Resume Next
        If siteAudit IsNot Nothing Then
            Dim AuditFlag As Microsoft.SharePoint.SPAuditMaskType
            Err.Clear()
            If DoNotOverwriteRadio.Checked Then
                AuditFlag = siteAudit.AuditFlags
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettings", "UpdateAuditEvents() - Get AuditFlags from auditInfo", (Err.Number & vbTab & Err.Description & vbTab & currentUrl))
                End If
            End If

            ' Some boxes map to two flags: Edit Content Types adds ProfileChange and SchemaChange,
            ' Check In/Out adds both, Copy/Move adds both, and Delete/Restore adds Delete and
            ' Undelete.
            If ViewCheckBox.Checked Then
                AuditFlag = AuditFlag Or SPAuditMaskType.View
            End If

            If EditItemsCheckBox.Checked Then
                AuditFlag = AuditFlag Or SPAuditMaskType.Update
            End If

            If EditContentTypesCheckBox.Checked Then
                AuditFlag = AuditFlag Or SPAuditMaskType.ProfileChange
                AuditFlag = AuditFlag Or SPAuditMaskType.SchemaChange
            End If

            If CheckInOutCheckBox.Checked Then
                AuditFlag = AuditFlag Or SPAuditMaskType.CheckIn
                AuditFlag = AuditFlag Or SPAuditMaskType.CheckOut
            End If

            If CopyMoveCheckBox.Checked Then
                AuditFlag = AuditFlag Or SPAuditMaskType.Copy
                AuditFlag = AuditFlag Or SPAuditMaskType.Move
            End If

            If DeleteRestoreCheckBox.Checked Then
                AuditFlag = AuditFlag Or SPAuditMaskType.Delete
                AuditFlag = AuditFlag Or SPAuditMaskType.Undelete
            End If

            If SearchCheckBox.Checked Then
                AuditFlag = AuditFlag Or SPAuditMaskType.Search
            End If
            If PermissionsCheckBox.Checked Then
                AuditFlag = AuditFlag Or SPAuditMaskType.SecurityChange
            End If

            ' The flags are only assigned here; Update() commits them, and only its error is
            ' cleared beforehand and checked, which decides the return value.
            siteAudit.AuditFlags = AuditFlag
            Err.Clear()
            siteAudit.Update()

            If Err.Number <> 0 Then
                succeeded = False
                ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettings", "UpdateAuditEvents() - Update Audit Events ", (Err.Number & vbTab & Err.Description & vbTab & currentUrl))
            End If
        End If
        Return succeeded
    End Function

    ''' <summary>
    ''' With trimming on, retention is set only from a positive number in the text box and otherwise
    ''' cleared with Nothing, and the report storage location is written through the trimming
    ''' callout. With trimming off, retention is cleared and the storage location is left as it is.
    ''' </summary>
    Private Sub UpdateAuditLogTrimming(ByRef site As Microsoft.SharePoint.SPSite)
        Dim retentionDays As Integer = 0

        Try

            If TrimYesRadio.Checked Then
                site.TrimAuditLog = True

                If Not String.IsNullOrEmpty(Trim$(RetentionTextBox.Text)) Then
                    ' Assigning the trimmed text to an Integer converts it; text that is not
                    ' numeric raises an exception, which the Catch below logs along with the
                    ' current URL.
                    retentionDays = Trim$(RetentionTextBox.Text)

                    If IsNumeric(retentionDays) AndAlso retentionDays > 0 Then
                        site.AuditLogTrimmingRetention = retentionDays
                    Else
                        site.AuditLogTrimmingRetention = Nothing
                    End If
                Else
                    site.AuditLogTrimmingRetention = Nothing
                End If

                AuditLogTrimmingReportCallout.SetAuditReportStorageLocation(site, ReportStoreTextBox.Text)
            Else
                site.TrimAuditLog = False
                site.AuditLogTrimmingRetention = Nothing
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettings", "UpdateAuditLogTrimming()", (ex.Message & vbTab & currentUrl))
        End Try
    End Sub

    ''' <summary>
    ''' Once a cancel is raised, CanCancel is turned off; ProcessStart turns it back on for the next
    ''' process.
    ''' </summary>
    Private Sub processStatusUpdater_ProcessCancel(ByVal sender As Object, ByVal e As Pelvera.Office.Application.UI.ProcessCancelEventArgs) Handles processStatusUpdater.ProcessCancel
        processStatusUpdater.CanCancel = False
        e.Cancel = False
    End Sub

    ''' <summary>
    ''' Central dispatcher for every StartProcess call in this view; a name not listed here does
    ''' nothing.
    ''' </summary>
    Private Sub processStatusUpdater_ProcessStart(ByVal sender As Object, ByVal e As Pelvera.Office.Application.UI.ProcessStartEventArgs) Handles processStatusUpdater.ProcessStart
        processStatusUpdater.CanCancel = True
        If e.ProcessName = "Update Audit Events" Then
            ConfigureAuditSettings()
        ElseIf e.ProcessName = "Get Audit Events" Then
            GetSiteAuditSettings()
        ElseIf e.ProcessName = "Audited URLs" Then
            ReadWriteUrlList(True)
        ElseIf e.ProcessName = "Add URL" Then
            AddUrlToList()
        End If
    End Sub

    'Get Site Audit Info
    Public Sub GetSiteAuditSettings()
        On Error Resume Next
        Dim auditText As String

        Dim siteAudit As Microsoft.SharePoint.SPAudit = Nothing
        Dim site As Microsoft.SharePoint.SPSite = Nothing

        Dim siteUrl As String = ""

        processStatusUpdater.MarqueeStyle = True
        If UrlsTabControl.SelectedIndex = 0 Then
            If UrlListBox.SelectedItem IsNot Nothing Then
                siteUrl = UrlListBox.SelectedItem.ToString
            End If
        ElseIf UrlsTabControl.SelectedIndex = 1 Then
            If ConfiguredUrlListBox.SelectedItem IsNot Nothing Then
                siteUrl = ConfiguredUrlListBox.SelectedItem.ToString
            End If
        End If

        If Not String.IsNullOrEmpty(siteUrl) Then

            processStatusUpdater.OnProcessStatusUpdate("Retrieving audit settings for '" & siteUrl & "'")
            Err.Clear()

            site = New SPSite(siteUrl)

            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettings", "GetSiteAuditSettings() - Open Site", (Err.Number & vbTab & Err.Description & vbTab & siteUrl))
            ElseIf site IsNot Nothing Then
                'Audit
                siteAudit = site.Audit
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettings", "GetSiteAuditSettings() - Get Site Audit Info", (Err.Number & vbTab & Err.Description & vbTab & siteUrl))
                Else
                    With siteAudit
                        ' The mask is turned into text, and SetEventCheckBoxes matches flag names
                        ' within that text.
                        auditText = CommonFunctions2.AuditMaskToString(.AuditFlags)
                    End With

                    SetEventCheckBoxes(auditText)

                End If
            End If
        End If

        'Audit Log Trimming

        LoadAuditLogTrimmingStatus(site)


        If site IsNot Nothing Then
            site.Close()
            site.Dispose()
            site = Nothing
        End If

        processStatusUpdater.MarqueeStyle = False

    End Sub
    ''' <summary>
    ''' Clears all event boxes, then checks each box whose flag names appear in the text. Matching
    ''' is by substring, so a text holding "Undelete" also satisfies the Delete test; both map to
    ''' Delete/Restore, so the result is the same. Several flags map to one box, so for example
    ''' either CheckIn or CheckOut checks Check In/Out.
    ''' </summary>
    Public Sub SetEventCheckBoxes(ByVal auditText As String)
        ClearEventCheckBoxes()

        If auditText.Contains(SPAuditMaskType.Search.ToString()) Then
            SearchCheckBox.Checked = True
        End If
        If auditText.Contains(SPAuditMaskType.Move.ToString()) Then
            CopyMoveCheckBox.Checked = True
        End If
        If auditText.Contains(SPAuditMaskType.Copy.ToString()) Then
            CopyMoveCheckBox.Checked = True
        End If
        If auditText.Contains(SPAuditMaskType.Undelete.ToString()) Then
            DeleteRestoreCheckBox.Checked = True
        End If
        If auditText.Contains(SPAuditMaskType.SecurityChange.ToString()) Then
            PermissionsCheckBox.Checked = True
        End If
        If auditText.Contains(SPAuditMaskType.ChildDelete.ToString()) Then
            DeleteRestoreCheckBox.Checked = True
        End If
        If auditText.Contains(SPAuditMaskType.ProfileChange.ToString()) Then
            EditContentTypesCheckBox.Checked = True
        End If
        If auditText.Contains(SPAuditMaskType.Update.ToString()) Then
            EditItemsCheckBox.Checked = True
        End If
        If auditText.Contains(SPAuditMaskType.Delete.ToString()) Then
            DeleteRestoreCheckBox.Checked = True
        End If
        If auditText.Contains(SPAuditMaskType.View.ToString()) Then
            ViewCheckBox.Checked = True
        End If
        If auditText.Contains(SPAuditMaskType.CheckIn.ToString()) Then
            CheckInOutCheckBox.Checked = True
        End If
        If auditText.Contains(SPAuditMaskType.CheckOut.ToString()) Then
            CheckInOutCheckBox.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Copies a site's trimming state into the controls, enabling the trimming panel only when
    ''' trimming is on; the radio changes also fire TrimRadio_CheckedChanged.
    ''' </summary>
    Public Sub LoadAuditLogTrimmingStatus(ByRef site As Microsoft.SharePoint.SPSite)
        Try
            If site IsNot Nothing Then
                If site.TrimAuditLog Then
                    TrimYesRadio.Checked = True
                    TrimmingPanel.Enabled = True
                    RetentionTextBox.Text = site.AuditLogTrimmingRetention
                    ReportStoreTextBox.Text = AuditLogTrimmingReportCallout.GetAuditReportStorageLocationUrl(site)
                Else
                    TrimNoRadio.Checked = True
                    RetentionTextBox.Text = ""
                    ReportStoreTextBox.Text = ""
                    TrimmingPanel.Enabled = False
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettings", "GetAuditLogTrimmingStatus()", ex.Message)
        End Try
    End Sub

    'Adding URLs into URLList in AddSite Tab
    Private Sub AddUrlToList()
        Try
            Dim siteUrl As String

            processStatusUpdater.MarqueeStyle = True
            processStatusUpdater.OnProcessStatusUpdate("Validating Selected URL...")
            siteUrl = Trim(UrlTextBox.Text)
            ' Strips one trailing slash so the same site typed with and without it is treated as
            ' one entry by DoesUrlExist.
            If siteUrl.EndsWith("/") Then
                siteUrl = Mid(siteUrl, 1, Len(siteUrl) - 1)
            End If

            ' Switches to the add tab because the new URL goes into UrlListBox.
            UrlsTabControl.SelectedIndex = 0
            'Validating Virtual Server URL
            If Not DoesUrlExist(siteUrl) Then
                If CommonFunctions2.IsValidUrl(siteUrl, False, True, Me) Then
                    If CommonFunctions2.IsValidSiteCollectionUrl(siteUrl) Then
                        processStatusUpdater.OnProcessStatusUpdate("Adding URL into ListBox...")
                        UrlListBox.Items.Add(siteUrl)
                        UrlTextBox.Text = ""
                        UrlListBox.SelectedIndex = UrlListBox.Items.Count - 1
                        Me.IsDirty = True
                        Me.Navigator.IsDirty = True
                        wizardContext.IsModified = True
                        Me.Navigator.SendInvalidateRequest(Me)
                    End If
                End If
            End If

            If UrlListBox.Items.Count >= 1 Then
                RemoveButton.Visible = True
                GetAuditInfoButton.Enabled = True
                ApplyToAllCheckBox.Enabled = True
            Else
                RemoveButton.Visible = False
                GetAuditInfoButton.Enabled = False
                GetAuditInfoButton.Enabled = False
                ApplyToAllCheckBox.Enabled = False
            End If

            ' Turns on change tracking even when the URL was rejected.
            auditInfoLoaded = True
            processStatusUpdater.MarqueeStyle = False
            UrlTextBox.Focus()

        Catch ex As Exception
            processStatusUpdater.MarqueeStyle = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettings", "AddURLintoListBox()", "Adding URLs", ex.Message())
        End Try

    End Sub

    ''' <summary>
    ''' Case-insensitive match of siteUrl, minus one trailing slash, against every entry in
    ''' UrlListBox; on a match it stops the marquee and shows a duplicate message, so callers only
    ''' need to act on False. An empty list always gives False.
    ''' </summary>
    Private Function DoesUrlExist(ByVal siteUrl As String) As Boolean
        Dim urlExists As Boolean = False
        Try

            Dim index As Long

            If UrlListBox.Items Is Nothing = False AndAlso UrlListBox.Items.Count > 0 Then

                If siteUrl.EndsWith("/") Then
                    siteUrl = Mid(siteUrl, 1, Len(siteUrl) - 1)
                End If

                For index = 0 To UrlListBox.Items.Count - 1
                    If UrlListBox.Items(CInt(index)).ToString.ToLower = siteUrl.ToLower Then
                        urlExists = True
                        Exit For
                    Else
                        urlExists = False
                    End If
                Next
            End If


            If urlExists Then
                processStatusUpdater.MarqueeStyle = False
                MsgBox("The URL '" & siteUrl & "' is already exists.", MsgBoxStyle.Exclamation, Pelvera.PELMEDOR.Common.Product._shortName)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Auditsettings", "DoesSelectedURLExists()", ex.Message)
        End Try
        Return urlExists
    End Function

    ''' <summary>
    ''' Unchecking the boxes fires AuditEvent_Changed, which marks the page dirty if auditInfoLoaded
    ''' is already on.
    ''' </summary>
    Private Sub ClearEventCheckBoxes()

        CheckInOutCheckBox.Checked = False
        CopyMoveCheckBox.Checked = False
        DeleteRestoreCheckBox.Checked = False
        EditContentTypesCheckBox.Checked = False
        EditItemsCheckBox.Checked = False
        PermissionsCheckBox.Checked = False
        SearchCheckBox.Checked = False
        ViewCheckBox.Checked = False

    End Sub
#End Region

#Region "Change Tracking"


    ''' <summary>
    ''' Each change-tracking handler here marks the view, navigator and wizard context dirty and
    ''' notifies the navigator, but only after audit info is loaded and at least one tab has URLs,
    ''' so setup and reloads do not count as user edits.
    ''' </summary>
    Private Sub OverwriteRadio_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OverwriteRadio.CheckedChanged
        If auditInfoLoaded And (UrlListBox.Items.Count > 0 Or ConfiguredUrlListBox.Items.Count > 0) Then
            Me.IsDirty = True
            Me.Navigator.IsDirty = True
            wizardContext.IsModified = True
            Me.Navigator.SendInvalidateRequest(Me)
        End If
    End Sub

    ''' <summary>
    ''' Handles both trimming radios, keeping the retention and report-store panel enabled only
    ''' while trimming is on.
    ''' </summary>
    Private Sub TrimRadio_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrimYesRadio.CheckedChanged, TrimNoRadio.CheckedChanged
        TrimmingPanel.Enabled = TrimYesRadio.Checked

        If auditInfoLoaded And (UrlListBox.Items.Count > 0 Or ConfiguredUrlListBox.Items.Count > 0) Then
            Me.IsDirty = True
            Me.Navigator.IsDirty = True
            wizardContext.IsModified = True
            Me.Navigator.SendInvalidateRequest(Me)
        End If
    End Sub

    Private Sub TrimmingText_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReportStoreTextBox.TextChanged, RetentionTextBox.TextChanged
        If auditInfoLoaded And (UrlListBox.Items.Count > 0 Or ConfiguredUrlListBox.Items.Count > 0) Then
            Me.IsDirty = True
            Me.Navigator.IsDirty = True
            wizardContext.IsModified = True
            Me.Navigator.SendInvalidateRequest(Me)
        End If
    End Sub
    ''' <summary>
    ''' Picks a report storage location into the text box; that text change also runs
    ''' TrimmingText_TextChanged, and the dirty check is repeated here for when the dialog is
    ''' cancelled.
    ''' </summary>
    Private Sub BrowseReportStoreButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BrowseReportStoreButton.Click
        Dim storeChooser As New SiteUrlDialog(5)

        storeChooser.ShowDialog()

        If storeChooser.DialogResult = System.Windows.Forms.DialogResult.OK Then
            ReportStoreTextBox.Text = storeChooser.FolderPath
        End If
        storeChooser.Close()
        storeChooser.Dispose()
        storeChooser = Nothing

        If auditInfoLoaded And (UrlListBox.Items.Count > 0 Or ConfiguredUrlListBox.Items.Count > 0) Then
            Me.IsDirty = True
            Me.Navigator.IsDirty = True
            wizardContext.IsModified = True
            Me.Navigator.SendInvalidateRequest(Me)
        End If

        Me.Refresh()
    End Sub
    ''' <summary>
    ''' Also runs when the add-tab selection changes, so picking another URL after loading audit
    ''' info marks the page dirty.
    ''' </summary>
    Private Sub AuditEvent_Changed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UrlListBox.SelectedIndexChanged, ViewCheckBox.CheckedChanged, SearchCheckBox.CheckedChanged, PermissionsCheckBox.CheckedChanged, EditItemsCheckBox.CheckedChanged, EditContentTypesCheckBox.CheckedChanged, DeleteRestoreCheckBox.CheckedChanged, CopyMoveCheckBox.CheckedChanged, CheckInOutCheckBox.CheckedChanged
        If auditInfoLoaded Then
            Me.IsDirty = True
            Me.Navigator.IsDirty = True
            wizardContext.IsModified = True
            Me.Navigator.SendInvalidateRequest(Me)
        End If
    End Sub


#End Region

End Class
