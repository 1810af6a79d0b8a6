''' <summary>
''' Collects the SMTP server, sender, recipients, subject, body and attachment format, resolves
''' recipient names against Active Directory, and emails the current report as an exported file.
''' Resolved names are kept in the shared Common.EmailRecipients dictionary (display name to
''' address) and shown underlined in the To box, while names that failed lookup go into
''' unresolvedNames and are shown in red. Send, Check Names and AddRecipientItem all read and update
''' these two collections. Send checks the inputs in a fixed order, turns each To entry into an
''' address, drops badly formatted ones, then calls PublishReport. PublishReport reads the SQL
''' settings file, exports the report and mails it, using values that Send stored in fields.
''' </summary>
Public Class EmailSettingsForm
    ''' <summary>
    ''' Both directory lookup methods use this updater to post the "Checking Names..." status and to
    ''' switch marquee style on for the lookup and off when it ends, including when it fails.
    ''' </summary>
    Private WithEvents processStatusUpdater As New Pelvera.Office.Application.UI.ProcessStatusUpdater(False)

    ''' <summary>
    ''' This field and the four after it are filled from the text boxes and the combo box at the
    ''' start of cmdSend_Click. PublishReport takes no parameters and reads them from here, so Send
    ''' must run first.
    ''' </summary>
    Dim smtpServer As String = ""
    Dim fromAddress As String = ""
    ''' <summary>
    ''' Built by cmdSend_Click as a semicolon-joined list, filtered there to entries with a valid
    ''' address format, passed to SendEmail by PublishReport, and reset to an empty string in
    ''' PublishReport's Finally block.
    ''' </summary>
    Dim toAddresses As String = ""
    Dim subject As String = ""
    Dim body As String = ""
    ''' <summary>
    ''' PublishReport overwrites this with GetAttachmentFormat, so the value Send reads from the
    ''' combo box is replaced before it is used.
    ''' </summary>
    Dim attachmentFormat As String = ""
    ''' <summary>
    ''' Set by PublishReport to the export folder plus the report name plus the format as the
    ''' extension. The same path is handed to the exporter and to SendEmail, and the file is deleted
    ''' after sending.
    ''' </summary>
    Dim exportFilePath As String = ""
    Dim exportFolder As String = ""
    Dim recipientList As ArrayList
    Dim toAddressChanged As Boolean = True
    ''' <summary>
    ''' Entries whose directory lookup has failed during this showing of the form. Send and Check
    ''' Names do not look such an entry up again: Send sends its text as typed and flags the send as
    ''' unresolved, and Check Names shows it in red. Entries that later appear in EmailRecipients
    ''' are matched there first, so this list only decides what happens to names still unknown.
    ''' </summary>
    Dim unresolvedNames As New ArrayList
    ''' <summary>
    ''' Closes without setting DialogResult to OK, so a caller using ShowDialog can tell that no
    ''' report was sent.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Empties and then releases the list of failed names, so that list lasts only as long as this
    ''' showing of the form.
    ''' </summary>
    Private Sub EmailSettings_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        unresolvedNames.Clear()
        If unresolvedNames IsNot Nothing Then
            unresolvedNames = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Pre-fills the SMTP server and sender address from the saved server settings, clears the
    ''' shared recipient dictionary and selects the first attachment format.
    ''' </summary>
    Private Sub EmailSettings_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim savedSmtpServer As String
        Dim savedFromAddress As String
        Try
            savedSmtpServer = ""
            savedFromAddress = ""
            Dim settingsFile As String = ""
            Dim sqlServerName As String = ""
            Dim sqlAuthenticationMode As String = ""
            Dim sqlUserName As String = ""
            Dim sqlPassword As String = ""
            Dim directoryServerName As String = ""
            Dim directoryServerConnectOption As String = ""
            Dim directoryServerUserName As String = ""
            Dim directoryServerPassword As String = ""
            Dim daysSinceLastTruncation As Integer = 2
            Dim lastTruncationDate As DateTime = Nothing
            Dim isTruncationDisabled As Boolean = False
            Dim exportPath As String = ""
            Dim exportFormat As String = ""
            Dim publishPath As String = ""
            Dim publishFormat As String = ""
            Dim publishOption As String = ""

            ' The call is expected to fill these locals by reference. Only the saved SMTP server
            ' and sender address are used here, and every other value it returns is discarded.
            Pelvera.PELMEDOR.Common.GetServerSettingsfromXML(settingsFile, sqlServerName, sqlAuthenticationMode, sqlUserName, sqlPassword, exportPath, exportFormat, directoryServerName, directoryServerConnectOption, directoryServerUserName, directoryServerPassword, daysSinceLastTruncation, lastTruncationDate, isTruncationDisabled, savedSmtpServer, savedFromAddress, publishPath, publishFormat, publishOption)
            ' A saved value replaces the text box only when it is not empty, so the box keeps its
            ' design-time text otherwise.
            If Not String.IsNullOrEmpty(savedSmtpServer) Then
                Me.SmtpServerTextBox.Text = savedSmtpServer
            End If
            If Not String.IsNullOrEmpty(savedFromAddress) Then
                Me.FromAddressTextBox.Text = savedFromAddress
            End If
            ' Every resolved or unresolved decision on this form consults EmailRecipients.
            ' Clearing it here stops names resolved during an earlier showing from counting as
            ' resolved now.
            Pelvera.PELMEDOR.Common.EmailRecipients.Clear()
            ' Selecting index 0 throws when the combo box has no items. The Catch below then logs
            ' the error, and any values already filled in stay on the form.
            Me.FormatComboBox.SelectedIndex = 0
        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("CustomizeEmailSettings", "EmailSettings_Load()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the To box entries with exact duplicates removed, joined by semicolons in sorted
    ''' order. Example: "b;a;b" splits into [b, a, b], sorts to [a, b, b] and comes back as "a;b". A
    ''' trailing separator leaves an empty piece that sorts first, so "a;b;" gives ";a;b". Callers
    ''' skip that empty piece through their IsNullOrEmpty checks.
    ''' </summary>
    Private Function getUniqueAddresses() As String
        Dim uniqueAddresses As String = ""
        Dim splitItems() As String
        Try
            Dim addresstext As String = ToRichTextBox.Text.Trim()
            splitItems = addresstext.Split(";"c)
            ' Duplicates are detected only by comparing each item with the one before it, so
            ' sorting is what brings equal entries next to each other. Entries that differ only in
            ' surrounding spaces are not equal and both survive.
            Array.Sort(splitItems)
            For j As Integer = 0 To splitItems.Length - 1
                If j = 0 Then
                    uniqueAddresses = splitItems(0) & ";"
                ElseIf splitItems(j - 1) <> splitItems(j) Then
                    uniqueAddresses = uniqueAddresses & splitItems(j) & ";"
                End If
            Next
            ' Only the separator added after the last kept item is removed.
            If uniqueAddresses.EndsWith(";") Then
                uniqueAddresses = uniqueAddresses.Remove(uniqueAddresses.Length - 1)
            End If
        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("EmailSettings", "getUniqueAddresses()", ex.Message)
        End Try
        Return uniqueAddresses
    End Function

    ''' <summary>
    ''' Returns True when some To entry still needs a name check. That is the case when the shared
    ''' dictionary is empty, or when any entry is not one of its keys. Only keys (display names) are
    ''' tested here, so an entry typed as a plain address that matches a stored value still counts
    ''' as unchecked.
    ''' </summary>
    Private Function GetCheckedNameStatus() As Boolean
        Dim isCheckName As Boolean = False
        Dim address() As String
        Dim l As Integer
        Try
            If Not String.IsNullOrEmpty(ToRichTextBox.Text.Trim()) Then
                Try
                    If ToRichTextBox.Text.Trim().Contains(";") Then
                        Dim RecipientAddresses As String = getUniqueAddresses().Trim()
                        address = RecipientAddresses.Split(";"c)
                        ' An empty dictionary means nothing has been resolved during this showing,
                        ' so any text at all needs checking.
                        If Not Pelvera.PELMEDOR.Common.EmailRecipients Is Nothing And Pelvera.PELMEDOR.Common.EmailRecipients.Keys.Count > 0 Then
                            ' A single missing entry is enough to return True. The loop keeps
                            ' going, but later entries cannot change the result back.
                            For l = 0 To address.Length - 1
                                If Not Pelvera.PELMEDOR.Common.EmailRecipients.ContainsKey(address(l)) Then
                                    isCheckName = True
                                End If
                            Next
                        Else
                            isCheckName = True
                        End If
                    Else
                        If Not Pelvera.PELMEDOR.Common.EmailRecipients Is Nothing And Pelvera.PELMEDOR.Common.EmailRecipients.Keys.Count > 0 Then
                            If Not Pelvera.PELMEDOR.Common.EmailRecipients.ContainsKey(ToRichTextBox.Text.Trim()) Then
                                isCheckName = True
                            End If
                        Else
                            isCheckName = True
                        End If
                    End If
                Catch ex As Exception
                    Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("EmailSettings", "GetCheckedNameStatus()", ex.Message)
                End Try
            End If
        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("EmailSettings", "GetCheckedNameStatus()", ex.Message)
        End Try
        Return isCheckName
    End Function

    ''' <summary>
    ''' Checks the inputs in this order: SMTP server not empty, sender not empty, sender format
    ''' valid, To not empty. Each failure shows its own message and leaves the form open. It then
    ''' turns each To entry into an address, asks before sending to unresolved entries, requires the
    ''' settings file, drops badly formatted addresses, publishes, and closes the form with OK.
    ''' </summary>
    Private Sub cmdSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SendButton.Click
        Dim hasUnresolvedNames As Boolean = False
        Dim checkedNames As String = ""
        Dim names() As String
        Dim k As Integer
        Dim currname As String

        Dim isAddress As Boolean
        Dim resolvedName As String
        Dim value As MsgBoxResult
        Dim toText As String
        Try
            ' These values are stored in fields because PublishReport reads them from there rather
            ' than taking parameters.
            smtpServer = Me.SmtpServerTextBox.Text.Trim()
            fromAddress = Me.FromAddressTextBox.Text.Trim()
            subject = Me.SubjectTextBox.Text.Trim()
            body = Me.BodyTextBox.Text.Trim()
            attachmentFormat = Me.FormatComboBox.Text
            ' The list is built up by appending in the loop below, so it has to start empty on
            ' every click.
            toAddresses = ""
            If Not String.IsNullOrEmpty(smtpServer) Then
                If Not String.IsNullOrEmpty(fromAddress) Then
                    If Pelvera.PELMEDOR.Common.IsValidEmailAddressFormat(fromAddress, False) Then
                        If Not String.IsNullOrEmpty(Me.ToRichTextBox.Text.Trim()) Then
                            ' Several entries are de-duplicated and sorted through
                            ' getUniqueAddresses, while a single entry is used exactly as typed.
                            If Me.ToRichTextBox.Text.Trim().Contains(";") Then
                                Dim CheckedNameAddress As String = getUniqueAddresses().Trim()
                                names = CheckedNameAddress.Split(";"c)
                            Else
                                ' A VB array bound of 1 gives two slots. The second slot stays
                                ' Nothing and is skipped by the IsNullOrEmpty test in the loop.
                                names = New String(1) {}
                                names(0) = Me.ToRichTextBox.Text.Trim()
                            End If
                            ' Each entry ends up in one of three ways: known, so its address is
                            ' used; previously failed, so it is sent as typed and marked
                            ' unresolved; or new, so isAddress is set and a directory lookup runs
                            ' further down.
                            For k = 0 To names.Length - 1
                                currname = ""
                                isAddress = False
                                If Not String.IsNullOrEmpty(names(k)) Then
                                    ' With an empty dictionary no entry can be known, so only the
                                    ' unresolvedNames test decides between a lookup and sending
                                    ' the text as typed.
                                    If Pelvera.PELMEDOR.Common.EmailRecipients.Keys.Count > 0 Then
                                        ' An entry matches either as a key (a display name) or as
                                        ' a value (an address). A key is swapped for its stored
                                        ' address, while a value is already an address and is used
                                        ' unchanged.
                                        If Pelvera.PELMEDOR.Common.EmailRecipients.ContainsKey(names(k)) Or Pelvera.PELMEDOR.Common.EmailRecipients.ContainsValue(names(k)) Then
                                            currname = If(Pelvera.PELMEDOR.Common.EmailRecipients.ContainsKey(names(k)), Pelvera.PELMEDOR.Common.EmailRecipients(names(k)), names(k))
                                            toAddresses = toAddresses & currname & ";"
                                            ' checkedNames keeps the display names, not the
                                            ' addresses, so the To box can be rebuilt with
                                            ' resolved and unresolved colouring.
                                            checkedNames = checkedNames & names(k) & ";"
                                        ElseIf Not unresolvedNames.Contains(names(k)) Then
                                            isAddress = True
                                        Else
                                            hasUnresolvedNames = True
                                            toAddresses = toAddresses & names(k) & ";"
                                            checkedNames = checkedNames & names(k) & ";"
                                        End If
                                    ElseIf Not unresolvedNames.Contains(names(k)) Then
                                        isAddress = True
                                    Else
                                        hasUnresolvedNames = True
                                        toAddresses = toAddresses & names(k) & ";"
                                        checkedNames = checkedNames & names(k) & ";"
                                    End If
                                    ' The entry is added to unresolvedNames before the lookup
                                    ' runs. If the lookup succeeds, the name also reaches
                                    ' EmailRecipients through AddRecipientItem, and because the
                                    ' dictionary test comes first, a later Send still treats it as
                                    ' known.
                                    If isAddress Then
                                        If Not unresolvedNames.Contains(names(k)) Then
                                            unresolvedNames.Add(names(k))
                                        End If
                                        resolvedName = ""
                                        ' ResolveActiveDirectoryUsers inserts the names it
                                        ' resolves into the To box through AddRecipientItem.
                                        ' Removing the typed text first keeps the entry from
                                        ' appearing twice.
                                        Me.ToRichTextBox.Text = Me.ToRichTextBox.Text.Replace(names(k), "")
                                        ' For one entry the lookup returns a single name, which is
                                        ' either the directory name, the name chosen in the
                                        ' dialog, or the typed text. It returns an empty string
                                        ' when the user declines a change or the lookup throws,
                                        ' and in that case nothing is added for this entry.
                                        resolvedName = ResolveActiveDirectoryUsers(names(k).Trim)
                                        If Not String.IsNullOrEmpty(resolvedName) Then
                                            ' A name the lookup added to the dictionary is sent by
                                            ' its stored address. Any other returned text is sent
                                            ' as it stands and marks the send as unresolved.
                                            If Pelvera.PELMEDOR.Common.EmailRecipients.ContainsKey(resolvedName.Trim()) Or Pelvera.PELMEDOR.Common.EmailRecipients.ContainsValue(resolvedName.Trim()) Then
                                                currname = Pelvera.PELMEDOR.Common.EmailRecipients(resolvedName.Trim())
                                                toAddresses = toAddresses & currname & ";"
                                                checkedNames = checkedNames & resolvedName.Trim & ";"
                                            Else
                                                toAddresses = toAddresses & resolvedName & ";"
                                                checkedNames = checkedNames & resolvedName.Trim & ";"
                                                hasUnresolvedNames = True
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                            ' The To box is rebuilt from checkedNames so the user sees underlined
                            ' resolved names and red unresolved ones before answering. Answering
                            ' No logs the cancelled names and leaves the form open for editing.
                            If hasUnresolvedNames Then
                                Me.ToRichTextBox.Text = ""
                                AddRecipientItems(checkedNames)
                                ' MessageBox.Show returns a DialogResult, which is compared with
                                ' MsgBoxResult.No by its underlying value. Both enumerations give
                                ' No the same value.
                                value = MessageBox.Show("Some email accounts could not be resolved." & ControlChars.NewLine & "Do you want to proceed anyway?", Pelvera.PELMEDOR.Common.Product._shortName, MessageBoxButtons.YesNo, MessageBoxIcon.Information)
                                If value = MsgBoxResult.No Then
                                    Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("EmailSettings", "cmdSend_Click()", "Cancel Email=" & checkedNames)
                                    Exit Sub
                                Else
                                    Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("EmailSettings", "cmdSend_Click()", "Send in anyway=" & toAddresses)
                                End If
                            End If
                            ' When no entry produced any text to send, the Else branch below puts
                            ' the To text back in red and explains why.
                            If Not String.IsNullOrEmpty(toAddresses) Then
                                ' PublishReport reads the SQL server name and credentials from
                                ' this file, so Send stops here when it is missing. PublishReport
                                ' builds the same path.
                                If Not IO.File.Exists(Pelvera.PELMEDOR.Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml") Then
                                    MessageBox.Show("SQL Server Settings File '" & Pelvera.PELMEDOR.Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml' does not exist." & ControlChars.NewLine & "Go To Tools menu and click SharePoint Farm Reporter Settings (SQL Server Settings) to enter settings.", Pelvera.PELMEDOR.Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    Exit Sub
                                End If
                                ' Each collected entry is checked again for address format. Valid
                                ' ones rebuild toAddresses, the rest are listed in
                                ' invalidAddresses for the warning below.
                                Dim TempToAddress As String = toAddresses
                                Dim invalidAddresses As String = ""
                                toAddresses = ""
                                For Each address As String In TempToAddress.Split(";"c)
                                    If Pelvera.PELMEDOR.Common.IsValidEmailAddressFormat(address, False) Then
                                        toAddresses = toAddresses & address & ";"
                                    Else
                                        invalidAddresses = invalidAddresses & address & ";"
                                    End If
                                Next
                                ' Publishing goes ahead when at least one address is valid, after
                                ' a warning listing the dropped ones. When no address is valid,
                                ' the form stays open.
                                If Not String.IsNullOrEmpty(toAddresses) Then
                                    ' Only the final separator is trimmed, so the list reads
                                    ' cleanly in the message.
                                    If invalidAddresses.EndsWith(";") Then
                                        invalidAddresses = invalidAddresses.Remove(invalidAddresses.Length - 1)
                                    End If
                                    If Not String.IsNullOrEmpty(invalidAddresses) Then
                                        MessageBox.Show("E-mail will not be sent to following recipients as they do not have valid e-mail address format." & vbCrLf & vbTab & invalidAddresses, Pelvera.PELMEDOR.Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    End If
                                    invalidAddresses = ""
                                    ' PublishReport uses toAddresses and the other fields set at
                                    ' the top of this handler, and it clears toAddresses when it
                                    ' finishes.
                                    PublishReport()
                                Else
                                    MessageBox.Show("None of Recipients Address has valid e-mail address format.", Pelvera.PELMEDOR.Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    Exit Sub
                                End If
                                TempToAddress = ""
                                ' The form returns OK once PublishReport has returned, whatever
                                ' the mail outcome was. The outcome itself is held in
                                ' Common.IsMailsent.
                                Me.DialogResult = DialogResult.OK
                                Me.Close()
                            Else
                                ' The lookups above may have removed text from the box, so the
                                ' remaining text decides which message appears. Empty text gets
                                ' "should not be empty", anything else gets "has not been
                                ' resolved", and that text is shown again in red.
                                toText = Me.ToRichTextBox.Text
                                Me.ToRichTextBox.Text = ""
                                AddRecipientItem(toText, False)
                                If String.IsNullOrEmpty(toText) Then
                                    MessageBox.Show("Recipients Address should not be empty.", Pelvera.PELMEDOR.Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                Else
                                    MessageBox.Show("Recipients Address has not been resolved.", Pelvera.PELMEDOR.Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                End If
                            End If
                        Else
                            MessageBox.Show("Recipients Address should not be empty.", Pelvera.PELMEDOR.Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                    Else
                        MessageBox.Show("Sender Address does not have valid e-mail address format.", Pelvera.PELMEDOR.Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                Else
                    MessageBox.Show("Sender Address should not be empty.", Pelvera.PELMEDOR.Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                Exit Sub
            Else
                MessageBox.Show("SMTP Server name should not be empty.", Pelvera.PELMEDOR.Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            ' Any exception is logged and the dialog stays open, so the user can correct the input
            ' and try again.
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("EmailSettings", "cmdSend_Click()", ex.Message)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the To box from a semicolon-separated list, inserting each entry at the current
    ''' selection. Entries known to the shared dictionary, as a key or as a value, are shown
    ''' underlined, and all other entries are shown in red. Callers clear the box first so the
    ''' entries are appended in order.
    ''' </summary>
    Private Function AddRecipientItems(toAdds As String) As Boolean
        Dim address() As String
        Dim l As Integer
        If toAdds.Trim.Contains(";") Then
            Dim RecipientAddresses As String = toAdds.Trim()
            address = RecipientAddresses.Split(";"c)
        Else
            ' ReDim with bound 1 creates two slots. The unused second slot is Nothing and is
            ' skipped by the IsNullOrEmpty test.
            ReDim address(1)
            address(0) = toAdds
        End If
        For l = 0 To address.Length - 1
            If Not String.IsNullOrEmpty(address(l)) Then
                If Pelvera.PELMEDOR.Common.EmailRecipients.Keys.Count > 0 Then
                    If Pelvera.PELMEDOR.Common.EmailRecipients.ContainsKey(address(l)) Or Pelvera.PELMEDOR.Common.EmailRecipients.ContainsValue(address(l)) Then
                        AddRecipientItem(address(l), True)
                    Else
                        AddRecipientItem(address(l), False)
                    End If
                Else
                    AddRecipientItem(address(l), False)
                End If
            End If
        Next
    End Function
    ''' <summary>
    ''' Returns the trimmed combo box text. Each listed case maps a format to itself, so any other
    ''' text also passes through unchanged, for example "XLSX" stays "XLSX". Empty text is logged
    ''' and still returned, which makes the export path end in a bare dot.
    ''' </summary>
    Private Function GetAttachmentFormat() As String
        Dim attachmentFormat As String = FormatComboBox.Text.Trim()
        Select Case attachmentFormat
            Case "CSV"
                attachmentFormat = "CSV"
            Case "XLSX"
                attachmentFormat = "XLSX"
            Case "HTML"
                attachmentFormat = "HTML"
        End Select
        If attachmentFormat = "" Then
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("", "GetAttachmentFormat()", " Attachment format is empty." & vbTab & Pelvera.PELMEDOR.Common.GReportName)
        End If
        Return attachmentFormat
    End Function

    ''' <summary>
    ''' Opens the report database and continues only when the connection is open. It then builds the
    ''' export path, reads the SQL server settings and stored credentials, and has the exporter
    ''' write the report file. After that it mails the file, optionally zipped, and deletes it. The
    ''' Finally block always clears toAddresses and closes the connection.
    ''' </summary>
    Private Sub PublishReport()
        Dim objDSTableDSET As DataTable
        ' The connection object exists before the Try, so the Finally block has something to close
        ' on every path.
        Dim connection As New SqlClient.SqlConnection
        objDSTableDSET = Nothing
        ' The wait cursor is set back to default on the path where the mail has been sent.
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim authenticationMode As String
            Dim settingsFilePath As String
            Dim exportData As Object
            Dim exporter As Pelvera.ReportServices.ScheduleExporter
            Dim reportDetails As Dictionary(Of String, String)
            Dim sqlUserName As String
            Try
                ' The open connection decides whether anything runs, but it is not passed on. The
                ' exporter receives the server name and credentials separately.
                connection = Pelvera.PELMEDOR.Data.OpenConnection(Pelvera.PELMEDOR.Common.Application._reportDatabasePath, False, "", "ExportButton_Click")
                If connection IsNot Nothing Then
                    If connection.State = ConnectionState.Open Then
                        If Pelvera.PELMEDOR.CommonFunctions.DoesReportHaveNDaysOption(Pelvera.PELMEDOR.Common.GReportName) Then
                            Pelvera.PELMEDOR.CommonFunctions.IsChangeLogBasedReport(Pelvera.PELMEDOR.Common.GReportName)
                        End If
                        exportFolder = Pelvera.PELMEDOR.Common.CommonAppDataPath & "\Export"
                        attachmentFormat = GetAttachmentFormat()
                        ' The path takes the form CommonAppDataPath\Export\<report name>.<format>,
                        ' for example a CSV export of report R is written to Export\R.CSV.
                        Me.exportFilePath = exportFolder & "\" & Pelvera.PELMEDOR.Common.GReportName & "." & attachmentFormat
                        Try
                            exporter = Nothing
                            exportData = Nothing
                            Dim settingsData As New DataSet
                            Dim profileName As String = ""
                            authenticationMode = ""
                            settingsFilePath = ""
                            sqlUserName = ""
                            Dim sqlServerName As String = ""
                            Dim sqlPassword As String = ""
                            Dim authMode As Pelvera.ReportServices.mGlob.AuthenticationMode = Nothing
                            ' The table is declared with these three columns before ReadXml, so
                            ' the column lookups below find them even when the file leaves some
                            ' out. If the file is missing, the table stays empty, the row check
                            ' skips the settings, and the server name and credentials stay empty.
                            Dim serverParameters As New DataTable("ServerParameters")
                            serverParameters.Columns.Add("Server Name")
                            serverParameters.Columns.Add("Authentication Mode")
                            serverParameters.Columns.Add("Username")
                            settingsData.Tables.Add(serverParameters)
                            settingsFilePath = Pelvera.PELMEDOR.Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml"
                            If System.IO.File.Exists(settingsFilePath) Then
                                settingsData.ReadXml(settingsFilePath)
                                ' The table is fetched again by name after ReadXml, so the loaded
                                ' rows are the ones read.
                                serverParameters = settingsData.Tables("ServerParameters")
                            Else
                                Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "OpenConnection()", "XML file " & settingsFilePath & " is not available and Database connection cannot be established.")
                            End If
                            If serverParameters IsNot Nothing AndAlso serverParameters.Rows.Count > 0 Then
                                sqlServerName = serverParameters.Rows(0)("Server Name")
                                authenticationMode = serverParameters.Rows(0)("Authentication Mode")
                                profileName = serverParameters.Rows(0)("Username")
                                ' Only the exact text "SQL Authentication" sets the mode and loads
                                ' credentials. Any other value leaves authMode at its default
                                ' value and the user name and password empty.
                                If authenticationMode = "SQL Authentication" Then
                                    authMode = Pelvera.ReportServices.mGlob.AuthenticationMode.SQLServerAuthentication
                                    ' The Username column holds a profile name. The real user name
                                    ' and password come from the stored profile, not from the XML
                                    ' file.
                                    If Pelvera.PELMEDOR.ProfileManagerClass.IsProfileExists(profileName) Then
                                        Dim credential As System.Net.NetworkCredential = Nothing
                                        credential = Pelvera.PELMEDOR.ProfileManagerClass.GetNetworkCredential(profileName)
                                        sqlUserName = credential.UserName
                                        sqlPassword = credential.Password
                                    Else
                                        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "OpenConnection()", "Stored profile for the username '" & profileName & "' not available.")
                                    End If
                                End If
                            End If
                            reportDetails = Nothing
                            ' These four entries pass the current report's category, name, scope
                            ' and URL to the exporter.
                            reportDetails = New Dictionary(Of String, String)
                            With reportDetails
                                .Add("Report Category", Pelvera.PELMEDOR.Common.GReportCategory)
                                .Add("Report Name", Pelvera.PELMEDOR.Common.GReportName)
                                .Add("Scope", Pelvera.PELMEDOR.Common.GReportScope)
                                .Add("URL", Pelvera.PELMEDOR.Common.GReportURL)
                            End With
                            ' Construction has its own Catch. If it fails, exporter stays Nothing,
                            ' the export call below fails into its own Catch, and execution still
                            ' reaches the mail step.
                            Try
                                exporter = New Pelvera.ReportServices.ScheduleExporter("Pelvera's " & Pelvera.PELMEDOR.Common.Product._fullName, Pelvera.PELMEDOR.Common.Product._shortName, Pelvera.PELMEDOR.Common.Product._version, Me.exportFilePath, Pelvera.PELMEDOR.Common.CommonAppDataPath & "\log\sharepointfarmreportererrorlog.txt", Pelvera.PELMEDOR.Common.Product._isEvaluationVersion, Pelvera.PELMEDOR.Common.GReportName, System.DateTime.Now.ToString(), attachmentFormat, exportData, reportDetails, 10)
                            Catch exRpt As Exception
                                Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("Error in Email report:", "EmailSettings()" & vbTab & "objReportExporter" & Pelvera.PELMEDOR.Common.GReportName & vbTab & exRpt.Message)
                            End Try
                            Try
                                ' The export runs the query held in
                                ' GridDisplayFunctions2._currentQuery against the application
                                ' database, using the server and credentials read above.
                                exporter.ScheduleReportExportSQL(exportData, GridDisplayFunctions2._currentQuery, Pelvera.PELMEDOR.Common.AppDatabaseName, sqlServerName, authMode, sqlUserName, sqlPassword, "")
                            Catch ex As Exception
                                Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("Error in Email report:", "PublishReport()()" & vbTab & "objReportExporter.ScheduleReportExportSQL" & Pelvera.PELMEDOR.Common.GReportName & vbTab & ex.Message)
                            End Try
                        Catch ex As Exception
                            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "Email Report- Report service", ex.Message)
                        End Try
                        ' With Zip checked, SendEmail receives both the export file path and a
                        ' .zip path in the same folder. Afterwards a folder named after the report
                        ' is removed. Directory.Delete without the recursive flag removes only an
                        ' empty folder, and any failure is ignored.
                        If Me.ZipCheckBox.Checked Then
                            Pelvera.PELMEDOR.Common.IsMailsent = Pelvera.PELMEDOR.Common.SendEmail(Me.fromAddress, toAddresses, Me.subject, Me.body, String.Empty, Me.smtpServer, Me.exportFilePath, exportFolder & "\" & Pelvera.PELMEDOR.Common.GReportName & ".zip", "")
                            Try
                                System.IO.Directory.Delete(exportFolder & "\" & Pelvera.PELMEDOR.Common.GReportName)
                            Catch
                            End Try
                        Else
                            Pelvera.PELMEDOR.Common.IsMailsent = Pelvera.PELMEDOR.Common.SendEmail(Me.fromAddress, toAddresses, Me.subject, Me.body, String.Empty, Me.smtpServer, Me.exportFilePath, "", "")
                        End If
                        ' The export file is deleted in both branches once SendEmail has returned.
                        ' The .zip path is not deleted here.
                        If System.IO.File.Exists(Me.exportFilePath) Then
                            System.IO.File.Delete(Me.exportFilePath)
                        End If
                        Me.Cursor = Cursors.Default
                    End If
                End If
            Catch ex As Exception
                Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("EmailSettings", "SendReportByEmail()", ex.Message)
            End Try
        Finally
            ' Clearing toAddresses means a later Send builds its recipient list from scratch.
            toAddresses = ""
            If objDSTableDSET IsNot Nothing Then
                objDSTableDSET = Nothing
            End If
            If connection IsNot Nothing Then
                connection.Close()
                connection = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the sender text through CheckName. A non-empty result replaces the text in black.
    ''' An empty result either clears the box, when Common.deleteNameFromTextBox is set (the
    ''' check-names dialog sets it when the user confirms without choosing a change), or turns the
    ''' text red.
    ''' </summary>
    Private Sub FromCheckNameButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FromCheckNameButton.Click
        Dim fromName As String = ""
        Dim checkedEmail As String = ""
        Try
            fromName = Me.FromAddressTextBox.Text.Trim()
            If Not String.IsNullOrEmpty(fromName) Then
                fromName = CheckName(fromName, checkedEmail)
                If Not String.IsNullOrEmpty(fromName) Then
                    Me.FromAddressTextBox.ForeColor = Color.Black
                    Me.FromAddressTextBox.Text = fromName
                Else
                    If Not Pelvera.PELMEDOR.Common.deleteNameFromTextBox Then
                        Me.FromAddressTextBox.ForeColor = Color.Red
                    Else
                        Me.FromAddressTextBox.ForeColor = Color.Black
                        Me.FromAddressTextBox.Text = ""
                    End If
                End If
            End If
        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("EmailSettings", "FromCheckNameButton_Click()", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Takes the To text, clears the box, and adds each entry back through AddRecipientItem.
    ''' Entries resolved by the directory lookup are underlined, and all others are recorded in
    ''' unresolvedNames and shown in red. Clearing first makes every insertion land at the end in
    ''' order.
    ''' </summary>
    Private Sub ToCheckNamesButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToCheckNamesButton.Click
        Dim toText As String = ""
        Dim isResolved As Boolean
        Dim email As String
        Dim singleResolved As Boolean
        Dim resolvedName As String
        Dim singleEmail As String
        toText = ToRichTextBox.Text.Trim
        ToRichTextBox.Text = ""
        If Not String.IsNullOrEmpty(toText) Then
            Try
                If toText.Contains(";") Then
                    For Each item As String In toText.Split(";"c)
                        If Not String.IsNullOrEmpty(item) Then
                            ' GetActiveDirectoryUsers only ever sets isResolved to True and never
                            ' back to False, so it is reset here before each entry. Otherwise a
                            ' resolved entry would make the next one look resolved too.
                            isResolved = False
                            email = ""
                            resolvedName = ""
                            ' An entry that already failed is not looked up again. Its own text
                            ' becomes the result and, with isResolved False, it is shown in red.
                            If unresolvedNames IsNot Nothing AndAlso unresolvedNames.Count > 0 Then
                                If Not unresolvedNames.Contains(item) Then
                                    resolvedName = GetActiveDirectoryUsers(item, isResolved, email)
                                Else
                                    resolvedName = item
                                End If
                            Else
                                resolvedName = GetActiveDirectoryUsers(item, isResolved, email)
                            End If
                            If Not String.IsNullOrEmpty(resolvedName) Then
                                If isResolved Then
                                    ' A resolved name is stored in the dictionary with its address
                                    ' and shown underlined, so Send can map it to that address
                                    ' later.
                                    AddRecipientItem(resolvedName, True, email)
                                Else
                                    If Not unresolvedNames.Contains(item) Then
                                        unresolvedNames.Add(item)
                                    End If
                                    AddRecipientItem(item, False, email)
                                End If
                            Else
                                If Not unresolvedNames.Contains(item) Then
                                    unresolvedNames.Add(item)
                                End If
                                AddRecipientItem(item, False, email)
                            End If
                        End If
                    Next
                Else
                    ' A single entry always goes through the lookup, even if it failed before.
                    singleResolved = False
                    singleEmail = ""
                    resolvedName = ""
                    resolvedName = GetActiveDirectoryUsers(toText, singleResolved, singleEmail)
                    If Not String.IsNullOrEmpty(resolvedName) Then

                        If singleResolved Then
                            AddRecipientItem(resolvedName, True, singleEmail)
                        Else
                            If Not unresolvedNames.Contains(toText) Then
                                unresolvedNames.Add(toText)
                            End If
                            AddRecipientItem(toText, False, singleEmail)
                        End If
                    Else
                        If Not unresolvedNames.Contains(toText) Then
                            unresolvedNames.Add(toText)
                        End If
                        AddRecipientItem(toText, False, singleEmail)
                    End If
                End If
            Catch ex As Exception
                Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("EmailSettings", "ToCheckNamesButton_Click()", ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Passes the name to ResolveActiveDirectoryUsers and writes the result back into the ByRef
    ''' name as well as returning it. An empty result means the name did not resolve or the user
    ''' declined a change. The email parameter is not used.
    ''' </summary>
    Private Function CheckName(Optional ByRef name As String = "", Optional ByRef email As String = "") As String
        Try
            If Not String.IsNullOrEmpty(name) Then
                name = ResolveActiveDirectoryUsers(name)
            End If
        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("EmailSettings", "CheckName()", ex.Message)
        End Try
        Return name
    End Function

    ''' <summary>
    ''' Inserts the name plus a separator at the current selection of the To box. A resolved name is
    ''' added to the shared dictionary with the given address, unless the name is already there, in
    ''' which case the first stored address is kept. It is drawn underlined in black with a plain
    ''' separator. An unresolved name and its separator are drawn in red.
    ''' </summary>
    Public Sub AddRecipientItem(ByVal name As String, ByVal isResolved As Boolean, Optional ByVal email As String = "", Optional ByVal searchText As String = "")
        Try
            If Not String.IsNullOrEmpty(name) Then
                If isResolved Then
                    If Not Pelvera.PELMEDOR.Common.EmailRecipients.ContainsKey(name) Then
                        Pelvera.PELMEDOR.Common.EmailRecipients.Add(name, email)
                    End If
                    Me.ToRichTextBox.SelectionFont = New Font("Arial", 8, FontStyle.Underline)
                    Me.ToRichTextBox.SelectionColor = Color.Black
                    Me.ToRichTextBox.SelectedText = name
                    Me.ToRichTextBox.SelectionFont = New Font("Arial", 8, FontStyle.Regular)
                    Me.ToRichTextBox.SelectionColor = Color.Black
                    Me.ToRichTextBox.SelectedText = ";"
                Else
                    Me.ToRichTextBox.SelectionColor = Color.Red
                    Me.ToRichTextBox.SelectedText = name
                    Me.ToRichTextBox.SelectedText = ";"
                End If
            End If
        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("EmailSettings", "AddItems()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Looks each semicolon-separated name up in Active Directory through the ADSI OLE DB provider
    ''' and returns the chosen names joined by semicolons. One match is added to the To box as
    ''' resolved. Several matches are settled by an exact Name match or by the check-names dialog.
    ''' No match opens the dialog.
    ''' </summary>
    Public Function ResolveActiveDirectoryUsers(ByVal nameValue As String) As String
        Dim st As String = ""
        Dim da As OleDb.OleDbDataAdapter
        Dim connection As OleDb.OleDbConnection = Nothing
        Dim connectionString As String
        Dim separator As Char = ";"c
        Dim dsADUsers As DataSet
        Dim dtADUsers As DataTable
        Dim objDomain As Object
        Dim query As String, domain As String
        Dim returnName As String = ""
        Dim strUserName As String = ""
        Dim strUserMail As String = ""
        Dim objectName As String
        Dim isFound As Boolean
        Dim dr As DataRow
        Dim drADUsers As DataRow = Nothing
        Dim frmCheckName As Pelvera.PELMEDOR.CheckNamesDialog

        Try

            processStatusUpdater.OnProcessStatusUpdate("Checking Names...")
            processStatusUpdater.MarqueeStyle = True

            ' ADsDSOObject is the ADSI OLE DB provider, which lets directory searches be written
            ' as SQL-style SELECT statements.
            connectionString = "Provider=ADsDSOObject;Data Source=Active Directory Provider"
            connection = New OleDb.OleDbConnection(connectionString)
            connection.Open()

            ' RootDSE supplies RootDomainNamingContext, so searches start at the forest root
            ' domain.
            objDomain = GetObject("LDAP://RootDSE")
            domain = objDomain.Get("RootDomainNamingContext")

            domain = "LDAP://" & domain
            If Not String.IsNullOrEmpty(nameValue) Then
                For Each objectName In nameValue.Split(separator)
                    strUserName = ""
                    strUserMail = ""
                    isFound = True
                    If Not String.IsNullOrEmpty(objectName) Then

                        If objectName.Contains("@") Then
                            ' A name containing "@" is matched against mail, anything else against
                            ' Name. The trailing * turns the search into a prefix match, so "ann"
                            ' also finds "Anne". Single quotes are doubled so the value stays
                            ' inside the quoted string.
                            query = "Select Name,mail from '" & domain & "' where objectcategory ='user' and objectclass='user' and mail='" & objectName.Replace("'", "''") & "*'"
                        Else
                            query = "Select Name,mail from '" & domain & "' where objectcategory ='user' and objectclass='user' and Name='" & objectName.Replace("'", "''") & "*'"
                        End If

                        da = New OleDb.OleDbDataAdapter(query, connection)
                        dsADUsers = New DataSet
                        da.Fill(dsADUsers, "ADUsers")
                        ' DataAdapter.Fill opens a closed connection and closes it again itself,
                        ' so later names in the loop can still be queried after this Close.
                        connection.Close()

                        dtADUsers = dsADUsers.Tables("ADUsers")

                        ' Exactly one row found.
                        If dtADUsers.Rows.Count > 0 And dtADUsers.Rows.Count < 2 Then
                            For Each dr In dtADUsers.Rows
                                ' Only a row whose first column is not empty is added to the To
                                ' box as resolved.
                                strUserMail = dr(0).ToString()
                                If Not String.IsNullOrEmpty(strUserMail) Then
                                    strUserName = dr("Name")
                                    AddRecipientItem(strUserName, True, strUserMail, objectName)
                                End If
                            Next
                        Else
                            ' Several rows found. An exact Name match is added at once and jumps
                            ' past the candidate list with isFound False, so no dialog is shown.
                            ' Otherwise each row with a non-empty first column becomes a candidate
                            ' in the form "Name [first column];".
                            If dtADUsers.Rows.Count >= 2 Then
                                strUserName = dtADUsers.Rows(0)("Name") & " [" & dtADUsers.Rows(0)(0) & "]"
                                For Each drADUsers In dtADUsers.Rows
                                    strUserMail = drADUsers(0).ToString
                                    If drADUsers("Name").ToString = objectName Then
                                        isFound = False
                                        AddRecipientItem(objectName, True, strUserMail, objectName)
                                        GoTo GoOUt
                                    End If
                                    If Not String.IsNullOrEmpty(strUserMail) Then
                                        returnName = returnName & drADUsers("Name") & " [" & drADUsers(0) & "];"
                                    End If
                                Next
GoOUt:
                                If returnName.EndsWith(";") Then
                                    returnName.Remove(returnName.Length - 1, 1)
                                End If
                            Else
                                ' No rows found, so the typed text becomes the fallback name.
                                strUserName = objectName
                            End If
                        End If

                        If (isFound) Then
                            ' Every candidate ends with ";", so any non-empty list shows the
                            ' dialog, and so does an empty result. Example: three rows with no
                            ' exact match give three candidates and the dialog appears. Three rows
                            ' whose first columns are all empty give no candidates, and the first
                            ' row's "Name [first column]" text is used without asking.
                            If (dtADUsers.Rows.Count >= 2 And returnName.Contains(";")) Or dtADUsers.Rows.Count = 0 Then
                                frmCheckName = New Pelvera.PELMEDOR.CheckNamesDialog(returnName, objectName)

                                frmCheckName.ShowDialog()

                                ' OK with a change adds the chosen name as resolved. OK without a
                                ' change adds nothing and sets deleteNameFromTextBox. Any other
                                ' result keeps the typed text and adds it in red.
                                If frmCheckName.DialogResult = DialogResult.OK Then
                                    If frmCheckName.ChangeToOptionSelected Then
                                        strUserName = frmCheckName.SelectedUserName
                                        st = st & strUserName & separator
                                        AddRecipientItem(strUserName, True)
                                    Else
                                        st = st
                                        Pelvera.PELMEDOR.Common.deleteNameFromTextBox = True
                                    End If
                                    frmCheckName.SelectedUserName = ""
                                    returnName = ""
                                    frmCheckName = Nothing
                                Else
                                    strUserName = objectName
                                    st = st & strUserName & separator
                                    AddRecipientItem(strUserName, False)
                                End If
                            Else
                                ' The single-match or fallback name goes into the result without a
                                ' dialog.
                                st = st & strUserName & separator
                            End If
                        Else
                            ' An exact match was already added inside the loop. Only the typed
                            ' text is recorded in the result.
                            returnName = ""
                            strUserName = objectName
                            st = st & strUserName & separator
                        End If

                        dsADUsers = Nothing
                        dtADUsers = Nothing

                    End If
                Next
                ' Only the final separator is trimmed. Example: "ann;bob" might return "Ann
                ' Lee;Bob Ray".
                If Not String.IsNullOrEmpty(st) Then
                    If st.EndsWith(separator) Then
                        st = st.Remove(st.Length - 1, 1)
                    End If
                End If
            End If
            processStatusUpdater.MarqueeStyle = False
        Catch ex As Exception
            ' On any exception the result is an empty string, which callers treat as not resolved.
            processStatusUpdater.MarqueeStyle = False
            st = ""
            If connection IsNot Nothing Then connection.Close()
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("EmailSettings", "RetrieveActiveDirectoryUsers()", ex.Message)
        End Try
        Return st

    End Function

    ''' <summary>
    ''' Runs the same directory search as ResolveActiveDirectoryUsers but leaves the To box alone.
    ''' It reports through the ByRef isResolved and email and returns the names joined by
    ''' semicolons, and callers decide how to display them. With several names, email holds the
    ''' value from the last name processed. isResolved is never cleared here, so callers reset it
    ''' first.
    ''' </summary>
    Public Function GetActiveDirectoryUsers(ByVal nameValue As String, Optional ByRef isResolved As Boolean = False, Optional ByRef email As String = "") As String
        Dim st As String = ""
        Dim da As OleDb.OleDbDataAdapter
        Dim connectionString As String
        Dim connection As OleDb.OleDbConnection = Nothing
        Dim separator As Char = ";"c
        Dim dsADUsers As DataSet
        Dim dtADUsers As DataTable
        Dim rootDse As Object
        Dim query As String, candidateNames As String = ""
        Dim returnName As String = ""
        Dim domain As String
        Dim objectName As String
        Dim isFound As Boolean
        Dim dr As DataRow
        Dim drADUsers As DataRow
        Dim frmCheckName As Pelvera.PELMEDOR.CheckNamesDialog
        Try

            processStatusUpdater.OnProcessStatusUpdate("Checking Names...")
            processStatusUpdater.MarqueeStyle = True

            connectionString = "Provider=ADsDSOObject;Data Source=Active Directory Provider"
            connection = New OleDb.OleDbConnection(connectionString)
            connection.Open()

            rootDse = GetObject("LDAP://RootDSE")
            domain = rootDse.Get("RootDomainNamingContext")
            domain = "LDAP://" & domain

            If Not String.IsNullOrEmpty(nameValue) Then

                For Each objectName In nameValue.Split(separator)

                    returnName = ""
                    ' email is reset for each name. isResolved is not reset here.
                    email = ""
                    isFound = True

                    If Not String.IsNullOrEmpty(objectName) Then

                        If objectName.Contains("@") Then
                            query = "Select Name,mail from '" & domain & "' where objectcategory ='user' and objectclass='user' and mail='" & objectName.Replace("'", "''") & "*'"
                        Else
                            query = "Select Name,mail from '" & domain & "' where objectcategory ='user' and objectclass='user' and Name='" & objectName.Replace("'", "''") & "*'"
                        End If

                        da = New OleDb.OleDbDataAdapter(query, connection)
                        dsADUsers = New DataSet
                        da.Fill(dsADUsers, "ADUsers")
                        connection.Close()

                        dtADUsers = dsADUsers.Tables("ADUsers")

                        If dtADUsers.Rows.Count > 0 And dtADUsers.Rows.Count < 2 Then
                            For Each dr In dtADUsers.Rows
                                ' The first column becomes the reported email. A non-empty value
                                ' marks the single match as resolved.
                                email = dr(0).ToString

                                If Not String.IsNullOrEmpty(email) Then
                                    returnName = dr("Name")
                                    isResolved = True
                                End If
                            Next
                        Else
                            If dtADUsers.Rows.Count >= 2 Then
                                returnName = dtADUsers.Rows(0)("Name") & " [" & dtADUsers.Rows(0)(0) & "]"
                                For Each drADUsers In dtADUsers.Rows
                                    email = drADUsers(0).ToString
                                    ' An exact Name match marks the entry resolved, keeps the
                                    ' first column of that row as email, and skips both the
                                    ' candidate list and the dialog.
                                    If drADUsers("Name").ToString = objectName Then
                                        isFound = False
                                        isResolved = True
                                        email = email
                                        GoTo GoOUt
                                    End If
                                    If Not String.IsNullOrEmpty(email) Then
                                        candidateNames = candidateNames & drADUsers("Name") & " [" & drADUsers(0) & "];"
                                    End If
                                Next
GoOUt:
                                If candidateNames.EndsWith(";") Then
                                    candidateNames.Remove(candidateNames.Length - 1, 1)
                                End If
                            Else
                                ' No rows found, so the typed text is returned as it stands and
                                ' isResolved is left unchanged.
                                returnName = objectName
                            End If
                        End If
                        If (isFound) Then
                            ' The same rule as in ResolveActiveDirectoryUsers decides when to show
                            ' the dialog: any candidates were collected, or no rows were found.
                            If (dtADUsers.Rows.Count >= 2 And candidateNames.Contains(";")) Or dtADUsers.Rows.Count = 0 Then

                                frmCheckName = New Pelvera.PELMEDOR.CheckNamesDialog(candidateNames, objectName)

                                frmCheckName.ShowDialog()

                                ' OK with a change returns the chosen name as resolved. OK without
                                ' a change adds nothing to the result and sets
                                ' deleteNameFromTextBox. Any other result returns the typed text
                                ' with isResolved False.
                                If frmCheckName.DialogResult = DialogResult.OK Then
                                    If frmCheckName.ChangeToOptionSelected Then
                                        returnName = frmCheckName.SelectedUserName
                                        st = st & returnName & separator
                                        isResolved = True
                                    Else
                                        st = st
                                        Pelvera.PELMEDOR.Common.deleteNameFromTextBox = True
                                    End If
                                    frmCheckName.SelectedUserName = ""
                                    candidateNames = ""
                                    frmCheckName = Nothing
                                Else
                                    returnName = objectName
                                    st = st & returnName & separator
                                    isResolved = False
                                End If
                            Else
                                ' The single-match or fallback name is returned without a dialog.
                                st = st & returnName & separator
                            End If
                        Else
                            ' Exact match path, where the typed text itself is the result.
                            candidateNames = ""
                            returnName = objectName
                            st = st & returnName & separator
                        End If

                        dsADUsers = Nothing
                        dtADUsers = Nothing

                    End If
                Next
                If Not String.IsNullOrEmpty(st) Then
                    If st.EndsWith(separator) Then
                        st = st.Remove(st.Length - 1, 1)
                    End If
                End If
            End If
            ' Only the final separator is trimmed from the result.
            processStatusUpdater.MarqueeStyle = False
        Catch ex As Exception
            processStatusUpdater.MarqueeStyle = False
            ' On any exception the result is an empty string. isResolved and email keep whatever
            ' values they had reached.
            st = ""
            If connection IsNot Nothing Then connection.Close()
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("EmailSettings", "GetActiveDirectoryUsers()", ex.Message)
        End Try
        Return st
    End Function

    ''' <summary>
    ''' Typing at the caret would otherwise take on the red or underlined style of the entry next to
    ''' it. Resetting the selection font and colour keeps new text plain black.
    ''' </summary>
    Private Sub RichTextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles ToRichTextBox.KeyPress
        ToRichTextBox.SelectionFont = New Font("Arial", 8, FontStyle.Regular)
        ToRichTextBox.SelectionColor = Color.Black
    End Sub

    ''' <summary>
    ''' Set on every change to the To box, including changes made by code, such as clearing it or
    ''' inserting resolved names.
    ''' </summary>
    Private Sub RichTextBox1_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToRichTextBox.TextChanged
        toAddressChanged = True
    End Sub
End Class
