''' <summary>
''' UninstallWizard: the uninstall wizard's own window (UninstallWizard.MainForm with CleanupOptionsView),
''' its options ticked and Finish clicked as a user does. The SQL Server stand-in holds the
''' application's database; the MsiExec stand-in records what Windows Installer is asked.
''' </summary>
Public Class UninstallWizardTests
    ''' <summary>
    ''' One fixed folder under the temp path is shared by both tests and kept between runs.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "spfr-UninstallWizard-tests")
    ''' <summary>
    ''' This database name is used only by this test, so dropping it touches no other data.
    ''' </summary>
    Private Const AppDatabase As String = "SharePointFarmReporterData-Tests003"

    <Fact>
    Public Sub CleanupRemovesTasksHistoryLogsAndTheApplicationDatabase()
        Dim dataPath As String = Path.Combine(Root, "SharePoint Farm Reporter")
        Dim settings As String = dataPath & "\SharePoint Farm Reporter Settings"
        Common.CommonAppDataPath = dataPath
        ' Both the common data path and the application data directory point at the same folder,
        ' which is the folder the cleanup works on.
        ApplicationState.AppDataDirectory = dataPath
        SqlServerStandIn.Start(Root)
        SqlServerStandIn.WriteServerSettings()
        ' The test tries UpdateProfile first and adds the profile only if that returns False, so a
        ' rerun does not add a second one.
        If Not ProfileManagerClass.UpdateProfile(SqlServerStandIn.User, SqlServerStandIn.Password) Then ProfileManagerClass.AddProfile(SqlServerStandIn.User, SqlServerStandIn.Password)
        ' The database is created only when it is absent, so a rerun that left it behind still
        ' works.
        If Not Data.DoesDatabaseExists(AppDatabase) Then Assert.True(Data.CreateDatabase(AppDatabase))
        Dim cn As SqlConnection = Data.OpenConnection(AppDatabase)
        Data.ExecuteQuery("CREATE TABLE TaskDetailsTable ([TaskName] nvarchar(255))", cn)
        cn.Close()
        File.WriteAllText(settings & "\TaskProperties.xml", "<NewDataSet />")
        Directory.CreateDirectory(settings & "\TaskHistory\Weekly\2026-01-01 10.00.00")
        File.WriteAllText(settings & "\TaskHistory\Weekly\2026-01-01 10.00.00\TaskHistory.xml", "<NewDataSet />")
        Directory.CreateDirectory(dataPath & "\Log")
        Directory.CreateDirectory(dataPath & "\Export\Weekly")

        Using wizard As New UninstallWizard.MainForm()
            wizard.Show()
            ' Only CleanupWorkerFilesOption is ticked. The expected result is that the database,
            ' the task properties, the history and the log are removed, while ServerSettings.xml
            ' and the Export folder stay.
            Check(wizard, "CleanupWorkerFilesOption")
            Click(wizard, "FinishButton")
        End Using

        Assert.False(Data.DoesDatabaseExists(AppDatabase))
        Assert.False(File.Exists(settings & "\TaskProperties.xml"))
        Assert.False(Directory.Exists(settings & "\TaskHistory"))
        Assert.False(Directory.Exists(dataPath & "\Log"))
        ' WriteServerSettings wrote this file earlier in the test, and the cleanup is expected to
        ' keep it.
        Assert.True(File.Exists(settings & "\ServerSettings.xml"))
        ' Exported reports were not chosen.
        Assert.True(Directory.Exists(dataPath & "\Export\Weekly"))
    End Sub

    ''' <summary>
    ''' The program from its entry point: startup, the wizard, Finish with uninstall chosen, and the
    ''' shutdown that starts MsiExec.exe. Startup makes the Desktop the working folder, and MsiExec.exe
    ''' is found there, so the Desktop is the output folder here.
    ''' </summary>
    <Fact>
    Public Sub UninstallStartsWindowsInstaller()
        Dim requests As String = Path.Combine(Root, "requests.log")
        Directory.CreateDirectory(Root)
        ' Clearing the request log first means the final assertion sees only this run's requests.
        File.Delete(requests)
        Environment.SetEnvironmentVariable("SPFR_REQUEST_LOG", requests)
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", SqlServerStandIn.BinFolder)
        ' Startup changes the current directory, so it is saved here and restored in Finally for
        ' the tests that follow.
        Dim workingFolder As String = Environment.CurrentDirectory
        Try
            Dim failure As Exception = Nothing
            ' The entry point runs on its own STA thread because Windows Forms needs STA. The
            ' thread is a background thread so it cannot keep the test process alive, and any
            ' exception is kept in failure.
            Dim program As New Threading.Thread(Sub()
                                          Try
                                              GetType(UninstallWizard.MainForm).Assembly.EntryPoint.Invoke(Nothing, New Object() {New String() {}})
                                          Catch ex As Exception
                                              failure = ex
                                          End Try
                                      End Sub)
            program.IsBackground = True
            program.SetApartmentState(Threading.ApartmentState.STA)
            program.Start()
            Dim wizard As Form = Nothing
            ' The loop polls up to 150 times at 200 ms, about 30 seconds, until the form has a
            ' window handle or the program thread has failed.
            For attempt As Integer = 1 To 150
                wizard = System.Windows.Forms.Application.OpenForms.OfType(Of UninstallWizard.MainForm)().FirstOrDefault()
                If failure IsNot Nothing OrElse (wizard IsNot Nothing AndAlso wizard.IsHandleCreated) Then Exit For
                Threading.Thread.Sleep(200)
            Next
            Assert.Null(failure)
            Assert.NotNull(wizard)
            ' Invoke runs the clicks on the program thread, since controls may only be used from
            ' the thread that created them.
            wizard.Invoke(Sub()
                              Check(wizard, "UninstallProductOption")
                              Click(wizard, "FinishButton")
                          End Sub)
            Assert.True(program.Join(60000), "the wizard did not end")
        Finally
            Environment.CurrentDirectory = workingFolder
        End Try
        ' The request log separates the program name from its arguments with a tab.
        Assert.Contains("MsiExec" & vbTab & "/uninstall {68EDF36B-F329-47A8-AC9E-C49119638126} /qr", File.ReadAllText(requests))
    End Sub

    Private Shared Sub Check(ByVal wizard As Form, ByVal optionName As String)
        ' Find searches all child controls; Single fails unless exactly one control has that name,
        ' and the cast fails if it is not a CheckBox.
        CType(wizard.Controls.Find(optionName, True).Single(), CheckBox).Checked = True
    End Sub

    Private Shared Sub Click(ByVal wizard As Form, ByVal buttonName As String)
        ' PerformClick raises the button's Click event as a user's click would.
        CType(wizard.Controls.Find(buttonName, True).Single(), Button).PerformClick()
    End Sub
End Class
