' Stands in for the SharePoint server object model (Microsoft.SharePoint): the enumerations of lists, fields and items.

Namespace Microsoft.SharePoint

    ''' <summary>
    ''' Has fewer members than SharePoint's SPListTemplateType, which also holds TextBox = 210,
    ''' among others.
    ''' </summary>
    Public Enum SPListTemplateType
        InvalidType = -1
        GenericList = 100
        DocumentLibrary = 101
        Survey = 102
        Links = 103
        Announcements = 104
        Contacts = 105
        Events = 106
        Tasks = 107
        DiscussionBoard = 108
        PictureLibrary = 109
        DataSources = 110
        WebTemplateCatalog = 111
        UserInformation = 112
        WebPartCatalog = 113
        ListTemplateCatalog = 114
        XMLForm = 115
        MasterPageCatalog = 116
        NoCodeWorkflows = 117
        WorkflowProcess = 118
        WebPageLibrary = 119
        CustomGrid = 120
        DataConnectionLibrary = 130
        WorkflowHistory = 140
        GanttTasks = 150
        Meetings = 200
        Agenda = 201
        MeetingUser = 202
        Decision = 204
        MeetingObjective = 207
        ThingsToBring = 211
        HomePageLibrary = 212
        Posts = 301
        Comments = 302
        Categories = 303
        IssueTracking = 1100
        AdminTasks = 1200
    End Enum

    Public Enum SPBaseType
        UnspecifiedBaseType = -1
        GenericList = 0
        DocumentLibrary = 1
        DiscussionBoard = 3
        Survey = 4
        Issue = 5
    End Enum

    ''' <summary>
    ''' Has fewer members than SharePoint's SPFieldType, which also holds ContentTypeId = 25 and
    ''' ThreadIndex = 27, among others.
    ''' </summary>
    Public Enum SPFieldType
        Invalid = 0
        [Integer] = 1
        Text = 2
        Note = 3
        DateTime = 4
        Counter = 5
        Choice = 6
        Lookup = 7
        [Boolean] = 8
        Number = 9
        Currency = 10
        URL = 11
        Computed = 12
        Threading = 13
        [Guid] = 14
        MultiChoice = 15
        GridChoice = 16
        Calculated = 17
        File = 18
        Attachments = 19
        User = 20
        Recurrence = 21
        CrossProjectLink = 22
        ModStat = 23
        [Error] = 24
        WorkflowStatus = 28
        AllDayEvent = 29
    End Enum

    Public Enum SPFileSystemObjectType
        Invalid = -1
        File = 0
        Folder = 1
        Web = 2
    End Enum

End Namespace
