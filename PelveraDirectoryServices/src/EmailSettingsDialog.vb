''' <summary>
''' The interactive mail dialog that Mailer.ShowEmailDialog fills and shows: the user enters the
''' SMTP server, sender, recipients, subject, text and attachment format; Send exports the report
''' and mails it through a Mailer with these values. OK is returned only when the mail was sent.
''' </summary>
Public Class EmailSettingsDialog
    Inherits Form

    ''' <summary>
    ''' The caller fills these before showing the dialog. Only SMTPServerName and FromAddress are
    ''' written back, after a successful send; the rest are passed through to the Mailer.
    ''' </summary>
    Public Property IsevalPeriod As Boolean
    Public Property EValRecordCount As Integer
    Public Property ErrorLogFileName As String
    Public Property ExportPath As String
    Public Property ReportName As String
    Public Property ProductLongName As String
    Public Property ProductShortName As String
    Public Property ProductShortVersion As String
    Public Property SMTPServerName As String
    Public Property FromAddress As String
    Public Property ReportHeaders As List(Of MailHeader)
    Public Property exportQuery As String
    Public Property AuthenticationMode As Pelvera.ReportServices.mGlob.AuthenticationMode
    Public Property DatabaseName As String
    Public Property errorMessage As String
    Public Property sqlserverName As String
    Public Property sqluserName As String
    Public Property sqluserpassword As String
    Public Property IsMDBDatabase As Boolean
    Public Property MDBFileName As String

    Friend ServerTextBox As New TextBox
    Friend FromTextBox As New TextBox
    Friend ToTextBox As New TextBox
    Friend SubjectTextBox As New TextBox
    Friend BodyTextBox As New TextBox With {.Multiline = True, .Height = 80, .ScrollBars = ScrollBars.Vertical}
    Friend FormatComboBox As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Friend ZipCheckBox As New CheckBox With {.Text = "Compress the attachment (zip)", .AutoSize = True}
    Friend WithEvents SendButton As New Button With {.Text = "Send"}
    ''' <summary>
    ''' Its DialogResult closes the modal dialog with Cancel without a click handler, and
    ''' CancelButton below also maps Esc to it.
    ''' </summary>
    Friend CancelMailButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Text = "E-mail Report"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(420, 330)
        FormatComboBox.Items.AddRange(New Object() {"HTML", "CSV", "XLSX"})
        ' Index 0 makes HTML the default, and the selected text itself is passed to the Mailer as
        ' the attachment format.
        FormatComboBox.SelectedIndex = 0
        Dim y As Integer = 10
        ' Items alternate between label text and control. A string becomes a label on the current
        ' row, and only a control moves y down, by its height plus 8, so each label shares the row
        ' of the control after it; the 80 pixel message box, for example, advances y by 88.
        For Each item In New Object() {"SMTP server:", ServerTextBox, "From:", FromTextBox, "To:", ToTextBox, "Subject:", SubjectTextBox, "Message:", BodyTextBox, "Attach as:", FormatComboBox}
            If TypeOf item Is String Then
                ' The label sits 3 pixels lower so it lines up with the text inside the control
                ' beside it.
                Controls.Add(New Label With {.Text = item, .Location = New Point(10, y + 3), .AutoSize = True})
            Else
                item.Location = New Point(100, y)
                item.Width = 305
                Controls.Add(item)
                y += item.Height + 8
            End If
        Next
        ' The check box takes the row below the last control, and the buttons go 30 pixels lower.
        ZipCheckBox.Location = New Point(100, y)
        SendButton.Location = New Point(245, y + 30)
        CancelMailButton.Location = New Point(330, y + 30)
        Controls.AddRange(New Control() {ZipCheckBox, SendButton, CancelMailButton})
        AcceptButton = SendButton
        CancelButton = CancelMailButton
    End Sub

    ''' <summary>
    ''' The properties are assigned after construction, so they are copied into the boxes here, when
    ''' the form loads, and not in the constructor. The subject starts as the report name.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ServerTextBox.Text = SMTPServerName
        FromTextBox.Text = FromAddress
        SubjectTextBox.Text = ReportName
    End Sub

    Private Sub SendButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SendButton.Click
        Dim server As String = ServerTextBox.Text.Trim()
        Dim senderAddress As String = FromTextBox.Text.Trim()
        Dim status As String = String.Empty
        Dim result As EMailStaus
        ' Returning without setting DialogResult keeps the dialog open so the user can correct the
        ' input.
        If server = "" OrElse senderAddress = "" OrElse ToTextBox.Text.Trim() = "" Then
            MessageBox.Show("Enter the SMTP server, the sender and at least one recipient.", ProductShortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        ' A recipient that is not a mail address is looked up on the directory server.
        Dim directory As New ActiveDirectory(ProductLongName, ProductShortName, ErrorLogFileName)
        Dim recipients As New List(Of String)
        ' Recipients are separated by ';'. Blank entries, such as those from a trailing ';', are
        ' skipped, and the first entry that is neither a mail address nor resolved by the
        ' directory stops the whole send.
        For Each entry As String In ToTextBox.Text.Split(";"c)
            Dim address As String = entry.Trim()
            ' When the lookup returns True, the value left in address is what gets added to the
            ' list.
            If address <> "" AndAlso Not Common.IsValidMailAddress(address) AndAlso Not directory.GetEMailAddressForADObjects(entry.Trim(), address) Then
                MessageBox.Show("The recipient '" & entry.Trim() & "' could not be resolved.", ProductShortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If
            If address <> "" Then recipients.Add(address)
        Next
        ' A new Mailer is built for each send, using the trimmed server and sender from the form
        ' rather than the properties.
        Dim objMailer As New Mailer(ProductLongName, ProductShortName, ProductShortVersion, ReportName, ExportPath, ErrorLogFileName, IsevalPeriod, EValRecordCount, server, senderAddress)
        ' Headers are optional; Nothing means the mail carries no report headers.
        If ReportHeaders IsNot Nothing Then
            For Each header As MailHeader In ReportHeaders
                objMailer.AddReportHeader(header.Header_Name, header.Header_Value)
            Next
        End If
        Cursor = Cursors.WaitCursor
        ' Chooses where the exported report's data comes from: an MDB file, or SQL Server with the
        ' given authentication and credentials. Both branches receive the resolved recipients
        ' rejoined with ';' and fill status.
        If IsMDBDatabase Then
            result = objMailer.SendMailInScheduleModeUsingMDB(String.Join(";", recipients), SubjectTextBox.Text, BodyTextBox.Text, FormatComboBox.Text, ZipCheckBox.Checked, exportQuery, MDBFileName, status)
        Else
            result = objMailer.SendMailInScheduleMode(String.Join(";", recipients), SubjectTextBox.Text, BodyTextBox.Text, FormatComboBox.Text, ZipCheckBox.Checked, exportQuery, AuthenticationMode, DatabaseName, sqlserverName, sqluserName, sqluserpassword, errorMessage, status)
        End If
        Cursor = Cursors.Default
        ' Only on success are the server and sender stored back for the caller and OK set, which
        ' closes the modal dialog. Otherwise the dialog stays open and shows status.
        If result = EMailStaus.Success Then
            SMTPServerName = server
            FromAddress = senderAddress
            DialogResult = DialogResult.OK
        Else
            MessageBox.Show("The mail was not sent. Check the SMTP server and the addresses." & vbCrLf & status, ProductShortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub
End Class
