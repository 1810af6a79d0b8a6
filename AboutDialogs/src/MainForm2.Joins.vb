''' <summary>
''' The names under which the report forms, the grid functions and the dialogs reach the controls
''' and values of the main window. Each stands for the control or value beside it; the items the
''' window does not show are kept at the end, so that the forms can still switch them.
''' </summary>
Partial Public Class MainForm2

    ''' <summary>The filter set by the Quick Filter dialog (CurrentFilter).</summary>
    Public Property RowFilter() As String
        Get
            Return CurrentFilter
        End Get
        Set(ByVal value As String)
            CurrentFilter = value
        End Set
    End Property

    ''' <summary>The total hits update that the Quick Filter dialog builds for monthly reports.</summary>
    Public TotalHitsUpdateSql As String = ""

    ''' <summary>Opens a report chosen in a report form's wizard (ReloadQuickReportsWizard).</summary>
    Public Sub ShowReportForm(ByVal frm As Form, ByVal selection As TreeNodeData)
        ReloadQuickReportsWizard(frm, selection)
    End Sub

    Public Sub OpenReport(ByVal frm As Form, ByVal selection As TreeNodeData)
        ReloadQuickReportsWizard(frm, selection)
    End Sub

    Public Sub SurroundCellsWithBorders(ByVal frm As Form, ByVal selection As TreeNodeData)
        ReloadQuickReportsWizard(frm, selection)
    End Sub

    ' The row count of the status bar.
    Friend ReadOnly Property RowCountLabel() As ToolStripStatusLabel
        Get
            Return LblQuickReportsRowCount
        End Get
    End Property

    Friend ReadOnly Property RowCountStatusLabel() As ToolStripStatusLabel
        Get
            Return LblQuickReportsRowCount
        End Get
    End Property

    Friend ReadOnly Property ToolStripLabelNumRows() As ToolStripStatusLabel
        Get
            Return LblQuickReportsRowCount
        End Get
    End Property

    Friend ReadOnly Property StaMsgs2() As ToolStripStatusLabel
        Get
            Return LblQuickReportsRowCount
        End Get
    End Property

    ' Tools > Error Alert: whether permission errors are shown as they occur.
    Friend ReadOnly Property mnuShowAlert() As MenuItem
        Get
            Return ErrorAlertMenuItem
        End Get
    End Property

    Friend ReadOnly Property mnuOnlyError() As MenuItem
        Get
            Return ErrorAlertMenuItem
        End Get
    End Property

    ' The status bar buttons that tell of errors, a filter and a custom view.
    Friend ReadOnly Property MnuErrorDetails() As ToolStripButton
        Get
            Return ErrorButton
        End Get
    End Property

    Friend ReadOnly Property FilterIndicator() As ToolStripButton
        Get
            Return FilterStatusButton
        End Get
    End Property

    Friend ReadOnly Property GetFilterString() As ToolStripButton
        Get
            Return FilterStatusButton
        End Get
    End Property

    Friend ReadOnly Property MnuCustomViewMessage() As ToolStripButton
        Get
            Return CustomViewStatusButton
        End Get
    End Property

    ' The web application report shows and hides it as the other reports do FilterIndicator.
    Friend ReadOnly Property btnFilter() As ToolStripButton
        Get
            Return FilterStatusButton
        End Get
    End Property

    ' The toolbar and menu actions on the open report.
    Friend ReadOnly Property FilterCriteriaMenuItem() As MenuItem
        Get
            Return FilterMenuItem
        End Get
    End Property

    Friend ReadOnly Property MnuCustomview() As ToolStripButton
        Get
            Return CustomizeButton
        End Get
    End Property

    Friend ReadOnly Property btnExecuteReport() As ToolStripButton
        Get
            Return RefreshButton
        End Get
    End Property

    Friend ReadOnly Property MnuExportAll() As ToolStripButton
        Get
            Return ExportButton
        End Get
    End Property

    Friend ReadOnly Property MnuExports() As MenuItem
        Get
            Return ExportMenuItem
        End Get
    End Property

    Friend ReadOnly Property mnuEmailFiltered() As ToolStripButton
        Get
            Return EmailButton
        End Get
    End Property

    Friend ReadOnly Property PrintButton() As ToolStripMenuItem
        Get
            Return PrintMenuItem
        End Get
    End Property

    Friend ReadOnly Property PrintPreviewButton() As ToolStripMenuItem
        Get
            Return PrintMenuItem
        End Get
    End Property

    Friend ReadOnly Property PrintPreviewMenuItem() As ToolStripMenuItem
        Get
            Return PrintMenuItem
        End Get
    End Property

    ' Items that the report forms switch but that this window does not show.
    Friend ReadOnly MnuExportFiltered As New ToolStripMenuItem
    Friend ReadOnly mnuSettings As New ToolStripMenuItem
    Friend ReadOnly btnCancelOperation As New ToolStripMenuItem
    Friend ReadOnly cmdCancelTask As New ToolStripMenuItem
    Friend ReadOnly btnOpenExcel As New ToolStripMenuItem
    Friend ReadOnly mnuOpenExcelFile As New ToolStripMenuItem
    Friend ReadOnly EditWithExcelToolStripMenuItem As New ToolStripMenuItem
    Friend ReadOnly scheduleTreeToolStripMenuItem As New ToolStripMenuItem
    Friend ReadOnly setLimitToolStripMenuItem As New ToolStripMenuItem
    Friend ReadOnly AllowSitecollectionremoteAccessToolStripMenuItem As New ToolStripMenuItem
    Friend ReadOnly LogFileViewToolStripMenuItem As New ToolStripMenuItem
    Friend ReadOnly CopyButton As New ToolStripMenuItem
    Friend ReadOnly SaveButton As New ToolStripMenuItem
    Friend ReadOnly SortMenuItem As New ToolStripMenuItem
    Friend ReadOnly SheetAddMenuItem As New ToolStripMenuItem
    Friend ReadOnly ChangeLogSheetDeleteMenuItem As New ToolStripMenuItem
    Friend ReadOnly MoreActionsDeleteSheetMenuItem As New ToolStripMenuItem
    Friend ReadOnly MoreActionsRenameSheetMenuItem As New ToolStripMenuItem
    Friend ReadOnly SheetRightClickRenameMenuItem As New ToolStripMenuItem
    Friend ReadOnly ChangeLogSheetSendMailMenuItem As New ToolStripMenuItem

End Class
