Imports System
Imports System.IO
Imports System.Management
Imports System.Windows.Forms
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Runtime.InteropServices
Imports System.Configuration.Install
Imports System.ComponentModel

Partial Public Class DataTableOperations

    'Gets the title of the central admin site
    Public Shared Function GetCentralAdminName(ByVal url As String) As String
        ' On Error Resume Next stops every call below from throwing, so each step is checked
        ' through Err.Number instead. When url is empty, centralAdminTitle is never assigned and
        ' the function returns Nothing rather than "".
        On Error Resume Next
        Dim centralAdminTitle As String = Nothing
        If url <> "" Then
            ' Clearing first means the check below reacts only to a failure in opening the site or
            ' the web, not to an error left over from earlier code.
            Err.Clear()
            Dim centralSite As SPSite = New SPSite(url)
            Dim centralWeb As SPWeb = centralSite.OpenWeb()

            ' If the SPSite constructor failed, Resume Next leaves centralSite as Nothing, which
            ' is why the Dispose below is guarded.
            If Err.Number <> 0 Then
                Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetCentralAdminName()", CType(Err.Number, String) & vbTab & Err.Description & vbTab & url)
                If Not centralSite Is Nothing Then centralSite.Dispose()
                Return ""
            End If
            ' Err is cleared again so the next check reports only a failure in reading Title. A
            ' failed read logs and returns "" instead of the title.
            Err.Clear()
            centralAdminTitle = centralWeb.Title

            If Err.Number <> 0 Then
                Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetCentralAdminName()", CType(Err.Number, String) & vbTab & Err.Description & vbTab & url)
                centralAdminTitle = ""
            End If
            ' The web is closed and disposed before its parent site, and cleanup runs whether or
            ' not reading the title succeeded.
            If Not centralWeb Is Nothing Then
                centralWeb.Close()
                centralWeb.Dispose()
                centralWeb = Nothing
            End If
            If Not centralSite Is Nothing Then centralSite.Dispose()
        End If
        Return centralAdminTitle
    End Function

    'Uploads the file to the SharePoint library.
    'publishOption specifies whether to overwrite the existing files or not.
    Public Shared Function UploadFiletoLibrary(ByVal srcFile As String, ByVal siteURL As String, ByVal format As String, ByRef publishOption As String, ByRef fileName As String) As Boolean
        Dim sourceStream As FileStream = Nothing
        Dim success As Boolean = False
        Dim oSPWeb As SPWeb = Nothing
        Dim oSPSite As SPSite = Nothing
        Dim sharedDocumentsLibrary As SPFolder = Nothing
        Dim docspath As String = ""
        Dim checkin As Boolean = False
        ' fileName is ByRef, so the caller's variable also receives the extension. For example,
        ' "Report" with format "xlsx" becomes "Report.xlsx", and a second call with the same
        ' variable appends ".xlsx" again.
        fileName = fileName & "." & format
        Try
            ' The source file is opened before any SharePoint connection. If it cannot be read,
            ' success stays False, nothing is uploaded, and the function returns False.
            sourceStream = File.OpenRead(srcFile)
            success = True
        Catch ex As Exception
            success = False
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "UploadFiletoLibrary() - Unable to read content from the file", CType(Err.Number, String) & vbTab & Err.Description & vbTab & srcFile)
        End Try
        If success Then
            Try
                ' If either call throws, oSPWeb stays Nothing, and the Else branch further down
                ' logs the connection failure again.
                oSPSite = New SPSite(siteURL)
                oSPWeb = oSPSite.OpenWeb()
            Catch ex As Exception
                Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "UploadFiletoLibrary() - unable to connect", CType(Err.Number, String) & vbTab & Err.Description & vbTab & siteURL)
            End Try
            If oSPWeb IsNot Nothing Then
                Try
                    ' The folder is looked up with the same siteURL used to open the site. If the
                    ' lookup throws, the folder stays Nothing, and reading Exists below throws
                    ' into the publish Catch.
                    sharedDocumentsLibrary = oSPWeb.GetFolder(siteURL)
                Catch ex As Exception
                    Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "UploadFiletoLibrary() - unable to connect the folder", CType(Err.Number, String) & vbTab & Err.Description & vbTab & siteURL)
                End Try
                Try
                    If sharedDocumentsLibrary.Exists Then
                        If sharedDocumentsLibrary.Url.Length > 0 Then
                            ' The target path is the folder URL plus the file name. For example,
                            ' folder Url "Shared Documents" and "Report.xlsx" give "Shared
                            ' Documents/Report.xlsx".
                            docspath = sharedDocumentsLibrary.Url & "/" & fileName
                            ' A file that does not yet exist is added whatever publishOption says.
                            If oSPWeb.GetFile(docspath).Exists = False Then
                                oSPWeb.Files.Add(docspath, sourceStream, True)
                                checkin = True
                            Else
                                ' publishOption is matched exactly, including case. Any other
                                ' value leaves the existing file untouched, logs nothing, and the
                                ' function returns False.
                                Select Case publishOption
                                    Case "Overwrite"
                                        If oSPWeb.GetFile(docspath).Exists Then
                                            ' The existing file is deleted by name from the folder
                                            ' before the new content is added at the same path.
                                            oSPWeb.GetFolder(sharedDocumentsLibrary.Url).Files.Delete(fileName)
                                            oSPWeb.Files.Add(docspath, sourceStream, True)
                                            checkin = True
                                        End If

                                    Case "Create a new version"
                                        If oSPWeb.GetFile(docspath).Exists Then
                                            ' A new version is written only when nobody has the
                                            ' file checked out. Otherwise the message is logged
                                            ' and checkin stays False.
                                            If oSPWeb.GetFile(docspath).CheckOutType = Microsoft.SharePoint.SPFile.SPCheckOutType.None Then
                                                oSPWeb.Files.Add(docspath, sourceStream, True)
                                                checkin = True
                                            Else
                                                Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "File '" & fileName & "' already exists in '" & siteURL & "' and is checked out. Please check-in the file and re-publish the report.")
                                            End If
                                        End If

                                    Case "Do not overwrite"
                                        If oSPWeb.GetFile(docspath).Exists = False Then
                                            oSPWeb.Files.Add(docspath, sourceStream, True)
                                            checkin = True
                                        Else
                                            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "File '" & fileName & "' already exists in '" & siteURL & "'", _
                                                "UploadFiletoLibrary()")

                                        End If

                                End Select

                            End If
                        End If
                    Else
                        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "UploadFiletoLibrary() - unable to connect the folder", CType(Err.Number, String) & vbTab & Err.Description & vbTab & siteURL)
                    End If
                Catch ex As Exception
                    Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "UploadFiletoLibrary() - unable to publish the report", CType(Err.Number, String) & vbTab & Err.Description & vbTab & siteURL & vbTab & fileName)
                End Try
            Else
                Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "UploadFiletoLibrary() - unable to connect", CType(Err.Number, String) & vbTab & Err.Description & vbTab & siteURL)
            End If
        End If
        ' Cleanup runs on every path: the web is closed and disposed before its site, and the
        ' source stream is closed last.
        If oSPWeb IsNot Nothing Then
            oSPWeb.Close()
            oSPWeb.Dispose()
            oSPWeb = Nothing
        End If
        If oSPSite IsNot Nothing Then
            oSPSite.Dispose()
        End If
        If sharedDocumentsLibrary IsNot Nothing Then
            sharedDocumentsLibrary = Nothing
        End If
        If sourceStream IsNot Nothing Then
            sourceStream.Close()
        End If
        ' The result is True only when a Files.Add call completed without throwing. A read,
        ' connection, folder or publish failure, or a skipped existing file, all return False.
        Return checkin
    End Function

End Class

'Manages all error logging for Admin Report Kit for SharePoint
''' <summary>
''' Common functions for error logging
''' </summary>
Public Class PELMEDORErrorLog
    ''' <summary>
    ''' These fields are Shared, so every caller of Log_Error uses whatever values were set most
    ''' recently, whether by the constructor or by SetLogPath.
    ''' </summary>
    Private Shared logFilePath As String
    Private Shared appFullName As String
    Private Shared isWssProduct As Boolean

    ''' <summary>
    ''' Sets the error log file path, the application name and the product type
    ''' </summary>
    Public Sub New(ByVal errorLogPath As String, ByVal applicationFullName As String, ByVal IsWSS As Boolean)
        ' Constructing any instance overwrites the shared settings for all code in the process.
        logFilePath = errorLogPath
        appFullName = applicationFullName
        isWssProduct = IsWSS
    End Sub

    ''' <summary>
    ''' Sets the error log file path
    ''' </summary>
    Public Shared Sub SetLogPath(ByVal errorLogPath As String)
        ' Only the path changes here. The application name and product flag keep their earlier
        ' values.
        logFilePath = errorLogPath
    End Sub

    ''' <summary>
    ''' Writes the error to log file
    ''' </summary>
    Public Shared Sub WriteToLog(ByVal moduleName As String, ByVal methodName As String, ByVal errorDescription As String, Optional ByVal additionalArguments As String = "")
        Dim errorInformation As String
        ' The entry is built as module.method(arguments), a tab, then the description. For
        ' example, ("Data", "Load", "Timeout", "x") gives "Data.Load(x)", a tab, then "Timeout".
        errorInformation = moduleName & "." & methodName & "(" & additionalArguments & ")" & vbTab & errorDescription
        Log_Error(errorInformation)
    End Sub

    ''' <summary>
    ''' logs the informtion about the error
    ''' </summary>
    Public Shared Sub Log_Error(ByVal logInformation As String)
        Dim logFileHasContent As Boolean
        Dim intFileNo As Short
        Dim logDirectory As String

        Dim ProductString As String

        ProductString = IIf(isWssProduct, "Windows SharePoint Services", "SharePoint Portal Server")

        ' The directory is everything before the last backslash, so "C:\Logs\err.log" gives
        ' "C:\Logs". A path with no backslash makes the length -1, which Mid rejects with an
        ' exception.
        logDirectory = Mid(logFilePath, 1, InStrRev(logFilePath, "\") - 1)

        ' If the directory cannot be created, the entry is dropped without any report to the
        ' caller.
        If Not CheckAndCreateDir(logDirectory) Then
            Exit Sub
        End If
        ' A missing file and a zero-length file are treated the same way: both get the header
        ' block written before the entry.
        logFileHasContent = File.Exists(logFilePath)
        If logFileHasContent = True Then
            If FileLen(logFilePath) = 0 Then
                logFileHasContent = False
            End If
        End If
        If Not logFileHasContent Then
            intFileNo = CType(FreeFile(), Short)

            ' Output mode creates or truncates the file. This branch runs only when the file is
            ' missing or empty, so no earlier entries are lost.
            FileOpen(intFileNo, logFilePath, OpenMode.Output, OpenAccess.Default, OpenShare.Default, -1)

            PrintLine(intFileNo, vbTab & vbTab & vbTab & "Admin Report Kit for SahrePoint")
            PrintLine(intFileNo, Replace(Space(80), " ", "-"))
            Dim os As OperatingSystem = Environment.OSVersion 'Getting the OS Version
            Dim osv As Version = os.Version 'Getting the platform and version information

            'Query system for Operating System information
            Dim query As New SelectQuery("Win32_OperatingSystem")
            ' The WMI query returns operating system objects, and the loop writes a service pack
            ' line and a language line for each one.
            Dim search As New ManagementObjectSearcher(query)
            Dim info As New ManagementObject
            PrintLine(intFileNo, "Operating System Details")
            PrintLine(intFileNo, "OS Version = " & osv.Major.ToString & "." & osv.Minor.ToString & "." & osv.Revision)
            PrintLine(intFileNo, "OS Build No. = " & osv.Build.ToString)
            PrintLine(intFileNo, "Platform = " & os.Platform.ToString())
            For Each info In search.Get()
                PrintLine(intFileNo, "Windows Service Pack = " & info("ServicePackMajorVersion").ToString())
                PrintLine(intFileNo, "Language of the OS = " & info("oslanguage").ToString)
            Next
            PrintLine(intFileNo, Replace(Space(80), " ", "-"))
            ' The vbCrLf is printed followed by PrintLine's own line end, which leaves blank lines
            ' between the header and the first entry.
            PrintLine(intFileNo, vbCrLf)
        Else

            intFileNo = CType(FreeFile(), Short)
            ' A file that already has content is opened for append, so the header is written only
            ' once per file.
            FileOpen(intFileNo, logFilePath, OpenMode.Append)

        End If


        ' An empty logInformation still opens the file, and writes the header if the file is new,
        ' but adds no entry line.
        If Len(logInformation) > 0 Then
            ' Each entry starts with the current date and time formatted by the current culture,
            ' followed by a tab.
            PrintLine(intFileNo, Now & vbTab & logInformation)
        End If
        FileClose(intFileNo)


    End Sub

    ''' <summary>
    ''' Checks for the log directory and creates it if it is missing
    ''' </summary>
    ''' <returns>Boolean:True/False</returns>
    Public Shared Function CheckAndCreateDir(ByVal logfileDirectory As String) As Boolean
        Try
            ' Any exception from checking or creating the directory is swallowed, and the function
            ' returns False so Log_Error skips writing.
            If Directory.Exists(logfileDirectory) = False Then
                Directory.CreateDirectory(logfileDirectory)
            End If
            Return True
        Catch
        End Try
        Return False
    End Function

End Class
