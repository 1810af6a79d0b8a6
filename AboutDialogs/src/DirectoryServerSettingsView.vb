''' <summary>
''' The Directory Server page of the settings dialog: the directory server that mail recipients
''' are resolved against and the account to connect with (the current user, or a specific user
''' whose password is kept as a stored profile). Filled from ServerSettings.xml; the dialog writes
''' what Save keeps.
''' </summary>
Public Class DirectoryServerSettingsView
    Inherits SettingsPageView

    Private ReadOnly directorySettings As DirectoryServerSettings
    Friend ReadOnly ServerNameBox As New TextBox With {.Name = "txtDirectoryServerName"}
    Friend ReadOnly CurrentUserRadio As New RadioButton With {.Name = "optCurrentUser", .Text = "Current user account"}
    Friend ReadOnly SpecificUserRadio As New RadioButton With {.Name = "optSpecificUser", .Text = "Specific user account"}
    Friend ReadOnly UserNameBox As New TextBox With {.Name = "txtDirectoryUserName"}
    Friend ReadOnly PasswordBox As New TextBox With {.Name = "txtDirectoryPassword", .UseSystemPasswordChar = True}

    Friend Sub New(ByVal viewName As String, ByRef settings As DirectoryServerSettings)
        MyBase.New(viewName)
        directorySettings = settings
        AddRow("Directory server name:", ServerNameBox)
        AddRow("Connect as:", CurrentUserRadio)
        AddRow("", SpecificUserRadio)
        AddRow("User name:", UserNameBox)
        AddRow("Password:", PasswordBox)
        AddHandler SpecificUserRadio.CheckedChanged, AddressOf SpecificUserRadio_CheckedChanged
    End Sub

    Private Sub SpecificUserRadio_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        UserNameBox.Enabled = SpecificUserRadio.Checked
        PasswordBox.Enabled = SpecificUserRadio.Checked
    End Sub

    Public Overrides Sub Load()
        LoadPage(AddressOf FillPage)
    End Sub

    Private Sub FillPage()
        Dim serverName As String = "", connectOption As String = "", userName As String = "", password As String = "", other As String = ""
        Dim days As Integer = 2
        Dim lastTruncation As Date = Nothing
        Dim truncationDisabled As Boolean = False
        Common.GetServerSettingsfromXML("", other, other, other, other, other, other, serverName, connectOption, userName, password, days, lastTruncation, truncationDisabled, other, other, other, other, other)
        ServerNameBox.Text = serverName
        SpecificUserRadio.Checked = (connectOption = SpecificUserRadio.Text)
        CurrentUserRadio.Checked = Not SpecificUserRadio.Checked
        UserNameBox.Text = userName
        PasswordBox.Text = password
        SpecificUserRadio_CheckedChanged(Nothing, EventArgs.Empty)
    End Sub

    Public Overrides Function Validate() As Boolean
        If SpecificUserRadio.Checked AndAlso Trim(UserNameBox.Text) = "" Then Return Refuse("Enter the user name to connect to the directory server.", UserNameBox)
        If SpecificUserRadio.Checked AndAlso PasswordBox.Text = "" Then Return Refuse("Enter the password to connect to the directory server.", PasswordBox)
        Return True
    End Function

    Public Overrides Sub Save()
        ' SettingsDialog passes these four as the directory server name, the connect option, the
        ' profile name and its password (see DirectoryServerSettings).
        If IsDirty Then directorySettings.IsDirty = True
        directorySettings.Protocol = Trim(ServerNameBox.Text)
        directorySettings.Server = If(SpecificUserRadio.Checked, SpecificUserRadio.Text, CurrentUserRadio.Text)
        directorySettings.UserName = If(SpecificUserRadio.Checked, Trim(UserNameBox.Text), "")
        directorySettings.Password = If(SpecificUserRadio.Checked, PasswordBox.Text, "")
        MyBase.Save()
    End Sub
End Class
