' Stands in for the SharePoint server object model (Microsoft.SharePoint.Administration): the content databases
' that the code queries directly. When the farm loads (and after each save), the tables AllDocs, AllDocVersions,
' EventCache, RecycleBin and Webparts (a page's <WebPart Size>) are written from the farm's data into one database per <ContentDatabase Name> on the
' SQL Server stand-in. Server: SPFR_SQL_SERVER, else the content database's Server attribute, else 127.0.0.1
' (SPFR_SQL_PORT adds a port); SQL login SPFR_SQL_USER / SPFR_SQL_PASSWORD (default spfr / spfr).
' When no server answers, nothing is written and the farm works on; SPFR_CONTENTDB_WRITE=0 turns the writing off.

Namespace Microsoft.SharePoint

    ''' <summary>
    ''' Copies the farm's XML into SQL Server, one database per content database element: WriteAll
    ''' walks those elements and hands each to Write, which first uses master to create the database
    ''' if needed, then rebuilds the tables and inserts rows for items, their web parts and
    ''' versions, recycle bin entries and item or file changes. If a database fails before any
    ''' connection opened, Unreachable is set and all later calls return at once; a failure after
    ''' connecting skips only that database.
    ''' </summary>
    Friend Module ContentDatabaseWriter
        Private Unreachable As Boolean

        Private Function Setting(name As String, fallback As String) As String
            Dim v = Environment.GetEnvironmentVariable(name)
            Return If(String.IsNullOrEmpty(v), fallback, v)
        End Function

        Friend Function ConnectionString(database As String, Optional server As String = Nothing) As String
            If server Is Nothing Then server = Root.Descendants("ContentDatabase").FirstOrDefault(Function(d) d.S("Name") = database)?.S("Server")
            Dim host = Setting("SPFR_SQL_SERVER", If(String.IsNullOrEmpty(server), "127.0.0.1", server))
            Dim port = Environment.GetEnvironmentVariable("SPFR_SQL_PORT")
            Dim b As New SqlConnectionStringBuilder With {
                .DataSource = If(String.IsNullOrEmpty(port), host, host & "," & port), .InitialCatalog = database,
                .UserID = Setting("SPFR_SQL_USER", "spfr"), .Password = Setting("SPFR_SQL_PASSWORD", "spfr"), .ConnectTimeout = 3}
            Return b.ConnectionString
        End Function

        Friend Sub WriteAll(farm As XElement)
            If Unreachable OrElse Environment.GetEnvironmentVariable("SPFR_CONTENTDB_WRITE") = "0" Then Return
            For Each db In farm.Descendants("ContentDatabase")
                Dim connected = False
                Try
                    Write(db, connected)
                Catch ex As Exception
                    Trace.WriteLine("SharePoint stand-in: content database " & db.S("Name") & " not written: " & ex.Message)
                    ' No server answered: the farm works on without its content databases, and tries no more.
                    Unreachable = Not connected
                    If Unreachable Then Return
                End Try
            Next
        End Sub

        Private ReadOnly Tables As String()() = {
            New String() {"AllDocs", "Id uniqueidentifier, SiteId uniqueidentifier, WebId uniqueidentifier, ListId uniqueidentifier, DirName nvarchar(256), LeafName nvarchar(128), Extension nvarchar(128), Type int, Size int, TimeCreated datetime, TimeLastModified datetime, SetupPathUser nvarchar(255), UIVersion int, DeleteTransactionId varbinary(16)"},
            New String() {"AllDocVersions", "Id uniqueidentifier, SiteId uniqueidentifier, UIVersion int, Size int, TimeCreated datetime, DeleteTransactionId varbinary(16)"},
            New String() {"EventCache", "Id int, EventTime datetime, SiteId uniqueidentifier, WebId uniqueidentifier, ListId uniqueidentifier, DocId uniqueidentifier, ItemId int, ItemName nvarchar(255), ItemFullUrl nvarchar(260), ModifiedBy nvarchar(255), EventType int"},
            New String() {"Webparts", "tp_ID uniqueidentifier, tp_SiteId uniqueidentifier, tp_PageUrlID uniqueidentifier, tp_Size int"},
            New String() {"RecycleBin", "Id uniqueidentifier, SiteId uniqueidentifier, WebId uniqueidentifier, DocId uniqueidentifier, ItemState int, ItemType int, Title nvarchar(255), DirName nvarchar(256), LeafName nvarchar(128), AuthorId int, DeleteUserId int, DeleteDate datetime, Size bigint"}}

        Private Sub Write(db As XElement, ByRef connected As Boolean)
            Dim name = db.S("Name")
            Using master As New SqlConnection(ConnectionString("master", db.S("Server")))
                master.Open()
                connected = True
                Using c As New SqlCommand("SELECT COUNT(*) FROM sys.databases WHERE name = @name", master)
                    c.Parameters.AddWithValue("@name", name)
                    If CInt(c.ExecuteScalar()) = 0 Then
                        Using cr As New SqlCommand("CREATE DATABASE [" & name.Replace("]", "]]") & "]", master)
                            cr.ExecuteNonQuery()
                        End Using
                    End If
                End Using
            End Using
            Using cn As New SqlConnection(ConnectionString(name, db.S("Server")))
                cn.Open()
                For Each t In Tables
                    Using c As New SqlCommand("SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = @t", cn)
                        c.Parameters.AddWithValue("@t", t(0))
                        If CInt(c.ExecuteScalar()) > 0 Then Exec(cn, "DROP TABLE " & t(0))
                    End Using
                    ' Unlike SharePoint, which keeps these tables and their full schemas itself,
                    ' each write drops and recreates them with only the columns listed in Tables,
                    ' so no row survives from one save to the next.
                    Exec(cn, "CREATE TABLE " & t(0) & " (" & t(1) & ")")
                Next
                Dim live = New Byte() {}, deleted = New Byte() {1}
                For Each siteE In db.Elements("Site")
                    Dim site As New SPSite(siteE, Nothing)
                    For Each it In siteE.Descendants("Item")
                        Dim web = it.Up("Web"), list = it.Up("List")
                        Dim full = ItemPath(it)
                        Dim dir = full.Substring(0, full.LastIndexOf("/"c)).Trim("/"c)
                        Dim leaf = it.S("Name", it.S("ID") & "_.000")
                        Dim id = site.IdOf(it)
                        Insert(cn, "AllDocs", id, site.ID, site.IdOf(web), If(list Is Nothing, CType(DBNull.Value, Object), site.IdOf(list)), dir, leaf, IO.Path.GetExtension(leaf).TrimStart("."c),
                               If(it.S("FileSystemObjectType") = "Folder", 1, 0), it.I("Length"), Dt(it, "Created"), Dt(it, "Modified"), it.S("Author"), VersionNumber(it.S("VersionLabel", "1.0")), live)
                        For Each wp In it.Elements("WebPart")
                            Insert(cn, "Webparts", site.IdOf(wp), site.ID, id, wp.I("Size"))
                        Next
                        For Each v In it.Elements("Version")
                            Insert(cn, "AllDocVersions", id, site.ID, VersionNumber(v.S("VersionLabel")), v.I("Size"), Dt(v, "Created"), live)
                        Next
                    Next
                    For Each rb In siteE.Elements("RecycleBinItem")
                        Dim r As New SPRecycleBinItem(site, rb)
                        Dim id = r.ID
                        Insert(cn, "AllDocs", id, site.ID, r.Web.ID, DBNull.Value, r.DirName, r.Title, IO.Path.GetExtension(r.Title).TrimStart("."c), 0, CInt(r.Size), Dt(rb, "Created"), r.DeletedDate, rb.S("Author"), 512, deleted)
                        Insert(cn, "RecycleBin", id, site.ID, r.Web.ID, id, CInt(r.ItemState), CInt(r.ItemType), r.Title, r.DirName, r.Title,
                               If(r.Author?.ID, 0), If(r.DeletedBy?.ID, 0), r.DeletedDate, r.Size)
                    Next
                    Dim n = 0
                    For Each chE In siteE.Elements("Change").Where(Function(x) x.S("ObjectType", "Item") = "Item" OrElse x.S("ObjectType") = "File")
                        n += 1
                        Dim ch = SPChange.Make(site, chE, n)
                        Dim itemE = If(ch.ListE Is Nothing, Nothing, ch.ListE.Descendants("Item").FirstOrDefault(Function(i) i.I("ID") = chE.I("Id") OrElse (chE.S("UniqueId") <> "" AndAlso i.G("UniqueId") = chE.G("UniqueId"))))
                        Dim leaf = If(itemE Is Nothing, chE.S("Name"), itemE.S("Name", itemE.S("Title")))
                        Dim full = If(itemE Is Nothing, "", ItemPath(itemE).Trim("/"c))
                        Insert(cn, "EventCache", n, ch.Time, site.ID, ch.WebId, ch.ListId, If(itemE Is Nothing, CObj(If(chE.S("UniqueId") = "", Guid.Empty, chE.G("UniqueId"))), site.IdOf(itemE)), chE.I("Id"), leaf, full,
                               If(itemE Is Nothing, chE.S("User"), itemE.S("Editor", itemE.S("Author"))), EventType(ch.ChangeType))
                    Next
                Next
            End Using
        End Sub

        ''' <summary>EventCache's event types: 4097 added, 8194 modified, 16388 deleted; other changes keep their number.</summary>
        Private Function EventType(t As SPChangeType) As Integer
            Select Case t
                Case SPChangeType.Add : Return 4097
                Case SPChangeType.Update : Return 8194
                Case SPChangeType.Delete : Return 16388
            End Select
            Return CInt(t)
        End Function

        ''' <summary>A version label as SharePoint numbers it: major * 512 + minor.</summary>
        Private Function VersionNumber(label As String) As Integer
            Dim p = label.Split("."c)
            Return CInt(Val(p(0))) * 512 + If(p.Length > 1, CInt(Val(p(1))), 0)
        End Function

        Private Function Dt(e As XElement, name As String) As Object
            Dim d = e.D(name)
            Return If(d = DateTime.MinValue, DBNull.Value, CObj(d))
        End Function

        Private Sub Exec(cn As SqlConnection, sql As String)
            Using c As New SqlCommand(sql, cn)
                c.ExecuteNonQuery()
            End Using
        End Sub

        Private Sub Insert(cn As SqlConnection, table As String, ParamArray values As Object())
            Dim names = Enumerable.Range(0, values.Length).Select(Function(i) "@p" & i).ToArray()
            Using c As New SqlCommand("INSERT INTO " & table & " VALUES (" & String.Join(", ", names) & ")", cn)
                For k = 0 To values.Length - 1
                    c.Parameters.AddWithValue(names(k), If(values(k), DBNull.Value))
                Next
                c.ExecuteNonQuery()
            End Using
        End Sub
    End Module

End Namespace
