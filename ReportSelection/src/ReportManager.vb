' Moves report settings between DataGridView rows and ReportSettings objects, and keeps the shared
' page state that the report-task pages read and write. BuildReportSettings reads one grid row
' into a new ReportSettings. It also gathers every grid row with the same report name into its
' ReportTable. LoadReportDetailsIntoTaskGrid does the reverse, and UpdateValuesToReportTable
' rebuilds ReportTable from a grid with defaults filled in. UpdateApplyToValues copies the values
' of the shared CurrentReport onto the ReportGrid rows of other named reports, one settings page
' at a time. GetReportScopeLevel and GetReportCategory classify a report by fixed name lists. Most
' methods write the exception message to ErrorLog instead of rethrowing.
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Public Class ReportManager

#Region " Page Mode variables"

    Public Shared LastStatusMessage As String
    ''' <summary>
    ''' Holds the flag that SkipScopeAndUrlPage last passed to PageContainer.scopePage.SetSkipped.
    ''' It is assigned only after both SetSkipped and Refresh return without an exception.
    ''' </summary>
    Public Shared ScopeUrlPageEnabled As Boolean
    Public Shared SuppressRefresh As Boolean = False
    Public Shared IsDirty As Boolean
    Public Shared TaskWriteSucceeded As Boolean
    ''' <summary>
    ''' The grid that UpdateApplyToValues reads and extends. Its matching relies on column 0 holding
    ''' the report name, column 1 the scope and column 2 the URL.
    ''' </summary>
    Public Shared ReportGrid As New DataGridView
    ''' <summary>
    ''' These are filled by LoadReportDetailsIntoTaskGrid, with each entry preceded by "|".
    ''' </summary>
    Public Shared WebApplicationNames As String
    ''' <summary>
    ''' Same "|"-prefixed format as WebApplicationNames, filled for reports whose scope level is
    ''' "Site".
    ''' </summary>
    Public Shared SiteNames As String
    ''' <summary>
    ''' Same "|"-prefixed format, filled for reports whose scope level is "List".
    ''' </summary>
    Public Shared ListNames As String
    Public Shared IsLoaded As Boolean

    Public Shared IsLoadingGrid As Boolean = False
    Public Shared IsSaving As Boolean = False
    Public Shared PendingCount As Integer
    ''' <summary>
    ''' The report whose values UpdateApplyToValues spreads to other reports.
    ''' UpdateValuesToReportTable also reads its AllUsersSelected, even when it is given a different
    ''' report.
    ''' </summary>
    Public Shared CurrentReport As ReportSettings
    Public Shared SnapshotGrid As New DataGridView
    Public Shared ScopeGrid As New DataGridView

#End Region

    Private Const ClassName As String = "ReportManager"
    ''' <summary>
    ''' Page setup values built with the PageSetupSettings structure defined at the end of this
    ''' class.
    ''' </summary>
    Public Shared CurrentPageSetup As PageSetupSettings

    ''' <summary>
    ''' Adds the twelve report columns only when the table has none, so a second call on a prepared
    ''' table adds no duplicates, and a Nothing table is ignored. The order fixes the column indexes
    ''' that UpdateValuesToReportTable, LoadReportDetailsIntoTaskGrid and BuildReportSettings use: 0
    ''' Scope, 1 URL, 2 ListTemplate, 3 GroupBY, 4 CollectDataFor, 5 Days, 6 Criteria, 7 Metadata
    ''' Settings, 8 Name, 9 Accounts, 10 StartDate, 11 EndDate.
    ''' </summary>
    Public Shared Sub SetReportTableProperties(ByVal table As DataTable)
        Try
            If Not table Is Nothing Then
                If table.Columns.Count = 0 Then
                    table.Columns.Add("Scope")
                    table.Columns.Add("URL")
                    table.Columns.Add("ListTemplate")
                    table.Columns.Add("GroupBY")
                    table.Columns.Add("CollectDataFor")
                    table.Columns.Add("Days")
                    table.Columns.Add("Criteria")
                    table.Columns.Add("Metadata Settings")
                    table.Columns.Add("Name")
                    table.Columns.Add("Accounts")
                    table.Columns.Add("StartDate")
                    table.Columns.Add("EndDate")

                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportManager", "SetReportTableProperties()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Prepares a users table with seven columns, but only when it has no columns yet. A table that
    ''' already has columns keeps its layout and key.
    ''' </summary>
    Public Shared Sub SetLoadedUsersTableProperties2(ByVal table As DataTable)
        Try
            If Not table Is Nothing Then
                If table.Columns.Count = 0 Then
                    ' Only element 0 of keyColumns is assigned, to the Login Name column, before
                    ' the array becomes the primary key.
                    Dim keyColumns(1) As DataColumn
                    keyColumns(0) = table.Columns.Add("Login Name")
                    table.Columns.Add("Display Name")
                    table.Columns.Add("First Name")
                    table.Columns.Add("Last Name")
                    table.Columns.Add("Department")
                    table.Columns.Add("Office")
                    table.Columns.Add("Account Type")

                    table.PrimaryKey = keyColumns
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportManager", "SetLoadedUsersTableProperties()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds report.ReportTable from the grid. The table is cleared first, so afterwards it holds
    ''' exactly one row per grid row. Grid columns are read by index and must follow the
    ''' SetReportTableProperties order. If the report or the grid is Nothing, nothing happens,
    ''' so a call without a grid has no effect.
    ''' </summary>
    Public Shared Sub UpdateValuesToReportTable(ByRef report As ReportSettings, Optional ByRef grid As DataGridView = Nothing)
        Try
            If Not report Is Nothing AndAlso Not grid Is Nothing Then
                report.ReportTable.Rows.Clear()
                For i As Integer = 0 To grid.RowCount - 1
                    Dim tableRow As DataRow = report.ReportTable.NewRow
                    ' The grid is read by column index, not by name, so grid column i must line up
                    ' with table column i for each index used here.
                    tableRow(0) = grid(0, i).Value
                    tableRow(1) = grid(1, i).Value
                    tableRow(2) = grid(2, i).Value
                    tableRow(3) = grid(3, i).Value
                    ' An empty Criteria cell is stored as a single space rather than as an empty
                    ' string.
                    tableRow(6) = IIf(grid(6, i).Value = "", " ", grid(6, i).Value)

                    ' Empty Metadata Settings and Name cells are written back into the grid as
                    ' "Not Applicable" before being copied, so the grid and the table end up with
                    ' the same text.
                    If grid(7, i).Value = "" Then
                        grid(7, i).Value = "Not Applicable"
                    End If
                    If grid(8, i).Value = "" Then
                        grid(8, i).Value = "Not Applicable"
                    End If
                    tableRow(7) = grid(7, i).Value
                    tableRow(8) = grid(8, i).Value
                    ' A specific account selection on the shared CurrentReport overrides the
                    ' Accounts cell of every row. For example, AllUsersSelected "user1" sets
                    ' column 9 to "user1". An empty value, or the all-users text, leaves the cell
                    ' unchanged.
                    If Not CurrentReport.AllUsersSelected = "All users/groups in the site collection" And CurrentReport.AllUsersSelected <> "" Then
                        grid(9, i).Value = CurrentReport.AllUsersSelected
                    End If
                    tableRow(9) = grid(9, i).Value

                    ' An Accounts cell that is still empty becomes "Not Applicable" in the grid,
                    ' and the assignment that follows copies that final value into the table.
                    If grid(9, i).Value = "" Then
                        grid(9, i).Value = "Not Applicable"
                    End If

                    tableRow(9) = grid(9, i).Value
                    ' Reports with an N-days option keep the Days cell. Reports without one always
                    ' store Days as 0, whatever the grid shows.
                    If CommonFunctions.DoesReportHaveNDaysOption(report.ReportName) = True Then
                        tableRow(5) = grid(5, i).Value
                        tableRow(4) = grid(4, i).Value
                        ' The text 01-01-0001 00:00:00 is treated as "no date" and stored as an
                        ' empty string. Any other start date is copied as it stands.
                        If grid(10, i).Value = "01-01-0001 00:00:00" Then
                            tableRow(10) = ""
                        Else
                            tableRow(10) = grid(10, i).Value

                        End If
                        If grid(11, i).Value = "01-01-0001 00:00:00" Then
                            tableRow(11) = ""
                        Else
                            tableRow(11) = grid(11, i).Value
                        End If
                        ' Dates survive only when the shared Common.CollectDataFor is "Custom
                        ' Date". The row's own CollectDataFor cell is not consulted here.
                        ' Otherwise, both dates are cleared even if the grid holds real ones.
                        If Not Common.CollectDataFor = "Custom Date" Then
                            tableRow(10) = ""
                            tableRow(11) = ""
                        End If
                    Else
                        tableRow(4) = grid(4, i).Value
                        ' This branch copies CollectDataFor and the dates exactly as the other
                        ' branch does; only Days differs.
                        tableRow(5) = 0
                        If grid(10, i).Value = "01-01-0001 00:00:00" Then
                            tableRow(10) = ""
                        Else
                            tableRow(10) = grid(10, i).Value
                        End If
                        If grid(11, i).Value = "01-01-0001 00:00:00" Then
                            tableRow(11) = ""
                        Else
                            tableRow(11) = grid(11, i).Value
                        End If
                        If Not Common.CollectDataFor = "Custom Date" Then
                            tableRow(10) = ""
                            tableRow(11) = ""
                        End If

                    End If


                    ' Each row is added as it is built. Because the table was cleared first, an
                    ' exception in row 3 of 5 leaves a table holding only rows 1 and 2.
                    report.ReportTable.Rows.Add(tableRow)
                Next
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportManager", "UpdateValuestoReportTable()", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Appends each row to report.UsersTable. A row that already belongs to another table makes
    ''' Rows.Add throw, and nothing here catches it, so the rows before it stay added.
    ''' </summary>
    Public Shared Sub AddRowsToReportTable(ByRef report As ReportSettings, ByRef rows As List(Of DataRow))
        For Each dr As DataRow In rows
            report.UsersTable.Rows.Add(dr)
        Next

    End Sub


    ''' <summary>
    ''' Decides from category and report name whether the scope and URL page is skipped. Under "Web
    ''' Application", the listed names give False and every other name gives True. Under the six
    ''' listed categories, only the listed names give True. Any other category, including an empty
    ''' one, leaves the Boolean default False. For example, category "Usage" with "Content
    ''' Databases" gives True, and "Site Summary" gives False.
    ''' </summary>
    Public Shared Sub SkipScopeAndUrlPage(ByRef reportName As String, ByRef category As String)
        Dim bln As Boolean
        If category = "Web Application" Then
            Select Case reportName
                Case "SharePoint Designer Settings - Site Collection Level", "Blocked File Types", "Site Collection Summary", "Site Collection Administrators", "Site Collection Quotas and Locks", "Page Visits", "Site Collection Workflow Templates", "Site Collection Features", "Alternate Access Mappings", "Authentication Providers", "Sandboxed Solutions", "Managed Metadata Collection"
                    bln = False
                Case Else
                    bln = True
            End Select
        ElseIf category = "Configuration" Or category = "Inventory" Or category = "Usage" Or category = "Policy" Or category = "Security" Or category = "Audit" Then
            Select Case reportName
                Case "Managed Paths", "Farm Features", "Web Application Features", "Web Application User Permissions", "Web Part Pages Security", "Self Service Site Management", "Web Application Use Confirmation and Deletion", "Content Databases", "Web Application Summary", "Resource Throttling Settings", "SharePoint Designer Settings - Web Application Level", "Alternate Access Mappings - External Resource", "Data Retrieval Settings", "Web Application E-Mail Settings", "Web Application General Settings"
                    bln = True
                Case Else
                    bln = False
            End Select
        End If

        Try
            ' The page is refreshed right after SetSkipped so it shows the new state. If either
            ' call throws, ScopeUrlPageEnabled keeps its previous value and the error is only
            ' logged.
            PageContainer.scopePage.SetSkipped(bln)
            PageContainer.scopePage.Refresh()
            ScopeUrlPageEnabled = bln
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportManager", "SkipScopeandURLPage()", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Appends one grid row per row of report.ReportTable and never clears the grid first. An empty
    ''' report name becomes "List Item Metadata", and that default is written back into the
    ''' report.
    ''' </summary>
    Public Shared Sub LoadReportDetailsIntoTaskGrid(ByRef report As ReportSettings, ByRef grid As DataGridView)
        Dim URL As String
        If Not report Is Nothing AndAlso Not grid Is Nothing Then
            If report.ReportName = "" Then
                report.ReportName = "List Item Metadata"
            End If

            If report.ReportName.Length > 0 Then
                Dim reportName As String = report.ReportName
                ' The scope level is recomputed from the name, replacing any stored value. It
                ' decides whether ListTemplate is shown and which of the three name lists receives
                ' this report.
                report.ScopeLevel = GetReportScopeLevel(report.ReportName)
                Try


                    ' Both Try blocks sit inside the name check. If this first block fails
                    ' partway, the grid keeps the rows added so far, and the name-list block still
                    ' runs.
                    For Each dr As DataRow In report.ReportTable.Rows
                        grid.Rows.Add()
                        'in the api, the reportname key=datagridcolumn wise
                        If DatabaseManager.ReportLoadedFromFile = False Then
                            grid.Rows(grid.RowCount - 1).Cells("ReportName").Value = report.ReportName 'different reportname for user ,list item,verison level reports
                        Else
                            grid.Rows(grid.RowCount - 1).Cells("ReportName").Value = report.CustomReportName 'different reportname for user ,list item,verison level reports
                        End If

                        ' The table is read by index, following the SetReportTableProperties
                        ' order, while grid cells are addressed by column name.
                        grid.Rows(grid.RowCount - 1).Cells("Scope").Value = dr(0).ToString

                        grid.Rows(grid.RowCount - 1).Cells("URL").Value = dr(1).ToString
                        grid.Rows(grid.RowCount - 1).Cells("Criteria").Value = dr(6).ToString
                        ' Wrapping is set on grid column index 3, whichever column sits there. The
                        ' loop after the second Try applies it again to every grid row.
                        grid.Rows(grid.RowCount - 1).Cells(3).Style.WrapMode = DataGridViewTriState.True
                        If report.ScopeLevel = "List" Then
                            grid.Rows(grid.RowCount - 1).Cells("ListTemplate").Value = dr(2).ToString
                        Else
                            ' Hiding ListTemplate affects the whole grid, including rows of List
                            ' reports loaded earlier. Nothing in this method makes the column
                            ' visible again.
                            grid.Columns("ListTemplate").Visible = False
                        End If
                        grid.Rows(grid.RowCount - 1).Cells("Metadata Settings").Value = dr(7).ToString
                        grid.Rows(grid.RowCount - 1).Cells("Name").Value = dr(8).ToString
                        grid.Columns("Name").Visible = True
                        grid.Columns("Metadata Settings").Visible = True
                        grid.Rows(grid.RowCount - 1).Cells("Accounts").Value = dr(9).ToString
                        grid.Rows(grid.RowCount - 1).Cells("GroupBy").Value = (dr(3).ToString)
                        grid.Rows(grid.RowCount - 1).Cells("CollectDataFor").Value = dr(4).ToString
                        grid.Rows(grid.RowCount - 1).Cells("Days").Value = dr(5).ToString
                        grid.Rows(grid.RowCount - 1).Cells("StartDate").Value = dr(10).ToString
                        grid.Rows(grid.RowCount - 1).Cells("EndDate").Value = dr(11).ToString
                        ' DeliveryOption is always written as "Export,Publish", whatever the
                        ' report holds.
                        grid.Rows(grid.RowCount - 1).Cells("DeliveryOption").Value = "Export,Publish"
                        grid.Rows(grid.RowCount - 1).Cells("ExportPath").Value = report.exportPath
                        grid.Rows(grid.RowCount - 1).Cells("ExportFormat").Value = report.exportFileFormat
                        grid.Rows(grid.RowCount - 1).Cells("Deliver report on no record").Value = report.isDeliverExport
                        grid.Rows(grid.RowCount - 1).Cells("PublishPath").Value = report.publishPath
                        grid.Rows(grid.RowCount - 1).Cells("PublishFormat").Value = report.publishFileFormat
                        grid.Rows(grid.RowCount - 1).Cells("PublishOption").Value = report.overWriteFilePath
                        grid.Rows(grid.RowCount - 1).Cells("FileSettings").Value = report.FileSettings
                        grid.Rows(grid.RowCount - 1).Cells("FileNameMask").Value = report.FileNameMask
                        ' Header masks go into one cell, joined by new lines, and
                        ' BuildReportSettings splits them back. The elements of report.HeaderNameMasks are
                        ' trimmed in place. Example: {" A", "B "} becomes "A" & vbNewLine &
                        ' "B".
                        Dim headerMasks As String = ""
                        For j As Integer = 0 To report.HeaderNameMasks.Length - 1
                            report.HeaderNameMasks(j) = report.HeaderNameMasks(j).Trim
                            headerMasks = IIf(headerMasks = "", report.HeaderNameMasks(j), headerMasks & vbNewLine & report.HeaderNameMasks(j))
                        Next
                        grid.Rows(grid.RowCount - 1).Cells("HeaderNameMasks").Value = headerMasks
                        grid.Rows(grid.RowCount - 1).Cells("SMTPServerName").Value = report.eMailTextBodyContent
                        grid.Rows(grid.RowCount - 1).Cells("EmailSenderAddress").Value = report.eMailSender
                        grid.Rows(grid.RowCount - 1).Cells("EmailOutboundAddress").Value = report.eMailRecipients
                        grid.Rows(grid.RowCount - 1).Cells("EmailSubject").Value = report.EmailSubjectContent
                        grid.Rows(grid.RowCount - 1).Cells("EmailBodyText").Value = report.EmailMessageContent
                        grid.Rows(grid.RowCount - 1).Cells("EmailAttachmentFormat").Value = report.eMailFileFormat
                        ' ZipStatus is stored as the text "1" or "0". BuildReportSettings turns
                        ' "1" back into True and any other value into False.
                        If report.ZipStatus = True Then
                            grid.Rows(grid.RowCount - 1).Cells("ZipStatus").Value = "1"
                        Else
                            grid.Rows(grid.RowCount - 1).Cells("ZipStatus").Value = "0"
                        End If
                    Next


                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportManager", "LoadReportDetailsIntoTaskGrid()- Load values to grid", ex.Message)
                End Try
                Try
                    ' The name recorded in the lists is chosen the same way as the ReportName
                    ' cell: the built-in name, or CustomReportName when the report came from a
                    ' file.
                    If DatabaseManager.ReportLoadedFromFile = False Then
                        URL = report.ReportName
                    Else
                        URL = report.CustomReportName
                    End If
                    ' Appends the name to the list for its scope level. For example, an empty
                    ' WebApplicationNames plus "Farm Features" gives "|Farm Features", and adding
                    ' "Managed Paths" then gives "|Farm Features|Managed Paths". A name the list
                    ' already contains is not appended again. A report with an empty scope level
                    ' is added to no list.
                    If report.ScopeLevel = "Web Application" Then
                        If WebApplicationNames = "" Then
                            WebApplicationNames = "|" & URL

                        ElseIf Not WebApplicationNames.Contains(URL) Then
                            WebApplicationNames = WebApplicationNames & "|" & URL
                        End If
                    ElseIf report.ScopeLevel = "Site" Then
                        If SiteNames = "" Then
                            SiteNames = "|" & URL
                        ElseIf Not SiteNames.Contains(URL) Then
                            SiteNames = SiteNames & "|" & URL
                        End If
                    ElseIf report.ScopeLevel = "List" Then
                        If ListNames = "" Then
                            ListNames = "|" & URL
                        ElseIf Not ListNames.Contains(report.ReportName) Then
                            ListNames = ListNames & "|" & URL
                        End If
                    End If
                    ' Covers every grid row, including rows added by earlier calls, not just the
                    ' rows added here.
                    For iCtr As Long = 0 To grid.Rows.Count - 1
                        grid.Rows(iCtr).Cells(3).Style.WrapMode = DataGridViewTriState.True
                    Next
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportManager", "LoadReportDetailsIntoTaskGrid()- Add reports into list", ex.Message)
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Maps a report name to "Web Application", "Site" or "List" through three fixed name lists. A
    ''' name in none of them, including an empty or custom name, gives "". For example, "Site
    ''' Inventory" gives "Site" and "Managed Paths" gives "Web Application".
    ''' </summary>
    Public Shared Function GetReportScopeLevel(ByVal reportName As String) As String
        Dim result As String = ""

        Select Case reportName
            Case "Content Databases", "Data Retrieval Settings", "Page Visits", "Self Service Site Management", "Site Collection Administrators", "Site Collection Features", "Site Collection Quotas and Locks", "Site Collection Summary", "Site Collection Workflow Templates", "Web Application E-Mail Settings", "Web Application Features", "Web Application General Settings", "Web Application Summary", "Web Application Use Confirmation and Deletion", "Web Part Pages Security", "Web Application User Permissions", "Blocked File Types", "Resource Throttling Settings", "SharePoint Designer Settings - Web Application Level", "SharePoint Designer Settings - Site Collection Level", "Alternate Access Mappings", "Alternate Access Mappings - External Resource", "Authentication Providers", "Farm Features", "Sandboxed Solutions", "Managed Metadata Collection", "Managed Paths"
                result = "Web Application"
            Case "Content Alerts", "Audit Deleted Sites", "Audit Deleted Lists", "Audit Search", "Audit Group Member Changes", "Audit Page Visits", _
                "List Templates", "Site Templates", "Page Hits", "Site Columns", "Recycle Bin Summary", "Site Content Types", "Site Features", "Site Hits Summary", "Site Group Settings", "Site Permission Levels", "Site Summary", "Site Settings", "Site Security", "Site Visitors", "Site Permissions", "Web Parts", "Web Pages", "Web Parts Utilization", "Site User Logon", "Regional Settings", "Site Workflows", "Page Hits - Monthly Usage", "Site Visitors - Monthly Usage", "Site Hits Summary - Monthly Usage", "Invited Users - Feature Status", "Audit Permission Level Changes", "Audit Permission Changes", "Site Activity", "Site Usage Summary", "Audit Settings Changes", "Audit Log Trimming", "Audit Group Created", "Audit Group Deleted", "Audit Group Member Added", "Audit Group Member Deleted", "Audit Permission Inheritance Changed", "Audit Permission Level Added", "Audit Permission Level Deleted", "Audit Permission Level Modified", "Audit Permissions Changed", "Effective Permissions of sites", "Site Collection Inventory", "Site Inventory"
                result = "Site"
            Case "Last Deleted Items", "Audit Checked-In Items", "Audit Checked-Out Items", "Audit Copied Items", "Audit Renamed Items", "Audit Deleted Items", "Audit Restored Items", "Audit Profile Changed", "Audit Visited Items", "Audit Updated Items", "Audit Created Items", "Checked Out Documents (Library only)", "File Types", "Last Modified Items", "List Folders Security", "List General Settings", "List Columns", "List Hits", "List Visits", "List Item Summary", "List Item Security", "List Views", "List Permissions", "List Summary", "List Workflow Settings", "List Workflow Status", "List Workflow Status - Completed", "List Workflow Status - In Progress", "List Workflow Status - Not Started", "List Workflow Status - Failed", "List Workflow Status - Error Occurred", "List Workflow Status - Canceled", "Newly Added Items", "Version History", "Added Items", "Modified Items", "Deleted Items", "List Activity", "List Hits - Monthly Usage", "List Item Metadata", "Audit Item Actions", "Audit Custom Events", "Effective Permissions of lists", "Effective Permissions of list items", _
                "List Inventory", "List Item Inventory"
                result = "List"
        End Select
        Return result
    End Function
    ''' <summary>
    ''' Maps a report name to one of six categories: Configuration, Security, Audit and Compliance,
    ''' Usage, Policy or Inventory. It returns from inside the matching Case. An empty name, or a
    ''' name in no list, gives "". This value is not the same vocabulary as the category strings
    ''' SkipScopeAndUrlPage tests.
    ''' </summary>
    Public Shared Function GetReportCategory(ByVal reportName As String) As String
        Dim result As String = ""
        If reportName <> "" Then
            Select Case reportName
                Case "Site Collection Workflow Templates", "Web Application General Settings", "Web Application E-Mail Settings", "Data Retrieval Settings", "Alternate Access Mappings", "Alternate Access Mappings - External Resource", "Site Settings", "Site Workflows", "Site Content Types", "Site Columns", "List Templates", "Site Templates", "Web Parts", "List General Settings", "Managed Paths"
                    Return "Configuration"
                Case "Site Collection Administrators", "Authentication Providers", "Site Permission Levels", "Site Permissions", "Site Group Settings", "Site Security", "List Permissions", "List Folders Security", "List Item Security"
                    Return "Security"
                Case "Audit Item Actions", "Web Part Pages Security", "Newly Added Items", _
                     "Last Deleted Items", "Last Modified Items", "Checked Out Documents (Library only)", _
                     "Web Application User Permissions", "Web Application Features", "Site Collection Features", _
                     "Farm Features", "Sandboxed Solutions", "Audit Page Visits", "Audit Deleted Sites", "Audit Deleted Lists", "Audit Search", "Audit Group Member Changes", "Audit Permission Changes", "Audit Permission Level Changes", "Site Features", "Audit Visited Items", "Audit Copied Items", "Audit Renamed Items", "Audit Checked-In Items", "Audit Checked-Out Items", "Audit Restored Items", "Audit Profile Changed", "Audit Settings Changes", "Audit Custom Events", "Audit Log Trimming", "Audit Group Created", "Audit Group Deleted", "Audit Group Member Added", "Audit Group Member Deleted", "Audit Permission Inheritance Changed", "Audit Permission Level Added", "Audit Permission Level Deleted", "Audit Permission Level Modified", "Audit Permissions Changed", "Audit Updated Items"
                    Return "Audit and Compliance"
                Case "Web Application Summary", "Content Alerts", "Page Visits", "Site Collection Summary", "Content Databases", "Site Summary", "Page Hits", "Site Visitors", "Site Activity", "Site Usage Summary", "Site Hits Summary", "Web Pages", "Web Parts Utilization", "Recycle Bin Summary", "Invited Users - Feature Status", "Page Hits - Monthly Usage", "Site Visitors - Monthly Usage", "Site Hits Summary - Monthly Usage", "List Summary", "List Columns", "List Views", "File Types", "List Workflow Settings", "List Workflow Status", "List Workflow Status - Completed", "List Workflow Status - In Progress", "List Workflow Status - Not Started", "List Workflow Status - Failed", "List Workflow Status - Error Occurred", "List Workflow Status - Canceled", "List Hits", "List Visits", "List Item Summary", "Version History", "List Activity", "List Hits - Monthly Usage", "Managed Metadata Collection", "List Item Metadata", "Content Alerts"
                    Return "Usage"
                Case "Self Service Site Management", "Site Collection Quotas and Locks", "Blocked File Types", "Web Application Use Confirmation and Deletion", "Resource Throttling Settings", "SharePoint Designer Settings - Web Application Level", "SharePoint Designer Settings - Site Collection Level", "Regional Settings"
                    Return "Policy"
                Case "Site Collection Inventory", "Site Inventory", "List Inventory", "List Item Inventory"
                    Return "Inventory"
            End Select
        End If
        Return result
    End Function

    ''' <summary>
    ''' Always returns a new ReportSettings, never Nothing. If the first Try fails, the report keeps
    ''' whatever fields were set before the failure, and the second block still runs. With
    ''' includeRows False, ReportName, ScopeLevel and ReportTable are left as a new ReportSettings
    ''' has them.
    ''' </summary>
    Public Shared Function BuildReportSettings(ByRef grid As DataGridView, ByRef rowIndex As Integer, Optional ByRef includeRows As Boolean = True) As ReportSettings
        Dim report As New ReportSettings
        Try
            grid.Rows(grid.RowCount - 1).Cells("DeliveryOption").Value = "Export,Publish" 'Need to set as the db xml should not be null
            ' Delivery, file and e-mail fields come only from row rowIndex. Other rows of the same
            ' report do not contribute these values.
            report.exportPath = grid.Rows(rowIndex).Cells("ExportPath").Value
            report.exportFileFormat = grid.Rows(rowIndex).Cells("ExportFormat").Value
            report.isDeliverExport = grid.Rows(rowIndex).Cells("Deliver report on no record").Value
            report.publishPath = grid.Rows(rowIndex).Cells("PublishPath").Value
            report.publishFileFormat = grid.Rows(rowIndex).Cells("PublishFormat").Value
            report.overWriteFilePath = grid.Rows(rowIndex).Cells("PublishOption").Value
            report.FileSettings = grid.Rows(rowIndex).Cells("FileSettings").Value
            report.FileNameMask = grid.Rows(rowIndex).Cells("FileNameMask").Value
            If Not grid.Rows(rowIndex).Cells("HeaderNameMasks").Value.ToString = "" Then
                ' The cell holds the masks joined by new lines, as LoadReportDetailsIntoTaskGrid
                ' writes them. Each piece is trimmed after the split, so spacing or line-break
                ' characters left around a piece are removed.
                Dim headerMaskArray() = grid.Rows(rowIndex).Cells("HeaderNameMasks").Value.ToString.Split(vbNewLine)
                For i As Integer = 0 To headerMaskArray.Length - 1
                    headerMaskArray(i) = headerMaskArray(i).Trim
                Next
                report.HeaderNameMasks = headerMaskArray
            Else
                ' An empty mask cell gives an empty array rather than keeping earlier masks.
                ' Array.Resize also yields a zero-length array when report.HeaderNameMasks is Nothing.
                Array.Resize(report.HeaderNameMasks, 0)
            End If
            report.eMailTextBodyContent = grid.Rows(rowIndex).Cells("SMTPServerName").Value
            report.eMailSender = grid.Rows(rowIndex).Cells("EmailSenderAddress").Value
            report.eMailRecipients = grid.Rows(rowIndex).Cells("EmailOutboundAddress").Value
            report.EmailSubjectContent = grid.Rows(rowIndex).Cells("EmailSubject").Value
            report.eMailFileFormat = grid.Rows(rowIndex).Cells("EmailAttachmentFormat").Value
            report.EmailMessageContent = grid.Rows(rowIndex).Cells("EmailBodyText").Value
            report.MetadataSettings = grid.Rows(rowIndex).Cells("Name").Value
            report.MetadataSettings = grid.Rows(rowIndex).Cells("Metadata Settings").Value
            ' The Accounts cell becomes AllUsersSelected. UpdateValuesToReportTable later uses
            ' that value on CurrentReport to override every row's Accounts.
            report.AllUsersSelected = grid.Rows(rowIndex).Cells("Accounts").Value
            ' Only the text "1" gives True. "0", an empty cell or any other value gives False.
            If grid.Rows(rowIndex).Cells("ZipStatus").Value = "1" Then
                report.ZipStatus = True
            Else
                report.ZipStatus = False
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportManager", "SetReportSettingsDetails()- Add grid values to report details", ex.Message)
        End Try
        If includeRows Then
            Try
                Dim gridReportName As String
                Dim reportname As String = ""
                ' When the report came from a file, the ReportName cell holds report.CustomReportName, as
                ' LoadReportDetailsIntoTaskGrid writes it. report.ReportName and the scope level are
                ' then taken from whatever reportname holds after LoadCustomReportSettings
                ' returns.
                If DatabaseManager.ReportLoadedFromFile = False Then
                    report.ReportName = grid.Rows(rowIndex).Cells("ReportName").Value
                    report.ScopeLevel = GetReportScopeLevel(report.ReportName)
                    gridReportName = report.ReportName

                Else
                    report.CustomReportName = grid.Rows(rowIndex).Cells("ReportName").Value
                    DatabaseManager.LoadCustomReportSettings(grid.Rows(rowIndex).Cells("ReportName").Value, reportname, DatabaseManager.SelectedFields, DatabaseManager.Criteria)
                    report.ReportName = reportname
                    report.ScopeLevel = GetReportScopeLevel(reportname)
                    gridReportName = report.CustomReportName
                End If
                ' This makes sure ReportTable has the twelve columns before rows are added by
                ' index below. The call adds nothing if the table already has columns.
                SetReportTableProperties(report.ReportTable)
                ' This scans every grid row, not just rowIndex. Every row whose column 0
                ' equals the report name is gathered into report.ReportTable, so the ReportName column
                ' must stay first in the grid.
                For rowNumber As Integer = 0 To grid.RowCount - 1
                    ' Example: grid rows named A, B, A with rowIndex 0 give a ReportTable with two
                    ' rows, taken from the first and third grid rows.
                    If grid.Rows(rowNumber).Cells(0).Value = gridReportName Then
                        Dim newRow As DataRow
                        newRow = report.ReportTable.NewRow()
                        newRow(0) = grid.Rows(rowNumber).Cells("Scope").Value
                        newRow(1) = grid.Rows(rowNumber).Cells("URL").Value
                        newRow(2) = grid.Rows(rowNumber).Cells("ListTemplate").Value
                        newRow(3) = grid.Rows(rowNumber).Cells("GroupBy").Value
                        newRow(4) = grid.Rows(rowNumber).Cells("CollectDataFor").Value
                        newRow(5) = grid.Rows(rowNumber).Cells("Days").Value
                        newRow(6) = grid.Rows(rowNumber).Cells("Criteria").Value
                        newRow(7) = grid.Rows(rowNumber).Cells("Name").Value
                        newRow(8) = grid.Rows(rowNumber).Cells("Metadata Settings").Value
                        newRow(9) = grid.Rows(rowNumber).Cells("Accounts").Value
                        newRow(10) = grid.Rows(rowNumber).Cells("StartDate").Value
                        newRow(11) = grid.Rows(rowNumber).Cells("EndDate").Value
                        report.ReportTable.Rows.Add(newRow)
                    End If
                Next

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportManager", "SetReportSettingsDetails()- Set reports details into datatable", ex.Message)
            End Try
        End If
        Return report
    End Function
    ''' <summary>
    ''' For each non-empty name in reportNames, copies the values of the given page from
    ''' CurrentReport into the ReportGrid rows whose column 0 equals that name. An empty reportNames
    ''' array runs no loop, and an unknown pageName changes nothing. Each page has its own Try, so a
    ''' failure stops that page's work and is only logged.
    ''' </summary>
    Public Shared Sub UpdateApplyToValues(ByVal pageName As String, reportNames() As String)
        Dim i, j As Integer
        Dim URL As String
        ' arow remembers the last row of the target report that did not match. Because it starts
        ' as a new row that belongs to no grid, it has no cells, so if no such row is seen, the
        ' copy loop further down copies nothing.
        Dim arow As New DataGridViewRow
        Dim match As Boolean = False
        Select Case pageName
            Case "ScopeandURL"
                Try
                    For j = 0 To UBound(reportNames)
                        URL = reportNames(j)
                        If URL.Length > 0 Then
                            For Each dr As DataRow In CurrentReport.ReportTable.Rows
                                ' Each row of CurrentReport.ReportTable starts unmatched, and a
                                ' new hidden row is added only when the whole scan over ReportGrid
                                ' finds no match for it.
                                match = False
                                For Each row As DataGridViewRow In ReportGrid.Rows

                                    ' For the long list of names, a row matches when its URL
                                    ' equals the table row's URL, when its URL is "Not
                                    ' Applicable", or when its scope differs. For any other name,
                                    ' only the URL test counts. A match leaves the scan at once. A
                                    ' non-match records the row in arow and keeps scanning.
                                    If row.Cells(0).Value = URL Then
                                        Select Case URL
                                            Case "List Item Summary", "List Folders Security", "List Item Security", "Version History", "Newly Added Items", "Last Modified Items", _
                                                 "Added Items", "Modified Items", "Deleted Items", "Checked Out Documents (Library only)", _
                                                 "Last Deleted Items", "List Visits", "List Workflow Status", "List Workflow Status - Completed", "List Workflow Status - In Progress", "List Workflow Status - Not Started", "List Workflow Status - Failed", _
                                                 "List Workflow Status - Error Occurred", "List Workflow Status - Canceled", _
                                                 "Audit Visited Items", "Audit Updated Items", "Audit Created Items", _
                                                 "Audit Copied Items", "Audit Renamed Items", "Audit Checked-In Items", _
                                                 "Audit Checked-Out Items", "Audit Deleted Items", "Audit Restored Items", _
                                                 "Audit Profile Changed", "List Templates", "Site Templates", "Audit Page Visits", "Audit Deleted Sites", "Audit Deleted Lists", "Audit Search", "Audit Group Member Changes", _
                                                 "Content Databases", "Data Retrieval Settings", "Self Service Site Management", "Site Collection Features", _
                                                 "Farm Features", "Web Application E-Mail Settings", "Web Application Features", _
                                                 "Web Application General Settings", "Web Application Summary", "Web Application Use Confirmation and Deletion", _
                                                 "Web Application User Permissions", "Web Part Pages Security", "Audit Permission Level Changes", "Audit Permission Changes", "Audit Item Actions", "Audit Settings Changes", "Audit Custom Events", "Managed Paths"

                                                If row.Cells(2).Value = dr(1).ToString Or row.Cells(2).Value = "Not Applicable" Then
                                                    match = True
                                                    Exit For
                                                ElseIf row.Cells(1).Value <> dr(0).ToString Then
                                                    match = True
                                                    Exit For
                                                Else
                                                    match = False
                                                    arow = row
                                                    Continue For
                                                End If
                                            Case Else
                                                If row.Cells(2).Value = dr(1).ToString Or row.Cells(2).Value = "Not Applicable" Then
                                                    match = True
                                                    Exit For
                                                Else
                                                    match = False
                                                    arow = row
                                                End If
                                        End Select
                                    End If
                                Next
                                ' Example: the target report has one row with URL u1, and
                                ' CurrentReport's table has u1 and u2. u1 matches, while u2 gets a
                                ' new hidden row built from the table values plus the other cells
                                ' of the recorded row.
                                If Not match Then
                                    ReportGrid.Rows.Add()

                                    ReportGrid.Item("Scope", ReportGrid.RowCount - 1).Value = dr(0).ToString
                                    ReportGrid.Item("URL", ReportGrid.RowCount - 1).Value = dr(1).ToString
                                    ReportGrid.Item("ListTemplate", ReportGrid.RowCount - 1).Value = dr(2).ToString
                                    ReportGrid.Item("GroupBY", ReportGrid.RowCount - 1).Value = dr(3).ToString
                                    ReportGrid.Item("CollectDataFor", ReportGrid.RowCount - 1).Value = dr(4).ToString
                                    ReportGrid.Item("Days", ReportGrid.RowCount - 1).Value = dr(5).ToString
                                    ReportGrid.Item("Criteria", ReportGrid.RowCount - 1).Value = dr(6).ToString
                                    ReportGrid.Item("Name", ReportGrid.RowCount - 1).Value = dr(7).ToString
                                    ReportGrid.Item("Metadata Settings", ReportGrid.RowCount - 1).Value = dr(8).ToString
                                    ReportGrid.Item("Accounts", ReportGrid.RowCount - 1).Value = dr(9).ToString
                                    ReportGrid.Item("StartDate", ReportGrid.RowCount - 1).Value = dr(10).ToString

                                    ReportGrid.Item("EndDate", ReportGrid.RowCount - 1).Value = dr(11).ToString

                                    ' Cells at indexes 1 to 6 keep the table values. Every other
                                    ' cell, including the report name at index 0, is copied from
                                    ' arow. Any of the named columns set above that sits at index
                                    ' 7 or higher therefore ends up with arow's value instead.
                                    For i = 0 To arow.Cells.Count - 1
                                        If Not i = 1 And Not i = 2 And Not i = 3 And Not i = 4 And Not i = 5 And Not i = 6 Then
                                            ReportGrid.Item(i, ReportGrid.RowCount - 1).Value = arow.Cells(i).Value
                                        End If
                                    Next
                                    ' Added rows are hidden, so they hold the extra scope and URL
                                    ' entries without showing as separate tasks in the grid.
                                    ReportGrid.Rows(ReportGrid.RowCount - 1).Visible = False
                                End If
                            Next
                        End If
                    Next
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportManager", "UpdateApplytoValues()- ScopeandURL", ex.Message)
                End Try
            ' Only target rows whose scope and URL both equal those of a CurrentReport table row
            ' receive that table row's Criteria, Days and GroupBY. Rows with other URLs are left
            ' untouched.
            Case "CriteriaPage"
                Try
                    For j = 0 To UBound(reportNames)
                        URL = reportNames(j)
                        If (URL.Length > 0) Then
                            ' The Criteria column is looked up by name once per report name, and
                            ' its index is then used for each row.
                            Dim criteriaIndex As Integer = ReportGrid.Columns("Criteria").Index
                            For Each dr As DataRow In CurrentReport.ReportTable.Rows
                                For Each row As DataGridViewRow In ReportGrid.Rows
                                    If row.Cells(0).Value = URL Then
                                        If row.Cells(1).Value = dr(0).ToString And row.Cells(2).Value = dr(1).ToString Then 'If scope and container for list/library matches date and groupby are applied
                                            row.Cells(criteriaIndex).Value = dr(6).ToString
                                            row.Cells("Days").Value = dr(5).ToString
                                            row.Cells("GroupBY").Value = dr(3).ToString
                                        End If

                                    End If
                                    row = Nothing
                                Next
                                dr = Nothing
                            Next

                        End If
                    Next
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportManager", "UpdateApplytoValues()- Criteria", ex.Message)
                End Try

            ' The assignments repeat once for each row of CurrentReport.ReportTable and write the same
            ' values each time. If CurrentReport.ReportTable has no rows, nothing is copied to the
            ' target reports. The same holds for FileSettings.
            Case "DeliveryOptions"
                Try
                    For j = 0 To UBound(reportNames)
                        URL = reportNames(j)
                        If (URL.Length > 0) Then
                            For Each dr As DataRow In CurrentReport.ReportTable.Rows
                                For Each row As DataGridViewRow In ReportGrid.Rows
                                    If row.Cells(0).Value = URL Then
                                        ReportGrid.Item("ExportPath", row.Index).Value = CurrentReport.exportPath
                                        ReportGrid.Item("ExportFormat", row.Index).Value = CurrentReport.exportFileFormat
                                        ReportGrid.Item("PublishPath", row.Index).Value = CurrentReport.publishPath
                                        ReportGrid.Item("PublishFormat", row.Index).Value = CurrentReport.publishFileFormat
                                        ReportGrid.Item("PublishOption", row.Index).Value = CurrentReport.overWriteFilePath
                                        ReportGrid.Item("EmailOutboundAddress", row.Index).Value = CurrentReport.eMailRecipients
                                        ReportGrid.Item("EmailAttachmentFormat", row.Index).Value = CurrentReport.eMailFileFormat
                                        ReportGrid.Item("EmailSenderAddress", row.Index).Value = CurrentReport.eMailSender
                                        ReportGrid.Item("SMTPServerName", row.Index).Value = CurrentReport.eMailTextBodyContent
                                        ReportGrid.Item("EmailSubject", row.Index).Value = CurrentReport.EmailSubjectContent
                                        ReportGrid.Item("EmailBodyText", row.Index).Value = CurrentReport.EmailMessageContent
                                        ' ZipStatus receives CurrentReport.ZipStatus as it is, not
                                        ' the "1" or "0" text written by
                                        ' LoadReportDetailsIntoTaskGrid.
                                        ReportGrid.Item("ZipStatus", row.Index).Value = CurrentReport.ZipStatus
                                        ReportGrid.Item("Deliver report on no record", row.Index).Value = CurrentReport.isDeliverExport
                                    End If
                                Next

                            Next
                        End If
                    Next
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportManager", "UpdateApplytoValues()- DeliveryOptions", ex.Message)
                End Try
            Case "FileSettings"
                Try
                    For j = 0 To UBound(reportNames)
                        URL = reportNames(j)
                        If (URL.Length > 0) Then
                            For Each dr As DataRow In CurrentReport.ReportTable.Rows
                                For Each row As DataGridViewRow In ReportGrid.Rows
                                    If row.Cells(0).Value = URL Then
                                        ' Every row of the target report gets the same file
                                        ' settings, whatever its scope or URL.
                                        ReportGrid.Item("FileSettings", row.Index).Value = CurrentReport.FileSettings
                                        ReportGrid.Item("FileNameMask", row.Index).Value = CurrentReport.FileNameMask
                                        Dim headerMasks As String = ""
                                        ' CurrentReport.HeaderNameMasks is trimmed in place and joined
                                        ' with new lines, matching the format
                                        ' BuildReportSettings splits.
                                        For i = 0 To CurrentReport.HeaderNameMasks.Length - 1
                                            CurrentReport.HeaderNameMasks(i) = CurrentReport.HeaderNameMasks(i).Trim
                                            headerMasks = IIf(headerMasks = "", CurrentReport.HeaderNameMasks(i), headerMasks & vbNewLine & CurrentReport.HeaderNameMasks(i))
                                        Next
                                        ReportGrid.Item("HeaderNameMasks", row.Index).Value = headerMasks
                                    End If
                                Next
                            Next
                        End If
                    Next
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportManager", "UpdateApplytoValues()- FileSettings", ex.Message)
                End Try
        End Select
    End Sub
    ''' <summary>
    ''' Makes targetGrid mirror sourceGrid's size, column names and cell values, cell by cell. The
    ''' sizes are set before the Try, so an exception from them reaches the caller instead of the
    ''' log. Column names are copied inside the row loop, so a source grid with no rows leaves the
    ''' target's column names unchanged.
    ''' </summary>
    Public Shared Sub CopyGridValues2(ByVal sourceGrid As DataGridView, ByVal targetGrid As DataGridView)
        targetGrid.ColumnCount = sourceGrid.ColumnCount
        targetGrid.RowCount = sourceGrid.RowCount
        Try
            For rowIndex As Integer = 0 To sourceGrid.RowCount - 1
                For columnIndex As Integer = 0 To sourceGrid.ColumnCount - 1
                    targetGrid.Columns(columnIndex).Name = sourceGrid.Columns(columnIndex).Name
                    targetGrid.Item(columnIndex, rowIndex).Value = sourceGrid.Item(columnIndex, rowIndex).Value
                Next
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportManager", "CopyGridValues()", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Ensures the settings folder exists, then saves task properties, report settings and export
    ''' settings in that order. Each save runs only if the previous one returned True, and the
    ''' result is True only when all three do. For example, a False from SaveTaskReportSettings
    ''' skips the export save and gives False. An exception is logged and also gives False.
    ''' </summary>
    Public Shared Function WriteTaskDetailsToDatabase(ByVal taskIndex As Integer) As Boolean

        Dim result As Boolean = True
        Try

            Call DatabaseManager.EnsureSettingsFolder()
            If DatabaseManager.SaveTaskProperties(TaskWriteSucceeded, taskIndex, False, False) Then
                If DatabaseManager.SaveTaskReportSettings(TaskWriteSucceeded) Then
                    If Not DatabaseManager.SaveTaskReportExportSettings(TaskWriteSucceeded) Then
                        result = False
                    End If
                Else
                    result = False
                End If
            Else
                result = False
            End If
            Return result
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportManager", "WriteTaskDetailsIntoDBs()", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Groups the printer page choices that CurrentPageSetup holds. The constructor sets all six
    ''' fields from its arguments.
    ''' </summary>
    Public Structure PageSetupSettings
        Dim Margins As System.Drawing.Printing.Margins
        Dim PaperSize As System.Drawing.Printing.PaperSize
        Dim PrintRange As System.Drawing.Printing.PrintRange
        Dim PaperSource As System.Drawing.Printing.PaperSource
        Dim IsLandscape As Boolean
        Dim PrinterName As String
        Public Sub New(ByVal pageMargins As System.Drawing.Printing.Margins, ByVal pageSize As System.Drawing.Printing.PaperSize, ByVal range As System.Drawing.Printing.PrintRange, ByVal source As System.Drawing.Printing.PaperSource, ByVal landscape As Boolean, ByVal printer As String)
            Me.Margins = pageMargins
            Me.PaperSize = pageSize
            Me.PrintRange = (range)
            Me.PaperSource = source
            Me.IsLandscape = landscape
            Me.PrinterName = printer
        End Sub
    End Structure


    ''' <summary>
    ''' Declares the Win32 LockWindowUpdate function from user32. Passing a window handle stops that
    ''' window from redrawing until the function is called again with IntPtr.Zero.
    ''' </summary>
    Public Declare Function LockWindowUpdate Lib "user32" (ByVal hwndLock As IntPtr) As Integer

End Class
