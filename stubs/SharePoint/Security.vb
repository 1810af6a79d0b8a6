' Stands in for the SharePoint server object model (Microsoft.SharePoint): users, groups, role definitions,
' role assignments with inheritance and the permission checks computed from them (see Farm.vb).
' <Site> holds <User ID LoginName Name Email IsSiteAdmin IsDomainGroup/> and <Group ID Name Owner ...><Member>login</Member></Group>;
' the root <Web> holds <RoleDefinition Id Name BasePermissions="ViewPages, ViewListItems"/>; a web, list or item
' with HasUniqueRoleAssignments="true" (and every root web) holds <RoleAssignment Principal="login or group" Roles="Read;Contribute"/>.

Namespace Microsoft.SharePoint

    ''' <summary>
    ''' Reads users and groups from the site element's User and Group children, role definitions
    ''' from the nearest web that declares its own, and role assignments from the nearest web, list
    ''' or item that holds them, walking up past elements that inherit. Permission checks take the
    ''' assignments that name the login, a group containing it, or an authenticated-users principal,
    ''' and OR together the base permissions of their bound role definitions. Site admins, the site
    ''' owner and the secondary contact get FullMask. The enum names only a few of the permission
    ''' bits SharePoint defines, so any other flag has no member here.
    ''' </summary>
    <Flags>
    Public Enum SPBasePermissions As ULong
        EmptyMask = 0
        ViewListItems = &H1
        ManageLists = &H800
        ViewPages = &H20000
        ViewUsageData = &H200000
        BrowseDirectories = &H4000000
        BrowseUserInfo = &H8000000
        ManageWeb = &H40000000
        EnumeratePermissions = &H4000000000000000UL
        FullMask = &H7FFFFFFFFFFFFFFFUL
    End Enum

    ''' <summary>A user or a group.</summary>
    Public MustInherit Class SPPrincipal
        Inherits SPFarmObject
        Friend ReadOnly SiteE As XElement

        Friend Sub New(siteE As XElement, e As XElement)
            MyBase.New(e)
            Me.SiteE = siteE
        End Sub

        Public Property ID As Integer
        Public Property Name As String = ""
        Public Property LoginName As String = ""

        Friend Shared Function Find(siteE As XElement, key As String) As SPPrincipal
            Dim u = SPUser.Find(siteE, key)
            If u IsNot Nothing Then Return u
            Dim g = siteE.Elements("Group").FirstOrDefault(Function(x) String.Equals(x.S("Name"), key, StringComparison.OrdinalIgnoreCase) OrElse x.S("ID") = key)
            Return If(g Is Nothing, Nothing, New SPGroup(siteE, g))
        End Function
    End Class

    Public Class SPUser
        Inherits SPPrincipal

        Friend Sub New(siteE As XElement, e As XElement)
            MyBase.New(siteE, e)
            Bind(Me, e)
            If Name = "" Then Name = LoginName
        End Sub

        Public Property Email As String = ""
        Public Property IsSiteAdmin As Boolean
        Public Property IsDomainGroup As Boolean

        Public ReadOnly Property Xml As String
            Get
                Return New XElement("User", E.Attributes()).ToString()
            End Get
        End Property

        Public ReadOnly Property Groups As SPGroupCollection
            Get
                Return New SPGroupCollection(Nothing, Function() SiteE.Elements("Group").Where(Function(g) g.Elements("Member").Any(Function(m) String.Equals(m.Value, LoginName, StringComparison.OrdinalIgnoreCase))))
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return LoginName
        End Function

        ''' <summary>The site's user with that login, id or name; Nothing when there is none.</summary>
        Friend Shared Function Find(siteE As XElement, key As String) As SPUser
            If siteE Is Nothing OrElse String.IsNullOrEmpty(key) Then Return Nothing
            Dim u = siteE.Elements("User").FirstOrDefault(Function(x) String.Equals(x.S("LoginName"), key, StringComparison.OrdinalIgnoreCase))
            If u Is Nothing Then u = siteE.Elements("User").FirstOrDefault(Function(x) x.S("ID") = key OrElse String.Equals(x.S("Name"), key, StringComparison.OrdinalIgnoreCase))
            Return If(u Is Nothing, Nothing, New SPUser(siteE, u))
        End Function

        Friend Shared Function CurrentUserId(siteE As XElement) As Integer
            Dim u = Find(siteE, CurrentLogin)
            Return If(u Is Nothing, 0, u.ID)
        End Function
    End Class

    Public Class SPUserCollection
        Inherits SPBaseCollection
        Friend Sub New(web As SPWeb, src As Func(Of IEnumerable(Of XElement)))
            MyBase.New(Function() src().Select(Function(u) New SPUser(u.Up("Site"), u)))
        End Sub

        Default Public ReadOnly Property Item(key As Object) As SPUser
            Get
                Return CType(At(key), SPUser)
            End Get
        End Property

        Public Function GetByID(id As Integer) As SPUser
            Dim u = All().Cast(Of SPUser)().FirstOrDefault(Function(x) x.ID = id)
            If u Is Nothing Then Throw New SPException("User cannot be found.")
            Return u
        End Function
    End Class

    Public Class SPGroup
        Inherits SPPrincipal

        Friend Sub New(siteE As XElement, e As XElement)
            MyBase.New(siteE, e)
            Bind(Me, e)
            LoginName = Name
            Users = New SPUserCollection(Nothing, Function() siteE.Elements("User").Where(Function(u) e.Elements("Member").Any(Function(m) String.Equals(m.Value, u.S("LoginName"), StringComparison.OrdinalIgnoreCase))))
        End Sub

        Public ReadOnly Property Users As SPUserCollection
        Public Property Description As String = ""
        Public Property AllowMembersEditMembership As Boolean
        Public Property AllowRequestToJoinLeave As Boolean
        Public Property AutoAcceptRequestToJoinLeave As Boolean
        Public Property OnlyAllowMembersViewMembership As Boolean = True

        Public ReadOnly Property Owner As SPPrincipal
            Get
                Return Find(SiteE, E.S("Owner"))
            End Get
        End Property

        Friend Function HasMember(login As String) As Boolean
            Return E.Elements("Member").Any(Function(m) String.Equals(m.Value, login, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>The name of the group, as SPGroup.ToString returns it.</summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class SPGroupCollection
        Inherits SPBaseCollection
        Friend Sub New(web As SPWeb, src As Func(Of IEnumerable(Of XElement)))
            MyBase.New(Function() src().Select(Function(g) New SPGroup(g.Up("Site"), g)))
        End Sub

        Default Public ReadOnly Property Item(key As Object) As SPGroup
            Get
                Return CType(At(key), SPGroup)
            End Get
        End Property

        Public Function GetByID(id As Integer) As SPGroup
            Dim g = All().Cast(Of SPGroup)().FirstOrDefault(Function(x) x.ID = id)
            If g Is Nothing Then Throw New SPException("Group cannot be found.")
            Return g
        End Function
    End Class

    Public Class SPRoleDefinition
        Inherits SPFarmObject

        Public Sub New()
            MyBase.New(New XElement("RoleDefinition"))
        End Sub

        Friend Sub New(e As XElement)
            MyBase.New(e)
            Bind(Me, e)
        End Sub

        Public Property Id As Integer
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property BasePermissions As SPBasePermissions
    End Class

    Public Class SPRoleDefinitionCollection
        Inherits SPBaseCollection
        Friend Sub New(web As SPWeb)
            MyBase.New(Function() DefinitionsOf(web.E).Select(Function(r) New SPRoleDefinition(r)))
        End Sub

        ''' <summary>The role definitions of the nearest web that has its own.</summary>
        Friend Shared Function DefinitionsOf(e As XElement) As IEnumerable(Of XElement)
            For Each w In e.AncestorsAndSelf("Web")
                If w.Elements("RoleDefinition").Any() Then Return w.Elements("RoleDefinition")
            Next
            Return Enumerable.Empty(Of XElement)()
        End Function

        Default Public ReadOnly Property Item(key As Object) As SPRoleDefinition
            Get
                Return CType(At(key), SPRoleDefinition)
            End Get
        End Property

        Public Function GetById(id As Integer) As SPRoleDefinition
            Dim r = All().Cast(Of SPRoleDefinition)().FirstOrDefault(Function(x) x.Id = id)
            If r Is Nothing Then Throw New SPException("Cannot find the role definition " & id)
            Return r
        End Function
    End Class

    Public Class SPRoleAssignment
        Inherits SPFarmObject
        Friend Sub New(siteE As XElement, e As XElement)
            MyBase.New(e)
            Member = SPPrincipal.Find(siteE, e.S("Principal"))
            Dim defs = SPRoleDefinitionCollection.DefinitionsOf(e).ToList()
            RoleDefinitionBindings = New SPRoleDefinitionBindingCollection(Function() e.S("Roles").Split(";"c).Select(Function(n) defs.FirstOrDefault(Function(d) String.Equals(d.S("Name"), n.Trim(), StringComparison.OrdinalIgnoreCase))).Where(Function(d) d IsNot Nothing).Select(Function(d) New SPRoleDefinition(d)))
        End Sub

        Public ReadOnly Property Member As SPPrincipal
        Public ReadOnly Property RoleDefinitionBindings As SPRoleDefinitionBindingCollection
    End Class

    Public Class SPRoleDefinitionBindingCollection
        Inherits SPBaseCollection
        Friend Sub New(src As Func(Of IEnumerable))
            MyBase.New(src)
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As SPRoleDefinition
            Get
                Return CType(At(index), SPRoleDefinition)
            End Get
        End Property
    End Class

    ''' <summary>The role assignments that hold for a web, list or item: its own when it has unique ones, else its parent's.</summary>
    Public Class SPRoleAssignmentCollection
        Inherits SPBaseCollection
        Friend ReadOnly Owner As XElement

        Friend Sub New(web As SPWeb, owner As XElement)
            MyBase.New(Function() Holder(owner).Elements("RoleAssignment").Select(Function(r) New SPRoleAssignment(owner.Up("Site"), r)).Where(Function(r) r.Member IsNot Nothing))
            Me.Owner = owner
        End Sub

        ''' <summary>The securable element whose role assignments hold for e.</summary>
        Friend Shared Function Holder(e As XElement) As XElement
            Dim x = e
            While x IsNot Nothing
                If x.Name = "Web" AndAlso (x.Parent.Name = "Site" OrElse x.B("HasUniqueRoleAssignments")) Then Return x
                If (x.Name = "List" OrElse x.Name = "Item") AndAlso x.B("HasUniqueRoleAssignments") Then Return x
                x = x.Parent
            End While
            Return e
        End Function

        Friend Function Principals() As List(Of String)
            Return Holder(Owner).Elements("RoleAssignment").Select(Function(r) r.S("Principal").ToLowerInvariant()).ToList()
        End Function

        Default Public ReadOnly Property Item(index As Integer) As SPRoleAssignment
            Get
                Return CType(At(index), SPRoleAssignment)
            End Get
        End Property

        Public Function GetAssignmentByPrincipal(principal As SPPrincipal) As SPRoleAssignment
            ' Looks the assignment up by the principal's Name, ignoring case, where SharePoint
            ' looks it up by the principal's ID.
            Dim r = All().Cast(Of SPRoleAssignment)().FirstOrDefault(Function(a) String.Equals(a.Member.Name, principal.Name, StringComparison.OrdinalIgnoreCase))
            If r Is Nothing Then Throw New ArgumentException("Value does not fall within the expected range.")
            Return r
        End Function

        ''' <summary>The assignments that give the login rights: to the user, to a group it is in, or to all authenticated users.</summary>
        Friend Shared Function ForLogin(owner As XElement, login As String) As IEnumerable(Of SPRoleAssignment)
            Dim siteE = owner.Up("Site")
            Return Holder(owner).Elements("RoleAssignment").Select(Function(r) New SPRoleAssignment(siteE, r)).Where(Function(a) Applies(a.Member, login) OrElse String.Equals(a.Member?.Name, login, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Shared Function Applies(p As SPPrincipal, login As String) As Boolean
            If p Is Nothing Then Return False
            If String.Equals(p.LoginName, login, StringComparison.OrdinalIgnoreCase) Then Return True
            If TypeOf p Is SPGroup Then Return CType(p, SPGroup).HasMember(login)
            Return p.LoginName.EndsWith("authenticated users", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>The union of the permissions the login holds on the element; site administrators hold all.</summary>
        Friend Shared Function EffectivePermissions(web As SPWeb, owner As XElement, login As String) As SPBasePermissions
            Dim siteE = owner.Up("Site")
            Dim u = SPUser.Find(siteE, login)
            If (u IsNot Nothing AndAlso u.IsSiteAdmin) OrElse String.Equals(siteE.S("Owner"), login, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(siteE.S("SecondaryContact"), login, StringComparison.OrdinalIgnoreCase) Then Return SPBasePermissions.FullMask
            Dim p = SPBasePermissions.EmptyMask
            For Each a In ForLogin(owner, login)
                For Each d As SPRoleDefinition In a.RoleDefinitionBindings
                    p = p Or d.BasePermissions
                Next
            Next
            Return p
        End Function
    End Class

    ''' <summary>What a user or group is given on a web, list or item: the role assignments that reach it.</summary>
    Public Class SPPermissionInfo
        Friend Sub New(web As SPWeb, owner As XElement, userName As String)
            RoleAssignments = SPRoleAssignmentCollection.ForLogin(owner, userName).ToList().AsReadOnly()
        End Sub

        Public ReadOnly Property RoleAssignments As System.Collections.ObjectModel.ReadOnlyCollection(Of SPRoleAssignment)
    End Class

End Namespace
