' Validates SharePoint addresses (web application, site, site collection, list, library), reads
' IIS and usage-logging settings, tests audit flags, turns principal IDs and change records into
' report text, and builds CAML Or queries over workflow status fields. SiteHitsCollector takes
' usage rows from the log parser, rewrites their dates, renames month columns to "Mmm-yyyy"
' titles, bulk-loads the monthly and daily SQL tables it creates, then folds daily hits into the
' monthly table. Within one GetHits2 call the monthly pass must run first, because it sets the
' rollover date and the month ranges that the merge reads. MonthColumnNames and the month ranges
' are shared by every collector in the process.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Workflow
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging
Imports Pelvera.Office.Application.UI

Public Class CommonFunctions2

    ''' <summary>
    ''' Holds month column titles such as "Mar-2024", gathered by ReplaceColumnNamesWithMonthName
    ''' across all collectors in the process. When a collector is built with addAllColumns False, a
    ''' month column is kept only if its title is already in this list. An earlier pass with
    ''' addAllColumns True therefore decides which months later passes keep. Nothing in this class
    ''' clears the list.
    ''' </summary>
    Public Shared MonthColumnNames As New ArrayList
    ''' <summary>
    ''' ConstructQueryToSumColumnValues builds its sum expression only while this field and
    ''' AlternateHitsFilter are both empty. If either one is set, it returns "()".
    ''' </summary>
    Public Shared DefaultHitsFilter As String = ""
    Public Shared AlternateHitsFilter As String = ""

    ''' <summary>
    ''' Returns True when the URL, with a trailing slash added, equals the response URI of Central
    ''' Administration or of any online web application in the content service, ignoring case. Both
    ''' URIs are resolved for the zone that FindUrlZone picks for the URL. silent suppresses the
    ''' message boxes and most log writes. Any runtime error goes to ErrorHandler and returns False.
    ''' </summary>
    Public Shared Function IsValidWebApplication2(ByVal url As String, Optional ByVal silent As Boolean = False) As Boolean
        On Error GoTo ErrorHandler
        Dim message As String
        Dim webApplications As SPWebApplicationCollection
        Dim webAppUrl As String
        Dim urlZone As SPUrlZone = CommonFunctions.FindUrlZone(url)
        ' This text is appended to the not-found dialog at the end. The ErrorHandler path builds
        ' its own shorter text.
        message = "Please ensure the following:" & vbCrLf & vbCrLf & "- URL is a valid web application URL." & vbCrLf & "- web application is extended." & vbCrLf & "- Currently logged on user account must be an Application Pool user account or" & vbCrLf & "  must be a member of Administrators group in SharePoint Server and Database Server"
        Dim webApplication As SPWebApplication

        If url = "" Then
            If Not silent Then
                MsgBox("Please select or enter a valid URL.", MsgBoxStyle.Exclamation, Common.Product._shortName)
            End If
            Return False
        End If

        If Not LCase(Trim(url)).StartsWith("http://") And Not LCase(Trim(url)).StartsWith("https://") Then
            If Not silent Then
                MsgBox("Invalid URI. The format of the URL could not be determined.", MsgBoxStyle.Exclamation, Common.Product._shortName)
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidWebApplication()", "Invalid URI. The format of the URL could not be determined. - " & url)
            End If
            Return False
        End If

        webAppUrl = url
        webAppUrl = IIf(webAppUrl.EndsWith("/"), webAppUrl, webAppUrl & "/")

        ' Without a content service the result is False, and the connection dialog follows unless
        ' silent is set.
        If Not SPWebService.ContentService Is Nothing Then
            ' Central Administration is tested first, using the same zone that FindUrlZone chose
            ' for the entered URL.
            If LCase(SPAdministrationWebApplication.Local.GetResponseUri(urlZone).ToString) = LCase(webAppUrl) Then
                IsValidWebApplication2 = True
            Else
                webApplications = SPWebService.ContentService.WebApplications
                ' The loop stops at the first match. Applications that do not match leave the
                ' result at its default of False.
                For Each webApplication In webApplications
                    ' AndAlso means GetResponseUri is only asked of online applications, so a
                    ' stopped or unprovisioned application can never match.
                    If webApplication.Status = SPObjectStatus.Online AndAlso LCase(webApplication.GetResponseUri(urlZone).ToString) = LCase(webAppUrl) Then
                        IsValidWebApplication2 = True
                        Exit For
                    End If
                Next
                webApplications = Nothing
            End If
        Else
            IsValidWebApplication2 = False
        End If

        ' A failure is reported once here, naming the slash-terminated URL that was actually
        ' compared.
        If Not IsValidWebApplication2 AndAlso Not silent Then
            MsgBox("Unable to connect to '" & webAppUrl & "'. " & message, MsgBoxStyle.Exclamation, Common.Product._shortName)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidWebApplication()", "Unable to connect to '" & webAppUrl & "'. Please ensure the following: URL is a valid web application URL.")
        End If
        Exit Function

' Reached on any runtime error, for example from FindUrlZone or GetResponseUri. If the error came
' before webAppUrl was set, the dialog shows empty quotes. The result here is always False.
ErrorHandler:
        If Not silent Then
            MsgBox("Unable to connect to '" & webAppUrl & "'." & vbCrLf & "Please ensure the following:" & vbCrLf & "- URL is a valid web application URL." & vbCrLf & "- web application is extended.", MsgBoxStyle.Exclamation, Common.Product._shortName)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidWebApplication()", Err.Description)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Validates a site URL by opening it, and requires the entered URL to be the web's own URL
    ''' rather than just an address that reaches it. showMessage controls the dialogs, which are
    ''' modal to ownerForm when one is given; silent is not read. Every False outcome is logged,
    ''' whatever showMessage says.
    ''' </summary>
    Public Shared Function IsValidUrl(ByVal url As String, Optional ByVal silent As Boolean = False, Optional ByVal showMessage As Boolean = False, Optional ByVal ownerForm As FormView = Nothing) As Boolean
        On Error GoTo ErrorHandler
        Dim web As SPWeb

        ' Unlike IsValidWebApplication2, this emptiness test trims first, so an all-space URL is
        ' rejected here.
        If Trim(url) = "" Then
            If showMessage Then
                If Not ownerForm Is Nothing Then
                    MessageBox.Show(ownerForm, "Please select or enter a valid URL.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    MsgBox("Please select or enter a valid URL.", MsgBoxStyle.Exclamation, Common.Product._shortName)
                End If
            End If
            Return False
        End If

        If Not LCase(Trim(url)).StartsWith("http://") And Not LCase(Trim(url)).StartsWith("https://") Then
            If showMessage Then
                If Not ownerForm Is Nothing Then
                    MessageBox.Show(ownerForm, "Please select or enter a valid URL.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    MsgBox("Please select or enter a valid URL.", MsgBoxStyle.Exclamation, Common.Product._shortName)
                End If
            End If
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidURL()", "Invalid URI. The format of the URL could not be determined. - " & url)
            Return False
        End If

        If url.EndsWith("/") Then
            url = Mid(url, 1, Len(url) - 1)
        End If

        ' The SPSite is created inline and reached later only through web.Site for disposal. A
        ' site that cannot be opened raises an error, which jumps to ErrorHandler.
        web = New SPSite(Trim(url)).OpenWeb()
        ' If either test fails, the result is False and the URL-match check below is skipped,
        ' because that check only runs while IsValidUrl is still True.
        If web.WebTemplate = "" OrElse web.Configuration = -1 Then
            IsValidUrl = False
        Else
            IsValidUrl = True
        End If

        If IsValidUrl AndAlso Not url.Equals(web.Url, StringComparison.InvariantCultureIgnoreCase) Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidUrl", "It seems to be an internal URL. Prefer using Public URL configured in AAM", url, web.Url)
            IsValidUrl = False
        End If

        ' Disposal order is the owning SPSite first, then the web. web.Url has to be read before
        ' this point, as it is above.
        If Not web Is Nothing Then
            web.Site.Dispose()
            web.Close()
            web.Dispose()
            web = Nothing
        End If
        ' A full garbage collection is forced after every check.
        GC.Collect()

        ' One message and one log line cover all three failure causes: an empty template, a
        ' Configuration of -1, or a URL mismatch.
        If Not IsValidUrl Then
            If showMessage Then
                If Not ownerForm Is Nothing Then
                    MessageBox.Show(ownerForm, "Please select or enter a valid URL.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    MsgBox("Please select or enter a valid URL.", MsgBoxStyle.Exclamation, Common.Product._shortName)
                End If
            End If
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidURL()", "Unable to connect to '" & Trim(url) & "'. Invalid URL.")
        End If
        Exit Function

' Errors while opening or reading the site land here. They show the same generic message and
' return False.
ErrorHandler:
        If showMessage Then
            If Not ownerForm Is Nothing Then
                MessageBox.Show(ownerForm, "Please select or enter a valid URL.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                MsgBox("Please select or enter a valid URL.", MsgBoxStyle.Exclamation, Common.Product._shortName)
            End If
        End If
        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidURL()", "Unable to connect to '" & Trim(url) & "'. Invalid URL.")
        Return False
    End Function

    ''' <summary>
    ''' A lighter check with no user interaction: the URL must open a site whose web has a template
    ''' and a Configuration other than -1. There is no trailing-slash trimming, no URL-match test
    ''' and no dialog. Errors are logged with their number and return False.
    ''' </summary>
    Public Shared Function IsValidWeb2(ByVal url As String) As Boolean
        On Error GoTo ErrorHandler
        ' Only the exact empty string returns early. Any other text goes to the SPSite constructor
        ' and fails there if it is malformed.
        If url = "" Then
            Return False
        End If

        Dim web As SPWeb = New SPSite(url).OpenWeb()
        If web.WebTemplate = "" OrElse web.Configuration = -1 Then
            If Not web Is Nothing Then
                web.Site.Dispose()
                web.Close()
                web.Dispose()
                web = Nothing
            End If
            Return False
        End If

        If Not web Is Nothing Then
            web.Site.Dispose()
            web.Close()
            web.Dispose()
            web = Nothing
        End If
        Return True

ErrorHandler:
        ' web is still Nothing if the SPSite constructor or OpenWeb failed, which is why disposal
        ' is guarded.
        If Not web Is Nothing Then
            web.Site.Dispose()
            web.Close()
            web.Dispose()
            web = Nothing
        End If
        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidWeb()", Err.Number & vbTab & Err.Description & vbTab & url)
        Return False
    End Function

    ''' <summary>
    ''' Validates a list address by opening the web at that address and searching its lists for one
    ''' whose full root-folder address equals url, ignoring case. Dialogs need both silent False and
    ''' showMessage True, while log entries are written regardless. The match uses url exactly as
    ''' passed, so it must be the list's root folder address with no trailing slash and no page
    ''' name.
    ''' </summary>
    Public Shared Function IsValidList2(ByVal url As String, Optional ByVal silent As Boolean = False, Optional ByVal showMessage As Boolean = True) As Boolean
        Dim message As String
        Dim isValid As Boolean
        Dim listName As String
        Dim lists As SPListCollection
        Dim listUrl, webUrl As String
        Dim web As SPWeb

        ' The input checks run in their own Try. An exception here is logged, and processing
        ' continues with the lookup below.
        Try
            If Trim(url) = "" Then
                If Not silent And showMessage Then
                    MsgBox("Please select or enter a valid url.", MsgBoxStyle.Exclamation, Common.Product._shortName)
                End If
                Return False
            End If

            If Not LCase(Trim(url)).StartsWith("http://") And Not LCase(Trim(url)).StartsWith("https://") Then
                If Not silent And showMessage Then
                    MsgBox("Invalid URI. The format of the URL could not be determined.", MsgBoxStyle.Exclamation, Common.Product._shortName)
                End If
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidList()", "Invalid URI. The format of the URL could not be determined. - " & url)
                Return False
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidList()", ex.Message & " - " & url)
        End Try

        listUrl = url
        web = Nothing
        webUrl = url
        message = "Please ensure the following:" & vbCrLf & vbCrLf & "- Valid list URL" & vbCrLf & "- Basic rights (View Pages, Browse Directories) are enabled for the corresponding web application" & vbCrLf & "- Currently logged on user account has basic rights (View Pages, Browse Directories) in the respective site" & vbCrLf & "- Currently logged on user account must be an Application Pool user account or must be a member of" & vbCrLf & "  Administrators group in SharePoint Server and Database Server"

        Try
            webUrl = listUrl
            If webUrl.EndsWith("/") Then
                webUrl = Mid(listUrl, 1, listUrl.Length - 1)
            End If
            listName = Mid(webUrl, InStrRev(webUrl, "/") + 1)
            If Not webUrl.EndsWith("/") Then
                webUrl &= "/"
            End If
            webUrl = Mid(webUrl, 1, InStrRev(webUrl, "/") - 1)

            web = New SPSite(webUrl).OpenWeb()
            If Not web Is Nothing Then
                lists = web.Lists
                If Not lists Is Nothing Then
                    For Each list As SPList In lists
                        If LCase(list.ParentWeb.Url & "/" & list.RootFolder.Url) = LCase(url) Then
                            lists = Nothing
                            web.Site.Dispose()
                            web.Close()
                            web.Dispose()
                            Return True
                        End If
                    Next
                End If
            End If

            ' Reached only when no list matched. The web is closed, and False follows after the
            ' message and the log entry.
            If Not web Is Nothing Then
                web.Close()
                web.Dispose()
                web = Nothing
            End If

            If Not silent And showMessage Then
                MsgBox("Unable to connect to '" & Trim(url) & "'. " & message, MsgBoxStyle.Exclamation, Common.Product._shortName)
            End If
            lists = Nothing
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidList()", "Unable to connect to '" & Trim(url) & "'. Invalid list URL.")
            isValid = False
        Catch ex As Exception
            If Not silent And showMessage Then
                MsgBox("Unable to connect to '" & Trim(url) & "'. " & message, MsgBoxStyle.Exclamation, Common.Product._shortName)
            End If
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidList()", ex.Message & vbTab & url)
            lists = Nothing
            If Not web Is Nothing Then
                web.Close()
                web.Dispose()
                web = Nothing
            End If
            isValid = False
        End Try

        Return isValid
    End Function

    ''' <summary>
    ''' Returns the title of the web at url. It returns "" when opening the web or reading the title
    ''' fails, and Nothing when url is "". Under Resume Next each step clears Err first and checks
    ''' Err.Number after, so every failure is logged against its own step.
    ''' </summary>
    Public Shared Function GetCentralAdminName2(ByVal url As String) As String
        On Error Resume Next
        GetCentralAdminName2 = Nothing
        If url <> "" Then
            Err.Clear()
            Dim web As SPWeb = New SPSite(url).OpenWeb()
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetCentralAdminName()", Err.Number & vbTab & Err.Description & vbTab & url)
                ' The web was never opened, so there is nothing to dispose before returning.
                Return ""
            End If

            Err.Clear()
            GetCentralAdminName2 = web.Title
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetCentralAdminName()", Err.Number & vbTab & Err.Description & vbTab & url)
                GetCentralAdminName2 = ""
            End If

            If Not web Is Nothing Then
                web.Site.Dispose()
                web.Close()
                web.Dispose()
                web = Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Counts webs depth-first: each call adds one for the web it is given, then recurses into
    ''' every direct child. Callers pass a starting count, normally 0; for a root with two children,
    ''' one of which has its own child, count rises by 4. Each child web is closed and disposed
    ''' after its subtree is counted, but the web passed in stays open for the caller. An error
    ''' stops enumeration at that level, is logged with the web's URL, and leaves the partial count
    ''' in place.
    ''' </summary>
    Public Shared Sub GetSubWebsCount2(ByVal web As SPWeb, ByRef count As Long)
        On Error GoTo ErrorHandler
        count = count + 1
        Dim subWeb As SPWeb
        For Each subWeb In web.Webs
            GetSubWebsCount2(subWeb, count)
            subWeb.Close()
            subWeb.Dispose()
        Next
        Exit Sub

ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSubWebsCount()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
    End Sub

    ''' <summary>
    ''' Decides whether a list counts as a document-style library. Catalog lists and the home page
    ''' library are excluded first, so they return False even if they would pass the later test.
    ''' Document, XML form and picture libraries pass by template, or by a runtime class name
    ''' containing SPDocumentLibrary or SPPictureLibrary. InStr returns a non-zero position when the
    ''' text is found, and the If reads that as True. Errors are logged and give False.
    ''' </summary>
    Public Shared Function IsLibrary3(ByVal list As SPList) As Boolean
        On Error GoTo ErrorHandler
        If list.BaseTemplate = SPListTemplateType.ListTemplateCatalog Or list.BaseTemplate = SPListTemplateType.WebPartCatalog Or list.BaseTemplate = SPListTemplateType.WebTemplateCatalog Then
            Return False
        End If

        If list.BaseTemplate = SPListTemplateType.HomePageLibrary Then
            Return False
        End If

        If (list.BaseTemplate = SPListTemplateType.DocumentLibrary Or list.BaseTemplate = SPListTemplateType.XMLForm) Or InStr(list.GetType.ToString, "SPDocumentLibrary") Or list.BaseTemplate = SPListTemplateType.PictureLibrary Or InStr(list.GetType.ToString, "SPPictureLibrary") Then
            Return True
        End If
        Return False

ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsLibrary()", Err.Number & vbTab & Err.Description)
        Return False
    End Function

    Public Shared Function IsValidLibrary2(ByVal url As String) As Boolean
        Dim list As SPList = Nothing
        Dim folderName As String
        Dim isLibrary As Boolean
        Dim web As SPWeb = Nothing
        Try
            Dim webUrl As String = Mid(url, 1, InStrRev(url, "/") - 1)
            ' The slash is appended before the test so that a web URL ending in "/Lists" is
            ' recognised in any letter case.
            If LCase(webUrl & "/").EndsWith("/lists/") Then
                webUrl = Mid(webUrl, 1, InStrRev(webUrl, "/") - 1)
            End If
            ' A trailing slash on url leaves folderName empty.
            folderName = Mid(url, InStrRev(url, "/") + 1)

            web = New SPSite(webUrl).OpenWeb()
            list = FindListByFolderName(folderName, web)

            If Not web Is Nothing Then
                web.Site.Dispose()
                web.Close()
                web.Dispose()
                web = Nothing
            End If

            ' A missing list simply gives False. Only a list that was found is passed to
            ' IsLibrary3.
            If Not list Is Nothing Then
                isLibrary = IsLibrary3(list)
                list = Nothing
            Else
                isLibrary = False
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidLibrary()", ex.Message & vbTab & url)
            isLibrary = False
        Finally
            If Not list Is Nothing Then
                list = Nothing
            End If
            If Not web Is Nothing Then
                web.Close()
                web.Dispose()
                web = Nothing
            End If
        End Try
        Return isLibrary
    End Function

    ''' <summary>
    ''' Returns the first list in web whose root folder name equals folderName, ignoring case. It
    ''' returns Nothing when no list matches or enumeration fails. The SPList returned belongs to
    ''' web.
    ''' </summary>
    Public Shared Function FindListByFolderName(ByVal folderName As String, ByVal web As SPWeb) As SPList
        Dim lists As SPListCollection
        Try
            lists = web.Lists
            ' Asks the collection to load each list's root folder along with it, since the loop
            ' reads RootFolder.Name for every list.
            lists.IncludeRootFolder = True
            For Each list As SPList In lists
                If String.Compare(list.RootFolder.Name, folderName, True) = 0 Then
                    lists = Nothing
                    Return list
                End If
            Next
            Return Nothing
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidLibrary()", Err.Number & vbTab & Err.Description & web.Url)
            lists = Nothing
            Return Nothing
        Finally
            lists = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Filters fields for use as report columns. The listed internal types are always rejected. Any
    ''' other type is accepted if it is Calculated or User, or if it is neither read-only nor
    ''' hidden; And binds tighter than Or, so the last two tests form one group. Example: a hidden
    ''' Text field gives False, and a read-only Calculated field gives True. When nothing is
    ''' assigned, the function keeps its default of False.
    ''' </summary>
    Public Shared Function IsProperField2(ByVal field As SPField) As Boolean
        On Error GoTo ErrorHandler
        Select Case field.Type
            Case SPFieldType.Invalid, SPFieldType.Integer, SPFieldType.Counter, SPFieldType.Computed, SPFieldType.Threading, SPFieldType.Guid, SPFieldType.GridChoice, SPFieldType.File, SPFieldType.Attachments, SPFieldType.ModStat, SPFieldType.Error
                IsProperField2 = False
            Case Else
                If field.Type = SPFieldType.Calculated Or field.Type = SPFieldType.User Or Not field.ReadOnlyField And Not field.Hidden Then
                    IsProperField2 = True
                End If
        End Select
        Exit Function

ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsProperField()", Err.Number & vbTab & Err.Description)
        Return False
    End Function

    Public Shared Function CheckIisLogging(ByVal url As String, Optional ByVal reportName As String = "", Optional ByVal showMessage As Boolean = True, Optional ByRef instanceId As Long = 0, Optional ByRef logFilePath As String = "", Optional ByRef iisObject As Object = Nothing, Optional ByRef message As String = "") As Boolean
        On Error Resume Next
        Dim serverName, iisPath As String
        CheckIisLogging = True
        serverName = "LocalHost"

        Err.Clear()
        ' The Err check below covers Lookup and FindUrlZone. It also covers a malformed url that
        ' makes the Uri constructor raise.
        Dim webApplication As SPWebApplication = SPWebApplication.Lookup(New Uri(url))
        Dim urlZone As SPUrlZone = CommonFunctions.FindUrlZone(url)
        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "CheckIISLogging() - " & reportName, Err.Number & vbTab & Err.Description & "Open WebApplication - " & vbTab & url)
            CheckIisLogging = False
        Else
            Err.Clear()
            ' PreferredInstanceId is the IIS site number for this zone. It becomes the suffix of
            ' both the path to the IIS settings object and the log folder.
            instanceId = webApplication.IisSettings(urlZone).PreferredInstanceId
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "CheckIISLogging() - " & reportName, Err.Number & vbTab & Err.Description & "Get WebApplication Instance ID - " & vbTab & url)
                CheckIisLogging = False
            Else
                iisPath = "IIS://" & serverName & "/W3SVC/" & instanceId
                Err.Clear()
                iisObject = GetObject(iisPath)
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "CheckIISLogging() - " & reportName, Err.Number & vbTab & Err.Description & "Get IIS object - " & vbTab & url)
                    CheckIisLogging = False
                Else
                    ' Any LogType other than 1 is treated as logging disabled. With showMessage
                    ' the user decides whether to continue with older log files; without it the
                    ' result stays True and the path is still read. The condition is logged either
                    ' way.
                    If iisObject.logtype <> 1 Then
                        If showMessage Then
                            If MsgBox("IIS logging is disabled. Do you want to generate the report with old log files?", MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation, Common.Product._shortName) = MsgBoxResult.Yes Then
                                CheckIisLogging = True
                            Else
                                CheckIisLogging = False
                            End If
                        End If
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "CheckIISLogging() - " & reportName, Err.Number & vbTab & Err.Description & "Logging not enabled - " & vbTab & url)
                    End If

                    If CheckIisLogging Then
                        Err.Clear()
                        ' Example: the directory "C:\inetpub\logs\LogFiles" and instance 2 give
                        ' "C:\inetpub\logs\LogFiles\W3SVC2".
                        logFilePath = iisObject.[Get]("LogFileDirectory")
                        If Err.Number <> 0 Then
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "CheckIISLogging() - " & reportName, Err.Number & vbTab & Err.Description & "Get Path - " & vbTab & url)
                            CheckIisLogging = False
                        Else
                            logFilePath = logFilePath & "\W3SVC" & instanceId
                        End If
                    End If
                End If
            End If

            If Not webApplication Is Nothing Then
                webApplication = Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Finds the IIS site instance ID for url in the same way as CheckIisLogging. It then loads the
    ''' front-end server and log directory pairs from an XML settings file under the common
    ''' application-data path, if that file exists. logDirectories is expected to be a new
    ''' DataTable: its two columns are added here, it is attached to a DataSet, and ReadXml fills
    ''' it. The ByRef variable is then set to the DataSet's first table. A missing file still
    ''' returns True with logDirectories unchanged; False comes only from the lookup steps.
    ''' </summary>
    Public Shared Function GetIisLogFilesPathFromXmlFile(ByVal url As String, ByRef logDirectories As DataTable, Optional ByRef instanceId As Long = 0) As Boolean
        On Error Resume Next
        GetIisLogFilesPathFromXmlFile = True
        Err.Clear()
        Dim webApplication As SPWebApplication = SPWebApplication.Lookup(New Uri(url))
        Dim urlZone As SPUrlZone = CommonFunctions.FindUrlZone(url)
        Dim settingsData As DataSet
        Dim settingsFile As String

        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetIISLogFilesPathFromXMLFile()", Err.Number & vbTab & Err.Description & "Open WebApplication - " & vbTab & url)
            GetIisLogFilesPathFromXmlFile = False
        Else
            Err.Clear()
            instanceId = webApplication.IisSettings(urlZone).PreferredInstanceId
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetIISLogFilesPathFromXMLFile()", Err.Number & vbTab & Err.Description & "Get WebApplication Instance ID - " & vbTab & url)
                GetIisLogFilesPathFromXmlFile = False
            End If

            If GetIisLogFilesPathFromXmlFile Then
                settingsFile = Path.Combine(Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings"), "IISLogFilesDirectory.xml")
                settingsData = New DataSet("IISLogFilesPath")
                If File.Exists(settingsFile) Then
                    logDirectories.Columns.Add("Front-end Web Server")
                    logDirectories.Columns.Add("IIS log directory")
                    settingsData.Tables.Add(logDirectories)
                    settingsData.ReadXml(settingsFile)
                    logDirectories = settingsData.Tables(0)
                End If

                If Not webApplication Is Nothing Then
                    settingsData.Dispose()
                    settingsData = Nothing
                    webApplication = Nothing
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Turns a database value into report text. DBNull becomes a single space, so it never renders
    ''' as an empty cell. With replaceAmpersand every "&amp;" becomes a carriage return, so
    ''' "R&amp;D" becomes "R" + vbCr + "D". Empty strings, and all values when the flag is off, are
    ''' returned unchanged. An error is logged, and execution resumes after the statement that
    ''' failed.
    ''' </summary>
    Public Shared Function ConvertDbNullValue(ByVal value As Object, Optional ByVal replaceAmpersand As Boolean = False) As Object
        On Error GoTo ErrorHandler
        If IsDBNull(value) Then
            Return " "
        End If
        If Not replaceAmpersand Then
            Return value
        End If
        If value = "" Then
            Return value
        End If
        ConvertDbNullValue = value.ToString.Replace("&", vbCr)
        Exit Function

ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "DBNVL()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Function

    ''' <summary>
    ''' Returns True only when the farm administration service reports both usage logging and usage
    ''' processing as enabled. Otherwise a message box is always shown, since there is no quiet
    ''' mode, and the condition is logged. A failed property read leaves its flag False, which also
    ''' leads to the message.
    ''' </summary>
    Public Shared Function CheckStsLogging() As Boolean
        On Error Resume Next
        Dim loggingEnabled As Boolean
        CheckStsLogging = False
        Dim usageProcessingEnabled As Boolean
        Dim webService As SPWebService = New SPWebService()

        Err.Clear()
        webService = SPWebService.AdministrationService
        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "CheckSTSLogging() -  Get AdministrationService", Err.Number & vbTab & Err.Description)
            CheckStsLogging = False
        Else
            Err.Clear()
            loggingEnabled = webService.UsageSettings.LoggingEnabled
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "CheckSTSLogging() - Check STS logging is enabled", Err.Number & vbTab & Err.Description)
                CheckStsLogging = False
            End If

            Err.Clear()
            usageProcessingEnabled = webService.UsageSettings.UsageProcessingEnabled
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "CheckSTSLogging() - Check STS usage processing is enabled", Err.Number & vbTab & Err.Description)
                CheckStsLogging = False
            End If

            If loggingEnabled And usageProcessingEnabled Then
                CheckStsLogging = True
            Else
                MsgBox("This report requires STS logging to be enabled. Please refer 'Usage Analysis Reports' section in PELMEDOR help file for more details.", MsgBoxStyle.Exclamation, Common.Product._shortName)
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "CheckSTSLogging()", Err.Number & vbTab & Err.Description & " - STS logging is not enabled.")
                CheckStsLogging = False
            End If

            If Not webService Is Nothing Then
                webService = Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns True when the audit flags of the site collection at url include the mask that
    ''' auditSetting maps to. The mask's name must equal one of the flag names from AuditMaskToString. An
    ''' unrecognised setting maps to the enum's zero value. Errors are logged and return False.
    ''' </summary>
    Public Shared Function CheckAuditSettings2(ByVal url As String, ByVal auditSetting As String) As Boolean
        On Error Resume Next
        Dim auditFlags As String
        Dim audit As SPAudit
        CheckAuditSettings2 = False
        Dim auditMask As SPAuditMaskType
        Dim site As SPSite = Nothing
        audit = Nothing

        Err.Clear()
        site = New SPSite(url)
        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "CheckAuditSettings() - Open site", Err.Number & vbTab & Err.Description)
            CheckAuditSettings2 = False
        ElseIf Not site Is Nothing Then
            audit = site.Audit
            If Err.Number <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "CheckAuditSettings() - Get Audit Info", Err.Number & vbTab & Err.Description)
                CheckAuditSettings2 = False
            Else
                auditFlags = AuditMaskToString(audit.AuditFlags)
                auditMask = GetAuditMaskType(auditSetting)
                ' Both sides are wrapped in ", " so that only whole names match. With flags
                ' "ChildDelete, Update", testing for Delete looks for ", Delete, " inside ",
                ' ChildDelete, Update, " and finds nothing, whereas a plain Contains("Delete")
                ' would have matched.
                If (", " & auditFlags & ", ").Contains(", " & auditMask.ToString & ", ") Then
                    CheckAuditSettings2 = True
                Else
                    CheckAuditSettings2 = False
                End If
            End If
        End If

        ' The site is closed and disposed on every path, including after a failed Audit read.
        If Not site Is Nothing Then
            site.Close()
            site.Dispose()
            site = Nothing
        End If
        If Not audit Is Nothing Then
            audit = Nothing
        End If
    End Function

    ''' <summary>
    ''' Maps an audit setting label to the event type used when reading audit entries. Several
    ''' labels share one event type; for example, created and updated items both give Update. A
    ''' label not listed returns the enum's zero value. The ByRef parameter is only read.
    ''' </summary>
    Public Shared Function GetAuditEventType(ByRef auditSetting As String) As SPAuditEventType
        Dim eventType As SPAuditEventType
        Select Case auditSetting
            Case "Audit Page Visits", "Audit Visited Items"
                eventType = SPAuditEventType.View
            Case "Audit Deleted Sites", "Audit Deleted Lists", "Audit Deleted Items"
                eventType = SPAuditEventType.Delete
            Case "Audit Search"
                eventType = SPAuditEventType.Search
            Case "Audit Group Member Changes"
                eventType = SPAuditEventType.SecGroupMemberAdd
            Case "Audit Custom Events"
                eventType = SPAuditEventType.Custom
            Case "Audit Permissions Changed"
                eventType = SPAuditEventType.SecRoleBindUpdate
            Case "Audit Permission Changes"
                eventType = SPAuditEventType.SecRoleBindUpdate
            Case "Audit Settings Changes"
                eventType = SPAuditEventType.AuditMaskChange
            Case "Audit Log Trimming"
                eventType = SPAuditEventType.EventsDeleted
            Case "Audit Permission Level Changes"
                eventType = SPAuditEventType.SecRoleDefModify
            Case "Audit Created Items"
                eventType = SPAuditEventType.Update
            Case "Audit Updated Items"
                eventType = SPAuditEventType.Update
            Case "Audit Copied Items"
                eventType = SPAuditEventType.Copy
            Case "Audit Renamed Items"
                eventType = SPAuditEventType.Move
            Case "Audit Checked-In Items"
                eventType = SPAuditEventType.CheckIn
            Case "Audit Checked-Out Items"
                eventType = SPAuditEventType.CheckOut
            Case "Audit Restored Items"
                eventType = SPAuditEventType.Undelete
            Case "Audit Profile Changed"
                eventType = SPAuditEventType.ProfileChange
        End Select
        Return eventType
    End Function

    ''' <summary>
    ''' Returns the member name of the first role assignment on web whose member ID equals
    ''' principalId, after VB converts the text to a number for the comparison. It falls back to
    ''' principalId itself when no assignment matches or the read fails.
    ''' </summary>
    Public Shared Function GetPrincipalById(ByRef web As SPWeb, ByRef principalId As String) As String
        On Error Resume Next
        GetPrincipalById = ""
        Err.Clear()
        Dim roleAssignment As SPRoleAssignment
        Dim roleAssignments As SPRoleAssignmentCollection = web.RoleAssignments
        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetPrincipalByID() - Get Role Assignments", Err.Number & vbTab & Err.Description & vbTab & web.Url & vbTab & Common.GReportName)
        ElseIf Not roleAssignments Is Nothing Then
            For Each roleAssignment In roleAssignments
                If principalId = roleAssignment.Member.ID Then
                    GetPrincipalById = roleAssignment.Member.Name
                    Exit For
                End If
            Next
        End If

        ' The fallback keeps report cells filled: an unmatched ID such as "27" is shown as "27".
        If GetPrincipalById = "" Then
            GetPrincipalById = principalId
        End If
        roleAssignments = Nothing
        roleAssignment = Nothing
    End Function

    ''' <summary>
    ''' Looks principalId up among the site collection's groups first and only then among its users,
    ''' so a matching group name wins. Returns "" when neither has the ID. Errors while reading
    ''' groups are swallowed silently, while errors in the user search are logged.
    ''' </summary>
    Public Shared Function GetGroupOrUserName(ByRef web As SPWeb, ByRef principalId As String) As String
        Dim groups As SPGroupCollection
        Dim group As SPGroup
        Dim name As String = ""
        Try
            groups = web.SiteGroups
            If Not groups Is Nothing Then
                For Each group In groups
                    If principalId = group.ID Then
                        name = group.Name
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
        End Try

        Try
            If name = "" Then
                Dim users As SPUserCollection = web.SiteUsers
                If Not users Is Nothing Then
                    For Each user As SPUser In users
                        If principalId = user.ID Then
                            name = user.Name
                            Exit For
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetGrouporUsername() - Get Role Assignments", ex.Message)
        End Try
        Return name
    End Function

    ''' <summary>
    ''' Returns the login name for a numeric user ID. If the collection is Nothing, the ID is not
    ''' numeric, or no user has it, the ID text itself is returned; the error case is logged with
    ''' the current report URL and name. If the result text is "-1", which happens when ID -1 falls
    ''' back to itself, it is shown as "System Account".
    ''' </summary>
    Public Shared Function GetUserById(ByRef users As SPUserCollection, ByRef userId As String) As String
        On Error Resume Next
        GetUserById = ""
        Err.Clear()
        If Not users Is Nothing Then
            GetUserById = users.GetByID(CInt(userId)).LoginName
        End If
        If Err.Number <> 0 Then
            GetUserById = userId
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetUserByID() - Get User using ID : " & userId, Err.Number & vbTab & Err.Description & vbTab & Common.GReportURL & vbTab & Common.GReportName)
        End If
        If GetUserById = "" Then
            GetUserById = userId
        End If
        If GetUserById = "-1" Then
            GetUserById = "System Account"
        End If
    End Function

    ''' <summary>
    ''' Follows the same pattern as GetUserById for group names: any failure or empty result returns
    ''' the ID text. There is no System Account case.
    ''' </summary>
    Public Shared Function GetGroupById(ByRef groups As SPGroupCollection, ByRef groupId As String) As String
        On Error Resume Next
        GetGroupById = ""
        Err.Clear()
        If Not groups Is Nothing Then
            GetGroupById = groups.GetByID(CInt(groupId)).Name
        End If
        If Err.Number <> 0 Then
            GetGroupById = groupId
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetGroupByID() - Get group using ID : " & groupId, Err.Number & vbTab & Err.Description & vbTab & Common.GReportURL & vbTab & Common.GReportName)
        End If
        If GetGroupById = "" Then
            GetGroupById = groupId
        End If
    End Function

    ''' <summary>
    ''' Returns True only when url opens a web that is the root web of its site collection, so a
    ''' subsite URL is rejected. On any False a message box is always shown and the outcome is
    ''' logged. The logged Err values are zero when the URL opened but was not a root web.
    ''' </summary>
    Public Shared Function IsValidSiteCollectionUrl(ByVal url As String) As Boolean
        On Error Resume Next
        Dim web As SPWeb = Nothing
        IsValidSiteCollectionUrl = False
        Err.Clear()
        web = New SPSite(url).OpenWeb()
        If Err.Number <> 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidSiteCollectionURL() - Open Web", Err.Number & vbTab & Err.Description & vbTab & url)
            IsValidSiteCollectionUrl = False
        ElseIf Not web Is Nothing Then
            If web.IsRootWeb Then
                IsValidSiteCollectionUrl = True
            Else
                IsValidSiteCollectionUrl = False
            End If
        End If

        If Not web Is Nothing Then
            web.Site.Dispose()
            web.Close()
            web.Dispose()
            web = Nothing
        End If

        If Not IsValidSiteCollectionUrl Then
            MsgBox("The entered URL '" & url & "' is not a valid site collection URL. Please enter a valid top level site collection URL.", MsgBoxStyle.Exclamation, Common.Product._shortName)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "IsValidSiteCollectionURL()", Err.Number & vbTab & Err.Description & vbTab & "'" & url & "' is not a valid site collection URL.")
        End If
    End Function

    ''' <summary>
    ''' Turns an audit mask into a comma-separated list of flag names by greedy subtraction. Flags
    ''' are tested from the largest value down, and each is a single bit, so mask &gt;= flag means
    ''' that bit is set once the higher bits are removed. Example: a mask of 21 takes Update (16),
    ''' then View (4), then CheckOut (1), giving "Update, View, CheckOut". mask is ByRef, so the
    ''' caller's variable ends at zero when only these flags were set.
    ''' </summary>
    Public Shared Function AuditMaskToString(ByRef mask As Double) As String
        Dim result As String = ""
        ' All (-1) is read as every flag named below.
        If mask = SPAuditMaskType.All Then mask = 16383
        If mask >= SPAuditMaskType.Search Then
            mask = mask - SPAuditMaskType.Search
            result = result + SPAuditMaskType.Search.ToString + ", "
        End If
        If mask >= SPAuditMaskType.Move Then
            mask = mask - SPAuditMaskType.Move
            result = result + SPAuditMaskType.Move.ToString + ", "
        End If
        If mask >= SPAuditMaskType.Copy Then
            mask = mask - SPAuditMaskType.Copy
            result = result + SPAuditMaskType.Copy.ToString + ", "
        End If
        If mask >= SPAuditMaskType.Workflow Then
            mask = mask - SPAuditMaskType.Workflow
            result = result + SPAuditMaskType.Workflow.ToString + ", "
        End If
        If mask >= SPAuditMaskType.Undelete Then
            mask = mask - SPAuditMaskType.Undelete
            result = result + SPAuditMaskType.Undelete.ToString + ", "
        End If
        If mask >= SPAuditMaskType.SecurityChange Then
            mask = mask - SPAuditMaskType.SecurityChange
            result = result + SPAuditMaskType.SecurityChange.ToString + ", "
        End If
        If mask >= SPAuditMaskType.SchemaChange Then
            mask = mask - SPAuditMaskType.SchemaChange
            result = result + SPAuditMaskType.SchemaChange.ToString + ", "
        End If
        If mask >= SPAuditMaskType.ChildDelete Then
            mask = mask - SPAuditMaskType.ChildDelete
            result = result + SPAuditMaskType.ChildDelete.ToString + ", "
        End If
        If mask >= SPAuditMaskType.ProfileChange Then
            mask = mask - SPAuditMaskType.ProfileChange
            result = result + SPAuditMaskType.ProfileChange.ToString + ", "
        End If
        If mask >= SPAuditMaskType.Update Then
            mask = mask - SPAuditMaskType.Update
            result = result + SPAuditMaskType.Update.ToString + ", "
        End If
        If mask >= SPAuditMaskType.Delete Then
            mask = mask - SPAuditMaskType.Delete
            result = result + SPAuditMaskType.Delete.ToString + ", "
        End If
        If mask >= SPAuditMaskType.View Then
            mask = mask - SPAuditMaskType.View
            result = result + SPAuditMaskType.View.ToString + ", "
        End If
        If mask >= SPAuditMaskType.CheckIn Then
            mask = mask - SPAuditMaskType.CheckIn
            result = result + SPAuditMaskType.CheckIn.ToString + ", "
        End If
        If mask >= SPAuditMaskType.CheckOut Then
            mask = mask - SPAuditMaskType.CheckOut
            result = result + SPAuditMaskType.CheckOut.ToString + ", "
        End If
        ' Drops the final separator. An empty mask gives "".
        If result.EndsWith(", ") Then
            result = Mid(result, 1, Len(result) - 2)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Maps a label to the audit mask bit that must be on for that activity to be recorded. All
    ''' group and permission labels share SecurityChange, and created items, updated items and item
    ''' actions share Update. "Audit Custom Events", "Audit Settings Changes" and "Audit Log
    ''' Trimming", which GetAuditEventType accepts, return the zero value here, so
    ''' CheckAuditSettings2 reports False for them.
    ''' </summary>
    Public Shared Function GetAuditMaskType(ByRef auditSetting As String) As SPAuditMaskType
        Dim maskType As SPAuditMaskType
        Select Case auditSetting
            Case "Audit Page Visits", "Audit Visited Items"
                maskType = SPAuditMaskType.View
            Case "Audit Deleted Sites", "Audit Deleted Lists", "Audit Deleted Items"
                maskType = SPAuditMaskType.Delete
            Case "Audit Search"
                maskType = SPAuditMaskType.Search
            Case "Audit Group Created", "Audit Group Deleted", "Audit Group Member Changes", "Audit Permission Level Changes", "Audit Permission Changes"
                maskType = SPAuditMaskType.SecurityChange
            Case "Audit Updated Items"
                maskType = SPAuditMaskType.Update
            Case "Audit Item Actions"
                maskType = SPAuditMaskType.Update
            Case "Audit Created Items"
                maskType = SPAuditMaskType.Update
            Case "Audit Copied Items"
                maskType = SPAuditMaskType.Copy
            Case "Audit Renamed Items"
                maskType = SPAuditMaskType.Move
            Case "Audit Checked-In Items"
                maskType = SPAuditMaskType.CheckIn
            Case "Audit Checked-Out Items"
                maskType = SPAuditMaskType.CheckOut
            Case "Audit Restored Items"
                maskType = SPAuditMaskType.Undelete
            Case "Audit Profile Changed"
                maskType = SPAuditMaskType.ProfileChange
        End Select
        Return maskType
    End Function

    ''' <summary>
    ''' Writes the server's global language LCID into localeId and returns True. On failure localeId
    ''' is 0 and the result is False.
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
    ''' Chooses the description table from the full runtime class name of the change record, as
    ''' produced by GetType.ToString. Any other change class returns "".
    ''' </summary>
    Public Shared Function GetSPChangesDescription2(ByVal changeClassName As String, ByVal changeType As SPChangeType) As String
        Dim description As String = ""
        Select Case changeClassName
            Case "Microsoft.SharePoint.SPChangeWeb"
                description = GetSiteChangeDescription(changeType)
            Case "Microsoft.SharePoint.SPChangeList"
                description = GetListChangeDescription(changeType)
            Case "Microsoft.SharePoint.SPChangeItem"
                description = GetListItemChangeDescription(changeType)
            Case "Microsoft.SharePoint.SPChangeView"
                description = GetViewChangeDescription(changeType)
            Case "Microsoft.SharePoint.SPChangeFile"
                description = GetFileChangeDescription(changeType)
            Case "Microsoft.SharePoint.SPChangeFolder"
                description = GetFolderChangeDescription(changeType)
            Case "Microsoft.SharePoint.SPChangeField"
                description = GetFieldChangeDescription(changeType)
            Case "Microsoft.SharePoint.SPChangeAlert"
                description = GetAlertChangeDescription(changeType)
            Case "Microsoft.SharePoint.SPChangeUser"
                description = GetUserChangeDescription(changeType)
            Case "Microsoft.SharePoint.SPChangeContentType"
                description = GetContentTypeChangeDescription(changeType)
            Case "Microsoft.SharePoint.SPChangeGroup"
                description = GetGroupChangeDescription(changeType)
        End Select
        Return description
    End Function

    ''' <summary>
    ''' Each change type gets either a fixed sentence or, where none is written, the prefix plus the
    ''' enum name. For example, Rename gives "Manage SharePoint site - Rename". A change type not
    ''' listed returns the bare prefix.
    ''' </summary>
    Public Shared Function GetSiteChangeDescription(ByVal changeType As SPChangeType) As String
        Dim description As String = ""
        description = "Manage SharePoint site - "
        Select Case changeType
            Case SPChangeType.Add
                description = "A SharePoint site is created"
            Case SPChangeType.AssignmentAdd
                description = "A Role Assignment is added to SharePoint site"
            Case SPChangeType.AssignmentDelete
                description = "A Role Assignment is deleted to SharePoint site"
            Case SPChangeType.Delete
                description = "A SharePoint site is deleted"
            Case SPChangeType.MemberAdd
                description = description + changeType.ToString
            Case SPChangeType.MemberDelete
                description = description + changeType.ToString
            Case SPChangeType.MoveAway
                description = description + changeType.ToString
            Case SPChangeType.MoveInto
                description = description + changeType.ToString
            Case SPChangeType.Navigation
                description = description + changeType.ToString
            Case SPChangeType.Rename
                description = description + changeType.ToString
            Case SPChangeType.Restore
                description = "SharePoint site is restored from backup"
            Case SPChangeType.RoleAdd
                description = "Permisssion level is added to SharePoint site"
            Case SPChangeType.RoleDelete
                description = "Permisssion level is deleted from SharePoint site"
            Case SPChangeType.RoleUpdate
                description = "Permisssion level is updated from SharePoint site"
            Case SPChangeType.SystemUpdate
                description = "Modification executed by the system"
            Case SPChangeType.Update
                description = "SharePoint site is updated"
        End Select
        Return description
    End Function

    ''' <summary>
    ''' Uses the same scheme for lists: fixed sentences for add, delete, restore, update and role
    ''' assignments, and the prefix plus the enum name for the rest. Unlisted types return "Manage
    ''' list - ".
    ''' </summary>
    Public Shared Function GetListChangeDescription(ByVal changeType As SPChangeType) As String
        Dim description As String = ""
        description = "Manage list - "
        Select Case changeType
            Case SPChangeType.Add
                description = "List is added"
            Case SPChangeType.AssignmentAdd
                description = "A Role Assignment is added to list"
            Case SPChangeType.AssignmentDelete
                description = "A Role Assignment is deleted from list"
            Case SPChangeType.Delete
                description = "List is deleted"
            Case SPChangeType.MemberAdd
                description = description + changeType.ToString
            Case SPChangeType.MemberDelete
                description = description + changeType.ToString
            Case SPChangeType.MoveAway
                description = description + changeType.ToString
            Case SPChangeType.MoveInto
                description = description + changeType.ToString
            Case SPChangeType.Navigation
                description = description + changeType.ToString
            Case SPChangeType.Rename
                description = description + changeType.ToString
            Case SPChangeType.Restore
                description = "List is restored from backup"
            Case SPChangeType.RoleAdd
                description = description + changeType.ToString
            Case SPChangeType.RoleDelete
                description = description + changeType.ToString
            Case SPChangeType.RoleUpdate
                description = description + changeType.ToString
            Case SPChangeType.SystemUpdate
                description = "Modification executed by the system"
            Case SPChangeType.Update
                description = "List is updated"
        End Select
        Return description
    End Function

    ''' <summary>
    ''' Item changes differ in having a Case Else, so an unlisted change type reads "List is
    ''' updated" rather than the bare prefix.
    ''' </summary>
    Public Shared Function GetListItemChangeDescription(ByVal changeType As SPChangeType) As String
        Dim description As String = ""
        description = "List Item - "
        Select Case changeType
            Case SPChangeType.Add
                description = "List item is added"
            Case SPChangeType.AssignmentAdd
                description = "A Role Assignment is added to list item"
            Case SPChangeType.AssignmentDelete
                description = "A Role Assignment is deleted from list item."
            Case SPChangeType.Delete
                description = "List item is deleted"
            Case SPChangeType.MemberAdd
                description = description + changeType.ToString
            Case SPChangeType.MemberDelete
                description = description + changeType.ToString
            Case SPChangeType.MoveAway
                description = description + changeType.ToString
            Case SPChangeType.MoveInto
                description = description + changeType.ToString
            Case SPChangeType.Navigation
                description = description + changeType.ToString
            Case SPChangeType.Rename
                description = "List item is renamed"
            Case SPChangeType.Restore
                description = "List item is restored from a backup"
            Case SPChangeType.RoleAdd
                description = description + changeType.ToString
            Case SPChangeType.RoleDelete
                description = description + changeType.ToString
            Case SPChangeType.RoleUpdate
                description = description + changeType.ToString
            Case SPChangeType.SystemUpdate
                description = "List item modification executed by the system" 'Notice of a change to an item with the change reported as being by the system.
            Case SPChangeType.Update
                description = "List item is updated"
            Case Else
                description = "List is updated"
        End Select
        Return description
    End Function

    ''' <summary>
    ''' For view changes only add, delete, restore and update have sentences. Unlisted types fall
    ''' into Case Else and read "View is updated".
    ''' </summary>
    Public Shared Function GetViewChangeDescription(ByVal changeType As SPChangeType) As String
        Dim description As String = ""
        description = "View - "
        Select Case changeType
            Case SPChangeType.Add
                description = "View is added"
            Case SPChangeType.AssignmentAdd
                description = description + changeType.ToString
            Case SPChangeType.AssignmentDelete
                description = description + changeType.ToString
            Case SPChangeType.Delete
                description = "View is deleted"
            Case SPChangeType.MemberAdd
                description = description + changeType.ToString
            Case SPChangeType.MemberDelete
                description = description + changeType.ToString
            Case SPChangeType.MoveAway
                description = description + changeType.ToString
            Case SPChangeType.MoveInto
                description = description + changeType.ToString
            Case SPChangeType.Navigation
                description = description + changeType.ToString
            Case SPChangeType.Rename
                description = description + changeType.ToString
            Case SPChangeType.Restore
                description = "View is Restored from backup"
            Case SPChangeType.RoleAdd
                description = description + changeType.ToString
            Case SPChangeType.RoleDelete
                description = description + changeType.ToString
            Case SPChangeType.RoleUpdate
                description = description + changeType.ToString
            Case SPChangeType.SystemUpdate
                description = "Modification executed by the system" 'Notice of a change to an item with the change reported as being by the system.
            Case SPChangeType.Update
                description = "View is updated"
            Case Else
                description = "View is updated"
        End Select
        Return description
    End Function

    ''' <summary>
    ''' Alerts recognise only add, delete, system update and update. Every other type reads "Alert
    ''' is updated".
    ''' </summary>
    Public Shared Function GetAlertChangeDescription(ByVal changeType As SPChangeType) As String
        Dim description As String = ""
        description = "Alert - "
        Select Case changeType
            Case SPChangeType.Add
                description = "Alert is added"
            Case SPChangeType.Delete
                description = "Alert is deleted"
            Case SPChangeType.SystemUpdate
                description = "Modification executed by the system"
            Case SPChangeType.Update
                description = "Alert is updated"
            Case Else
                description = "Alert is updated"
        End Select
        Return description
    End Function

    ''' <summary>
    ''' File changes are worded as attachment changes for add, delete and update. Restore appends to
    ''' the prefix, giving "File - Restored from backup", and an unlisted type returns "File - ".
    ''' </summary>
    Public Shared Function GetFileChangeDescription(ByVal changeType As SPChangeType) As String
        Dim description As String = ""
        description = "File - "
        Select Case changeType
            Case SPChangeType.Add
                description = "Attachment is added"
            Case SPChangeType.AssignmentAdd
                description = description + changeType.ToString
            Case SPChangeType.AssignmentDelete
                description = description + changeType.ToString
            Case SPChangeType.Delete
                description = "Attachment is deleted"
            Case SPChangeType.MemberAdd
                description = description + changeType.ToString
            Case SPChangeType.MemberDelete
                description = description + changeType.ToString
            Case SPChangeType.MoveAway
                description = description + changeType.ToString
            Case SPChangeType.MoveInto
                description = description + changeType.ToString
            Case SPChangeType.Navigation
                description = description + changeType.ToString
            Case SPChangeType.Rename
                description = description + changeType.ToString
            Case SPChangeType.Restore
                description = description + "Restored from backup"
            Case SPChangeType.RoleAdd
                description = description + changeType.ToString
            Case SPChangeType.RoleDelete
                description = description + changeType.ToString
            Case SPChangeType.RoleUpdate
                description = description + changeType.ToString
            Case SPChangeType.SystemUpdate
                description = "Modification executed by the system" 'Notice of a change to an item with the change reported as being by the system.
            Case SPChangeType.Update
                description = "Attachment is updated"
        End Select
        Return description
    End Function

    ''' <summary>
    ''' Folder changes never get a full sentence. Every listed type keeps the "Folder - " prefix, as
    ''' in "Folder - Add" or "Folder - Modification executed by the system".
    ''' </summary>
    Public Shared Function GetFolderChangeDescription(ByVal changeType As SPChangeType) As String
        Dim description As String = ""
        description = "Folder - "
        Select Case changeType
            Case SPChangeType.Add
                description = description + changeType.ToString
            Case SPChangeType.AssignmentAdd
                description = description + changeType.ToString
            Case SPChangeType.AssignmentDelete
                description = description + changeType.ToString
            Case SPChangeType.Delete
                description = description + changeType.ToString
            Case SPChangeType.MemberAdd
                description = description + changeType.ToString
            Case SPChangeType.MemberDelete
                description = description + changeType.ToString
            Case SPChangeType.MoveAway
                description = description + changeType.ToString
            Case SPChangeType.MoveInto
                description = description + changeType.ToString
            Case SPChangeType.Navigation
                description = description + changeType.ToString
            Case SPChangeType.Rename
                description = description + changeType.ToString
            Case SPChangeType.Restore
                description = description + "Restored from backup"
            Case SPChangeType.RoleAdd
                description = description + changeType.ToString
            Case SPChangeType.RoleDelete
                description = description + changeType.ToString
            Case SPChangeType.RoleUpdate
                description = description + changeType.ToString
            Case SPChangeType.SystemUpdate
                description = description + "Modification executed by the system" 'Notice of a change to an item with the change reported as being by the system.
            Case SPChangeType.Update
                description = description + changeType.ToString
        End Select
        Return description
    End Function

    ''' <summary>
    ''' Site column changes get sentences for add, delete and update. The rest get the prefix plus
    ''' the enum name, or the restore text.
    ''' </summary>
    Public Shared Function GetFieldChangeDescription(ByVal changeType As SPChangeType) As String
        Dim description As String = ""
        description = "Site column - "
        Select Case changeType
            Case SPChangeType.Add
                description = "Site column is created"
            Case SPChangeType.AssignmentAdd
                description = description + changeType.ToString
            Case SPChangeType.AssignmentDelete
                description = description + changeType.ToString
            Case SPChangeType.Delete
                description = "Site column is deleted"
            Case SPChangeType.MemberAdd
                description = description + changeType.ToString
            Case SPChangeType.MemberDelete
                description = description + changeType.ToString
            Case SPChangeType.MoveAway
                description = description + changeType.ToString
            Case SPChangeType.MoveInto
                description = description + changeType.ToString
            Case SPChangeType.Navigation
                description = description + changeType.ToString
            Case SPChangeType.Rename
                description = description + changeType.ToString
            Case SPChangeType.Restore
                description = description + "Restored from backup"
            Case SPChangeType.RoleAdd
                description = description + changeType.ToString
            Case SPChangeType.RoleDelete
                description = description + changeType.ToString
            Case SPChangeType.RoleUpdate
                description = description + changeType.ToString
            Case SPChangeType.SystemUpdate
                description = "Modification executed by the system" 'Notice of a change to an item with the change reported as being by the system.
            Case SPChangeType.Update
                description = "Site column is updated"
        End Select
        Return description
    End Function

    ''' <summary>
    ''' Content type changes follow the site column scheme, using the "ContentType - " prefix.
    ''' </summary>
    Public Shared Function GetContentTypeChangeDescription(ByVal changeType As SPChangeType) As String
        Dim description As String = ""
        description = "ContentType - "
        Select Case changeType
            Case SPChangeType.Add
                description = "Content type is created"
            Case SPChangeType.AssignmentAdd
                description = description + changeType.ToString
            Case SPChangeType.AssignmentDelete
                description = description + changeType.ToString
            Case SPChangeType.Delete
                description = "Content type is deleted"
            Case SPChangeType.MemberAdd
                description = description + changeType.ToString
            Case SPChangeType.MemberDelete
                description = description + changeType.ToString
            Case SPChangeType.MoveAway
                description = description + changeType.ToString
            Case SPChangeType.MoveInto
                description = description + changeType.ToString
            Case SPChangeType.Navigation
                description = description + changeType.ToString
            Case SPChangeType.Rename
                description = description + changeType.ToString
            Case SPChangeType.Restore
                description = description + "Restored from backup"
            Case SPChangeType.RoleAdd
                description = description + changeType.ToString
            Case SPChangeType.RoleDelete
                description = description + changeType.ToString
            Case SPChangeType.RoleUpdate
                description = description + changeType.ToString
            Case SPChangeType.SystemUpdate
                description = "Modification executed by the system" 'Notice of a change to an item with the change reported as being by the system.
            Case SPChangeType.Update
                description = "Content Type is updated"
        End Select
        Return description
    End Function

    ''' <summary>
    ''' Group changes, like folder changes, always keep the prefix, as in "Group - MemberAdd".
    ''' </summary>
    Public Shared Function GetGroupChangeDescription(ByVal changeType As SPChangeType) As String

        Dim description As String = ""

        description = "Group - "
        Select Case changeType
            Case SPChangeType.Add
                description = description + changeType.ToString
            Case SPChangeType.AssignmentAdd
                description = description + changeType.ToString
            Case SPChangeType.AssignmentDelete
                description = description + changeType.ToString
            Case SPChangeType.Delete
                description = description + changeType.ToString
            Case SPChangeType.MemberAdd
                description = description + changeType.ToString
            Case SPChangeType.MemberDelete
                description = description + changeType.ToString
            Case SPChangeType.MoveAway
                description = description + changeType.ToString
            Case SPChangeType.MoveInto
                description = description + changeType.ToString
            Case SPChangeType.Navigation
                description = description + changeType.ToString
            Case SPChangeType.Rename
                description = description + changeType.ToString
            Case SPChangeType.Restore
                description = description + "Restored from backup"
            Case SPChangeType.RoleAdd
                description = description + changeType.ToString
            Case SPChangeType.RoleDelete
                description = description + changeType.ToString
            Case SPChangeType.RoleUpdate
                description = description + changeType.ToString
            Case SPChangeType.SystemUpdate
                description = description + "Modification executed by the system" 'Notice of a change to an item with the change reported as being by the system.
            Case SPChangeType.Update
                description = description + changeType.ToString
        End Select
        Return description
    End Function

    ''' <summary>
    ''' User changes keep the "User - " prefix in every case, as in "User - Delete".
    ''' </summary>
    Public Shared Function GetUserChangeDescription(ByVal changeType As SPChangeType) As String

        Dim description As String = ""

        description = "User - "
        Select Case changeType
            Case SPChangeType.Add
                description = description + changeType.ToString
            Case SPChangeType.AssignmentAdd
                description = description + changeType.ToString
            Case SPChangeType.AssignmentDelete
                description = description + changeType.ToString
            Case SPChangeType.Delete
                description = description + changeType.ToString
            Case SPChangeType.MemberAdd
                description = description + changeType.ToString
            Case SPChangeType.MemberDelete
                description = description + changeType.ToString
            Case SPChangeType.MoveAway
                description = description + changeType.ToString
            Case SPChangeType.MoveInto
                description = description + changeType.ToString
            Case SPChangeType.Navigation
                description = description + changeType.ToString
            Case SPChangeType.Rename
                description = description + changeType.ToString
            Case SPChangeType.Restore
                description = description + "Restored from backup"
            Case SPChangeType.RoleAdd
                description = description + changeType.ToString
            Case SPChangeType.RoleDelete
                description = description + changeType.ToString
            Case SPChangeType.RoleUpdate
                description = description + changeType.ToString
            Case SPChangeType.SystemUpdate
                description = description + "Modification executed by the system" 'Notice of a change to an item with the change reported as being by the system.
            Case SPChangeType.Update
                description = description + changeType.ToString
        End Select
        Return description
    End Function

    ''' <summary>
    ''' Fills the four ByRef outputs for one change record. description is always overwritten from
    ''' GetSPChangesDescription2. objectName, objectUrl and modifiedBy are set only by branches that
    ''' can look the object up, so callers should clear them between changes. The list, item, alert
    ''' and view branches need list; the others use web. Each branch has its own Try, so a failed
    ''' lookup is logged and the other outputs stand.
    ''' </summary>
    Public Shared Sub GetSPChangeDetails(ByVal web As SPWeb, ByVal change As SPChange, ByVal list As SPList, ByRef objectName As String, ByRef objectUrl As String, ByRef modifiedBy As String, ByRef description As String)

        Try
            Dim changeTypeName As String = ""
            Dim changeClassName As String = ""

            Dim lists As SPListCollection = Nothing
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

            changeTypeName = change.ChangeType.ToString
            ' The full class name, such as "Microsoft.SharePoint.SPChangeItem", selects both the
            ' description table and the lookup branch below.
            changeClassName = change.GetType.ToString

            description = GetSPChangesDescription2(changeClassName, change.ChangeType)
            Try
                Select Case changeClassName
                    Case "Microsoft.SharePoint.SPChangeWeb"
                        Try
                            If change.ChangeType = SPChangeType.Add Then
                                ' For a web change only creation names a person, the web's author.
                                ' Other web changes leave modifiedBy as it was passed in.
                                modifiedBy = web.Author.LoginName()
                            End If
                        Catch ex As Exception
                            Dim errorMessage As String
                            errorMessage = "Microsoft.SharePoint.SPChangeWeb " & Err.Description
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", errorMessage, web.Url)
                        End Try
                    Case "Microsoft.SharePoint.SPChangeList"
                        Try
                            If change.ChangeType = SPChangeType.Add Then
                                modifiedBy = list.Author.LoginName()
                            Else
                                ' For other list changes the modifier comes from the
                                ' vti_modifiedby property of the list's root folder.
                                modifiedBy = list.RootFolder.Properties("vti_modifiedby")
                            End If
                        Catch ex As Exception
                            Dim errorMessage As String
                            errorMessage = "Microsoft.SharePoint.SPChangeList " & Err.Description
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", errorMessage, list.ParentWebUrl)
                        End Try

                    Case "Microsoft.SharePoint.SPChangeItem"
                        Try
                            changeItem = change
                            ' A deleted item can no longer be fetched by ID, so for deletions all
                            ' three outputs keep their incoming values.
                            If change.ChangeType <> SPChangeType.Delete Then
                                Dim item As SPListItem = list.GetItemById(changeItem.Id)
                                objectName = item.Name
                                objectUrl = item.Url
                                If change.ChangeType = SPChangeType.Add Then
                                    ' Only the text after the first "#" of the field value is
                                    ' kept, so "7;#Owner Name" gives "Owner Name". With no "#",
                                    ' InStr returns 0 and the whole text is kept.
                                    modifiedBy = Mid(item("Author").ToString, InStr(item("Author").ToString, "#") + 1)
                                Else
                                    modifiedBy = Mid(item("Editor").ToString, InStr(item("Editor").ToString, "#") + 1)
                                End If
                                item = Nothing
                            End If

                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeItem " & Err.Description, changeItem.Id.ToString)
                        End Try
                    Case "Microsoft.SharePoint.SPChangeFile"
                        Try
                            changeFile = change
                            ' The file is fetched from web by its unique ID. For a deletion no
                            ' name, URL or modifier is set.
                            Dim file As SPFile = web.GetFile(changeFile.UniqueId)
                            If Not file Is Nothing Then
                                If change.ChangeType <> SPChangeType.Delete Then
                                    objectName = file.Name
                                    objectUrl = file.Url
                                End If
                                If change.ChangeType = SPChangeType.Add Then
                                    modifiedBy = file.Author.LoginName
                                ElseIf change.ChangeType <> SPChangeType.Delete Then
                                    modifiedBy = file.ModifiedBy.LoginName
                                End If
                            End If
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeFile " & Err.Description, web.Url)
                        End Try
                    Case "Microsoft.SharePoint.SPChangeFolder"
                        Try
                            changeFolder = change
                            Dim folder As SPFolder = web.GetFolder(changeFolder.UniqueId)
                            If Not folder Is Nothing Then
                                objectName = folder.Name
                                objectUrl = folder.Url
                                If change.ChangeType = SPChangeType.Add Then
                                    ' New folders take their author from the folder's list item.
                                    ' Changed folders take the modifier from the vti_modifiedby
                                    ' property, trimmed after "#" in the same way.
                                    modifiedBy = Mid(folder.Item("Author").ToString, InStr(folder.Item("Author").ToString, "#") + 1)
                                Else
                                    modifiedBy = Mid(folder.Properties("vti_modifiedby").ToString, InStr(folder.Properties("vti_modifiedby").ToString, "#") + 1)
                                End If
                            End If
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeFolder " & Err.Description, web.Url)
                        End Try
                    Case "Microsoft.SharePoint.SPChangeField"
                        Try
                            changeField = change
                            Dim field As SPField = web.Fields(changeField.Id)
                            objectName = field.Title
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeField " & Err.Description, web.Url)
                        End Try
                    Case "Microsoft.SharePoint.SPChangeAlert"

                        Try
                            changeAlert = change
                            ' The alert is fetched from the list's parent web. The alert's title
                            ' is then replaced by the name of the item the alert refers to.
                            Dim alert As SPAlert = list.ParentWeb.Alerts(changeAlert.Id)
                            If Not alert Is Nothing Then
                                objectName = alert.Title
                                objectName = alert.Item.Name
                                objectUrl = alert.Item.Url
                                modifiedBy = alert.User.LoginName
                            End If
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeAlert " & Err.Description, list.ParentWebUrl)
                        End Try

                    Case "Microsoft.SharePoint.SPChangeView"

                        Try
                            changeView = change
                            Dim view As SPView = list.Views(changeView.Id)
                            objectName = view.Title
                            objectUrl = view.Url
                            ' A view change reports the modifier of the list's root folder, not
                            ' anyone tied to the view itself.
                            modifiedBy = list.RootFolder.Properties("vti_modifiedby")
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeView " & Err.Description, list.ParentWebUrl)
                        End Try
                    Case "Microsoft.SharePoint.SPChangeUser"
                        Try
                            changeUser = change
                            objectName = web.SiteUsers.GetByID(changeUser.Id).LoginName
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeUser " & Err.Description, web.Url)
                        End Try
                    Case "Microsoft.SharePoint.SPChangeContentType"
                        Try
                            changeContentType = change
                            Dim contentType As SPContentType = web.ContentTypes(changeContentType.Id)
                            objectName = contentType.Name
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeContentType " & Err.Description, web.Url)
                        End Try
                    Case "Microsoft.SharePoint.SPChangeGroup"
                        Try
                            changeGroup = change
                            Dim group As SPGroup = web.Groups.GetByID(changeGroup.Id)
                            objectName = group.Name
                            ' The modifier is the login of the site user whose ID equals the group
                            ' owner's ID.
                            modifiedBy = web.SiteUsers.GetByID(group.Owner.ID).LoginName
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", "Microsoft.SharePoint.SPChangeGroup " & Err.Description, web.Url)
                        End Try
                End Select
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription-()", Err.Description)
            End Try

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetSPChangesDescription()", Err.Description, web.Url)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a CAML Where clause that matches items in which any of several workflow status fields
    ''' equals one status value. CAML's Or takes exactly two children, so field conditions are
    ''' paired and the pairs nested until a single expression is left.
    ''' </summary>
    Friend Class CamlQueryBuilder

        ''' <summary>
        ''' The status value written into every Eq. It is shared by all callers, and
        ''' SetWorkflowStatus sets it at the start of each build.
        ''' </summary>
        Private Shared workflowStatusValue As Integer = SPWorkflowStatus.InProgress

        ''' <summary>
        ''' Only the eight statuses named here are copied. Any other value leaves the previous
        ''' setting in place, which starts as InProgress.
        ''' </summary>
        Private Shared Sub SetWorkflowStatus(ByVal status As SPWorkflowStatus)
            Try
                If status = SPWorkflowStatus.InProgress Then
                    workflowStatusValue = SPWorkflowStatus.InProgress
                ElseIf status = SPWorkflowStatus.Completed Then
                    workflowStatusValue = SPWorkflowStatus.Completed
                ElseIf status = SPWorkflowStatus.ErrorOccurred Then
                    workflowStatusValue = SPWorkflowStatus.ErrorOccurred
                ElseIf status = SPWorkflowStatus.NotStarted Then
                    workflowStatusValue = SPWorkflowStatus.NotStarted
                ElseIf status = SPWorkflowStatus.FailedOnStart Then
                    workflowStatusValue = SPWorkflowStatus.FailedOnStart
                ElseIf status = SPWorkflowStatus.StoppedByUser Then
                    workflowStatusValue = SPWorkflowStatus.StoppedByUser
                ElseIf status = SPWorkflowStatus.FailedOnStartRetrying Then
                    workflowStatusValue = SPWorkflowStatus.FailedOnStartRetrying
                ElseIf status = SPWorkflowStatus.ErrorOccurredRetrying Then
                    workflowStatusValue = SPWorkflowStatus.ErrorOccurredRetrying
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetWorkFlowStatus()", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' The workflowFields values are the internal field names; the keys only drive enumeration,
        ''' in Hashtable order. One field gives a single Eq, while several go through
        ''' BuildOrConditions, which leaves the whole expression in element 0. For fields A, B and
        ''' C, &lt;Or&gt;(A,B)&lt;/Or&gt; and &lt;Or&gt;(C,C)&lt;/Or&gt; are combined under one
        ''' outer Or. An empty Hashtable makes Item(0) raise; that error is logged and "" is
        ''' returned with no Where wrapper.
        ''' </summary>
        Friend Shared Function BuildWorkflowCamlQuery(ByVal workflowFields As Hashtable, ByVal status As SPWorkflowStatus) As String
            Dim fieldNames As New ArrayList
            Dim query As String = ""
            Try

                For Each key As String In workflowFields.Keys
                    fieldNames.Add(workflowFields.Item(key))
                Next

                SetWorkflowStatus(status)
                If fieldNames.Count = 1 Then
                    query = "<Eq><FieldRef Name='" & fieldNames.Item(0) & "'/><Value Type='Int32'>" & workflowStatusValue & "</Value>" & "</Eq>"
                Else
                    BuildOrConditions(fieldNames)
                    query = fieldNames.Item(0)
                End If

                query = "<Where>" & query & "</Where>"
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "MakeCAMLQuery()", ex.Message)
            Finally
                If fieldNames.Count > 0 Then fieldNames.Clear()
                fieldNames = Nothing
            End Try
            Return query
        End Function

        ''' <summary>
        ''' Rewrites conditions in place, turning field names into paired Or terms. An odd count
        ''' repeats the last field so every Or has two Eq children; for three fields the list
        ''' becomes A, B, C, C. Each even index closes a pair: index 2 pairs items 0 and 1, and
        ''' index 4 pairs items 2 and 3. If more than one pair results, they are passed on to
        ''' CombineOrConditions.
        ''' </summary>
        Private Shared Sub BuildOrConditions(ByVal conditions As ArrayList)
            Dim index As Integer
            Dim condition As String, fieldNames As New ArrayList, count As Integer
            count = 0
            condition = ""
            Try
                ' The names are copied out first because conditions is cleared and refilled with
                ' the built terms. The caller reads the result from that same list.
                fieldNames.InsertRange(0, conditions)
                conditions.Clear()
                count = fieldNames.Count
                If count Mod 2 = 1 Then
                    fieldNames.Add(fieldNames.Item(count - 1))
                End If

                count = fieldNames.Count
                For index = 1 To count
                    If index Mod 2 = 0 Then
                        condition = "<Or><Eq><FieldRef Name='" & fieldNames.Item(index - 2) & "'/><Value Type='Int32'>" & workflowStatusValue & "</Value>" & "</Eq>" & "<Eq>" & "<FieldRef Name='" & fieldNames.Item(index - 1) & "'/><Value Type='Int32'>" & workflowStatusValue & "</Value>" & "</Eq>" & "</Or>"
                        conditions.Add(condition)
                    End If
                Next
                If conditions.Count > 1 Then
                    CombineOrConditions(conditions)
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "MakeCAMLQuery()", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Nests terms two at a time and recurses until one term remains, padding an odd count with
        ''' its last term. Three terms become 4, then 2, then 1, wrapped as &lt;Or&gt;&lt;Or&gt;t1
        ''' t2&lt;/Or&gt;&lt;Or&gt;t3 t3&lt;/Or&gt;&lt;/Or&gt;.
        ''' </summary>
        Private Shared Sub CombineOrConditions(ByRef conditions As ArrayList)
            Dim index As Integer, previous As New ArrayList, count As Integer, condition As String
            count = 0

            Try
                previous.InsertRange(0, conditions)
                conditions.Clear()
                count = previous.Count
                If count Mod 2 = 1 Then
                    previous.Add(previous.Item(count - 1))
                End If

                count = previous.Count
                For index = 1 To previous.Count
                    If index Mod 2 = 0 Then
                        condition = "<Or>" & previous.Item(index - 2) & previous.Item(index - 1) & "</Or>"
                        conditions.Add(condition)
                    End If
                Next
                If conditions.Count > 1 Then
                    CombineOrConditions(conditions)
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "MakeCAMLByRecursive()", ex.Message)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Collects usage hits for a site into SQL tables on the given connection. Each collector
    ''' serves one GetHits2 call, because its Finally releases the log parser. In "Old" mode it
    ''' builds a monthly table with one column per month and then merges daily counts into it;
    ''' otherwise it builds only the daily table.
    ''' </summary>
    Public Class SiteHitsCollector

        Dim logParser As New STSLogParser.LogParser
        Dim reportCategory As Integer = 0
        Dim hitsType As String = ""
        Dim siteUrl As String = ""
        ''' <summary>
        ''' The rollover date, read from the first monthly row. It anchors the month columns and the
        ''' date ranges, and daily rows dated before it are deleted. For a DateTime, Nothing is the
        ''' minimum value, and daily-only runs keep that value.
        ''' </summary>
        Dim rollOverDate As DateTime = Nothing

        ''' <summary>
        ''' Maps month start date text to month end date text, both written with DateTime.ToString
        ''' in the current culture; CDate parses them back in the same culture. The table is shared
        ''' by all collectors, replaced in each monthly run and cleared by ReleaseResources.
        ''' </summary>
        Private Shared monthDateRanges As Hashtable

        Private connection As SqlConnection
        Private reportSetting As Integer
        Private addAllMonthColumns As Boolean
        Private pageUrlFilter As String
        ''' <summary>
        ''' Backing store of MonthlyTableName, set when the monthly CREATE TABLE text is generated.
        ''' </summary>
        Public MonthlyTableValue As String = ""
        Public DailyTableValue As String = ""

        ''' <summary>
        ''' The connection must already be open, since the creation, upload and merge steps either
        ''' check it or use it directly. Without a URL filter, pageUrlFilter stays Nothing and no
        ''' rows are pruned by address.
        ''' </summary>
        Public Sub New(ByVal url As String, ByVal category As Integer, ByVal dataType As String, ByVal setting As Integer, ByRef dbConnection As SqlConnection, ByVal addAllColumns As Boolean)
            reportCategory = category
            hitsType = dataType
            siteUrl = url
            reportSetting = setting
            addAllMonthColumns = addAllColumns
            connection = dbConnection
        End Sub

        Public Sub New(ByVal url As String, ByVal category As Integer, ByVal dataType As String, ByVal setting As Integer, ByRef dbConnection As SqlConnection, ByVal addAllColumns As Boolean, ByVal urlFilter As String)
            reportCategory = category
            hitsType = dataType
            siteUrl = url
            pageUrlFilter = urlFilter
            reportSetting = setting
            addAllMonthColumns = addAllColumns
            connection = dbConnection
        End Sub

        ''' <summary>
        ''' Sets the shared ranges to Nothing, which affects every collector, and drops this
        ''' collector's parser, so each instance handles a single GetHits2 call.
        ''' </summary>
        Public Sub ReleaseResources()
            monthDateRanges = Nothing
            logParser = Nothing
        End Sub

        ''' <summary>
        ''' Runs the whole load and returns the name of the table it produced: MonthlyTableName for
        ''' "Old", otherwise DailyTableName. Any exception is logged, and the name set so far is
        ''' returned, which may be "".
        ''' </summary>
        Public Function GetHits2() As String
            Dim oldHits As DataTable
            Dim currentHits As DataTable
            oldHits = New DataTable
            currentHits = New DataTable
            Try
                Dim firstRow As DataRow
                Dim rollOverParts As String() = Nothing
                Dim oldRow As DataRow
                Dim rollOverText As String = ""
                Dim rollOverDay, rollOverMonth As Integer
                Dim rollOverValue As DateTime
                Dim rollOverYear, oldRowIndex As Integer
                Dim oldParts() As String
                Dim oldDateText As String
                Dim oldDay, oldMonth As Integer
                Dim oldDate As DateTime
                Dim oldYear As Integer
                Dim convertedTable As DataTable
                Dim currentRow As DataRow
                Dim currentRowIndex As Integer
                Dim currentParts() As String
                Dim currentDateText As String
                Dim currentDay, currentMonth As Integer
                Dim currentDate As DateTime
                Dim currentYear As Integer
                Dim dailyTable As DataTable
                Dim dailyRow As DataRow
                Dim dailyRowIndex As Integer
                Dim dailyParts() As String
                Dim dailyDateText As String
                Dim dailyDay, dailyMonth As Integer
                Dim dailyDate As DateTime
                Dim dailyYear As Integer
                Try
                    If hitsType = "Old" Then

                        oldHits = logParser.GetUsageData(reportCategory, "Old", siteUrl.Trim)
                        ' With no monthly data, all work is skipped and the current
                        ' MonthlyTableName is still returned.
                        If oldHits Is Nothing OrElse oldHits.Rows.Count <= 0 Then GoTo ExitProcessing
                        firstRow = Nothing

                        firstRow = oldHits.Rows(0)

                        If Not firstRow Is Nothing AndAlso Not IsDBNull(firstRow.Item("Last Accessed Date")) Then

                            rollOverText = ""
                            rollOverText = firstRow.Item("Last Accessed Date")
                            If rollOverText <> String.Empty Then
                                ' Dates are split by hand into month, day and year in that order,
                                ' whichever separator is used, so "3/15/2024" and "3-15-2024" both
                                ' give 15 March 2024. Text with neither separator leaves the parts
                                ' Nothing and raises an error, which the outer Catch logs.
                                If rollOverText.Contains("-") Then
                                    rollOverParts = rollOverText.Split("-")
                                ElseIf rollOverText.Contains("/") Then
                                    rollOverParts = rollOverText.Split("/")
                                End If
                                rollOverDay = rollOverParts(1) : rollOverMonth = rollOverParts(0) : rollOverYear = rollOverParts(2)
                                rollOverValue = New DateTime(rollOverYear, rollOverMonth, rollOverDay)
                                If Not IsDBNull(rollOverValue) Then
                                    rollOverDate = rollOverValue
                                End If
                            End If

                            oldRow = Nothing

                            For oldRowIndex = 0 To oldHits.Rows.Count - 1
                                oldRow = Nothing
                                oldRow = oldHits.Rows(oldRowIndex)
                                If Not oldRow Is Nothing AndAlso Not IsDBNull(oldRow.Item("Last Accessed Date")) Then
                                    oldParts = Nothing
                                    oldDateText = ""

                                    oldDateText = oldRow.Item("Last Accessed Date")
                                    If oldDateText <> String.Empty Then
                                        If oldDateText.Contains("-") Then
                                            oldParts = oldDateText.Split("-")
                                        ElseIf oldDateText.Contains("/") Then
                                            oldParts = oldDateText.Split("/")
                                        End If
                                        oldDay = oldParts(1) : oldMonth = oldParts(0) : oldYear = oldParts(2)
                                        oldDate = New DateTime(oldYear, oldMonth, oldDay)
                                        If Not IsDBNull(oldDate) Then
                                            ' Rewrites the text with DateTime.ToString in the
                                            ' current culture, so that later CDate calls and the
                                            ' typed Last Accessed Date column can read it.
                                            ' AcceptChanges runs after each row.
                                            oldRow.Item("Last Accessed Date") = oldDate.ToString
                                            oldHits.AcceptChanges()
                                        End If
                                    End If
                                End If
                            Next

                            ' Creates a fresh range table for this run. The rollover month's range
                            ' starts on the rollover day rather than the 1st.
                            monthDateRanges = New Hashtable
                            If Not IsDBNull(rollOverDate) Then
                                If Not monthDateRanges Is Nothing AndAlso Not monthDateRanges.ContainsKey(rollOverDate.Month) Then
                                    GetFirstAndLastDateOfMonth2(rollOverDate.Month, rollOverDate.Year, True)
                                End If

                                ' Renames the parser's month columns to "Mmm-yyyy" titles and
                                ' registers a range for every month after the rollover month up to
                                ' now. The input table is disposed inside the call.
                                oldHits = ReplaceColumnNamesWithMonthName(oldHits)
                                If Not oldHits Is Nothing AndAlso oldHits.Rows.Count > 0 Then
                                    ' Creating the monthly table also chooses MonthlyTableName,
                                    ' which the daily steps below depend on.
                                    CreateSqlTable(hitsType, oldHits)

                                    currentHits = logParser.GetUsageData(reportCategory, "Current", siteUrl.Trim)

                                    If Not currentHits Is Nothing AndAlso currentHits.Rows.Count > 0 Then
                                        currentRow = Nothing
                                        For currentRowIndex = 0 To currentHits.Rows.Count - 1
                                            currentRow = Nothing
                                            currentRow = currentHits.Rows(currentRowIndex)
                                            If Not currentRow Is Nothing AndAlso Not IsDBNull(currentRow.Item("Last Accessed Date")) Then
                                                currentParts = Nothing
                                                currentDateText = ""

                                                currentDateText = currentRow.Item("Last Accessed Date")
                                                If currentDateText <> String.Empty Then
                                                    If currentDateText.Contains("-") Then
                                                        currentParts = currentDateText.Split("-")
                                                    ElseIf currentDateText.Contains("/") Then
                                                        currentParts = currentDateText.Split("/")
                                                    End If
                                                    currentDay = currentParts(1) : currentMonth = currentParts(0) : currentYear = currentParts(2)
                                                    currentDate = New DateTime(currentYear, currentMonth, currentDay)
                                                    If Not IsDBNull(currentDate) Then
                                                        currentRow.Item("Last Accessed Date") = currentDate.ToString
                                                        currentHits.AcceptChanges()
                                                    End If
                                                End If
                                            End If

                                        Next

                                    End If

                                    convertedTable = New DataTable
                                    ' CreateDailyHitsTable gives the daily data typed DateTime and
                                    ' Int32 columns before upload. It disposes its input.
                                    convertedTable = CreateDailyHitsTable(currentHits)

                                    currentHits = Nothing
                                    currentHits = convertedTable.Copy

                                    If Not currentHits Is Nothing AndAlso currentHits.Rows.Count > 0 Then
                                        CreateSqlTable("Current", currentHits)
                                    End If

                                    ' The merge runs only after both tables exist in the database.
                                    ProcessHits2()

                                End If
                            Else
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetHits()", "Monthblob date is null.")
                            End If

                            firstRow = Nothing

                        Else
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetHits()", "drow is nothing. _siteUrl: " & siteUrl)
                        End If

                        GoTo ExitProcessing
                    End If

                    ' The daily-only path applies the same date rewrite and typing, then uploads.
                    ' It performs no merge and registers no month ranges.
                    currentHits = logParser.GetUsageData(reportCategory, "Current", siteUrl.Trim)

                    If Not currentHits Is Nothing AndAlso currentHits.Rows.Count > 0 Then
                        dailyRow = Nothing

                        For dailyRowIndex = 0 To currentHits.Rows.Count - 1
                            dailyRow = Nothing
                            dailyRow = currentHits.Rows(dailyRowIndex)
                            If Not dailyRow Is Nothing AndAlso Not IsDBNull(dailyRow.Item("Last Accessed Date")) Then
                                dailyParts = Nothing
                                dailyDateText = ""

                                dailyDateText = dailyRow.Item("Last Accessed Date")
                                If dailyDateText <> String.Empty Then
                                    If dailyDateText.Contains("-") Then
                                        dailyParts = dailyDateText.Split("-")
                                    ElseIf dailyDateText.Contains("/") Then
                                        dailyParts = dailyDateText.Split("/")
                                    End If
                                    dailyDay = dailyParts(1) : dailyMonth = dailyParts(0) : dailyYear = dailyParts(2)
                                    dailyDate = New DateTime(dailyYear, dailyMonth, dailyDay)
                                    If Not IsDBNull(dailyDate) Then
                                        dailyRow.Item("Last Accessed Date") = dailyDate.ToString
                                        currentHits.AcceptChanges()
                                    End If
                                End If
                            End If

                        Next
                    End If

                    dailyTable = New DataTable

                    dailyTable = CreateDailyHitsTable(currentHits)

                    currentHits = Nothing
                    currentHits = dailyTable.Copy

                    CreateSqlTable("Current", currentHits)

' Target of the GoTo jumps. It falls through to the end of the Try.
ExitProcessing:
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetHits()", ex.Message)
                End Try
            Finally
                ' Disposes whatever tables are still referenced and releases the shared ranges and
                ' the parser, whichever path was taken.
                If Not oldHits Is Nothing Then
                    oldHits.Dispose()
                    oldHits = Nothing
                End If
                If Not currentHits Is Nothing Then
                    currentHits.Dispose()
                    currentHits = Nothing
                End If
                ReleaseResources()
            End Try

            If hitsType = "Old" Then
                Return MonthlyTableName
            Else
                Return DailyTableName
            End If
        End Function

        ''' <summary>
        ''' Merges the daily table into the monthly one, keyed by "Page URL" or, for user reports,
        ''' by "User". Keys present in both tables are updated first by adding hits, and keys found
        ''' only in the daily table are inserted and set afterwards. The order matters: inserting
        ''' first would put the new keys into the first query's result, and their hits would be
        ''' added twice.
        ''' </summary>
        Public Sub ProcessHits2()
            Dim dailyHits As DataTable
            dailyHits = Nothing
            Dim keyColumn As String
            Try
                keyColumn = "Page URL"
                If reportCategory = UsageReportCategory.User Then keyColumn = "User"

                ' The first step needs an open connection and a daily table name. The second step
                ' runs regardless and checks the connection itself.
                If connection.State = ConnectionState.Open AndAlso Not String.IsNullOrEmpty(DailyTableName) Then
                    ' Selects daily rows whose key already exists in the monthly table.
                    dailyHits = Pelvera.PELMEDOR.Data.OpenQuery("Select * from " & DailyTableName & " WHERE [" & keyColumn & "] in (select [" & keyColumn & "] from " & MonthlyTableName & ")", connection, "ProcessHits()", False)

                    If Not dailyHits Is Nothing AndAlso dailyHits.Rows.Count > 0 Then
                        UpdateMonthlyHitsWithDailyHits1(dailyHits, keyColumn)
                    End If
                End If

                UpdateMonthlyHitsWithDailyHits2(keyColumn)
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "ProcessHits()", ex.Message)
            End Try

        End Sub

        ''' <summary>
        ''' Builds a SQL expression that sums up to twelve Int32 columns other than "Total Hits", in
        ''' table column order, for example "([Mar-2024]+[Feb-2024])". When either hits filter is
        ''' set, no column is added and the result is "()". A Nothing table makes the condition
        ''' raise, because And evaluates both sides; the error is logged and "" is returned.
        ''' </summary>
        Private Function ConstructQueryToSumColumnValues(ByVal hitsTable As DataTable) As String
            Dim query As String = ""
            Dim columnCount As Integer
            Dim column As DataColumn
            Try
                If Not hitsTable Is Nothing And hitsTable.Columns.Count > 0 Then
                    columnCount = 1
                    If DefaultHitsFilter = "" AndAlso AlternateHitsFilter = "" Then
                        For Each column In hitsTable.Columns
                            If column.DataType.ToString = "System.Int32" AndAlso column.ColumnName <> "Total Hits" Then
                                If columnCount <= 12 Then
                                    query = query & "[" & column.ColumnName & "]+"
                                    columnCount += 1
                                End If
                            End If
                        Next
                    End If

                    If query.EndsWith("+") Then
                        query = query.Remove(query.Length - 1)
                    End If

                    query = "(" & query & ")"

                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "ConstructQueryToSumColumnValues()", ex.Message)
            End Try

            Return query
        End Function

        ''' <summary>
        ''' Handles keys found only in the daily table. AddDailyHitsIntoMonthlyHitsTable inserts a
        ''' zeroed monthly row for each such key and hands those daily rows back. Then, for every
        ''' month range, each row whose last access falls inside the range has that month's column
        ''' overwritten with the sum of day1 to dayN. N is the number of days from the range start
        ''' to the last access, inclusive. If the connection is closed, dailyHits stays empty and
        ''' nothing changes.
        ''' </summary>
        Private Sub UpdateMonthlyHitsWithDailyHits2(ByVal keyColumn As String)

            Dim dailyHits As New DataTable
            Dim endDate, monthColumn, keyValue As String
            Dim startDate As String = ""
            endDate = ""
            keyValue = ""
            monthColumn = ""
            Dim lastAccessed As String
            Dim dayCount As Integer
            Dim query As String
            Dim hits As Integer
            Try

                If connection.State = ConnectionState.Open Then
                    AddDailyHitsIntoMonthlyHitsTable(keyColumn, dailyHits)
                End If

                If Not monthDateRanges Is Nothing Then

                    For Each rangeStart As String In monthDateRanges.Keys

                        startDate = rangeStart
                        endDate = monthDateRanges.Item(rangeStart)
                        ' The column title uses the same "Mmm-yyyy" form that
                        ' ReplaceColumnNamesWithMonthName created, for example "Mar-2024".
                        monthColumn = GetMonthName(CDate(startDate).Month) & "-" & CDate(startDate).Year

                        For Each row As DataRow In dailyHits.Rows

                            keyValue = row(keyColumn)

                            lastAccessed = ""

                            lastAccessed = row.Item("Last Accessed Date")
                            If CDate(lastAccessed) >= CDate(startDate) AndAlso CDate(lastAccessed) <= CDate(endDate) Then

                                dayCount = 1
                                ' Example: a range starting 10 March and a last access on 14 March
                                ' are 4 days apart; adding one means day1 to day5 are summed.
                                dayCount = CDate(lastAccessed).Subtract(CDate(startDate)).Days + 1

                                Try
                                    hits = 0
                                    query = ""

                                    hits = SumDailyHits(row, dayCount)
                                    ' SET overwrites rather than adds. That works here because the
                                    ' row was just inserted with zeros.
                                    query = "UPDATE " & MonthlyTableName & " SET [" & monthColumn & "]=" & hits & " WHERE [" & keyColumn & "]=" & Pelvera.Office.Application.Text.StringFormat.Quotes(keyValue)

                                    Pelvera.PELMEDOR.Data.ExecuteQuery(query, connection, "")
                                    query = ""

                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "UpdateMonthlyHitsWithDailyHits2()-1", ex.Message)
                                End Try

                                dayCount = 0

                            End If

                            keyValue = ""
                        Next

                        monthColumn = ""
                        startDate = ""
                        endDate = ""

                    Next
                End If

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "UpdateMonthlyHitsWithDailyHits2()-2", ex.Message)
            Finally
                If Not dailyHits Is Nothing Then
                    dailyHits.Dispose()
                    dailyHits = Nothing
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Loads the whole monthly table through an adapter whose insert command comes from
        ''' SqlCommandBuilder, then appends one row per daily key missing from it. Only the first
        ''' three values are copied, and every other column is set to 0. Those three columns sit at
        ''' the same positions in both tables, since both were built with the web URL, the hits
        ''' column and Last Accessed Date first. Rows are saved one at a time; a failed save is
        ''' rolled back in memory with RejectChanges and logged. dailyHits returns the daily-only
        ''' rows to the caller.
        ''' </summary>
        Private Sub AddDailyHitsIntoMonthlyHitsTable(ByVal keyColumn As String, ByRef dailyHits As DataTable)

            Dim adapter As SqlDataAdapter
            Dim monthlyHits As New DataTable
            adapter = Nothing
            Dim commandBuilder As SqlCommandBuilder = Nothing
            Dim newRow As DataRow
            Dim values() As Object
            Dim columnIndex As Integer
            Try

                adapter = New SqlDataAdapter("Select * from " & MonthlyTableName, connection)
                If Not adapter Is Nothing Then

                    commandBuilder = New SqlCommandBuilder(adapter)
                    adapter.InsertCommand = commandBuilder.GetInsertCommand

                    adapter.Fill(monthlyHits)

                    dailyHits = Pelvera.PELMEDOR.Data.OpenQuery("Select * from " & DailyTableName & " where [" & keyColumn & "] not in (select [" & keyColumn & "] from " & MonthlyTableName & ")", connection, "AddDailyHitsIntoMonthlyHitsTable()", False)

                    If Not dailyHits Is Nothing AndAlso dailyHits.Rows.Count > 0 Then
                        For Each dailyRow As DataRow In dailyHits.Rows
                            values = dailyRow.ItemArray
                            newRow = monthlyHits.NewRow
                            If Not values Is Nothing AndAlso values.Length > 0 Then
                                Try
                                    newRow(0) = values(0)
                                    newRow(1) = values(1)
                                    newRow(2) = values(2)

                                    For columnIndex = 3 To monthlyHits.Columns.Count - 1
                                        newRow(columnIndex) = 0
                                    Next

                                    monthlyHits.Rows.Add(newRow)
                                    newRow = Nothing
                                    adapter.Update(monthlyHits)
                                Catch ex As Exception
                                    monthlyHits.RejectChanges()
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "AddPageUrlsIntoMonthlyHitsTable()-1", ex.Message)
                                End Try

                                values = Nothing
                            End If
                        Next
                    End If
                End If

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "AddPageUrlsIntoMonthlyHitsTable()-2", ex.Message)
            Finally
                If Not monthlyHits Is Nothing Then
                    monthlyHits.Dispose()
                    monthlyHits = Nothing
                End If
                If Not adapter Is Nothing Then
                    adapter.Dispose()
                    adapter = Nothing
                End If
                If Not commandBuilder Is Nothing Then
                    commandBuilder.Dispose()
                    commandBuilder = Nothing
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Deletes daily rows last accessed before the rollover date. The "s" format gives a
        ''' sortable literal such as '2024-03-15T00:00:00', which SQL Server reads the same way
        ''' whatever its language setting.
        ''' </summary>
        Private Sub DeleteDailyHitsRecordsSinceRollOverDate()

            Dim query As String = ""
            Try

                query = "Delete from " & DailyTableName & " where [Last Accessed Date]<'" & rollOverDate.ToString("s") & "'"
                Pelvera.PELMEDOR.Data.ExecuteQuery(query, connection, "")
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "DeleteDailyHitsRecordsSinceRollOverDate()", ex.Message)
            End Try

        End Sub

        Private Sub DeleteRecordsOutsidePageUrlFilter(ByVal tableName As String)

            Dim query As String = ""
            Try

                query = "Delete from " & tableName & " where [Page URL] not like '" & pageUrlFilter.Replace("'", "''") & "/%' "
                Pelvera.PELMEDOR.Data.ExecuteQuery(query, connection, "")

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "DeleteDailyHitsRecordsSinceRollOverDate()", ex.Message)
            End Try

        End Sub

        ''' <summary>
        ''' Adds daily hits to keys already in the monthly table. For each month range, and each row
        ''' whose last access lies in it, the sum of day1 to dayN is added to that month's column,
        ''' with a NULL column counting as 0. The row's Last Accessed Date is then set to the daily
        ''' date. For the first range enumerated (monthIndex 0) a second step also adds the rollover
        ''' month's trailing days. Hashtable order decides which range comes first.
        ''' </summary>
        Private Sub UpdateMonthlyHitsWithDailyHits1(ByRef dailyHits As DataTable, ByVal keyColumn As String)

            Dim canProceed As Boolean
            Dim lastAccessed, endDate As String
            Dim monthIndex As Integer
            Dim monthColumn, keyValue As String
            Dim startDate As String = ""
            endDate = ""
            keyValue = ""
            monthColumn = ""
            monthIndex = 0
            lastAccessed = ""
            Dim query As String = ""
            canProceed = False
            Dim hits As Integer = 0
            Dim dayCount As Integer
            Dim lastAccessedDate As Date
            Dim startDay, endDay As Integer
            Dim dailyDate As Date

            Try

                If Not monthDateRanges Is Nothing Then

                    For Each rangeStart As String In monthDateRanges.Keys

                        startDate = rangeStart
                        endDate = monthDateRanges.Item(rangeStart)

                        For Each row As DataRow In dailyHits.Rows
                            keyValue = "" : monthColumn = ""
                            keyValue = row(keyColumn)

                            monthColumn = GetMonthName(CDate(startDate).Month) & "-" & CDate(startDate).Year

                            lastAccessed = ""

                            lastAccessed = row.Item("Last Accessed Date")

                            Try

                                canProceed = False

                                ' The date comparisons parse the culture-formatted range text. A
                                ' parse failure is logged, and the row is skipped for this range.
                                If CDate(lastAccessed) >= CDate(startDate) AndAlso CDate(lastAccessed) <= CDate(endDate) Then canProceed = True

                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "UpdateMonthlyHitsWithDailyHits1()-can proceed", ex.Message)
                            End Try

                            If canProceed Then

                                dayCount = 1
                                dayCount = CDate(lastAccessed).Subtract(CDate(startDate)).Days + 1
                                hits = 0
                                hits = SumDailyHits(row, dayCount)
                                query = ""

                                ' One SQL batch reads the current month value into @v1, adds hits
                                ' to it or starts from hits when it is NULL, then writes it back.
                                ' Example: 40 existing hits and 7 new ones give 47, while NULL
                                ' gives 7.
                                query = " Declare @v1 int SELECT @v1=[" & monthColumn & "] from " & MonthlyTableName & " WHERE [" & keyColumn & "]=" & Pelvera.Office.Application.Text.StringFormat.Quotes(keyValue) & " IF @v1 is not null SET @v1=(@v1+" & hits & ")  Else SET @v1=" & hits & " UPDATE " & MonthlyTableName & " SET [" & monthColumn & "]=@v1 WHERE [" & keyColumn & "]=" & Pelvera.Office.Application.Text.StringFormat.Quotes(keyValue)

                                Pelvera.PELMEDOR.Data.ExecuteQuery(query, connection, "")
                                query = ""

                                lastAccessedDate = CDate(row.Item("Last Accessed Date"))

                                ' Last Accessed Date is written in "s" form so that SQL Server
                                ' reads it the same way whatever its language setting.
                                query = " UPDATE " & MonthlyTableName & " SET [Last Accessed Date]='" & lastAccessedDate.ToString("s") & "' WHERE [" & keyColumn & "]=" & Pelvera.Office.Application.Text.StringFormat.Quotes(keyValue)

                                Pelvera.PELMEDOR.Data.ExecuteQuery(query, connection, "UpdateMonthlyHitswWithDailyHits1- Updating daily date 2")

                                dayCount = 0
                            End If

                            If monthIndex = 0 Then

                                Try
                                    ' Hits of the days after the rollover date that still belong to the rollover month
                                    If CDate(lastAccessed) > rollOverDate Then
                                        ' Three conditions apply: the last access is after the
                                        ' rollover date, less than 31 days later, and in a later
                                        ' month number. Example: with a rollover on 20 March and a
                                        ' last access on 5 April, startDay is 6; the month ends 11
                                        ' days after the rollover, so endDay is 17 and day6 to
                                        ' day17 are added to the March column.
                                        If CDate(lastAccessed).Subtract(rollOverDate).Days < 31 Then
                                            If CDate(lastAccessed).Month > rollOverDate.Month Then
                                                startDay = 1
                                                endDay = 1
                                                startDay = CDate(lastAccessed).Day + 1
                                                endDay = GetLastDateOfMonth(rollOverDate).Subtract(rollOverDate).Days + startDay

                                                monthColumn = ""
                                                monthColumn = GetMonthName(rollOverDate.Month) & "-" & rollOverDate.Year

                                                hits = 0
                                                hits = SumDailyHitsInRange(row, startDay, endDay)

                                                query = ""
                                                query = " Declare @v1 int SELECT @v1=[" & monthColumn & "] from " & MonthlyTableName & " WHERE [" & keyColumn & "]=" & Pelvera.Office.Application.Text.StringFormat.Quotes(keyValue) & " if @v1 is not null set @v1=(@v1+" & hits & ") Else SET @v1=" & hits & " UPDATE " & MonthlyTableName & " SET [" & monthColumn & "]=@v1 WHERE [" & keyColumn & "]=" & Pelvera.Office.Application.Text.StringFormat.Quotes(keyValue)
                                                Pelvera.PELMEDOR.Data.ExecuteQuery(query, connection, "")

                                                dailyDate = CDate(row.Item("Last Accessed Date"))

                                                query = ""

                                                query = " UPDATE " & MonthlyTableName & " SET [Last Accessed Date]='" & dailyDate.ToString("s") & "' WHERE [" & keyColumn & "]=" & Pelvera.Office.Application.Text.StringFormat.Quotes(keyValue)

                                                Pelvera.PELMEDOR.Data.ExecuteQuery(query, connection, "UpdateMonthlyHitswWithDailyHits1- Updating daily date 2------->")
                                            End If
                                        End If
                                    End If
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "UpdateMonthlyHitsWithDailyHits1()-1", ex.Message)
                                End Try

                            End If
                        Next

                        ' Counts the ranges processed, so that the rollover step runs only during
                        ' the first one.
                        monthIndex = monthIndex + 1

                        startDate = ""
                        endDate = ""
                    Next
                End If

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "UpdateMonthlyHitsWithDailyHits1()-2", ex.Message)
            End Try

        End Sub

        ''' <summary>
        ''' Turns the parser's generic month columns into dated titles. "Total Hits" keeps its name.
        ''' "Month01", "Month02" and so on name the months from the current one back to just after
        ''' the rollover month, and each is registered as a date range. "Month1" is the rollover
        ''' month, and "Month2" to "Month31" are the thirty months before it. Example: in May 2024
        ''' with a February 2024 rollover, Month01 is May-2024, Month03 is Mar-2024, Month1 is
        ''' Feb-2024 and Month31 is Aug-2021. The input is disposed in Finally, so callers use only
        ''' the returned table.
        ''' </summary>
        Private Function ReplaceColumnNamesWithMonthName(ByVal monthlyHits As DataTable) As DataTable
            Dim result As New DataTable
            Dim columnNames As New Dictionary(Of String, String)

            Try
                Dim currentDate As DateTimeOffset
                Dim monthCount, monthIndex As Integer
                Dim columnKey As String
                Dim monthDate As Date
                Dim monthName As String
                Dim hitsColumnName As String
                Dim newColumn As DataColumn
                Dim newColumnName As String
                Dim values() As Object
                Dim newRow As DataRow
                Dim valueIndex As Integer
                Try

                    currentDate = Now.Date
                    columnNames.Add("Total Hits", "Total Hits")

                    If currentDate.Month <> rollOverDate.Month Then
                        monthCount = 0
                        If currentDate > rollOverDate Then
                            Do Until currentDate.Month = rollOverDate.Month
                                monthCount = monthCount + 1
                                columnNames.Add("Month0" & monthCount, GetMonthName(currentDate.Month) & "-" & currentDate.Year)
                                ' Registers a full-month range, from the 1st to the last day, for
                                ' each month after the rollover month. The daily merge uses these
                                ' ranges.
                                GetFirstAndLastDateOfMonth2(currentDate.Month, currentDate.Year)
                                currentDate = currentDate.AddMonths(-1)
                            Loop
                        End If
                    End If

                    columnNames.Add("Month1", GetMonthName(rollOverDate.Month) & "-" & rollOverDate.Year)

                    For monthIndex = 2 To 31
                        Try

                            monthDate = rollOverDate.AddMonths(-(monthIndex - 1))

                            columnKey = ""
                            monthName = ""

                            columnKey = "Month" & monthIndex

                            monthName = GetMonthName(monthDate.Month) & "-" & monthDate.Year

                            If Not columnNames.ContainsKey(columnKey) Then columnNames.Add(columnKey, monthName)

                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "ReplaceColumnNamesWithMonthName()-1", ex.Message)
                        End Try

                    Next

                    If Not monthlyHits Is Nothing Then
                        hitsColumnName = ""
                        ' The second parser column keeps its original name and is typed as text.
                        ' The first column's value is carried over only if it is named "Web URL".
                        hitsColumnName = monthlyHits.Columns(1).ColumnName

                        result.Columns.Add("Web URL", Type.GetType("System.String"))
                        result.Columns.Add(hitsColumnName, Type.GetType("System.String"))

                        result.Columns.Add("Last Accessed Date", Type.GetType("System.DateTime"))

                        If Not columnNames Is Nothing Then

                            For Each sourceColumn As String In columnNames.Keys
                                ' Every mapped column is Int32 with a default of 0, so months
                                ' missing from the parser data read 0 rather than NULL.
                                newColumn = New DataColumn(columnNames(sourceColumn), Type.GetType("System.Int32"))
                                If Not newColumn Is Nothing Then

                                    newColumn.DefaultValue = 0

                                    ' There are three cases. If the parser has the column and
                                    ' addAllMonthColumns is set, the column is kept and its title
                                    ' recorded in MonthColumnNames. If the parser has it but the
                                    ' flag is off, it is kept only if the title is already
                                    ' recorded. If the parser lacks it, it is added empty and
                                    ' recorded.
                                    If monthlyHits.Columns.Contains(sourceColumn) Then

                                        newColumnName = ""

                                        newColumnName = columnNames.Item(sourceColumn)

                                        If addAllMonthColumns Then
                                            result.Columns.Add(newColumn)
                                            ' The source column is renamed as well, so the copy
                                            ' loop below can match values by name.
                                            monthlyHits.Columns(sourceColumn).ColumnName = newColumnName

                                            If newColumnName <> "Total Hits" Then
                                                If Not MonthColumnNames.Contains(newColumnName) Then MonthColumnNames.Add(newColumnName)
                                            End If

                                        Else
                                            If MonthColumnNames.Contains(newColumnName) Then
                                                result.Columns.Add(newColumn)
                                                monthlyHits.Columns(sourceColumn).ColumnName = newColumnName
                                            End If
                                        End If
                                    Else
                                        result.Columns.Add(newColumn)
                                        If columnNames.Item(sourceColumn) <> "Total Hits" Then
                                            If Not MonthColumnNames.Contains(columnNames.Item(sourceColumn)) Then MonthColumnNames.Add(columnNames.Item(sourceColumn))
                                        End If

                                    End If

                                    newColumn.Dispose()
                                    newColumn = Nothing
                                End If
                            Next

                            columnNames.Clear()
                            columnNames = Nothing

                        End If

                        ' Values are moved by column name. A source column with no counterpart in
                        ' the result, such as a month left out above, is dropped.
                        For Each sourceRow As DataRow In monthlyHits.Rows
                            values = sourceRow.ItemArray

                            newRow = result.NewRow
                            If Not values Is Nothing Then

                                For valueIndex = 0 To values.Length - 1
                                    Try
                                        If result.Columns.Contains(monthlyHits.Columns(valueIndex).ColumnName) Then
                                            newRow.Item(monthlyHits.Columns(valueIndex).ColumnName) = values(valueIndex)
                                        End If
                                    Catch ex As Exception
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "ReplaceColumnNamesWithMonthName()-2", ex.Message)
                                    End Try
                                Next

                                values = Nothing
                            End If
                            result.Rows.Add(newRow)
                            newRow = Nothing
                        Next
                    End If
                    result.AcceptChanges()
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "ReplaceColumnNamesWithMonthName()-3", ex.Message)
                End Try
            Finally
                If Not monthlyHits Is Nothing Then
                    monthlyHits.Dispose()
                    monthlyHits = Nothing
                    columnNames = Nothing
                End If
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Copies the daily data into a typed table: "Web URL" and the second source column as
        ''' text, Last Accessed Date as DateTime, and every column from index 3 onward as Int32
        ''' under its own name. Values are copied by name, so the first source column survives only
        ''' if it is named "Web URL". A value that fails to convert is logged and left empty. The
        ''' input table is disposed.
        ''' </summary>
        Private Function CreateDailyHitsTable(ByVal dailyHits As DataTable) As DataTable
            Dim result As New DataTable
            Dim columnNames As New Dictionary(Of String, String)
            Try
                Dim hitsColumnName As String
                Dim newColumn As DataColumn
                Dim columnIndex As Integer
                Dim values() As Object
                Dim newRow As DataRow
                Dim valueIndex As Integer

                Try
                    If Not dailyHits Is Nothing Then
                        hitsColumnName = ""
                        hitsColumnName = dailyHits.Columns(1).ColumnName

                        result.Columns.Add("Web URL", Type.GetType("System.String"))

                        result.Columns.Add(hitsColumnName, Type.GetType("System.String"))

                        result.Columns.Add("Last Accessed Date", Type.GetType("System.DateTime"))

                        If Not columnNames Is Nothing Then

                            For columnIndex = 3 To dailyHits.Columns.Count - 1
                                newColumn = New DataColumn(dailyHits.Columns(columnIndex).ColumnName, Type.GetType("System.Int32"))

                                result.Columns.Add(newColumn)

                                newColumn.Dispose()
                                newColumn = Nothing
                            Next

                            columnNames.Clear()
                            columnNames = Nothing

                        End If

                        For Each sourceRow As DataRow In dailyHits.Rows

                            values = sourceRow.ItemArray
                            newRow = result.NewRow
                            If Not values Is Nothing Then

                                For valueIndex = 0 To values.Length - 1
                                    Try
                                        If result.Columns.Contains(dailyHits.Columns(valueIndex).ColumnName) Then
                                            newRow.Item(dailyHits.Columns(valueIndex).ColumnName) = values(valueIndex)
                                        End If
                                    Catch ex As Exception
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "ReplaceColumnNamesWithMonthName()-2", ex.Message)
                                    End Try
                                Next

                                values = Nothing
                            End If
                            result.Rows.Add(newRow)
                            newRow = Nothing
                        Next
                    End If
                    result.AcceptChanges()
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "ReplaceColumnNamesWithMonthName()-3", ex.Message)
                End Try
            Finally
                If Not dailyHits Is Nothing Then
                    dailyHits.Dispose()
                    dailyHits = Nothing
                    columnNames = Nothing
                End If
            End Try
            Return result

        End Function

        ''' <summary>
        ''' Adds the values of columns day1 to dayN in a daily row. A missing column or a NULL value
        ''' raises an error, which is logged, and the total reached so far is returned. An N of 0 or
        ''' less gives 0; for example, N = 3 sums day1, day2 and day3.
        ''' </summary>
        Private Function SumDailyHits(ByVal row As DataRow, ByVal dayCount As Integer) As Integer
            Dim total As Integer = 0
            Try

                For dayIndex As Integer = 1 To dayCount
                    total += row("day" & dayIndex)
                Next

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetHitsCalculationQuery111()", ex.Message)
            End Try

            Return total
        End Function

        ''' <summary>
        ''' The range is inclusive: a firstDay of 6 and a lastDay of 17 add twelve columns, day6 to
        ''' day17. A first day above the last gives 0. Errors are handled as in SumDailyHits.
        ''' </summary>
        Private Function SumDailyHitsInRange(ByVal row As DataRow, ByVal firstDay As Integer, ByVal lastDay As Integer) As Integer
            Dim total As Integer = 0

            Try

                Dim dayIndex As Integer = 1

                For dayIndex = firstDay To lastDay
                    total += row("day" & dayIndex)
                Next

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetHitsCalculationAfterRolloverDateQuery()", ex.Message)
            End Try

            Return total
        End Function

        ''' <summary>
        ''' Uses fixed English abbreviations, independent of the current culture, so month column
        ''' titles stay stable. Any number outside 1 to 12 gives "".
        ''' </summary>
        Private Function GetMonthName(ByVal monthNumber As Integer) As String
            Dim name As String = ""
            Try
                Select Case monthNumber
                    Case 1
                        name = "Jan"
                    Case 2
                        name = "Feb"
                    Case 3
                        name = "Mar"
                    Case 4
                        name = "Apr"
                    Case 5
                        name = "May"
                    Case 6
                        name = "Jun"
                    Case 7
                        name = "Jul"
                    Case 8
                        name = "Aug"
                    Case 9
                        name = "Sep"
                    Case 10
                        name = "Oct"
                    Case 11
                        name = "Nov"
                    Case 12
                        name = "Dec"

                End Select

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetMonthName()", ex.Message)
            End Try

            Return name
        End Function

        ''' <summary>
        ''' Registers one month in monthDateRanges. The key is the month's first day, or with
        ''' useRollOverDay the rollover day in that month, and the value is the month's last day,
        ''' both as DateTime.ToString text. Dates are written as "M/d/yyyy" and parsed back by
        ''' position as month, day and year. Example: (3, 2024, True) with rollover day 15 stores 15
        ''' March 2024 mapped to 31 March 2024. The end value is midnight of the last day, and row
        ''' dates are also built at midnight, so a last access on that day still falls inside the
        ''' range.
        ''' </summary>
        Public Sub GetFirstAndLastDateOfMonth2(ByVal monthNumber As Integer, ByVal yearNumber As Integer, Optional ByVal useRollOverDay As Boolean = False)

            Dim lastDate As String = ""
            Dim firstDate As String = ""

            Dim lastDateParts, firstDateParts As String()
            Dim lastDateText, firstDateText As String
            Dim firstDay, firstMonth As Integer
            Dim firstDateValue As Date
            Dim firstYear, lastDay, lastMonth As Integer
            Dim lastDateValue As Date
            Dim lastYear As Integer
            Dim rollOverParts() As String
            Dim rollOverText As String
            Dim rollOverDay, rollOverMonth As Integer
            Dim rollOverValue As Date
            Dim rollOverYear As Integer
            Try

                firstDate = monthNumber & "/1/" & yearNumber

                Select Case monthNumber
                    Case 1, 3, 5, 7, 8, 10, 12
                        lastDate = monthNumber & "/31/" & yearNumber
                    Case 2
                        If yearNumber Mod 4 = 0 Then
                            lastDate = "2/29/" & yearNumber
                        Else
                            lastDate = "2/28/" & yearNumber
                        End If
                    Case 4, 6, 9, 11
                        lastDate = monthNumber & "/30/" & yearNumber
                End Select

                firstDateParts = Nothing
                firstDateText = ""

                firstDateText = firstDate

                If firstDateText <> String.Empty Then
                    If firstDateText.Contains("-") Then
                        firstDateParts = firstDateText.Split("-")
                    ElseIf firstDateText.Contains("/") Then
                        firstDateParts = firstDateText.Split("/")
                    End If
                    firstDay = firstDateParts(1) : firstMonth = firstDateParts(0) : firstYear = firstDateParts(2)
                    firstDateValue = New DateTime(firstYear, firstMonth, firstDay)
                    If Not IsDBNull(firstDateValue) Then
                        firstDate = firstDateValue.ToString
                    End If
                End If

                lastDateParts = Nothing
                lastDateText = ""

                lastDateText = lastDate
                If lastDateText <> String.Empty Then
                    If lastDateText.Contains("-") Then
                        lastDateParts = lastDateText.Split("-")
                    ElseIf lastDateText.Contains("/") Then
                        lastDateParts = lastDateText.Split("/")
                    End If
                    lastDay = lastDateParts(1) : lastMonth = lastDateParts(0) : lastYear = lastDateParts(2)
                    lastDateValue = New DateTime(lastYear, lastMonth, lastDay)
                    If Not IsDBNull(lastDateValue) Then
                        lastDate = lastDateValue.ToString
                    End If
                End If

                ' Duplicates are checked against the first-of-month key, even when the
                ' rollover-day key is what gets stored. Nothing is added while the table is
                ' Nothing.
                If Not monthDateRanges Is Nothing AndAlso Not monthDateRanges.ContainsKey(firstDate) Then

                    If useRollOverDay Then

                        rollOverParts = Nothing
                        rollOverText = ""
                        rollOverText = monthNumber & "/" & rollOverDate.Day & "/" & yearNumber

                        If rollOverText <> String.Empty Then
                            If rollOverText.Contains("-") Then
                                rollOverParts = rollOverText.Split("-")
                            ElseIf rollOverText.Contains("/") Then
                                rollOverParts = rollOverText.Split("/")
                            End If
                            rollOverDay = rollOverParts(1) : rollOverMonth = rollOverParts(0) : rollOverYear = rollOverParts(2)
                            rollOverValue = New DateTime(rollOverYear, rollOverMonth, rollOverDay)
                            If Not IsDBNull(rollOverValue) Then
                                rollOverText = rollOverValue.ToString
                            End If
                        End If
                        monthDateRanges.Add(rollOverText, lastDate)

                    Else
                        monthDateRanges.Add(firstDate, lastDate)
                    End If

                End If

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetFirstAndLastDateOfMonth()", ex.Message)
            End Try

        End Sub

        ''' <summary>
        ''' Steps forward one day at a time until the next day falls in another month, so 20 March
        ''' returns 31 March. The time of day is kept from the input.
        ''' </summary>
        Private Function GetLastDateOfMonth(ByVal monthDate As Date) As Date

            Dim lastDate As Date = Date.MinValue

            Try

                lastDate = monthDate

                Do Until monthDate.Month <> lastDate.AddDays(1).Month
                    lastDate = lastDate.AddDays(1)
                Loop

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetLastDateOfMonth()", ex.Message)
            End Try
            Return lastDate

        End Function

        ''' <summary>
        ''' Creates the SQL table for one hits table and loads it. Generating the CREATE statement
        ''' also fixes the table name, and the upload runs only when creation succeeded. For the
        ''' daily table it then adds an index on Last Accessed Date and deletes rows dated before
        ''' the rollover date. For the datewise pages report with a URL filter, it also prunes rows
        ''' outside the filter; the monthly table gets only this pruning. hitsTable is disposed in
        ''' Finally.
        ''' </summary>
        Public Sub CreateSqlTable(ByVal tableType As String, ByVal hitsTable As DataTable)

            Dim indexQuery As String
            Dim createQuery As String = ""
            indexQuery = ""
            Try

                createQuery = GenerateTableCreationQuery(hitsTable, tableType)
                If Not connection Is Nothing Then

                    If connection.State = ConnectionState.Open Then

                        If Pelvera.PELMEDOR.Data.ExecuteQuery(createQuery, connection, "CreateSQLTable()") Then

                            UploadRecordsToDb(hitsTable, tableType)

                            If tableType = "Current" Then
                                indexQuery = "Create index dateIndex1 on " & DailyTableName & " ([Last Accessed Date])"
                                Pelvera.PELMEDOR.Data.ExecuteQuery(indexQuery, connection, "CreateSQLTable()-Index creation")

                                DeleteDailyHitsRecordsSinceRollOverDate()

                                If Not String.IsNullOrEmpty(pageUrlFilter) And reportSetting = UsageReportSettings.DatewisePagesReport Then DeleteRecordsOutsidePageUrlFilter(DailyTableName)

                            Else
                                If Not String.IsNullOrEmpty(pageUrlFilter) And reportSetting = UsageReportSettings.DatewisePagesReport Then DeleteRecordsOutsidePageUrlFilter(MonthlyTableName)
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
                If Not hitsTable Is Nothing Then
                    hitsTable.Dispose()
                    hitsTable = Nothing
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Builds the CREATE TABLE text and, as a side effect, sets the target table name. The
        ''' monthly table is "SiteMonthlyHitsTable" for datewise pages reports and a timestamped
        ''' unique name otherwise; the daily table is always "SiteDailyHitsTable". String columns
        ''' are declared nVarchar(1800), DateTime columns DateTime, and Int32 columns int with a
        ''' default of 0; other types get no column. Example: [Last Accessed Date] and an Int32
        ''' [Mar-2024] give "([Last Accessed Date] DateTime,[Mar-2024] int Default 0)".
        ''' </summary>
        Private Function GenerateTableCreationQuery(ByVal hitsTable As DataTable, ByVal tableType As String) As String

            Dim columnsDefinition As String
            Dim query As String = ""
            columnsDefinition = ""
            Dim column As DataColumn
            Try

                If tableType = "Old" Then

                    If reportSetting = UsageReportSettings.DatewisePagesReport Then
                        MonthlyTableName = "SiteMonthlyHitsTable"
                    Else
                        GetMonthlyHitsTableName()
                    End If

                    query = "Create Table " & MonthlyTableName & "("

                Else

                    DailyTableName = "SiteDailyHitsTable"
                    query = "Create Table " & DailyTableName & "("

                End If

                If Not hitsTable Is Nothing AndAlso hitsTable.Columns.Count > 0 Then

                    For Each column In hitsTable.Columns

                        If column.DataType.ToString() Is Type.GetType("System.String").ToString() Then
                            columnsDefinition = columnsDefinition & "[" & column.ColumnName & "] nVarchar(1800),"
                        ElseIf column.DataType.ToString() = Type.GetType("System.DateTime").ToString() Then
                            columnsDefinition = columnsDefinition & "[" & column.ColumnName & "] DateTime,"
                        ElseIf column.DataType.ToString() = Type.GetType("System.Int32").ToString() Then
                            columnsDefinition = columnsDefinition & "[" & column.ColumnName & "] int Default 0,"
                        End If

                    Next

                End If

                ' Drops the comma left after the last column definition.
                If columnsDefinition.EndsWith(",") Then
                    columnsDefinition = columnsDefinition.Remove(columnsDefinition.Length - 1)
                End If

                query = query & columnsDefinition & ")"

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GenerateTableCreationQuery()", ex.Message)
            End Try

            Return query
        End Function

        ''' <summary>
        ''' Names the monthly table "SiteMonthlyHitsTable" plus a timestamp to the second, with a
        ''' 12-hour hour field, for example "SiteMonthlyHitsTable20240315093012". If that name
        ''' already exists, the method calls itself again. Within the same second it produces the
        ''' same name, so it keeps retrying until the clock moves on or the name is free.
        ''' </summary>
        Private Sub GetMonthlyHitsTableName()
            Try

                MonthlyTableName = "SiteMonthlyHitsTable" + Now.ToString("yyyyMMddhhmmss")

                If Pelvera.PELMEDOR.Data.DoesTableExistsInDatabase(connection, MonthlyTableName, "GetMonthlyHitsTableName()") Then GetMonthlyHitsTableName()

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetMonthlyHitsTableName()", "MonthlyHitsTableName already available in Database")
            End Try

        End Sub

        ''' <summary>
        ''' Bulk-loads hitsTable into the monthly or daily table, with a table lock and triggers
        ''' fired, inside SqlBulkCopy's internal transaction. No column mappings are set, so columns
        ''' map by position. That works because the CREATE TABLE was generated from the same table
        ''' in the same order. Above 1000 rows the copy runs in batches of 1000, each committed on
        ''' its own.
        ''' </summary>
        Public Sub UploadRecordsToDb(ByVal hitsTable As DataTable, ByVal tableType As String)

            Dim bulkCopy As SqlBulkCopy = Nothing
            Try

                bulkCopy = New SqlBulkCopy(connection, SqlBulkCopyOptions.TableLock Or SqlBulkCopyOptions.FireTriggers Or SqlBulkCopyOptions.UseInternalTransaction, Nothing)

                If tableType = "Old" Then
                    bulkCopy.DestinationTableName = MonthlyTableName
                Else
                    bulkCopy.DestinationTableName = DailyTableName
                End If

                If hitsTable.Rows.Count > 1000 Then bulkCopy.BatchSize = 1000

                bulkCopy.WriteToServer(hitsTable)

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "UploadRecordsToDB()", ex.Message)
            Finally
                bulkCopy.Close()
                bulkCopy = Nothing
            End Try

        End Sub

        ''' <summary>
        ''' Set by GenerateTableCreationQuery and read by every query that touches the monthly
        ''' table. It stays empty until the monthly CREATE text has been generated.
        ''' </summary>
        Public Property MonthlyTableName() As String
            Get
                Return MonthlyTableValue
            End Get
            Set(ByVal value As String)
                MonthlyTableValue = value
            End Set
        End Property

        ''' <summary>
        ''' Set to the fixed daily table name by GenerateTableCreationQuery. ProcessHits2 skips its
        ''' first merge step while this name is empty.
        ''' </summary>
        Public Property DailyTableName() As String
            Get
                Return DailyTableValue
            End Get
            Set(ByVal value As String)
                DailyTableValue = value
            End Set
        End Property
    End Class

End Class
