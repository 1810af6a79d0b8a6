' Writers moved out of SiteReportGenerator.LogFiles.vb (Site Workflows).
' SiteUsageReports builds them into its SiteUsageReporter; SiteReports' copy of the class is not built.
Partial Public Class SiteUsageReporter

    ''' <summary>
    ''' Used to write the Workflow infomation in Database
    ''' for each and every Web
    ''' </summary>
    Private Sub WriteWorkflowStatusRows(ByVal web As SPWeb, ByRef wfStatus As SPWorkflowState)
        ' When a statement fails, the handler logs the error and Resume Next continues with the
        ' following statement. A bad field therefore leaves its column unset instead of dropping
        ' the row or the rest of the web.
        On Error GoTo ErrorHandler

        Dim strWebAppTitle As String
        Dim workflowStarted As Boolean = False
        Dim strBlank As String = ""

        Dim listTitle, pageURL, webURL As String
        webURL = ""
        listTitle = ""
        pageURL = ""
        ' Both row columns come from the web itself: webURL holds its URL and listTitle holds its
        ' title.
        webURL = web.Url
        listTitle = web.Title
        strWebAppTitle = ""
        Dim workflowType As String = ""
        Dim webWorkflows As SPWorkflowCollection
        Dim workflowTasks As SPWorkflowTaskCollection
        If web.Workflows.Count > 0 Then
            webWorkflows = web.Workflows
            Dim count As Integer = 0
            ' Each workflow on the web produces one row per task, or a single row when it has no
            ' tasks.
            For Each workflow As SPWorkflow In webWorkflows
                If _reportScope <> 3 Then
                    count = count + 1
                End If
                workflowTasks = workflow.Tasks
                ' Because introduced is reset for each workflow, the status message is posted once
                ' for every workflow processed, not once per web.
                Dim introduced As Boolean = False
                If workflowTasks.Count > 0 Then
                    For Each taskItems As SPWorkflowTask In workflowTasks
                        Dim wfNewRow As DataRow
                        wfNewRow = _reportTable.NewRow()
                        wfNewRow("Web URL") = webURL
                        wfNewRow("Web Title") = listTitle
                        If workflow.ParentAssociation.Name IsNot Nothing Then
                            wfNewRow("Workflow Name") = workflow.ParentAssociation.Name
                        End If
                        If Not workflow.AuthorUser Is Nothing Then
                            ' This keeps the text after the first "#". For "5;#Name", InStr finds
                            ' "#" at position 3 and Mid returns from position 4, giving "Name".
                            ' With no "#", InStr gives 0 and the whole string is kept.
                            wfNewRow("Initiator") = Mid(workflow.AuthorUser.ToString(), InStr(workflow.AuthorUser.ToString(), "#") + 1)
                        End If
                        ' Comparing a Date with Nothing tests it against the default date, so an
                        ' unset date is skipped. Set dates are converted from UTC using the web's
                        ' regional time zone.
                        If workflow.Created <> Nothing Then
                            wfNewRow("Started On") = web.RegionalSettings.TimeZone.UTCToLocalTime(workflow.Created)
                        End If
                        If workflow.Modified <> Nothing Then
                            wfNewRow("Last Run") = web.RegionalSettings.TimeZone.UTCToLocalTime(workflow.Modified)
                        End If
                        ' For an enum, Nothing means zero, so a state of zero leaves the status
                        ' column empty.
                        If workflow.InternalState <> Nothing Then
                            wfNewRow("Workflow status") = workflow.InternalState.ToString()
                        End If
                        ' Task fields are read by their position in the task item, and each one is
                        ' copied only when its slot is not Nothing.
                        If Not taskItems(7) Is Nothing Then
                            wfNewRow("Task Assigned To") = Mid(taskItems(7).ToString(), InStr(taskItems(7).ToString(), "#") + 1)
                        End If
                        If Not taskItems(1) Is Nothing Then
                            wfNewRow("Task Title") = taskItems(1).ToString()
                        End If
                        If Not taskItems(11) Is Nothing Then
                            ' The due date passes through its string form and back with CDate, so
                            ' the result depends on how the current culture parses that text.
                            wfNewRow("Due Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(CDate(taskItems(11).ToString()))
                        End If
                        If Not taskItems(5) Is Nothing Then
                            wfNewRow("Task Status") = taskItems(5).ToString()
                        End If
                        If Not taskItems(15) Is Nothing Then
                            wfNewRow("Outcome") = taskItems(15).ToString()
                        End If
                        _reportTable.Rows.Add(wfNewRow)
                        If Not wfNewRow Is Nothing Then
                            wfNewRow = Nothing
                        End If
                        ' Each row is written to the database and the table is emptied straight
                        ' away, so the table never holds more than one pending row.
                        _reportAdapter.Update(_reportTable)
                        _reportTable.Rows.Clear()
                    Next

                    workflowTasks = Nothing
                    If introduced = False Then
                        UpdateStatus("Retrieving " & _reportName & " information for '" & web.Title & "'", 0)
                        introduced = True
                    End If
                Else
                    ' A workflow with no tasks still gets one row, with only the workflow columns
                    ' filled and the task columns left unset.
                    Dim wfNewRow As DataRow
                    wfNewRow = _reportTable.NewRow()
                    wfNewRow("Web URL") = webURL
                    wfNewRow("Web Title") = listTitle
                    wfNewRow("Workflow Name") = workflow.ParentAssociation.Name
                    wfNewRow("Initiator") = Mid(workflow.AuthorUser.ToString(), InStr(workflow.AuthorUser.ToString(), "#") + 1)
                    wfNewRow("Started On") = web.RegionalSettings.TimeZone.UTCToLocalTime(workflow.Created)
                    wfNewRow("Last Run") = web.RegionalSettings.TimeZone.UTCToLocalTime(workflow.Modified)
                    wfNewRow("Workflow status") = workflow.InternalState.ToString()
                    _reportTable.Rows.Add(wfNewRow)
                    If Not wfNewRow Is Nothing Then
                        wfNewRow = Nothing
                    End If
                    _reportAdapter.Update(_reportTable)
                    _reportTable.Rows.Clear()
                    If introduced = False Then
                        UpdateStatus("Retrieving " & _reportName & " information for '" & web.Title & "'", 0)
                        introduced = True
                    End If
                End If
            Next
        End If
        Exit Sub
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteListWorkflowStatusInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
        Resume Next
    End Sub

    ''' <summary>
    ''' Used to Get the Workflow status based on user selection.
    ''' </summary>
    Public Function IsWorkflowInState(ByRef wfStatus As SPWorkflowState, ByRef workflow As SPWorkflow) As Boolean
        ' Returns whether the workflow matches the requested state; neither ByRef argument is
        ' changed.
        On Error GoTo ErrorHandler
        Dim isInState As Boolean = False

        ' Completed is tested through IsCompleted. Every other state needs InternalState to equal
        ' wfStatus exactly, so a state with extra flags combined does not match.
        If (wfStatus = SPWorkflowState.Completed) Then
            If (workflow.IsCompleted) Then
                isInState = True
            Else
                isInState = False
            End If
        Else
            If (wfStatus = workflow.InternalState) Then
                isInState = True
            End If
        End If

        Return isInState
' An error jumps here and is logged, and the function then ends without a Return, so the caller
' gets False, the Boolean default.
ErrorHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetWorkflowStatus()", Err.Number & vbTab & Err.Description & vbTab)
    End Function
End Class
