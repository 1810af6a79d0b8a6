''' <summary>
''' The start of the main program (AboutDialogs, SharePointFarmReporter.exe) through its own steps, in the
''' order My.MyApplication and MainForm2 run them: configuration, the evaluation check (licensing
''' stand-in), the splash, the application files, the data folders, then the server settings and
''' the application database on the SQL Server stand-in (bin/SqlServerStandIn.exe, started here
''' when it is not yet listening; login SPFR_SQL_USER/SPFR_SQL_PASSWORD, default spfr/spfr).
''' </summary>
Public Class MainProgramTests
    Private Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "spfr-AboutDialogs-tests")
    Private Shared ReadOnly SqlUser As String = If(Environment.GetEnvironmentVariable("SPFR_SQL_USER"), "spfr")
    Private Shared ReadOnly SqlPassword As String = If(Environment.GetEnvironmentVariable("SPFR_SQL_PASSWORD"), "spfr")

    <Fact>
    Public Sub StartCreatesFilesAndApplicationDatabase()
        ' Configuration, as MyApplication_Startup sets it (the folders moved under the test root).
        Common.InitializeApplicationInfo()
        Common.CommonApplicationPath = Path.Combine(Root, "Pelvera", "SharePoint Farm Reporter")
        Common.ConfigurationFilePath = Path.Combine(Common.CommonApplicationPath, "SharePoint Farm Reporter Configuration.xml")
        Directory.CreateDirectory(Common.CommonApplicationPath)
        If Directory.Exists(Path.Combine(Root, "Data")) Then Directory.Delete(Path.Combine(Root, "Data"), True)
        ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppDataPath = Path.Combine(Root, "Data")
        ProductConfiguration.ConfigurationManager.Serialize()
        Common.CommonAppDataPath = Common.RetrieveDataFromConfiguration()
        Assert.Equal("", Common.dataRetrievalError)
        Assert.Equal(Path.Combine(Root, "Data", "SharePoint Farm Reporter"), Common.CommonAppDataPath)

        ' The evaluation check lets an evaluation copy start, and the splash says so.
        Assert.True(Common.InitializeEvalCheck(False))
        Assert.Equal("1", Common.Product._licenseType)
        Using splash As New AboutDialogs.HelpAbout()
            splash.SetLicenseText()
            Assert.Contains("(" & Common.Product._licenseDisplayName & ")", splash.Controls.Find("lblLicenceTo", True)(0).Text)
            Assert.True(Common.CreateApplicationFiles(splash))
        End Using

        ' MainForm2.Load: the data folders, then the server settings as the first start asks for them.
        AppMessages.AppRuntimeHelpers.InitializeApplication()
        Assert.True(Directory.Exists(Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings")))
        SqlServerStandIn.Start(Root)
        Assert.True(AboutDialogs.ServerSettingsForm.SaveSettings(SqlServerStandIn.ServerName, "SQL Authentication", SqlUser, SqlPassword))

        Assert.True(Data.DoesDatabaseExists(Common.AppDatabaseName, False, ""))
        Using connection = Data.OpenConnection(Common.AppDatabaseName, False, "", "MainProgramTests")
            For Each table As String In New String() {"FilterTable", "ReportCustomizeTable", "TaskDetailsTable", "UserPermErrorTable"}
                Assert.True(Data.DoesTableExistsInDatabase(connection, table, "MainProgramTests"), table)
            Next
        End Using
    End Sub
End Class
