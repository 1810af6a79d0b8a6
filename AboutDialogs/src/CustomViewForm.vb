' Lists a report's fields as check boxes in a tree view and lets the user choose which ones the
' report shows, storing that choice per report name in ReportCustomizeTable as one pipe-separated
' string. On Load, LoadFields adds one top-level node per field, taken either from a
' pipe-separated field list or, for some usage reports, from a table's column list. On Shown,
' ApplySavedFieldChecks restores the saved checks (or checks every node when nothing is saved),
' then MarkGroupByFields forces the report's group-by fields checked, blue and locked, and
' report-specific adjustments run last. Each step overrides the one before, so this order must be
' kept. OK saves the checked names, or deletes the saved row when every field is checked, and sets
' shared flags in Common.
Imports System.Data.SqlClient
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

''' <summary>
''' The custom view dialog.
''' </summary>
Partial Public Class CustomViewForm

#Region "Declaration"
    ''' <summary>
    ''' Backing field for ContextText; it is public, so callers can also set it directly and bypass
    ''' the property.
    ''' </summary>
    Public _contextText As String
    Public _contextValue As String
    ''' <summary>
    ''' Shared, so every instance of the form reads and writes the same list.
    ''' </summary>
    Public Shared SelectedFieldNames As New List(Of String)
#End Region

#Region "Property Procedures"
    Public Property ContextText() As String
        Get
            Return _contextText
        End Get
        Set(ByVal value As String)
            _contextText = value
        End Set
    End Property


    Public Property ContextValue() As String
        Get
            Return _contextValue
        End Get
        Set(ByVal value As String)
            _contextValue = value
        End Set
    End Property

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Nodes are added here, before Shown runs, so the checking steps in the Shown handler find the
    ''' nodes already in place.
    ''' </summary>
    Private Sub CustomViewForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        LoadFields()
    End Sub

    ''' <summary>
    ''' Saved checks are applied first and group-by marking second, so a group-by field is checked
    ''' even if the saved selection left it out.
    ''' </summary>
    Private Sub CustomViewForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ApplySavedFieldChecks()
        MarkGroupByFields()
        ' The fixed node indexes below follow the order in which LoadFields added the fields.
        ' Changes to that order shift which columns are affected.
        If String.Equals(Common.GReportName, "Recycle Bin Summary") Then
            ' An empty shared filter value marks the first showing, which starts with these
            ' columns unchecked. For nodes already tagged as group-by fields, BeforeCheck cancels
            ' the uncheck, so they stay checked.
            If SiteReportForm._sharedFilterValue = "" Then
                FieldsTreeView.Nodes(3).Checked = False
                FieldsTreeView.Nodes(9).Checked = False
                FieldsTreeView.Nodes(10).Checked = False
                FieldsTreeView.Nodes(12).Checked = False
                FieldsTreeView.Nodes(13).Checked = False
            End If
            ' Once this non-empty marker is set, later showings skip the default unchecking above,
            ' and the restored or user-made checks stay.
            SiteReportForm._sharedFilterValue = "Count Incremented"
        End If

        Try
            If String.Equals(Common.GReportName, "Site Usage Summary") Then

                ' If the shared grid has no "User" column, the lookup throws and the node is left
                ' unchecked instead. A visible column forces the node checked whatever was saved.
                Try
                    If SiteReportForm._sharedSiteGrid.Columns("User").Visible Then
                        FieldsTreeView.Nodes(10).Checked = True
                    End If
                Catch ex As Exception
                    FieldsTreeView.Nodes(10).Checked = False
                End Try

                Try
                    If SiteReportForm._sharedSiteGrid.Columns("User Hits").Visible Then
                        FieldsTreeView.Nodes(11).Checked = True
                    End If
                Catch ex As Exception
                    FieldsTreeView.Nodes(11).Checked = False
                End Try
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub CloseButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CloseButton.Click
        DialogResult = DialogResult.Cancel
    End Sub

    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OkButton.Click

        ' Any runtime error jumps to the handler. The handler only logs, so the dialog stays open
        ' with no DialogResult set.
        On Error GoTo Err_Handler

        Dim strFields As String = ""
        Dim SelectedNode As TreeNode = Nothing
        Common.GIsAllFieldsSelectedInCustomView = False

        ' An empty tree also counts as having an unchecked field, because IsAnyFieldUnchecked
        ' defaults to True.
        Dim hasUncheckedField As Boolean = IsAnyFieldUnchecked()

        Common.GIsAllFieldsSelectedInCustomView = Not hasUncheckedField

        If HasCheckedField() Then
            Cursor = Cursors.WaitCursor
            ' Only a partial selection is saved. For example, if A and C are checked and B is not,
            ' the loop builds "A|C|" and the trim below stores "A|C".
            If hasUncheckedField Then
                For Each SelectedNode In FieldsTreeView.Nodes
                    If SelectedNode.Checked Then
                        strFields &= SelectedNode.Text & "|"
                    End If
                Next

                If strFields.EndsWith("|") Then
                    ' Mid is 1-based, so taking Len - 1 characters from position 1 drops only the
                    ' trailing pipe.
                    strFields = Mid(strFields, 1, Len(strFields) - 1)
                End If
                SaveFieldSelection(strFields, "Add")
                Common.GIsCustomView = True
            Else
                ' With every field checked, strFields is still empty and the saved row is removed.
                ' ApplySavedFieldChecks then treats the missing row as "check all", so nothing
                ' needs to be stored for the full view.
                SaveFieldSelection(strFields, "Delete")
            End If
            Cursor = Cursors.Default

            DialogResult = Windows.Forms.DialogResult.OK

        Else
            ' With nothing checked, DialogResult is not set, so the dialog stays open for the user
            ' to correct the selection.
            MsgBox("Please select at least one field.", MsgBoxStyle.Exclamation, Common.Product._shortName)
        End If
        Exit Sub

Err_Handler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("Customize", "cmdOK_Click()", CStr(Err.Number) & vbTab & Err.Description)
    End Sub

    Private Sub FieldsTreeView_BeforeCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles FieldsTreeView.BeforeCheck

        If e.Node IsNot Nothing Then
            ' Tagged nodes refuse every check change, including changes made from code. Untagged
            ' nodes have a Nothing Tag, which never equals "Group By".
            If e.Node.Tag = "Group By" Then
                e.Cancel = True
            End If
        End If
    End Sub

    Private Sub SelectAllCheckBox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SelectAllCheckBox.Click
        Dim SelectedNode As TreeNode = Nothing
        For Each SelectedNode In FieldsTreeView.Nodes
            If SelectAllCheckBox.Checked Then
                ' Group-by nodes are skipped when checking all. When unchecking all, the loop sets
                ' every node, but BeforeCheck cancels the change on group-by nodes, so they stay
                ' checked.
                If SelectedNode.Tag <> "Group By" Then
                    SelectedNode.Checked = True
                End If
            Else
                SelectedNode.Checked = False
            End If
        Next
    End Sub

#End Region

#Region "Functions and Procedures"

    ''' <summary>
    ''' It is used to insert field names (Customized Field Name) in the database for the selected reports.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SaveFieldSelection(ByVal FieldName As String, ByRef Mode As String)

        'Parameters: Field Name and Add or Delete Mode.

        On Error Resume Next

        ' On Error Resume Next is in effect, so each stage clears Err first and tests Err.Number
        ' afterwards to log the stage that failed, then carries on.
        Dim ADOCon As SqlConnection = New SqlConnection
        Dim ADOCmd As SqlCommand = New SqlCommand
        Dim ADORs As DataTable = New DataTable
        Dim ADOComm As SqlDataAdapter = New SqlDataAdapter
        Dim ADOCB As SqlCommandBuilder
        Dim ADOR As DataRow
        Dim DeleteCmd As SqlCommand

        Err.Clear()
        ADOCon = Pelvera.PELMEDOR.Data.OpenConnection(Common.Application._reportDatabasePath, False, "", "AddorDeleteFieldsFromDB")

        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Customize", "AddorDeleteFieldsFromDB() - Open connection object", CStr(Err.Number) & vbTab & Err.Description)
        ElseIf Not ADOCon Is Nothing Then
            If ADOCon.State = ConnectionState.Open Then
                Err.Clear()
                ' The fetched rows give the DataTable the table's schema, which the command
                ' builder needs to generate the insert command used by Update below.
                ADOCmd = New SqlCommand("SELECT * FROM ReportCustomizeTable WHERE [Report Name]=@ReportName", ADOCon)
                ADOCmd.Parameters.AddWithValue("@ReportName", Common.GReportName)
                ADOComm = New SqlDataAdapter(ADOCmd)
                ADOCB = New SqlCommandBuilder(ADOComm)
                ADOComm.InsertCommand = ADOCB.GetInsertCommand
                ADOComm.Fill(ADORs)

                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("Customize", "AddorDeleteFieldsFromDB() - Open recordset object", CStr(Err.Number) & vbTab & Err.Description)
                ElseIf Not ADORs Is Nothing Then
                    If ADORs.Rows.Count > 0 Then
                        Err.Clear()
                        ' Existing rows are deleted with a direct command, not through the
                        ' DataTable. The fetched rows stay Unchanged in the table, so Update sends
                        ' only the newly added row.
                        DeleteCmd = New SqlCommand("Delete FROM ReportCustomizeTable WHERE [Report Name]=@ReportName", ADOCon)
                        DeleteCmd.Parameters.AddWithValue("@ReportName", Common.GReportName)
                        DeleteCmd.ExecuteNonQuery()
                        DeleteCmd.Dispose()

                        If Err.Number <> 0 Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("Customize", "AddorDeleteFieldsFromDB() - Delete Recordset", CStr(Err.Number) & vbTab & Err.Description)

                        End If
                    End If
                    ' In "Delete" mode the method stops after the delete, so the report is left
                    ' with no saved row.
                    If Mode = "Add" Then
                        Err.Clear()
                        ADOR = ADORs.NewRow()
                        ADOR("Report Name") = Common.GReportName
                        ADOR("Field Name") = FieldName
                        ADORs.Rows.Add(ADOR)
                        ADOR = Nothing
                        ' Update sends the row in Added state through the generated InsertCommand.
                        ' The stored row holds the report name and the whole pipe-separated field
                        ' string.
                        ADOComm.Update(ADORs)

                        If Err.Number <> 0 Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("Customize", "AddorDeleteFieldsFromDB() - Add New Recordset", CStr(Err.Number) & vbTab & Err.Description)
                        End If
                    End If
                End If
            End If
        End If

        If Not ADOComm Is Nothing Then
            ADOComm = Nothing
        End If

        If Not ADORs Is Nothing Then
            ADORs = Nothing
        End If

        ' The connection is closed only when it reached the Open state.
        If Not ADOCon Is Nothing Then
            If ADOCon.State = ConnectionState.Open Then
                ADOCon.Close()
                ADOCon = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' This function is called when clicking the custom view button for setting the field names in the treeview.
    ''' This function selects the checkbox if the field name is in the fields collection.
    ''' It retains the prior selected field names to the customer.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ApplySavedFieldChecks()

        On Error GoTo Err_Handler

        Dim i As Integer
        Dim strGetFields() As String = Nothing
        Dim strFieldNames As String
        Dim Node As TreeNode

        ' LoadSavedFieldNames returns an empty string both when no row exists and when a database
        ' error occurs, so both cases lead to every node being checked.
        strFieldNames = LoadSavedFieldNames()

        If strFieldNames <> "" Then
            strGetFields = Split(strFieldNames, "|")

            If Not strGetFields Is Nothing Then
                ' Each saved name checks the first node whose text matches exactly. Saved names
                ' with no matching node are ignored, and nodes that are already checked are never
                ' unchecked here. For example, "Title|Size" checks only those two nodes.
                For i = 0 To UBound(strGetFields)
                    For Each Node In FieldsTreeView.Nodes
                        If Node.Text = strGetFields(i) Then
                            Node.Checked = True
                            Exit For
                        End If
                    Next
                Next
            End If
        Else
            ' When nothing is saved, the full field list is the default view.
            For Each Node In FieldsTreeView.Nodes
                Node.Checked = True
            Next
        End If


        Exit Sub

Err_Handler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("Customize", "SetFieldCheckedStatus()", CStr(Err.Number) & vbTab & Err.Description)

    End Sub

    ''' <summary>
    ''' Getting the customized field names from the db.
    ''' </summary>
    ''' <returns>The string of fields seperated by char |</returns>
    ''' <remarks></remarks>
    Public Function LoadSavedFieldNames() As String

        On Error Resume Next
        Dim ADOCon As New SqlConnection
        Dim ADORs As DataTable = Nothing
        Dim ADOCmd As SqlCommand
        Dim ADOComm As SqlDataAdapter
        Dim strFieldNames As String = ""
        Err.Clear()
        ADOCon = Pelvera.PELMEDOR.Data.OpenConnection(Common.Application._reportDatabasePath, False, "", "GetCustomViewFieldsfromDB")

        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Customize", "GetCustomViewFieldsfromDB() - Open connection object", CStr(Err.Number) & vbTab & Err.Description)
        ElseIf ADOCon IsNot Nothing Then
            If ADOCon.State = ConnectionState.Open Then
                Err.Clear()
                ADOCmd = New SqlCommand("SELECT * FROM ReportCustomizeTable WHERE [Report Name]=@ReportName", ADOCon)
                ADOCmd.Parameters.AddWithValue("@ReportName", Common.GReportName)
                ADOComm = New SqlDataAdapter(ADOCmd)
                ADORs = New DataTable
                ADOComm.Fill(ADORs)

                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("Customize", "GetCustomViewFieldsfromDB() - Open recordset object", CStr(Err.Number) & vbTab & Err.Description)
                ElseIf Not ADORs Is Nothing Then
                    If ADORs.Rows.Count > 0 Then
                        ' Only the first matching row is read. SaveFieldSelection deletes the
                        ' report's rows before inserting, so it keeps a single row per report.
                        strFieldNames = ADORs.Rows(0).Item("Field Name").ToString
                    Else
                        strFieldNames = ""
                    End If
                End If
            End If
        End If

        If Not ADORs Is Nothing Then
            ADORs = Nothing
        End If

        If Not ADOCon Is Nothing Then
            ADOCon.Close()
            ADOCon = Nothing
        End If

        Return strFieldNames

    End Function

    ''' <summary>
    ''' Sets the mandatory fields enabled (blue color).
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub MarkGroupByFields()

        On Error GoTo Err_Handler

        Dim Node As New TreeNode("")
        Dim GroupingFields() As String = Nothing
        Dim i As Integer
        Dim strGroupingFields As String

        ' The group-by list is a pipe-separated string of field names, split the same way as the
        ' saved selection.
        strGroupingFields = CommonFunctions.GetReportGroupByFields(Common.GReportName, False)

        If strGroupingFields <> "" Then
            GroupingFields = Split(strGroupingFields, "|")

            If Not GroupingFields Is Nothing Then
                FieldsTreeView.BeginUpdate()

                For i = 0 To UBound(GroupingFields)
                    For Each Node In FieldsTreeView.Nodes
                        If Node.Text = GroupingFields(i) Then
                            ' Checked is set before the Tag is assigned, so BeforeCheck has not
                            ' yet locked the node and the check goes through. Reversing these
                            ' lines would cancel the check on a node that started unchecked.
                            Node.Checked = True
                            Node.ForeColor = Color.Blue
                            Node.Tag = "Group By"
                            Exit For
                        End If
                    Next
                Next

                FieldsTreeView.EndUpdate()

            End If
        End If

        Exit Sub

Err_Handler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("Customize", "SetFieldEnabledStatus()", CStr(Err.Number) & vbTab & Err.Description)

    End Sub

    ''' <summary>
    ''' Checks if atleast the fields one is selected in the treeview.
    ''' </summary>
    ''' <returns>True if at least the fields one is selected otherwise false.</returns>
    ''' <remarks></remarks>
    Public Function HasCheckedField() As Boolean

        Dim SelectedNode As TreeNode = Nothing

        ' The loop stops at the first checked node and returns True. With no nodes, the function
        ' keeps its default of False.
        For Each SelectedNode In FieldsTreeView.Nodes
            If SelectedNode.Checked Then
                HasCheckedField = True
                Exit For
            Else
                HasCheckedField = False
            End If
        Next

    End Function

    ''' <summary>
    ''' Checks whether any field in the treeview is left unchecked.
    ''' </summary>
    ''' <returns>True if a field is unchecked (or there are no fields), otherwise false.</returns>
    ''' <remarks></remarks>
    Public Function IsAnyFieldUnchecked() As Boolean

        Dim SelectedNode As TreeNode = Nothing

        ' Starts at True so an empty tree reports an unchecked field. The loop stops at the first
        ' unchecked node; the result is False only if every node is checked.
        IsAnyFieldUnchecked = True

        For Each SelectedNode In FieldsTreeView.Nodes
            If SelectedNode.Checked Then
                IsAnyFieldUnchecked = False
            Else
                IsAnyFieldUnchecked = True
                Exit For
            End If
        Next

    End Function

    Private Sub RetrieveListForColumns(ByVal reportName As String)
        Try
            FieldsTreeView.BeginUpdate()
            Dim TableName As String = String.Empty
            ' Each supported usage report maps to a base table name. The actual table name is
            ' built below by appending Common.TaskTableName.
            If reportName = "Page Hits - Monthly Usage" Then
                TableName = "PageHitsMonthlyUsage"
            ElseIf reportName = "Site Hits Summary - Monthly Usage" Then
                TableName = "SiteHitsSummaryMonthlyUsage"
            ElseIf reportName = "Site Visitors - Monthly Usage" Then
                TableName = "SiteVisitorsMonthlyUsage"
            ElseIf reportName = "List Hits - Monthly Usage" Then
                TableName = "ListHitsMonthlyUsage"
            End If

            Dim selectCommand As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
            selectCommand += "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
            selectCommand += "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
            ' Lists the table's column names in column_id order. The index joins can repeat a
            ' column once per index it belongs to, and the GROUP BY collapses those repeats into
            ' one row per column.
            selectCommand += "WHERE c.object_id = OBJECT_ID(@TableName) GROUP BY c.name, c.column_id ORDER BY c.column_id"
            Using con As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                Using com As New SqlCommand(selectCommand, con)
                    com.Parameters.AddWithValue("@TableName", TableName & "" & Common.TaskTableName)
                    Using reader As SqlDataReader = com.ExecuteReader()
                        While reader.Read()
                            ' Each column becomes one top-level node, in table column order.
                            Me.FieldsTreeView.Nodes.Add(reader.GetString(0))
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Filter", "Filter_Load()", ex.Message)
        Finally
            ' EndUpdate runs in Finally, so the tree resumes drawing even when the query fails.
            FieldsTreeView.EndUpdate()
        End Try
    End Sub


    ''' <summary>
    ''' Loads the report's fields into the treeview.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub LoadFields()

        On Error GoTo Err_Handler

        Dim strFields As String
        Dim Fields As Array
        Dim i As Integer
        Dim ParentNode As New TreeNode

        ' Enhanced usage reports take their fields from table columns and skip the string-based
        ' loading below.
        If CommonFunctions.IsEnhancedSTSUsageReport("") Then

            RetrieveListForColumns(Common.GReportName)
            Exit Sub

        End If

        If Common.GReportName = "List Item Metadata" Then
            ' A non-empty cached field collection is used as is; otherwise the field list is
            ' fetched through DataTableOperations.GetFields.
            If DataTableOperations.listItemMetadataFieldsCollection <> "" Then
                strFields = DataTableOperations.listItemMetadataFieldsCollection
            Else
                strFields = DataTableOperations.GetFields(Common.GReportCategory, Common.GReportName, False, "", "", "")
            End If
        ElseIf Common.GReportName = "Managed Metadata Collection" Then
            If DataTableOperations.managedMetadataFieldsCollection <> "" Then
                strFields = DataTableOperations.managedMetadataFieldsCollection
            Else
                strFields = DataTableOperations.GetFields(Common.GReportCategory, Common.GReportName, False, "", "", "")
            End If
        Else
            strFields = DataTableOperations.GetFields(Common.GReportCategory, Common.GReportName, False, "", "", "")
        End If

        If Common.GReportName = "Site Hits Summary" And Common.IISLogBasedUsageReport Then
            ' The search text starts with a pipe, so "Last 31 day hits" is removed only when it is
            ' not the first entry. For example, "Site|Hits|Last 31 day hits" becomes "Site|Hits".
            strFields = strFields.Replace("|Last 31 day hits", "")
        ElseIf Common.GReportName = "Site Visitors" And Common.IISLogBasedUsageReport Then
            strFields = strFields.Replace("|Last 31 day hits", "")
        ElseIf Common.GReportName = "Page Hits" And Common.IISLogBasedUsageReport Then
            strFields = strFields.Replace("|Last 31 day hits", "")
        ElseIf Common.GReportName = "List Hits" And Common.IISLogBasedUsageReport Then
            strFields = strFields.Replace("|Last 31 day hits", "")
        End If

        If strFields <> "" Then
            Fields = Split(strFields, "|")

            If Not Fields Is Nothing Then
                FieldsTreeView.BeginUpdate()

                For i = 0 To UBound(Fields)

                    ' Nodes are added in the order the string lists them. The fixed node indexes
                    ' in the Shown handler rely on this order.
                    FieldsTreeView.Nodes.Add(Fields(i))

                Next

                FieldsTreeView.EndUpdate()
            End If
        End If

        Exit Sub

Err_Handler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("Customize", "LoadFields()", CStr(Err.Number) & vbTab & Err.Description)
    End Sub

#End Region

End Class
