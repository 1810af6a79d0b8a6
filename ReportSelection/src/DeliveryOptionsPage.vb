' Lets the user choose how a finished report is delivered: exported to a folder, published to a
' URL, or e-mailed to recipients. InitializePage fills the controls from the current report in
' ReportManager, from the first row of a server-settings XML file, or from a default export
' folder. Which source it uses depends on the ReportManager.SuppressRefresh and
' ReportManager.IsLoadingGrid flags. BeforeExit writes the controls back into the report and sets
' IsLoadingGrid, which changes what the next InitializePage does. ValidateInput checks the choices
' and performs the same write-back, and ApplyToButton_Click runs it before offering to copy the
' options to other targets. Recipients in the rich To box are resolved through a directory helper
' and an Active Directory query, with resolved names underlined and unresolved ones shown in red.
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging
Imports System.Drawing.Printing
Imports System.Text.RegularExpressions

Partial Public Class DeliveryOptionsPage
    Inherits WizardTypes.ReportPageBase

    ''' <summary>
    ''' Holds the flag passed to the constructor.
    ''' </summary>
    Private isReportCustomized As Boolean
    ''' <summary>
    ''' Caption of the checked publish-option radio button with its '&amp;' mnemonic markers
    ''' removed, so "&amp;Overwrite" becomes "Overwrite". This matches the strings InitializePage
    ''' compares against. ValidateInput and BeforeExit store it in CurrentReport.overWriteFilePath.
    ''' </summary>
    Private publishRadioButtonValue As String

    ''' <summary>
    ''' Validates and commits the page before letting the user copy the delivery options to other
    ''' targets.
    ''' </summary>
    Private Sub ApplyToButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ApplyToButton.Click

        ' ValidateInput2 both checks the controls and writes them into CurrentReport. On failure
        ' it has already shown a message, and the dialog never opens.
        If ValidateInput2() Then
            Try

                ' The dialog receives the report's current assignment and the section key
                ' "DeliveryOptions", which tells it what to copy.
                Dim deliverOptions As New ApplyToDialog(ReportManager.CurrentReport.CurrentAssignment, "DeliveryOptions")

                Using deliverOptions
                    deliverOptions.ShowDialog()
                    ' Only an OK result marks the report as changed; Cancel leaves
                    ' ReportManager.IsDirty as it was.
                    If deliverOptions.DialogResult = Windows.Forms.DialogResult.OK Then
                        ReportManager.IsDirty = True
                    End If
                End Using

            Catch ex As Exception

                ' Failures are written to the error log only; the user sees no message.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("DeliveryOptionsPage", "cmdApplyTo_Click()", ex.Message)

            End Try
        End If
    End Sub

    ''' <summary>
    ''' The export panel follows its check box. ApplyToButton stays enabled while any of the export,
    ''' publish or e-mail boxes is checked, and the publish and e-mail handlers keep the same rule.
    ''' </summary>
    Private Sub ExportCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExportCheckBox.CheckedChanged

        If ExportCheckBox.Checked = True Then
            ExportPanel.Enabled = True
            ApplyToButton.Enabled = True
        Else
            ExportPanel.Enabled = False
            'btn Apply To
            If PublishCheckBox.Checked = False And EmailCheckBox.Checked = False Then
                ApplyToButton.Enabled = False
            End If
        End If
    End Sub


    ''' <summary>
    ''' Only runs the base implementation.
    ''' </summary>
    Public Overrides Sub OnPageActivated()
        MyBase.OnPageActivated()

    End Sub

    ''' <summary>
    ''' Keeps the publish panel and ApplyToButton in step with the box, then refreshes the stored
    ''' publish option.
    ''' </summary>
    Private Sub PublishCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PublishCheckBox.CheckedChanged
        If PublishCheckBox.Checked = True Then
            PublishPanel.Enabled = True
            ApplyToButton.Enabled = True
        Else
            PublishPanel.Enabled = False

            'btn Apply To
            If ExportCheckBox.Checked = False And EmailCheckBox.Checked = False Then
                ApplyToButton.Enabled = False
            End If
        End If
        ' The option is re-read on every toggle, so setting PublishCheckBox.Checked from code also
        ' updates publishRadioButtonValue. If no radio button is checked, the earlier value is
        ' kept.
        If DoNotOverwriteRadioButton.Checked = True Then
            publishRadioButtonValue = Replace(DoNotOverwriteRadioButton.Text, "&", "")
        ElseIf OverwriteRadioButton.Checked = True Then
            publishRadioButtonValue = Replace(OverwriteRadioButton.Text, "&", "")
        ElseIf CreateNewVersionRadioButton.Checked = True Then
            publishRadioButtonValue = Replace(CreateNewVersionRadioButton.Text, "&", "")
        End If
    End Sub

    ''' <summary>
    ''' Wired to Click for the create-new-version and overwrite buttons, but to CheckedChanged for
    ''' the do-not-overwrite button. Click comes from user clicks, not from setting Checked in code,
    ''' so code that checks the first two must refresh publishRadioButtonValue another way.
    ''' </summary>
    Private Sub PublishOption_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CreateNewVersionRadioButton.Click, OverwriteRadioButton.Click, DoNotOverwriteRadioButton.CheckedChanged

        ' The buttons are tested in a fixed order; the first checked one sets the value.
        If DoNotOverwriteRadioButton.Checked = True Then
            publishRadioButtonValue = Replace(DoNotOverwriteRadioButton.Text, "&", "")
        ElseIf OverwriteRadioButton.Checked = True Then
            publishRadioButtonValue = Replace(OverwriteRadioButton.Text, "&", "")
        ElseIf CreateNewVersionRadioButton.Checked = True Then
            publishRadioButtonValue = Replace(CreateNewVersionRadioButton.Text, "&", "")
        End If
    End Sub

    ''' <summary>
    ''' The flag says whether the report was customised and is only stored here.
    ''' </summary>
    Public Sub New(ByVal ReportIsCustomized As Boolean)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        isReportCustomized = ReportIsCustomized

        ' The page-setup button's click is attached at run time rather than through a Handles
        ' clause.
        AddHandler PageSetupButton.Click, AddressOf PageSetupButton_Click

    End Sub

    ''' <summary>
    ''' Public entry point for the base class. It delegates to ValidateInput, so a True result also
    ''' means the page's values have already been written into ReportManager.CurrentReport.
    ''' </summary>
    Public Overrides Function ValidateInput2() As Boolean
        Return ValidateInput()

    End Function

    ''' <summary>
    ''' Checks each selected delivery option in turn and stops at the first problem, showing a
    ''' message and focusing the offending control. When all checks pass, it copies every option
    ''' into ReportManager.CurrentReport, clearing the fields of unselected options. It returns
    ''' False on any failed check or exception.
    ''' </summary>
    Private Function ValidateInput() As Boolean
        Dim isValid As Boolean = True
        Dim currFormat As New ScopeAndUrlPage
        Dim EmailIDStr As String, ExportAddress As String, CurrentRecord As Boolean

        ExportAddress = ""
        CurrentRecord = False
        EmailIDStr = ""
        ' With no delivery option selected the page cannot be completed.
        If PublishCheckBox.Checked = False And ExportCheckBox.Checked = False And EmailCheckBox.Checked = False Then
            MsgBox("Select at least one delivery option.", MsgBoxStyle.Exclamation, DatabaseManager.ProductName)
            Return False
        End If

        'If Export Option is selected
        If ExportCheckBox.Checked = True Then

            ' The export path must be non-empty and name an existing directory. Unlike
            ' SetExportPath, this check never creates the folder.
            If ExportPathTextBox.Text = "" Then
                MsgBox("Specify the path to export the selected report.", MsgBoxStyle.Exclamation, DatabaseManager.ProductName)
                ExportPathTextBox.Focus()
                Return False
            Else
                If System.IO.Directory.Exists(ExportPathTextBox.Text) = False Then
                    MsgBox("Enter the valid export path.", MsgBoxStyle.Exclamation, DatabaseManager.ProductName)
                    ExportPathTextBox.Focus()
                    Return False
                End If
            End If

            If ExportFormatComboBox.Text = "" Then
                MsgBox("Specify the file type to export the selected report.", MsgBoxStyle.Exclamation, DatabaseManager.ProductName)
                ExportPathTextBox.Focus()
                Return False
            End If

        End If

        'If Publish option is Selected
        If PublishCheckBox.Checked = True Then

            ' Trimming first means a URL of only spaces counts as empty.
            If Trim(PublishUrlTextBox.Text) = "" Then
                MsgBox("Specify the URL to publish the selected report.", MsgBoxStyle.Exclamation, DatabaseManager.ProductName)
                PublishUrlTextBox.Focus()
                Return False
            End If

            If Not LCase(Trim(PublishUrlTextBox.Text)).StartsWith("http://") And Not LCase(Trim(PublishUrlTextBox.Text)).StartsWith("https://") Then
                MsgBox("Invalid URI. The format of the URL could not be determined.", MsgBoxStyle.Exclamation, DatabaseManager.ProductName)
                PublishUrlTextBox.Focus()
                Return False
            End If
        End If

        'If E-mail is selected
        If EmailCheckBox.Checked = True Then

            ' A blank To box stops validation before any address resolution runs.
            If String.IsNullOrEmpty(Trim(ToAddressTextBox.Text)) Then
                Windows.Forms.MessageBox.Show("Enter a value for To address.", "E-mail Feature", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information)
                Return False
            Else
                If Not String.IsNullOrEmpty(ToAddressTextBox.Text) Then
                    Dim resolvedAddresses As String = ""
                    ' Every ';'-separated entry must resolve to a valid address, either directly
                    ' or through the directory lookup. One unresolved entry rejects the whole box.
                    If Not GetAndValidateEmailAddress(ToAddressTextBox, resolvedAddresses) Then
                        Windows.Forms.MessageBox.Show("Enter a valid To address in someone@example.com format.", "E-mail Feature", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information)
                        Return False
                    End If
                End If
            End If

            ' The resolution runs again, this time to keep the joined address list in EmailIDStr.
            ' On failure the list is left empty.
            If Not GetAndValidateEmailAddress(ToAddressTextBox, EmailIDStr) Then
                EmailIDStr = ""
            End If

            ' An e-mail attachment format must be chosen; blank text after trimming stops
            ' validation.
            If Trim(EmailFormatComboBox.Text) = "" Then
                Windows.Forms.MessageBox.Show("Choose any one file format.", "E-mail Feature", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation)
                Return False
            End If


        End If

        Dim emailSenderAddress As String, smtpServerName As String

        Try
            ' isValid is only ever set True at the start, so reaching this point means every check
            ' above passed and the write-back always runs.
            If isValid Then

                ' Export fields are stored only while export is selected; otherwise they are
                ' cleared so the report carries no stale path.
                If ExportCheckBox.Checked = True Then
                    ReportManager.CurrentReport.exportPath = ExportPathTextBox.Text
                    ReportManager.CurrentReport.exportFileFormat = ExportFormatComboBox.Text
                Else
                    ReportManager.CurrentReport.exportPath = ""
                    ReportManager.CurrentReport.exportFileFormat = ""
                End If

                ' The deliver-when-empty choice is stored as the strings "Yes" or "No", the same
                ' values DeliverWhenEmptyCheckBox_CheckedChanged writes and InitializePage reads.
                If DeliverWhenEmptyCheckBox.Checked = True Then

                    ReportManager.CurrentReport.isDeliverExport = "Yes"
                Else

                    ReportManager.CurrentReport.isDeliverExport = "No"
                End If

                'If Publish Option is Selected
                If PublishCheckBox.Checked = True Then
                    ' The URL is stored as typed here, while BeforeExit stores the trimmed text.
                    ' overWriteFilePath receives the option caption such as "Overwrite".
                    ReportManager.CurrentReport.publishPath = PublishUrlTextBox.Text
                    ReportManager.CurrentReport.publishFileFormat = PublishFormatComboBox.Text
                    ReportManager.CurrentReport.overWriteFilePath = Me.publishRadioButtonValue
                Else
                    ReportManager.CurrentReport.publishPath = ""
                    ReportManager.CurrentReport.publishFileFormat = ""
                    ReportManager.CurrentReport.overWriteFilePath = ""
                End If

                'If E-mail option is selected

                If EmailCheckBox.Checked = True Then

                    smtpServerName = ""
                    emailSenderAddress = ""

                    ' smtpServerName and emailSenderAddress are read back after this call, so it
                    ' is relied on to fill them. Both start empty, so a value it does not fill
                    ' stays "".
                    Common.GetServerSettingsfromXML("", "", "", "", "", "", "", "", "", "", "", 2, New Date(432000000000L), False, smtpServerName, emailSenderAddress, "", "", "")

                    ReportManager.CurrentReport.eMailSender = smtpServerName
                    ReportManager.CurrentReport.eMailRecipients = EmailIDStr
                    ReportManager.CurrentReport.eMailFileFormat = Trim(EmailFormatComboBox.Text)
                    ' The text-body field receives the sender address read from the settings,
                    ' and the sender field the SMTP server name; BeforeExit does the same. Code
                    ' reading eMailTextBodyContent gets that address.
                    ReportManager.CurrentReport.eMailTextBodyContent = emailSenderAddress
                    ReportManager.CurrentReport.eMailHtmlBodyContent = ""

                    ' Default subject and message are applied only when the report has none, so
                    ' text the user already customised is kept.
                    If ReportManager.CurrentReport.EmailSubjectContent = "" Then ReportManager.CurrentReport.EmailSubjectContent = "Report generated by SharePoint Farm Reporter"
                    If ReportManager.CurrentReport.EmailMessageContent = "" Then ReportManager.CurrentReport.EmailMessageContent = "Please find the attached report generated by SharePoint Farm Reporter."

                Else

                    ' Deselecting e-mail clears the sender, recipients, bodies, subject and format
                    ' and turns off isDeliverEmail. EmailMessageContent is left as is here,
                    ' whereas BeforeExit also clears it.
                    ReportManager.CurrentReport.eMailSender = ""
                    ReportManager.CurrentReport.eMailRecipients = ""
                    ReportManager.CurrentReport.eMailTextBodyContent = ""
                    ReportManager.CurrentReport.EmailSubjectContent = ""
                    ReportManager.CurrentReport.eMailHtmlBodyContent = ""
                    ReportManager.CurrentReport.eMailFileFormat = ""
                    ReportManager.CurrentReport.isDeliverEmail = False
                End If

            End If

            Return isValid

        Catch ex As Exception

            ' Any exception during the write-back is logged and treated as failed validation.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DeliveryOptionsPage", "ValidateInput()", ex.Message)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Splits a ';'-separated string and writes each non-empty entry into the To box. Entries
    ''' already known in Common.EmailRecipients appear as resolved (underlined), and others as
    ''' unresolved (red).
    ''' </summary>
    Private Function RetrieveUsers(ByVal str As String) As Boolean

        Dim strAddress() As String

        If str.Trim().Contains(";") Then

            ' The text is trimmed before splitting only when it contains ';'. A single entry is
            ' used exactly as passed in.
            strAddress = str.Trim().Split(";"c)

        Else

            ReDim strAddress(1)
            strAddress(0) = str

        End If

        For j As Integer = 0 To strAddress.Length - 1

            If Not String.IsNullOrEmpty(strAddress(j)) Then

                ' An entry counts as known when it matches either a name (key) or an address
                ' (value) in the shared recipient map. An empty map marks every entry unresolved.
                If Common.EmailRecipients.Keys.Count > 0 Then


                    If Common.EmailRecipients.ContainsKey(strAddress(j)) Or Common.EmailRecipients.ContainsValue(strAddress(j)) Then

                        Me.AddRecipientToTextBox(strAddress(j), True, "")

                    Else

                        Me.AddRecipientToTextBox(strAddress(j), False, "")

                    End If

                Else

                    Me.AddRecipientToTextBox(strAddress(j), False, "")

                End If

            End If

        Next

        ' The return value is False on every path; the outcome is visible only in the To box.
        Return False

    End Function

    ''' <summary>
    ''' Opens a folder picker for the export path, starting at the current path when it exists.
    ''' </summary>
    Private Sub ExportBrowseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExportBrowseButton.Click

        Try

            Using ExportFolderBrowserDialog
                If System.IO.Directory.Exists(ExportPathTextBox.Text) = True Then
                    ExportFolderBrowserDialog.SelectedPath = ExportPathTextBox.Text
                Else

                    ' A missing path only produces a notice. The picker still opens, at its own
                    ' default location.
                    System.Windows.Forms.MessageBox.Show("Unable to find the specified export path.", DatabaseManager.ProductName, Windows.Forms.MessageBoxButtons.OK)

                End If

                ExportFolderBrowserDialog.Description = "Select the place where you want to export the selected report. Then click OK button"
                ' Only an OK result replaces the path; Cancel keeps the current text.
                If ExportFolderBrowserDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    ExportPathTextBox.Text = ExportFolderBrowserDialog.SelectedPath
                End If

            End Using

        Catch ex As Exception

            ' Errors from the picker are logged without telling the user.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DeliveryOptionsPage", "cmdExportBrowse_Click()", ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Fills the export, deliver-when-empty, publish and e-mail controls each time the page is
    ''' initialised. For export and publish, the source depends on whether the report already holds
    ''' a value, on ReportManager.SuppressRefresh, and on ReportManager.IsLoadingGrid, which
    ''' BeforeExit sets True. Depending on that, values come from the report, from the
    ''' server-settings file, or from the default export folder. Setting the check boxes here raises
    ''' their CheckedChanged handlers whenever the value actually changes.
    ''' </summary>
    Private Sub DeliveryOptionsPage_InitializePage(ByVal sender As WizardTypes.ReportPageBase) Handles MyBase.InitializePage

        Dim ds As New DataSet
        Dim dt As New DataTable("ServerParameters")
        Dim strServerSettingsXMLPath As String = ""
        Dim row As DataRow = Nothing
        Dim doesServerSettingsXMLFileExists As Boolean = False
        Dim doesxmlfileexistandcontainsvalue As Boolean = False

        ' Defaults come from ServerSettings.xml in a settings folder under CommonAppDataPath; only
        ' the first row of its ServerParameters table is used.
        strServerSettingsXMLPath = Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml"

        If System.IO.File.Exists(strServerSettingsXMLPath) Then
            doesServerSettingsXMLFileExists = True
            ds.ReadXml(strServerSettingsXMLPath)

            dt = ds.Tables("ServerParameters")

            ' A file without that table, or with an empty table, is treated like a missing file by
            ' every branch below, because both flags must be True.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

                doesxmlfileexistandcontainsvalue = True
                row = dt.Rows(0)

            End If

        End If

        ' The report has no export path yet.
        If ReportManager.CurrentReport.exportPath = "" Then

            If ReportManager.SuppressRefresh = True Then

                If ReportManager.IsLoadingGrid = False Then

                    ' Settings values are used only when both the export path and the format are
                    ' non-empty. Otherwise the default <CommonAppDataPath>\Export folder and the
                    ' first format in the list are shown.
                    If doesServerSettingsXMLFileExists = True And doesxmlfileexistandcontainsvalue = True Then

                        Dim ExportFoldPath As String = ""

                        If row("Export Path").ToString() <> "" And row("Export Format").ToString() <> "" Then
                            ExportPathTextBox.Text = row("Export Path").ToString()
                            ExportFormatComboBox.Text = row("Export Format").ToString()

                        Else
                            ExportFoldPath = ""
                            ExportFoldPath = Pelvera.PELMEDOR.Common.CommonAppDataPath & "\Export"
                            ExportPathTextBox.Text = ExportFoldPath
                            ExportFormatComboBox.SelectedIndex = 0
                        End If

                    Else

                        Dim ExportFoldPath As String = ""

                        ExportFoldPath = Pelvera.PELMEDOR.Common.CommonAppDataPath & "\Export"

                        ExportPathTextBox.Text = ExportFoldPath
                        ExportFormatComboBox.SelectedIndex = 0

                    End If

                    ' Here export is switched on whichever source filled the text.
                    ExportCheckBox.Checked = True

                Else

                    ' While a grid is loading, the check box keeps its current state and the text
                    ' is not refilled.
                    ExportCheckBox.Checked = ExportCheckBox.Checked

                End If

            Else

                ' Without SuppressRefresh, settings values are shown but export stays off. Only
                ' when there is no usable settings row are the default folder and first format
                ' shown with export switched on.
                If ReportManager.IsLoadingGrid = False Then

                    If doesServerSettingsXMLFileExists = True And doesxmlfileexistandcontainsvalue = True Then

                        Dim ExportPaths As String = ""

                        If row("Export Path").ToString() <> "" And row("Export Format").ToString() <> "" Then

                            ExportPathTextBox.Text = row("Export Path").ToString()
                            ExportFormatComboBox.Text = row("Export Format").ToString()
                            ExportCheckBox.Checked = False

                        Else
                            ExportPathTextBox.Text = Pelvera.PELMEDOR.Common.CommonAppDataPath & "\Export"
                            ExportFormatComboBox.SelectedIndex = 0
                            ExportCheckBox.Checked = False

                        End If

                    Else

                        Dim ExportFoldPath As String = ""

                        ExportFoldPath = Pelvera.PELMEDOR.Common.CommonAppDataPath & "\Export"

                        ExportPathTextBox.Text = ExportFoldPath
                        ExportFormatComboBox.SelectedIndex = 0
                        ExportCheckBox.Checked = True
                    End If

                Else

                    ExportCheckBox.Checked = ExportCheckBox.Checked

                End If

            End If

        Else

            ' The report already has an export path; with SuppressRefresh set and no grid loading,
            ' the settings file takes priority over the report's own value.
            If ReportManager.SuppressRefresh = True Then

                If ReportManager.IsLoadingGrid = False Then


                    If doesServerSettingsXMLFileExists = True And doesxmlfileexistandcontainsvalue = True Then


                        Dim ExportFoldPath As String = ""

                        If row("Export Path").ToString() <> "" And row("Export Format").ToString() <> "" Then

                            ExportPathTextBox.Text = row("Export Path").ToString()
                            ExportFormatComboBox.Text = row("Export Format").ToString()
                            ExportCheckBox.Checked = True

                        Else

                            ExportPathTextBox.Text = Pelvera.PELMEDOR.Common.CommonAppDataPath & "\Export"
                            ExportFormatComboBox.SelectedIndex = 0
                            ExportCheckBox.Checked = True
                        End If


                    Else

                        ' Without usable settings, this branch flips the box. When unchecked, it
                        ' fills the default folder and first format and checks the box; when
                        ' checked, it unchecks it and leaves the text as it is.
                        If ExportCheckBox.Checked = False Then


                            ExportPathTextBox.Text = Pelvera.PELMEDOR.Common.CommonAppDataPath & "\Export"
                            ExportFormatComboBox.SelectedIndex = 0
                            ExportCheckBox.Checked = True

                        Else
                            ExportCheckBox.Checked = False
                        End If

                    End If


                Else

                    ' While a grid is loading, the report's saved export path and format are
                    ' restored and export is switched on.
                    ExportCheckBox.Checked = True

                    ExportPathTextBox.Text = ReportManager.CurrentReport.exportPath
                    ExportFormatComboBox.Text = ReportManager.CurrentReport.exportFileFormat

                End If
            Else

                ' Without SuppressRefresh, the report's saved export values always win.
                ExportCheckBox.Checked = True

                ExportPathTextBox.Text = ReportManager.CurrentReport.exportPath
                ExportFormatComboBox.Text = ReportManager.CurrentReport.exportFileFormat

            End If


        End If

        ' The saved value is copied first because setting DeliverWhenEmptyCheckBox.Checked runs
        ' its handler, which immediately rewrites isDeliverExport. Reading the report afterwards
        ' would see that new value instead.
        Dim savedDeliverExport As String = ReportManager.CurrentReport.isDeliverExport
        If ReportManager.SuppressRefresh = True Then
            ' Under SuppressRefresh the box is checked first and the lines below settle the final
            ' state. For example, a saved "No" ends unchecked: checking writes "Yes", then
            ' unchecking writes "No" back.
            DeliverWhenEmptyCheckBox.Checked = True
        End If
        ' With no saved value, delivery of empty reports defaults to on.
        If savedDeliverExport = "" Then

            DeliverWhenEmptyCheckBox.Checked = True

        Else

            ' Any saved value other than "Yes" leaves the box unchecked. "Yes" ends checked
            ' through either inner branch.
            If savedDeliverExport <> "Yes" Then

                DeliverWhenEmptyCheckBox.Checked = False

            Else

                If ReportManager.CurrentReport.isDeliverExport <> "No" Then

                    DeliverWhenEmptyCheckBox.Checked = True

                Else

                    DeliverWhenEmptyCheckBox.Checked = True

                End If

            End If

        End If

        ' The report already has a publish path.
        If ReportManager.CurrentReport.publishPath <> "" Then

            If ReportManager.SuppressRefresh = True Then

                If ReportManager.IsLoadingGrid = False Then

                    ' Under SuppressRefresh with no grid loading, a complete settings row replaces
                    ' the report's publish values.
                    If doesServerSettingsXMLFileExists = True And doesxmlfileexistandcontainsvalue = True Then

                        If row("Publish Path").ToString() <> "" And row("Publish Format").ToString() <> "" Then

                            PublishUrlTextBox.Text = row("Publish Path").ToString()
                            PublishFormatComboBox.Text = row("Publish Format").ToString

                            ' The stored option comes from the settings row's "Publish Option"
                            ' text. Text matching none of the three captions, including empty
                            ' text, selects do-not-overwrite.
                            Me.publishRadioButtonValue = row("Publish Option").ToString()
                            Select Case Me.publishRadioButtonValue
                                Case "Create a new version"
                                    CreateNewVersionRadioButton.Checked = True
                                Case "Overwrite"
                                    OverwriteRadioButton.Checked = True
                                Case "Do not overwrite"
                                    DoNotOverwriteRadioButton.Checked = True
                                Case Else
                                    DoNotOverwriteRadioButton.Checked = True
                            End Select
                            ' The publish box is set last. If its value changes,
                            ' PublishCheckBox_CheckedChanged re-reads the checked radio button and
                            ' replaces publishRadioButtonValue with that button's caption.
                            PublishCheckBox.Checked = True
                        Else
                            ' An incomplete settings row switches publishing off and clears the
                            ' URL, even though the report itself had a path.
                            PublishCheckBox.Checked = False
                            PublishUrlTextBox.Text = ""
                            PublishFormatComboBox.SelectedIndex = 0
                        End If
                    Else

                        PublishCheckBox.Checked = False
                        PublishUrlTextBox.Text = ""
                        PublishFormatComboBox.SelectedIndex = 0
                    End If

                Else
                    ' While a grid is loading, the report's own publish values are restored.
                    If ReportManager.SuppressRefresh = True Then
                        PublishCheckBox.Checked = True
                        PublishUrlTextBox.Text = ReportManager.CurrentReport.publishPath
                        PublishFormatComboBox.Text = ReportManager.CurrentReport.publishFileFormat

                        ' overWriteFilePath is matched against the three captions; any other text
                        ' leaves the radio buttons as they were.
                        If ReportManager.CurrentReport.overWriteFilePath = "Do not overwrite" Then

                            DoNotOverwriteRadioButton.Checked = True

                        Else

                            If ReportManager.CurrentReport.overWriteFilePath = "Overwrite" Then

                                OverwriteRadioButton.Checked = True

                            Else

                                If ReportManager.CurrentReport.overWriteFilePath = "Create a new version" Then

                                    CreateNewVersionRadioButton.Checked = True

                                End If
                            End If
                        End If
                    End If

                End If

            Else
                ' Without SuppressRefresh, the report's saved publish values always win.
                PublishCheckBox.Checked = True
                PublishUrlTextBox.Text = ReportManager.CurrentReport.publishPath
                PublishFormatComboBox.Text = ReportManager.CurrentReport.publishFileFormat

                If ReportManager.CurrentReport.overWriteFilePath = "Do not overwrite" Then

                    DoNotOverwriteRadioButton.Checked = True

                Else

                    If ReportManager.CurrentReport.overWriteFilePath = "Overwrite" Then

                        OverwriteRadioButton.Checked = True

                    Else

                        If ReportManager.CurrentReport.overWriteFilePath = "Create a new version" Then

                            CreateNewVersionRadioButton.Checked = True

                        End If
                    End If
                End If

            End If

        Else

            ' The report has no publish path.
            If ReportManager.CurrentReport.publishPath = "" Then


                If ReportManager.SuppressRefresh = True Then


                    If ReportManager.IsLoadingGrid = False Then


                        ' A complete settings row turns publishing on with its values. With no
                        ' usable settings file, nothing changes on this path.
                        If doesServerSettingsXMLFileExists = True And doesxmlfileexistandcontainsvalue = True Then

                            If row("Publish Path").ToString() <> "" And row("Publish Format").ToString() <> "" Then

                                PublishUrlTextBox.Text = row("Publish Path").ToString()
                                PublishFormatComboBox.Text = row("Publish Format").ToString

                                Me.publishRadioButtonValue = row("Publish Option").ToString()

                                Select Case Me.publishRadioButtonValue
                                    Case "Create a new version"
                                        CreateNewVersionRadioButton.Checked = True
                                    Case "Overwrite"
                                        OverwriteRadioButton.Checked = True
                                    Case "Do not overwrite"
                                        DoNotOverwriteRadioButton.Checked = True
                                    Case Else
                                        DoNotOverwriteRadioButton.Checked = True
                                End Select
                                PublishCheckBox.Checked = True

                            Else

                                PublishUrlTextBox.Text = ""
                                PublishFormatComboBox.SelectedIndex = 0
                                PublishCheckBox.Checked = False

                            End If
                        End If


                    Else

                        ' While a grid is loading, an unchecked box only gets its format reset. A
                        ' checked box is refilled from the report, whose empty publishPath clears
                        ' the URL.
                        If ReportManager.SuppressRefresh = True Then

                            If PublishCheckBox.Checked = False Then

                                PublishFormatComboBox.SelectedIndex = 0


                            Else

                                PublishCheckBox.Checked = True
                                PublishUrlTextBox.Text = ReportManager.CurrentReport.publishPath
                                PublishFormatComboBox.Text = ReportManager.CurrentReport.publishFileFormat

                                If ReportManager.CurrentReport.overWriteFilePath = "Do not overwrite" Then

                                    DoNotOverwriteRadioButton.Checked = True

                                Else

                                    If ReportManager.CurrentReport.overWriteFilePath = "Overwrite" Then

                                        OverwriteRadioButton.Checked = True

                                    Else

                                        If ReportManager.CurrentReport.overWriteFilePath = "Create a new version" Then

                                            CreateNewVersionRadioButton.Checked = True

                                        End If
                                    End If
                                End If

                            End If

                        End If

                    End If
                Else

                    ' Without SuppressRefresh, only the format of an unchecked box is reset.
                    If PublishCheckBox.Checked = False Then

                        PublishFormatComboBox.SelectedIndex = 0

                    End If


                End If

            End If

        End If

        ' Saved recipients switch e-mail on and are written back into the To box one entry at a
        ' time.
        If ReportManager.CurrentReport.eMailRecipients <> "" Then

            EmailCheckBox.Checked = True
            Dim strAddress() As String
            ' A trailing ';' in the saved list yields an empty last entry, which the IsNullOrEmpty
            ' test skips.
            strAddress = ReportManager.CurrentReport.eMailRecipients.Trim.Split(";"c)
            ToAddressTextBox.Text = ""

            For j As Integer = 0 To strAddress.Length - 1

                If Not String.IsNullOrEmpty(strAddress(j)) Then

                    ToAddressTextBox.SelectionFont = New System.Drawing.Font("Arial", 10, FontStyle.Underline)
                    ToAddressTextBox.SelectionColor = System.Drawing.Color.Black
                    ToAddressTextBox.SelectedText = strAddress(j)

                    ToAddressTextBox.SelectionFont = New System.Drawing.Font("Arial", 10, FontStyle.Regular)
                    ToAddressTextBox.SelectionColor = System.Drawing.Color.Black
                    ToAddressTextBox.SelectedText = ";"

                End If

            Next

            ' The saved attachment format is restored with the recipients.
            EmailFormatComboBox.Text = ReportManager.CurrentReport.eMailFileFormat

        Else

            ' With no saved recipients, e-mail is off and the first format is preselected.
            EmailCheckBox.Checked = False
            EmailFormatComboBox.SelectedIndex = 0

        End If


    End Sub

    ''' <summary>
    ''' Shows the report's name and refreshes the printer list before the page is entered.
    ''' </summary>
    Private Sub DeliveryOptionsPage_BeforeEnter(ByVal sender As WizardTypes.ReportPageBase) Handles MyBase.BeforeEnter

        ' Reports loaded from a file show their file name; other reports show their report name.
        If DatabaseManager.ReportLoadedFromFile = False Then

            ReportNameLabel.Text = ReportManager.CurrentReport.reportName

        Else

            ReportNameLabel.Text = ReportManager.CurrentReport.reportFileName

        End If
        Try

            PrinterComboBox.Items.Clear()

            ' Lists every printer installed on the machine.
            For Each strPrinterName As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters

                PrinterComboBox.Items.Add(strPrinterName)
            Next

            ' The first printer is preselected. With no printers installed, Items(0) throws
            ' ArgumentOutOfRangeException; the catch logs it and the list stays empty.
            PrinterComboBox.Text = CStr(PrinterComboBox.Items(0))

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DeliveryOptionsPage", "PublishSettingsPage_BeforeEnter()", ex.Message)
        End Try

    End Sub

    Private Sub SetPageSetupDetails()

        Dim m As New Margins
        Dim ps As New PaperSize
        Dim rng As PrintRange = Nothing
        Dim src As New PaperSource

        Try

        Catch ex As Exception

            ErrorLog.ActiveErrorLogWriter.WriteToLog("DeliveryOptionsPage", "SetPageSetupDetails()", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the controls back into ReportManager.CurrentReport when the page is left, without
    ''' running ValidateInput's checks. Unselected options have their fields cleared.
    ''' </summary>
    Private Sub DeliveryOptionsPage_BeforeExit(ByVal sender As WizardTypes.ReportPageBase) Handles MyBase.BeforeExit

        Dim emailSenderAddress As String
        Dim EmailIDStr As String
        Dim smtpServerName As String

        Try

            'If Export Option is selected
            If ExportCheckBox.Checked = True Then

                ' Unlike ValidateInput, the export path and publish URL are stored trimmed here.
                ReportManager.CurrentReport.exportPath = Trim(ExportPathTextBox.Text)
                ReportManager.CurrentReport.exportFileFormat = ExportFormatComboBox.Text

            Else

                ReportManager.CurrentReport.exportPath = ""
                ReportManager.CurrentReport.exportFileFormat = ""

            End If

            ' The same "Yes"/"No" strings are stored as in ValidateInput.
            If DeliverWhenEmptyCheckBox.Checked = True Then

                ReportManager.CurrentReport.isDeliverExport = "Yes"
            Else

                ReportManager.CurrentReport.isDeliverExport = "No"

            End If

            'If Publish Option is Selected
            If PublishCheckBox.Checked = True Then

                ReportManager.CurrentReport.publishPath = Trim(PublishUrlTextBox.Text)
                ReportManager.CurrentReport.publishFileFormat = PublishFormatComboBox.Text
                ReportManager.CurrentReport.overWriteFilePath = publishRadioButtonValue

            Else

                ReportManager.CurrentReport.publishPath = ""
                ReportManager.CurrentReport.publishFileFormat = ""
                ReportManager.CurrentReport.overWriteFilePath = ""

            End If

            ' Setting IsLoadingGrid here makes the next InitializePage restore export and publish
            ' values from the report rather than from the settings file. It comes before the
            ' e-mail block, so the early Exit Sub below cannot skip it.
            ReportManager.IsLoadingGrid = True

            'If E-mail option is selected
            If EmailCheckBox.Checked = True Then

                smtpServerName = ""
                emailSenderAddress = ""
                EmailIDStr = ""

                ' As in ValidateInput, this call is relied on to fill smtpServerName and
                ' emailSenderAddress.
                Common.GetServerSettingsfromXML("", "", "", "", "", "", "", "", "", "", "", 2, New Date(432000000000L), False, smtpServerName, emailSenderAddress, "", "", "")

                ' If any entry fails to resolve, the whole stored recipient list becomes empty,
                ' even though the valid entries had been joined.
                If Not GetAndValidateEmailAddress(ToAddressTextBox, EmailIDStr) Then

                    EmailIDStr = ""

                End If


                ReportManager.CurrentReport.eMailSender = smtpServerName
                ReportManager.CurrentReport.eMailRecipients = EmailIDStr
                ReportManager.CurrentReport.eMailFileFormat = Trim(EmailFormatComboBox.Text)
                ReportManager.CurrentReport.eMailTextBodyContent = emailSenderAddress
                ReportManager.CurrentReport.eMailHtmlBodyContent = ""

                ' Default subject and message are applied only when the report has none.
                If ReportManager.CurrentReport.EmailSubjectContent = "" Then ReportManager.CurrentReport.EmailSubjectContent = "Report generated by SharePoint Farm Reporter"
                If ReportManager.CurrentReport.EmailMessageContent = "" Then ReportManager.CurrentReport.EmailMessageContent = "Please find the attached report generated by SharePoint Farm Reporter."

                ' All report fields are already written before this warning, so the values are
                ' kept even without an SMTP server name.
                If smtpServerName = "" Then

                    MessageBox.Show("SMTP Server name has not been set for e-mailing reports. Reports will not be e-mailed unless a valid SMTP server and Sender e-mail address is provided in e-mail settings." & vbNewLine & vbNewLine & "Go to Tools menu and click Email Settings to specify the SMTP Server name and Sender e-mail address.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)

                    Exit Sub
                End If


            Else

                ' Deselecting e-mail clears every e-mail field, including the message text, and
                ' turns off isDeliverEmail.
                ReportManager.CurrentReport.eMailSender = ""
                ReportManager.CurrentReport.eMailFileFormat = ""
                ReportManager.CurrentReport.eMailTextBodyContent = ""
                ReportManager.CurrentReport.eMailRecipients = ""
                ReportManager.CurrentReport.EmailSubjectContent = ""
                ReportManager.CurrentReport.eMailHtmlBodyContent = ""
                ReportManager.CurrentReport.EmailMessageContent = ""
                ReportManager.CurrentReport.isDeliverEmail = False


            End If

        Catch ex As Exception

            ' Errors while leaving the page are logged and do not stop navigation.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DeliveryOptionsPage", "exitbeforeDeliveryopyion", ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Puts the default export folder and first format in place when the page loads.
    ''' </summary>
    Private Sub DeliveryOptionsPage_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        SetExportPath()

    End Sub

    ''' <summary>
    ''' Checks a ';'-separated address string with plain string tests, using no regular expression
    ''' or directory lookup. The first bad entry triggers a message box and an immediate False
    ''' return. True comes back only when every entry passes.
    ''' </summary>
    Public Shared Function ValidateEmailAddresses(ByVal strAddress As String, Optional ByVal validateStringAddress As Boolean = False) As Boolean

        Dim isValid As Boolean = False
        Dim mailSplit As String = "", i As Integer
        Dim addresses() As String = Nothing, s() As String, mailSplitAddress() As String, str As String
        Dim seperators As Char()

        ' Without ';', the whole string is treated as one entry. With ';', a trailing separator
        ' leaves an empty last entry, and that entry fails the '@' test below.
        If strAddress.Contains(";") Then
            seperators = New Char() {";"c}
            addresses = strAddress.Split(seperators)
        Else
            ' Array.Resize on Nothing creates a one-element array to hold the single entry.
            Array.Resize(addresses, 1)
            addresses(0) = strAddress
        End If

        For Each mailSplit In addresses

            ' Every entry must contain '@'.
            If mailSplit.Contains("@") Then

                seperators = New Char() {"@"c}
                s = mailSplit.Split(seperators)
                i = 0
                If s.Length <= 2 Then
                    For Each str In s
                        ' Both sides of the '@' must be non-empty, so "@corp.com" and "ann@" are
                        ' rejected.
                        If str = "" Then
                            isValid = False
                            MessageBox.Show("Invalid E-mail address format-'" & mailSplit & "'", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Return isValid
                        Else
                            If i = 1 Then
                                If str.Contains(".") Then
                                    seperators = New Char() {"."c}
                                    mailSplitAddress = str.Split(seperators)

                                    If mailSplitAddress(0).ToString = "" Or mailSplitAddress(1).ToString = "" Then
                                        isValid = False
                                        MessageBox.Show("Invalid E-mail address format-'" & mailSplit & "'", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                        Return isValid
                                    Else
                                        isValid = True
                                    End If

                                Else
                                    isValid = False
                                    MessageBox.Show("Invalid E-mail address format-'" & mailSplit & "'", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    Return isValid
                                End If
                            End If
                        End If
                        i = i + 1
                    Next
                Else
                    isValid = False
                    MessageBox.Show("Invalid E-mail address format-'" & mailSplit & "'", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return isValid
                End If
            Else
                isValid = False
                MessageBox.Show("Invalid E-mail address format-'" & mailSplit & "'", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)

                Return isValid
            End If
        Next

        ' isValid becomes True only in the domain test, which every accepted entry reaches.
        Return isValid

    End Function

    ''' <summary>
    ''' Ensures the default &lt;CommonAppDataPath&gt;\Export folder exists and shows it with the
    ''' first format in the list.
    ''' </summary>
    Private Sub SetExportPath()

        Try

            Dim ExportFoldPath = ""

            ExportFoldPath = Pelvera.PELMEDOR.Common.CommonAppDataPath & "\Export"


            ' The folder is created when missing. If creation throws, the error is logged and the
            ' text box is left unchanged.
            If System.IO.Directory.Exists(ExportFoldPath) = False Then
                System.IO.Directory.CreateDirectory(ExportFoldPath)
            End If


            ' The check is repeated so the text box is only filled when the folder really exists.
            If System.IO.Directory.Exists(ExportFoldPath) = True Then

                ExportPathTextBox.Text = ExportFoldPath
                ExportFormatComboBox.SelectedIndex = 0

            End If

        Catch ex As Exception

            ErrorLog.ActiveErrorLogWriter.WriteToLog("DeliveryOptionsPage", "SetExportPath()", ex.Message)

        End Try

    End Sub


    Private Sub PublishUrlBrowseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PublishUrlBrowseButton.Click
        SelectFolderfrom_ARK(New TreeNodeData() With {.Value = "LIST", .Level = 3})
    End Sub

    ''' <summary>
    ''' Shows ConnectForm modally. On OK, its SelectedTarget becomes the publish URL; on any other
    ''' result the URL is left unchanged. The form is disposed in both branches.
    ''' </summary>
    Private Overloads Sub SelectFolderfrom_ARK(ByVal DLGActivating_Class As TreeNodeData)

        Dim frm As New ConnectForm(DLGActivating_Class)

        frm.ShowDialog()

        If frm.DialogResult = Windows.Forms.DialogResult.OK Then

            PublishUrlTextBox.Text = frm.SelectedTarget

            frm.Close()

            frm.Dispose()

            frm = Nothing

        Else

            frm.Dispose()

        End If

    End Sub

    ''' <summary>
    ''' The e-mail panel follows its check box, and ApplyToButton is disabled only when none of the
    ''' three delivery boxes is checked.
    ''' </summary>
    Private Sub EmailCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EmailCheckBox.CheckedChanged

        If EmailCheckBox.Checked = True Then
            EmailPanel.Enabled = True
            ApplyToButton.Enabled = True

        Else
            EmailPanel.Enabled = False
            'btn Apply To
            If ExportCheckBox.Checked = False And PublishCheckBox.Checked = False Then
                ApplyToButton.Enabled = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Opens the recipient picker and rebuilds the To box from the report's recipient list when it
    ''' returns OK.
    ''' </summary>
    Private Sub SettingsButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SettingsButton.Click

        ' The current To text goes into the report's recipient field before the picker opens.
        ' After OK, the box is rebuilt from that same field.
        ReportManager.CurrentReport.eMailRecipients = Trim(ToAddressTextBox.Text)

        Dim recipientDialog As New RecipientPickerDialog()

        recipientDialog.ShowDialog()


        If recipientDialog.DialogResult = Windows.Forms.DialogResult.OK Then

            ' The box is cleared so the insertions below append in order from the start.
            ToAddressTextBox.Text = ""

            Dim strAddress() As String
            strAddress = ReportManager.CurrentReport.eMailRecipients.Trim.Split(";"c)


            For j As Integer = 0 To strAddress.Length - 1

                ToAddressTextBox.SelectionFont = New System.Drawing.Font("Arial", 10, FontStyle.Underline)
                ToAddressTextBox.SelectionColor = System.Drawing.Color.Black
                ToAddressTextBox.SelectedText = strAddress(j)

                ToAddressTextBox.SelectionFont = New System.Drawing.Font("Arial", 10, FontStyle.Regular)
                ToAddressTextBox.SelectionColor = System.Drawing.Color.Black
                ToAddressTextBox.SelectedText = ";"

            Next

            If Not String.IsNullOrEmpty(ToAddressTextBox.Text.Trim) Then

                If ToAddressTextBox.Text.EndsWith(";") Then

                    ' Only one trailing ';' is removed.
                    ToAddressTextBox.Text = ToAddressTextBox.Text.Remove(ToAddressTextBox.Text.Length - 1)

                End If

            End If

        End If


        ' The picker is disposed whatever its result.
        recipientDialog.Dispose()
        recipientDialog = Nothing

    End Sub


    ''' <summary>
    ''' Asks the directory helper to resolve the names typed in the To box in place. The helper logs
    ''' to a file under CommonAppDataPath\log.
    ''' </summary>
    Private Sub CheckNamesButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckNamesButton.Click


        Dim activeDirectoryObj As Pelvera.DirectoryServices.ActiveDirectory

        Try

            activeDirectoryObj = New Pelvera.DirectoryServices.ActiveDirectory("SharePoint Farm Reporter", "SharePoint Farm Reporter", Pelvera.PELMEDOR.Common.CommonAppDataPath & "\log\sharepointfarmreportererrorlog.txt")

            activeDirectoryObj.GetDisplayNames(Me.ToAddressTextBox)

        Catch ex As Exception

            ' Lookup errors are logged without a message to the user.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CustomizeEmailSettings", "ToCheckNamesButton_Click()", ex.Message)

        Finally

            activeDirectoryObj = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Inserts one recipient at the To box's caret or current selection, followed by ';'. Resolved
    ''' names are underlined in black and recorded in the shared Common.EmailRecipients map;
    ''' unresolved names are shown in red. An empty name adds nothing.
    ''' </summary>
    Public Sub AddRecipientToTextBox(ByVal activeDirectoryUserName As String, ByVal isUserAddableToAddressTextbox As Boolean, Optional ByVal actualEmailAddress As String = "")

        If Not String.IsNullOrEmpty(activeDirectoryUserName) Then

            If isUserAddableToAddressTextbox = True Then

                ' Only names not yet in the map are added, so the first address stored for a name
                ' is kept.
                If Not Common.EmailRecipients.ContainsKey(activeDirectoryUserName) Then

                    Common.EmailRecipients.Add(activeDirectoryUserName, actualEmailAddress)

                End If

                ' The name is underlined, then the style switches back to regular so the separator
                ' and any later typing are not underlined.
                ToAddressTextBox.SelectionFont = New System.Drawing.Font("Arial", 10, FontStyle.Underline)
                ToAddressTextBox.SelectionColor = System.Drawing.Color.Black
                ToAddressTextBox.SelectedText = activeDirectoryUserName
                ToAddressTextBox.SelectionFont = New System.Drawing.Font("Arial", 10, FontStyle.Regular)
                ToAddressTextBox.SelectionColor = System.Drawing.Color.Black
                ToAddressTextBox.SelectedText = ";"

            Else

                ' The font is left as it is, and the colour stays red for the separator too, until
                ' ToAddressTextBox_KeyPress or another insertion resets it.
                ToAddressTextBox.SelectionColor = Drawing.Color.Red
                ToAddressTextBox.SelectedText = activeDirectoryUserName
                ToAddressTextBox.SelectedText = ";"

            End If

        End If


    End Sub

    ''' <summary>
    ''' Returns the To box entries with duplicates removed, sorted and joined with ';'. For example,
    ''' "bob;ann;bob" becomes "ann;bob". An exception returns whatever had been built so far.
    ''' </summary>
    Private Function GetUniqueAddresses() As String

        Dim outputstring = ""
        Dim strTo() As String
        Dim i As Integer

        Try

            strTo = Me.ToAddressTextBox.Text.Trim.Split(";"c)
            ' Sorting places equal entries next to each other, so comparing each entry with the
            ' previous one is enough to drop repeats.
            Array.Sort(strTo)

            For i = 0 To strTo.Length - 1
                If i = 0 Then
                    outputstring = strTo(0) & ";"
                Else
                    If strTo(i - 1) <> strTo(i) Then
                        outputstring = outputstring & strTo(i) & ";"
                    End If

                End If

            Next

            ' The trailing separator added with the last kept entry is removed.
            If outputstring.EndsWith(";") Then
                outputstring = outputstring.Remove(outputstring.Length - 1)
            End If

        Catch ex As Exception

            ErrorLog.ActiveErrorLogWriter.WriteToLog("EmailSettings", "getUniqueAddresses()", ex.Message)

        End Try

        Return outputstring

    End Function

    ''' <summary>
    ''' Looks up each ';'-separated name or address in Active Directory and writes the matches into
    ''' the To box. A single match is added directly, an exact name match among several is added
    ''' directly, and other cases ask the user through CheckNamesDialog. It returns the accepted
    ''' names joined with ';', or "" on any exception.
    ''' </summary>
    Public Function RetrieveActiveDirectoryUsers2(ByVal eMailIDString As String) As String
        Dim activeDirectoryUserName As String = ""
        Dim conADusers As OleDb.OleDbConnection = Nothing
        Try

            Dim conString As String
            Dim da As OleDb.OleDbDataAdapter
            Dim ds As DataSet
            Dim theTable As DataTable
            Dim separator As Char = ";"c
            Dim obj As Object
            Dim SelectedUser As String = ""
            Dim adaccountemailid As String = ""
            Dim query As String
            Dim rootDomainName As String
            Dim concatenatednames As String = ""
            Dim duplicateAddress As Boolean
            Dim checkNames As CheckNamesDialog

            ' The ADsDSOObject OLE DB provider lets SQL-style SELECT statements run against Active
            ' Directory.
            conString = "Provider=ADsDSOObject;Data Source=Active Directory Provider"

            conADusers = New OleDb.OleDbConnection(conString)

            conADusers.Open()

            obj = GetObject("LDAP://RootDSE")

            rootDomainName = obj.Get("RootDomainNamingContext")

            rootDomainName = "LDAP://" & rootDomainName


            If Not String.IsNullOrEmpty(eMailIDString) Then


                ' Each entry is trimmed, and empty entries are skipped.
                For Each strUserName As String In eMailIDString.Split(separator)

                    SelectedUser = ""
                    adaccountemailid = ""
                    concatenatednames = ""
                    duplicateAddress = True
                    strUserName = Trim(strUserName)

                    If Not String.IsNullOrEmpty(strUserName) Then


                        If strUserName.Contains("@") Then


                            ' Entries with '@' are matched against mail, others against Name, both
                            ' as prefix matches through the trailing '*'. Single quotes are
                            ' doubled, so o'neil is searched as 'o''neil*'.
                            query = "Select Name,mail from '" + rootDomainName + "' where objectcategory ='user' and objectclass='user' and mail='" & strUserName.Replace("'", "''") & "*'"
                        Else


                            query = "Select Name,mail from '" + rootDomainName + "' where objectcategory ='user' and objectclass='user' and Name='" & strUserName.Replace("'", "''") & "*'"
                        End If


                        da = New OleDb.OleDbDataAdapter(query, conADusers)

                        ds = New DataSet
                        da.Fill(ds, "ADUsers")
                        ' Closing the connection here does not break later iterations, because a
                        ' DataAdapter's Fill opens a closed connection itself and closes it again
                        ' afterwards.
                        conADusers.Close()

                        theTable = ds.Tables("ADUsers")


                        ' A match found before any entry has been gathered clears the whole To box.
                        ' The matched names are then added back through AddRecipientToTextBox.
                        If theTable.Rows.Count > 0 And activeDirectoryUserName = "" Then

                            Me.ToAddressTextBox.Text = ""

                        End If


                        ' Exactly one match is added as resolved, with the row's first column
                        ' passed as its address.
                        If theTable.Rows.Count > 0 And theTable.Rows.Count < 2 Then


                            For Each row As DataRow In theTable.Rows

                                adaccountemailid = row(0).ToString()

                                If Not String.IsNullOrEmpty(adaccountemailid) Then

                                    SelectedUser = row("Name")
                                    Me.AddRecipientToTextBox(SelectedUser, True, adaccountemailid)

                                End If

                            Next

                        Else

                            If theTable.Rows.Count >= 2 Then

                                ' With several matches, the first row's "Name [first column]"
                                ' becomes the fallback selection.
                                SelectedUser = theTable.Rows(0)("Name") & " " & "[" & theTable.Rows(0)(0) & "]"

                                For Each rows As DataRow In theTable.Rows

                                    adaccountemailid = rows(0).ToString()

                                    ' A row whose Name equals the typed text exactly is accepted
                                    ' at once, and the candidate list is abandoned.
                                    If rows("Name").ToString = strUserName Then

                                        duplicateAddress = False
                                        Me.AddRecipientToTextBox(strUserName, True, adaccountemailid)

                                        Exit For

                                    End If

                                    If Not String.IsNullOrEmpty(adaccountemailid) Then

                                        ' Other rows with a non-empty first column are collected
                                        ' as "Name [first column]" candidates separated by ';'.
                                        concatenatednames = concatenatednames & rows("Name") & " " & "[" & rows(0) & "]" & ";"

                                    End If

                                Next

                                If concatenatednames.EndsWith(";") Then
                                    concatenatednames = concatenatednames.Remove(concatenatednames.Length - 1, 1)
                                End If

                            Else

                                SelectedUser = strUserName

                            End If

                        End If

                        ' duplicateAddress stays True unless an exact name match was accepted
                        ' above.
                        If duplicateAddress = True Then

                            ' And binds tighter than Or, so the dialog opens either when there are
                            ' at least two rows and at least two candidates, or when nothing
                            ' matched. For example, "ann" matching "Ann Lee" and "Anna Ray" with
                            ' no exact match opens the dialog with both candidates.
                            If theTable.Rows.Count >= 2 And concatenatednames.Contains(";") Or theTable.Rows.Count = 0 Then

                                ' With no matches, the dialog receives an empty candidate list and
                                ' the typed text.
                                checkNames = New CheckNamesDialog(concatenatednames, strUserName)

                                checkNames.ShowDialog()

                                If checkNames.DialogResult = Windows.Forms.DialogResult.OK Then

                                    ' Choosing a replacement adds it as resolved and appends it to
                                    ' the returned names.
                                    If checkNames.ChangeToOptionSelected Then

                                        SelectedUser = checkNames.SelectedUserName

                                        activeDirectoryUserName = activeDirectoryUserName & SelectedUser & ";"
                                        Me.AddRecipientToTextBox(SelectedUser, True)

                                    Else

                                        activeDirectoryUserName = activeDirectoryUserName
                                        ' Otherwise the shared deleteNameFromTextBox flag is set
                                        ' and nothing is appended for this entry.
                                        Common.deleteNameFromTextBox = True

                                    End If

                                    checkNames.SelectedUserName = ""

                                    concatenatednames = ""

                                    checkNames.Dispose()
                                    checkNames = Nothing

                                Else

                                    ' Closing the dialog without OK keeps the typed text, shown in
                                    ' red as unresolved, and appends it to the returned names.
                                    SelectedUser = strUserName

                                    activeDirectoryUserName = activeDirectoryUserName & SelectedUser & ";"
                                    Me.AddRecipientToTextBox(SelectedUser, False)
                                    checkNames.Dispose()

                                End If

                            Else

                                ' Single matches, and multiple matches with fewer than two
                                ' candidates, append SelectedUser without showing the dialog.
                                activeDirectoryUserName = activeDirectoryUserName & SelectedUser & ";"

                            End If

                        Else

                            ' An exact match appends the typed text itself.
                            concatenatednames = ""
                            SelectedUser = strUserName
                            activeDirectoryUserName = activeDirectoryUserName & SelectedUser & ";"

                        End If

                        ds = Nothing

                        theTable = Nothing

                    End If

                Next

                ' The separator after the last accepted name is removed.
                If Not String.IsNullOrEmpty(activeDirectoryUserName) Then

                    If activeDirectoryUserName.EndsWith(";") Then

                        activeDirectoryUserName = activeDirectoryUserName.Remove(activeDirectoryUserName.Length - 1, 1)

                    End If

                End If

            End If

        Catch ex As Exception

            ' Any failure, such as no reachable directory, discards the names gathered so far.
            activeDirectoryUserName = ""

            ErrorLog.ActiveErrorLogWriter.WriteToLog("EmailSettings", "RetrieveActiveDirectoryUsers()", ex.Message)

        Finally
            ' The connection is closed even when the lookup fails part way.
            If conADusers IsNot Nothing Then conADusers.Close()
        End Try

        Return activeDirectoryUserName

    End Function

    ''' <summary>
    ''' KeyPress runs before the typed character is inserted. Resetting the selection style here
    ''' keeps new typing from inheriting the underline or red colour of the entry just before the
    ''' caret.
    ''' </summary>
    Private Sub ToAddressTextBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles ToAddressTextBox.KeyPress

        ToAddressTextBox.SelectionFont = New System.Drawing.Font("Arial", 10, FontStyle.Regular)
        ToAddressTextBox.SelectionColor = System.Drawing.Color.Black

    End Sub

    Public Function GetAndValidateEmailAddress(ByVal rtb As Windows.Forms.RichTextBox, ByRef resolvedAddresses As String) As Boolean

        Dim blnSuccess As Boolean = False
        Dim i As Integer
        Dim emailValidationObj As Pelvera.DirectoryServices.ActiveDirectory
        Dim addressText As String
        Dim strAddresses(-1) As String

        addressText = ""

        Try

            addressText = Trim(rtb.Text)

            If addressText.EndsWith(";") Then
                addressText = addressText.Remove(addressText.Length - 1)
            End If

            If Not String.IsNullOrEmpty(addressText) Then

                strAddresses = addressText.Split(";"c)
                For i = 0 To strAddresses.GetUpperBound(0)
                    ' resolvedAddresses is reused as scratch space for each entry and reset on
                    ' every pass.
                    resolvedAddresses = ""
                    If Not String.IsNullOrEmpty(strAddresses(i)) Then

                        ' An entry that already matches the address pattern is kept as is, after
                        ' trimming. Any other entry is passed, trimmed, to the directory helper,
                        ' which is expected to write the matching address into resolvedAddresses.
                        If IsValidMailAddress(strAddresses(i)) Then
                            resolvedAddresses = strAddresses(i).Trim
                        Else

                            emailValidationObj = New Pelvera.DirectoryServices.ActiveDirectory("SharePoint Farm Reporter", "SharePoint Farm Reporter", Pelvera.PELMEDOR.Common.CommonAppDataPath & "\log\sharepointfarmreportererrorlog.txt")
                            emailValidationObj.GetEMailAddressForADObjects(strAddresses(i).Trim, resolvedAddresses)

                        End If

                        strAddresses(i) = resolvedAddresses

                    Else

                        strAddresses(i) = String.Empty

                    End If

                    ' A lookup that returns nothing, or returns an invalid address, blanks the
                    ' entry. The blank later makes the method return False.
                    If Not IsValidMailAddress(strAddresses(i)) Then
                        strAddresses(i) = String.Empty
                    End If
                Next

                ' Success is only provisional here; any blank entry in the joining loop turns it
                ' back to False.
                blnSuccess = True

            Else

                blnSuccess = False
            End If

            ' The scratch value is cleared so the joined result can be built from scratch.
            resolvedAddresses = ""


            ' Non-blank entries are joined with ';', and each blank entry turns the result False.
            For i = 0 To strAddresses.GetUpperBound(0)
                If String.IsNullOrEmpty(strAddresses(i)) Then
                    blnSuccess = False
                Else
                    If i = 0 Then
                        resolvedAddresses = resolvedAddresses + strAddresses(i)
                    Else
                        resolvedAddresses = resolvedAddresses + ";" + strAddresses(i)
                    End If
                End If
            Next

        Catch ex As Exception

            ErrorLog.ActiveErrorLogWriter.WriteToLog("EmailSettings", "GetAndValidateEmailAddress", ex.Message)
            resolvedAddresses = ""

        Finally

            ' The return value is assigned in Finally. A caught exception therefore still returns
            ' the flag reached so far, with resolvedAddresses emptied.
            GetAndValidateEmailAddress = blnSuccess

        End Try

    End Function

    ''' <summary>
    ''' Tests one address against a regular expression. Any exception, including the
    ''' ArgumentNullException Regex.IsMatch raises for Nothing, is logged and gives False.
    ''' </summary>
    Public Function IsValidMailAddress(ByVal strAddress As String) As Boolean

        Dim isValid As Boolean = False

        Try

            isValid = Regex.IsMatch(strAddress, "^(?(" & ControlChars.Quote & ")(" & ControlChars.Quote & ".+?" & ControlChars.Quote & "@)|(([0-9a-zA-Z]((\.(?!\.))|[-!#\$%&'\*\+/=\?\^`\{\}\|~\w])*)(?<=[0-9a-zA-Z])@))(?(\[)(\[(\d{1,3}\.){3}\d{1,3}\])|(([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,6}))$")

        Catch ex As Exception

            ErrorLog.ActiveErrorLogWriter.WriteToLog("EmailSettings", "IsValidMailAddress", ex.Message)
            isValid = False

        Finally

            IsValidMailAddress = isValid

        End Try

    End Function

    ''' <summary>
    ''' The choice is written into the report as "Yes" or "No" on every change, not only when the
    ''' page is left. This is why InitializePage saves the old value before setting the box.
    ''' </summary>
    Private Sub DeliverWhenEmptyCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeliverWhenEmptyCheckBox.CheckedChanged

        If DeliverWhenEmptyCheckBox.Checked = True Then

            ReportManager.CurrentReport.isDeliverExport = "Yes"
        Else

            ReportManager.CurrentReport.isDeliverExport = "No"

        End If

    End Sub
End Class
