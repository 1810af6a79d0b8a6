' Stands in for the SharePoint server object model (Microsoft.SharePoint): audit log, change log, alerts, recycle bin,
' features, regional settings and sandboxed solutions, read from the farm kept in memory (see Farm.vb).
' <Site> holds <AuditEntry Event ItemType ItemId UserId DocLocation Occurred EventData/>, <Change ObjectType ChangeType Time
' Web List Id UniqueId/>, <RecycleBinItem .../>; <Web> holds <Alert .../> and <RegionalSettings LocaleId TimeZone Bias .../>.

Namespace Microsoft.SharePoint

    Public Enum SPAuditEventType
        CheckOut = 1
        CheckIn = 2
        View = 3
        Delete = 4
        Update = 5
        ProfileChange = 6
        ChildDelete = 7
        SchemaChange = 8
        Undelete = 10
        Copy = 12
        Move = 13
        Search = 15
        ChildMove = 16
        SecGroupCreate = 30
        SecGroupDelete = 31
        SecGroupMemberAdd = 32
        SecGroupMemberDel = 33
        SecRoleDefCreate = 34
        SecRoleDefDelete = 35
        SecRoleDefModify = 36
        SecRoleDefBreakInherit = 37
        SecRoleBindUpdate = 38
        SecRoleBindInherit = 39
        SecRoleBindBreakInherit = 40
        EventsDeleted = 50
        AuditMaskChange = 51
        Custom = 100
    End Enum

    <Flags>
    Public Enum SPAuditMaskType
        None = 0
        CheckOut = 1
        CheckIn = 2
        View = 4
        Delete = 8
        Update = 16
        ProfileChange = 32
        ChildDelete = 64
        SchemaChange = 128
        SecurityChange = 256
        Undelete = 512
        Workflow = 1024
        Copy = 2048
        Move = 4096
        Search = 8192
        All = -1
    End Enum

    Public Enum SPAuditItemType
        Document = 1
        ListItem = 3
        List = 4
        Folder = 5
        Web = 6
        Site = 7
    End Enum

    ''' <summary>The audit settings and log of a site, web, list or item.</summary>
    Public Class SPAudit
        Private ReadOnly Site As SPSite
        Private ReadOnly Owner As XElement

        Friend Sub New(site As SPSite, owner As XElement)
            Me.Site = site
            Me.Owner = owner
            AuditFlags = CType(Convert(owner.S("AuditFlags", "None"), GetType(SPAuditMaskType)), SPAuditMaskType)
        End Sub

        Public Property AuditFlags As SPAuditMaskType

        ''' <summary>Keeps the audit flags set and saves the farm.</summary>
        Public Sub Update()
            Owner.SetAttributeValue("AuditFlags", AuditFlags.ToString())
            Save()
        End Sub

        ''' <summary>The site's audit entries that the query lets through, oldest first; a list's or web's own audit
        ''' gives only the entries under it.</summary>
        Public Function GetEntries(query As SPAuditQuery) As SPAuditEntryCollection
            Dim l = Site.E.Elements("AuditEntry").Select(Function(x) New SPAuditEntry(x)).Where(Function(a) query.Passes(a))
            If Owner.Name <> "Site" Then
                Dim under = SPAuditQuery.SiteRelative(Site, Owner)
                l = l.Where(Function(a) under = "" OrElse a.DocLocation.StartsWith(under, StringComparison.OrdinalIgnoreCase))
            End If
            Return New SPAuditEntryCollection(l.OrderBy(Function(a) a.Occurred).ToList())
        End Function

    End Class

    Public Class SPAuditEntry
        Inherits SPFarmObject
        Friend Sub New(e As XElement)
            MyBase.New(e)
            Bind(Me, e)
            If EventName = "" AndAlso [Event] = SPAuditEventType.Custom Then EventName = e.S("SourceName")
        End Sub

        Public Property ItemId As Guid
        Public Property ItemType As SPAuditItemType
        Public Property UserId As Integer
        Public Property DocLocation As String = ""
        ''' <summary>When the event happened, in UTC.</summary>
        Public Property Occurred As DateTime
        Public Property [Event] As SPAuditEventType
        Public Property EventName As String = ""
        Public Property EventData As String = ""
        Public Property SiteId As Guid
    End Class

    Public Class SPAuditEntryCollection
        Inherits SPBaseCollection
        Friend Sub New(l As List(Of SPAuditEntry))
            MyBase.New(Function() l)
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As SPAuditEntry
            Get
                Return CType(At(index), SPAuditEntry)
            End Get
        End Property
    End Class

    ''' <summary>Restrictions on the audit entries: events, a list, a user, a time range.</summary>
    Public Class SPAuditQuery
        Private ReadOnly Site As SPSite
        Private ReadOnly Events As New List(Of SPAuditEventType)
        Private ListPath As String
        Private UserIdOnly As Integer = -1
        Private RangeStart As DateTime = DateTime.MinValue
        Private RangeEnd As DateTime = DateTime.MaxValue

        Public Sub New(site As SPSite)
            Me.Site = site
        End Sub

        Public Sub AddEventRestriction(type As SPAuditEventType)
            Events.Add(type)
        End Sub

        Public Sub RestrictToList(list As SPList)
            ListPath = SiteRelative(Site, list.E)
        End Sub

        Public Sub RestrictToUser(userId As Integer)
            UserIdOnly = userId
        End Sub

        Public Sub SetRangeStart(value As DateTime)
            RangeStart = value
        End Sub

        Public Sub SetRangeEnd(value As DateTime)
            RangeEnd = value
        End Sub

        Friend Function Passes(a As SPAuditEntry) As Boolean
            If Events.Count > 0 AndAlso Not Events.Contains(a.Event) Then Return False
            If UserIdOnly >= 0 AndAlso a.UserId <> UserIdOnly Then Return False
            If a.Occurred < RangeStart OrElse a.Occurred > RangeEnd Then Return False
            If ListPath IsNot Nothing AndAlso Not (a.DocLocation.Equals(ListPath, StringComparison.OrdinalIgnoreCase) OrElse a.DocLocation.StartsWith(ListPath & "/", StringComparison.OrdinalIgnoreCase)) Then Return False
            Return True
        End Function

        ''' <summary>The location of a web or list element as audit entries name it: server-relative without
        ''' the leading slash ("sites/projects/Shared Documents").</summary>
        Friend Shared Function SiteRelative(site As SPSite, e As XElement) As String
            Dim p = PathOf(e.Up("Web").S("ServerRelativeUrl"))
            If e.Name = "List" Then p = Combine(p, e.S("Url"))
            Return p.Trim("/"c)
        End Function
    End Class

    Public Enum SPChangeType
        Add = 1
        Update = 2
        Delete = 3
        Rename = 4
        MoveAway = 5
        MoveInto = 6
        Restore = 7
        RoleAdd = 8
        RoleDelete = 9
        RoleUpdate = 10
        AssignmentAdd = 11
        AssignmentDelete = 12
        MemberAdd = 13
        MemberDelete = 14
        SystemUpdate = 15
        Navigation = 16
    End Enum

    ''' <summary>A point in the change log: a time and the number of the change at it.</summary>
    Public Class SPChangeToken
        Friend ReadOnly Time As DateTime
        Friend ReadOnly Number As Long
        Friend ReadOnly Scope As SPChangeCollection.CollectionScope
        Friend ReadOnly ScopeId As Guid

        Public Sub New(scope As SPChangeCollection.CollectionScope, scopeId As Guid, changeTime As DateTime)
            Me.New(scope, scopeId, changeTime, -1)
        End Sub

        Friend Sub New(scope As SPChangeCollection.CollectionScope, scopeId As Guid, changeTime As DateTime, number As Long)
            Me.Scope = scope
            Me.ScopeId = scopeId
            Time = changeTime
            Me.Number = number
        End Sub

        Friend Function Before(c As SPChange) As Boolean
            Return c.Time > Time OrElse (c.Time = Time AndAlso c.Number > Number)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "1;{0};{1};{2};{3}", CInt(Scope), ScopeId, Time.Ticks, Number)
        End Function
    End Class

    Public Class SPChangeQuery
        Public Sub New(allChangeTypes As Boolean, allObjectTypes As Boolean)
            Add = allChangeTypes : Update = allChangeTypes : Delete = allChangeTypes : AllChanges = allChangeTypes
            Item = allObjectTypes : List = allObjectTypes : Web = allObjectTypes : User = allObjectTypes : Group = allObjectTypes
            Field = allObjectTypes : ContentType = allObjectTypes : Alert = allObjectTypes : View = allObjectTypes
            File = allObjectTypes : Folder = allObjectTypes
        End Sub

        Private ReadOnly AllChanges As Boolean
        Public Property Add As Boolean
        Public Property Update As Boolean
        Public Property Delete As Boolean
        Public Property Item As Boolean
        Public Property List As Boolean
        Public Property Web As Boolean
        Public Property User As Boolean
        Public Property Group As Boolean
        Public Property Field As Boolean
        Public Property ContentType As Boolean
        Public Property Alert As Boolean
        Public Property View As Boolean
        Public Property File As Boolean
        Public Property Folder As Boolean
        Public Property FetchLimit As Integer = 1000
        Public Property ChangeTokenStart As SPChangeToken
        Public Property ChangeTokenEnd As SPChangeToken

        Friend Function Passes(c As SPChange) As Boolean
            ' A query built with allChangeTypes True lets every change type through here, whatever
            ' Add, Update and Delete are set to later. A query built with False can only match
            ' Add, Update and Delete. SharePoint's query instead reads each change-type flag as it
            ' stands when the query runs.
            Dim typeOk = AllChanges OrElse (Add AndAlso c.ChangeType = SPChangeType.Add) OrElse (Update AndAlso c.ChangeType = SPChangeType.Update) OrElse (Delete AndAlso c.ChangeType = SPChangeType.Delete)
            If Not typeOk Then Return False
            Dim o = c.E.S("ObjectType", "Item")
            Dim objOk = CBool(CallByName(Me, o, CallType.Get))
            If Not objOk Then Return False
            If ChangeTokenStart IsNot Nothing AndAlso Not ChangeTokenStart.Before(c) Then Return False
            If ChangeTokenEnd IsNot Nothing AndAlso ChangeTokenEnd.Before(c) Then Return False
            Return True
        End Function
    End Class

    Public Class SPChange
        Inherits SPFarmObject
        Friend Number As Long
        Friend WebE As XElement
        Friend ListE As XElement

        Friend Sub New(e As XElement)
            MyBase.New(e)
            Bind(Me, e)
        End Sub

        Public Property ChangeType As SPChangeType
        Public Property Time As DateTime

        Public ReadOnly Property ChangeToken As SPChangeToken
            Get
                Return New SPChangeToken(SPChangeCollection.CollectionScope.Site, IdOf(E.Up("Site")), Time, Number)
            End Get
        End Property

        Public ReadOnly Property SiteId As Guid
            Get
                Return IdOf(E.Up("Site"))
            End Get
        End Property

        Public ReadOnly Property WebId As Guid
            Get
                Return If(WebE Is Nothing, Guid.Empty, IdOf(WebE))
            End Get
        End Property

        Public ReadOnly Property ListId As Guid
            Get
                Return If(ListE Is Nothing, E.G("ListId"), IdOf(ListE))
            End Get
        End Property

        Public ReadOnly Property UniqueId As Guid
            Get
                Return E.G("UniqueId")
            End Get
        End Property

        ''' <summary>A change of the class that fits its ObjectType, placed in its web and list.</summary>
        Friend Shared Function Make(site As SPSite, e As XElement, n As Long) As SPChange
            Dim c As SPChange
            Select Case e.S("ObjectType", "Item")
                Case "List" : c = New SPChangeList(e)
                Case "Web" : c = New SPChangeWeb(e)
                Case "User" : c = New SPChangeUser(e)
                Case "Group" : c = New SPChangeGroup(e)
                Case "Field" : c = New SPChangeField(e)
                Case "ContentType" : c = New SPChangeContentType(e)
                Case "Alert" : c = New SPChangeAlert(e)
                Case "View" : c = New SPChangeView(e)
                Case "File" : c = New SPChangeFile(e)
                Case "Folder" : c = New SPChangeFolder(e)
                Case Else : c = New SPChangeItem(e)
            End Select
            c.Number = n
            Dim wp = PathOf(e.S("Web", site.ServerRelativeUrl)).ToLowerInvariant()
            c.WebE = site.E.Descendants("Web").FirstOrDefault(Function(w) PathOf(w.S("ServerRelativeUrl")).ToLowerInvariant() = wp OrElse (e.S("WebId") <> "" AndAlso w.G("Id") = e.G("WebId")))
            If c.WebE IsNot Nothing AndAlso (e.S("List") <> "" OrElse e.S("ListId") <> "") Then c.ListE = c.WebE.Elements("List").FirstOrDefault(Function(l) String.Equals(l.S("Title"), e.S("List"), StringComparison.OrdinalIgnoreCase) OrElse (l.G("Id") <> Guid.Empty AndAlso l.G("Id") = e.G("ListId")))
            Return c
        End Function
    End Class

    Public Class SPChangeItem
        Inherits SPChange
        Friend Sub New(e As XElement)
            MyBase.New(e)
        End Sub
        Public ReadOnly Property Id As Integer
            Get
                Return E.I("Id")
            End Get
        End Property
    End Class

    Public Class SPChangeList
        Inherits SPChange
        Friend Sub New(e As XElement)
            MyBase.New(e)
        End Sub
        Public ReadOnly Property Id As Guid
            Get
                Return If(E.G("Id") <> Guid.Empty, E.G("Id"), ListId)
            End Get
        End Property
    End Class

    Public Class SPChangeWeb
        Inherits SPChange
        Friend Sub New(e As XElement)
            MyBase.New(e)
        End Sub
        Public ReadOnly Property Id As Guid
            Get
                Return If(E.G("Id") <> Guid.Empty, E.G("Id"), WebId)
            End Get
        End Property
    End Class

    Public Class SPChangeUser
        Inherits SPChange
        Friend Sub New(e As XElement)
            MyBase.New(e)
        End Sub
        Public ReadOnly Property Id As Integer
            Get
                Return E.I("Id")
            End Get
        End Property
    End Class

    Public Class SPChangeGroup
        Inherits SPChange
        Friend Sub New(e As XElement)
            MyBase.New(e)
        End Sub
        Public ReadOnly Property Id As Integer
            Get
                Return E.I("Id")
            End Get
        End Property
    End Class

    Public Class SPChangeField
        Inherits SPChange
        Friend Sub New(e As XElement)
            MyBase.New(e)
        End Sub
        Public ReadOnly Property Id As Guid
            Get
                Return E.G("Id")
            End Get
        End Property
    End Class

    Public Class SPChangeContentType
        Inherits SPChange
        Friend Sub New(e As XElement)
            MyBase.New(e)
        End Sub
        Public ReadOnly Property Id As SPContentTypeId
            Get
                Return New SPContentTypeId(E.S("Id"))
            End Get
        End Property
    End Class

    Public Class SPChangeAlert
        Inherits SPChange
        Friend Sub New(e As XElement)
            MyBase.New(e)
        End Sub
        Public ReadOnly Property Id As Guid
            Get
                Return E.G("Id")
            End Get
        End Property
    End Class

    Public Class SPChangeView
        Inherits SPChange
        Friend Sub New(e As XElement)
            MyBase.New(e)
        End Sub
        Public ReadOnly Property Id As Guid
            Get
                Return E.G("Id")
            End Get
        End Property
    End Class

    Public Class SPChangeFile
        Inherits SPChange
        Friend Sub New(e As XElement)
            MyBase.New(e)
        End Sub
    End Class

    Public Class SPChangeFolder
        Inherits SPChange
        Friend Sub New(e As XElement)
            MyBase.New(e)
        End Sub
    End Class

    Public Class SPChangeCollection
        Inherits SPBaseCollection

        Public Enum CollectionScope
            ContentDB = 0
            Site = 1
            Web = 2
            List = 3
        End Enum

        Private ReadOnly Changes As List(Of SPChange)

        Friend Sub New(scope As CollectionScope, changes As List(Of SPChange), last As SPChangeToken)
            MyBase.New(Function() changes)
            Me.Changes = changes
            LastChangeToken = last
        End Sub

        Public ReadOnly Property LastChangeToken As SPChangeToken

        Default Public ReadOnly Property Item(index As Integer) As SPChange
            Get
                Return Changes(index)
            End Get
        End Property

        ''' <summary>The site's changes that the query lets through, within the web (and its sub-webs) or the list, at most FetchLimit.</summary>
        Friend Shared Function Query(site As SPSite, web As SPWeb, list As SPList, q As SPChangeQuery) As SPChangeCollection
            Dim all = site.E.Elements("Change").Select(Function(x, n) SPChange.Make(site, x, n)).OrderBy(Function(c) c.Time).ThenBy(Function(c) c.Number).ToList()
            Dim l = all.Where(Function(c) q.Passes(c))
            If list IsNot Nothing Then
                l = l.Where(Function(c) c.ListE Is list.E)
            ElseIf web IsNot Nothing AndAlso Not web.IsRootWeb Then
                l = l.Where(Function(c) c.WebE IsNot Nothing AndAlso c.WebE.AncestorsAndSelf("Web").Contains(web.E))
            End If
            Dim res = l.Take(If(q.FetchLimit > 0, q.FetchLimit, Integer.MaxValue)).ToList()
            Dim scope = If(list IsNot Nothing, CollectionScope.List, If(web IsNot Nothing, CollectionScope.Web, CollectionScope.Site))
            Dim scopeId = If(list IsNot Nothing, list.ID, If(web IsNot Nothing, web.ID, site.ID))
            Dim last = If(res.Count > 0, New SPChangeToken(scope, scopeId, res.Last().Time, res.Last().Number), If(q.ChangeTokenStart, New SPChangeToken(scope, scopeId, DateTime.MinValue)))
            Return New SPChangeCollection(scope, res, last)
        End Function
    End Class

    Public Enum SPAlertType
        Item = 0
        List = 1
        Custom = 2
    End Enum

    Public Enum SPAlertFrequency
        Immediate = 0
        Daily = 1
        Weekly = 2
    End Enum

    Public Enum SPAlertStatus
        [On] = 0
        Off = 1
        [Error] = 2
    End Enum

    <Flags>
    Public Enum SPAlertDeliveryChannels
        Email = 1
        Sms = 2
    End Enum

    <Flags>
    Public Enum SPEventType
        Add = 1
        Modify = 2
        Delete = 4
        Discussion = 4080
        All = -1
    End Enum

    ''' <summary>An alert of a web: &lt;Alert Title AlertType AlertFrequency EventType User List ItemId Status/&gt;.</summary>
    Public Class SPAlert
        Inherits SPFarmObject
        Private ReadOnly Web As SPWeb

        Friend Sub New(web As SPWeb, e As XElement)
            MyBase.New(e)
            Me.Web = web
            Bind(Me, e)
        End Sub

        Public Property Title As String = ""
        Public Property AlertType As SPAlertType
        Public Property AlertFrequency As SPAlertFrequency
        Public Property AlertTime As DateTime
        Public Property EventType As SPEventType = SPEventType.All
        Public Property Status As SPAlertStatus
        Public Property DeliveryChannels As SPAlertDeliveryChannels = SPAlertDeliveryChannels.Email

        Public ReadOnly Property User As SPUser
            Get
                Return SPUser.Find(Web.Site.E, E.S("User"))
            End Get
        End Property

        Public ReadOnly Property List As SPList
            Get
                Return If(E.S("List") = "", Nothing, Web.Lists(E.S("List")))
            End Get
        End Property

        Public ReadOnly Property Item As SPListItem
            Get
                Return If(E.S("ItemId") = "" OrElse List Is Nothing, Nothing, List.GetItemById(E.I("ItemId")))
            End Get
        End Property

        Public ReadOnly Property Properties As Utilities.SPPropertyBag
            Get
                Return New Utilities.SPPropertyBag(E)
            End Get
        End Property
    End Class

    Public Class SPAlertCollection
        Inherits SPBaseCollection
        Friend Sub New(web As SPWeb)
            MyBase.New(Function() web.E.Elements("Alert").Select(Function(a) New SPAlert(web, a)))
        End Sub

        Default Public ReadOnly Property Item(key As Object) As SPAlert
            Get
                Return CType(At(key), SPAlert)
            End Get
        End Property
    End Class

    Public Enum SPRecycleBinItemState
        FirstStageRecycleBin = 1
        SecondStageRecycleBin = 2
    End Enum

    Public Enum SPRecycleBinItemType
        File = 1
        FileVersion = 2
        ListItem = 3
        List = 4
        Folder = 5
        FolderWithLists = 6
        Attachment = 7
        ListItemVersion = 8
        CascadeParent = 9
        Web = 10
    End Enum

    ''' <summary>An item of a site's recycle bin: &lt;RecycleBinItem ID Title DirName ItemType ItemState Size DeletedDate DeletedBy Author Web/&gt;.</summary>
    Public Class SPRecycleBinItem
        Inherits SPFarmObject
        Private ReadOnly Site As SPSite

        Friend Sub New(site As SPSite, e As XElement)
            MyBase.New(e)
            Me.Site = site
            Bind(Me, e)
        End Sub

        Public Property Title As String = ""
        Public Property DirName As String = ""
        Public Property ItemType As SPRecycleBinItemType
        Public Property ItemState As SPRecycleBinItemState = SPRecycleBinItemState.FirstStageRecycleBin
        Public Property Size As Long
        Public Property DeletedDate As DateTime

        Public ReadOnly Property ID As Guid
            Get
                Return IdOf()
            End Get
        End Property

        Public ReadOnly Property Author As SPUser
            Get
                Return SPUser.Find(Site.E, E.S("Author"))
            End Get
        End Property

        Public ReadOnly Property AuthorName As String
            Get
                Return If(Author?.Name, "")
            End Get
        End Property

        Public ReadOnly Property AuthorEmail As String
            Get
                Return If(Author?.Email, "")
            End Get
        End Property

        Public ReadOnly Property DeletedBy As SPUser
            Get
                Return SPUser.Find(Site.E, E.S("DeletedBy"))
            End Get
        End Property

        Public ReadOnly Property DeletedByName As String
            Get
                Return If(DeletedBy?.Name, "")
            End Get
        End Property

        Public ReadOnly Property DeletedByEmail As String
            Get
                Return If(DeletedBy?.Email, "")
            End Get
        End Property

        Public ReadOnly Property Web As SPWeb
            Get
                Dim p = PathOf(E.S("Web", Site.ServerRelativeUrl)).ToLowerInvariant()
                Dim w = Site.E.Descendants("Web").FirstOrDefault(Function(x) PathOf(x.S("ServerRelativeUrl")).ToLowerInvariant() = p)
                Return New SPWeb(Site, If(w, Site.E.Element("Web")))
            End Get
        End Property
    End Class

    ''' <summary>A site's recycle bin (both stages), or a web's (its first-stage items).</summary>
    Public Class SPRecycleBinItemCollection
        Inherits SPBaseCollection
        Friend Sub New(site As SPSite, web As SPWeb)
            MyBase.New(Function() site.E.Elements("RecycleBinItem").Select(Function(x) New SPRecycleBinItem(site, x)).Where(Function(r) web Is Nothing OrElse (r.ItemState = SPRecycleBinItemState.FirstStageRecycleBin AndAlso r.Web.E Is web.E)))
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As SPRecycleBinItem
            Get
                Return CType(At(index), SPRecycleBinItem)
            End Get
        End Property
    End Class

    Public Enum SPFeatureScope
        ScopeInvalid = 0
        Farm = 1
        WebApplication = 2
        Site = 3
        Web = 4
    End Enum

    Public Enum SPFeatureDefinitionScope
        None = 0
        Farm = 1
        Site = 2
        Web = 3
    End Enum

    ''' <summary>An activated feature: &lt;Feature Id DisplayName Scope Version/&gt;, its definition from the farm's
    ''' &lt;FeatureDefinition Id ...&gt; of the same id when there is one.</summary>
    Public Class SPFeature
        Inherits SPFarmObject
        Friend Sub New(e As XElement)
            MyBase.New(e)
            Bind(Me, e)
        End Sub

        Public Property Version As Version = New Version(1, 0, 0, 0)
        Public Property FeatureDefinitionScope As SPFeatureDefinitionScope = SPFeatureDefinitionScope.Farm

        Public ReadOnly Property DefinitionId As Guid
            Get
                Return IdOf()
            End Get
        End Property

        Public ReadOnly Property Definition As SPFeatureDefinition
            Get
                Dim id = DefinitionId
                Dim d = Root.Elements("FeatureDefinition").FirstOrDefault(Function(x) x.G("Id") = id)
                Return New SPFeatureDefinition(If(d, E))
            End Get
        End Property
    End Class

    Public Class SPFeatureCollection
        Inherits SPBaseCollection
        Friend Sub New(owner As XElement)
            MyBase.New(Function() owner.Elements("Feature").Select(Function(f) New SPFeature(f)))
        End Sub

        Default Public ReadOnly Property Item(featureId As Guid) As SPFeature
            Get
                Return All().Cast(Of SPFeature)().FirstOrDefault(Function(f) f.DefinitionId = featureId)
            End Get
        End Property
    End Class

    Public Class SPFeatureDependency
        Inherits SPFarmObject
        Friend Sub New(e As XElement)
            MyBase.New(e)
        End Sub

        Public ReadOnly Property FeatureId As Guid
            Get
                Return E.G("FeatureId")
            End Get
        End Property
    End Class

    Public Class SPFeatureDependencyCollection
        Inherits SPBaseCollection
        Friend Sub New(owner As XElement)
            MyBase.New(Function() owner.Elements("Dependency").Select(Function(f) New SPFeatureDependency(f)))
        End Sub
    End Class

    ''' <summary>Regional settings of a web (or the nearest parent web that has them): &lt;RegionalSettings LocaleId TimeZone Bias .../&gt;.</summary>
    Public Class SPRegionalSettings
        Inherits SPFarmObject
        Friend Sub New(e As XElement)
            MyBase.New(e)
            Bind(Me, e)
            TimeZone = New SPTimeZone(e)
            Locales = New SPBaseCollection(Function() e.Kids("Locale").Select(Function(l) New SPLocale(l)))
        End Sub

        Public ReadOnly Property TimeZone As SPTimeZone
        Public ReadOnly Property Locales As SPBaseCollection
        Public Property LocaleId As UInteger = 1033
        Public Property AlternateCalendarType As Short
        Public Property CalendarType As Short = 1
        Public Property FirstDayOfWeek As UInteger
        Public Property FirstWeekOfYear As Short
        Public Property Time24 As Boolean
        Public Property WorkDayStartHour As Short = 480
        Public Property WorkDayEndHour As Short = 1020
        Public Property WorkDays As Short = 62

        Public Shared ReadOnly Property GlobalServerLanguage As SPLanguage
            Get
                Return New SPLanguage(CInt(Root.I("LanguageId", 1033)))
            End Get
        End Property
    End Class

    Public Class SPLanguage
        Friend Sub New(lcid As Integer)
            Me.LCID = lcid
        End Sub
        Public ReadOnly Property LCID As Integer
    End Class

    ''' <summary>A time zone: its description and its bias in minutes from UTC.</summary>
    Public Class SPTimeZone
        Private ReadOnly Bias As Integer

        Friend Sub New(e As XElement)
            Description = e.S("TimeZone", "(UTC) Coordinated Universal Time")
            Bias = e.I("Bias")
        End Sub

        Public ReadOnly Property Description As String

        Public Function UTCToLocalTime(date1 As DateTime) As DateTime
            ' The bias is one fixed offset in minutes, added as it is, so no daylight saving rule
            ' is applied. SharePoint converts with the web's time zone, including its daylight
            ' saving periods.
            Return date1.AddMinutes(Bias)
        End Function

    End Class

    Public Class SPLocale
        Friend Sub New(e As XElement)
            LCID = e.I("LCID")
            DisplayName = e.S("DisplayName", CultureInfo.GetCultureInfo(LCID).DisplayName)
        End Sub
        Public ReadOnly Property LCID As Integer
        Public ReadOnly Property DisplayName As String
    End Class

    Public Enum SPUserSolutionStatus
        Activated = 0
        Deactivated = 1
    End Enum

    ''' <summary>A sandboxed solution of a site: &lt;Solution Name SolutionId Status/&gt;.</summary>
    Public Class SPUserSolution
        Inherits SPFarmObject
        Friend Sub New(e As XElement)
            MyBase.New(e)
            Bind(Me, e)
        End Sub
        Public Property Name As String = ""
        Public Property SolutionId As Guid
        Public Property Status As SPUserSolutionStatus
    End Class

    Public Class SPUserSolutionCollection
        Inherits SPBaseCollection
        Friend Sub New(src As Func(Of IEnumerable))
            MyBase.New(src)
        End Sub
    End Class

End Namespace
