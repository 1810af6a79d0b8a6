' Shows which items a report could not fully read, in a grid. The header labels come from
' GReportCategory. For reports whose GReportName starts with "Audit", rows are built in memory
' from the two audit error lists. For any other report, rows are read from a database table named
' UserPermErrorTable plus TaskTableName. Every way of closing returns DialogResult.Cancel.
Imports Pelvera.PELMEDOR.Common
Imports Pelvera.Office.Application.Logging.ErrorLog

Public Class ErrorReportForm

    Private Sub ErrorReport_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Private Sub ErrorReport_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' Errors are logged and execution resumes at the next statement, so one failed step does
        ' not stop the grid from being filled.
        On Error GoTo PROC_ERR

        ' Mixed-case and upper-case spellings are both matched; any other category leaves both
        ' labels at their designer text.
        Select Case GReportCategory
            Case "Web Application", "WEBAPPLICATION"
                ReportCategoryLabel.Text = GReportName & " (Web Application)"
                DescriptionLabel.Text = "Unable to retrieve some 'Web Application' information"
            Case "Site", "SITE"
                ReportCategoryLabel.Text = GReportName & " (Site)"
                DescriptionLabel.Text = "Unable to retrieve some 'Site' information"
            Case "List", "LIST"
                ReportCategoryLabel.Text = GReportName & " (List)"
                DescriptionLabel.Text = "Unable to retrieve some 'List' information"
        End Select
        Dim objdatatable As DataTable
        ' StartsWith here is case-sensitive, so a name beginning "audit" falls through to the
        ' database path.
        If GReportName.StartsWith("Audit") Then
            objdatatable = New DataTable

            Dim objDataColumn As New DataColumn()
            objDataColumn.ColumnName = "Web URL"
            objDataColumn.DataType = System.Type.GetType("System.String")
            objdatatable.Columns.Add(objDataColumn)

            objDataColumn = New DataColumn()
            objDataColumn.ColumnName = "Error"
            objDataColumn.DataType = System.Type.GetType("System.String")
            objdatatable.Columns.Add(objDataColumn)


            ' Each URL becomes one row with a fixed message; for example, two web application URLs
            ' and one trimming URL give three rows, with the web application rows first.
            If AppStrings.AuditErrors.arr_WebAppAuditError.Count > 0 Then
                For i As Integer = 0 To AppStrings.AuditErrors.arr_WebAppAuditError.Count - 1
                    Dim objDataRow As DataRow = objdatatable.NewRow()
                    objDataRow("Web URL") = AppStrings.AuditErrors.arr_WebAppAuditError.Item(i)
                    objDataRow("Error") = "Audit settings is not configured for the given URL."
                    objdatatable.Rows.Add(objDataRow)
                Next
            End If
            If AppStrings.AuditErrors.arraudittrimming.Count > 0 Then
                For i As Integer = 0 To AppStrings.AuditErrors.arraudittrimming.Count - 1
                    Dim objDataRow As DataRow = objdatatable.NewRow()
                    objDataRow("Web URL") = AppStrings.AuditErrors.arraudittrimming.Item(i)
                    objDataRow("Error") = "Audit Log Trimming is not configured for the given URL."
                    objdatatable.Rows.Add(objDataRow)
                Next
            End If
            ErrorReportsGrid.DataSource = objdatatable
            ' Fill stretches the two columns across the grid's full width.
            ErrorReportsGrid.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
            ' Clearing the local variable does not unbind anything; the grid still holds the table
            ' as its DataSource.
            If Not objdatatable Is Nothing Then
                objdatatable = Nothing
            End If
        Else
            FillErrorGrid()
        End If
        ErrorReportsGrid.Refresh()
PROC_EXIT:
        Exit Sub
PROC_ERR:
        ActiveErrorLogWriter.WriteToLog("ErrorReport", "ErrorReport_Load()", CStr(Err.Number) & vbTab & Err.Description)
        Resume Next
    End Sub
    ''' <summary>
    ''' Public, so callers can reload the grid from the database; only the rows of the current
    ''' TaskTableName table are shown.
    ''' </summary>
    Public Sub FillErrorGrid()
        On Error GoTo PROC_ERR

        Dim sqlCon As System.Data.SqlClient.SqlConnection = Nothing
        Dim objdatatable As DataTable = Nothing

        ' If no connection comes back, or it is not open, nothing is bound and the grid keeps
        ' whatever data source it already had.
        sqlCon = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.Application._reportDatabasePath, False, "", "FillErrorGrid")

        If Not sqlCon Is Nothing Then
            If sqlCon.State = ConnectionState.Open Then
                ' Selects every column, so the grid shows the table's columns exactly as stored.
                Dim sqlQuery As String = "Select * from UserPermErrorTable" & TaskTableName
                objdatatable = Pelvera.PELMEDOR.Data.OpenQuery(sqlQuery, sqlCon, "FillErrorGrid", False)
                If Not objdatatable Is Nothing Then
                    ErrorReportsGrid.DataSource = objdatatable
                End If
            End If
        End If
        If Not objdatatable Is Nothing Then
            objdatatable = Nothing
        End If
        ' The connection is closed once the DataTable is bound; the grid keeps displaying the rows
        ' already loaded into that table.
        If Not sqlCon Is Nothing Then
            sqlCon.Close()
            sqlCon = Nothing
        End If
        ErrorReportsGrid.Refresh()

PROC_EXIT:
        Exit Sub
PROC_ERR:
        ActiveErrorLogWriter.WriteToLog("ErrorReport", "FillErrorGrid()", CStr(Err.Number) & vbTab & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' The Close button ends the dialog the same way as any other close, with Cancel.
    ''' </summary>
    Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CloseButton.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub
End Class
