' Nested helpers of SiteReportGenerator. RegionalSettingsInfo turns numeric regional-setting
' values into display text: the work-day bitmask, first day of week, first week of year, an hour
' label from minutes, and a locale name. Each of these helpers catches and logs its own errors and
' returns its default text. The matcher classes compare a target text case-insensitively against
' group, user, list item or DataRow values, and they read public fields the caller must set first.
' A filter enum and a per-web worker delegate follow.
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint
Imports System.Data
Imports Pelvera.Office.Application.Logging

Partial Public Class SiteReportGenerator
    Implements IPermissionReporter

    Partial Private Class RegionalSettingsInfo

        ''' <summary>
        ''' Reads the bitmask into binary digits, least significant first, then maps bit 6 (64) to
        ''' Sun down to bit 0 (1) to Sat. For example, 62 gives "0111110" and returns "Mon, Tue,
        ''' Wed, Thu, Fri".
        ''' </summary>
        Private Function GetWeeklyWorkDays2(ByVal workDays As Short) As Object
            Dim result As String = ""
            Try
                ' Each pass appends the lowest remaining bit, so index 0 of the string is bit 0.
                While workDays > 0
                    If Not String.IsNullOrEmpty(result) Then
                        result = result & workDays Mod 2
                    Else
                        result = workDays Mod 2
                    End If
                    workDays = workDays \ 2
                End While
                ' Padding on the right fills the high bits with zeros so indexes 0 to 6 always
                ' exist; bits above 6 are never read, and 0 yields "0000000", which returns an
                ' empty string.
                Dim padCount As Short = 7
                If result.Length < 7 Then
                    padCount = padCount - result.Length
                    While padCount > 0
                        result = result + "0"
                        padCount = padCount - 1
                    End While
                End If
                Dim data() As Char = result.ToCharArray()
                result = ""
                ' Days are emitted in order from Sun to Sat, with ", " between them; the first day
                ' found starts the text.
                If data(6) = "1" Then
                    result = result + "Sun"
                End If
                If data(5) = "1" Then
                    result = IIf(String.IsNullOrEmpty(result), "Mon", result + ", Mon")
                End If
                If data(4) = "1" Then
                    result = IIf(String.IsNullOrEmpty(result), "Tue", result + ", Tue")
                End If
                If data(3) = "1" Then
                    result = IIf(String.IsNullOrEmpty(result), "Wed", result + ", Wed")
                End If
                If data(2) = "1" Then
                    result = IIf(String.IsNullOrEmpty(result), "Thu", result + ", Thu")
                End If
                If data(1) = "1" Then
                    result = IIf(String.IsNullOrEmpty(result), "Fri", result + ", Fri")
                End If
                If data(0) = "1" Then
                    result = IIf(String.IsNullOrEmpty(result), "Sat", result + ", Sat")
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GetWeeklyWorkDays()", ex.Message)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Any value outside 0 to 6 returns an empty string.
        ''' </summary>
        Private Function GetFirstDayOfWeek() As String
            Dim result As String = ""
            Try
                Select Case _regionalSettings.FirstDayOfWeek
                    Case 0
                        result = "Sunday"
                    Case 1
                        result = "Monday"
                    Case 2
                        result = "Tuesday"
                    Case 3
                        result = "Wednesday"
                    Case 4
                        result = "Thursday"
                    Case 5
                        result = "Friday"
                    Case 6
                        result = "Saturday"
                End Select
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GetFirstDayOfWeek", ex.Message)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Any value outside 0 to 2 returns an empty string.
        ''' </summary>
        Private Function GetFirstWeekOfYear2() As String
            Dim result As String = ""
            Try
                Select Case _regionalSettings.FirstWeekOfYear
                    Case 0
                        result = "Starts on Jan 1"
                    Case 1
                        result = "First full week"
                    Case 2
                        result = "First 4-day week"
                End Select
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GetFirstWeekOfYear()", ex.Message)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Treats minutes as time since midnight and keeps only the whole hour, so minutes within
        ''' the hour are dropped.
        ''' </summary>
        Private Function GetWorkHour(ByVal minutes As Short) As String
            Dim result As String = "12 AM"
            Try
                If minutes = 0 Then
                    result = "12 AM"
                    Return result
                End If
                If minutes = 720 Then
                    result = "12 PM"
                    Return result
                End If
                If minutes > 720 Then
                    result = minutes \ 60
                    ' IIf evaluates both branches before choosing; 750 gives hour 12 and so "12
                    ' PM", while 1020 gives 17 - 12, so "5 PM".
                    result = IIf(minutes \ 60 = 12, 12, result - 12) & " PM"
                Else
                    result = minutes \ 60
                    ' Hour 0 shows as 12, so 30 gives "12 AM", while 540 gives "9 AM".
                    result = IIf(minutes \ 60 = 0, 12, result) & " AM"
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WorkHour()", ex.Message)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' 1033 skips the scan. Any other id takes the display name of the last locale whose LCID
        ''' matches, and an id with no match keeps the default text.
        ''' </summary>
        Private Function GetLocale2(ByVal localeId As UInteger) As String
            Dim result As String = "English (United States)"
            Try
                If localeId = 1033 Then
                    result = "English (United States)"
                Else
                    For Each oLocale As SPLocale In _regionalSettings.Locales
                        If localeId = oLocale.LCID Then
                            result = oLocale.DisplayName
                        End If
                    Next
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GetLocale()", ex.Message)
            End Try
            Return result
        End Function

    End Class

    Friend Class GroupNameMatcher
        Public TargetName As String

        ''' <summary>
        ''' True when either the group's Name or its LoginName equals TargetName, ignoring case; Or
        ''' evaluates both comparisons.
        ''' </summary>
        Public Function MatchesGroup(ByVal group As SPGroup) As Boolean
            Dim result As Boolean = String.Equals(group.Name, TargetName, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(group.LoginName, TargetName, StringComparison.InvariantCultureIgnoreCase)
            Return result
        End Function

        Friend Class AssignmentContext
            Public RoleAssignment As SPRoleAssignment
            Public PrincipalId As Guid
            Public Owner As GroupNameMatcher

            ''' <summary>
            ''' Copies RoleAssignment and PrincipalId but not Owner, so Owner must be set before
            ''' MatchesUser is called. Passing Nothing leaves every field at its default.
            ''' </summary>
            Public Sub New(ByVal other As AssignmentContext)
                If other IsNot Nothing Then
                    RoleAssignment = other.RoleAssignment
                    PrincipalId = other.PrincipalId
                End If
            End Sub

            ''' <summary>
            ''' True when the user's LoginName or Name equals the owner's TargetName, ignoring case.
            ''' </summary>
            Public Function MatchesUser(ByVal users As SPUser) As Boolean
                Dim result As Boolean = String.Equals(users.LoginName, Owner.TargetName, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(users.Name, Owner.TargetName, StringComparison.InvariantCultureIgnoreCase)
                Return result
            End Function

            Public Function MatchesListItem(ByVal newItem As SPListItem) As Boolean
                ' PrincipalId addresses the item's field by Guid, and that value's text is
                ' compared with the name of the assignment's member.
                Dim result As Boolean = String.Equals(newItem(PrincipalId).ToString(), RoleAssignment.Member.Name, StringComparison.InvariantCultureIgnoreCase)
                Return result
            End Function
        End Class
    End Class

    Friend Class ListRowMatcher
        Public Row As DataRow

        Friend Class ColumnCursor
            Public ColumnIndex As Integer
            Public ParentMatcher As ListRowMatcher

            ''' <summary>
            ''' Reads the cell in column ColumnIndex of the parent's Row; a DBNull cell turns into
            ''' an empty string, so it matches an empty item.
            ''' </summary>
            Public Function MatchesValue(ByVal item As String) As Boolean
                Dim result As Boolean = String.Equals(item, ParentMatcher.Row(ColumnIndex).ToString(), StringComparison.InvariantCultureIgnoreCase)
                Return result
            End Function
        End Class
    End Class

    Friend Class TableRowMatcher
        Public Row As DataRow

        Friend Class ColumnCursor
            Public ColumnIndex As Integer
            Public ParentMatcher As TableRowMatcher

            ''' <summary>
            ''' Works the same way as ListRowMatcher.ColumnCursor but reads from a TableRowMatcher
            ''' row.
            ''' </summary>
            Public Function MatchesValue(ByVal item As String) As Boolean
                Dim result As Boolean = String.Equals(item, ParentMatcher.Row(ColumnIndex).ToString(), StringComparison.InvariantCultureIgnoreCase)
                Return result
            End Function
        End Class
    End Class

    Public Enum ReportFilter As Integer
        ''' <summary>
        ''' Zero, so an unassigned ReportFilter reads as Unset.
        ''' </summary>
        Unset = 0
        Mode1 = 1
        Mode2 = 2
        Mode3 = 3
    End Enum

    ''' <summary>
    ''' Signature for work that runs against a single web.
    ''' </summary>
    Public Delegate Sub ReportWorkerDelegate(ByVal web As SPWeb)

End Class
