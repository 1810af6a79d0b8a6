' Writes report data to an HTML, CSV or Excel file through one of three writer objects, choosing
' the writer by the exact text of the export format in the shared settings. Each public method
' follows the same order: create a fresh writer, fill its header dictionary, assign name, product,
' version, output path and evaluation flag, call StartReportProcessing, append rows, then call
' EndReportProcessing. Rows come from a grid, from an Access database read through OLE DB, or from
' a SQL Server query. objExportSettingsInfo must be assigned before any call, and every method
' catches and logs its own errors, so callers get no failure signal.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Public Class InteractiveExportProcess
#Region "Class Variable Declarations"
    ''' <summary>
    ''' Instances are created with the class, but each export replaces the field for its format with
    ''' a new writer, so headers from an earlier export do not carry over. The other two fields keep
    ''' whatever they held.
    ''' </summary>
    Private csvExport As New CustomCSVExport
    Private htmlExport As New CustomHTMLExport
    Private excelExport As New CustomExcelExport
    ''' <summary>
    ''' Passed to WriteToLog so log entries can be traced to this class.
    ''' </summary>
    Const strModuleName As String = "Pelvera.ReportServices - InteractiveExportProcess"
#End Region
#Region "Public Variable to used With InteractiveExportprocess Class"
    ''' <summary>
    ''' Read by every method. If it is Nothing, the first access throws, and the exception is only
    ''' logged. Format tests are exact and case-sensitive: only "HTML", "CSV", "XLS" and "XLSX"
    ''' produce output, so "html" or "SQL" writes nothing.
    ''' </summary>
    Public Property objExportSettingsInfo As ExportSettingsInfo
#End Region
    ''' <summary>
    ''' Runs three separate format dispatches: set up and start, append the grid, then end. Each
    ''' dispatch tests the same format string, so the writer started in the first one is the one
    ''' appended to and closed.
    ''' </summary>
    Public Sub ExportFromGridView()
        Try
            ' Stores the chosen format in the shared mGlob state, where other code can read it
            ' during this export.
            mGlob.ReportFormat = objExportSettingsInfo.ExportFormat
            Dim strValue As String = String.Empty

            If objExportSettingsInfo.ExportFormat = "HTML" Then
                htmlExport = New CustomHTMLExport
                With htmlExport
                    ' "Report Name" goes in first and "Generated on" second, so a custom header
                    ' with either key is skipped by the ContainsKey test below rather than
                    ' replacing it.
                    .ReportHeaders.Add("Report Name", objExportSettingsInfo.ReportName)
                    ' A null or empty date leaves out the "Generated on" header entirely.
                    If Not String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) Then _
               .ReportHeaders.Add("Generated on", objExportSettingsInfo.ReportGenerateDate)
                    If objExportSettingsInfo.ReportHeadervalues.Count <> 0 Then
                        For Each str As String In objExportSettingsInfo.ReportHeadervalues.Keys
                            ' The key comes from Keys, so TryGetValue always finds it. strValue is
                            ' shared across iterations and just receives each value in turn.
                            objExportSettingsInfo.ReportHeadervalues.TryGetValue(str, strValue)
                            ' The ContainsKey guard matters because a dictionary's Add throws on a
                            ' duplicate key, which would abort the whole export into the Catch.
                            If Not .ReportHeaders.ContainsKey(str) Then .ReportHeaders.Add(str, strValue)
                        Next
                    End If
                    .ReportName = objExportSettingsInfo.ReportName
                    .Productname = objExportSettingsInfo.ApplicationName
                    .ProductVersion = objExportSettingsInfo.ApplicationVersion
                    ' Output path example: ApplicationDirectoryPath "Out", ReportName "Sales" and
                    ' format "HTML" give Out\Sales.HTML, so the extension keeps the format's upper
                    ' case.
                    .InputFileName = IO.Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, _
                             objExportSettingsInfo.ReportName & "." & _
                             objExportSettingsInfo.ExportFormat)
                    .IsEval = objExportSettingsInfo.IsEval
                    ' Every header and property is assigned before this call. Any new writer
                    ' setting belongs above it.
                    .StartReportProcessing()
                End With
            ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
                csvExport = New CustomCSVExport
                With csvExport


                    ' The CSV key ends in a colon ("Report Name:"), unlike the HTML and Excel key.
                    ' A custom header named "Report Name" therefore passes the ContainsKey test
                    ' here and appears alongside it.
                    .ReportHeaders.Add("Report Name:", objExportSettingsInfo.ReportName)
                    If Not String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) Then _
               .ReportHeaders.Add("Generated on", objExportSettingsInfo.ReportGenerateDate)
                    If objExportSettingsInfo.ReportHeadervalues.Count <> 0 Then

                        For Each str As String In objExportSettingsInfo.ReportHeadervalues.Keys
                            objExportSettingsInfo.ReportHeadervalues.TryGetValue(str, strValue)
                            If Not .ReportHeaders.ContainsKey(str) Then .ReportHeaders.Add(str, strValue)
                        Next
                    End If
                    .ReportName = objExportSettingsInfo.ReportName
                    .Productname = objExportSettingsInfo.ApplicationName
                    .ProductVersion = objExportSettingsInfo.ApplicationVersion
                    .InputFileName = IO.Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, _
                             objExportSettingsInfo.ReportName & "." & _
                             objExportSettingsInfo.ExportFormat)
                    .IsEval = objExportSettingsInfo.IsEval
                    .StartReportProcessing()
                End With
            ElseIf objExportSettingsInfo.ExportFormat = "XLS" Or objExportSettingsInfo.ExportFormat = "XLSX" Then
                excelExport = New CustomExcelExport
                With excelExport
                    .ReportHeaders.Add("Report Name", objExportSettingsInfo.ReportName)
                    If Not String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) Then _
                    .ReportHeaders.Add("Generated on", objExportSettingsInfo.ReportGenerateDate)

                    If objExportSettingsInfo.ReportHeadervalues.Count <> 0 Then

                        For Each str As String In objExportSettingsInfo.ReportHeadervalues.Keys
                            objExportSettingsInfo.ReportHeadervalues.TryGetValue(str, strValue)
                            If Not .ReportHeaders.ContainsKey(str) Then .ReportHeaders.Add(str, strValue)
                        Next
                    End If
                    .Reportname = objExportSettingsInfo.ReportName
                    .Productname = objExportSettingsInfo.ApplicationName
                    .productVersion = objExportSettingsInfo.ApplicationVersion
                    ' The Excel file name always ends in ".XLSX" whatever the format text. For
                    ' example, ReportName "Sales" with format "XLS" still gives Sales.XLSX.
                    .InputFileName = IO.Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, _
                            objExportSettingsInfo.ReportName & ".XLSX")
                    .IsEval = objExportSettingsInfo.IsEval
                    ' Only the Excel writer receives XLSVersion. The HTML and CSV writers have no
                    ' such setting here.
                    .XLSVersion = objExportSettingsInfo.XLSVersion
                    .StartReportProcessing()
                End With

            ElseIf objExportSettingsInfo.ExportFormat = "SQL" Then
            End If

            ' Hands the grid from the settings to the writer started above.
            If objExportSettingsInfo.ExportFormat = "HTML" Then
                htmlExport.AppendDataFromGridView(objExportSettingsInfo.Grd)
            ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
                csvExport.AppendDataFromGridView(objExportSettingsInfo.Grd)
            ElseIf objExportSettingsInfo.ExportFormat = "XLS" Or objExportSettingsInfo.ExportFormat = "XLSX" Then
                excelExport.AppendDataFromGridView(objExportSettingsInfo.Grd)
            End If
            ' Finalises the output. This is reached only if the append step did not throw.
            If objExportSettingsInfo.ExportFormat = "HTML" Then
                htmlExport.EndReportProcessing()
            ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
                csvExport.EndReportProcessing()
            ElseIf objExportSettingsInfo.ExportFormat = "XLS" Or objExportSettingsInfo.ExportFormat = "XLSX" Then
                excelExport.EndReportProcessing()
            End If
        Catch ex As Exception
            ' The VB Err object carries the number and description of the caught exception. If the
            ' failure came after StartReportProcessing, EndReportProcessing is never called for
            ' that writer.
            WriteToLog(Err.Number, Err.Description, strModuleName, "ExportFromGridView")
        End Try
    End Sub

    ''' <summary>
    ''' Starts the writer, then runs strQuery against the Access file twice. A data reader supplies
    ''' the rows, and a DataTable filled by an adapter supplies the column names passed to the
    ''' writer.
    ''' </summary>
    Public Sub ExportInteractiveMDB(ByVal MDBfilename As String, ByVal strQuery As String)

        Dim con As OleDbConnection
        Dim cmd As OleDbCommand
        Dim sda As OleDbDataAdapter
        ' Declared without a value. The Finally block tests it for Nothing because a failure can
        ' occur before the reader is opened.
        Dim dr As OleDbDataReader
        Dim lstFields As List(Of String)
        Try
            ' Records the format in shared mGlob state before any writer is built.
            mGlob.ReportFormat = objExportSettingsInfo.ExportFormat
            Dim strKey As String
            Dim strValue As String = String.Empty

            If objExportSettingsInfo.ExportFormat = "HTML" Then
                htmlExport = New CustomHTMLExport
                With htmlExport
                    .ReportHeaders.Add("Report Name", objExportSettingsInfo.ReportName)
                    If Not String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) Then _
                    .ReportHeaders.Add("Generated on", objExportSettingsInfo.ReportGenerateDate)
                    If objExportSettingsInfo.ReportHeadervalues.Count <> 0 Then
                        ' strKey is declared outside the loop and reused as the loop variable.
                        For Each strKey In objExportSettingsInfo.ReportHeadervalues.Keys
                            objExportSettingsInfo.ReportHeadervalues.TryGetValue(strKey, strValue)
                            ' The ContainsKey guard keeps caller headers from colliding with
                            ' "Report Name" and "Generated on", since Add throws on a duplicate
                            ' key.
                            If Not .ReportHeaders.ContainsKey(strKey) Then .ReportHeaders.Add(strKey, strValue)
                        Next
                    End If
                    .ReportName = objExportSettingsInfo.ReportName
                    .Productname = objExportSettingsInfo.ApplicationName
                    .ProductVersion = objExportSettingsInfo.ApplicationVersion
                    .InputFileName = IO.Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, _
                             objExportSettingsInfo.ReportName & "." & _
                             objExportSettingsInfo.ExportFormat)
                    .IsEval = objExportSettingsInfo.IsEval
                    .StartReportProcessing()
                End With
            ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
                csvExport = New CustomCSVExport
                With csvExport

                    .ReportHeaders.Add("Report Name:", objExportSettingsInfo.ReportName)
                    If Not String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) Then _
                    .ReportHeaders.Add("Generated on", objExportSettingsInfo.ReportGenerateDate)
                    If objExportSettingsInfo.ReportHeadervalues.Count <> 0 Then

                        For Each strKey In objExportSettingsInfo.ReportHeadervalues.Keys
                            objExportSettingsInfo.ReportHeadervalues.TryGetValue(strKey, strValue)
                            If Not .ReportHeaders.ContainsKey(strKey) Then .ReportHeaders.Add(strKey, strValue)
                        Next
                    End If
                    .ReportName = objExportSettingsInfo.ReportName
                    .Productname = objExportSettingsInfo.ApplicationName
                    .ProductVersion = objExportSettingsInfo.ApplicationVersion
                    .InputFileName = IO.Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, _
                             objExportSettingsInfo.ReportName & "." & _
                             objExportSettingsInfo.ExportFormat)
                    .IsEval = objExportSettingsInfo.IsEval
                    .StartReportProcessing()
                End With
            ElseIf objExportSettingsInfo.ExportFormat = "XLS" Or objExportSettingsInfo.ExportFormat = "XLSX" Then
                excelExport = New CustomExcelExport
                With excelExport
                    .ReportHeaders.Add("Report Name", objExportSettingsInfo.ReportName)
                    If Not String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) Then _
                    .ReportHeaders.Add("Generated on", objExportSettingsInfo.ReportGenerateDate)
                    If objExportSettingsInfo.ReportHeadervalues.Count <> 0 Then

                        For Each strKey In objExportSettingsInfo.ReportHeadervalues.Keys
                            objExportSettingsInfo.ReportHeadervalues.TryGetValue(strKey, strValue)
                            If Not .ReportHeaders.ContainsKey(strKey) Then .ReportHeaders.Add(strKey, strValue)
                        Next
                    End If
                    .Reportname = objExportSettingsInfo.ReportName
                    .Productname = objExportSettingsInfo.ApplicationName
                    .productVersion = objExportSettingsInfo.ApplicationVersion
                    ' Same fixed ".XLSX" extension as the grid export, whether the format is XLS
                    ' or XLSX.
                    .InputFileName = IO.Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, _
                            objExportSettingsInfo.ReportName & ".XLSX")
                    .IsEval = objExportSettingsInfo.IsEval
                    .XLSVersion = objExportSettingsInfo.XLSVersion
                    .StartReportProcessing()
                End With
            End If
            ' The connection is created only after the writer has started. A failure to open it
            ' goes to the Catch, and EndReportProcessing is never called for the started writer.
            con = New OleDbConnection
            cmd = New OleDbCommand
            lstFields = New List(Of String)
            Dim StrCon As String = String.Empty
            ' Uses the Jet OLE DB 4.0 provider with the file name inserted directly as the data
            ' source.
            StrCon = "Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & MDBfilename & ";"
            con.ConnectionString = StrCon
            con.Open()
            cmd.Connection = con
            cmd.CommandText = strQuery
            cmd.CommandType = CommandType.Text
            ' The reader stays open on con while the adapter below runs. The adapter is given the
            ' connection string rather than con, so it opens and closes its own connection.
            dr = cmd.ExecuteReader()
            Dim dt As New DataTable
            sda = New OleDbDataAdapter(strQuery, StrCon)
            ' Fill loads every row only so the column names can be taken. For example, "SELECT Id,
            ' Name FROM T" yields lstFields {"Id", "Name"} in query order.
            sda.Fill(dt)
            For Each column As DataColumn In dt.Columns
                lstFields.Add(column.ColumnName.ToString)
            Next
            ' With no rows, nothing is appended, but EndReportProcessing is still called so the
            ' output is closed.
            If dr Is Nothing OrElse Not dr.HasRows() Then
                If objExportSettingsInfo.ExportFormat = "HTML" Then
                    htmlExport.EndReportProcessing()
                ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
                    csvExport.EndReportProcessing()
                ElseIf objExportSettingsInfo.ExportFormat = "XLS" Or objExportSettingsInfo.ExportFormat = "XLSX" Then
                    excelExport.EndReportProcessing()
                End If
            Else
                ' Moves the reader onto its first row before handing it over. The writer therefore
                ' receives a reader already positioned on row one, unlike the SQL path, which
                ' passes a reader before any Read.
                dr.Read()

                If objExportSettingsInfo.ExportFormat = "HTML" Then
                    htmlExport.AppendDatareaderforMDB(dr, lstFields)
                    htmlExport.EndReportProcessing()
                ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
                    csvExport.AppendDatareaderforMDB(dr, lstFields)
                    csvExport.EndReportProcessing()
                ElseIf objExportSettingsInfo.ExportFormat = "XLS" Or objExportSettingsInfo.ExportFormat = "XLSX" Then
                    excelExport.AppendDatareaderforMDB(dr, lstFields)
                    excelExport.EndReportProcessing()
                End If
            End If
            ' Normal cleanup. The Finally block closes dr and con again, which these ADO.NET
            ' objects allow without error once they are already closed.
            dr.Close()
            sda.Dispose()
            dt = Nothing
            cmd = Nothing
            con.Close()

        Catch ex As Exception
            ' Exceptions from writer setup, the connection, the query or the writer are logged and
            ' swallowed. The method returns normally either way.
            WriteToLog(Err.Number, Err.Description, strModuleName, "ExportFromGridView")
        Finally
            ' dr or con may still be Nothing here if the failure happened before they were
            ' assigned, hence the checks.
            If dr IsNot Nothing Then dr.Close()
            If con IsNot Nothing Then con.Close()
        End Try
    End Sub
    ''' <summary>
    ''' The connection string is built from the server name, credentials and mode held in mGlob,
    ''' plus the DatabaseName argument. The writer is started first, then the query is run twice on
    ''' one connection: once by an adapter to get column names, once by a reader for the rows.
    ''' </summary>
    Public Sub ExportInteractiveSQL(ByVal SQLQuery As String, ByVal DatabaseName As String, ByVal SqlServername As String, ByVal AuthenticationMode As AuthenticationMode, ByVal UserName As String, ByVal Password As String)
        Dim cmd As SqlCommand
        Dim con As SqlConnection
        Dim strConSql As String
        Dim sda As SqlDataAdapter
        Dim dt As DataTable
        Dim lstFields As List(Of String)
        Dim dr As SqlDataReader
        Try
            ' Records the format in shared mGlob state, as the other database export does.
            mGlob.ReportFormat = objExportSettingsInfo.ExportFormat
            Dim strKey As String
            Dim strValue As String = String.Empty
            If objExportSettingsInfo.ExportFormat = "HTML" Then
                htmlExport = New CustomHTMLExport
                With htmlExport
                    .ReportHeaders.Add("Report Name", objExportSettingsInfo.ReportName)
                    If Not String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) Then _
                    .ReportHeaders.Add("Generated on", objExportSettingsInfo.ReportGenerateDate)
                    If objExportSettingsInfo.ReportHeadervalues.Count <> 0 Then
                        For Each strKey In objExportSettingsInfo.ReportHeadervalues.Keys
                            objExportSettingsInfo.ReportHeadervalues.TryGetValue(strKey, strValue)
                            ' The guard prevents a duplicate-key exception from Add when a caller
                            ' header repeats a fixed key.
                            If Not .ReportHeaders.ContainsKey(strKey) Then .ReportHeaders.Add(strKey, strValue)
                        Next
                    End If
                    .ReportName = objExportSettingsInfo.ReportName
                    .Productname = objExportSettingsInfo.ApplicationName
                    .ProductVersion = objExportSettingsInfo.ApplicationVersion
                    .InputFileName = IO.Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, _
                             objExportSettingsInfo.ReportName & "." & _
                             objExportSettingsInfo.ExportFormat)
                    .IsEval = objExportSettingsInfo.IsEval
                    .StartReportProcessing()
                End With
            ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
                csvExport = New CustomCSVExport
                With csvExport

                    .ReportHeaders.Add("Report Name:", objExportSettingsInfo.ReportName)
                    If Not String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) Then _
                    .ReportHeaders.Add("Generated on", objExportSettingsInfo.ReportGenerateDate)
                    If objExportSettingsInfo.ReportHeadervalues.Count <> 0 Then

                        For Each strKey In objExportSettingsInfo.ReportHeadervalues.Keys
                            objExportSettingsInfo.ReportHeadervalues.TryGetValue(strKey, strValue)
                            If Not .ReportHeaders.ContainsKey(strKey) Then .ReportHeaders.Add(strKey, strValue)
                        Next
                    End If
                    .ReportName = objExportSettingsInfo.ReportName
                    .Productname = objExportSettingsInfo.ApplicationName
                    .ProductVersion = objExportSettingsInfo.ApplicationVersion
                    .InputFileName = IO.Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, _
                             objExportSettingsInfo.ReportName & "." & _
                             objExportSettingsInfo.ExportFormat)
                    .IsEval = objExportSettingsInfo.IsEval
                    .StartReportProcessing()
                End With
            ElseIf objExportSettingsInfo.ExportFormat = "XLS" Or objExportSettingsInfo.ExportFormat = "XLSX" Then
                excelExport = New CustomExcelExport
                With excelExport

                    .ReportHeaders.Add("Report Name", objExportSettingsInfo.ReportName)
                    If Not String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) Then _
                    .ReportHeaders.Add("Generated on", objExportSettingsInfo.ReportGenerateDate)
                    If objExportSettingsInfo.ReportHeadervalues.Count <> 0 Then

                        For Each strKey In objExportSettingsInfo.ReportHeadervalues.Keys
                            objExportSettingsInfo.ReportHeadervalues.TryGetValue(strKey, strValue)
                            If Not .ReportHeaders.ContainsKey(strKey) Then .ReportHeaders.Add(strKey, strValue)
                        Next
                    End If
                    .Reportname = objExportSettingsInfo.ReportName
                    .Productname = objExportSettingsInfo.ApplicationName
                    .productVersion = objExportSettingsInfo.ApplicationVersion
                    ' Same fixed ".XLSX" extension as the other Excel branches.
                    .InputFileName = IO.Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, _
                            objExportSettingsInfo.ReportName & ".XLSX")
                    .IsEval = objExportSettingsInfo.IsEval
                    ' XLSVersion is passed only to the Excel writer.
                    .XLSVersion = objExportSettingsInfo.XLSVersion
                    .StartReportProcessing()
                End With
            End If
            ' dr starts as Nothing, so the Finally block skips closing it when the failure comes
            ' before the reader opens.
            dr = Nothing
            strConSql = String.Empty
            cmd = New SqlCommand()
            con = New SqlConnection()
            dt = Nothing
            lstFields = New List(Of String)
            ' SQL Server authentication puts the user and password from mGlob into the string. Any
            ' other mode uses integrated Windows security instead.
            If mGlob.CurrentAuthMode = AuthenticationMode.SqlServerAuthentication Then
                Dim csbSql As New SqlConnectionStringBuilder
                ' If(value, String.Empty) turns Nothing into an empty string, because
                ' SqlConnectionStringBuilder properties reject Nothing.
                csbSql.DataSource = If(mGlob.strSQLServerName, String.Empty)
                csbSql.InitialCatalog = If(DatabaseName, String.Empty)
                csbSql.UserID = If(mGlob.strSQLServerUserName, String.Empty)
                csbSql.Password = If(mGlob.strSQLServerUserPassword, String.Empty)
                strConSql = csbSql.ConnectionString
            Else
                Dim csbSql As New SqlConnectionStringBuilder
                csbSql.DataSource = If(mGlob.strSQLServerName, String.Empty)
                csbSql.InitialCatalog = If(DatabaseName, String.Empty)
                csbSql.IntegratedSecurity = True
                strConSql = csbSql.ConnectionString
            End If
            ' Replaces the empty SqlConnection created above with one built from the finished
            ' connection string.
            con = New SqlConnection(strConSql)
            con.Open()
            ' The adapter is given the already open con. Fill leaves an open connection open, so
            ' the reader below can reuse it.
            sda = New SqlDataAdapter(SQLQuery, con)
            dt = New DataTable
            sda.Fill(dt)
            ' Column names are taken in the order the query returns them and passed to the writer
            ' with the reader.
            For Each column As DataColumn In dt.Columns
                lstFields.Add(column.ColumnName.ToString)
            Next
            If dr Is Nothing Then
                cmd = New SqlCommand
                cmd.Connection = con
                cmd.CommandText = SQLQuery
                ' The reader is handed to the writer before any Read call, so moving through the
                ' rows happens inside AppendDatareaderforSQL. The third argument is passed as an
                ' empty string.
                dr = cmd.ExecuteReader

                If objExportSettingsInfo.ExportFormat = "HTML" Then
                    htmlExport.AppendDatareaderforSQL(dr, lstFields, "")
                    htmlExport.EndReportProcessing()
                ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
                    csvExport.AppendDatareaderforSQL(dr, lstFields, "")
                    csvExport.EndReportProcessing()
                ElseIf objExportSettingsInfo.ExportFormat = "XLS" Or objExportSettingsInfo.ExportFormat = "XLSX" Then
                    excelExport.AppendDatareaderforSQL(dr, lstFields, "")
                    excelExport.EndReportProcessing()
                End If
                cmd = Nothing
            End If

            ' Normal cleanup. The Finally block closes dr and con again, which is permitted once
            ' they are already closed.
            dr.Close()
            sda.Dispose()
            dt.Dispose()
            con.Close()
        Catch ex As Exception
            ' Any exception is logged and swallowed. The Finally block still closes whatever
            ' reader and connection were opened.
            WriteToLog(Err.Number, Err.Description, strModuleName, "ExportFromGridView")
        Finally
            If dr IsNot Nothing Then dr.Close()
            If con IsNot Nothing Then con.Close()
        End Try


    End Sub

    ''' <summary>
    ''' Follows the same start, append-grid and end sequence as ExportFromGridView, with two
    ''' differences. The custom header dictionary is not copied; a single "Domain " or "Server "
    ''' header is added instead. mGlob.ReportFormat is not set.
    ''' </summary>
    Public Sub ProcessGridViewContents()
        Try

            If objExportSettingsInfo.ExportFormat = "HTML" Then
                htmlExport = New CustomHTMLExport
                With htmlExport
                    .ReportHeaders.Add("Report Name", objExportSettingsInfo.ReportName)
                    If Not String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) Then _
                    .ReportHeaders.Add("Generated on", objExportSettingsInfo.ReportGenerateDate)
                    ' At most one of the two headers is added. A non-empty DomainName wins. For
                    ' example, DomainName "" with ServerName "SRV1" adds "Server " = SRV1, while
                    ' both filled adds only "Domain ". Both keys end with a space.
                    If Not String.IsNullOrEmpty(objExportSettingsInfo.DomainName) Or Not String.IsNullOrEmpty(objExportSettingsInfo.ServerName) Then
                        ' VB's = "" treats Nothing as equal to an empty string, so a Nothing
                        ' DomainName falls through to the server header.
                        If Not objExportSettingsInfo.DomainName = "" Then
                            .ReportHeaders.Add("Domain ", objExportSettingsInfo.DomainName)
                        Else
                            .ReportHeaders.Add("Server ", objExportSettingsInfo.ServerName)
                        End If

                    End If
                    .ReportName = objExportSettingsInfo.ReportName
                    .Productname = objExportSettingsInfo.ApplicationName
                    .ProductVersion = objExportSettingsInfo.ApplicationVersion
                    .InputFileName = IO.Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, _
                             objExportSettingsInfo.ReportName & "." & _
                             objExportSettingsInfo.ExportFormat)
                    .IsEval = objExportSettingsInfo.IsEval
                    .StartReportProcessing()
                End With
            ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
                csvExport = New CustomCSVExport
                With csvExport


                    .ReportHeaders.Add("Report Name:", objExportSettingsInfo.ReportName)
                    If Not String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) Then _
                    .ReportHeaders.Add("Generated on", objExportSettingsInfo.ReportGenerateDate)
                    ' Same rule as the HTML branch: the domain header is preferred, and the server
                    ' header is used only when the domain is empty or Nothing.
                    If Not String.IsNullOrEmpty(objExportSettingsInfo.DomainName) Or Not String.IsNullOrEmpty(objExportSettingsInfo.ServerName) Then

                        If Not objExportSettingsInfo.DomainName = "" Then
                            .ReportHeaders.Add("Domain ", objExportSettingsInfo.DomainName)
                        Else
                            .ReportHeaders.Add("Server ", objExportSettingsInfo.ServerName)
                        End If
                    End If
                    .ReportName = objExportSettingsInfo.ReportName
                    .Productname = objExportSettingsInfo.ApplicationName
                    .ProductVersion = objExportSettingsInfo.ApplicationVersion
                    .InputFileName = IO.Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, _
                             objExportSettingsInfo.ReportName & "." & _
                             objExportSettingsInfo.ExportFormat)
                    .IsEval = objExportSettingsInfo.IsEval
                    .StartReportProcessing()
                End With
            ElseIf objExportSettingsInfo.ExportFormat = "XLS" Or objExportSettingsInfo.ExportFormat = "XLSX" Then
                excelExport = New CustomExcelExport
                With excelExport
                    .ReportHeaders.Add("Report Name", objExportSettingsInfo.ReportName)
                    If Not String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) Then _
                    .ReportHeaders.Add("Generated on", objExportSettingsInfo.ReportGenerateDate)
                    ' Same domain-or-server choice as the other branches, so all three formats
                    ' show the same header set.
                    If Not String.IsNullOrEmpty(objExportSettingsInfo.DomainName) Or Not String.IsNullOrEmpty(objExportSettingsInfo.ServerName) Then
                        If Not objExportSettingsInfo.DomainName = "" Then
                            .ReportHeaders.Add("Domain ", objExportSettingsInfo.DomainName)
                        Else
                            .ReportHeaders.Add("Server ", objExportSettingsInfo.ServerName)
                        End If
                    End If
                    .Reportname = objExportSettingsInfo.ReportName
                    .Productname = objExportSettingsInfo.ApplicationName
                    .productVersion = objExportSettingsInfo.ApplicationVersion
                    ' The Excel output again always gets the ".XLSX" extension.
                    .InputFileName = IO.Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, _
                            objExportSettingsInfo.ReportName & ".XLSX")
                    .IsEval = objExportSettingsInfo.IsEval
                    .XLSVersion = objExportSettingsInfo.XLSVersion
                    .StartReportProcessing()
                End With
            ElseIf objExportSettingsInfo.ExportFormat = "SQL" Then
            End If

            ' Appends the grid held in the settings to the writer created for this format.
            If objExportSettingsInfo.ExportFormat = "HTML" Then
                htmlExport.AppendDataFromGridView(objExportSettingsInfo.Grd)
            ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
                csvExport.AppendDataFromGridView(objExportSettingsInfo.Grd)
            ElseIf objExportSettingsInfo.ExportFormat = "XLS" Or objExportSettingsInfo.ExportFormat = "XLSX" Then
                excelExport.AppendDataFromGridView(objExportSettingsInfo.Grd)
            End If
            ' EndReportProcessing is reached only if the append step succeeded.
            If objExportSettingsInfo.ExportFormat = "HTML" Then
                htmlExport.EndReportProcessing()
            ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
                csvExport.EndReportProcessing()
            ElseIf objExportSettingsInfo.ExportFormat = "XLS" Or objExportSettingsInfo.ExportFormat = "XLSX" Then
                excelExport.EndReportProcessing()
            End If
        Catch ex As Exception
            ' Logged under this method's own name. As in the other methods, the exception does not
            ' reach the caller.
            WriteToLog(Err.Number, Err.Description, strModuleName, "ProcessGridViewContents")
        End Try
    End Sub
End Class
