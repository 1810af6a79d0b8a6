' A dialog that gathers SharePoint users and Active Directory group members into a grid and
' returns the logins the user ticks. When the form is shown it calls StartProcess on the status
' updater, and the ProcessStart handler fills UsersTable. It reads either every site collection of
' a web application or only the root web of one site, depending on ScopeType.
' LoadUsersInformationIntoGrid adds each list user and each domain group, then expands group
' members from the directory. A shared cancel flag set by ProcessCancel stops these loops early,
' and the OK button builds a semicolon-separated login string for the caller.
Option Infer Off
Imports Pelvera.Office.Application.UI
Imports Pelvera.Office.Application.Logging
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports Pelvera.PELMEDOR
Imports System.Xml
Public Class UserCollectionForm

    ''' <summary>
    ''' Public fields are the dialog's inputs and outputs: the caller passes the URL, scope and
    ''' table to the constructor and reads SelectedLogins after DialogResult is OK.
    ''' </summary>
    Public SiteUrl As String = String.Empty
    Public Caption As String = String.Empty
    Public SelectedLogins As String
    Public ScopeType As Integer
    ''' <summary>
    ''' The caller supplies this table; Rows.Contains below needs it to have a primary key matching
    ''' the login values stored in "Login Name".
    ''' </summary>
    Public UsersTable As DataTable

    Dim WithEvents processStatusUpdater As New ProcessStatusUpdater(False)
    ''' <summary>
    ''' Starts False; it is set only by the ProcessCancel handler and is polled between site
    ''' collections, list items and site users.
    ''' </summary>
    Private processCancelled As New Boolean

    Public Sub New(ByVal webUrl As String, ByVal scopeLevel As Integer, ByVal dtTable As DataTable)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        SiteUrl = webUrl
        ScopeType = scopeLevel
        UsersTable = dtTable

    End Sub

    '====================================================================================================================
    'OK Button for selecting users/groups
    '====================================================================================================================
    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OkButton.Click
        ' The outer column loop exits after its first pass, so the rows are scanned exactly once.
        For Each dgvCol As DataGridViewColumn In UsersDataGridView.Columns

            For Each Row As DataGridViewRow In UsersDataGridView.Rows
                ' Column 0 is the tick-box column; the bound table columns follow it.
                Dim chkCheckBox As DataGridViewCheckBoxCell = CType(Row.Cells(0), DataGridViewCheckBoxCell)
                Try
                    ' An untouched cell has no value and CBool turns that into False; the
                    ' Try/Catch skips any row whose cells can't be read.
                    If CBool(chkCheckBox.Value) = True Then
                        If Not Row.Cells("Login Name").Value = " " Then
                            ' Each ticked login is prefixed with ";", e.g. ticking a then b gives
                            ' ";a" then ";a;b".
                            SelectedLogins = String.Format("{0};{1}", SelectedLogins, Row.Cells("Login Name").Value)
                        End If
                    End If
                Catch ex As Exception

                End Try
            Next
            Exit For
        Next
        ' SelectedLogins starts as Nothing, which VB's <> treats like an empty string, so no ticks
        ' leads to the warning and the dialog stays open.
        If SelectedLogins <> "" Then
            ' Strips the leading separator, turning ";a;b" into "a;b".
            SelectedLogins = SelectedLogins.TrimStart(New Char() {";"c})
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            MessageBox.Show("Please select atleast one user/group .", "SharePoint Farm Reporter", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If


    End Sub
    '====================================================================================================================
    'Cancel Button for selecting users/groups
    '====================================================================================================================
    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub UserCollectionForm_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Me.Cursor = Cursors.WaitCursor
        ' Hides the tick-box column while data loads, then shows it again before binding.
        UsersDataGridView.Columns(0).Visible = False
        processStatusUpdater.StartProcess(Nothing, "Root", Nothing)
        UsersDataGridView.Columns(0).Visible = True
        ' The table is bound only after the load has run, so the grid shows every row added by the
        ' ProcessStart handler.
        UsersDataGridView.DataSource = UsersTable
        ' Columns 1 to 7 hold the user details and are made read-only, so only the tick-box in
        ' column 0 can be edited.
        UsersDataGridView.Columns(1).ReadOnly = True
        UsersDataGridView.Columns(2).ReadOnly = True
        UsersDataGridView.Columns(3).ReadOnly = True
        UsersDataGridView.Columns(4).ReadOnly = True
        UsersDataGridView.Columns(5).ReadOnly = True
        UsersDataGridView.Columns(6).ReadOnly = True
        UsersDataGridView.Columns(7).ReadOnly = True
        ' Clearing the field leaves the grid's DataSource as the only reference this form keeps to
        ' the table.
        UsersTable = Nothing
        Me.Cursor = Cursors.Default
    End Sub

    '========================================================================================================================
    'ProcessCancel
    '========================================================================================================================
    Private Sub processStatusUpdater_ProcessCancel(ByVal sender As Object, ByVal e As ProcessCancelEventArgs) Handles processStatusUpdater.ProcessCancel
        processCancelled = True
        ' Clears CanCancel so a second cancel can't be requested, while e.Cancel = False lets the
        ' cancel go ahead and the loops end at their next flag check.
        processStatusUpdater.CanCancel = False
        e.Cancel = False
        Exit Sub
    End Sub

    '========================================================================================================================
    'Processstart
    '========================================================================================================================
    Private Sub processStatusUpdater_ProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs) Handles processStatusUpdater.ProcessStart
        ' Any runtime error jumps to the handler below, which may log it and then resumes at the
        ' statement after the failing one, so a single bad site or item does not stop the load.
        On Error GoTo Err_GetGroupAndUserCollection
        ' One list is created per run and passed ByRef to every LoadUsersInformationIntoGrid call,
        ' so the directory traversal shares it across all site collections.
        Dim arrUpdatedADUsersGroups As New List(Of String)
        processStatusUpdater.OnProcessStatusUpdate("Retrieving group collection...", 0)
        ' Scope 1 means a web application URL: every site collection in it is read. Any other
        ' value treats SiteUrl as a single site collection.
        If ScopeType = 1 Then
            Dim oWebApp As Microsoft.SharePoint.Administration.SPWebApplication = _
                        Microsoft.SharePoint.Administration.SPWebApplication.Lookup(New Uri(SiteUrl))
            If Not oWebApp Is Nothing Then
                Dim siteCollection As Microsoft.SharePoint.Administration.SPSiteCollection = oWebApp.Sites
                For Each site As Microsoft.SharePoint.SPSite In siteCollection
                    Dim web As Microsoft.SharePoint.SPWeb = site.OpenWeb
                    Dim userInfoList As Microsoft.SharePoint.SPList = Nothing
                    ' The user information list is reached through the site's users catalog page
                    ' URL.
                    userInfoList = web.GetListFromUrl(web.Url + "/_catalogs/users/simple.aspx")
                    processStatusUpdater.OnProcessStatusUpdate("Retrieving AD group collection for the site collection '" + web.Title + "'", 50)
                    LoadUsersInformationIntoGrid(userInfoList, web, arrUpdatedADUsersGroups)
                    ' Each web and site is disposed inside the loop before the cancel check, so
                    ' nothing stays open if the loop exits early.
                    web.Dispose()
                    site.Dispose()
                    If processCancelled Then Exit For
                Next
            End If
        Else
            Dim site As New Microsoft.SharePoint.SPSite(SiteUrl)
            Dim userInfoList As Microsoft.SharePoint.SPList = Nothing
            ' Only the root web's user list is read; non-root webs are disposed as the loop passes
            ' them, and the loop stops after the root web.
            For Each web As Microsoft.SharePoint.SPWeb In site.AllWebs
                If web.IsRootWeb = True Then
                    userInfoList = web.GetListFromUrl(web.Url + "/_catalogs/users/simple.aspx")
                    processStatusUpdater.OnProcessStatusUpdate("Retrieving AD group collection...", 75)
                    LoadUsersInformationIntoGrid(userInfoList, web, arrUpdatedADUsersGroups)
                    processStatusUpdater.OnProcessStatusUpdate("Retrieving AD group collection...", 100)
                    web.Dispose()
                    Exit For
                End If
                web.Dispose()
            Next
            site.Dispose()
        End If

        Me.Cursor = Cursors.Default
        Exit Sub
Err_GetGroupAndUserCollection:
        ' Error 91 (an unset object reference) and errors with no description are not logged;
        ' every error still continues through Resume Next.
        If Not Err.Number = 91 Then
            If Not Err.Description = "" Then
                If Not Err.Description.Contains("Resume without error.") Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("processStatusUpdater_ProcessStart", "processStatusUpdater_ProcessStart()", Err.Number & Err.Description)
                End If
            End If
        End If
        ' Execution goes on at the statement after the one that failed.
        Resume Next
    End Sub
    Private Sub LoadUsersInformationIntoGrid(ByVal ListObject As Microsoft.SharePoint.SPList, ByVal parentWeb As Microsoft.SharePoint.SPWeb, ByRef ArrUpdatedADUsersGroups As List(Of String))
        On Error GoTo Err_LoadUsersInformationIntoGrid
        'Get user properties 
        Dim oUserItemCollection As Microsoft.SharePoint.SPListItemCollection = ListObject.Items
        Dim listFields As Microsoft.SharePoint.SPFieldCollection = ListObject.Fields
        ' Field IDs are looked up once by internal name, so each item lookup below uses a Guid
        ' instead of a name.
        Dim TitleFieldID As Guid = listFields.GetFieldByInternalName("Title").Id
        Dim NameFieldID As Guid = listFields.GetFieldByInternalName("Name").Id
        Dim FirstNameFieldID As Guid = listFields.GetFieldByInternalName("FirstName").Id
        Dim LastNameFieldID As Guid = listFields.GetFieldByInternalName("LastName").Id
        Dim DepartmentFieldID As Guid = listFields.GetFieldByInternalName("Department").Id
        Dim OfficeFieldID As Guid = listFields.GetFieldByInternalName("Office").Id
        Dim ContentTypeFieldID As Guid = listFields.GetFieldByInternalName("ContentType").Id
        For Each item As Microsoft.SharePoint.SPListItem In oUserItemCollection
            If processCancelled Then Exit For
            ' Logins already in the table are skipped, so a user present in several site
            ' collections appears only once.
            If Not UsersTable.Rows.Contains(item(NameFieldID).ToString) Then
                Dim dRAccountsTemp As DataRow = UsersTable.NewRow
                dRAccountsTemp("Display Name") = item(TitleFieldID).ToString
                dRAccountsTemp("Login Name") = item(NameFieldID).ToString
                dRAccountsTemp("First Name") = item(FirstNameFieldID).ToString
                dRAccountsTemp("Last Name") = item(LastNameFieldID).ToString
                dRAccountsTemp("Department") = item(DepartmentFieldID).ToString
                dRAccountsTemp("Office") = item(OfficeFieldID).ToString
                ' The list item's content type becomes the account type shown in the grid.
                dRAccountsTemp("Account Type") = item(ContentTypeFieldID).ToString
                UsersTable.Rows.Add(dRAccountsTemp)
                dRAccountsTemp = Nothing
            End If
        Next
        ' The second pass handles only site users that are domain groups; ordinary users were
        ' already added from the list items.
        For Each oGroup As Microsoft.SharePoint.SPUser In parentWeb.SiteUsers
            If processCancelled Then Exit For
            If oGroup.IsDomainGroup Then
                Dim LdapServer As String = ""
                Dim directoryServerConnectOption As String = ""
                Dim AdUsername As String = ""
                Dim AdPassword As String = ""
                Dim settingsFilePath As String = ""
                Dim sqlServerName As String = ""
                Dim sqlAuthenticationMode As String = ""
                Dim sqlUserName As String = ""
                Dim sqlPassword As String = ""
                Dim exportPath As String = ""
                Dim exportFormat As String = ""

                ' These values only act as defaults; the settings call below overwrites them by
                ' reference, and this method uses only the directory fields.
                Dim daysSinceDatabaseLastTruncation As Integer = 2
                Dim lastTruncationDate As Date = Date.MinValue
                Dim isTruncationDisabled As Boolean = False
                Dim smtpServerName As String = ""
                Dim emailSenderAddress As String = ""
                Dim publishPath As String = ""
                Dim publishFormat As String = ""
                Dim publishOption As String = ""
                Pelvera.PELMEDOR.Common.GetServerSettingsfromXML(settingsFilePath, sqlServerName, sqlAuthenticationMode, sqlUserName, sqlPassword, exportPath, exportFormat, LdapServer, directoryServerConnectOption, AdUsername, AdPassword, daysSinceDatabaseLastTruncation, lastTruncationDate, isTruncationDisabled, smtpServerName, emailSenderAddress, publishPath, publishFormat, publishOption)
                ' With this option, empty credentials are passed on, so the directory calls run
                ' under the current logon.
                If directoryServerConnectOption = "Use currently logged on user" Then
                    AdUsername = ""
                    AdPassword = ""
                End If
                ' Without a configured LDAP server, domain groups are neither added nor expanded.
                If Not LdapServer = "" Then
                    'Check the specifed LDAP server path is valid
                    Dim oXMLDoc As New XmlDocument()
                    Dim SearchBase As String = ""
                    Dim strAdFilter As String = ""
                    'checking if the domainGroup Name is already exists or not.
                    If Not UsersTable.Rows.Contains(oGroup.LoginName) Then
                        Dim dRAccountsTemp As DataRow = UsersTable.NewRow
                        dRAccountsTemp("Display Name") = oGroup.Name
                        dRAccountsTemp("Login Name") = oGroup.LoginName
                        dRAccountsTemp("Account Type") = "DomainGroup"
                        UsersTable.Rows.Add(dRAccountsTemp)
                        dRAccountsTemp = Nothing
                    End If
                    ' Members are traversed only when the directory naming context checks out; the
                    ' group row has already been added either way.
                    If Pelvera.PELMEDOR.Common.IsDirectoryServiceNamingContextValid(LdapServer, AdUsername, AdPassword, "LoadUsersInformationIntoGrid") Then
                        Pelvera.PELMEDOR.Common.GetADGroupMembersTraversal(LdapServer, AdUsername, AdPassword, oGroup.Name, "", ArrUpdatedADUsersGroups, True, UsersTable, False)
                    End If
                End If
            End If
        Next
        Exit Sub
Err_LoadUsersInformationIntoGrid:
        If Not Err.Number = 91 Then
            If Not Err.Description = "" Then
                ' Errors whose description contains "Resume" are also not logged.
                If Not Err.Description.Contains("Resume") Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("UserCollection", "LoadUsersInformationIntoGrid()", Err.Number & Err.Description)
                End If
            End If
        End If
        Resume Next


    End Sub


End Class
