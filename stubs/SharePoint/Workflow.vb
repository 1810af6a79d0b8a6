' Stands in for the SharePoint server object model (Microsoft.SharePoint.Workflow): workflow associations of lists,
' workflow instances of items (<Workflow Association Author Created Modified InternalState Status/> in an <Item>)
' and their tasks (items of the association's task list whose WorkflowInstanceID is the instance's Id).

Namespace Microsoft.SharePoint.Workflow

    Public Enum SPWorkflowStatus
        NotStarted = 0
        FailedOnStart = 1
        InProgress = 2
        ErrorOccurred = 3
        StoppedByUser = 4
        Completed = 5
        FailedOnStartRetrying = 6
        ErrorOccurredRetrying = 7
        Approved = 16
        Rejected = 17
    End Enum

    ''' <summary>
    ''' SharePoint's SPWorkflowState has flags this stub leaves out, among them Expiring, Expired,
    ''' Faulting, Suspended, Orphaned, HasNewEvents, NotStarted and All.
    ''' </summary>
    <Flags>
    Public Enum SPWorkflowState
        None = 0
        Locked = 1
        Running = 2
        Completed = 4
        Cancelled = 8
        Terminated = 128
    End Enum

    Public Class SPWorkflow
        Inherits SPFarmObject
        Private ReadOnly Web As SPWeb

        Friend Sub New(web As SPWeb, e As XElement)
            MyBase.New(e)
            Me.Web = web
            Bind(Me, e)
        End Sub

        ''' <summary>
        ''' Created, Modified and InternalState have public setters in this stub, but SharePoint's
        ''' SPWorkflow only lets you read them.
        ''' </summary>
        Public Property Created As DateTime
        Public Property Modified As DateTime
        Public Property InternalState As SPWorkflowState = SPWorkflowState.Running

        Public ReadOnly Property InstanceId As Guid
            Get
                Return IdOf()
            End Get
        End Property

        Public ReadOnly Property IsCompleted As Boolean
            Get
                Return (InternalState And SPWorkflowState.Completed) <> 0
            End Get
        End Property

        Public ReadOnly Property AuthorUser As SPUser
            Get
                Return SPUser.Find(Web.Site.E, E.S("Author"))
            End Get
        End Property

        ''' <summary>The association of the item's list that the instance names.</summary>
        Public ReadOnly Property ParentAssociation As SPWorkflowAssociation
            Get
                Dim l = E.Up("List")
                Dim a = l.Elements("WorkflowAssociation").FirstOrDefault(Function(x) x.S("Name") = E.S("Association"))
                Return New SPWorkflowAssociation(If(a, New XElement("WorkflowAssociation", New XAttribute("Name", E.S("Association")))))
            End Get
        End Property

        Public ReadOnly Property Tasks As SPWorkflowTaskCollection
            Get
                Dim id = InstanceId.ToString()
                Dim tl = Web.E.Elements("List").FirstOrDefault(Function(l) l.S("Title") = ParentAssociation.TaskListTitle)
                If tl Is Nothing Then Return New SPWorkflowTaskCollection(Function() New Object() {})
                Dim list = SPList.Make(Web, tl)
                Return New SPWorkflowTaskCollection(Function() tl.Descendants("Item").Where(Function(i) String.Equals(i.S("WorkflowInstanceID").Trim("{"c, "}"c), id, StringComparison.OrdinalIgnoreCase)).Select(Function(i) New SPWorkflowTask(list, i)))
            End Get
        End Property
    End Class

    Public Class SPWorkflowCollection
        Inherits SPBaseCollection
        Friend Sub New(src As Func(Of IEnumerable))
            MyBase.New(src)
        End Sub
    End Class

    Public Class SPWorkflowTask
        Inherits SPListItem
        Friend Sub New(list As SPList, e As XElement)
            MyBase.New(list, e)
        End Sub
    End Class

    Public Class SPWorkflowTaskCollection
        Inherits SPBaseCollection
        Friend Sub New(src As Func(Of IEnumerable))
            MyBase.New(src)
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As SPWorkflowTask
            Get
                Return CType(At(index), SPWorkflowTask)
            End Get
        End Property
    End Class

    ''' <summary>A workflow template of the farm: &lt;WorkflowTemplate Name Description/&gt;.</summary>
    Public Class SPWorkflowTemplate
        Inherits SPFarmObject
        Friend Sub New(e As XElement)
            MyBase.New(e)
            Bind(Me, e)
        End Sub
        Public Property Name As String = ""
        Public Property Description As String = ""
    End Class

    Public Class SPWorkflowTemplateCollection
        Inherits SPBaseCollection
        Friend Sub New(src As Func(Of IEnumerable))
            MyBase.New(src)
        End Sub
    End Class

    ''' <summary>A workflow of a list: &lt;WorkflowAssociation Name BaseTemplate TaskListTitle HistoryListTitle .../&gt;.</summary>
    Public Class SPWorkflowAssociation
        Inherits SPFarmObject
        Friend Sub New(e As XElement)
            MyBase.New(e)
            Bind(Me, e)
        End Sub
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property Created As DateTime
        Public Property Modified As DateTime
        Public Property AllowManual As Boolean = True
        Public Property AutoStartChange As Boolean
        Public Property AutoStartCreate As Boolean
        Public Property PermissionsManual As SPBasePermissions
        Public Property TaskListTitle As String = "Tasks"
        Public Property HistoryListTitle As String = "Workflow History"

        Public ReadOnly Property BaseTemplate As SPWorkflowTemplate
            Get
                Dim t = Root.Elements("WorkflowTemplate").FirstOrDefault(Function(x) x.S("Name") = E.S("BaseTemplate"))
                Return New SPWorkflowTemplate(If(t, New XElement("WorkflowTemplate", New XAttribute("Name", E.S("BaseTemplate")))))
            End Get
        End Property
    End Class

    Public Class SPWorkflowAssociationCollection
        Inherits SPBaseCollection
        Friend Sub New(src As Func(Of IEnumerable))
            MyBase.New(src)
        End Sub
    End Class

    Public Class SPWorkflowManager
        ''' <summary>The site's workflow instances of the template that are still running.</summary>
        Public Function CountWorkflows(template As SPWorkflowTemplate, site As SPSite) As Integer
            Return Instances(template, site).Count(Function(w) (CType(Convert(w.S("InternalState", "Running"), GetType(SPWorkflowState)), SPWorkflowState) And SPWorkflowState.Completed) = 0)
        End Function

        ''' <summary>The site's workflow associations made from the template.</summary>
        Public Function CountWorkflowAssociations(template As SPWorkflowTemplate, site As SPSite) As Integer
            Return site.E.Descendants("WorkflowAssociation").Count(Function(a) a.S("BaseTemplate") = template.Name)
        End Function

        Private Shared Function Instances(template As SPWorkflowTemplate, site As SPSite) As IEnumerable(Of XElement)
            Return site.E.Descendants("Workflow").Where(Function(w) w.Up("List").Elements("WorkflowAssociation").Any(Function(a) a.S("Name") = w.S("Association") AndAlso a.S("BaseTemplate") = template.Name))
        End Function
    End Class

End Namespace
