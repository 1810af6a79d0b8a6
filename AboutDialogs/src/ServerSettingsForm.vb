''' <summary>
''' The SQL Server settings that the main window asks for when ServerSettings.xml is missing or
''' holds no authentication mode: the server name, the authentication mode and, for SQL
''' Authentication, the stored profile (user name and password) to connect with. OK writes them
''' with Common.WriteServerSettingsintoXML (the password goes to the profile store, not the file)
''' and creates the application database and its common tables on that server.
''' </summary>
Public Class ServerSettingsForm
    Inherits Form

    Friend ReadOnly ServerNameBox As New TextBox
    Friend ReadOnly WindowsAuthRadio As New RadioButton
    Friend ReadOnly SqlAuthRadio As New RadioButton
    Friend ReadOnly UserNameBox As New TextBox
    Friend ReadOnly PasswordBox As New TextBox
    Private ReadOnly OkButtonControl As New Button
    Private ReadOnly CancelButtonControl As New Button

    Public Sub New()
        Text = "SQL Server Settings"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(400, 210)
        Dim y As Integer = 12
        Controls.Add(New Label With {.Text = "SQL Server name:", .Location = New Point(12, y + 3), .AutoSize = True})
        ServerNameBox.SetBounds(140, y, 245, 20)
        y += 30
        WindowsAuthRadio.Text = "Windows Authentication"
        WindowsAuthRadio.SetBounds(12, y, 180, 20)
        SqlAuthRadio.Text = "SQL Authentication"
        SqlAuthRadio.SetBounds(200, y, 180, 20)
        SqlAuthRadio.Checked = True
        y += 30
        Controls.Add(New Label With {.Text = "User name:", .Location = New Point(12, y + 3), .AutoSize = True})
        UserNameBox.SetBounds(140, y, 245, 20)
        y += 28
        Controls.Add(New Label With {.Text = "Password:", .Location = New Point(12, y + 3), .AutoSize = True})
        PasswordBox.SetBounds(140, y, 245, 20)
        PasswordBox.UseSystemPasswordChar = True
        OkButtonControl.Text = "OK"
        OkButtonControl.SetBounds(229, 172, 75, 23)
        CancelButtonControl.Text = "Cancel"
        CancelButtonControl.DialogResult = DialogResult.Cancel
        CancelButtonControl.SetBounds(310, 172, 75, 23)
        Controls.AddRange(New Control() {ServerNameBox, WindowsAuthRadio, SqlAuthRadio, UserNameBox, PasswordBox, OkButtonControl, CancelButtonControl})
        AcceptButton = OkButtonControl
        CancelButton = CancelButtonControl
        AddHandler OkButtonControl.Click, AddressOf OkButton_Click
        AddHandler SqlAuthRadio.CheckedChanged, AddressOf SqlAuthRadio_CheckedChanged
    End Sub

    Private Sub SqlAuthRadio_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        UserNameBox.Enabled = SqlAuthRadio.Checked
        PasswordBox.Enabled = SqlAuthRadio.Checked
    End Sub

    Public ReadOnly Property AuthenticationMode() As String
        Get
            Return If(SqlAuthRadio.Checked, "SQL Authentication", "Windows Authentication")
        End Get
    End Property

    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim serverName As String = Trim(ServerNameBox.Text)
        If serverName = "" Then
            MessageBox.Show("Enter the SQL Server name.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If SqlAuthRadio.Checked AndAlso (Trim(UserNameBox.Text) = "" OrElse PasswordBox.Text = "") Then
            MessageBox.Show("Enter the user name and password to connect to SQL Server.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If SaveSettings(serverName, AuthenticationMode, Trim(UserNameBox.Text), PasswordBox.Text) Then
            DialogResult = DialogResult.OK
            Close()
        Else
            MessageBox.Show("Unable to connect to SQL Server '" & serverName & "' with these settings. See the error log for details.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Writes the settings and creates the application database and its common tables; False
    ''' when the settings could not be written or the database is not there afterwards.
    ''' </summary>
    Public Shared Function SaveSettings(ByVal serverName As String, ByVal authenticationMode As String, ByVal userName As String, ByVal password As String) As Boolean
        Try
            If authenticationMode <> "SQL Authentication" Then userName = ""
            If Not Common.WriteServerSettingsintoXML("", Nothing, 1, serverName, authenticationMode, userName, password) Then Return False
            Dim dataOperations As New DataTableOperations
            dataOperations.CheckAndCreateDatabaseAndCommonTables(Common.AppDatabaseName, False, "")
            Return Data.DoesDatabaseExists(Common.AppDatabaseName, False, "")
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ServerSettingsForm", "SaveSettings()", ex.Message)
            Return False
        End Try
    End Function

End Class
