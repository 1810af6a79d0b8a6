' Measures SharePoint web sizes and writes settings and security rows for each web into a report
' table. Size is found in two ways. One walks the object model (web, root folder, subfolders,
' files) and sums file lengths in bytes into the shared field _elapsedSeconds. The other sums the
' Size column of AllDocs and AllDocVersions in every content database of the web application,
' filtered by a WebID list. The settings and security writers each fill one row per web in
' _reportTable, push it through _reportAdapter, clear the table and, for scope 1 or 2, recurse
' into the current user's subwebs; failures are logged and processing continues wherever the error
' handling allows.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Pelvera.Office.Application.Logging
Imports System.Data.SqlClient
Partial Public Class SiteUsageReporter
    Implements IPermissionReporter

    ''' <summary>
    ''' Counts the web's content types whose Group is not "_hidden", compared in lower case. On any
    ''' error the handler logs the web URL and the function falls off its end, so the caller gets
    ''' the Integer default 0.
    ''' </summary>
    Public Function CountContentTypes(ByVal pObjContext As SPWeb) As Integer
        On Error GoTo L0
        Dim oContentType As SPContentType
        Dim uContentTypeCount As Integer = 0
        For Each oContentType In pObjContext.ContentTypes
            If oContentType.Group.ToLower <> "_hidden" Then
                uContentTypeCount += 1
            End If
        Next
        Return uContentTypeCount
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetContentTypeCount()", Err.Number & vbTab & Err.Description & vbTab & pObjContext.Url)
    End Function

    ''' <summary>
    ''' Returns the size of the web's root folder tree in megabytes, rounded to two decimals; for
    ''' example 5,767,168 bytes / 1,048,576 gives 5.5. Subwebs are not walked here. The web passed
    ''' in is closed and disposed in Finally, so the caller must not use it after this call.
    ''' </summary>
    Private Function CalculateWebSize(ByVal pobjContext As SPWeb) As Double
        'Null check for the sub site
        Dim lWebSize As Decimal, lRootFolderSize As Double
        Dim oSPFolder As SPFolder
        Dim oSPWebs As SPWebCollection
        Dim dblWebSize As Double = 0
        oSPFolder = Nothing
        oSPWebs = Nothing
        lRootFolderSize = 0
        Try
            ' _elapsedSeconds is the running byte total shared with AccumulateRootFolderSize and
            ' EnumerateSubWebs. It is zeroed so that only this web's root folder total ends up in
            ' it.
            _elapsedSeconds = 0
            If Not pobjContext Is Nothing Then
                Try
                    oSPFolder = pobjContext.RootFolder
                    If Not oSPFolder Is Nothing Then
                        ' Sums the bytes of every file in the root folder and all nested
                        ' subfolders into lRootFolderSize.
                        AccumulateFolderSize(oSPFolder, lRootFolderSize)
                        lWebSize = lRootFolderSize / 1048576
                        If (lWebSize > 0) Then
                            lWebSize = Decimal.Round(lWebSize, 2)
                        End If
                    End If
                Catch rootExc As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetWebSize() - SPWeb.RootFolder", rootExc.Message & " - " & pobjContext.Title)
                End Try
                ' This runs even after a root-folder exception is caught above, so the partial
                ' total summed before the failure, or 0, is still turned into a result.
                _elapsedSeconds = _elapsedSeconds + lRootFolderSize
                lWebSize = _elapsedSeconds / 1048576
                If (lWebSize > 0) Then
                    lWebSize = Decimal.Round(lWebSize, 2)
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetWebSize()", ex.Message & " - " & pobjContext.Title)
        Finally
            If Not pobjContext Is Nothing Then
                pobjContext.Close()
                pobjContext.Dispose()
                pobjContext = Nothing
            End If
            oSPFolder = Nothing
            If Not pobjContext Is Nothing Then
                pobjContext.Close()
                pobjContext.Dispose()
                pobjContext = Nothing
            End If
            oSPWebs = Nothing
            If Not pobjContext Is Nothing Then
                pobjContext.Close()
                pobjContext = Nothing
            End If
        End Try
        ' If the outer handler ran before lWebSize was assigned, the Decimal default 0 is
        ' returned.
        dblWebSize = Convert.ToDouble(lWebSize)
        Return dblWebSize
    End Function

    ''' <summary>
    ''' Depth-first walk that adds the root folder tree size of each web into _elapsedSeconds, then
    ''' recurses into every subweb and closes it once its subtree is done. It never resets
    ''' _elapsedSeconds, so the caller must zero it first to get a fresh total. On Error Resume Next
    ''' keeps the walk going; Err.Number is checked after risky steps and cleared after logging so
    ''' the same error is not reported again.
    ''' </summary>
    Private Sub EnumerateSubWebs(ByRef pobjContext As SPWeb)
        On Error Resume Next
        Dim oSubweb As SPWeb, oSPWebs As SPWebCollection = Nothing
        oSubweb = Nothing
        If Not pobjContext Is Nothing Then
            Err.Clear()

            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "EnumerateWeb() - SPWeb.Url,SPWeb.Title", Err.Number & vbTab & Err.Description & vbTab & _currentLocation)
            Else
                AccumulateRootFolderSize(pobjContext)
                Err.Clear()

                oSPWebs = pobjContext.Webs
                If Err.Number <> 0 Then
                    'Error when webs property of SPWeb cannot be set to SPWebCollection
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "EnumerateWeb() - SPWeb.Webs", Err.Number & vbTab & Err.Description & vbTab & _currentLocation)
                    'Reset the error source
                    Err.Clear()
                ElseIf Not oSPWebs Is Nothing Then
                    For Each oSubweb In oSPWebs
                        ' An error still recorded in Err when the next subweb comes up is logged
                        ' and cleared, and that subweb is not visited.
                        If Err.Number <> 0 Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "EnumerateWeb() - Web enumeration", Err.Number & vbTab & Err.Description & vbTab & _currentLocation)
                            'Reset the error source
                            Err.Clear()
                        ElseIf Not oSubweb Is Nothing Then
                            EnumerateSubWebs(oSubweb)
                            ' Closing only after the recursive call means each subweb stays open
                            ' until its whole subtree has been summed.
                            oSubweb.Close()
                            oSubweb = Nothing
                        End If
                    Next
                End If
            End If
        End If
        If Not oSPWebs Is Nothing Then
            oSPWebs = Nothing
        End If
        ' Releases the loop variable if the loop ended while it was still set.
        If Not oSubweb Is Nothing Then
            oSubweb.Close()
            oSubweb.Dispose()
            oSubweb = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Adds the byte size of the folder's own files, then recurses into every subfolder, all into
    ''' the same ByRef total. For example, a folder with files of 100 and 200 bytes and one
    ''' subfolder holding a 50-byte file raises the total by 350. If SubFolders cannot be read, the
    ''' error is logged and only this folder's files are counted.
    ''' </summary>
    Private Sub AccumulateFolderSize(ByRef pobjContext As SPFolder, ByRef pdblDocLibSize As Double)
        On Error Resume Next
        Dim oSPFolder As SPFolder, oSPFolders As SPFolderCollection = Nothing
        oSPFolder = Nothing
        If Not pobjContext Is Nothing Then
            pdblDocLibSize = pdblDocLibSize + GetFolderFileSize(pobjContext)
            Err.Clear()
            oSPFolders = pobjContext.SubFolders
            'Check the error object for exception - Since only error number value when zero confirms success
            If Err.Number <> 0 Then
                'Error when SubFolders property of SPFolder cannot be set to SPFolderCollection
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "EnumerateFolder() - SPFolder.SubFolders", Err.Number & vbTab & Err.Description & vbTab & _currentLocation & " - " & pobjContext.Name)
                'Reset the error source
                Err.Clear()
            ElseIf Not oSPFolders Is Nothing Then
                ' Leaf folders skip the enumeration.
                If oSPFolders.Count > 0 Then
                    For Each oSPFolder In oSPFolders
                        If Err.Number <> 0 Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "EnumerateFolder() - Folder enumeration ", Err.Number & vbTab & Err.Description & vbTab & _currentLocation & " - " & pobjContext.Name)
                            'Reset the error source
                            Err.Clear()
                        ElseIf Not oSPFolder Is Nothing Then
                            ' The same ByRef total is handed down, so sizes from every depth add
                            ' into the caller's variable.
                            AccumulateFolderSize(oSPFolder, pdblDocLibSize)
                            oSPFolder = Nothing
                        End If
                    Next
                End If
            End If
            If Not oSPFolders Is Nothing Then
                oSPFolders = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sums Length over the files in this folder alone whose Exists is True. Under Resume Next a
    ''' failing Length read skips that addition, so the file adds nothing. The error is logged with
    ''' the file name and cleared so the next file is counted normally. Returns 0 for a Nothing
    ''' folder or when Files cannot be read.
    ''' </summary>
    Private Function GetFolderFileSize(ByRef pobjContext As SPFolder) As Double
        'Calculates the size based on the files of the folder
        On Error Resume Next
        Dim lngFolderSize As Double = 0
        If Not pobjContext Is Nothing Then
            Dim oSPFiles As SPFileCollection = Nothing, oSPFile As SPFile = Nothing
            Err.Clear()
            oSPFiles = pobjContext.Files
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetFolderSize() - SPFolder.Files", Err.Number & vbTab & Err.Description & vbTab & _currentLocation & " - " & pobjContext.Name)
            ElseIf Not oSPFiles Is Nothing Then
                For Each oSPFile In oSPFiles
                    If Err.Number <> 0 Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetFolderSize() - File enumeration", Err.Number & vbTab & Err.Description & vbTab & _currentLocation & " - " & pobjContext.Name)
                        'Reset the error source
                        Err.Clear()
                    ElseIf Not oSPFile Is Nothing Then
                        If oSPFile.Exists Then
                            Err.Clear()
                            lngFolderSize = lngFolderSize + oSPFile.Length
                            If Err.Number <> 0 Then
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetFolderSize() - SPFile.length", Err.Number & vbTab & Err.Description & vbTab & _currentLocation & " - " & pobjContext.Name & " - " & oSPFile.Name)
                                'Reset the error source
                                Err.Clear()
                            End If
                        End If
                        oSPFile = Nothing
                    End If
                Next
            End If
            If Not (oSPFiles Is Nothing) Then
                oSPFiles = Nothing
            End If
        End If
        Return lngFolderSize
    End Function

    ''' <summary>
    ''' Feeds the web's root folder into AccumulateFolderSize, passing the field _elapsedSeconds
    ''' ByRef, so the bytes land in that shared field rather than in a return value. If RootFolder
    ''' cannot be read, the error is logged and nothing is added.
    ''' </summary>
    Private Sub AccumulateRootFolderSize(ByRef pobjContext As SPWeb)
        On Error Resume Next
        Dim oRootFolder As SPFolder = Nothing
        If Not pobjContext Is Nothing Then
            oRootFolder = pobjContext.RootFolder
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetWebSizeThroughRootFolderProperty - SPWeb.RootFolder", Err.Number & vbTab & Err.Description & vbTab & _currentLocation)
            ElseIf Not oRootFolder Is Nothing Then
                AccumulateFolderSize(oRootFolder, _elapsedSeconds)
            End If
        End If
        If Not oRootFolder Is Nothing Then
            oRootFolder = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns the web's stored size in megabytes from the content databases: current document
    ''' sizes from AllDocs plus version sizes from AllDocVersions. Both queries are limited to rows
    ''' with DeleteTransactionId = 0x and to the WebIDs from BuildSiteGuidFilter, which cover the
    ''' subtree when pblnIncludeSubsites is True. Every content database of the web application is
    ''' queried and the results are added. Under On Error GoTo with Resume Next, a failing statement
    ''' is logged and execution continues at the next statement.
    ''' </summary>
    Private Function GetWebSizeFromContentDatabases(ByVal pobjContext As SPWeb, Optional ByVal pblnIncludeSubsites As Boolean = False) As Decimal
        Dim lngWebsize As Decimal = 0
        Dim strConnstring As String = "", strGUIDs As String = "", strSQL As String = "", strVersionSQL As String = ""
        Dim objcmd As SqlCommand = Nothing
        Dim lngsitesize As Decimal
        Dim cn As SqlConnection = Nothing
        Dim webApplication As SPWebApplication = Nothing
        On Error GoTo L0

        webApplication = pobjContext.Site.WebApplication
        strGUIDs = BuildSiteGuidFilter(pobjContext, pblnIncludeSubsites)
        ' Dividing by 1048576.0 converts bytes to megabytes in SQL with a decimal divisor, so
        ' 1,572,864 bytes sums as 1.5 instead of being cut off by integer division.
        strSQL = "Select sum(Size/1048576.0) from AllDocs where (" & strGUIDs & ") and Size is not null and DeleteTransactionId=0x "
        ' Versions are counted only when their id belongs to the same filtered set of AllDocs
        ' rows.
        strVersionSQL = "SELECT sum(Size/1048576.0) FROM AllDocVersions WHERE DeleteTransactionId =0x and id IN (SELECT id FROM AllDocs WHERE (" + strGUIDs + ") and DeleteTransactionId =0x and Size is not null)"
        If (webApplication.ContentDatabases.Count > 0) Then
            For Each oContentdatabase As SPContentDatabase In webApplication.ContentDatabases
                strConnstring = oContentdatabase.DatabaseConnectionString
                cn = New SqlConnection(strConnstring)
                cn.Open()
                If cn IsNot Nothing And cn.State = Data.ConnectionState.Open Then
                    ' With an empty filter no queries run against this database; the connection is
                    ' only opened and closed.
                    If Not String.IsNullOrEmpty(strGUIDs) Then
                        objcmd = New SqlCommand(strSQL, cn)
                        ' ExecuteScalar runs twice: first to test for the DBNull that SUM returns
                        ' when no rows match, then to read the value.
                        If Not IsDBNull(objcmd.ExecuteScalar()) Then
                            lngsitesize = objcmd.ExecuteScalar()
                        End If
                        lngWebsize += lngsitesize
                        objcmd.Dispose()
                        objcmd = Nothing
                        lngWebsize += GetVersionHistorySize(cn, strVersionSQL)
                        ' The reset matters because lngsitesize is only assigned when the result
                        ' is not DBNull. Without it, a database with no matching rows would add
                        ' the previous database's sum again.
                        lngsitesize = 0

                    End If
                    cn.Close()
                    cn.Dispose()
                    cn = Nothing
                End If
                strConnstring = ""
            Next
        End If

        strSQL = ""
        strGUIDs = ""
        Return lngWebsize
' Reached only through an error, since Return above exits on the normal path.
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetWebSizeFromContentDatabase()", Err.Number & vbTab & Err.Description, pobjContext.Url)
        Resume Next
    End Function

    'SQL command object not disposed. Hence implementing the same in try catch finally block
    Private Function GetVersionHistorySize(ByRef pcn As SqlConnection, ByVal pstrSQL As String) As Decimal
        Dim lngRowSQLcount As Decimal = 0
        Dim cmd As SqlCommand = Nothing
        Try
            cmd = New SqlCommand(pstrSQL, pcn)
            If Not IsDBNull(cmd.ExecuteScalar()) Then
                lngRowSQLcount = cmd.ExecuteScalar()
            End If
            pstrSQL = ""
            Return lngRowSQLcount
        Catch extExec As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetWebSizeForVersionsHistory()", extExec.Message)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
                cmd = Nothing
            End If
        End Try
        Return lngRowSQLcount
    End Function

    ''' <summary>
    ''' Builds the SQL condition "WebID='id1' OR WebID='id2' ..." for the web and, when
    ''' pblnIncludeSubsites is True, for every descendant web. The trailing OR is cut off, so a
    ''' single web with ID g gives "WebID='g' " with a trailing space. Returns an empty string for a
    ''' Nothing web.
    ''' </summary>
    Private Function BuildSiteGuidFilter(ByVal pobjContext As SPWeb, Optional ByVal pblnIncludeSubsites As Boolean = False) As String
        Dim strTransfrWhere As String = ""
        On Error GoTo L0
        If Not pobjContext Is Nothing Then
            strTransfrWhere = strTransfrWhere & " WebID='" & pobjContext.ID.ToString & "' OR "
            If pblnIncludeSubsites Then
                If pobjContext.Webs.Count > 0 Then
                    ' GetSubSitesGUID returns the string with the descendant terms appended after
                    ' the existing one.
                    strTransfrWhere = GetSubSitesGUID(pobjContext, strTransfrWhere)
                End If
            End If
            ' Trimming leaves the string ending exactly in "OR", so the EndsWith check below
            ' matches.
            strTransfrWhere = Trim(strTransfrWhere)
            If (strTransfrWhere.StartsWith(",")) Then
                strTransfrWhere.Remove(0, 1)
            End If
            If (strTransfrWhere.EndsWith("OR")) Then
                strTransfrWhere = strTransfrWhere.Remove(strTransfrWhere.Length - 2, 2)
            End If
            pobjContext = Nothing
        End If
        Return strTransfrWhere
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteGUIDs()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Recursively appends a "WebID='id' OR" term for each child web to pstrGUIDs, depth-first, and
    ''' returns the extended string. Trimming after each append drops the trailing space, and the
    ''' leading space of the next term restores the separation. For example, "WebID='a' OR" &amp; "
    ''' WebID='b' OR " trims to "WebID='a' OR WebID='b' OR". Each child web is disposed after its
    ''' subtree is visited.
    ''' </summary>
    Private Function GetSubSitesGUID(ByVal pSubsite As SPWeb, ByVal pstrGUIDs As String) As String
        Dim objListItems As SPWebCollection = Nothing
        On Error GoTo L0
        objListItems = pSubsite.Webs
        If Not objListItems Is Nothing Then
            If objListItems.Count > 0 Then
                Dim objspWeb As SPWeb
                For Each objspWeb In objListItems
                    If Not objspWeb Is Nothing Then
                        pstrGUIDs = pstrGUIDs & " WebID='" & objspWeb.ID.ToString & "' OR "
                        pstrGUIDs = Trim(pstrGUIDs)
                        If objspWeb.Webs.Count > 0 Then
                            pstrGUIDs = GetSubSitesGUID(objspWeb, pstrGUIDs)
                        End If
                    End If
                    objspWeb.Dispose()
                Next
            End If
            objListItems = Nothing
        End If
        pstrGUIDs = Trim(pstrGUIDs)
        Return (pstrGUIDs)
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSubSitesGUID()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Writes one settings row for the web into the database. When _reportScope is 1 or 2 it
    ''' repeats for each subweb from GetSubwebsForCurrentUser, depth-first. A web that fails
    ''' CommonFunctions2.IsValidUrl is skipped together with its subwebs. Errors are logged with the
    ''' web URL and Resume Next continues, so a failing column is left unset while the row is still
    ''' written.
    ''' </summary>
    Private Sub WriteSiteSettingsToDb(ByVal pobjContext As SPWeb)
        On Error GoTo L0
        Dim blnRetMsgWrite As Boolean = 0
        Dim drWebInfo As DataRow
        Dim objSubwebs As SPWebCollection = Nothing
        Dim objSubweb As SPWeb = Nothing

        If Not pobjContext Is Nothing Then
            If CommonFunctions2.IsValidUrl(pobjContext.Url, _isScheduledTask, False, Nothing) Then
                drWebInfo = Nothing
                drWebInfo = _reportTable.NewRow
                drWebInfo("Web URL") = pobjContext.Url
                drWebInfo("Web Title") = pobjContext.Title
                If Not pobjContext.Description Is Nothing Then
                    drWebInfo("Description") = pobjContext.Description
                End If
                If Not pobjContext.RegionalSettings.TimeZone.Description Is Nothing Then
                    drWebInfo("Time Zone") = pobjContext.RegionalSettings.TimeZone.Description
                End If
                If Not pobjContext.Theme Is Nothing Then
                    drWebInfo("Theme") = pobjContext.Theme.ToString
                End If
                If Not pobjContext.WebTemplate Is Nothing Then
                    drWebInfo("Template") = pobjContext.WebTemplate
                End If
                ' The boolean columns are set only when the flag is True; otherwise they keep the
                ' new row's default.
                If pobjContext.QuickLaunchEnabled Then
                    drWebInfo("Quick Launch Enabled") = pobjContext.QuickLaunchEnabled
                End If
                If pobjContext.TreeViewEnabled Then
                    drWebInfo("Tree View Enabled") = pobjContext.TreeViewEnabled
                End If
                If pobjContext.SyndicationEnabled Then
                    drWebInfo("RSS Enabled") = pobjContext.SyndicationEnabled
                End If
                drWebInfo("Master Page Reference Enabled") = System.DBNull.Value
                If Not pobjContext.MasterUrl Is Nothing Then
                    drWebInfo("Master Page URL") = pobjContext.MasterUrl
                End If
                ' Update pushes just the one new row through _reportAdapter. Clearing the rows
                ' afterwards leaves the table empty for the next web's row.
                _reportTable.Rows.Add(drWebInfo)
                _reportAdapter.Update(_reportTable)
                If Not drWebInfo Is Nothing Then
                    drWebInfo = Nothing
                End If
                _reportTable.Rows.Clear()
                ' blnRetMsgWrite is local and starts False, so the progress message is posted once
                ' for each web visited, showing the title or, when the title is empty, the URL.
                If Not blnRetMsgWrite Then
                    UpdateProgressStatus2("Retrieving " + _reportName + " information for '" & IIf(Not pobjContext.Title = "", _
                        pobjContext.Title, pobjContext.Url) & "'", 0)
                    blnRetMsgWrite = True
                End If
                If _reportScope = 2 Or _reportScope = 1 Then
                    objSubwebs = pobjContext.GetSubwebsForCurrentUser()
                    For Each objSubweb In objSubwebs
                        ' Cancellation is checked before each subweb. On cancel the current subweb
                        ' is disposed and the call returns without visiting the rest.
                        If NeedToCancelReportDataCollection2() Then
                            objSubweb.Dispose()
                            Exit Sub
                        End If
                        ' Permissions are checked on each subweb before its row is written.
                        CheckSitePermission2(objSubweb)
                        WriteSiteSettingsToDb(objSubweb)
                        objSubweb.Dispose()
                    Next
                    objSubwebs = Nothing
                End If
            End If
        End If
        Exit Sub
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteSettingsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & pobjContext.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Writes one security row per web, using the same URL check, single-row update, progress
    ''' message, scope-based recursion and Resume Next handling as WriteSiteSettingsToDb. Inherits
    ''' Role Assignments and Inherits Role Definitions are stored as the negation of
    ''' HasUniqueRoleAssignments and HasUniqueRoleDefinitions.
    ''' </summary>
    Private Sub WriteSiteSecurityToDb(ByVal pobjContext As SPWeb)
        On Error GoTo L0
        Dim blnRetMsgWrite As Boolean = 0
        Dim dr As DataRow
        Dim objSubwebs As SPWebCollection = Nothing
        Dim objSubweb As SPWeb = Nothing

        If Not pobjContext Is Nothing Then
            If CommonFunctions2.IsValidUrl(pobjContext.Url, _isScheduledTask, False, Nothing) Then
                _reportTable.NewRow()
                dr = _reportTable.NewRow
                dr("Web URL") = pobjContext.Url
                dr("Web Title") = pobjContext.Title
                dr("Allow Anonymous Access") = pobjContext.AllowAnonymousAccess
                dr("Anonymous State") = pobjContext.AnonymousState.ToString
                dr("Allow Unsafe Updates") = pobjContext.AllowUnsafeUpdates
                dr("Authentication Mode") = pobjContext.AuthenticationMode.ToString
                dr("Has External Security Provider") = pobjContext.HasExternalSecurityProvider
                dr("Inherits Role Assignments") = Not pobjContext.HasUniqueRoleAssignments
                dr("Inherits Role Definitions") = Not pobjContext.HasUniqueRoleDefinitions
                dr("Request Access Enabled") = pobjContext.RequestAccessEnabled
                dr("Request Access E-Mail") = pobjContext.RequestAccessEmail
                _reportTable.Rows.Add(dr)
                ' As with the settings rows, only the single new row is sent before the table is
                ' cleared.
                _reportAdapter.Update(_reportTable)
                If Not dr Is Nothing Then
                    dr = Nothing
                End If
                _reportTable.Rows.Clear()
                If Not blnRetMsgWrite Then
                    'Code modified to pass in a non empty title instead of url
                    UpdateProgressStatus2("Retrieving " + _reportName + " information for '" & IIf(Not pobjContext.Title = "", _
                        pobjContext.Title, pobjContext.Url) & "'", 0)
                    blnRetMsgWrite = True
                End If
                If _reportScope = 2 Or _reportScope = 1 Then
                    objSubwebs = pobjContext.GetSubwebsForCurrentUser()
                    For Each objSubweb In objSubwebs
                        ' Stopping here disposes the current subweb before returning, so no subweb
                        ' stays open.
                        If NeedToCancelReportDataCollection2() Then
                            objSubweb.Dispose()
                            Exit Sub
                        End If
                        CheckSitePermission2(objSubweb)
                        WriteSiteSecurityToDb(objSubweb)
                        objSubweb.Dispose()
                    Next
                    objSubwebs = Nothing
                End If
            End If
        End If
        Exit Sub
L0:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteSecurityInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & pobjContext.Url)
        Resume Next
    End Sub

End Class
