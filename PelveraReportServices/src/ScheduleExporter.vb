' Drives a scheduled report export: the constructor records report and product settings, merges
' header values, creates the output writer for the requested format and starts it. A data method
' then runs a query against SQL Server or an Access database file and hands the open reader and
' its column names to that writer. EndCustomExportprocess finishes the writer, so the expected
' order is New, then a data method, then EndCustomExportprocess with the same format object. The
' format object is typed Object, so its members are late-bound and a missing member fails only at
' run time.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.Data.OleDb
Public Class ScheduleExporter

    ''' <summary>
    ''' Passed as the source label to every WriteToLog call in this class.
    ''' </summary>
    Private modName As String = "Pelvera.ReportServices - ScheduleExporter"
    Private objcustomCSV As New CustomCSVExport
    Private objcustomHTML As New CustomHTMLExport
    Private objcustomxls As New CustomExcelExport

    Private objExportSettingInfo As ExportSettingsInfo = Nothing
    Private objdatareaderSQL As Object = Nothing
    Private objdatareaderSQLPre2008 As Object = Nothing

    Public Property ReportGenerateDate As String
    Public IsEval As Boolean
    Public EvalMessage As String
    Public MaxEvalRecordCount As Integer
    Public Property ApplicationDirectoryPath As String
    Public Property ApplicationVersion As String
    Public Property ApplicationName As String
    Public Property ApplicationShortName As String
    Public Property ReportName As String
    Public Property ErrorLogFilePath As String
    Public Property CurrentDateTime As String
    ''' <summary>
    ''' Always starts with the "Report Name" entry from the constructor; caller headers with other
    ''' keys are appended after it.
    ''' </summary>
    Public Property ReportHeadervalues As New Dictionary(Of String, String)

    ''' <summary>
    ''' Errors raised here are logged and not rethrown, so a caller can get a partly initialised
    ''' exporter with no exception.
    ''' </summary>
    Sub New(ByVal strapplicationName As String, ByVal strApplicationShortName As String, ByVal strapplicationVersion As String, _
            ByVal strapplicationDirectoryPath As String, ByVal strerrorLogFilePath As String, ByVal isEvalVersion As Boolean, _
            ByVal strReportName As String, ByVal strReportGeneratedDate As String, ByVal strReportFormat As String, _
            ByRef objCustomformat As Object, Optional ByVal ReportHeaders As Dictionary(Of String, String) = Nothing, _
            Optional ByVal MaxiEvalRecordCount As Long = 10)

        Try
            Me.ApplicationName = strapplicationName
            Me.ApplicationVersion = strapplicationVersion
            Me.ApplicationDirectoryPath = strapplicationDirectoryPath
            Me.ReportName = strReportName
            ErrLogFilePath = strerrorLogFilePath
            Me.ReportGenerateDate = strReportGeneratedDate
            Me.IsEval = isEvalVersion
            ' Now is converted to text using the current culture's date format.
            Me.CurrentDateTime = Now

            ' MaxiEvalRecordCount is a Long stored into an Integer; a value above Integer.MaxValue
            ' raises an OverflowException that the Catch below logs.
            Me.MaxEvalRecordCount = MaxiEvalRecordCount

            ' These settings also go into variables that are not members of this instance, so
            ' building a second exporter overwrites the values the first one set.
            Productname = strapplicationName
            productVersion = strapplicationVersion
            EVAL_RECORD_COUNT = MaxiEvalRecordCount
            ReportFormat = strReportFormat

            ReportHeadervalues.Add("Report Name", strReportName)

            Dim key As String
            Dim value As String
            ' CheckDictinary returns False only for a Nothing dictionary, so a missing header
            ' argument skips the merge.
            If CheckDictinary(ReportHeaders) = True Then
                If ReportHeaders.Count <> 0 Then
                    value = String.Empty
                    For Each key In ReportHeaders.Keys
                        ' The "Report Name" key added above wins: with caller headers {"Report
                        ' Name":"X","Client":"A"}, the entry keeps strReportName and only "Client"
                        ' is added.
                        If Not ReportHeadervalues.ContainsKey(key) Then
                            ReportHeaders.TryGetValue(key, value)
                            ReportHeadervalues.Add(key, value)
                        End If
                    Next key
                End If
            End If
            ' Format codes are matched exactly and case-sensitively; any other value leaves
            ' objCustomformat as the caller passed it.
            If strReportFormat = "HTML" Then
                objCustomformat = New CustomHTMLExport
            ElseIf strReportFormat = "CSV" Then
                objCustomformat = New CustomCSVExport
            ElseIf strReportFormat = "XLS" Or strReportFormat = "XLSX" Then
                objCustomformat = New CustomExcelExport
            End If

            ' Runs after the global ReportFormat is set, so it changes only the file extension:
            ' ReportName "Sales" with "XLS" gives "Sales.XLSX" under ApplicationDirectoryPath.
            If strReportFormat = "XLS" Then
                strReportFormat = "XLSX"
            End If

            With objCustomformat
                ' The writer gets the caller's ReportHeaders as passed, which may be Nothing, not
                ' the merged ReportHeadervalues.
                .ReportHeaders = ReportHeaders
                .ReportName = Me.ReportName
                .Productname = Me.ApplicationName
                .ProductVersion = Me.ApplicationVersion
                .InputFileName = Path.Combine(ApplicationDirectoryPath, (ReportName & "." & strReportFormat))
                .IsEval = Me.IsEval
                ' Processing starts here, so the writer is active before any data method appends
                ' rows.
                .StartReportProcessing()
            End With

        Catch ex As Exception
            Dim num As Integer = Err.Number
            WriteToLog(num.ToString(), ex.Message, modName, "New")

        End Try

    End Sub
    ''' <summary>
    ''' Any dictionary, even an empty one, passes the Count check and returns True; for Nothing,
    ''' reading Count raises an error that On Error sends to L0, which returns False.
    ''' </summary>
    Public Function CheckDictinary(ByVal Dictionaryvalues As Dictionary(Of String, String)) As Boolean
        On Error GoTo L0

        If Dictionaryvalues.Count >= 0 Then Return True

        Return True
L0:
        Return False
    End Function
    ''' <summary>
    ''' Ends the writer that StartReportProcessing began in the constructor; call it after the data
    ''' methods. Failures are logged, not rethrown.
    ''' </summary>
    Public Sub EndCustomExportprocess(ByVal objCustomformat As Object)
        Try
            objCustomformat.EndReportProcessing()
        Catch ex As Exception
            Dim num As Integer = Err.Number
            WriteToLog(num.ToString(), ex.Message, modName, "EndCustomExportprocess")
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the constructor, this method logs an error and then rethrows it to the caller.
    ''' </summary>
    Sub ScheduleReportExportSQL(ByVal CustomformatObject As Object, ByVal SQLQuery As String, ByVal DatabaseName As String, _
                               ByVal SqlServername As String, ByVal AuthenticationMode As AuthenticationMode, _
                               ByVal UserName As String, ByVal Password As String, Optional ByVal errorMessage As String = "")
        Dim dr As SqlDataReader = Nothing
        Dim cn As New SqlConnection
        Try
            Dim strAdditionalInfo As String = String.Empty
            Dim num As Object = New Object
            Dim ErrorProc As String = ""
            Dim ColName() As String = Nothing
            Dim blnErrOccured As Boolean = False
            Dim ErrNumber As Int16 = 0
            ' The connection settings are also stored in variables outside this instance, where
            ' later exports read or overwrite them.
            strSQLDBname = DatabaseName
            strSQLServerName = SqlServername
            strSQLServerUserName = UserName
            strSQLServerUserPassword = Password
            CurrentAuthMode = AuthenticationMode
            strSqlQuery = SQLQuery

            ' Rebuilt from the instance's current properties on every call.
            objExportSettingInfo = New ExportSettingsInfo
            objExportSettingInfo.ReportName = ReportName
            objExportSettingInfo.ReportGenerateDate = ReportGenerateDate
            objExportSettingInfo.ErrorLogFilePath = ErrLogFilePath
            objExportSettingInfo.ApplicationName = ApplicationName
            objExportSettingInfo.ApplicationVersion = ApplicationVersion
            objExportSettingInfo.ApplicationDirectoryPath = ApplicationDirectoryPath
            objExportSettingInfo.IsEval = IsEval
            objExportSettingInfo.MaxEvalRecordCount = MaxEvalRecordCount
            objExportSettingInfo.CurrentDateTime = CurrentDateTime
            objExportSettingInfo.ReportHeadervalues = ReportHeadervalues

            Dim strConnection As String = String.Empty
            Dim cmd As New SqlCommand
            Dim mColl As New List(Of String)

            ' Only SqlServerAuthentication sends the user name and password. Every other mode uses the
            ' Windows identity of the process.
            If CurrentAuthMode = AuthenticationMode.SqlServerAuthentication Then
                strConnection = "Data Source=" & strSQLServerName & ";Initial Catalog=" & DatabaseName & ";User ID=" & strSQLServerUserName & ";Password=" & strSQLServerUserPassword
            Else
                strConnection = "Data Source=" & strSQLServerName & ";Initial Catalog=" & DatabaseName & ";Integrated Security=SSPI"
            End If

            cn = New SqlConnection(strConnection)
            cn.Open()

            cmd = New SqlCommand

            cmd.Connection = cn
            cmd.CommandText = SQLQuery

            dr = cmd.ExecuteReader()

            If Not dr Is Nothing Then
                ' Column names are collected in ordinal order, so mColl's index matches the
                ' reader's field index.
                For i = 0 To dr.FieldCount - 1
                    mColl.Add(dr.GetName(i))
                Next

                ' A statement that returns no result set has FieldCount 0, so nothing is appended
                ' and the writer gets no columns.
                If mColl.Count > 0 Then
                    ' errorMessage is passed on to the writer unchanged.
                    CustomformatObject.AppendDatareaderforSQL(dr, mColl, errorMessage)
                End If
            End If

            ' The Finally block closes the reader and connection again; closing an already closed
            ' SqlDataReader or SqlConnection does nothing.
            dr.Close()
            cn.Close()

            Cursor.Current = Cursors.WaitCursor
        Catch ex1 As Exception
            Dim num As Integer = Err.Number
            WriteToLog(num.ToString(), ex1.Message, modName, "ScheduleReportExportSQL")
            Throw
        Finally
            If dr IsNot Nothing Then dr.Close()
            If cn IsNot Nothing Then cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as ScheduleReportExportSQL, but it reads an Access database file through OLE DB
    ''' and passes no error message to the writer.
    ''' </summary>
    Sub ScheduleReportExportMDB(ByVal CustomformatObject As Object, ByVal MDBFilename As String, ByVal StrQuery As String)
        Dim strAdditionalInfo As String = String.Empty
        Dim num As Object = New Object
        Dim ErrorProc As String = ""
        Dim ColName() As String = Nothing
        Dim blnErrOccured As Boolean = False
        Dim OleCnn As New OleDbConnection
        Dim dr As OleDbDataReader = Nothing

        Try
            Dim ErrNumber As Int16 = 0
            Dim i As Integer
            objExportSettingInfo = New ExportSettingsInfo
            objExportSettingInfo.ReportName = ReportName
            objExportSettingInfo.ReportGenerateDate = ReportGenerateDate
            objExportSettingInfo.ErrorLogFilePath = ErrLogFilePath
            objExportSettingInfo.ApplicationName = ApplicationName
            objExportSettingInfo.ApplicationVersion = ApplicationVersion
            objExportSettingInfo.ApplicationDirectoryPath = ApplicationDirectoryPath
            objExportSettingInfo.IsEval = IsEval
            objExportSettingInfo.MaxEvalRecordCount = MaxEvalRecordCount
            objExportSettingInfo.CurrentDateTime = CurrentDateTime
            objExportSettingInfo.ReportHeadervalues = ReportHeadervalues

            ' The wait cursor is set before the database is opened, on the calling thread.
            Cursor.Current = Cursors.WaitCursor


            Dim OleCmd As New OleDbCommand
            Dim mColl As New List(Of String)
            Dim Conn As String = String.Empty
            ' The Jet 4.0 provider reads .mdb files; MDBFilename is placed into the connection
            ' string unchanged.
            Conn = "Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & MDBFilename & ";"
            OleCnn.ConnectionString = Conn
            OleCnn.Open()
            OleCmd.Connection = OleCnn
            OleCmd.CommandText = StrQuery
            OleCmd.CommandType = CommandType.Text

            dr = OleCmd.ExecuteReader()

            If Not dr Is Nothing Then
                For i = 0 To dr.FieldCount - 1
                    mColl.Add(dr.GetName(i))
                Next

                If mColl.Count > 0 Then
                    ' Uses the MDB-specific append member, so the format object must expose
                    ' AppendDatareaderforMDB.
                    CustomformatObject.AppendDatareaderforMDB(dr, mColl)
                End If
            End If

            dr.Close()
            OleCnn.Close()


        Catch ex1 As Exception
            Dim errNum As Integer = Err.Number
            WriteToLog(errNum.ToString(), ex1.Message, modName, "ScheduleReportExportMDB")
            ' Logged under this method's name, then rethrown; the Finally block still closes the
            ' reader and connection.
            Throw
        Finally
            If dr IsNot Nothing Then dr.Close()
            If OleCnn IsNot Nothing Then OleCnn.Close()
        End Try
    End Sub

End Class
