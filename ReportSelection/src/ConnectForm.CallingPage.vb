''' <summary>
''' What the pages that open the farm browser set on it.
''' </summary>
Partial Public Class ConnectForm
    ''' <summary>The wizard page the browser was opened from.</summary>
    Public CallingPage As WizardTypes.ReportPageBase
End Class
