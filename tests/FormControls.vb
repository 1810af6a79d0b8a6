''' <summary>
''' Drives the windows as the UI tests do: finds controls and tree nodes by name or text, and answers
''' the dialogs that a click shows while it runs.
''' </summary>
Friend Module FormControls
    ''' <summary>A failure while answering a dialog, raised after the click that showed it.</summary>
    Private s_answerError As Exception

    Public Function Find(Of T As Control)(ByVal parent As Control, ByVal name As String) As T
        Return CType(parent.Controls.Find(name, True)(0), T)
    End Function

    Public Function FindNode(ByVal nodes As TreeNodeCollection, ByVal text As String) As TreeNode
        For Each node As TreeNode In nodes
            If node.Text = text Then Return node
            Dim inner As TreeNode = FindNode(node.Nodes, text)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    Public Sub RaiseAnswerError()
        Dim e As Exception = s_answerError
        s_answerError = Nothing
        If e IsNot Nothing Then Throw New InvalidOperationException("answering the dialog failed", e)
    End Sub

    ''' <summary>
    ''' Answers the next dialog of type T when it shows (while the click that opens it runs); the
    ''' timer returned stops waiting when disposed.
    ''' </summary>
    Public Function WhenShown(Of T As Form)(ByVal answer As Action(Of T), Optional ByVal typeName As String = Nothing) As Timer
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each open As Form In System.Windows.Forms.Application.OpenForms
                                       If TypeOf open Is T AndAlso open.Visible AndAlso (typeName Is Nothing OrElse open.GetType().Name = typeName) Then
                                           timer.Stop()
                                           timer.Dispose()
                                           Try
                                               answer(CType(open, T))
                                           Catch ex As Exception
                                               s_answerError = ex
                                               open.DialogResult = DialogResult.Cancel
                                           End Try
                                           Return
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Return timer
    End Function

    ''' <summary>Answers the message box (Mono's MessageBoxForm) that the next click shows.</summary>
    Public Sub AnswerMessageBox(ByVal result As DialogResult)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each open As Form In System.Windows.Forms.Application.OpenForms
                                       If open.GetType().Name = "MessageBoxForm" AndAlso open.Visible Then
                                           timer.Stop()
                                           open.DialogResult = result
                                           timer.Dispose()
                                           Return
                                       End If
                                   Next
                               End Sub
        timer.Start()
    End Sub
End Module
