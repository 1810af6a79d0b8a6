' Runs the uninstall wizard's application lifecycle. On startup it resolves the product paths,
' reads the configuration and creates the error log writer, then checks whether the product's
' processes are running. Any failure there cancels startup before the main form appears. Shutdown
' runs after the main form closes. Only if `_shouldUninstall` was set by then does it run Windows
' Installer: it waits for one package to finish, then starts the edition-specific one. Thread and
' unhandled exceptions are reported in a message box and also written to the active log writer
' when one exists.
Imports System.IO
Imports Microsoft.VisualBasic.ApplicationServices
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging
Imports AppState
Namespace My
Partial Friend Class MyApplication

    Private InstallLocation As String = ""
    Private logWriter As IErrorLogWriter
    ''' <summary>
    ''' Read by the shutdown handler; nothing in this class sets it to True, so it must be set from
    ''' elsewhere before the main form closes.
    ''' </summary>
    Friend _shouldUninstall As Boolean = False

    Public Sub New()
        MyBase.New(AuthenticationMode.Windows)
        Me.IsSingleInstance = True
        Me.EnableVisualStyles = True
        Me.SaveMySettingsOnExit = False
        ' Shutdown, and with it any uninstall, fires once the main form closes.
        Me.ShutdownStyle = ShutdownMode.AfterMainFormCloses
    End Sub

    Protected Overrides Sub OnCreateMainForm()
        Me.MainForm = My.Forms.MainForm
    End Sub

    Private Sub Uninstaller_Shutdown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shutdown
        ' Without this flag the wizard just exits and removes nothing.
        If (_shouldUninstall = True) Then
            Try
                ' Drops this class's reference to the writer before the product is removed.
                logWriter = Nothing

                Dim loProcess As Process
                ' Failures in this first removal are swallowed, so the edition-specific removal
                ' below still runs.
                Try
                    loProcess = Diagnostics.Process.Start("MsiExec.exe", "/uninstall {68EDF36B-F329-47A8-AC9E-C49119638126} /qr")
                    ' Polls every five seconds, pumping messages in between, until the first
                    ' installer process exits, so the two MsiExec runs do not overlap.
                    Do Until loProcess.HasExited()
                        My.Application.DoEvents()
                        Threading.Thread.Sleep(5000)
                    Loop
                Catch ex As Exception

                End Try

                loProcess = Nothing

                ' The second package is chosen by edition; for any other edition type nothing more
                ' is launched. This process is started but not waited on.
                If (Common.ProductVersionType = Common.SetupVersionType.Professional) Then
                    loProcess = Diagnostics.Process.Start("MsiExec.exe", "/uninstall {3A8DA6D0-C57D-4956-84C8-7733F5EBBACF} /qr")
                ElseIf (Common.ProductVersionType = Common.SetupVersionType.Standard) Then
                    loProcess = Diagnostics.Process.Start("MsiExec.exe", "/uninstall {7B143896-1C5D-42D9-8D49-859F40090FD3} /qr")
                End If

            Catch ex As Exception

                ' Reached only if starting the second removal throws; the user is then sent to the
                ' Control Panel to remove it by hand.
                MessageBox.Show("SharePoint Farm Reporter Uninstall Wizard is unable to invoke Windows Installer program to remove SharePoint Farm Reporter application" & vbCrLf & vbCrLf & ex.Message & "Please uninstall SharePoint Farm Reporter application manually using 'Add/Remove programs' applet available in the Control Panel", "SharePoint Farm Reporter Uninstall Wizard", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Try
                    Diagnostics.Process.Start("control.exe", "appwiz.cpl")
                Catch
                End Try
            Finally

            End Try
        End If

    End Sub

    ''' <summary>
    ''' The order of steps matters: product info first, then the paths, then the configuration read,
    ''' then the log writer (which needs AppDataDirectory), then the running-process check. Setting
    ''' e.Cancel stops startup, so the main form never opens.
    ''' </summary>
    Private Sub Uninstaller_Startup(ByVal sender As Object, ByVal e As StartupEventArgs) Handles Me.Startup

        ' Makes the Desktop the working directory, so any relative path used later resolves there.
        Environment.CurrentDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        AddHandler System.Windows.Forms.Application.ThreadException, AddressOf Application_ThreadException
        Control.CheckForIllegalCrossThreadCalls = False
        System.Windows.Forms.Application.EnableVisualStyles()

        InitializeCommons()

        Dim productDataPath As String
        productDataPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera\SharePoint Farm Reporter")

        ' Must be set before ConfigurationFilePath, which is built from it. ProgramDataPath below
        ' ends up with this same folder.
        Common.CommonApplicationPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera\SharePoint Farm Reporter")
        Common.ConfigurationFilePath = Path.Combine(Common.CommonApplicationPath, "SharePoint Farm Reporter Configuration.xml")
        ' Reads the application-data folder from the configuration file. Any problem comes back
        ' through Common.dataRetrievalError rather than as an exception.
        Common.CommonAppDataPath = Common.RetrieveDataFromConfiguration()
        ApplicationState.ProgramDataPath = productDataPath
        ApplicationState.AppDataDirectory = Common.CommonAppDataPath

        If (Not String.IsNullOrEmpty(Common.dataRetrievalError)) Then
            MessageBox.Show(Common.Product._shortName + " is unable to proceed." & vbCrLf & vbCrLf & _
                             "The following error occurred while retrieving application log folder path information:" & vbCrLf & Common.dataRetrievalError, Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Error)

            e.Cancel = True
            Exit Sub
        End If

        ' A failed log writer cancels startup without showing a message.
        If (InitLogWriter() = False) Then
            e.Cancel = True
            Exit Sub
        End If

        ' Removal is refused while the main application or its task runner is running.
        If (IsApplicationRunning() = True) Then
            MessageBox.Show("SharePoint Farm Reporter Uninstall Wizard is unable to proceed as SharePoint Farm Reporter application is running currently. Close all SharePoint Farm Reporter application instances and try again.", "SharePoint Farm Reporter Uninstall Wizard", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            e.Cancel = True
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Passes the executable's file version info to Common when it can be read, otherwise falls
    ''' back to the parameterless overload.
    ''' </summary>
    Private Sub InitializeCommons()
        Dim versionInfo As FileVersionInfo = Nothing
        Try
            versionInfo = FileVersionInfo.GetVersionInfo(System.Windows.Forms.Application.ExecutablePath)
        Catch ex As Exception
            versionInfo = Nothing
        End Try

        If (Not versionInfo Is Nothing) Then
            Common.InitializeProductInfo(versionInfo)
        Else
            Common.InitializeProductInfo()
        End If

    End Sub

    ''' <summary>
    ''' Returns False instead of throwing, so Startup can cancel cleanly. For example, an
    ''' AppDataDirectory of "D:\Data" gives a log path of "D:\Data\Log".
    ''' </summary>
    Private Function InitLogWriter() As Boolean

        Dim result As Boolean = False

        Try
            logWriter = ErrorLog.CreateErrorLogWriter(LogFileType.FlatFile)
            logWriter.ProductName = "SharePointFarmReporter"
            logWriter.ProductLongName = Common.Product._fullName
            logWriter.ProductVersion = Common.Product._version
            logWriter.GatewaySignalName = "SharePoint Farm Reporter Product Log Gateway"
            logWriter.EnableSignaling = True
            logWriter.ErrorLogPath = Path.Combine(ApplicationState.AppDataDirectory, "Log")
            result = True
        Catch ex As Exception
            result = False
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Checks the main process name first and looks for the task runner only when no main process
    ''' is found. Any exception counts as "running", so an uncertain check blocks the uninstall
    ''' instead of letting it go ahead.
    ''' </summary>
    Public Function IsApplicationRunning() As Boolean
        Dim returnVal As Boolean = False
        Dim procList() As Process = Nothing
        Try
            procList = Diagnostics.Process.GetProcessesByName("SharePointFarmReporter")
            If procList IsNot Nothing AndAlso procList.Length > 0 Then
                returnVal = True
            Else
                procList = Nothing
                procList = Diagnostics.Process.GetProcessesByName("SharePointFarmReporterTaskRunner")
                If procList IsNot Nothing AndAlso procList.Length > 0 Then
                    returnVal = True
                End If
            End If
            procList = Nothing
        Catch invalidOpExcp As InvalidOperationException
            returnVal = True
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Startup", "EnsureApplicationInstanceRunning", invalidOpExcp.Message)
        Catch ex As Exception
            returnVal = True
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Startup", "EnsureApplicationInstanceRunning", ex.Message)
        End Try
        Return returnVal
    End Function

    ''' <summary>
    ''' Errors inside the handler are swallowed, so reporting one exception cannot raise another
    ''' through the same handler.
    ''' </summary>
    Private Sub Application_ThreadException(ByVal sender As Object, ByVal e As Threading.ThreadExceptionEventArgs)

        Try
            Dim ex As Exception = e.Exception
            MessageBox.Show("The following error occurred: " & vbCrLf & vbCrLf & ex.Message, "SharePoint Farm Reporter Uninstall Wizard", MessageBoxButtons.OK, MessageBoxIcon.Warning)

            ' Logs only when an active writer exists, since startup may have failed before one was
            ' set up.
            If (ErrorLog.ActiveErrorLogWriter IsNot Nothing) Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Startup", "OnThreadException", ex)
            End If

        Catch ignored As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Same reporting pattern as the thread-exception handler, but for exceptions not caught on any
    ''' thread.
    ''' </summary>
    Private Sub Application_UnhandledException(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
        Try

            Dim ex As Exception = e.Exception
            MessageBox.Show("An unhandled exception occurred: " & vbCrLf & vbCrLf & ex.Message, "SharePoint Farm Reporter Uninstall Wizard", MessageBoxButtons.OK, MessageBoxIcon.Warning)

            If (ErrorLog.ActiveErrorLogWriter IsNot Nothing) Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Startup", "OnUnhandledException", ex)
            End If

        Catch ignored As Exception
        End Try

    End Sub

End Class
End Namespace
