' Wizard page where the user pairs SharePoint server names with IIS log directories, keeping the
' pairs in a DataTable inside a DataSet that is bound to a grid. Load builds the table, restores
' saved pairs from an XML settings file if it exists, fills the server combo box from the local
' farm and shows or hides the ODBC panel. The Add and Remove buttons edit the table and rebind the
' grid. Grid row events mark the page, the navigator and the shared settings object as changed,
' but only after Load has set mIsLoaded. Save hands the DataSet to the settings object, and
' Validate writes a CustomSettings.xml file before deferring to the base check.
Option Explicit On

Imports System.Xml.Serialization
Imports System.IO
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Pelvera.Office.Application
Imports Pelvera.Office.Application.Logging
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.UI
Public Class IisLogFilesDirectoryView
    Inherits Pelvera.Office.Application.UI.FormView
    Implements Pelvera.Office.Application.UI.IWizardViewTransition

    Dim mClassName As String = "IISLogFileSetttingsView"
    ''' <summary>
    ''' The table name must match the name Load looks up after ReadXml, so that the table restored
    ''' from the file replaces this empty one.
    ''' </summary>
    Dim mLogPathTable As DataTable = New DataTable("IISLogFilePathTable")
    Dim mLogPathDataSet As DataSet = New DataSet("IISLogFilesPath")
    ''' <summary>
    ''' Load reads the saved server and directory pairs from this file under the common application
    ''' data folder; nothing in this class writes to it.
    ''' </summary>
    Dim mSettingsFilePath As String = Path.Combine(Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings"), "IISLogFilesDirectory.xml")
    ''' <summary>
    ''' Save receives the folder list, and the change handlers raise its SettingsChanged flag.
    ''' </summary>
    Dim mUsageReportSettings As IisLogSettings
    ''' <summary>
    ''' Stays False while Load fills the grid and the combo box, so the RowsAdded events raised by
    ''' data binding do not mark the page dirty.
    ''' </summary>
    Dim mIsLoaded As Boolean = False

    ''' <summary>
    ''' The settings reference is stored before InitializeComponent, so it is already set if any
    ''' control event fires while the designer builds the form.
    ''' </summary>
    Friend Sub New(ByVal pageName As String, ByRef refUsageReportSettings As IisLogSettings)
        MyBase.New(pageName)

        ' This call is required by the Windows Form Designer.
        mUsageReportSettings = refUsageReportSettings
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public ReadOnly Property SupportsBack() As Boolean Implements Pelvera.Office.Application.UI.IWizardViewTransition.SupportsBack
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsCancel() As Boolean Implements Pelvera.Office.Application.UI.IWizardViewTransition.SupportsCancel
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Finish is offered only after a grid or input change has set IsDirty.
    ''' </summary>
    Public ReadOnly Property SupportsFinish() As Boolean Implements Pelvera.Office.Application.UI.IWizardViewTransition.SupportsFinish
        Get
            Return Me.IsDirty
        End Get
    End Property

    Public ReadOnly Property SupportsNext() As Boolean Implements Pelvera.Office.Application.UI.IWizardViewTransition.SupportsNext
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ValidateOnBack() As Boolean Implements Pelvera.Office.Application.UI.IWizardViewTransition.ValidateOnBack
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Save does nothing to the settings unless the DataSet is still held, because the Finally
    ''' block drops both references on every call. Load therefore has to run before Save, since it
    ''' adds the table to the DataSet and needs both fields to be non-Nothing.
    ''' </summary>
    Public Overrides Sub Save()
        Try
            If Not mLogPathDataSet Is Nothing Then
                ' Passes the whole DataSet, including the path table, to the settings object, and
                ' then clears both dirty flags so the wizard sees no pending changes.
                Me.mUsageReportSettings.LogFolders = mLogPathDataSet
                MyBase.IsDirty = False
                Navigator.IsDirty = False
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(mClassName, "Save()", ex.Message)
        Finally
            If Not Me.mLogPathTable Is Nothing Then
                Me.mLogPathTable = Nothing
            End If
            If Not Me.mLogPathDataSet Is Nothing Then
                Me.mLogPathDataSet = Nothing
            End If
            ' The base Save runs even when assigning the settings throws.
            MyBase.Save()
        End Try
    End Sub

    ''' <summary>
    ''' Writes a configuration that always sets IIS parsing on and system activities off, then
    ''' returns the base validation result. If anything throws, the error is logged and the function
    ''' ends without a Return, so under VB rules it yields False.
    ''' </summary>
    Public Overrides Function Validate() As Boolean
        Try
            Dim dataDirectory As String = Common.RetrieveDataFromConfiguration()
            Dim serializer As XmlSerializer = New XmlSerializer(GetType(CustomConfiguration))

            'Creating a customConfiguration object instance
            Dim customConfig As New CustomConfiguration

            'Creating a ApplicationData object instance
            Dim appData As New ApplicationData

            Dim lparseiisLog As Boolean = True

            Dim donotinclude As Boolean = False

            'Initialize the ApplicationData obect value
            appData.DatabaseName = Common.AppDatabaseName
            appData.AllowIISParsing = lparseiisLog
            appData.DoNotIncludeSystemActivities = donotinclude
            customConfig.Application = appData

            'Get the config file name for writing into it
            Dim WriteFileStream As TextWriter = New StreamWriter(dataDirectory & "\SharePoint Farm Reporter Settings\CustomSettings.xml")

            'write into xml file
            serializer.Serialize(WriteFileStream, customConfig)
            WriteFileStream.Close()
            Return MyBase.Validate()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("IISLogFilesDirectoryView", "Validate()", ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Runs in two protected stages: loading the grid, then loading the farm servers and the ODBC
    ''' state. A failure in the first stage still lets the second stage run, and the base Load
    ''' always runs from the Finally block.
    ''' </summary>
    Public Overrides Sub Load()

        Dim lIISLogBasedUsageReportSetting As Boolean
        Dim lDBBasedUsageReportSetting As Boolean
        Dim lLoadGridFromDBFailed As Boolean = False

        Try
            Pelvera.PELMEDOR.CommonFunctions.GetUsageReportSettings(lIISLogBasedUsageReportSetting, lDBBasedUsageReportSetting)

            lLoadGridFromDBFailed = False

            ' Suspends window redraw while the grid is rebound and resized, and it is released
            ' with LockWindowUpdate(0). Redraw also has to be released on the error path, which
            ' the second Catch does.
            GridDisplayFunctions2.LockWindowUpdate(Me.Handle.ToInt32())
            mIsLoaded = False
            Me.LogFolderBrowserDialog.SelectedPath = System.IO.Path.GetTempPath()
            Me.RemoveButton.Enabled = False

            AddColumnsPathGrid()

            ' The empty table is added before ReadXml, so file rows whose table name matches merge
            ' into it and the columns added just before keep their names.
            Me.mLogPathDataSet.Tables.Add(Me.mLogPathTable)

            If File.Exists(mSettingsFilePath) Then
                Me.mLogPathDataSet.ReadXml(mSettingsFilePath)
                ' Fetches the table by name again, so the field refers to whatever table the
                ' DataSet now holds under that name.
                Me.mLogPathTable = Me.mLogPathDataSet.Tables("IISLogFilePathTable")


                If Not Me.mLogPathTable Is Nothing Then
                    If Me.mLogPathTable.Rows.Count > 0 Then
                        Me.RemoveButton.Enabled = True

                        Me.IisLogFilesGrid.DataSource = Me.mLogPathTable

                        ' With saved rows present, the server column gets a fixed 135 pixels and
                        ' the directory column gets the rest; for a grid 600 wide that gives 135
                        ' and 465.
                        Me.IisLogFilesGrid.Columns("Front-end Web Server").Width = 135
                        Me.IisLogFilesGrid.Columns("IIS log directory").Width = (Me.IisLogFilesGrid.Width) - 135
                        Me.IisLogFilesGrid.Rows(0).Selected = True

                    Else
                        lLoadGridFromDBFailed = True
                    End If
                End If
            Else
                lLoadGridFromDBFailed = True
            End If
            ' With no saved file or no rows, the empty table is still bound and the two columns
            ' share the width; for a grid 600 wide each becomes Math.Round(300 - 2) = 298.
            If lLoadGridFromDBFailed = True Then
                Me.IisLogFilesGrid.DataSource = Me.mLogPathTable
                Me.IisLogFilesGrid.Columns("Front-end Web Server").Width = Math.Round((Me.IisLogFilesGrid.Width / 2) - 2, 0)
                Me.IisLogFilesGrid.Columns("IIS log directory").Width = Math.Round((Me.IisLogFilesGrid.Width / 2) - 2, 0)
            End If

            GridDisplayFunctions2.LockWindowUpdate(0)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("IISLogFilesDirectoryView", "Load()", ex.Message)
        End Try

        ' This is set after the first stage whether or not that stage succeeded.
        Common.IISLogBasedUsageReport = True

        Try
            GridDisplayFunctions2.LockWindowUpdate(Me.Handle.ToInt32())
            Dim lFarm As SPFarm = SPFarm.Local
            Dim lServers As SPServerCollection = lFarm.Servers
            For Each server As SPServer In lServers
                ' Only servers in the WebFrontEnd or Application role are offered; the combo box
                ' text can still be typed freely, and cmdAdd_Click reads it.
                If server.Role = SPServerRole.WebFrontEnd Or server.Role = SPServerRole.Application Then
                    Me.ServerNamesComboBox.Items.Add(server.Name)
                End If
            Next
            If Me.ServerNamesComboBox.Items.Count > 0 Then
                Me.ServerNamesComboBox.SelectedIndex = 0
            End If
            ' Dirty flags are cleared after the combo box selection is set, so filling the combo
            ' box does not count as a user change.
            MyBase.IsDirty = False
            Navigator.IsDirty = False
            Me.mUsageReportSettings.SettingsChanged = False


            GridDisplayFunctions2.LockWindowUpdate(0)
            Try
                Dim isOdbcAndCustomLoggingEnabled As Boolean = Pelvera.PELMEDOR.CommonFunctions.checkODBCAndCustomLoggingEnabledOrNot()
                ' The ODBC panel appears only when the check reports False; if the check throws,
                ' the panel stays hidden and the failure is logged under its own message.
                If isOdbcAndCustomLoggingEnabled = False Then
                    Me.OdbcPanel.Visible = True
                Else
                    Me.OdbcPanel.Visible = False
                End If

            Catch ex As Exception
                Me.OdbcPanel.Visible = False
                ErrorLog.ActiveErrorLogWriter.WriteToLog("IISLogFilesDirectoryView", "Load SharePoint servers()", "odbc checking " & ex.Message)
            End Try
        Catch ex As Exception
            GridDisplayFunctions2.LockWindowUpdate(0)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("IISLogFilesDirectoryView", "Load SharePoint servers()", ex.Message)
        Finally
            MyBase.Load()
        End Try
        ' From here on, row additions and removals and input changes mark the page dirty.
        mIsLoaded = True
    End Sub

    ''' <summary>
    ''' Keeps the Remove button in step with the grid, and after load flags the change and asks the
    ''' navigator to revalidate this page so the Finish state can update.
    ''' </summary>
    Private Sub IISLogFilesPathGrid_RowsAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowsAddedEventArgs) Handles IisLogFilesGrid.RowsAdded
        If Me.IisLogFilesGrid.Rows.Count > 0 Then
            Me.RemoveButton.Enabled = True
        Else
            Me.RemoveButton.Enabled = False
        End If
        If mIsLoaded = True Then
            MyBase.IsDirty = True
            Navigator.IsDirty = True
            Me.mUsageReportSettings.SettingsChanged = True
            Navigator.SendInvalidateRequest(Me)
        End If
    End Sub

    Private Sub IISLogFilesPathGrid_RowsRemoved(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewRowsRemovedEventArgs) Handles IisLogFilesGrid.RowsRemoved
        If Me.IisLogFilesGrid.Rows.Count > 0 Then
            Me.RemoveButton.Enabled = True
        Else
            Me.RemoveButton.Enabled = False
        End If
        If mIsLoaded = True Then
            MyBase.IsDirty = True
            Navigator.IsDirty = True
            Me.mUsageReportSettings.SettingsChanged = True
            Navigator.SendInvalidateRequest(Me)
        End If
    End Sub

    ''' <summary>
    ''' A path passes only if Path.IsPathRooted accepts it and it is not a bare separator. For
    ''' example, "C:\Logs" and "\\server\logs" pass, while "logs\iis" and "\" are refused with a
    ''' message. Any other exception fails the check silently apart from the log entry.
    ''' </summary>
    Private Function IsValidPath(ByVal serverName As String, ByVal filePath As String) As Boolean
        Dim lValidPathName As Boolean = True
        Try
            If Path.IsPathRooted(filePath) Then
                If filePath = "\\" Or filePath = "//" Or filePath = "\" Or filePath = "/" Then
                    MessageBox.Show("Enter a valid IIS log directory.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    lValidPathName = False
                End If
            Else
                MessageBox.Show("Enter a valid IIS log directory.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                lValidPathName = False
            End If


        Catch ex As UriFormatException
            MessageBox.Show("Enter a valid IIS log directory.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            lValidPathName = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog(mClassName, "IsValidPath()", ex.Message, filePath)
        Catch ex As Exception
            lValidPathName = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog(mClassName, "IsValidPath()", ex.Message, filePath)
        End Try
        Return lValidPathName
    End Function

    ''' <summary>
    ''' Removes the selected pair from the table and keeps a selection near the old position. The
    ''' grid values locate the matching table row, and only the first match is removed.
    ''' SelectedRows(0) assumes a row is selected whenever the grid has rows.
    ''' </summary>
    Private Sub DeleteGridRow()
        Dim lGridRowCount As Integer
        Dim serverName, logDirectory As String
        Dim lDrRows() As DataRow
        Try
            lGridRowCount = Me.IisLogFilesGrid.Rows.Count
            serverName = "" : logDirectory = ""
            If lGridRowCount > 0 Then
                Dim lGridCurrentCellRow As Integer = Me.IisLogFilesGrid.SelectedRows(0).Index
                serverName = Me.IisLogFilesGrid.Item(0, lGridCurrentCellRow).Value.ToString()
                logDirectory = Me.IisLogFilesGrid.Item(1, lGridCurrentCellRow).Value.ToString()
                lDrRows = Nothing
                ' Single quotes are doubled because DataTable.Select uses quoted string literals,
                ' and bracketed names are needed because the column names contain spaces and a
                ' hyphen.
                lDrRows = Me.mLogPathTable.Select("[Front-end Web Server]='" & serverName.Replace("'", "''") & "' and [IIS log directory]='" & logDirectory.Replace("'", "''") & "'")
                If Not lDrRows Is Nothing AndAlso lDrRows.Length > 0 Then
                    Me.mLogPathTable.Rows.Remove(lDrRows(0))
                End If
                ' AcceptChanges commits the removal so the row is gone from the table, not only
                ' marked as deleted.
                Me.mLogPathTable.AcceptChanges()
                Me.IisLogFilesGrid.DataSource = Me.mLogPathTable
                lGridRowCount = Me.IisLogFilesGrid.Rows.Count
                If lGridRowCount = 1 Then
                    Me.IisLogFilesGrid.Rows(0).Selected = True
                ElseIf lGridRowCount > 1 Then
                    ' With three rows, removing index 2 leaves two rows; the old index then equals
                    ' the count, so row 1 is selected. Removing index 1 selects the new row 1,
                    ' which is the row that moved up.
                    If lGridCurrentCellRow = 0 Then
                        Me.IisLogFilesGrid.Rows(0).Selected = True
                    ElseIf lGridCurrentCellRow = lGridRowCount Then
                        Me.IisLogFilesGrid.Rows(lGridCurrentCellRow - 1).Selected = True
                    Else
                        Me.IisLogFilesGrid.Rows(lGridCurrentCellRow).Selected = True
                    End If
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(mClassName, "DeleteGridRow()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the two columns only if they are missing, so it can be called both before ReadXml and
    ''' before each add without duplicating columns.
    ''' </summary>
    Private Sub AddColumnsPathGrid()
        Try
            If Not mLogPathTable.Columns.Contains("Front-end Web Server") Then
                mLogPathTable.Columns.Add("Front-end Web Server")
            End If
            If Not mLogPathTable.Columns.Contains("IIS log directory") Then
                mLogPathTable.Columns.Add("IIS log directory")
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(mClassName, "AddColumnsToDataTable()", ex.Message)
        End Try
    End Sub

    Private Sub cmdBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BrowseButton.Click
        Try
            Dim result As DialogResult = LogFolderBrowserDialog.ShowDialog()
            If (result = Windows.Forms.DialogResult.OK) Then
                IisLogFilesPathTextBox.Text = LogFolderBrowserDialog.SelectedPath
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(mClassName, "cmdBrowse_Click()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The button is enabled only while the grid has rows, and both the grid row events and Load
    ''' keep it that way.
    ''' </summary>
    Private Sub cmdRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoveButton.Click
        DeleteGridRow()
    End Sub

    ''' <summary>
    ''' Adds the trimmed server and directory pair unless the table already holds that pair,
    ''' comparing both values without regard to case. For example, with "WFE1" and "C:\Logs"
    ''' present, adding "wfe1" and "c:\logs" does nothing. Empty input shows a message instead.
    ''' </summary>
    Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddButton.Click
        Dim serverName, logDirectory As String

        serverName = ""
        logDirectory = ""
        Try
            serverName = Trim(Me.ServerNamesComboBox.Text)
            logDirectory = Trim(Me.IisLogFilesPathTextBox.Text)
            If Not String.IsNullOrEmpty(serverName) Then
                If Not String.IsNullOrEmpty(logDirectory) Then
                    If IsValidPath(serverName, logDirectory) = True Then
                        Dim lGridRowCount As Integer = 0
                        Dim lIsAdd As Boolean = True
                        AddColumnsPathGrid()
                        lGridRowCount = Me.mLogPathTable.Rows.Count
                        If lGridRowCount > 0 Then
                            For cnt As Integer = 0 To lGridRowCount - 1
                                ' lIsAdd ends True unless some row matches both columns; the loop
                                ' stops at the first full match.
                                If LCase(Me.mLogPathTable.Rows(cnt).Item(0).ToString()) = LCase(serverName) Then
                                    If LCase(Me.mLogPathTable.Rows(cnt).Item(1).ToString()) = LCase(logDirectory) Then
                                        lIsAdd = False
                                        Exit For
                                    Else
                                        lIsAdd = True
                                    End If
                                Else
                                    lIsAdd = True
                                End If
                            Next
                        End If
                        If lIsAdd = True Then
                            Dim lNewRow As DataRow = mLogPathTable.NewRow()
                            lNewRow("Front-end Web Server") = serverName
                            lNewRow("IIS log directory") = logDirectory
                            mLogPathTable.Rows.Add(lNewRow)
                        End If
                        ' After rebinding, the last row is selected, which is the newly added pair
                        ' when an add took place.
                        If Me.mLogPathTable.Rows.Count > 0 Then
                            Me.mLogPathTable.AcceptChanges()
                            Me.IisLogFilesGrid.DataSource = Me.mLogPathTable
                            Me.IisLogFilesGrid.Columns("Front-end Web Server").Width = 135
                            Me.IisLogFilesGrid.Columns("IIS log directory").Width = (Me.IisLogFilesGrid.Width) - 135
                            lGridRowCount = Me.mLogPathTable.Rows.Count
                            Me.IisLogFilesGrid.Rows(lGridRowCount - 1).Selected = True
                            Me.IisLogFilesGrid.Refresh()
                        End If
                        ' The directory box is cleared whenever the path was valid, even if the
                        ' pair was a duplicate and nothing was added.
                        Me.IisLogFilesPathTextBox.Text = ""
                        Return
                    End If
                Else
                    MessageBox.Show("Enter a valid IIS log directory.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Else
                MessageBox.Show("Specify SharePoint Front-end Web Server name.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(mClassName, "cmdAdd_Click()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Like the grid row handlers, it marks the page changed only after Load has finished, so
    ''' programmatic changes made during loading are ignored.
    ''' </summary>
    Private Sub cmbServerNames_IndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If mIsLoaded = True Then
            MyBase.IsDirty = True
            Navigator.IsDirty = True
            Me.mUsageReportSettings.SettingsChanged = True
            Navigator.SendInvalidateRequest(Me)
        End If
    End Sub

    ''' <summary>
    ''' Has no Handles clause, so it only takes effect if it is wired to the text box somewhere
    ''' else; like the others, it ignores changes made before Load completes.
    ''' </summary>
    Private Sub txtIISLogFilesPath_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If mIsLoaded = True Then
            MyBase.IsDirty = True
            Navigator.IsDirty = True
            Me.mUsageReportSettings.SettingsChanged = True
            Navigator.SendInvalidateRequest(Me)
        End If
    End Sub

End Class
