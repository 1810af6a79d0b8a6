' Gives code one static access point to a ProcessStatusUpdater. Attach stores the updater and a
' process name, Detach clears both, and CancelProcess and IsCancelRequested pass through to it.
' With nothing attached, CancelProcess does nothing and IsCancelRequested returns False, even when
' Common.IsCancelNeeded is set.
Imports Pelvera.Office.Application.UI
Imports Pelvera.Office.Application.Support
Imports Pelvera.Office.Application.Logging
#Region " UniversalUpdater "
Public Class UniversalUpdater
    Private Shared customName As String = String.Empty
    Private Shared statusUpdater As ProcessStatusUpdater = Nothing
    Public Shared ReadOnly Property IsCancelRequested() As Boolean
        Get
            If statusUpdater IsNot Nothing Then
                ' Cancellation comes either from the updater or from the shared Common flag, and
                ' each True result is logged with the process name.
                If statusUpdater.IsCancelRequested Or Common.IsCancelNeeded Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ProcessUpdater", "IsCancelRequested", customName)
                    Return True
                Else
                    Return False
                End If
            End If
            Return False
        End Get
    End Property
    Public Shared Sub CancelProcess()
        If statusUpdater IsNot Nothing Then
            statusUpdater.CancelProcess()
        End If
    End Sub
    Public Shared Sub Attach(ByVal updater As ProcessStatusUpdater, ByVal processName As String)
        statusUpdater = updater
        ' A Nothing or empty name becomes "No name", so cancellation log entries always carry a
        ' label.
        If String.IsNullOrEmpty(processName) Then
            UniversalUpdater.customName = "No name"
        Else
            UniversalUpdater.customName = processName
        End If
    End Sub
    Public Shared Sub Detach()
        statusUpdater = Nothing
        UniversalUpdater.customName = String.Empty
    End Sub
End Class
#End Region
