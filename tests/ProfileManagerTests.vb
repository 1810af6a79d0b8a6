''' <summary>
''' MyServices: SharePointFarmReporterProfileManager.exe run as a process, the way
''' Common.LaunchNewProcess starts it: "&lt;name&gt; &lt;details&gt;", exit code 1 on success.
''' </summary>
Public Class ProfileManagerTests
    ''' <summary>
    ''' Shared working folder under the temp directory. Only OpenConnectionUsesTheSavedProfile uses
    ''' it, both as the root given to SqlServerStandIn.Start and as the base of CommonAppDataPath.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "spfr-MyServices-tests")

    <Fact>
    Public Sub ProfileIsCreatedThenUpdated()
        ' A new GUID in "N" form (32 hex digits, no hyphens) gives each run its own profile name,
        ' so the first call really creates the profile and the second really updates it.
        Dim name As String = "spfr-pm-" & Guid.NewGuid().ToString("N")
        Assert.Equal(1, RunProfileManager(name, "first"))
        Assert.True(ProfileManagerClass.IsProfileExists(name))
        Assert.Equal("first", CType(ProfileManagerClass.GetNetworkCredential(name), NetworkCredential).Password)
        Assert.Equal(1, RunProfileManager(name, "second"))
        Assert.Equal("second", CType(ProfileManagerClass.GetNetworkCredential(name), NetworkCredential).Password)
    End Sub

    <Fact>
    Public Sub WrongArgumentCountFails()
        Dim name As String = "spfr-pm-" & Guid.NewGuid().ToString("N")
        ' The name without details is one argument too few: the process must end with 0 and must
        ' not create the profile.
        Assert.Equal(0, RunProfileManager(name))
        Assert.False(ProfileManagerClass.IsProfileExists(name))
    End Sub

    ''' <summary>The profile of the SQL login that ServerSettings.xml names is what OpenConnection logs in with.</summary>
    <Fact>
    Public Sub OpenConnectionUsesTheSavedProfile()
        Common.CommonAppDataPath = Path.Combine(Root, "SharePoint Farm Reporter")
        SqlServerStandIn.Start(Root)
        SqlServerStandIn.WriteServerSettings()
        ' Saving a wrong password first shows that OpenConnection logs in with the saved profile.
        ' The connection must then come back as Nothing or as not open.
        Assert.Equal(1, RunProfileManager(SqlServerStandIn.User, "not the password"))
        Dim refused As SqlConnection = Data.OpenConnection("master")
        Assert.True(refused Is Nothing OrElse refused.State <> ConnectionState.Open)
        Assert.Equal(1, RunProfileManager(SqlServerStandIn.User, SqlServerStandIn.Password))
        Dim cn As SqlConnection = Data.OpenConnection("master")
        Assert.NotNull(cn)
        Assert.Equal(ConnectionState.Open, cn.State)
        cn.Close()
    End Sub

    Private Shared Function RunProfileManager(ByVal ParamArray args() As String) As Integer
        Dim exe As String = Path.Combine(SqlServerStandIn.BinFolder, "SharePointFarmReporterProfileManager.exe")
        ' Every argument, and the exe path, is wrapped in double quotes, so a value with spaces
        ' such as "not the password" reaches the process as one argument.
        Dim start As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(start)
            ' Waits at most 120000 ms, so a hung process fails the test instead of blocking it.
            ' ExitCode is read only after the process has ended.
            Assert.True(p.WaitForExit(120000), "profile manager did not end")
            Return p.ExitCode
        End Using
    End Function
End Class
