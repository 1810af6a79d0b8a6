' Stands in for the licensing component's About and activation dialog: a plain dialog that shows
' the licence state and product details. Activation always fails: this is an evaluation copy.
Friend Class LicenseDialog
    Inherits Form

    Private ReadOnly _keyBox As New TextBox()

    Public Sub New(ByVal productName As String, ByVal details As String, ByVal productLogo As Image, ByVal canContinue As Boolean)
        Text = "About " & productName
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(520, 340)

        Dim logo As New PictureBox() With {.Image = productLogo, .SizeMode = PictureBoxSizeMode.Zoom, .Bounds = New Rectangle(12, 12, 96, 96)}
        Dim detailsLabel As New Label() With {.Text = details, .Bounds = New Rectangle(120, 12, 388, 220)}
        Dim keyLabel As New Label() With {.Text = "Activation key:", .Bounds = New Rectangle(12, 248, 100, 20)}
        _keyBox.Bounds = New Rectangle(120, 245, 270, 22)
        Dim activateButton As New Button() With {.Text = "&Activate", .Bounds = New Rectangle(398, 244, 110, 24)}
        Dim closeButton As New Button() With {.Text = If(canContinue, "&Continue", "&Close"), .Bounds = New Rectangle(398, 300, 110, 28), .DialogResult = If(canContinue, DialogResult.OK, DialogResult.Cancel)}
        AddHandler activateButton.Click, AddressOf OnActivate
        Controls.AddRange(New Control() {logo, detailsLabel, keyLabel, _keyBox, activateButton, closeButton})
        AcceptButton = closeButton
        CancelButton = closeButton
    End Sub

    Private Sub OnActivate(ByVal sender As Object, ByVal e As EventArgs)
        MessageBox.Show(Me, "Activation failed: this evaluation copy can't be activated.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        _keyBox.Clear()
    End Sub
End Class
