''' <summary>
''' The wizard's selection under the names the report windows use to hand it in and read it back.
''' </summary>
Partial Public Class ReportWizardForm
    Public Function SelectedOptions() As TreeNodeData
        Return CurrentSelection
    End Function

    Public Function GetSettings() As TreeNodeData
        Return CurrentSelection
    End Function

    Public Function GetReportControl() As TreeNodeData
        Return CurrentSelection
    End Function

    Public Function GetDefinition() As TreeNodeData
        Return CurrentSelection
    End Function

    Public Sub LoadReportControl(ByVal selection As TreeNodeData)
        LoadSettings(selection)
    End Sub

    Public Sub SetDefinition(ByVal selection As TreeNodeData)
        LoadSettings(selection)
    End Sub
End Class
