' Resolves SharePoint list items that audit report entries point to into an item ID, a display
' title or an HTML-encoded URL. The URL-based lookups open a new SPSite and SPWeb from _web.Url on
' each cache miss and dispose both before returning. The ID-based lookups read straight from
' _list. Results are kept in _titleByUrlCache, _folderCache and _urlCache, so repeated lookups
' skip SharePoint. Every failure is logged and swallowed, and the caller gets "" or 0 rather than
' an exception, so _web, and _list for the ID methods, must be set before any call.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Utilities
Imports Pelvera.Office.Application.Logging

Partial Public Class AuditReportBuilder
    Implements IPermissionReporter

#Region "Fields & Properties"

#End Region

#Region "Get ListItemUniqueID"

    ''' <summary>
    ''' Function to Get List Item UniqueID
    ''' </summary>
    ''' <returns>List item ID</returns>
    Public Function GetListItemId(ByVal sTempURL As String, ByVal sURL As String) As Integer

        ' Works in one of two modes. When sTempURL is non-empty, the ID is parsed from that
        ' query-string text without touching SharePoint. Otherwise sURL is resolved through a
        ' freshly opened web. The result is 0 when nothing matches or any step throws.
        Dim sSplit As String = ""
        Dim sSplitID As String
        Dim listItemUniqueID As Integer = 0
        sSplitID = ""
        Dim SPSite As SPSite = Nothing
        Dim SPWeb As SPWeb = Nothing
        Dim spListItem As SPListItem = Nothing
        Try
            If Not String.IsNullOrEmpty(sTempURL) Then
                If sTempURL.StartsWith("ID") Then
                    ' Substring(3) skips a three-character prefix such as "ID=", and the value
                    ' ends at the first "&". For example, "ID=42&Source=x" becomes "42" and then
                    ' 42.
                    sSplitID = sTempURL.Substring(3)
                    If sSplitID.Contains("&") Then
                        listItemUniqueID = CInt(sSplitID.Substring(0, sSplitID.IndexOf("&")))
                    Else
                        listItemUniqueID = CInt(sSplitID)
                    End If
                ElseIf sTempURL.Contains("p_ID") Or sTempURL.Contains("ID=") Or sTempURL.Contains("FolderCTID=") = False Then
                    ' Only the first segment that starts with "p_ID" or "ID=" is used. A segment
                    ' such as "FolderCTID=..." starts with neither and is passed over. For
                    ' example, "RootFolder=x&p_ID=17" yields 17, and a string with neither prefix
                    ' yields 0.
                    For Each sSplit In sTempURL.Split("&"c)
                        If sSplit.StartsWith("p_ID") = True Then
                            If sSplit.Contains("p_ID") = True Then
                                ' Substring(5) skips "p_ID" and the character after it, normally
                                ' "=". CInt throws on non-numeric text, and the outer Catch then
                                ' leaves the result at 0.
                                listItemUniqueID = CInt(sSplit.Substring(5))
                            End If
                            Exit For
                        ElseIf sSplit.StartsWith("ID=") = True Then
                            If sSplit.Contains("ID=") = True Then
                                listItemUniqueID = CInt(sSplit.Substring(3))
                            End If
                            Exit For
                        End If
                    Next
                End If
            Else
                ' In VB a Nothing string compares equal to "", so a null sURL also skips the
                ' lookup and returns 0.
                If sURL <> "" Then
                    SPSite = New SPSite(_web.Url)
                    If SPSite IsNot Nothing Then
                        SPWeb = SPSite.OpenWeb()
                        If SPWeb IsNot Nothing Then
                            ' Only the part before the first "&" reaches GetListItem, so trailing
                            ' query parameters do not break the lookup.
                            If sURL.Contains("&") Then
                                sURL = sURL.Substring(0, sURL.IndexOf("&"))
                            End If
                            spListItem = SPWeb.GetListItem(sURL)
                            If spListItem IsNot Nothing Then
                                listItemUniqueID = spListItem.ID
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' The logged URL is sURL as it stood when the exception occurred, and it may already
            ' have been cut at the "&".
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemUniqueID()", "URL=" & sURL, ex.Message)
        Finally
            ' The web is disposed before its site. Both were created in this method, so nothing
            ' owned by the caller is released here.
            spListItem = Nothing
            If SPWeb IsNot Nothing Then SPWeb.Dispose()
            If SPSite IsNot Nothing Then SPSite.Dispose()
            SPWeb = Nothing
            SPSite = Nothing
        End Try
        Return listItemUniqueID
    End Function

#End Region

#Region "Get ListItemTitleUsingURL"

    ''' <summary>
    ''' Function to obtain the ListItem Title using the ListItemURL
    ''' </summary>
    ''' <returns>ListItem Title</returns>
    Public Function GetListItemTitleFromUrl(ByVal sListItemURL As String) As String
        ' Titles are stored in _titleByUrlCache under the exact URL text. This includes an empty
        ' title when the URL resolves to no item, so later calls with the same text return without
        ' opening SharePoint.
        Dim retListItemTitle As String = ""
        Dim SPSite As SPSite = Nothing
        Dim SPWeb As SPWeb = Nothing
        Dim ListItem As SPListItem = Nothing
        Try
            If sListItemURL <> "" Then
                If _titleByUrlCache.ContainsKey(sListItemURL) = True Then
                    retListItemTitle = CStr(_titleByUrlCache(sListItemURL))
                Else
                    SPSite = New SPSite(_web.Url)
                    If SPSite IsNot Nothing Then
                        SPWeb = SPSite.OpenWeb()
                        If SPWeb IsNot Nothing Then
                            ListItem = SPWeb.GetListItem(sListItemURL)
                            If ListItem IsNot Nothing Then
                                ' The library check takes precedence over the item type. Library
                                ' entries use Name, other files use Title, folders use Name, and
                                ' any other object type leaves the title empty. Each value is
                                ' HTML-encoded before it is returned or cached.
                                If (IsLibrary2(ListItem.ParentList)) Then
                                    retListItemTitle = SPEncode.HtmlEncode(ListItem.Name)
                                Else
                                    If ListItem.FileSystemObjectType = SPFileSystemObjectType.File Then
                                        retListItemTitle = SPEncode.HtmlEncode(ListItem.Title)
                                    ElseIf ListItem.FileSystemObjectType = SPFileSystemObjectType.Folder Then
                                        retListItemTitle = SPEncode.HtmlEncode(ListItem.Name)
                                    End If
                                End If
                            End If
                            ' This line runs only when GetListItem returned without throwing, so a
                            ' lookup that failed with an exception is attempted again on the next
                            ' call.
                            _titleByUrlCache.Add(sListItemURL, retListItemTitle)
                            ListItem = Nothing
                        End If
                        ' The objects are disposed here and the variables cleared, so the Finally
                        ' block has nothing left to release twice.
                        If SPWeb IsNot Nothing Then SPWeb.Dispose()
                        SPWeb = Nothing
                    End If
                    If SPSite IsNot Nothing Then SPSite.Dispose()
                    SPSite = Nothing
                End If
            End If
        Catch ex As Exception
            ' Only this exact message marks the item as deleted. Any other failure returns the
            ' title as it stood before the throw, which is usually empty.
            If ex.Message = "The system cannot find the file specified. (Exception from HRESULT: 0x80070002)" Then
                retListItemTitle = "<Item deleted>"
            End If
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemTitleUsingURL()", ex.Message)
        Finally
            If SPWeb IsNot Nothing Then SPWeb.Dispose()
            If SPSite IsNot Nothing Then SPSite.Dispose()
            SPSite = Nothing
            SPWeb = Nothing
            ListItem = Nothing
        End Try
        Return retListItemTitle
    End Function

#End Region

#Region "Get ListItemTitleUsingUniqueID"

    ''' <summary>
    ''' Function to obtain the ListItem Title using the ListItemUniqueID
    ''' </summary>
    ''' <returns>ListItem Title</returns>
    Public Function GetListItemTitleById(ByVal sListItemURL As String, ByVal nListItemUniqueID As Integer) As String
        Dim sateway As String
        Dim retListItemTitle As String = ""
        Dim SPWeb As SPWeb = Nothing
        Try
            ' The cache is keyed by item ID alone and filled from _list, so its entries only make
            ' sense for that list. sListItemURL is used only in the outer error log.
            If _folderCache.ContainsKey(nListItemUniqueID) = True Then
                retListItemTitle = CStr(_folderCache(nListItemUniqueID))
            Else
                Dim listItem As SPListItem = Nothing
                Try
                    ' GetItemById throws when no item has that ID. The Catch below turns that case
                    ' into "<Item deleted>".
                    listItem = _list.GetItemById(nListItemUniqueID)
                    Dim NotFound As Boolean = False
                    Dim folder As SPFolder
                    Try
                        Dim sURL As String = listItem.Url
                        ' The SPSite created here can only be reached through SPWeb.Site. That is
                        ' why the Finally block disposes it from there, after the web.
                        SPWeb = New SPSite(_web.Url).OpenWeb()
                        folder = SPWeb.GetFolder(sURL)
                        If folder IsNot Nothing Then
                            ' When a folder exists at the item's URL, its name is taken without
                            ' HTML encoding and NotFound is set to True. Despite its name, True
                            ' means the folder was found, and the item-based title below is
                            ' skipped.
                            If folder.Exists Then
                                retListItemTitle = SPWeb.GetFolder(sURL).Name
                                NotFound = True
                            End If
                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemTitleUsingUniqueID() - Getting list item Folder using ID", ex.Message, nListItemUniqueID)
                    Finally
                        If SPWeb IsNot Nothing Then
                            Dim ownerSite As SPSite = SPWeb.Site
                            SPWeb.Dispose()
                            ownerSite.Dispose()
                            SPWeb = Nothing
                        End If
                    End Try
                    ' This is also reached when the folder probe threw, so the item path acts as
                    ' the fallback. Only titles produced here go into _folderCache, so folder
                    ' names found above are fetched again on every call.
                    If listItem IsNot Nothing Then
                        If Not NotFound Then
                            If (IsLibrary2(listItem.ParentList)) Then
                                retListItemTitle = SPEncode.HtmlEncode(listItem.Name)
                            Else
                                If listItem.FileSystemObjectType = SPFileSystemObjectType.File Then
                                    retListItemTitle = SPEncode.HtmlEncode(listItem.Title)
                                ElseIf listItem.FileSystemObjectType = SPFileSystemObjectType.Folder Then
                                    retListItemTitle = SPEncode.HtmlEncode(listItem.Name)
                                End If
                            End If
                            _folderCache.Add(nListItemUniqueID, retListItemTitle)
                        End If
                    End If
                Catch ex As Exception
                    ' The item is reported deleted only when GetItemById fails with this exact
                    ' message. Nothing is cached, so the same ID is retried next time.
                    If ex.Message = "Value does not fall within the expected range." Then
                        retListItemTitle = "<Item deleted>"
                    End If
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemTitleUsingUniqueID() - Getting list item using ID", ex.Message, nListItemUniqueID)
                End Try
                nListItemUniqueID = 0
                listItem = Nothing
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemTitleUsingUniqueID()", ex.Message, sListItemURL)
        End Try
        sateway = retListItemTitle
        Return sateway
    End Function

#End Region

#Region "Get ListItemURLUsingUniqueID"

    ''' <summary>
    ''' Function to Get the ListItem URL Using UniqueID 
    ''' </summary>
    ''' <returns>ListItem URL</returns>
    Public Function GetListItemUrlById(ByVal sListItemURL As String, ByVal nListItemUniqueID As Integer) As String
        Dim sateway As String
        Dim retListItemURL As String = ""
        Try
            ' _urlCache is shared with GetListItemUrlFromUrl, which stores string keys. An Integer
            ' key never equals a string key, so ID 5 and the URL text "5" are separate entries.
            If _urlCache.ContainsKey(nListItemUniqueID) = True Then
                retListItemURL = CStr(_urlCache(nListItemUniqueID))
            Else
                Dim listItem As SPListItem = Nothing
                Try
                    listItem = _list.GetItemById(nListItemUniqueID)
                    If listItem IsNot Nothing Then
                        ' The cached value is the item's URL as returned by listItem.Url,
                        ' HTML-encoded once before it is stored.
                        retListItemURL = SPEncode.HtmlEncode(listItem.Url)
                        _urlCache.Add(nListItemUniqueID, retListItemURL)
                    End If
                Catch ex As Exception
                    ' "<Item deleted>" is returned but not cached, so a missing ID is looked up
                    ' again on every call.
                    If ex.Message = "Value does not fall within the expected range." Then
                        retListItemURL = "<Item deleted>"
                    End If
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemURLUsingUniqueID() - Getting list item URL using ID", ex.Message, nListItemUniqueID)
                End Try
                nListItemUniqueID = 0
                listItem = Nothing
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemURLUsingUniqueID()", ex.Message, sListItemURL)
        End Try
        sateway = retListItemURL
        Return sateway
    End Function

#End Region

#Region "Get ListItemUrlUsingURL"

    ''' <summary>
    ''' Function to obtain the ListItem URL using the ListItemURL
    ''' </summary>
    ''' <returns>ListItem URL</returns>
    Public Function GetListItemUrlFromUrl(ByVal sListItemURL As String) As String
        ' This follows the same flow as GetListItemTitleFromUrl but returns the encoded URL. Here
        ' the web and site are released only in the Finally block.
        Dim retListItemURL As String = ""
        Dim SPSite As SPSite = Nothing
        Dim SPWeb As SPWeb = Nothing
        Dim ListItem As SPListItem = Nothing
        Try
            If sListItemURL <> "" Then
                If _urlCache.ContainsKey(sListItemURL) = True Then
                    retListItemURL = CStr(_urlCache(sListItemURL))
                Else
                    SPSite = New SPSite(_web.Url)
                    If SPSite IsNot Nothing Then
                        SPWeb = SPSite.OpenWeb()
                        If SPWeb IsNot Nothing Then
                            ListItem = SPWeb.GetListItem(sListItemURL)
                            If ListItem IsNot Nothing Then
                                retListItemURL = SPEncode.HtmlEncode(ListItem.Url)
                            End If
                            ' An empty string is cached when the URL names no item, so later calls
                            ' with that text return "" without a new lookup.
                            _urlCache.Add(sListItemURL, retListItemURL)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' As in the title lookup, only this exact message produces "<Item deleted>". Other
            ' failures return "" and leave the cache unchanged.
            If ex.Message = "The system cannot find the file specified. (Exception from HRESULT: 0x80070002)" Then
                retListItemURL = "<Item deleted>"
            End If
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetListItemURLUsingURL()", ex.Message)
        Finally
            If SPWeb IsNot Nothing Then SPWeb.Dispose()
            If SPSite IsNot Nothing Then SPSite.Dispose()
            SPSite = Nothing
            SPWeb = Nothing
            ListItem = Nothing
        End Try
        Return retListItemURL
    End Function

#End Region


End Class
