''' <summary>
''' The SQL Server stand-in (bin/SqlServerStandIn.exe) for the tests: started when it is not yet
''' listening on SPFR_SQL_PORT (1433), with the login SPFR_SQL_USER/SPFR_SQL_PASSWORD (default spfr/spfr).
''' </summary>
Friend Module SqlServerStandIn
    Public ReadOnly User As String = If(Environment.GetEnvironmentVariable("SPFR_SQL_USER"), "spfr")
    Public ReadOnly Password As String = If(Environment.GetEnvironmentVariable("SPFR_SQL_PASSWORD"), "spfr")
    Public ReadOnly Port As Integer = CInt(If(Environment.GetEnvironmentVariable("SPFR_SQL_PORT"), "1433"))
    ''' <summary>The server name that the settings give: 127.0.0.1, with the port where it is not 1433.</summary>
    Public ReadOnly ServerName As String = "127.0.0.1" & If(Port = 1433, "", "," & Port)
    Public ReadOnly BinFolder As String = Path.GetDirectoryName(New Uri(GetType(SqlServerStandIn).Assembly.CodeBase).LocalPath)

    ''' <summary>
    ''' Saves the SQL Server settings as the settings dialog does (ServerSettings.xml and the
    ''' profile of the SQL login), then starts the stand-in.
    ''' </summary>
    Public Sub Use(ByVal root As String)
        Assert.True(Common.WriteServerSettingsintoXML("", Nothing, 1, ServerName, "SQL Authentication", User, Password))
        Start(root)
    End Sub

    Public Sub Start(ByVal root As String)
        If IsListening(Port) Then Return
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(BinFolder, "SqlServerStandIn.exe") & """") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        start.EnvironmentVariables("SPFR_SQL_DATA") = Path.Combine(root, "sqldata")
        ' Its output is drained here, so that it does not hold the test runner's output open.
        Dim server As Process = Process.Start(start)
        server.BeginOutputReadLine()
        server.BeginErrorReadLine()
        For attempt As Integer = 1 To 50
            If IsListening(Port) Then Return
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
        settings.Rows.Add(ServerName, "SQL Authentication", User)
        Directory.CreateDirectory(Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings")
        settings.WriteXml(Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml")
    End Sub

    Public Function IsListening(ByVal port As Integer) As Boolean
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
