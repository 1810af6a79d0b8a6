' Stands in for the SharePoint server object model (Microsoft.SharePoint): site collections and webs,
' read from the farm kept in memory (see Farm.vb). Element <Site> holds <Web>, <User>, <Group>, <AuditEntry>,
' <Change>, <Feature>, <Solution>, <RecycleBinItem>; element <Web> holds <Web>, <List>, <RoleDefinition>,
' <RoleAssignment>, <Alert>, <Feature>, <RegionalSettings>, <Usage>, <Item> (files of the web's root), <ContentType>, <Field>.

Namespace Microsoft.SharePoint

    ''' <summary>Base of the objects of the model: the farm element that the object shows.</summary>
    Public MustInherit Class SPFarmObject
        Implements IFarmObject
        Friend E As XElement

        Friend Sub New(e As XElement)
            Me.E = e
        End Sub

        Friend ReadOnly Property Element As XElement Implements IFarmObject.Element
            Get
                Return E
            End Get
        End Property

        ''' <summary>The element's Id (or ID) attribute, else an id made from where the element stands.</summary>
        Friend Function IdOf(Optional x As XElement = Nothing) As Guid
            x = If(x, E)
            Dim v = x.G("Id")
            If v = Guid.Empty Then v = x.G("UniqueId")
            If v = Guid.Empty Then v = x.G("ID")
            If v <> Guid.Empty Then Return v
            Dim key = String.Join("/", x.AncestorsAndSelf().Reverse().Select(Function(a) a.Name.LocalName & ":" & a.S("Url") & a.S("ServerRelativeUrl") & a.S("Title") & a.S("Name") & a.S("ID")))
            Using md5 = System.Security.Cryptography.MD5.Create()
                Return New Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(key)))
            End Using
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is SPFarmObject AndAlso CType(obj, SPFarmObject).E Is E
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return If(E Is Nothing, 0, E.GetHashCode())
        End Function
    End Class

    Public Class SPSite
        Inherits SPFarmObject
        Implements IDisposable

        ''' <summary>Scheme and host the site was opened with; the urls of its webs use them.</summary>
        Friend Authority As String
        Friend RequestedPath As String = ""

        Public Structure UsageInfo
            Public Storage As Long
            Public Hits As Long
            Public Visits As Long
            Public Bandwidth As Long
            Public DiscussionStorage As Long
        End Structure

        Public Sub New(requestUrl As String)
            MyBase.New(FindSite(requestUrl))
            Dim u As New Uri(requestUrl.Trim())
            Authority = u.GetLeftPart(UriPartial.Authority)
            RequestedPath = PathOf(requestUrl)
            Init()
        End Sub

        Public Sub New(id As Guid)
            MyBase.New(Root.Descendants("Site").FirstOrDefault(Function(x) New SPFarmDummy(x).IdOf() = id))
            If E Is Nothing Then Throw New System.IO.FileNotFoundException("The site with the id " & id.ToString() & " could not be found.")
            Authority = New Uri(E.S("Url")).GetLeftPart(UriPartial.Authority)
            Init()
        End Sub

        ''' <summary>The site with that id, its urls in the zone's alternate url.</summary>
        Public Sub New(id As Guid, zone As SPUrlZone)
            Me.New(id)
            Dim u = WebApplication.GetResponseUri(zone)
            If u IsNot Nothing Then Authority = u.GetLeftPart(UriPartial.Authority)
        End Sub

        Friend Sub New(e As XElement, authority As String)
            MyBase.New(e)
            Me.Authority = If(authority, New Uri(e.S("Url")).GetLeftPart(UriPartial.Authority))
            Init()
        End Sub

        Private Sub Init()
            Dim q = E.Element("Quota")
            _Quota = New SPQuota(If(q, New XElement("Quota")))
            _Audit = New SPAudit(Me, E)
            _Features = New SPFeatureCollection(E)
            _AllWebs = New SPWebCollection(Me, Function() E.Descendants("Web"))
            _Solutions = New SPUserSolutionCollection(Function() E.Kids("Solution").Select(Function(x) New SPUserSolution(x)))
            _RecycleBin = New SPRecycleBinItemCollection(Me, Nothing)
            Bind(Me, E)
        End Sub

        ''' <summary>The site collection whose url is the longest start of the url, on the web application that serves its host.</summary>
        Friend Shared Function FindSite(url As String) As XElement
            Dim u As New Uri(url.Trim())
            Dim p = PathOf(u.AbsolutePath).ToLowerInvariant()
            Dim app = SPWebApplication.AppElementFor(u)
            Dim best As XElement = Nothing, bestLen = -1
            If app IsNot Nothing Then
                For Each st In app.Descendants("Site")
                    Dim sp = PathOf(st.S("Url")).ToLowerInvariant()
                    If (p = sp OrElse p.StartsWith(sp & "/") OrElse sp = "") AndAlso sp.Length > bestLen Then best = st : bestLen = sp.Length
                Next
            End If
            If best Is Nothing Then Throw New System.IO.FileNotFoundException("The Web application at " & url & " could not be found.")
            Return best
        End Function

        Public ReadOnly Property ID As Guid
            Get
                Return IdOf()
            End Get
        End Property

        Public ReadOnly Property Url As String
            Get
                Return Authority & PathOf(E.S("Url"))
            End Get
        End Property

        Public ReadOnly Property ServerRelativeUrl As String
            Get
                Dim p = PathOf(E.S("Url"))
                Return If(p = "", "/", p)
            End Get
        End Property

        Public ReadOnly Property RootWeb As SPWeb
            Get
                Return New SPWeb(Me, E.Element("Web"))
            End Get
        End Property

        Public ReadOnly Property AllWebs As SPWebCollection
        Public ReadOnly Property Audit As SPAudit
        Public ReadOnly Property Features As SPFeatureCollection
        Public ReadOnly Property Quota As SPQuota
        Public ReadOnly Property Solutions As SPUserSolutionCollection
        Public ReadOnly Property RecycleBin As SPRecycleBinItemCollection
        Public Property AllowDesigner As Boolean
        Public Property AllowMasterPageEditing As Boolean
        Public Property AllowRevertFromTemplate As Boolean
        Public Property ShowURLStructure As Boolean
        Public Property ReadLocked As Boolean
        Public Property WriteLocked As Boolean
        Public Property AverageResourceUsage As Double
        Public Property CurrentResourceUsage As Double
        Public Property LastContentModifiedDate As DateTime
        Public Property LastSecurityModifiedDate As DateTime

        Public ReadOnly Property Owner As SPUser
            Get
                Return SPUser.Find(E, E.S("Owner"))
            End Get
        End Property

        Public ReadOnly Property SecondaryContact As SPUser
            Get
                Return SPUser.Find(E, E.S("SecondaryContact"))
            End Get
        End Property

        Public ReadOnly Property Usage As UsageInfo
            Get
                Dim u = E.Element("Usage")
                Return New UsageInfo With {.Storage = CLng(u.I("Storage")), .Hits = u.I("Hits"), .Visits = u.I("Visits"), .Bandwidth = u.I("Bandwidth"), .DiscussionStorage = u.I("DiscussionStorage")}
            End Get
        End Property

        Public ReadOnly Property WebApplication As SPWebApplication
            Get
                Return New SPWebApplication(E.Up("WebApplication"))
            End Get
        End Property

        Public ReadOnly Property ContentDatabase As SPContentDatabase
            Get
                Return New SPContentDatabase(E.Up("ContentDatabase"))
            End Get
        End Property

        Public ReadOnly Property WorkflowManager As SPWorkflowManager
            Get
                Return New SPWorkflowManager()
            End Get
        End Property

        ''' <summary>The web that the url named when the site was opened (the root web when it named the site).</summary>
        Public Function OpenWeb() As SPWeb
            Dim best = E.Element("Web")
            For Each w In E.Descendants("Web")
                Dim wp = PathOf(w.S("ServerRelativeUrl")).ToLowerInvariant()
                Dim rp = RequestedPath.ToLowerInvariant()
                If (rp = wp OrElse rp.StartsWith(wp & "/")) AndAlso wp.Length > PathOf(best.S("ServerRelativeUrl")).Length Then best = w
            Next
            Return New SPWeb(Me, best)
        End Function

        Public Function OpenWeb(webId As Guid) As SPWeb
            Dim w = E.Descendants("Web").FirstOrDefault(Function(x) IdOf(x) = webId)
            If w Is Nothing Then Throw New System.IO.FileNotFoundException("There is no Web with the id " & webId.ToString())
            Return New SPWeb(Me, w)
        End Function

        Public Function OpenWeb(strUrl As String) As SPWeb
            Dim p = PathOf(If(strUrl.StartsWith("/") OrElse strUrl.Contains("://"), strUrl, Combine(ServerRelativeUrl, strUrl))).ToLowerInvariant()
            Dim w = E.Descendants("Web").FirstOrDefault(Function(x) PathOf(x.S("ServerRelativeUrl")).ToLowerInvariant() = p)
            If w Is Nothing Then Throw New System.IO.FileNotFoundException("There is no Web named """ & strUrl & """.")
            Return New SPWeb(Me, w)
        End Function

        Public Function GetCatalog(typeCatalog As SPListTemplateType) As SPList
            Return RootWeb.GetCatalog(typeCatalog)
        End Function

        Public Function GetWebTemplates(lcid As UInteger) As SPWebTemplateCollection
            Return RootWeb.GetAvailableWebTemplates(lcid)
        End Function

        ''' <summary>Whether the audit log is trimmed; setting it keeps the setting and trims at once.</summary>
        Public Property TrimAuditLog As Boolean
            Get
                Return E.B("TrimAuditLog")
            End Get
            Set(value As Boolean)
                ' SharePoint only stores this setting, and its audit log trimming timer job
                ' deletes the old entries later. Here the entries go at once and the farm is saved
                ' as soon as either trimming property is set.
                E.SetAttributeValue("TrimAuditLog", value.ToString().ToLowerInvariant())
                Trim()
            End Set
        End Property

        ''' <summary>The days that audit entries are kept when the log is trimmed (0: no limit).</summary>
        Public Property AuditLogTrimmingRetention As Integer
            Get
                Return E.I("AuditLogTrimmingRetention")
            End Get
            Set(value As Integer)
                E.SetAttributeValue("AuditLogTrimmingRetention", value)
                Trim()
            End Set
        End Property

        ''' <summary>As the trimming job does: deletes the audit entries older than the retention, logs that, saves the farm.</summary>
        Private Sub Trim()
            Dim days = AuditLogTrimmingRetention
            If TrimAuditLog AndAlso days > 0 Then
                Dim old = E.Elements("AuditEntry").Where(Function(x) x.D("Occurred") < DateTime.UtcNow.AddDays(-days)).ToList()
                If old.Count > 0 Then
                    old.Remove()
                    E.Add(New XElement("AuditEntry", New XAttribute("Event", "EventsDeleted"), New XAttribute("ItemType", "Site"), New XAttribute("Occurred", DateTime.UtcNow.ToString("s")), New XAttribute("UserId", SPUser.CurrentUserId(E)), New XAttribute("DocLocation", ""), New XAttribute("EventData", "<DeleteEntriesInfo><Rows>" & old.Count & "</Rows></DeleteEntriesInfo>")))
                End If
            End If
            Save()
        End Sub

        ''' <summary>
        ''' Close does nothing here. In SharePoint, Close and Dispose free the resources that the
        ''' opened site collection holds.
        ''' </summary>
        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>A farm object for id computations on a bare element.</summary>
    Friend Class SPFarmDummy
        Inherits SPFarmObject
        Friend Sub New(e As XElement)
            MyBase.New(Nothing)
            Me.E = e
        End Sub
    End Class

    Public Class SPWeb
        Inherits SPFarmObject
        Implements IDisposable

        Friend Sub New(site As SPSite, e As XElement)
            MyBase.New(e)
            Bind(Me, e)
            Me.Site = site
            Lists = New SPListCollection(Me)
            Webs = New SPWebCollection(site, Function() E.Elements("Web"))
            Features = New SPFeatureCollection(E)
            Audit = New SPAudit(site, E)
            Alerts = New SPAlertCollection(Me)
            RoleDefinitions = New SPRoleDefinitionCollection(Me)
            RoleAssignments = New SPRoleAssignmentCollection(Me, E)
            SiteUsers = New SPUserCollection(Me, Function() site.E.Elements("User"))
            AllUsers = SiteUsers
            Users = New SPUserCollection(Me, Function() site.E.Elements("User").Where(Function(u) RoleAssignments.Principals().Contains(u.S("LoginName").ToLowerInvariant())))
            SiteGroups = New SPGroupCollection(Me, Function() site.E.Elements("Group"))
            Groups = New SPGroupCollection(Me, Function() site.E.Elements("Group").Where(Function(g) RoleAssignments.Principals().Contains(g.S("Name").ToLowerInvariant())))
            Fields = New SPFieldCollection(Me, Nothing, E)
            AvailableFields = New SPFieldCollection(Me, Nothing, E, True)
            ContentTypes = New SPContentTypeCollection(Me, E)
            AvailableContentTypes = New SPContentTypeCollection(Me, E, True)
            ListTemplates = New SPListTemplateCollection(Root.Kids("ListTemplate"))
            Workflows = New SPWorkflowCollection(Function() E.Descendants("Workflow").Where(Function(w) w.Up("Web") Is E).Select(Function(w) New SPWorkflow(Me, w)))
            RecycleBin = New SPRecycleBinItemCollection(site, Me)
            Dim rs = E.Element("RegionalSettings")
            Dim p = E
            While rs Is Nothing AndAlso p.Parent IsNot Nothing
                p = p.Parent
                rs = p.Element("RegionalSettings")
            End While
            RegionalSettings = New SPRegionalSettings(If(rs, New XElement("RegionalSettings")))
            Locale = CultureInfo.GetCultureInfo(CInt(RegionalSettings.LocaleId))
            If Language = 0 Then Language = CUInt(RegionalSettings.LocaleId)
        End Sub

        Public ReadOnly Property Site As SPSite
        Public ReadOnly Property Lists As SPListCollection
        Public ReadOnly Property Webs As SPWebCollection
        Public ReadOnly Property Features As SPFeatureCollection
        Public ReadOnly Property Audit As SPAudit
        Public ReadOnly Property Alerts As SPAlertCollection
        Public ReadOnly Property RoleDefinitions As SPRoleDefinitionCollection
        Public ReadOnly Property RoleAssignments As SPRoleAssignmentCollection
        Public ReadOnly Property SiteUsers As SPUserCollection
        Public ReadOnly Property AllUsers As SPUserCollection
        Public ReadOnly Property Users As SPUserCollection
        Public ReadOnly Property SiteGroups As SPGroupCollection
        Public ReadOnly Property Groups As SPGroupCollection
        Public ReadOnly Property Fields As SPFieldCollection
        Public ReadOnly Property AvailableFields As SPFieldCollection
        Public ReadOnly Property ContentTypes As SPContentTypeCollection
        Public ReadOnly Property AvailableContentTypes As SPContentTypeCollection
        Public ReadOnly Property ListTemplates As SPListTemplateCollection
        Public ReadOnly Property Workflows As SPWorkflowCollection
        Public ReadOnly Property RecycleBin As SPRecycleBinItemCollection
        Public ReadOnly Property RegionalSettings As SPRegionalSettings
        Public ReadOnly Property Locale As CultureInfo
        Public Property Title As String = ""
        Public Property Description As String = ""
        Public Property Created As DateTime
        Public Property LastItemModifiedDate As DateTime
        Public Property WebTemplate As String = ""
        Public Property Configuration As Short
        Public Property Language As UInteger
        Public Property UIVersion As Integer = 15
        Public Property Theme As String = ""
        Public Property MasterUrl As String = ""
        Public Property MasterPageReferenceEnabled As Boolean
        Public Property QuickLaunchEnabled As Boolean = True
        Public Property TreeViewEnabled As Boolean
        Public Property SyndicationEnabled As Boolean = True
        Public Property AllowAnonymousAccess As Boolean
        Public Property AllowUnsafeUpdates As Boolean
        Public Property AnonymousState As WebAnonymousState
        Public Property AuthenticationMode As System.Web.Configuration.AuthenticationMode = System.Web.Configuration.AuthenticationMode.Windows
        Public Property HasExternalSecurityProvider As Boolean
        Public Property RequestAccessEmail As String = ""
        Public Property RequestAccessEnabled As Boolean

        Public Enum WebAnonymousState
            Disabled = 0
            Enabled = 1
            [On] = 2
        End Enum

        Public ReadOnly Property ID As Guid
            Get
                Return IdOf()
            End Get
        End Property

        Public ReadOnly Property ServerRelativeUrl As String
            Get
                Dim p = PathOf(E.S("ServerRelativeUrl"))
                Return If(p = "", "/", p)
            End Get
        End Property

        Public ReadOnly Property Url As String
            Get
                Return Site.Authority & PathOf(E.S("ServerRelativeUrl"))
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return PathOf(E.S("ServerRelativeUrl")).Split("/"c).Last()
            End Get
        End Property

        Public ReadOnly Property IsRootWeb As Boolean
            Get
                Return E.Parent.Name = "Site"
            End Get
        End Property

        Public ReadOnly Property ParentWeb As SPWeb
            Get
                Return If(IsRootWeb, Nothing, New SPWeb(Site, E.Parent))
            End Get
        End Property

        ''' <summary>The web's creator; a web that names none was created by the site collection's owner.</summary>
        Public ReadOnly Property Author As SPUser
            Get
                Return SPUser.Find(Site.E, If(E.S("Author") = "", Site.E.S("Owner"), E.S("Author")))
            End Get
        End Property

        Public ReadOnly Property HasUniqueRoleAssignments As Boolean
            Get
                Return IsRootWeb OrElse E.B("HasUniqueRoleAssignments")
            End Get
        End Property

        Public ReadOnly Property HasUniqueRoleDefinitions As Boolean
            Get
                Return IsRootWeb OrElse E.Elements("RoleDefinition").Any()
            End Get
        End Property

        Public ReadOnly Property FirstUniqueAncestorWeb As SPWeb
            Get
                Dim w = Me
                While Not w.HasUniqueRoleAssignments
                    w = w.ParentWeb
                End While
                Return w
            End Get
        End Property

        Public ReadOnly Property RootFolder As SPFolder
            Get
                Return New SPFolder(Me, Nothing, E)
            End Get
        End Property

        Public ReadOnly Property Files As SPFileCollection
            Get
                Return RootFolder.Files
            End Get
        End Property

        Public ReadOnly Property CurrentUser As SPUser
            Get
                Return SPUser.Find(Site.E, CurrentLogin)
            End Get
        End Property

        Public ReadOnly Property UICulture As CultureInfo
            Get
                Return Locale
            End Get
        End Property

        Public ReadOnly Property WorkflowTemplates As SPWorkflowTemplateCollection
            Get
                Return New SPWorkflowTemplateCollection(Function() Root.Elements("WorkflowTemplate").Select(Function(t) New SPWorkflowTemplate(t)))
            End Get
        End Property

        Public ReadOnly Property SiteUserInfoList As SPList
            Get
                Return GetCatalog(SPListTemplateType.UserInformation)
            End Get
        End Property

        ''' <summary>The current user's permissions here, from the role assignments of the first web with unique ones.</summary>
        Public Function DoesUserHavePermissions(permissionMask As SPBasePermissions) As Boolean
            Return (SPRoleAssignmentCollection.EffectivePermissions(Me, E, CurrentLogin) And permissionMask) = permissionMask
        End Function

        Public Function DoesUserHavePermissions(login As String, permissionMask As SPBasePermissions) As Boolean
            Return (SPRoleAssignmentCollection.EffectivePermissions(Me, E, login) And permissionMask) = permissionMask
        End Function

        Public Function GetUserEffectivePermissionInfo(userName As String) As SPPermissionInfo
            Return New SPPermissionInfo(Me, E, userName)
        End Function

        ''' <summary>The sub-webs the current user may browse.</summary>
        Public Function GetSubwebsForCurrentUser() As SPWebCollection
            Return New SPWebCollection(Site, Function() E.Elements("Web").Where(Function(w) New SPWeb(Site, w).DoesUserHavePermissions(SPBasePermissions.ViewPages)))
        End Function

        Public Function GetCatalog(typeCatalog As SPListTemplateType) As SPList
            Dim l = Site.E.Element("Web").Elements("List").FirstOrDefault(Function(x) x.S("BaseTemplate") = typeCatalog.ToString() OrElse x.S("BaseTemplate") = CInt(typeCatalog).ToString())
            If l Is Nothing Then Throw New ArgumentException("The catalog " & typeCatalog.ToString() & " does not exist.")
            Return SPList.Make(Site.RootWeb, l)
        End Function

        Public Function GetAvailableWebTemplates(lcid As UInteger) As SPWebTemplateCollection
            Return New SPWebTemplateCollection(Root.Kids("WebTemplate").Where(Function(t) t.I("Lcid", CInt(lcid)) = lcid))
        End Function

        ''' <summary>The list whose root folder holds the url (absolute or server-relative).</summary>
        Public Function GetListFromUrl(strUrl As String) As SPList
            Dim p = PathOf(strUrl).ToLowerInvariant()
            For Each l As SPList In Lists
                Dim r = l.RootFolder.ServerRelativeUrl.ToLowerInvariant()
                If p = r OrElse p.StartsWith(r & "/") Then Return l
            Next
            Throw New System.IO.FileNotFoundException("The list at " & strUrl & " does not exist.")
        End Function

        Public Function GetListItem(strUrl As String) As SPListItem
            Dim f = GetFile(strUrl)
            If f.Item Is Nothing Then Throw New System.IO.FileNotFoundException(strUrl)
            Return f.Item
        End Function

        Public Function GetFile(strUrl As String) As SPFile
            Dim p = FullPath(strUrl)
            Dim r = SPFolder.Resolve(Me, p)
            Return If(TypeOf r Is SPFile, CType(r, SPFile), New SPFile(Me, Nothing, Nothing, p))
        End Function

        Public Function GetFile(uniqueId As Guid) As SPFile
            For Each l As SPList In Lists
                Dim it = l.AllItemElements().FirstOrDefault(Function(x) IdOf(x) = uniqueId)
                If it IsNot Nothing Then Return New SPFile(Me, l, it)
            Next
            Throw New System.IO.FileNotFoundException(uniqueId.ToString())
        End Function

        Public Function GetFolder(strUrl As String) As SPFolder
            Dim p = FullPath(strUrl)
            Dim r = SPFolder.Resolve(Me, p)
            Return If(TypeOf r Is SPFolder, CType(r, SPFolder), New SPFolder(Me, Nothing, Nothing, p))
        End Function

        Public Function GetFolder(uniqueId As Guid) As SPFolder
            For Each l As SPList In Lists
                Dim it = l.AllItemElements().FirstOrDefault(Function(x) IdOf(x) = uniqueId)
                If it IsNot Nothing Then Return New SPFolder(Me, l, it)
            Next
            Return New SPFolder(Me, Nothing, Nothing, uniqueId.ToString())
        End Function

        Friend Function FullPath(strUrl As String) As String
            If strUrl.Contains("://") OrElse strUrl.StartsWith("/") Then Return PathOf(strUrl)
            Return PathOf(Combine(ServerRelativeUrl, strUrl))
        End Function

        Public Function GetLimitedWebPartManager(pageUrl As String, scope As System.Web.UI.WebControls.WebParts.PersonalizationScope) As WebPartPages.SPLimitedWebPartManager
            ' The scope argument is ignored, so the manager is built from the page alone. In
            ' SharePoint, the scope chooses between the shared view of the page's web parts and
            ' the current user's personal view.
            Return New WebPartPages.SPLimitedWebPartManager(GetFile(pageUrl))
        End Function

        Public Function GetChanges(query As SPChangeQuery) As SPChangeCollection
            Return SPChangeCollection.Query(Site, Me, Nothing, query)
        End Function

        Public Function GetChanges() As SPChangeCollection
            Return GetChanges(New SPChangeQuery(True, True))
        End Function

        ''' <summary>The web's usage of last month: one row per page (url) or per user, from its &lt;Usage&gt; elements.</summary>
        Public Function GetUsageData(type As SPUsageReportType, period As SPUsagePeriodType) As DataTable
            Return SPUsageData.Table(Me, type, period)
        End Function

        ''' <summary>
        ''' Close and Dispose have empty bodies here. In SharePoint they release the resources held
        ''' by the opened web.
        ''' </summary>
        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SPWebCollection
        Inherits SPBaseCollection
        Implements IEnumerable(Of SPWeb)

        Private Function GetTypedEnumerator() As IEnumerator(Of SPWeb) Implements IEnumerable(Of SPWeb).GetEnumerator
            Return All().Cast(Of SPWeb)().GetEnumerator()
        End Function

        Friend Sub New(site As SPSite, src As Func(Of IEnumerable(Of XElement)))
            MyBase.New(Function() src().Select(Function(w) New SPWeb(site, w)))
        End Sub

        Default Public ReadOnly Property Item(key As Object) As SPWeb
            Get
                Return CType(At(key), SPWeb)
            End Get
        End Property
    End Class

    ''' <summary>Usage data of a web, kept as &lt;Usage Page="default.aspx" Folder="SitePages" User="DOMAIN\name" Date="2026-12-01" Hits="3"/&gt;:
    ''' by url the columns Page, Folder, Total Hits, Last 31 day hits, Most Recent Day, Most Recent Day Hits; by user User,
    ''' Total Hits, Last 31 day hits, Most Recent Day, Most Recent Day Hits. Dates are written in the web's locale.</summary>
    Friend Module SPUsageData
        Friend Function Table(web As SPWeb, type As SPUsageReportType, period As SPUsagePeriodType) As DataTable
            Dim t As New DataTable()
            Dim byUrl = type = SPUsageReportType.url
            For Each c In If(byUrl, {"Page", "Folder"}, {"User"}).Concat({"Total Hits", "Last 31 day hits", "Most Recent Day", "Most Recent Day Hits"})
                t.Columns.Add(c, GetType(String))
            Next
            Dim since = DateTime.Today.AddDays(-31)
            Dim groups = web.E.Elements("Usage").GroupBy(Function(u) If(byUrl, u.S("Folder") & "/" & u.S("Page"), u.S("User")).ToLowerInvariant())
            For Each grp In groups
                Dim f = grp.First()
                Dim vals As New List(Of String)(If(byUrl, {f.S("Page"), f.S("Folder")}, {f.S("User")}))
                vals.Add(grp.Sum(Function(u) u.I("Hits", 1)).ToString())
                vals.Add(grp.Where(Function(u) u.D("Date") >= since).Sum(Function(u) u.I("Hits", 1)).ToString())
                Dim lastDay = grp.Max(Function(u) u.D("Date"))
                vals.Add(lastDay.ToString("d", web.Locale))
                vals.Add(grp.Where(Function(u) u.D("Date") = lastDay).Sum(Function(u) u.I("Hits", 1)).ToString())
                t.Rows.Add(vals.ToArray())
            Next
            Return t
        End Function
    End Module

End Namespace
