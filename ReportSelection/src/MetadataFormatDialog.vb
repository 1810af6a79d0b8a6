' Lets the user pick a SharePoint view or content type for report metadata and returns that choice
' through public fields. Picking a format (index 0 for view, 1 for content type) clears the name
' box and, when ListUrl is set, starts the status updater. Its ProcessStart event then opens the
' site, finds the list by the last URL segment and fills the name box. OK or Enter copies the name
' and type into SelectedName and SelectedType. ListUrl must be assigned before the form loads for
' the names to be loaded then.
Imports Pelvera.Office.Application.UI
Imports Pelvera.Office.Application.Logging
Imports Microsoft.SharePoint
Imports Pelvera.PELMEDOR

Public Class MetadataFormatDialog
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Read by the caller after DialogResult is OK; SelectedType holds "View" or "ContentType".
    ''' </summary>
    Public SelectedName As String
    Public SelectedType As String
    ''' <summary>
    ''' Full list URL; its last segment after "/" is matched against each list's root folder name.
    ''' </summary>
    Public ListUrl As String

    ''' <summary>
    ''' WithEvents is needed so ProcessStart can be handled below, which is where the list lookup
    ''' runs.
    ''' </summary>
    Private WithEvents processStatusUpdater As New ProcessStatusUpdater(True)
    Private taskRunnerEventSource As New TaskRunnerStatusUpdateEventSource

    ''' <summary>
    ''' A filled name box is accepted for either format; an empty one falls back to "Default" only
    ''' for views, and content types stay open with a warning. Setting DialogResult closes the modal
    ''' form.
    ''' </summary>
    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OkButton.Click
        Me.Refresh()
        If Not ViewOrContentComboBox.Text = "" Then
            If (MetadataFormatComboBox.SelectedIndex = 0) Then
                Me.SelectedName = ViewOrContentComboBox.Text
                Me.SelectedType = "View"
                Me.DialogResult = Windows.Forms.DialogResult.OK
            ElseIf (MetadataFormatComboBox.SelectedIndex = 1) Then
                Me.SelectedName = ViewOrContentComboBox.Text
                Me.SelectedType = "ContentType"
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If
        Else
            If (MetadataFormatComboBox.SelectedIndex = 0) Then
                ' SelectedType is not set here; it keeps "View" from the index-change handler.
                Me.SelectedName = "Default"
                Me.DialogResult = Windows.Forms.DialogResult.OK
            ElseIf (MetadataFormatComboBox.SelectedIndex = 1) Then
                MessageBox.Show("Please specify content type name.", Pelvera.PELMEDOR.Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Setting index 0 raises SelectedIndexChanged, which clears the text, so "Default" must be
    ''' assigned afterwards to show.
    ''' </summary>
    Private Sub MetadataFormatDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        MetadataFormatComboBox.SelectedIndex = 0
        ViewOrContentComboBox.Text = "Default"
    End Sub

    Private Sub MetadataFormatComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MetadataFormatComboBox.SelectedIndexChanged
        If MetadataFormatComboBox.SelectedIndex = 0 Then
            Me.ViewOrContentComboBox.Text = ""
            Me.SelectedType = "View"
        ElseIf MetadataFormatComboBox.SelectedIndex = 1 Then
            ViewOrContentComboBox.Text = ""
        End If

        ' The lookup runs through StartProcess, whose ProcessStart event calls
        ' GetMetadataViewOrContentTypeFromList.
        If ListUrl <> "" Then
            Dim errString As String = ""
            If String.IsNullOrEmpty(errString) Then
                processStatusUpdater.CanCancel = True
                processStatusUpdater.StartProcess(Nothing, "Validating", Nothing)
            Else
                TaskRunnerStatusUpdates.OnTaskRunnerMarquee(True)
                GetMetadataViewOrContentTypeFromList()
            End If
        End If
    End Sub

    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Same acceptance rules as OkButton_Click for Return, except an empty name shows a warning for
    ''' either format instead of defaulting.
    ''' </summary>
    Private Sub PRMetadataFormat_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If e.KeyData = Keys.Return Then
            If Not ViewOrContentComboBox.Text = "" Then
                If (MetadataFormatComboBox.SelectedIndex = 0) Then
                    Me.SelectedName = ViewOrContentComboBox.Text
                    Me.SelectedType = "View"
                    Me.DialogResult = Windows.Forms.DialogResult.OK
                ElseIf (MetadataFormatComboBox.SelectedIndex = 1) Then
                    Me.SelectedName = ViewOrContentComboBox.Text
                    Me.SelectedType = "ContentType"
                    Me.DialogResult = Windows.Forms.DialogResult.OK
                Else
                    MessageBox.Show("Please specify any one of the metadata settings.", Pelvera.PELMEDOR.Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            Else
                If (MetadataFormatComboBox.SelectedIndex = 0) Then
                    MsgBox("Please specify valid View Name.", MsgBoxStyle.Exclamation, Pelvera.PELMEDOR.Common.Product._shortName)
                ElseIf (MetadataFormatComboBox.SelectedIndex = 1) Then
                    MsgBox("Please specify valid Content Type Name.", MsgBoxStyle.Exclamation, Pelvera.PELMEDOR.Common.Product._shortName)
                End If
            End If
        End If
    End Sub


    Private Sub MetadataFormatComboBox_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MetadataFormatComboBox.KeyDown
        ' Each key press clears the displayed text, so the format comes from selection rather than
        ' typing.
        MetadataFormatComboBox.Text = ""
    End Sub


    ''' <summary>
    ''' Connects to the site at ListUrl, finds the list and fills the name box with its view titles
    ''' or content type names. Any exception, such as a bad URL or a list with no content types, is
    ''' logged rather than raised.
    ''' </summary>
    Private Sub GetMetadataViewOrContentTypeFromList()
        Dim site As SPSite = Nothing
        Dim web As SPWeb = Nothing

        Try

            ViewOrContentComboBox.Items.Clear()
            ViewOrContentComboBox.Text = ""
            ' Percentage 0 switches the progress display to marquee style.
            UpdateProgressStatus("Loading...", 0)

            Dim objList As SPList = Nothing

            Dim siteURL As String = String.Empty
            siteURL = Me.ListUrl

            site = New SPSite(siteURL)
            web = site.OpenWeb()


            Dim listTitle As String = String.Empty
            ' For ".../sites/team/Shared Documents" this yields "Shared Documents"; a trailing "/"
            ' yields an empty string.
            listTitle = Mid(siteURL, InStrRev(siteURL, "/") + 1)

            Dim lists As SPListCollection = web.Lists
            ' Loads each list's root folder with the collection so RootFolder.Name can be compared
            ' below.
            lists.IncludeRootFolder = True
            For Each list As SPList In lists
                ' Case-insensitive, so "shared documents" matches "Shared Documents".
                If String.Compare(list.RootFolder.Name, listTitle, True) = 0 Then
                    ' The loop exits once the list is found; the web is released when the lookup ends.
                    lists = Nothing
                    objList = list
                    Exit For
                End If
            Next

            If UriTextFormatter.ValidationRules.DoesSharePointListExist(siteURL, True, False) Then

                listTitle = siteURL.Substring(siteURL.LastIndexOf("/") + 1)

                Select Case MetadataFormatComboBox.SelectedIndex
                    Case 0

                        ' Untitled views are not listed, but a default view still sets the box
                        ' text even if its title is empty.
                        For Each objView As SPView In objList.Views
                            If Not objView.Title = "" Then
                                ViewOrContentComboBox.Items.Add(objView.Title)
                            End If
                            'Display the default view name
                            If objView.DefaultView = True Then
                                ViewOrContentComboBox.Text = objView.Title
                            End If
                        Next

                    Case 1

                        For Each objContentType As SPContentType In objList.ContentTypes
                            ViewOrContentComboBox.Items.Add(objContentType.Name)
                        Next
                        ' Shows the first content type name as the initial choice.
                        ViewOrContentComboBox.Text = CStr(ViewOrContentComboBox.Items(0))

                End Select

            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListScopeURLPage", "GetMetadataViewOrContentType()", ex.Message)
        Finally
            ' SPWeb and SPSite are disposed here so their resources are released even after a
            ' logged exception.
            If Not web Is Nothing Then
                web.Close()
                web.Dispose()
                web = Nothing
            End If
            If Not site Is Nothing Then
                site.Dispose()
            End If
        End Try

    End Sub

    Private Sub processStatusUpdater_ProcessStart(ByVal process As System.Object, ByVal e As Pelvera.Office.Application.UI.ProcessStartEventArgs) Handles processStatusUpdater.ProcessStart
        processStatusUpdater.CanCancel = True
        GetMetadataViewOrContentTypeFromList()
    End Sub

    ''' <summary>
    ''' Always returns the instance created with the form; assigned values are not stored.
    ''' </summary>
    Public Property TaskRunnerStatusUpdates() As TaskRunnerStatusUpdateEventSource
        Get
            Return taskRunnerEventSource
        End Get
        Set(ByVal value As TaskRunnerStatusUpdateEventSource)

        End Set
    End Property


    ''' <summary>
    ''' A positive percentage shows determinate progress; zero or negative switches to marquee with
    ''' the status text only. Failures are logged, not raised.
    ''' </summary>
    Private Sub UpdateProgressStatus(ByVal status As String, ByVal percentage As Integer)
        Try
            If percentage > 0 Then
                processStatusUpdater.MarqueeStyle = False
                processStatusUpdater.OnProcessStatusUpdate(status, percentage)
            Else
                processStatusUpdater.MarqueeStyle = True
                processStatusUpdater.OnProcessStatusUpdate(status)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "UpdateProgressStatus()", ex.Message)
        End Try
    End Sub
End Class
