Imports Pelvera.Office.Application.Logging
Imports Pelvera.PELMEDOR


'-- This function selects the desired report, report fields and settings if any to add to the Generate reports list --'
Public Class ReportSelectionPage2
    Inherits WizardTypes.ReportPageBase

    ''' <summary>
    ''' Name of the last report that passed validation on this page. It starts empty, so the first
    ''' report validated always clears FormulaTable.
    ''' </summary>
    Private L_Selected_Report As String = ""

    Private W_Is_E01_Edit_Mode As Boolean
    ''' <summary>
    ''' Grid of reports already added to the task. It is read here only by DoesSelectedReportExist.
    ''' </summary>
    Private W_Datagrid As DataGridView

    'Sub that runs when the page is committed
    Private Sub PRReportSelectionPage_Commit(ByVal sender As WizardTypes.ReportPageBase) Handles MyBase.Commit

        'Disables the schedule when no report has been selected
        If ReportManager.CurrentReport.ReportName = "" Then
            ' Committing the page without a report name always turns scheduling off.
            DatabaseManager.ScheduleEnabled = False
        End If

    End Sub

    'Sub that loads when opens the Create Reports page
    Private Sub PRReportSelectionPage_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'This function calls for the loading of the reports tree
        LoadReports()

        'Resets the report loaded from file flag
        DatabaseManager.ReportLoadedFromFile = False

    End Sub

    Public Sub New(ByRef P_Datagrid As DataGridView, ByVal P_Is_Edit_Mode As Boolean)

        MyBase.New()
        'Initialize methods
        InitializeComponent()
        'initialise variable
        W_Is_E01_Edit_Mode = P_Is_Edit_Mode
        W_Datagrid = P_Datagrid

    End Sub


    'Sub that loads the treeview menu values of create reports(Select the Report) title bar
    Private Sub LoadReports()
        'Declaration of variables
        Dim R_Tnode_Report, R_Tnode_Parent, R_Tnode_Child As TreeNode
        Dim R_Report_Names As String
        Dim reportNames As String()
        Dim reportIndex As Integer

        Try

            ' Repainting is suspended while every category is filled. It is resumed by EndUpdate
            ' at the end of this block.
            ReportsTree.BeginUpdate()

            'Creates the treenode
            '-- Standard Reports (parent node) starts --
            R_Tnode_Report = ReportsTree.Nodes.Add(System.Environment.MachineName.ToString & " - Standard Reports")
            'sets the treenode image
            R_Tnode_Report.ImageIndex = 0
            ' The root Tag holds server, user and OS details rather than a category name. Its
            ' Parent is Nothing, so AfterSelect reaches its last Else and shows this text as the
            ' description.
            R_Tnode_Report.SelectedImageIndex = 0
            'Sets the tag value o treenode
            R_Tnode_Report.Tag = "Server Name: " & System.Environment.MachineName.ToString & vbCrLf & vbCrLf & "Current user: " & System.Environment.UserDomainName & "\" & System.Environment.UserName & vbCrLf & vbCrLf & "OS Version: " & Environment.OSVersion.ToString

            '-- Audit and Compliance Reports node starts --
            R_Tnode_Parent = New TreeNode("Audit and Compliance Reports")
            ' The category Tag must equal a name in AfterSelect's first branch so that the
            ' category description is looked up. With any other Tag, AfterSelect shows the Tag
            ' text itself as the description.
            R_Tnode_Parent.Tag = "Audit and Compliance Reports"
            'Sets the treenode font
            R_Tnode_Parent.NodeFont = New Font(ReportsTree.Font, FontStyle.Regular)
            ' Image indexes are positions in ReportImages as set in the designer, so reordering
            ' that list changes these icons.
            R_Tnode_Parent.ImageIndex = 16
            R_Tnode_Parent.SelectedImageIndex = 16

            ' An empty result adds the category node with no children.
            R_Report_Names = DataTableOperations.GetReports("Audit and Compliance Reports")

            ' Split never returns Nothing for a non-empty string. A trailing or doubled ";" yields
            ' an empty entry, which is added as a node with empty text because these entries are
            ' not trimmed.
            If R_Report_Names <> "" Then
                'Split all reports with delimiter character ";"
                reportNames = Split(R_Report_Names, ";")

                'Each and every report will creates as child node and it was added to the parent report node
                If reportNames IsNot Nothing Then
                    ' Array.Sort on strings uses the current culture's ordering, so "b;A;c" lists
                    ' as A, b, c.
                    Array.Sort(reportNames)
                    For reportIndex = 0 To UBound(reportNames)
                        R_Tnode_Child = New TreeNode(reportNames(reportIndex))
                        ' The standard leaf Tag is the short category word. AfterSelect recognises
                        ' a report only by these exact values (Audit, Security, Policy, Usage,
                        ' Configuration, Inventory). SkipScopeAndUrlPage also receives it as its
                        ' second argument.
                        R_Tnode_Child.Tag = "Audit"
                        R_Tnode_Child.ImageIndex = 1
                        R_Tnode_Child.SelectedImageIndex = 1
                        R_Tnode_Parent.Nodes.Add(R_Tnode_Child)
                    Next reportIndex
                End If

            End If

            'Adds the category node to the standard reports node
            'Parent node name is "Audit and Compliance Reports"
            R_Tnode_Report.Nodes.Add(R_Tnode_Parent)

            R_Tnode_Parent = Nothing
            R_Report_Names = ""
            reportNames = Nothing
            '-- Audit and Compliance Reports node ends --

            '-- Security node starts --
            R_Tnode_Parent = New TreeNode("Security Reports")
            R_Tnode_Parent.Tag = "Security Reports"
            'Sets the treenode font
            R_Tnode_Parent.NodeFont = New Font(ReportsTree.Font, FontStyle.Regular)
            R_Tnode_Parent.ImageIndex = 15
            R_Tnode_Parent.SelectedImageIndex = 15

            R_Report_Names = DataTableOperations.GetReports("Security Reports")

            If R_Report_Names <> "" Then
                'Split all reports with delimiter character ";"
                reportNames = Split(R_Report_Names, ";")

                'Each and every report will creates as child node and it was added to the parent report node
                If reportNames IsNot Nothing Then
                    Array.Sort(reportNames)
                    For reportIndex = 0 To UBound(reportNames)
                        R_Tnode_Child = New TreeNode(reportNames(reportIndex))
                        R_Tnode_Child.Tag = "Security"
                        R_Tnode_Child.ImageIndex = 1
                        R_Tnode_Child.SelectedImageIndex = 1
                        R_Tnode_Parent.Nodes.Add(R_Tnode_Child)

                    Next reportIndex
                End If

            End If

            'Adds the category node to the standard reports node
            'Parent node name is "Security Reports"
            R_Tnode_Report.Nodes.Add(R_Tnode_Parent)

            R_Tnode_Parent = Nothing
            R_Report_Names = ""
            reportNames = Nothing
            '-- Security node ends --

            '-- Policy node starts --
            R_Tnode_Parent = New TreeNode("Policy Reports")
            R_Tnode_Parent.Tag = "Policy Reports"
            'Sets the treenode font
            R_Tnode_Parent.NodeFont = New Font(ReportsTree.Font, FontStyle.Regular)
            R_Tnode_Parent.ImageIndex = 20
            R_Tnode_Parent.SelectedImageIndex = 20

            R_Report_Names = DataTableOperations.GetReports("Policy Reports")

            If R_Report_Names <> "" Then
                'Split all reports with delimiter character ";"
                reportNames = Split(R_Report_Names, ";")

                'Each and every report will creates as child node and it was added to the parent report node
                If reportNames IsNot Nothing Then
                    Array.Sort(reportNames)
                    For reportIndex = 0 To UBound(reportNames)
                        R_Tnode_Child = New TreeNode(reportNames(reportIndex))
                        R_Tnode_Child.Tag = "Policy"
                        R_Tnode_Child.ImageIndex = 1
                        R_Tnode_Child.SelectedImageIndex = 1
                        R_Tnode_Parent.Nodes.Add(R_Tnode_Child)
                    Next reportIndex
                End If

            End If

            'Adds the category node to the standard reports node
            'Parent node name is "Policy Reports"
            R_Tnode_Report.Nodes.Add(R_Tnode_Parent)

            R_Tnode_Parent = Nothing
            R_Report_Names = ""
            reportNames = Nothing
            '-- Policy node ends here --

            '-- Usage node starts --
            R_Tnode_Parent = New TreeNode("Usage Reports")
            R_Tnode_Parent.Tag = "Usage Reports"
            'Sets the treenode font
            R_Tnode_Parent.NodeFont = New Font(ReportsTree.Font, FontStyle.Regular)
            R_Tnode_Parent.ImageIndex = 17
            R_Tnode_Parent.SelectedImageIndex = 17

            R_Report_Names = DataTableOperations.GetReports("Usage Reports")

            If R_Report_Names <> "" Then
                'Split all reports with delimiter character ";"
                reportNames = Split(R_Report_Names, ";")

                'Each and every report will creates as child node and it was added to the parent report node
                If reportNames IsNot Nothing Then
                    Array.Sort(reportNames)
                    For reportIndex = 0 To UBound(reportNames)
                        R_Tnode_Child = New TreeNode(reportNames(reportIndex))
                        R_Tnode_Child.Tag = "Usage"
                        R_Tnode_Child.ImageIndex = 1
                        R_Tnode_Child.SelectedImageIndex = 1
                        R_Tnode_Parent.Nodes.Add(R_Tnode_Child)
                    Next reportIndex
                End If

            End If

            'Adds the category node to the standard reports node
            'Parent node name is "Usage Reports"
            R_Tnode_Report.Nodes.Add(R_Tnode_Parent)

            R_Tnode_Parent = Nothing
            R_Report_Names = ""
            reportNames = Nothing
            '-- Usage node ends here --

            '-- Configuration node starts --
            R_Tnode_Parent = New TreeNode("Configuration Reports")
            R_Tnode_Parent.Tag = "Configuration Reports"
            'Sets the treenode font
            R_Tnode_Parent.NodeFont = New Font(ReportsTree.Font, FontStyle.Regular)
            R_Tnode_Parent.ImageIndex = 14
            R_Tnode_Parent.SelectedImageIndex = 14

            R_Report_Names = DataTableOperations.GetReports("Configuration Reports")

            If R_Report_Names <> "" Then
                'Split all reports with delimiter character ";"
                reportNames = Split(R_Report_Names, ";")

                'Each and every report will creates as child node and it was added to the parent report node
                If reportNames IsNot Nothing Then
                    Array.Sort(reportNames)
                    For reportIndex = 0 To UBound(reportNames)
                        R_Tnode_Child = New TreeNode(reportNames(reportIndex))
                        R_Tnode_Child.Tag = "Configuration"
                        R_Tnode_Child.ImageIndex = 1
                        R_Tnode_Child.SelectedImageIndex = 1
                        R_Tnode_Parent.Nodes.Add(R_Tnode_Child)
                    Next reportIndex
                End If

            End If

            'Adds the category node to the standard reports node
            'Parent node name is "Configuration Reports"
            R_Tnode_Report.Nodes.Add(R_Tnode_Parent)

            R_Tnode_Parent = Nothing
            R_Report_Names = ""
            reportNames = Nothing
            '-- Configuration node ends here --

            '-- Inventory node starts --
            R_Tnode_Parent = New TreeNode("Inventory Reports")
            R_Tnode_Parent.Tag = "Inventory Reports"
            'Sets the treenode font
            R_Tnode_Parent.NodeFont = New Font(ReportsTree.Font, FontStyle.Regular)
            R_Tnode_Parent.ImageIndex = 21
            R_Tnode_Parent.SelectedImageIndex = 21

            R_Report_Names = DataTableOperations.GetReports("Inventory Reports")

            If R_Report_Names <> "" Then
                'Split all reports with delimiter character ";"
                reportNames = Split(R_Report_Names, ";")

                'Each and every report will creates as child node and it was added to the parent report node
                If reportNames IsNot Nothing Then
                    Array.Sort(reportNames)
                    For reportIndex = 0 To UBound(reportNames)
                        R_Tnode_Child = New TreeNode(reportNames(reportIndex))
                        R_Tnode_Child.Tag = "Inventory"
                        R_Tnode_Child.ImageIndex = 1
                        R_Tnode_Child.SelectedImageIndex = 1
                        R_Tnode_Parent.Nodes.Add(R_Tnode_Child)
                    Next reportIndex
                End If

            End If

            'Adds the category node to the standard reports node
            'Parent node name is "Inventory Reports"
            R_Tnode_Report.Nodes.Add(R_Tnode_Parent)
            '-- Inventory node ends here --

            'Calls the custom reports loading
            LoadCustomReports()

            'Expands the Standard reports node
            R_Tnode_Report.Expand()

            'Select the treeview
            ReportsTree.Select()
            ReportsTree.EndUpdate()

        Catch ex As Exception

            ' Only the message is logged, and the tree keeps whatever nodes were added before the
            ' failure.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportSelectionPage", "LoadReports()", ex.Message)
            ReportsTree.EndUpdate()

        End Try
    End Sub

    'Sub that loads the custom reports in create reports tree
    Private Sub LoadCustomReports()

        'Variable declaration for Custem report count, Custom report, Custom reports name datatable, 
        'Dataset for loading the xml file of custom report name
        Dim R_Flag_Custom_Report As Boolean
        ' Built first and attached to the tree only if at least one row was read.
        Dim R_Tnode_Custom_Report As New TreeNode
        Dim R_Ds_CustomReportSettings As New DataSet
        ' The table is added to the dataset before ReadXml so that rows for "CustomReportSettings"
        ' are read into this named table, which is then fetched by that name.
        Dim R_CustomReportname_Table As New DataTable("CustomReportSettings")

        Try

            'Set the custome report name values
            R_Tnode_Custom_Report.Text = "Custom Reports"
            'Set the custome report tag values
            R_Tnode_Custom_Report.Tag = "Custom Reports"
            'Sets the treenode font
            R_Tnode_Custom_Report.NodeFont = New Font(ReportsTree.Font, FontStyle.Regular)
            'Set the image index values
            R_Tnode_Custom_Report.ImageIndex = 10
            R_Tnode_Custom_Report.SelectedImageIndex = 10

            'Add the reportsettings table to Dataset
            R_Ds_CustomReportSettings.Tables.Add(R_CustomReportname_Table)
            'Pass the customreportname table  and the functions return the datatable values
            DataTableOperations.GetCustomReportFields(R_CustomReportname_Table)

            'when  the custom report xml file is exists search the report name in database and the pass to the create report page
            If System.IO.File.Exists(Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\CustomReportSettings.xml") = True Then

                'Load the xml file in the dataset base on the file path
                R_Ds_CustomReportSettings.ReadXml(Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\CustomReportSettings.xml")
                'Pass the dataset values to datatable
                R_CustomReportname_Table = R_Ds_CustomReportSettings.Tables("CustomReportSettings")
                'condition for the value of table is not null
                If R_CustomReportname_Table IsNot Nothing Then
                    'Pass the rows values in custom report table
                    Dim R_Dr_Rows As DataRowCollection = R_CustomReportname_Table.Rows
                    'For all rows in the table and add to the treenode values, loop get executed
                    For Each R_Dr_Row As DataRow In R_Dr_Rows
                        ' The flag is set for every row, including rows whose name is DBNull. The
                        ' Custom Reports node can therefore be added with no children.
                        R_Flag_Custom_Report = True
                        'Condition for the fetch value is not DBNull then to add report in the create reports tree
                        If Not IsDBNull(R_Dr_Row.Item("Custom Report Name")) Then

                            'Add the custom report values in tree node
                            R_Tnode_Custom_Report.Nodes.Add(R_Dr_Row.Item("Custom Report Name") & " (" & ReportManager.GetReportCategory(CType(R_Dr_Row.Item("Report Name"), String)) & " Reports" & ")")
                            'Add the custom report tag values
                            R_Tnode_Custom_Report.Nodes(R_Tnode_Custom_Report.Nodes.Count - 1).Tag = R_Dr_Row.Item("Custom Report Name")
                            'Add the tree node image index
                            R_Tnode_Custom_Report.Nodes(R_Tnode_Custom_Report.Nodes.Count - 1).ImageIndex = 13
                            ' Each custom node's Text is the name plus the category, for example
                            ' "Weekly (Security Reports)". Its Tag is the bare name, which is
                            ' passed to LoadCustomReportSettings and stored as CustomReportName.
                            ' Because of the suffix, the name-based checks in LoadReportFields and
                            ' DoesPageContainValidData3 never match custom nodes.
                            R_Tnode_Custom_Report.Nodes(R_Tnode_Custom_Report.Nodes.Count - 1).SelectedImageIndex = 13
                        End If

                    Next
                    R_CustomReportname_Table = Nothing
                End If
            End If
            ' Custom Reports is a second root node beside the standard root. It is added only when
            ' the XML file exists and holds at least one row.
            If R_Flag_Custom_Report Then
                'Add the custom reporttreenode in standard reports treeview
                ReportsTree.Nodes.Add(R_Tnode_Custom_Report)
            End If

        Catch ex As Exception

            ' On failure the Custom Reports node is not added.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportSelectionPage", "LoadCustomReports()", ex.Message)

        Finally

            'Variable R_Tnode_Custom_Report release from memory
            R_Tnode_Custom_Report = Nothing

        End Try

    End Sub

    'Sub that select the reports in create reports tree
    Private Sub tvwReports_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles ReportsTree.AfterSelect

        'Checks the tag value of treenode is "Web Application Reports", the loop get executes
        If (e.Node.Tag.ToString = "Web Application Reports" Or e.Node.Tag.ToString = "Site Reports" Or e.Node.Tag.ToString = "List Reports" Or e.Node.Tag.ToString = "Security Reports" Or e.Node.Tag.ToString = "Configuration Reports" Or e.Node.Tag.ToString = "Audit and Compliance Reports" Or e.Node.Tag.ToString = "Usage Reports" Or e.Node.Tag.ToString = "Policy Reports" Or e.Node.Tag.ToString = "Inventory Reports") Then

            'Sets the  Description text rich text control
            DescriptionTextBox.Text = DataTableOperations.GetReportCategoryDescription(e.Node.Text)

            ' Selecting a category hides the fields list and lets the description fill the panel.
            ' LoadReportFields restores this layout.
            FieldsPanel.Visible = False
            DescriptionPanel.Dock = DockStyle.Fill
            SeparatorPanel.Visible = False

            ' Selecting a category clears both flags, so a previously selected custom report no
            ' longer counts as loaded from file.
            DatabaseManager.ScheduleEnabled = False
            DatabaseManager.ReportLoadedFromFile = False

            'Checks the tag value of treenode is "Custom Reports", the loop get executes
        ElseIf e.Node.Tag.ToString = "Custom Reports" Then

            'Sets the  Description text rich text control
            DescriptionTextBox.Text = "Lists the stored custom reports."

            FieldsPanel.Visible = False
            DescriptionPanel.Dock = DockStyle.Fill
            SeparatorPanel.Visible = False
            ' Unlike a category, this leaves ReportLoadedFromFile as it was.
            DatabaseManager.ScheduleEnabled = False

        Else

            If (ReportsTree.SelectedNode.Parent IsNot Nothing) Then

                If ReportsTree.SelectedNode.Parent.Text = "Custom Reports" Then
                    ' Custom report nodes are recognised by their parent's Text. The flag must be
                    ' set before LoadReportFields, which reads it to decide between loading saved
                    ' settings and looking up a standard report.
                    DatabaseManager.ReportLoadedFromFile = True
                    LoadReportFields(e.Node)
                Else
                    ' This is reset before LoadReportFields for the same reason, so a standard
                    ' report selected after a custom one is not read from the settings file.
                    DatabaseManager.ReportLoadedFromFile = False
                    If (e.Node.Tag.ToString = "Security" Or e.Node.Tag.ToString = "Usage" Or e.Node.Tag.ToString = "Audit" Or e.Node.Tag.ToString = "Configuration" Or e.Node.Tag.ToString = "Policy" Or e.Node.Tag.ToString = "Inventory") Then
                        LoadReportFields(e.Node)
                    Else
                        ' A leaf whose Tag is not a known category word has no fields; its Tag is
                        ' shown as the description.
                        FieldsPanel.Visible = False
                        DescriptionPanel.Dock = DockStyle.Fill
                        SeparatorPanel.Visible = False

                        DatabaseManager.ScheduleEnabled = False
                        'Sets the  Description text rich text control
                        DescriptionTextBox.Text = e.Node.Tag.ToString
                    End If
                End If

            ElseIf e.Node.Tag.ToString = "Security" Or e.Node.Tag.ToString = "Usage" Or e.Node.Tag.ToString = "Audit" Or e.Node.Tag.ToString = "Configuration" Or e.Node.Tag.ToString = "Policy" Or e.Node.Tag.ToString = "Inventory" Then
                LoadReportFields(e.Node)
            Else
                ' The standard root node ends here, so its Tag text becomes the description.
                FieldsPanel.Visible = False
                DescriptionPanel.Dock = DockStyle.Fill
                SeparatorPanel.Visible = False
                DatabaseManager.ScheduleEnabled = False
                'Sets the  Description text rich text control
                DescriptionTextBox.Text = e.Node.Tag.ToString
            End If
        End If

    End Sub

    'Sub that loads the fields in the selecteed reports in create reports page
    Private Sub LoadReportFields(ByRef node As TreeNode)

        'Declaration of variables
        Dim R_Field_Count As Integer
        Dim R_Fields As String = ""
        Dim R_Array_Fields() As String
        Dim L_Report_Name As String = ""
        Dim R_Report_Level As String

        Try

            Me.Cursor = Cursors.WaitCursor

            R_Report_Level = ""
            If Not node Is Nothing Then
                'Remove treenode
                FieldsTree.Nodes.Clear()


                ' A standard report's description is looked up by its scope level and name.
                If Not DatabaseManager.ReportLoadedFromFile Then

                    'Get the report level values for the selected report
                    R_Report_Level = ReportManager.GetReportScopeLevel(node.Text)
                    'Show the description for the selected report 
                    DescriptionTextBox.Text = DataTableOperations.GetReportDescription(R_Report_Level, node.Text)

                Else
                    'Get the report values for the selected report
                    DescriptionTextBox.Text = DatabaseManager.LoadCustomReportSettings(ReportsTree.SelectedNode.Tag.ToString, L_Report_Name, R_Fields, DatabaseManager.Criteria)
                    'Converts the custom report fields to the '|' delimited list
                    R_Fields = R_Fields.Replace(vbCrLf, "|")
                    ' Saved custom fields are one per line and are converted to the "|" list used
                    ' below. For example, "Title" CrLf "URL" becomes "Title|URL". The fields and
                    ' report name are stored when the node is selected, not when the page is
                    ' committed.
                    DatabaseManager.SelectedFields = R_Fields
                    ReportManager.CurrentReport.ReportName = L_Report_Name
                End If

                FieldsPanel.Visible = True
                DescriptionPanel.Dock = DockStyle.Top
                SeparatorPanel.Visible = True

                FieldsTree.BeginUpdate()
                FieldsTree.Nodes.Clear()

                ' For a custom report, the field list already came from the settings file, and the
                ' loaded-fields table is not reset.
                If Not DatabaseManager.ReportLoadedFromFile Then

                    'The below condition is to check dynamic reports
                    If DataTableOperations.IsDynamicReports(node.Text) Then
                        'Assigns the dynamic report field values to loop sub routine
                        R_Fields = DataTableOperations.GetDynamicReportsFieldsInReportSelection(node.Text)
                    Else
                        'Fetchs the report field values for fields sub routine
                        R_Fields = DataTableOperations.GetFields(R_Report_Level, node.Text, True, "", "", "")
                    End If

                    'Sets the properties of the loaded fields table
                    ReportManager.SetLoadedUsersTableProperties2(ReportManager.CurrentReport.FieldsTable)

                End If


                ' When usage comes from IIS logs, the "Last 31 day hits" field is dropped from
                ' these four reports. For example, "Site|Hits|Last 31 day hits" becomes
                ' "Site|Hits". The match needs the leading "|", so the field is not removed if it
                ' is the first entry.
                If node.Text = "Site Hits Summary" And Common.IISLogBasedUsageReport = True Then

                    R_Fields = R_Fields.Replace("|Last 31 day hits", "")

                ElseIf node.Text = "Site Visitors" And Common.IISLogBasedUsageReport Then

                    R_Fields = R_Fields.Replace("|Last 31 day hits", "")

                ElseIf node.Text = "Page Hits" And Common.IISLogBasedUsageReport Then

                    R_Fields = R_Fields.Replace("|Last 31 day hits", "")

                ElseIf node.Text = "List Hits" And Common.IISLogBasedUsageReport Then

                    R_Fields = R_Fields.Replace("|Last 31 day hits", "")

                End If

                If R_Fields <> "" Then

                    'Splits the  report fields by '|' delimiter character
                    R_Array_Fields = Split(R_Fields, "|")

                    'Checks the Array Field variable is not nothing. then the loop get executed
                    If Not R_Array_Fields Is Nothing Then

                        'For every report field, create report field item node in Field treeview
                        For R_Field_Count = 0 To UBound(R_Array_Fields)
                            ' Blank or whitespace-only entries are skipped. For example, "A||B|"
                            ' gives the nodes A and B.
                            If Trim(R_Array_Fields(R_Field_Count)) <> "" Then
                                FieldsTree.Nodes.Add(R_Array_Fields(R_Field_Count))
                            End If

                        Next R_Field_Count

                    End If

                End If
            End If

            FieldsTree.ExpandAll()
            FieldsTree.EndUpdate()

            'Reactivate the default cursor
            Me.Cursor = Cursors.Default
        Catch ex As Exception

            ' The cursor is restored on both the normal and the failure path.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportSelectionPage", "LoadReportFields()", ex.Message)
            FieldsTree.EndUpdate()
            'Reactivate the default cursor
            Me.Cursor = Cursors.Default

        End Try

    End Sub

    'Check whether report exists on wizard
    Private Function DoesSelectedReportExist() As Boolean

        Dim R_Does_Report_exist As Boolean = False

        Try

            Dim Row As DataGridViewRow

            For Each Row In W_Datagrid.Rows

                ' Only column 0 is compared with the report's name as the task saves it (a custom
                ' report's own name), and only the first matching row is used.
                If Row.Cells(0).Value = If(DatabaseManager.ReportLoadedFromFile, ReportManager.CurrentReport.CustomReportName, ReportManager.CurrentReport.ReportName) Then
                    R_Does_Report_exist = True
                    'Passes the selected row values to the current report settings
                    ReportManager.CurrentReport = ReportManager.BuildReportSettings(W_Datagrid, Row.Index, True)
                    Exit For

                End If
            Next Row

        Catch ex As Exception

            ' Any failure while scanning the grid is treated as the report not being listed.
            R_Does_Report_exist = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportSelectionPage", "DoesSelectedReportExist()", ex.Message)

        End Try

        Return R_Does_Report_exist
    End Function

    'Checks the selected reports count and other validation for selection before go to ranges of selected reports
    Public Overrides Function DoesPageContainValidData3() As Boolean

        Dim Is_Report_Selected As Boolean

        Try

            'Checks the selected report treenode parent is nothing, then loop get executes
            If (ReportsTree.SelectedNode.Parent Is Nothing) Then
                ' A root node (Standard Reports or Custom Reports) is never a report. With no node
                ' selected, both Try blocks throw and the page returns False without a message.
                Is_Report_Selected = False
            Else
                If Not DatabaseManager.ReportLoadedFromFile Then
                    ' Category nodes are rejected by their Text, which equals their Tag. Custom
                    ' report nodes skip this test because ReportLoadedFromFile was set when they
                    ' were selected.
                    If (ReportsTree.SelectedNode.Text = "Web Application" Or ReportsTree.SelectedNode.Text = "Site" Or ReportsTree.SelectedNode.Text = "List" Or ReportsTree.SelectedNode.Text = "Custom Reports") Or ReportsTree.SelectedNode.Text = "Security Reports" Or ReportsTree.SelectedNode.Text = "Usage Reports" Or ReportsTree.SelectedNode.Text = "Custom Reports" Or ReportsTree.SelectedNode.Text = "Audit and Compliance Reports" Or ReportsTree.SelectedNode.Text = "Configuration Reports" Or ReportsTree.SelectedNode.Text = "Policy Reports" Or ReportsTree.SelectedNode.Text = "Inventory Reports" Then
                        Is_Report_Selected = False
                    Else
                        Is_Report_Selected = True
                    End If
                Else
                    Is_Report_Selected = True
                End If
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportSelectionPage", "DoesPageContainValidData()", ex.Message)
            Is_Report_Selected = False
        End Try
        Try

            ' These usage reports need IIS log directories. This check runs even when no report
            ' was accepted above, and returning False here skips the "Select a valid report"
            ' message.
            If ReportsTree.SelectedNode.Text = "Site User Logon" _
                                    Or ReportsTree.SelectedNode.Text = "List Visits" _
                                    Or ReportsTree.SelectedNode.Text = "Page Visits" _
                                    Or ReportsTree.SelectedNode.Text = "Last Deleted Items (Library only)" _
                                    Or ReportsTree.SelectedNode.Text = "List Hits" _
                                    Or ReportsTree.SelectedNode.Text = "List Hits - Monthly Usage" _
                                    Or ReportsTree.SelectedNode.Text = "Page Hits" _
                                    Or ReportsTree.SelectedNode.Text = "Page Hits - Monthly Usage" _
                                    Or ReportsTree.SelectedNode.Text = "Site Hits Summary" _
                                    Or ReportsTree.SelectedNode.Text = "Site Hits Summary - Monthly Usage" _
                                    Or ReportsTree.SelectedNode.Text = "Site Usage Summary" _
                                    Or ReportsTree.SelectedNode.Text = "Site Visitors" _
                                    Or ReportsTree.SelectedNode.Text = "Site Visitors - Monthly Usage" Then
                If Common.CheckIISLogUsageSettings = False Then
                    MsgBox("This report [Report Name: " & ReportsTree.SelectedNode.Text & "] requires IIS log file directories to be configured to collect data. IIS log file directories are not configured yet." & vbCrLf & vbCrLf & "To configure, Go to Tools menu and click SharePoint Farm Reporter Settings (IIS Log Files Directory).", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, Common.Product._shortName)
                    Return False
                End If
            End If


            If Is_Report_Selected Then

                If Not DatabaseManager.ReportLoadedFromFile Then

                    'Gets the selected report name for report selection
                    ReportManager.CurrentReport.ReportName = ReportsTree.SelectedNode.Text

                    'Assigns and retrieves the report scope level by using the selected report
                    ReportManager.CurrentReport.ScopeLevel = ReportManager.GetReportScopeLevel(ReportManager.CurrentReport.ReportName)
                    ' The formula rows are kept only when the same report is validated again, for
                    ' example after going back and forward in the wizard. Any change of report
                    ' clears them. Standard names and custom names share this one remembered
                    ' value.
                    If Not L_Selected_Report = ReportManager.CurrentReport.ReportName Then
                        'Clear the fields from the table
                        ReportManager.CurrentReport.FormulaTable.Rows.Clear()
                    End If
                    L_Selected_Report = ReportManager.CurrentReport.ReportName
                Else
                    'Gets the selected custom report name for report selection
                    ReportManager.CurrentReport.CustomReportName = ReportsTree.SelectedNode.Tag.ToString

                    'Assigns and retrieves the report scope level by using the selected report
                    ReportManager.CurrentReport.ScopeLevel = ReportManager.GetReportScopeLevel(ReportManager.CurrentReport.ReportName)
                    ' For a custom report, the ReportName used for ScopeLevel just above is the
                    ' one LoadReportFields stored when the node was selected. The node's own Text
                    ' cannot be used, because it carries the " (Category Reports)" suffix.
                    If Not L_Selected_Report = ReportManager.CurrentReport.CustomReportName Then
                        'Clear the fields from the table
                        ReportManager.CurrentReport.FormulaTable.Rows.Clear()
                    End If
                    L_Selected_Report = ReportManager.CurrentReport.CustomReportName
                End If

                'Sets the properties of the report table
                ReportManager.SetReportTableProperties(ReportManager.CurrentReport.FormulaTable)

                If Not DatabaseManager.ReportLoadedFromFile Then
                    ' A standard report passes its name and category word. A custom report passes
                    ' its underlying report name and scope level.
                    ReportManager.SkipScopeAndUrlPage(ReportsTree.SelectedNode.Text, ReportsTree.SelectedNode.Tag.ToString)
                Else
                    ReportManager.SkipScopeAndUrlPage(ReportManager.CurrentReport.ReportName, ReportManager.CurrentReport.ScopeLevel)
                End If

                ' True when the report is already in the task grid. In that case CurrentReport has
                ' been replaced with the settings built from that grid row.
                ReportManager.IsLoaded = DoesSelectedReportExist()

                Is_Report_Selected = True

            End If

            If Not Is_Report_Selected Then
                ' Shown only when no report was accepted and no earlier message returned.
                MsgBox("Select a valid report.", MsgBoxStyle.Exclamation, DatabaseManager.ProductName)

            End If

        Catch ex As Exception

            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportSelectionPage", "DoesPageContainValidData()", ex.Message)
            Return False

        End Try

        Return Is_Report_Selected

    End Function

    Public Overrides Sub RefreshPage()
        MyBase.RefreshPage()
    End Sub

End Class
