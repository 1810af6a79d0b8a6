''' <summary>
''' Asks for the list template a list-level report is limited to; "All" leaves it unlimited.
''' </summary>
Public Class ListTemplateDialog
    Inherits Form

    ''' <summary>
    ''' Friend WithEvents controls that the constructor below lays out by hand; the dialog has no
    ''' designer file.
    ''' </summary>
    Friend WithEvents TemplateLabel As New Label
    Friend WithEvents TemplateCombo As New ComboBox
    Friend WithEvents OkButton As New Button
    Friend WithEvents CancelDialogButton As New Button

    Public Sub New()
        Text = "List Template"
        FormBorderStyle = FormBorderStyle.FixedDialog
        ClientSize = New Size(320, 90)
        TemplateLabel.Text = "List template:"
        TemplateLabel.SetBounds(12, 15, 90, 20)
        TemplateCombo.SetBounds(105, 12, 200, 21)
        ' "All" is the only listed item. Any other template is typed in or set through
        ' TemplateName, since the combo keeps its default DropDown style.
        TemplateCombo.Items.Add("All")
        OkButton.Text = "OK"
        OkButton.DialogResult = DialogResult.OK
        OkButton.SetBounds(149, 55, 75, 23)
        CancelDialogButton.Text = "Cancel"
        CancelDialogButton.DialogResult = DialogResult.Cancel
        CancelDialogButton.SetBounds(230, 55, 75, 23)
        Controls.AddRange(New Control() {TemplateLabel, TemplateCombo, OkButton, CancelDialogButton})
        ' With these two settings, Enter and Esc close the dialog with the buttons' DialogResult,
        ' and no click handlers are needed.
        AcceptButton = OkButton
        CancelButton = CancelDialogButton
    End Sub

    Public Property TemplateName() As String
        Get
            ' Blank or whitespace-only text reads back as "All", so the getter never returns "".
            ' Example: "  Tasks " gives "Tasks".
            Return If(Trim(TemplateCombo.Text) = "", "All", Trim(TemplateCombo.Text))
        End Get
        Set(ByVal value As String)
            TemplateCombo.Text = value
        End Set
    End Property
End Class
