Namespace UI

    ''' <summary>A call without arguments, run on the UI thread through Control.BeginInvoke.</summary>
    Public Delegate Sub VoidHandler()

    ''' <summary>A call without arguments, run on the UI thread through Control.BeginInvoke.</summary>
    Public Delegate Sub UiAction()

    Public Class ProcessStartEventArgs
        Inherits EventArgs

        Private ReadOnly m_ProcessName As String
        Private ReadOnly m_ProcessStartInfo As Object

        Public Sub New(ByVal processName As String, ByVal processStartInfo As Object)
            m_ProcessName = processName
            m_ProcessStartInfo = processStartInfo
        End Sub

        Public ReadOnly Property ProcessName As String
            Get
                Return m_ProcessName
            End Get
        End Property

        Public ReadOnly Property ProcessStartInfo As Object
            Get
                Return m_ProcessStartInfo
            End Get
        End Property
    End Class

    ''' <summary>Raised when the user asks to cancel; setting Cancel to True refuses the request.</summary>
    Public Class ProcessCancelEventArgs
        Inherits CancelEventArgs
    End Class

    ''' <summary>
    ''' Runs a process on a worker thread while a modal progress dialog shows its status.
    ''' StartProcess shows the dialog, raises ProcessStart on the worker thread and returns when
    ''' the handler is done. The dialog's Cancel button raises ProcessCancel; unless the handler
    ''' refuses it, IsCancelRequested turns True for the process to see.
    ''' </summary>
    Public Class ProcessStatusUpdater
        Public Event ProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs)
        Public Event ProcessCancel(ByVal sender As Object, ByVal e As ProcessCancelEventArgs)

        Private m_Dialog As ProcessStatusDialog
        Private m_CanCancel As Boolean
        Private m_MarqueeStyle As Boolean
        Private m_IsCancelRequested As Boolean

        Public Sub New(ByVal canCancel As Boolean)
            m_CanCancel = canCancel
        End Sub

        ''' <summary>The progress dialog: owner for message boxes and target of BeginInvoke.</summary>
        Public ReadOnly Property UpdaterUI As Form
            Get
                If m_Dialog Is Nothing OrElse m_Dialog.IsDisposed Then
                    m_Dialog = New ProcessStatusDialog()
                    AddHandler m_Dialog.CancelClicked, AddressOf OnCancelClicked
                End If
                Return m_Dialog
            End Get
        End Property

        Public Property CanCancel As Boolean
            Get
                Return m_CanCancel
            End Get
            Set(ByVal value As Boolean)
                m_CanCancel = value
                OnDialog(Sub(d) d.CancelButtonEnabled = value)
            End Set
        End Property

        Public Property MarqueeStyle As Boolean
            Get
                Return m_MarqueeStyle
            End Get
            Set(ByVal value As Boolean)
                m_MarqueeStyle = value
                OnDialog(Sub(d) d.Marquee = value)
            End Set
        End Property

        Public ReadOnly Property IsCancelRequested As Boolean
            Get
                Return m_IsCancelRequested
            End Get
        End Property

        ''' <summary>Shows the dialog and runs the ProcessStart handlers on a worker thread until they return.</summary>
        Public Sub StartProcess(ByVal owner As Object, ByVal processName As String, ByVal processStartInfo As Object)
            Dim dialog As ProcessStatusDialog = CType(UpdaterUI, ProcessStatusDialog)
            m_IsCancelRequested = False
            dialog.Reset(processName, m_CanCancel, m_MarqueeStyle)
            dialog.Work = Sub()
                              Try
                                  RaiseEvent ProcessStart(Me, New ProcessStartEventArgs(processName, processStartInfo))
                              Catch ex As Exception
                                  Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ProcessStatusUpdater", "StartProcess()", processName, ex.Message)
                              End Try
                          End Sub
            Dim ownerWindow As IWin32Window = TryCast(owner, IWin32Window)
            If ownerWindow IsNot Nothing AndAlso TypeOf owner Is Control AndAlso CType(owner, Control).InvokeRequired Then ownerWindow = Nothing
            If ownerWindow Is Nothing Then
                dialog.StartPosition = FormStartPosition.CenterScreen
                dialog.ShowDialog()
            Else
                dialog.StartPosition = FormStartPosition.CenterParent
                dialog.ShowDialog(ownerWindow)
            End If
        End Sub

        ''' <summary>Shows a status message and, when percent is 0 to 100, the progress.</summary>
        Public Sub OnProcessStatusUpdate(ByVal message As String, Optional ByVal percent As Integer = -1)
            OnDialog(Sub(d) d.SetStatus(message, percent))
        End Sub

        ''' <summary>Asks the running process to stop, as the Cancel button does.</summary>
        Public Sub CancelProcess()
            RequestCancel()
        End Sub

        Private Sub OnCancelClicked(ByVal sender As Object, ByVal e As EventArgs)
            If m_CanCancel Then RequestCancel()
        End Sub

        ''' <summary>Raises ProcessCancel once per process; unless a handler refuses, IsCancelRequested turns True.</summary>
        Private Sub RequestCancel()
            If m_IsCancelRequested Then Exit Sub
            Dim args As New ProcessCancelEventArgs()
            RaiseEvent ProcessCancel(Me, args)
            If Not args.Cancel Then
                m_IsCancelRequested = True
                OnDialog(Sub(d)
                             d.SetStatus("Cancelling...", -1)
                             d.CancelButtonEnabled = False
                         End Sub)
            End If
        End Sub

        ''' <summary>Runs an update on the dialog's thread, or directly while it has no window.</summary>
        Private Sub OnDialog(ByVal update As Action(Of ProcessStatusDialog))
            Dim d As ProcessStatusDialog = m_Dialog
            If d Is Nothing OrElse d.IsDisposed Then Exit Sub
            If d.IsHandleCreated AndAlso d.InvokeRequired Then
                Try
                    d.BeginInvoke(update, d)
                Catch ex As InvalidOperationException
                    ' The dialog closed in between.
                End Try
            Else
                update(d)
            End If
        End Sub
    End Class

    ''' <summary>The modal window of ProcessStatusUpdater: a status line, a progress bar and Cancel.</summary>
    Friend Class ProcessStatusDialog
        Inherits Form

        Public Event CancelClicked As EventHandler
        Public Work As Action

        Private ReadOnly m_Status As New Label
        Private ReadOnly m_Progress As New ProgressBar
        Private ReadOnly m_Cancel As New Button
        Private m_Done As Boolean

        Public Sub New()
            Text = "Processing"
            FormBorderStyle = FormBorderStyle.FixedDialog
            ControlBox = False
            MinimizeBox = False
            MaximizeBox = False
            ShowInTaskbar = False
            ClientSize = New Size(420, 130)
            m_Status.SetBounds(12, 10, 396, 50)
            m_Progress.SetBounds(12, 64, 396, 20)
            m_Progress.Minimum = 0
            m_Progress.Maximum = 100
            m_Cancel.SetBounds(333, 94, 75, 26)
            m_Cancel.Text = "Cancel"
            AddHandler m_Cancel.Click, Sub(s, e) RaiseEvent CancelClicked(Me, EventArgs.Empty)
            Controls.AddRange(New Control() {m_Status, m_Progress, m_Cancel})
        End Sub

        Public Sub Reset(ByVal processName As String, ByVal canCancel As Boolean, ByVal marquee As Boolean)
            m_Done = False
            If Not String.IsNullOrEmpty(processName) Then Text = processName
            m_Status.Text = ""
            m_Progress.Value = 0
            CancelButtonEnabled = canCancel
            Me.Marquee = marquee
        End Sub

        Public WriteOnly Property CancelButtonEnabled As Boolean
            Set(ByVal value As Boolean)
                m_Cancel.Enabled = value
            End Set
        End Property

        Public WriteOnly Property Marquee As Boolean
            Set(ByVal value As Boolean)
                m_Progress.Style = If(value, ProgressBarStyle.Marquee, ProgressBarStyle.Continuous)
            End Set
        End Property

        Public Sub SetStatus(ByVal message As String, ByVal percent As Integer)
            If message IsNot Nothing Then m_Status.Text = message
            If percent >= 0 Then m_Progress.Value = Math.Min(100, percent)
        End Sub

        Protected Overrides Sub OnShown(ByVal e As EventArgs)
            MyBase.OnShown(e)
            Dim worker As New Thread(Sub()
                                         Try
                                             If Work IsNot Nothing Then Work()
                                         Finally
                                             Try
                                                 BeginInvoke(New MethodInvoker(AddressOf Finish))
                                             Catch ex As InvalidOperationException
                                             End Try
                                         End Try
                                     End Sub)
            worker.IsBackground = True
            worker.SetApartmentState(ApartmentState.STA)
            worker.Start()
        End Sub

        Private Sub Finish()
            m_Done = True
            Close()
        End Sub

        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            ' Only the end of the process closes the window.
            If Not m_Done Then e.Cancel = True
            MyBase.OnFormClosing(e)
        End Sub
    End Class

End Namespace
