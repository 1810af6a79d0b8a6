' Sets up application paths and configuration at startup, then decides whether the application may
' start, and writes an end entry to the error log at shutdown. Startup sets the working folder and
' data paths in order, then reads the data folder path from configuration. A retrieval error, a
' failed evaluation check or failed file creation cancels startup. In each branch the splash form
' is closed and disposed.
Namespace My

    Partial Friend Class MyApplication

        Private Sub MyApplication_Shutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shutdown
            Try
                ' If writing the end entry throws, the exception message is written through the
                ' same log writer instead.
                Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("App End", "", "")
            Catch ex As Exception
                Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("Mainform_MyApplication_Shutdown", "MyApplication_Shutdown()", ex.Message)
            End Try
        End Sub

        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            ' Points the working directory at the executable's folder so relative paths resolve
            ' there, not wherever the process was launched from.
            System.Environment.CurrentDirectory = System.Windows.Forms.Application.StartupPath
            Pelvera.PELMEDOR.Common.InitializeApplicationInfo()
            ' The splash is created before any check, so every branch below must close and dispose
            ' it.
            Dim splash As New AboutDialogs.HelpAbout()
            Pelvera.PELMEDOR.Common.ProgramFilesPath = System.Windows.Forms.Application.StartupPath
            Pelvera.PELMEDOR.Common.CommonApplicationPath = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), "Pelvera\SharePoint Farm Reporter")
            Pelvera.PELMEDOR.Common.ConfigurationFilePath = System.IO.Path.Combine(Pelvera.PELMEDOR.Common.CommonApplicationPath, "SharePoint Farm Reporter Configuration.xml")
            Pelvera.PELMEDOR.Common.CommonAppDataPath = Pelvera.PELMEDOR.Common.RetrieveDataFromConfiguration()
            Dim success As Boolean
            ' Configuration errors come back as text in dataRetrievalError rather than as an
            ' exception, so a non-empty value is treated as fatal.
            If Not String.IsNullOrEmpty(Pelvera.PELMEDOR.Common.dataRetrievalError) Then
                System.Windows.Forms.MessageBox.Show(Pelvera.PELMEDOR.Common.Product._shortName & " is unable to proceed. " & vbCrLf & vbCrLf & "The following error occurred while retrieving application log folder path information:" & vbCrLf & Pelvera.PELMEDOR.Common.dataRetrievalError, Pelvera.PELMEDOR.Common.Product._shortName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand)
                ' Setting Cancel stops the application from starting, so the main form is never
                ' run.
                e.Cancel = True
                Return
            End If
            If Pelvera.PELMEDOR.Common.InitializeEvalCheck(False) Then
                ' Suspends redrawing of the splash while its text is set and files are created;
                ' passing 0 below releases the lock.
                AboutDialogs.GridDisplayFunctions2.LockWindowUpdate(splash.Handle.ToInt32())
                With splash
                    .SetLicenseText()
                    .Show()
                    .Refresh()
                End With
                success = Pelvera.PELMEDOR.Common.CreateApplicationFiles(splash)
                AboutDialogs.GridDisplayFunctions2.LockWindowUpdate(0L)
                ' Only a True result from file creation lets startup continue.
                If success Then
                    splash.Close()
                    splash.Dispose()
                    splash = Nothing
                Else
                    splash.Close()
                    splash.Dispose()
                    splash = Nothing
                    ' Guards allow MainForm to be Nothing; cleanup then cancels startup as in the
                    ' evaluation-failure branch.
                    If MainForm IsNot Nothing Then MainForm.Close()
                    If MainForm IsNot Nothing Then MainForm.Dispose()
                    MainForm = Nothing
                    e.Cancel = True
                End If
            Else
                splash.Close()
                splash.Dispose()
                splash = Nothing
                If MainForm IsNot Nothing Then MainForm.Close()
                e.Cancel = True
                If MainForm IsNot Nothing Then MainForm.Dispose()
                MainForm = Nothing
            End If
        End Sub

    End Class

End Namespace
