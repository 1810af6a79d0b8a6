#Region "Imports"
Imports System.Windows.Forms
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application
Imports Pelvera.Office.Application.UI
Imports Pelvera.Office.Application.Logging
#End Region


''' <summary>
''' PublishSettingsView was used for Publish operation.
''' </summary>
''' <remarks></remarks>
Partial Public Class PublishSettingsView
    Inherits FormView
    Implements IWizardViewTransition

    ''' <summary>
    ''' The constructor replaces this instance with the settings object the caller passes in, so
    ''' Save writes into the caller's settings.
    ''' </summary>
    Private mSettings As New PublishSettings

    ''' <summary>
    ''' Flag to indicate whether the change events should mark the settings as modified.
    ''' </summary>
    ''' <remarks></remarks>
    Dim mblnDefaultEventFire As Boolean
    ''' <summary>
    ''' Holds the chosen overwrite option as the radio caption without its access-key ampersand. For
    ''' example, "O&amp;verwrite" becomes "Overwrite", which is the form Load compares against.
    ''' </summary>
    Dim mstrPubType As String

#Region "ViewConstructor"
    ''' <summary>
    ''' Constructor of PublishSettingsView. Used to create instance of 
    ''' PublishSettingsView.
    ''' </summary>
    Friend Sub New(ByVal reportHeader As String, ByRef settings As PublishSettings)
        MyBase.New(reportHeader)

        ' mblnDefaultEventFire is still False here, so InitializeComponent checking Do not
        ' overwrite does not mark the view dirty.
        Me.IsDirty = False
        'Keeps the publish settings supplied by the caller
        mSettings = settings
        InitializeComponent()
    End Sub
#End Region

#Region "Implement ISettingsView - Default interface to support any settings view"

    ''' <summary>
    ''' Retrieve this view supports the Back action.
    ''' </summary>
    ''' <value>true</value>
    ''' <remarks></remarks>
    Public ReadOnly Property SupportsBack() As Boolean Implements IWizardViewTransition.SupportsBack
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Retrieve this view supports the Cancel action.
    ''' </summary>
    ''' <value>true</value>
    ''' <remarks></remarks>
    Public ReadOnly Property SupportsCancel() As Boolean Implements IWizardViewTransition.SupportsCancel
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Retrieve this view supports the Finish action.
    ''' </summary>
    ''' <value>true when the settings have been changed</value>
    ''' <remarks></remarks>
    Public ReadOnly Property SupportsFinish() As Boolean Implements IWizardViewTransition.SupportsFinish
        Get
            ' Finish is offered only after the user has changed a value, because Load and Save
            ' both clear IsDirty.
            Return IsDirty
        End Get
    End Property

    ''' <summary>
    ''' Retrieve this view supports the Next action.
    ''' </summary>
    ''' <value>true</value>
    ''' <remarks></remarks>
    Public ReadOnly Property SupportsNext() As Boolean Implements IWizardViewTransition.SupportsNext
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Retrieve the view value to validate when click on Next, Finish and 
    ''' Back action.
    ''' </summary>
    ''' <value>true</value>
    ''' <remarks></remarks>
    Public ReadOnly Property ValidateOnBack() As Boolean Implements IWizardViewTransition.ValidateOnBack
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Shows the site URL dialog and copies the selected URL into the Publish URL box.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmdURLBrowse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UrlBrowseButton.Click
        Dim urlDialog As SiteUrlDialog

        'Prepare the report settings for a list selection.
        Dim objReportSettings As New TreeNodeData()

        objReportSettings.SetReportCategory("LIST")
        objReportSettings.SetReportScope(3)
        Me.Refresh()
        urlDialog = New SiteUrlDialog(5)
        urlDialog.ShowDialog()
        If urlDialog.DialogResult = DialogResult.OK Then
            PublishUrlTextBox.Text = urlDialog.FolderPath
        End If
        urlDialog.Close()
        urlDialog.Dispose()
        urlDialog = Nothing
        Me.Refresh()
    End Sub


    ''' <summary>
    ''' Shows the URL picker dialog and copies the selected address into the Publish URL box.
    ''' </summary>
    ''' <param name="objSettings"></param>
    ''' <remarks></remarks>
    Private Sub AddressBrowse(ByVal objSettings As Object)
        Dim objUrlDialog As New ConnectForm(CType(objSettings, TreeNodeData), False)
        objUrlDialog.ShowDialog()
        If objUrlDialog.DialogResult = DialogResult.OK Then
            PublishUrlTextBox.Text = objUrlDialog.SelectedTarget
        End If
        objUrlDialog.Dispose()
        objUrlDialog = Nothing
    End Sub
#End Region

#Region "Implement ISettingsView - Load the existing settings value"

    ''' <summary>
    ''' To load the Settings.xml value into the publish settings.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Load()
        Try
            Dim strPublishAs As String
            Dim strOverwriteType As String
            Dim hWnd As IntPtr

            'Load Handle and Sets handler to locks the screen.
            'To avoid the screen flicker when change the settings.
            hWnd = Me.Handle
            ' Screen redraw stays locked until LockWindowUpdate(0) below, so the controls do not
            ' flicker while they are filled.
            GridDisplayFunctions2.LockWindowUpdate(hWnd.ToInt32)

            'Stops the event handlers while the setting values are loaded
            mblnDefaultEventFire = False

            Dim strAddress As String = ""
            strPublishAs = ""
            strOverwriteType = ""

            If Me.PublishUrlTextBox.CanFocus Then
                Me.PublishUrlTextBox.Focus()
            End If

            Dim strURL As String = ""
            Dim strUsername As String = ""
            Dim strPassword As String = ""
            Dim strPasswordDecrypted As String = ""
            Dim strViewType As String = ""
            Dim strListcolumns As String = ""
            Dim strListrows As String = ""
            Dim strViews As String = ""
            Dim strColumns As String = ""
            Dim strViewColumnSettings As String = ""
            Dim strViewRowSettings As String = ""
            Dim intServerType As Integer = 2
            Dim dtReadSettingsAt As DateTime = DateTime.MinValue
            Dim bLastModifiedByMe As Boolean = False
            Dim sLastModifiedTime As String = ""
            Dim sLastModifiedPerson As String = ""

            'Get Servers settings From Settings.xml
            Common.GetServerSettingsfromXML(strURL, strUsername, strPassword, strPasswordDecrypted, strViewType, strListcolumns, strListrows, strViews, strColumns, strViewColumnSettings, strViewRowSettings, intServerType, dtReadSettingsAt, bLastModifiedByMe, sLastModifiedTime, sLastModifiedPerson, strAddress, strPublishAs, strOverwriteType)

            ' strAddress, strPublishAs and strOverwriteType are filled by the settings call above;
            ' they stay empty if the file holds no value.
            PublishUrlTextBox.Text = strAddress
            FileTypeCombo.Text = strPublishAs
            ' These strings must match the radio captions as Save writes them, with the ampersand
            ' removed. An empty or unknown value falls back to Do not overwrite.
            Select Case strOverwriteType
                Case "Create a new version"
                    CreateVersionRadio.Checked = True
                Case "Overwrite"
                    OverwriteRadio.Checked = True
                Case "Do not overwrite"
                    DoNotOverwriteRadio.Checked = True
                Case Else
                    DoNotOverwriteRadio.Checked = True
            End Select

            ' With no stored file type, the first item (Web Page) and Do not overwrite are used as
            ' defaults.
            If strPublishAs = "" Then
                FileTypeCombo.SelectedIndex = 0
                DoNotOverwriteRadio.Checked = True
            End If

            'Send Unlock screen request
            GridDisplayFunctions2.LockWindowUpdate(0)
            'Starts the event handlers again
            mblnDefaultEventFire = True

        Catch objException As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ExportSettingsView", "Load()", objException.Message)
            'Send Unlock screen request
            GridDisplayFunctions2.LockWindowUpdate(0)
            'Starts the event handlers again
            mblnDefaultEventFire = True
        Finally
            ' This runs even if loading failed, so filling the controls never counts as a user
            ' edit.
            MyBase.Load()
            ' Reset the dirty flag to False
            mSettings.SettingsChanged = False
            Me.IsDirty = False
            Me.Navigator.IsDirty = False
        End Try
    End Sub

    ''' <summary>
    ''' Validate the Publish URL of the PublishSettingsView.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Validate() As Boolean
        Try
            Dim strUrl As String = ""
            Dim strFiletype As String = ""
            strUrl = Trim(PublishUrlTextBox.Text)
            strFiletype = Trim(FileTypeCombo.Text)
            If String.IsNullOrEmpty(strUrl) And String.IsNullOrEmpty(strFiletype) Then
                Return True
            End If
            ' An empty URL is accepted whatever the file type, so the settings can be saved with
            ' no publish address.
            If String.IsNullOrEmpty(strUrl) Then
                Return True
            End If
            If Not (LCase(Trim(strUrl)).StartsWith("http://")) And Not (LCase(Trim(strUrl)).StartsWith("https://")) Then
                MsgBox("Invalid URI. The format of the URL could not be determined.", MsgBoxStyle.Exclamation, AppMessages.AppRuntimeHelpers.MessageBoxTitle)
                PublishUrlTextBox.Focus()
                Return False
            End If
            Return True
        Catch objException As Exception
            ' After an exception the function reaches its end without a Return, so Validate
            ' returns False.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PublishSettingsView", "Validate()", objException.Message)
        End Try
    End Function

    ''' <summary>
    ''' Save the settings to Settings.xml file from these publish settings
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Save()
        'Save MasterSettings
        mSettings.PublishUrl = PublishUrlTextBox.Text
        mSettings.PublishFormat = FileTypeCombo.Text
        ' If no radio is checked, mstrPubType keeps the value from the previous Save.
        If DoNotOverwriteRadio.Checked Then
            ' Removes the access-key marker, so "&Do not overwrite" is stored as "Do not
            ' overwrite".
            mstrPubType = Replace(DoNotOverwriteRadio.Text, "&", "")
        ElseIf OverwriteRadio.Checked Then
            mstrPubType = Replace(OverwriteRadio.Text, "&", "")
        ElseIf CreateVersionRadio.Checked Then
            mstrPubType = Replace(CreateVersionRadio.Text, "&", "")
        End If
        mSettings.PublishOption = mstrPubType

        ' The dirty flags are cleared before the base Save runs.
        Me.IsDirty = False
        Me.Navigator.IsDirty = False

        MyBase.Save()
    End Sub
#End Region

#Region "Control Events"

    ''' <summary>
    ''' Sets DateModified flag to true to indicate the report settings has been changed.
    ''' </summary>
    ''' <param name="sender">The control which fires the event.</param>
    ''' <param name="e">arguments supplied for event.</param>
    ''' <remarks></remarks>
    Private Sub PublishAddress_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles PublishUrlTextBox.TextChanged
        ' Changes made while Load fills the controls are ignored; only user edits after Load mark
        ' the settings as changed.
        If mblnDefaultEventFire Then
            Me.IsDirty = True
            Navigator.IsDirty = True
            mSettings.SettingsChanged = True
            Navigator.SendInvalidateRequest(Me)
        End If
    End Sub

    ''' <summary>
    ''' Sets DateModified flag to true to indicate the report settings has been changed.
    ''' </summary>
    ''' <param name="sender">The control which fires the event.</param>
    ''' <param name="e">arguments supplied for event.</param>
    ''' <remarks></remarks>
    Private Sub PublishFileType_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles FileTypeCombo.SelectedIndexChanged
        If mblnDefaultEventFire Then
            Me.IsDirty = True
            Navigator.IsDirty = True
            mSettings.SettingsChanged = True
            Navigator.SendInvalidateRequest(Me)
        End If
    End Sub
    ''' <summary>
    ''' Sets DateModified flag to true to indicate the report settings has been changed.
    ''' </summary>
    ''' <param name="sender">The control which fires the event.</param>
    ''' <param name="e">arguments supplied for event.</param>
    ''' <remarks></remarks>
    Private Sub OptOverWrite_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles OverwriteRadio.CheckedChanged, DoNotOverwriteRadio.CheckedChanged, CreateVersionRadio.CheckedChanged
        ' CheckedChanged fires for the radio that loses its check as well as the one that gains
        ' it. One click therefore runs this twice, with the same result.
        If mblnDefaultEventFire Then
            Me.IsDirty = True
            Navigator.IsDirty = True
            mSettings.SettingsChanged = True
            Navigator.SendInvalidateRequest(Me)
        End If
    End Sub

#End Region
End Class
