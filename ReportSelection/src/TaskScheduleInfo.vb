''' <summary>
''' One schedule of a task as DatabaseManager reads it from and writes it to the scheduler.
''' ScheduleType: 0 daily (Days = every N days), 1 weekly (Days = weekdays, Week = every N weeks),
''' 2 monthly by date (Days, Months), 3 monthly by weekday (Year = week of month, YearMonth =
''' weekday, Months), 4 once, 5 at system start, 6 at logon, 7 when idle (Days = idle minutes).
''' Dates are text in MM/dd/yyyy order.
''' </summary>
Public Class TaskScheduleInfo
    Public ScheduleType As Integer
    Public Days As Long
    Public Week As Long
    Public Months As Long
    Public Year As Long
    Public YearMonth As Long
    Public StartDate As String = ""
    Public EndDate As String = ""
    Public StartTime As String = ""
    Public EndStatus As Boolean
    Public RepeatTimes As Long
    Public RepeatTimesValues As Long
    Public RepeatUntil As String = ""
    Public RepeatStatus As Boolean
    Public Account As String = ""
    Public Password As String = ""
End Class
