' Writer moved out of SiteReportGenerator.FeaturesAndWorkflows.vb (Site Workflows).
' SiteUsageReports builds it into its SiteUsageReporter; SiteReports' copy of the class is not built.
Partial Public Class SiteUsageReporter

    ''' <summary>
    ''' Writes workflow rows for this web, then for scopes 1 and 2 recurses into the subwebs
    ''' visible to the current user. No error in this method is logged: a failing statement is
    ''' skipped and the next one runs, so a web whose workflows cannot be read still has its
    ''' subwebs visited.
    ''' </summary>
    Private Sub CollectWorkflows(ByVal oWeb As SPWeb)
        'Get the workflow information of the web and its subwebs.
        On Error Resume Next

        If Not String.IsNullOrEmpty(_marqueeText) Then
            MarqueeRunner.OnTaskRunnerMarquee(False)
        End If

        Dim workflowState As Workflow.SPWorkflowState
        ' Only webs with at least one workflow produce rows.
        If oWeb.Workflows.Count > 0 Then
            WriteWorkflowStatusRows(oWeb, workflowState)
        End If

        If _reportScope = 2 Or _reportScope = 1 Then 'Current Option - SubSite or whole Site
            Dim tempWeb As SPWeb
            Dim subWebs As SPWebCollection = oWeb.GetSubwebsForCurrentUser()

            'Iterating each subweb in webcollection.
            For Each tempWeb In subWebs
                If CheckCancelPress() Then
                    Exit Sub
                End If

                CheckSitePermissions(tempWeb)

                CollectWorkflows(tempWeb)
            Next
        End If

    End Sub
End Class
