' Flags for the wizard's cleanup and uninstall choices, plus shared program-data and
' application-data folder paths.
Namespace AppState
Public Class ApplicationState

    Public CleanupExportedReports As Boolean = False
    Public CleanupWorkerFiles As Boolean = False
    Public UninstallProduct As Boolean = False
    Public Shared ProgramDataPath As String
    Public Shared AppDataDirectory As String

End Class
End Namespace
