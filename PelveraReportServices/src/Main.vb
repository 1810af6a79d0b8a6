''' <summary>
''' The export that the main window runs on the report it shows. It is the job of
''' ScheduleExporter under the name the caller uses: the constructor takes the exporter object,
''' the headers and the evaluation record limit before the format.
''' </summary>
Public Class Main
    Inherits ScheduleExporter

    ''' <param name="IsMDBDatabase">False: the rows come from SQL Server (the only source this class exports from).</param>
    Sub New(ByVal strapplicationName As String, ByVal strApplicationShortName As String, ByVal strapplicationVersion As String, _
            ByVal strapplicationDirectoryPath As String, ByVal strerrorLogFilePath As String, ByVal isEvalVersion As Boolean, _
            ByVal strReportName As String, ByVal strReportGeneratedDate As String, ByRef objCustomformat As Object, _
            ByVal ReportHeaders As Dictionary(Of String, String), ByVal MaxiEvalRecordCount As Long, ByVal strReportFormat As String, _
            ByVal IsMDBDatabase As Boolean)
        MyBase.New(strapplicationName, strApplicationShortName, strapplicationVersion, strapplicationDirectoryPath, strerrorLogFilePath, _
                   isEvalVersion, strReportName, strReportGeneratedDate, strReportFormat, objCustomformat, ReportHeaders, MaxiEvalRecordCount)
    End Sub

    Sub ExportReportsInteractivewithSQL(ByVal CustomformatObject As Object, ByVal SQLQuery As String, ByVal DatabaseName As String, _
                                        ByVal SqlServername As String, ByVal AuthenticationMode As AuthenticationMode, _
                                        ByVal UserName As String, ByVal Password As String, Optional ByVal errorMessage As String = "")
        ScheduleReportExportSQL(CustomformatObject, SQLQuery, DatabaseName, SqlServername, AuthenticationMode, UserName, Password, errorMessage)
    End Sub
End Class
