''' <summary>
''' Part 002: SharePointFarmReporterProfileManager.exe run as a process, the way
''' Common.LaunchNewProcess starts it: "&lt;name&gt; &lt;details&gt;", exit code 1 on success.
''' </summary>
Public Class ProfileManagerTests
    Private Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "spfr-002-tests")

    <Fact>
    Public Sub ProfileIsCreatedThenUpdated()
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
        Assert.Equal(0, RunProfileManager(name))
        Assert.False(ProfileManagerClass.IsProfileExists(name))
    End Sub

    ''' <summary>The profile of the SQL login that ServerSettings.xml names is what OpenConnection logs in with.</summary>
    <Fact>
    Public Sub OpenConnectionUsesTheSavedProfile()
        Common.CommonAppDataPath = Path.Combine(Root, "SharePoint Farm Reporter")
        SqlServerStandIn.Start(Root)
        SqlServerStandIn.WriteServerSettings()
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
        Dim start As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(start)
            Assert.True(p.WaitForExit(120000), "profile manager did not end")
            Return p.ExitCode
        End Using
    End Function
End Class

''' <summary>
''' The SQL Server stand-in (bin/SqlServerStandIn.exe) for the tests of the programs: started when
''' it is not yet listening, with the login SPFR_SQL_USER/SPFR_SQL_PASSWORD (default spfr/spfr).
''' </summary>
Friend Module SqlServerStandIn
    Public ReadOnly User As String = If(Environment.GetEnvironmentVariable("SPFR_SQL_USER"), "spfr")
    Public ReadOnly Password As String = If(Environment.GetEnvironmentVariable("SPFR_SQL_PASSWORD"), "spfr")
    Public ReadOnly BinFolder As String = Path.GetDirectoryName(New Uri(GetType(SqlServerStandIn).Assembly.CodeBase).LocalPath)

    Public Sub Start(ByVal root As String)
        Dim port As Integer = CInt(If(Environment.GetEnvironmentVariable("SPFR_SQL_PORT"), "1433"))
        If IsListening(port) Then Return
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(BinFolder, "SqlServerStandIn.exe") & """") With {.UseShellExecute = False}
        start.EnvironmentVariables("SPFR_SQL_DATA") = Path.Combine(root, "sqldata")
        Process.Start(start)
        For attempt As Integer = 1 To 50
            If IsListening(port) Then Return
            Threading.Thread.Sleep(200)
        Next
        Assert.True(False, "SQL Server stand-in did not start")
    End Sub

    ''' <summary>ServerSettings.xml under Common.CommonAppDataPath: this machine, SQL authentication, the stand-in's login.</summary>
    Public Sub WriteServerSettings()
        Dim settings As New DataTable("ServerParameters")
        For Each column As String In New String() {"Server Name", "Authentication Mode", "Username"}
            settings.Columns.Add(column)
        Next
        settings.Rows.Add("127.0.0.1", "SQL Authentication", User)
        Directory.CreateDirectory(Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings")
        settings.WriteXml(Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml")
    End Sub

    Private Function IsListening(ByVal port As Integer) As Boolean
        Try
            Using client As New TcpClient()
                client.Connect("127.0.0.1", port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function
End Module
