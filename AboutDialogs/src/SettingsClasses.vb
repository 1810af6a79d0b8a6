Namespace Global.Pelvera.PELMEDOR.UIManagement

    ''' <summary>
    ''' The values that the pages of the settings dialog edit, one class a page. SettingsDialog
    ''' writes a class's values into ServerSettings.xml when its IsDirty is set. Some pages use
    ''' other names for the same members; those names stand for the member beside them.
    ''' </summary>
    Public Class SqlServerSettings
        Public IsDirty As Boolean
        ''' <summary>SettingsDialog writes these four in this order as the server name, the
        ''' authentication mode, the profile name and its password.</summary>
        Public ServerName As String = ""
        Public DatabaseName As String = ""
        Public AuthenticationMode As String = ""
        Public UserName As String = ""
    End Class

    Public Class EmailSettings
        Public IsDirty As Boolean
        Public SMTPServerName As String = ""
        Public SenderEmailAddress As String = ""
    End Class

    Public Class DirectoryServerSettings
        Public IsDirty As Boolean
        ''' <summary>SettingsDialog writes these four in this order as the directory server name,
        ''' the connect option, the profile name and its password.</summary>
        Public Protocol As String = ""
        Public Server As String = ""
        Public UserName As String = ""
        Public Password As String = ""
    End Class

    Public Class AuditSettings
        Inherits Pelvera.Office.Application.UI.WizardContext
    End Class

    Public Class ProfileManagerSettings
        Public IsDirty As Boolean
    End Class

    Public Class IisLogSettings
        Public IsDirty As Boolean
        ''' <summary>The IIS log folders of the farm's servers, as IISLogFilesDirectory.xml holds them.</summary>
        Public DS_Temp As DataSet

        Public Property SettingsChanged() As Boolean
            Get
                Return IsDirty
            End Get
            Set(ByVal value As Boolean)
                IsDirty = value
            End Set
        End Property

        Public Property LogFolders() As DataSet
            Get
                Return DS_Temp
            End Get
            Set(ByVal value As DataSet)
                DS_Temp = value
            End Set
        End Property
    End Class

    Public Class ExportSettings
        Public IsDirty As Boolean

        Public Property SettingsChanged() As Boolean
            Get
                Return IsDirty
            End Get
            Set(ByVal value As Boolean)
                IsDirty = value
            End Set
        End Property

        ''' <summary>Written as the Export Path and the Export Format of ServerSettings.xml.</summary>
        Public Property ExportPath As String = ""
        Public Property ExportFileType As String = ""
    End Class

    Public Class PublishSettings
        Public IsDirty As Boolean

        Public Property SettingsChanged() As Boolean
            Get
                Return IsDirty
            End Get
            Set(ByVal value As Boolean)
                IsDirty = value
            End Set
        End Property

        ''' <summary>The library URL, the file format and the overwrite option, written as the
        ''' Publish Path, Publish Format and Publish Option of ServerSettings.xml.</summary>
        Public Property PublishUrl As String = ""
        Public Property PublishFormat As String = ""
        Public Property PublishOption As String = ""
    End Class

End Namespace
