' Lets the user pick a report from a three-level tree (root, category, report) and shows its
' description and field list before the wizard moves on. OnPageInitialize fills the tree and
' restores a selection from the shared Common.GSelectedReportNode or the last generated report.
' Selecting a node fires Tv_Reports_AfterSelect, which updates the description and fields panels
' and, for a report node, writes the key, label and category index into m_reportWiz.
' RestoreSelectedNode reads that state back to reselect the report, and ValidateSelection accepts
' only report-level nodes, with an extra settings check for IIS-log usage reports.
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Public Class ReportSelectionPage3
    Inherits WizardTypes.ReportPageBase
    ''' <summary>
    ''' reportWiz is the selection state this page shares with the wizard; it is stored before
    ''' InitializeComponent and is what SelectionState returns.
    ''' </summary>
    Public Sub New(ByVal reportWiz As TreeNodeData)
        MyBase.New()
        Me.m_reportWiz = reportWiz
        InitializeComponent()
    End Sub

    Public Overrides Sub OnPageInitialize()
        ' Any runtime error jumps to errGate, which logs it and resumes at the next statement, so
        ' one failing step does not stop the ones after it.
        On Error GoTo errGate
        MyBase.OnPageInitialize()
        Dim treeBinder As New ReportTreeBinder
        treeBinder.FillReportTree(ReportTree, ReportIcons, False)

        ' The last generated report wins. With no current node it is taken, and with a current
        ' node whose text differs it replaces it, so whenever lastSelectedReportName is set,
        ' GSelectedReportNode ends up holding it.
        If Common.GSelectedReportNode Is Nothing Then
            If Not LoadLastGeneratedReportName.lastSelectedReportName Is Nothing Then
                Common.GSelectedReportNode = LoadLastGeneratedReportName.lastSelectedReportName
            End If
        ElseIf Not Common.GSelectedReportNode Is Nothing Then
            If Not LoadLastGeneratedReportName.lastSelectedReportName Is Nothing AndAlso Not Common.GSelectedReportNode.Text = LoadLastGeneratedReportName.lastSelectedReportName.Text Then
                Common.GSelectedReportNode = LoadLastGeneratedReportName.lastSelectedReportName
            End If
        End If
        If Not Common.GSelectedReportNode Is Nothing Then
            RestoreSelectedNode(Common.GSelectedReportNode)
        Else
            ' With nothing to restore, the default is the first report of the first category: the
            ' root and that category are expanded, then their first child is selected.
            ReportTree.Nodes(0).Expand()
            ReportTree.Nodes(0).Nodes(0).Expand()
            ReportTree.Select()
            ReportTree.Nodes(0).Nodes(0).TreeView.SelectedNode = ReportTree.Nodes(0).Nodes(0).Nodes(0)
        End If
        Exit Sub

errGate:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportSelectionPage", "Initialize()", CStr(Err.Number) & vbTab & Err.Description)
        Resume Next
    End Sub
    Public Overrides Function ValidateSelection() As Boolean
        If Not MyBase.ValidateSelection() Then Return False
        ' Only nodes with both a parent and a grandparent are reports. Choosing the root or a
        ' category ends in the warning below.
        If Not (ReportTree.SelectedNode.Parent Is Nothing) AndAlso Not (ReportTree.SelectedNode.Parent.Parent Is Nothing) Then


            ' These usage reports are matched by their exact display text and need IIS log
            ' directories configured, so a report shown under any other text skips this check.
            If ReportTree.SelectedNode.Text = "Site User Logon" Or ReportTree.SelectedNode.Text = "List Visits" Or ReportTree.SelectedNode.Text = "Page Visits" Or ReportTree.SelectedNode.Text = "Last Deleted Items (Library only)" Or ReportTree.SelectedNode.Text = "List Hits" Or ReportTree.SelectedNode.Text = "List Hits - Monthly Usage" Or ReportTree.SelectedNode.Text = "Page Hits" Or ReportTree.SelectedNode.Text = "Page Hits - Monthly Usage" Or ReportTree.SelectedNode.Text = "Site Hits Summary" Or ReportTree.SelectedNode.Text = "Site Hits Summary - Monthly Usage" Or ReportTree.SelectedNode.Text = "Site Usage Summary" Or ReportTree.SelectedNode.Text = "Site Visitors" Or ReportTree.SelectedNode.Text = "Site Visitors - Monthly Usage" Then
                If Common.CheckIISLogUsageSettings() = False Then
                    MsgBox("This report [Report Name: " + ReportTree.SelectedNode.Text + "] requires IIS log file directories to be configured to collect data. IIS log file directories are not configured yet." + vbNewLine + vbNewLine + "To configure, Go to Tools menu and click SharePoint Farm Reporter Settings (IIS Log Files Directory).", MsgBoxStyle.Information, Common.Product._shortName)
                    Return False
                End If
            End If
            Return True

        Else

            System.Windows.Forms.MessageBox.Show("Select a valid report", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
    End Function

    Public Overrides Sub OnPageDeactivate()
        MyBase.OnPageDeactivate()
    End Sub

    Private Sub Tv_Reports_BeforeCollapse(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles ReportTree.BeforeCollapse
        ' The root cannot be collapsed, so the categories always stay visible.
        If e.Node.Parent Is Nothing Then
            e.Cancel = True
        End If
    End Sub

    Private Sub Tv_Reports_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles ReportTree.AfterSelect
        On Error GoTo errGate

        FieldsTree.Nodes.Clear()
        Dim reportkeyName As String = ""
        If e.Node.Parent Is Nothing Then
            ' For the root, the description is kept in its Tag. For a category it is looked up by
            ' the category's text, and in both cases the fields panel is hidden and the
            ' description fills the page.
            DescriptionLabel.Text = CType(e.Node.Tag, String)
            FieldsPanel.Visible = False

            DescriptionPanel.Dock = DockStyle.Fill
            SeparatorPanel.Visible = False
        ElseIf e.Node.Parent.Parent Is Nothing Then
            DescriptionLabel.Text = DataTableOperations.GetReportCategoryDescription(e.Node.Text)
            FieldsPanel.Visible = False
            DescriptionPanel.Dock = DockStyle.Fill
            SeparatorPanel.Visible = False
        Else

            reportkeyName = DataTableOperations.getReportkeyName(e.Node.Text)
            DescriptionLabel.Text = DataTableOperations.GetReportDescription(reportkeyName, e.Node.Text)
            FieldsPanel.Visible = True
            DescriptionPanel.Dock = DockStyle.Top
            SeparatorPanel.Visible = True

            reportkeyName = CType(e.Node.Parent.Tag, String)

            FieldsTree.Nodes.Clear()
            reportkeyName = ""
            ' The key is looked up from the display text. An empty key exits before the wizard
            ' state or the shared node changes, so the previous report stays recorded in
            ' m_reportWiz.
            reportkeyName = DataTableOperations.getReportkeyName(e.Node.Text)
            If reportkeyName = "" Then Exit Sub
            FillTreeWithFields(e.Node.Text, reportkeyName, False, e.Node.Parent.Text)

            ' RestoreSelectedNode and the later wizard steps read these values.
            m_reportWiz.Value = reportkeyName
            m_reportWiz.Label = e.Node.Text
            Common.GSelectedReportNode = e.Node
            ' This is the category's index under the root. RestoreSelectedNode uses it to find
            ' the category again.
            m_reportWiz.ParentNodeIndex = e.Node.Parent.Index
            ApplyReportCategory()
            ' Scheduling is switched off each time a new report is chosen.
            DatabaseManager.ScheduleEnabled = False
        End If

        Exit Sub

errGate:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportSelectionPage", "Tv_Reports_AfterSelect()", CStr(Err.Number) & vbTab & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Fields arrive as one pipe-delimited string, and each non-blank piece becomes a top-level
    ''' node in FieldsTree.
    ''' </summary>
    Private Sub FillTreeWithFields(ByVal reportName As String, ByVal reportkey As String, ByVal isforms As Boolean, ByVal listName As String)
        On Error GoTo errGate
        Dim i As Integer
        Dim fields As String = ""
        Dim fieldArray() As String

        FieldsTree.BeginUpdate()
        FieldsTree.Nodes.Clear()

        If (DataTableOperations.IsDynamicReports(reportName)) Then
            fields = DataTableOperations.GetDynamicReportsFieldsInReportSelection(reportName)
        Else
            fields = DataTableOperations.GetFields(reportkey, reportName, False, "", "", "")
        End If

        CommonFunctions.GetUsageReportSettings(Common.IISLogBasedUsageReport, Common.SystemActivityForUsageReport)
        ' When IIS-log-based usage reporting is on, four reports lose the "Last 31 day hits"
        ' column. For example, "Title|Hits|Last 31 day hits" becomes "Title|Hits". The leading
        ' pipe is part of the match, so the column stays if it is the first field.
        If reportName = "Site Hits Summary" And Common.IISLogBasedUsageReport Then
            fields = fields.Replace("|Last 31 day hits", "")
        ElseIf reportName = "Site Visitors" And Common.IISLogBasedUsageReport Then
            fields = fields.Replace("|Last 31 day hits", "")
        ElseIf reportName = "Page Hits" And Common.IISLogBasedUsageReport Then
            fields = fields.Replace("|Last 31 day hits", "")
        ElseIf reportName = "List Hits" And Common.IISLogBasedUsageReport Then
            fields = fields.Replace("|Last 31 day hits", "")
        End If
        fieldArray = Split(fields, "|")

        For i = 0 To UBound(fieldArray)
            ' Empty or whitespace-only pieces are skipped, so "A||B" gives two nodes, not three.
            If Trim(fieldArray(i)) <> "" Then
                FieldsTree.Nodes.Add(fieldArray(i))
            End If
        Next
        FieldsTree.ExpandAll()
        FieldsTree.EndUpdate()
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        Exit Sub
errGate:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportSelectionPage", "FillTreeWithFields()", CStr(Err.Number) & vbTab & Err.Description)
        Resume Next
    End Sub
#Region " properties"
    Public ReadOnly Property SelectionState() As TreeNodeData
        Get
            Return Me.m_reportWiz
        End Get

    End Property

#End Region
    ''' <summary>
    ''' Matching is by text, not node identity, because the tree is rebuilt on each initialize. A
    ''' Label of Nothing or "" (VB compares both as equal to Nothing) means no report was stored in
    ''' the wizard state yet, so the category is located by the passed node's parent index.
    ''' Otherwise the stored ParentNodeIndex and Label are used.
    ''' </summary>
    Public Sub RestoreSelectedNode(ByVal nodetoSelect As TreeNode)
        Try
            Dim reportNode As TreeNode
            If m_reportWiz.Label = Nothing Then
                Dim selectedNode As New TreeNode
                selectedNode = nodetoSelect
                ReportTree.Nodes(0).Nodes(selectedNode.Parent.Index).Expand()
                For Each reportNode In ReportTree.Nodes(0).Nodes(selectedNode.Parent.Index).Nodes
                    If reportNode.Text = selectedNode.Text Then
                        ReportTree.Select()
                        ReportTree.Nodes(0).Nodes(selectedNode.Parent.Index).TreeView.SelectedNode = reportNode
                    End If
                Next
                Exit Sub
            End If
            ' An index past the number of categories throws rather than returning Nothing, which
            ' ends in the Catch and is logged.
            Dim categoryNode As TreeNode = ReportTree.Nodes(0).Nodes(m_reportWiz.ParentNodeIndex)
            If (Not categoryNode Is Nothing) Then
                categoryNode.Expand()
                For Each reportNode In categoryNode.Nodes
                    If reportNode.Text = m_reportWiz.Label Then
                        ReportTree.Select()
                        ReportTree.SelectedNode = reportNode
                    End If
                Next
                Exit Sub
            Else
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportSelectionPage", "RestoreSelectedNode()", "There might be the report selection error occurred", nodetoSelect.Parent.Index, m_reportWiz.ParentNodeIndex)
                ' If no category node is found, the passed node is selected directly.
                ReportTree.SelectedNode = nodetoSelect
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportSelectionPage", "RestoreSelectedNode()", CStr(Err.Number) & vbTab & Err.Description)

        End Try
    End Sub
#Region " Members "
    ''' <summary>
    ''' The shared selection state is set in the constructor and updated only when a report-level
    ''' node is selected.
    ''' </summary>
    Private m_reportWiz As TreeNodeData
#End Region

End Class
