Namespace AppState
Public Class ApplicationState

    Public IsConfigured As Boolean = False
    Public IsLoggingReady As Boolean = False
    Public IsCancelled As Boolean = False
    ''' <summary>
    ''' Shared paths are assigned during application startup, before logging is set up.
    ''' </summary>
    Public Shared ProgramDataPath As String
    Public Shared AppDataDirectory As String

End Class
End Namespace
