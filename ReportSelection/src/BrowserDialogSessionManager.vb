' Keeps one shared ConnectForm and decides whether it can be reused for a clicked tree node.
' GetInstance turns the node into a display-state number through GetBrowseUptoState. It compares
' that number with the state stored when the current form was built, and disposes and rebuilds the
' form when the two differ. All state lives in shared fields, so every caller sees the same form
' and the same IsNewSession flag.
Imports Pelvera.Office.Application

Public Class BrowserDialogSessionManager
    ''' <summary>
    ''' Set by each GetInstance call; it is true when the node's display state equals the held
    ''' form's state, meaning that form is reused.
    ''' </summary>
    Public Shared IsNewSession As Boolean = False
    Shared _openedReportForm As ConnectForm = Nothing
    ''' <summary>
    ''' Starts at -1, the value GetBrowseUptoState returns for an unrecognised node, so a first call
    ''' with such a node sets IsNewSession true yet still builds a form, because _openedReportForm
    ''' is Nothing.
    ''' </summary>
    Shared _singleInstanceFormDisplayState As Integer = -1


    Public Shared Overloads Function GetInstance(ByVal p_Node As TreeNodeData) As ConnectForm
        Try

            Dim l_DisplayState As Integer = GetBrowseUptoState(p_Node)

            'We'll create the instance again in the following cases 
            'Case 1: If the previous opened form display state (Site/List scope - All lists /Connected site only) is different from the recently
            'clicked report scope
            'Case 2: Create new instance if the _openedreportform is nothing

            IsNewSession = (_singleInstanceFormDisplayState = l_DisplayState)

            If (Not IsNewSession) AndAlso (Not _openedReportForm Is Nothing) Then
                _openedReportForm.Dispose()
                _openedReportForm = Nothing
            End If

            If (_openedReportForm Is Nothing) Then
                _openedReportForm = New ConnectForm(p_Node, False)
                _singleInstanceFormDisplayState = l_DisplayState
            End If

        Catch er As Exception
            Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SPBrowserDialogSessionManager", "GetInstance", er.Message)
        End Try

        ' After a logged exception, whatever form is held at that point is returned, which may be
        ' Nothing.
        Return _openedReportForm
    End Function

    Private Overloads Shared Function GetBrowseUptoState(ByVal p_Node As TreeNodeData) As Integer
        Dim ReturnValue As Integer = -1

        Try

            ' For example, "Site" at level 2 gives 2 and "List" at level 3 gives 3; any other
            ' value or level leaves -1.
            Select Case p_Node.Value
                Case "WEBAPPLICATION", "Web Application"

                    ReturnValue = 1

                Case "SITE", "Site"
                    If p_Node.Level = 1 Then
                        ReturnValue = 1

                    ElseIf p_Node.Level = 2 Or p_Node.Level = 3 Then
                        ReturnValue = 2
                    End If

                Case "LIST", "List"

                    If p_Node.Level = 1 Or p_Node.Level = 2 Then
                        ReturnValue = 2
                    ElseIf p_Node.Level = 3 Then
                        ReturnValue = 3
                    End If
            End Select


        Catch er As Exception
            ReturnValue = -1
            Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SPBrowserDialogSessionManager", "GetBrowseUptoState", er.Message)
        End Try

        Return ReturnValue

    End Function

End Class
