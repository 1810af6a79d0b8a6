''' <summary>
''' What the pages that open the farm browser set on it and read from it.
''' </summary>
Partial Public Class ConnectForm
    ''' <summary>The wizard page the browser was opened from.</summary>
    Public CallingPage As WizardTypes.ReportPageBase

    ''' <summary>The URL chosen in the browser (SelectedTarget).</summary>
    Public ReadOnly Property SelectedUrl() As String
        Get
            Return SelectedTarget
        End Get
    End Property
End Class
