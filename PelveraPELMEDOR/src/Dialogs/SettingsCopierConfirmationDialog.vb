Namespace Dialogs
''' <summary>
''' Asks whether to copy or move the settings and data. Callers read
''' SettingsCopierConfirmationDialogResult after ShowDialog, because Copy and Move both return
''' DialogResult.OK.
''' </summary>
Public Class SettingsCopierConfirmationDialog
    ''' <summary>
    ''' Starts as LeaveAsIs, so closing through the title bar, which runs no handler here, still
    ''' reports that nothing is to be done.
    ''' </summary>
    Dim localResult As SettingsCopierConfirmationType = SettingsCopierConfirmationType.LeaveAsIs

    Private Sub CopyButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyButton.Click
        Me.localResult = SettingsCopierConfirmationType.CopySettings
        ' OK does not say which action was picked; only localResult tells Copy from Move. Enter
        ' also lands here because CopyButton is the AcceptButton.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub MoveButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MoveButton.Click
        Me.localResult = SettingsCopierConfirmationType.MoveSettings
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub CloseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CloseButton.Click
        ' Escape also comes through here, since CloseButton is the form's CancelButton.
        Me.localResult = SettingsCopierConfirmationType.LeaveAsIs
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Gets the result of the copy settings confirmation dialog interaction.
    ''' </summary>
    ''' <value>The settings copier confirmation dialog result.</value>
    Public ReadOnly Property SettingsCopierConfirmationDialogResult() As SettingsCopierConfirmationType
        Get
            Return Me.localResult
        End Get
    End Property

    ''' <summary>
    ''' Initializes a new instance of the <see cref="SettingsCopierConfirmationDialog"/> class.
    ''' </summary>
    Public Sub New()

        ' This call is required by the  Windows Form Designer.  
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.  
        Me.QueryTypePictureBox.Image = New Icon(SystemIcons.Question, 16, 16).ToBitmap

    End Sub
End Class
End Namespace
