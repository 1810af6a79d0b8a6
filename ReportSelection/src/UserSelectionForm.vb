' Lets the user choose which users and groups a report covers: either everyone in the site
' collection or an explicit list of login names. The constructor builds an in-memory table keyed
' on login name. It seeds the table from a semicolon-separated preselection, matching each login
' against the site's user information list and then the directory. It then sets the radio buttons
' and grid from whether any rows resulted. The load button and the status updater's start event
' fill the same table from the root web or from every site collection, with _cancelRequested
' shared so the progress dialog can stop them. The OK button joins the checked logins and writes
' them to the current report.
Imports System.Xml
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Pelvera.PELMEDOR.Common
Imports Pelvera.Office.Application.Logging
Imports Pelvera.Office.Application.UI

Public Class UserSelectionForm

    ''' <summary>
    ''' Result of the dialog: the checked login names joined with semicolons, or the fixed all-users
    ''' phrase. It starts as Nothing, which VB's "=" treats as equal to "", so the empty test in
    ''' SelectButtonClick covers both.
    ''' </summary>
    Public _selectedLogins As String
    Public _defaultSelection As String
    ''' <summary>
    ''' Site URL used by every lookup. Get_Web may strip a trailing slash from it, and the stripped
    ''' value stays here for later calls.
    ''' </summary>
    Public _siteUrl As String
    ''' <summary>
    ''' Scope code. 1 makes the loaders walk every site collection of the web application. 3 selects
    ''' the special branch in Get_Web. Any other value works only on the root web of _siteUrl.
    ''' </summary>
    Public _searchScope As Integer
    ''' <summary>
    ''' The single table behind UserGrid. InitializeGrid defines its seven string columns and makes
    ''' Login Name the primary key, which the Rows.Contains checks depend on.
    ''' </summary>
    Public _userTable As DataTable = New DataTable
    Public _formSubtitle As String
    Public _externalTable As DataTable = New DataTable
    ''' <summary>
    ''' Replaced by the constructor argument, then replaced again by a new empty list on every
    ''' successful OK click.
    ''' </summary>
    Public _resultRows As List(Of DataRow) = New List(Of DataRow)
    Public _preselectedUsers As String = ""
    ''' <summary>
    ''' Passed to Get_Web as its claims flag. When true in scope 3, Get_Web opens the URL one path
    ''' segment above _siteUrl.
    ''' </summary>
    Public _useRootWebOnly As Boolean
    ''' <summary>
    ''' Set by ProcessCancel and read by the load loops and GetADgroups. Each load resets it to
    ''' False first, so a cancel affects only the run in progress.
    ''' </summary>
    Private _cancelRequested As Boolean = False

    ''' <summary>
    ''' Copies the arguments, builds the table, then resolves each preselected login into a row. The
    ''' result decides whether the form opens in selected-users or all-users mode.
    ''' </summary>
    Public Sub New(ByVal ParamSharePointWebsiteURL As String, ByVal ParamScopeLevel As Integer, ByVal ParamReportName As String, Optional ByRef ParamUserTable As DataTable = Nothing, Optional ByVal ParamGroupList As List(Of DataRow) = Nothing, Optional ByVal ParamPreselectedUsers As String = "", Optional ByVal ParamisBothClaimsEnabled As Boolean = False)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        _siteUrl = ParamSharePointWebsiteURL
        _searchScope = ParamScopeLevel
        _formSubtitle = ParamReportName
        _externalTable = ParamUserTable
        _resultRows = ParamGroupList
        _preselectedUsers = ParamPreselectedUsers
        _useRootWebOnly = ParamisBothClaimsEnabled
        ' Must run before any lookup below, because every add writes named columns and relies on
        ' the Login Name key.
        InitializeGrid()
        Dim web As SPWeb = Nothing
        ' Any exception in this block is swallowed by the empty Catch. The radio and grid setup
        ' further down is then skipped, and the form keeps its designer state.
        Try
            web = Get_Web(ParamSharePointWebsiteURL, _searchScope, ParamisBothClaimsEnabled)
            ' Every lookup in this form reads the user information list kept under
            ' /_catalogs/users/simple.aspx of the web.
            Dim userList As SPList = web.GetListFromUrl(web.Url & "/_catalogs/users/simple.aspx")
            Dim SPListItemCollectionvar As SPListItemCollection = userList.Items
            Dim SPListFieldCollectionvar As SPFieldCollection = userList.Fields
            ' A preselection containing a semicolon is split and each piece is resolved on its
            ' own. For example, "dom\a;dom\b" gives two pieces, each of which scans the whole user
            ' list once.
            If _preselectedUsers.Contains(";") Then
                If _preselectedUsers.Contains(";") Then
                    Dim UsersToProcess() As String
                    UsersToProcess = Split(_preselectedUsers, ";")
                    Dim intLoopCounter As Integer
                    For intLoopCounter = 0 To UBound(UsersToProcess)
                        Dim specificUser As String = UsersToProcess(intLoopCounter)
                        ' The list item is indexed by the field's Id, so the GUID of the internal
                        ' field "Name", which holds the login, is looked up first.
                        Dim UserLoginNameGUID As Guid = SPListFieldCollectionvar.GetFieldByInternalName("Name").Id

                        ' Matches ignore case, so "DOM\A" finds an item whose login is "dom\a".
                        Dim filteredListItems = (From listItem As SPListItem In userList.Items Where String.Equals(listItem(UserLoginNameGUID).ToString(), specificUser, StringComparison.InvariantCultureIgnoreCase)).Select(Function(listItem) listItem)

                        Dim boolisValueFound As Boolean = False
                        For Each foundListItem As Microsoft.SharePoint.SPListItem In filteredListItems
                            AddUsersInformationToDataRow(foundListItem, SPListFieldCollectionvar)
                            boolisValueFound = True
                        Next

                        ' A piece not found in the list falls back to the directory. IsUserInAD
                        ' adds the row itself on success. On failure, a row holding only the login
                        ' is added so the preselection still shows. The space test looks at the
                        ' whole preselected string, not the piece. It blocks the fallback only
                        ' when that string both starts and ends with a space.
                        If Not boolisValueFound AndAlso (Not _preselectedUsers.StartsWith(" ") Or Not _preselectedUsers.EndsWith(" ")) AndAlso Not IsUserInAD(specificUser) Then
                            AddUserRow(_userTable, "", "", "", "", "", "", specificUser)
                        End If
                    Next
                End If
            ElseIf _preselectedUsers <> "" Then
                ' Single-login preselection: the same match as above, without splitting.
                Dim UserLoginNameGUID As Guid = SPListFieldCollectionvar.GetFieldByInternalName("Name").Id
                Dim filteredListItems = (From listItem As SPListItem In userList.Items Where String.Equals(listItem(UserLoginNameGUID).ToString(), _preselectedUsers, StringComparison.InvariantCultureIgnoreCase)).Select(Function(listItem) listItem)
                Dim boolisValueFound As Boolean = False
                For Each foundListItem As Microsoft.SharePoint.SPListItem In filteredListItems
                    AddUsersInformationToDataRow(foundListItem, SPListFieldCollectionvar)
                    boolisValueFound = True
                Next

                ' The all-users phrase is the exact string SelectButtonClick writes when All Users
                ' is chosen. It is kept out of the table, so reopening the form with it leaves no
                ' rows and selects the all-users radio.
                If Not boolisValueFound AndAlso Not String.Equals(_preselectedUsers, "All users/groups in the site collection", StringComparison.InvariantCultureIgnoreCase) AndAlso (Not _preselectedUsers.StartsWith(" ") Or Not _preselectedUsers.EndsWith(" ")) AndAlso Not IsUserInAD(_preselectedUsers) Then
                    AddUserRow(_userTable, "", "", "", "", "", "", _preselectedUsers)
                End If
            End If
            ' Rows exist, so the form opens in selected-users mode. Grid column 0 is the editable
            ' checkbox column that the OK and Remove handlers read. Columns 1 to 7 show the seven
            ' table columns and are locked.
            If _userTable.Rows.Count > 0 Then
                UserGrid.DataSource = _userTable
                SelectedUsersRadio.Checked = True
                SelectedUserPanel.Enabled = True
                UserGrid.Columns(0).Visible = True
                UserGrid.Columns(0).ReadOnly = False
                UserGrid.Columns(1).ReadOnly = True
                UserGrid.Columns(2).ReadOnly = True
                UserGrid.Columns(3).ReadOnly = True
                UserGrid.Columns(4).ReadOnly = True
                UserGrid.Columns(5).ReadOnly = True
                UserGrid.Columns(6).ReadOnly = True
                UserGrid.Columns(7).ReadOnly = True
                UserGrid.Show()
                RemoveButton.Enabled = True
                SelectAllCheckBox.Visible = True
            Else
                ' No rows, so the form opens in all-users mode, with the grid hidden behind the
                ' picture box.
                AllUsersRadio.Checked = True
                SelectedUserPanel.Enabled = False
                GridPictureBox.Show()
                UserGrid.Columns(0).Visible = False
                UserGrid.Columns(0).ReadOnly = False
                UserGrid.Hide()
                RemoveButton.Enabled = False
                SelectAllCheckBox.Visible = False
            End If
        Catch ex As Exception
        Finally
            ' Get_Web opens its SPSite itself, so the site behind the returned web is disposed
            ' here once the lookups are done.
            If web IsNot Nothing Then web.Site.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Looks up a site group by name on the root web. For each match, it adds a row whose login is
    ''' the group name and whose account type is "SharePoint Group", then switches the form to
    ''' selected-users mode.
    ''' </summary>
    Private Sub getSPUserCollectionData(ByVal webUrl As String, ByVal groupName As String)
        Dim webvar As SPWeb = Get_Web(webUrl, _searchScope, _useRootWebOnly)
        Dim spListvar As SPList = webvar.GetListFromUrl(webvar.Url & "/_catalogs/users/simple.aspx")

        Dim objListItemCollection As SPListItemCollection = spListvar.Items
        Dim objListFieldCollection As SPFieldCollection = spListvar.Fields

        Dim userDisplayNameGUID As Guid = objListFieldCollection.GetFieldByInternalName("Title").Id
        Dim filteredListItems = (From listItem As SPListItem In spListvar.Items Where String.Equals(listItem(userDisplayNameGUID).ToString(), groupName, StringComparison.InvariantCultureIgnoreCase)).Select(Function(listItem) listItem)
        ' Group matching uses ordinal, case-sensitive comparison on either the group's login name
        ' or its display name. User matching elsewhere ignores case.
        Dim filteredGroups = (From siteGroup As SPGroup In webvar.SiteGroups Where String.Equals(siteGroup.LoginName, groupName) Or String.Equals(siteGroup.Name, groupName)).Select(Function(siteGroup) siteGroup)
        For Each grp As SPGroup In filteredGroups
            AddUserRow(_userTable, "SharePoint Group", "", "", "", "", "", groupName)
            SelectedUsersRadio.Checked = True
            SelectedUserPanel.Enabled = True
            UserGrid.Columns(0).Visible = True
            UserGrid.Show()
            RemoveButton.Enabled = True
            If _userTable.Rows.Count > 0 Then
                UserGrid.DataSource = _userTable
            End If
        Next
        ' Releases the SPSite that Get_Web opened.
        webvar.Site.Dispose()
    End Sub

    ''' <summary>
    ''' Returns the root web of a site collection, or Nothing when the enumeration finds no root
    ''' web. Callers use the result directly and dispose its Site when done.
    ''' </summary>
    Private Function Get_Web(ByVal ParamWebURL As String, ByVal ParamWebAppType As Integer, ByVal ParamisBothClaimsEnabled As Boolean) As SPWeb
        Dim resultWeb As SPWeb = Nothing
        If ParamWebAppType = 3 Then
            Dim WebUrl As String
            Dim Allweb As SPWebCollection = Nothing

            If ParamisBothClaimsEnabled Then
                ' The trailing slash is removed first so that InStrRev finds the slash before the
                ' last segment. For example, a URL ending in /sites/team/ becomes .../sites/team
                ' and then .../sites. The trim is written back to _siteUrl.
                If _siteUrl.EndsWith("/") Then
                    _siteUrl = Mid(_siteUrl, 1, Len(_siteUrl) - 1)
                End If
                WebUrl = Mid(_siteUrl, 1, InStrRev(_siteUrl, "/") - 1)
                Allweb = New SPSite(WebUrl).AllWebs
            Else
                Allweb = New SPSite(ParamWebURL).AllWebs
            End If
            ' Every web in the collection is checked. resultWeb ends up as the last web reporting
            ' IsRootWeb.
            For Each web As SPWeb In Allweb
                If web.IsRootWeb Then
                    resultWeb = web
                End If
            Next
        Else
            Dim web As SPWeb = Nothing
            Dim rootList As SPList = Nothing
            ' This branch opens _siteUrl, not ParamWebURL.
            Dim Allweb As SPWebCollection = New SPSite(_siteUrl).AllWebs
            For Each Mywebs As SPWeb In Allweb
                If Mywebs.IsRootWeb Then
                    resultWeb = Mywebs
                End If
            Next
        End If
        Return resultWeb
    End Function

    ''' <summary>
    ''' In all-users mode, it stores the fixed phrase and clears the report's selected-users table.
    ''' In selected-users mode, it appends ";login" for each checked row to the existing
    ''' _selectedLogins. It then trims leading semicolons and closes the dialog with OK. If nothing
    ''' was selected, it warns and the dialog stays open.
    ''' </summary>
    Private Sub SelectButtonClick(ByVal callingObject As System.Object, ByVal eventParameter As System.EventArgs) Handles OkButton.Click
        Me.Refresh()
        Dim UserRowsData As DataRow = Nothing
        Dim NewGroupCollection As List(Of DataRow) = New List(Of DataRow)
        Dim intLoopCounter As Integer = 0
        Dim userCheckbox As DataGridViewCheckBoxCell

        If AllUsersRadio.Checked = True Then
            DialogResult = System.Windows.Forms.DialogResult.OK
            _selectedLogins = "All users/groups in the site collection"
            ' The report receives the same phrase the constructor recognises on reopening.
            ReportManager.CurrentReport.AllUsersSelected = _selectedLogins
            ReportManager.CurrentReport.SelectedUsersTable.Rows.Clear()
        ElseIf SelectedUsersRadio.Checked = True Then
            If Me.UserGrid.Rows.Count > 0 AndAlso UserGrid.Visible = True Then
                ' The column loop ends with Exit For after its first pass, so the rows are walked
                ' exactly once.
                For Each dataGridColumn As DataGridViewColumn In UserGrid.Columns
                    For Each gridRowData As DataGridViewRow In UserGrid.Rows
                        userCheckbox = CType(gridRowData.Cells(0), DataGridViewCheckBoxCell)

                        Try
                            ' Rows whose checkbox is unset, or whose login is Nothing or a single
                            ' space, are skipped. A row that throws while being read is skipped by
                            ' the empty Catch.
                            If CBool(userCheckbox.Value) AndAlso gridRowData.Cells("Login Name").Value IsNot Nothing AndAlso gridRowData.Cells("Login Name").Value <> " " Then
                                ' Each login is appended with a leading semicolon. For example,
                                ' Nothing, then "a", then "b" gives ";a;b", which the TrimStart
                                ' below turns into "a;b".
                                _selectedLogins = String.Format("{0};{1}", _selectedLogins, gridRowData.Cells("Login Name").Value)
                                ReportManager.CurrentReport.AllUsersSelected = _selectedLogins
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                    Exit For
                Next
            End If
        End If
        ' True both when _selectedLogins was never set and when no row was checked and nothing was
        ' loaded before.
        If _selectedLogins = "" Then
            MsgBox("Please select atleast one user/group.", MsgBoxStyle.Exclamation, Product._shortName)
        Else
            _selectedLogins = _selectedLogins.TrimStart(";"c)
            ReportManager.CurrentReport.AllUsersSelected = _selectedLogins
            _resultRows = NewGroupCollection
            ' Setting DialogResult on a modal form closes it and returns OK to the caller of
            ' ShowDialog.
            DialogResult = System.Windows.Forms.DialogResult.OK
        End If
    End Sub

    ''' <summary>
    ''' Closing a modal form without a result gives the caller DialogResult.Cancel.
    ''' </summary>
    Private Sub CloseButtonClick(ByVal callingObject As System.Object, ByVal eventParameter As System.EventArgs) Handles CancelButton.Click
        ' Close this screen
        Me.Close()
    End Sub

    ''' <summary>
    ''' Opens the user collection dialog. On OK, its SelectedLogins goes into both the text box and
    ''' _selectedLogins, so that value becomes the prefix of the next OK concatenation. Errors are
    ''' ignored.
    ''' </summary>
    Private Sub LoadADuser(ByVal callingObject As System.Object, ByVal eventParameter As System.EventArgs)
        Try
            Dim userForm As New UserCollectionForm(_siteUrl, _searchScope, Nothing)
            If userForm.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                UserSelectionTextBox.Text = userForm.SelectedLogins.ToString
                _selectedLogins = userForm.SelectedLogins.ToString
            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Fills _userTable from the user list and directory groups, then binds it to the grid. On
    ''' Error with Resume Next means a failing statement is logged and skipped, and the remaining
    ''' steps still run.
    ''' </summary>
    Private Sub LoadAdgroups(ByVal callingObject As System.Object, ByVal eventParameter As System.EventArgs) Handles LoadUsersButton.Click
        On Error GoTo ErrHandler
        _cancelRequested = False
        Dim gridColumn As System.Windows.Forms.DataGridViewColumn
        ' Columns may have been hidden by RemoveGroupButtonClick when the grid emptied, so they
        ' are shown again before loading.
        For Each gridColumn In UserGrid.Columns
            gridColumn.Visible = True
        Next
        If _siteUrl <> "" Then
            Me.Cursor = Cursors.WaitCursor
            Dim Grouplist As New List(Of String)
            statusUpdater.OnProcessStatusUpdate("Retrieving group collection...", 0)
            If _searchScope = 1 Then
                ' Scope 1 resolves the web application from the URL and loads every site
                ' collection in it. A URL that resolves to no web application adds nothing.
                Dim SPWebApplicationvar As SPWebApplication = SPWebApplication.Lookup(New System.Uri(_siteUrl))
                If SPWebApplicationvar IsNot Nothing Then
                    Dim SPSiteCollectionvar As SPSiteCollection = SPWebApplicationvar.Sites
                    For Each MySite As SPSite In SPSiteCollectionvar
                        'Parent Web of the Site Collection: Starting point of the traversals.
                        Dim ParentWeb As SPWeb = MySite.OpenWeb()
                        Dim siteUserList As SPList = Nothing
                        siteUserList = ParentWeb.GetListFromUrl(ParentWeb.Url + "/_catalogs/users/simple.aspx")
                        statusUpdater.OnProcessStatusUpdate("Retrieving AD group Collection for the site collection '" + ParentWeb.Title + "'", 50)
                        GetADgroups(siteUserList, ParentWeb, Grouplist)
                        ParentWeb.Dispose()
                        MySite.Dispose()
                        ' Cancel is checked only after a site collection finishes, so the one in
                        ' progress always completes.
                        If _cancelRequested Then Exit For
                    Next
                End If
            Else
                ' Other scopes load only the root web of the site collection at _siteUrl.
                Dim site As SPSite = New SPSite(_siteUrl)
                Dim sprootweblists As SPList = Nothing
                For Each web As SPWeb In site.AllWebs
                    If web.IsRootWeb = True Then
                        sprootweblists = web.GetListFromUrl(web.Url + "/_catalogs/users/simple.aspx")
                        statusUpdater.OnProcessStatusUpdate("Retrieving AD group Collection...", 75)
                        GetADgroups(sprootweblists, web, Grouplist)
                        statusUpdater.OnProcessStatusUpdate("Retrieving AD group Collection...", 100)
                        Exit For
                    End If
                Next
                site.Dispose()
            End If
            Me.Cursor = Cursors.Default
            UserGrid.Columns(0).Visible = True
            UserGrid.Columns(0).ReadOnly = False
            ' Rebinding after the load makes the grid show the rows GetADgroups added, including
            ' rows from earlier loads that are still in the table.
            UserGrid.DataSource = _userTable
            UserGrid.Columns(1).ReadOnly = True
            UserGrid.Columns(2).ReadOnly = True
            UserGrid.Columns(3).ReadOnly = True
            UserGrid.Columns(4).ReadOnly = True
            UserGrid.Columns(5).ReadOnly = True
            UserGrid.Columns(6).ReadOnly = True
            UserGrid.Columns(7).ReadOnly = True
            Me.Cursor = Cursors.Default

        Else
            MessageBox.Show("Please select or enter a valid URL.", "SharePoint Farm Reporter", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        If UserGrid.Rows.Count > 0 Then
            RemoveButton.Enabled = True
            SelectAllCheckBox.Visible = True
            ' Setting this to False fires SelectAllCheckBox_CheckedChanged when it was checked,
            ' which clears every row's checkbox.
            SelectAllCheckBox.Checked = False
        End If

        Exit Sub
ErrHandler: ErrorLog.ActiveErrorLogWriter.WriteToLog("PRUserSettings", "LoadusersButton", Err.Description)
        ' Continues with the statement after the one that failed.
        Resume Next
    End Sub

    ''' <summary>
    ''' WithEvents lets ProcessCancel and Processstart handle this updater's events. Status messages
    ''' and percentages go to the same object.
    ''' </summary>
    Private WithEvents statusUpdater As ProcessStatusUpdater = New ProcessStatusUpdater(False)

    ''' <summary>
    ''' After clicking the cancel button under the process status dialog box,
    ''' only one cancel button is available to click. This method sets the flag to true
    ''' and make the dialog box cancel button disabled.
    ''' </summary>
    Private Sub ProcessCancel(ByVal sender As Object, ByVal e As ProcessCancelEventArgs) Handles statusUpdater.ProcessCancel
        _cancelRequested = True
        statusUpdater.CanCancel = False
        ' The event's Cancel is left False. Stopping happens only through _cancelRequested, which
        ' the loops poll.
        e.Cancel = False
    End Sub

    ''' <summary>
    ''' Runs the same load as LoadAdgroups when the status updater starts a process. It does not
    ''' rebind the grid afterwards.
    ''' </summary>
    Private Sub Processstart(ByVal callingObject As System.Object, ByVal eventParameter As ProcessStartEventArgs) Handles statusUpdater.ProcessStart
        On Error GoTo ErrHandler
        _cancelRequested = False
        Dim Grouplist As New List(Of String)
        statusUpdater.OnProcessStatusUpdate("Retrieving group collection...", 0)
        If _searchScope = 1 Then
            Dim SPWebApplicationvar As SPWebApplication = SPWebApplication.Lookup(New System.Uri(_siteUrl))
            If SPWebApplicationvar IsNot Nothing Then
                Dim SPSiteCollectionvar As SPSiteCollection = SPWebApplicationvar.Sites
                For Each MySite As SPSite In SPSiteCollectionvar
                    'Parent Web of the Site Collection: Starting point of the traversals.
                    Dim ParentWeb As SPWeb = MySite.OpenWeb()
                    Dim siteUserList As SPList = Nothing
                    siteUserList = ParentWeb.GetListFromUrl(ParentWeb.Url + "/_catalogs/users/simple.aspx")
                    statusUpdater.OnProcessStatusUpdate("Retrieving AD group Collection for the site collection '" + ParentWeb.Title + "'", 50)
                    GetADgroups(siteUserList, ParentWeb, Grouplist)
                    If _cancelRequested Then Exit For
                Next
            End If
        Else
            Dim site As SPSite = New SPSite(_siteUrl)
            ' The list comes from the web opened here. The AllWebs loop only confirms that a root
            ' web exists before loading once and leaving.
            Dim RootWeb As SPWeb = site.OpenWeb
            Dim sprootweblists As SPList = Nothing
            For Each web As SPWeb In site.AllWebs
                If web.IsRootWeb = True Then
                    sprootweblists = RootWeb.GetListFromUrl(RootWeb.Url + "/_catalogs/users/simple.aspx")
                    statusUpdater.OnProcessStatusUpdate("Retrieving AD group Collection...", 75)
                    GetADgroups(sprootweblists, RootWeb, Grouplist)
                    statusUpdater.OnProcessStatusUpdate("Retrieving AD group Collection...", 100)
                    Exit For
                End If
            Next
            RootWeb.Dispose()
            site.Dispose()
        End If
        Me.Cursor = Cursors.Default
        Exit Sub
ErrHandler:
        ' VB error 91 (object variable not set) is neither logged nor are messages mentioning
        ' Resume. In every case, execution resumes at the next statement.
        If Err.Number <> 91 Then
            If Err.Description <> "" AndAlso Not Err.Description.Contains("Resume") Then
                Call ErrorLog.ActiveErrorLogWriter.WriteToLog("processStatusUpdater_ProcessStart", "processStatusUpdater_ProcessStart()", Err.Number & Err.Description)
            End If
        End If
        Resume Next
    End Sub

    ''' <summary>
    ''' Copies every user-list item with a non-empty login into _userTable. Then, for each site user
    ''' that is a domain group, it reads the server settings and, when a directory naming context is
    ''' configured and valid, hands the group name, GroupList and _userTable to the member
    ''' traversal. GroupList is the caller's list, so across site collections one list accumulates.
    ''' </summary>
    Private Sub GetADgroups(ByVal userList As SPList, ByVal outerweb As SPWeb, ByRef GroupList As List(Of String))

        'Code to retreave Active Directory Users/Group members in a particular naming context
        On Error GoTo ErrHandler
        Dim spListItemCollectionvar As SPListItemCollection = userList.Items
        Dim SPListFieldCollectionvar As SPFieldCollection = userList.Fields

        Dim listItemUserDisplayNameGUID As Guid = SPListFieldCollectionvar.GetFieldByInternalName("Title").Id
        Dim listItemUserLoginNameGUID As Guid = SPListFieldCollectionvar.GetFieldByInternalName("Name").Id
        Dim listItemUserFirstNameGUID As Guid = SPListFieldCollectionvar.GetFieldByInternalName("FirstName").Id
        Dim listItemUserLastNameGUID As Guid = SPListFieldCollectionvar.GetFieldByInternalName("LastName").Id
        Dim listItemUserDepartmentGUID As Guid = SPListFieldCollectionvar.GetFieldByInternalName("Department").Id
        Dim listItemUserOfficeGUID As Guid = SPListFieldCollectionvar.GetFieldByInternalName("Office").Id
        Dim AccountTypeGUID As Guid = SPListFieldCollectionvar.GetFieldByInternalName("ContentType").Id

        For Each listItem As Microsoft.SharePoint.SPListItem In spListItemCollectionvar

            ' Items with an empty login are skipped and never become rows.
            If listItem(listItemUserLoginNameGUID).ToString() <> "" Then

                ' Rows.Contains searches by the Login Name primary key, so a login already added
                ' from another site collection or by hand is not added again.
                If Not _userTable.Rows.Contains(listItem(listItemUserLoginNameGUID).ToString()) Then
                    Dim UserRowsData As DataRow = _userTable.NewRow()
                    UserRowsData("Display Name") = listItem(listItemUserDisplayNameGUID).ToString()
                    UserRowsData("Login Name") = listItem(listItemUserLoginNameGUID).ToString()
                    UserRowsData("First Name") = listItem(listItemUserFirstNameGUID).ToString()
                    UserRowsData("Last Name") = listItem(listItemUserLastNameGUID).ToString()
                    UserRowsData("Department") = listItem(listItemUserDepartmentGUID).ToString()
                    UserRowsData("Office") = listItem(listItemUserOfficeGUID).ToString()
                    ' The item's content type name is what the grid shows as the account type.
                    UserRowsData("Account Type") = listItem(AccountTypeGUID).ToString()
                    _userTable.Rows.Add(UserRowsData)
                    UserRowsData = Nothing
                End If
            End If
        Next listItem
        For Each sharepointgroup As SPUser In outerweb.SiteUsers
            ' Cancel is checked before each site user, so directory expansion stops at the next
            ' user once the dialog is cancelled.
            If _cancelRequested Then Exit For
            If sharepointgroup.IsDomainGroup Then
                Dim ActiveDirectoryNamingContext As String = ""
                Dim directoryServerConnectOption As String = ""
                Dim directoryServerUserName As String = ""
                Dim ActiveDirectoryPassword As String = ""
                Dim settingsFile As String = ""
                Dim sqlServerName As String = ""
                Dim sqlAuthenticationMode As String = ""
                Dim sqlUserName As String = ""
                Dim sqlPassword As String = ""
                Dim exportPath As String = ""
                Dim exportFormat As String = ""
                Dim daysSinceDatabaseLastTruncation As Integer = 2
                Dim lastTruncationDate As Date = Nothing
                Dim isTruncationDisabled As Boolean = False
                Dim smtpServerName As String = ""
                Dim emailSenderAddress As String = ""
                Dim publishPath As String = ""
                Dim publishFormat As String = ""
                Dim publishOption As String = ""
                ' Settings are read again for each domain group. The naming context, connect
                ' option and credentials tested below come from this call.
                GetServerSettingsfromXML(settingsFile, sqlServerName, sqlAuthenticationMode, sqlUserName, sqlPassword, exportPath, exportFormat, ActiveDirectoryNamingContext, directoryServerConnectOption, directoryServerUserName, ActiveDirectoryPassword, daysSinceDatabaseLastTruncation, lastTruncationDate, isTruncationDisabled, smtpServerName, emailSenderAddress, publishPath, publishFormat, publishOption)

                ' This setting clears the user name and password passed to the directory calls.
                If directoryServerConnectOption = "Use currently logged on user" Then
                    directoryServerUserName = ""
                    ActiveDirectoryPassword = ""
                End If

                ' Without a configured naming context, domain groups are not expanded. Only their
                ' list rows from the first loop remain.
                If ActiveDirectoryNamingContext <> "" Then
                    Dim arrayofADGroupMembers As XmlDocument = New XmlDocument()
                    If Pelvera.PELMEDOR.Common.IsDirectoryServiceNamingContextValid(ActiveDirectoryNamingContext, directoryServerUserName, ActiveDirectoryPassword, "LoadUsersInformationIntoGrid") Then
                        GetADGroupMembersTraversal(ActiveDirectoryNamingContext, directoryServerUserName, ActiveDirectoryPassword, sharepointgroup.Name, "", GroupList, True, _userTable, False)
                    End If
                End If
            End If
        Next
        Exit Sub
ErrHandler:
        If Err.Number <> 91 Then
            Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("PRUserSettings", "LoadUsersInformationIntoGrid()", Err.Number & Err.Description)
        End If
        ' Failures such as a missing field on an item are logged, except error 91, and the loop
        ' continues with the next statement.
        Resume Next
    End Sub

    ''' <summary>
    ''' Adds one row. The parameter order differs from the column order, so callers pass account
    ''' type, first, display, last, department, office, then login. A login already present raises a
    ''' ConstraintException, because Login Name is the primary key.
    ''' </summary>
    Private Sub AddUserRow(ByVal DT As DataTable, ByVal AccountType As String, ByVal FirstName As String, ByVal DisplayName As String, ByVal LastName As String, ByVal department As String, ByVal office As String, ByVal LoginName As String)
        'Set the column header of the dataset.
        Dim UserRowsData As DataRow = DT.NewRow()
        UserRowsData("First Name") = FirstName
        UserRowsData("Login Name") = LoginName
        UserRowsData("Display Name") = DisplayName
        UserRowsData("Account Type") = AccountType
        UserRowsData("Last Name") = LastName
        UserRowsData("Department") = department
        UserRowsData("Office") = office
        DT.Rows.Add(UserRowsData)
        UserRowsData = Nothing
    End Sub

    ''' <summary>
    ''' Looks the login up in the directory. When any property comes back, it adds a row for it and
    ''' returns True. It adds nothing and returns False when the naming context is empty, the name
    ''' has a leading or trailing space, the context is invalid, or every property is empty.
    ''' </summary>
    Private Function IsUserInAD(ByVal User As String) As Boolean
        Dim ActiveDirectoryNamingContext As String = ""
        Dim directoryServerConnectOption As String = ""
        Dim directoryServerUserName As String = ""
        Dim ActiveDirectoryPassword As String = ""
        Dim display_name As String = ""
        Dim accountType As String = ""
        Dim department As String = ""
        Dim office As String = ""
        Dim firstName As String = ""
        Dim LastName As String = ""
        Dim loginName As String = ""
        Dim settingsFile As String = ""
        Dim confitem As XmlDocument
        Dim sqlServerName As String = ""
        Dim sqlAuthenticationMode As String = ""
        Dim sqlUserName As String = ""
        Dim sqlPassword As String = ""
        Dim exportPath As String = ""
        Dim exportFormat As String = ""

        Dim daysSinceDatabaseLastTruncation As Integer = 2
        Dim lastTruncationDate As Date = Nothing
        Dim isTruncationDisabled As Boolean = False
        Dim smtpServerName As String = ""
        Dim emailSenderAddress As String = ""
        Dim publishPath As String = ""
        Dim publishFormat As String = ""
        Dim publishOption As String = ""

        GetServerSettingsfromXML(settingsFile, sqlServerName, sqlAuthenticationMode, sqlUserName, sqlPassword, exportPath, exportFormat, ActiveDirectoryNamingContext, directoryServerConnectOption, directoryServerUserName, ActiveDirectoryPassword, daysSinceDatabaseLastTruncation, lastTruncationDate, isTruncationDisabled, smtpServerName, emailSenderAddress, publishPath, publishFormat, publishOption)
        ' With this connect option, the user name and password are blanked before any directory
        ' call.
        If directoryServerConnectOption = "Use currently logged on user" Then
            directoryServerUserName = ""
            ActiveDirectoryPassword = ""
        End If

        If ActiveDirectoryNamingContext <> "" Then
            confitem = New XmlDocument()
            loginName = User
            ' Only the part after the first backslash is searched. For example, "dom\jsmith" is
            ' looked up as "jsmith". The row still stores the full "dom\jsmith" kept in loginName.
            If User.Contains("\") Then
                User = User.Substring(User.IndexOf("\") + 1)
            End If
            If Not User.StartsWith(" ") AndAlso Not User.EndsWith(" ") AndAlso Pelvera.PELMEDOR.Common.IsDirectoryServiceNamingContextValid(ActiveDirectoryNamingContext, directoryServerUserName, ActiveDirectoryPassword, "IsUserInAD") Then
                GetADUserProperties(ActiveDirectoryNamingContext, directoryServerUserName, ActiveDirectoryPassword, User, "", display_name, "", "", "", False, True, firstName, LastName, department, office, True, accountType)
            End If
        End If
        ' A single non-empty property, such as only the department, is enough to count the user as
        ' found.
        If display_name = "" AndAlso LastName = "" AndAlso firstName = "" AndAlso department = "" AndAlso office = "" AndAlso accountType = "" Then
            Return False
        Else
            AddUserRow(_userTable, accountType, firstName, display_name, LastName, department, office, loginName)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Adds one user-list item as a row, skipping items with an empty login or one already in the
    ''' table. The field GUIDs are looked up again on every call.
    ''' </summary>
    Private Sub AddUsersInformationToDataRow(ByVal listItem As Microsoft.SharePoint.SPListItem, ByVal SPListFieldCollectionvar As SPFieldCollection)

        On Error GoTo ErrHandler

        Dim listItemUserDisplayNameGUID As Guid = SPListFieldCollectionvar.GetFieldByInternalName("Title").Id
        Dim listItemUserLoginNameGUID As Guid = SPListFieldCollectionvar.GetFieldByInternalName("Name").Id
        Dim listItemUserFirstNameGUID As Guid = SPListFieldCollectionvar.GetFieldByInternalName("FirstName").Id
        Dim listItemUserLastNameGUID As Guid = SPListFieldCollectionvar.GetFieldByInternalName("LastName").Id
        Dim listItemUserDepartmentGUID As Guid = SPListFieldCollectionvar.GetFieldByInternalName("Department").Id
        Dim listItemUserOfficeGUID As Guid = SPListFieldCollectionvar.GetFieldByInternalName("Office").Id
        Dim AccountTypeGUID As Guid = SPListFieldCollectionvar.GetFieldByInternalName("ContentType").Id

        If listItem(listItemUserLoginNameGUID).ToString() <> "" Then

            If Not _userTable.Rows.Contains(listItem(listItemUserLoginNameGUID).ToString()) Then
                Dim UserRowsData As DataRow = _userTable.NewRow()
                UserRowsData("Display Name") = listItem(listItemUserDisplayNameGUID).ToString()
                UserRowsData("Login Name") = listItem(listItemUserLoginNameGUID).ToString()
                UserRowsData("First Name") = listItem(listItemUserFirstNameGUID).ToString()
                UserRowsData("Last Name") = listItem(listItemUserLastNameGUID).ToString()
                UserRowsData("Department") = listItem(listItemUserDepartmentGUID).ToString()
                UserRowsData("Office") = listItem(listItemUserOfficeGUID).ToString()
                UserRowsData("Account Type") = listItem(AccountTypeGUID).ToString()
                _userTable.Rows.Add(UserRowsData)
                UserRowsData = Nothing
            End If
        End If
        Exit Sub
' Errors other than 91 are logged. Each error resumes at the next statement, so one missing field
' leaves that column unset.
ErrHandler: If Err.Number <> 91 Then
            Call Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("PRUserSettings", "AddUsersInformationToDataRow()", Err.Number & Err.Description)
        End If
        Resume Next
    End Sub

    ''' <summary>
    ''' Defines the table's columns in the order the grid shows after its checkbox column. Login
    ''' Name is the key that Rows.Contains and the duplicate constraint rely on.
    ''' </summary>
    Private Sub InitializeGrid()

        Dim userColumn As DataColumn

        ' Creating PrimaryKey for Datatable.
        Dim UserId(1) As DataColumn

        ' Create first column and add to the DataTable.
        userColumn = New DataColumn()
        userColumn.ColumnName = "Login Name"
        userColumn.DataType = System.Type.GetType _
              ("System.String")
        _userTable.Columns.Add(userColumn)
        UserId(0) = userColumn

        userColumn = New DataColumn()
        userColumn.ColumnName = "Display Name"
        userColumn.DataType = System.Type.GetType _
              ("System.String")
        _userTable.Columns.Add(userColumn)

        userColumn = New DataColumn()
        userColumn.ColumnName = "Account Type"
        userColumn.DataType = System.Type.GetType _
              ("System.String")
        _userTable.Columns.Add(userColumn)

        userColumn = New DataColumn()
        userColumn.ColumnName = "First Name"
        userColumn.DataType = System.Type.GetType _
              ("System.String")
        _userTable.Columns.Add(userColumn)

        userColumn = New DataColumn()
        userColumn.ColumnName = "Last Name"
        userColumn.DataType = System.Type.GetType _
              ("System.String")
        _userTable.Columns.Add(userColumn)

        userColumn = New DataColumn()
        userColumn.ColumnName = "Department"
        userColumn.DataType = System.Type.GetType _
              ("System.String")
        _userTable.Columns.Add(userColumn)

        userColumn = New DataColumn()
        userColumn.ColumnName = "Office"
        userColumn.DataType = System.Type.GetType _
            ("System.String")
        _userTable.Columns.Add(userColumn)

        'Make the Login Name column the primary key column.
        _userTable.PrimaryKey = UserId

    End Sub

    ''' <summary>
    ''' Runs on every change of this radio, whether checked or unchecked. It shows the grid and
    ''' re-enables removal when rows exist.
    ''' </summary>
    Private Sub SelectedUsersRadio_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectedUsersRadio.CheckedChanged
        GridPictureBox.Hide()
        UserGrid.Show()
        SelectedUserPanel.Enabled = True
        If Me.UserGrid.Rows.Count > 0 Then
            RemoveButton.Enabled = True
            SelectAllCheckBox.Visible = True
            SelectAllCheckBox.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Hides the grid but keeps its rows in _userTable. The OK handler ignores them while this
    ''' radio is checked.
    ''' </summary>
    Private Sub AllUsersRadio_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AllUsersRadio.CheckedChanged
        SelectAllCheckBox.Visible = False
        GridPictureBox.Show()
        UserGrid.Hide()
        SelectedUserPanel.Enabled = False
        RemoveButton.Enabled = False
    End Sub

    ''' <summary>
    ''' Adds the typed login as a row with only Login Name set. The text is first replaced by the
    ''' return value of isTaskNameConatinsSpace, and that value is what is stored and checked for
    ''' duplicates. The text box is cleared only after a successful add.
    ''' </summary>
    Private Sub AddUserButtonClick(ByVal callingObject As System.Object, ByVal eventParameter As System.EventArgs) Handles AddUserButton.Click
        Dim UserRowsData As DataRow = Nothing
        'Set the column header of the dataset.
        If (Not String.IsNullOrEmpty(UserSelectionTextBox.Text)) Then
            UserSelectionTextBox.Text = isTaskNameConatinsSpace(UserSelectionTextBox.Text)
            ' The duplicate test ignores case and reads the grid, not the table.
            If Not IsUserNameExist(UserSelectionTextBox.Text) Then
                UserRowsData = _userTable.NewRow()
                UserRowsData("Login Name") = UserSelectionTextBox.Text
                _userTable.Rows.Add(UserRowsData)
                UserRowsData = Nothing
                ' Rebinding to the same table makes the grid show the new row and regenerate its
                ' columns, so the column settings are applied again.
                UserGrid.DataSource = _userTable
                UserGrid.Columns(0).Visible = True
                UserGrid.Columns(0).ReadOnly = False
                UserGrid.Columns(1).ReadOnly = True
                UserGrid.Columns(2).ReadOnly = True
                UserGrid.Columns(3).ReadOnly = True
                UserGrid.Columns(4).ReadOnly = True
                UserGrid.Columns(5).ReadOnly = True
                UserGrid.Columns(6).ReadOnly = True
                UserGrid.Columns(7).ReadOnly = True
                UserSelectionTextBox.Text = ""
            Else
                MsgBox("User/group already exist.", MsgBoxStyle.Exclamation, Product._shortName)
            End If
        Else
            MsgBox("Please enter user/group.", MsgBoxStyle.Exclamation, Product._shortName)
        End If
        If UserGrid.Rows.Count > 0 Then
            ' Columns hidden when the grid was emptied are shown again once a row exists.
            For Each dataGridColumn As DataGridViewColumn In UserGrid.Columns
                dataGridColumn.Visible = True
            Next
            RemoveButton.Enabled = True
            SelectAllCheckBox.Visible = True
            SelectAllCheckBox.Checked = False
        End If

    End Sub

    ''' <summary>
    ''' Compares upper-cased values, so "DOM\A" and "dom\a" count as the same login. Any exception
    ''' while reading the grid returns False.
    ''' </summary>
    Private Function IsUserNameExist(ByVal LoginName As String) As Boolean
        Dim index As Integer
        Try
            Dim strLoginName As String

            For index = 0 To UserGrid.Rows.Count - 1
                'To check unique Login Name.
                strLoginName = CStr(UserGrid.Item("Login Name", index).Value)
                If UCase(strLoginName) = UCase(LoginName) Then
                    Return True
                End If
            Next
        Catch ex As Exception
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Removes every row whose checkbox is set, or warns when none are checked. When the grid ends
    ''' empty, it hides all columns, disables removal and hides the select-all box.
    ''' </summary>
    Private Sub RemoveGroupButtonClick(ByVal callingObject As System.Object, ByVal eventParameter As System.EventArgs) Handles RemoveButton.Click

        If UserGrid.Rows.Count > 0 Then
            Dim rowsToDelete As List(Of DataGridViewRow)
            Dim selectedrows As DataGridViewSelectedRowCollection = Me.UserGrid.SelectedRows
            rowsToDelete = New List(Of DataGridViewRow)
            Dim userCheckbox As DataGridViewCheckBoxCell
            Dim objDataGridViewRow As DataGridViewRow
            Dim rowToDelete As DataGridViewRow
            Dim column As DataGridViewColumn
            ' Rows are gathered first and removed in a second loop, because removing from
            ' UserGrid.Rows while enumerating it would break the enumeration.
            For Each objDataGridViewRow In UserGrid.Rows
                userCheckbox = objDataGridViewRow.Cells(0)
                If CBool(userCheckbox.Value) Then
                    rowsToDelete.Add(objDataGridViewRow)
                End If
            Next
            For Each rowToDelete In rowsToDelete
                UserGrid.Rows.Remove(rowToDelete)
            Next
            If (rowsToDelete.Count = 0) Then
                MsgBox("Please select atleast one user/group.", MsgBoxStyle.Exclamation, Product._shortName)
            End If
            If UserGrid.Rows.Count = 0 Then
                RemoveButton.Enabled = False
                For Each column In UserGrid.Columns
                    column.Visible = False
                Next
                SelectAllCheckBox.Visible = False
                SelectAllCheckBox.Checked = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets column 0 of every row to the box's new state. Because other handlers reset the box to
    ''' False, those resets also clear all row checkboxes when it was checked.
    ''' </summary>
    Private Sub SelectAllCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectAllCheckBox.CheckedChanged

        Dim objDataGridViewRow As DataGridViewRow
        Dim userCheckbox As DataGridViewCheckBoxCell

        If SelectAllCheckBox.Checked = True Then

            For Each objDataGridViewRow In UserGrid.Rows
                userCheckbox = objDataGridViewRow.Cells(0)
                objDataGridViewRow.Cells(0).Value = True
            Next
        Else
            For Each objDataGridViewRow In UserGrid.Rows
                userCheckbox = objDataGridViewRow.Cells(0)
                objDataGridViewRow.Cells(0).Value = False
            Next
        End If

    End Sub

End Class
