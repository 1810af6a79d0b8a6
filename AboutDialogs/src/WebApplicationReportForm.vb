' Shows one web-application or site-collection report in a grid, with the main window's report
' menus switched on while this window is active. Load decides from the global report name which
' controls appear. Shown posts OpenSiteCollectionReport, which fills the header boxes and the
' group-by combo, then LoadReportData starts data collection, resolves the metadata table, and has
' BuildQuery compose the SQL that BindGrid hands to the shared grid helper. BuildQuery depends on
' sMetadataTable being set first. The group-by combo, the Go button and the Modify dialog all run
' that same query-and-bind path again.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Security.Permissions
Imports System.Security.Principal
Imports System.Data
Imports System.Data.OleDb
Imports System.Math
Imports Pelvera.PELMEDOR
Imports System.Data.SqlClient
Imports Pelvera.PELMEDOR.Reporting
Imports Pelvera.Office.Application.Logging

Public Class WebApplicationReportForm

    ''' <summary>
    ''' Holds the report's category, name, scope, site URL and filter. ModifyButton_Click replaces
    ''' the whole object, so every later query reads the new values.
    ''' </summary>
    Public Property ReportSettings() As TreeNodeData
        Get
            Return _UsersControl
        End Get
        Set(ByVal Value As TreeNodeData)
            _UsersControl = Value
        End Set
    End Property

    Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Last query built; BuildQuery, LoadReportData and GoButton_Click all write it.
    ''' </summary>
    Dim strQuery As String
    Dim _UsersControl As New TreeNodeData()
    ''' <summary>
    ''' Table placed after FROM by BuildQuery; LoadReportData and GoButton_Click set it before
    ''' calling BuildQuery, and the group-by combo reuses whatever they left.
    ''' </summary>
    Dim sMetadataTable As String
    Dim _selectedDays As Integer
    Public _reportTitle As String
    Dim _selectedDaysDefaultValue As Integer = 30

    'To handle the functionlaity when form activates
    Private Sub Form_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' This method enables menus
        My.Forms.MainForm2.ExportMenuItem.Enabled = True
        My.Forms.MainForm2.PrintMenuItem.Enabled = True
        My.Forms.MainForm2.PrintPreviewMenuItem.Enabled = True
        My.Forms.MainForm2.FindMenuItem.Enabled = True
        My.Forms.MainForm2.FilterMenuItem.Enabled = True
        My.Forms.MainForm2.SortMenuItem.Enabled = True
        My.Forms.MainForm2.RefreshMenuItem.Enabled = True
        ' The count is read from the shared grid helper, not from this form's grid, so it is the
        ' value that helper last stored.
        My.Forms.MainForm2.RowCountStatusLabel.Text = "Number of rows: " & GridDisplayFunctions2._displayedRowCount
    End Sub

    'To handle the functionlaity when form de-activates
    Private Sub Form_Deactivate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        ' This method disables the menu
        My.Forms.MainForm2.ExportMenuItem.Enabled = False
        My.Forms.MainForm2.PrintMenuItem.Enabled = False
        My.Forms.MainForm2.PrintPreviewMenuItem.Enabled = False
        My.Forms.MainForm2.FindMenuItem.Enabled = False
        My.Forms.MainForm2.FilterMenuItem.Enabled = False
        My.Forms.MainForm2.SortMenuItem.Enabled = False
        My.Forms.MainForm2.RefreshMenuItem.Enabled = False
        ' Cleared on deactivate so no count shows for an inactive report; Form_Activated restores
        ' it.
        My.Forms.MainForm2.RowCountStatusLabel.Text = ""
    End Sub

    'To handle the closing event of the Form
    Private Sub Form_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Passes False to the shared helper's SetControlsEnabled as the window closes; the Shown
        ' comment names the same call on the main window's side.
        GridDisplayFunctions2.SetControlsEnabled(False)
    End Sub

    'To handle the functionality when form loads
    Private Sub Form_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The same five report names are checked again in MakeWebApplicationGroupByFields and
        ' OpenSiteCollectionReport, so a new grouped report must be added to all three lists; this
        ' one tests Common.GReportName while the others test ReportSettings.ReportName.
        If Common.GReportName = "Page Visits" Or Common.GReportName = "Site Collection Summary" Or Common.GReportName = "Web Application Features" Or Common.GReportName = "Site Collection Features" Or Common.GReportName = "Farm Features" Then
            Me.GroupByLabel.Visible = True
            Me.GroupByCombo.Visible = True
        Else
            Me.GroupByLabel.Visible = False
            Me.GroupByCombo.Visible = False
        End If

        ' Modify is offered only when Common.GReportName exactly equals one of these names.
        Dim modifiableReports As String() = {"Managed Metadata Collection", "Sandboxed Solutions", "Authentication Providers", "Alternate Access Mappings", "SharePoint Designer Settings - Site Collection Level", "Blocked File Types", "Site Collection Features", "Site Collection Administrators", "Site Collection Workflow Templates", "Page Visits", "Site Collection Quotas and Locks", "Site Collection Summary"}
        Dim blnExists As Boolean = False
        ' The loop keeps scanning after a match, so a duplicate entry changes nothing.
        For Each strValue In modifiableReports
            If strValue = Common.GReportName Then
                blnExists = True
            End If
        Next
        If blnExists Then
            Me.ModifyButton.Visible = True
        Else
            Me.ModifyButton.Visible = False
        End If
        ' Sets only the window state and the date label here; data loading waits for Form_Shown.
        GetReportStartupFilters()
    End Sub

    Private Sub Form_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Loading runs on Shown rather than Load, so the window is on screen before the query
        ' starts. It is posted, as Windows raises Shown only after Show has returned, so the main
        ' window's steps after Show (SetControlsEnabled) come before the report's (the error button).
        BeginInvoke(New MethodInvoker(AddressOf OpenSiteCollectionReport))
    End Sub
    'make report query
    Public Function BuildQuery() As String
        Dim dtFilter As DataTable = Nothing
        Dim cnConnection As SqlConnection = Nothing
        ' strQuery is a form field, so it is cleared first: an error before the query is built
        ' returns an empty query.
        strQuery = ""
        Try
            Dim sGrpBy As String = Nothing
            Dim lCol As DataRow
            With Common.Application
                ' The connection is closed in Finally on every path, including the Exit Try below.
                cnConnection = Data.OpenConnection(._reportDatabasePath, False, "", "")
            End With
            If Not cnConnection Is Nothing Then
                If cnConnection.State = ConnectionState.Open Then
                    ' Apostrophes are doubled so a name such as O'Neil becomes 'O''Neil' and stays
                    ' inside the SQL literal.
                    Dim FilterTable As String = "SELECT * FROM FilterTable WHERE [Report Category]='" & Replace(ReportSettings.ReportCategory, "'", "''") & "' AND [Report Name]='" & Replace(ReportSettings.ReportName, "'", "''") & "'"
                    dtFilter = Data.OpenQuery(FilterTable, cnConnection, "", False)
                    If Not dtFilter Is Nothing Then
                        ' A saved filter exists for this report; only the first matching row is
                        ' used, and the filter button is shown.
                        If dtFilter.Rows.Count > 0 Then
                            ' The group-by list is stored on the shared helper so MakeFilterQuery
                            ' groups by the same columns.
                            sGrpBy = MakeWebApplicationGroupByFields()
                            GridDisplayFunctions2._selectedFilterValue = sGrpBy
                            lCol = dtFilter.Rows(0)
                            ' An empty or "Today" value is replaced by the helper's current filter
                            ' value; the change goes into the in-memory row only, and nothing here
                            ' writes it back to the database.
                            If lCol("Value").ToString = "" Or lCol("Value").ToString = "Today" Then
                                lCol("Value") = GridDisplayFunctions2._filterValue
                            End If
                            strQuery = GridDisplayFunctions2.MakeFilterQuery(sMetadataTable, GridDisplayFunctions2._selectedFilterValue, lCol("Field Name").ToString, lCol("Operator").ToString, lCol("Value").ToString, False)
                            My.Forms.MainForm2.btnFilter.Visible = True
                        Else
                            ' With no saved filter, e.g. sGrpBy "[Site URL], [Title]" and table T
                            ' give "SELECT[Site URL], [Title]FROM T GROUP BY [Site URL], [Title]";
                            ' GROUP BY is added only when the list is not empty.
                            sGrpBy = MakeWebApplicationGroupByFields()
                            strQuery = "SELECT" & sGrpBy & "FROM " & sMetadataTable
                            If Not sGrpBy = "" Then
                                strQuery = strQuery & " GROUP BY " & sGrpBy
                            End If
                            GridDisplayFunctions2._selectedFilterValue = sGrpBy
                            My.Forms.MainForm2.btnFilter.Visible = False
                        End If
                    End If
                End If
            End If
            'This is used to remove the data available since info if Page visits report has Site collection URL filter
            If Common.GReportName = "Page Visits" And Common.GReportURL <> "All" Then
                ' The range starts at the site's creation date and moves earlier if any collected
                ' from-date is earlier. It ends at the latest to-date. Example: created 5 Mar,
                ' from-dates 1 Mar and 10 Mar, to-dates 2 Apr and 9 Apr give 1 Mar - 9 Apr.
                Dim dtCreateDate As Date = CommonFunctions.GetWebCreatedDate(Common.GReportURL)
                Dim dtUploadDate As Date = Nothing
                If Common.ListToDate.Count > 0 Then
                    dtUploadDate = Common.ListToDate.Item(0)
                    For Each dt As Date In Common.ListFromDate
                        If dt < dtCreateDate Then
                            dtCreateDate = dt
                        End If
                    Next
                    For Each dt As Date In Common.ListToDate
                        If dt > dtUploadDate Then
                            dtUploadDate = dt
                        End If
                    Next
                End If
                ' A Date set to Nothing holds its minimum value, so with no to-dates the panel is
                ' hidden. Exit Try then goes straight to Finally and still returns the query
                ' already built.
                If dtCreateDate = Nothing Or dtUploadDate = Nothing Then
                    Me.AvailableSincePanel.Visible = False
                    Exit Try
                End If
                Me.AvailableSincePanel.Visible = True
                Me.AvailableSinceLabel.Visible = True
                ' Both dates use default ToString formatting, so the text follows the current
                ' culture.
                AvailableSinceLabel.Text = "" & dtCreateDate.ToString() & " - " & dtUploadDate.ToString() & ""
            Else
                Me.AvailableSincePanel.Visible = False
            End If

        Catch ex As Exception
            ' After an error the method returns whatever strQuery held, which is empty if the
            ' failure came before the query was assigned.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationForm", "MakeQuery()", Err.Number & vbTab & ex.Message)
        Finally
            If Not dtFilter Is Nothing Then
                dtFilter = Nothing
            End If
            If Not cnConnection Is Nothing Then
                cnConnection.Close()
                cnConnection = Nothing
            End If
        End Try
        Return strQuery
    End Function
    Public Sub LoadReportData()
        Dim ObjReportData As IPermissionReporter
        Try
            ' The filter argument is empty here, while GoButton_Click passes
            ' ReportSettings.ReportFilter.
            ObjReportData = ReportFactory.CreateReportCategory(Common.Application._reportDatabasePath, ReportSettings.ReportCategory, ReportSettings.Scope, ReportSettings.SiteUrl, "", Common.ReportDays, Common.CollectDataFor, "", "", False, False, "", "Default", "", "")
            ObjReportData.SetReportName(Me.ReportNameBox.Text)
            With ObjReportData
                ' Collection runs first; the table name, query and bind follow in that order.
                .StartDataCollection(False, False)
                ' The table name comes from ReportNameBox, which OpenSiteCollectionReport has just
                ' set to ReportSettings.ReportName.
                sMetadataTable = DataTableOperations.GetTableName(ReportSettings.ReportCategory, Me.ReportNameBox.Text)
                strQuery = BuildQuery()
                BindGrid(strQuery)
            End With
        Catch ex As Exception
            ' Any failure, including a call on a reporter the factory did not create, is logged,
            ' and the grid keeps its previous contents.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationForm", "GetWebApplicationReportData()", ex.Message)
        End Try
    End Sub

    'On change of combobox items the GroupBy fields in report are reflected.
    Private Sub GroupByCombo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroupByCombo.SelectedIndexChanged
        ' With Resume Next, a failing statement is logged and execution continues with the next
        ' one.
        On Error GoTo L0
        Dim m_vstr As String = Nothing
        ' Tag holds the grouping last applied, so the query is rebuilt only when the selection
        ' really changes; BindCmbGrpBy presets Tag so its own initial selection does not trigger a
        ' reload.
        If Me.GroupByCombo.Tag <> Me.GroupByCombo.Text Then
            Me.GroupByCombo.Tag = Me.GroupByCombo.Text
            Dim sQuery As String = BuildQuery()
            BindGrid(sQuery)
            Me.Cursor = Cursors.Default
        End If
        Exit Sub
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationForm", "CmbGrpBy_SelectedIndexChanged()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Sub
    Public Sub BindGrid(ByVal recordsQuery As String)
        ' All other helper arguments are fixed, so every bind in this form differs only in the
        ' query.
        GridDisplayFunctions2.FillGridUsingLoop(ServerGrid, recordsQuery, False, 0, 0, "", False)
    End Sub

    ''' <summary>
    ''' Returns a comma-separated list of bracketed column names, or an empty string when the report
    ''' has no fields.
    ''' </summary>
    Private Function MakeWebApplicationGroupByFields() As String
        On Error GoTo L3
        'This sub-procedure makes the groupby fields
        Dim sConsolidateGroupByCriteria As String = ""
        Dim vstrGroupByFields As String()
        Dim sFilterWebApplication As String = ""
        vstrGroupByFields = Nothing
        Dim sGroupByCriteria As String = ""
        ' The report's fields come from the shared helper as one pipe-separated string.
        sConsolidateGroupByCriteria = GridDisplayFunctions2.GetReportFields(False)
        If Not sConsolidateGroupByCriteria = "" Then
            vstrGroupByFields = Split(sConsolidateGroupByCriteria, "|")
            Select Case ReportSettings.ReportName
                ' For grouped reports the column chosen in the combo goes first.
                Case "Page Visits", "Site Collection Summary", "Web Application Features", "Site Collection Features", "Farm Features"
                    sGroupByCriteria = "[" & Me.GroupByCombo.Text & "], "
                Case Else
                    sGroupByCriteria = ""
            End Select
            If Not vstrGroupByFields Is Nothing Then
                For i As Integer = 0 To UBound(vstrGroupByFields)
                    ' The chosen column is skipped here because it was already added.
                    If Not vstrGroupByFields(i).ToString = Me.GroupByCombo.Text Then
                        If ReportSettings.ReportName = "Page Visits" Then
                            ' For Page Visits this column is kept out of the loop so it can be
                            ' placed at the very front below.
                            If Not vstrGroupByFields(i).ToString = "Front-end Web Server" Then
                                sGroupByCriteria = sGroupByCriteria & "[" & vstrGroupByFields(i).ToString & "], "
                            End If
                        Else
                            sGroupByCriteria = sGroupByCriteria & "[" & vstrGroupByFields(i).ToString & "], "
                        End If
                    End If
                Next
            End If

            ' Example: fields "A|B|Front-end Web Server" with B chosen build "[B], [A], ", and
            ' this step makes it " [Front-end Web Server], [B], [A], ".
            If ReportSettings.ReportName = "Page Visits" Then
                sGroupByCriteria = " [Front-end Web Server], " + sGroupByCriteria
            End If
            ' Removes the trailing separator, e.g. "[B], [A], " becomes "[B], [A]".
            If sGroupByCriteria.EndsWith(", ") Then
                sGroupByCriteria = Mid(sGroupByCriteria, 1, Len(sGroupByCriteria) - 2)
            End If

        End If
        MakeWebApplicationGroupByFields = sGroupByCriteria
        Exit Function
L3:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationForm", "MakeWebApplicationGroupByFields()", Err.Number & vbTab & Err.Description)
        ' After logging, execution continues; a failure before the assignment leaves the function
        ' returning Nothing.
        Resume Next
    End Function

    'Binds Combobox items to the control
    Private Sub BindCmbGrpBy()
        Me.GroupByCombo.Items.Clear()
        Dim vstrGroupByFields As String()
        Dim sConsolidateGroupByCriteria As String = ""
        vstrGroupByFields = Nothing
        Dim sGroupByCriteria As String = ""
        ' Group-by choices come as a pipe-separated string keyed by report name.
        sConsolidateGroupByCriteria = CommonFunctions.GetReportGroupByFields(ReportSettings.ReportName, False)
        If Not sConsolidateGroupByCriteria = "" Then
            vstrGroupByFields = Split(sConsolidateGroupByCriteria, "|")
            If Not vstrGroupByFields Is Nothing Then
                For i As Integer = 0 To UBound(vstrGroupByFields)
                    Me.GroupByCombo.Items.Add(vstrGroupByFields(i).ToString)
                Next
            End If
        End If
        ' Needs at least one choice, since Items(0) is read. Tag is set before SelectedIndex so
        ' the change event finds them equal and skips the query.
        Me.GroupByCombo.Tag = Me.GroupByCombo.Items(0).ToString
        Me.GroupByCombo.SelectedIndex = 0
    End Sub

    Private Sub ServerGrid_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles ServerGrid.CellPainting

        ' Each paint event calls the helper once for every column index, passing the same event
        ' arguments.
        For i As Integer = 0 To Me.ServerGrid.Columns.Count - 1
            GridDisplayFunctions2.PaintMergedCells(sender, i, e)
        Next
    End Sub

    Private Sub ModifyButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ModifyButton.Click
        ' The wizard receives a clone, so cancelling leaves the current settings untouched.
        Using m_objCreateReportForm As New ReportWizardForm()
            m_objCreateReportForm.LoadReportControl(ReportSettings.Clone())
            ' The old name is kept so the report can be compared after the dialog edits the
            ' settings.
            Dim sReportname As String = ReportSettings.ReportName
            If m_objCreateReportForm.ShowDialog() = DialogResult.OK Then
                ReportSettings = m_objCreateReportForm.GetReportControl()
                ' Same report: the date label is redone and the data reloaded in this window. A
                ' different report is handed to the main window's OpenReport together with this
                ' form.
                If String.Equals(sReportname, ReportSettings.ReportName) Then
                    GetReportStartupFilters()
                    OpenSiteCollectionReport()
                Else
                    My.Forms.MainForm2.OpenReport(Me, ReportSettings)
                End If
            End If
        End Using
    End Sub

    Private Sub GoButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GoButton.Click
        Dim objReportingData As IPermissionReporter
        ' The grid is emptied before collection starts, so a failed run leaves it blank.
        Me.ServerGrid.DataSource = Nothing
        Try
            objReportingData = ReportFactory.CreateReportCategory(Common.Application._reportDatabasePath, ReportSettings.ReportCategory, ReportSettings.Scope, ReportSettings.SiteUrl, ReportSettings.ReportFilter, Common.ReportDays, Common.CollectDataFor, "", "", False, False, "", "Default", "", "")
            objReportingData.SetReportName(Me.ReportNameBox.Text)
            With objReportingData
                .StartDataCollection(False, False)
                ' Uses ReportSettings.ReportName where LoadReportData uses the name box; both hold
                ' the same text after OpenSiteCollectionReport.
                sMetadataTable = DataTableOperations.GetTableName(ReportSettings.ReportCategory, ReportSettings.ReportName)
                strQuery = BuildQuery()
                BindGrid(strQuery)
            End With
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationForm", "cmdGo_Click()", ex.Message)
        Finally
            objReportingData = Nothing
            ' Repaints in Finally, whether or not collection succeeded.
            Me.Refresh()
        End Try
    End Sub

    Private Sub GetReportStartupFilters()
        ' The permission-error flag is cleared each time a report starts.
        Common.GUserPermissionError = False
        Me.WindowState = FormWindowState.Maximized
        My.Forms.MainForm2.RowCountStatusLabel.Text = ""
        ' The label follows the collection mode, e.g. "Last 30 days". Custom dates widen the panel
        ' from 212 to 350 to fit two dates.
        If Common.CollectDataFor = "Last N Days" Then
            Me.LastLabel.Text = "Last " & Common.ReportDays & " days"
            DaysPanel.Width = 212
        ElseIf Common.CollectDataFor = "Custom Date" Then
            Me.LastLabel.Text = " Between " & Common.ReportStartDate.Date & " and " & Common.ReportEndDate.Date
            DaysPanel.Width = 350

        Else
            Me.LastLabel.Text = Common.CollectDataFor
            DaysPanel.Width = 212
        End If
    End Sub
    ''' <summary>
    ''' Whenever this report control we need to call this function
    ''' </summary>
    Private Sub OpenSiteCollectionReport()
        Refresh()
        Me.ReportNameBox.Text = ReportSettings.ReportName
        ' Scope 1 means all web applications; any other value shows the connected application
        ' only.
        Me.ScopeBox.Text = IIf(ReportSettings.Scope = 1, "All web applications", "Connected web application only")
        Common.GReportScope = Me.ScopeBox.Text
        If ReportSettings.ReportName = "Web Application Features" Or ReportSettings.ReportName = "Site Collection Features" Or ReportSettings.ReportName = "Page Visits" Or ReportSettings.ReportName = "Site Collection Summary" Or ReportSettings.ReportName = "Farm Features" Then
            ' Grouped reports get a taller input panel and a filled combo; only Page Visits shows
            ' the days panel.
            PanelInput.Height = 66
            BindCmbGrpBy()
            If ReportSettings.ReportName = "Page Visits" Then
                Me.DaysPanel.Visible = True
            Else
                Me.DaysPanel.Visible = False
            End If
        End If
        ' An empty site URL shows "All" and titles the window with the machine name.
        If Not ReportSettings.SiteUrl = "" Then
            Me.UrlBox.Text = ReportSettings.SiteUrl
            Me.Text = ReportSettings.ReportName & " - " & "[" & ReportSettings.SiteUrl & "]"
        Else
            Me.UrlBox.Text = "All"
            Me.Text = ReportSettings.ReportName & " - " & "[" & Environment.MachineName & "]"
        End If
        ' BuildQuery reads GReportURL to decide whether Page Visits shows its date range.
        Common.GReportURL = Me.UrlBox.Text
        ' Lets pending window messages, such as painting, run before the blocking data load.
        System.Windows.Forms.Application.DoEvents()
        LoadReportData()
    End Sub
End Class
