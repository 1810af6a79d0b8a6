' Builds a per-web summary report and a usage report for SharePoint webs. CollectSiteSummary picks
' webs by _reportScope (1 walks every site collection of the web application at _targetUrl, other
' values open only the site at _targetUrl) and passes each web to WriteSiteSummaryRow.
' WriteSiteSummaryRow fills one row of _reportTable, saves it through _reportAdapter, and recurses
' into subwebs for scopes 1 and 2. SaveUsageReport sends each web it chooses to
' WriteSiteUsageInfo, or calls SaveSiteUsage when the IIS-log flag is off. The size helpers walk
' folder trees and sum file lengths, with _totalWebBytes as the shared byte total, while loops
' poll IsCurrentItemSkipped to stop early.
Imports Pelvera.Office.Application.Logging

Partial Public Class SiteReportGenerator
    Implements IPermissionReporter

    ''' <summary>
    ''' Set to 0 before the scope 1 walk over site collections.
    ''' </summary>
    Private _processedCount As Integer
    ''' <summary>
    ''' Only appears in error log text in this part of the class, so its value at logging time
    ''' decides which URL the log shows.
    ''' </summary>
    Private _currentUrl As String
    ''' <summary>
    ''' Running byte total filled by EnumerateFolders through GetWebSizeFromRootFolder; GetWebSize2
    ''' zeroes it first, so any caller that does not reset it adds to the previous web's bytes.
    ''' </summary>
    Private _totalWebBytes As Double

    ''' <summary>
    ''' Chooses where usage data comes from: with the IIS-log flag on, scope 1 reads URLs from the
    ''' task's database tables, scope 2 uses the shared URL list, and scope 3 uses only the passed
    ''' web; otherwise SaveSiteUsage handles the passed web.
    ''' </summary>
    Private Sub SaveUsageReport(ByVal web As Microsoft.SharePoint.SPWeb)
        Try
            WriteWorkingString("Working on '" & _targetUrl & "'", 0)
            If Pelvera.PELMEDOR.Common.IISLogBasedUsageReport Then

                ' Scope values outside 1 to 3 with the flag on write nothing.
                If _reportScope = 1 Then

                    Try

                        Dim iRowValufe As Integer
                        Dim strFullUrl As String = String.Empty
                        ' The connection stays open for both commands and the reader, and the
                        ' Using block closes it even when the reader loop exits early.
                        Using sqlConn As SqlClient.SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.AppDatabaseName, False, "", "")

                            ' Both table names end in TaskTableName, so each task reads its own
                            ' tables. A count of 0 skips the URL table completely.
                            Using sqlCmd As New SqlClient.SqlCommand("select count([URL]) from UsageSiteHitsTable" & Pelvera.PELMEDOR.Common.TaskTableName & "", sqlConn)
                                iRowValufe = CInt(sqlCmd.ExecuteScalar())
                            End Using

                            If iRowValufe > 0 Then
                                ' Rows come highest ID first, and column 2 (AbsoluteUrl) is the
                                ' only column the loop reads.
                                Using sCmd2 As New SqlClient.SqlCommand("select distinct URL,id, AbsoluteUrl from [ListOfURL" & Pelvera.PELMEDOR.Common.TaskTableName & "]  order by ID desc", sqlConn)
                                    Using sdr As SqlClient.SqlDataReader = sCmd2.ExecuteReader()
                                        While sdr.Read
                                            strFullUrl = String.Empty
                                            Try
                                                ' A skip request ends the whole scan, not just the
                                                ' current row.
                                                If IsCurrentItemSkipped() Then
                                                    Exit While
                                                End If

                                                strFullUrl = sdr.GetString(2)
                                                ' OpenWeb with no arguments returns the web that the
                                                ' URL points to, so each row is reported as its own
                                                ' web, not as the site collection root.
                                                Using oSite As New Microsoft.SharePoint.SPSite(strFullUrl)
                                                    Using oWeb As Microsoft.SharePoint.SPWeb = oSite.OpenWeb()
                                                        WriteSiteUsageInfo(oWeb)
                                                    End Using
                                                End Using

                                            Catch ex As Exception
                                                ' A failure on one URL is logged with that URL and
                                                ' the loop moves to the next row. strFullUrl is
                                                ' cleared at the top of each pass, so a failure
                                                ' before the read logs an empty URL, not the
                                                ' previous one.
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteUsageInfoIntoDB", "Processing usage page hits for every web", strFullUrl, ex.Message)
                                            End Try
                                        End While
                                    End Using
                                End Using
                            End If
                        End Using
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteUsageInfoIntoDB", "Scope 1", ex.Message)
                    End Try
                ElseIf _reportScope = 2 Then
                    Try
                        ' Reverse is called on the shared list before the walk, and For Each then
                        ' goes over that same list object.
                        Pelvera.PELMEDOR.Common.ListOfUrlToCalculateData.Reverse()
                        For Each strWebUrl As String In Pelvera.PELMEDOR.Common.ListOfUrlToCalculateData
                            Try
                                If IsCurrentItemSkipped() Then
                                    Exit For
                                End If

                                ' Each URL gets its own SPSite and SPWeb inside the inner Try, so
                                ' one bad URL is logged and the loop goes on.
                                Using oSite As New Microsoft.SharePoint.SPSite(strWebUrl)
                                    Using objSPWeb As Microsoft.SharePoint.SPWeb = oSite.OpenWeb()
                                        WriteSiteUsageInfo(objSPWeb)
                                    End Using
                                End Using

                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteUsageInfoIntoDB", "Scope 2 loop", strWebUrl, ex.Message)
                            End Try

                        Next
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteUsageInfoIntoDB", "Scope 2", ex.Message)
                    End Try
                ElseIf _reportScope = 3 Then
                    ' Scope 3 reports only the web the caller passed in, with no enumeration.
                    WriteSiteUsageInfo(web)
                End If
            Else
                SaveSiteUsage(web)
            End If
        Catch ex As Exception
            ' Logs with web.Url, so this handler expects a non-null web.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteUsageInfoIntoDB()", ex.Message, web.Url)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point for the summary report. With On Error GoTo plus Resume Next in the handler, any
    ''' failing statement is logged and execution goes on at the next statement.
    ''' </summary>
    Private Sub CollectSiteSummary()
        On Error GoTo ErrorHandler
        WriteWorkingString("Retrieving details for '" & _targetUrl & "'", 0)
        Dim objSPWeb As Microsoft.SharePoint.SPWeb = Nothing
        If _reportScope = 1 Then
            ' Lookup resolves the web application that serves _targetUrl; when it returns Nothing,
            ' scope 1 writes no rows.
            Dim objSPWebApplication As Microsoft.SharePoint.Administration.SPWebApplication = Microsoft.SharePoint.Administration.SPWebApplication.Lookup(New Uri(_targetUrl))
            If objSPWebApplication IsNot Nothing Then
                Dim oSiteCollection As Microsoft.SharePoint.Administration.SPSiteCollection = objSPWebApplication.Sites
                _processedCount = 0
                For Each oSPSite As Microsoft.SharePoint.SPSite In oSiteCollection
                    Dim oWebCollection As Microsoft.SharePoint.SPWebCollection = oSPSite.AllWebs
                    ' Reuses the outer objSPWeb variable so the error handler can log the URL of
                    ' the web being processed.
                    For Each objSPWeb In oWebCollection
                        ' On a skip request the current web and site collection are disposed
                        ' before returning, because the normal disposal further down is bypassed.
                        If IsCurrentItemSkipped() Then
                            objSPWeb.Dispose()
                            oSPSite.Dispose()
                            Exit Sub
                        End If
                        ' The permission check runs for every web, even though only root webs get
                        ' a row here.
                        CheckSitePermissions(objSPWeb)
                        WriteWorkingString("Retrieving " & _reportName & " information for '" & IIf(Not objSPWeb.Title.ToString = "", objSPWeb.Title, objSPWeb.Url) & "'", 0)
                        ' The root web's row walks the subsites, so the other webs are not written here.
                        If objSPWeb.IsRootWeb Then WriteSiteSummaryRow(objSPWeb)
                        If objSPWeb IsNot Nothing Then
                            objSPWeb.Close()
                            objSPWeb.Dispose()
                            objSPWeb = Nothing
                        End If
                    Next
                    oWebCollection = Nothing
                    ' Each SPSite from the Sites enumeration is disposed once its webs are done.
                    oSPSite.Dispose()
                Next
                objSPWebApplication = Nothing
            End If
        Else
            ' Any scope other than 1 treats _targetUrl as one web and writes its row.
            ' WriteSiteSummaryRow then recurses into subwebs only for scope 2.
            Dim objSPSite As Microsoft.SharePoint.SPSite = New Microsoft.SharePoint.SPSite(_targetUrl)
            objSPWeb = objSPSite.OpenWeb()
            CheckSitePermissions(objSPWeb)
            WriteWorkingString("Retrieving " & _reportName & " information for '" & IIf(Not objSPWeb.Title.ToString = "", objSPWeb.Title, objSPWeb.Url) & "'", 0)
            WriteSiteSummaryRow(objSPWeb)
            If objSPWeb IsNot Nothing Then
                objSPWeb.Close()
                objSPWeb.Dispose()
                objSPWeb = Nothing
            End If
            If objSPSite IsNot Nothing Then
                objSPSite.Dispose()
            End If
        End If
        Exit Sub
ErrorHandler:
        Dim strErrorUrl As String = _targetUrl
        ' Logs the failing web's URL if a web is open, otherwise the target URL.
        If objSPWeb IsNot Nothing Then strErrorUrl = objSPWeb.Url
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteSummaryInformation()", Err.Number & vbTab & Err.Description & vbTab & strErrorUrl)
        ' Resume Next continues after the failing statement, so one bad web or property does not
        ' end the whole collection walk.
        Resume Next
    End Sub

    ''' <summary>
    ''' Writes one report row for a web that passes IsValidUrl, saves it at once, then for scopes 1
    ''' and 2 calls itself on each subweb the current user can see, so the whole tree below the
    ''' starting web is written depth first.
    ''' </summary>
    Private Sub WriteSiteSummaryRow(ByVal web As Microsoft.SharePoint.SPWeb)
        On Error GoTo ErrorHandler
        If web IsNot Nothing Then
            ' _includeHidden is passed to the URL check, so it decides whether hidden webs get a
            ' row and whether their subtrees are walked.
            If CommonFunctions2.IsValidUrl(web.Url, _includeHidden, False, Nothing) Then
                Dim objSPWeb As Microsoft.SharePoint.SPWeb = web
                Dim objSPFields As Microsoft.SharePoint.SPFieldCollection = objSPWeb.Fields

                'Counting only different from '_hidden'
                Dim nSiteColumnCount As Integer = 0
                ' Site columns are counted only when their group is not "_hidden" (any case) and
                ' IsProperField2 accepts them.
                For Each field As Microsoft.SharePoint.SPField In objSPFields
                    If field.Group.ToLower <> "_hidden" Then
                        If CommonFunctions2.IsProperField2(field) Then
                            nSiteColumnCount += 1
                        End If
                    End If
                Next

                Dim lSubWebsCount As Long
                ' CountSubWebs also counts the starting web, so 1 is taken off. For example, a web
                ' with two children that each have one child gives 5, and 4 is stored.
                CountSubWebs(objSPWeb, lSubWebsCount)
                Dim bIsProgressBarUpdateNeeded As Boolean = False
                If lSubWebsCount > 0 Then
                    lSubWebsCount = lSubWebsCount - 1
                End If
                Dim drSite As System.Data.DataRow = Nothing
                drSite = _reportTable.NewRow()
                drSite.Item("Web URL") = objSPWeb.Url
                drSite.Item("Web Title") = objSPWeb.Title
                drSite.Item("Author") = objSPWeb.Author.LoginName
                drSite.Item("Created Date") = objSPWeb.Created
                drSite.Item("Last Item Modified Date") = objSPWeb.LastItemModifiedDate
                If Not String.IsNullOrEmpty(objSPWeb.Url) Then
                    Dim dWebSize As Double
                    Dim nSiteCollectionSize As Decimal = 0
                    ' CalculateWebSize is called twice: with False for the "Web Size" column and
                    ' with True for the "Cumulative Size" column.
                    nSiteCollectionSize = CalculateWebSize(objSPWeb, False)
                    If nSiteCollectionSize > 0 Then
                        Dim tmp As Decimal = nSiteCollectionSize
                        ' Decimal.Round uses banker's rounding to two places, so 12.345 becomes
                        ' 12.34 and 12.355 becomes 12.36.
                        If tmp > 0 Then tmp = Decimal.Round(tmp, 2)
                        dWebSize = Convert.ToDouble(tmp)

                    End If
                    drSite.Item("Web Size (in MB)") = dWebSize

                    nSiteCollectionSize = 0
                    nSiteCollectionSize = CalculateWebSize(objSPWeb, True)
                    If nSiteCollectionSize > 0 Then
                        Dim tmp As Decimal = nSiteCollectionSize
                        If tmp > 0 Then tmp = Decimal.Round(tmp, 2)
                        dWebSize = Convert.ToDouble(tmp)
                    End If
                    drSite.Item("Cumulative Size (in MB)") = dWebSize
                    nSiteCollectionSize = 0
                End If
                drSite.Item("Number of sub-webs") = lSubWebsCount
                drSite.Item("Number of Users") = objSPWeb.Users.Count
                drSite.Item("Number of Groups") = objSPWeb.Groups.Count
                drSite.Item("Number of Lists") = objSPWeb.Lists.Count
                drSite.Item("Number of Alerts") = objSPWeb.Alerts.Count
                drSite.Item("Number of Content Types") = CountContentTypes(objSPWeb)
                drSite.Item("Number of Site Columns") = nSiteColumnCount
                ' The row is added, written through the adapter, and the table is cleared, so
                ' _reportTable holds at most one row at a time and each web is saved before its
                ' subwebs are visited.
                _reportTable.Rows.Add(drSite)
                _reportAdapter.Update(_reportTable)
                _reportTable.Rows.Clear()
                If drSite IsNot Nothing Then
                    drSite = Nothing
                End If
                ' The flag is still False here, so the status line is written for every row.
                If Not bIsProgressBarUpdateNeeded Then
                    WriteWorkingString("Retrieving " & _reportName & " information for '" & IIf(Not objSPWeb.Title.ToString = "", objSPWeb.Title, objSPWeb.Url) & "'", 0)
                    bIsProgressBarUpdateNeeded = True
                End If
                If (_reportScope = 2) Or (_reportScope = 1) Then
                    ' GetSubwebsForCurrentUser lists only the direct subwebs the current user can
                    ' access; deeper levels are reached by the recursive call.
                    Dim spWebCol As Microsoft.SharePoint.SPWebCollection = objSPWeb.GetSubwebsForCurrentUser
                    For Each subWeb As Microsoft.SharePoint.SPWeb In spWebCol
                        CheckSitePermissions(subWeb)
                        ' The skip check comes after the permission check, and it disposes the
                        ' current subweb before leaving every level of the recursion.
                        If IsCurrentItemSkipped() Then
                            subWeb.Dispose()
                            Exit Sub
                        End If
                        WriteSiteSummaryRow(subWeb)
                        subWeb.Dispose()
                    Next
                    spWebCol = Nothing
                End If
            End If
        End If
        Exit Sub
ErrorHandler:
        ' Resume Next lets the remaining columns and subwebs go on after one property fails.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteSummaryInfoIntoDB()", Err.Description & vbTab & web.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Counts the web plus all its descendants depth first and adds to count, so the caller must
    ''' start count at 0. Each child web is closed and disposed after its subtree is counted.
    ''' </summary>
    Public Sub CountSubWebs(ByVal web As Microsoft.SharePoint.SPWeb, ByRef count As Long)
        On Error GoTo ErrorHandler
        count = count + 1
        For Each subWeb As Microsoft.SharePoint.SPWeb In web.Webs
            CountSubWebs(subWeb, count)
            If subWeb IsNot Nothing Then
                subWeb.Close()
                subWeb.Dispose()
                subWeb = Nothing
            End If
        Next
        Exit Sub
ErrorHandler:
        ' There is no Resume here, so after an error the count stays at whatever was reached
        ' before it.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSubWebsCount()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
    End Sub

    ''' <summary>
    ''' Counts the web's content types whose group is not "_hidden" (any case). If an error occurs,
    ''' the handler logs it and the function returns 0, because Return nCount is never reached.
    ''' </summary>
    Public Function CountContentTypes(ByVal web As Microsoft.SharePoint.SPWeb) As Integer
        On Error GoTo ErrorHandler
        Dim objSPContentType As Microsoft.SharePoint.SPContentType
        Dim nCount As Integer = 0
        For Each objSPContentType In web.ContentTypes
            If objSPContentType.Group.ToLower <> "_hidden" Then
                nCount = nCount + 1
            End If
        Next
        Return nCount
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetContentTypeCount()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
    End Function

    ''' <summary>
    ''' Returns the size in MB, to two decimals, of all files under the web's root folder. It zeroes
    ''' _totalWebBytes, sums bytes into a local through EnumerateFolders, then adds them to the
    ''' field.
    ''' </summary>
    Private Function GetWebSize2(ByVal web As Microsoft.SharePoint.SPWeb) As Double
        Dim nWebSize As Double = 0
        Dim dcmlWebSize As Decimal
        Dim objRootFolder As Microsoft.SharePoint.SPFolder = Nothing
        Dim objSPWebs As Microsoft.SharePoint.SPWebCollection = Nothing
        Dim nTempWebSize As Double = 0
        Try
            _totalWebBytes = 0
            If web IsNot Nothing Then
                Try
                    objRootFolder = web.RootFolder
                    If objRootFolder IsNot Nothing Then
                        EnumerateFolders(objRootFolder, nTempWebSize)
                        ' Bytes become MB by dividing by 1024 twice; for example 1,572,864 bytes
                        ' gives 1.5.
                        dcmlWebSize = nTempWebSize / 1024 / 1024
                        If dcmlWebSize > 0 Then dcmlWebSize = Decimal.Round(dcmlWebSize, 2)
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetWebSize() - SPWeb.RootFolder", ex.Message & " - " & web.Title)
                End Try
                _totalWebBytes = _totalWebBytes + nTempWebSize
                ' _totalWebBytes was zeroed at the start, so this result matches the local sum
                ' unless something else has changed the field.
                dcmlWebSize = _totalWebBytes / 1024 / 1024
                If dcmlWebSize > 0 Then dcmlWebSize = Decimal.Round(dcmlWebSize, 2)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetWebSize()", ex.Message & " - " & web.Title)
        Finally
            ' The Finally block closes and disposes the passed web, so callers must not use that
            ' web after this call.
            If web IsNot Nothing Then
                web.Close()
                web.Dispose()
                web = Nothing
            End If
            objRootFolder = Nothing
            If web IsNot Nothing Then
                web.Close()
                web.Dispose()
                web = Nothing
            End If
            objSPWebs = Nothing
            If web IsNot Nothing Then
                web.Close()
                web = Nothing
            End If
        End Try
        nWebSize = Convert.ToDouble(dcmlWebSize)
        Return nWebSize
    End Function


    ''' <summary>
    ''' On Error Resume Next with Err.Number checks after each risky call. Adds each web's
    ''' root-folder bytes to _totalWebBytes, then calls itself on each subweb and closes it. The
    ''' caller must reset _totalWebBytes before starting.
    ''' </summary>
    Private Sub EnumerateWebs(ByRef spWeb As Microsoft.SharePoint.SPWeb)
        On Error Resume Next

        Dim nrespweb As Microsoft.SharePoint.SPWeb
        Dim spWebs As Microsoft.SharePoint.SPWebCollection = Nothing
        nrespweb = Nothing
        If spWeb Is Nothing Then Exit Sub
        Err.Clear()
        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "EnumerateWeb() - SPWeb.Url,SPWeb.Title", Err.Number & vbTab & Err.Description & vbTab & _currentUrl)
        Else
            ' Adds this web's file bytes to _totalWebBytes before its subwebs are visited.
            GetWebSizeFromRootFolder(spWeb)
            Err.Clear()
            spWebs = spWeb.Webs
            ' An error reading Webs is logged and cleared, and subwebs are then skipped while the
            ' bytes already added are kept.
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "EnumerateWeb() - SPWeb.Webs", Err.Number & vbTab & Err.Description & vbTab & _currentUrl)
                Err.Clear()
            ElseIf Not (spWebs Is Nothing) Then
                For Each nrespweb In spWebs
                    ' An error raised while moving to the next subweb is logged and cleared, and
                    ' the loop goes on with the next item.
                    If Err.Number <> 0 Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "EnumerateWeb() - Web enumeration", Err.Number & vbTab & Err.Description & vbTab & _currentUrl)
                        Err.Clear()
                    ElseIf Not (nrespweb Is Nothing) Then
                        EnumerateWebs(nrespweb)
                        nrespweb.Close()
                        nrespweb = Nothing
                    End If
                Next

            End If

        End If

        If Not spWebs Is Nothing Then spWebs = Nothing
        If Not nrespweb Is Nothing Then
            nrespweb.Close()
            nrespweb.Dispose()
            nrespweb = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Adds the bytes of the files in spFolder, then of every subfolder depth first, into WebSize
    ''' by reference. Errors are logged and cleared so enumeration goes on.
    ''' </summary>
    Private Sub EnumerateFolders(ByRef spFolder As Microsoft.SharePoint.SPFolder,
    ByRef WebSize As Double)

        On Error Resume Next

        Dim nSPFolder As Microsoft.SharePoint.SPFolder
        Dim spFolders As Microsoft.SharePoint.SPFolderCollection = Nothing
        nSPFolder = Nothing
        If spFolder Is Nothing Then Exit Sub
            ' Only the files in this folder itself are added here; subfolders are added by the
            ' recursive calls.
            WebSize = WebSize + GetFolderSize2(spFolder)
            Err.Clear()

        spFolders = spFolder.SubFolders
        ' A failure reading SubFolders is logged with the folder name; the bytes already added
        ' stay in WebSize.
        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "EnumerateFolder() - SPFolder.SubFolders", Err.Number & vbTab & Err.Description & vbTab & _currentUrl & " - " & spFolder.Name)
            Err.Clear()
        ElseIf Not (spFolders Is Nothing) Then
            If spFolders.Count > 0 Then
                For Each nSPFolder In spFolders
                    If Err.Number <> 0 Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "EnumerateFolder() - Folder enumeration ", Err.Number & vbTab & Err.Description & vbTab & _currentUrl & " - " & spFolder.Name)
                        Err.Clear()
                    ElseIf Not (nSPFolder Is Nothing) Then
                        EnumerateFolders(nSPFolder, WebSize)
                        nSPFolder = Nothing
                    End If
                Next

            End If
        End If

        If Not spFolders Is Nothing Then spFolders = Nothing

    End Sub

    ''' <summary>
    ''' Returns the total Length in bytes of the files directly in spFolder, without subfolders. It
    ''' returns 0 for Nothing, and files that fail are logged and left out of the sum.
    ''' </summary>
    Private Function GetFolderSize2(ByRef spFolder As Microsoft.SharePoint.SPFolder) As Double

        On Error Resume Next

        'initialize Function to 0
        GetFolderSize2 = 0
        If spFolder Is Nothing Then Exit Function
            'Declare variables
            Dim objSPFiles As Microsoft.SharePoint.SPFileCollection = Nothing

            Dim objSPFile As Microsoft.SharePoint.SPFile = Nothing
            Err.Clear()

            'Enumerate Files Collection
            objSPFiles = spFolder.Files
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetFolderSize() - SPFolder.Files", Err.Number & vbTab & Err.Description & vbTab & _currentUrl & " - " & spFolder.Name)
            ElseIf Not (objSPFiles Is Nothing) Then
                For Each objSPFile In objSPFiles
                    'Check Error
                    If Err.Number <> 0 Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetFolderSize() - File enumeration", Err.Number & vbTab & Err.Description & vbTab & _currentUrl & " - " & spFolder.Name)
                        Err.Clear()
                    ElseIf Not (objSPFile Is Nothing) Then
                        ' Only files whose Exists is true are counted.
                        If objSPFile.Exists Then
                            Err.Clear()
                            'add the file size to the function's return value
                            GetFolderSize2 = GetFolderSize2 + objSPFile.Length

                            ' Err is cleared just before the addition, so this check reports only
                            ' a failure reading Length.
                            If Err.Number <> 0 Then
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetFolderSize() - SPFile.length", Err.Number & vbTab & Err.Description & vbTab & _currentUrl & " - " & spFolder.Name & " - " & objSPFile.Name)
                                Err.Clear()

                            End If
                        End If
                        objSPFile = Nothing
                    End If
                Next
            End If

        If Not objSPFiles Is Nothing Then
            objSPFiles = Nothing
        End If
    End Function

    ''' <summary>
    ''' Adds every byte under the web's root folder to _totalWebBytes through EnumerateFolders. It
    ''' never resets the field, so totals build up across calls until a caller zeroes it.
    ''' </summary>
    Private Sub GetWebSizeFromRootFolder(ByRef spWeb As Microsoft.SharePoint.SPWeb)

        On Error Resume Next

        ' Declare folder variables.
        Dim spFolder As Microsoft.SharePoint.SPFolder = Nothing

        If spWeb Is Nothing Then Exit Sub
            ' Set root folder as a SharePoint.SPFolder object.
            spFolder = spWeb.RootFolder
            ' If RootFolder cannot be read, the error is logged and nothing is added to the total.
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetWebSizeThroughRootFolderProperty - SPWeb.RootFolder", Err.Number & vbTab & Err.Description & vbTab & _currentUrl)
            ElseIf Not (spFolder Is Nothing) Then
                EnumerateFolders(spFolder, _totalWebBytes)
            End If

        If Not spFolder Is Nothing Then
            spFolder = Nothing
        End If
    End Sub


End Class
