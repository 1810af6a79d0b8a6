Namespace Global.AppMessages

    ''' <summary>
    ''' State and start-up steps of the main window that its forms share: the data folders the
    ''' program writes into, the temporary files it leaves behind, the task that the task forms
    ''' show, and the title of its message boxes.
    ''' </summary>
    Public Module AppRuntimeHelpers

        ''' <summary>
        ''' Task whose history the activity viewer shows.
        ''' </summary>
        Public TaskName As String = ""

        ''' <summary>
        ''' Task chosen in the task tree or the task status list.
        ''' </summary>
        Public TaskNameCollection As String = ""

        ''' <summary>
        ''' Whether the task status window opens at start-up, as the user last ticked it.
        ''' </summary>
        Public TaskStatusAtLaunch As Boolean = False

        ''' <summary>
        ''' Title of the program's message boxes.
        ''' </summary>
        Public ReadOnly Property ApplicationTitle() As String
            Get
                Return Common.Product._shortName
            End Get
        End Property

        Public ReadOnly Property WindowTitle() As String
            Get
                Return ApplicationTitle
            End Get
        End Property

        Public ReadOnly Property MessageBoxTitle() As String
            Get
                Return ApplicationTitle
            End Get
        End Property

        Public ReadOnly Property ProductTitle() As String
            Get
                Return ApplicationTitle
            End Get
        End Property

        ''' <summary>
        ''' The task that Run Now runs: the one chosen in the task tree. RunAsForm names the task's
        ''' -RUNNOW.xml after it.
        ''' </summary>
        Public ReadOnly Property ProductFullName() As String
            Get
                Return TaskNameCollection
            End Get
        End Property

        ''' <summary>
        ''' Creates the data folders that the main window writes into (the settings folder, the log
        ''' folder and the default export folder) when they are missing.
        ''' </summary>
        Public Sub InitializeApplication()
            For Each folder As String In New String() {"SharePoint Farm Reporter Settings", "Log", "Export"}
                System.IO.Directory.CreateDirectory(System.IO.Path.Combine(Common.CommonAppDataPath, folder))
            Next
        End Sub

        ''' <summary>
        ''' Clears what a session leaves behind: the copies that publishing exports into the
        ''' TempExport folder (files older than olderThanDays days; 0 clears all) and the quick
        ''' filter of the last report. atStartup tells a start from a close; at a start the report
        ''' filter is cleared even when clearFilter is False.
        ''' </summary>
        Public Sub ClearTemporaryData(ByVal clearTempExport As Boolean, ByVal olderThanDays As Integer, ByVal clearFilter As Boolean, ByVal atStartup As Boolean)
            Dim tempExportFolder As String = System.IO.Path.Combine(Common.CommonAppDataPath, "TempExport")
            If clearTempExport AndAlso System.IO.Directory.Exists(tempExportFolder) Then
                For Each file As String In System.IO.Directory.GetFiles(tempExportFolder)
                    If DateTime.Now.Subtract(System.IO.File.GetLastWriteTime(file)).TotalDays >= olderThanDays Then
                        System.IO.File.Delete(file)
                    End If
                Next
            End If
            If clearFilter OrElse atStartup Then
                Common.filterString = Nothing
                AboutDialogs.GridDisplayFunctions2._filterField = ""
                AboutDialogs.GridDisplayFunctions2._filterOperator = ""
                AboutDialogs.GridDisplayFunctions2._filterValue = ""
            End If
        End Sub

        ''' <summary>
        ''' Days left of the evaluation period (0 once it is over).
        ''' </summary>
        Public Function getEvaluationPeriodLeft() As Integer
            If Common.Product._isEvalPeriodExpired Then Return 0
            Return Math.Max(0, Common.Product._totalDay - Common.Product._nthDay)
        End Function

        Public Sub SetTaskStatusAtLaunch(ByVal value As Boolean)
            TaskStatusAtLaunch = value
        End Sub

        ''' <summary>
        ''' Reads the licence state into Common.Product again, after the licence has changed.
        ''' </summary>
        Public Sub Ga4uAZ(ByVal register As Boolean)
            Common.InitializeEvalCheck(register)
        End Sub

    End Module

End Namespace
