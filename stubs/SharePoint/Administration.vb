' Stands in for the SharePoint server object model (Microsoft.SharePoint.Administration): the farm, its servers,
' web services, web applications and content databases, read from the farm kept in memory (see Farm.vb).
' <Farm> holds <Server Name Role/>, <FeatureDefinition>, <QuotaTemplate>, <ListTemplate>, <WebTemplate> and
' <WebApplication Name ...> elements; a web application holds <AlternateUrl Uri Zone/>, <IisSettings Zone .../>,
' <Prefix Name PrefixType/>, <Feature/>, <BlockedFileExtension>exe</BlockedFileExtension>, <JobDefinition Name/>,
' <ApplicationPool .../>, <FormDigestSettings .../>, <DataRetrievalProvider .../>, <OutboundMail Server .../>
' and <ContentDatabase Name Server ...> elements that hold the <Site>s.

Namespace Microsoft.SharePoint.Administration

    Public Enum SPUrlZone
        [Default] = 0
        Intranet = 1
        Internet = 2
        Custom = 3
        Extranet = 4
    End Enum

    Public Enum SPObjectStatus
        Online = 0
        Disabled = 1
        Offline = 2
        Unprovisioning = 3
        Provisioning = 4
        Upgrading = 5
    End Enum

    Public Enum SPServerRole
        Invalid = 0
        WebFrontEnd = 1
        Application = 2
        SingleServer = 3
    End Enum

    Public Enum SPUsageReportType
        url = 0
        user = 1
    End Enum

    Public Enum SPUsagePeriodType
        day = 0
        lastMonth = 1
    End Enum

    Public Enum SPPrefixType
        ExplicitInclusion = 0
        WildcardInclusion = 1
    End Enum

    Public Enum IdentityType
        LocalSystem = 0
        LocalService = 1
        NetworkService = 2
        SpecificUser = 3
    End Enum

    ''' <summary>An object of the farm's configuration with a name and an id.</summary>
    Public Class SPPersistedObject
        Inherits SPFarmObject
        Friend Sub New(e As XElement)
            MyBase.New(e)
            Bind(Me, e)
        End Sub

        Public Property Name As String = ""
        Public Property Status As SPObjectStatus

        Public ReadOnly Property Farm As SPFarm
            Get
                Return New SPFarm(Root)
            End Get
        End Property

        Public ReadOnly Property Id As Guid
            Get
                Return IdOf()
            End Get
        End Property
    End Class

    Public Class SPFarm
        Inherits SPPersistedObject
        Friend Sub New(e As XElement)
            MyBase.New(e)
        End Sub

        Public Shared ReadOnly Property Local As SPFarm
            Get
                Return New SPFarm(Root)
            End Get
        End Property

        Public ReadOnly Property Servers As SPServerCollection
            Get
                Return New SPServerCollection(Function() E.Elements("Server").Select(Function(s) New SPServer(s)))
            End Get
        End Property

        Public ReadOnly Property FeatureDefinitions As SPFeatureDefinitionCollection
            Get
                Return New SPFeatureDefinitionCollection(Function() E.Elements("FeatureDefinition").Select(Function(d) New SPFeatureDefinition(d)))
            End Get
        End Property

        Public ReadOnly Property AlternateUrlCollections As SPAlternateUrlCollectionManager
            Get
                ' The web applications' urls, then those of the external resources (<ExternalResource Name>) mapped in the farm.
                Return New SPAlternateUrlCollectionManager(Function() E.Descendants("WebApplication").Concat(E.Elements("ExternalResource")).Select(Function(w) New SPAlternateUrlCollection(w)))
            End Get
        End Property
    End Class

    Public Class SPServer
        Inherits SPPersistedObject
        Friend Sub New(e As XElement)
            MyBase.New(e)
            Bind(Me, e)
        End Sub
        Public Property Role As SPServerRole = SPServerRole.WebFrontEnd
        Friend Property Address As String = ""
    End Class

    Public Class SPServerCollection
        Inherits SPBaseCollection
        Friend Sub New(src As Func(Of IEnumerable))
            MyBase.New(src)
        End Sub
    End Class

    ''' <summary>The content web service (all web applications but Central Administration) or the administration one.</summary>
    Public Class SPWebService
        Inherits SPPersistedObject
        Private ReadOnly Admin As Boolean

        Friend Sub New(admin As Boolean)
            MyBase.New(Root)
            Me.Admin = admin
            Name = If(admin, "WSS_Administration", "")
        End Sub

        Public Sub New()
            Me.New(False)
        End Sub

        Public Shared ReadOnly Property ContentService As SPWebService
            Get
                Return New SPWebService(False)
            End Get
        End Property

        Public Shared ReadOnly Property AdministrationService As SPWebService
            Get
                Return New SPWebService(True)
            End Get
        End Property

        Public ReadOnly Property WebApplications As SPWebApplicationCollection
            Get
                Return New SPWebApplicationCollection(Function() E.Elements("WebApplication").Where(Function(w) w.B("IsAdministrationWebApplication") = Admin).Select(Function(w) SPWebApplication.Make(w)))
            End Get
        End Property

        ''' <summary>The farm's features (the &lt;Feature&gt;s under &lt;Farm&gt;) are activated on the content service.</summary>
        Public ReadOnly Property Features As SPFeatureCollection
            Get
                Return New SPFeatureCollection(If(Admin, New XElement("Farm"), E))
            End Get
        End Property

        Public ReadOnly Property QuotaTemplates As SPQuotaTemplateCollection
            Get
                Return New SPQuotaTemplateCollection(Function() E.Elements("QuotaTemplate").Select(Function(q) New SPQuotaTemplate(q)))
            End Get
        End Property

        Public ReadOnly Property UsageSettings As SPUsageSettings
            Get
                Return New SPUsageSettings(E.Element("UsageSettings"))
            End Get
        End Property
    End Class

    Public Class SPUsageSettings
        Friend Sub New(e As XElement)
            UsageProcessingEnabled = e Is Nothing OrElse e.S("UsageProcessingEnabled", "true").ToLowerInvariant() = "true"
            LoggingEnabled = e Is Nothing OrElse e.S("LoggingEnabled", "true").ToLowerInvariant() = "true"
        End Sub
        Public Property UsageProcessingEnabled As Boolean
        Public Property LoggingEnabled As Boolean
    End Class

    Public Class SPWebServiceCollection
        Inherits SPBaseCollection
        Public Sub New(farm As SPFarm)
            ' The farm argument is ignored: this stub always yields the content service and then
            ' the administration service, built fresh on each read, whereas SharePoint lists the
            ' web services of the farm it is given.
            MyBase.New(Function() {SPWebService.ContentService, SPWebService.AdministrationService})
        End Sub
    End Class

    Public Class SPWebApplication
        Inherits SPPersistedObject

        Friend Sub New(e As XElement)
            MyBase.New(e)
            Bind(Me, e)
            For Each x In e.Elements("BlockedFileExtension")
                BlockedFileExtensions.Add(x.Value)
            Next
            ApplicationPool = New SPApplicationPool(e.Element("ApplicationPool"))
            FormDigestSettings = New SPFormDigestSettings(If(e.Element("FormDigestSettings"), New XElement("FormDigestSettings")))
            DataRetrievalProvider = New SPDataRetrievalProvider(If(e.Element("DataRetrievalProvider"), New XElement("DataRetrievalProvider")))
            IisSettings = New Dictionary(Of SPUrlZone, SPIisSettings)
            For Each x In e.Elements("IisSettings")
                IisSettings(CType(Convert(x.S("Zone", "Default"), GetType(SPUrlZone)), SPUrlZone)) = New SPIisSettings(x)
            Next
        End Sub

        Friend Shared Function Make(e As XElement) As SPWebApplication
            Return If(e.B("IsAdministrationWebApplication"), New SPAdministrationWebApplication(e), New SPWebApplication(e))
        End Function

        ''' <summary>The web application element that serves the url's host and port, from its alternate urls.</summary>
        Friend Shared Function AppElementFor(u As Uri) As XElement
            Dim a = u.GetLeftPart(UriPartial.Authority).ToLowerInvariant()
            Dim h = u.Host.ToLowerInvariant()
            Dim apps = Root.Elements("WebApplication").ToList()
            Dim m = apps.FirstOrDefault(Function(w) w.Elements("AlternateUrl").Any(Function(x) New Uri(x.S("Uri")).GetLeftPart(UriPartial.Authority).ToLowerInvariant() = a))
            If m Is Nothing Then m = apps.FirstOrDefault(Function(w) w.Elements("AlternateUrl").Any(Function(x) New Uri(x.S("Uri")).Host.ToLowerInvariant() = h AndAlso New Uri(x.S("Uri")).Port = u.Port))
            Return m
        End Function

        ' The web application that serves the url; Nothing when none does.
        Public Shared Function Lookup(requestUri As Uri) As SPWebApplication
            Dim e = AppElementFor(requestUri)
            Return If(e Is Nothing, Nothing, Make(e))
        End Function

        Public ReadOnly Property BlockedFileExtensions As New Collection(Of String)
        Public ReadOnly Property ApplicationPool As SPApplicationPool
        Public ReadOnly Property FormDigestSettings As SPFormDigestSettings
        Public ReadOnly Property DataRetrievalProvider As SPDataRetrievalProvider
        Public ReadOnly Property IisSettings As Dictionary(Of SPUrlZone, SPIisSettings)
        Public Property AlertsEnabled As Boolean = True
        Public Property AlertsLimited As Boolean = True
        Public Property AlertsMaximum As Integer = 500
        Public Property AllowAccessToWebPartCatalog As Boolean = True
        Public Property AllowContributorsToEditScriptableParts As Boolean
        Public Property AllowDesigner As Boolean = True
        Public Property AllowMasterPageEditing As Boolean = True
        Public Property AllowOMCodeOverrideThrottleSettings As Boolean = True
        Public Property AllowPartToPartCommunication As Boolean = True
        Public Property AllowRevertFromTemplate As Boolean = True
        Public Property AutomaticallyDeleteUnusedSiteCollections As Boolean
        Public Property ChangeLogExpirationEnabled As Boolean = True
        Public Property ChangeLogRetentionPeriod As TimeSpan = TimeSpan.FromDays(60)
        Public Property DailyStartUnthrottledPrivilegedOperationsHour As Integer
        Public Property DailyStartUnthrottledPrivilegedOperationsMinute As Integer
        Public Property DailyUnthrottledPrivilegedOperationsDuration As Integer
        Public Property DefaultQuotaTemplate As String = ""
        Public Property DefaultTimeZone As Short = -1
        Public Property EventHandlersEnabled As Boolean = True
        Public Property InheritDataRetrievalSettings As Boolean = True
        Public Property IsAdministrationWebApplication As Boolean
        Public Property MaxItemsPerThrottledOperation As UInteger = 5000
        Public Property MaxItemsPerThrottledOperationOverride As UInteger = 20000
        Public Property MaxQueryLookupFields As Integer = 12
        Public Property MaxUniquePermScopesPerList As Integer = 50000
        Public Property MaximumFileSize As Integer = 250
        Public Property MetaWeblogAuthenticationEnabled As Boolean
        Public Property MetaWeblogEnabled As Boolean = True
        Public Property OutboundMailReplyToAddress As String = ""
        Public Property OutboundMailSenderAddress As String = ""
        Public Property PresenceEnabled As Boolean = True
        Public Property RecycleBinCleanupEnabled As Boolean = True
        Public Property RecycleBinEnabled As Boolean = True
        Public Property RecycleBinRetentionPeriod As Integer = 30
        Public Property RequireContactForSelfServiceSiteCreation As Boolean
        Public Property RightsMask As SPBasePermissions = SPBasePermissions.FullMask
        Public Property SecondStageRecycleBinQuota As Integer = 50
        Public Property SelfServiceSiteCreationEnabled As Boolean
        Public Property SendLoginCredentialsByEmail As Boolean = True
        Public Property SendUnusedSiteCollectionNotifications As Boolean
        Public Property ShowURLStructure As Boolean
        Public Property SyndicationEnabled As Boolean = True
        Public Property UnthrottledPrivilegedOperationWindowEnabled As Boolean
        Public Property UnusedSiteNotificationPeriod As TimeSpan = TimeSpan.FromDays(90)
        Public Property UnusedSiteNotificationsBeforeDeletion As Integer = 28
        Public Property Version As Long

        Public ReadOnly Property AlternateUrls As SPAlternateUrlCollection
            Get
                Return New SPAlternateUrlCollection(E)
            End Get
        End Property

        ''' <summary>The public url of the zone: its alternate url, else the default zone's.</summary>
        Public Function GetResponseUri(zone As SPUrlZone) As Uri
            Dim z = AlternateUrls.Cast(Of SPAlternateUrl)().ToList()
            Dim a = If(z.FirstOrDefault(Function(x) x.UrlZone = zone), z.FirstOrDefault(Function(x) x.UrlZone = SPUrlZone.Default))
            Return If(a Is Nothing, Nothing, a.Uri)
        End Function

        Public ReadOnly Property Sites As SPSiteCollection
            Get
                Dim authority = GetResponseUri(SPUrlZone.Default)?.GetLeftPart(UriPartial.Authority)
                Return New SPSiteCollection(Function() E.Descendants("Site").Select(Function(s) New SPSite(s, authority)))
            End Get
        End Property

        Public ReadOnly Property ContentDatabases As SPContentDatabaseCollection
            Get
                Return New SPContentDatabaseCollection(Function() E.Elements("ContentDatabase").Select(Function(d) New SPContentDatabase(d)))
            End Get
        End Property

        Public ReadOnly Property Features As SPFeatureCollection
            Get
                Return New SPFeatureCollection(E)
            End Get
        End Property

        Public ReadOnly Property Prefixes As SPPrefixCollection
            Get
                Return New SPPrefixCollection(Function() E.Elements("Prefix").Select(Function(p) New SPPrefix(p)))
            End Get
        End Property

        Public ReadOnly Property JobDefinitions As SPJobDefinitionCollection
            Get
                Return New SPJobDefinitionCollection(Function() E.Elements("JobDefinition").Select(Function(j) New SPJobDefinition(j)))
            End Get
        End Property

        Public ReadOnly Property OutboundMailServiceInstance As SPOutboundMailServiceInstance
            Get
                Dim m = E.Element("OutboundMail")
                Return If(m Is Nothing, Nothing, New SPOutboundMailServiceInstance(m))
            End Get
        End Property
    End Class

    Public Class SPAdministrationWebApplication
        Inherits SPWebApplication
        Friend Sub New(e As XElement)
            MyBase.New(e)
        End Sub

        Public Shared ReadOnly Property Local As SPAdministrationWebApplication
            Get
                Dim e = Root.Elements("WebApplication").FirstOrDefault(Function(w) w.B("IsAdministrationWebApplication"))
                Return If(e Is Nothing, Nothing, New SPAdministrationWebApplication(e))
            End Get
        End Property
    End Class

    Public Class SPWebApplicationCollection
        Inherits SPBaseCollection
        Friend Sub New(src As Func(Of IEnumerable))
            MyBase.New(src)
        End Sub

        Default Public ReadOnly Property Item(key As Object) As SPWebApplication
            Get
                Return CType(At(key), SPWebApplication)
            End Get
        End Property
    End Class

    Public Class SPSiteCollection
        Inherits SPBaseCollection
        Friend Sub New(src As Func(Of IEnumerable))
            MyBase.New(src)
        End Sub

        Default Public ReadOnly Property Item(key As Object) As SPSite
            Get
                If TypeOf key Is String Then
                    Dim p = PathOf(CStr(key)).ToLowerInvariant()
                    Return All().Cast(Of SPSite)().First(Function(s) PathOf(s.Url).ToLowerInvariant() = p)
                End If
                Return CType(At(key), SPSite)
            End Get
        End Property
    End Class

    Public Class SPAlternateUrl
        Inherits SPFarmObject
        Friend Sub New(e As XElement)
            MyBase.New(e)
            Uri = New Uri(e.S("Uri"))
            UrlZone = CType(Convert(e.S("Zone", "Default"), GetType(SPUrlZone)), SPUrlZone)
            IncomingUrl = e.S("IncomingUrl", Uri.ToString().TrimEnd("/"c))
        End Sub

        Public ReadOnly Property Uri As Uri
        Public ReadOnly Property UrlZone As SPUrlZone
        Public ReadOnly Property IncomingUrl As String
    End Class

    ''' <summary>The alternate urls of one web application or external resource.</summary>
    Public Class SPAlternateUrlCollection
        Inherits SPBaseCollection
        Friend Sub New(app As XElement)
            MyBase.New(Function() app.Elements("AlternateUrl").Select(Function(a) New SPAlternateUrl(a)))
            DisplayName = app.S("Name")
        End Sub

        Public ReadOnly Property DisplayName As String
    End Class

    Public Class SPAlternateUrlCollectionManager
        Inherits SPBaseCollection
        Friend Sub New(src As Func(Of IEnumerable))
            MyBase.New(src)
        End Sub
    End Class

    Public Class SPDatabase
        Inherits SPPersistedObject
        Friend Sub New(e As XElement)
            MyBase.New(e)
        End Sub

        ''' <summary>The connection string of the database on the SQL Server stand-in (see ContentDatabaseWriter).</summary>
        Public ReadOnly Property DatabaseConnectionString As String
            Get
                Return ContentDatabaseWriter.ConnectionString(Name)
            End Get
        End Property
    End Class

    Public Class SPContentDatabase
        Inherits SPDatabase
        Friend Sub New(e As XElement)
            MyBase.New(e)
            Bind(Me, e)
        End Sub

        Public Property Server As String = ""
        Public Property MaximumSiteCount As Integer = 15000
        Public Property WarningSiteCount As Integer = 9000
        Public Property DiskSizeRequired As ULong
        Public Property IsAttachedToFarm As Boolean = True

        Public ReadOnly Property ExistsInFarm As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property CurrentSiteCount As Integer
            Get
                Return E.Elements("Site").Count()
            End Get
        End Property
    End Class

    Public Class SPContentDatabaseCollection
        Inherits SPBaseCollection
        Friend Sub New(src As Func(Of IEnumerable))
            MyBase.New(src)
        End Sub
    End Class

    ''' <summary>A feature definition of the farm: &lt;FeatureDefinition Id DisplayName Scope Version&gt;&lt;Dependency FeatureId/&gt;.</summary>
    Public Class SPFeatureDefinition
        Inherits SPPersistedObject
        Friend Sub New(e As XElement)
            MyBase.New(e)
            Bind(Me, e)
        End Sub

        Public Property DisplayName As String = ""
        Public Property Title As String = ""
        Public Property Description As String = ""
        Public Property Hidden As Boolean
        Public Property Scope As SPFeatureScope
        Public Property Version As Version = New Version(1, 0, 0, 0)

        Public Function GetTitle(culture As Globalization.CultureInfo) As String
            ' The culture is ignored in this stub: the title comes back as written, or the display
            ' name when there is no title, whereas SharePoint resolves the feature's title
            ' resources for the culture it is given.
            Return If(Title = "", DisplayName, Title)
        End Function

        Public Function GetDescription(culture As Globalization.CultureInfo) As String
            ' The culture is ignored here as well: the description is returned as written, whereas
            ' SharePoint gives the description localized for the culture passed in.
            Return Description
        End Function


        Public ReadOnly Property ActivationDependencies As SPFeatureDependencyCollection
            Get
                Return New SPFeatureDependencyCollection(E)
            End Get
        End Property
    End Class

    Public Class SPFeatureDefinitionCollection
        Inherits SPBaseCollection
        Friend Sub New(src As Func(Of IEnumerable))
            MyBase.New(src)
        End Sub

        Default Public ReadOnly Property Item(featureId As Guid) As SPFeatureDefinition
            Get
                Return All().Cast(Of SPFeatureDefinition)().FirstOrDefault(Function(d) d.Id = featureId)
            End Get
        End Property
    End Class

    Public Class SPIisSettings
        Inherits SPFarmObject
        Friend Sub New(e As XElement)
            MyBase.New(e)
            Bind(Me, e)
        End Sub
        Public Property AllowAnonymous As Boolean
        Public Property AuthenticationMode As System.Web.Configuration.AuthenticationMode = System.Web.Configuration.AuthenticationMode.Windows
        Public Property ClientObjectModelRequiresUseRemoteAPIsPermission As Boolean = True
        Public Property DisableKerberos As Boolean = True
        Public Property EnableClientIntegration As Boolean = True
        Public Property UseBasicAuthentication As Boolean
        Public Property PreferredInstanceId As Integer
    End Class

    Public Class SPApplicationPool
        Friend Sub New(e As XElement)
            Name = e.S("Name", "SharePoint - 80")
            Username = e.S("Username")
            Status = CType(Convert(e.S("Status", "Online"), GetType(SPObjectStatus)), SPObjectStatus)
            CurrentIdentityType = CType(Convert(e.S("CurrentIdentityType", "SpecificUser"), GetType(IdentityType)), IdentityType)
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property Username As String
        Public ReadOnly Property Status As SPObjectStatus
        Public ReadOnly Property CurrentIdentityType As IdentityType
    End Class

    Public Class SPFormDigestSettings
        Friend Sub New(e As XElement)
            Enabled = e.S("Enabled", "true").ToLowerInvariant() = "true"
            Expires = e.B("Expires")
            Timeout = If(e.S("Timeout") = "", TimeSpan.FromMinutes(30), TimeSpan.Parse(e.S("Timeout")))
        End Sub
        Public ReadOnly Property Enabled As Boolean
        Public ReadOnly Property Expires As Boolean
        Public ReadOnly Property Timeout As TimeSpan
    End Class

    Public Class SPDataRetrievalProvider
        Friend Sub New(e As XElement)
            Enabled = e.S("Enabled", "true").ToLowerInvariant() = "true"
            UpdateAllowed = e.S("UpdateAllowed", "true").ToLowerInvariant() = "true"
            RequestTimeout = e.I("RequestTimeout", 30)
            MaximumResponseSize = e.I("MaximumResponseSize", 2048)
            OleDbProviders = New Collection(Of String)(e.Elements("OleDbProvider").Select(Function(p) p.Value).ToList())
        End Sub
        Public ReadOnly Property Enabled As Boolean
        Public ReadOnly Property UpdateAllowed As Boolean
        Public ReadOnly Property RequestTimeout As Integer
        Public ReadOnly Property MaximumResponseSize As Integer
        Public ReadOnly Property OleDbProviders As Collection(Of String)
    End Class

    Public Class SPOutboundMailServiceInstance
        Friend Sub New(e As XElement)
            Server = New SPServer(New XElement("Server", New XAttribute("Name", e.S("Server")), New XAttribute("Address", e.S("Server"))))
        End Sub
        Public ReadOnly Property Server As SPServer
    End Class

    Public Class SPJobDefinition
        Inherits SPPersistedObject
        Friend Sub New(e As XElement)
            MyBase.New(e)
        End Sub
    End Class

    Public Class SPJobDefinitionCollection
        Inherits SPBaseCollection
        Friend Sub New(src As Func(Of IEnumerable))
            MyBase.New(src)
        End Sub
    End Class

    Public Class SPQuota
        Friend Sub New(e As XElement)
            QuotaID = CUShort(e.I("QuotaID"))
            StorageMaximumLevel = CLng(Val(e.S("StorageMaximumLevel", "0")))
            StorageWarningLevel = CLng(Val(e.S("StorageWarningLevel", "0")))
        End Sub
        Public ReadOnly Property QuotaID As UShort
        Public ReadOnly Property StorageMaximumLevel As Long
        Public ReadOnly Property StorageWarningLevel As Long
    End Class

    Public Class SPQuotaTemplate
        Friend Sub New(e As XElement)
            Name = e.S("Name")
            QuotaID = CUShort(e.I("QuotaID"))
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property QuotaID As UShort
    End Class

    Public Class SPQuotaTemplateCollection
        Inherits SPBaseCollection
        Friend Sub New(src As Func(Of IEnumerable))
            MyBase.New(src)
        End Sub
    End Class

    Public Class SPPrefix
        Friend Sub New(e As XElement)
            Name = e.S("Name")
            PrefixType = CType(Convert(e.S("PrefixType", "WildcardInclusion"), GetType(SPPrefixType)), SPPrefixType)
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property PrefixType As SPPrefixType
    End Class

    Public Class SPPrefixCollection
        Inherits SPBaseCollection
        Friend Sub New(src As Func(Of IEnumerable))
            MyBase.New(src)
        End Sub
    End Class

    ''' <summary>The farm's usage service: usage logging is on unless the farm's &lt;UsageSettings LoggingEnabled="false"/&gt; says so.</summary>
    Public Class SPUsageService
        Public ReadOnly Property UsageManager As SPUsageManager
            Get
                Return New SPUsageManager()
            End Get
        End Property
    End Class

    Public Class SPUsageManager
        Public ReadOnly Property LoggingEnabled As Boolean
            Get
                Return SPWebService.ContentService.UsageSettings.LoggingEnabled
            End Get
        End Property
    End Class

End Namespace
