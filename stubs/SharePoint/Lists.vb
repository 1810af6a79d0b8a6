' Stands in for the SharePoint server object model (Microsoft.SharePoint): lists, items, fields, views,
' folders, files, versions and content types, read from the farm kept in memory (see Farm.vb).
' <List Title Url BaseTemplate ...> holds <Field>, <View>, <ContentType>, <RoleAssignment>, <WorkflowAssociation>
' and <Item ID Name FileSystemObjectType ...field values as attributes...>; an item holds <Version>, <Workflow>,
' <Attachment>, <RoleAssignment> and, when it is a folder, more <Item>s. A list's fields are its <Field>s in the
' farm file's order (an item's values by index follow it), then the built-in ones it does not name, a library's
' DocIcon and LinkFilename, and a WorkflowStatus column per <WorkflowAssociation>, valued from the item's <Workflow>.

Namespace Microsoft.SharePoint

    Public Class SPList
        Inherits SPFarmObject

        Friend Sub New(web As SPWeb, e As XElement)
            MyBase.New(e)
            ParentWeb = web
            Fields = New SPFieldCollection(web, Me, e)
            Views = New SPViewCollection(Me)
            ContentTypes = New SPContentTypeCollection(web, e)
            RoleAssignments = New SPRoleAssignmentCollection(web, e)
            Audit = New SPAudit(web.Site, e)
            WorkflowAssociations = New SPWorkflowAssociationCollection(Function() e.Kids("WorkflowAssociation").Select(Function(x) New SPWorkflowAssociation(x)))
            Bind(Me, e)
            If e.S("BaseType") = "" Then BaseType = If(IsLibrary(e), SPBaseType.DocumentLibrary, SPBaseType.GenericList)
            ' A list never changed since it was made was last modified and last deleted from when it was created.
            If e.Attribute("LastItemModifiedDate") Is Nothing Then LastItemModifiedDate = Created
            If e.Attribute("LastItemDeletedDate") Is Nothing Then LastItemDeletedDate = Created
        End Sub

        Public ReadOnly Property Lists As SPListCollection
            Get
                Return ParentWeb.Lists
            End Get
        End Property

        ''' <summary>A list object of the class that fits its base type.</summary>
        Friend Shared Function Make(web As SPWeb, e As XElement) As SPList
            Dim t = CType(Convert(e.S("BaseTemplate", "GenericList"), GetType(SPListTemplateType)), SPListTemplateType)
            If t = SPListTemplateType.PictureLibrary Then Return New SPPictureLibrary(web, e)
            If IsLibrary(e) Then Return New SPDocumentLibrary(web, e)
            Return New SPList(web, e)
        End Function

        ''' <summary>Whether the list is a library: its BaseType says so, or (when it names none) its template is one of a library.</summary>
        Friend Shared Function IsLibrary(e As XElement) As Boolean
            If e.S("BaseType") <> "" Then Return e.S("BaseType") = "DocumentLibrary" OrElse e.S("BaseType") = "1"
            Dim t = CType(Convert(e.S("BaseTemplate", "GenericList"), GetType(SPListTemplateType)), SPListTemplateType)
            Return {101, 109, 111, 113, 114, 115, 116, 117, 119, 130, 212}.Contains(CInt(t))
        End Function

        Public ReadOnly Property ParentWeb As SPWeb
        Public ReadOnly Property Fields As SPFieldCollection
        Public ReadOnly Property Views As SPViewCollection
        Public ReadOnly Property ContentTypes As SPContentTypeCollection
        Public ReadOnly Property RoleAssignments As SPRoleAssignmentCollection
        Public ReadOnly Property Audit As SPAudit
        Public ReadOnly Property WorkflowAssociations As SPWorkflowAssociationCollection
        Public Property Title As String = ""
        Public Property Description As String = ""
        Public Property BaseTemplate As SPListTemplateType = SPListTemplateType.GenericList
        Public Property BaseType As SPBaseType
        Public Property Created As DateTime
        Public Property LastItemModifiedDate As DateTime
        Public Property LastItemDeletedDate As DateTime
        Public Property AllowEveryoneViewItems As Boolean
        Public Property CanReceiveEmail As Boolean
        Public Property EmailAlias As String = ""
        Public Property ContentTypesEnabled As Boolean
        Public Property EnableAttachments As Boolean = True
        Public Property EnableFolderCreation As Boolean
        Public Property EnableMinorVersions As Boolean
        Public Property EnableModeration As Boolean
        Public Property EnableSyndication As Boolean = True
        Public Property EnableVersioning As Boolean
        Public Property EnforceDataValidation As Boolean
        Public Property ForceCheckout As Boolean
        Public Property IsSiteAssetsLibrary As Boolean
        Public Property IsThrottled As Boolean
        Public Property MajorVersionLimit As Integer
        Public Property MajorWithMinorVersionsLimit As Integer
        Public Property OnQuickLaunch As Boolean

        Public ReadOnly Property ID As Guid
            Get
                Return IdOf()
            End Get
        End Property

        Public ReadOnly Property Author As SPUser
            Get
                Return SPUser.Find(ParentWeb.Site.E, E.S("Author"))
            End Get
        End Property

        Public ReadOnly Property ParentWebUrl As String
            Get
                Return ParentWeb.ServerRelativeUrl
            End Get
        End Property

        Public ReadOnly Property RootFolder As SPFolder
            Get
                Return New SPFolder(ParentWeb, Me, E)
            End Get
        End Property

        Public ReadOnly Property DefaultViewUrl As String
            Get
                Dim v = Views.Cast(Of SPView)().FirstOrDefault(Function(x) x.DefaultView)
                Return If(v Is Nothing, Combine(RootFolder.ServerRelativeUrl, If(IsLibrary(E), "Forms/AllItems.aspx", "AllItems.aspx")), v.ServerRelativeUrl)
            End Get
        End Property

        Public ReadOnly Property HasUniqueRoleAssignments As Boolean
            Get
                Return E.B("HasUniqueRoleAssignments")
            End Get
        End Property

        Public ReadOnly Property SchemaXml As String
            Get
                Return New XElement("List", E.Attributes(), New XElement("Fields", Fields.Cast(Of SPField)().Select(Function(f) f.SchemaElement()))).ToString(SaveOptions.DisableFormatting)
            End Get
        End Property

        ''' <summary>Every item element of the list, in folders too.</summary>
        Friend Function AllItemElements() As IEnumerable(Of XElement)
            Return E.Descendants("Item")
        End Function

        ''' <summary>All items and files of the list, folders left out as SharePoint does.</summary>
        Public ReadOnly Property Items As SPListItemCollection
            Get
                ' The collection runs this query again on each Count, index and enumeration, so it
                ' shows items added or removed since it was made, and each access makes new item
                ' objects; SharePoint's collection keeps the items it fetched at its first use.
                Return New SPListItemCollection(Me, Function() AllItemElements().Where(Function(x) x.S("FileSystemObjectType") <> "Folder"))
            End Get
        End Property

        Public ReadOnly Property ItemCount As Integer
            Get
                Return AllItemElements().Count()
            End Get
        End Property

        Public Function GetItemById(id As Integer) As SPListItem
            Dim x = AllItemElements().FirstOrDefault(Function(i) i.I("ID") = id)
            If x Is Nothing Then Throw New ArgumentException("Item does not exist. It may have been deleted by another user.")
            Return SPListItem.Make(Me, x)
        End Function

        Public Function GetItemByUniqueId(uniqueId As Guid) As SPListItem
            Dim x = AllItemElements().FirstOrDefault(Function(i) IdOf(i) = uniqueId)
            If x Is Nothing Then Throw New ArgumentException("Item does not exist. It may have been deleted by another user.")
            Return SPListItem.Make(Me, x)
        End Function

        Public Function GetItems(query As SPQuery) As SPListItemCollection
            Return New SPListItemCollection(Me, Function() query.Run(Me))
        End Function

        Public Function GetChanges(query As SPChangeQuery) As SPChangeCollection
            Return SPChangeCollection.Query(ParentWeb.Site, ParentWeb, Me, query)
        End Function

        Public Function GetUserEffectivePermissionInfo(userName As String) As SPPermissionInfo
            Return New SPPermissionInfo(ParentWeb, E, userName)
        End Function
    End Class

    Public Class SPDocumentLibrary
        Inherits SPList
        Friend Sub New(web As SPWeb, e As XElement)
            MyBase.New(web, e)
        End Sub
    End Class

    Public Class SPPictureLibrary
        Inherits SPDocumentLibrary
        Friend Sub New(web As SPWeb, e As XElement)
            MyBase.New(web, e)
        End Sub
    End Class

    Public Class SPListCollection
        Inherits SPBaseCollection
        Friend Sub New(web As SPWeb)
            MyBase.New(Function() web.E.Elements("List").Select(Function(l) SPList.Make(web, l)))
            Me.Web = web
        End Sub

        Public ReadOnly Property Web As SPWeb

        ''' <summary>
        ''' Kept but never read here, since a list's RootFolder is at hand either way; SharePoint
        ''' uses it to decide whether each list's root folder is fetched with the collection.
        ''' </summary>
        Public Property IncludeRootFolder As Boolean

        ''' <summary>
        ''' Besides an index, a Guid or a title, which SharePoint's indexer takes, this one also
        ''' matches a list by its Url and other name attributes, ignoring case, and by the last
        ''' segment of a url, so a key of Tasks also finds a list whose Url is Lists/Tasks.
        ''' </summary>
        Default Public ReadOnly Property Item(key As Object) As SPList
            Get
                Return CType(At(key), SPList)
            End Get
        End Property
    End Class

    Public Class SPListItem
        Inherits SPFarmObject

        Friend Sub New(list As SPList, e As XElement)
            MyBase.New(e)
            ParentList = list
            RoleAssignments = New SPRoleAssignmentCollection(list.ParentWeb, e)
            Attachments = New SPAttachmentCollection(Me)
            Versions = New SPListItemVersionCollection(Me)
            Workflows = New SPWorkflowCollection(Function() e.Kids("Workflow").Select(Function(w) New SPWorkflow(list.ParentWeb, w)))
            Bind(Me, e)
        End Sub

        Friend Shared Function Make(list As SPList, e As XElement) As SPListItem
            If list.BaseTemplate = SPListTemplateType.Tasks AndAlso e.S("WorkflowInstanceID") <> "" Then Return New SPWorkflowTask(list, e)
            Return New SPListItem(list, e)
        End Function

        Public ReadOnly Property ParentList As SPList
        Public ReadOnly Property RoleAssignments As SPRoleAssignmentCollection
        Public ReadOnly Property Attachments As SPAttachmentCollection
        Public ReadOnly Property Versions As SPListItemVersionCollection
        Public ReadOnly Property Workflows As SPWorkflowCollection
        Public Property ID As Integer
        Public Property FileSystemObjectType As SPFileSystemObjectType = SPFileSystemObjectType.File
        Public Property HasPublishedVersion As Boolean = True

        Public ReadOnly Property UniqueId As Guid
            Get
                Return IdOf()
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return E.S("Name", E.S("Title"))
            End Get
        End Property

        Public ReadOnly Property Title As String
            Get
                Return E.S("Title", If(E.S("Name") = "", "", Path.GetFileNameWithoutExtension(E.S("Name"))))
            End Get
        End Property

        Public ReadOnly Property DisplayName As String
            Get
                Return If(FileSystemObjectType = SPFileSystemObjectType.File AndAlso ParentList.BaseType = SPBaseType.DocumentLibrary, Path.GetFileNameWithoutExtension(Name), Title)
            End Get
        End Property

        ''' <summary>The item's url relative to its web, e.g. "Shared Documents/a.docx" or "Lists/Tasks/1_.000".</summary>
        Public ReadOnly Property Url As String
            Get
                Dim folders = E.Ancestors("Item").Reverse().Select(Function(f) f.S("Name"))
                Dim leaf = If(ParentList.BaseType = SPBaseType.DocumentLibrary OrElse FileSystemObjectType = SPFileSystemObjectType.Folder, Name, ID & "_.000")
                Return String.Join("/", {ParentList.E.S("Url")}.Concat(folders).Concat({leaf}))
            End Get
        End Property

        Public ReadOnly Property HasUniqueRoleAssignments As Boolean
            Get
                Return E.B("HasUniqueRoleAssignments")
            End Get
        End Property

        Public ReadOnly Property ContentType As SPContentType
            Get
                Dim n = E.S("ContentType", If(ParentList.BaseType = SPBaseType.DocumentLibrary, If(FileSystemObjectType = SPFileSystemObjectType.Folder, "Folder", "Document"), "Item"))
                Return New SPContentType(ParentList.ParentWeb, New XElement("ContentType", New XAttribute("Name", n)), ParentList.E)
            End Get
        End Property

        Public ReadOnly Property ContentTypeId As SPContentTypeId
            Get
                Return ContentType.Id
            End Get
        End Property

        Public ReadOnly Property Fields As SPFieldCollection
            Get
                Return ParentList.Fields
            End Get
        End Property

        Public ReadOnly Property File As SPFile
            Get
                If FileSystemObjectType = SPFileSystemObjectType.Folder OrElse ParentList.BaseType <> SPBaseType.DocumentLibrary Then Return Nothing
                Return New SPFile(ParentList.ParentWeb, ParentList, E)
            End Get
        End Property

        Public ReadOnly Property Folder As SPFolder
            Get
                Return If(FileSystemObjectType = SPFileSystemObjectType.Folder, New SPFolder(ParentList.ParentWeb, ParentList, E), Nothing)
            End Get
        End Property

        ''' <summary>A field's value, by the field's internal name, title or id.</summary>
        Default Public ReadOnly Property Item(field As Object) As Object
            Get
                Return SPField.ValueOf(Fields, E, field)
            End Get
        End Property

        ''' <summary>
        ''' Only drops the part up to the first ;# of a text value, and otherwise gives the value's
        ''' ToString in the current culture, so a Boolean reads True; SharePoint's formatted value
        ''' follows the field's type and gives Yes or No for a Boolean.
        ''' </summary>
        Public Function GetFormattedValue(fieldName As String) As String
            If fieldName = "ContentType" Then Return ContentType.Name
            Dim v = Me(fieldName)
            If TypeOf v Is String AndAlso CStr(v).Contains(";#") Then Return CStr(v).Substring(CStr(v).IndexOf(";#") + 2)
            Return If(v Is Nothing, "", System.Convert.ToString(v))
        End Function

        Public Function GetUserEffectivePermissionInfo(userName As String) As SPPermissionInfo
            Return New SPPermissionInfo(ParentList.ParentWeb, E, userName)
        End Function

    End Class

    Public Class SPListItemCollection
        Inherits SPBaseCollection
        Friend Sub New(list As SPList, src As Func(Of IEnumerable(Of XElement)))
            MyBase.New(Function() src().Select(Function(x) SPListItem.Make(list, x)))
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As SPListItem
            Get
                Return CType(At(index), SPListItem)
            End Get
        End Property
    End Class

    Public Class SPField
        Inherits SPFarmObject
        Friend ReadOnly Web As SPWeb

        Friend Sub New(web As SPWeb, e As XElement)
            MyBase.New(e)
            Me.Web = web
            Bind(Me, e)
            If Title = "" Then Title = InternalName
        End Sub

        Public Property InternalName As String = ""
        Public Property Title As String = ""
        Public Property Type As SPFieldType = SPFieldType.Text
        Public Property Description As String = ""
        Public Property DefaultValue As String
        Public Property Group As String = ""
        Public Property Hidden As Boolean
        Public Property ReadOnlyField As Boolean
        Public Property Required As Boolean
        Public Property EnforceUniqueValues As Boolean
        Public Property ShowInVersionHistory As Boolean = True
        Public Property PushChangesToLists As Boolean
        Public Property UsedInWebContentTypes As Boolean
        Public Property Version As Integer = 1
        Public Property SourceId As String = ""

        Public ReadOnly Property Id As Guid
            Get
                Return IdOf()
            End Get
        End Property

        Public ReadOnly Property TypeDisplayName As String
            Get
                Return E.S("TypeDisplayName", Type.ToString())
            End Get
        End Property

        ''' <summary>
        ''' Carries only the id, names, type, Hidden, the ShowIn flags and UserSelectionMode that
        ''' SchemaElement writes; SharePoint's schema holds every attribute of the field's
        ''' definition, such as Required or Group.
        ''' </summary>
        Public ReadOnly Property SchemaXml As String
            Get
                Return SchemaElement().ToString()
            End Get
        End Property

        ''' <summary>The field's schema: Hidden and the ShowIn... flags as the farm file sets them; a user field that the
        ''' farm file names carries its UserSelectionMode (PeopleOnly unless given), the built-in ones none.</summary>
        Friend Function SchemaElement() As XElement
            Dim x As New XElement("Field", New XAttribute("ID", "{" & Id.ToString() & "}"), New XAttribute("Name", InternalName), New XAttribute("DisplayName", Title), New XAttribute("Type", Type.ToString()))
            If Hidden Then x.SetAttributeValue("Hidden", "TRUE")
            For Each n In {"ShowInNewForm", "ShowInEditForm", "ShowInViewForms", "ShowInVersionHistory"}
                If E.Attribute(n) IsNot Nothing Then x.SetAttributeValue(n, E.S(n).ToUpperInvariant())
            Next
            If Type = SPFieldType.User AndAlso Not BuiltIn.Contains(E) Then x.SetAttributeValue("UserSelectionMode", E.S("UserSelectionMode", "PeopleOnly"))
            Return x
        End Function

        ''' <summary>Fields that every list has even when the farm file names none.</summary>
        Friend Shared ReadOnly BuiltIn As XElement() = {
            F("ID", "ID", "Counter"), F("Title", "Title", "Text"), F("Name", "Name", "File"), F("FileLeafRef", "Name", "File"),
            F("Created", "Created", "DateTime"), F("Modified", "Modified", "DateTime"), F("Author", "Created By", "User"),
            F("Editor", "Modified By", "User"), F("ContentType", "Content Type", "Computed"), F("FileRef", "URL Path", "Lookup"),
            F("_UIVersionString", "Version", "Text"), F("File_x0020_Size", "File Size", "Lookup"), F("Attachments", "Attachments", "Attachments"),
            F("File_x0020_Type", "Type", "Computed"), F("FileDirRef", "Path", "Lookup"), F("ContentTypeId", "Content Type ID", "Computed")}

        Friend Shared Function F(name As String, title As String, type As String, Optional inVersionHistory As Boolean = True) As XElement
            Return New XElement("Field", New XAttribute("InternalName", name), New XAttribute("Title", title), New XAttribute("Type", type), If(inVersionHistory, Nothing, New XAttribute("ShowInVersionHistory", "FALSE")))
        End Function

        ''' <summary>The value an item (or version) element holds for a field: typed as the field's type; users as "id;#name".</summary>
        Friend Shared Function ValueOf(fields As SPFieldCollection, e As XElement, key As Object) As Object
            Dim f = fields.Find(key)
            If f Is Nothing Then Throw New ArgumentException("Value does not fall within the expected range.")
            Dim n = f.InternalName
            If n = "FileLeafRef" Then n = "Name"
            Dim a = e.Attribute(n)
            ' A version was last modified, by its creator, when it was created.
            If a Is Nothing AndAlso e.Name = "Version" AndAlso (n = "Editor" OrElse n = "Modified") Then a = e.Attribute(If(n = "Editor", "CreatedBy", "Created"))
            If a Is Nothing AndAlso e.Name = "Version" Then a = e.Parent.Attribute(n)
            ' An item never edited was last modified by its author when it was created.
            If a Is Nothing AndAlso (n = "Editor" OrElse n = "Modified") Then a = e.Attribute(If(n = "Editor", "Author", "Created"))
            Select Case n
                Case "ID" : Return e.AncestorsAndSelf("Item").First().I("ID")
                Case "FileRef" : Return ItemPath(e.AncestorsAndSelf("Item").First())
                Case "FileDirRef"
                    Dim p = ItemPath(e.AncestorsAndSelf("Item").First())
                    Return p.Substring(0, p.LastIndexOf("/"c))
                Case "DocIcon" : If a Is Nothing AndAlso e.S("FileSystemObjectType") <> "Folder" Then Return IO.Path.GetExtension(e.AncestorsAndSelf("Item").First().S("Name")).TrimStart("."c)
                Case "LinkFilename" : If a Is Nothing Then Return e.AncestorsAndSelf("Item").First().S("Name")
                Case "File_x0020_Type" : If a Is Nothing Then Return IO.Path.GetExtension(e.AncestorsAndSelf("Item").First().S("Name")).TrimStart("."c)
                Case "File_x0020_Size" : If a Is Nothing Then Return e.AncestorsAndSelf("Item").First().Attribute("Length")?.Value
                Case "ContentTypeId" : If a Is Nothing Then Return New SPListItem(New SPList(New SPWeb(New SPSite(e.Up("Site"), Nothing), e.Up("Web")), e.Up("List")), e.AncestorsAndSelf("Item").First()).ContentTypeId.ToString()
                Case "ContentType" : If a Is Nothing Then Return e.AncestorsAndSelf("Item").First().S("ContentType", "Item")
                Case "_UIVersionString" : If a Is Nothing Then Return e.S("VersionLabel", If(e.Elements("Version").Select(Function(v) v.S("VersionLabel")).LastOrDefault(), "1.0"))
            End Select
            If a Is Nothing AndAlso f.Type = SPFieldType.WorkflowStatus Then
                ' The status of the item's last instance of that workflow.
                Dim wf = e.AncestorsAndSelf("Item").First().Elements("Workflow").LastOrDefault(Function(w) w.S("Association") = f.Title)
                Return If(wf Is Nothing, Nothing, CObj(CInt([Enum].Parse(GetType(Workflow.SPWorkflowStatus), wf.S("Status", "NotStarted")))))
            End If
            If a Is Nothing Then Return Nothing
            Select Case f.Type
                Case SPFieldType.DateTime : Return ToDate(a.Value)
                Case SPFieldType.Number, SPFieldType.Currency : Return CDbl(Val(a.Value))
                Case SPFieldType.Counter, SPFieldType.Integer : Return CInt(Val(a.Value))
                Case SPFieldType.Boolean : Return a.Value.ToLowerInvariant() = "true" OrElse a.Value = "1"
                Case SPFieldType.User
                    If a.Value.Contains(";#") Then Return a.Value
                    Dim u = SPUser.Find(e.Up("Site"), a.Value)
                    Return If(u Is Nothing, a.Value, u.ID & ";#" & u.Name)
            End Select
            Return a.Value
        End Function
    End Class

    Public Class SPFieldCollection
        Inherits SPBaseCollection
        Friend Sub New(web As SPWeb, list As SPList, owner As XElement, Optional available As Boolean = False)
            MyBase.New(Function() FieldsOf(web, list, owner, available))
        End Sub

        Private Shared Function FieldsOf(web As SPWeb, list As SPList, owner As XElement, available As Boolean) As IEnumerable
            Dim own = owner.Elements("Field").ToList()
            If available Then own.AddRange(owner.Ancestors("Web").SelectMany(Function(w) w.Elements("Field")))
            If list IsNot Nothing Then own.AddRange(SPField.BuiltIn.Where(Function(b) Not own.Any(Function(o) o.S("InternalName") = b.S("InternalName"))))
            ' A library's items show their icon (the file's extension) and a link to the file under its name.
            If list IsNot Nothing AndAlso SPList.IsLibrary(owner) Then own.AddRange({"DocIcon", "LinkFilename"}.Where(Function(n) Not own.Any(Function(o) o.S("InternalName") = n)).Select(Function(n) SPField.F(n, If(n = "DocIcon", "Type", "Name"), "Computed", False)))
            ' A workflow associated with a list adds a status column named after the association.
            If list IsNot Nothing Then own.AddRange(owner.Elements("WorkflowAssociation").Select(Function(a) SPField.F(a.S("Name").Replace(" ", "_x0020_"), a.S("Name"), "WorkflowStatus")))
            Return own.Select(Function(x) New SPField(web, x))
        End Function

        Friend Function Find(key As Object) As SPField
            Dim l = All().Cast(Of SPField)()
            If TypeOf key Is Guid Then Return l.FirstOrDefault(Function(f) f.Id = CType(key, Guid))
            If TypeOf key Is Integer Then Return CType(At(key), SPField)
            Dim k = CStr(key)
            Return If(l.FirstOrDefault(Function(f) String.Equals(f.InternalName, k, StringComparison.OrdinalIgnoreCase)), l.FirstOrDefault(Function(f) String.Equals(f.Title, k, StringComparison.OrdinalIgnoreCase)))
        End Function

        ''' <summary>
        ''' Tries an internal name before a title, both ignoring case; SharePoint's string indexer
        ''' looks a field up by its display name, with GetFieldByInternalName for internal names, so
        ''' a key given as an internal name here may find no field there.
        ''' </summary>
        Default Public ReadOnly Property Item(key As Object) As SPField
            Get
                Dim f = Find(key)
                If f Is Nothing Then Throw New ArgumentException("Value does not fall within the expected range.")
                Return f
            End Get
        End Property

        Public Function GetFieldByInternalName(strName As String) As SPField
            Dim f = All().Cast(Of SPField)().FirstOrDefault(Function(x) String.Equals(x.InternalName, strName, StringComparison.OrdinalIgnoreCase))
            If f Is Nothing Then Throw New ArgumentException("Value does not fall within the expected range.")
            Return f
        End Function
    End Class

    Public Class SPView
        Inherits SPFarmObject
        Friend ReadOnly List As SPList

        Friend Sub New(list As SPList, e As XElement)
            MyBase.New(e)
            Me.List = list
            ViewFields = New SPViewFieldCollection(Function() If(e.S("ViewFields") = "", New String() {}, e.S("ViewFields").Split(";"c)))
            Bind(Me, e)
        End Sub

        Public ReadOnly Property ViewFields As SPViewFieldCollection
        Public Property Title As String = ""
        Public Property DefaultView As Boolean
        Public Property InlineEdit As String = "FALSE"
        Public Property Paged As Boolean = True
        Public Property Query As String = ""
        Public Property RowLimit As UInteger = 30
        Public Property Scope As SPViewScope
        Public Property TabularView As Boolean = True
        Public Property Type As String = "HTML"

        ''' <summary>
        ''' A view with no Url of its own is put under Forms for lists as for libraries; SharePoint
        ''' keeps a list's views beside its items, as in Lists/Tasks/AllItems.aspx, and puts only a
        ''' library's under Forms, as DefaultViewUrl does.
        ''' </summary>
        Public ReadOnly Property Url As String
            Get
                Return E.S("Url", List.E.S("Url") & "/Forms/" & Title.Replace(" ", "") & ".aspx")
            End Get
        End Property

        Friend ReadOnly Property ServerRelativeUrl As String
            Get
                Return Combine(List.ParentWeb.ServerRelativeUrl, Url)
            End Get
        End Property
    End Class

    Public Enum SPViewScope
        [Default] = 0
        Recursive = 1
        RecursiveAll = 2
        FilesOnly = 3
    End Enum

    Public Class SPViewCollection
        Inherits SPBaseCollection
        Friend Sub New(list As SPList)
            MyBase.New(Function() list.E.Elements("View").Select(Function(v) New SPView(list, v)))
        End Sub

        Default Public ReadOnly Property Item(key As Object) As SPView
            Get
                Return CType(At(key), SPView)
            End Get
        End Property
    End Class

    Public Class SPViewFieldCollection
        Inherits SPBaseCollection
        Friend Sub New(src As Func(Of IEnumerable))
            MyBase.New(src)
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As String
            Get
                Return CStr(All()(index))
            End Get
        End Property
    End Class

    ''' <summary>A folder: the root of a web (element Web), of a list (element List), or an item that is a folder.</summary>
    Public Class SPFolder
        Inherits SPFarmObject
        Friend ReadOnly List As SPList
        Friend ReadOnly MissingPath As String

        Friend Sub New(web As SPWeb, list As SPList, e As XElement, Optional missingPath As String = Nothing)
            MyBase.New(e)
            ParentWeb = web
            Me.List = list
            Me.MissingPath = missingPath
        End Sub

        Public ReadOnly Property ParentWeb As SPWeb

        Public ReadOnly Property Exists As Boolean
            Get
                Return E IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property ServerRelativeUrl As String
            Get
                If E Is Nothing Then Return MissingPath
                If E.Name = "Web" Then Return ParentWeb.ServerRelativeUrl
                If E.Name = "List" Then Return Combine(ParentWeb.ServerRelativeUrl, E.S("Url"))
                Return Combine(ParentWeb.ServerRelativeUrl, New SPListItem(List, E).Url)
            End Get
        End Property

        ''' <summary>The folder's url relative to its web.</summary>
        Public ReadOnly Property Url As String
            Get
                If E Is Nothing Then Return MissingPath
                Return ServerRelativeUrl.Substring(ParentWeb.ServerRelativeUrl.TrimEnd("/"c).Length).TrimStart("/"c)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Url
        End Function

        Public ReadOnly Property Name As String
            Get
                If E Is Nothing OrElse E.Name = "Web" Then Return ""
                Return ServerRelativeUrl.Split("/"c).Last()
            End Get
        End Property

        Public ReadOnly Property ParentFolder As SPFolder
            Get
                If E Is Nothing OrElse E.Name = "Web" Then Return New SPFolder(ParentWeb, Nothing, Nothing, "")
                If E.Name = "List" Then Return ParentWeb.RootFolder
                Return If(E.Parent.Name = "List", List.RootFolder, New SPFolder(ParentWeb, List, E.Parent))
            End Get
        End Property

        Public ReadOnly Property Item As SPListItem
            Get
                Return If(E IsNot Nothing AndAlso E.Name = "Item", New SPListItem(List, E), Nothing)
            End Get
        End Property

        Public ReadOnly Property Properties As Hashtable
            Get
                Return New Hashtable(E.Attributes().ToDictionary(Function(a) a.Name.LocalName, Function(a) CObj(a.Value)))
            End Get
        End Property

        Public ReadOnly Property SubFolders As SPFolderCollection
            Get
                If E Is Nothing Then Return New SPFolderCollection(Function() New Object() {}, Me)
                If E.Name = "Web" Then Return New SPFolderCollection(Function() ParentWeb.Lists.Cast(Of SPList)().Select(Function(l) l.RootFolder), Me)
                Return New SPFolderCollection(Function() E.Elements("Item").Where(Function(x) x.S("FileSystemObjectType") = "Folder").Select(Function(x) New SPFolder(ParentWeb, List, x)), Me)
            End Get
        End Property

        Public ReadOnly Property Files As SPFileCollection
            Get
                Return New SPFileCollection(Me)
            End Get
        End Property

        Public ReadOnly Property UniqueId As Guid
            Get
                Return If(E Is Nothing, Guid.Empty, IdOf())
            End Get
        End Property

        Public ReadOnly Property ItemCount As Integer
            Get
                Return If(E Is Nothing, 0, E.Elements("Item").Count())
            End Get
        End Property

        ''' <summary>The folder or file at a server-relative path, or Nothing.</summary>
        Friend Shared Function Resolve(web As SPWeb, p As String) As Object
            Dim lp = p.ToLowerInvariant().TrimEnd("/"c)
            If lp = web.ServerRelativeUrl.ToLowerInvariant().TrimEnd("/"c) Then Return web.RootFolder
            For Each l As SPList In web.Lists
                Dim r = l.RootFolder.ServerRelativeUrl.ToLowerInvariant()
                If lp = r Then Return l.RootFolder
                If Not lp.StartsWith(r & "/") Then Continue For
                Dim cur = l.E
                For Each seg In p.Substring(r.Length + 1).Split("/"c)
                    cur = cur.Elements("Item").FirstOrDefault(Function(x) String.Equals(x.S("Name"), seg, StringComparison.OrdinalIgnoreCase))
                    If cur Is Nothing Then Return Nothing
                Next
                If cur.S("FileSystemObjectType") = "Folder" Then Return New SPFolder(web, l, cur)
                Return New SPFile(web, l, cur)
            Next
            Dim f = web.E.Elements("Item").FirstOrDefault(Function(x) String.Equals(Combine(web.ServerRelativeUrl, x.S("Name")), p, StringComparison.OrdinalIgnoreCase))
            Return If(f Is Nothing, Nothing, New SPFile(web, Nothing, f))
        End Function
    End Class

    Public Class SPFolderCollection
        Inherits SPBaseCollection
        Friend Sub New(src As Func(Of IEnumerable), Optional parent As SPFolder = Nothing)
            MyBase.New(src)
            Folder = parent
        End Sub

        ''' <summary>The folder whose sub-folders these are.</summary>
        Public ReadOnly Property Folder As SPFolder

        Default Public ReadOnly Property Item(key As Object) As SPFolder
            Get
                If TypeOf key Is Integer Then Return CType(At(key), SPFolder)
                Return All().Cast(Of SPFolder)().First(Function(f) String.Equals(f.Name, CStr(key), StringComparison.OrdinalIgnoreCase) OrElse String.Equals(f.Url, CStr(key), StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    Public Class SPFile
        Inherits SPFarmObject
        Friend ReadOnly List As SPList
        Friend ReadOnly Web As SPWeb
        Friend ReadOnly MissingPath As String

        Public Enum SPCheckOutType
            Online = 0
            Offline = 1
            None = 2
        End Enum

        Public Enum SPCheckOutStatus
            None = 0
            ShortTerm = 1
            LongTerm = 2
            LongTermOffline = 3
        End Enum

        Friend Sub New(web As SPWeb, list As SPList, e As XElement, Optional missingPath As String = Nothing)
            MyBase.New(e)
            Me.Web = web
            Me.List = list
            Me.MissingPath = missingPath
            Versions = New SPFileVersionCollection(Me)
            Bind(Me, e)
            ' A file's times are its item's, where the farm file gives them no times of their own.
            If e IsNot Nothing AndAlso e.Attribute("TimeCreated") Is Nothing Then TimeCreated = e.D("Created")
            If e IsNot Nothing AndAlso e.Attribute("TimeLastModified") Is Nothing Then TimeLastModified = e.D(If(e.Attribute("Modified") Is Nothing, "Created", "Modified"))
        End Sub

        Public ReadOnly Property Versions As SPFileVersionCollection
        Public Property CheckOutType As SPCheckOutType = SPCheckOutType.None
        Public Property CheckOutStatus As SPCheckOutStatus
        Public Property CheckedOutDate As DateTime
        Public Property Length As Long
        Public Property TimeCreated As DateTime
        Public Property TimeLastModified As DateTime

        Public ReadOnly Property Exists As Boolean
            Get
                Return E IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return If(E Is Nothing, MissingPath.Split("/"c).Last(), E.S("Name"))
            End Get
        End Property

        Public ReadOnly Property ServerRelativeUrl As String
            Get
                If E Is Nothing Then Return MissingPath
                If List Is Nothing Then Return Combine(Web.ServerRelativeUrl, Name)
                Return Combine(Web.ServerRelativeUrl, Item.Url)
            End Get
        End Property

        Public ReadOnly Property Url As String
            Get
                Return ServerRelativeUrl.Substring(Web.ServerRelativeUrl.TrimEnd("/"c).Length).TrimStart("/"c)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Url
        End Function

        Public ReadOnly Property Item As SPListItem
            Get
                Return If(List Is Nothing OrElse E Is Nothing, Nothing, New SPListItem(List, E))
            End Get
        End Property

        Public ReadOnly Property Title As String
            Get
                Return E.S("Title")
            End Get
        End Property

        Public ReadOnly Property DocumentLibrary As SPDocumentLibrary
            Get
                Return TryCast(List, SPDocumentLibrary)
            End Get
        End Property

        Public ReadOnly Property ParentFolder As SPFolder
            Get
                If List Is Nothing Then Return Web.RootFolder
                Return If(E.Parent.Name = "List", List.RootFolder, New SPFolder(Web, List, E.Parent))
            End Get
        End Property

        ''' <summary>
        ''' The scope is ignored and the manager is made for the file alone; SharePoint's manager
        ''' works on the shared or the per-user web part settings, as the scope says.
        ''' </summary>
        Public Function GetLimitedWebPartManager(scope As System.Web.UI.WebControls.WebParts.PersonalizationScope) As WebPartPages.SPLimitedWebPartManager
            Return New WebPartPages.SPLimitedWebPartManager(Me)
        End Function

        Public ReadOnly Property Author As SPUser
            Get
                Return SPUser.Find(Web.Site.E, E.S("Author"))
            End Get
        End Property

        Public ReadOnly Property ModifiedBy As SPUser
            Get
                Return SPUser.Find(Web.Site.E, E.S("Editor", E.S("Author")))
            End Get
        End Property

        Public ReadOnly Property CheckedOutBy As SPUser
            Get
                Return SPUser.Find(Web.Site.E, E.S("CheckedOutBy"))
            End Get
        End Property

        Public ReadOnly Property CheckedOutByUser As SPUser
            Get
                Return CheckedOutBy
            End Get
        End Property

        Public ReadOnly Property MajorVersion As Integer
            Get
                Return CInt(Val(E.S("VersionLabel", "1.0").Split("."c)(0)))
            End Get
        End Property

        Public ReadOnly Property MinorVersion As Integer
            Get
                Dim p = E.S("VersionLabel", "1.0").Split("."c)
                Return If(p.Length > 1, CInt(Val(p(1))), 0)
            End Get
        End Property

        ''' <summary>The size of the file with all its versions.</summary>
        Public ReadOnly Property TotalLength As Long
            Get
                Return Length + E.Elements("Version").Sum(Function(v) CLng(v.I("Size")))
            End Get
        End Property

        Public ReadOnly Property Properties As Hashtable
            Get
                Dim h As New Hashtable(StringComparer.OrdinalIgnoreCase)
                For Each a In E.Attributes()
                    h(a.Name.LocalName) = a.Value
                Next
                h("vti_modifiedby") = E.S("Editor", E.S("Author"))
                h("vti_sourcecontrolversion") = "V" & E.S("VersionLabel", "1.0")
                Return h
            End Get
        End Property
    End Class

    Public Class SPFileCollection
        Inherits SPBaseCollection
        Private ReadOnly Folder As SPFolder

        Friend Sub New(folder As SPFolder)
            MyBase.New(Function() If(folder.E Is Nothing, New XElement() {}, folder.E.Elements("Item").Where(Function(x) x.S("FileSystemObjectType") <> "Folder")).Select(Function(x) New SPFile(folder.ParentWeb, folder.List, x)))
            Me.Folder = folder
        End Sub

        Default Public ReadOnly Property Item(key As Object) As SPFile
            Get
                If TypeOf key Is Integer Then Return CType(At(key), SPFile)
                Return All().Cast(Of SPFile)().First(Function(f) String.Equals(f.Name, CStr(key), StringComparison.OrdinalIgnoreCase) OrElse String.Equals(f.Url, CStr(key), StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        ''' <summary>Publishes a file into the folder the url names: a new item, or a new version of the item there.
        ''' The content is kept under "&lt;farm file&gt;.files", the farm is saved.</summary>
        Public Function Add(urlOfFile As String, file As Stream, overwrite As Boolean) As SPFile
            Dim web = Folder.ParentWeb
            Dim p = web.FullPath(urlOfFile)
            Dim dir = p.Substring(0, p.LastIndexOf("/"c)), name = p.Substring(p.LastIndexOf("/"c) + 1)
            Dim target = TryCast(SPFolder.Resolve(web, dir), SPFolder)
            If target Is Nothing OrElse target.E Is Nothing Then Throw New DirectoryNotFoundException("The folder " & dir & " does not exist.")
            Dim bytes As Byte()
            Using ms As New MemoryStream()
                file.CopyTo(ms)
                bytes = ms.ToArray()
            End Using
            Dim now = DateTime.Now.ToString("s")
            Dim login = CurrentLogin
            Dim x = target.E.Elements("Item").FirstOrDefault(Function(i) String.Equals(i.S("Name"), name, StringComparison.OrdinalIgnoreCase))
            If x IsNot Nothing Then
                If Not overwrite Then Throw New SPException("A file with the name " & p & " already exists.")
                Dim lbl = x.S("VersionLabel", "1.0")
                ' Overwriting adds only major versions, with 1.0 kept as a Version element and the
                ' file moving to 2.0, and a new file starts at 1.0, even when the list's
                ' EnableMinorVersions is set; SharePoint then makes minor draft versions, such as
                ' 0.1 for a new file.
                If target.List IsNot Nothing AndAlso target.List.EnableVersioning Then
                    x.Add(New XElement("Version", New XAttribute("VersionLabel", lbl), New XAttribute("Created", x.S("Modified", now)), New XAttribute("CreatedBy", x.S("Editor", login)), New XAttribute("Size", x.S("Length", "0"))))
                    lbl = (CInt(Val(lbl.Split("."c)(0))) + 1).ToString() & ".0"
                End If
                x.SetAttributeValue("VersionLabel", lbl)
            Else
                Dim nextId = If(target.List Is Nothing, 0, target.List.AllItemElements().Select(Function(i) i.I("ID")).DefaultIfEmpty(0).Max()) + 1
                x = New XElement("Item", New XAttribute("ID", nextId), New XAttribute("UniqueId", Guid.NewGuid()), New XAttribute("Name", name), New XAttribute("FileSystemObjectType", "File"), New XAttribute("Author", login), New XAttribute("Created", now), New XAttribute("TimeCreated", now), New XAttribute("VersionLabel", "1.0"))
                target.E.Add(x)
            End If
            x.SetAttributeValue("Editor", login)
            x.SetAttributeValue("Modified", now)
            x.SetAttributeValue("TimeLastModified", now)
            x.SetAttributeValue("Length", bytes.Length)
            If target.List IsNot Nothing Then target.List.E.SetAttributeValue("LastItemModifiedDate", now)
            Dim store = Path.Combine(FarmFile & ".files", p.TrimStart("/"c).Replace("/"c, Path.DirectorySeparatorChar))
            Directory.CreateDirectory(Path.GetDirectoryName(store))
            IO.File.WriteAllBytes(store, bytes)
            Save()
            Return New SPFile(web, target.List, x)
        End Function

        ''' <summary>Deletes the file of that name or url from the folder, and saves the farm.</summary>
        Public Sub Delete(urlOfFile As String)
            ' Only the last segment of the url counts, only this folder's own items are searched,
            ' and the list's LastItemDeletedDate stays as it was; SharePoint resolves the whole
            ' url and records the time of the deletion on the list.
            Dim n = urlOfFile.TrimEnd("/"c).Split("/"c).Last()
            Dim x = Folder.E.Elements("Item").FirstOrDefault(Function(i) String.Equals(i.S("Name"), n, StringComparison.OrdinalIgnoreCase))
            If x Is Nothing Then Throw New FileNotFoundException(urlOfFile)
            x.Remove()
            Save()
        End Sub
    End Class

    Public Class SPException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class SPFileVersion
        Inherits SPFarmObject
        Friend ReadOnly Owner As SPFile

        Friend Sub New(file As SPFile, e As XElement)
            MyBase.New(e)
            Owner = file
            Bind(Me, e)
        End Sub

        Public Property VersionLabel As String = ""
        Public Property Created As DateTime
        Public Property CheckInComment As String = ""
        Public Property Size As Integer

        Public ReadOnly Property File As SPFile
            Get
                Return Owner
            End Get
        End Property

        Public ReadOnly Property CreatedBy As SPUser
            Get
                Return SPUser.Find(Owner.Web.Site.E, E.S("CreatedBy"))
            End Get
        End Property

        Public ReadOnly Property Properties As Hashtable
            Get
                Dim h As New Hashtable(StringComparer.OrdinalIgnoreCase)
                For Each a In E.Attributes()
                    h(a.Name.LocalName) = a.Value
                Next
                h("vti_modifiedby") = E.S("CreatedBy")
                h("vti_sourcecontrolversion") = "V" & VersionLabel
                Return h
            End Get
        End Property
    End Class

    Public Class SPFileVersionCollection
        Inherits SPBaseCollection
        Friend Sub New(file As SPFile)
            MyBase.New(Function() If(file.E Is Nothing, New XElement() {}, file.E.Elements("Version")).Select(Function(v) New SPFileVersion(file, v)))
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As SPFileVersion
            Get
                Return CType(At(index), SPFileVersion)
            End Get
        End Property
    End Class

    ''' <summary>A version of an item: its &lt;Version&gt; elements (older ones) and the item itself as the current one.</summary>
    Public Class SPListItemVersion
        Inherits SPFarmObject
        Friend ReadOnly Owner As SPListItem

        Friend Sub New(item As SPListItem, e As XElement)
            MyBase.New(e)
            Owner = item
        End Sub

        Public ReadOnly Property ListItem As SPListItem
            Get
                Return Owner
            End Get
        End Property

        Public ReadOnly Property IsCurrentVersion As Boolean
            Get
                Return E Is Owner.E
            End Get
        End Property

        Public ReadOnly Property VersionLabel As String
            Get
                Return E.S("VersionLabel", "1.0")
            End Get
        End Property

        Public ReadOnly Property VersionId As Integer
            Get
                Dim p = VersionLabel.Split("."c)
                Return CInt(Val(p(0))) * 512 + If(p.Length > 1, CInt(Val(p(1))), 0)
            End Get
        End Property

        Public ReadOnly Property Created As DateTime
            Get
                Return E.D(If(IsCurrentVersion, "Modified", "Created"))
            End Get
        End Property

        Public ReadOnly Property CreatedBy As SPFieldUserValue
            Get
                Dim u = SPUser.Find(Owner.ParentList.ParentWeb.Site.E, E.S(If(IsCurrentVersion, "Editor", "CreatedBy")))
                Return New SPFieldUserValue(u)
            End Get
        End Property

        Public ReadOnly Property Fields As SPFieldCollection
            Get
                Return Owner.Fields
            End Get
        End Property

        Default Public ReadOnly Property Item(field As Object) As Object
            Get
                Return SPField.ValueOf(Owner.Fields, E, field)
            End Get
        End Property
    End Class

    Public Class SPFieldUserValue
        Friend Sub New(u As SPUser)
            User = u
        End Sub

        Public ReadOnly Property User As SPUser

        Public ReadOnly Property LookupValue As String
            Get
                Return If(User Is Nothing, "", User.Name)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return If(User Is Nothing, "", User.ID & ";#" & User.Name)
        End Function
    End Class

    Public Class SPListItemVersionCollection
        Inherits SPBaseCollection
        ''' <summary>Newest first, as SharePoint gives them.</summary>
        Friend Sub New(item As SPListItem)
            MyBase.New(Function() {New SPListItemVersion(item, item.E)}.Concat(item.E.Elements("Version").Reverse().Select(Function(v) New SPListItemVersion(item, v))))
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As SPListItemVersion
            Get
                Return CType(At(index), SPListItemVersion)
            End Get
        End Property
    End Class

    Public Class SPAttachmentCollection
        Inherits SPBaseCollection
        Private ReadOnly Owner As SPListItem

        Friend Sub New(item As SPListItem)
            MyBase.New(Function() item.E.Elements("Attachment").Select(Function(a) a.S("Name")))
            Owner = item
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As String
            Get
                Return CStr(At(index))
            End Get
        End Property

        Public ReadOnly Property UrlPrefix As String
            Get
                Return Combine(Owner.ParentList.ParentWeb.Url, Owner.ParentList.E.S("Url") & "/Attachments/" & Owner.ID & "/")
            End Get
        End Property
    End Class

    Public Class SPContentType
        Inherits SPFarmObject
        Friend ReadOnly Web As SPWeb

        Friend Sub New(web As SPWeb, e As XElement, Optional owner As XElement = Nothing)
            MyBase.New(e)
            Me.Web = web
            Dim def = If(owner, web.E).AncestorsAndSelf().SelectMany(Function(a) a.Elements("ContentType")).FirstOrDefault(Function(c) c.S("Name") = e.S("Name"))
            If def IsNot Nothing AndAlso def IsNot e Then Bind(Me, def)
            Bind(Me, e)
            Fields = New SPFieldCollection(web, Nothing, If(def, e))
            Dim own = If(def, e), scope = If(owner, web.E), id = Me.Id.ToString()
            Fields.Src = Function() InheritedFields(scope, own, id).Select(Function(x) New SPField(web, x))
        End Sub

        ''' <summary>A content type's fields: those of Item, which every content type derives from (Title, Content Type),
        ''' then those of its parents in the farm (the content types whose id begins its id), then its own.</summary>
        Private Shared Function InheritedFields(scope As XElement, own As XElement, id As String) As IEnumerable(Of XElement)
            Dim parents = scope.AncestorsAndSelf().SelectMany(Function(a) a.Elements("ContentType")).Where(Function(c) c.S("Id") <> "" AndAlso c.S("Id").Length < id.Length AndAlso id.StartsWith(c.S("Id"), StringComparison.OrdinalIgnoreCase))
            Dim all = SPField.BuiltIn.Where(Function(b) b.S("InternalName") = "ContentType" OrElse b.S("InternalName") = "Title").Concat(parents.OrderBy(Function(c) c.S("Id").Length).SelectMany(Function(c) c.Elements("Field"))).Concat(own.Elements("Field"))
            Return all.GroupBy(Function(f) f.S("InternalName")).Select(Function(g) g.Last())
        End Function

        Public ReadOnly Property Fields As SPFieldCollection
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property Group As String = ""
        Public Property DocumentTemplate As String = ""
        Public Property [ReadOnly] As Boolean
        Public Property Version As Integer

        Public ReadOnly Property Id As SPContentTypeId
            Get
                Return New SPContentTypeId(E.S("Id", If(Name = "Document", "0x0101", If(Name = "Folder", "0x0120", "0x01"))))
            End Get
        End Property

        Public ReadOnly Property DocumentTemplateUrl As String
            Get
                Return If(DocumentTemplate = "", "", Combine(Web.ServerRelativeUrl, DocumentTemplate))
            End Get
        End Property
    End Class

    Public Structure SPContentTypeId
        Private ReadOnly Value As String
        Public Sub New(id As String)
            Value = id
        End Sub
        Public Overrides Function ToString() As String
            Return Value
        End Function
    End Structure

    Public Class SPContentTypeCollection
        Inherits SPBaseCollection
        Friend Sub New(web As SPWeb, owner As XElement, Optional available As Boolean = False)
            MyBase.New(Function() If(available, owner.AncestorsAndSelf().SelectMany(Function(a) a.Elements("ContentType")), owner.Elements("ContentType")).Select(Function(c) New SPContentType(web, c, owner)))
        End Sub

        Default Public ReadOnly Property Item(key As Object) As SPContentType
            Get
                Return CType(At(key), SPContentType)
            End Get
        End Property
    End Class

    ''' <summary>A list template of the farm: &lt;ListTemplate Name Type BaseType .../&gt; under &lt;Farm&gt;.</summary>
    Public Class SPListTemplate
        Inherits SPFarmObject
        Friend Sub New(e As XElement)
            MyBase.New(e)
            Bind(Me, e)
        End Sub
        Public Property Name As String = ""
        Public Property InternalName As String = ""
        Public Property Description As String = ""
        Public Property Type As SPListTemplateType
        Public Property BaseType As SPBaseType
        Public Property CategoryType As String = ""
        Public Property DocumentTemplate As String = ""
        Public Property IsCustomTemplate As Boolean
        Public Property OnQuickLaunch As Boolean
    End Class

    Public Class SPListTemplateCollection
        Inherits SPBaseCollection
        Friend Sub New(src As IEnumerable(Of XElement))
            MyBase.New(Function() src.Select(Function(t) New SPListTemplate(t)))
        End Sub

        Default Public ReadOnly Property Item(key As Object) As SPListTemplate
            Get
                Return CType(At(key), SPListTemplate)
            End Get
        End Property
    End Class

    ''' <summary>A site template of the farm: &lt;WebTemplate Name Title ID Lcid .../&gt; under &lt;Farm&gt;.</summary>
    Public Class SPWebTemplate
        Inherits SPFarmObject
        Friend Sub New(e As XElement)
            MyBase.New(e)
            Bind(Me, e)
        End Sub
        Public Property ID As Integer
        Public Property Name As String = ""
        Public Property Title As String = ""
        Public Property Description As String = ""
        Public Property DisplayCategory As String = ""
        Public Property IsHidden As Boolean
    End Class

    Public Class SPWebTemplateCollection
        Inherits SPBaseCollection
        Friend Sub New(src As IEnumerable(Of XElement))
            MyBase.New(Function() src.Select(Function(t) New SPWebTemplate(t)))
        End Sub

        Default Public ReadOnly Property Item(key As Object) As SPWebTemplate
            Get
                Return CType(At(key), SPWebTemplate)
            End Get
        End Property
    End Class

    ''' <summary>A CAML query: Where with Eq/Neq/Gt/Geq/Lt/Leq/Contains/BeginsWith/IsNull/IsNotNull joined by And/Or,
    ''' OrderBy; Scope="Recursive" in ViewAttributes looks into folders.</summary>
    Public Class SPQuery
        Public Property Query As String = ""
        Public Property ViewAttributes As String = ""
        Public Property ViewXml As String = ""
        Public Property Folder As SPFolder

        Friend Function Run(list As SPList) As IEnumerable(Of XElement)
            Dim rec = ViewAttributes.IndexOf("Recursive", StringComparison.OrdinalIgnoreCase) >= 0
            Dim q = Query
            If q = "" AndAlso ViewXml <> "" Then
                Dim v = XElement.Parse(ViewXml)
                ' Only the Query and the Scope of ViewXml are read, and only when Query is empty;
                ' the RowLimit and ViewFields it may hold, which SharePoint applies, are ignored,
                ' so every matching item is returned.
                q = String.Concat(v.Descendants("Query").Nodes())
                If v.S("Scope").Contains("Recursive") Then rec = True
            End If
            Dim root = If(Folder IsNot Nothing AndAlso Folder.E IsNot Nothing, Folder.E, list.E)
            ' Recursive, set by either source, brings in folder items as well as files and items;
            ' SharePoint's Recursive scope leaves folders out, and only RecursiveAll includes
            ' them.
            Dim items = If(rec, root.Descendants("Item"), root.Elements("Item")).ToList()
            Dim x = XElement.Parse("<Q>" & q & "</Q>")
            Dim w = x.Element("Where")
            If w IsNot Nothing AndAlso w.Elements().Any() Then items = items.Where(Function(i) Test(list, i, w.Elements().First())).ToList()
            Dim ob = x.Element("OrderBy")
            If ob IsNot Nothing Then
                For Each fr In ob.Elements("FieldRef").Reverse()
                    Dim n = fr.S("Name"), asc = Not fr.S("Ascending").Equals("FALSE", StringComparison.OrdinalIgnoreCase)
                    Dim key As Func(Of XElement, Object) = Function(i) SPField.ValueOf(list.Fields, i, n)
                    items = If(asc, items.OrderBy(key).ToList(), items.OrderByDescending(key).ToList())
                Next
            End If
            Return items
        End Function

        Private Shared Function Test(list As SPList, i As XElement, c As XElement) As Boolean
            Select Case c.Name.LocalName
                Case "And" : Return c.Elements().All(Function(s) Test(list, i, s))
                Case "Or" : Return c.Elements().Any(Function(s) Test(list, i, s))
            End Select
            Dim fr = c.Element("FieldRef")
            Dim v As Object = Nothing
            Try
                v = SPField.ValueOf(list.Fields, i, fr.S("Name"))
            Catch
            End Try
            Dim sv = If(v Is Nothing, "", If(TypeOf v Is DateTime, CDate(v).ToString("s"), System.Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
            If sv.Contains(";#") AndAlso fr.S("LookupId") = "" Then sv = sv.Substring(sv.IndexOf(";#") + 2)
            Dim cv = c.Element("Value")?.Value
            ' Dates compare with their time of day; SharePoint compares only the date part unless
            ' the Value carries IncludeTimeValue=TRUE, which is not read here.
            If TypeOf v Is DateTime AndAlso cv IsNot Nothing Then cv = ToDate(cv).ToString("s")
            Dim cmp = If(cv Is Nothing, 0, If(TypeOf v Is Double OrElse TypeOf v Is Integer, Val(sv).CompareTo(Val(cv)), String.Compare(sv, cv, StringComparison.OrdinalIgnoreCase)))
            Select Case c.Name.LocalName
                Case "Eq" : Return cmp = 0
                Case "Neq" : Return cmp <> 0
                Case "Gt" : Return cmp > 0
                Case "Geq" : Return cmp >= 0
                Case "Lt" : Return cmp < 0
                Case "Leq" : Return cmp <= 0
                Case "Contains" : Return sv.IndexOf(cv, StringComparison.OrdinalIgnoreCase) >= 0
                Case "BeginsWith" : Return sv.StartsWith(cv, StringComparison.OrdinalIgnoreCase)
                Case "IsNull" : Return sv = ""
                Case "IsNotNull" : Return sv <> ""
            End Select
            ' Any other operator, such as In or DateRangesOverlap, which SharePoint evaluates,
            ' matches no item here.
            Return False
        End Function
    End Class

End Namespace
