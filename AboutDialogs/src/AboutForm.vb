' Builds an about and license dialog that shows install paths, the product name and the current
' license state, and reports through its dialog result whether that state lets the program go on.
' The Boolean passed to the constructor decides at load whether Start or Close is offered. License
' text is filled in only when the caption begins with "About". That text is assembled from shared
' Product fields into a rich text box, and expiry is checked before license type. Registering
' reruns the evaluation check and rebuilds the text, and closing turns the same fields into OK or
' Cancel.
Imports Pelvera.PELMEDOR.Common.Application
Imports Pelvera.PELMEDOR.Common
Imports Pelvera.Office.Application
Imports Pelvera.Office.Application.WindowsManagement
Public Class AboutForm
    Private _isEval As Boolean
    Private Sub CmdLicence_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LicenceButton.Click
        ' The agreement dialog opens only when License.txt is in the application directory;
        ' otherwise the click does nothing.
        If Not System.IO.File.Exists(Pelvera.PELMEDOR.Common.Application._directory + "\License.txt") Then Return
        Dim objEula As LicenseAgreementForm = New LicenseAgreementForm
        objEula.ShowDialog()
        ' A form shown with ShowDialog is not disposed when it closes, so Dispose is called here
        ' to release it.
        objEula.Close()
        objEula.Dispose()
        objEula = Nothing
    End Sub

    Private Sub CmdUpgrade_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UpgradeButton.Click
        ' Tag is set in InitializeLicense for license types 1 to 4; any other state leaves it at
        ' whatever value it already held.
        System.Diagnostics.Process.Start(UpgradeButton.Tag)
    End Sub
    Private Sub InitializeLicense()
        CopyrightLabel.Text = Product._copyRight & vbCrLf & "Email: support@productsite.example   Web: www.productsite.example"
        ' Clearing first lets the text be rebuilt after a successful registration without adding
        ' to the old text.
        LicenseTextBox.Clear()
        If Product._isEvalPeriodExpired Then
            ' Setting SelectionColor on the empty box colours the text appended next, so both the
            ' bold heading and the paragraph after it come out red.
            LicenseTextBox.SelectionColor = Color.Red
            Me.AppendBoldText(LicenseTextBox, "Your " & Product._licenseDisplayName & " has expired." & vbCrLf & vbCrLf)
            LicenseTextBox.AppendText("Please purchase the product to continue using the software by clicking the 'Purchase' button." & vbCrLf & vbCrLf & "Click 'Activate' button to activate the product if you have the valid license.")
            UpgradeButton.Text = "&Purchase..."
            ' Only Close is left, and FormClosing will return Cancel because the period has
            ' expired.
            StartButton.Visible = False
            CloseButton.Visible = True
            Refresh()
        Else
            ' Types are compared as strings: "1" shows the day count, "3" shows the day count plus
            ' the customer and adds an evaluation caption, and "2" or "4" shows Upgrade with the
            ' plain caption.
            Select Case Product._licenseType
                Case "1" 'Evaluation
                    SetDayPeriodText()
                    LicenseTextBox.AppendText(vbCrLf & vbCrLf)
                    LicenseTextBox.AppendText("License Type: " & Product._licenseDisplayName & vbCrLf & vbCrLf)
                    LicenseTextBox.AppendText(Product._licenseDescription & "This evaluation version exports only the first 100 records.")
                    UpgradeButton.Text = "&Purchase..."
                    UpgradeButton.Tag = "http://www.productsite.example"
                Case "2", "3", "4"
                    If Product._licenseType = "3" Then
                        UpgradeButton.Text = "&Purchase..."
                        UpgradeButton.Tag = "http://www.productsite.example"
                        SetDayPeriodText()
                        LicenseTextBox.AppendText(vbCrLf & vbCrLf)
                        My.Forms.MainForm2.Text = Product._fullName & " (" & Product._shortName & ") v" & Product._version & " (Evaluation Version)"
                    Else
                        UpgradeButton.Text = "&Upgrade..."
                        UpgradeButton.Tag = "http://www.productsite.example"
                        My.Forms.MainForm2.Text = Product._fullName & " (" & Product._shortName & ") v" & Product._version
                        AppMessages.AppRuntimeHelpers.Ga4uAZ(True)
                    End If
                    LicenseTextBox.AppendText("License Type: " & Product._licenseDisplayName & vbCrLf & vbCrLf & "This product is licensed to: " & vbCrLf & Product._customerName & vbCrLf & vbCrLf & Product._licenseDescription)

                Case Else
                    ' An unknown type that has a display name adds no text here; an empty display
                    ' name gets the reinstall message and only Close is offered.
                    If Product._licenseDisplayName = "" Then
                        LicenseTextBox.AppendText("Unable to retrieve license type." & vbCrLf & vbCrLf & "Please uninstall and reinstall the application in the same machine or contact technical support at support@productsite.example with the product name and version to obtain the correct license file.")
                        StartButton.Visible = False
                        CloseButton.Visible = True
                    End If
            End Select
        End If
        ' This is recomputed on each call, so the button follows whether the license file exists
        ' at that moment.
        LicenceButton.Enabled = System.IO.File.Exists(Pelvera.PELMEDOR.Common.Application._directory & "\License.txt")
    End Sub
    Public Sub AppendBoldText(ByRef txtBox As RichTextBox, ByVal Text As String)
        ' Moving the caret to the end makes the bold font apply only to the appended text, and
        ' resetting it afterwards keeps later appends in the box's normal font.
        txtBox.SelectionStart = txtBox.TextLength
        txtBox.SelectionFont = New Font(txtBox.Font, FontStyle.Bold)
        txtBox.AppendText(Text)
        txtBox.SelectionStart = txtBox.TextLength
        txtBox.SelectionFont = txtBox.Font
    End Sub

    Private Sub About_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        With Product
            ' An expired period, type "0" or an empty display name gives Cancel, and anything else
            ' gives OK. For example, an unexpired type "1" closes with OK whichever button was
            ' pressed.
            If ._isEvalPeriodExpired Or Product._licenseType = "0" Or Product._licenseDisplayName = "" Then
                DialogResult = Windows.Forms.DialogResult.Cancel
            Else
                DialogResult = Windows.Forms.DialogResult.OK
            End If
        End With
    End Sub

    Private Sub About_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If _isEval Then
            StartButton.Visible = True
            CloseButton.Visible = False
        Else
            StartButton.Visible = False
            CloseButton.Visible = True
        End If
        ProgramFilesTextBox.Text = Pelvera.PELMEDOR.Common.ProgramFilesPath
        ProgramDataTextBox.Text = Pelvera.PELMEDOR.Common.CommonAppDataPath
        ProductLabel.Text = Product._fullName & " (" & Product._shortName & ") "
        ' For any other caption, only the paths and the product label are filled in.
        If Text.StartsWith("About") Then InitializeLicense()
    End Sub

    Private Sub CmdRegister_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles RegisterButton.Click
        ' The license text is rebuilt only when the check returns True.
        If InitializeEvalCheck(True) Then InitializeLicense()
    End Sub
    Sub New(ByRef State As Boolean)
        ' This call is required by the designer.
        InitializeComponent()
        _isEval = State
    End Sub
    Private Sub SetDayPeriodText()
        ' Assigning Text discards what the box held, which is why each caller calls this before
        ' appending anything else.
        LicenseTextBox.Text = "You are on day "
        LicenseTextBox.SelectAll()
        LicenseTextBox.SelectionFont = New Font(LicenseTextBox.Font, FontStyle.Bold)
        LicenseTextBox.SelectionColor = Color.Black
        LicenseTextBox.AppendText(Product._nthDay)
        ' Each Select runs from the end of the previous piece to the end of the text, which
        ' recolours the piece just appended. With day "5" of "30", "5" starts at 15 and turns red,
        ' " of your " starts at 16 and turns black, "30" starts at 25 and turns red, and the
        ' closing words start at 27 and turn black.
        LicenseTextBox.Select(Len("You are on day "), Len(LicenseTextBox.Text))
        LicenseTextBox.SelectionFont = New Font(LicenseTextBox.Font, FontStyle.Bold)
        LicenseTextBox.SelectionColor = Color.Red
        LicenseTextBox.AppendText(" of your ")
        LicenseTextBox.Select(Len("You are on day " & Product._nthDay), Len(LicenseTextBox.Text))
        LicenseTextBox.SelectionFont = New Font(LicenseTextBox.Font, FontStyle.Bold)
        LicenseTextBox.SelectionColor = Color.Black
        LicenseTextBox.AppendText(Product._totalDay)
        LicenseTextBox.Select(Len("You are on day " & Product._nthDay & " of your "), Len(LicenseTextBox.Text))
        LicenseTextBox.SelectionFont = New Font(LicenseTextBox.Font, FontStyle.Bold)
        LicenseTextBox.SelectionColor = Color.Red
        LicenseTextBox.AppendText(" day evaluation period.")
        LicenseTextBox.Select(Len("You are on day " & Product._nthDay & " of your " & Product._totalDay), Len(LicenseTextBox.Text))
        ' The black bold selection left at the end sets the format for whatever the caller appends
        ' next.
        LicenseTextBox.SelectionFont = New Font(LicenseTextBox.Font, FontStyle.Bold)
        LicenseTextBox.SelectionColor = Color.Black
    End Sub

End Class
