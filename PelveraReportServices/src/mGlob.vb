''' <summary>
''' Values shared by the exporters of one run: the SQL connection the export reads from, the
''' evaluation record limit, the report format, the product and the error log.
''' </summary>
Public Module mGlob

    ''' <summary>
    ''' How the export signs in to SQL Server. Windows (the default) uses the identity of the
    ''' process; SqlServerAuthentication sends the stored user name and password.
    ''' </summary>
    Public Enum AuthenticationMode
        Windows = 0
        SqlServerAuthentication = 1
    End Enum

    Public EVAL_RECORD_COUNT As Long = 10
    Public ReportFormat As String = String.Empty
    Public strSQLDBname As String = String.Empty
    Public strSQLServerName As String = String.Empty
    Public strSQLServerUserName As String = String.Empty
    Public strSQLServerUserPassword As String = String.Empty
    Public strSqlQuery As String = String.Empty
    Public CurrentAuthMode As AuthenticationMode = AuthenticationMode.Windows
    Public ErrLogFilePath As String = String.Empty
    Public Productname As String = String.Empty
    Public productVersion As String = String.Empty

    ''' <summary>
    ''' Appends one line to the error log at ErrLogFilePath. Nothing is written while no log path
    ''' is set, and a failed write is ignored so logging never stops an export.
    ''' </summary>
    Public Sub WriteToLog(ByVal ErrNumber As String, ByVal ErrDescription As String, ByVal ModuleName As String, ByVal ProcedureName As String)
        Try
            If String.IsNullOrEmpty(ErrLogFilePath) Then Return
            File.AppendAllText(ErrLogFilePath, Now.ToString() & Space(3) & ModuleName & "-" & ProcedureName & vbTab & ErrNumber & vbTab & ErrDescription & Environment.NewLine)
        Catch ex As Exception
        End Try
    End Sub

End Module
