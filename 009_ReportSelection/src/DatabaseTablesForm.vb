Imports Pelvera.Office.Application.Logging
Public Class DatabaseTablesForm
    Dim Connection As System.Data.SqlClient.SqlConnection = Nothing
    Dim TablesCommand As System.Data.SqlClient.SqlCommand = Nothing

    Private Sub DatabaseTables_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            'Check whether the application database exists.
            If Pelvera.PELMEDOR.Data.DoesDatabaseExists(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "") = True Then
                Connection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "DatabaseTables_Load")
                ' A missing or unopened connection leaves the grid empty and logs nothing.
                If Not Connection Is Nothing AndAlso Connection.State = ConnectionState.Open Then
                    If TablesCommand Is Nothing Then
                        TablesCommand = New System.Data.SqlClient.SqlCommand()
                    End If
                    TablesCommand.Connection = Connection
                    ' Doubling "]" keeps the database name inside the bracketed identifier. USE is
                    ' needed because sys.tables lists only the current database's tables.
                    TablesCommand.CommandText = "USE [" + Pelvera.PELMEDOR.Common.AppDatabaseName.Replace("]", "]]") + "]; SELECT Name FROM sys.tables"
                    Dim TablesAdapter As New System.Data.SqlClient.SqlDataAdapter(TablesCommand)

                    Dim TablesDataSet As New System.Data.DataSet

                    TablesAdapter.Fill(TablesDataSet, "DatabaseTables")

                    TablesGrid.DataSource = TablesDataSet
                    ' This name must match the table name passed to Fill.
                    TablesGrid.DataMember = "DatabaseTables"

                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DatabaseTablesDialog", "cmdOK_Click()", ex.Message)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        ' Assigning DialogResult closes the form when it is shown modally.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub
 End Class
