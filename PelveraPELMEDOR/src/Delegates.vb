''' <summary>
''' Delegate signatures for task-runner events: whether cancelling may be allowed, marquee mode on
''' or off, and status updates.
''' </summary>
Public Delegate Sub TaskRunnerCancelEventHandler(ByVal sender As Object, ByVal canAllowCancel As Boolean)
Public Delegate Sub TaskRunnerMarqueeEventHandler(ByVal sender As Object, ByVal marquee As Boolean)
Public Delegate Sub TaskRunnerStatusUpdateEventHandler(ByVal sender As Object, ByVal e As TaskRunnerStatusUpdateEventArgs)
