''' <summary>
''' PelveraPELMEDOR (Pelvera.PELMEDOR) through its own calls: configuration, profiles, ServerSettings.xml,
''' and the application database on the SQL Server stand-in (bin/SqlServerStandIn.exe, started
''' here when it is built and not yet listening; login SPFR_SQL_USER/SPFR_SQL_PASSWORD, default spfr).
''' </summary>
Public Class PELMEDORTests
    ''' <summary>
    ''' Every test of this class works under this temp folder.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "spfr-PelveraPELMEDOR-tests")
    ''' <summary>
    ''' The environment variables override the default login when set.
    ''' </summary>
    Private Shared ReadOnly SqlUser As String = If(Environment.GetEnvironmentVariable("SPFR_SQL_USER"), "spfr")
    Private Shared ReadOnly SqlPassword As String = If(Environment.GetEnvironmentVariable("SPFR_SQL_PASSWORD"), "spfr")
    ''' <summary>
    ''' The database tests call CheckAndCreateDatabaseAndCommonTables on this name again and again,
    ''' so that call must cope with the database and tables already being there.
    ''' </summary>
    Private Const TestDatabase As String = "SharePointFarmReporterData-Tests006"

    ''' <summary>
    ''' Each test gets a new instance, so Common's shared paths are pointed back at the test folders
    ''' before every test, and the settings folder is made to exist first.
    ''' </summary>
    Public Sub New()
        Common.CommonApplicationPath = Path.Combine(Root, "Pelvera", "SharePoint Farm Reporter")
        Common.ConfigurationFilePath = Path.Combine(Common.CommonApplicationPath, "SharePoint Farm Reporter Configuration.xml")
        Common.CommonAppDataPath = Path.Combine(Root, "SharePoint Farm Reporter")
        Directory.CreateDirectory(Common.CommonApplicationPath)
        Directory.CreateDirectory(Path.Combine(Common.CommonAppDataPath, "SharePoint Farm Reporter Settings"))
    End Sub

    <Fact>
    Public Sub ConfigurationFileNamesTheDataFolder()
        ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppDataPath = Path.Combine(Root, "Data")
        ProductConfiguration.ConfigurationManager.Serialize()
        ' The configured folder comes back with "SharePoint Farm Reporter" appended: Root\Data
        ' becomes Root\Data\SharePoint Farm Reporter.
        Assert.Equal(Path.Combine(Root, "Data", "SharePoint Farm Reporter"), Common.RetrieveDataFromConfiguration())
        Assert.Equal("", Common.dataRetrievalError)
    End Sub

    <Fact>
    Public Sub UnreadableConfigurationFileIsReported()
        ' Malformed XML must not throw; the failure is expected in dataRetrievalError instead. The
        ' file is deleted afterwards so other tests write a fresh one.
        File.WriteAllText(Common.ConfigurationFilePath, "<Configuration><broken>")
        Common.RetrieveDataFromConfiguration()
        Assert.NotEqual("", Common.dataRetrievalError)
        File.Delete(Common.ConfigurationFilePath)
    End Sub

    <Fact>
    Public Sub ProfileIsSavedAndReadBack()
        ' A GUID name makes sure the profile is new, so AddProfile creates it rather than finding
        ' an existing one.
        Dim name As String = "spfr-test-" & Guid.NewGuid().ToString("N")
        Assert.True(ProfileManagerClass.AddProfile(name, "first secret"))
        Assert.True(ProfileManagerClass.IsProfileExists(name))
        Assert.Equal("first secret", CType(ProfileManagerClass.GetNetworkCredential(name), NetworkCredential).Password)
        Assert.True(ProfileManagerClass.UpdateProfile(name, "second secret"))
        Assert.Equal("second secret", CType(ProfileManagerClass.GetNetworkCredential(name), NetworkCredential).Password)
    End Sub

    <Fact>
    Public Sub ServerSettingsAreWrittenAndReadBack()
        Dim file As String = Path.Combine(Root, "ServerSettings-roundtrip.xml")
        IO.File.Delete(file)
        ' The date carries seconds, so the round trip is checked to the second.
        Dim truncated As New Date(2026, 1, 2, 3, 4, 5)
        ' A directory account that no stored profile holds, so its password reads back empty.
        Dim directoryUser As String = "cn=" & Guid.NewGuid().ToString("N")
        Assert.True(Common.WriteServerSettingsintoXML(file, Nothing, 1, "127.0.0.1", "SQL Authentication", SqlUser, SqlPassword, "/tmp/exports", "CSV", "127.0.0.1", "Specific user account", directoryUser, "", 5, truncated, True, "smtp.local", "sender@example.com", "http://farm/Shared Documents", "XLSX", "Overwrite"))
        ' Fifteen string slots for the ByRef outputs. Days, truncation date and the disabled flag
        ' come between slot 9 and slot 10, in the same positions as in the write call.
        Dim v As String() = Enumerable.Repeat("", 15).ToArray()
        Dim days As Integer, lastTruncation As Date, disabled As Boolean
        Assert.True(Common.GetServerSettingsfromXML(file, v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8), v(9), days, lastTruncation, disabled, v(10), v(11), v(12), v(13), v(14)))
        ' The expected values follow the write call's arguments in order, leaving out 5, the date
        ' and True; slot 9 is the directory password written as "".
        Assert.Equal(New String() {"127.0.0.1", "SQL Authentication", SqlUser, SqlPassword, "/tmp/exports", "CSV", "127.0.0.1", "Specific user account", directoryUser, "", "smtp.local", "sender@example.com", "http://farm/Shared Documents", "XLSX", "Overwrite"}, v)
        Assert.Equal(5, days)
        Assert.Equal(truncated, lastTruncation)
        Assert.True(disabled)
    End Sub

    <Fact>
    Public Sub ConnectionOpensWithTheStoredProfile()
        SqlServerStandIn.Use(Root)
        Dim cn As SqlConnection = Data.OpenConnection("master")
        Assert.NotNull(cn)
        Assert.Equal(ConnectionState.Open, cn.State)
        ' A scalar query on the opened connection proves it is usable, not only open.
        Assert.Equal(1, CInt(Data.ExecuteScalar("SELECT 1", cn)))
        cn.Close()
    End Sub

    <Fact>
    Public Sub ApplicationDatabaseAndCommonTablesAreCreated()
        SqlServerStandIn.Use(Root)
        Call New DataTableOperations().CheckAndCreateDatabaseAndCommonTables(TestDatabase)
        Assert.True(Data.DoesDatabaseExists(TestDatabase))
        Dim cn As SqlConnection = Data.OpenConnection(TestDatabase)
        ' These four common tables must exist after the create call.
        For Each table As String In New String() {"TaskDetailsTable", "UserPermErrorTable", "FilterTable", "ReportCustomizeTable"}
            Assert.True(Data.DoesTableExistsInDatabase(cn, table), table)
        Next
        cn.Close()
    End Sub

    <Fact>
    Public Sub ReportTableIsCreatedAndCleared()
        SqlServerStandIn.Use(Root)
        Call New DataTableOperations().CheckAndCreateDatabaseAndCommonTables(TestDatabase)
        Dim cn As SqlConnection = Data.OpenConnection(TestDatabase)
        ' The table is created from a report name, category and table name; the insert below fills
        ' three of its columns.
        DataTableOperations.CreateRequestedDatabaseTable(cn, "List Summary", "List", "ListSummaryTable")
        Assert.True(Data.DoesTableExistsInDatabase(cn, "ListSummaryTable"))
        Assert.True(Data.ExecuteQuery("INSERT INTO ListSummaryTable ([Web URL], [List Name], [Number of Items]) VALUES ('http://farm/site', 'Documents', 3)", cn))
        Assert.Equal(1, CInt(Data.ExecuteScalar("SELECT COUNT(*) FROM ListSummaryTable", cn)))
        DataTableOperations.ClearRequestedTable(cn, "ListSummaryTable")
        Assert.Equal(0, CInt(Data.ExecuteScalar("SELECT COUNT(*) FROM ListSummaryTable", cn)))
        cn.Close()
    End Sub

    <Fact>
    Public Sub ListHitsTableIsClearedWithItsUrlList()
        SqlServerStandIn.Use(Root)
        Call New DataTableOperations().CheckAndCreateDatabaseAndCommonTables(TestDatabase)
        Dim cn As SqlConnection = Data.OpenConnection(TestDatabase)
        DataTableOperations.CreateRequestedDatabaseTable(cn, "List Hits", "List", "ListHitsTable")
        Assert.True(Data.ExecuteQuery("INSERT INTO ListOfURL ([URL], [AbsoluteUrl]) VALUES ('/site', 'http://farm/site')", cn))
        ' Clearing ListHitsTable also has to empty ListOfURL, which the next line checks.
        Assert.True(DataTableOperations.ClearRequestedTable(cn, "ListHitsTable"))
        Assert.Equal(0, CInt(Data.ExecuteScalar("SELECT COUNT(*) FROM ListOfURL", cn)))
        cn.Close()
    End Sub

    <Fact>
    Public Sub LastMonthEndsAtTheEndOfItsLastDay()
        ' CollectDataFor is shared state, so it is saved and put back right after the call.
        Dim previous As String = Common.CollectDataFor
        Dim startDate, endDate As DateTime
        Common.CollectDataFor = "Last Month"
        CommonFunctions.FindStartAndEndDate(startDate, endDate)
        Common.CollectDataFor = previous
        ' Worked case: on 15 March, start is 1 February 00:00:00 and end is 1 March minus one
        ' second, the last second of February.
        Dim firstOfThisMonth As New Date(Now.Year, Now.Month, 1)
        Assert.Equal(firstOfThisMonth.AddMonths(-1), startDate)
        Assert.Equal(firstOfThisMonth.AddSeconds(-1), endDate)
    End Sub

    <Fact>
    Public Sub SpecialCharactersAreFoundAndReplaced()
        Dim name As String = "Farm|Reports"
        ' name is passed ByRef. True asks for replacement; the call returns True when a special
        ' character was found, and "|" becomes "_".
        Assert.True(Common.CheckOrReplaceSpecialCharacters(name, True))
        Assert.Equal("Farm_Reports", name)
    End Sub
End Class
