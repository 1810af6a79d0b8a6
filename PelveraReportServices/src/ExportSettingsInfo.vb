''' <summary>
''' The settings of one export: report, product, output folder, format, evaluation limit and the
''' rows or headers to write.
''' </summary>
Public Class ExportSettingsInfo
    Public Property ReportName As String
    Public Property ReportGenerateDate As String
    Public Property ErrorLogFilePath As String
    Public Property ApplicationName As String
    Public Property ApplicationVersion As String
    Public Property ApplicationDirectoryPath As String
    Public Property IsEval As Boolean
    Public Property MaxEvalRecordCount As Integer
    Public Property CurrentDateTime As String
    Public Property ReportHeadervalues As New Dictionary(Of String, String)
    Public Property ExportFormat As String
    Public Property XLSVersion As String
    Public Property Grd As DataGridView
    Public Property DomainName As String
    Public Property ServerName As String
End Class
