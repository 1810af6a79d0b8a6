''' <summary>
''' Shows the product name and version when the form loads, and builds the licence label text from
''' shared product settings in SetLicenseText. The load handler does not call SetLicenseText, so the
''' licence text appears only when other code calls it. The wording depends on the licence type:
''' evaluation and expired licences lead with the description, while full, corporate and NFR
''' licences name the customer.
''' </summary>
Public Class HelpAbout
    Public Sub SetLicenseText()
        Dim EvalType As Pelvera.PELMEDOR.Common.EvalTypeEnum = Pelvera.PELMEDOR.Common.Product._licenseType
        Dim lblControl As Label

        lblControl = Me.LicenceToLabel

        Select Case Pelvera.PELMEDOR.Common.Product._licenseDisplayName
            ' An empty display name leaves the label text unchanged.
            Case ""

            Case Else
                ' Licence types other than those listed below also leave the label unchanged.
                Select Case EvalType
                    Case Pelvera.PELMEDOR.Common.EvalTypeEnum.Eval, Pelvera.PELMEDOR.Common.EvalTypeEnum.Expired
                        lblControl.Text = Pelvera.PELMEDOR.Common.Product._licenseDescription & vbCrLf & "(" & Pelvera.PELMEDOR.Common.Product._licenseDisplayName & ")"

                    Case Pelvera.PELMEDOR.Common.EvalTypeEnum.Full, Pelvera.PELMEDOR.Common.EvalTypeEnum.Corporate
                        lblControl.Text = "This product is licensed to: " + Pelvera.PELMEDOR.Common.Product._customerName + vbCrLf + "(" + Pelvera.PELMEDOR.Common.Product._licenseDisplayName & ")" & vbCrLf & Pelvera.PELMEDOR.Common.Product._licenseDescription
                    Case Pelvera.PELMEDOR.Common.EvalTypeEnum.NFR
                        lblControl.Text = Pelvera.PELMEDOR.Common.Product._licenseDescription & vbCrLf & "This NFR version is licensed to: " + Pelvera.PELMEDOR.Common.Product._customerName + vbCrLf + "(" + Pelvera.PELMEDOR.Common.Product._licenseDisplayName & ")"
                End Select

        End Select
        lblControl = Nothing
        ' Repaints the form so the new label text shows without waiting for the next paint.
        Me.Refresh()
    End Sub
    Private Sub SplashScreen_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.ApplicationLabel.Text = Pelvera.PELMEDOR.Common.Product._fullName
        Me.VersionLabel.Text = "Version: " & Pelvera.PELMEDOR.Common.Product._version

    End Sub
End Class
