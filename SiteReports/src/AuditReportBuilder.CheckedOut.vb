' Builds a report of checked-out SharePoint files and also names the active IIS log format for a
' logging object. CollectCheckedOutInformation and RunCheckedOutReport branch on _scopeMode. At 3
' they scan only _list, starting from its root folder; otherwise they pass every list of _web to
' EnumerateLists2. CollectFolderDocuments walks folders depth-first and writes one row per
' checked-out file through _reportAdapter. Every procedure logs errors through ErrorLog. Most then
' resume at the next statement.
Imports System.Web
Imports System.XML
Imports System.IO
Imports System.Web.HttpServerUtility
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Utilities
Imports Pelvera.Office.Application.Reporting
Imports Pelvera.Office.Application.Logging

Partial Public Class AuditReportBuilder

    ''' <summary>
    ''' Reads the LogModuleId of each of the four IIS logging modules and compares
    ''' TargetListLogObject.LogPluginClsid against them in turn, returning the first matching
    ''' module's name or an empty string when none match.
    ''' </summary>
    Private Function GetActiveLogFileFormat(ByVal TargetListLogObject As Object) As String
        On Error GoTo Err_Handler
        Dim LocalHost As String = "LocalHost"
        Dim NCSACommonLogFileFormat As String = "NCSA Common Log File Format"
        Dim MicrosoftIISLogFileFormat As String = "Microsoft IIS Log File Format"
        Dim W3CExtendedLogFileFormat As String = "W3C Extended Log File Format"
        Dim ODBCLogging As String = "ODBC Logging"
        Dim LogObject As Object = GetObject("IIS://" & LocalHost & "/Logging/" & NCSACommonLogFileFormat)
        Dim NCSA As Object = LogObject.LogModuleId
        LogObject = GetObject("IIS://" & LocalHost & "/Logging/" & MicrosoftIISLogFileFormat)
        Dim MicrosoftIIS As Object = LogObject.LogModuleId
        LogObject = GetObject("IIS://" & LocalHost & "/Logging/" & W3CExtendedLogFileFormat)
        Dim W3CExtended As Object = LogObject.LogModuleId
        LogObject = GetObject("IIS://" & LocalHost & "/Logging/" & ODBCLogging)
        Dim ODBC As Object = LogObject.LogModuleId
        Dim CurrentActiveFormat As Object = TargetListLogObject.LogPluginClsid

        ' The comparisons are late-bound on Object values, so the order of the branches decides
        ' which name wins if two module ids were equal.
        If CurrentActiveFormat = NCSA Then
            GetActiveLogFileFormat = NCSACommonLogFileFormat
        ElseIf CurrentActiveFormat = MicrosoftIIS Then
            GetActiveLogFileFormat = MicrosoftIISLogFileFormat
        ElseIf CurrentActiveFormat = W3CExtended Then
            GetActiveLogFileFormat = W3CExtendedLogFileFormat
        ElseIf CurrentActiveFormat = ODBC Then
            GetActiveLogFileFormat = ODBCLogging
        Else
            GetActiveLogFileFormat = ""
        End If

        NCSA = Nothing
        MicrosoftIIS = Nothing
        W3CExtended = Nothing
        ODBC = Nothing
        CurrentActiveFormat = Nothing
        TargetListLogObject = Nothing
        Exit Function
' The handler logs the error and returns an empty string. A failing lookup therefore stops
' the remaining comparisons.
Err_Handler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetActiveLogFileFormat()", Err().Number & vbTab & Err().Description)
        GetActiveLogFileFormat = ""
    End Function

    Private Sub CollectCheckedOutInformation()
        On Error GoTo Err_Handler
        Me.WriteToLogFile("Working on '" & _siteUrl & "'", 0)
        ' Scope mode 3 means a single list; any other value scans all lists of the site.
        If _scopeMode = 3 Then
            CollectListDocuments(_web, _list)
        Else
            EnumerateLists2(_web, _web.Lists, Nothing, Nothing)
        End If

        Exit Sub
Err_Handler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListCheckedOutDocumentsInformation()", Err().Number & vbTab & Err().Description & vbTab & _web.Url)
        ' Resume Next continues at the statement after the one that failed, so a failing log write
        ' does not stop the scan.
        Resume Next
    End Sub

    Private Sub CollectListDocuments(ByVal TargetWeb As Microsoft.SharePoint.SPWeb, ByVal TargetList As Microsoft.SharePoint.SPList)
        On Error GoTo Err_Handler

        ' Set on the web's list collection before the list's RootFolder is read.
        TargetWeb.Lists.IncludeRootFolder = True
        CollectFolderDocuments(TargetWeb, TargetList.RootFolder)

        Exit Sub
Err_Handler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "CollectCheckedOutDocumentsReport()", Err().Number & vbTab & Err().Description & vbTab & TargetWeb.Url)
        Resume Next
    End Sub


    Private Sub CollectFolderDocuments(ByVal TargetWeb As Microsoft.SharePoint.SPWeb, ByVal TargetFolder As Microsoft.SharePoint.SPFolder)
        On Error GoTo Err_Handler
        ' Local to each call, so the progress message is written once for the first checked-out
        ' file of every folder, including each subfolder.
        Dim exporElemntFlag As Boolean = False
        Dim dRow As DataRow
        Dim TargetFile As Microsoft.SharePoint.SPFile
        For Each TargetFile In TargetFolder.Files
            ' Exit For leaves only this folder's file loop; the subfolder loop below still runs,
            ' and each nested call checks the abort flag again.
            If CheckISThreadAbortExecuted() Then
                Exit For
            End If
            If TargetFile.CheckOutType <> Microsoft.SharePoint.SPFile.SPCheckOutType.None Then
                dRow = _reportTable.NewRow()
                dRow("Web URL") = TargetWeb.Url
                dRow("Web Title") = TargetWeb.Title
                dRow("Item URL") = TargetFile.Url
                dRow("Created By") = TargetFile.Author.LoginName
                ' File times are converted from UTC to the web's regional time zone.
                dRow("Created Date") = TargetWeb.RegionalSettings.TimeZone.UTCToLocalTime(TargetFile.TimeCreated)
                ' Bytes become megabytes with three decimals, for example 2621440 bytes gives
                ' "2.500". Because the format starts with #, 524288 bytes gives ".500" with no
                ' leading zero.
                dRow("Size (in MB)") = Format((TargetFile.TotalLength / 1048576), "#.000")
                dRow("Checked Out By") = TargetFile.CheckedOutByUser.LoginName
                dRow("Checked Out Date") = TargetWeb.RegionalSettings.TimeZone.UTCToLocalTime(TargetFile.CheckedOutDate)
                dRow("Check Out Status") = TargetFile.CheckOutType.ToString()
                _reportTable.Rows.Add(dRow)
                If Not dRow Is Nothing Then dRow = Nothing
                ' Each row is written on its own and the table is then emptied, so the table never
                ' holds more than one row between updates.
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
                If exporElemntFlag = False Then
                    Me.WriteToLogFile("Retrieving " + _reportLabel + " information for '" + TargetFile.Url + "' in '" + TargetWeb.Title + "'", 0)
                    exporElemntFlag = True
                End If
            End If
        Next
        Dim innerFolder As Microsoft.SharePoint.SPFolder
        ' Subfolders are handled only after all files of the current folder.
        For Each innerFolder In TargetFolder.SubFolders
            CollectFolderDocuments(TargetWeb, innerFolder)
        Next

        Exit Sub
Err_Handler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListCheckedOutDocumentsInfoIntoDB()", Err().Number & vbTab & Err().Description & vbTab & TargetWeb.Url)
        ' Resume Next continues with the next statement, so a field that fails to read is left
        ' unset on the row and the walk goes on.
        Resume Next
    End Sub

    ''' <summary>
    ''' Takes the same branch as CollectCheckedOutInformation, but in single-list mode it passes the
    ''' root folder to WriteFolderVersions instead of CollectFolderDocuments.
    ''' </summary>
    Private Sub RunCheckedOutReport()
        ' Errors here are logged and then skipped.
        On Error GoTo Err_Handler
        Me.WriteToLogFile("Working on '" & _siteUrl & "'", 0)
        If _scopeMode = 3 Then
            _web.Lists.IncludeRootFolder = True
            Dim folder As SPFolder = _list.RootFolder
            WriteFolderVersions(_web, _list, folder)
        Else
            Dim tmp As Microsoft.SharePoint.SPListCollection
            tmp = _web.Lists
            EnumerateLists2(_web, tmp, Nothing, Nothing)
            tmp = Nothing
        End If

        Exit Sub
Err_Handler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "RunCheckedOutReport()", Err().Number & vbTab & Err().Description)
        Resume Next
    End Sub
End Class
