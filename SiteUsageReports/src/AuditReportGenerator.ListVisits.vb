' Turns one web-server log entry for a list page into one row of the list-visits report and writes
' it to the report database. RecordVisit reads the URI stem and query from _logReader. It works
' out the visited item's URL, name and ID, picks an action label through GetActionName, and saves
' the row through _reportAdapter. Folder queries go through ParseFolderQuery and GetFolderByUrl,
' view queries go through the list's Views by GUID, and other requests go through GetListItemId
' and then the by-ID or by-URL lookups. Those lookups share the caches _itemNameById,
' _itemNameByUrl and _itemUrlCache across calls (the last holds both Integer and String keys), and
' each opens its own SPSite and SPWeb from _currentWeb.Url; _currentWeb, _currentList and
' _logReader must be set before RecordVisit runs.
Imports System.Data.SqlClient
Imports System.Web
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Utilities
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Partial Public Class AuditReportGenerator
    Implements IPermissionReporter

#Region "local variables"
#End Region

#Region "Create list visits history information for a web to Database"
    ''' <summary>
    ''' Create the list visits history information for a web
    ''' </summary>
    Public Sub RecordVisit(ByVal WebApp As SPWebApplication, ByVal key As Object, ByVal valueArray As Object)
        ' Holds the list item ID found by whichever lookup branch runs; it starts at 0, and only a
        ' value above 0 reaches the "Item ID" column.
        Dim contextID As Integer
        ' Any failure below jumps to ErrorHandler, which logs it and resumes at the next
        ' statement, so the remaining steps, including the database update, still run for this
        ' entry.
        On Error GoTo ErrorHandler

        'Check user stop the report generation
        If ShouldCancelCollection() Then
            ' Checked before a row is built, so a cancelled run writes nothing for this log entry.
            Exit Sub
        End If

        Dim actualStatus As String
        Dim statusShown As Boolean
        Dim isItemFound As Boolean
        Dim itemVisitURL As String
        ' The new row takes its columns from _reportTable; the row is added, written and cleared
        ' again within this call.
        Dim rowListVisitItems As DataRow = _reportTable.NewRow()
        Dim itemName As String
        Dim uriQuery As String
        Dim uriStem As String = ""
        uriQuery = ""
        itemVisitURL = ""
        statusShown = False
        '  Get the uriStem and uriQuery from the list entry of the log
        If Not _logReader.URIStem Is Nothing Then uriStem = _logReader.URIStem.ToString()
        ' A missing stem or query stays as the empty string, so the string tests below never see
        ' Nothing.
        If Not _logReader.URIQuery Is Nothing Then uriQuery = _logReader.URIQuery.ToString()
        '  Fill the data into Listvisits infotable in report database

        rowListVisitItems("Web URL") = _currentWeb.Url
        rowListVisitItems("Web Title") = _currentWeb.Title
        rowListVisitItems("List Name") = _currentList.Title
        rowListVisitItems("Front-end Web Server") = Common.SharePointWebServerName

        itemName = ""
        Dim itemURL As String = ""
        'Code added for getting item Name using uriQuery.
        isItemFound = False
        Dim modifiedFormatDateTime As DateTime
        ' A query starting with RootFolder= is a folder. One starting with View= or FolderCTID= is
        ' a view, unless it also carries RootFolder=, in which case it is still parsed as a
        ' folder. Any other query is left for the ID lookup below.
        If Not String.IsNullOrEmpty(uriQuery) Then
            If uriQuery.StartsWith("RootFolder=") Then
                ParseFolderQuery(uriQuery, itemURL, itemName, contextID)
                isItemFound = True
            ElseIf uriQuery.StartsWith("View=") Or uriQuery.StartsWith("FolderCTID=") Then
                If uriQuery.Contains("RootFolder=") Then
                    ParseFolderQuery(uriQuery, itemURL, itemName, contextID)
                Else
                    ' Example: "FolderCTID=0x01&View=%7bX%7d&Paged=TRUE" is first cut to
                    ' "View=%7bX%7d&Paged=TRUE"; the +1 skips the "&". It is then cut at the next
                    ' "&", and Substring(5) drops "View=".
                    Dim tempUrl As String = uriQuery
                    If uriQuery.StartsWith("FolderCTID=") AndAlso uriQuery.Contains("&View=") Then
                        tempUrl = uriQuery.Substring(uriQuery.IndexOf("&View=") + 1)
                    End If
                    If tempUrl.Contains("&") Then
                        tempUrl = tempUrl.Substring(0, (tempUrl.IndexOf("&")))
                    End If
                    tempUrl = tempUrl.Substring(5)
                    ' Removes the URL-encoded braces and turns encoded hyphens back into "-",
                    ' leaving plain GUID text for the Guid constructor; malformed text makes the
                    ' constructor throw into ErrorHandler.
                    tempUrl = tempUrl.Replace("%7b", "")
                    tempUrl = tempUrl.Replace("%7d", "")
                    tempUrl = tempUrl.Replace("%2d", "-")
                    Dim guidID As New Guid(tempUrl)
                    Dim sPView As SPView = _currentList.Views(guidID)
                    If Not sPView Is Nothing Then
                        ' Only a view that exists in _currentList supplies the item URL; otherwise
                        ' itemURL stays empty and the stem fallback below fills it.
                        itemURL = sPView.Url
                    End If
                End If
                ' Set even when no view was found, so the ID and URL lookups below are skipped for
                ' every view or folder-content query.
                isItemFound = True
            End If
        End If
        ' With no query, the decoded stem is treated as an item path and looked up by URL. With a
        ' query, an ID is parsed from the text, and the ID-based lookups run only when that ID is
        ' above 0.
        If isItemFound = False Then
            If String.IsNullOrEmpty(uriQuery) Then
                ' The same decoded stem feeds all three URL lookups; GetListItemId is called with
                ' an empty query, which makes it look the path up in the web.
                itemURL = GetItemUrlByUrl(HttpUtility.UrlDecode(CStr(CommonFunctions2.ConvertDbNullValue(uriStem, True))))
                contextID = GetListItemId("", HttpUtility.UrlDecode(CStr(CommonFunctions2.ConvertDbNullValue(uriStem, True))))
                itemName = GetItemTitleByUrl(HttpUtility.UrlDecode(CStr(CommonFunctions2.ConvertDbNullValue(uriStem, True))))
            Else
                contextID = GetListItemId(uriQuery, "")
                If contextID > 0 Then
                    itemURL = GetItemUrlById(uriQuery, contextID)
                    itemName = GetItemTitleById(uriQuery, contextID)
                End If
            End If
        End If

        ' The visit URL is the decoded stem, followed by "?" and the decoded query when a query
        ' exists. It is both the "Item Visit URL" value and an input to GetActionName.
        If String.IsNullOrEmpty(uriQuery) Then
            itemVisitURL = HttpUtility.UrlDecode(CStr(CommonFunctions2.ConvertDbNullValue(uriStem, True)))
        Else
            itemVisitURL = HttpUtility.UrlDecode(CStr(CommonFunctions2.ConvertDbNullValue(uriStem, True))) & "?" & HttpUtility.UrlDecode(CStr(CommonFunctions2.ConvertDbNullValue(uriQuery, True)))
        End If
        '########################################################################################################
        ' Default view condition
        If String.IsNullOrEmpty(uriQuery) And (itemVisitURL.EndsWith("AllItems.aspx")) Then
            ' A plain AllItems.aspx request reports the page path itself with its first character
            ' dropped; the prefixing step below puts a leading "/" back.
            itemURL = Trim(itemVisitURL.Substring(1))
        End If
        '########################################################################################################
        ' added sort condition
        If uriQuery.StartsWith("SortField=") Then
            ' Sort requests replace any item URL found earlier with the stem minus its first
            ' character.
            itemURL = Trim(uriStem.Substring(1))
        End If
        If String.IsNullOrEmpty(itemURL) Then
            ' When no lookup produced a URL, the raw, still-encoded stem is used.
            itemURL = Trim(uriStem)
        End If
        '########################################################################################################
        ' Get the action items
        actualStatus = GetActionName(itemVisitURL, uriQuery)
        ' Normalises the item URL: "+" becomes a space, a leading "/" is added unless the value is
        ' the deleted-item marker, and one trailing "/" is dropped. For example, "Shared
        ' Documents/Folder+A/" becomes "/Shared Documents/Folder A".
        If Not String.IsNullOrEmpty(Trim(itemURL)) Then
            itemURL = itemURL.Replace("+", " ")
            If Not itemURL.StartsWith("/") And itemURL <> "<Item deleted>" Then
                itemURL = "/" & itemURL
            End If
            If itemURL.EndsWith("/") Then
                itemURL = itemURL.Remove(itemURL.Length - 1)
            End If
            rowListVisitItems("Item URL") = Trim(itemURL)
        End If
        ' An empty name becomes "<Blank>", so the following test always passes and "Item Name" is
        ' always written.
        If String.IsNullOrEmpty(Trim(itemName)) Then
            itemName = "<Blank>"
        End If
        If Not String.IsNullOrEmpty(Trim(itemName)) Then
            rowListVisitItems("Item Name") = Trim(itemName)
        End If
        ' The ID is written only when it is positive and the lookup did not mark the item as
        ' deleted.
        If contextID > 0 Then
            If Not itemURL = "<Item deleted>" Then
                rowListVisitItems("Item ID") = contextID
            End If

        End If
        ' Only one trailing "/" is removed, so "/Lists/Tasks/" becomes "/Lists/Tasks".
        If itemVisitURL.EndsWith("/") = True Then
            itemVisitURL = itemVisitURL.Remove(itemVisitURL.Length - 1)
        End If
        rowListVisitItems("Item Visit URL") = itemVisitURL

        If Not String.IsNullOrEmpty(actualStatus) Then
            rowListVisitItems("Action") = actualStatus
        End If

        rowListVisitItems("Visited By") = CommonFunctions2.ConvertDbNullValue(_logReader.UserName, False)
        ' The log time is converted to local time, then split into separate date and time strings
        ' that follow the current culture's formats.
        modifiedFormatDateTime = CDate(CommonFunctions2.ConvertDbNullValue(_logReader.DateTime.ToLocalTime(), False))
        rowListVisitItems("Visited Date") = modifiedFormatDateTime.ToShortDateString()
        rowListVisitItems("Visited Time") = modifiedFormatDateTime.ToLongTimeString()
        ' The row is sent to the database by the adapter's Update, and the table is then cleared
        ' so it does not grow across calls.
        _reportTable.Rows.Add(rowListVisitItems)
        If Not rowListVisitItems Is Nothing Then
            rowListVisitItems = Nothing
        End If
        'Update the modified datatable combined to the dataset

        _reportAdapter.Update(_reportTable)
        _reportTable.Rows.Clear()
        'Reports the progress for the current list
        If statusShown = False Then
            ReportProgress("Retrieving " & _reportLabel & " information for '" & _siteUrl & "'", 0)
            statusShown = True
        End If


        Exit Sub
' Logs the VB error number and description under the method label "WriteListVisitsInfoIntoDb()";
' Resume Next then continues with the statement after the one that failed.
ErrorHandler:
        'Writes to the Error Logs
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", _
                                                 "WriteListVisitsInfoIntoDb()", _
                                                 Err.Number & vbTab & Err.Description)
        Resume Next

    End Sub

    ''' <summary>
    ''' Returns the first match in this order: an empty query, a SortField= query, a Mode= query,
    ''' and then the EditForm, DispForm, AllItems and NewForm page names in the visit URL. Because
    ''' the query tests come first, "DispForm.aspx" with no query gives "View item", while
    ''' "DispForm.aspx?ID=4" gives "View properties". Anything unmatched falls back to "View items".
    ''' </summary>
    Public Function GetActionName(ByVal itemVisitURL As String, ByVal uriQuery As String) As String
        Dim actualStatus As String = ""

        '########################################################################################################
        ' Get the action items
        If uriQuery = "" Then
            actualStatus = "View item"
        ElseIf uriQuery.StartsWith("SortField=") Then
            actualStatus = "Sort item fields"
        ElseIf uriQuery.StartsWith("Mode=") Then
            actualStatus = "Upload item"
        ElseIf itemVisitURL.Contains("EditForm.aspx") Then
            actualStatus = "Edit properties"
        ElseIf itemVisitURL.Contains("DispForm.aspx") Then
            actualStatus = "View properties"
        ElseIf itemVisitURL.Contains("AllItems.aspx") Then
            actualStatus = "View items"
        ElseIf itemVisitURL.Contains("NewForm.aspx") Then
            actualStatus = "New item"
        Else
            actualStatus = "View items"
        End If

        Return actualStatus
    End Function
    ''' <summary>
    ''' Retrieves the list item name and URL based on the query url containing list item fields
    ''' </summary>
    Public Function ParseFolderQuery(ByVal uriQuery As String, ByRef itemUrl As String, ByRef itemName As String, ByRef iTemId As Integer) As Boolean
        ' Takes the RootFolder value from the start of the query, or else from the first
        ' "&"-separated part that begins with RootFolder=. It resolves that value with
        ' GetFolderByUrl and returns the results through the ByRef arguments, which stay unchanged
        ' when no folder is found or an error is logged.
        Dim folderUrl As String = ""
        Dim spFolder As SPFolder = Nothing

        Try
            If uriQuery.StartsWith("RootFolder=") Then
                If uriQuery.Contains("&") Then
                    folderUrl = uriQuery.Substring(0, (uriQuery.IndexOf("&")))
                    ' Substring(11) drops the 11-character "RootFolder=" prefix. For example,
                    ' "RootFolder=%2fLists%2fTasks&View=x" yields "%2fLists%2fTasks", still
                    ' URL-encoded because the query is passed in undecoded.
                    folderUrl = folderUrl.Substring(11)
                Else
                    folderUrl = uriQuery.Substring(11)
                End If

            Else

                Dim strArrayValue() As String = uriQuery.Split("&")
                For Each s As String In strArrayValue
                    If s.StartsWith("RootFolder=") Then

                        folderUrl = s.Substring(11)

                        Exit For
                    End If
                Next

            End If

            If Not String.IsNullOrEmpty(folderUrl) Then

                spFolder = GetFolderByUrl(folderUrl)

                If Not spFolder Is Nothing Then
                    itemName = spFolder.Name
                    itemUrl = spFolder.Url
                    ' Two forms of the folder URL are made. The one with "%2f"/"%2F" turned into
                    ' "/" is used for the ID lookup. The one returned has "%2f"/"%2F" removed.
                    itemUrl = itemUrl.Replace("%2f", "/")
                    itemUrl = itemUrl.Replace("%2F", "/")
                    ' The slash form of the folder URL is passed to GetListItemId with an empty
                    ' query, which makes it look the item up by path.
                    iTemId = GetListItemId("", Trim(itemUrl))
                    itemUrl = spFolder.Url
                    itemUrl = itemUrl.Replace("%2f", "")
                    itemUrl = itemUrl.Replace("%2F", "")
                End If

            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemFields()", "uriQuery=" & uriQuery, "folderURL=" & folderUrl, ex.Message)
        Finally
            ' The Finally block runs on success and after a logged exception, so the web and site
            ' behind any returned folder are disposed in both cases.
            If Not spFolder Is Nothing Then
                ' GetFolderByUrl opened the folder's web and its site; both are disposed once the
                ' folder has been read.
                Dim folderSite As SPSite = spFolder.ParentWeb.Site
                spFolder.ParentWeb.Dispose()
                folderSite.Dispose()
                spFolder = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Retrieves the folder instance using the folder URL. The caller disposes the folder's
    ''' ParentWeb and its Site.
    ''' </summary>
    Public Function GetFolderByUrl(ByVal folderUrl As String) As SPFolder
        ' Opens a new SPSite at _currentWeb.Url and its default web, then asks that web for the
        ' folder. An empty URL returns Nothing without opening anything. A logged failure also
        ' returns Nothing.
        Dim sPFolder As SPFolder
        Dim sPItem As SPListItem
        Dim itemId As String = ""
        Dim sPSite As SPSite = Nothing
        Dim sPWeb As SPWeb = Nothing
        sPFolder = Nothing
        sPItem = Nothing

        Try

            If folderUrl <> "" Then

                sPSite = New SPSite(_currentWeb.Url)
                If Not sPSite Is Nothing Then

                    sPWeb = sPSite.OpenWeb()

                    If Not sPWeb Is Nothing Then

                        sPFolder = sPWeb.GetFolder(folderUrl)

                    End If

                End If
            End If

        Catch ex As Exception
            'Writes to the Error Logs
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListFolderItemInstanceUsingURL()", ex.Message)
        Finally
            ' Without a folder to hand back, the web and site opened here are disposed here.
            If sPFolder Is Nothing Then
                ' When a folder is returned, the web and site stay open for the caller, as the
                ' summary requires.
                If Not sPWeb Is Nothing Then sPWeb.Dispose()
                If Not sPSite Is Nothing Then sPSite.Dispose()
            End If
            sPSite = Nothing
            sPWeb = Nothing
        End Try


        Return sPFolder
    End Function
    ''' <summary>
    ''' Retrieves the list item unique id based on the query url or the list item URL
    ''' </summary>
    Public Function GetListItemId(ByVal uriQuery As String, ByVal listUrl As String) As Integer

        'This function is used to get the list unique id based on the uriQuery

        Dim itemIdText As String
        ' Works in two modes. With a query, the ID is parsed from the text alone, without
        ' contacting SharePoint. With an empty query, listUrl is resolved to an item in a newly
        ' opened web. The result is 0 when nothing matches or when a logged error occurs.
        Dim sPItem As SPListItem
        Dim contextId As Integer = 0
        itemIdText = ""
        Dim sPSite As SPSite = Nothing
        Dim sPWeb As SPWeb = Nothing
        sPItem = Nothing

        Try

            If Not String.IsNullOrEmpty(uriQuery) Then

                If uriQuery.StartsWith("ID") Then
                    ' Assumes a three-character "ID=" prefix. For example, "ID=12&Source=x"
                    ' becomes "12&Source=x", which is cut to 12; non-numeric text makes CInt
                    ' throw, and the method returns 0.
                    itemIdText = uriQuery.Substring(3)
                    If itemIdText.Contains("&") Then
                        contextId = CInt(itemIdText.Substring(0, (itemIdText.IndexOf("&"))))
                    Else
                        contextId = CInt(itemIdText)
                    End If
                ElseIf uriQuery.Contains("p_ID") Or uriQuery.Contains("ID=") Or Not uriQuery.Contains("FolderCTID=") Then

                    Dim strArrayValue() As String = uriQuery.Split("&")
                    For Each s As String In strArrayValue
                        If s.StartsWith("p_ID") Then
                            If s.Contains("p_ID") Then
                                contextId = CInt(s.Substring(5))
                            End If
                            Exit For
                        ElseIf s.StartsWith("ID=") Then
                            If s.Contains("ID=") Then
                                contextId = CInt(s.Substring(3))
                            End If
                            Exit For
                        End If
                    Next
                End If
            Else
                If listUrl <> "" Then
                    sPSite = New SPSite(_currentWeb.Url)
                    If Not sPSite Is Nothing Then
                        sPWeb = sPSite.OpenWeb()
                        If Not sPWeb Is Nothing Then
                            ' Anything from the first "&" on is dropped before the path lookup.
                            If (listUrl.Contains("&")) Then
                                listUrl = listUrl.Substring(0, (listUrl.IndexOf("&")))
                            End If

                            sPItem = sPWeb.GetListItem(listUrl)
                            If Not sPItem Is Nothing Then
                                contextId = sPItem.ID
                            End If
                        End If
                    End If
                End If

            End If

        Catch ex As Exception
            'Writes to the Error Logs
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemUniqueID()", "URL=" & listUrl, ex.Message)
        Finally
            sPItem = Nothing
            ' The web and site opened for the path lookup are disposed on every exit path.
            If Not sPWeb Is Nothing Then sPWeb.Dispose()
            If Not sPSite Is Nothing Then sPSite.Dispose()
            sPWeb = Nothing
            sPSite = Nothing

        End Try

        Return contextId
    End Function
    ''' <summary>
    ''' Retrieves the list item name using the list item unique id
    ''' </summary>
    Public Function GetItemTitleById(ByVal uriQuery As String, ByVal contextID As Integer) As String
        'This function is used to get the list item Name based on the item ID
        Dim itemName As String = ""
        ' Checks the by-ID name cache first. On a miss, it loads the item from _currentList and
        ' tests whether its URL is an existing folder in a freshly opened web. If it is, the
        ' folder's name is returned and is not cached. Otherwise the name is chosen in this order:
        ' Name for a library item, then Title for a file, then Name for a folder. The chosen name
        ' is HTML-encoded and cached.
        Dim sPWeb As SPWeb = Nothing
        Dim item As SPListItem
        Dim bIsFolderRoot As Boolean
        Dim folder As SPFolder
        Dim uniqueItemListUrl As String

        Try
            If _itemNameById.ContainsKey(contextID) Then
                itemName = CStr(_itemNameById(contextID))
                Return itemName
            End If
            item = Nothing
            Try

                item = _currentList.GetItemById(contextID)

                ' Check item is whether a folder or file.
                bIsFolderRoot = False

                Try

                    uniqueItemListUrl = item.Url
                    ' The site is created inline without a variable; it is reached and disposed
                    ' through sPWeb.Site in the Finally block below.
                    sPWeb = New SPSite(_currentWeb.Url).OpenWeb()

                    folder = sPWeb.GetFolder(uniqueItemListUrl)

                    If Not folder Is Nothing Then
                        If folder.Exists = True Then
                            itemName = sPWeb.GetFolder(uniqueItemListUrl).Name
                            bIsFolderRoot = True
                        End If
                    End If

                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemTitleUsingUniqueID() - Getting list item Folder using ID", ex.Message, contextID)
                Finally
                    ' The web is disposed with the site it was opened from, also when the folder
                    ' lookup fails.
                    If Not sPWeb Is Nothing Then
                        Dim ownerSite As SPSite = sPWeb.Site
                        sPWeb.Dispose()
                        ownerSite.Dispose()
                        sPWeb = Nothing
                    End If
                End Try

                ' The folder name takes precedence; the item's own fields are used only when the
                ' folder test did not succeed.
                If Not item Is Nothing AndAlso bIsFolderRoot = False Then

                    If IsLibrary2(item.ParentList) Then
                        itemName = SPEncode.HtmlEncode(item.Name)
                    ElseIf item.FileSystemObjectType = SPFileSystemObjectType.File Then
                        itemName = SPEncode.HtmlEncode(item.Title)
                    ElseIf item.FileSystemObjectType = SPFileSystemObjectType.Folder Then
                        itemName = SPEncode.HtmlEncode(item.Name)
                    End If
                    _itemNameById.Add(contextID, itemName)
                End If

            Catch ex As Exception
                ' Only an exception with exactly this message maps to "<Item deleted>"; any other
                ' failure returns an empty name. Neither outcome is cached, so later calls for the
                ' same ID try SharePoint again.
                If ex.Message = "Value does not fall within the expected range." Then
                    itemName = "<Item deleted>"
                End If
                'Writes to the Error Logs
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemTitleUsingUniqueID() - Getting list item using ID", ex.Message, contextID)
            End Try
            contextID = 0
            item = Nothing
        Catch ex As Exception
            'Writes to the Error Logs
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemTitleUsingUniqueID()", ex.Message, uriQuery)
        End Try

        Return itemName
    End Function
    ''' <summary>
    ''' Retrieves the list item name based on the item URL
    ''' </summary>
    Public Function GetItemTitleByUrl(ByVal itemUrl As String) As String
        ' Checks the by-URL name cache, then looks the path up in a newly opened web and picks the
        ' name with the same library, file and folder rules as GetItemTitleById. An empty URL
        ' returns an empty name.
        Dim sPItem As SPListItem
        Dim itemName As String = ""
        Dim sPSite As SPSite = Nothing
        Dim sPWeb As SPWeb = Nothing
        sPItem = Nothing

        Try

            If itemUrl <> "" Then
                If _itemNameByUrl.ContainsKey(itemUrl) Then
                    itemName = CStr(_itemNameByUrl(itemUrl))
                Else
                    sPSite = New SPSite(_currentWeb.Url)
                    If Not sPSite Is Nothing Then
                        sPWeb = sPSite.OpenWeb()
                        If Not sPWeb Is Nothing Then
                            sPItem = sPWeb.GetListItem(itemUrl)
                            If Not sPItem Is Nothing Then
                                If IsLibrary2(sPItem.ParentList) Then
                                    itemName = SPEncode.HtmlEncode(sPItem.Name)
                                ElseIf sPItem.FileSystemObjectType = SPFileSystemObjectType.File Then
                                    itemName = SPEncode.HtmlEncode(sPItem.Title)
                                ElseIf sPItem.FileSystemObjectType = SPFileSystemObjectType.Folder Then
                                    itemName = SPEncode.HtmlEncode(sPItem.Name)
                                End If

                            End If

                            ' The entry is added whenever the web opened, even when the name is
                            ' empty, so later calls for the same URL skip SharePoint.
                            _itemNameByUrl.Add(itemUrl, itemName)
                            sPItem = Nothing
                        End If
                        ' Setting the objects to Nothing right after disposing them keeps the
                        ' Finally block from disposing them a second time.
                        If Not sPWeb Is Nothing Then sPWeb.Dispose()
                        sPWeb = Nothing
                    End If
                    If Not sPSite Is Nothing Then sPSite.Dispose()
                    sPSite = Nothing
                End If
            End If
        Catch ex As Exception
            ' Only this exact file-not-found message yields "<Item deleted>", and that marker is
            ' not cached.
            If ex.Message = "The system cannot find the file specified. (Exception from HRESULT: 0x80070002)" Then
                itemName = "<Item deleted>"
            End If
            'Writes to the Error Logs
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemTitleUsingURL()", ex.Message)
        Finally
            If Not sPWeb Is Nothing Then sPWeb.Dispose()
            If Not sPSite Is Nothing Then sPSite.Dispose()
            sPSite = Nothing
            sPWeb = Nothing
            sPItem = Nothing
        End Try

        Return itemName

    End Function
    ''' <summary>
    ''' Retrieves the list item URL using the list item unique id
    ''' </summary>
    Public Function GetItemUrlById(ByVal uriQuery As String, ByVal contextID As Integer) As String
        'This function is used to get the list item URL based on the item ID
        Dim itemURL As String = ""
        ' Checks _itemUrlCache by integer ID before loading the item from _currentList.
        ' GetItemUrlByUrl uses String keys in the same cache, so ID keys and path keys sit side by
        ' side.
        Dim item As SPListItem

        Try
            If _itemUrlCache.ContainsKey(contextID) Then
                itemURL = CStr(_itemUrlCache(contextID))
                Return itemURL
            End If
            item = Nothing
            Try

                item = _currentList.GetItemById(contextID)

                If Not item Is Nothing Then
                    ' Stored URLs are HTML-encoded, for example "&" becomes "&amp;".
                    itemURL = SPEncode.HtmlEncode(item.Url)
                    _itemUrlCache.Add(contextID, itemURL)
                End If

            Catch ex As Exception
                ' A missing ID surfaces as this exact message and gives "<Item deleted>", which
                ' RecordVisit keeps without a leading "/" and without writing an ID.
                If ex.Message = "Value does not fall within the expected range." Then
                    itemURL = "<Item deleted>"
                End If
                'Writes to the Error Logs
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemURLUsingUniqueID() - Getting list item URL using ID", ex.Message, contextID)
            End Try
            contextID = 0
            item = Nothing
        Catch ex As Exception
            'Writes to the Error Logs
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemURLUsingUniqueID()", ex.Message, uriQuery)
        End Try

        Return itemURL
    End Function
    ''' <summary>
    ''' Retrieves the list item URL based on the item URL
    ''' </summary>
    Public Function GetItemUrlByUrl(ByVal itemUrl As String) As String
        'This function is used to get the list item URL based on the uriStem
        Dim sPItem As SPListItem
        ' Resolves a path to the item's HTML-encoded URL and caches the result under the path. An
        ' empty path returns an empty string.
        Dim resultUrl As String = ""
        Dim sPSite As SPSite = Nothing
        Dim sPWeb As SPWeb = Nothing
        sPItem = Nothing

        Try

            If itemUrl <> "" Then
                If _itemUrlCache.ContainsKey(itemUrl) Then
                    resultUrl = CStr(_itemUrlCache(itemUrl))
                Else
                    sPSite = New SPSite(_currentWeb.Url)
                    If Not sPSite Is Nothing Then
                        sPWeb = sPSite.OpenWeb()
                        If Not sPWeb Is Nothing Then
                            sPItem = sPWeb.GetListItem(itemUrl)
                            If Not sPItem Is Nothing Then
                                resultUrl = SPEncode.HtmlEncode(sPItem.Url)
                            End If


                            ' Cached even when GetListItem returned Nothing, so an empty result is
                            ' remembered for that path.
                            _itemUrlCache.Add(itemUrl, resultUrl)

                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Only this exact file-not-found message maps to "<Item deleted>"; that result is not
            ' cached.
            If ex.Message = "The system cannot find the file specified. (Exception from HRESULT: 0x80070002)" Then
                resultUrl = "<Item deleted>"
            End If
            'Writes to the Error Logs
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemURLUsingURL()", ex.Message)
        Finally
            If Not sPWeb Is Nothing Then sPWeb.Dispose()
            If Not sPSite Is Nothing Then sPSite.Dispose()
            sPSite = Nothing
            sPWeb = Nothing
            sPItem = Nothing
        End Try

        Return resultUrl

    End Function
#End Region
End Class
