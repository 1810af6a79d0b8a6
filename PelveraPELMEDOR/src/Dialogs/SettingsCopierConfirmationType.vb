' Enumerates the settings-copier confirmation outcomes: leave as is, copy, or move.
Namespace Dialogs
    Public Enum SettingsCopierConfirmationType
        LeaveAsIs = 0
        CopySettings = 1
        MoveSettings = 2
    End Enum
End Namespace
