''' <summary>
''' The E-mail page of the settings dialog: the SMTP server and the sender address that reports
''' are mailed with. Filled from ServerSettings.xml; the dialog writes what Save keeps there and
''' into ReportExportSettings.xml.
''' </summary>
Public Class EmailServerSettingsView
    Inherits SettingsPageView

    Private ReadOnly mailSettings As EmailSettings
    Friend ReadOnly SmtpServerBox As New TextBox With {.Name = "txtSMTPServerName"}
    Friend ReadOnly SenderAddressBox As New TextBox With {.Name = "txtSenderAddress"}

    Friend Sub New(ByVal viewName As String, ByRef settings As EmailSettings)
        MyBase.New(viewName)
        mailSettings = settings
        AddRow("SMTP server name:", SmtpServerBox)
        AddRow("Sender e-mail address:", SenderAddressBox)
    End Sub

    Public Overrides Sub Load()
        LoadPage(AddressOf FillPage)
    End Sub

    Private Sub FillPage()
        Dim smtpServerName As String = "", senderAddress As String = ""
        Common.GetEmailSettings(smtpServerName, senderAddress)
        SmtpServerBox.Text = smtpServerName
        SenderAddressBox.Text = senderAddress
    End Sub

    Public Overrides Function Validate() As Boolean
        If Trim(SenderAddressBox.Text) <> "" AndAlso Not Common.IsValidEmailAddressFormat(Trim(SenderAddressBox.Text), True) Then
            If SenderAddressBox.CanFocus Then SenderAddressBox.Focus()
            Return False
        End If
        Return True
    End Function

    Public Overrides Sub Save()
        If IsDirty Then mailSettings.IsDirty = True
        mailSettings.SMTPServerName = Trim(SmtpServerBox.Text)
        mailSettings.SenderEmailAddress = Trim(SenderAddressBox.Text)
        MyBase.Save()
    End Sub
End Class
