Imports Microsoft.SharePoint


Public Class ReportAnalyzerDialog

#Region "Form Event"

    'Form Load->Virtual Event->Calling the Fill grid method to fill multiple error messages in grid
    Private Sub ReportAnalyzerDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.Text = "Error Report - " & Pelvera.PELMEDOR.Common.GReportName
        FillErrorGrid()

    End Sub
    ' Cancel button Click-> Event-> Close is method
    Private Sub CloseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CloseButton.Click
        ' The button's DialogResult is OK in the designer; this runs after that and makes
        ' ShowDialog return Cancel.
        Me.DialogResult = DialogResult.Cancel
    End Sub

#End Region

#Region "Page Function"

    'function retrieves the error message (Event ID, Cause) from UserErrorDescriptionTable table or UserPermErrorTable table in report database
    Public Sub FillErrorGrid()
        Try
            Dim table As New System.Data.DataTable
            Using connection As System.Data.SqlClient.SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.Application._reportDatabasePath, False, "", "FillErrorGrid")

                ' If the connection is not open, table stays empty and the count reads "0 events
                ' found."
                If connection.State = ConnectionState.Open Then
                    ' Only these three report names read UserErrorDescriptionTable; every other
                    ' report reads UserPermErrorTable.
                    If Pelvera.PELMEDOR.Common.GReportName = "Last Deleted Items" Or Pelvera.PELMEDOR.Common.GReportName = "List Hits" Or Pelvera.PELMEDOR.Common.GReportName = "List Hits - Monthly Usage" Then
                        ' Doubling any "]" keeps the suffixed table name inside one bracketed
                        ' identifier, so a "]" in TaskTableName cannot end the name early.
                        table = Pelvera.PELMEDOR.Data.OpenQuery("Select * from [" & ("UserErrorDescriptionTable" & Pelvera.PELMEDOR.Common.TaskTableName).Replace("]", "]]") & "]", connection, "FillErrorGrid", False)
                    Else
                        table = Pelvera.PELMEDOR.Data.OpenQuery("Select * from [" & ("UserPermErrorTable" & Pelvera.PELMEDOR.Common.TaskTableName).Replace("]", "]]") & "]", connection, "FillErrorGrid", False)
                    End If
                End If
            End Using

            If table IsNot Nothing Then
                For Each row As DataRow In table.Rows
                    ' The first two table columns must be event ID then cause, matching the grid's
                    ' column order.
                    EventGrid.Rows.Add(row(0).ToString, row(1).ToString)
                Next
            End If

            If EventGrid.Rows.Count = 1 Then
                EventCountLabel.Text = "" & EventGrid.Rows.Count.ToString & " event found."
            Else
                EventCountLabel.Text = "" & EventGrid.Rows.Count.ToString & " events found."
            End If
            FillSubGrid()
            If Not table Is Nothing Then
                table = Nothing
            End If
            EventGrid.Refresh()
        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportAnalyzerDialog", "FillErrorGrid()", ex.Message)
        End Try
    End Sub

    'Calling the function which is used to fill sharepoint site, site collection or WSS site if any error found for selected event id
    'in Cell content click
    Private Sub EventGrid_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles EventGrid.CellContentClick

        Try
            FillSubGrid()
        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportAnalyzerDialog", "dGridView_CellContentClick()", ex.Message)
        End Try
    End Sub

    'returns true if it is a cell of a Hyperlink column, otherwise false
    Private Function IsLinkCell(ByVal args As System.Windows.Forms.DataGridViewCellEventArgs) As Boolean

        If TypeOf EventGrid.Columns(args.ColumnIndex) Is DataGridViewLinkColumn Then
            ' RowIndex -1 is the header row, which is never a link cell.
            If Not args.RowIndex = -1 Then
                Return True
            End If
        End If
        Return False
    End Function

    'function to fill the sub grid with problematic SharePoint site URL, containing the selected error
    Public Sub FillSubGrid()
        Try
            ' With no row selected, SelectedRows(0) throws and the catch below logs it, leaving
            ' the sub grid unchanged.
            EventIdLabel.Text = CStr(EventGrid.SelectedRows(0).Cells(0).Value)
            Dim table As New System.Data.DataTable

            Dim newMyColumn As DataColumn
            newMyColumn = table.Columns.Add("No", System.Type.GetType("System.Int32"))
            newMyColumn.AutoIncrement = True
            newMyColumn.AutoIncrementSeed = 1

            table.Columns.Add("URL", System.Type.GetType("System.String"))
            table.Columns.Add("Title", System.Type.GetType("System.String"))

            Using site As New SPSite(Pelvera.PELMEDOR.Common.GReportURL)
                Using web As SPWeb = site.OpenWeb
                    ' Nothing lets AutoIncrement number the row, so it is 1. The row is the report
                    ' site and its web title, whatever event is selected.
                    table.Rows.Add(Nothing, Pelvera.PELMEDOR.Common.GReportURL, web.Title)
                End Using
            End Using

            ' Bound columns exist only after DataSource is set, in table order No, URL, Title, so
            ' sizing must follow.
            SubGrid.DataSource = table
            SubGrid.Columns(0).Width = 50
            SubGrid.Columns(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            SubGrid.Columns(2).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportAnalyzerDialog", "FillSubGrid()", ex.Message)
        End Try
    End Sub

    'After change the selection in parent grid it calling the select row comman which is used to fill sharepoint site,
    'site collection or WSS site if any error found for selected event id
    Private Sub EventGrid_SelectionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EventGrid.SelectionChanged
        FillSubGrid()
    End Sub
#End Region

End Class
