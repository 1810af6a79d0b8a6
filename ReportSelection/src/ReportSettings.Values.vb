''' <summary>
''' The settings of one report of a task (scope rows, delivery, e-mail) as the task wizard's pages,
''' ReportManager and DatabaseManager read and write them. The code names several of these values
''' in more than one way; each value is kept once and its other names read and write the same one.
''' </summary>
Partial Public Class ReportSettings
    ''' <summary>The standard report the settings are for.</summary>
    Public Property ReportName As String = ""
    ''' <summary>For a custom report loaded from file, its own name; ReportName then holds the report it is built on.</summary>
    Public Property CustomReportName As String = ""
    ''' <summary>"Web Application", "Site" or "List": the level the report runs at.</summary>
    Public Property ScopeLevel As String = ""
    ''' <summary>"All users/groups in the site collection" or the chosen logins joined by ";".</summary>
    Public Property AllUsersSelected As String = ""
    ''' <summary>The metadata settings of the report's rows.</summary>
    Public Property MetadataSettings As String = ""
    ''' <summary>Delivery: export folder, "" when the report is not exported.</summary>
    Public Property exportPath As String = ""
    Public Property exportFileFormat As String = ""
    ''' <summary>"Yes" when the report is delivered even with no records, else "No".</summary>
    Public Property isDeliverExport As String = ""
    ''' <summary>Delivery: SharePoint URL to publish to, "" when not published.</summary>
    Public Property publishPath As String = ""
    Public Property publishFileFormat As String = ""
    ''' <summary>The publish option, e.g. "Do not overwrite".</summary>
    Public Property overWriteFilePath As String = ""
    Public Property FileSettings As String = ""
    Public Property FileNameMask As String = ""
    Public Property HeaderNameMasks As String() = New String() {}
    ''' <summary>Holds the SMTP server the report is e-mailed through.</summary>
    Public Property eMailTextBodyContent As String = ""
    Public Property eMailSender As String = ""
    Public Property eMailRecipients As String = ""
    Public Property EmailSubjectContent As String = ""
    Public Property EmailMessageContent As String = ""
    Public Property eMailFileFormat As String = ""
    Public Property ZipStatus As Boolean = False
    ''' <summary>One row per scope and URL of the report, in the column order of ReportManager.SetReportTableProperties.</summary>
    Public Property ReportTable As DataTable = New DataTable
    ''' <summary>The users and groups loaded for the report, in the column order of ReportManager.SetLoadedUsersTableProperties2.</summary>
    Public Property UsersTable As DataTable = New DataTable
    Public Property eMailHtmlBodyContent As String = ""
    Public Property isDeliverEmail As Boolean = False
    Public Property FilePath As String = ""
    Public Property QuerySelect As String = ""

    Public Property sReportName() As String
        Get
            Return ReportName
        End Get
        Set(ByVal value As String)
            ReportName = value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return ReportName
        End Get
        Set(ByVal value As String)
            ReportName = value
        End Set
    End Property
    Public Property sCriteria() As String
        Get
            Return CustomReportName
        End Get
        Set(ByVal value As String)
            CustomReportName = value
        End Set
    End Property
    Public Property DisplayName() As String
        Get
            Return CustomReportName
        End Get
        Set(ByVal value As String)
            CustomReportName = value
        End Set
    End Property
    Public Property reportFileName() As String
        Get
            Return CustomReportName
        End Get
        Set(ByVal value As String)
            CustomReportName = value
        End Set
    End Property
    Public Property OutputOption() As String
        Get
            Return ScopeLevel
        End Get
        Set(ByVal value As String)
            ScopeLevel = value
        End Set
    End Property
    Public Property ReportType() As String
        Get
            Return ScopeLevel
        End Get
        Set(ByVal value As String)
            ScopeLevel = value
        End Set
    End Property
    Public Property Key() As String
        Get
            Return ScopeLevel
        End Get
        Set(ByVal value As String)
            ScopeLevel = value
        End Set
    End Property
    Public Property CurrentAssignment() As String
        Get
            Return ScopeLevel
        End Get
        Set(ByVal value As String)
            ScopeLevel = value
        End Set
    End Property
    Public Property SelectedAccounts() As String
        Get
            Return AllUsersSelected
        End Get
        Set(ByVal value As String)
            AllUsersSelected = value
        End Set
    End Property
    Public Property sExportPath() As String
        Get
            Return exportPath
        End Get
        Set(ByVal value As String)
            exportPath = value
        End Set
    End Property
    Public Property sExportFormat() As String
        Get
            Return exportFileFormat
        End Get
        Set(ByVal value As String)
            exportFileFormat = value
        End Set
    End Property
    Public Property sDeliverReport() As String
        Get
            Return isDeliverExport
        End Get
        Set(ByVal value As String)
            isDeliverExport = value
        End Set
    End Property
    Public Property sPublishPath() As String
        Get
            Return publishPath
        End Get
        Set(ByVal value As String)
            publishPath = value
        End Set
    End Property
    Public Property sPublishFormat() As String
        Get
            Return publishFileFormat
        End Get
        Set(ByVal value As String)
            publishFileFormat = value
        End Set
    End Property
    Public Property sPublishOption() As String
        Get
            Return overWriteFilePath
        End Get
        Set(ByVal value As String)
            overWriteFilePath = value
        End Set
    End Property
    Public Property sFileSetting() As String
        Get
            Return FileSettings
        End Get
        Set(ByVal value As String)
            FileSettings = value
        End Set
    End Property
    Public Property sFileNameMask() As String
        Get
            Return FileNameMask
        End Get
        Set(ByVal value As String)
            FileNameMask = value
        End Set
    End Property
    Public Property sHeaderNameMasks() As String()
        Get
            Return HeaderNameMasks
        End Get
        Set(ByVal value As String())
            HeaderNameMasks = value
        End Set
    End Property
    Public Property sSmtpServerName() As String
        Get
            Return eMailTextBodyContent
        End Get
        Set(ByVal value As String)
            eMailTextBodyContent = value
        End Set
    End Property
    Public Property sEmailSenderAddress() As String
        Get
            Return eMailSender
        End Get
        Set(ByVal value As String)
            eMailSender = value
        End Set
    End Property
    Public Property sEmailOutboundAddress() As String
        Get
            Return eMailRecipients
        End Get
        Set(ByVal value As String)
            eMailRecipients = value
        End Set
    End Property
    Public Property sEmailSubject() As String
        Get
            Return EmailSubjectContent
        End Get
        Set(ByVal value As String)
            EmailSubjectContent = value
        End Set
    End Property
    Public Property sEmailBodyText() As String
        Get
            Return EmailMessageContent
        End Get
        Set(ByVal value As String)
            EmailMessageContent = value
        End Set
    End Property
    Public Property sEmailAttachmentFormat() As String
        Get
            Return eMailFileFormat
        End Get
        Set(ByVal value As String)
            eMailFileFormat = value
        End Set
    End Property
    Public Property dgTstructure() As DataTable
        Get
            Return ReportTable
        End Get
        Set(ByVal value As DataTable)
            ReportTable = value
        End Set
    End Property
    Public Property FormulaTable() As DataTable
        Get
            Return ReportTable
        End Get
        Set(ByVal value As DataTable)
            ReportTable = value
        End Set
    End Property
    Public Property ScopeAndUrlTable() As DataTable
        Get
            Return ReportTable
        End Get
        Set(ByVal value As DataTable)
            ReportTable = value
        End Set
    End Property
    Public Property CriteriaTable() As DataTable
        Get
            Return ReportTable
        End Get
        Set(ByVal value As DataTable)
            ReportTable = value
        End Set
    End Property
    Public Property FieldsTable() As DataTable
        Get
            Return UsersTable
        End Get
        Set(ByVal value As DataTable)
            UsersTable = value
        End Set
    End Property
    Public Property AccountsTable() As DataTable
        Get
            Return UsersTable
        End Get
        Set(ByVal value As DataTable)
            UsersTable = value
        End Set
    End Property
    Public Property SelectedUsersTable() As DataTable
        Get
            Return UsersTable
        End Get
        Set(ByVal value As DataTable)
            UsersTable = value
        End Set
    End Property
End Class
