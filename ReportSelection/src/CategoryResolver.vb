' Holds six string settings for a report. Each property only reads or writes its backing field
' with no checks, so any value, including Nothing, is stored exactly as given.
Partial Public Class ReportSettings

    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal Value As String)
            _Title = Value
        End Set
    End Property

    Public Property Url() As String
        Get
            Return _Url
        End Get
        Set(ByVal Value As String)
            _Url = Value
        End Set
    End Property

    Public Property Category() As String
        Get
            Return _Category
        End Get
        Set(ByVal Value As String)
            _Category = Value
        End Set
    End Property

    Public Property Author() As String
        Get
            Return _Author
        End Get
        Set(ByVal Value As String)
            _Author = Value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal Value As String)
            _Description = Value
        End Set
    End Property

    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal Value As String)
            _Status = Value
        End Set
    End Property
    ''' <summary>
    ''' These five fields start as String.Empty, so their properties return an empty string rather
    ''' than Nothing before anything is assigned.
    ''' </summary>
    Private _Title As String = String.Empty
    Private _Url As String = String.Empty
    Private _Category As String = String.Empty
    Private _Status As String = String.Empty
    Private _Author As String = String.Empty
    ''' <summary>
    ''' This field has no initializer, so Description returns Nothing until it is set, unlike the
    ''' other five properties.
    ''' </summary>
    Private _Description As String
End Class
''' <summary>
''' Maps a report name to the level it is grouped under.
''' </summary>
Public Class CategoryResolver
  Private Const REPORT_MANAGER As String = "ReportManager"
  ''' <summary>
  ''' Binds the user32 LockWindowUpdate function. Passing a window handle suspends redrawing of that
  ''' window, and passing IntPtr.Zero lifts the lock.
  ''' </summary>
  Public Declare Function LockWindowUpdate Lib "user32" (ByVal p0 As IntPtr) As Integer
  ''' <summary>
  ''' This single instance is created when the class is first used and is shared by every caller, so
  ''' a change to its properties is seen wherever it is read.
  ''' </summary>
  Public Shared DefaultSettings As ReportSettings = New ReportSettings
  ''' <summary>
  ''' Grouping is by exact name, not by prefix: "Site Collection Summary" yields "Web Application",
  ''' while "Site Collection Inventory" yields "Site".
  ''' </summary>
  Public Shared Function GetCategory(ByVal o As String) As String
    ' Because this starts empty, any name not listed, including Nothing, returns an empty string
    ' instead of raising an error, so an empty result means the name was not recognised.
    Dim category As String = ""
    ' Cases are tested from top to bottom and the first match wins, so a name placed in two lists
    ' would take the earlier category.
    Select Case o
      ' Names resolving to "Web Application", among them farm items such as "Farm Features" and
      ' site collection items such as quotas, locks and administrators.
      Case "Content Databases", "Data Retrieval Settings", "Page Visits", "Self Service Site Management", "Site Collection Administrators", "Site Collection Features", "Site Collection Quotas and Locks", "Site Collection Summary", "Site Collection Workflow Templates", "Web Application E-Mail Settings", "Web Application Features", "Web Application General Settings", "Web Application Summary", "Web Application Use Confirmation and Deletion", "Web Part Pages Security", "Web Application User Permissions", "Blocked File Types", "Resource Throttling Settings", "SharePoint Designer Settings - Web Application Level", "SharePoint Designer Settings - Site Collection Level", "Alternate Access Mappings", "Alternate Access Mappings - External Resource", "Authentication Providers", "Farm Features", "Sandboxed Solutions", "Managed Metadata Collection", "Managed Paths"
       category = "Web Application"
      ' Site-level names, including most site-scoped audit, usage and permission reports; for
      ' example, "Site Inventory" gives "Site".
      Case "Content Alerts", "Audit Deleted Sites", "Audit Deleted Lists", "Audit Search", "Audit Group Member Changes", "Audit Page Visits", "List Templates", "Site Templates", "Page Hits", "Site Columns", "Recycle Bin Summary", "Site Content Types", "Site Features", "Site Hits Summary", "Site Group Settings", "Site Permission Levels", "Site Summary", "Site Settings", "Site Security", "Site Visitors", "Site Permissions", "Web Parts", "Web Pages", "Web Parts Utilization", "Site User Logon", "Regional Settings", "Site Workflows", "Page Hits - Monthly Usage", "Site Visitors - Monthly Usage", "Site Hits Summary - Monthly Usage", "Invited Users - Feature Status", "Audit Permission Level Changes", "Audit Permission Changes", "Site Activity", "Site Usage Summary", "Audit Settings Changes", "Audit Log Trimming", "Audit Group Created", "Audit Group Deleted", "Audit Group Member Added", "Audit Group Member Deleted", "Audit Permission Inheritance Changed", "Audit Permission Level Added", "Audit Permission Level Deleted", "Audit Permission Level Modified", "Audit Permissions Changed", "Effective Permissions of sites", "Site Collection Inventory", "Site Inventory"
       category = "Site"
      ' List and item level names, including item audits and every workflow status variant; for
      ' example, "List Item Inventory" gives "List".
      Case "Last Deleted Items", "Audit Checked-In Items", "Audit Checked-Out Items", "Audit Copied Items", "Audit Renamed Items", "Audit Deleted Items", "Audit Restored Items", "Audit Profile Changed", "Audit Visited Items", "Audit Updated Items", "Audit Created Items", "Checked Out Documents (Library only)", "File Types", "Last Modified Items", "List Folders Security", "List General Settings", "List Columns", "List Hits", "List Visits", "List Item Summary", "List Item Security", "List Views", "List Permissions", "List Summary", "List Workflow Settings", "List Workflow Status", "List Workflow Status - Completed", "List Workflow Status - In Progress", "List Workflow Status - Not Started", "List Workflow Status - Failed", "List Workflow Status - Error Occurred", "List Workflow Status - Canceled", "Newly Added Items", "Version History", "Added Items", "Modified Items", "Deleted Items", "List Activity", "List Hits - Monthly Usage", "List Item Metadata", "Audit Item Actions", "Audit Custom Events", "Effective Permissions of lists", "Effective Permissions of list items", "List Inventory", "List Item Inventory"
       category = "List"
    End Select
    Return category
  End Function
End Class
