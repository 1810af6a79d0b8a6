' Provides shared helpers for an application that queries directory services, exports scheduled
' reports and packs output files into zip archives. The directory helpers create DirectoryEntry
' and DirectorySearcher objects, resolve a domain's default naming context through rootDSE and map
' recipient type names to LDAP filters. The report helpers turn mail headers into report
' parameters and take a ScheduleExporter through construction, export and an end step. Zipping
' splits a semicolon-separated item list, walks folders recursively and writes each file as a
' package part. Most methods catch their own exceptions, log them through WriteToLogFile and
' report failure as False or an empty string rather than throwing, so the public g-prefixed fields
' must be assigned before first use.
Option Explicit On
Option Strict Off

Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.DirectoryServices
Imports System.Windows.Forms
Imports System.Text.RegularExpressions
Imports System.Security.AccessControl
Imports System.IO.Packaging
Imports Pelvera.ReportServices

#Region "Common"
Namespace Common
''' <summary>
''' Module members can be called without qualification by code that imports Common. The public
''' g-prefixed fields act as process-wide settings: gErrorLogFileName is the log path for the
''' directory, filter and e-mail helpers, and gProductShortName is the caption of the message box
''' shown when logging itself fails.
''' </summary>
Module DirectoryServicesHelpers
    ''' <summary>
    ''' Product long name
    ''' </summary>
    ''' <remarks>Assigned respective values in the begining of the project</remarks>
    Public gProductLongName As String

    ''' <summary>
    ''' Product short name
    ''' </summary>
    ''' <remarks>Assigned respective values in the begining of the project</remarks>
    Public gProductShortName As String

    ''' <summary>
    ''' Error log File Name with path
    ''' </summary>
    ''' <remarks>Assigned respective values in the begining of the project</remarks>
    Public gErrorLogFileName As String
    ''' <summary>
    ''' Becomes the first half of the "module-function" prefix on every log line written from this
    ''' module.
    ''' </summary>
    Private Const mModuleName As String = "Pelvera.DirectoryServices.Common"
    Public Const NT_FORMAT As Int16 = 0
    Public Const AD_FORMAT As Int16 = 1
    ''' <summary>
    ''' Overwritten by ZipFilesAndFolders for each existing item with that item's folder, or with a
    ''' file item's parent folder.
    ''' </summary>
    Private ZipFolderName As String


    ''' <summary>
    ''' Function used to open a directory searcher object
    ''' </summary>
    ''' <param name="objDirectoryEntry">Specifies the directory entry object to be used to search</param>
    ''' <param name="SearchScopeMode">Specifies the search scope. Can be base/one/sub</param>
    ''' <param name="PropertiesToLoad">Specifies the set of properties that needs to be returned</param>
    ''' <param name="FilterString">Specifies the search criteria</param>
    ''' <param name="objDirectorySearcher">Returns the newly created directory searcher</param>
    ''' <returns>Returns success or failure</returns>
    ''' <remarks></remarks>
    Function OpenDirectorySearcher(ByVal objDirectoryEntry As DirectoryEntry, ByVal SearchScopeMode As System.DirectoryServices.SearchScope, ByVal PropertiesToLoad As String(), ByVal FilterString As String, _
                                   ByRef objDirectorySearcher As DirectorySearcher) As Boolean
        Try
            ' The entry passed in becomes the search root, so the scope below is measured from
            ' that object.
            objDirectorySearcher = New DirectorySearcher(objDirectoryEntry)
            With objDirectorySearcher
                .SearchScope = SearchScopeMode
                ' AddRange throws when PropertiesToLoad is Nothing; the catch then logs the error
                ' and returns False.
                .PropertiesToLoad.AddRange(PropertiesToLoad)
                ' A non-zero page size turns on paged searching, so a search can return more
                ' results than the server's per-query size limit allows.
                .PageSize = 1000
                ' The filter is usually a string such as one built by GetLDAPFilterString; a
                ' malformed filter is normally rejected only when the search runs, not here.
                .Filter = FilterString
            End With
            Return True
        Catch ex As Exception
            ' Callers must check the return value, because objDirectorySearcher has already been
            ' assigned when a later setting throws.
            WriteToLogFile(mModuleName, "OpenDirectorySearcher", ex.Message, gErrorLogFileName)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Function used to Open DirectoryEntry
    ''' </summary>
    ''' <param name="ADsPath"></param>
    ''' <param name="strUserName"></param>
    ''' <param name="strPassword"></param>
    ''' <param name="AuthenticationMode"></param>
    ''' <param name="objDirectoryEntry"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function OpenDirectoryEntryObject(ByVal ADsPath As String, ByVal strUserName As String, ByVal strPassword As String, ByVal AuthenticationMode As AuthenticationTypes, _
                                             ByRef objDirectoryEntry As DirectoryEntry) As Boolean
        Dim strMsg As String
        Try
            ' An empty or Nothing path skips every branch, so the function returns the Boolean
            ' default False without logging and leaves objDirectoryEntry unchanged.
            If Not String.IsNullOrEmpty(ADsPath) Then
                ' In VB, Nothing compares equal to "", so a missing user name binds with the
                ' current security context, and the password and AuthenticationMode are ignored.
                If strUserName = "" Then
                    objDirectoryEntry = New DirectoryEntry(ADsPath)
                Else
                    objDirectoryEntry = New DirectoryEntry(ADsPath, strUserName, strPassword, AuthenticationMode)
                End If
                ' Creating a DirectoryEntry does not contact the server, so True only means the
                ' object was created; bind errors surface on first property access, as in
                ' GetDefalutNamingContextEX.
                Return True
            End If
        Catch ex As Exception
            ' The log text names the path and the user but not the password.
            strMsg = "OpenDirectoryEntryObject " & _
            " Binding to the object path '" & ADsPath & "' using credential '" & strUserName & "'"

            WriteToLogFile(mModuleName, strMsg, Err.Description, gErrorLogFileName)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Function used to write the contents in Log file
    ''' </summary>
    ''' <param name="strModuleName">Current Module Name</param>
    ''' <param name="strFunctionName">Function Name</param>
    ''' <param name="strErrorMessage">Error Messages</param>
    ''' <param name="ErrLogFileName">Name and path of log file</param>
    ''' <param name="ErrorNumber">Error number</param>
    ''' <remarks></remarks>
    Sub WriteToLogFile(ByVal strModuleName As String, ByVal strFunctionName As String, _
                        ByVal strErrorMessage As String, ByVal ErrLogFileName As String, Optional ByVal ErrorNumber As Long = 0)
        Try
            Dim objErrorLog As StreamWriter


            ' AppendText creates the file when it is missing and otherwise appends to it; an empty
            ' or invalid path throws and ends up in the message box below.
            objErrorLog = File.AppendText(ErrLogFileName)

            ' With the default ErrorNumber of 0, a line looks like "<timestamp>
            ' Pelvera.DirectoryServices.Common-OpenDirectorySearcher<TAB>message". Passing 5
            ' inserts "5<TAB>" before the message.
            If ErrorNumber = 0 Then
                objErrorLog.WriteLine(Now.ToString() + Space(3) + _
                                      strModuleName + "-" + strFunctionName + vbTab + _
                                      strErrorMessage)
            Else
                objErrorLog.WriteLine(Now.ToString() + Space(3) + _
                                      strModuleName + "-" + strFunctionName + vbTab + _
                                      CStr(ErrorNumber) + vbTab + strErrorMessage)
            End If

            objErrorLog.Flush()
            ' Closing releases the file handle so that the next call can append to the same log
            ' again.
            objErrorLog.Close()
        Catch ex As Exception
            ' Failures in logging are reported through a modal message box, which needs an
            ' interactive desktop and blocks the calling thread until it is dismissed.
            MessageBox.Show("Error occurred while writing to log file: " + vbCrLf + ex.Message, gProductShortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
        End Try

    End Sub
    ''' <summary>
    ''' Function used to get default naming context using domain controller
    ''' </summary>
    ''' <param name="ServerName"></param>
    ''' <param name="strUserName"></param>
    ''' <param name="strPassword"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetDefalutNamingContextEX(ByVal ServerName As String, ByVal strUserName As String, ByVal strPassword As String) As String
        Dim namingContext As String = String.Empty
        Dim strAdsPath As String = String.Empty
        Dim rootDSE As DirectoryEntry = Nothing
        ' The empty default stays in place only until the Finally block assigns the final path.
        GetDefalutNamingContextEX = String.Empty


        Try
            ' With no server name the path is serverless, so the directory client chooses a domain
            ' controller of the current domain.
            If String.IsNullOrEmpty(ServerName) Then
                strAdsPath = "LDAP://rootDSE"
            Else
                strAdsPath = "LDAP://" & ServerName & "/" & "rootDSE"
            End If


            If OpenDirectoryEntryObject(strAdsPath, strUserName, strPassword, AuthenticationTypes.Secure, rootDSE) Then
                namingContext = rootDSE.Properties("defaultNamingContext").Item(0).ToString()
                ' If the context is empty, strAdsPath still holds the rootDSE path and that path
                ' is returned.
                If Not String.IsNullOrEmpty(namingContext) Then
                    If String.IsNullOrEmpty(ServerName) Then
                        strAdsPath = "LDAP://" & namingContext
                    Else
                        strAdsPath = "LDAP://" & ServerName & "/" & namingContext
                    End If
                    ' Setting the variable to Nothing after closing it stops the Finally block
                    ' from closing the same entry a second time.
                    rootDSE.Close()
                    rootDSE = Nothing
                End If

            End If

        Catch ex As Exception
            WriteToLogFile(mModuleName, "GetDefalutNamingContextEX", ex.Message, gErrorLogFileName)
            ' An empty result tells callers that resolution failed.
            strAdsPath = String.Empty

        Finally
            If rootDSE IsNot Nothing Then rootDSE.Close()
            ' The result is assigned in Finally, so it is whatever strAdsPath holds at the end.
            ' When OpenDirectoryEntryObject returns False, that is still the rootDSE path.
            GetDefalutNamingContextEX = strAdsPath
        End Try

    End Function
    ''' <summary>
    ''' Function to get default naming context
    ''' </summary>
    ''' <param name="ServerName">Name of the domain controller</param>
    ''' <returns>Returns string default naming context that corresponds to the provided domain name</returns>
    ''' <remarks></remarks>
    Public Function GetDefalutNamingContext(ByVal ServerName As String) As String
        ' On Error Resume Next keeps any unexpected error from reaching the caller; the empty
        ' string assigned next is then the result.
        On Error Resume Next
        GetDefalutNamingContext = String.Empty
        Return GetDefalutNamingContextEX(ServerName, String.Empty, String.Empty)
    End Function


    ''' <summary>
    ''' Function to get default naming context
    ''' </summary>
    ''' <param name="ServerName">Name of the domain controller</param>
    ''' <returns>Returns string default naming context that corresponds to the provided domain name</returns>
    ''' <remarks></remarks>
    Public Function GetDefalutNamingContext(ByVal ServerName As String, _
    ByVal UserName As String, _
    ByVal Password As String) As String
        ' Same as the one-argument overload but with explicit credentials; an empty UserName still
        ' falls back to the current security context inside OpenDirectoryEntryObject.
        On Error Resume Next
        GetDefalutNamingContext = String.Empty
        Return GetDefalutNamingContextEX(ServerName, UserName, Password)

    End Function
    ''' <summary>
    ''' Identifies the filter string
    ''' </summary>
    ''' <param name="RecipientObjectClassName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetLDAPFilterString(ByVal RecipientObjectClassName As String) As String
        Dim strLDAPFilterString As String
        strLDAPFilterString = String.Empty
        Try
            ' The comparisons ignore case, so "MAILBOX-ENABLED USER" selects this branch. Nothing
            ' or any unlisted name matches none of them and falls through to the combined filter.
            If String.Compare(RecipientObjectClassName, "Mailbox-Enabled User", True) = 0 Then
                ' Mailbox-enabled users are people of class user that have either homeMDB or
                ' msExchHomeServerName set.
                strLDAPFilterString = "(&(objectCategory=person)(objectClass=user)(|(homeMDB=*)(msExchHomeServerName=*)))"
            ElseIf String.Compare(RecipientObjectClassName, "Mail-Enabled User", True) = 0 Then
                ' Mail-enabled users need a mailnickname but must have neither mailbox attribute,
                ' which keeps them separate from the branch above.
                strLDAPFilterString = "(&(mailnickname=*)(|(&(objectCategory=person)(objectClass=user)(!(homeMDB=*))(!(msExchHomeServerName=*)))))"
            ElseIf String.Compare(RecipientObjectClassName, "Mail-Enabled Group", True) = 0 Then
                ' Groups qualify by mailnickname alone, provided no mailbox attribute is present.
                strLDAPFilterString = "(&(mailnickname=*)(|(&(objectCategory=group)(!(homeMDB=*))(!(msExchHomeServerName=*)))))"
            ElseIf String.Compare(RecipientObjectClassName, "Contact", True) = 0 Then
                ' Unlike the combined filter below, this contact filter does not require
                ' mailnickname.
                strLDAPFilterString = "(&(objectCategory=person)(objectClass=contact))"
            ElseIf String.Compare(RecipientObjectClassName, "Public Folder", True) = 0 Then
                strLDAPFilterString = "(&(objectCategory=publicFolder)(objectClass=publicFolder)(|(homeMDB=*)(msExchHomeServerName=*)))"
            Else
                ' Any other name, including empty, gives the union of all five categories, each
                ' required to have a mailnickname. A contact without one is found by "Contact" but
                ' not by this filter.
                strLDAPFilterString = "(&(&(" + _
                                   "& " + _
                                        "(mailnickname=*) " + _
                                        "(|" + _
                                            "(&(objectCategory=person)(objectClass=user)(!(homeMDB=*))(!(msExchHomeServerName=*)))" + _
                                            "(&(objectCategory=person)(objectClass=user)(|(homeMDB=*)(msExchHomeServerName=*)))" + _
                                            "(&(objectCategory=person)(objectClass=contact))" + _
                                            "(objectCategory=group)" + _
                                            "(objectCategory=publicFolder)" + _
                                        ")" + _
                                    ")" + _
                                "))"
            End If
            GetLDAPFilterString = strLDAPFilterString
        Catch ex As Exception
            WriteToLogFile(mModuleName, "GetLDAPFilterString", ex.Message, gErrorLogFileName)
            GetLDAPFilterString = String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Function Used to Validate EMail Id using Regular Expression String.
    ''' </summary>
    ''' <param name="strMailAddress">The Mail address to be Checked</param>
    ''' <returns>string result</returns>
    ''' <remarks></remarks>
    Friend Function IsValidMailAddress(ByVal strMailAddress As String) As Boolean
        Dim strPattern As String = String.Empty
        Dim blnIsValid As Boolean = False
        Dim strSplitWordList(-1) As String

        Try
            strPattern = "^(?(" + Chr(34) + ")(" + Chr(34) + ".+?" + Chr(34) + "@)|(([0-9a-zA-Z]((\.(?!\.))|[-!#\$%&'\*\+/=\?\^`\{\}\|~\w])*)(?<=[0-9a-zA-Z])@))" + _
                         "(?(\[)(\[(\d{1,3}\.){3}\d{1,3}\])|(([0-9a-zA-Z][-\w]" + "*[0-9a-zA-Z]\.)+[a-zA-Z]{2,6}))$"


            ' A Nothing address makes IsMatch throw ArgumentNullException, which the catch logs
            ' and turns into False.
            blnIsValid = System.Text.RegularExpressions.Regex.IsMatch(strMailAddress, strPattern)
        Catch Ex As Exception
            WriteToLogFile(mModuleName, "IsValidMailAddress", Ex.Message, gErrorLogFileName)
            blnIsValid = False
        Finally
            ' Assigning the result in Finally makes sure the function returns blnIsValid on both
            ' the success and the exception path.
            IsValidMailAddress = blnIsValid
        End Try
    End Function
    ''' <summary>
    '''  Export Report in Export Format
    ''' </summary>
    ''' <param name="strTimeStampFolderPath">Export path with Date stamp</param>
    ''' <param name="strExportFormat">Export Format either as Excel/Html/RTF/PDF</param>
    ''' <param name="strExportPath">Path where exported reports have to be saved </param>
    ''' <param name="strReportName">Report Name</param>
    ''' <param name="IsEval">Is Eval Version Set as True</param>
    ''' <param name="EvalCount">Eval period Count</param>
    ''' <param name="ReportHeaders">Report Header as list</param>
    ''' <param name="strExportQuery">Query used to export report</param>
    ''' <returns>Return True or False</returns>
    ''' <remarks></remarks>
    Public Function ShowReportViewerInNonInteractiveMode(ByVal strTimeStampFolderPath As String, ByVal strExportFormat As String, _
                                                         ByVal strProductLongName As String, ByVal strProductShortVersion As String, _
                                                         ByVal strProductShortName As String, ByVal strErrorLogFileName As String, _
                                                         ByVal strExportPath As String, ByVal strReportName As String, _
                                                         ByVal IsEval As Boolean, ByVal EvalCount As Integer, ByVal ReportHeaders As List(Of MailHeader), _
                                                         ByVal strExportQuery As String, ByVal AuthenticationMode As Pelvera.ReportServices.mGlob.AuthenticationMode, _
                                                         ByVal strDataBaseName As String, ByVal sqlServerName As String, ByVal sqluserName As String, ByVal sqluserPassword As String, Optional ByVal errorMessage As String = "") As Boolean
        Dim objDataset As New DataSet
        Dim strMsg As String = String.Empty
        Dim blnExported As Boolean = False
        Dim objReportExporter As ScheduleExporter = Nothing
        Dim objCustomformat As Object = Nothing
        Dim ReportParameters As New Dictionary(Of String, String)()
        Try


            If ReportHeaders IsNot Nothing Then
                For Each header As Pelvera.DirectoryServices.MailHeader In ReportHeaders
                    ' A repeated Header_Name makes Dictionary.Add throw; the outer catch then logs
                    ' it and returns False before any folder is created or any export is tried.
                    ReportParameters.Add(header.Header_Name, header.Header_Value)
                Next
            End If


            Try
                ' CreateDirectory also creates missing parent folders. If it throws, the exporter
                ' is not constructed and the error is logged under the "-objReportExporter"
                ' suffix.
                If System.IO.Directory.Exists(strTimeStampFolderPath) = False Then
                    System.IO.Directory.CreateDirectory(strTimeStampFolderPath)
                End If

                ' The timestamp is passed as DateTime.Now.ToString(), so its format follows the
                ' current culture.
                objReportExporter = New ScheduleExporter(strProductLongName, strProductShortName, strProductShortVersion, strTimeStampFolderPath, strErrorLogFileName, IsEval, strReportName, DateTime.Now.ToString(), strExportFormat, objCustomformat, ReportParameters, EvalCount)
            Catch ex As Exception
                WriteToLogFile(mModuleName, "ShowReportViewerInNonInteractiveMode-objReportExporter", ex.Message, strErrorLogFileName)
                'continue execution
            End Try

            Try
                ' blnExported becomes True only when this call returns without throwing; export
                ' errors are logged and execution continues.
                objReportExporter.ScheduleReportExportSQL(objCustomformat, strExportQuery, strDataBaseName, sqlServerName, AuthenticationMode, sqluserName, sqluserPassword, errorMessage)
                blnExported = True
            Catch ex As Exception
                WriteToLogFile(mModuleName, "ShowReportViewerInNonInteractiveMode", ex.Message, strErrorLogFileName)
                'continue execution
            End Try
            ' The end step runs after both successful and failed exports.
            objReportExporter.EndCustomExportprocess(objCustomformat)
            ' The result reflects only the export call; errors in the setup step above are logged
            ' but do not by themselves set False.
            ShowReportViewerInNonInteractiveMode = blnExported
            Cursor.Current = Cursors.WaitCursor
        Catch ex As Exception
            WriteToLogFile(mModuleName, "ShowReportViewerInNonInteractiveMode", ex.Message, strErrorLogFileName)
            Return False
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Runs the same steps as ShowReportViewerInNonInteractiveMode, but the exporter reads its data
    ''' from the given MDB file instead of a SQL Server database. Its failures are logged under the
    ''' SQL variant's function names.
    ''' </summary>
    Public Function ShowReportViewerInNonInteractiveModeUsingMDB(ByVal strTimeStampFolderPath As String, ByVal strExportFormat As String, _
                                                         ByVal strProductLongName As String, ByVal strProductShortVersion As String, _
                                                         ByVal strProductShortName As String, ByVal strErrorLogFileName As String, _
                                                         ByVal strExportPath As String, ByVal strReportName As String, _
                                                         ByVal IsEval As Boolean, ByVal EvalCount As Integer, _
                                                         ByVal ReportHeaders As List(Of MailHeader), _
                                                         ByVal strExportQuery As String, ByVal strMDBFileName As String) As Boolean
        Dim blnExported As Boolean = False
        Dim objDataset As New DataSet
        Dim objReportExporter As ScheduleExporter = Nothing
        Dim objCustomformat As Object = Nothing
        Dim ReportParameters As New Dictionary(Of String, String)()
        Try


            If ReportHeaders IsNot Nothing Then
                For Each header As Pelvera.DirectoryServices.MailHeader In ReportHeaders
                    ReportParameters.Add(header.Header_Name, header.Header_Value)
                Next
            End If


            Try
                If System.IO.Directory.Exists(strTimeStampFolderPath) = False Then
                    System.IO.Directory.CreateDirectory(strTimeStampFolderPath)
                End If

                objReportExporter = New ScheduleExporter(strProductLongName, strProductShortName, strProductShortVersion, strTimeStampFolderPath, strErrorLogFileName, IsEval, strReportName, DateTime.Now.ToString(), strExportFormat, objCustomformat, ReportParameters, EvalCount)
            Catch ex As Exception
                WriteToLogFile(mModuleName, "ShowReportViewerInNonInteractiveMode-objReportExporter", ex.Message, strErrorLogFileName)
                'continue execution
            End Try

            Try
                ' blnExported is set only if the MDB export returns without throwing.
                objReportExporter.ScheduleReportExportMDB(objCustomformat, strMDBFileName, strExportQuery)
                blnExported = True
            Catch ex As Exception
                WriteToLogFile(mModuleName, "ShowReportViewerInNonInteractiveMode", ex.Message, strErrorLogFileName)
                'continue execution
            End Try
            ' As in the SQL variant, the end step runs whatever the export outcome.
            objReportExporter.EndCustomExportprocess(objCustomformat)
            ShowReportViewerInNonInteractiveModeUsingMDB = blnExported
            Cursor.Current = Cursors.WaitCursor
        Catch ex As Exception
            WriteToLogFile(mModuleName, "ShowReportViewerInNonInteractiveMode", ex.Message, strErrorLogFileName)
            Return False
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Takes the directory, gets all files, all sub directory and invokes itself.
    ''' </summary>
    ''' <param name="strDirectoryPath">Directory path</param>
    ''' <param name="zipPackage">Object of the zip file</param>
    ''' <param name="strErrorLogFilePath">Error log file path</param>
    ''' <remarks></remarks>
    Private Sub AddFilesAndFolder(ByVal strDirectoryPath As String, ByVal zipPackage As System.IO.Packaging.Package, ByVal strErrorLogFilePath As String)
        Dim strFilename As String = ""
        Dim strFile As String
        Dim strDirectory As String
        Try
            ' The path may be a folder or a single file, because ZipFilesAndFolders passes file
            ' items here as well.
            If System.IO.Directory.Exists(strDirectoryPath) Then
                If System.IO.Directory.GetFiles(strDirectoryPath).Length > 0 Then
                    For Each strFile In System.IO.Directory.GetFiles(strDirectoryPath)
                        ' Only the bare file name becomes the part name, so the folder tree is
                        ' flattened. "C:\out\a\r.pdf" and "C:\out\b\r.pdf" both map to "/r.pdf",
                        ' and the file added later replaces the earlier one.
                        strFilename = System.IO.Path.GetFileName(strFile)
                        AddFileToZip(strFilename, strFile, zipPackage, strErrorLogFilePath)

                    Next
                End If

                If System.IO.Directory.GetDirectories(strDirectoryPath).Length > 0 Then
                    For Each strDirectory In System.IO.Directory.GetDirectories(strDirectoryPath)
                        ' Recursion goes as deep as the folder nesting, and every file in every
                        ' subfolder goes into the same package.
                        AddFilesAndFolder(strDirectory, zipPackage, strErrorLogFilePath)
                    Next
                End If
            Else
                ' A path that is neither an existing folder nor an existing file adds nothing and
                ' logs nothing.
                If System.IO.File.Exists(strDirectoryPath) Then
                    strFilename = System.IO.Path.GetFileName(strDirectoryPath)
                    AddFileToZip(strFilename, strDirectoryPath, zipPackage, strErrorLogFilePath)
                End If
            End If

        Catch ex As Exception
            ' An error while listing one folder stops only that folder's traversal; the caller
            ' carries on with its remaining items.
            WriteToLogFile(mModuleName, "AddFilesAndFolder", ex.Message, strErrorLogFilePath)
        End Try
    End Sub
    ''' <summary>
    ''' Takes the file name and the object of zip stream, write to the zip stream
    ''' </summary>
    ''' <param name="filename">File Name</param>
    ''' <param name="pathName">File Path</param>
    ''' <param name="zipPackage">Object of the zip file</param>
    ''' <param name="strErrorLogFilePath">Error log file path</param>
    ''' <remarks></remarks>
    Private Sub AddFileToZip(ByVal filename As String, ByVal pathName As String, ByVal zipPackage As System.IO.Packaging.Package, ByVal strErrorLogFilePath As String)

        Dim contentType As String
        Dim partName As String
        Dim strSourcefile As String = ""
        Dim strfilePath As String = ""
        Try
            ' Spaces are changed to underscores before the URI is built, so "Weekly Report.pdf" is
            ' stored as part "/Weekly_Report.pdf".
            If filename.Contains(" ") Then
                partName = filename.Replace(" ", "_")
            Else
                partName = filename
            End If

            ' CreatePartUri turns the relative name into an absolute part URI with a leading
            ' slash. A name it rejects throws, and the file is logged and skipped.
            Dim partUri As Uri = System.IO.Packaging.PackUriHelper.CreatePartUri(New Uri(partName, UriKind.Relative))

            ' CreatePart throws for an existing URI, so the old part is removed first; the last
            ' file with a given name wins.
            If zipPackage.PartExists(partUri) Then
                zipPackage.DeletePart(partUri)
            End If

            ' This initial value is always replaced by one of the branches below.
            contentType = "application/zip"
            ' The extension is lowercased so ".PDF" and ".pdf" map alike. Extensions not listed,
            ' such as ".jpg" or ".xls", are stored as application/octet-stream.
            Dim extension As String = System.IO.Path.GetExtension(pathName).ToLower()
            If extension = ".xml" Then
                contentType = "text/xml"
            ElseIf extension = ".txt" Then
                contentType = "text/plain"
            ElseIf extension = ".rtf" Then
                contentType = "application/rtf"
            ElseIf extension = ".gif" Then
                contentType = "image/gif"
            ElseIf extension = ".jpeg" Then
                contentType = "image/jpeg"
            ElseIf extension = ".tiff" Then
                contentType = "image/tiff"
            ElseIf extension = ".pdf" Then
                contentType = "application/pdf"
            ElseIf extension = ".doc" Then
                contentType = "application/msword"
            ElseIf extension = ".docx" Then
                contentType = "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
            ElseIf extension = ".ppt" Then
                contentType = "application/vnd.ms-powerpoint"
            ElseIf extension = ".xlsx" Then
                contentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
            Else
                contentType = "application/octet-stream"
            End If

            ' CompressionOption.Normal compresses the part's data inside the archive.
            Dim part As System.IO.Packaging.PackagePart = zipPackage.CreatePart(partUri, contentType, CompressionOption.Normal)

            ' The whole source file is read into memory at once, so the largest file that can be
            ' added is limited by available memory.
            Dim rawByte() As Byte =
                                   IO.File.ReadAllBytes(pathName)

            part.GetStream().Write(rawByte, 0, rawByte.Length)
        Catch ex As Exception
            WriteToLogFile(mModuleName, "AddFileToZip", ex.Message, strErrorLogFilePath)
        End Try
    End Sub
    ''' <summary>
    ''' Function which zip up all the files and folders
    ''' </summary>
    ''' <param name="itemToZip">Files or folders to be zipped</param>
    ''' <param name="zipFilePath">Zip file path</param>
    ''' <param name="strErrorLogFileName">Name and path of log file</param>
    ''' <returns>True or false</returns>
    ''' <remarks></remarks>
    Public Function ZipFilesAndFolders(ByVal itemToZip As String, ByVal zipFilePath As String, ByVal strErrorLogFileName As String) As Boolean
        ' itemToZip lists paths joined by semicolons, for example
        ' "C:\out\reports;C:\out\summary.pdf".
        Dim separator As Char = ";"
        Try
            Dim file As FileInfo
            ZipFilesAndFolders = False
            ' An existing archive is deleted so that OpenOrCreate starts a new package instead of
            ' adding parts to an old one. If the delete fails, the error is logged and the old
            ' archive is opened and added to.
            If Not (String.IsNullOrEmpty(zipFilePath)) Then
                Try
                    If System.IO.File.Exists(zipFilePath) Then
                        System.IO.File.Delete(zipFilePath)
                    End If
                Catch ex As Exception
                    WriteToLogFile(mModuleName, "ZipFilesAndFolders", ex.Message, strErrorLogFileName)
                End Try

            End If
            ' An empty or Nothing zipFilePath makes Package.Open throw, which the outer catch
            ' turns into False.
            Dim zipPackage As Package = Package.Open(zipFilePath, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.ReadWrite)
            ' Segments that are neither an existing folder nor an existing file, including the
            ' empty segment left by a trailing semicolon, are skipped without logging.
            For Each strFile As String In itemToZip.Split(separator)
                If System.IO.Directory.Exists(strFile) Then
                    ZipFolderName = strFile
                    AddFilesAndFolder(strFile, zipPackage, strErrorLogFileName)
                ElseIf System.IO.File.Exists(strFile) Then
                    file = New FileInfo(strFile)
                    ZipFolderName = file.Directory.FullName
                    ' The file path goes through AddFilesAndFolder, which takes its single-file
                    ' branch and adds the file under its bare name.
                    AddFilesAndFolder(strFile, zipPackage, strErrorLogFileName)
                End If
            Next
            ' True is set before Flush and Close, and the catch resets it to False if either
            ' throws. Files that failed inside the helpers were only logged and do not change the
            ' result.
            ZipFilesAndFolders = True
            zipPackage.Flush()
            ' Closing the package writes its pending parts and content-type data to disk and
            ' releases the archive file.
            zipPackage.Close()
        Catch ex As Exception
            ZipFilesAndFolders = False
            WriteToLogFile(mModuleName, "ZipFilesAndFolders", ex.Message, strErrorLogFileName)
        End Try
    End Function
End Module
End Namespace
#End Region
