''' <summary>
''' The SQL Server page of the settings dialog: the server that holds the application database,
''' the authentication mode and, for SQL Authentication, the profile (user name and password) to
''' connect with. Filled from ServerSettings.xml; the dialog writes what Save keeps.
''' </summary>
Public Class SqlServerSettingsView
    Inherits SettingsPageView

    Private ReadOnly sqlSettings As SqlServerSettings
    Friend ReadOnly ServerNameBox As New TextBox With {.Name = "txtSQLServerName"}
    Friend ReadOnly WindowsAuthRadio As New RadioButton With {.Name = "optWindowsAuthentication", .Text = "Windows Authentication"}
    Friend ReadOnly SqlAuthRadio As New RadioButton With {.Name = "optSQLAuthentication", .Text = "SQL Authentication"}
    Friend ReadOnly UserNameBox As New TextBox With {.Name = "txtSQLUserName"}
    Friend ReadOnly PasswordBox As New TextBox With {.Name = "txtSQLPassword", .UseSystemPasswordChar = True}

    Friend Sub New(ByVal viewName As String, ByRef settings As SqlServerSettings)
        MyBase.New(viewName)
        sqlSettings = settings
        AddRow("SQL Server name:", ServerNameBox)
        AddRow("Authentication:", WindowsAuthRadio)
        AddRow("", SqlAuthRadio)
        AddRow("User name:", UserNameBox)
        AddRow("Password:", PasswordBox)
        AddHandler SqlAuthRadio.CheckedChanged, AddressOf SqlAuthRadio_CheckedChanged
    End Sub

    Private Sub SqlAuthRadio_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        UserNameBox.Enabled = SqlAuthRadio.Checked
        PasswordBox.Enabled = SqlAuthRadio.Checked
    End Sub

    Public Overrides Sub Load()
        LoadPage(AddressOf FillPage)
    End Sub

    Private Sub FillPage()
        ' The strings left empty here are filled by the call below. The variables passed for
        ' fields this page does not show are never read afterwards.
        Dim serverName As String = "", authenticationMode As String = "", userName As String = "", password As String = "", other As String = ""
        Dim days As Integer = 2
        Dim lastTruncation As Date = Nothing
        Dim truncationDisabled As Boolean = False
        Common.GetServerSettingsfromXML("", serverName, authenticationMode, userName, password, other, other, other, other, other, other, days, lastTruncation, truncationDisabled, other, other, other, other, other)
        ServerNameBox.Text = serverName
        ' Any mode text other than exactly "Windows Authentication", including an empty string,
        ' selects SQL Authentication.
        WindowsAuthRadio.Checked = (authenticationMode = "Windows Authentication")
        SqlAuthRadio.Checked = Not WindowsAuthRadio.Checked
        UserNameBox.Text = userName
        PasswordBox.Text = password
        ' This is called directly because setting Checked to the value it already holds raises no
        ' CheckedChanged. For example, if SqlAuthRadio was already checked, no event fires and the
        ' user-name and password boxes could stay out of step with the radio.
        SqlAuthRadio_CheckedChanged(Nothing, EventArgs.Empty)
    End Sub

    Public Overrides Function Validate() As Boolean
        ' Checks run in order and return at the first failure. The server name and user name are
        ' trimmed, so "   " is refused. The password is not trimmed, so a password of only spaces
        ' passes.
        If Trim(ServerNameBox.Text) = "" Then Return Refuse("Enter the SQL Server name.", ServerNameBox)
        If SqlAuthRadio.Checked AndAlso Trim(UserNameBox.Text) = "" Then Return Refuse("Enter the user name to connect to SQL Server.", UserNameBox)
        If SqlAuthRadio.Checked AndAlso PasswordBox.Text = "" Then Return Refuse("Enter the password to connect to SQL Server.", PasswordBox)
        Return True
    End Function

    Public Overrides Sub Save()
        ' SettingsDialog passes these four as the server name, the authentication mode, the
        ' profile name and its password (see SqlServerSettings).
        If IsDirty Then sqlSettings.IsDirty = True
        ' This is stored trimmed, matching the check in Validate.
        sqlSettings.ServerName = Trim(ServerNameBox.Text)
        sqlSettings.DatabaseName = If(SqlAuthRadio.Checked, "SQL Authentication", "Windows Authentication")
        ' Under Windows Authentication these last two assignments store empty strings, so the text
        ' typed in the profile boxes is not kept.
        sqlSettings.AuthenticationMode = If(SqlAuthRadio.Checked, Trim(UserNameBox.Text), "")
        sqlSettings.UserName = If(SqlAuthRadio.Checked, PasswordBox.Text, "")
        MyBase.Save()
    End Sub
End Class
