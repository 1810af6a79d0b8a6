' Checks SharePoint web application, site, list and library URLs, maps user, group and audit
' values to names, turns SPChange records into report text, builds CAML where clauses over
' workflow status fields, and loads page-hit usage into SQL tables for reports.
' CheckAuditSettings2 compares the names AuditMaskToString emits with the mask AuditEventToMask
' picks, and GetSPChangeDetails gets its event text from GetSPChangesDescription2, which hands
' each change kind to its own description function. WorkflowQueryBuilder keeps the status number
' in a shared field that SetWorkflowStatus fills before the field conditions are paired and
' folded. SiteHitsCollector reads a stored monthly table and current-day usage, writes both as SQL
' tables over the caller's connection, then merges daily hits into month columns through the
' shared htDates windows and MonthColumnNames list. Most methods log failures through the error
' log writer and answer False, empty text or the raw ID instead of throwing.
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Workflow
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging
Imports Pelvera.Office.Application.UI

''' <summary>
''' Holds no instance state: every member is Shared, and the three Shared fields below are seen by
''' every caller in the process.
''' </summary>
Public Class CommonFunctions2
    ''' <summary>
    ''' Month column labels of the form "Mon-YYYY" that AddDailyHitsIntoMonthlyHitsTable has put
    ''' into a monthly hits table. It only grows, is shared by every SiteHitsCollector, and when
    ''' reportExport is False it decides which month columns taken from the stored table are kept.
    ''' </summary>
    Public Shared MonthColumnNames As ArrayList = New ArrayList
    ''' <summary>
    ''' When ColumnFilterPrimary or ColumnFilterSecondary is non-empty,
    ''' ConstructQueryToSumColumnValues adds no columns and answers "()".
    ''' </summary>
    Public Shared ColumnFilterPrimary As String = ""
    Public Shared ColumnFilterSecondary As String = ""

    ''' <summary>
    ''' Answers True when the URL, with a trailing slash added, equals case-insensitively the
    ''' response URI of Central Administration or of an online web application for the zone the URL
    ''' maps to. With silent False each failure shows a message box and is logged; any runtime error
    ''' goes to ErrHandler and yields False.
    ''' </summary>
    Public Shared Function IsValidWebApplication2(ByVal url As String, Optional ByVal silent As Boolean = False) As Boolean
        On Error GoTo ErrHandler

        Dim strMessage As String = "Please ensure the following:" & vbCrLf & vbCrLf & "- URL is a valid web application URL." & vbCrLf & "- web application is extended." & vbCrLf & "- Currently logged on user account must be an Application Pool user account or" & vbCrLf & "  must be a member of Administrators group in SharePoint Server and Database Server"
        IsValidWebApplication2 = False
        Dim webApp As SPWebApplication
        Dim webApps As SPWebApplicationCollection
        Dim strUrl As String
        ' Resolved before the empty check, so an empty URL is passed to the zone helper too; an
        ' exception there goes to ErrHandler, which reports a connection failure rather than the
        ' empty-URL message.
        Dim zone As SPUrlZone = CommonFunctions.FindUrlZone(url)

        If url = "" Then
            If Not silent Then
                MsgBox("Please select or enter a valid URL.", MsgBoxStyle.Exclamation, Common.Product._shortName)
            End If
            Return False
        End If
        ' The scheme test ignores case and surrounding spaces. Here the bad format is logged only
        ' when silent is False, whereas IsValidUrl logs it every time.
        If Not LCase(Trim(url)).StartsWith("http://") And Not LCase(Trim(url)).StartsWith("https://") Then
            If Not silent Then
                MsgBox("Invalid URI. The format of the URL could not be determined.", MsgBoxStyle.Exclamation, Common.Product._shortName)
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidWebApplication()", "Invalid URI. The format of the URL could not be determined. - " + url)
            End If
            Return False
        End If

        strUrl = url
        ' The input gets a trailing slash so it can match a web application root URI, which
        ' carries one; an input already ending in "/" is left as is.
        strUrl = CStr(IIf(strUrl.EndsWith("/"), strUrl, strUrl + "/"))
        If SPWebService.ContentService IsNot Nothing Then
            ' Central Administration is checked on its own because it is not one of the
            ' ContentService web applications.
            If LCase(SPAdministrationWebApplication.Local.GetResponseUri(zone).ToString) = LCase(strUrl) Then
                IsValidWebApplication2 = True
            Else
                webApps = SPWebService.ContentService.WebApplications
                For Each webApp In webApps
                    ' Nothing and offline entries are skipped; the first online match ends the
                    ' loop, and with no match the result keeps the False set at the top.
                    If webApp IsNot Nothing AndAlso webApp.Status = SPObjectStatus.Online AndAlso LCase(webApp.GetResponseUri(zone).ToString) = LCase(strUrl) Then
                        IsValidWebApplication2 = True
                        Exit For
                    End If
                Next
            End If
        Else
            ' Without a content service no comparison can be made, so the result is False and the
            ' usual failure message follows.
            IsValidWebApplication2 = False
        End If

        ' Only failure shows UI; a True result returns quietly whatever silent is.
        If Not IsValidWebApplication2 AndAlso Not silent Then
            MsgBox("Unable to connect to '" + strUrl + "'. " + strMessage, MsgBoxStyle.Exclamation, Common.Product._shortName)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidWebApplication()", "Unable to connect to '" + strUrl + "'. Please ensure the following: URL is a valid web application URL.")
        End If
        Exit Function

' Reached for any runtime error after On Error GoTo; if the error came before strUrl was set, the
' message names an empty URL.
ErrHandler:
        If Not silent Then
            MsgBox("Unable to connect to '" + strUrl + "'." & vbCrLf & "Please ensure the following:" & vbCrLf & "- URL is a valid web application URL." & vbCrLf & "- web application is extended.", MsgBoxStyle.Exclamation, Common.Product._shortName)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidWebApplication()", Err.Description)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Opens the site for the URL and answers True only when the web has a template, a
    ''' Configuration other than -1, and a Url equal to the input (minus one trailing slash)
    ''' ignoring case. Messages appear only when showMessage is True, owned by ownerForm when one is
    ''' given; failures are logged either way.
    ''' </summary>
    Public Shared Function IsValidUrl(ByVal url As String, Optional ByVal silent As Boolean = False, Optional ByVal showMessage As Boolean = False, Optional ByVal ownerForm As FormView = Nothing) As Boolean
        On Error GoTo ErrHandler

        Dim strMessage As String = "Please ensure the following:" & vbCrLf & vbCrLf & "- Valid site URL" & vbCrLf & "- Basic rights (View Pages, Browse Directories) are enabled for the corresponding web application" & vbCrLf & "- Currently logged on user account has basic rights (View Pages, Browse Directories) in the respective site" & vbCrLf & "- Currently logged on user account must be an Application Pool user account or must be a member of" & vbCrLf & "  Administrators group in SharePoint Server and Database Server"
        Dim objWeb As SPWeb

        If Trim(url) = "" Then
            If showMessage Then
                If ownerForm IsNot Nothing Then
                    MessageBox.Show(ownerForm, "Please select or enter a valid URL.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    MsgBox("Please select or enter a valid URL.", MsgBoxStyle.Exclamation, Common.Product._shortName)
                End If
            End If
            Return False
        End If
        If Not LCase(Trim(url)).StartsWith("http://") And Not LCase(Trim(url)).StartsWith("https://") Then
            If showMessage Then
                If ownerForm IsNot Nothing Then
                    MessageBox.Show(ownerForm, "Invalid URI. The format of the URL could not be determined.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    MsgBox("Invalid URI. The format of the URL could not be determined.", MsgBoxStyle.Exclamation, Common.Product._shortName)
                End If
            End If
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidURL()", "Invalid URI. The format of the URL could not be determined. - " + url)
            Return False
        End If

        ' Only one trailing slash is removed, so the text can match SPWeb.Url, which has none; an
        ' input ending "/site/" compares as ending "/site".
        If url.EndsWith("/") Then
            url = Mid(url, 1, Len(url) - 1)
        End If
        ' SPSite finds the site collection from any URL under it and OpenWeb opens the web that
        ' URL belongs to, so a deeper URL still opens a web; the Url comparison below then refuses
        ' it because the texts differ.
        Dim objSite As SPSite = New SPSite(Trim(url))
        objWeb = objSite.OpenWeb
        ' An empty WebTemplate or a Configuration of -1 makes the result False.
        If objWeb.WebTemplate = "" OrElse objWeb.Configuration = -1 Then
            IsValidUrl = False
        Else
            IsValidUrl = True
        End If
        ' A URL that opens a web but differs from that web's own Url, such as a host alias, is
        ' logged with both values and refused, so callers end up using the web's own address.
        If IsValidUrl AndAlso Not url.Equals(objWeb.Url, StringComparison.InvariantCultureIgnoreCase) Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidUrl", "It seems to be an internal URL. Prefer using Public URL configured in AAM", url, objWeb.Url)
            IsValidUrl = False
        End If
        ' The web is closed and disposed before the site, and both are released before any message
        ' box is shown.
        If objWeb IsNot Nothing Then
            objWeb.Close()
            objWeb.Dispose()
            objWeb = Nothing
        End If
        objSite.Dispose()
        objSite = Nothing
        If Not IsValidUrl Then
            If showMessage Then
                If ownerForm IsNot Nothing Then
                    MessageBox.Show(ownerForm, "Unable to connect to '" + Trim(url) + "'. " + strMessage, Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    MsgBox("Unable to connect to '" + Trim(url) + "'. " + strMessage, MsgBoxStyle.Exclamation, Common.Product._shortName)
                End If
            End If
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidURL()", "Unable to connect to '" + Trim(url) + "'. Invalid URL.")
        End If
        Exit Function

' Only the site is disposed here; the message and log match the normal failure path, so callers
' see the same outcome for an exception and for an unusable site.
ErrHandler:
        If objSite IsNot Nothing Then
            objSite.Dispose()
            objSite = Nothing
        End If
        If showMessage Then
            If ownerForm IsNot Nothing Then
                MessageBox.Show(ownerForm, "Unable to connect to '" + Trim(url) + "'. " + strMessage, Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                MsgBox("Unable to connect to '" + Trim(url) + "'. " + strMessage, MsgBoxStyle.Exclamation, Common.Product._shortName)
            End If
        End If
        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidURL()", "Unable to connect to '" + Trim(url) + "'. Invalid URL.")
        Return False
    End Function

    ''' <summary>
    ''' Quiet form of the template and configuration test: no format check, no message box and no
    ''' comparison with the web's own Url, so an alias that opens the web passes. Errors are logged
    ''' with their number, text and the URL, and answer False.
    ''' </summary>
    Public Shared Function IsValidWeb2(ByVal url As String) As Boolean
        On Error GoTo ErrHandler

        If url = "" Then
            Return False
        End If
        Dim objSite As SPSite = New SPSite(url)
        Dim objWeb As SPWeb = objSite.OpenWeb
        ' Same rule as IsValidUrl: an empty template or Configuration -1 fails, after both objects
        ' are released.
        If objWeb.WebTemplate = "" OrElse objWeb.Configuration = -1 Then
            If objWeb IsNot Nothing Then
                objWeb.Close()
                objWeb.Dispose()
                objWeb = Nothing
            End If
            objSite.Dispose()
            Return False
        End If
        If objWeb IsNot Nothing Then
            objWeb.Close()
            objWeb.Dispose()
            objWeb = Nothing
        End If
        objSite.Dispose()
        Return True

' objWeb is still Nothing when the SPSite constructor or OpenWeb failed, so only what was actually
' opened is released.
ErrHandler:
        If objWeb IsNot Nothing Then
            objWeb.Close()
            objWeb.Dispose()
            objWeb = Nothing
        End If
        If objSite IsNot Nothing Then
            objSite.Dispose()
        End If
        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidWeb()", Err.Number & vbTab & Err.Description & vbTab & url)
        Return False
    End Function

    ''' <summary>
    ''' Answers True when a list in the web that the URL opens has a parent web URL plus root folder
    ''' URL equal to the input, ignoring case. Messages appear only when silent is False and
    ''' showMessage is True; every failure is logged and answers False.
    ''' </summary>
    Public Shared Function IsValidList2(ByVal url As String, Optional ByVal silent As Boolean = False, Optional ByVal showMessage As Boolean = True) As Boolean
        Dim strMessage As String
        Dim bValid As Boolean
        Dim listName As String
        Dim objList As SPList
        Dim objLists As SPListCollection
        Dim listUrl As String
        Dim webUrl As String
        Dim objWeb As SPWeb

        If Trim(url) = "" Then
            If Not silent And showMessage Then
                MsgBox("Please select or enter a valid url.", MsgBoxStyle.Exclamation, Common.Product._shortName)
            End If
            bValid = False
        Else
            ' All trailing slashes are removed first, so inputs ending "/Lists/Tasks/" and
            ' "/Lists/Tasks" compare alike in the loop below.
            url = url.TrimEnd("/"c)
            If Not LCase(Trim(url)).StartsWith("http://") And Not LCase(Trim(url)).StartsWith("https://") Then
                If Not silent And showMessage Then
                    MsgBox("Invalid URI. The format of the URL could not be determined.", MsgBoxStyle.Exclamation, Common.Product._shortName)
                End If
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidList()", "Invalid URI. The format of the URL could not be determined. - " + url)
                bValid = False
            Else
                listUrl = url
                objWeb = Nothing
                webUrl = url
                strMessage = "Please ensure the following:" & vbCrLf & vbCrLf & "- Valid list URL" & vbCrLf & "- Basic rights (View Pages, Browse Directories) are enabled for the corresponding web application" & vbCrLf & "- Currently logged on user account has basic rights (View Pages, Browse Directories) in the respective site" & vbCrLf & "- Currently logged on user account must be an Application Pool user account or must be a member of" & vbCrLf & "  Administrators group in SharePoint Server and Database Server"
                Try
                    ' Trace for an input ending "/site/Lists/Tasks": the first If leaves webUrl
                    ' unchanged, listName becomes "Tasks", a slash is appended and then cut off
                    ' again, so webUrl ends equal to the input.
                    webUrl = listUrl
                    If webUrl.EndsWith("/") Then
                        webUrl = Mid(listUrl, 1, listUrl.Length - 1)
                    End If
                    listName = Mid(webUrl, InStrRev(webUrl, "/") + 1)
                    If Not webUrl.EndsWith("/") Then
                        webUrl += "/"
                    End If
                    webUrl = Mid(webUrl, 1, InStrRev(webUrl, "/") - 1)
                    ' SPSite is built from the list URL itself and OpenWeb resolves the web that
                    ' holds it, so no separate web URL has to be derived.
                    objWeb = New SPSite(webUrl).OpenWeb
                    If objWeb IsNot Nothing Then
                        objLists = objWeb.Lists
                        If objLists IsNot Nothing Then
                            For Each objList In objLists
                                ' ParentWeb.Url has no trailing slash and RootFolder.Url is
                                ' relative, such as "Lists/Tasks", so joining them with "/" gives
                                ' the full list URL to compare with the trimmed input.
                                If LCase(objList.ParentWeb.Url + "/" + objList.RootFolder.Url) = LCase(url) Then
                                    ' The site is taken from the web before the web is disposed so
                                    ' it can still be disposed afterwards; returning from inside
                                    ' the loop skips the cleanup that follows the loop.
                                    Dim objSite As SPSite = objWeb.Site
                                    objWeb.Close()
                                    objWeb.Dispose()
                                    objSite.Dispose()
                                    Return True
                                End If
                            Next
                        End If
                    End If
                    If objWeb IsNot Nothing Then
                        objWeb.Close()
                        objWeb.Dispose()
                        objWeb = Nothing
                    End If
                    If Not silent And showMessage Then
                        MsgBox("Unable to connect to '" + Trim(url) + "'. " + strMessage, MsgBoxStyle.Exclamation, Common.Product._shortName)
                    End If
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidList()", "Unable to connect to '" + Trim(url) + "'. Invalid list URL.")
                    bValid = False
                Catch ex As Exception
                    ' Any failure while opening the web or walking its lists ends here: the
                    ' exception text and URL are logged and the web is released.
                    If Not silent And showMessage Then
                        MsgBox("Unable to connect to '" + Trim(url) + "'. " + strMessage, MsgBoxStyle.Exclamation, Common.Product._shortName)
                    End If
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidList()", ex.Message + vbTab + url)
                    If objWeb IsNot Nothing Then
                        objWeb.Close()
                        objWeb.Dispose()
                        objWeb = Nothing
                    End If
                    bValid = False
                End Try
            End If
        End If
        Return bValid
    End Function

    ''' <summary>
    ''' Answers the title of the web the URL opens, "" when opening it or reading the title fails,
    ''' and Nothing when the URL is empty. Errors are logged with the URL.
    ''' </summary>
    Public Shared Function GetCentralAdminName2(ByVal url As String) As String
        On Error Resume Next

        GetCentralAdminName2 = Nothing
        If url <> "" Then
            Err.Clear()
            ' Under On Error Resume Next a failed open leaves objWeb Nothing and is recorded only
            ' in Err, which is why Err is cleared just before and checked right after.
            Dim objWeb As SPWeb = New SPSite(url).OpenWeb
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetCentralAdminName()", Err.Number & vbTab & Err.Description & vbTab & url)
                Return ""
            End If
            Err.Clear()
            GetCentralAdminName2 = objWeb.Title
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetCentralAdminName()", Err.Number & vbTab & Err.Description & vbTab & url)
                GetCentralAdminName2 = ""
            End If
            ' The site is reached through the web and disposed first, then the web; both came from
            ' the one inline New SPSite, which has no other reference.
            If objWeb IsNot Nothing Then
                objWeb.Site.Dispose()
                objWeb.Close()
                objWeb.Dispose()
                objWeb = Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Adds one to webCount for objWeb and recurses into each child web, so the caller gets the web
    ''' plus all its descendants; start from 0 to count from objWeb. Example: a web with two
    ''' children, one of which has a child, adds 4. An error logs the web URL and stops that level,
    ''' leaving the count reached so far.
    ''' </summary>
    Public Shared Sub CountSubWebs(ByVal objWeb As SPWeb, ByRef webCount As Long)
        On Error GoTo ErrHandler

        webCount = webCount + 1
        Dim subWeb As SPWeb
        For Each subWeb In objWeb.Webs
            CountSubWebs(subWeb, webCount)
            If objWeb IsNot Nothing Then
                ' Each child web is closed and disposed once its subtree is counted, so at most
                ' one child web per level is open at a time.
                subWeb.Close()
                subWeb.Dispose()
                subWeb = Nothing
            End If
        Next
        Exit Sub

ErrHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSubWebsCount()", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url)
    End Sub

    ''' <summary>
    ''' Answers True for document, XML form and picture libraries and for any list whose runtime
    ''' type name contains SPDocumentLibrary or SPPictureLibrary. List template, Web Part and site
    ''' template catalogs and the home page library are refused first, even when their objects are
    ''' document libraries. Errors are logged and answer False.
    ''' </summary>
    Public Shared Function IsLibrary3(ByVal spl As SPList) As Boolean
        On Error GoTo ErrHandler

        If spl.BaseTemplate = SPListTemplateType.ListTemplateCatalog Or spl.BaseTemplate = SPListTemplateType.WebPartCatalog Or spl.BaseTemplate = SPListTemplateType.WebTemplateCatalog Then
            Return False
        End If
        If spl.BaseTemplate = SPListTemplateType.HomePageLibrary Then
            Return False
        End If
        ' InStr gives the 1-based position of the text or 0, and VB's Or treats any nonzero
        ' position as True.
        If spl.BaseTemplate = SPListTemplateType.DocumentLibrary Or spl.BaseTemplate = SPListTemplateType.XMLForm Or InStr(spl.GetType.ToString, "SPDocumentLibrary") Or spl.BaseTemplate = SPListTemplateType.PictureLibrary Or InStr(spl.GetType.ToString, "SPPictureLibrary") Then
            Return True
        End If
        Return False

ErrHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsLibrary()", Err.Number & vbTab & Err.Description)
        Return False
    End Function

    ''' <summary>
    ''' Splits the URL into a web part and its last segment, opens the web, finds a list whose root
    ''' folder name equals the segment, and answers IsLibrary3 for it. Example: an input ending
    ''' "/site/Lists/Tasks" gives library ending "/site" and lib_name "Tasks"; one ending
    ''' "/site/Shared Documents" gives "/site" and "Shared Documents".
    ''' </summary>
    Public Shared Function IsValidLibrary2(ByVal URL As String) As Boolean
        On Error GoTo ErrHandler

        Dim objList As SPList
        Dim lib_name As String
        Dim objWeb As SPWeb
        Dim library As String = Mid(URL, 1, InStrRev(URL, "/") - 1)
        ' Appending "/" makes the test match only a final segment named exactly "lists" in any
        ' case, not one that merely ends in those letters.
        If LCase(library + "/").EndsWith("/lists/") Then
            library = Mid(library, 1, InStrRev(library, "/") - 1)
        End If
        lib_name = Mid(URL, InStrRev(URL, "/") + 1)
        Dim objSite As SPSite = New SPSite(library)
        objWeb = objSite.OpenWeb
        objList = FindListByRootFolderName(lib_name, objWeb)
        If objWeb IsNot Nothing Then
            objWeb.Close()
            objWeb.Dispose()
            objWeb = Nothing
        End If
        objSite.Dispose()
        objSite = Nothing
        ' No list with that root folder name answers False without logging.
        If objList Is Nothing Then
            Return False
        End If
        Return IsLibrary3(objList)

' Only the site is released on this path; the error and the URL are logged.
ErrHandler:
        If objSite IsNot Nothing Then
            objSite.Dispose()
            objSite = Nothing
        End If
        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidLibrary()", Err.Number & vbTab & Err.Description & vbTab & URL)
        Return False
    End Function

    ''' <summary>
    ''' Returns the first list in the web whose root folder name equals libraryname ignoring case,
    ''' or Nothing when none does or on error. IncludeRootFolder is set before enumerating because
    ''' the loop reads RootFolder for every list.
    ''' </summary>
    Public Shared Function FindListByRootFolderName(ByVal libraryname As String, ByVal objWeb As SPWeb) As SPList
        On Error GoTo ErrHandler

        Dim objList As SPList
        Dim objSPLists As SPListCollection = objWeb.Lists
        objSPLists.IncludeRootFolder = True
        For Each objList In objSPLists
            If String.Compare(objList.RootFolder.Name, libraryname, True) = 0 Then
                objSPLists = Nothing
                Return objList
            End If
        Next
        objSPLists = Nothing
        Return Nothing

ErrHandler:
        ' The log entry uses the IsValidLibrary tag, and the web URL follows the description with
        ' no separator.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidLibrary()", Err.Number & vbTab & Err.Description & objWeb.Url)
        Return Nothing
    End Function

    ''' <summary>
    ''' Decides whether a field can serve as a report column. The listed internal types (counters,
    ''' computed, GUID, file, attachments and the like, including Integer) are refused; of the rest,
    ''' Calculated and User fields pass even when read-only or hidden, and others pass only when
    ''' neither read-only nor hidden. Anything not set True returns the default False.
    ''' </summary>
    Public Shared Function IsProperField2(ByVal fld As SPField) As Boolean
        On Error GoTo ErrHandler

        Select Case fld.Type
            Case SPFieldType.Invalid, SPFieldType.[Integer], SPFieldType.Counter, SPFieldType.Computed, SPFieldType.Threading, SPFieldType.Guid, SPFieldType.GridChoice, SPFieldType.File, SPFieldType.Attachments, SPFieldType.ModStat, SPFieldType.[Error]
                IsProperField2 = False
            Case Else
                ' VB's And binds tighter than Or, so this reads Calculated Or User Or (not
                ' read-only And not hidden); a read-only text field falls through and keeps False.
                If fld.Type = SPFieldType.Calculated Or fld.Type = SPFieldType.User Or Not fld.ReadOnlyField And Not fld.Hidden Then
                    IsProperField2 = True
                End If
        End Select
        Exit Function

ErrHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsProperField()", Err.Number & vbTab & Err.Description)
        Return False
    End Function

    ''' <summary>
    ''' Gets the webapplication IIS log files path from XML file.
    ''' </summary>
    ''' <param name="strUrl">The string URL.</param>
    ''' <param name="dtPath">The dt path.</param>
    ''' <param name="instanceId">The instance id.</param>
    ''' <returns></returns>
    Public Shared Function LoadIisLogFilesPath(ByVal strUrl As String, ByRef dtPath As DataTable, Optional ByRef instanceId As Long = 0) As Boolean
        ' Errors are read from Err after the lookup and after the instance ID; errors in the XML
        ' step that follows are skipped and leave the result True.
        On Error Resume Next

        LoadIisLogFilesPath = True
        Err.Clear()
        ' A malformed URL fails in the Uri constructor; that or a failed lookup is seen by the Err
        ' check below and returns False.
        Dim webApp As SPWebApplication = SPWebApplication.Lookup(New System.Uri(strUrl))
        Dim zone As SPUrlZone
        Dim dsExportData As DataSet
        Dim strIISLogpathFileLocation As String
        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetIISLogFilesPathFromXMLFile()", Err.Number & vbTab & Err.Description & "Open WebApplication - " & vbTab & strUrl)
            LoadIisLogFilesPath = False
        Else
            Err.Clear()
            zone = CommonFunctions.FindUrlZone(strUrl)
            ' instanceId is the IIS site instance for the URL's zone and is handed back ByRef even
            ' when no settings file is found.
            instanceId = webApp.IisSettings(zone).PreferredInstanceId
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetIISLogFilesPathFromXMLFile()", Err.Number & vbTab & Err.Description & "Get WebApplication Instance ID - " & vbTab & strUrl)
                LoadIisLogFilesPath = False
            End If

            If LoadIisLogFilesPath Then
                ' The settings file sits in a fixed folder under the common application data path
                ' held by Common.
                strIISLogpathFileLocation = IO.Path.Combine(IO.Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings"), "IISLogFilesDirectory.xml")
                dsExportData = New DataSet("IISLogFilesPath")

                ' With no file, dtPath comes back as passed in and the result is still True, so
                ' callers have to check dtPath's columns or rows.
                If IO.File.Exists(strIISLogpathFileLocation) Then
                    ' dtPath must arrive without these two columns and outside any DataSet, or
                    ' Columns.Add or Tables.Add fails and On Error Resume Next moves on with the
                    ' table partly set up. ReadXml then loads the file into the set, and dtPath is
                    ' pointed at the set's first table, the one just added.
                    dtPath.Columns.Add("Front-end Web Server")
                    dtPath.Columns.Add("IIS log directory")
                    dsExportData.Tables.Add(dtPath)

                    dsExportData.ReadXml(strIISLogpathFileLocation)
                    dtPath = dsExportData.Tables(0)
                End If
                ' Clearing webApp only drops this local reference; no farm object is disposed.
                If webApp IsNot Nothing Then
                    webApp = Nothing
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Turns a DBNull into a single space and returns other values unchanged, except that with
    ''' vFormatText True each "&amp;" in the text becomes a carriage return; "A&amp;B" becomes "A",
    ''' CR, "B".
    ''' </summary>
    Public Shared Function ReplaceDbNullValue(ByVal citem As Object, Optional ByVal vFormatText As Boolean = False) As Object
        On Error GoTo ErrHandler

        If IsDBNull(citem) Then
            Return " "
        End If
        If Not vFormatText Then
            Return citem
        End If
        ' The comparison with "" is late-bound; an empty string comes back as is, and a value that
        ' cannot be compared with text raises and goes to ErrHandler.
        If citem = "" Then
            Return citem
        End If
        ReplaceDbNullValue = citem.ToString.Replace("&", vbCr)
        Return ReplaceDbNullValue

' After logging, Resume Next continues at the statement following the one that failed, so a failed
' comparison still goes on to the replace.
ErrHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "DBNVL()", Err.Number & vbTab & Err.Description)
        Resume Next
        Return ReplaceDbNullValue
    End Function

    ''' <summary>
    ''' Creates an SPUsageService and answers its UsageManager's LoggingEnabled flag. When the flag
    ''' is False or reading it fails, this is logged and a message box tells the user the report
    ''' needs usage logging; a failure creating the service is only logged and answers False with no
    ''' message.
    ''' </summary>
    Public Shared Function CheckUsageLogging2() As Boolean
        Dim retVal As Boolean = False
        Dim usageManager As SPUsageManager
        Dim usageService As SPUsageService

        Try
            usageService = New SPUsageService()
            usageManager = Nothing

            Try
                usageManager = usageService.UsageManager
                If usageManager IsNot Nothing Then
                    retVal = usageManager.LoggingEnabled
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "CheckUsageLogging()-UsageManager", ex.Message)
            Finally
                usageManager = Nothing
            End Try

            If Not retVal Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "CheckUsageLogging()-loggingEnabled", Err.Number & vbTab & Err.Description & " - Usage logging is not enabled.")
                MsgBox("This report requires Usage logging to be enabled. Please refer 'Usage Analysis Reports' section in SharePoint Farm Reporter help file for more details.", MsgBoxStyle.Exclamation, Common.Product._shortName)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "CheckUsageLogging()", ex.Message + " - Usage logging is not enabled.")
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Opens the site collection at URL and checks its audit flags for the mask that
    ''' auditSettings maps to. The flags are turned into names by AuditMaskToString, and the
    ''' mask's name must equal one of those names as a whole. Failures return False.
    ''' </summary>
    Public Shared Function CheckAuditSettings2(ByVal URL As String, ByVal auditSettings As String) As Boolean
        ' Err is checked only after the open and after reading Audit; failures in the later steps
        ' are skipped and the result keeps its last assigned value.
        On Error Resume Next

        Dim siteAuditFlags As String
        Dim siteAudit As SPAudit
        CheckAuditSettings2 = False
        Dim maskType As SPAuditMaskType
        Dim objSite As SPSite = Nothing

        Err.Clear()
        objSite = New SPSite(URL)
        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "CheckAuditSettings() - Open site", Err.Number & vbTab & Err.Description)
            CheckAuditSettings2 = False
        ElseIf objSite IsNot Nothing Then
            siteAudit = objSite.Audit
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "CheckAuditSettings() - Get Audit Info", Err.Number & vbTab & Err.Description)
                CheckAuditSettings2 = False
            Else
                siteAuditFlags = AuditMaskToString(siteAudit.AuditFlags)
                maskType = AuditEventToMask(auditSettings)
                ' Example: flags 20 give "Update, View"; wrapping both sides in ", " makes the
                ' test ", Update, View, " containing ", View, ", which is True, while ", Delete, "
                ' is not found inside ", ChildDelete, ".
                If (", " + siteAuditFlags + ", ").Contains(", " + maskType.ToString + ", ") Then
                    CheckAuditSettings2 = True
                Else
                    CheckAuditSettings2 = False
                End If
            End If
        End If
        ' The site is closed and disposed whether or not the checks passed.
        If objSite IsNot Nothing Then
            objSite.Close()
            objSite.Dispose()
            objSite = Nothing
        End If
    End Function

    ''' <summary>
    ''' Maps a UI audit option label to the SPAuditEventType used when reading audit entries; a
    ''' label not listed returns the enum's zero value. Several labels share one type: the created
    ''' and updated labels both give Update and the three deleted labels give Delete.
    ''' strAuditEventType is ByRef but only read.
    ''' </summary>
    Public Shared Function AuditEventTypeFromName(ByRef strAuditEventType As String) As SPAuditEventType
        Dim auditEventType As SPAuditEventType = New SPAuditEventType
        Select Case strAuditEventType
            Case "Audit Page Visits", "Audit Visited Items"
                auditEventType = SPAuditEventType.View
            Case "Audit Deleted Sites", "Audit Deleted Lists", "Audit Deleted Items"
                auditEventType = SPAuditEventType.Delete
            Case "Audit Search"
                auditEventType = SPAuditEventType.Search
            Case "Audit Group Member Changes"
                ' Group member changes map to the add event only; removals are a separate event
                ' type that this label does not select.
                auditEventType = SPAuditEventType.SecGroupMemberAdd
            Case "Audit Custom Events"
                auditEventType = SPAuditEventType.Custom
            Case "Audit Permission Changes"
                auditEventType = SPAuditEventType.SecRoleBindUpdate
            Case "Audit Settings Changes"
                auditEventType = SPAuditEventType.AuditMaskChange
            Case "Audit Log Trimming"
                auditEventType = SPAuditEventType.EventsDeleted
            Case "Audit Permission Level Changes"
                auditEventType = SPAuditEventType.SecRoleDefModify
            Case "Audit Created Items"
                auditEventType = SPAuditEventType.Update
            Case "Audit Updated Items"
                auditEventType = SPAuditEventType.Update
            Case "Audit Copied Items"
                auditEventType = SPAuditEventType.Copy
            Case "Audit Renamed Items"
                auditEventType = SPAuditEventType.ChildMove
            Case "Audit Checked-In Items"
                auditEventType = SPAuditEventType.CheckIn
            Case "Audit Checked-Out Items"
                auditEventType = SPAuditEventType.CheckOut
            Case "Audit Restored Items"
                auditEventType = SPAuditEventType.Undelete
            Case "Audit Profile Changed"
                auditEventType = SPAuditEventType.ProfileChange
        End Select

        Return auditEventType
    End Function

    ''' <summary>
    ''' Looks up ID among the web's direct role assignments and answers that member's name, or the
    ''' ID text itself when no assignment matches or the lookup fails. ID is converted with CDbl, so
    ''' it must be numeric text to match anything.
    ''' </summary>
    Public Shared Function GetPrincipalName(ByRef objWeb As SPWeb, ByRef ID As String) As String
        On Error Resume Next

        GetPrincipalName = ""
        Err.Clear()
        Dim objSPRoleAssignment As SPRoleAssignment
        Dim objSPRoleAssignmentCollection As SPRoleAssignmentCollection = objWeb.RoleAssignments
        ' A failure reading RoleAssignments is logged with the web URL and the report name held by
        ' Common, and the ID text is returned.
        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetPrincipalByID() - Get Role Assignments", Err.Number & vbTab & Err.Description & vbTab & objWeb.Url & vbTab & Common.GReportName)
        ElseIf objSPRoleAssignmentCollection IsNot Nothing Then
            For Each objSPRoleAssignment In objSPRoleAssignmentCollection
                If CDbl(ID) = objSPRoleAssignment.Member.ID Then
                    GetPrincipalName = objSPRoleAssignment.Member.Name
                    Exit For
                End If
            Next
        End If
        ' An unmatched ID answers its own text; "17" with no matching member answers "17".
        If GetPrincipalName = "" Then
            GetPrincipalName = ID
        End If
        objSPRoleAssignmentCollection = Nothing
        objSPRoleAssignment = Nothing
    End Function

    ''' <summary>
    ''' Searches the site collection's groups first and then its users for the numeric ID and
    ''' answers the first name found, so a group wins when a group and a user share an ID. Unlike
    ''' GetPrincipalName it answers "" when nothing matches; errors in the group search are dropped
    ''' silently, while errors in the user search are logged.
    ''' </summary>
    Public Shared Function GetGroupOrUserName(ByRef objWeb As SPWeb, ByRef ID As String) As String
        Dim retPricipal As String
        Dim SPGroupcoll As SPGroupCollection
        Dim objGroup As SPGroup
        Dim principal As String = ""
        Dim SPUsercoll As SPUserCollection
        Dim objUser As SPUser

        Try
            ' SiteGroups and SiteUsers cover the whole site collection, not only members of this
            ' web.
            SPGroupcoll = objWeb.SiteGroups
            If SPGroupcoll IsNot Nothing Then
                For Each objGroup In SPGroupcoll
                    If CDbl(ID) = objGroup.ID Then
                        principal = objGroup.Name
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Try
            If principal = "" Then
                SPUsercoll = objWeb.SiteUsers
                If SPUsercoll IsNot Nothing Then
                    For Each objUser In SPUsercoll
                        If CDbl(ID) = objUser.ID Then
                            principal = objUser.Name
                            Exit For
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetGrouporUsername() - Get Role Assignments", ex.Message)
        End Try

        retPricipal = principal
        Return retPricipal
    End Function

    ''' <summary>
    ''' Answers the name of the user with the numeric ID from the given collection; a lookup error
    ''' or an empty name answers the ID text, and a result of "-1" becomes "System Account".
    ''' Example: when the lookup of "-1" fails, the result is first "-1" and then "System Account".
    ''' </summary>
    Public Shared Function GetUserByID2(ByRef sysUserInfoColl As SPUserCollection, ByRef ID As String) As String
        On Error Resume Next

        GetUserByID2 = ""
        Err.Clear()
        If sysUserInfoColl IsNot Nothing Then
            ' A Nothing collection skips the lookup and leaves "", so the ID is returned below;
            ' non-numeric text fails in CInt and is handled through Err like a missing user.
            GetUserByID2 = sysUserInfoColl.GetByID(CInt(ID)).Name
        End If
        ' The failure is logged with the report URL and report name held by Common.
        If Err.Number <> 0 Then
            GetUserByID2 = ID
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetUserByID() - Get User using ID : " + ID, Err.Number & vbTab & Err.Description & vbTab & Common.GReportURL & vbTab & Common.GReportName)
        End If
        If GetUserByID2 = "" Then
            GetUserByID2 = ID
        End If
        If GetUserByID2 = "-1" Then
            GetUserByID2 = "System Account"
        End If
    End Function

    ''' <summary>
    ''' Same pattern as GetUserByID2 for groups, without the System Account mapping: a missing
    ''' group, a Nothing collection or non-numeric text answers the ID text.
    ''' </summary>
    Public Shared Function GetGroupByID2(ByRef sysGroupInfoColl As SPGroupCollection, ByRef ID As String) As String
        On Error Resume Next

        GetGroupByID2 = ""
        Err.Clear()
        If sysGroupInfoColl IsNot Nothing Then
            GetGroupByID2 = sysGroupInfoColl.GetByID(CInt(ID)).Name
        End If
        If Err.Number <> 0 Then
            GetGroupByID2 = ID
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetGroupByID() - Get group using ID : " + ID, Err.Number & vbTab & Err.Description & vbTab & Common.GReportURL & vbTab & Common.GReportName)
        End If
        If GetGroupByID2 = "" Then
            GetGroupByID2 = ID
        End If
    End Function

    ''' <summary>
    ''' To check the SPweb is valid
    ''' </summary>
    ''' <param name="url"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsValidSiteCollectionUrl(ByVal url As String) As Boolean
        ' Answers True only when the URL opens a web that is the root web of its site collection;
        ' a subsite URL or a failed open answers False. Every failure shows a message box and is
        ' logged; there is no quiet mode.
        On Error Resume Next

        Dim web As SPWeb = Nothing
        IsValidSiteCollectionUrl = False
        Err.Clear()

        web = New SPSite(url).OpenWeb
        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidSiteCollectionURL() - Open Web", Err.Number & vbTab & Err.Description & vbTab & url)
            IsValidSiteCollectionUrl = False
        ElseIf web IsNot Nothing Then
            If web.IsRootWeb Then
                IsValidSiteCollectionUrl = True
            Else
                IsValidSiteCollectionUrl = False
            End If
        End If
        ' Disposal goes through web.Site first, as in GetCentralAdminName2, because the inline
        ' SPSite has no other reference.
        If web IsNot Nothing Then
            web.Site.Dispose()
            web.Close()
            web.Dispose()
            web = Nothing
        End If
        If Not IsValidSiteCollectionUrl Then
            MsgBox("The entered URL '" + url + "' is not a valid site collection URL. Please enter a valid top level site collection URL.", MsgBoxStyle.Exclamation, Common.Product._shortName)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidSiteCollectionURL()", Err.Number & vbTab & Err.Description & vbTab & "'" & url & "' is not a valid site collection URL.")
        End If
    End Function

    ''' <summary>
    ''' Turns an audit mask into comma-separated flag names by testing from 8192 down to 1 and
    ''' subtracting each value found; 2050 is 2048 + 2 and gives "Copy, CheckIn". auditFlag is ByRef
    ''' and shrinks as values are taken, so a Double variable passed in ends at the leftover, 0 for
    ''' a mask made only of these values.
    ''' </summary>
    Public Shared Function AuditMaskToString(ByRef auditFlag As Double) As String
        Dim vReturnAuditFlags As String = ""

        ' All (-1) is read as every flag listed below.
        If auditFlag = SPAuditMaskType.All Then
            auditFlag = 16383
        End If
        ' The tests must stay in descending order: each greater-or-equal test works as a bit test
        ' only after every larger value has been subtracted.
        If auditFlag >= 8192 Then
            auditFlag = auditFlag - 8192
            vReturnAuditFlags = vReturnAuditFlags + SPAuditMaskType.Search.ToString + ", "
        End If
        If auditFlag >= 4096 Then
            auditFlag = auditFlag - 4096
            vReturnAuditFlags = vReturnAuditFlags + SPAuditMaskType.Move.ToString + ", "
        End If
        If auditFlag >= 2048 Then
            auditFlag = auditFlag - 2048
            vReturnAuditFlags = vReturnAuditFlags + SPAuditMaskType.Copy.ToString + ", "
        End If
        If auditFlag >= 1024 Then
            auditFlag = auditFlag - 1024
            vReturnAuditFlags = vReturnAuditFlags + SPAuditMaskType.Workflow.ToString + ", "
        End If
        If auditFlag >= 512 Then
            auditFlag = auditFlag - 512
            vReturnAuditFlags = vReturnAuditFlags + SPAuditMaskType.Undelete.ToString + ", "
        End If
        If auditFlag >= 256 Then
            auditFlag = auditFlag - 256
            vReturnAuditFlags = vReturnAuditFlags + SPAuditMaskType.SecurityChange.ToString + ", "
        End If
        If auditFlag >= 128 Then
            auditFlag = auditFlag - 128
            vReturnAuditFlags = vReturnAuditFlags + SPAuditMaskType.SchemaChange.ToString + ", "
        End If
        If auditFlag >= 64 Then
            auditFlag = auditFlag - 64
            vReturnAuditFlags = vReturnAuditFlags + SPAuditMaskType.ChildDelete.ToString + ", "
        End If
        If auditFlag >= 32 Then
            auditFlag = auditFlag - 32
            vReturnAuditFlags = vReturnAuditFlags + SPAuditMaskType.ProfileChange.ToString + ", "
        End If
        If auditFlag >= 16 Then
            auditFlag = auditFlag - 16
            vReturnAuditFlags = vReturnAuditFlags + SPAuditMaskType.Update.ToString + ", "
        End If
        If auditFlag >= 8 Then
            auditFlag = auditFlag - 8
            vReturnAuditFlags = vReturnAuditFlags + SPAuditMaskType.Delete.ToString + ", "
        End If
        If auditFlag >= 4 Then
            auditFlag = auditFlag - 4
            vReturnAuditFlags = vReturnAuditFlags + SPAuditMaskType.View.ToString + ", "
        End If
        If auditFlag >= 2 Then
            auditFlag = auditFlag - 2
            vReturnAuditFlags = vReturnAuditFlags + SPAuditMaskType.CheckIn.ToString + ", "
        End If
        If auditFlag >= 1 Then
            auditFlag = auditFlag - 1
            vReturnAuditFlags = vReturnAuditFlags + SPAuditMaskType.CheckOut.ToString + ", "
        End If

        ' The trailing separator is cut; a mask of 0 gives "".
        If vReturnAuditFlags.EndsWith(", ") Then
            vReturnAuditFlags = Mid(vReturnAuditFlags, 1, Len(vReturnAuditFlags) - 2)
        End If

        Return vReturnAuditFlags
    End Function

    ''' <summary>
    ''' Maps a UI audit option label to the SPAuditMaskType value that CheckAuditSettings2 looks for
    ''' among the site's flags. A label not listed gives the zero value, whose name
    ''' AuditMaskToString never emits, so the check answers False for it. Item creation, update and
    ''' "Audit Item Actions" all need Update, and renames need Move.
    ''' </summary>
    Public Shared Function AuditEventToMask(ByRef strAuditSetting As String) As SPAuditMaskType
        Dim AuditMasktype As SPAuditMaskType = New SPAuditMaskType
        Select Case strAuditSetting
            Case "Audit Page Visits", "Audit Visited Items"
                AuditMasktype = SPAuditMaskType.View
            Case "Audit Deleted Sites", "Audit Deleted Lists", "Audit Deleted Items"
                AuditMasktype = SPAuditMaskType.Delete
            Case "Audit Search"
                AuditMasktype = SPAuditMaskType.Search
            ' The three security labels all need the one SecurityChange value, so enabling it
            ' satisfies each of them.
            Case "Audit Group Member Changes", "Audit Permission Level Changes", "Audit Permission Changes"
                AuditMasktype = SPAuditMaskType.SecurityChange
            Case "Audit Updated Items"
                AuditMasktype = SPAuditMaskType.Update
            Case "Audit Item Actions"
                AuditMasktype = SPAuditMaskType.Update
            Case "Audit Created Items"
                AuditMasktype = SPAuditMaskType.Update
            Case "Audit Copied Items"
                AuditMasktype = SPAuditMaskType.Copy
            Case "Audit Renamed Items"
                AuditMasktype = SPAuditMaskType.Move
            Case "Audit Checked-In Items"
                AuditMasktype = SPAuditMaskType.CheckIn
            Case "Audit Checked-Out Items"
                AuditMasktype = SPAuditMaskType.CheckOut
            Case "Audit Restored Items"
                AuditMasktype = SPAuditMaskType.Undelete
            Case "Audit Profile Changed"
                AuditMasktype = SPAuditMaskType.ProfileChange
        End Select

        Return AuditMasktype
    End Function

    ''' <summary>
    ''' Sets localeId to the server's global language LCID. On failure localeId is 0 and the result
    ''' is False.
    ''' </summary>
    Public Shared Function GetSharePointLocaleId(ByRef localeId As Integer) As Boolean
        Try
            localeId = SPRegionalSettings.GlobalServerLanguage.LCID
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSharePointLocaleID()", ex.Message)
            localeId = 0
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Picks the description function by the change's full runtime type name as given by
    ''' GetType.ToString; a type not listed answers "". View changes are worded with the list texts
    ''' here, not with GetViewChangeDescription.
    ''' </summary>
    Public Shared Function GetSPChangesDescription2(ByVal vSPChangeType As String, ByVal vChangeType As SPChangeType) As String
        Dim vChangeTypetext As String = ""
        Dim reportModuleText As String

        Select Case vSPChangeType
            Case "Microsoft.SharePoint.SPChangeWeb"
                vChangeTypetext = GetSiteChangeDescription(vChangeType)
            Case "Microsoft.SharePoint.SPChangeList"
                vChangeTypetext = GetListChangeDescription(vChangeType)
            Case "Microsoft.SharePoint.SPChangeItem"
                vChangeTypetext = GetItemChangeDescription(vChangeType)
            Case "Microsoft.SharePoint.SPChangeView"
                vChangeTypetext = GetListChangeDescription(vChangeType)
            Case "Microsoft.SharePoint.SPChangeFile"
                vChangeTypetext = GetFileChangeDescription(vChangeType)
            Case "Microsoft.SharePoint.SPChangeFolder"
                vChangeTypetext = GetFolderChangeDescription(vChangeType)
            Case "Microsoft.SharePoint.SPChangeField"
                vChangeTypetext = GetSiteColumnChangeDescription(vChangeType)
            Case "Microsoft.SharePoint.SPChangeAlert"
                vChangeTypetext = GetAlertChangeDescription(vChangeType)
            Case "Microsoft.SharePoint.SPChangeUser"
                vChangeTypetext = GetUserChangeDescription(vChangeType)
            Case "Microsoft.SharePoint.SPChangeContentType"
                vChangeTypetext = GetContentTypeChangeDescription(vChangeType)
            Case "Microsoft.SharePoint.SPChangeGroup"
                vChangeTypetext = GetGroupChangeDescription(vChangeType)
        End Select
        reportModuleText = vChangeTypetext

        Return reportModuleText
    End Function

    ''' <summary>
    ''' Each description function starts from a prefix, replaces it with a full sentence for the
    ''' common change types, and otherwise appends the enum name; MemberAdd here gives "Manage
    ''' SharePoint site - MemberAdd". A change type not listed in any case answers the bare prefix.
    ''' </summary>
    Public Shared Function GetSiteChangeDescription(ByVal changeType As SPChangeType) As String
        Dim vChangeTypetext As String = ""
        vChangeTypetext = "Manage SharePoint site - "
        Select Case changeType
            Case SPChangeType.Add
                vChangeTypetext = "A SharePoint site is created"
            Case SPChangeType.AssignmentAdd
                vChangeTypetext = "A Role Assignment is added to SharePoint site"
            Case SPChangeType.AssignmentDelete
                vChangeTypetext = "A Role Assignment is deleted to SharePoint site"
            Case SPChangeType.Delete
                vChangeTypetext = "A SharePoint site is deleted"
            Case SPChangeType.MemberAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MemberDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MoveAway
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MoveInto
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Navigation
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Rename
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Restore
                vChangeTypetext = "SharePoint site is restored from backup"
            Case SPChangeType.RoleAdd
                vChangeTypetext = "Permisssion level is added to SharePoint site"
            Case SPChangeType.RoleDelete
                vChangeTypetext = "Permisssion level is deleted from SharePoint site"
            Case SPChangeType.RoleUpdate
                vChangeTypetext = "Permisssion level is updated from SharePoint site"
            Case SPChangeType.SystemUpdate
                vChangeTypetext = "Modification executed by the system"
            Case SPChangeType.Update
                vChangeTypetext = "SharePoint site is updated"
        End Select
        Dim reportModuleText As String = vChangeTypetext
        Return reportModuleText
    End Function

    ''' <summary>
    ''' Same scheme for lists: Add, Delete, both assignment types, Restore, SystemUpdate and Update
    ''' get sentences, and the other listed types read as prefix plus enum name, such as "Manage
    ''' list - Rename".
    ''' </summary>
    Public Shared Function GetListChangeDescription(ByVal changeType As SPChangeType) As String
        Dim vChangeTypetext As String = ""
        vChangeTypetext = "Manage list - "
        Select Case changeType
            Case SPChangeType.Add
                vChangeTypetext = "List is added"
            Case SPChangeType.AssignmentAdd
                vChangeTypetext = "A Role Assignment is added to list"
            Case SPChangeType.AssignmentDelete
                vChangeTypetext = "A Role Assignment is deleted from list"
            Case SPChangeType.Delete
                vChangeTypetext = "List is deleted"
            Case SPChangeType.MemberAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MemberDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MoveAway
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MoveInto
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Navigation
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Rename
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Restore
                vChangeTypetext = "List is restored from backup"
            Case SPChangeType.RoleAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.RoleDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.RoleUpdate
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.SystemUpdate
                vChangeTypetext = "Modification executed by the system"
            Case SPChangeType.Update
                vChangeTypetext = "List is updated"
        End Select
        Dim reportModuleText As String = vChangeTypetext
        Return reportModuleText
    End Function

    ''' <summary>
    ''' List items also have a Case Else, so types not listed answer "List is updated" instead of
    ''' the bare "List Item - " prefix.
    ''' </summary>
    Public Shared Function GetItemChangeDescription(ByVal changeType As SPChangeType) As String
        Dim vChangeTypetext As String = ""
        vChangeTypetext = "List Item - "
        Select Case changeType
            Case SPChangeType.Add
                vChangeTypetext = "List item is added"
            Case SPChangeType.AssignmentAdd
                vChangeTypetext = "A Role Assignment is added to list item"
            Case SPChangeType.AssignmentDelete
                vChangeTypetext = "A Role Assignment is deleted from list item."
            Case SPChangeType.Delete
                vChangeTypetext = "List item is deleted"
            Case SPChangeType.MemberAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MemberDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MoveAway
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MoveInto
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Navigation
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Rename
                vChangeTypetext = "List item is renamed"
            Case SPChangeType.Restore
                vChangeTypetext = "List item is restored from a backup"
            Case SPChangeType.RoleAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.RoleDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.RoleUpdate
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.SystemUpdate
                vChangeTypetext = "List item modification executed by the system"
            Case SPChangeType.Update
                vChangeTypetext = "List item is updated"
            Case Else
                vChangeTypetext = "List is updated"
        End Select
        Dim reportModuleText As String = vChangeTypetext
        Return reportModuleText
    End Function

    ''' <summary>
    ''' Views get sentences for Add, Delete, Restore, SystemUpdate and Update; the other listed
    ''' types read "View - " plus the enum name, and unlisted types fall to "View is updated".
    ''' </summary>
    Public Shared Function GetViewChangeDescription(ByVal changeType As SPChangeType) As String
        Dim vChangeTypetext As String = ""
        vChangeTypetext = "View - "
        Select Case changeType
            Case SPChangeType.Add
                vChangeTypetext = "View is added"
            Case SPChangeType.AssignmentAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.AssignmentDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Delete
                vChangeTypetext = "View is deleted"
            Case SPChangeType.MemberAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MemberDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MoveAway
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MoveInto
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Navigation
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Rename
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Restore
                vChangeTypetext = "View is Restored from backup"
            Case SPChangeType.RoleAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.RoleDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.RoleUpdate
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.SystemUpdate
                vChangeTypetext = "Modification executed by the system"
            Case SPChangeType.Update
                vChangeTypetext = "View is updated"
            Case Else
                vChangeTypetext = "View is updated"
        End Select
        Dim reportModuleText As String = vChangeTypetext
        Return reportModuleText
    End Function

    ''' <summary>
    ''' Alerts distinguish only Add, Delete and SystemUpdate; every other change type, assignments
    ''' and renames included, reads "Alert is updated".
    ''' </summary>
    Public Shared Function GetAlertChangeDescription(ByVal changeType As SPChangeType) As String
        Dim vChangeTypetext As String = ""
        vChangeTypetext = "Alert - "
        Select Case changeType
            Case SPChangeType.Add
                vChangeTypetext = "Alert is added"
            Case SPChangeType.Delete
                vChangeTypetext = "Alert is deleted"
            Case SPChangeType.SystemUpdate
                vChangeTypetext = "Modification executed by the system"
            Case SPChangeType.Update
                vChangeTypetext = "Alert is updated"
            Case Else
                vChangeTypetext = "Alert is updated"
        End Select
        Dim reportModuleText As String = vChangeTypetext
        Return reportModuleText
    End Function

    ''' <summary>
    ''' File changes are worded as attachments; Restore keeps the prefix and gives "File - Restored
    ''' from backup".
    ''' </summary>
    Public Shared Function GetFileChangeDescription(ByVal changeType As SPChangeType) As String
        Dim vChangeTypetext As String = ""
        vChangeTypetext = "File - "
        Select Case changeType
            Case SPChangeType.Add
                vChangeTypetext = "Attachment is added"
            Case SPChangeType.AssignmentAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.AssignmentDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Delete
                vChangeTypetext = "Attachment is deleted"
            Case SPChangeType.MemberAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MemberDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MoveAway
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MoveInto
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Navigation
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Rename
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Restore
                vChangeTypetext = vChangeTypetext + "Restored from backup"
            Case SPChangeType.RoleAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.RoleDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.RoleUpdate
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.SystemUpdate
                vChangeTypetext = "Modification executed by the system"
            Case SPChangeType.Update
                vChangeTypetext = "Attachment is updated"
        End Select
        Dim reportModuleText As String = vChangeTypetext
        Return reportModuleText
    End Function

    ''' <summary>
    ''' Folders keep the "Folder - " prefix in every case, such as "Folder - Add" and "Folder -
    ''' Modification executed by the system"; an unlisted type answers the bare prefix.
    ''' </summary>
    Public Shared Function GetFolderChangeDescription(ByVal changeType As SPChangeType) As String
        Dim vChangeTypetext As String = ""
        vChangeTypetext = "Folder - "
        Select Case changeType
            Case SPChangeType.Add
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.AssignmentAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.AssignmentDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Delete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MemberAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MemberDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MoveAway
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MoveInto
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Navigation
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Rename
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Restore
                vChangeTypetext = vChangeTypetext + "Restored from backup"
            Case SPChangeType.RoleAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.RoleDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.RoleUpdate
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.SystemUpdate
                vChangeTypetext = vChangeTypetext + "Modification executed by the system"
            Case SPChangeType.Update
                vChangeTypetext = vChangeTypetext + changeType.ToString
        End Select
        Dim reportModuleText As String = vChangeTypetext
        Return reportModuleText
    End Function

    ''' <summary>
    ''' Site columns get sentences for Add, Delete, SystemUpdate and Update, "Site column - Restored
    ''' from backup" for Restore, and prefix plus enum name for the rest.
    ''' </summary>
    Public Shared Function GetSiteColumnChangeDescription(ByVal changeType As SPChangeType) As String
        Dim vChangeTypetext As String = ""
        vChangeTypetext = "Site column - "
        Select Case changeType
            Case SPChangeType.Add
                vChangeTypetext = "Site column is created"
            Case SPChangeType.AssignmentAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.AssignmentDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Delete
                vChangeTypetext = "Site column is deleted"
            Case SPChangeType.MemberAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MemberDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MoveAway
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MoveInto
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Navigation
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Rename
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Restore
                vChangeTypetext = vChangeTypetext + "Restored from backup"
            Case SPChangeType.RoleAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.RoleDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.RoleUpdate
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.SystemUpdate
                vChangeTypetext = "Modification executed by the system"
            Case SPChangeType.Update
                vChangeTypetext = "Site column is updated"
        End Select
        Dim reportModuleText As String = vChangeTypetext
        Return reportModuleText
    End Function

    ''' <summary>
    ''' Content types follow the site column pattern with their own sentences.
    ''' </summary>
    Public Shared Function GetContentTypeChangeDescription(ByVal changeType As SPChangeType) As String
        Dim vChangeTypetext As String = ""
        vChangeTypetext = "ContentType - "
        Select Case changeType
            Case SPChangeType.Add
                vChangeTypetext = "Content type is created"
            Case SPChangeType.AssignmentAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.AssignmentDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Delete
                vChangeTypetext = "Content type is deleted"
            Case SPChangeType.MemberAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MemberDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MoveAway
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MoveInto
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Navigation
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Rename
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Restore
                vChangeTypetext = vChangeTypetext + "Restored from backup"
            Case SPChangeType.RoleAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.RoleDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.RoleUpdate
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.SystemUpdate
                vChangeTypetext = "Modification executed by the system"
            Case SPChangeType.Update
                vChangeTypetext = "Content Type is updated"
        End Select
        Dim reportModuleText As String = vChangeTypetext
        Return reportModuleText
    End Function

    ''' <summary>
    ''' Groups, like users below, keep the "Group - " prefix on every result; MemberAdd gives "Group
    ''' - MemberAdd".
    ''' </summary>
    Public Shared Function GetGroupChangeDescription(ByVal changeType As SPChangeType) As String
        Dim vChangeTypetext As String = ""
        vChangeTypetext = "Group - "
        Select Case changeType
            Case SPChangeType.Add
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.AssignmentAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.AssignmentDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Delete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MemberAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MemberDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MoveAway
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MoveInto
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Navigation
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Rename
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Restore
                vChangeTypetext = vChangeTypetext + "Restored from backup"
            Case SPChangeType.RoleAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.RoleDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.RoleUpdate
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.SystemUpdate
                vChangeTypetext = vChangeTypetext + "Modification executed by the system"
            Case SPChangeType.Update
                vChangeTypetext = vChangeTypetext + changeType.ToString
        End Select
        Dim reportModuleText As String = vChangeTypetext
        Return reportModuleText
    End Function

    ''' <summary>
    ''' Users follow the group pattern with the "User - " prefix on every result.
    ''' </summary>
    Public Shared Function GetUserChangeDescription(ByVal changeType As SPChangeType) As String
        Dim vChangeTypetext As String = ""
        vChangeTypetext = "User - "
        Select Case changeType
            Case SPChangeType.Add
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.AssignmentAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.AssignmentDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Delete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MemberAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MemberDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MoveAway
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.MoveInto
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Navigation
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Rename
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.Restore
                vChangeTypetext = vChangeTypetext + "Restored from backup"
            Case SPChangeType.RoleAdd
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.RoleDelete
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.RoleUpdate
                vChangeTypetext = vChangeTypetext + changeType.ToString
            Case SPChangeType.SystemUpdate
                vChangeTypetext = vChangeTypetext + "Modification executed by the system"
            Case SPChangeType.Update
                vChangeTypetext = vChangeTypetext + changeType.ToString
        End Select
        Dim reportModuleText As String = vChangeTypetext
        Return reportModuleText
    End Function

    ''' <summary>
    ''' Fills report fields for one change: strEvent gets the description text first, and
    ''' strObjection (the object's name), strItemurl and strModifiedby are set per change kind from
    ''' web or spguiList. Each kind has its own Try, so a failed lookup is logged and leaves the
    ''' remaining ByRef values as the caller passed them, including values kept from a previous
    ''' change.
    ''' </summary>
    Public Shared Sub GetSPChangeDetails(ByVal web As SPWeb, ByVal change As SPChange, ByVal spguiList As SPList, ByRef strObjection As String, ByRef strItemurl As String, ByRef strModifiedby As String, ByRef strEvent As String)
        Try
            Dim strChangeSPType As String = ""
            Dim strChangeCategory As String = ""
            Dim listColl As SPListCollection = Nothing
            Dim changeList As SPChangeList = Nothing
            Dim changeItem As SPChangeItem = Nothing
            Dim changeFile As SPChangeFile = Nothing
            Dim changeFolder As SPChangeFolder = Nothing
            Dim changeAlert As SPChangeAlert = Nothing
            Dim changeField As SPChangeField = Nothing
            Dim changeView As SPChangeView = Nothing
            Dim changeGroup As SPChangeGroup = Nothing
            Dim changeUser As SPChangeUser = Nothing
            Dim changeContentType As SPChangeContentType = Nothing

            Dim objFile As SPFile
            Dim objFolder As SPFolder
            Dim objField As SPField
            Dim objAlert As SPAlert
            Dim objView As SPView
            Dim spSPGroup As SPGroup
            Dim objContentType As SPContentType
            Dim objItem As SPListItem

            strChangeSPType = change.ChangeType.ToString
            ' The category is the full type name, such as "Microsoft.SharePoint.SPChangeItem",
            ' matching the Case texts here and in GetSPChangesDescription2.
            strChangeCategory = change.GetType.ToString

            strEvent = GetSPChangesDescription2(strChangeCategory, change.ChangeType)

            Select Case strChangeCategory
                Case "Microsoft.SharePoint.SPChangeWeb"
                    Try
                        ' For webs only creation yields a user, the web's author; other web
                        ' changes leave strModifiedby as passed.
                        If change.ChangeType = SPChangeType.Add Then
                            strModifiedby = web.Author.LoginName
                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeWeb " + Err.Description, web.Url)
                    End Try

                Case "Microsoft.SharePoint.SPChangeList"
                    Try
                        If change.ChangeType = SPChangeType.Add Then
                            strModifiedby = spguiList.Author.LoginName
                        Else
                            ' For list changes other than Add, the user comes from the root
                            ' folder's vti_modifiedby property.
                            strModifiedby = spguiList.RootFolder.Properties("vti_modifiedby")
                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeList " + Err.Description, spguiList.ParentWebUrl)
                    End Try

                Case "Microsoft.SharePoint.SPChangeItem"
                    Try
                        ' The assignment converts the SPChange to its subtype by late conversion;
                        ' it succeeds because the Case already matched this exact type name.
                        changeItem = change
                        ' A deleted item can no longer be fetched by ID, so deletions leave name,
                        ' URL and user as passed.
                        If Not change.ChangeType = SPChangeType.Delete Then
                            objItem = spguiList.GetItemById(changeItem.Id)
                            strObjection = objItem.Name
                            strItemurl = objItem.Url
                            If change.ChangeType = SPChangeType.Add Then
                                ' Author and Editor values are lookup text of the form ID;#Name,
                                ' so everything after the first "#" is the display name; "7;#Site
                                ' Owner" yields "Site Owner".
                                strModifiedby = Mid(objItem.Item("Author").ToString, InStr(objItem.Item("Author").ToString, "#") + 1)
                            Else
                                strModifiedby = Mid(objItem.Item("Editor").ToString, InStr(objItem.Item("Editor").ToString, "#") + 1)
                            End If
                            objItem = Nothing
                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeItem " + Err.Description, changeItem.Id.ToString)
                    End Try

                Case "Microsoft.SharePoint.SPChangeFile"
                    Try
                        changeFile = change
                        ' Files are found on the web by unique ID; for deletions only the event
                        ' text is set, while Add uses the file's Author and other changes its
                        ' ModifiedBy.
                        objFile = web.GetFile(changeFile.UniqueId)
                        If objFile IsNot Nothing Then
                            If Not change.ChangeType = SPChangeType.Delete Then
                                strObjection = objFile.Name
                                strItemurl = objFile.Url
                            End If
                            If change.ChangeType = SPChangeType.Add Then
                                strModifiedby = objFile.Author.LoginName
                            ElseIf Not change.ChangeType = SPChangeType.Delete Then
                                strModifiedby = objFile.ModifiedBy.LoginName
                            End If
                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeFile " + Err.Description, web.Url)
                    End Try

                Case "Microsoft.SharePoint.SPChangeFolder"
                    Try
                        changeFolder = change
                        ' Folders fill name and URL for every change type; the creator comes from
                        ' the folder item's Author field and other changes from the vti_modifiedby
                        ' property, both cut after "#".
                        objFolder = web.GetFolder(changeFolder.UniqueId)
                        If objFolder IsNot Nothing Then
                            strObjection = objFolder.Name
                            strItemurl = objFolder.Url
                            If change.ChangeType = SPChangeType.Add Then
                                strModifiedby = Mid(objFolder.Item("Author").ToString, InStr(objFolder.Item("Author").ToString, "#") + 1)
                            Else
                                strModifiedby = Mid(objFolder.Properties("vti_modifiedby").ToString, InStr(objFolder.Properties("vti_modifiedby").ToString, "#") + 1)
                            End If
                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeFolder " + Err.Description, web.Url)
                    End Try

                Case "Microsoft.SharePoint.SPChangeField"
                    Try
                        changeField = change
                        ' Only the field title is reported, found by the change's Id in the web's
                        ' field collection.
                        objField = web.Fields(changeField.Id)
                        strObjection = objField.Title
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeField " + Err.Description, web.Url)
                    End Try

                Case "Microsoft.SharePoint.SPChangeAlert"
                    Try
                        changeAlert = change
                        ' Alerts are looked up on the list's parent web by ID; the title is
                        ' overwritten at once by the alerted item's name, so strObjection ends as
                        ' the item name.
                        objAlert = spguiList.ParentWeb.Alerts(changeAlert.Id)
                        If objAlert IsNot Nothing Then
                            strObjection = objAlert.Title
                            strObjection = objAlert.Item.Name
                            strItemurl = objAlert.Item.Url
                            strModifiedby = objAlert.User.LoginName
                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeAlert " + Err.Description, spguiList.ParentWebUrl)
                    End Try

                Case "Microsoft.SharePoint.SPChangeView"
                    Try
                        changeView = change
                        ' Views are looked up on spguiList by ID, and the user comes from the list
                        ' root folder as for list changes.
                        objView = spguiList.Views(changeView.Id)
                        strObjection = objView.Title
                        strItemurl = objView.Url
                        strModifiedby = spguiList.RootFolder.Properties("vti_modifiedby")
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeView " + Err.Description, spguiList.ParentWebUrl)
                    End Try

                Case "Microsoft.SharePoint.SPChangeUser"
                    Try
                        changeUser = change
                        ' Users report only their login name, found among the site collection
                        ' users by the change's Id.
                        strObjection = web.SiteUsers.GetByID(changeUser.Id).LoginName
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeUser " + Err.Description, web.Url)
                    End Try

                Case "Microsoft.SharePoint.SPChangeContentType"
                    Try
                        changeContentType = change
                        objContentType = web.ContentTypes(changeContentType.Id)
                        strObjection = objContentType.Name
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeContentType " + Err.Description, web.Url)
                    End Try

                Case "Microsoft.SharePoint.SPChangeGroup"
                    Try
                        changeGroup = change
                        ' Groups are looked up among the web's groups; the user reported is the
                        ' login of the site user whose ID equals the group owner's ID.
                        spSPGroup = web.Groups.GetByID(changeGroup.Id)
                        strObjection = spSPGroup.Name
                        strModifiedby = web.SiteUsers.GetByID(spSPGroup.Owner.ID).LoginName
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeGroup " + Err.Description, web.Url)
                    End Try
            End Select
        Catch ex As Exception
            ' The outer handler catches failures before the Select, such as a Nothing change, and
            ' logs them with the web URL.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", Err.Description, web.Url)
        End Try
    End Sub

#Region "CAMLQuery"

    ''' <summary>
    ''' Builds a CAML Where clause matching items whose workflow status column, for any of the given
    ''' field names, holds the chosen status. Only the hashtable's keys are used, each as a field
    ''' name; its values are ignored.
    ''' </summary>
    Friend Class WorkflowQueryBuilder
        ''' <summary>
        ''' Status number written into the CAML. It is Shared, so SetWorkflowStatus must run before
        ''' conditions are built, and builds running at the same time share one value; it starts at
        ''' 2, the number used for InProgress.
        ''' </summary>
        Private Shared workflowStatusValue As Integer = 2

        ''' <summary>
        ''' Maps a workflow status to the integer written for it; a status not listed keeps whatever
        ''' the previous call left.
        ''' </summary>
        Private Shared Sub SetWorkflowStatus(ByVal status As SPWorkflowStatus)
            Try
                If status = SPWorkflowStatus.InProgress Then
                    workflowStatusValue = 2
                ElseIf status = SPWorkflowStatus.Completed Then
                    workflowStatusValue = 5
                ElseIf status = SPWorkflowStatus.ErrorOccurred Then
                    workflowStatusValue = 3
                ElseIf status = SPWorkflowStatus.NotStarted Then
                    workflowStatusValue = 0
                ElseIf status = SPWorkflowStatus.FailedOnStart Then
                    workflowStatusValue = 1
                ElseIf status = SPWorkflowStatus.StoppedByUser Then
                    workflowStatusValue = 4
                ElseIf status = SPWorkflowStatus.FailedOnStartRetrying Then
                    workflowStatusValue = 6
                ElseIf status = SPWorkflowStatus.ErrorOccurredRetrying Then
                    workflowStatusValue = 7
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetWorkFlowStatus()", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Collects the field names, sets the shared status number, writes one condition for a
        ''' single field or folds several with BuildOrConditions, and wraps the result in Where.
        ''' With no fields the Else branch reads item 0 of an empty list, which throws, is logged,
        ''' and the method returns "".
        ''' </summary>
        Friend Shared Function BuildCamlWhereClause(ByVal htFields As Hashtable, ByVal status As SPWorkflowStatus) As String
            Dim arrCondition1 As ArrayList = New ArrayList
            Dim queryValue As String = ""

            Try
                For Each strKey As String In htFields.Keys
                    arrCondition1.Add(strKey)
                Next
                SetWorkflowStatus(status)

                If arrCondition1.Count = 1 Then
                    ' Completed also matches the Approved and Rejected statuses; since a CAML Or
                    ' takes exactly two children, the three tests become an Or of (Completed Or
                    ' Approved) with Rejected.
                    If workflowStatusValue = 5 Then
                        queryValue = "<Or><Or><Eq><FieldRef Name='" & arrCondition1(0) & "'/><Value Type='Int32'>" & workflowStatusValue & "</Value>" & "</Eq>" & "<Eq>" & "<FieldRef Name='" & arrCondition1(0) & "'/><Value Type='Int32'>" & CInt(SPWorkflowStatus.Approved) & "</Value>" & "</Eq>" & "</Or>" & "<Eq>" & "<FieldRef Name='" & arrCondition1(0) & "'/><Value Type='Int32'>" & CInt(SPWorkflowStatus.Rejected) & "</Value>" & "</Eq>" & "</Or>"
                    Else
                        ' Any other status gives one Eq on the field; InProgress compares the
                        ' field with Int32 value 2.
                        queryValue = "<Eq><FieldRef Name='" & arrCondition1(0) & "'/><Value Type='Int32'>" & workflowStatusValue & "</Value>" & "</Eq>"
                    End If
                Else
                    ' BuildOrConditions replaces the list's contents with one folded condition,
                    ' which is read back as item 0.
                    BuildOrConditions(arrCondition1)
                    queryValue = CStr(arrCondition1(0))
                End If

                queryValue = "<Where>" + queryValue + "</Where>"

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "MakeCAMLQuery()", ex.Message)
            Finally
                ' The list is emptied and dropped whether or not the build threw.
                If arrCondition1.Count > 0 Then
                    arrCondition1.Clear()
                End If
                arrCondition1 = Nothing
            End Try

            Return queryValue
        End Function

        ''' <summary>
        ''' Turns field names into Or conditions two at a time, because a CAML Or takes two
        ''' operands, then folds them with CombineOrConditions until one remains; the result
        ''' replaces the contents of arrCondition1. Example: fields A, B, C become A, B, C, C, then
        ''' Or(A,B) and Or(C,C), then one Or of those two.
        ''' </summary>
        Private Shared Sub BuildOrConditions(ByVal arrCondition1 As ArrayList)
            Dim k As Int32
            Dim firstandLast As String
            Dim arrTempCond As New ArrayList
            k = 0
            firstandLast = ""
            Try
                ' The names are copied out and the caller's list cleared, so the same list object
                ' receives the built conditions.
                arrTempCond.InsertRange(0, arrCondition1)
                arrCondition1.Clear()
                k = arrTempCond.Count
                ' An odd count repeats the last name so every name is paired; Or(C,C) matches the
                ' same items as C alone.
                If k Mod 2 = 1 Then
                    arrTempCond.Add(arrTempCond(k - 1))
                End If

                k = arrTempCond.Count
                ' Only even positions emit, pairing zero-based items k1-2 and k1-1; k1 = 2 pairs
                ' items 0 and 1, k1 = 4 pairs items 2 and 3.
                For k1 As Int32 = 1 To k
                    If k1 Mod 2 = 0 Then
                        If workflowStatusValue = 5 Then
                            ' For Completed each side is the three-status Or (Completed, Approved,
                            ' Rejected) for its own field, and the two sides are joined by an
                            ' outer Or.
                            firstandLast = "<Or><Or><Or><Eq><FieldRef Name='" & arrTempCond(k1 - 2) & "'/><Value Type='Int32'>" & workflowStatusValue & "</Value>" & "</Eq>" & "<Eq>" & "<FieldRef Name='" & arrTempCond(k1 - 2) & "'/><Value Type='Int32'>" & CInt(SPWorkflowStatus.Approved) & "</Value>" & "</Eq>" & "</Or>" & "<Eq>" & "<FieldRef Name='" & arrTempCond(k1 - 2) & "'/><Value Type='Int32'>" & CInt(SPWorkflowStatus.Rejected) & "</Value>" & "</Eq>" & "</Or>" & _
                                           "<Or>" & "<Or>" & "<Eq>" & "<FieldRef Name='" & arrTempCond(k1 - 1) & "'/><Value Type='Int32'>" & workflowStatusValue & "</Value>" & "</Eq>" & "<Eq>" & "<FieldRef Name='" & arrTempCond(k1 - 1) & "'/><Value Type='Int32'>" & CInt(SPWorkflowStatus.Approved) & "</Value>" & "</Eq>" & "</Or>" & "<Eq>" & "<FieldRef Name='" & arrTempCond(k1 - 1) & "'/><Value Type='Int32'>" & CInt(SPWorkflowStatus.Rejected) & "</Value>" & "</Eq>" & "</Or>" & "</Or>"
                        Else
                            firstandLast = "<Or><Eq><FieldRef Name='" & arrTempCond(k1 - 2) & "'/><Value Type='Int32'>" & workflowStatusValue & "</Value>" & "</Eq>" & "<Eq>" & "<FieldRef Name='" & arrTempCond(k1 - 1) & "'/><Value Type='Int32'>" & workflowStatusValue & "</Value>" & "</Eq>" & "</Or>"
                        End If

                        arrCondition1.Add(firstandLast)
                    End If
                Next

                ' A single pair is already the final condition; two or more pairs are folded
                ' further.
                If arrCondition1.Count > 1 Then
                    CombineOrConditions(arrCondition1)
                End If

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "MakeCAMLQuery()", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Folds a list of conditions pairwise into Or elements and recurses until one remains,
        ''' left as item 0 of the same list. Example: five conditions pad to six, fold to three, pad
        ''' to four, fold to two, then to one.
        ''' </summary>
        Private Shared Sub CombineOrConditions(ByRef arrCondition1 As ArrayList)
            Dim k As Int32
            Dim strCondition As String
            Dim arrTempCond As New ArrayList
            k = 0
            Try
                arrTempCond.InsertRange(0, arrCondition1)
                arrCondition1.Clear()
                k = arrTempCond.Count
                If k Mod 2 = 1 Then
                    arrTempCond.Add(arrTempCond(k - 1))
                End If

                k = arrTempCond.Count
                For k1 As Int32 = 1 To arrTempCond.Count
                    If k1 Mod 2 = 0 Then
                        ' Each new Or wraps two adjacent conditions in their original order.
                        strCondition = "<Or>" & arrTempCond(k1 - 2) & arrTempCond(k1 - 1) & "</Or>"
                        arrCondition1.Add(strCondition)
                    End If
                Next

                If arrCondition1.Count > 1 Then
                    CombineOrConditions(arrCondition1)
                End If

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "MakeCAMLByRecursive()", ex.Message)
            End Try
        End Sub
    End Class

#End Region

#Region "Reporting"

    ''' <summary>
    ''' Builds usage tables in SQL for a report, keyed by page URL or, when moduleType is 1, by
    ''' user. The "Old" report type merges a stored monthly table with current-day usage into a new
    ''' monthly table; any other type loads current-day usage only. The caller supplies the SQL
    ''' connection and it must be open for tables to be written; this class never opens or closes
    ''' it.
    ''' </summary>
    Public Class SiteHitsCollector
        ''' <summary>
        ''' Supplies current-day usage rows through GetUsageData; cleared by ReleaseResources.
        ''' </summary>
        Private logParser As STSLogParser.LogParser = New STSLogParser.LogParser
        ''' <summary>
        ''' 1 switches the key column from "Page URL" to "User" in ProcessHits2.
        ''' </summary>
        Private moduleType As Integer = 0
        ''' <summary>
        ''' "Old" selects the monthly merge in LoadHitsTable and the monthly table in the SQL
        ''' helpers; any other text is handled as the current-day report.
        ''' </summary>
        Private reportType As String = ""
        Private siteUrl As String = ""
        ''' <summary>
        ''' Reference date for the merge: the first stored monthly row's date for "Old", or the last
        ''' current-day row's date otherwise. It sets the rollover window, the month column labels
        ''' and the cutoff for deleting older daily rows.
        ''' </summary>
        Private monthBlobDate As DateTime = Nothing
        ''' <summary>
        ''' Maps each month window's start date text to its end date text, both in DateTime.ToString
        ''' form. Shared, so all instances use one table; it is created in LoadHitsTable and set to
        ''' Nothing by ReleaseResources.
        ''' </summary>
        Private Shared htDates As Hashtable
        Private sqlConn As SqlConnection
        ''' <summary>
        ''' With 3, GenerateTableCreationQuery uses the fixed monthly table name, and when
        ''' subSiteUrl is also set CreateSqlTable deletes rows for pages outside it.
        ''' </summary>
        Private reportScope As Integer
        ''' <summary>
        ''' When True every month column found in the stored table is kept and recorded in
        ''' MonthColumnNames; when False only columns already recorded there are kept.
        ''' </summary>
        Private reportExport As Boolean
        Private subSiteUrl As String
        ''' <summary>
        ''' Backing fields for the two table name properties; set when a SQL table is created and
        ''' returned by LoadHitsTable.
        ''' </summary>
        Public MonthlyHitsTableStore As String = ""
        Public DailyHitsTableStore As String = ""

        ''' <summary>
        ''' Only stores settings; subSiteUrl stays Nothing, so the scope-3 page filtering in
        ''' CreateSqlTable does not run for this instance.
        ''' </summary>
        Public Sub New(ByVal strSubObjectUrl As String, ByVal intModuleType As Integer, ByVal strRequiredReportType As String, ByVal intSiteCol As Integer, ByRef sqlCon As SqlConnection, ByVal exportReport As Boolean)
            moduleType = intModuleType
            reportType = strRequiredReportType
            siteUrl = strSubObjectUrl
            reportScope = intSiteCol
            reportExport = exportReport
            sqlConn = sqlCon
        End Sub

        ''' <summary>
        ''' Same as the other constructor plus strSubSiteUrl, which limits scope-3 tables to pages
        ''' below that URL.
        ''' </summary>
        Public Sub New(ByVal strSubObjectUrl As String, ByVal intModuleType As Integer, ByVal strRequiredReportType As String, ByVal intSiteCol As Integer, ByRef sqlCon As SqlConnection, ByVal exportReport As Boolean, ByVal strSubSiteUrl As String)
            moduleType = intModuleType
            reportType = strRequiredReportType
            siteUrl = strSubObjectUrl
            subSiteUrl = strSubSiteUrl
            reportScope = intSiteCol
            reportExport = exportReport
            sqlConn = sqlCon
        End Sub

        ''' <summary>
        ''' Clears the Shared date windows for every instance and this instance's parser.
        ''' LoadHitsTable calls it in Finally, so a second LoadHitsTable on the same instance has no
        ''' parser and fails inside its Try.
        ''' </summary>
        Public Sub ReleaseResources()
            htDates = Nothing
            logParser = Nothing
        End Sub

        ''' <summary>
        ''' Returns the name of the SQL table built, monthly for "Old" and daily otherwise, or ""
        ''' when a new instance created no table. For "Old" it reads the stored monthly usage,
        ''' rewrites every Last Accessed Date as DateTime text, builds month windows and columns,
        ''' writes the monthly and current-day tables, and merges daily hits into months through
        ''' ProcessHits2.
        ''' </summary>
        Public Function LoadHitsTable() As String
            Dim dtMonthlyHits As New DataTable
            Dim dtCurrentDayHits As DataTable
            dtCurrentDayHits = New DataTable
            Try
                If reportType = "Old" Then
                    ' The stored monthly usage is read from the application database over a
                    ' connection opened and closed here, not over sqlConn.
                    Using dbConn As SqlConnection = Pelvera.PELMEDOR.Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                        Using sqlCmd As New SqlCommand("Select * from PageHitsMonthlyUsage", dbConn)
                            Dim sqlDa As New SqlDataAdapter(sqlCmd)
                            Dim sqlcmdbuilder As New SqlCommandBuilder(sqlDa)
                            sqlDa.Fill(dtMonthlyHits)
                        End Using
                    End Using

                    ' An empty stored table skips the whole merge, so no table is created and the
                    ' result is "".
                    If dtMonthlyHits IsNot Nothing AndAlso dtMonthlyHits.Rows.Count > 0 Then
                        Dim drow As DataRow = Nothing
                        drow = dtMonthlyHits.Rows(0)
                        If drow IsNot Nothing AndAlso Not IsDBNull(drow("Last Accessed Date")) Then
                            Dim splitDatevalue() As String = Nothing
                            Dim dateValue As String = ""
                            ' The stored text is taken as 10 characters of date and 9 of time,
                            ' such as "MM/dd/yyyy hh:mm:ss"; Remove(10, 9) keeps the date part,
                            ' and text of another length throws, which the outer Catch logs and
                            ' the load stops.
                            dateValue = drow("Last Accessed Date").Remove(10, 9)

                            If dateValue <> String.Empty Then
                                If dateValue.ToString.Contains("-") Then
                                    splitDatevalue = dateValue.ToString.Split("-"c)
                                ElseIf dateValue.ToString.Contains("/") Then
                                    splitDatevalue = dateValue.ToString.Split("/"c)
                                End If
                                ' Parts are read month first, day second, year third, whichever
                                ' separator is used; "03/15/YYYY" gives m = 3 and d = 15. Text
                                ' with neither separator leaves the array Nothing and the index
                                ' throws.
                                Dim d As Integer = splitDatevalue(1)
                                Dim m As Integer = splitDatevalue(0)
                                Dim y As Integer = splitDatevalue(2)
                                Dim dtValue As New DateTime(y, m, d)
                                If Not IsDBNull(dtValue) Then
                                    monthBlobDate = dtValue
                                End If
                            End If

                            ' Every stored row's date is rewritten as DateTime.ToString in the
                            ' current culture, so the CDate and date comparisons later in this
                            ' class parse them the same way on this machine.
                            For i As Integer = 0 To dtMonthlyHits.Rows.Count - 1
                                Dim drowcurr As DataRow = Nothing
                                drowcurr = dtMonthlyHits.Rows(i)
                                If drowcurr IsNot Nothing AndAlso Not IsDBNull(drowcurr("Last Accessed Date")) Then
                                    Dim splitDateStr() As String = Nothing
                                    Dim dateStr As String = ""
                                    dateStr = drowcurr("Last Accessed Date").Remove(10, 9)

                                    If dateStr <> String.Empty Then
                                        If dateStr.ToString.Contains("-") Then
                                            splitDateStr = dateStr.ToString.Split("-"c)
                                        ElseIf dateStr.ToString.Contains("/") Then
                                            splitDateStr = dateStr.ToString.Split("/"c)
                                        End If
                                        Dim d As Integer = splitDateStr(1)
                                        Dim m As Integer = splitDateStr(0)
                                        Dim y As Integer = splitDateStr(2)
                                        Dim dtValue As New DateTime(y, m, d)
                                        If Not IsDBNull(dtValue) Then
                                            drowcurr("Last Accessed Date") = dtValue.ToString
                                            dtMonthlyHits.AcceptChanges()
                                        End If
                                    End If
                                End If
                            Next

                            ' The window table is created only on this path; for other report
                            ' types it stays as ReleaseResources left it.
                            htDates = New Hashtable
                            If Not IsDBNull(monthBlobDate) Then
                                If htDates IsNot Nothing AndAlso Not htDates.ContainsKey(monthBlobDate.Month) Then
                                    ' The first window runs from the rollover date, keyed by
                                    ' monthBlobDate's day, to the end of its month.
                                    GetFirstAndLastDateOfMonth2(monthBlobDate.Month, monthBlobDate.Year, True)
                                End If

                                ' Builds the month-labelled table and adds a full-month window to
                                ' htDates for each month after the rollover month up to the
                                ' current one.
                                dtMonthlyHits = AddDailyHitsIntoMonthlyHitsTable(dtMonthlyHits)

                                If dtMonthlyHits IsNot Nothing AndAlso dtMonthlyHits.Rows.Count > 0 Then
                                    ' Writes the monthly table; CreateSqlTable names it and
                                    ' disposes the table passed in.
                                    CreateSqlTable(reportType, dtMonthlyHits)

                                    ' Current-day usage comes from the parser for the same module
                                    ' and site and is normalized like the stored rows.
                                    dtCurrentDayHits = logParser.GetUsageData(moduleType, "Current", siteUrl.Trim)
                                    If dtCurrentDayHits IsNot Nothing AndAlso dtCurrentDayHits.Rows.Count > 0 Then
                                        Dim drowCurrentHits As DataRow = Nothing
                                        For i As Integer = 0 To dtCurrentDayHits.Rows.Count - 1
                                            drowCurrentHits = Nothing
                                            drowCurrentHits = dtCurrentDayHits.Rows(i)
                                            If drowCurrentHits IsNot Nothing AndAlso Not IsDBNull(drowCurrentHits("Last Accessed Date")) Then
                                                Dim splitDateStr() As String = Nothing
                                                Dim dateStr As String = ""
                                                dateStr = drowCurrentHits("Last Accessed Date").Remove(10, 9)

                                                If dateStr <> String.Empty Then
                                                    If dateStr.ToString.Contains("-") Then
                                                        splitDateStr = dateStr.ToString.Split("-"c)
                                                    ElseIf dateStr.ToString.Contains("/") Then
                                                        splitDateStr = dateStr.ToString.Split("/"c)
                                                    End If
                                                    Dim d As Integer = splitDateStr(1)
                                                    Dim m As Integer = splitDateStr(0)
                                                    Dim y As Integer = splitDateStr(2)
                                                    Dim dtValue As New DateTime(y, m, d)

                                                    If Not IsDBNull(dtValue) Then
                                                        drowCurrentHits("Last Accessed Date") = dtValue.ToString
                                                        dtCurrentDayHits.AcceptChanges()
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                    Dim dtCurrentHits As New DataTable
                                    ' The retyped copy from ReplaceColumnNamesWithMonthName, which
                                    ' disposes its input, becomes dtCurrentDayHits; CreateSqlTable
                                    ' then disposes it after writing.
                                    dtCurrentHits = ReplaceColumnNamesWithMonthName(dtCurrentDayHits)
                                    dtCurrentDayHits = Nothing
                                    dtCurrentDayHits = dtCurrentHits.Copy
                                    If dtCurrentDayHits IsNot Nothing AndAlso dtCurrentDayHits.Rows.Count > 0 Then
                                        CreateSqlTable("Current", dtCurrentDayHits)
                                    End If
                                    ' The merge runs only after both tables exist, since its
                                    ' queries join the daily and monthly tables by name.
                                    ProcessHits2()
                                End If
                            Else
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetHits()", "Monthblob date is null.")
                            End If
                            drow = Nothing
                        Else
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetHits()", "drow is nothing. _siteUrl: " + siteUrl)
                        End If
                    End If

                Else
                    ' Daily-only report. Any time part after the date is dropped before the
                    ' date text is split.
                    dtCurrentDayHits = logParser.GetUsageData(moduleType, "Current", siteUrl.Trim)

                    If dtCurrentDayHits IsNot Nothing AndAlso dtCurrentDayHits.Rows.Count > 0 Then
                        Dim drowCurrentHits As DataRow = Nothing
                        For i As Integer = 0 To dtCurrentDayHits.Rows.Count - 1
                            drowCurrentHits = Nothing
                            drowCurrentHits = dtCurrentDayHits.Rows(i)
                            If drowCurrentHits IsNot Nothing AndAlso Not IsDBNull(drowCurrentHits("Last Accessed Date")) Then
                                Dim splitDateStr() As String = Nothing
                                Dim dateStr As String = ""
                                dateStr = CStr(drowCurrentHits("Last Accessed Date")).Split(" "c)(0)

                                If dateStr <> String.Empty Then
                                    If dateStr.ToString.Contains("-") Then
                                        splitDateStr = dateStr.ToString.Split("-"c)
                                    ElseIf dateStr.ToString.Contains("/") Then
                                        splitDateStr = dateStr.ToString.Split("/"c)
                                    End If
                                    Dim d As Integer = splitDateStr(1)
                                    Dim m As Integer = splitDateStr(0)
                                    Dim y As Integer = splitDateStr(2)
                                    Dim dtValue As New DateTime(y, m, d)

                                    If Not IsDBNull(dtValue) Then
                                        ' monthBlobDate is overwritten for each row, so it ends as
                                        ' the last row's date, which CreateSqlTable uses as the
                                        ' cutoff when deleting older daily rows.
                                        monthBlobDate = dtValue
                                        drowCurrentHits("Last Accessed Date") = dtValue.ToString
                                        dtCurrentDayHits.AcceptChanges()
                                    End If
                                End If
                            End If
                        Next
                    End If
                    Dim dtCurrentHits As New DataTable
                    dtCurrentHits = ReplaceColumnNamesWithMonthName(dtCurrentDayHits)
                    dtCurrentDayHits = Nothing
                    dtCurrentDayHits = dtCurrentHits.Copy

                    ' Called even when the parser returned no rows; the retyped table then has no
                    ' columns and the generated CREATE has an empty column list.
                    CreateSqlTable("Current", dtCurrentDayHits)
                End If

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetHits()", ex.Message)
            Finally
                If dtMonthlyHits IsNot Nothing Then
                    dtMonthlyHits.Dispose()
                    dtMonthlyHits = Nothing
                End If

                If dtCurrentDayHits IsNot Nothing Then
                    dtCurrentDayHits.Dispose()
                    dtCurrentDayHits = Nothing
                End If
                ReleaseResources()
            End Try

            ' The name comes from the property set during table creation; if creation was never
            ' reached, the backing field's earlier value is returned.
            If reportType = "Old" Then
                Return MonthlyHitsTableName
            Else
                Return DailyHitsTableName
            End If
        End Function

        ''' <summary>
        ''' Builds a typed copy of a usage table: Web URL and the second source column as text, Last
        ''' Accessed Date as DateTime, and every source column from index 3 on as Int32 under its
        ''' own name. Values are copied by column name; a value that cannot be stored is logged and
        ''' the cell left empty. The input table is disposed.
        ''' </summary>
        Private Function ReplaceColumnNamesWithMonthName(ByVal dtHits As DataTable) As DataTable
            Dim dtMonthHits As New DataTable
            Dim collmonthnames As New Dictionary(Of String, String)
            Try
                If dtHits IsNot Nothing Then

                    Dim vTitle As String = ""
                    ' The second source column keeps its own name, so its title follows whatever
                    ' the parser returned.
                    vTitle = dtHits.Columns(1).ColumnName

                    dtMonthHits.Columns.Add("Web URL", Type.GetType("System.String"))
                    dtMonthHits.Columns.Add(vTitle, Type.GetType("System.String"))
                    dtMonthHits.Columns.Add("Last Accessed Date", Type.GetType("System.DateTime"))

                    If collmonthnames IsNot Nothing Then
                        Dim datacolumn As DataColumn
                        ' Source column 2 is not re-added because the fixed Last Accessed Date
                        ' column was added above; its value copies only if the source column
                        ' carries that name.
                        For counter As Integer = 3 To dtHits.Columns.Count - 1
                            datacolumn = New DataColumn(dtHits.Columns(counter).ColumnName, Type.GetType("System.Int32"))
                            dtMonthHits.Columns.Add(datacolumn)
                            datacolumn.Dispose()
                            datacolumn = Nothing
                        Next
                        collmonthnames.Clear()
                        collmonthnames = Nothing
                    End If

                    For Each drow As DataRow In dtHits.Rows
                        Dim dataarray() As Object = drow.ItemArray
                        Dim newrowcurrent As DataRow = dtMonthHits.NewRow
                        If dataarray IsNot Nothing Then
                            For i As Integer = 0 To dataarray.Length - 1
                                Try
                                    If dtMonthHits.Columns.Contains(dtHits.Columns(i).ColumnName) Then
                                        ' Every copied cell is written to the log, so the log
                                        ' grows with rows times columns.
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("Column: " + dtHits.Columns(i).ColumnName, CStr(dataarray(i) & vbCrLf))
                                        newrowcurrent(dtHits.Columns(i).ColumnName) = dataarray(i)
                                    End If
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "ReplaceColumnNamesWithMonthName()-2", ex.Message)
                                End Try
                            Next
                            dataarray = Nothing
                        End If
                        dtMonthHits.Rows.Add(newrowcurrent)
                        newrowcurrent = Nothing
                    Next
                End If
                dtMonthHits.AcceptChanges()
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "ReplaceColumnNamesWithMonthName()-3", ex.Message)
            Finally
                If dtHits IsNot Nothing Then
                    dtHits.Dispose()
                    dtHits = Nothing
                    collmonthnames = Nothing
                End If
            End Try
            Return dtMonthHits
        End Function

        ''' <summary>
        ''' Merges current-day hits into the monthly table: rows whose key already exists there are
        ''' added to their month columns, then missing keys are inserted and given their month
        ''' totals. The key column is "Page URL", or "User" when moduleType is 1. Both table name
        ''' properties must name tables already created on sqlConn.
        ''' </summary>
        Public Sub ProcessHits2()
            Dim dtDailyHits As DataTable
            dtDailyHits = Nothing
            Try
                Dim columnName As String
                columnName = "Page URL"
                If moduleType = 1 Then
                    columnName = "User"
                End If
                If sqlConn.State = ConnectionState.Open AndAlso Not String.IsNullOrEmpty(DailyHitsTableName) Then
                    ' Only daily rows whose key already exists in the monthly table are read here;
                    ' the rest are handled by UpdateMonthlyHitsWithDailyHits2.
                    Dim strQuery As String = "Select * from " & DailyHitsTableName & " WHERE [" & columnName & "] in (select [" & columnName & "] from " & MonthlyHitsTableName & ")"
                    dtDailyHits = Pelvera.PELMEDOR.Data.OpenQuery(strQuery, sqlConn, "ProcessHits()", False)
                    If dtDailyHits IsNot Nothing AndAlso dtDailyHits.Rows.Count > 0 Then
                        UpdateMonthlyHitsWithDailyHits1(dtDailyHits, columnName)
                    End If
                End If
                ' This step inserts the missing keys and sets their month values; it must follow
                ' the accumulating step above, otherwise the newly inserted keys would be found
                ' there and counted again.
                UpdateMonthlyHitsWithDailyHits2(columnName)
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "ProcessHits()", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Builds a SQL expression adding up to 12 Int32 columns other than Total Hits, in column
        ''' order; columns "Jan-Y" and "Feb-Y" give "([Jan-Y]+[Feb-Y])". With a filter set, or no
        ''' qualifying column, it answers "()", and a Nothing table answers "" after logging.
        ''' </summary>
        Private Function ConstructQueryToSumColumnValues(ByVal dtMaxColumns As DataTable) As String
            Dim strQuery As String = ""
            Dim i As Integer
            Try
                If Not (dtMaxColumns Is Nothing) And dtMaxColumns.Columns.Count > 0 Then
                    i = 1
                    If ColumnFilterPrimary = "" AndAlso ColumnFilterSecondary = "" Then
                        For Each strmaxColumns As DataColumn In dtMaxColumns.Columns
                            If strmaxColumns.DataType.ToString = "System.Int32" AndAlso strmaxColumns.ColumnName <> "Total Hits" AndAlso i <= 12 Then
                                strQuery = strQuery + "[" + strmaxColumns.ColumnName + "]+"
                                i += 1
                            End If
                        Next
                    End If
                    If strQuery.EndsWith("+") Then
                        strQuery = strQuery.Remove(strQuery.Length - 1)
                    End If
                    strQuery = "(" + strQuery + ")"
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "ConstructQueryToSumColumnValues()", ex.Message)
            End Try
            Return strQuery
        End Function

        ''' <summary>
        ''' For each month window and each current-day row whose key was missing from the monthly
        ''' table, sets that month column to the sum of the row's day columns from day1 to the row's
        ''' offset in the window. It assigns rather than adds, which fits because those rows were
        ''' just inserted with zeros.
        ''' </summary>
        Private Sub UpdateMonthlyHitsWithDailyHits2(ByVal billcode As String)
            Dim dtsitehits As New DataTable
            Dim storedate As String = ""
            Dim endOfMonth As String
            Dim strMonthAndYear As String
            endOfMonth = ""
            Dim strSiteName As String = ""
            strMonthAndYear = ""
            Try
                If sqlConn.State = ConnectionState.Open Then
                    ' Inserts the missing keys into the monthly table and hands those rows back in
                    ' dtsitehits; with the connection closed dtsitehits stays empty and nothing is
                    ' updated.
                    GetPageUrlsFromMonthlyHitsTable(billcode, dtsitehits)
                End If

                If htDates IsNot Nothing Then
                    For Each strKey As String In htDates.Keys
                        storedate = strKey
                        endOfMonth = htDates(strKey)
                        strMonthAndYear = GetMonthName(Common.FormatDateTime(storedate).Month) + "-" + CStr(Common.FormatDateTime(storedate).Year)
                        For Each drowSite As DataRow In dtsitehits.Rows
                            strSiteName = drowSite(billcode)
                            Dim checkdate As String = ""
                            checkdate = drowSite("Last Accessed Date")
                            ' A row counts for a window when its date lies between the window's
                            ' start and end text, all three parsed by the Common helper.
                            If Common.FormatDateTime(checkdate) >= Common.FormatDateTime(storedate) AndAlso Common.FormatDateTime(checkdate) <= Common.FormatDateTime(endOfMonth) Then
                                Dim dayCount As Integer = 1
                                ' dayCount is the days since the window start plus one: a window
                                ' starting on day 1 and a row dated day 10 sum day1 to day10,
                                ' while a rollover window starting on day 15 and a row on day 20
                                ' sum day1 to day6.
                                dayCount = Common.FormatDateTime(checkdate).Subtract(Common.FormatDateTime(storedate)).Days + 1

                                Try
                                    Dim intmonthhits As Int32 = 0
                                    Dim updateMonthlyQuery As String = ""
                                    intmonthhits = GetHitsCalculationQuery111(drowSite, dayCount)
                                    ' The key value is quoted by the text helper, and the month
                                    ' column is the bracketed "Mon-YYYY" label of the window.
                                    updateMonthlyQuery = "UPDATE " & MonthlyHitsTableName & " SET [" & strMonthAndYear & "]=" & intmonthhits & " WHERE [" & billcode & "]=" & Pelvera.Office.Application.Text.StringFormat.Quotes(strSiteName)
                                    Pelvera.PELMEDOR.Data.ExecuteQuery(updateMonthlyQuery, sqlConn, "")
                                    updateMonthlyQuery = ""
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "UpdateMonthlyHitsWithDailyHits2()-1", ex.Message)
                                End Try
                                dayCount = 0
                            End If
                            strSiteName = ""
                        Next
                        strMonthAndYear = ""
                        storedate = ""
                        endOfMonth = ""
                    Next
                End If

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "UpdateMonthlyHitsWithDailyHits2()-2", ex.Message)
            Finally
                If dtsitehits IsNot Nothing Then
                    dtsitehits.Dispose()
                    dtsitehits = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Reads the whole monthly table, selects current-day rows whose key the monthly table
        ''' lacks, inserts each as a monthly row with its first three values and zeros elsewhere,
        ''' and returns those rows through dtMonthlyHits. Each insert is saved at once, so a failing
        ''' row is dropped and logged without stopping the rest.
        ''' </summary>
        Private Sub GetPageUrlsFromMonthlyHitsTable(ByVal billcode As String, ByRef dtMonthlyHits As DataTable)
            Dim monthlydataAdapter As SqlDataAdapter
            Dim dtcompleteData As New DataTable
            monthlydataAdapter = Nothing
            Dim sqlcmdbuilder As SqlCommandBuilder = Nothing
            Try
                monthlydataAdapter = New SqlDataAdapter("Select * from " & MonthlyHitsTableName, sqlConn)
                If monthlydataAdapter IsNot Nothing Then
                    sqlcmdbuilder = New SqlCommandBuilder(monthlydataAdapter)
                    ' The command builder derives the INSERT from the SELECT; only inserts are
                    ' needed because only added rows are saved.
                    monthlydataAdapter.InsertCommand = sqlcmdbuilder.GetInsertCommand()
                    monthlydataAdapter.Fill(dtcompleteData)

                    ' Selected before any insert, so the returned rows are exactly the keys that
                    ' were missing.
                    dtMonthlyHits = Pelvera.PELMEDOR.Data.OpenQuery("Select * from " & DailyHitsTableName & " where [" & billcode & "] not in (select [" & billcode & "] from " & MonthlyHitsTableName & ")", sqlConn, "AddDailyHitsIntoMonthlyHitsTable()", False)

                    If dtMonthlyHits IsNot Nothing AndAlso dtMonthlyHits.Rows.Count > 0 Then
                        For Each drow As DataRow In dtMonthlyHits.Rows
                            Dim dataarray() As Object = drow.ItemArray
                            Dim newrowcurrent As DataRow = dtcompleteData.NewRow
                            If dataarray IsNot Nothing AndAlso dataarray.Length > 0 Then
                                Try
                                    ' The first three values (web URL, title, date) are copied by
                                    ' position, so the daily and monthly tables must share that
                                    ' column order.
                                    newrowcurrent(0) = dataarray(0)
                                    newrowcurrent(1) = dataarray(1)
                                    newrowcurrent(2) = dataarray(2)

                                    For i As Integer = 3 To dtcompleteData.Columns.Count - 1
                                        newrowcurrent(i) = 0
                                    Next

                                    dtcompleteData.Rows.Add(newrowcurrent)
                                    newrowcurrent = Nothing

                                    ' Rows from Fill are Unchanged and only the new row is Added,
                                    ' so each Update call sends a single INSERT.
                                    monthlydataAdapter.Update(dtcompleteData)
                                Catch ex As Exception
                                    ' RejectChanges removes the pending row so the next Update
                                    ' does not retry it.
                                    dtcompleteData.RejectChanges()
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "AddPageUrlsIntoMonthlyHitsTable()-1", ex.Message)
                                End Try
                                dataarray = Nothing
                            End If
                        Next
                    End If
                End If

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "AddPageUrlsIntoMonthlyHitsTable()-2", ex.Message)
            Finally
                If dtcompleteData IsNot Nothing Then
                    dtcompleteData.Dispose()
                    dtcompleteData = Nothing
                End If
                If monthlydataAdapter IsNot Nothing Then
                    monthlydataAdapter.Dispose()
                    monthlydataAdapter = Nothing
                End If
                If sqlcmdbuilder IsNot Nothing Then
                    sqlcmdbuilder.Dispose()
                    sqlcmdbuilder = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Deletes daily rows dated before monthBlobDate; the "s" format, yyyy-MM-ddTHH:mm:ss, is
        ''' read the same way by SQL Server whatever its language setting.
        ''' </summary>
        Private Sub DeleteDailyHitsRecordsSinceRollOverDate()
            Dim strdelQuery As String = ""
            Try
                strdelQuery = "Delete from " & DailyHitsTableName & " where [Last Accessed Date]<'" & monthBlobDate.ToString("s") & "'"
                Pelvera.PELMEDOR.Data.ExecuteQuery(strdelQuery, sqlConn, "")
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "DeleteDailyHitsRecordsSinceRollOverDate()", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Keeps only rows whose Page URL lies below subSiteUrl; single quotes are doubled so the
        ''' literal stays intact. A subSiteUrl ending "/site" keeps "/site/page" but drops "/site"
        ''' itself and "/sites/page".
        ''' </summary>
        Private Sub DeleteOtherSiteHitsForAllSitesReport(ByVal strTableName As String)
            Dim strdelUrlQuery As String = ""
            Try
                strdelUrlQuery = "Delete from " & strTableName & " where [Page URL] not like '" & subSiteUrl.Replace("'", "''") & "/%' "
                Pelvera.PELMEDOR.Data.ExecuteQuery(strdelUrlQuery, sqlConn, "")
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "DeleteDailyHitsRecordsSinceRollOverDate()", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Adds current-day hits to monthly rows that already exist: for each window, a row dated
        ''' inside it adds day1 through its offset to the window's month column and updates the
        ''' row's Last Accessed Date. For the first window enumerated only, a row in a later month
        ''' and within 31 days after monthBlobDate also adds its rollover-range days to the rollover
        ''' month's column.
        ''' </summary>
        Private Sub UpdateMonthlyHitsWithDailyHits1(ByRef dtDailyHits As DataTable, ByVal billcode As String)
            Dim canProceed As Boolean
            Dim checkdate As String
            Dim endOfMonth As String
            Dim keyCount As Integer
            Dim strMonthAndYear As String
            Dim strSiteName As String
            Dim storedate As String = ""
            endOfMonth = ""
            strSiteName = ""
            strMonthAndYear = ""
            keyCount = 0
            checkdate = ""
            Dim updateQuery As String = ""
            canProceed = False
            Dim intHits As Integer = 0
            Try
                If htDates IsNot Nothing Then
                    For Each strKey As String In htDates.Keys
                        storedate = strKey
                        endOfMonth = htDates(strKey)
                        For Each drowSite As DataRow In dtDailyHits.Rows
                            strSiteName = ""
                            strMonthAndYear = ""
                            strSiteName = drowSite(billcode)
                            ' The month label is built from the window start; a window starting in
                            ' month 3 of year Y updates column "Mar-Y".
                            strMonthAndYear = GetMonthName(CDate(storedate).Month) + "-" + CStr(CDate(storedate).Year)
                            checkdate = ""
                            checkdate = drowSite("Last Accessed Date")
                            Try
                                canProceed = False
                                ' A date that cannot be parsed is logged and the row is skipped
                                ' for this window instead of ending the method.
                                If CDate(checkdate) >= CDate(storedate) AndAlso CDate(checkdate) <= CDate(endOfMonth) Then
                                    canProceed = True
                                End If
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "UpdateMonthlyHitsWithDailyHits1()-can proceed", ex.Message)
                            End Try

                            If canProceed Then
                                Dim dayCount As Integer = 1
                                dayCount = CDate(checkdate).Subtract(CDate(storedate)).Days + 1
                                intHits = 0
                                intHits = GetHitsCalculationQuery111(drowSite, dayCount)
                                updateQuery = ""
                                ' One batch reads the current month value into @v1, adds intHits,
                                ' or uses intHits alone when the column is NULL, and writes it
                                ' back, so hits accumulate.
                                updateQuery = " Declare @v1 int SELECT @v1=[" & strMonthAndYear & "] from " & MonthlyHitsTableName & " WHERE [" & billcode & "]=" & Pelvera.Office.Application.Text.StringFormat.Quotes(strSiteName) & " IF @v1 is not null SET @v1=(@v1+" & intHits & ")  Else SET @v1=" & intHits & " UPDATE " & MonthlyHitsTableName & " SET [" & strMonthAndYear & "]=@v1 WHERE [" & billcode & "]=" & Pelvera.Office.Application.Text.StringFormat.Quotes(strSiteName)
                                Pelvera.PELMEDOR.Data.ExecuteQuery(updateQuery, sqlConn, "")
                                updateQuery = ""
                                ' The date is written in the "s" format so SQL Server reads it
                                ' independently of its language setting.
                                updateQuery = " UPDATE " & MonthlyHitsTableName & " SET [Last Accessed Date]='" & CDate(drowSite("Last Accessed Date")).ToString("s") & "' WHERE [" & billcode & "]=" & Pelvera.Office.Application.Text.StringFormat.Quotes(strSiteName)
                                Pelvera.PELMEDOR.Data.ExecuteQuery(updateQuery, sqlConn, "UpdateMonthlyHitswWithDailyHits1- Updating daily date 2")
                                dayCount = 0
                            End If

                            If keyCount = 0 Then
                                Try
                                    If CDate(checkdate) > monthBlobDate Then
                                        ' Applies only when the row is after monthBlobDate by
                                        ' fewer than 31 days and its month number is greater.
                                        If CDate(checkdate).Subtract(monthBlobDate).Days < 31 Then
                                            If CDate(checkdate).Month > monthBlobDate.Month Then
                                                Dim startDay As Integer = 1
                                                Dim endDay As Integer = 1
                                                startDay = CDate(checkdate).Day + 1
                                                ' Example: monthBlobDate on day 25 of a 30-day month
                                                ' and a row dated day 3 of the next month give
                                                ' startDay 4 and endDay 5 + 4 = 9, so day4 through
                                                ' day9 are added to the rollover month.
                                                endDay = GetLastDateOfMonth(monthBlobDate).Subtract(monthBlobDate).Days + startDay
                                                strMonthAndYear = ""
                                                strMonthAndYear = GetMonthName(monthBlobDate.Month) + "-" + CStr(monthBlobDate.Year)
                                                intHits = 0
                                                intHits = GetHitsCalculationAfterRolloverDateQuery(drowSite, startDay, endDay)
                                                updateQuery = ""
                                                updateQuery = " Declare @v1 int SELECT @v1=[" & strMonthAndYear & "] from " & MonthlyHitsTableName & " WHERE [" & billcode & "]=" & Pelvera.Office.Application.Text.StringFormat.Quotes(strSiteName) & " if @v1 is not null set @v1=(@v1+" & intHits & ") Else SET @v1=" & intHits & " UPDATE " & MonthlyHitsTableName & " SET [" & strMonthAndYear & "]=@v1 WHERE [" & billcode & "]=" & Pelvera.Office.Application.Text.StringFormat.Quotes(strSiteName)
                                                Pelvera.PELMEDOR.Data.ExecuteQuery(updateQuery, sqlConn, "")
                                                Dim lastAccessedDate As DateTime = CDate(drowSite("Last Accessed Date"))
                                                updateQuery = ""
                                                updateQuery = " UPDATE " & MonthlyHitsTableName & " SET [Last Accessed Date]='" & lastAccessedDate.ToString("s") & "' WHERE [" & billcode & "]=" & Pelvera.Office.Application.Text.StringFormat.Quotes(strSiteName)
                                                Pelvera.PELMEDOR.Data.ExecuteQuery(updateQuery, sqlConn, "UpdateMonthlyHitswWithDailyHits1- Updating daily date 2------->")
                                            End If
                                        End If
                                    End If
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "UpdateMonthlyHitsWithDailyHits1()-1", ex.Message)
                                End Try
                            End If
                        Next
                        keyCount = keyCount + 1
                        storedate = ""
                        endOfMonth = ""
                    Next
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "UpdateMonthlyHitsWithDailyHits1()-2", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Builds the monthly table for the merge: Web URL, the title column, Last Accessed Date,
        ''' then one Int32 column per label with default 0. Labels run from the current month back
        ''' through the rollover month and 30 months before it, with Total Hits first; source
        ''' columns named Month1, Month2 and so on are renamed to these labels so their values copy.
        ''' </summary>
        Private Function AddDailyHitsIntoMonthlyHitsTable(ByVal dtHits As DataTable) As DataTable
            Dim dtMonthHits As New DataTable
            Dim collmonthnames As New Dictionary(Of String, String)
            Try
                Dim enddateoffset As DateTimeOffset = Now.Date
                Dim counterPeriod As Integer

                ' Total Hits keeps its name, and MonthColumnNames never records it.
                collmonthnames.Add("Total Hits", "Total Hits")

                'CHECK IF MONTH CHANGED
                If enddateoffset.Month <> monthBlobDate.Month Then
                    counterPeriod = 0
                    'ADD EACH MONTH
                    If enddateoffset > CType(monthBlobDate, DateTimeOffset) Then
                        ' Walks back from today's month to the rollover month, excluding it: a
                        ' rollover in March with today in May gives Month01 = May and Month02 =
                        ' April, each with a full-month window in htDates. Only month numbers are
                        ' compared, and the loop runs only when today is later.
                        While enddateoffset.Month <> monthBlobDate.Month
                            counterPeriod = counterPeriod + 1
                            collmonthnames.Add("Month0" + CStr(counterPeriod), GetMonthName(enddateoffset.Month) + "-" + CStr(enddateoffset.Year))
                            GetFirstAndLastDateOfMonth2(enddateoffset.Month, enddateoffset.Year, False)
                            enddateoffset = enddateoffset.AddMonths(-1)
                        End While
                    End If
                End If

                ' Month1 is the rollover month; keys Month2 to Month31 then step back one month
                ' each.
                collmonthnames.Add("Month1", GetMonthName(monthBlobDate.Month) + "-" + CStr(monthBlobDate.Year))

                For i As Integer = 2 To 31
                    Try
                        Dim datadd As DateTime = monthBlobDate.AddMonths(-(i - 1))
                        Dim month As String = ""
                        Dim data As String = ""
                        month = "Month" + CStr(i)
                        data = GetMonthName(datadd.Month) + "-" + CStr(datadd.Year)
                        If Not collmonthnames.ContainsKey(month) Then
                            collmonthnames.Add(month, data)
                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "ReplaceColumnNamesWithMonthName()-1", ex.Message)
                    End Try
                Next

                If dtHits IsNot Nothing Then

                    Dim vTitle As String = ""
                    vTitle = dtHits.Columns(1).ColumnName

                    dtMonthHits.Columns.Add("Web URL", Type.GetType("System.String"))
                    dtMonthHits.Columns.Add(vTitle, Type.GetType("System.String"))
                    dtMonthHits.Columns.Add("Last Accessed Date", Type.GetType("System.DateTime"))

                    If collmonthnames IsNot Nothing Then

                        Dim datacolumn As DataColumn
                        For Each strColVal As String In collmonthnames.Keys
                            datacolumn = New DataColumn(collmonthnames(strColVal), Type.GetType("System.Int32"))

                            If datacolumn IsNot Nothing Then
                                datacolumn.DefaultValue = 0
                                ' A source column with this key is renamed to its label so the
                                ' by-name copy below finds it; whether it is kept depends on
                                ' reportExport.
                                If dtHits.Columns.Contains(strColVal) Then
                                    Dim colname As String = ""
                                    colname = collmonthnames(strColVal)

                                    If reportExport Then
                                        dtMonthHits.Columns.Add(datacolumn)
                                        dtHits.Columns(strColVal).ColumnName = colname
                                        If colname <> "Total Hits" AndAlso Not MonthColumnNames.Contains(colname) Then
                                            MonthColumnNames.Add(colname)
                                        End If
                                    ElseIf MonthColumnNames.Contains(colname) Then
                                        ' Without export, a source month column is kept only if an
                                        ' earlier call recorded its label in MonthColumnNames.
                                        dtMonthHits.Columns.Add(datacolumn)
                                        dtHits.Columns(strColVal).ColumnName = colname
                                    End If
                                Else
                                    ' A label with no source column still gets an Int32 column
                                    ' defaulting to 0, so each window's month has a column to
                                    ' update later.
                                    dtMonthHits.Columns.Add(datacolumn)
                                    If collmonthnames(strColVal) <> "Total Hits" AndAlso Not MonthColumnNames.Contains(collmonthnames(strColVal)) Then
                                        MonthColumnNames.Add(collmonthnames(strColVal))
                                    End If
                                End If

                                datacolumn.Dispose()
                                datacolumn = Nothing
                            End If
                        Next

                        collmonthnames.Clear()
                        collmonthnames = Nothing
                    End If

                    ' Values are copied by the renamed column names; source columns with no
                    ' matching target, such as a month not kept, are dropped.
                    For Each drow As DataRow In dtHits.Rows
                        Dim dataarray() As Object = drow.ItemArray
                        Dim newrowcurrent As DataRow = dtMonthHits.NewRow
                        If dataarray IsNot Nothing Then
                            For i As Integer = 0 To dataarray.Length - 1
                                Try
                                    If dtMonthHits.Columns.Contains(dtHits.Columns(i).ColumnName) Then
                                        newrowcurrent(dtHits.Columns(i).ColumnName) = dataarray(i)
                                    End If
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "ReplaceColumnNamesWithMonthName()-2", ex.Message)
                                End Try
                            Next
                            dataarray = Nothing
                        End If

                        dtMonthHits.Rows.Add(newrowcurrent)
                        newrowcurrent = Nothing
                    Next

                End If
                dtMonthHits.AcceptChanges()
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "ReplaceColumnNamesWithMonthName()-3", ex.Message)
            Finally
                If dtHits IsNot Nothing Then
                    dtHits.Dispose()
                    dtHits = Nothing
                    collmonthnames = Nothing
                End If
            End Try
            Return dtMonthHits
        End Function

        ''' <summary>
        ''' Sums the row's columns day1 through dayCount; dayCount 3 gives day1 + day2 + day3. A
        ''' missing column or a value that cannot be added ends the loop, is logged, and the sum so
        ''' far is returned; dayCount below 1 gives 0.
        ''' </summary>
        Private Function GetHitsCalculationQuery111(ByVal drow As DataRow, ByVal dayCount As Integer) As Int32
            Dim totalvalue As Int32 = 0
            Try
                For i As Integer = 1 To dayCount
                    totalvalue += drow("day" + CStr(i))
                Next
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetHitsCalculationQuery111()", ex.Message)
            End Try
            Return totalvalue
        End Function

        ''' <summary>
        ''' Sums day columns from count to dayCount inclusive under the same error rule; count
        ''' greater than dayCount gives 0.
        ''' </summary>
        Private Function GetHitsCalculationAfterRolloverDateQuery(ByVal drow As DataRow, ByVal count As Integer, ByVal dayCount As Integer) As Int32
            Dim totalvalue As Int32 = 0
            Try
                For i As Integer = count To dayCount
                    totalvalue += drow("day" + CStr(i))
                Next
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetHitsCalculationAfterRolloverDateQuery()", ex.Message)
            End Try
            Return totalvalue
        End Function

        ''' <summary>
        ''' Three-letter English month names that build the "Mon-YYYY" column labels; a number
        ''' outside 1 to 12 gives "", producing a label like "-YYYY".
        ''' </summary>
        Private Function GetMonthName(ByVal monthNumber As Int32) As String
            Dim month As String = ""
            Try
                Select Case monthNumber
                    Case 1
                        month = "Jan"
                    Case 2
                        month = "Feb"
                    Case 3
                        month = "Mar"
                    Case 4
                        month = "Apr"
                    Case 5
                        month = "May"
                    Case 6
                        month = "Jun"
                    Case 7
                        month = "Jul"
                    Case 8
                        month = "Aug"
                    Case 9
                        month = "Sep"
                    Case 10
                        month = "Oct"
                    Case 11
                        month = "Nov"
                    Case 12
                        month = "Dec"
                End Select
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetMonthName()", ex.Message)
            End Try
            Return month
        End Function

        ''' <summary>
        ''' Adds one window to htDates for month m of year y: keyed by the month's first day or,
        ''' when IsRolloverDate is True, by monthBlobDate's day within that month, and valued by the
        ''' month's last day, both as DateTime.ToString text. Errors, such as a day beyond the
        ''' month's length, are logged and add nothing.
        ''' </summary>
        Public Sub GetFirstAndLastDateOfMonth2(ByVal m As Integer, ByVal y As Integer, Optional ByVal IsRolloverDate As Boolean = False)
            Dim maxDate As String = ""
            Dim minDate As String = ""
            Dim st2 As String()
            Dim st1 As String()
            Dim data2 As String
            Dim data1 As String
            Dim res1 As Integer
            Dim res2 As Integer
            Dim dtStartdate As DateTime
            Dim res3 As Integer
            Dim res4 As Integer
            Dim res5 As Integer
            Dim dtmaxdate As DateTime
            Dim res6 As Integer

            Try
                ' The text is built month/day/year and parsed back in that same order below, so
                ' the machine's date format matters only at the final ToString.
                minDate = CStr(m) + "/1/" + CStr(y)

                Select Case m
                    Case 1, 3, 5, 7, 8, 10, 12
                        maxDate = CStr(m) + "/31/" + CStr(y)
                    Case 2
                        ' February gets 29 days when y is divisible by 4 and 28 otherwise.
                        If y Mod 4 = 0 Then
                            maxDate = "2/29/" + CStr(y)
                        Else
                            maxDate = "2/28/" + CStr(y)
                        End If
                    Case 4, 6, 9, 11
                        maxDate = CStr(m) + "/30/" + CStr(y)
                End Select

                st1 = Nothing
                data1 = ""
                data1 = minDate
                If data1 <> String.Empty Then
                    If data1.ToString.Contains("-") Then
                        st1 = data1.ToString.Split("-"c)
                    ElseIf data1.ToString.Contains("/") Then
                        st1 = data1.ToString.Split("/"c)
                    End If

                    ' For "4/1/Y", st1 holds "4", "1" and "Y": res1 is the day, res2 the month and
                    ' res3 the year.
                    res1 = st1(1)
                    res2 = st1(0)
                    res3 = st1(2)
                    dtStartdate = New DateTime(res3, res2, res1)

                    If Not IsDBNull(dtStartdate) Then
                        minDate = dtStartdate.ToString
                    End If
                End If

                st2 = Nothing
                data2 = ""
                data2 = maxDate
                If data2 <> String.Empty Then
                    If data2.ToString.Contains("-") Then
                        st2 = data2.ToString.Split("-"c)
                    ElseIf data2.ToString.Contains("/") Then
                        st2 = data2.ToString.Split("/"c)
                    End If

                    res4 = st2(1)
                    res5 = st2(0)
                    res6 = st2(2)
                    dtmaxdate = New DateTime(res6, res5, res4)

                    If Not IsDBNull(dtmaxdate) Then
                        maxDate = dtmaxdate.ToString
                    End If
                End If

                ' Only the first-day key is tested, including before a rollover key is added.
                If htDates IsNot Nothing AndAlso Not htDates.ContainsKey(minDate) Then
                    If IsRolloverDate Then
                        Dim blobDateSto As String() = Nothing
                        Dim rolloverDateString As String = ""
                        ' monthBlobDate on day 15 with m = 3 gives "3/15/Y", which is parsed and
                        ' turned into the window start text.
                        rolloverDateString = CStr(m) + "/" + CStr(monthBlobDate.Day) + "/" + CStr(y)

                        If rolloverDateString <> String.Empty Then
                            If rolloverDateString.ToString.Contains("-") Then
                                blobDateSto = rolloverDateString.ToString.Split("-"c)
                            ElseIf rolloverDateString.ToString.Contains("/") Then
                                blobDateSto = rolloverDateString.ToString.Split("/"c)
                            End If
                            Dim newday As Integer = blobDateSto(1)
                            Dim newmonth As Integer = blobDateSto(0)
                            Dim newyear As Integer = blobDateSto(2)
                            Dim newdatetime As New DateTime(newyear, newmonth, newday)

                            If Not IsDBNull(newdatetime) Then
                                rolloverDateString = newdatetime.ToString
                            End If
                        End If

                        htDates.Add(rolloverDateString, maxDate)
                    Else
                        htDates.Add(minDate, maxDate)
                    End If
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetFirstAndLastDateOfMonth()", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Walks forward a day at a time from the given date until the next day falls in another
        ''' month, returning the month's last day with the input's time of day; day 25 of a 30-day
        ''' month takes 5 steps to day 30. It is called with monthBlobDate, which need not be a
        ''' first day.
        ''' </summary>
        Private Function GetLastDateOfMonth(ByVal firstDayOfMonth As DateTime) As DateTime
            Dim currDate As DateTime = DateTime.MinValue
            Try
                currDate = firstDayOfMonth
                While firstDayOfMonth.Month = currDate.AddDays(1).Month
                    currDate = currDate.AddDays(1)
                End While
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetLastDateOfMonth()", ex.Message)
            End Try
            Return currDate
        End Function

        ''' <summary>
        ''' Creates the monthly table for "Old" or the daily table otherwise and bulk-loads dtHits
        ''' into it. The daily table is then indexed on its date, cut to rows from monthBlobDate on
        ''' and, for scope 3 with a subSiteUrl, limited to that site; the monthly table gets only
        ''' the scope-3 filter. dtHits is disposed in every case, so callers must not use it
        ''' afterwards.
        ''' </summary>
        Public Sub CreateSqlTable(ByVal strTableType As String, ByVal dtHits As DataTable)
            Dim strIndexQuery As String
            Dim strCreateQuery As String = ""
            strIndexQuery = ""
            Try
                ' The query builder also sets the monthly or daily table name, so it must run
                ' before the upload and the follow-up queries that use those names.
                strCreateQuery = GenerateTableCreationQuery(dtHits, strTableType)
                If sqlConn IsNot Nothing Then
                    If sqlConn.State = ConnectionState.Open Then
                        ' With the connection closed nothing is written and nothing is logged.
                        If Pelvera.PELMEDOR.Data.ExecuteQuery(strCreateQuery, sqlConn, "CreateSQLTable()") Then
                            UploadRecordsToDb(dtHits, strTableType)
                            If strTableType = "Current" Then
                                ' The index on Last Accessed Date serves the date cutoff delete
                                ' and the month-window reads.
                                strIndexQuery = "Create index dateIndex1 on " & DailyHitsTableName & " ([Last Accessed Date])"
                                Pelvera.PELMEDOR.Data.ExecuteQuery(strIndexQuery, sqlConn, "CreateSQLTable()-Index creation")
                                ' Runs after the upload so loaded rows older than monthBlobDate
                                ' are removed.
                                DeleteDailyHitsRecordsSinceRollOverDate()
                                If Not String.IsNullOrEmpty(subSiteUrl) And reportScope = 3 Then
                                    DeleteOtherSiteHitsForAllSitesReport(DailyHitsTableName)
                                End If
                            ElseIf Not String.IsNullOrEmpty(subSiteUrl) And reportScope = 3 Then
                                DeleteOtherSiteHitsForAllSitesReport(MonthlyHitsTableName)
                            End If
                        Else
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "CreateSQLTable()", "Hits Table can not be created.")
                        End If
                    End If
                Else
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "CreateSQLTable()", "db connection is nothing.")
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "CreateSQLTable()", ex.Message)
            Finally
                If dtHits IsNot Nothing Then
                    dtHits.Dispose()
                    dtHits = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Builds a CREATE TABLE statement from dtHits and, as a side effect, chooses the table
        ''' name: a scope-3 monthly table is SiteMonthlyHitsTable, any other monthly table gets a
        ''' timestamped free name, and the daily table is SiteDailyHitsTable. Columns map by type:
        ''' DateTime to DateTime, Int32 to int defaulting to 0, the string branch to nVarchar(1800);
        ''' other types add no column.
        ''' </summary>
        Private Function GenerateTableCreationQuery(ByVal dtHits As DataTable, ByVal strTableType As String) As String
            Dim strColumns As String
            Dim strQuery As String = ""
            strColumns = ""
            Try
                If strTableType = "Old" Then
                    If reportScope = 3 Then
                        MonthlyHitsTableName = "SiteMonthlyHitsTable"
                    Else
                        GetMonthlyHitsTableName()
                    End If
                    strQuery = "Create Table " & MonthlyHitsTableName & "("
                Else
                    DailyHitsTableName = "SiteDailyHitsTable"
                    strQuery = "Create Table " & DailyHitsTableName & "("
                End If

                If dtHits IsNot Nothing AndAlso dtHits.Columns.Count > 0 Then
                    ' Example: columns Last Accessed Date (DateTime) and Jan-Y (Int32) give "[Last
                    ' Accessed Date] DateTime,[Jan-Y] int Default 0" once the last comma is cut.
                    For Each dc As DataColumn In dtHits.Columns
                        If dc.DataType.ToString Is Type.GetType("System.String").ToString Then
                            strColumns = strColumns + "[" + dc.ColumnName + "] nVarchar(1800),"
                        ElseIf dc.DataType.ToString = Type.GetType("System.DateTime").ToString Then
                            strColumns = strColumns + "[" + dc.ColumnName + "] DateTime,"
                        ElseIf dc.DataType.ToString = Type.GetType("System.Int32").ToString Then
                            strColumns = strColumns + "[" + dc.ColumnName + "] int Default 0,"
                        End If
                    Next
                End If
                If strColumns.EndsWith(",") Then
                    strColumns = strColumns.Remove(strColumns.Length - 1)
                End If
                strQuery = strQuery + strColumns + ")"
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GenerateTableCreationQuery()", ex.Message)
            End Try
            Return strQuery
        End Function

        ''' <summary>
        ''' Names the monthly table SiteMonthlyHitsTable plus the time as yyyyMMddhhmmss, with
        ''' 12-hour hours, and calls itself again while that name exists, which repeats until the
        ''' clock reaches a second whose name is free.
        ''' </summary>
        Private Sub GetMonthlyHitsTableName()
            Try
                MonthlyHitsTableName = "SiteMonthlyHitsTable" + Now.ToString("yyyyMMddhhmmss")
                If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(sqlConn, MonthlyHitsTableName, "GetMonthlyHitsTableName()") Then
                    GetMonthlyHitsTableName()
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetMonthlyHitsTableName()", "MonthlyHitsTableName already available in Database")
            End Try
        End Sub

        ''' <summary>
        ''' Bulk-loads dtHits into the table named for strTableType under a table lock, firing
        ''' triggers and running each batch in its own transaction. No column mappings are set, so
        ''' columns match by position, which holds because the table was created from the same
        ''' DataTable. Over 1000 rows go in batches of 1000; smaller loads go as one batch.
        ''' </summary>
        Public Sub UploadRecordsToDb(ByVal dtHits As DataTable, ByVal strTableType As String)
            Dim bulkCopy As SqlBulkCopy = Nothing
            Try
                bulkCopy = New SqlBulkCopy(sqlConn, SqlBulkCopyOptions.TableLock Or SqlBulkCopyOptions.FireTriggers Or SqlBulkCopyOptions.UseInternalTransaction, Nothing)
                If strTableType = "Old" Then
                    bulkCopy.DestinationTableName = MonthlyHitsTableName
                Else
                    bulkCopy.DestinationTableName = DailyHitsTableName
                End If
                If dtHits.Rows.Count > 1000 Then
                    bulkCopy.BatchSize = 1000
                End If
                bulkCopy.WriteToServer(dtHits)
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "UploadRecordsToDB()", ex.Message)
            Finally
                bulkCopy.Close()
                bulkCopy = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Name of the monthly SQL table, set by GenerateTableCreationQuery and used by every merge
        ''' query.
        ''' </summary>
        Public Property MonthlyHitsTableName() As String
            Get
                Return MonthlyHitsTableStore
            End Get
            Set(ByVal value As String)
                MonthlyHitsTableStore = value
            End Set
        End Property

        ''' <summary>
        ''' Name of the daily SQL table; GenerateTableCreationQuery sets it to SiteDailyHitsTable.
        ''' </summary>
        Public Property DailyHitsTableName() As String
            Get
                Return DailyHitsTableStore
            End Get
            Set(ByVal value As String)
                DailyHitsTableStore = value
            End Set
        End Property
    End Class

#End Region
End Class
