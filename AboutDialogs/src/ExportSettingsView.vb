' A wizard page for choosing the folder and file type used when exporting a report, backed by an
' ExportSettings object supplied by the caller. Load fills the two controls from the server
' settings XML, and when no path is stored it writes a default path and format back and creates
' the default folder. Validate trims and checks the control text into two fields, and Save copies
' those fields into ExportSettings, so Validate must run before Save. The change handlers mark the
' page and the navigator dirty only once Load has finished, and that dirty flag is what enables
' Finish.
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging
Imports Pelvera.Office.Application.UI
Public Class ExportSettingsView
    Inherits FormView
    Implements IWizardViewTransition

    ''' <summary>
    ''' The constructor replaces this instance with the object passed in, so Save writes to the
    ''' caller's settings.
    ''' </summary>
    Private exportSettings As New ExportSettings
    ''' <summary>
    ''' Set by Validate from the trimmed path text and read by Save, so it holds whatever the last
    ''' Validate captured.
    ''' </summary>
    Private exportPathValue As String
    Private exportFormatValue As String
    ''' <summary>
    ''' Stays False while Load assigns the control text, so those assignments don't count as user
    ''' edits.
    ''' </summary>
    Private isLoaded As Boolean
    ''' <summary>
    ''' Handed to WriteServerSettingsintoXML when Load writes the defaults.
    ''' </summary>
    Private WithEvents processStatusUpdater As New ProcessStatusUpdater(False)

#Region "Overridden Properties"

    Public ReadOnly Property SupportsBack() As Boolean Implements IWizardViewTransition.SupportsBack
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsCancel() As Boolean Implements IWizardViewTransition.SupportsCancel
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsFinish() As Boolean Implements IWizardViewTransition.SupportsFinish
        Get
            ' True only after a user edit since the last Load or Save, since both of those clear
            ' IsDirty.
            Return IsDirty
        End Get
    End Property

    Public ReadOnly Property SupportsNext() As Boolean Implements IWizardViewTransition.SupportsNext
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ValidateOnBack() As Boolean Implements IWizardViewTransition.ValidateOnBack
        Get
            Return True
        End Get
    End Property

    Friend Sub New(ByVal ViewHeaderTitle As String, ByRef objSettings As ExportSettings)
        MyBase.New(ViewHeaderTitle)

        exportSettings = objSettings
        IsDirty = False
        InitializeComponent()
    End Sub

#End Region

    Public Overrides Sub Save()
        ' Takes the values captured by the last Validate, not the current control text.
        exportSettings.ExportPath = exportPathValue
        exportSettings.ExportFileType = exportFormatValue
        IsDirty = False
        Navigator.IsDirty = False
        MyBase.Save()
    End Sub

#Region " Overridden Methods (Validate, Load) "

    Public Overrides Function Validate() As Boolean
        Try
            Me.exportPathValue = Trim(ExportPathBox.Text)
            Me.exportFormatValue = Trim(ExportFileTypeBox.Text)
            ' Only the path is checked. A format with no path is rejected, but a valid folder with
            ' an empty format passes. For example, an existing "C:\Exports" with format "" returns
            ' True.
            If String.IsNullOrEmpty(exportPathValue) = True And String.IsNullOrEmpty(exportFormatValue) = True Then
                ' The empty values will be saved and processed in default way
                Return True
            ElseIf String.IsNullOrEmpty(exportPathValue) = True Then
                MsgBox("Specify the path to export the selected report.", MsgBoxStyle.Exclamation, AppMessages.AppRuntimeHelpers.ProductTitle)
                ExportPathBox.Focus()
                Return False
            ElseIf System.IO.Directory.Exists(exportPathValue) = False Then
                MsgBox("Enter the valid export path.", MsgBoxStyle.Exclamation, AppMessages.AppRuntimeHelpers.ProductTitle)
                ExportPathBox.Focus()
                Return False
            Else
                Return True
            End If
        Catch ex As System.Exception
            ' After an exception is logged, the function reaches its end and returns the Boolean
            ' default, False.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ExportSettingsView", "Validate()", ex.Message)
        End Try
    End Function

    Public Overrides Sub Load()
        Try
            Dim exportFormat As String
            Dim exportPath As String
            Dim windowHandle As IntPtr = Me.Handle
            ' Paired with the call passing 0 in Finally, which runs even if loading fails.
            GridDisplayFunctions2.LockWindowUpdate(windowHandle.ToInt32)
            isLoaded = False
            exportPath = ""
            exportFormat = ""
            If ExportPathBox.CanFocus = True Then
                ExportPathBox.Focus()
            End If
            Dim settingsFile As String = ""
            Dim setting1 As String = ""
            Dim setting2 As String = ""
            Dim setting3 As String = ""
            Dim setting4 As String = ""
            Dim setting5 As String = ""
            Dim setting6 As String = ""
            Dim setting7 As String = ""
            Dim setting8 As String = ""
            ' The values read back are only exportPath and exportFormat. The other variables just
            ' fill the call's long argument list.
            Dim settingNumber As Integer = 2
            Dim settingDate As Date = Nothing
            Dim settingFlag As Boolean = False
            Dim setting9 As String = ""
            Dim setting10 As String = ""
            Dim setting11 As String = ""
            Dim setting12 As String = ""
            Dim setting13 As String = ""
            Common.GetServerSettingsfromXML(settingsFile, setting1, setting2, setting3, setting4, exportPath, exportFormat, setting5, setting6, setting7, setting8, settingNumber, settingDate, settingFlag, setting9, setting10, setting11, setting12, setting13)
            ExportPathBox.Text = exportPath
            ExportFileTypeBox.Text = exportFormat
            ' Defaults apply only when no path is stored. A stored format with an empty path is
            ' overwritten as well.
            If exportPath = "" Then
                '' set default folder
                Dim defaultPath As String = System.IO.Path.Combine(Common.CommonAppDataPath, "Export")
                ExportPathBox.Text = defaultPath
                ExportFileTypeBox.Text = "Web Page (*.htm, *.html)"
                setting13 = ""
                setting12 = ""
                setting11 = ""
                ' Stores the default path and the "Web Page" format so later loads find a path.
                Common.WriteServerSettingsintoXML("", Me.processStatusUpdater, 5, "", "", "", "", defaultPath, "Web Page (*.htm, *.html)", "", "", "", "", 2, New Date, False, "", "", setting13, setting12, setting11)
                If System.IO.Directory.Exists(defaultPath) = False Then
                    System.IO.Directory.CreateDirectory(defaultPath)
                End If
            End If
            ' Reached only when nothing threw. Otherwise isLoaded stays False and edits never mark
            ' the page dirty.
            isLoaded = True
        Catch ex As System.Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ExportSettingsView", "Load()", ex.Message)
        Finally
            GridDisplayFunctions2.LockWindowUpdate(0)
            MyBase.Load()
            ' Runs after MyBase.Load and clears all dirty flags, so the defaults shown count as
            ' unchanged.
            exportSettings.SettingsChanged = False
            IsDirty = False
            Navigator.IsDirty = False
        End Try
    End Sub

#End Region

#Region " Browse button click Event "


    Private Sub cmdExportBrowse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExportBrowseButton.Click
        Try
            Dim previousPath As String = ""
            Using FolderBrowser
                ' A missing folder only triggers a warning. The dialog still opens, starting from
                ' its own default selection.
                If System.IO.Directory.Exists(ExportPathBox.Text) = True Then
                    FolderBrowser.SelectedPath = ExportPathBox.Text
                    previousPath = FolderBrowser.SelectedPath
                Else
                    MsgBox("Unable to find the specified export path.", MsgBoxStyle.Exclamation, AppMessages.AppRuntimeHelpers.ProductTitle)
                End If
                FolderBrowser.Description = "Select the place where you want to export the selected report. Then click OK button"
                Dim dialogResult As DialogResult = FolderBrowser.ShowDialog
                Dim newPath As String = ""
                ' "Export" is always appended to the chosen folder. For example, picking
                ' D:\Reports sets the box to D:\Reports\Export and creates that folder if it is
                ' missing.
                newPath = System.IO.Path.Combine(FolderBrowser.SelectedPath, "Export")
                ' Picking the same folder that was already selected leaves the box unchanged. Of
                ' the remaining results, only OK applies the new path.
                If previousPath <> FolderBrowser.SelectedPath Then
                    If dialogResult <> System.Windows.Forms.DialogResult.Cancel Then
                        If dialogResult = System.Windows.Forms.DialogResult.OK Then
                            ExportPathBox.Text = newPath
                            If System.IO.Directory.Exists(ExportPathBox.Text) = False Then
                                System.IO.Directory.CreateDirectory(ExportPathBox.Text)
                            End If
                        End If
                    End If
                End If
            End Using
        Catch ex As System.Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ExportSettingsView", "cmdExportBrowse_Click()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Assigning ExportPathBox.Text in code also raises this event, hence the isLoaded guard. The
    ''' invalidate request lets the navigator re-query this view, including SupportsFinish.
    ''' </summary>
    Private Sub txtWorkSpace_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExportPathBox.TextChanged
        If isLoaded = True Then
            IsDirty = True
            Navigator.IsDirty = True
            exportSettings.SettingsChanged = True
            Navigator.SendInvalidateRequest(Me)
        End If
    End Sub

    ''' <summary>
    ''' Same dirty marking as the path box, triggered by a change of the selected format.
    ''' </summary>
    Private Sub cmbExportFileType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExportFileTypeBox.SelectedIndexChanged
        If isLoaded = True Then
            IsDirty = True
            Navigator.IsDirty = True
            exportSettings.SettingsChanged = True
            Navigator.SendInvalidateRequest(Me)
        End If
    End Sub
#End Region

End Class
