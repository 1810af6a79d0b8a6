' Lets the user build, for the current report, a grid of scope and URL pairs, each row chosen with
' level radio buttons (web application, site or list) and a URL that is typed, picked from a
' recent-URL list or browsed, and writes that grid back to the report when the page is left.
' Adding runs AddButton_Click, then the status updater's ProcessStart event, then AddDetails,
' which validates through IsValidInput and the IsValid*Data functions and adds the row with
' AddURLToTheList. The shared _ScopeLevel string carries the chosen scope label into each new row.
' ReportManager.CurrentReport.OutputOption decides which panel, radios and grid columns apply.
Imports System.Web

Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging
Imports Pelvera.Office.Application.UI
Imports WizardTypes

Partial Public Class ScopeAndUrlPage
    Inherits ReportPageBase

    ''' <summary>
    '''     Constructs a new ScopeAndUrlPage. 
    ''' </summary>  
    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' Scope level handed to ScopeEditDialog; ShowScopedialog refreshes it from
    ''' GetReportScopeLevel2 just before each use.
    ''' </summary>
    Dim ScopetoApply As Integer
    ''' <summary>
    ''' Drives the progress display for adding a URL. StartProcess in AddButton_Click leads to the
    ''' ProcessStart handler, which runs AddDetails, and AddDetails polls its cancel flag.
    ''' </summary>
    Private WithEvents processStatusUpdater As ProcessStatusUpdater = New ProcessStatusUpdater(True)

    ''' <summary>
    ''' Scope label written into column 0 of every new row. Radio handlers and
    ''' SetSiteOptionsStatus/SetListOptionsStatus assign it, mostly from a radio's Text with the
    ''' '&amp;' access-key marker removed, and the panel VisibleChanged handlers read it back to
    ''' re-check the matching radio.
    ''' </summary>
    Dim _ScopeLevel As String
    Dim _scopeName As String = String.Empty
    ''' <summary>
    ''' Rows collected by UserSelectionForm, which is handed this same List instance; BeforeLeave
    ''' appends them to the current report's table.
    ''' </summary>
    Dim _dtlist As List(Of System.Data.DataRow) = New List(Of System.Data.DataRow)

    Dim _defaultGroupBy As String = String.Empty
    Dim _taskRunnerStartType As String = String.Empty

    ''' <summary>
    ''' Decoded URL last taken for validation; AddDetails records it in the recent-URL list under
    ''' the matching scope key.
    ''' </summary>
    Dim _selectedUrl As String = ""

    ''' <summary>
    ''' Only a quick format check happens here; the full validation runs later in AddDetails through
    ''' the status updater. CanCancel is set first so the progress display started below offers
    ''' cancelling.
    ''' </summary>
    Private Sub AddButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddButton.Click
        processStatusUpdater.CanCancel = True
        Dim errorMessage As String

        Dim URL As String
        URL = UrlComboBox.Text
        errorMessage = String.Empty
        ' Empty text stops here with a warning and starts nothing.
        If String.IsNullOrEmpty(URL) Then
            errorMessage = "Please select or enter a valid URL."
        Else

            Try
                ' Building a Uri serves only as a format test: an absolute URL passes, while text
                ' such as "server/site" with no scheme raises UriFormatException, whose message is
                ' shown to the user. The object itself is discarded.
                Dim httpURI As New Uri(URL)
            Catch ex As System.UriFormatException
                errorMessage = ex.Message
            End Try
        End If
        If String.IsNullOrEmpty(errorMessage) Then
            ' StartProcess raises ProcessStart, whose handler calls AddDetails; the owning form is
            ' passed as the parent of the progress display.
            processStatusUpdater.StartProcess(Me.FindForm(), "Validating", Nothing)
        Else
            MessageBox.Show(Me, errorMessage, Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Validates the URL entered by the user and adds it to the grid.
    ''' </summary>
    Private Sub AddDetails()
        Try
            ' The cursor change and the grid work below go through BeginInvoke or Invoke, so they
            ' run on the page's UI thread whichever thread raises ProcessStart.
            Me.BeginInvoke(New VoidHandler(Sub() Cursor.Current = Cursors.WaitCursor))
            UpdateProgressStatus("Validating the details")
            processStatusUpdater.CanCancel = True
            UrlComboBox.Text = HttpUtility.UrlDecode(UrlComboBox.Text)
            _selectedUrl = UrlComboBox.Text
            ' IsValidInput shows its own warnings on failure, so a rejected URL skips the rest and
            ' goes straight to the Finally block.
            If IsValidInput() Then

                Dim urlScope As String = String.Empty
                ' The scope key matches the filters in LoadUrlsIntoCombo, so the URL later
                ' reappears in the drop-down under the same radio state: connected list on a List
                ' report gives "List", connected web application on a Web Application report gives
                ' "WebApp", and every other combination gives "Site".
                If ConnectedListOnlyOption.Checked AndAlso ReportManager.CurrentReport.OutputOption = "List" Then
                    urlScope = "List"
                ElseIf ConnectedWebApplicationOption.Checked AndAlso ReportManager.CurrentReport.OutputOption = "Web Application" Then
                    urlScope = "WebApp"
                Else
                    urlScope = "Site"
                End If

                ' The URL is stored in the recent list before the cancel check, so a cancelled add
                ' is still remembered.
                MruMaintainer.AddToMruList(_selectedUrl, urlScope)

                If processStatusUpdater.IsCancelRequested Then
                    processStatusUpdater.CancelProcess()
                Else
                    ' Invoke waits until the UI thread has added and sized the row, so the Finally
                    ' block's queued work comes only after it.
                    Me.Invoke(New VoidHandler(Sub()
                                                  AddURLToTheList(UrlComboBox.Text)
                                                  ' PendingCount is raised here and lowered by
                                                  ' RemoveButton_Click; BeforeEnter resets it to zero
                                                  ' on each visit.
                                                  ReportManager.PendingCount = ReportManager.PendingCount + 1
                                                  SetGridColumnsWidth()
                                                  ScopeAndUrlGrid.AutoResizeColumns()
                                                  ScopeAndUrlGrid.AutoResizeRows()
                                                  ' A cancel seen at this point leaves the newly added
                                                  ' row in the grid and only skips the column sizing
                                                  ' that follows.
                                                  If processStatusUpdater.IsCancelRequested Then
                                                      processStatusUpdater.CancelProcess()
                                                      Return
                                                  End If
                                                  Dim i As Integer
                                                  Try
                                                      ' Each column is first sized to all its cells, then
                                                      ' the grid is switched to Fill; the same sequence
                                                      ' follows every dialog on this page.
                                                      For i = 0 To ScopeAndUrlGrid.Columns.Count - 1
                                                          ScopeAndUrlGrid.Columns(i).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                                                      Next
                                                  Catch Excp As Exception
                                                      ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "listMetadataFormat.ShowDialog() - auto sizing columns", Err.Number & vbTab & Err.Description)
                                                  End Try
                                                  ScopeAndUrlGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                                              End Sub))
                End If
            End If


        Catch ex As Exception
            ' Any failure is only logged; this method shows the user no message of its own.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PRScopeandURLPage", "AddDetails()", ex.Message)

        Finally
            ' Runs on success, rejection, cancel and failure alike, returning focus to the URL box
            ' and restoring the normal cursor.
            Me.BeginInvoke(New VoidHandler(Sub()
                                               UrlComboBox.Focus()
                                               Cursor.Current = Cursors.Default
                                           End Sub))
        End Try
    End Sub

    ''' <summary>
    ''' CheckedChanged fires for the radio being cleared as well as the one being set, so this runs
    ''' twice per switch and the run with the new radio checked decides _ScopeLevel. The literals
    ''' here are the ones SitePanel_GotFocus compares against.
    ''' </summary>
    Private Sub RadioButton1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles AllSitesInWebApplicationOption.CheckedChanged, ConnectedSiteOnlyOption.CheckedChanged, ConnectedAndSubSitesOption.CheckedChanged
        If AllSitesInWebApplicationOption.Checked = True Then
            _ScopeLevel = "All sites in web application"

        ElseIf ConnectedAndSubSitesOption.Checked = True Then
            _ScopeLevel = "Connected site and its sub-sites"

        ElseIf ConnectedSiteOnlyOption.Checked = True Then
            _ScopeLevel = "Connected site only"

        End If
        ' The recent-URL list is reloaded because its scope filter depends on the radio state.
        LoadUrlsIntoCombo()
    End Sub

    ''' <summary>
    ''' Runs after BeforeEnter has rebuilt the grid; it turns on the row buttons when rows exist and
    ''' decides the metadata and user-settings buttons from the first selected row.
    ''' </summary>
    Private Sub ScopeandURLPage_AfterEnter(ByVal page As ReportPageBase) Handles Me.AfterEnter
        ConnectedListOnlyOption.Focus()
        If ScopeAndUrlGrid.Rows.Count > 0 Then
            EditButton.Enabled = True
            RemoveButton.Enabled = True
            ApplyToButton.Enabled = True
            If ScopeAndUrlGrid.Rows.Count > 0 Then
                Dim i As Integer
                If ScopeAndUrlGrid.SelectedRows.Count > 0 AndAlso ScopeAndUrlGrid.SelectedRows(0).Index >= 0 Then
                    If ScopeAndUrlGrid.Columns("Name").Visible Then
                        ' A row whose Name is "Not Applicable", which AddURLToTheList writes for
                        ' connected-list rows while the metadata button is hidden, disables the
                        ' metadata button; UCase makes the match case-blind.
                        If UCase(ScopeAndUrlGrid.Item("Name", ScopeAndUrlGrid.SelectedRows(0).Index).Value) = "NOT APPLICABLE" Then
                            MetadataFormatButton.Enabled = False
                        Else
                            MetadataFormatButton.Enabled = True
                        End If
                    End If
                    ' The user settings button is enabled only while the Accounts column shows,
                    ' which RowsAdded and ShowReportColumns arrange for the effective-permissions
                    ' reports.
                    If ScopeAndUrlGrid.Columns("Accounts").Visible Then
                        UserSettingsButton.Enabled = True
                    End If
                End If
                SetGridColumnsWidth()
                ScopeAndUrlGrid.AutoResizeColumns()
                ScopeAndUrlGrid.AutoResizeRows()
                Cursor.Current = Cursors.Default
                Try
                    For i = 0 To ScopeAndUrlGrid.Columns.Count - 1
                        ScopeAndUrlGrid.Columns(i).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                    Next
                Catch Excp As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "prscopepageAfterenter.ShowDialog() - auto sizing columns", Err.Number & vbTab & Err.Description)
                End Try
                ScopeAndUrlGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            End If
        End If

        ' A report loaded from file is identified by ReportType instead of ReportName; both
        ' effective-permissions list reports hide the list template button either way.
        If Not DatabaseManager.ReportLoadedFromFile Then
            If String.Equals(ReportManager.CurrentReport.ReportName, "Effective Permissions of lists") Or String.Equals(ReportManager.CurrentReport.ReportName, "Effective Permissions of list items") Then
                ListTemplateButton.Visible = False
            End If
        Else
            If String.Equals(ReportManager.CurrentReport.ReportType, "Effective Permissions of lists") Or String.Equals(ReportManager.CurrentReport.ReportType, "Effective Permissions of list items") Then
                ListTemplateButton.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Order matters here: the columns must exist before any are hidden or filled, the radios must
    ''' be set before LoadUrlsIntoCombo filters by them, and rows are reloaded before
    ''' ShowReportColumns settles the final visibility.
    ''' </summary>
    Private Sub ScopeandURLPage_BeforeEnter(ByVal page As ReportPageBase) Handles Me.BeforeEnter
        ' PendingCount counts rows added minus rows removed during this visit to the page.
        ReportManager.PendingCount = 0
        If Not DatabaseManager.ReportLoadedFromFile Then
            ReportNameLabel.Text = ReportManager.CurrentReport.ReportName
        Else
            ReportNameLabel.Text = ReportManager.CurrentReport.ReportType
        End If
        AddColumnsToScopeAndURLGrid()
        Dim ReportRow As Integer
        Try
            ' Only the panel for the report's output level is shown, and each branch hides the
            ' grid columns and buttons that do not apply to that level.
            If ReportManager.CurrentReport.OutputOption = "Web Application" Then
                WebApplicationPanel.Visible = True
                SitePanel.Visible = False
                ListPanel.Visible = False
                ListTemplateButton.Visible = False
                ' Managed Metadata Collection cannot target all web applications; IsValidInput
                ' also checks its URLs with the site rules instead of the web application rules.
                If ReportManager.CurrentReport.ReportName = "Managed Metadata Collection" Then
                    AllWebApplicationsOption.Enabled = False
                    ConnectedWebApplicationOption.Enabled = True
                Else
                    AllWebApplicationsOption.Enabled = True
                End If
                ScopeAndUrlGrid.Columns("ListTemplate").Visible = False
                ScopeAndUrlGrid.Columns("Accounts").Visible = False
                MetadataFormatButton.Visible = False
                ScopeAndUrlGrid.Columns("Name").Visible = False
                ScopeAndUrlGrid.Columns("Metadata Settings").Visible = False
                UserSettingsButton.Visible = False
                WebApplicationPanel.Focus()
                ' While ScheduleEnabled is false the scope defaults to the connected web
                ' application; the radio Click and URL text handlers set it true, which skips
                ' these defaults.
                If DatabaseManager.ScheduleEnabled = False Then
                    _ScopeLevel = "Connected web application only"
                End If
            ElseIf ReportManager.CurrentReport.OutputOption = "Site" Then
                WebApplicationPanel.Visible = False
                SitePanel.Visible = True
                ListPanel.Visible = False
                ListTemplateButton.Visible = False
                ScopeAndUrlGrid.Columns("ListTemplate").Visible = False
                SitePanel.Focus()
                ScopeAndUrlGrid.Columns("Accounts").Visible = False
                SetSiteOptionsStatus()
                MetadataFormatButton.Visible = False
                ScopeAndUrlGrid.Columns("Name").Visible = False
                ScopeAndUrlGrid.Columns("Metadata Settings").Visible = False
            ElseIf ReportManager.CurrentReport.OutputOption = "List" Then
                WebApplicationPanel.Visible = False
                SitePanel.Visible = False
                ListPanel.Visible = True
                ListTemplateButton.Visible = True
                ListPanel.Focus()
                ScopeAndUrlGrid.Columns("Accounts").Visible = False
                ' For List reports the list template column is shown here only when rows already
                ' exist; with an empty grid RowsAdded shows it once the first row arrives.
                If ScopeAndUrlGrid.Rows.Count > 0 Then
                    ScopeAndUrlGrid.Columns("ListTemplate").Visible = True
                    If ReportManager.CurrentReport.ReportName = "List Item Metadata" Then
                        ScopeAndUrlGrid.Columns("Metadata Settings").Visible = True
                        ScopeAndUrlGrid.Columns("Name").Visible = True
                        MetadataFormatButton.Visible = True
                        MetadataFormatButton.Enabled = True
                    End If
                End If
                SetListOptionsStatus()
            End If
            ' Loaded after the radio defaults are set, since the recent-URL filter reads them.
            LoadUrlsIntoCombo()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "ScopeandURLPage_BeforeEnter()", ex.Message)
        End Try
        ' When defaults apply, the URL box is cleared and re-enabled, undoing the lock left by
        ' choosing all web applications.
        If DatabaseManager.ScheduleEnabled = False Then
            UrlComboBox.Text = ""
            UrlComboBox.Enabled = True
            BrowseButton.Enabled = True
        End If
        Try
            ' Rows are rebuilt from the report's ScopeAndUrlTable by position: table columns 0 to
            ' 11 map to Scope, URL, List Template, Group By, Collect Data For, Days, Criteria,
            ' Metadata Settings, Name, Accounts, Start Date and End Date, the order
            ' AddColumnsToScopeAndURLGrid creates them in. A table with fewer than 12 columns
            ' raises, and rows copied before the error stay in the grid.
            ScopeAndUrlGrid.Rows.Clear()
            For ReportRow = 0 To ReportManager.CurrentReport.ScopeAndUrlTable.Rows.Count - 1
                ' Each increment raises RowsAdded, which makes the scope, URL and report-specific
                ' columns visible.
                ScopeAndUrlGrid.RowCount += 1
                ScopeAndUrlGrid.Item(0, ReportRow).Value = ReportManager.CurrentReport.ScopeAndUrlTable.Rows(ReportRow).Item(0).ToString
                ScopeAndUrlGrid.Item(1, ReportRow).Value = ReportManager.CurrentReport.ScopeAndUrlTable.Rows(ReportRow).Item(1).ToString
                ScopeAndUrlGrid.Item(2, ReportRow).Value = ReportManager.CurrentReport.ScopeAndUrlTable.Rows(ReportRow).Item(2).ToString
                ScopeAndUrlGrid.Item(3, ReportRow).Value = ReportManager.CurrentReport.ScopeAndUrlTable.Rows(ReportRow).Item(3).ToString
                ScopeAndUrlGrid.Item(4, ReportRow).Value = ReportManager.CurrentReport.ScopeAndUrlTable.Rows(ReportRow).Item(4).ToString
                ScopeAndUrlGrid.Item(5, ReportRow).Value = ReportManager.CurrentReport.ScopeAndUrlTable.Rows(ReportRow).Item(5).ToString
                ScopeAndUrlGrid.Item(6, ReportRow).Value = ReportManager.CurrentReport.ScopeAndUrlTable.Rows(ReportRow).Item(6).ToString
                ScopeAndUrlGrid.Item(7, ReportRow).Value = ReportManager.CurrentReport.ScopeAndUrlTable.Rows(ReportRow).Item(7).ToString
                ScopeAndUrlGrid.Item(8, ReportRow).Value = ReportManager.CurrentReport.ScopeAndUrlTable.Rows(ReportRow).Item(8).ToString
                ScopeAndUrlGrid.Item(9, ReportRow).Value = ReportManager.CurrentReport.ScopeAndUrlTable.Rows(ReportRow).Item(9).ToString
                ScopeAndUrlGrid.Item(10, ReportRow).Value = ReportManager.CurrentReport.ScopeAndUrlTable.Rows(ReportRow).Item(10).ToString
                ScopeAndUrlGrid.Item(11, ReportRow).Value = ReportManager.CurrentReport.ScopeAndUrlTable.Rows(ReportRow).Item(11).ToString
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "ScopeandURLPage_BeforeEnter()- Load report details into grid", ex.Message)
        End Try
        ' These six columns are only carried between the grid and the report table; nothing on
        ' this page makes them visible.
        ScopeAndUrlGrid.Columns("GroupBy").Visible = False
        ScopeAndUrlGrid.Columns("CollectDataFor").Visible = False
        ScopeAndUrlGrid.Columns("StartDate").Visible = False
        ScopeAndUrlGrid.Columns("EndDate").Visible = False
        ScopeAndUrlGrid.Columns("Days").Visible = False
        ScopeAndUrlGrid.Columns("Criteria").Visible = False
        ' Widths are set even with no rows, so the columns start at header-based widths.
        SetGridColumnsWidth()
        Try
            If ScopeAndUrlGrid.Rows.Count > 0 Then
                If ScopeAndUrlGrid.SelectedRows.Count > 0 AndAlso ScopeAndUrlGrid.SelectedRows(0).Index >= 0 Then
                    ' The list template button follows the selected row: disabled for "Not
                    ' Applicable" rows and whenever the column is hidden.
                    If UCase(ScopeAndUrlGrid.Item("ListTemplate", ScopeAndUrlGrid.SelectedRows(0).Index).Value) = "NOT APPLICABLE" Then
                        ListTemplateButton.Enabled = False

                    ElseIf ScopeAndUrlGrid.Columns("ListTemplate").Visible Then
                        ListTemplateButton.Enabled = True
                    Else
                        ListTemplateButton.Enabled = False
                    End If
                End If
                SetGridColumnsWidth()
                ScopeAndUrlGrid.AutoResizeColumns()
                ScopeAndUrlGrid.AutoResizeRows()
                Dim i As Integer
                Try
                    For i = 0 To ScopeAndUrlGrid.Columns.Count - 1
                        ScopeAndUrlGrid.Columns(i).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                    Next
                Catch Excp As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "listMetadataFormat.ShowDialog() - auto sizing columns", Err.Number & vbTab & Err.Description)
                End Try
                ScopeAndUrlGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            End If
        Catch Excp As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "ScopeandURLPage_BeforeEnter()", Excp.Message)
        End Try
        ' Runs last so the report's columns are visible after the hiding above; it only turns
        ' columns on.
        ShowReportColumns()
    End Sub

    ''' <summary>
    '''     Stores the grid contents into the current report before the page is left.
    ''' </summary>
    Private Sub ScopeAndUrlPage_BeforeLeave(ByVal page As ReportPageBase) Handles Me.BeforeLeave
        ' The grid is written to the report table first, then rows gathered by the user selection
        ' dialog are appended.
        ReportManager.UpdateValuesToReportTable(ReportManager.CurrentReport, ScopeAndUrlGrid)
        ReportManager.AddRowsToReportTable(ReportManager.CurrentReport, _dtlist)
    End Sub

    ''' <summary>
    '''     This eventhandler will allow the user to edit the selected scope and URL. 
    ''' </summary> 
    Private Sub EditButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EditButton.Click
        ' Edits happen only through the scope dialog, because the grid is in EditProgrammatically
        ' mode.
        ShowScopedialog()
        SetGridColumnsWidth()
        ScopeAndUrlGrid.AutoResizeColumns()
        ScopeAndUrlGrid.AutoResizeRows()
        Dim i As Integer
        Try
            For i = 0 To ScopeAndUrlGrid.Columns.Count - 1
                ScopeAndUrlGrid.Columns(i).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
            Next
        Catch Excp As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "listMetadataFormat.ShowDialog() - auto sizing columns", Err.Number & vbTab & Err.Description)
        End Try
        ScopeAndUrlGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

    End Sub

    ''' <summary>
    '''     This eventhandler will allow the user to remove either site or list information. 
    ''' </summary>
    Private Sub RemoveButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoveButton.Click
        ' Only the first selected row is removed.
        Dim SelectedIndex As Integer
        Try
            If ScopeAndUrlGrid.SelectedRows.Count > 0 Then
                SelectedIndex = ScopeAndUrlGrid.SelectedRows(0).Index
                If ScopeAndUrlGrid.Rows.Count > 0 Then
                    ' Removing raises RowsRemoved, which recomputes the visible columns and hides
                    ' the main ones once the grid is empty.
                    ScopeAndUrlGrid.Rows.RemoveAt(SelectedIndex)
                    ReportManager.PendingCount = ReportManager.PendingCount - 1
                Else
                    Exit Sub
                End If
                If ScopeAndUrlGrid.Rows.Count > 0 Then
                    EditButton.Enabled = True
                    RemoveButton.Enabled = True
                    ApplyToButton.Enabled = True

                    ' The selection moves to the row above; when the first row was removed, the
                    ' row that moved up into index 0 is selected. Example: removing row 2 of four
                    ' selects row 1; removing row 0 selects the former row 1, now row 0.
                    If SelectedIndex > 0 Then
                        ScopeAndUrlGrid.Rows(SelectedIndex - 1).Selected = True
                    Else
                        ScopeAndUrlGrid.Rows(SelectedIndex).Selected = True
                    End If
                Else
                    ' With the grid empty every row-level button is disabled.
                    EditButton.Enabled = False
                    RemoveButton.Enabled = False
                    ApplyToButton.Enabled = False
                    MetadataFormatButton.Enabled = False
                    UserSettingsButton.Enabled = False
                End If
                SetGridColumnsWidth()
                ShowReportColumns()
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "cmdRemove_Click() - Removing a report", ex.Message)
        End Try
    End Sub


    ''' <summary>
    '''     This eventhandler will allow the user to apply selected item properties to other items in the grid. 
    ''' </summary>
    Private Sub ApplyToButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ApplyToButton.Click
        ' DoesPageContainValidData4 runs first, so any URL still in the box is submitted and the
        ' grid is saved to the report table before the dialog opens; if it returns False no dialog
        ' appears.
        If DoesPageContainValidData4() Then
            Dim frmApplyTo As ApplyToDialog
            Try
                ' The dialog receives the output level and the page key "ScopeandURL"; an OK
                ' result only marks the report dirty here, and the grid is resized afterwards
                ' whatever the result.
                frmApplyTo = New ApplyToDialog(ReportManager.CurrentReport.OutputOption, "ScopeandURL")
                Using frmApplyTo
                    frmApplyTo.ShowDialog()

                    If frmApplyTo.DialogResult = Windows.Forms.DialogResult.OK Then
                        ReportManager.IsDirty = True
                    End If
                End Using
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "cmdApplyTo_Click()", ex.Message)
            End Try
            SetGridColumnsWidth()
            ScopeAndUrlGrid.AutoResizeColumns()
            ScopeAndUrlGrid.AutoResizeRows()
            Dim i As Integer
            Try
                For i = 0 To ScopeAndUrlGrid.Columns.Count - 1
                    ScopeAndUrlGrid.Columns(i).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                Next
            Catch Excp As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "listMetadataFormat.ShowDialog() - auto sizing columns", Err.Number & vbTab & Err.Description)
            End Try
            ScopeAndUrlGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        End If

    End Sub

    ''' <summary>
    ''' The selected row's template name is handed to the dialog and written back only on OK;
    ''' without a selected row no dialog is shown, but the grid is still resized.
    ''' </summary>
    Private Sub ListTemplateButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListTemplateButton.Click
        Dim listTemplate As ListTemplateDialog
        Dim i As Integer
        Try
            listTemplate = New ListTemplateDialog

            Using listTemplate

                If ScopeAndUrlGrid.SelectedRows.Count > 0 Then
                    listTemplate.TemplateName = CStr(ScopeAndUrlGrid.SelectedRows(0).Cells("ListTemplate").Value)
                    listTemplate.ShowDialog()
                    If listTemplate.DialogResult = Windows.Forms.DialogResult.OK Then
                        ScopeAndUrlGrid.Item("ListTemplate", ScopeAndUrlGrid.SelectedRows(0).Index).Value = listTemplate.TemplateName
                    End If
                End If
            End Using
            SetGridColumnsWidth()
            ScopeAndUrlGrid.AutoResizeColumns()
            ScopeAndUrlGrid.AutoResizeRows()
            Try
                For i = 0 To ScopeAndUrlGrid.Columns.Count - 1
                    ScopeAndUrlGrid.Columns(i).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                Next
            Catch Excp As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "listMetadataFormat.ShowDialog() - auto sizing columns", Err.Number & vbTab & Err.Description)
            End Try
            ScopeAndUrlGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "cmdListTemplate_Click()", ex.Message)
        End Try

    End Sub

    ''' <summary>
    '''     Enables the List Template button according to the scope of the current row.
    ''' </summary>
    Private Sub ScopeAndUrlGrid_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Only List reports are affected. The button is enabled for the two all-lists scopes and
        ' disabled for connected list only or any other text; the comparison is exact and
        ' case-sensitive.
        If ReportManager.CurrentReport.OutputOption = "List" Then
            If ScopeAndUrlGrid.CurrentRow.Cells("ScopeColumn").Value = "Connected list only" Then
                ListTemplateButton.Enabled = False
            ElseIf ScopeAndUrlGrid.CurrentRow.Cells("ScopeColumn").Value = "All lists in the connected site" Or ScopeAndUrlGrid.CurrentRow.Cells("ScopeColumn").Value = "All lists in the connected site and its sub-sites" Then
                ListTemplateButton.Enabled = True
            Else
                ListTemplateButton.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    '''     Sets the width of the visible grid columns from the length of their contents.
    ''' </summary>
    Private Sub SetGridColumnsWidth()
        ' Widths are estimated at 6 pixels per character of the longest text among the header and
        ' the cell values, with a floor of 10 characters.
        Dim collectDataForWidth, criteriaWidth, daysWidth, endDateWidth, groupByWidth, listTemplateWidth, metadataSettingsWidth, scopeWidth, startDateWidth, urlWidth, accountsWidth, nameWidth, i As Integer
        Try
            ' Scope and URL are measured whatever their visibility; the other columns only when
            ' visible, and hidden ones keep their previous width.
            scopeWidth = ScopeAndUrlGrid.Columns("ScopeColumn").HeaderText.Length
            listTemplateWidth = ScopeAndUrlGrid.Columns("ListTemplate").HeaderText.Length
            urlWidth = ScopeAndUrlGrid.Columns("URL").HeaderText.Length
            groupByWidth = ScopeAndUrlGrid.Columns("GroupBy").HeaderText.Length
            collectDataForWidth = ScopeAndUrlGrid.Columns("CollectDataFor").HeaderText.Length
            startDateWidth = ScopeAndUrlGrid.Columns("StartDate").HeaderText.Length
            endDateWidth = ScopeAndUrlGrid.Columns("EndDate").HeaderText.Length
            daysWidth = ScopeAndUrlGrid.Columns("Days").HeaderText.Length
            criteriaWidth = ScopeAndUrlGrid.Columns("Criteria").HeaderText.Length
            nameWidth = ScopeAndUrlGrid.Columns("Name").HeaderText.Length
            metadataSettingsWidth = ScopeAndUrlGrid.Columns("Metadata Settings").HeaderText.Length
            accountsWidth = ScopeAndUrlGrid.Columns("Accounts").HeaderText.Length
            ' Cell lengths are read through late binding, so a measured cell holding Nothing
            ' raises; the error is logged and, since widths are assigned after the loop, no width
            ' changes.
            For i = 0 To ScopeAndUrlGrid.Rows.Count - 1
                If scopeWidth < ScopeAndUrlGrid.Item("ScopeColumn", i).Value.length Then
                    scopeWidth = ScopeAndUrlGrid.Item("ScopeColumn", i).Value.length
                End If
                If ScopeAndUrlGrid.Columns("ListTemplate").Visible AndAlso listTemplateWidth < ScopeAndUrlGrid.Item("ListTemplate", i).Value.length Then
                    listTemplateWidth = ScopeAndUrlGrid.Item("ListTemplate", i).Value.length
                End If
                If urlWidth < ScopeAndUrlGrid.Item("URL", i).Value.length Then
                    urlWidth = ScopeAndUrlGrid.Item("URL", i).Value.length
                End If
                If ScopeAndUrlGrid.Columns("GroupBy").Visible AndAlso groupByWidth < ScopeAndUrlGrid.Item("GroupBy", i).Value.length Then
                    groupByWidth = ScopeAndUrlGrid.Item("GroupBy", i).Value.length
                End If
                If ScopeAndUrlGrid.Columns("CollectDataFor").Visible AndAlso collectDataForWidth < ScopeAndUrlGrid.Item("CollectDataFor", i).Value.length Then
                    collectDataForWidth = ScopeAndUrlGrid.Item("CollectDataFor", i).Value.length
                End If
                If ScopeAndUrlGrid.Columns("StartDate").Visible AndAlso startDateWidth < ScopeAndUrlGrid.Item("StartDate", i).Value.length Then
                    startDateWidth = ScopeAndUrlGrid.Item("StartDate", i).Value.length
                End If
                If ScopeAndUrlGrid.Columns("EndDate").Visible AndAlso endDateWidth < ScopeAndUrlGrid.Item("EndDate", i).Value.length Then
                    endDateWidth = ScopeAndUrlGrid.Item("EndDate", i).Value.length
                End If
                If ScopeAndUrlGrid.Columns("Days").Visible AndAlso daysWidth < ScopeAndUrlGrid.Item("Days", i).Value.length Then
                    daysWidth = ScopeAndUrlGrid.Item("Days", i).Value.length
                End If
                If ScopeAndUrlGrid.Columns("Criteria").Visible AndAlso criteriaWidth < ScopeAndUrlGrid.Item("Criteria", i).Value.length Then
                    criteriaWidth = ScopeAndUrlGrid.Item("Criteria", i).Value.length
                End If
                If ScopeAndUrlGrid.Columns("Metadata Settings").Visible AndAlso metadataSettingsWidth < ScopeAndUrlGrid.Item("Metadata Settings", i).Value.length Then
                    metadataSettingsWidth = ScopeAndUrlGrid.Item("Metadata Settings", i).Value.length
                End If
                If ScopeAndUrlGrid.Columns("Name").Visible AndAlso nameWidth < ScopeAndUrlGrid.Item("Name", i).Value.length Then
                    nameWidth = ScopeAndUrlGrid.Item("Name", i).Value.length
                End If
                If ScopeAndUrlGrid.Columns("Accounts").Visible AndAlso accountsWidth < ScopeAndUrlGrid.Item("Accounts", i).Value.length Then
                    accountsWidth = ScopeAndUrlGrid.Item("Accounts", i).Value.length
                End If
            Next
            scopeWidth = IIf(scopeWidth < 10, 10, scopeWidth)
            urlWidth = IIf(urlWidth < 10, 10, urlWidth)
            ScopeAndUrlGrid.Columns("ScopeColumn").Width = 6 * scopeWidth
            If ScopeAndUrlGrid.Columns("ListTemplate").Visible Then
                listTemplateWidth = IIf(listTemplateWidth < 10, 10, listTemplateWidth)
                ScopeAndUrlGrid.Columns("ListTemplate").Width = 6 * listTemplateWidth
            End If
            ScopeAndUrlGrid.Columns("URL").Width = 6 * urlWidth
            If ScopeAndUrlGrid.Columns("GroupBy").Visible Then
                groupByWidth = IIf(groupByWidth < 10, 10, groupByWidth)
                ScopeAndUrlGrid.Columns("GroupBy").Width = 6 * groupByWidth
            End If
            If ScopeAndUrlGrid.Columns("CollectDataFor").Visible Then
                collectDataForWidth = IIf(collectDataForWidth < 10, 10, collectDataForWidth)
                ScopeAndUrlGrid.Columns("CollectDataFor").Width = 6 * collectDataForWidth
            End If
            If ScopeAndUrlGrid.Columns("StartDate").Visible Then
                startDateWidth = IIf(startDateWidth < 10, 10, startDateWidth)
                ScopeAndUrlGrid.Columns("StartDate").Width = 6 * startDateWidth
            End If
            If ScopeAndUrlGrid.Columns("EndDate").Visible Then
                endDateWidth = IIf(endDateWidth < 10, 10, endDateWidth)
                ScopeAndUrlGrid.Columns("EndDate").Width = 6 * endDateWidth
            End If
            If ScopeAndUrlGrid.Columns("Days").Visible Then
                daysWidth = IIf(daysWidth < 10, 10, daysWidth)
                ScopeAndUrlGrid.Columns("Days").Width = 6 * daysWidth
            End If
            If ScopeAndUrlGrid.Columns("Criteria").Visible Then
                criteriaWidth = IIf(criteriaWidth < 10, 10, criteriaWidth)
                ScopeAndUrlGrid.Columns("Criteria").Width = 6 * criteriaWidth
            End If
            If ScopeAndUrlGrid.Columns("Metadata Settings").Visible Then
                metadataSettingsWidth = IIf(metadataSettingsWidth < 10, 10, metadataSettingsWidth)
                ScopeAndUrlGrid.Columns("Metadata Settings").Width = 6 * metadataSettingsWidth
            End If
            If ScopeAndUrlGrid.Columns("Name").Visible Then
                nameWidth = IIf(nameWidth < 10, 10, nameWidth)
                ScopeAndUrlGrid.Columns("Name").Width = 6 * nameWidth
            End If
            If ScopeAndUrlGrid.Columns("Accounts").Visible Then
                accountsWidth = IIf(accountsWidth < 10, 10, accountsWidth)
                ScopeAndUrlGrid.Columns("Accounts").Width = 6 * accountsWidth
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "SetGridColumnsWidth()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    '''     Adds the columns to the Scope and URL grid.
    ''' </summary>
    Private Sub AddColumnsToScopeAndURLGrid()
        ' EditProgrammatically stops users typing into cells, so every change goes through the
        ' dialogs and code on this page.
        Try
            ScopeAndUrlGrid.EditMode = DataGridViewEditMode.EditProgrammatically
            With ScopeAndUrlGrid.Columns
                ' Columns are created once; later calls only reset visibility. The names are the
                ' keys used everywhere else, and the creation order fixes the numeric indexes 0 to
                ' 11 used by BeforeEnter and AddURLToTheList.
                If .Count = 0 Then
                    .Add("ScopeColumn", "Scope")
                    .Add("URL", "URL")
                    .Add("ListTemplate", "List Template")
                    .Add("GroupBy", "Group By")
                    .Add("CollectDataFor", "Collect Data For")
                    .Add("Days", "Days")
                    .Add("Criteria", "Criteria")
                    .Add("Metadata Settings", "Metadata Settings")
                    .Add("Name", "Name")
                    .Add("Accounts", "Accounts")
                    .Add("StartDate", "Start Date")
                    .Add("EndDate", "End Date")
                End If
            End With
            ScopeAndUrlGrid.ColumnHeadersVisible = True
            ScopeAndUrlGrid.AllowUserToResizeColumns = True
            ScopeAndUrlGrid.AllowUserToAddRows = False
            ScopeAndUrlGrid.AllowUserToDeleteRows = False
            ScopeAndUrlGrid.ScrollBars = ScrollBars.Both
            ScopeAndUrlGrid.RowHeadersVisible = False
            ScopeAndUrlGrid.Columns("ListTemplate").Visible = False
            ScopeAndUrlGrid.Columns("GroupBy").Visible = False
            ScopeAndUrlGrid.Columns("CollectDataFor").Visible = False
            ScopeAndUrlGrid.Columns("StartDate").Visible = False
            ScopeAndUrlGrid.Columns("EndDate").Visible = False
            ScopeAndUrlGrid.Columns("Days").Visible = False
            ScopeAndUrlGrid.Columns("Criteria").Visible = False
            ScopeAndUrlGrid.Columns("Name").Visible = False
            ScopeAndUrlGrid.Columns("Metadata Settings").Visible = False
            ScopeAndUrlGrid.Columns("Accounts").Visible = False
            ' With no rows even Scope and URL are hidden; RowsAdded shows them when the first row
            ' arrives.
            If ScopeAndUrlGrid.Rows.Count = 0 Then
                ScopeAndUrlGrid.Columns("ScopeColumn").Visible = False
                ScopeAndUrlGrid.Columns("URL").Visible = False
                ScopeAndUrlGrid.Columns("ListTemplate").Visible = False
                ScopeAndUrlGrid.Columns("Name").Visible = False
                ScopeAndUrlGrid.Columns("Metadata Settings").Visible = False
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "AddColumnsToScopeAndURLGrid() - adding Columns", ex.Message)
        End Try
    End Sub

    ''' <summary>
    '''     Adds the URL with the selected scope to the grid unless it is already there. 
    ''' </summary>
    Private Sub AddURLToTheList(ByVal tmpScopeURL As String)


        Dim tmpScopeAndURL As String
        tmpScopeAndURL = Trim(tmpScopeURL)
        Try
            If UCase(ReportManager.GetReportScopeLevel(ReportManager.CurrentReport.ReportName)) <> "WEB APPLICATION" Then
                If tmpScopeAndURL.EndsWith("/") Then
                    tmpScopeAndURL = Mid(tmpScopeAndURL, 1, tmpScopeAndURL.Length - 1)
                End If
            Else
                If Not tmpScopeAndURL.EndsWith("/") Then
                    tmpScopeAndURL = tmpScopeAndURL & "/"
                End If
            End If

            If (Not UCase(tmpScopeAndURL) = "ALL" Or Not tmpScopeAndURL = "NOT APPLICABLE") AndAlso tmpScopeAndURL.EndsWith("/") Then
                tmpScopeAndURL = Mid(tmpScopeAndURL, 1, tmpScopeAndURL.Length - 1)
            End If


            If IsURLAlreadyExist(Trim(tmpScopeAndURL)) <> True Then
                ' Growing RowCount raises RowsAdded, which makes the report's columns visible
                ' before the new cells are filled.
                ScopeAndUrlGrid.RowCount += 1
                ' For the all-web-applications choice the row's scope comes straight from that
                ' radio's text without the '&' marker.
                If AllWebApplicationsOption.Checked = True Then
                    _ScopeLevel = Replace(AllWebApplicationsOption.Text, "&", "")
                End If
                ScopeAndUrlGrid.Item(0, ScopeAndUrlGrid.RowCount - 1).Value = _ScopeLevel
                ScopeAndUrlGrid.Item(1, ScopeAndUrlGrid.RowCount - 1).Value = tmpScopeAndURL
                ' Numeric indexes follow the creation order in AddColumnsToScopeAndURLGrid: 2 is
                ' List Template, 3 Group By, 4 Collect Data For, 5 Days, 7 Metadata Settings, 8
                ' Name and 9 Accounts. Each new row starts with the report's default grouping and
                ' the last 30 days, the 30 stored as an Integer.
                ScopeAndUrlGrid.Item(3, ScopeAndUrlGrid.RowCount - 1).Value = CommonFunctions.GetReportDefaultGroupByField(ReportManager.CurrentReport.ReportName)
                ScopeAndUrlGrid.Item(4, ScopeAndUrlGrid.RowCount - 1).Value = "Last N Days"
                ScopeAndUrlGrid.Item(5, ScopeAndUrlGrid.RowCount - 1).Value = 30

                UrlComboBox.Text = ""
                EditButton.Enabled = True
                RemoveButton.Enabled = True
                ApplyToButton.Enabled = True
                Dim reportName As String = ""
                reportName = ReportManager.CurrentReport.ReportName
                ' The effective-permissions reports default the Accounts cell to every user and
                ' group and enable the button that changes it.
                If (ReportManager.CurrentReport.ReportName = "Effective Permissions of sites" Or ReportManager.CurrentReport.ReportName = "Effective Permissions of lists" Or ReportManager.CurrentReport.ReportName = "Effective Permissions of list items") Then
                    ScopeAndUrlGrid.Item(9, ScopeAndUrlGrid.RowCount - 1).Value = "All users/groups in the site collection"
                    UserSettingsButton.Enabled = True
                End If
                ' List Template is "All" for the two all-lists scopes and "Not Applicable" for a
                ' connected list, which the upper-case checks in RowStateChanged and BeforeEnter
                ' use to disable the template button. Site and web application rows leave that
                ' cell unset.
                If _ScopeLevel = "All lists in the connected site and its sub-sites" Or _ScopeLevel = "All lists in the connected site" Then
                    ListTemplateButton.Enabled = True
                    ScopeAndUrlGrid.Item(2, ScopeAndUrlGrid.RowCount - 1).Value = "All"
                ElseIf _ScopeLevel = "Connected list only" Then
                    ListTemplateButton.Enabled = False
                    ScopeAndUrlGrid.Item(2, ScopeAndUrlGrid.RowCount - 1).Value = "Not Applicable"
                    If ReportManager.CurrentReport.ReportName = "List Item Metadata" Or reportName = "List Item Metadata" Then
                        ' Default metadata settings are written only while the metadata button is
                        ' visible, which SetListOptionsStatus and BeforeEnter arrange for List
                        ' Item Metadata.
                        If MetadataFormatButton.Visible Then
                            ScopeAndUrlGrid.Item(7, ScopeAndUrlGrid.RowCount - 1).Value = "View"
                            ScopeAndUrlGrid.Item(8, ScopeAndUrlGrid.RowCount - 1).Value = "Default"
                            MetadataFormatButton.Enabled = True

                        Else
                            ScopeAndUrlGrid.Item(7, ScopeAndUrlGrid.RowCount - 1).Value = "Not Applicable"
                            ScopeAndUrlGrid.Item(8, ScopeAndUrlGrid.RowCount - 1).Value = "Not Applicable"
                        End If
                    Else
                        ScopeAndUrlGrid.Item(7, ScopeAndUrlGrid.RowCount - 1).Value = "Not Applicable"
                        ScopeAndUrlGrid.Item(8, ScopeAndUrlGrid.RowCount - 1).Value = "All users/groups in the site collection"
                    End If
                End If
                ' Selecting only the new row raises RowStateChanged, which updates the list
                ' template button for it.
                ScopeAndUrlGrid.ClearSelection()
                ScopeAndUrlGrid.Rows(ScopeAndUrlGrid.RowCount - 1).Selected = True
            Else
                ' A duplicate leaves the URL text in the box, so DoesPageContainValidData4 then
                ' finds text left over and returns False.
                MessageBox.Show(Me, "Specified URL already exists.", DatabaseManager.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            ' After an all-web-applications add, _ScopeLevel falls back to the connected web
            ' application label and the URL controls are unlocked; optConnectedSiteOnly_Click then
            ' sets _ScopeLevel back while that radio stays checked.
            If AllWebApplicationsOption.Checked = True Then
                _ScopeLevel = Replace(ConnectedWebApplicationOption.Text, "&", "")
                UrlComboBox.Text = ""
                UrlComboBox.Enabled = True
                AddButton.Enabled = True
                BrowseButton.Enabled = True
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "AddURLToTheList()", ex.Message)
        End Try

    End Sub

    ''' <summary>
    '''     Checks if the page has got all the inputs properly before moving away from the page. 
    ''' </summary>
    Public Overrides Function DoesPageContainValidData4() As Boolean
        Dim result As Boolean = False

        ' Leftover text in the URL box is submitted as if Add were clicked, so a typed URL is not
        ' silently dropped when leaving the page.
        If Not String.IsNullOrEmpty(UrlComboBox.Text) Then
            AddButton_Click(Nothing, Nothing)
        End If
        ' Read straight after AddButton_Click returns: an accepted URL has been cleared by
        ' AddURLToTheList, while text still present (format error, failed validation or duplicate)
        ' gives False with no further message here.
        If String.IsNullOrEmpty(UrlComboBox.Text) Then

            ' With an empty box the page is valid only if the grid holds at least one row, and the
            ' grid is saved to the report table as part of the check.
            If ScopeAndUrlGrid.RowCount > 0 Then
                Try

                    ReportManager.UpdateValuesToReportTable(ReportManager.CurrentReport, ScopeAndUrlGrid)
                    result = True
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "DoesPageContainValidData()", ex.Message)
                    result = False
                End Try

            Else
                MsgBox("Please specify the scope and URL.", MsgBoxStyle.Exclamation, DatabaseManager.ProductName)
                UrlComboBox.Focus()
                result = False
            End If
        End If
        Return result
    End Function

    Public Overrides Sub ResetPage()
        MyBase.ResetPage()
    End Sub

    ''' <summary>
    ''' Shows the scope dialog for the selected row.
    ''' </summary>
    Private Sub ShowScopedialog()
        If ScopeAndUrlGrid.Rows.Count > 0 Then
            If ScopeAndUrlGrid.SelectedRows.Count > 0 Then
                ' From here on other code can reach the live grid through ReportManager.ScopeGrid;
                ' it is the same object, not a copy.
                ReportManager.ScopeGrid = Nothing
                ReportManager.ScopeGrid = ScopeAndUrlGrid
                ' The dialog receives the level from GetReportScopeLevel2 together with the
                ' selected row's scope text, its URL and the output level.
                ScopetoApply = GetReportScopeLevel2()
                Dim frmScope As ScopeEditDialog
                Try
                    frmScope = New ScopeEditDialog(CStr(ScopeAndUrlGrid.SelectedRows(0).Cells(0).Value), CStr(ScopeAndUrlGrid.SelectedRows(0).Cells(1).Value), ReportManager.CurrentReport.OutputOption, ScopetoApply)
                    Using frmScope
                        frmScope.ShowDialog()

                        ' On OK the dialog's scope and URL replace cells 0 and 1 as returned; this
                        ' page does not run IsURLAlreadyExist or IsValidInput on them.
                        If frmScope.DialogResult = DialogResult.OK Then
                            ScopeAndUrlGrid.SelectedRows(0).Cells(0).Value = frmScope.CmbScope.Text
                            ScopeAndUrlGrid.SelectedRows(0).Cells(1).Value = frmScope.TxtURL.Text
                        End If
                    End Using


                Catch Excp As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "ShowScopedialog()", Excp.Message)
                End Try
                Dim i As Integer
                Try
                    For i = 0 To ScopeAndUrlGrid.Columns.Count - 1
                        ScopeAndUrlGrid.Columns(i).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                    Next
                Catch Excp As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "ShowScopedialog() - auto sizing columns", Err.Number & vbTab & Err.Description)
                End Try
                ScopeAndUrlGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            End If
        End If
    End Sub

    Private Sub SetSiteOptionsStatus()
        Try
            Dim reportSelected As String
            reportSelected = ReportManager.CurrentReport.ReportName
            Select Case reportSelected
                Case "List Templates"
                    ' Setting Checked raises RadioButton1_CheckedChanged, which assigns
                    ' _ScopeLevel and reloads the recent-URL list; the assignment at the end of
                    ' each case runs afterwards and is the value that stays.
                    AllSitesInWebApplicationOption.Checked = True
                    ConnectedAndSubSitesOption.Enabled = False
                    ConnectedSiteOnlyOption.Enabled = False
                    AllSitesInWebApplicationOption.Enabled = True
                    UserSettingsButton.Visible = False
                    _ScopeLevel = Replace(AllSitesInWebApplicationOption.Text, "&", "")

                Case "Site Templates"
                    AllSitesInWebApplicationOption.Checked = True
                    AllSitesInWebApplicationOption.Enabled = True
                    ConnectedAndSubSitesOption.Enabled = False
                    ConnectedSiteOnlyOption.Enabled = True
                    UserSettingsButton.Visible = False
                    _ScopeLevel = Replace(ConnectedSiteOnlyOption.Text, "&", "")
                ' Audit reports and the inventory report allow the whole web application or the
                ' connected site, but not the sub-sites option.
                Case "Audit Page Visits", "Audit Deleted Sites", "Audit Deleted Lists", "Audit Search", _
                "Audit Group Member Changes", "Audit Permission Level Changes", "Audit Permission Changes", "Audit Settings Changes", "Audit Log Trimming", "Audit Group Created", _
                "Audit Group Deleted", "Audit Group Member Added", "Audit Group Member Deleted", "Audit Permissions Changed", "Audit Permission Inheritance Changed", "Audit Permission Level Added", _
                "Audit Permission Level Modified", "Audit Permission Level Deleted", "Site Collection Inventory"
                    AllSitesInWebApplicationOption.Checked = True
                    AllSitesInWebApplicationOption.Enabled = True
                    ConnectedAndSubSitesOption.Enabled = False
                    ConnectedSiteOnlyOption.Enabled = True
                    UserSettingsButton.Visible = False
                    _ScopeLevel = Replace(ConnectedSiteOnlyOption.Text, "&", "")
                Case "Effective Permissions of sites"
                    AllSitesInWebApplicationOption.Enabled = True
                    ConnectedAndSubSitesOption.Enabled = True
                    ConnectedSiteOnlyOption.Enabled = True
                    ConnectedSiteOnlyOption.Checked = True
                    ' User settings start disabled; AddURLToTheList and AfterEnter enable the
                    ' button when a row is there to configure.
                    UserSettingsButton.Visible = True
                    UserSettingsButton.Enabled = False
                    _ScopeLevel = Replace(ConnectedSiteOnlyOption.Text, "&", "")
                Case Else
                    AllSitesInWebApplicationOption.Checked = False
                    AllSitesInWebApplicationOption.Enabled = True
                    ConnectedAndSubSitesOption.Enabled = True
                    ConnectedSiteOnlyOption.Enabled = True
                    UserSettingsButton.Visible = False
                    ' Defaults apply only while ScheduleEnabled is false; otherwise a previously
                    ' chosen sub-sites option is kept and anything else falls back to connected
                    ' site only.
                    If DatabaseManager.ScheduleEnabled = False Then
                        ConnectedSiteOnlyOption.Checked = True
                        _ScopeLevel = Replace(ConnectedSiteOnlyOption.Text, "&", "")
                    ElseIf ConnectedAndSubSitesOption.Checked = True Then
                        _ScopeLevel = Replace(ConnectedAndSubSitesOption.Text, "&", "")
                    Else
                        _ScopeLevel = Replace(ConnectedSiteOnlyOption.Text, "&", "")
                    End If
            End Select
        Catch Excp As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "SetSiteOptionsStatus()", Excp.Message)
        End Try
    End Sub

    Private Sub SetListOptionsStatus()
        Dim reportSelected As String
        Try
            reportSelected = ReportManager.CurrentReport.ReportName
            Select Case reportSelected
                Case "List Visits"
                    AllListsInConnectedAndSubSitesOption.Enabled = True
                    AllListsInConnectedSiteOption.Enabled = True
                    UserSettingsButton.Visible = False
                    ConnectedListOnlyOption.Checked = True
                    ConnectedListOnlyOption.Enabled = True
                    MetadataFormatButton.Visible = False
                    MetadataFormatButton.Enabled = False

                ' List Item Metadata allows only the connected-list option; the metadata button is
                ' shown but stays disabled until AddURLToTheList or AfterEnter enables it.
                Case "List Item Metadata"
                    ConnectedListOnlyOption.Checked = True
                    ConnectedListOnlyOption.Enabled = True
                    AllListsInConnectedAndSubSitesOption.Enabled = False
                    AllListsInConnectedSiteOption.Enabled = False
                    MetadataFormatButton.Visible = True
                    MetadataFormatButton.Enabled = False
                    UserSettingsButton.Visible = False
                Case "Effective Permissions of lists", "Effective Permissions of list items"
                    ConnectedListOnlyOption.Checked = True
                    ConnectedListOnlyOption.Enabled = True
                    AllListsInConnectedAndSubSitesOption.Enabled = True
                    AllListsInConnectedSiteOption.Enabled = True
                    MetadataFormatButton.Visible = False
                    MetadataFormatButton.Enabled = False
                    UserSettingsButton.Visible = True
                    UserSettingsButton.Enabled = False
                    ListTemplateButton.Visible = False
                Case Else
                    UserSettingsButton.Visible = False
                    AllListsInConnectedAndSubSitesOption.Checked = False
                    AllListsInConnectedAndSubSitesOption.Enabled = True
                    AllListsInConnectedSiteOption.Checked = False
                    AllListsInConnectedSiteOption.Enabled = True
                    MetadataFormatButton.Visible = False
                    MetadataFormatButton.Enabled = False
            End Select
            ' Whatever the report, the connected-list option stays enabled and becomes the checked
            ' default while ScheduleEnabled is false.
            If DatabaseManager.ScheduleEnabled = False Then
                ConnectedListOnlyOption.Checked = True
            End If
            ConnectedListOnlyOption.Enabled = True
            _ScopeLevel = Replace(ConnectedListOnlyOption.Text, "&", "")
        Catch Excp As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "SetListOptionsStatus()", Excp.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Click fires once for the radio the user picks, unlike CheckedChanged; this handler covers
    ''' all eight scope radios and reads the scope from whichever radio of the report's level is
    ''' checked.
    ''' </summary>
    Private Sub optConnectedSiteOnly_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AllWebApplicationsOption.Click, ConnectedWebApplicationOption.Click, ConnectedAndSubSitesOption.Click, ConnectedSiteOnlyOption.Click, AllSitesInWebApplicationOption.Click, AllListsInConnectedAndSubSitesOption.Click, AllListsInConnectedSiteOption.Click, ConnectedListOnlyOption.Click

        Try
            If ReportManager.CurrentReport.OutputOption = "Site" Then
                If ConnectedSiteOnlyOption.Checked = True Then
                    _ScopeLevel = Replace(ConnectedSiteOnlyOption.Text, "&", "")
                ElseIf AllSitesInWebApplicationOption.Checked = True Then
                    _ScopeLevel = Replace(AllSitesInWebApplicationOption.Text, "&", "")
                ElseIf ConnectedAndSubSitesOption.Checked = True Then
                    _ScopeLevel = Replace(ConnectedAndSubSitesOption.Text, "&", "")
                End If
            ElseIf ReportManager.CurrentReport.OutputOption = "List" Then
                If AllListsInConnectedAndSubSitesOption.Checked = True Then
                    _ScopeLevel = Replace(AllListsInConnectedAndSubSitesOption.Text, "&", "")
                ElseIf AllListsInConnectedSiteOption.Checked = True Then
                    _ScopeLevel = Replace(AllListsInConnectedSiteOption.Text, "&", "")
                ElseIf ConnectedListOnlyOption.Checked = True Then
                    _ScopeLevel = Replace(ConnectedListOnlyOption.Text, "&", "")
                End If

            ElseIf ReportManager.CurrentReport.OutputOption = "Web Application" Then
                ' Choosing all web applications needs no URL: the box is filled with "All" and
                ' locked, IsValidInput skips the http check for it and IsValidWebApplicationData2
                ' accepts it because the box is disabled, so the row is added at once. Choosing it
                ' a second time reports the URL as already existing.
                If AllWebApplicationsOption.Checked = True Then

                    UrlComboBox.Text = "All"
                    UrlComboBox.Enabled = False
                    AddButton.Enabled = False
                    BrowseButton.Enabled = False
                    If IsValidInput() Then
                        AddURLToTheList(HttpUtility.UrlDecode(UrlComboBox.Text))
                        ReportManager.PendingCount = ReportManager.PendingCount + 1
                    End If

                    SetGridColumnsWidth()
                Else
                    UrlComboBox.Text = ""
                    AddButton.Enabled = True
                    UrlComboBox.Enabled = True
                    BrowseButton.Enabled = True
                End If
                ' Reassigned after AddURLToTheList, which resets _ScopeLevel to the connected web
                ' application label.
                If AllWebApplicationsOption.Checked = True Then
                    _ScopeLevel = Replace(AllWebApplicationsOption.Text, "&", "")
                ElseIf ConnectedWebApplicationOption.Checked = True Then
                    _ScopeLevel = Replace(ConnectedWebApplicationOption.Text, "&", "")
                End If
            End If
            ' Once a scope has been chosen, BeforeEnter and the option setup skip the defaults
            ' that depend on ScheduleEnabled being false.
            DatabaseManager.ScheduleEnabled = True
            LoadUrlsIntoCombo()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "optConnectedSiteOnly_CheckedChanged()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Compares the candidate against column 1 of every row, upper-cased and with one trailing
    ''' slash removed from each side. If reading a row fails, for example a URL cell holding
    ''' Nothing, the error is logged and the URL is treated as new.
    ''' </summary>
    Private Function IsURLAlreadyExist(ByVal tmpScopeURL As String) As Boolean
        Try
            Dim i As Integer
            Dim GridScopeandURL As String
            Dim GridScope As String
            For i = 0 To ScopeAndUrlGrid.Rows.Count - 1
                GridScopeandURL = ScopeAndUrlGrid.Item(1, i).Value
                GridScope = ScopeAndUrlGrid.Item(0, i).Value
                If GridScopeandURL.EndsWith("/") Then
                    GridScopeandURL = Mid(GridScopeandURL, 1, GridScopeandURL.Length - 1)
                End If

                If tmpScopeURL.EndsWith("/") Then
                    tmpScopeURL = Mid(tmpScopeURL, 1, tmpScopeURL.Length - 1)
                End If
                If UCase(GridScopeandURL) = UCase(tmpScopeURL) Then
                    Return True
                End If
            Next
        Catch Excp As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "DoesURLExist()", Excp.Message)
            Return False
        End Try
        Return False
    End Function
    ''' <summary>
    '''     Returns the scope level of the selected report: 1 for the whole web application,
    '''     2 for the site and its sub-sites, 3 for the site only and 0 for reports that are not site reports.
    ''' </summary>
    Public Function GetReportScopeLevel2() As Integer
        ' The level depends on the report name alone, not on which radio is checked, and is also
        ' left in ScopetoApply. Example: the Site report "List Templates" gives 2, "Audit Search"
        ' gives 1, any other Site report gives 3, and a List or Web Application report gives 0.
        Dim ReportSelected As String
        Try
            If ReportManager.CurrentReport.OutputOption = "Site" Then
                ReportSelected = ReportManager.CurrentReport.ReportName
                Select Case ReportSelected
                    Case "Audit Page Visits", "Audit Deleted Sites", "Audit Deleted Lists", "Audit Search", _
                    "Audit Group Member Changes", "Audit Permission Level Changes", "Audit Permission Changes", "Audit Settings Changes", "Audit Log Trimming", "Site Templates", _
                    "Audit Group Created", "Audit Group Deleted", "Audit Group Member Added", "Audit Group Member Deleted", "Audit Permissions Changed", "Audit Permission Inheritance Changed", "Audit Permission Level Added", _
                    "Audit Permission Level Modified", "Audit Permission Level Deleted", "Site Collection Inventory"
                        ScopetoApply = 1
                    Case "List Templates"
                        ScopetoApply = 2
                    Case Else
                        ScopetoApply = 3
                End Select
            Else
                ScopetoApply = 0
            End If
            Return ScopetoApply
        Catch Excp As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "GetReportScopeLevel()", Excp.Message)
            Return ""
        End Try
    End Function

    Private Sub UrlComboBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles UrlComboBox.KeyDown
        ' Enter only moves focus to Add and does not click it.
        If e.KeyValue = Keys.Enter Then
            AddButton.Focus()
        End If
    End Sub

    ''' <summary>
    '''     combobox text changed.
    ''' </summary>
    Private Sub UrlComboBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles UrlComboBox.TextChanged
        ' NotifyDefault only gives the Add button the default-button look; Enter is handled by
        ' UrlComboBox_KeyDown. Typing also sets ScheduleEnabled, which skips the scope defaults on
        ' later setup.
        AddButton.NotifyDefault(True)
        DatabaseManager.ScheduleEnabled = True
    End Sub

    Private Sub ScopeAndUrlGrid_CellDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles ScopeAndUrlGrid.CellDoubleClick
        ' Header cells report row index -1 and are ignored.
        If e.RowIndex >= 0 Then
            ShowScopedialog()
        End If
    End Sub

    ''' <summary>
    '''     Shows the grid columns that apply to the selected report when rows are added.
    ''' </summary>
    Private Sub ScopeAndUrlGrid_RowsAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowsAddedEventArgs) Handles ScopeAndUrlGrid.RowsAdded
        ' The list template column shows for every List report once rows exist; Name and Metadata
        ' Settings show when either the current report or CategoryResolver's default settings name
        ' List Item Metadata.
        If ScopeAndUrlGrid.Rows.Count > 0 Then
            ScopeAndUrlGrid.Columns("ScopeColumn").Visible = True
            ScopeAndUrlGrid.Columns("URL").Visible = True
            If ReportManager.CurrentReport.OutputOption = "List" Then
                ScopeAndUrlGrid.Columns("ListTemplate").Visible = True
                If ReportManager.CurrentReport.ReportName = "List Item Metadata" Then
                    ScopeAndUrlGrid.Columns("Name").Visible = True
                    ScopeAndUrlGrid.Columns("Metadata Settings").Visible = True
                End If
                If CategoryResolver.DefaultSettings.ReportName = "List Item Metadata" Then
                    ScopeAndUrlGrid.Columns("Name").Visible = True
                    ScopeAndUrlGrid.Columns("Metadata Settings").Visible = True
                End If
                If ReportManager.CurrentReport.ReportName = "Effective Permissions of lists" Or ReportManager.CurrentReport.ReportName = "Effective Permissions of list items" Then
                    ScopeAndUrlGrid.Columns("Accounts").Visible = True
                End If

            ElseIf ReportManager.CurrentReport.OutputOption = "Site" Then
                ' Accounts is shown only for the three effective-permissions reports.
                If ReportManager.CurrentReport.ReportName = "Effective Permissions of sites" Then
                    ScopeAndUrlGrid.Columns("Accounts").Visible = True
                End If
            End If
        Else
            ScopeAndUrlGrid.Columns("ScopeColumn").Visible = False
            ScopeAndUrlGrid.Columns("URL").Visible = False
            ScopeAndUrlGrid.Columns("ListTemplate").Visible = False
            ScopeAndUrlGrid.Columns("Name").Visible = False
            ScopeAndUrlGrid.Columns("Metadata Settings").Visible = False
            ScopeAndUrlGrid.Columns("Accounts").Visible = False
        End If
    End Sub

    ''' <summary>
    '''     Shows the grid columns that apply to the selected report.
    ''' </summary>
    Private Sub ShowReportColumns()
        ' Follows the same rules as RowsAdded without the row-count test. It only turns columns
        ' on; hiding is left to AddColumnsToScopeAndURLGrid, BeforeEnter and the RowsRemoved
        ' handler.
        ScopeAndUrlGrid.Columns("ScopeColumn").Visible = True
        ScopeAndUrlGrid.Columns("URL").Visible = True
        If ReportManager.CurrentReport.OutputOption = "List" Then
            ScopeAndUrlGrid.Columns("ListTemplate").Visible = True
            If ReportManager.CurrentReport.ReportName = "List Item Metadata" Then
                ScopeAndUrlGrid.Columns("Name").Visible = True
                ScopeAndUrlGrid.Columns("Metadata Settings").Visible = True
            End If
            If CategoryResolver.DefaultSettings.ReportName = "List Item Metadata" Then
                ScopeAndUrlGrid.Columns("Name").Visible = True
                ScopeAndUrlGrid.Columns("Metadata Settings").Visible = True
            End If
            If ReportManager.CurrentReport.ReportName = "Effective Permissions of lists" Or ReportManager.CurrentReport.ReportName = "Effective Permissions of list items" Then
                ScopeAndUrlGrid.Columns("Accounts").Visible = True
            End If

        ElseIf ReportManager.CurrentReport.OutputOption = "Site" Then
            If ReportManager.CurrentReport.ReportName = "Effective Permissions of sites" Then
                ScopeAndUrlGrid.Columns("Accounts").Visible = True
            End If
        End If
    End Sub
    ''' <summary>
    '''     Updates the visible grid columns when rows are removed.
    ''' </summary>
    Private Sub ScopeAndUrlGrid_RowsRemoved(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowsRemovedEventArgs) Handles ScopeAndUrlGrid.RowsRemoved
        ' Closing the page empties the grid after its columns are gone; there is nothing to show then.
        If Disposing Then Exit Sub
        ' After a removal the visible columns are recomputed; for Newly Added items, Last Modified
        ' Items and Last Deleted Items the template, Name and metadata columns are hidden, unlike
        ' in RowsAdded.
        If ScopeAndUrlGrid.Rows.Count > 0 Then
            ScopeAndUrlGrid.Columns("ScopeColumn").Visible = True
            ScopeAndUrlGrid.Columns("URL").Visible = True
            If ReportManager.CurrentReport.OutputOption = "List" Then
                If ReportManager.CurrentReport.ReportName = "Effective Permissions of lists" Or ReportManager.CurrentReport.ReportName = "Effective Permissions of list items" Then
                    ScopeAndUrlGrid.Columns("Accounts").Visible = True
                End If
                If ReportManager.CurrentReport.ReportName = "Newly Added items" Or ReportManager.CurrentReport.ReportName = "Last Modified Items" Or ReportManager.CurrentReport.ReportName = "Last Deleted Items" Then
                    ScopeAndUrlGrid.Columns("ListTemplate").Visible = False
                    ScopeAndUrlGrid.Columns("Name").Visible = False
                    ScopeAndUrlGrid.Columns("Metadata Settings").Visible = False
                Else
                    ScopeAndUrlGrid.Columns("ListTemplate").Visible = True
                    If ReportManager.CurrentReport.ReportName = "List Item Metadata" Then
                        ScopeAndUrlGrid.Columns("Name").Visible = True
                        ScopeAndUrlGrid.Columns("Metadata Settings").Visible = True
                    End If
                End If

            ElseIf ReportManager.CurrentReport.OutputOption = "Site" Then
                If ReportManager.CurrentReport.ReportName = "Effective Permissions of sites" Then
                    ScopeAndUrlGrid.Columns("Accounts").Visible = True
                End If
            End If
        Else
            ' An empty grid hides Scope, URL and the optional columns, matching the empty state
            ' set by AddColumnsToScopeAndURLGrid.
            ScopeAndUrlGrid.Columns("ScopeColumn").Visible = False
            ScopeAndUrlGrid.Columns("URL").Visible = False
            ScopeAndUrlGrid.Columns("ListTemplate").Visible = False
            ScopeAndUrlGrid.Columns("Name").Visible = False
            ScopeAndUrlGrid.Columns("Metadata Settings").Visible = False
            ScopeAndUrlGrid.Columns("Accounts").Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Updates the List Template button according to the selected row.
    ''' </summary>
    Private Sub ScopeAndUrlGrid_RowStateChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowStateChangedEventArgs) Handles ScopeAndUrlGrid.RowStateChanged
        ' Reacts only to changes of the Selected flag, whether a row is being selected or cleared,
        ' and reads that row's List Template cell; UCase makes the "Not Applicable" text from
        ' AddURLToTheList match.
        If e.StateChanged = DataGridViewElementStates.Selected Then
            If ScopeAndUrlGrid.Rows.Count > 0 Then
                If UCase(ScopeAndUrlGrid.Item("ListTemplate", e.Row.Index).Value) = "NOT APPLICABLE" Then
                    ListTemplateButton.Enabled = False
                ElseIf ScopeAndUrlGrid.Columns("ListTemplate").Visible Then
                    ListTemplateButton.Enabled = True
                Else
                    ListTemplateButton.Enabled = False
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies the RowStateChanged rule to a row given by index rather than by event arguments.
    ''' </summary>
    Private Sub ScopeAndUrlGrid_SelectionChanged(ByVal TmpIndex As Integer)
        If ScopeAndUrlGrid.Rows(TmpIndex).State = DataGridViewElementStates.Selected Then
            If ScopeAndUrlGrid.Rows.Count > 0 Then
                If UCase(ScopeAndUrlGrid.Item("ListTemplate", TmpIndex).Value) = "NOT APPLICABLE" Then
                    ListTemplateButton.Enabled = False
                ElseIf ScopeAndUrlGrid.Columns("ListTemplate").Visible Then
                    ListTemplateButton.Enabled = True
                Else
                    ListTemplateButton.Enabled = False
                End If
            End If
        End If
    End Sub

    ''' <summary>
    '''     This eventhandler will allow the user to browse for a URL. 
    ''' </summary>
    Private Sub BrowseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BrowseButton.Click
        ' The wait cursor covers creating and showing the browse dialog; widths are refreshed
        ' afterwards.
        Cursor.Current = Cursors.WaitCursor
        ShowBrowseDialog()
        Cursor.Current = Cursors.Default
        SetGridColumnsWidth()
    End Sub

    ''' <summary>
    '''     Shows the browse dialog that matches the level of the selected report.
    ''' </summary>
    Private Sub ShowBrowseDialog()
        Dim node As TreeNodeData = New TreeNodeData
        ' The upper-cased output level picks the dialog; an empty level is treated as LIST.
        node.Value = UCase(ReportManager.CurrentReport.OutputOption)
        If node.Value = "" Then
            node.Value = "LIST"
        End If
        Select Case node.Value
            Case "WEB APPLICATION"
                ' The web application value is rewritten without the space after GetScopeLevel
                ' reads it and before the browse dialog receives it.
                node.Level = GetScopeLevel(node.Value)
                node.Value = "WEBAPPLICATION"
                ShowWebApplicationBrowseDialog(node)
            Case "SITE"
                node.Level = GetScopeLevel(node.Value)
                ShowSiteBrowseDialog(node)
            Case "LIST"
                node.Level = GetScopeLevel(node.Value)
                ShowListBrowseDialog(node)
        End Select
    End Sub

    Private Sub ShowWebApplicationBrowseDialog(ByVal node As TreeNodeData)
        On Error GoTo Err_ShowWebApplicationBrowseDialog
        ' BrowserDialogSessionManager supplies the dialog for the node's level and scope number.
        ' On OK the chosen target is added to the drop-down, even if already listed, and becomes
        ' the URL text, but reaches the grid only when Add is clicked.
        Dim browseDialog As ConnectForm = BrowserDialogSessionManager.GetInstance(node)
        browseDialog.ShowDialog()
        If browseDialog.DialogResult = DialogResult.OK Then
            UrlComboBox.Items.Add(browseDialog.SelectedTarget)
            UrlComboBox.Text = browseDialog.SelectedTarget
        End If
        Exit Sub
Err_ShowWebApplicationBrowseDialog:
        ' Errors are logged and the method returns without changing the URL box.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("VirtualServerScopeURLPage", "ShowWebApplicationBrowseDialog()", Err.Number & vbTab & Err.Description)
    End Sub

    Private Sub ShowSiteBrowseDialog(ByVal node As TreeNodeData)
        On Error GoTo Err_ShowSiteBrowseDialog
        Dim browseDialog As ConnectForm = BrowserDialogSessionManager.GetInstance(node)
        browseDialog.ShowDialog()
        If browseDialog.DialogResult = DialogResult.OK Then
            UrlComboBox.Items.Add(browseDialog.SelectedTarget)
            UrlComboBox.Text = browseDialog.SelectedTarget
        End If
        Exit Sub
Err_ShowSiteBrowseDialog:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteAreaScopeURLPage", "ShowSiteBrowseDialog()", Err.Number & vbTab & Err.Description)
    End Sub

    Private Sub ShowListBrowseDialog(ByVal node As TreeNodeData)
        Dim browseDialog As ConnectForm = BrowserDialogSessionManager.GetInstance(node)
        browseDialog.ShowDialog()
        If browseDialog.DialogResult = DialogResult.OK Then
            UrlComboBox.Items.Add(browseDialog.SelectedTarget)
            UrlComboBox.Text = browseDialog.SelectedTarget
        End If
    End Sub

    ''' <summary>
    ''' Numbers the checked radio from widest to narrowest: 1 for all web applications, all sites in
    ''' the web application or all lists in the site and sub-sites; 2 for the connected web
    ''' application, the site and its sub-sites or all lists in the site; 3 for a single site or
    ''' list. With no matching radio checked, or an unknown level, the result stays 0.
    ''' </summary>
    Private Function GetScopeLevel(ByVal Cmbitem As String) As Integer
        Dim CmbItems As String
        Dim result As Integer
        CmbItems = UCase(Cmbitem)
        Select Case CmbItems
            Case "WEB APPLICATION"
                result = IIf(AllWebApplicationsOption.Checked = True, 1, 2)
            Case "SITE"
                If AllSitesInWebApplicationOption.Checked = True Then
                    result = 1
                ElseIf ConnectedAndSubSitesOption.Checked = True Then
                    result = 2
                ElseIf ConnectedSiteOnlyOption.Checked = True Then
                    result = 3
                End If
            Case "LIST"
                If AllListsInConnectedAndSubSitesOption.Checked = True Then
                    result = 1
                ElseIf AllListsInConnectedSiteOption.Checked = True Then
                    result = 2
                ElseIf ConnectedListOnlyOption.Checked = True Then
                    result = 3
                End If
        End Select
        Return result
    End Function

    Private Function IsValidInput() As Boolean
        Dim result As Boolean = False
        Dim filteredUrl As String
        Try
            ' The decoded, trimmed text is what gets validated, so surrounding spaces and
            ' percent-escapes do not affect the checks below.
            filteredUrl = Trim(HttpUtility.UrlDecode(UrlComboBox.Text))
            If filteredUrl = "" Then
                MessageBox.Show(Me, "Please select or enter a valid URL.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            Else
                If Not AllWebApplicationsOption.Checked Then
                    If Not LCase(filteredUrl).StartsWith("http://") And Not LCase(filteredUrl).StartsWith("https://") Then
                        MessageBox.Show(Me, "Invalid URI. The format of the URL could not be determined.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return False
                    End If
                End If
                ' The output level chooses the detailed check, and Managed Metadata Collection
                ' uses the site rules even at web application level. An output level matching none
                ' of the three passes once the scheme check holds.
                If ReportManager.CurrentReport.OutputOption = "Web Application" Then
                    If ReportManager.CurrentReport.ReportName <> "Managed Metadata Collection" Then
                        If IsValidWebApplicationData2(filteredUrl) = True Then
                            result = True
                        Else
                            Return False
                        End If
                    Else
                        If IsValidSiteData2(filteredUrl) = False Then
                            Return False
                        End If
                    End If
                ElseIf ReportManager.CurrentReport.OutputOption = "Site" Then
                    If IsValidSiteData2(filteredUrl) = True Then
                        result = True
                    Else
                        Return False
                    End If
                ElseIf ReportManager.CurrentReport.OutputOption = "List" Then
                    If IsValidListData(filteredUrl) = False Then
                        Return False
                    End If
                End If
                result = True
            End If

        Catch ex As Exception
            ' An exception is logged while result is still False, so the URL is rejected without a
            ' message.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "IsValidInput()", ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    '''     Checks whether the given web application URL is a valid SharePoint URL.
    ''' </summary>
    ''' <param name="url">The URL of the web application.</param>
    Public Function IsValidWebApplicationData2(ByVal url As String) As Boolean
        On Error GoTo Err_IsValidWebApplicationData
        ' A disabled URL box means the all-web-applications choice holding "All", which is
        ' accepted without checking.
        If UrlComboBox.Enabled = False Then
            Return True
        End If
        Dim result As Boolean
        ' Otherwise the trimmed text must pass UriTextFormatter's general URL rule; this method
        ' shows nothing to the user on failure.
        If UriTextFormatter.ValidationRules.IsValidUrl(Trim(url), False) = True Then
            result = True
        Else
            result = False
        End If

        If result = True Then
            If UCase(ReportManager.CurrentReport.ReportName) = "PAGE VISITS" Then
                result = True
            Else
                result = True
            End If
        End If
        Return result
Err_IsValidWebApplicationData:
        ' Errors are logged and reported as invalid.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "IsValidWebApplicationData()", Err.Number & vbTab & Err.Description)
        Return False
    End Function

    ''' <summary>
    '''     Checks whether the given site URL is valid for the selected report.
    ''' </summary>
    ''' <param name="url">The URL of the site.</param>
    Public Function IsValidSiteData2(ByVal url As String) As Boolean
        On Error GoTo Err_IsValidSiteData
        Dim result As Boolean

        If Trim(url) = "" Then
            MessageBox.Show(Me, "Please select or enter a valid URL.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If

        ' The general URL rule is applied only for the all-sites scope; every scope must then pass
        ' the site rule.
        If AllSitesInWebApplicationOption.Checked = True Then
            If UriTextFormatter.ValidationRules.IsValidUrl(Trim(url), False) = True Then
                result = True
            Else
                result = False
            End If
        Else
            result = True
        End If

        If result = True Then
            If UriTextFormatter.ValidationRules.IsValidSiteUrl(Trim(url), False, True, Nothing) = True Then
                result = True
            Else
                result = False
            End If
        End If

        If result = True Then
            ' Audit reports additionally require IsValidUrlForMms and configured auditing for the
            ' URL, warning when auditing is missing; the settings, trimming, custom-event and
            ' site-template reports need IsValidUrlForMms only; other reports pass once the site
            ' rule holds.
            Select Case ReportManager.CurrentReport.ReportName
                Case "Audit Page Visits", "Audit Deleted Sites", "Audit Deleted Lists", "Audit Search", _
                "Audit Group Member Changes", "Audit Permission Level Changes", "Audit Permission Changes", "Audit Group Created", _
                "Audit Group Deleted", "Audit Group Member Added", "Audit Group Member Deleted", "Audit Permissions Changed", "Audit Permission Inheritance Changed", "Audit Permission Level Added", _
                "Audit Permission Level Modified", "Audit Permission Level Deleted"
                    If UriTextFormatter.ValidationRules.IsValidUrlForMms(Trim(url)) = True Then
                        If UriTextFormatter.ValidationRules.DoesAuditSettingsExistsForUrl(url, ReportManager.CurrentReport.ReportName) Then
                            result = True
                        Else
                            MessageBox.Show(Me, "Audit settings is not configured for the given URL", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            result = False
                        End If
                    Else
                        result = False
                    End If

                Case "Audit Settings Changes", "Audit Log Trimming", "Audit Custom Events", "Site Templates"
                    If UriTextFormatter.ValidationRules.IsValidUrlForMms(Trim(url)) = True Then
                        result = True
                    Else
                        result = False
                    End If
            End Select
        End If

        Return result
Err_IsValidSiteData:
        ' After logging, execution reaches End Function and the default False is returned.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "IsValidSiteData()", Err.Number & vbTab & Err.Description)
    End Function

    ''' <summary>
    '''     Checks whether the given list or site URL is valid for the selected report.
    ''' </summary>
    ''' <param name="url">The URL of the list or site.</param>
    Public Function IsValidListData(ByVal url As String) As Boolean
        On Error GoTo Err_IsValidListData
        Dim SharePointErrorMessage As String = "Please ensure the following:" & vbCrLf & vbCrLf & _
                                                     "- Valid library URL" & vbCrLf & _
                                                     "- Basic rights (View Pages, Browse Directories) are enabled for the corresponding web application" & vbCrLf & _
                                                     "- Currently logged on user account has basic rights (View Pages, Browse Directories) in the respective site" & vbCrLf & _
                                                     "- Currently logged on user account must be an Application Pool user account or must be a member of" & vbCrLf & _
                                                     "  Administrators group in SharePoint Server and Database Server"
        Dim trimmedUrl As String
        Dim FinalResult As Boolean

        If Trim(url) = "" Then
            MessageBox.Show(Me, "Please select or enter a valid URL.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If

        ' For a single list one trailing slash is dropped before the report-specific check; the
        ' other scopes only need a site URL.
        If ConnectedListOnlyOption.Checked Then
            trimmedUrl = IIf(Trim(url).EndsWith("/") = True, Mid(Trim(url), 1, Trim(url).Length - 1), Trim(url))

            Select Case ReportManager.CurrentReport.ReportName
                Case "Checked Out Documents (Library only)", "Checked Out Documents"
                    ' Checked-out document reports require a reachable site, and on failure show
                    ' the connection guidance built above and log the URL.
                    If UriTextFormatter.ValidationRules.CheckValidSharePointSite(trimmedUrl) = True Then

                        If ReportManager.CurrentReport.ReportName = "Last Deleted Items (Library only)" Then
                            FinalResult = True

                        Else
                            FinalResult = True

                        End If

                    Else
                        MessageBox.Show(Me, "Unable to connect to " & "'" & Trim(trimmedUrl) & "'" & ". " & SharePointErrorMessage, Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "IsValidListData()", "Unable to connect to " & "'" & Trim(trimmedUrl) & "'" & ". " & "Invalid library URL.")
                        FinalResult = False
                    End If
                Case "List Visits", "Version History"
                    If UriTextFormatter.ValidationRules.IsValidListUrl(trimmedUrl, False, True) Then
                        FinalResult = True

                    Else
                        FinalResult = False

                    End If
                Case Else

                    If UriTextFormatter.ValidationRules.IsValidListUrl(trimmedUrl, False, True) Then

                        FinalResult = True

                    Else
                        FinalResult = False
                    End If
            End Select
        ElseIf UriTextFormatter.ValidationRules.IsValidSiteUrl(Trim(url), False, True, Nothing) Then
            FinalResult = True
        Else
            FinalResult = False
        End If


        ' Audit item reports also require auditing to be configured for the URL; List Hits keeps
        ' the earlier result and every other report passes this stage.
        If FinalResult Then
            Select Case ReportManager.CurrentReport.ReportName

                Case "List Hits"
                    Exit Select
                Case "Last Deleted Items (Library only)"
                    FinalResult = True
                    Exit Select

                Case "Audit Visited Items", "Audit Updated Items", "Audit Copied Items", "Audit Renamed Items", "Audit Checked-In Items", "Audit Checked-Out Items", _
                                            "Audit Deleted Items", "Audit Restored Items", "Audit Profile Changed", "Audit Created Items", "Audit Item Actions"


                    If UriTextFormatter.ValidationRules.DoesAuditSettingsExistsForUrl(url, ReportManager.CurrentReport.ReportName) Then
                        FinalResult = True
                        Exit Select

                    Else
                        MessageBox.Show(Me, "Audit settings is not configured for the given URL.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        FinalResult = False
                        Exit Select
                    End If

                Case Else
                    FinalResult = True
                    Exit Select
            End Select

        End If


        ' A single list must finally pass the list URL rule on the untrimmed text as well, so
        ' checked-out document reports need both the site check and this one.
        If FinalResult Then
            If ConnectedListOnlyOption.Checked Then
                FinalResult = UriTextFormatter.ValidationRules.IsValidListUrl(url, False, True)
            End If
        End If

        Return FinalResult
Err_IsValidListData:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "IsValidListData()", Err.Number & vbTab & Err.Description)
        ' Resume Next continues with the statement after the one that failed, so a logged error
        ' does not end the validation early.
        Resume Next
    End Function

    Private Sub SitePanel_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SitePanel.GotFocus
        If _ScopeLevel = "All sites in web application" Then
            AllSitesInWebApplicationOption.Checked = True
        ElseIf _ScopeLevel = "Connected site and its sub-sites" Then
            ConnectedAndSubSitesOption.Checked = True
        ElseIf _ScopeLevel = "Connected site only" Then
            ConnectedSiteOnlyOption.Checked = True
        End If
    End Sub

    Private Sub ListPanel_VisibleChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListPanel.VisibleChanged
        If _ScopeLevel = Replace(AllListsInConnectedSiteOption.Text, "&", "") Then
            AllListsInConnectedSiteOption.Checked = True
        ElseIf _ScopeLevel = Replace(AllListsInConnectedAndSubSitesOption.Text, "&", "") Then
            AllListsInConnectedAndSubSitesOption.Checked = True
        ElseIf _ScopeLevel = Replace(ConnectedListOnlyOption.Text, "&", "") Then
            ConnectedListOnlyOption.Checked = True
        End If
    End Sub

    Private Sub WebApplicationPanel_VisibleChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WebApplicationPanel.VisibleChanged
        If _ScopeLevel = Replace(AllWebApplicationsOption.Text, "&", "") Then
            AllWebApplicationsOption.Checked = True
        ElseIf _ScopeLevel = Replace(ConnectedWebApplicationOption.Text, "&", "") Then
            ConnectedWebApplicationOption.Checked = True
        End If
    End Sub

    Private Sub SitePanel_VisibleChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SitePanel.VisibleChanged
        If _ScopeLevel = Replace(AllSitesInWebApplicationOption.Text, "&", "") Then
            AllSitesInWebApplicationOption.Checked = True
        ElseIf _ScopeLevel = Replace(ConnectedAndSubSitesOption.Text, "&", "") Then
            ConnectedAndSubSitesOption.Checked = True
        ElseIf _ScopeLevel = Replace(ConnectedSiteOnlyOption.Text, "&", "") Then
            ConnectedSiteOnlyOption.Checked = True
        End If
    End Sub

    Private Sub MetadataFormatButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MetadataFormatButton.Click
        Dim metadataFormat As MetadataFormatDialog = New MetadataFormatDialog()
        Dim i As Integer
        Using metadataFormat
            If ScopeAndUrlGrid.SelectedRows.Count > 0 Then
                metadataFormat.SelectedType = CStr(ScopeAndUrlGrid.SelectedRows(0).Cells("Metadata Settings").Value)
                metadataFormat.SelectedName = CStr(ScopeAndUrlGrid.SelectedRows(0).Cells("Name").Value)
                metadataFormat.ListUrl = CStr(ScopeAndUrlGrid.SelectedRows(0).Cells("URL").Value)
                metadataFormat.ShowDialog()
                SetGridColumnsWidth()
                ScopeAndUrlGrid.AutoResizeColumns()
                ScopeAndUrlGrid.AutoResizeRows()
                Try
                    For i = 0 To ScopeAndUrlGrid.Columns.Count - 1
                        ScopeAndUrlGrid.Columns(i).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                    Next
                Catch Excp As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "listMetadataFormat.ShowDialog() - auto sizing columns", Err.Number & vbTab & Err.Description)
                End Try
                ScopeAndUrlGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                If metadataFormat.DialogResult = Windows.Forms.DialogResult.OK Then
                    ScopeAndUrlGrid.Item("Metadata Settings", ScopeAndUrlGrid.SelectedRows(0).Index).Value = metadataFormat.SelectedType
                    ScopeAndUrlGrid.Item("Name", ScopeAndUrlGrid.SelectedRows(0).Index).Value = metadataFormat.SelectedName
                End If
            End If
        End Using
    End Sub
    Private Sub UserSettingsButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UserSettingsButton.Click
        On Error GoTo Err_UserSettingsButton_Click
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        Dim ScopeLevel As Integer
        Dim ShowAccounts As Boolean

        ' The accounts part of the dialog is shown for the list reports and hidden for Effective
        ' Permissions of sites.
        ShowAccounts = IIf(ReportManager.CurrentReport.ReportName = "Effective Permissions of sites", False, True)
        Dim userSelection As UserSelectionForm

        ' A URL cell holding Nothing compares equal to "" in VB, so an empty or unset URL gets the
        ' warning instead of the dialog.
        If Not ScopeAndUrlGrid.SelectedRows(0).Cells(1).Value = "" Then
            ' The scope number comes from GetScopeForUserSettingsDialog; the dialog also gets the
            ' report's accounts table, the shared _dtlist that BeforeLeave later appends to the
            ' report table, and the row's current Accounts text.
            ScopeLevel = GetScopeForUserSettingsDialog(ReportManager.CurrentReport.ReportName, CStr(ScopeAndUrlGrid.SelectedRows(0).Cells(0).Value))
            Dim selectedURL As String = CStr(ScopeAndUrlGrid.SelectedRows(0).Cells(1).Value)
            userSelection = New UserSelectionForm(selectedURL, ScopeLevel, ReportManager.CurrentReport.ReportName, ReportManager.CurrentReport.AccountsTable, _dtlist, CStr(ScopeAndUrlGrid.SelectedRows(0).Cells("Accounts").Value), ShowAccounts)
            Me.Cursor = System.Windows.Forms.Cursors.Default
            If userSelection.ShowDialog() = DialogResult.OK Then
                ' The report keeps the selection exactly as returned, possibly empty, while the
                ' grid cell shows the all-users label for an empty selection.
                ReportManager.CurrentReport.SelectedAccounts = userSelection._selectedLogins
                If userSelection._selectedLogins = "" Then
                    userSelection._selectedLogins = "All users/groups in the site collection"
                End If
                ScopeAndUrlGrid.Item("Accounts", ScopeAndUrlGrid.SelectedRows(0).Index).Value = userSelection._selectedLogins
            End If
            userSelection.Dispose()
            Exit Sub
        Else
            MsgBox("Please select or enter a valid URL.", MsgBoxStyle.Exclamation, Common.Product._shortName)
            Exit Sub
        End If

Err_UserSettingsButton_Click:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ScopeandURLPage", "UserSettingsButton_Click()", Err.Description)
        ' Resume Next carries on after the failing statement, so a logged error does not stop the
        ' handler.
        Resume Next
    End Sub
    ''' <summary>
    ''' For Effective Permissions of sites the checked site radio wins and the row's scope text is a
    ''' fallback; for the list reports only the row's scope text counts, compared case-blind.
    ''' Unmatched text or another report gives 0. Example: a list-report row scoped "connected list
    ''' only" gives 3.
    ''' </summary>
    Private Function GetScopeForUserSettingsDialog(ByVal reportName As String, ByVal ScopeName As String) As Integer
        Select Case reportName
            Case "Effective Permissions of sites"
                If AllSitesInWebApplicationOption.Checked = True Then
                    Return 1
                ElseIf ConnectedAndSubSitesOption.Checked = True Then
                    Return 2
                ElseIf ConnectedSiteOnlyOption.Checked = True Then
                    Return 3
                Else
                    If String.Equals(ScopeName, "All sites in web application", StringComparison.InvariantCultureIgnoreCase) Then
                        Return 1
                    ElseIf String.Equals(ScopeName, "Connected site and its sub-sites", StringComparison.InvariantCultureIgnoreCase) Then
                        Return 2
                    ElseIf String.Equals(ScopeName, "Connected site only", StringComparison.InvariantCultureIgnoreCase) Then
                        Return 3
                    End If
                End If
            Case "Effective Permissions of lists"
                If String.Equals(ScopeName, "All lists in the connected site and its sub-sites", StringComparison.InvariantCultureIgnoreCase) Then
                    Return 1
                ElseIf String.Equals(ScopeName, "All lists in the connected site", StringComparison.InvariantCultureIgnoreCase) Then
                    Return 2
                ElseIf String.Equals(ScopeName, "Connected list only", StringComparison.InvariantCultureIgnoreCase) Then
                    Return 3
                End If
            Case "Effective Permissions of list items"
                If String.Equals(ScopeName, "All lists in the connected site and its sub-sites", StringComparison.InvariantCultureIgnoreCase) Then
                    Return 1
                ElseIf String.Equals(ScopeName, "All lists in the connected site", StringComparison.InvariantCultureIgnoreCase) Then
                    Return 2
                ElseIf String.Equals(ScopeName, "Connected list only", StringComparison.InvariantCultureIgnoreCase) Then
                    Return 3
                End If
        End Select
    End Function
    ''' <summary>
    ''' Picks the URL rule from report and level: the site report needs a site-collection URL at
    ''' levels 2 and 3 and a general URL at level 1; the list reports need a list URL at level 3 and
    ''' a site URL otherwise. Any other report or level ends with the default False.
    ''' </summary>
    Private Function ValidScopeURL(ByVal url As String, ByVal level As Integer, ByVal reportName As String) As Boolean
        Select Case reportName
            Case "Effective Permissions of sites"
                If level = 3 Or level = 2 Then
                    If UriTextFormatter.ValidationRules.IsValidSiteCollectionUrl(url) Then
                        Return True
                    Else
                        Return False
                    End If
                ElseIf level = 1 Then
                    If UriTextFormatter.ValidationRules.IsValidUrl(url, False) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Case "Effective Permissions of lists", "Effective Permissions of list items"
                If level = 3 Then
                    If UriTextFormatter.ValidationRules.IsValidListUrl(url, False, True) Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    If UriTextFormatter.ValidationRules.IsValidSiteUrl(url, False, False, Nothing) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
        End Select
    End Function


    ''' <summary>
    ''' Fills the drop-down with the 20 most recently accessed URLs stored under the scope key that
    ''' AddDetails would use for the current radio state; with 25 Site entries only the newest 20
    ''' appear. Existing items are replaced, not merged.
    ''' </summary>
    Public Sub LoadUrlsIntoCombo()
        Try
            Dim urlinfos As IEnumerable(Of String) = Nothing
            If ConnectedListOnlyOption.Checked AndAlso ReportManager.CurrentReport.OutputOption = "List" Then
                urlinfos = From info In MruMaintainer.MruUrls.AllUrls
                        Where info.Scope = "List"
                        Order By info.Accessed Descending
                        Take 20
                        Select info.Url
            ElseIf ConnectedWebApplicationOption.Checked AndAlso ReportManager.CurrentReport.OutputOption = "Web Application" Then
                urlinfos = From info In MruMaintainer.MruUrls.AllUrls
                        Where info.Scope = "WebApp"
                        Order By info.Accessed Descending
                        Take 20
                        Select info.Url
            Else
                urlinfos = From info In MruMaintainer.MruUrls.AllUrls
                        Where info.Scope = "Site"
                        Order By info.Accessed Descending
                        Take 20
                        Select info.Url
            End If

            UrlComboBox.Items.Clear()
            UrlComboBox.Items.AddRange(urlinfos.ToArray)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PRScopeAndUrlPage", "GetUrlsToLoadComboBox()", ex.Message)
        End Try
    End Sub

#Region " Task Runner "
    ''' <summary>
    ''' The getter returns the instance created with the page; values assigned through the setter
    ''' are discarded.
    ''' </summary>
    Public Property TaskStatusSource() As TaskRunnerStatusUpdateEventSource
        Get

            Return _taskStatusSource
        End Get
        Set(ByVal value As TaskRunnerStatusUpdateEventSource)

        End Set
    End Property
    Private _taskStatusSource As New TaskRunnerStatusUpdateEventSource

    ''' <summary>
    ''' A positive percentage gives a determinate bar at that value; zero or less, the default that
    ''' AddDetails uses, gives a marquee bar with the message only.
    ''' </summary>
    Private Sub UpdateProgressStatus(ByVal message As String, Optional ByVal percentage As Integer = 0)
        Try
            If percentage > 0 Then
                processStatusUpdater.MarqueeStyle = False
                processStatusUpdater.OnProcessStatusUpdate(message, percentage)
            Else
                processStatusUpdater.MarqueeStyle = True
                processStatusUpdater.OnProcessStatusUpdate(message)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PRScopeandURLPage", "UpdateProgressStatus()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reports the cancel and stops further cancel requests; AddDetails polls IsCancelRequested at
    ''' its two checkpoints and ends the process itself.
    ''' </summary>
    Private Sub processStatusUpdater_ProcessCancel(ByVal sender As Object, ByVal e As ProcessCancelEventArgs) Handles processStatusUpdater.ProcessCancel
        UpdateProgressStatus("Canceling...")
        processStatusUpdater.CanCancel = False
        e.Cancel = False
    End Sub

    Private Sub processStatusUpdater_ProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs) Handles processStatusUpdater.ProcessStart
        ' This is where the validation and adding started from AddButton_Click actually run.
        AddDetails()
    End Sub

#End Region

End Class
