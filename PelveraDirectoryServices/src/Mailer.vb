' Sends a report to one or more recipients by SMTP, either after showing a settings dialog or
' unattended on a schedule. The constructors capture product details, the report name, the export
' path and optionally an SMTP server and sender. The scheduled paths check those settings, export
' the report into a timestamped subfolder of the export path, find the exported file, optionally
' zip it, attach it and send. They then delete the subfolder. The dialog paths and successful
' sends update the shared server and sender fields, and every failure is written to the error log
' file passed in at construction.
Imports System.IO
Imports System.Net.Mail
Imports Pelvera.ReportServices



''' <summary>
''' This class is used to send the report as an email to the specified users.
''' </summary>
Public Class Mailer
    ''' <summary>
    ''' Class name used in log entries.
    ''' </summary>
    Const CLASSNAME As String = " Pelvera.DirectoryServices.Mailer"

    ''' <summary>
    ''' Indicates eval version or not
    ''' </summary>
    Private m_IsEvalVersion As Boolean
    ''' <summary>
    ''' No of record to show in eval version
    ''' </summary>
    Private m_EvalRecordCount As Integer
    ''' <summary>
    ''' Error log file name
    ''' </summary>
    Private m_ErrorLogFileName As String
    ''' <summary>
    ''' Report export path.
    ''' </summary>
    Private m_ExportPath As String
    ''' <summary>
    ''' Report name.
    ''' </summary>
    Private m_ReportName As String
    ''' <summary>
    ''' Product long name
    ''' </summary>
    Private m_ProductLongName As String
    ''' <summary>
    ''' Product short name
    ''' </summary>
    Private m_ProductShortName As String
    ''' <summary>
    ''' Product short Version
    ''' </summary>
    Private m_ProductShortVersion As String
    ''' <summary>
    ''' SMTP server name.
    ''' </summary>
    Private m_SMTPServerName As String
    ''' <summary>
    ''' From address.
    ''' </summary>
    Private m_FromAddress As String
    ''' <summary>
    ''' List of report headers.
    ''' </summary>
    Private m_ReportHeaders As List(Of MailHeader)
    ''' <summary>
    ''' Indicates whether the report is exported and attached to the mail.
    ''' </summary>
    Private m_AttachReport As Boolean = True

    ''' <summary>
    ''' Constructor of the class.
    ''' </summary>
    Public Sub New(ByVal ProductLongName As String, ByVal ProductShortName As String, ByVal ProductShortVersion As String, ByVal ReportName As String, ByVal ExportPath As String, ByVal ErrorLogFileName As String, ByVal ISeValVersion As Boolean, ByVal evalRecordCount As Integer)
        ' Sets neither the SMTP server nor the sender, so they must be supplied through the
        ' properties or a dialog before an unattended send, or it fails its first validation
        ' check.
        m_ProductLongName = ProductLongName
        m_ProductShortName = ProductShortName
        m_ProductShortVersion = ProductShortVersion
        m_ReportName = ReportName
        m_ExportPath = ExportPath
        m_ErrorLogFileName = ErrorLogFileName
        m_IsEvalVersion = ISeValVersion
        m_EvalRecordCount = evalRecordCount
    End Sub
    
    ''' <summary>
    ''' Constructor of the class.
    ''' </summary>
    Public Sub New(ByVal ProductLongName As String, ByVal ProductShortName As String, ByVal ProductShortVersion As String, ByVal ReportName As String, ByVal ExportPath As String, ByVal ErrorLogFileName As String, ByVal ISeValVersion As Boolean, ByVal evalRecordCount As Integer, ByRef SMTPServerName As String)
        ' SMTPServerName is ByRef but is only read. The sender address still has to be supplied
        ' separately before an unattended send.
        m_ProductLongName = ProductLongName
        m_ProductShortName = ProductShortName
        m_ProductShortVersion = ProductShortVersion
        m_ReportName = ReportName
        m_ExportPath = ExportPath
        m_ErrorLogFileName = ErrorLogFileName
        m_IsEvalVersion = ISeValVersion
        m_EvalRecordCount = evalRecordCount
        m_SMTPServerName = SMTPServerName
    End Sub
    
    ''' <summary>
    ''' Constructor of the class.
    ''' </summary>
    Public Sub New(ByVal ProductLongName As String, ByVal ProductShortName As String, ByVal ProductShortVersion As String, ByVal SMTPServerName As String, ByVal FromAddress As String, ByVal ErrorLogFileName As String)
        ' Takes no report name or export path and turns attachment off, so sends made through an
        ' instance built this way take the branch that exports nothing and attaches nothing.
        m_ProductLongName = ProductLongName
        m_ProductShortName = ProductShortName
        m_ProductShortVersion = ProductShortVersion
        m_ErrorLogFileName = ErrorLogFileName
        m_FromAddress = FromAddress
        m_SMTPServerName = SMTPServerName
        ' The send paths test this flag, and so does SendEmailMessage, so turning it off here
        ' switches both to plain mail with no export.
        m_AttachReport = False
    End Sub
    
    ''' <summary>
    ''' Constructor of the class.
    ''' </summary>
    Public Sub New(ByVal ProductLongName As String, ByVal ProductShortName As String, ByVal ProductShortVersion As String, ByVal ReportName As String, ByVal ExportPath As String, ByVal ErrorLogFileName As String, ByVal ISeValVersion As Boolean, ByVal evalRecordCount As Integer, ByRef SMTPServerName As String, ByRef FromAddress As String)
        ' The only constructor that sets every field needed for an unattended send with an
        ' attached report.
        m_ProductLongName = ProductLongName
        m_ProductShortName = ProductShortName
        m_ProductShortVersion = ProductShortVersion
        m_ReportName = ReportName
        m_ExportPath = ExportPath
        m_ErrorLogFileName = ErrorLogFileName
        m_IsEvalVersion = ISeValVersion
        m_EvalRecordCount = evalRecordCount
        m_SMTPServerName = SMTPServerName
        m_FromAddress = FromAddress
    End Sub

    ''' <summary>
    ''' SMTP server name.
    ''' </summary>
    Public Property SMTPServerName() As String
        Get
            ' The send paths read this property when they pass the server name on to SendMail, so
            ' a value set here is the one used.
            Return m_SMTPServerName
        End Get
        Set(ByVal value As String)
            m_SMTPServerName = value
        End Set
    End Property

    ''' <summary>
    ''' From address.
    ''' </summary>
    Public Property FromAddress() As String
        Get
            Return m_FromAddress
        End Get
        Set(ByVal value As String)
            m_FromAddress = value
        End Set
    End Property

    ''' <summary>
    ''' Add report header.
    ''' </summary>
    Public Sub AddReportHeader(ByVal HeaderName As String, ByVal HeaderValue As String)
        ' Any exception is logged rather than thrown, so a caller cannot tell whether the header
        ' was stored.
        Try
            ' A header whose name or value is null or empty is dropped silently. Duplicates are
            ' kept, in the order they were added.
            If String.IsNullOrEmpty(HeaderName) <> True _
                        AndAlso String.IsNullOrEmpty(HeaderValue) <> True Then
                ' The list is created only for the first valid header, so m_ReportHeaders stays
                ' Nothing when no valid header was ever added, and it is handed on to the dialog
                ' and the export in that state.
                If m_ReportHeaders Is Nothing Then
                    m_ReportHeaders = New List(Of MailHeader)
                End If
                m_ReportHeaders.Add(New MailHeader(HeaderName, HeaderValue))
            End If

        Catch ex As Exception
            Common.WriteToLogFile(CLASSNAME, "AddReportHeader", ex.Message, m_ErrorLogFileName, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Show the send mail dialog
    ''' </summary>
    Public Function ShowEmailDialog(ByVal exportQuery As String, ByVal Authenticationmode As Pelvera.ReportServices.mGlob.AuthenticationMode, ByVal DatabaseName As String, ByVal sqlservername As String, ByVal sqluserName As String, ByVal sqluserpassword As String, Optional ByVal errorMessage As String = "") As EMailStaus
        ' Stays None only if nothing below runs. Otherwise it becomes Cancel, Success or Failure.
        Dim dialogStatus As EMailStaus = EMailStaus.None
        Dim dialogEmailSettings As EmailSettingsDialog

        Try
            dialogEmailSettings = New EmailSettingsDialog
            With dialogEmailSettings
                ' Copies this instance's state and the SQL connection details into the dialog,
                ' which does the export and sending itself.
                .IsevalPeriod = m_IsEvalVersion
                .EValRecordCount = m_EvalRecordCount
                .ErrorLogFileName = m_ErrorLogFileName
                .ExportPath = m_ExportPath
                .ReportName = m_ReportName
                .ProductLongName = m_ProductLongName
                .ProductShortName = m_ProductShortName
                .ProductShortVersion = m_ProductShortVersion
                .SMTPServerName = m_SMTPServerName
                .FromAddress = m_FromAddress
                .ReportHeaders = m_ReportHeaders
                .exportQuery = exportQuery
                .AuthenticationMode = Authenticationmode
                .DatabaseName = DatabaseName
                .errorMessage = errorMessage
                .sqlserverName = sqlservername
                .sqluserName = sqluserName
                .sqluserpassword = sqluserpassword
                .IsMDBDatabase = False
                ' Only Cancel is treated as a cancel. Any other dialog result counts as Success.
                If .ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                    dialogStatus = EMailStaus.Cancel
                Else
                    ' Copies the server and sender the user entered back into the fields, so later
                    ' unattended sends on this instance use them.
                    m_SMTPServerName = .SMTPServerName
                    m_FromAddress = .FromAddress
                    dialogStatus = EMailStaus.Success
                End If
                dialogEmailSettings.Dispose()
            End With

        Catch ex As Exception
            ' Any exception while building or showing the dialog is logged, and Failure is
            ' returned instead of being thrown.
            Common.WriteToLogFile(CLASSNAME, "ShowCheckNameDialog", ex.Message, m_ErrorLogFileName)
            dialogStatus = EMailStaus.Failure

        End Try
        Return dialogStatus
    End Function

    ''' <summary>
    ''' Show Email Dialog For MDB
    ''' </summary>
    Public Function ShowEmailDialogForMDB(ByVal exportQuery As String, ByVal MDBFileName As String) As EMailStaus
        ' Mirrors ShowEmailDialog but marks the data source as an MDB file and passes its file
        ' name in place of the SQL connection details.
        Dim dialogStatus As EMailStaus = EMailStaus.None
        Dim dialogEmailSettings As EmailSettingsDialog

        Try
            dialogEmailSettings = New EmailSettingsDialog
            With dialogEmailSettings
                .IsevalPeriod = m_IsEvalVersion
                .EValRecordCount = m_EvalRecordCount
                .ErrorLogFileName = m_ErrorLogFileName
                .ExportPath = m_ExportPath
                .ReportName = m_ReportName
                .ProductLongName = m_ProductLongName
                .ProductShortName = m_ProductShortName
                .ProductShortVersion = m_ProductShortVersion
                .SMTPServerName = m_SMTPServerName
                .FromAddress = m_FromAddress
                .ReportHeaders = m_ReportHeaders
                .exportQuery = exportQuery
                .MDBFileName = MDBFileName
                ' Tells the dialog to use the MDB file rather than a SQL server.
                .IsMDBDatabase = True
                If .ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                    dialogStatus = EMailStaus.Cancel
                Else
                    m_SMTPServerName = .SMTPServerName
                    m_FromAddress = .FromAddress
                    dialogStatus = EMailStaus.Success
                End If
                ' Disposed on both the Cancel and the accept path, after the dialog's values have
                ' been read back.
                dialogEmailSettings.Dispose()
            End With

        Catch ex As Exception
            Common.WriteToLogFile(CLASSNAME, "ShowCheckNameDialog", ex.Message, m_ErrorLogFileName)
            dialogStatus = EMailStaus.Failure

        End Try
        Return dialogStatus
    End Function

    ''' <summary>
    ''' Joins the queries with " UNION ALL " between them. For example, ["Q1","Q2","Q3"] gives "Q1
    ''' UNION ALL Q2 UNION ALL Q3", and an empty list gives an empty string.
    ''' </summary>
    Public Function MakeQueryForMultiple(ByVal lstQuery As List(Of String)) As String
        Dim strData As String = String.Empty
        For Each item As String In lstQuery
            ' The separator is added only once strData holds text, so no separator comes before
            ' the first item. An empty first item leaves strData empty, so the next item also gets
            ' no separator.
            If Not String.IsNullOrEmpty(strData) Then
                strData = strData & Space(1) & "UNION ALL" & Space(1)
            End If
            strData = strData & item
        Next
        Return strData

    End Function

    ''' <summary>
    ''' Send mail in Non-interactive mode
    ''' </summary>
    Public Function SendMailInScheduleMode(ByVal ToAddress As String, _
                                                ByVal MailSubject As String, _
                                                ByVal MailBodyText As String, _
                                                                   ByVal AttachmentFormat As String, _
                                                                   ByVal IsZipNeed As Boolean, _
                                                ByVal exportQuery As String, _
                                            ByVal authenticationmode As Pelvera.ReportServices.mGlob.AuthenticationMode, _
                                                ByVal DatabaseName As String, _
                                                ByVal sqlserverName As String, _
                                                 ByVal sqlusername As String, _
                                                ByVal sqluserPassword As String, _
                                                Optional ByVal errorMessage As String = "", _
                                                Optional ByRef MailDeliveryStatus As String = "") As EMailStaus
        ' Reorders the arguments for the private worker: errorMessage moves ahead of
        ' AttachmentFormat and IsZipNeed, and MailDeliveryStatus carries the SMTP error text back
        ' to the caller.
        Return SendMailInNonInteractiveMode(ToAddress, _
                                                MailSubject, _
                                                MailBodyText, _
                                                exportQuery, _
                                                authenticationmode, _
                                                DatabaseName, _
                                                sqlserverName, _
                                                sqlusername, _
                                                sqluserPassword, _
                                                errorMessage, _
                                                 AttachmentFormat, IsZipNeed, MailDeliveryStatus)
    End Function

    ''' <summary>
    ''' Send mail to the schedule mode
    ''' </summary>
    Public Function SendMailInScheduleMode(ByVal ToAddress As String, _
                                                ByVal MailSubject As String, _
                                                ByVal MailBodyText As String, _
                                                ByVal strExportQuery As String, _
                                            ByVal AuthenticationMode As Pelvera.ReportServices.mGlob.AuthenticationMode, _
                                                ByVal strDataBaseName As String, _
                                                ByVal sqlServerName As String, _
                                                 ByVal sqluserName As String, _
                                                ByVal sqluserPassword As String, _
                                                Optional ByRef MailDeliveryStatus As String = "") As EMailStaus
        ' This overload passes no errorMessage, an empty AttachmentFormat and no zip. The delivery
        ' status comes back through MailDeliveryStatus.
        Return SendMailInNonInteractiveMode(ToAddress, _
                                                MailSubject, _
                                                MailBodyText, _
                                                strExportQuery, _
                                                AuthenticationMode, _
                                                strDataBaseName, _
                                                sqlServerName, _
                                                sqluserName, _
                                                sqluserPassword, "", "", MailDeliveryStatus:=MailDeliveryStatus)
    End Function

    ''' <summary>
    ''' Send mail in schedule mode using MDB
    ''' </summary>
    Public Function SendMailInScheduleModeUsingMDB(ByVal ToAddress As String, _
                                                ByVal MailSubject As String, _
                                                ByVal MailBodyText As String, _
                                                                   ByVal AttachmentFormat As String, _
                                                                   ByVal IsZipNeed As Boolean, _
                                                ByVal exportQuery As String, _
                                            ByVal MDBFileName As String, _
                                                Optional ByRef MailDeliveryStatus As String = "") As EMailStaus
        ' Forwards to the MDB worker. MailDeliveryStatus receives the SMTP error text, or an empty
        ' string when validation fails before sending.
        Return SendMailInNonInteractiveModeUsingMDB(ToAddress, _
                                                MailSubject, _
                                                MailBodyText, _
                                                exportQuery, _
                                                MDBFileName, _
                                                AttachmentFormat, IsZipNeed, MailDeliveryStatus)
    End Function

    ''' <summary>
    ''' Send Mail in Schedule Mode.
    ''' </summary>
    Private Function SendMailInNonInteractiveMode(ByVal ToAddress As String, _
                                                ByVal MailSubject As String, _
                                                ByVal MailBodyText As String, _
                                                ByVal exportQuery As String, ByVal AuthenticationMode As Pelvera.ReportServices.mGlob.AuthenticationMode, ByVal DataBaseName As String, ByVal sqlserverName As String, ByVal sqluserName As String, ByVal sqluserPassword As String, _
                                            Optional ByVal errorMessage As String = "", Optional ByVal AttachmentFormat As String = "", Optional ByVal IsZipNeed As Boolean = False, Optional ByRef MailDeliveryStatus As String = "") As EMailStaus
        ' Receives the error text from SendMail by reference and is copied to MailDeliveryStatus
        ' in Finally. Early validation failures leave it empty.
        Dim strError As String = String.Empty
        Dim sZipFileName As String
        Try
            ' These checks are the only validation before sending. When one fails, the failure is
            ' logged and Failure is returned.
            If Not String.IsNullOrEmpty(m_SMTPServerName) Then
                ' Both the sender field and the ToAddress argument must be non-empty. The
                ' recipient list itself is only split later, in SendEmailMessage.
                If (Not String.IsNullOrEmpty(m_FromAddress)) And (Not String.IsNullOrEmpty(ToAddress)) Then
                    ' True unless the instance was built with the constructor that takes a sender
                    ' address but no report name.
                    If m_AttachReport Then
                        ' A report name is needed because it becomes the file name of the exported
                        ' attachment.
                        If String.IsNullOrEmpty(m_ReportName) Then
                            Common.WriteToLogFile(CLASSNAME, "SendMailInNonInteractiveMode", "Report Name cannot be empty.", m_ErrorLogFileName)
                            Return EMailStaus.Failure
                        End If
                        'Create Folder for export 
                        Dim exportFolderName As String = (DateTime.Now.ToString("MM") & "-" & DateTime.Now.ToString("dd") & "-" & DateTime.Now.ToString("yyyy") & "-" & DateTime.Now.ToString("HH") & "-" & DateTime.Now.ToString("mm") & "-" & DateTime.Now.ToString("ss"))
                        ' Replaces ':', '/' and '=' with '-' so the name can be used as a file
                        ' name. For example, "Users: A/B" becomes "Users- A-B". The change is
                        ' stored in the field, so later sends on this instance use the replaced
                        ' name.
                        m_ReportName = m_ReportName.Replace(":", "-")
                        m_ReportName = m_ReportName.Replace("/", "-")
                        m_ReportName = m_ReportName.Replace("=", "-")
                        m_ReportName = m_ReportName.Replace("=", "-")
                        'Export Report into export folder with format specified in configuration file.
                        Common.ShowReportViewerInNonInteractiveMode(Path.Combine(m_ExportPath, exportFolderName), AttachmentFormat, m_ProductLongName, m_ProductShortVersion, m_ProductShortName, m_ErrorLogFileName, m_ExportPath, m_ReportName, m_IsEvalVersion, m_EvalRecordCount, m_ReportHeaders, exportQuery, AuthenticationMode, DataBaseName, sqlserverName, sqluserName, sqluserPassword, errorMessage)
                        'Make the attachment file path.
                        Dim strAttachedFile As String = m_ExportPath + "\" + exportFolderName + "\" + m_ReportName + "." + AttachmentFormat
                        ' Builds the expected file and zip paths inside the timestamped folder.
                        ' With export path "C:\Exp", folder F, report "Users" and format "pdf",
                        ' they are "C:\Exp\F\Users.pdf" and "C:\Exp\F\Users.zip".
                        sZipFileName = m_ExportPath + "\" + exportFolderName + "\" + m_ReportName + ".zip"
                        ' Creates only the export root. The GetFiles call below needs the
                        ' timestamped subfolder; if that subfolder does not exist, the exception
                        ' is caught by the outer handler and Failure is returned.
                        If Not Directory.Exists(m_ExportPath) Then
                            Directory.CreateDirectory(m_ExportPath)
                        End If
                        ' When the export produced a file under a different name, the first file
                        ' with the requested extension found anywhere under the subfolder is used
                        ' instead.
                        If Not File.Exists(strAttachedFile) Then
                            Dim resultFiles() As String = _
                                System.IO.Directory.GetFiles(m_ExportPath + "\" + exportFolderName, _
                                    "*." + AttachmentFormat, System.IO.SearchOption.AllDirectories)
                            For Each foundFile As String In resultFiles
                                strAttachedFile = foundFile
                                ' Replaces the extension with "zip". For "C:\Exp\F\Report_1.pdf"
                                ' and format "pdf", the index after the last dot is kept and three
                                ' characters are removed, giving "C:\Exp\F\Report_1.zip".
                                sZipFileName = strAttachedFile.Remove(strAttachedFile.LastIndexOf(".") + 1, AttachmentFormat.Length) + "zip"
                                Exit For
                            Next
                        End If
                        'Send email
                        If Me.SendMail(m_FromAddress, ToAddress, MailSubject, MailBodyText, AttachmentFormat, SMTPServerName, strAttachedFile, IsZipNeed, sZipFileName, strError, m_FromAddress) Then
                            m_SMTPServerName = SMTPServerName
                            m_FromAddress = m_FromAddress
                            ' Deleting recursively removes the exported file and any zip together.
                            ' This happens after SendEmailMessage has disposed the attachment.
                            If Directory.Exists(m_ExportPath + "\" + exportFolderName) Then
                                Directory.Delete(m_ExportPath + "\" + exportFolderName, True)
                            End If
                            Return EMailStaus.Success
                        Else
                            ' SendEmailMessage has already logged its error text, so this writes
                            ' it a second time under this method's name.
                            If Not String.IsNullOrEmpty(strError) Then
                                Common.WriteToLogFile(CLASSNAME, "SendMailInNonInteractiveMode", strError, m_ErrorLogFileName)
                            End If
                            ' The export folder is removed on failure too, so a failed send leaves
                            ' no files behind under the export path.
                            If Directory.Exists(m_ExportPath + "\" + exportFolderName) Then
                                Directory.Delete(m_ExportPath + "\" + exportFolderName, True)
                            End If
                            Return EMailStaus.Failure
                        End If
                    Else
                        ' The path without an attachment: nothing is exported and no folder is
                        ' created, so there is nothing to clean up.
                        If Me.SendMail(m_FromAddress, ToAddress, MailSubject, MailBodyText, SMTPServerName, strError, m_FromAddress) Then
                            m_SMTPServerName = SMTPServerName
                            m_FromAddress = m_FromAddress
                            Return EMailStaus.Success
                        Else
                            If Not String.IsNullOrEmpty(strError) Then
                                Common.WriteToLogFile(CLASSNAME, "SendMailInNonInteractiveMode", strError, m_ErrorLogFileName)
                            End If
                            Return EMailStaus.Failure
                        End If
                    End If
                Else
                    ' Logged without setting strError, so MailDeliveryStatus comes back empty for
                    ' this failure.
                    Common.WriteToLogFile(CLASSNAME, "SendMailInNonInteractiveMode", "From/To address cannot be empty.", m_ErrorLogFileName)
                    Return EMailStaus.Failure
                End If
            Else
                ' Checked first, so an instance with no server fails here even when the addresses
                ' are missing as well.
                Common.WriteToLogFile(CLASSNAME, "SendMailInNonInteractiveMode", "SMTP server name cannot be empty.", m_ErrorLogFileName)
                Return EMailStaus.Failure
            End If
        Catch ex1 As Exception
            ' Catches failures from the export, the file search, the mail call and the folder
            ' deletion alike. All of them return Failure without deleting the export folder.
            Common.WriteToLogFile(CLASSNAME, "SendMailInNonInteractiveMode", ex1.Message, m_ErrorLogFileName)
            Return EMailStaus.Failure
        Finally
            ' Runs on every return path, including the early validation returns, so the ByRef
            ' status always holds the latest SMTP error text or an empty string.
            MailDeliveryStatus = strError
        End Try
    End Function

    ''' <summary>
    ''' Send mail in Schedule Mode using MDB file format.
    ''' </summary>
    Private Function SendMailInNonInteractiveModeUsingMDB(ByVal ToAddress As String, _
                                                ByVal MailSubject As String, _
                                                ByVal MailBodyText As String, _
                                                ByVal exportQuery As String, _
                                            ByVal MDBFileName As String, _
                                            Optional ByVal AttachmentFormat As String = "", _
                                                Optional ByVal IsZipNeed As Boolean = False, _
                                            Optional ByRef MailDeliveryStatus As String = "") As EMailStaus
        ' Follows the same validation, export, search, send and cleanup steps as
        ' SendMailInNonInteractiveMode, but exports from an MDB file instead of a SQL server.
        Dim strError As String = String.Empty
        Dim sZipFileName As String
        Try
            If Not String.IsNullOrEmpty(m_SMTPServerName) Then
                If (Not String.IsNullOrEmpty(m_FromAddress)) And (Not String.IsNullOrEmpty(ToAddress)) Then
                    ' As in the SQL path, this flag decides between exporting and attaching the
                    ' report and sending only the message text.
                    If m_AttachReport Then
                        If String.IsNullOrEmpty(m_ReportName) Then
                            Common.WriteToLogFile(CLASSNAME, "SendMailInNonInteractiveMode", "Report Name cannot be empty.", m_ErrorLogFileName)
                            Return EMailStaus.Failure
                        End If
                        'Create Folder for export 
                        Dim exportFolderName As String = (DateTime.Now.ToString("MM") & "-" & DateTime.Now.ToString("dd") & "-" & DateTime.Now.ToString("yyyy") & "-" & DateTime.Now.ToString("HH") & "-" & DateTime.Now.ToString("mm") & "-" & DateTime.Now.ToString("ss"))
                        ' Same file-name replacement as the SQL path, and the result is likewise
                        ' kept in the field.
                        m_ReportName = m_ReportName.Replace(":", "-")
                        m_ReportName = m_ReportName.Replace("/", "-")
                        m_ReportName = m_ReportName.Replace("=", "-")
                        m_ReportName = m_ReportName.Replace("=", "-")
                        'Export Report into export folder with format specified in configuration file.
                        Common.ShowReportViewerInNonInteractiveModeUsingMDB(Path.Combine(m_ExportPath, exportFolderName), AttachmentFormat, m_ProductLongName, m_ProductShortVersion, m_ProductShortName, m_ErrorLogFileName, m_ExportPath, m_ReportName, m_IsEvalVersion, m_EvalRecordCount, m_ReportHeaders, exportQuery, MDBFileName)
                        'Make the attachment file path.
                        Dim strAttachedFile As String = m_ExportPath + "\" + exportFolderName + "\" + m_ReportName + "." + AttachmentFormat
                        ' Expected zip path beside the exported file, used when the exported file
                        ' exists under the report name.
                        sZipFileName = m_ExportPath + "\" + exportFolderName + "\" + m_ReportName + ".zip"
                        If Not Directory.Exists(m_ExportPath) Then
                            Directory.CreateDirectory(m_ExportPath)
                        End If
                        ' Falls back to the first file with a matching extension when the export
                        ' used another file name.
                        If Not File.Exists(strAttachedFile) Then
                            Dim resultFiles() As String = _
                                System.IO.Directory.GetFiles(m_ExportPath + "\" + exportFolderName, _
                                    "*." + AttachmentFormat, System.IO.SearchOption.AllDirectories)
                            For Each foundFile As String In resultFiles
                                strAttachedFile = foundFile
                                sZipFileName = strAttachedFile.Remove(strAttachedFile.LastIndexOf(".") + 1, AttachmentFormat.Length) + "zip"
                                Exit For
                            Next
                        End If
                        'Send email
                        If Me.SendMail(m_FromAddress, ToAddress, MailSubject, MailBodyText, AttachmentFormat, SMTPServerName, strAttachedFile, IsZipNeed, sZipFileName, strError, m_FromAddress) Then
                            m_SMTPServerName = SMTPServerName
                            m_FromAddress = m_FromAddress
                            ' The subfolder is removed after the send, once the attachment has
                            ' been released.
                            If Directory.Exists(m_ExportPath + "\" + exportFolderName) Then
                                Directory.Delete(m_ExportPath + "\" + exportFolderName, True)
                            End If
                            Return EMailStaus.Success
                        Else
                            If Not String.IsNullOrEmpty(strError) Then
                                Common.WriteToLogFile(CLASSNAME, "SendMailInNonInteractiveMode", strError, m_ErrorLogFileName)
                            End If
                            ' The cleanup also runs on a failed send, so each call leaves the
                            ' export path as it found it, apart from the root folder.
                            If Directory.Exists(m_ExportPath + "\" + exportFolderName) Then
                                Directory.Delete(m_ExportPath + "\" + exportFolderName, True)
                            End If
                            Return EMailStaus.Failure
                        End If
                    Else
                        ' The branch without an attachment exports nothing, so no MDB file is
                        ' read.
                        If Me.SendMail(m_FromAddress, ToAddress, MailSubject, MailBodyText, SMTPServerName, strError, m_FromAddress) Then
                            m_SMTPServerName = SMTPServerName
                            m_FromAddress = m_FromAddress
                            Return EMailStaus.Success
                        Else
                            If Not String.IsNullOrEmpty(strError) Then
                                Common.WriteToLogFile(CLASSNAME, "SendMailInNonInteractiveModeUsingMDB", strError, m_ErrorLogFileName)
                            End If
                            Return EMailStaus.Failure
                        End If

                    End If
                Else
                    Common.WriteToLogFile(CLASSNAME, "SendMailInNonInteractiveModeUsingMDB", "From/To address cannot be empty.", m_ErrorLogFileName)
                    Return EMailStaus.Failure
                End If
            Else
                Common.WriteToLogFile(CLASSNAME, "SendMailInNonInteractiveModeUsingMDB", "SMTP server name cannot be empty.", m_ErrorLogFileName)
                Return EMailStaus.Failure
            End If
        Catch ex1 As Exception
            ' Any exception, including one from the MDB export or the file search, ends in
            ' Failure. The export folder is not removed on this path.
            Common.WriteToLogFile(CLASSNAME, "SendMailInNonInteractiveMode", ex1.Message, m_ErrorLogFileName)
            Return EMailStaus.Failure
        Finally
            ' Copies the SMTP error text back to the caller on every exit.
            MailDeliveryStatus = strError
        End Try
    End Function

    ''' <summary>
    ''' Send mail with the report attachment.
    ''' </summary>
    Private Function SendMail(ByVal FromAddress As String, ByVal ToAddress As String, ByVal MailSubject As String, ByVal MailBodyText As String, _
                                ByVal AttachmentFormat As String, _
                                ByVal SMTPServerName As String, _
                                ByVal AttachmentFile As String, _
                                ByVal IsZipNeed As Boolean, _
                                ByVal ZipFileName As String, _
                                Optional ByRef MailDeliveryStatus As String = "", _
                                Optional ByVal DisplayFromAddress As String = "") As Boolean
        ' AttachmentFormat is not forwarded. The file to attach and the zip path have already been
        ' worked out by the caller.
        Return SendEmailMessage(FromAddress, ToAddress, MailSubject, MailBodyText, SMTPServerName, AttachmentFile, IsZipNeed, ZipFileName, MailDeliveryStatus, DisplayFromAddress)
    End Function

    ''' <summary>
    ''' Send mail without attachment.
    ''' </summary>
    Private Function SendMail(ByVal FromAddress As String, ByVal ToAddress As String, ByVal MailSubject As String, ByVal MailBodyText As String, _
                                ByVal SMTPServerName As String, _
                                Optional ByRef MailDeliveryStatus As String = "", _
                                Optional ByVal DisplayFromAddress As String = "") As Boolean
        ' Passes no file and no zip. It is called only when m_AttachReport is False, which is also
        ' what keeps SendEmailMessage from trying to attach a file.
        Return SendEmailMessage(FromAddress, ToAddress, MailSubject, MailBodyText, SMTPServerName, "", False, "", MailDeliveryStatus, DisplayFromAddress)
    End Function

    ''' <summary>
    ''' Send mail.
    ''' </summary>
    Private Function SendEmailMessage(ByVal FromAddress As String, ByVal ToAddress As String, ByVal MailSubject As String, ByVal MailBodyText As String, _
                                ByVal SMTPServerName As String, _
                                Optional ByVal AttachmentFile As String = "", _
                                Optional ByVal IsZipNeed As Boolean = False, _
                                Optional ByVal ZipFileName As String = "", _
                                Optional ByRef MailDeliveryStatus As String = "", _
                                Optional ByVal DisplayFromAddress As String = "") As Boolean
        Dim strSMTPServerName As String = ""
        Dim SMTPMailSuccessfull As Boolean = False
        Dim zipSuccessful As Boolean
        ' Several recipients can be given in ToAddress, separated by semicolons.
        Dim sDelimiter As Char = ";"
        Dim returnMsg As String = ""
        ' Footers appended to the body, built from the product name and version fields. The HTML
        ' one adds a horizontal rule and a link; the plain one adds three line breaks before the
        ' text.
        Dim htmlFooter As String = "<br /><br /><br /><hr color=""#0000ff"" style=""font-size: 12pt; font-family: Times New Roman"" /><span style=""font-size: 10pt; font-family: Tahoma"">This is automatically generated mail from " + m_ProductLongName + " v" + m_ProductShortVersion + " (" + m_ProductShortName + "). Please visit </span><a href=""http://www.pelvera.com/""><span style=""font-size: 10pt; font-family: Tahoma"">www.pelvera.com</span></a><span style=""font-size: 10pt; font-family: Tahoma""> for updates and more products.</span>"
        Dim plainFooter As String = vbCrLf & vbCrLf & vbCrLf & "This is automatically generated mail from " & m_ProductLongName & " " & m_ProductShortVersion & " " & "(" & m_ProductShortName & "). Please visit www.pelvera.com for updates and more products."

        Try
            zipSuccessful = False

            ' An empty server name is replaced by the literal host name "Default" before the SMTP
            ' client is created, so the client always receives a non-empty name.
            If String.IsNullOrEmpty(SMTPServerName) Then
                SMTPServerName = "Default"
            End If
            strSMTPServerName = SMTPServerName
            If Not String.IsNullOrEmpty(strSMTPServerName) Then
                Dim SentMessage As New MailMessage()

                ' The display name is the sender address itself unless a separate display value
                ' was passed. The send paths pass the sender address for both.
                If Not String.IsNullOrEmpty(DisplayFromAddress) Then
                    SentMessage.From = New MailAddress(FromAddress, DisplayFromAddress)
                Else
                    SentMessage.From = New MailAddress(FromAddress, FromAddress)
                End If

                Dim toAddresses As String() = ToAddress.Split(sDelimiter)

                For Each toAddres As String In toAddresses

                    If Not String.IsNullOrEmpty(toAddres) Then
                        SentMessage.To.Add(toAddres)
                    End If
                Next
                SentMessage.Subject = MailSubject
                ' The plain text view gets the body with the plain footer. The HTML view turns
                ' each line feed into "<br />", so "L1\r\nL2" becomes "L1\r<br />L2", and then
                ' appends the HTML footer.
                Dim plainView As AlternateView = AlternateView.CreateAlternateViewFromString(MailBodyText + plainFooter, Nothing, "text/plain")
                Dim modifiedBodyTextWithHtml As String = MailBodyText.Replace(vbLf, "<br />")
                Dim htmlView As AlternateView = AlternateView.CreateAlternateViewFromString(modifiedBodyTextWithHtml + htmlFooter, Nothing, "text/html")
                SentMessage.AlternateViews.Add(plainView)
                SentMessage.AlternateViews.Add(htmlView)


                SentMessage.Body = MailBodyText

                Dim attachFile As Attachment = Nothing
                If m_AttachReport Then

                    ' Zipping is tried only when requested. If it fails, zipSuccessful stays False
                    ' and the unzipped file is attached instead.
                    If IsZipNeed Then
                        zipSuccessful = Common.ZipFilesAndFolders(AttachmentFile, ZipFileName, m_ErrorLogFileName)
                    End If
                    If zipSuccessful Then
                        ' Creating an attachment from a file that does not exist throws here, and
                        ' the outer handler turns that into a False result.
                        attachFile = New Attachment(ZipFileName)
                    Else
                        attachFile = New Attachment(AttachmentFile)
                    End If

                    SentMessage.Attachments.Add(attachFile)

                End If

                Dim objSMTPClient As SmtpClient
                Try
                    objSMTPClient = New SmtpClient(strSMTPServerName)

                    ' A single send to every recipient. Any exception leaves SMTPMailSuccessfull
                    ' False.
                    objSMTPClient.Send(SentMessage)

                    SMTPMailSuccessfull = True
                    ' Disposing the attachment releases the exported file so the caller can delete
                    ' the export folder. Setting it to Nothing stops the Finally block from
                    ' disposing it a second time.
                    If m_AttachReport Then
                        SentMessage.Attachments.Clear()
                        attachFile.Dispose()
                        attachFile = Nothing
                    End If
                    objSMTPClient = Nothing
                Catch exSMTPFailedRepi As SmtpFailedRecipientsException
                    SMTPMailSuccessfull = False
                    Common.WriteToLogFile(CLASSNAME, "SendEmailMessage - SMTPException - FailedRecipients", exSMTPFailedRepi.Message, m_ErrorLogFileName)
                    ' We failed to deliver the message to the specified recipients.

                    returnMsg = "Failed to deliver message to following recipients."

                    ' Adds each failed recipient to the status text on its own line after the
                    ' heading, and logs each one separately.
                    For recipientIndex As Integer = 0 To exSMTPFailedRepi.InnerExceptions.Length - 1
                        Common.WriteToLogFile(CLASSNAME, "SendEmailMessage - Failed to deliver message to " & exSMTPFailedRepi.InnerExceptions(recipientIndex).FailedRecipient, exSMTPFailedRepi.Message, m_ErrorLogFileName)
                        returnMsg += vbCrLf & exSMTPFailedRepi.InnerExceptions(recipientIndex).FailedRecipient
                    Next recipientIndex
                Catch exSMTP As SmtpException
                    SMTPMailSuccessfull = False
                    ' The inner exception's message is appended when there is one, since it often
                    ' holds the underlying network or server error.
                    If Not exSMTP.InnerException Is Nothing Then
                        returnMsg += exSMTP.Message + exSMTP.InnerException.Message
                        Common.WriteToLogFile(CLASSNAME, "SendEmailMessage - SMTPException - InnerException", exSMTP.Message + exSMTP.InnerException.Message, m_ErrorLogFileName)
                    Else
                        returnMsg += exSMTP.Message
                        Common.WriteToLogFile(CLASSNAME, "SendEmailMessage - SMTPException", exSMTP.Message, m_ErrorLogFileName)
                    End If
                Catch ex As Exception
                    SMTPMailSuccessfull = False
                    returnMsg += ex.Message
                    Common.WriteToLogFile(CLASSNAME, "SendEmailMessage", ex.Message, m_ErrorLogFileName)
                Finally
                    ' Runs after any failure, so the attachment is cleared and disposed before the
                    ' caller tries to delete the export folder.
                    If m_AttachReport Then
                        SentMessage.Attachments.Clear()
                        If Not attachFile Is Nothing Then
                            attachFile.Dispose()
                        End If
                    End If
                    objSMTPClient = Nothing
                End Try
            Else
                returnMsg += "SMTP Server name is not set. Go to Tools menu and click E-mail Settings to Enter SMTP Server name."
                Common.WriteToLogFile(CLASSNAME, "SendEmailMessage", "SMTP Server name is not set. Go to Tools menu and click E-mail Settings to Enter SMTP Server name.", m_ErrorLogFileName)
                SMTPMailSuccessfull = False
            End If
        Catch ex As Exception
            ' Catches failures while the message is built, such as a malformed sender or
            ' recipient, or a missing attachment file.
            SMTPMailSuccessfull = False
            returnMsg += ex.Message
            Common.WriteToLogFile(CLASSNAME, "SendEmailMessage", ex.Message, m_ErrorLogFileName)
        Finally
            ' The status text is handed back through the ByRef parameter even when it is empty, so
            ' callers can tell a clean send from one with an error message.
            MailDeliveryStatus = returnMsg
        End Try
        ' Any error text is logged once more here, in addition to the entries already written by
        ' the handlers above.
        If Not String.IsNullOrEmpty(returnMsg) Then
            Common.WriteToLogFile(CLASSNAME, "SendEmailMessage", returnMsg, m_ErrorLogFileName)
        End If
        Return SMTPMailSuccessfull

    End Function

End Class
