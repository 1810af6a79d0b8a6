''' <summary>
''' Lets a user set a day count for database truncation and a flag to turn truncation off. A caller
''' sets the two properties before showing the form, and Load copies them into the controls. The
''' checkbox keeps the flag and the day controls' enabled state in step. OK copies the up-down value
''' back and closes the form with OK, after which the caller reads both properties.
''' </summary>
Public Class DatabaseTruncationDialog
#Region "Class Variables"
    Private _truncationDays As Integer = 2
    Private _isDisabled As Boolean = False
#End Region
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try
            _truncationDays = Convert.ToInt32(truncationDaysUpDown.Value)
            ' Setting DialogResult closes a modal form; if the conversion throws, the error is
            ' only logged and the dialog stays open.
            DialogResult = Windows.Forms.DialogResult.OK
        Catch ex As Exception
            Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("DatabaseTruncationDialog", "cmdOK_Click()", ex.Message)
        End Try
    End Sub

    Public Property DaysSinceLastTruncation() As Integer
        Get
            Return _truncationDays
        End Get
        Set(ByVal value As Integer)
            _truncationDays = value
        End Set
    End Property

    Public Property IsTruncationDisabled() As Boolean
        Get
            Return _isDisabled
        End Get
        Set(ByVal value As Boolean)
            _isDisabled = value
        End Set
    End Property

    Private Sub DatabaseTruncationDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Check if Truncation is disabled
        chkDisableTruncation.Checked = IsTruncationDisabled
        'if tuncation days value not loaded yet, then set it to 2 (default in designer) otherwise set the loaded value
        If Not DaysSinceLastTruncation = Nothing Then
            ' Reached only for non-zero values, because Nothing for an Integer is 0, so a stored 0
            ' keeps the designer's value.
            truncationDaysUpDown.Value = DaysSinceLastTruncation
        End If
        ' Move focus to the first setting on the form
        truncationDaysUpDown.Focus()
    End Sub

    Private Sub chkDisableTruncation_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkDisableTruncation.CheckedChanged
        ' When Load sets Checked to True this handler also runs, so the day controls open
        ' disabled.
        _isDisabled = chkDisableTruncation.Checked
        truncationDaysUpDown.Enabled = Not _isDisabled
        lblDaysDesc.Enabled = Not _isDisabled
        daysLabel.Enabled = Not _isDisabled
    End Sub
End Class
