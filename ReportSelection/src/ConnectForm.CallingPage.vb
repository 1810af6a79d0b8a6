''' <summary>
''' What the pages that open the farm browser set on it and read from it.
''' </summary>
Partial Public Class ConnectForm
    ''' <summary>The wizard page the browser was opened from.</summary>
    Public CallingPage As WizardTypes.ReportPageBase

    ''' <summary>The URL chosen in the browser (SelectedTarget).</summary>
    Public ReadOnly Property __n5f389267a386aa5f3d4abe94() As String
        Get
            Return SelectedTarget
        End Get
    End Property
End Class
