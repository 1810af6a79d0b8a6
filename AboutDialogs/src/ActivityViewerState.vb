''' <summary>
''' A run of a task as the activity viewer steps through them: its start and end times and
''' whether it is the first or the last run of the list.
''' </summary>
Public Interface IReportCollector
    ReadOnly Property StartTime() As String
    ReadOnly Property EndTime() As String
    ReadOnly Property IsFirstTaskHistoryEvent() As Boolean
    ReadOnly Property IsLastTaskHistoryEvent() As Boolean
    Sub MoveNext()
    Sub MovePrev()
End Interface

''' <summary>
''' The run shown by the activity viewer. The runs are the rows of the task status grid
''' (ActiveViewerGrid: task name, start time, end time), newest first; MoveNext steps up the grid,
''' MovePrev down, and with followGridSelection the grid's selection follows.
''' </summary>
Public Class ActivityViewerState
    Implements IReportCollector

    Public Shared ActiveViewerGrid As DataGridView

    Private ReadOnly _followGridSelection As Boolean
    Private _startTime As String = ""
    Private _endTime As String = ""
    Private _isFirst As Boolean
    Private _isLast As Boolean

    Public Sub New(ByVal followGridSelection As Boolean)
        _followGridSelection = followGridSelection
        ReadSelectedRow()
    End Sub

    Public ReadOnly Property StartTime() As String Implements IReportCollector.StartTime
        Get
            Return _startTime
        End Get
    End Property

    Public ReadOnly Property EndTime() As String Implements IReportCollector.EndTime
        Get
            Return _endTime
        End Get
    End Property

    Public ReadOnly Property IsFirstTaskHistoryEvent() As Boolean Implements IReportCollector.IsFirstTaskHistoryEvent
        Get
            Return _isFirst
        End Get
    End Property

    Public ReadOnly Property IsLastTaskHistoryEvent() As Boolean Implements IReportCollector.IsLastTaskHistoryEvent
        Get
            Return _isLast
        End Get
    End Property

    Public Sub SetStartTime(ByVal value As String)
        _startTime = value
    End Sub

    Public Sub SetEndTime(ByVal value As String)
        _endTime = value
    End Sub

    ''' <summary>Forward (up) is disabled on the first run.</summary>
    Public Sub IsDisableFwrdBtn(ByVal value As Boolean)
        _isFirst = value
    End Sub

    ''' <summary>Backward (down) is disabled on the last run.</summary>
    Public Sub IsDisableBwrdBtn(ByVal value As Boolean)
        _isLast = value
    End Sub

    Public Sub MoveNext() Implements IReportCollector.MoveNext
        Move(-1)
    End Sub

    Public Sub MovePrev() Implements IReportCollector.MovePrev
        Move(1)
    End Sub

    Private Sub Move(ByVal offset As Integer)
        If ActiveViewerGrid Is Nothing OrElse ActiveViewerGrid.SelectedRows.Count = 0 Then Return
        Dim index As Integer = ActiveViewerGrid.SelectedRows(0).Index + offset
        If index < 0 OrElse index >= ActiveViewerGrid.RowCount Then Return
        If _followGridSelection Then
            ActiveViewerGrid.ClearSelection()
            ActiveViewerGrid.Rows(index).Selected = True
        End If
        ReadRow(index)
    End Sub

    Private Sub ReadSelectedRow()
        If ActiveViewerGrid IsNot Nothing AndAlso ActiveViewerGrid.SelectedRows.Count > 0 Then
            ReadRow(ActiveViewerGrid.SelectedRows(0).Index)
        End If
    End Sub

    Private Sub ReadRow(ByVal index As Integer)
        Dim row As DataGridViewRow = ActiveViewerGrid.Rows(index)
        _startTime = CStr(row.Cells(1).Value)
        _endTime = CStr(row.Cells(2).Value)
        _isFirst = (index = 0)
        _isLast = (index = ActiveViewerGrid.RowCount - 1)
    End Sub

End Class
