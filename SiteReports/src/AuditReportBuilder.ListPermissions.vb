' Builds a database report row describing one SharePoint list. RunReport2 either summarizes a
' single folder when _scopeMode is 3, or passes the web's whole list collection to
' EnumerateLists2. WriteListSummary resolves the folder to inspect, gathers folder, item and size
' totals, fills one row of _reportTable, and pushes it through _reportAdapter. The shared fields
' _scopeMode, _currentItemName, _web, _list and _siteUrl must be set before RunReport2 runs.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Pelvera.Office.Application.Logging
Partial Public Class AuditReportBuilder
    Implements IPermissionReporter

#Region "Class level Variables"
    Private _currentItemName As String
    Private _daysRangeLocked As Boolean

#End Region

#Region "List report functions"

#Region "Getting effective permissions of users/groups on lists and folders"
    Private Sub RunReport2()
        ' Any failing step is skipped and execution continues with the next statement.
        On Error Resume Next
        UpdateStatus("Working on '" & _siteUrl & "'", 0)
        ' Scope mode 3 reports only on _list; every other mode walks all lists of the web.
        If _scopeMode = 3 Then
            'Processing folder level item report
            WriteListSummary(_web, _list)
        Else
            Dim lists As SPListCollection = _web.Lists
            EnumerateLists2(_web, lists, Nothing, Nothing)
        End If
    End Sub

    Private Sub WriteListSummary(ByVal web As SPWeb, ByVal list As SPList)
        Dim folderCount As Long
        On Error GoTo myError
        Dim listFolder As SPFolder
        Dim itemCount As Long
        Dim isLogged As Boolean
        Dim listTitle As String
        Dim siteUrl As String = _siteUrl
        listTitle = list.Title
        'Checking the report level
        'If it is folder level then getting the specified folder object
        'Otherwise getting the root folder object of the list
        If _scopeMode = 3 Then
            ' In folder mode, _currentItemName must already hold the folder path relative to the
            ' web.
            listFolder = web.GetFolder(_currentItemName)
        Else
            ' Libraries are addressed by internal name at the web root, while other lists sit
            ' under "lists/".
            If IsLibrary2(list) Then
                listFolder = web.GetFolder(GetListInternalName2(list))
            Else
                listFolder = web.GetFolder("lists/" & GetListInternalName2(list))
            End If
        End If
        CountFolders(listFolder, folderCount)
        itemCount = Nothing
        Dim listSize As Double = Nothing
        'Getting Item count and Item size for all contents in the folder.
        AccumulateFolderSize(listFolder, itemCount, listSize)
        isLogged = False
        'At the time of 'Deleting'  row by row from datatable will give error 
        'Hence we are adding the datatable values to dbtable and clearing data table
        Dim summaryRow As DataRow
        summaryRow = _reportTable.NewRow
        summaryRow("Web URL") = web.Url
        summaryRow("Web Title") = web.Title
        summaryRow("Base Template") = list.BaseTemplate.ToString
        summaryRow("List Name") = listTitle
        summaryRow("Number of Columns") = hTIGH(list)
        summaryRow("Number of Users") = CountUserPermissions(list)
        If IsLibrary2(list) Then
            ' One is subtracted from the folder count, so a count of 4 is stored as 3, and a count
            ' of 0 or 1 is stored as 0.
            summaryRow("Number of Folders") = IIf(folderCount > 1, folderCount - 1, 0)
            ' listSize is divided by 1024 and rounded to two decimals through Format, so 2560 is
            ' stored as 2.5.
            summaryRow("List Size (in MB)") = CDbl(Format(listSize / 1024, "#.00"))
        End If
        summaryRow("Number of Items") = list.Items.Count
        summaryRow("Author") = list.Author.Name
        ' The list's UTC timestamps are converted into the parent web's regional time zone.
        summaryRow("Created Date") = list.ParentWeb.RegionalSettings.TimeZone.UTCToLocalTime(list.Created)
        summaryRow("Last Modified Date") = list.ParentWeb.RegionalSettings.TimeZone.UTCToLocalTime(list.LastItemModifiedDate)
        summaryRow("Last Item Deleted Date") = list.ParentWeb.RegionalSettings.TimeZone.UTCToLocalTime(list.LastItemDeletedDate)
        _reportTable.Rows.Add(summaryRow)
        ' The row is saved right away and the table is cleared, so the table holds at most one row
        ' per call.
        _reportAdapter.Update(_reportTable)
        _reportTable.Rows.Clear()
        If Not summaryRow Is Nothing Then
            summaryRow = Nothing
        End If
        If isLogged = False Then
            UpdateStatus("Retrieving " & _reportLabel & " information for '" & web.Title & "'", 0)
            isLogged = True
        End If
        Exit Sub
myError:
        'Logging
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListSummaryReportInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        ' After logging, execution resumes at the statement after the failing one, so the rest of
        ' the row is still filled and saved.
        Resume Next
    End Sub
#End Region
#End Region
End Class
