''' <summary>
''' The selection read back from the Quick Reports wizard under the names the report windows use.
''' </summary>
Partial Public Class TreeNodeData
    ''' <summary>The report's name.</summary>
    Public ReadOnly Property ReportName() As String
        Get
            Return Label
        End Get
    End Property
    ''' <summary>The report's name.</summary>
    Public ReadOnly Property GetReportName() As String
        Get
            Return Label
        End Get
    End Property
    ''' <summary>The report's level: WEBAPPLICATION, SITE or LIST.</summary>
    Public ReadOnly Property ReportCategory() As String
        Get
            Return Tooltip
        End Get
    End Property
    ''' <summary>The report's level: WEBAPPLICATION, SITE or LIST.</summary>
    Public ReadOnly Property GetReportCategory() As String
        Get
            Return Tooltip
        End Get
    End Property
    ''' <summary>The scope: 1 all, 2 connected and below, 3 connected only (web applications use 1 and 2).</summary>
    Public ReadOnly Property ReportScope() As Integer
        Get
            Return Level
        End Get
    End Property
    ''' <summary>The scope: 1 all, 2 connected and below, 3 connected only (web applications use 1 and 2).</summary>
    Public ReadOnly Property GetReportLevel() As Integer
        Get
            Return Level
        End Get
    End Property
    ''' <summary>The scope: 1 all, 2 connected and below, 3 connected only (web applications use 1 and 2).</summary>
    Public ReadOnly Property Scope() As Integer
        Get
            Return Level
        End Get
    End Property
    ''' <summary>The URL the report runs on.</summary>
    Public ReadOnly Property ReportUrl() As String
        Get
            Return Key
        End Get
    End Property
    ''' <summary>The URL the report runs on.</summary>
    Public ReadOnly Property SiteUrl() As String
        Get
            Return Key
        End Get
    End Property
    ''' <summary>The users and groups an effective permissions report covers.</summary>
    Public ReadOnly Property ReportUserName() As String
        Get
            Return Target
        End Get
    End Property
    ''' <summary>The users and groups an effective permissions report covers.</summary>
    Public ReadOnly Property UserName() As String
        Get
            Return Target
        End Get
    End Property
    ''' <summary>List Item Metadata: the view or content type whose columns are reported.</summary>
    Public ReadOnly Property ViewName() As String
        Get
            Return Category
        End Get
    End Property
    ''' <summary>List Item Metadata: "View" or "ContentType".</summary>
    Public ReadOnly Property MetadataFormat() As String
        Get
            Return Source
        End Get
    End Property
    ''' <summary>List reports: the list template the report is limited to.</summary>
    Public ReadOnly Property ReportPath() As String
        Get
            Return Description
        End Get
    End Property
    ''' <summary>List reports: the list template the report is limited to.</summary>
    Public ReadOnly Property ReportFilter() As String
        Get
            Return Description
        End Get
    End Property

    ''' <summary>Sets the scope level (see Level).</summary>
    Public Sub SetReportScope(ByVal value As Integer)
        Level = value
    End Sub

    ''' <summary>Sets the report level, WEBAPPLICATION, SITE or LIST (see Tooltip).</summary>
    Public Sub SetReportCategory(ByVal value As String)
        Tooltip = value
    End Sub
End Class
