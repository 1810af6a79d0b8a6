' Prepares a scheduled report run when the program starts. The Startup handler fixes the program
' and configuration paths, reads the data path from configuration, and opens the error log under
' it. It then takes the task name and run-now flag from the command line, builds a task table name
' from the start time, and checks the licence before flagging the export as running.
' ReplaceChar_PP encodes that table name. The Shutdown handler, which Startup also calls directly,
' clears the running flag again.
Imports System.IO
Imports Pelvera.Office.Application.Logging
Imports Pelvera.PELMEDOR

Namespace My

    ''' <summary>
    ''' Represents the class to start the program.
    ''' </summary>
    ''' <remarks></remarks>
    Partial Friend Class MyApplication

        ''' <summary>
        ''' Method for initializing the task settings and the task table at the time of starting the program.
        ''' </summary>
        ''' <param name="sender">Represents the source of the event</param>
        ''' <param name="e">Represents the parameter for the startup event.</param>
        ''' <remarks></remarks>
        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            ' Any exception not caught by the inner Try is only logged here; startup is not
            ' cancelled.
            Try

                'Retrieve the Common App Data path of SPFR from Configuration File
                Pelvera.PELMEDOR.Common.ProgramFilesPath = Windows.Forms.Application.StartupPath
                ' These paths are set before RetrieveDataFromConfiguration is called, which comes
                ' next.
                Pelvera.PELMEDOR.Common.CommonApplicationPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera\SharePoint Farm Reporter")
                Pelvera.PELMEDOR.Common.ConfigurationFilePath = Path.Combine(Pelvera.PELMEDOR.Common.CommonApplicationPath, "SharePoint Farm Reporter Configuration.xml")

                Pelvera.PELMEDOR.Common.CommonAppDataPath = Pelvera.PELMEDOR.Common.RetrieveDataFromConfiguration()
                ' A non-empty dataRetrievalError sets e.Cancel, which stops startup before the log
                ' or any task state is set up.
                If Not String.IsNullOrEmpty(Pelvera.PELMEDOR.Common.dataRetrievalError) Then
                    e.Cancel = True
                    Return
                End If

                ' The log is initialised here, before any WriteToLog call below.
                ReportScheduler.InitializeErrorLog(Pelvera.PELMEDOR.Common.CommonAppDataPath + "\Log")

                Try
                    ' Argument 0 is the executable path, so the task name is argument 1 and the
                    ' run-now marker is argument 2.
                    If Environment.GetCommandLineArgs().Length > 1 Then
                        If Environment.GetCommandLineArgs()(1).Length > 0 Then
                            ReportScheduler.TaskName = Environment.GetCommandLineArgs()(1).ToString()
                        Else
                            ' An empty argument 1 is only logged; TaskName keeps whatever value it
                            ' already had.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("Power Reports - Application Events", "MyApplication_Startup()" + "Command line argument(1) is empty", "Schedule exit due to some problem in reading task name")
                        End If

                        If Environment.GetCommandLineArgs().Length > 2 Then
                            If Environment.GetCommandLineArgs()(2).Length > 0 Then
                                ' Only the exact text "0" means a scheduled run; any other
                                ' non-empty text means run now, and a missing or empty argument
                                ' also counts as scheduled.
                                If Environment.GetCommandLineArgs()(2).ToString() = "0" Then
                                    ReportScheduler.IsRunNow = False
                                Else
                                    ReportScheduler.IsRunNow = True
                                End If
                            Else
                                ReportScheduler.IsRunNow = False
                            End If
                        Else
                            ReportScheduler.IsRunNow = False
                        End If
                    Else
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("Power Reports - Application Events", "MyApplication_Startup()" + "Command line argument length is 0", "Task parameters should not be empty. Unable to find any running task.")
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("Power Reports - Application Events", "MyApplication_Startup()", "Task parameters should not be empty." + "Unable to find any running task")
                    ' After this call clears IsExportRunning, startup still continues with the
                    ' table-name and licence steps below.
                    MyApplication_Shutdown(Me, New EventArgs())

                End Try

                ReportScheduler.LastRunStart = Pelvera.PELMEDOR.Common.FormatDateTime(CStr(Date.Now))
                ' With a start time of 14:05:09, the time part of the folder name becomes
                ' 14.05.09.
                ReportScheduler.RunDateFolderName = ReportScheduler.LastRunStart.ToString("yyyy-MM-dd HH.mm.ss")
                'Create the task table name based on the current date time.
                ReportScheduler.DatabaseName = Pelvera.PELMEDOR.Common.AppDatabaseName
                'Added for Serial Run purpose
                If ReportScheduler.IsRunNow Then
                    ' A task "Daily" run now gives "DailyRN" followed by the folder name, so
                    ' run-now tables never share a name with scheduled ones started at the same
                    ' second.
                    Pelvera.PELMEDOR.Common.TaskTableName = ReportScheduler.TaskName + "RN" + ReportScheduler.RunDateFolderName
                Else
                    Pelvera.PELMEDOR.Common.TaskTableName = ReportScheduler.TaskName + ReportScheduler.RunDateFolderName
                End If
                ' ReplaceChar_PP returns an empty string for empty input, so this guard only skips
                ' the call.
                If Common.TaskTableName <> "" Then
                    ' The space, dashes and dots from the folder name are encoded, for example a
                    ' space becomes x0020 and a dash becomes x002D.
                    Common.TaskTableName = Me.ReplaceChar_PP(Common.TaskTableName)
                End If

                Pelvera.PELMEDOR.Common.CheckOrReplaceSpecialCharacters(ReportScheduler.DatabaseName, True)

                ' When CheckLicense fails, the handler returns without setting IsExportRunning,
                ' and Shutdown is called directly instead of setting e.Cancel.
                If Not ReportScheduler.CheckLicense() Then

                    ReportScheduler.IsPrintOnly = ReportScheduler.RetrieveEvaluationTime()
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("Power Reports - Application Events", "MyApplication_Startup()", "Evaluation period has expired. Please activate the product to proceed.")
                    ReportScheduler.ShowRunningState()
                    MyApplication_Shutdown(Me, New EventArgs())
                    Return

                Else

                    ReportScheduler.ShowCompletedState()

                End If

                ' Reached only after the licence check passes; the Shutdown handler resets this
                ' flag to False.
                ReportScheduler.IsExportRunning = True

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Power Reports - Application Events", "MyApplication_Startup()", ex.Message)

            End Try
        End Sub

        ''' <summary>
        ''' Method to replace the characters that are not letters or digits with their hexadecimal codes
        ''' </summary>
        ''' <param name="strInput">Represents the task table name</param>
        ''' <returns>Encoded task table name</returns>
        ''' <remarks></remarks>
        Private Function ReplaceChar_PP(ByVal strInput As String) As String
            Dim strOut As String = ""

            ' Only ASCII letters and digits pass through unchanged; every other character,
            ' including accented letters, is encoded.
            Dim allowedCharacters() As String = {"q", "w", "e", "r", "t", "y", "u", "i", "o", "p", "a", "s", "d", "f", "g", "h", "j", "k", _
             "l", "z", "x", "c", "v", "b", "n", "m", "0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "Q", "W", "E", "R", "T", _
             "Y", "U", "I", "O", "P", "A", "S", "D", "F", "G", "H", "J", "K", "L", "Z", "X", "C", "V", "B", "N", "M"}

            ' The string is converted implicitly into its characters.
            Dim cArray() As Char = strInput
            Dim list As List(Of String)
            Dim cOut As String = ""
            Dim strHexNum As String
            list = New List(Of String)()
            list.AddRange(allowedCharacters)
            For Each cVal As Char In cArray
                ' The Char is compared as a one-character String against the allowed list.
                If Not list.Contains(cVal) Then
                    Dim intNum As Integer
                    intNum = Convert.ToInt32(cVal)
                    ' The hex code is not zero-padded, so "_" (5F) becomes x005F and a character
                    ' with code 100 in hex becomes x00100.
                    strHexNum = String.Format("{0:X}", intNum)
                    strOut = String.Format("{0}x00{1}", strOut, strHexNum)

                Else
                    strOut = String.Format("{0}{1}", strOut, cVal)

                End If
            Next
            ' Output is built by repeated String.Format, so each character costs a new string.
            Return strOut
        End Function

        ''' <summary>
        ''' Disposing event to dispose all the resources.
        ''' </summary>
        ''' <param name="sender">Represents the source of the event</param>
        ''' <param name="e">Represents the parameter for the shutdown event.</param>
        ''' <remarks></remarks>
        Private Sub MyApplication_Shutdown(sender As Object, e As EventArgs) Handles MyBase.Shutdown
            ' The Startup handler also calls this directly, so it can run more than once in a
            ' single session.
            Try

            Catch exp As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Power Reports - Application Events", "MyApplication_Startup()", exp.Message)

            End Try
            ' Resetting the flag sits outside the Try, so it is reached on every call.
            ReportScheduler.IsExportRunning = False

        End Sub

    End Class

End Namespace
