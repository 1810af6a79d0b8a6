' Fills two combo boxes from the shared month list, with the start box in reverse order and the
' end box in list order, leaving out the "Total Hits" entry. On load it either restores the stored
' start and end months, putting them back in order if they are reversed, or picks default
' selections. The OK handler checks the chosen months by their positions in that shared list. It
' sets the dialog result only when the check passes.
Imports Pelvera.Office.Application.Logging

''' <summary>
''' Lets the user pick a start and end month from ReportContext.UsageMonths.AvailableMonths. It closes
''' with OK only when the start month's index in that list is at least the end month's index.
''' </summary>
Public Class MonthSelectionDialog
    Private _fromDate As String
    Private _toDate As String

    Public Sub New(ByVal fromDate As String, ByVal toDate As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _fromDate = fromDate
        _toDate = toDate


    End Sub
    Private Sub STSReportMonthSelectionDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Me.StartMonthComboBox.Items.Clear()
            Me.EndMonthComboBox.Items.Clear()
            Dim tempDate As String

            For I As Integer = 0 To ReportContext.UsageMonths.AvailableMonths.Count - 1
                tempDate = ""
                tempDate = ReportContext.UsageMonths.AvailableMonths.Item(ReportContext.UsageMonths.AvailableMonths.Count - (I + 1))
                If tempDate <> "Total Hits" Then
                    Me.StartMonthComboBox.Items.Add(tempDate)
                End If

                tempDate = ""
                tempDate = ReportContext.UsageMonths.AvailableMonths.Item(I)
                If tempDate <> "Total Hits" Then
                    Me.EndMonthComboBox.Items.Add(tempDate)
                End If
            Next

            ' The stored pair is used only when both months are non-empty. Otherwise the defaults
            ' below apply.
            If ReportContext.UsageMonths.StartMonth <> "" AndAlso ReportContext.UsageMonths.EndMonth <> "" Then
                DisplayStartAndEndMonthsForSTSReports()
            Else

                If ReportContext.UsageMonths.AvailableMonths.Count > 0 Then
                    ' Counts back 12 from the list size, with a floor of 0. For 20 months this
                    ' selects index 8, and for 5 months it selects index 0.
                    StartMonthComboBox.SelectedIndex = Math.Max(0, ReportContext.UsageMonths.AvailableMonths.Count - 12)
                End If
                ' With an empty list this assignment throws. The catch below logs the error, and
                ' the boxes stay empty.
                EndMonthComboBox.SelectedIndex = 0
            End If
        Catch ex As Exception
            ' Errors are logged rather than rethrown, so the dialog still opens with whatever was
            ' filled before the failure.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "STSReportMonthSelectionDialog_Load()", ex.Message)
        End Try

    End Sub


    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OkButton.Click
        Dim iStartmonthIndex As Integer
        Dim iEndmonthIndex As Integer

        ' Looks up positions in AvailableMonths itself rather than in the combo boxes, because the
        ' two boxes list the months in opposite orders.
        iStartmonthIndex = ReportContext.UsageMonths.AvailableMonths.IndexOf(StartMonthComboBox.SelectedItem)
        iEndmonthIndex = ReportContext.UsageMonths.AvailableMonths.IndexOf(EndMonthComboBox.SelectedItem)

        ' Choosing the same month in both boxes gives equal indexes and passes the check. On
        ' failure the form stays open after the message.
        If iStartmonthIndex >= iEndmonthIndex Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            MessageBox.Show("Start month should be less than End month.", "SharePoint Farm Reporter", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Treats characters from index 4 on as the year and the first three as the month name. For
    ''' "Mar 2021" that gives 2021 and "Mar". It then shows the later month in the end box and the
    ''' earlier one in the start box.
    ''' </summary>
    Private Sub DisplayStartAndEndMonthsForSTSReports()
        Try
            Dim startYear As Integer
            Dim strEndMonth As String
            Dim strStartMonth As String
            Dim iStartMonth As Integer
            Dim iEndMonth As Integer
            strStartMonth = ""
            strEndMonth = ""
            ' CInt throws on a non-numeric year, and the catch logs it. The box text is then left
            ' unset.
            startYear = CInt(ReportContext.UsageMonths.StartMonth.Substring(4))
            ' iStartMonth holds the end month's year here and is reused for a month number below.
            iStartMonth = CInt(ReportContext.UsageMonths.EndMonth.Substring(4))

            ' Start "Jan 2022" and end "Dec 2021" give 2022 > 2021, so the end box shows "Jan
            ' 2022" and the start box shows "Dec 2021".
            If startYear > iStartMonth Then
                EndMonthComboBox.Text = ReportContext.UsageMonths.StartMonth
                StartMonthComboBox.Text = ReportContext.UsageMonths.EndMonth
            ElseIf startYear = iStartMonth Then
                strStartMonth = ReportContext.UsageMonths.StartMonth.Substring(0, 3)
                strEndMonth = ReportContext.UsageMonths.EndMonth.Substring(0, 3)
                iStartMonth = GetMonthNumber(strStartMonth)
                iEndMonth = GetMonthNumber(strEndMonth)
                If iStartMonth > iEndMonth Then
                    EndMonthComboBox.Text = ReportContext.UsageMonths.StartMonth
                    StartMonthComboBox.Text = ReportContext.UsageMonths.EndMonth
                Else
                    EndMonthComboBox.Text = ReportContext.UsageMonths.EndMonth
                    StartMonthComboBox.Text = ReportContext.UsageMonths.StartMonth
                End If
            Else
                ' The start year is earlier, so the stored order is kept.
                EndMonthComboBox.Text = ReportContext.UsageMonths.EndMonth
                StartMonthComboBox.Text = ReportContext.UsageMonths.StartMonth
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "DisplayStartAndEndMonthsForSTSReports()", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Matching is case-sensitive on three-letter English abbreviations. Any other text returns 0
    ''' because i is never assigned.
    ''' </summary>
    Private Function GetMonthNumber(ByVal strMonth As String) As Integer
        Dim i As Integer
        Try
            Select Case strMonth
                Case "Jan"
                    i = 1
                Case "Feb"
                    i = 2
                Case "Mar"
                    i = 3
                Case "Apr"
                    i = 4
                Case "May"
                    i = 5
                Case "Jun"
                    i = 6
                Case "Jul"
                    i = 7
                Case "Aug"
                    i = 8
                Case "Sep"
                    i = 9
                Case "Oct"
                    i = 10
                Case "Nov"
                    i = 11
                Case "Dec"
                    i = 12
            End Select
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetMonthName()", ex.Message)

        End Try
        Return i
    End Function
End Class
