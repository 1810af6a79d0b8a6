' Collects SharePoint and SQL Server credentials for running the reporter task now, checks them,
' and saves them to a settings file. On load the form fills the SharePoint user and SQL server
' fields from the product's RUNNOW settings file if it exists, otherwise from ServerSettings.xml.
' On OK it checks the fields in order (SharePoint user, SharePoint password, then SQL user and
' password when SQL authentication is chosen) and test-opens a connection to the server. It then
' writes the RUNNOW file and stores credential profiles, either in this process or through a new
' process under the SharePoint account. The two radio handlers switch the SQL credential inputs on
' and off.
Imports Pelvera.Office.Application.Logging
Imports Pelvera.PELMEDOR
Public Class RunAsForm
    ''' <summary>
    ''' Set from the trimmed text boxes at the start of every OK click, even one that then fails
    ''' validation, so after Cancel they may hold values typed earlier.
    ''' </summary>
    Public _sharePointUser, _sharePointPassword As String
    Dim _testUserName As String
    Sub New(ByVal testUserName As String)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Only read in the Load handler, which runs later when the form is shown.
        _testUserName = testUserName
        ' Add any initialization after the InitializeComponent() call.
    End Sub
    ''' <summary>
    ''' Each validation failure shows a message, focuses the offending box and returns with the
    ''' dialog still open; only a successful connection test closes it with OK.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OkButton.Click

        ' Stays empty when neither radio is checked.
        Dim authenticationMode As String = ""
        Dim settingsFile, directoryServerName, directoryServerAuthMode, directoryServerUser, directoryServerPassword As String
        Dim sqlUser As String = ""
        Dim sqlPassword As String = ""
        Dim username_native As String = ""
        Dim user As String = ""
        Dim password_dbServer As String = ""
        Dim username_dbServer As String = ""
        Dim ds_from_xml As DataSet = New DataSet()
        Dim parameterTable_from_xml As DataTable = New DataTable("ServerParameters")
        Try
            ' Trimming means whitespace-only input counts as empty in the checks below.
            _sharePointUser = Trim(SpUserNameBox.Text)
            _sharePointPassword = Trim(SpPasswordBox.Text)
            If SqlAuthRadio.Checked = True Then
                authenticationMode = "SQL Authentication"
            ElseIf WindowsAuthRadio.Checked = True Then
                authenticationMode = "Windows Authentication"
            End If

            If _sharePointUser <> "" Then
                If _sharePointPassword <> "" Then
                    ' SQL credentials are only read under SQL authentication; otherwise sqlUser
                    ' and sqlPassword stay empty and are saved that way.
                    If SqlAuthRadio.Checked = True Then
                        sqlUser = Trim(SqlUserNameBox.Text)
                        sqlPassword = Trim(SqlPasswordBox.Text)

                        If sqlUser <> "" Then
                            If sqlPassword = "" Then
                                MsgBox("SQL Server Password should not be empty.", MsgBoxStyle.Information, AppMessages.AppRuntimeHelpers.MessageBoxTitle)
                                If SqlPasswordBox.CanFocus = True Then
                                    SqlPasswordBox.Focus()
                                End If
                                Exit Sub
                            End If
                        Else
                            MsgBox("Enter a valid user name to connect to SQL Server.", MsgBoxStyle.Information, AppMessages.AppRuntimeHelpers.MessageBoxTitle)
                            If SqlUserNameBox.CanFocus = True Then
                                SqlUserNameBox.Focus()
                            End If
                            Exit Sub
                        End If

                    End If
                    Dim dbServerName As String = Trim(SqlServerNameBox.Text)
                    ' Same path the Load handler checks first, so values saved here are shown the
                    ' next time the dialog opens; the product name in the file name keeps one
                    ' RUNNOW file per product.
                    settingsFile = Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\SharePoint Farm Reporter-" & AppMessages.AppRuntimeHelpers.ProductFullName & "-RUNNOW.xml"
                    Dim updateMode As Integer = 1
                    directoryServerName = ""
                    directoryServerAuthMode = ""
                    directoryServerUser = ""
                    directoryServerPassword = ""
                    ' IsValidSQLSettings has already shown its own message on failure, so the Else
                    ' branch just returns and leaves the dialog open for correction.
                    If IsValidSQLSettings(dbServerName, authenticationMode, sqlUser, sqlPassword) Then
                        Common.GetServerSettingsfromXML("", "", "", "", "", "", "", directoryServerName, directoryServerAuthMode, directoryServerUser, directoryServerPassword, 2, DateTime.MinValue, False, "", "", "", "", "")
                        Common.WriteServerSettingsintoXML(settingsFile, GridDisplayFunctions2.StatusUpdater, updateMode, dbServerName, authenticationMode, sqlUser, sqlPassword, username_native, user, directoryServerName, directoryServerAuthMode, directoryServerUser, "", 2, DateTime.MinValue, False, "", "", "", "", "")
                        Dim sharePointUserName As String = ""
                        Dim sharePointDomain As String
                        sharePointDomain = ""
                        ' Only SQL authentication needs a stored SQL profile; Windows
                        ' authentication uses the account the task runs under.
                        If authenticationMode = "SQL Authentication" Then
                            If _sharePointUser.Contains("\") Then
                                sharePointDomain = (_sharePointUser.Split("\"))(0).ToString
                                sharePointUserName = (_sharePointUser.Split("\"))(1).ToString
                                ' The comparison ignores case. If the SharePoint account is the
                                ' one running this process, the profile is stored directly.
                                ' Otherwise a new process is started under that account so the
                                ' profile belongs to it.
                                If System.Environment.UserDomainName.ToLower = sharePointDomain.ToLower And System.Environment.UserName.ToLower = sharePointUserName.ToLower Then
                                    ' Updating an existing profile instead of adding one keeps a
                                    ' single profile per SQL user.
                                    If (ProfileManagerClass.IsProfileExists(sqlUser)) Then
                                        ProfileManagerClass.UpdateProfile(sqlUser, sqlPassword)
                                    Else
                                        ProfileManagerClass.AddProfile(sqlUser, sqlPassword)
                                    End If
                                Else
                                    ' A failed launch is only logged; the dialog still closes with
                                    ' OK below.
                                    If (Common.LaunchNewProcess(sharePointDomain, sharePointUserName, _sharePointPassword, sqlUser, sqlPassword) = False) Then
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("PRRunAs", "cmdOK_Click()", "Profile cannot be created.")
                                    End If
                                End If
                            Else
                                ' Without a backslash the whole name is passed as the user, with
                                ' an empty domain.
                                If (Common.LaunchNewProcess("", _sharePointUser, _sharePointPassword, sqlUser, sqlPassword) = False) Then
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("PRRunAs", "cmdOK_Click()", "Profile cannot be created.")
                                End If
                            End If
                        End If
                        ' Compared as an exact, case-sensitive string; any other mode creates no
                        ' directory profile.
                        If directoryServerAuthMode = "Specific user account" Then
                            If _sharePointUser.Contains("\") Then
                                If System.Environment.UserDomainName.ToLower = sharePointDomain.ToLower And System.Environment.UserName.ToLower = sharePointUserName.ToLower Then
                                    ' Unlike the SQL profile, an existing directory profile is
                                    ' left as is and only added when missing.
                                    If (ProfileManagerClass.IsProfileExists(directoryServerUser) = False) Then
                                        ProfileManagerClass.AddProfile(directoryServerUser, directoryServerPassword)
                                    End If
                                Else
                                    If (Common.LaunchNewProcess(sharePointDomain, sharePointUserName, _sharePointPassword, directoryServerUser, directoryServerPassword) = False) Then
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("PRRunAs", "cmdOK_Click()", "Directory Server Profile cannot be created.")
                                    End If
                                End If
                            Else
                                If (Common.LaunchNewProcess("", _sharePointUser, _sharePointPassword, directoryServerUser, directoryServerPassword) = False) Then
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("PRRunAs", "cmdOK_Click()", "Directory Server Profile cannot be created.")
                                End If
                            End If
                        End If
                        ' Setting DialogResult before Close makes the caller's ShowDialog return
                        ' OK.
                        Me.DialogResult = DialogResult.OK
                        Me.Close()
                    Else
                        Exit Sub
                    End If

                Else
                    MsgBox("Enter a password for the specified user to connect to SharePoint.", MsgBoxStyle.Information, AppMessages.AppRuntimeHelpers.MessageBoxTitle)
                    If SpPasswordBox.CanFocus = True Then
                        SpPasswordBox.Focus()
                    End If
                End If
            Else
                MsgBox("SharePoint User name should not be empty.", MsgBoxStyle.Information, AppMessages.AppRuntimeHelpers.MessageBoxTitle)
                If SpUserNameBox.CanFocus = True Then
                    SpUserNameBox.Focus()
                End If
            End If

        Catch ex As Exception
            ' Unexpected errors are only logged, with no message shown, and the dialog stays open.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PRRunAs", "cmdOK_Click()", ex.Message)
        End Try
    End Sub
    Private Sub PRRunAs_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Pressing Enter anywhere on the form triggers the OK handler.
        Me.AcceptButton = OkButton
        Try
            TaskNameLabel.Text = "Task Name:  " & AppMessages.AppRuntimeHelpers.ProductFullName
            If Trim(_testUserName) = "" Then
                SpUserNameBox.Text = Trim(System.Environment.UserDomainName) & "\" & Trim(System.Environment.UserName)
            Else
                SpUserNameBox.Text = _testUserName
            End If
            Dim databaseServerName As String = ""
            Dim databaseServerUser As String = ""
            Dim databaseServerAuthMode As String = ""
            Dim directoryServerName As String = ""
            Dim directoryServerAuthMode As String = ""
            Dim directoryServerUser As String = ""
            Dim directoryServerPassword As String = ""
            Dim databaseServerPassword As String = ""
            Dim dbName, documentLocation, runNowUserName, runNowPassword As String
            Dim iRenewal As Integer
            Dim runNowDataAvailable As DateTime
            Dim status As Boolean
            Dim scheduledUserName, scheduledPassword, runUserName, runPassword, runAsUserType As String
            ' The RUNNOW file takes precedence. If neither file exists, all server fields stay
            ' empty and only the database name box is filled.
            If IO.File.Exists(Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\SharePoint Farm Reporter-" & AppMessages.AppRuntimeHelpers.ProductFullName & "-RUNNOW.xml") Then
                Dim settingsFile = Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\SharePoint Farm Reporter-" & AppMessages.AppRuntimeHelpers.ProductFullName & "-RUNNOW.xml"
                dbName = ""
                documentLocation = ""
                runNowUserName = ""
                runNowPassword = ""
                ' Defaults set before the read, so the variables hold defined values whatever the
                ' call changes.
                iRenewal = 2
                runNowDataAvailable = Nothing
                status = False
                scheduledUserName = ""
                scheduledPassword = ""
                runUserName = ""
                runPassword = ""
                runAsUserType = ""
                Common.GetServerSettingsfromXML(settingsFile, databaseServerName, databaseServerAuthMode, databaseServerUser, dbName, documentLocation, directoryServerName, directoryServerAuthMode, directoryServerUser, runNowUserName, runNowPassword, iRenewal, runNowDataAvailable, status, scheduledUserName, scheduledPassword, runUserName, runPassword, runAsUserType)
            ElseIf IO.File.Exists(Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml") Then
                Dim settingsFile = Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml"
                runAsUserType = ""
                runPassword = ""
                runUserName = ""
                iRenewal = 2
                runNowDataAvailable = Nothing
                status = False
                scheduledPassword = ""
                scheduledUserName = ""
                runNowPassword = ""
                runNowUserName = ""
                documentLocation = ""
                Common.GetServerSettingsfromXML(settingsFile, databaseServerName, databaseServerAuthMode, databaseServerUser, databaseServerPassword, runAsUserType, directoryServerName, directoryServerAuthMode, directoryServerUser, runPassword, runUserName, iRenewal, runNowDataAvailable, status, scheduledPassword, scheduledUserName, runNowPassword, runNowUserName, documentLocation)
            End If

            SqlServerNameBox.Text = databaseServerName
            ' Always shows Common.AppDatabaseName rather than a value read from either file.
            DbNameBox.Text = Common.AppDatabaseName

            ' Checking the SQL radio raises its CheckedChanged handler, which enables the SQL
            ' inputs before the user name is filled in.
            If databaseServerAuthMode = "SQL Authentication" Then
                SqlAuthRadio.Checked = True
                SqlUserNameBox.Text = databaseServerUser
            ElseIf databaseServerAuthMode = "SQL Authentication" Then
                WindowsAuthRadio.Checked = True
            End If
            If databaseServerAuthMode = "SQL Authentication" Then
                SqlAuthRadio.Checked = True
                SqlPasswordBox.Text = databaseServerPassword
            End If
            ' CanFocus is false while the form is still loading and not yet visible, so focus is
            ' set again in the Shown handler.
            If SpPasswordBox.CanFocus = True Then
                SpPasswordBox.Focus()
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PRRunAs", "PRRunAs_Load()", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Closing a modal dialog without setting DialogResult gives the caller Cancel, and no settings
    ''' are written.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs on every change to the Windows radio, including when it becomes unchecked. It clears
    ''' and disables the SQL inputs either way, and the SQL handler re-enables them.
    ''' </summary>
    Private Sub optWindowsAuthentication_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles WindowsAuthRadio.CheckedChanged
        SqlUserNameBox.Text = ""
        SqlPasswordBox.Text = ""
        SqlUserNameLabel.Enabled = False
        SqlPasswordLabel.Enabled = False
        SqlUserNameBox.Enabled = False
        SqlPasswordBox.Enabled = False
    End Sub

    Private Sub PRRunAs_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Shown fires once the form is visible, so focus set here takes effect where the Load
        ' attempt could not.
        SpPasswordBox.Focus()
    End Sub

    Private Sub optSQLAuthentication_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SqlAuthRadio.CheckedChanged
        ' Does nothing when unchecked; disabling is left to the Windows handler.
        If (Me.SqlAuthRadio.Checked = True) Then
            SqlUserNameLabel.Enabled = True
            SqlPasswordLabel.Enabled = True
            SqlUserNameBox.Enabled = True
            SqlPasswordBox.Enabled = True
            If SqlUserNameBox.CanFocus = True Then
                SqlUserNameBox.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a connection to the master database with either a SQL login or integrated security,
    ''' opens it and returns True only if the state is Open. Any exception is logged and shown
    ''' together with a hint about the password and privileges, and then False is returned. The
    ''' status marquee runs only while the check is in progress.
    ''' </summary>
    Private Function IsValidSQLSettings(ByVal serverName As String, ByVal authenticationMode As String, ByVal userName As String, ByVal Password As String) As Boolean
        Dim connApp As System.Data.SqlClient.SqlConnection = Nothing
        Dim isValidConn As Boolean = False
        Try

            GridDisplayFunctions2.StatusUpdater.MarqueeStyle = True
            GridDisplayFunctions2.StatusUpdater.OnProcessStatusUpdate("Checking SQL settings...")
            If authenticationMode = "SQL Authentication" Then
                Dim connBuilder As New System.Data.SqlClient.SqlConnectionStringBuilder()
                connBuilder.DataSource = serverName
                ' The master database exists on every SQL Server instance, so the test checks the
                ' server and credentials without depending on the application database.
                connBuilder.InitialCatalog = "master"
                connBuilder.UserID = userName
                connBuilder.Password = Password
                connApp = New System.Data.SqlClient.SqlConnection(connBuilder.ConnectionString)
            ElseIf authenticationMode = "Windows Authentication" Then
                Dim connBuilder As New System.Data.SqlClient.SqlConnectionStringBuilder()
                connBuilder.DataSource = serverName
                connBuilder.InitialCatalog = "master"
                ' Integrated security connects as the current process's Windows identity, so
                ' userName and Password are ignored here.
                connBuilder.IntegratedSecurity = True
                connApp = New System.Data.SqlClient.SqlConnection(connBuilder.ConnectionString)
            End If

            connApp.Open()
            If connApp.State = ConnectionState.Open Then
                isValidConn = True
            End If
            ' The marquee is also switched off in the Catch block, so it stops on both success and
            ' failure.
            GridDisplayFunctions2.StatusUpdater.MarqueeStyle = False
        Catch ex As Exception
            isValidConn = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ServerSettings", "IsValidSQLSettings()", ex.Message)
            GridDisplayFunctions2.StatusUpdater.MarqueeStyle = False
            MessageBox.Show(ex.Message & vbCrLf + vbCrLf + "Ensure the password specified for the SQL user is correct / SQL user has sufficient privileges to manage databases in SQL.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
        Return isValidConn
    End Function
End Class
