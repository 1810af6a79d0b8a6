' Lists the application database's tables in a grid with a check box column, and lets the user
' drop or export the ticked ones. Load opens a connection kept in a field and fills the grid from
' sys.tables. Delete and export read the ticked names through CheckedTables and reuse that
' connection, and delete reloads the grid afterwards. The connection lives until the form closes
' or is disposed, while the query command is rebuilt on each load.
Imports Pelvera.Office.Application.Logging
Public Class DatabaseTablesForm
    ''' <summary>
    ''' Opened on each load and shared by delete and export; it is released by the close handler or
    ''' replaced by the next load.
    ''' </summary>
    Dim Connection As System.Data.SqlClient.SqlConnection = Nothing
    Dim TablesCommand As System.Data.SqlClient.SqlCommand = Nothing

    Private Sub DatabaseTables_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            'Check whether the application database exists.
            If Pelvera.PELMEDOR.Data.DoesDatabaseExists(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "") = True Then
                ' Disposes the connection from an earlier load, such as the reload after a delete,
                ' before a fresh one is opened.
                If Not Connection Is Nothing Then Connection.Dispose()
                Connection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "DatabaseTables_Load")
                ' If the database is missing or the connection did not open, the grid keeps
                ' whatever it showed before.
                If Not Connection Is Nothing AndAlso Connection.State = ConnectionState.Open Then
                    If TablesCommand Is Nothing Then
                        TablesCommand = New System.Data.SqlClient.SqlCommand()
                    End If
                    TablesCommand.Connection = Connection
                    ' Closing brackets are doubled so the database name stays one bracketed
                    ' identifier, so a]b becomes [a]]b]. USE switches the connection so that
                    ' sys.tables lists that database's tables.
                    TablesCommand.CommandText = "USE [" + Pelvera.PELMEDOR.Common.AppDatabaseName.Replace("]", "]]") + "]; SELECT Name FROM sys.tables"
                    Using TablesAdapter As New System.Data.SqlClient.SqlDataAdapter(TablesCommand)

                    Dim TablesDataSet As New System.Data.DataSet

                    ' The connection is already open here, so Fill leaves it open for delete and
                    ' export.
                    TablesAdapter.Fill(TablesDataSet, "DatabaseTables")

                    TablesGrid.DataSource = TablesDataSet
                    TablesGrid.DataMember = "DatabaseTables"
                    End Using

                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DatabaseTablesDialog", "cmdOK_Click()", ex.Message)
        Finally
            ' The command is disposed after every load, so the next load creates a new one.
            If Not TablesCommand Is Nothing Then
                TablesCommand.Dispose()
                TablesCommand = Nothing
            End If
        End Try
    End Sub

    ''' <summary>Delete and Export use the connection after Load, so it is released with the form.</summary>
    Private Sub DatabaseTablesForm_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.FormClosed, Me.Disposed
        If Not Connection Is Nothing Then
            Connection.Dispose()
            Connection = Nothing
        End If
    End Sub

    ''' <summary>The names of the tables whose check box is ticked.</summary>
    Public Function CheckedTables() As List(Of String)
        Dim names As New List(Of String)
        ' Commits a pending check box edit so that a box ticked just now is counted.
        TablesGrid.EndEdit()
        For Each row As DataGridViewRow In TablesGrid.Rows
            ' An empty cell counts as unticked, because If() turns Nothing into False before CBool
            ' converts it.
            If CBool(If(row.Cells(CheckboxColumn.Index).Value, False)) Then names.Add(CStr(row.Cells("Name").Value))
        Next
        Return names
    End Function

    ''' <summary>Drops the checked tables from the application database and lists the rest again.</summary>
    Public Sub DeleteCheckedTables()
        For Each tableName As String In CheckedTables()
            ' Each drop uses the connection opened by the most recent load.
            Pelvera.PELMEDOR.DataTableOperations.DropRequestedTable(Connection, tableName)
        Next
        ' Reloading replaces the connection and refills the grid, so the dropped tables disappear
        ' from the list.
        DatabaseTables_Load(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Writes each checked table to a CSV file named after it in the given folder.</summary>
    Public Sub ExportCheckedTables(ByVal folder As String)
        For Each tableName As String In CheckedTables()
            ' Brackets are doubled as in the load query, so each table name stays one identifier.
            Dim rows As DataTable = Pelvera.PELMEDOR.Data.OpenQuery("SELECT * FROM [" & tableName.Replace("]", "]]") & "]", Connection, "DatabaseTables_Export", False)
            ' With AllowUserToAddRows off, the blank new row is not included in the export.
            Dim grid As New DataGridView With {.AllowUserToAddRows = False}
            For Each column As DataColumn In rows.Columns
                grid.Columns.Add(column.ColumnName, column.ColumnName)
            Next
            For Each row As DataRow In rows.Rows
                ' ItemArray fills the cells in column order, which matches the columns added
                ' above.
                grid.Rows.Add(row.ItemArray)
            Next
            Dim export As New Pelvera.ReportServices.InteractiveExportProcess
            export.objExportSettingsInfo = New Pelvera.ReportServices.ExportSettingsInfo With {.ReportName = tableName, .ExportFormat = "CSV", .Grd = grid, .ApplicationDirectoryPath = folder, .ApplicationName = Pelvera.PELMEDOR.Common.Product._shortName, .IsEval = Pelvera.PELMEDOR.Common.Product._isEvaluationVersion}
            export.ExportFromGridView()
        Next
    End Sub

    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteButton.Click
        Try
            ' When nothing is ticked, no prompt appears and nothing changes.
            If CheckedTables().Count = 0 Then Exit Sub
            If MessageBox.Show("Delete the selected tables from the database?", Pelvera.PELMEDOR.Common.Product._shortName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then DeleteCheckedTables()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DatabaseTablesDialog", "btnDelete_Click()", ex.Message)
        End Try
    End Sub

    Private Sub btnExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExportButton.Click
        Try
            If CheckedTables().Count = 0 Then Exit Sub
            Using folderDialog As New FolderBrowserDialog
                ' The export runs only when the user confirms a folder.
                If folderDialog.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then ExportCheckedTables(folderDialog.SelectedPath)
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DatabaseTablesDialog", "btnExport_Click()", ex.Message)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        ' When the form is shown modally, setting DialogResult closes it, and closing fires the
        ' handler that releases the connection.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub
 End Class
