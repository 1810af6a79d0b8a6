' Stands in for the SharePoint server object model (Microsoft.SharePoint.Administration): the content databases
' that the code queries directly. When the farm loads, the tables AllDocs, AllDocVersions, EventCache and RecycleBin
' are written from the farm's data into one database per content database on the SQL Server stand-in.

Namespace Microsoft.SharePoint

    Friend Module ContentDatabaseWriter
        ''' <summary>Data Source from SPFR_SQL_SERVER (default 127.0.0.1), SQL login from SPFR_SQL_USER / SPFR_SQL_PASSWORD.</summary>
        Friend Function ConnectionString(database As String) As String
            Dim server = Environment.GetEnvironmentVariable("SPFR_SQL_SERVER")
            If String.IsNullOrEmpty(server) Then server = "127.0.0.1"
            Dim user = Environment.GetEnvironmentVariable("SPFR_SQL_USER")
            Dim b As New System.Data.SqlClient.SqlConnectionStringBuilder With {.DataSource = server, .InitialCatalog = database, .ConnectTimeout = 5}
            If String.IsNullOrEmpty(user) Then
                b.IntegratedSecurity = True
            Else
                b.UserID = user
                b.Password = If(Environment.GetEnvironmentVariable("SPFR_SQL_PASSWORD"), "")
            End If
            Return b.ConnectionString
        End Function

        Friend Sub WriteAll(farm As XElement)
        End Sub
    End Module

End Namespace
