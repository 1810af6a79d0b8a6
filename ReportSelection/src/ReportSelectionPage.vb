' Builds and drives the report-selection step of a wizard page. On load, ReportTree gets a root
' node holding machine information and six category nodes, each with report names fetched from
' DataTableOperations as children. Selecting a node shows one of three things: a category
' description, the root's server and user details, or a report leaf's description with a flat list
' of its fields in FieldsTree. Node Tag values carry this routing: a category is tagged with its
' own text, and a report leaf with a short category word. When ValidateSelection runs, it writes
' the chosen leaf's name and key to CategoryResolver.DefaultSettings. PreviousReportName then
' decides whether DatabaseManager treats the choice as a change that resets the saved query
' settings.
Imports Pelvera.PELMEDOR

Public Class ReportSelectionPage
    Inherits WizardTypes.ReportPageBase


#Region "Private Variables"
    ''' <summary>
    ''' Name of the last report accepted by ValidateSelection. Because it starts empty, the first
    ''' accepted report counts as a change unless its own name is also empty.
    ''' </summary>
    Private PreviousReportName As String = ""
#End Region

#Region "Constructor"
    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

#End Region

#Region "Form Events"
    ''' <summary>
    ''' Sets focus to the report tree
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <remarks></remarks>
    Private Sub ReportSelectionPage_PageActivate(ByVal sender As WizardTypes.ReportPageBase) Handles MyBase.PageActivate
        ' Runs on every page activation, so returning to this page puts keyboard focus back on the
        ' report tree.
        ReportTree.Focus()
    End Sub

    ''' <summary>
    ''' Loads the report tree
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ReportSelectionPage_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' LoadReports only appends nodes and never clears ReportTree, so the page relies on Load
        ' building the tree once.
        Call LoadReports()
    End Sub

    ''' <summary>
    ''' Shows the description and fields of the selected node
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ReportTree_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles ReportTree.AfterSelect
        ' Category nodes carry their own text as Tag, so this branch matches exactly the six
        ' categories built in LoadReports. The description is looked up by node text, and hiding
        ' the fields panel lets the description fill the page.
        If e.Node.Tag.ToString = "Security Reports" Or e.Node.Tag.ToString = "Usage Reports" Or e.Node.Tag.ToString = "Audit and Compliance Reports" Or e.Node.Tag.ToString = "Configuration Reports" Or e.Node.Tag.ToString = "Policy Reports" Or e.Node.Tag.ToString = "Inventory Reports" Then
            Me.DescriptionBox.Text = DataTableOperations.GetReportCategoryDescription(e.Node.Text)
            Me.FieldsPanel.Visible = False
            Me.DescriptionPanel.Dock = DockStyle.Fill
            Me.SeparatorPanel.Visible = False
        ElseIf e.Node.Tag.ToString = "Security" Or e.Node.Tag.ToString = "Usage" Or e.Node.Tag.ToString = "Audit" Or e.Node.Tag.ToString = "Configuration" Or e.Node.Tag.ToString = "Policy" Or e.Node.Tag.ToString = "Inventory" Then
            ' Report leaves are tagged with a short category word. The leaf text is the report
            ' name; it is mapped to a report key, and both values drive PopulateReportProperties.
            Dim strReportKey As String = Pelvera.PELMEDOR.DataTableOperations.getReportkeyName(e.Node.Text)
            PopulateReportProperties(strReportKey, e.Node.Text)
        Else
            ' Of the nodes LoadReports builds, only the root reaches this branch. Its Tag holds
            ' the server, user and OS text assembled there, which is shown verbatim.
            Me.FieldsPanel.Visible = False
            Me.DescriptionPanel.Dock = DockStyle.Fill
            Me.SeparatorPanel.Visible = False
            Me.DescriptionBox.Text = e.Node.Tag.ToString
        End If
    End Sub

#End Region

#Region "Private Functions"
    ''' <summary>
    ''' Loads Report TreeView
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadReports()
        Try
            Dim reportIndex As Integer
            Dim categoryNode As TreeNode
            Dim reportNames As String()
            Dim reportList As String
            ' BeginUpdate suspends redraw while nodes are added. Every exit path must reach
            ' EndUpdate, which is why the Catch also calls it.
            ReportTree.BeginUpdate()
            ' The root is attached to the tree first and each category is attached after being
            ' filled. If an exception stops loading, the categories added so far stay visible.
            Dim rootNode As TreeNode = ReportTree.Nodes.Add(System.Environment.MachineName.ToString + " - Standard Reports")
            With rootNode
                .ImageIndex = 0
                .SelectedImageIndex = 0
                ' Produces three lines separated by blank lines: "Server Name: <machine>",
                ' "Current user: <domain>\<user>" and "OS Version: <version>". AfterSelect shows
                ' this text when the root is selected.
                .Tag = "Server Name: " & System.Environment.MachineName.ToString & vbCrLf & vbCrLf & "Current user: " & System.Environment.UserDomainName & "\" & System.Environment.UserName & vbCrLf & vbCrLf & "OS Version: " & System.Environment.OSVersion.ToString
            End With

            ' Each category block repeats the same pattern. It creates the node with Tag equal to
            ' its text, which AfterSelect depends on. It then splits a semicolon-separated name
            ' list, sorts it, and adds one leaf per name, tagged with the short category word and
            ' using image 1. An empty list still adds the category, just without children.
            categoryNode = New TreeNode("Audit and Compliance Reports")
            With categoryNode
                .Tag = "Audit and Compliance Reports"
                .NodeFont = New System.Drawing.Font(ReportTree.Font, System.Drawing.FontStyle.Regular)
                .ImageIndex = 11
                .SelectedImageIndex = 11
                reportList = Pelvera.PELMEDOR.DataTableOperations.GetReports("Audit and Compliance Reports")
                If reportList <> "" Then
                    reportNames = Split(reportList, ";")
                    If Not reportNames Is Nothing Then
                        ' Sorting with the default string comparer makes leaves alphabetical
                        ' whatever order GetReports returns; for example, "B;A" gives leaf A, then
                        ' leaf B.
                        Array.Sort(reportNames)
                        For reportIndex = 0 To UBound(reportNames)
                            Dim child As New TreeNode(reportNames(reportIndex))
                            child.Tag = "Audit"
                            child.ImageIndex = 1
                            child.SelectedImageIndex = 1
                            .Nodes.Add(child)
                        Next
                    End If
                End If
            End With
            ' Categories appear under the root in the order these blocks run, not sorted.
            rootNode.Nodes.Add(categoryNode)
            categoryNode = Nothing
            reportList = ""
            reportNames = Nothing

            categoryNode = New TreeNode("Security Reports")
            With categoryNode
                .Tag = "Security Reports"
                .NodeFont = New System.Drawing.Font(ReportTree.Font, System.Drawing.FontStyle.Regular)
                .ImageIndex = 10
                .SelectedImageIndex = 10
                reportList = Pelvera.PELMEDOR.DataTableOperations.GetReports("Security Reports")
                If reportList <> "" Then
                    reportNames = Split(reportList, ";")
                    If Not reportNames Is Nothing Then
                        Array.Sort(reportNames)
                        For reportIndex = 0 To UBound(reportNames)
                            Dim child As New TreeNode(reportNames(reportIndex))
                            child.Tag = "Security"
                            child.ImageIndex = 1
                            child.SelectedImageIndex = 1
                            .Nodes.Add(child)
                        Next
                    End If
                End If
            End With
            rootNode.Nodes.Add(categoryNode)
            categoryNode = Nothing
            reportList = ""
            reportNames = Nothing

            categoryNode = New TreeNode("Policy Reports")
            With categoryNode
                .Tag = "Policy Reports"
                .NodeFont = New System.Drawing.Font(ReportTree.Font, System.Drawing.FontStyle.Regular)
                .ImageIndex = 15
                .SelectedImageIndex = 15
                reportList = Pelvera.PELMEDOR.DataTableOperations.GetReports("Policy Reports")
                If reportList <> "" Then
                    reportNames = Split(reportList, ";")
                    If Not reportNames Is Nothing Then
                        Array.Sort(reportNames)
                        For reportIndex = 0 To UBound(reportNames)
                            Dim child As New TreeNode(reportNames(reportIndex))
                            child.Tag = "Policy"
                            child.ImageIndex = 1
                            child.SelectedImageIndex = 1
                            .Nodes.Add(child)
                        Next
                    End If
                End If
            End With
            rootNode.Nodes.Add(categoryNode)
            categoryNode = Nothing
            reportList = ""
            reportNames = Nothing

            categoryNode = New TreeNode("Usage Reports")
            With categoryNode
                .Tag = "Usage Reports"
                .NodeFont = New System.Drawing.Font(ReportTree.Font, System.Drawing.FontStyle.Regular)
                .ImageIndex = 12
                .SelectedImageIndex = 12
                reportList = Pelvera.PELMEDOR.DataTableOperations.GetReports("Usage Reports")
                If reportList <> "" Then
                    reportNames = Split(reportList, ";")
                    If Not reportNames Is Nothing Then
                        Array.Sort(reportNames)
                        For reportIndex = 0 To UBound(reportNames)
                            Dim child As New TreeNode(reportNames(reportIndex))
                            child.Tag = "Usage"
                            child.ImageIndex = 1
                            child.SelectedImageIndex = 1
                            .Nodes.Add(child)
                        Next
                    End If
                End If
            End With
            rootNode.Nodes.Add(categoryNode)
            categoryNode = Nothing
            reportList = ""
            reportNames = Nothing

            categoryNode = New TreeNode("Configuration Reports")
            With categoryNode
                .Tag = "Configuration Reports"
                .NodeFont = New System.Drawing.Font(ReportTree.Font, System.Drawing.FontStyle.Regular)
                .ImageIndex = 9
                .SelectedImageIndex = 9
                reportList = Pelvera.PELMEDOR.DataTableOperations.GetReports("Configuration Reports")
                If reportList <> "" Then
                    reportNames = Split(reportList, ";")
                    If Not reportNames Is Nothing Then
                        Array.Sort(reportNames)
                        For reportIndex = 0 To UBound(reportNames)
                            Dim child As New TreeNode(reportNames(reportIndex))
                            child.Tag = "Configuration"
                            child.ImageIndex = 1
                            child.SelectedImageIndex = 1
                            .Nodes.Add(child)
                        Next
                    End If
                End If
            End With
            rootNode.Nodes.Add(categoryNode)
            categoryNode = Nothing
            reportList = ""
            reportNames = Nothing

            categoryNode = New TreeNode("Inventory Reports")
            With categoryNode
                .Tag = "Inventory Reports"
                .NodeFont = New System.Drawing.Font(ReportTree.Font, System.Drawing.FontStyle.Regular)
                .ImageIndex = 16
                .SelectedImageIndex = 16
                reportList = Pelvera.PELMEDOR.DataTableOperations.GetReports("Inventory Reports")
                If reportList <> "" Then
                    reportNames = Split(reportList, ";")
                    If Not reportNames Is Nothing Then
                        Array.Sort(reportNames)
                        For reportIndex = 0 To UBound(reportNames)
                            Dim child As New TreeNode(reportNames(reportIndex))
                            child.Tag = "Inventory"
                            child.ImageIndex = 1
                            child.SelectedImageIndex = 1
                            .Nodes.Add(child)
                        Next
                    End If
                End If
            End With
            rootNode.Nodes.Add(categoryNode)
            ' Only the root is expanded, so the categories start collapsed and their reports stay
            ' hidden until opened.
            rootNode.Expand()
            ReportTree.Select()
            ReportTree.EndUpdate()
        Catch ex As Exception
            ' Errors are logged and not rethrown, so the page still opens with whatever nodes were
            ' built.
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("CRReportSelectionPage", "LoadReports()", ex.Message)
            ReportTree.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Sets Description and Fields of the selected report
    ''' </summary>
    ''' <param name="ReportKeyName"></param>
    ''' <param name="ReportName"></param>
    ''' <remarks></remarks>
    Private Sub PopulateReportProperties(ByVal ReportKeyName As String, ByVal ReportName As String)
        Try
            ' The wait cursor covers the description and field lookups below. Both the normal path
            ' and the Catch restore the default cursor.
            Me.Cursor = Cursors.WaitCursor

            ' Both key and name must be non-empty. Otherwise nothing on the page changes, and the
            ' previously shown description and fields remain.
            If ReportKeyName <> "" And ReportName <> "" Then
                FieldsTree.Nodes.Clear()
                Me.DescriptionBox.Text = DataTableOperations.GetReportDescription(ReportKeyName, ReportName)
                Me.FieldsPanel.Visible = True
                ' This is the reverse of the category and root layout: the description docks to
                ' the top and the fields panel with its separator becomes visible beneath it.
                Me.DescriptionPanel.Dock = DockStyle.Top
                Me.SeparatorPanel.Visible = True

                FieldsTree.BeginUpdate()
                FieldsTree.Nodes.Clear()

                Dim Fields() As String
                Dim i As Integer
                Dim strFields As String
                ' Dynamic reports take their field list from a separate lookup keyed only by name.
                ' All other reports use GetFields with the key, the name, True and three empty
                ' strings.
                If DataTableOperations.IsDynamicReports(ReportName) Then
                    strFields = DataTableOperations.GetDynamicReportsFieldsInReportSelection(ReportName)
                Else
                    strFields = DataTableOperations.GetFields(ReportKeyName, ReportName, True, "", "", "")
                End If

                ' For these four reports, when Common.IISLogBasedUsageReport is set, the "Last 31
                ' day hits" field is removed along with its leading pipe. For example,
                ' "Site|Hits|Last 31 day hits" becomes "Site|Hits".
                If ReportName = "Site Hits Summary" And Common.IISLogBasedUsageReport Then
                    strFields = strFields.Replace("|Last 31 day hits", "")
                ElseIf ReportName = "Site Visitors" And Common.IISLogBasedUsageReport Then
                    strFields = strFields.Replace("|Last 31 day hits", "")
                ElseIf ReportName = "Page Hits" And Common.IISLogBasedUsageReport Then
                    strFields = strFields.Replace("|Last 31 day hits", "")
                ElseIf ReportName = "List Hits" And Common.IISLogBasedUsageReport Then
                    strFields = strFields.Replace("|Last 31 day hits", "")
                End If

                ' Fields are pipe-separated and each becomes a top-level node in FieldsTree.
                ' Entries that are empty or only whitespace are skipped, and others are added
                ' untrimmed; for example, "A|| B" yields "A" and " B".
                If strFields <> "" Then
                    Fields = Split(strFields, "|")
                    If Not Fields Is Nothing Then
                        For i = 0 To UBound(Fields)
                            If (Trim(Fields(i))) <> "" Then
                                FieldsTree.Nodes.Add(Fields(i))
                            End If
                        Next
                    End If
                End If
                FieldsTree.ExpandAll()
                FieldsTree.EndUpdate()
            End If
            Me.Cursor = Cursors.Default
        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("CRReportSelectionPage", "LoadReports()", ex.Message)
            ' EndUpdate runs here too, so a failed lookup does not leave FieldsTree with redraw
            ' suspended.
            FieldsTree.EndUpdate()
            Me.Cursor = Cursors.Default
        End Try
    End Sub
#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Selecting Report and Validating Selected Node
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ValidateSelection() As Boolean
        Dim Reportvalidated As Boolean
        ' Category nodes and the texts "Web Application", "Site" and "List" are rejected by their
        ' text alone. Then any node without a parent, which is the root, is rejected. Only what
        ' remains counts as a report.
        If Me.ReportTree.SelectedNode.Text = "Web Application" Or Me.ReportTree.SelectedNode.Text = "Site" _
        Or Me.ReportTree.SelectedNode.Text = "List" Or Me.ReportTree.SelectedNode.Text = "Configuration Reports" _
        Or Me.ReportTree.SelectedNode.Text = "Security Reports" _
        Or Me.ReportTree.SelectedNode.Text = "Audit and Compliance Reports" _
        Or Me.ReportTree.SelectedNode.Text = "Usage Reports" _
        Or Me.ReportTree.SelectedNode.Text = "Policy Reports" _
        Or Me.ReportTree.SelectedNode.Text = "Inventory Reports" Then
            Reportvalidated = False
        ElseIf Me.ReportTree.SelectedNode.Parent Is Nothing Then
            Reportvalidated = False
        Else
            Reportvalidated = True
        End If
        Try
            If Reportvalidated Then
                ' Publishes the selection: the leaf text becomes the settings name, and the key
                ' comes from CategoryResolver.GetCategory for that name.
                CategoryResolver.DefaultSettings.Name = Me.ReportTree.SelectedNode.Text
                Dim reportkey As String
                reportkey = CategoryResolver.GetCategory(CategoryResolver.DefaultSettings.Name)
                CategoryResolver.DefaultSettings.Key = reportkey
                ' Example: accepting A, then B, gives IsDirty False both times. Accepting A, going
                ' back and accepting A again gives IsDirty True. PreviousReportName is updated
                ' after the comparison, so each call compares against the previous accepted
                ' report.
                If PreviousReportName <> CategoryResolver.DefaultSettings.Name Then
                    DatabaseManager.IsDirty = False
                Else
                    DatabaseManager.IsDirty = True
                End If
                PreviousReportName = CategoryResolver.DefaultSettings.Name
                Reportvalidated = True
            End If
            ' The warning appears only for a rejected node, not when an exception occurs.
            If Not Reportvalidated Then
                MsgBox("Select a valid report.", MsgBoxStyle.Exclamation, Common.Product._shortName)
            End If
        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("CRReportSelectionPage", "LoadReports()", ex.Message)
            ' On an exception the method returns False without a message box, and the IsSaving,
            ' FilePath and QuerySelect updates below are skipped.
            Return False
        End Try
        ' Rejected selections return here and leave the saved settings untouched. A changed report
        ' clears FilePath and QuerySelect so the previous report's query is
        ' not carried over. Reselecting the same report keeps them and sets IsSaving.
        If Not Reportvalidated Then Return False
        If DatabaseManager.IsDirty = False Then
            DatabaseManager.IsSaving = False
            CategoryResolver.DefaultSettings.FilePath = ""
            CategoryResolver.DefaultSettings.QuerySelect = ""
        Else
            DatabaseManager.IsSaving = True
        End If

        Return Reportvalidated
    End Function
#End Region

    ''' <summary>
    ''' Adds nothing beyond the base page's deactivation behaviour.
    ''' </summary>
    Public Overrides Sub OnPageDeactivate()
        MyBase.OnPageDeactivate()
    End Sub

End Class
