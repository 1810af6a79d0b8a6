' Saves each named scheduled task's settings as an XML file in its own folder under the common
' application data path, and rebuilds tasks from those files. CreateScheduleTask fills in a fresh
' settings object, removes any old file, optionally lets the user edit the settings in
' TaskSettingsDialog, and serializes the result. RecreateWindowsTask puts a password in shared
' state and then calls DeserializeTaskScheduleSettings. That method reloads the file and either
' saves it directly with the password or shows the dialog; if the file is missing it can fall back
' to CreateScheduleTask. SetRunWithHighestPrivilegesFlag changes an already registered task
' through the Task Scheduler COM service, and Option Strict Off is what allows its late-bound
' calls.
Option Strict Off
Imports System.Globalization
Imports Pelvera.Office.Application
Imports Pelvera.Office.Application.Logging

Public Class ScheduleTaskManager
    Dim _appDataDir As String = ""
    ''' <summary>
    ''' Carries the password from RecreateWindowsTask into DeserializeTaskScheduleSettings. Because
    ''' it is Shared, the last value set stays for later calls and is visible to every caller.
    ''' </summary>
    Shared _schedulePassword As String = ""

    Public Sub New(ByVal appDataDir As String)
        _appDataDir = appDataDir
    End Sub

    Public Shared Sub CreateScheduleTask(ByVal taskName As String, Optional ByVal isFromUserInteraction As Boolean = False)
        Dim scheduleFilePath As String
        Dim scheduleTaskDetailsPath As String = ""
        scheduleFilePath = ""

        Try
            Dim schedulerInfo As New Pelvera.Office.Application.Schedule.ScheduleTaskSettings(taskName, 101)
            If Not schedulerInfo Is Nothing Then
                schedulerInfo.ScheduleTaskDescription = "SharePoint Farm Reporter Task Wizard"
                ' These settings are shared (class-level), so they are set before
                ' LoadScheduleSettings and also apply to any later settings object.
                Pelvera.Office.Application.Schedule.ScheduleTaskSettings.AssociateProductScheduleHandle("PELMEDORScheduleMgr.JobScheduler", "PELMEDORScheduleMgrLIB_1286")
                Pelvera.Office.Application.Schedule.ScheduleTaskSettings.ScheduleTaskRunnerAbsolutePath = System.Windows.Forms.Application.StartupPath() & "\SharePointFarmReporterTaskRunner.exe"
                Pelvera.Office.Application.Schedule.ScheduleTaskSettings.SuppressTaskParameterCheck = True
                schedulerInfo.LoadScheduleSettings()
                schedulerInfo.EnableSchedule = True
                ' The per-task folder must exist before Serialize writes ScheduleDetails.XML into
                ' it.
                scheduleTaskDetailsPath = System.IO.Path.Combine(Pelvera.PELMEDOR.Common.CommonAppDataPath, "SharePoint Farm Reporter Settings\Scheduled Tasks Details\" & taskName)
                If Not System.IO.Directory.Exists(scheduleTaskDetailsPath) Then
                    System.IO.Directory.CreateDirectory(scheduleTaskDetailsPath)
                End If

                scheduleFilePath = GetScheduleDetailsFilePath(taskName)
                ' Any earlier file is deleted, so the serialized settings fully replace what was
                ' stored before.
                If (IO.File.Exists(scheduleFilePath)) Then
                    IO.File.Delete(scheduleFilePath)
                End If
                schedulerInfo.EnableDefaultScheduleParameter = False
                ' The runner receives the task name and "0", each in quotes; for example, task
                ' Weekly gives "Weekly" "0".
                schedulerInfo.ScheduleParameter = """" & taskName & """ ""0"""

                ' Without user interaction, the settings are saved as loaded and no dialog is
                ' shown.
                If isFromUserInteraction Then
                    Dim settingsDialog As New TaskSettingsDialog(schedulerInfo)
                    settingsDialog.ShowDialog()
                    settingsDialog.Dispose()
                End If
                ' The file is written once the dialog closes, whatever the dialog's result,
                ' because ShowDialog's return value is ignored.
                Pelvera.Office.Application.Data.XmlSerializationManager(Of Pelvera.Office.Application.Schedule.ScheduleTaskSettings).Serialize(schedulerInfo, scheduleFilePath)

            End If
        Catch ex As Exception
            ' The error is only logged and not rethrown, so the caller cannot tell that creation
            ' failed.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PRTaskSerializationManager", "SerializeTaskScheduleSettings()-Creating Task Settings xml file", "Task Name: " & taskName, ex.Message)
        End Try
    End Sub

    Public Shared Sub RecreateWindowsTask(ByVal taskName As String, Optional ByVal createTaskIfMissing As Boolean = False, Optional ByVal isRunWithHighestLevelUpgrade As Boolean = False, Optional ByVal password As String = "")
        Try
            ' The password is stored before deserializing because DeserializeTaskScheduleSettings
            ' reads it from the shared field. It is only applied when isRunWithHighestLevelUpgrade
            ' is True.
            _schedulePassword = password
            DeserializeTaskScheduleSettings(taskName, createTaskIfMissing, isRunWithHighestLevelUpgrade)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PRTaskSerializationManager", "RecreateWindowsTask()", ex.Message, "Task Name: " & taskName)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the saved settings, makes sure the stored task name matches the requested one, and
    ''' then saves the settings silently or through the dialog. Neither branch writes the XML file
    ''' back.
    ''' </summary>
    Private Shared Sub DeserializeTaskScheduleSettings(ByVal taskName As String, Optional ByVal createTaskIfMissing As Boolean = False, Optional ByVal isRunWithHighestLevelUpgrade As Boolean = False)
        Dim schedulerInfo As Pelvera.Office.Application.Schedule.ScheduleTaskSettings = Nothing
        Dim scheduleFilePath As String = ""

        Dim settingsDialog As TaskSettingsDialog = Nothing

        Try
            scheduleFilePath = GetScheduleDetailsFilePath(taskName)
            If (IO.File.Exists(scheduleFilePath)) Then
                schedulerInfo = Pelvera.Office.Application.Data.XmlSerializationManager(Of Pelvera.Office.Application.Schedule.ScheduleTaskSettings).Deserialize(scheduleFilePath)
                If Not schedulerInfo Is Nothing Then
                    Pelvera.Office.Application.Schedule.ScheduleTaskSettings.SuppressTaskParameterCheck = True
                    schedulerInfo.EnableSchedule = True
                    schedulerInfo.ScheduleTaskDescription = "SharePoint Farm Reporter Task Wizard"
                    Pelvera.Office.Application.Schedule.ScheduleTaskSettings.AssociateProductScheduleHandle("PELMEDORScheduleMgr.JobScheduler", "PELMEDORScheduleMgrLIB_1286")
                    Pelvera.Office.Application.Schedule.ScheduleTaskSettings.ScheduleTaskRunnerAbsolutePath = System.Windows.Forms.Application.StartupPath() & "\SharePointFarmReporterTaskRunner.exe"
                    ' The comparison ignores case and uses the invariant culture. On a mismatch
                    ' the user is told, and the requested name replaces the stored one.
                    If (String.Compare(schedulerInfo.ScheduleTaskName, taskName, True, CultureInfo.InvariantCulture) <> 0) Then
                        System.Windows.Forms.MessageBox.Show("The selected SharePoint Farm Reporter Task Name " & taskName & " and Windows Schedule Task Name available in the schedule settings do not match. Click OK to continue.", Pelvera.PELMEDOR.Common.Product._shortName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
                        schedulerInfo.ScheduleTaskName = taskName
                    End If
                    schedulerInfo.EnableDefaultScheduleParameter = False
                    schedulerInfo.ScheduleParameter = """" & taskName & """ ""0"""
                    ' The upgrade path saves with the shared password and shows no dialog. The
                    ' password is marked as changed so that it is applied.
                    If isRunWithHighestLevelUpgrade Then
                        schedulerInfo.HasPasswordChanged = True
                        schedulerInfo.Password = _schedulePassword
                        schedulerInfo.SaveScheduleSettings()
                    Else
                        settingsDialog = New TaskSettingsDialog(schedulerInfo)
                        settingsDialog.ShowDialog()
                        settingsDialog.Dispose()
                    End If
                End If
            Else
                ' If the file is missing and createTaskIfMissing is False, the method does
                ' nothing.
                If createTaskIfMissing Then
                    ' True is passed so that the user configures the new task in the dialog.
                    CreateScheduleTask(taskName, True)
                End If
            End If
        Catch ex As System.Exception
            ' Failures are both shown to the user and logged, and the exception is not propagated.
            System.Windows.Forms.MessageBox.Show("Could not load schedule task settings from '" & scheduleFilePath & "'" & vbCrLf & vbCrLf & ex.Message, Pelvera.PELMEDOR.Common.Product._shortName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PRTaskSerializationManager", "DeSerializeTaskScheduleSettings()", "Could not load schedule task settings from '" & scheduleFilePath & "'", ex.Message, "Task Name: " & taskName)
        End Try
    End Sub

    Private Shared Function GetScheduleDetailsFilePath(ByVal taskName As String) As String
        Dim taskDetailsFilePath As String = ""
        Try
            ' If Path.Combine throws, for example on invalid path characters in taskName, an empty
            ' string is returned after logging. Callers then see File.Exists as False, so no file
            ' is read or deleted.
            taskDetailsFilePath = System.IO.Path.Combine(Pelvera.PELMEDOR.Common.CommonAppDataPath, "SharePoint Farm Reporter Settings\Scheduled Tasks Details\" & taskName & "\ScheduleDetails.XML")
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PRTaskSerializationManager", "GetScheduleDetailsFilePath()", "Task Name: " & taskName, ex.Message)
        End Try
        Return taskDetailsFilePath
    End Function

    Public Shared Sub SetRunWithHighestPrivilegesFlag(ByVal taskName As String, ByVal description As String, ByVal password As String)
        Try
            ' The Schedule.Service COM API is Task Scheduler 2.0, which is available from Windows
            ' Vista (major version 6) on. On earlier systems the method does nothing.
            If Environment.OSVersion.Version.Major >= 6 Then
                Dim service As Object
                service = CreateObject("Schedule.Service")
                service.Connect()
                Dim rootFolder As Object
                ' The task is looked up only in the root folder, so a task stored in a subfolder
                ' is not found and the lookup raises an error that is logged.
                rootFolder = service.GetFolder("\")
                Dim objectTask As Object = rootFolder.GetTask(taskName)
                Dim definition As Object = objectTask.Definition
                definition.Principal.runlevel = 1 'TASK_RUNLEVEL_HIGHEST = 1
                ' The task is registered again under its own name with the existing principal's
                ' UserId and the given password, so the changed run level takes effect.
                objectTask = rootFolder.registertaskdefinition(objectTask.name, definition, 4, definition.Principal.UserId, password, 1) '1=TASK_LOGON_PASSWORD - The user must log on using a password. The stored user credentials will be used to authenticate the user
                definition = Nothing
                objectTask = Nothing
                rootFolder = Nothing
                service = Nothing
            End If
        Catch ex As Exception
            ' Errors are only logged, so the caller is not told whether the flag was set.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PRTaskSerializationManager", "SetRunWithHighestPrililegesFlag()- Setting 'Run with highest privileges' flag", ex.Message)
        End Try

    End Sub

End Class
