Imports System.IO
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' Builds one HTML report file across several calls. Call StartReportProcessing first, then any
''' number of Append methods, then EndReportProcessing. Every call opens InputFileName, writes its
''' part and closes it again, so the file is not held open between calls.
''' </summary>
Public Class CustomHTMLExport

    ''' <summary>
    ''' A new instance starts in evaluation mode with the record counter at zero, so record limiting
    ''' applies until IsEval is set to False.
    ''' </summary>
    Public Sub New()
        ReportHeaders = New Dictionary(Of String, String)()
        Me.IsEval = True
        Me.EvalCounter = 0
        Me.EvalLimiter = False
        ' Used as the source name in log entries written by this class.
        _classname = "Pelvera.ReportServices - CustomHTMLExport"
    End Sub

    Private _classname As String

    ''' <summary>
    ''' Represents report name. It appears on the report title at the top of the report.
    ''' </summary>
    ''' <remarks>This property is used for displaying report title on report.</remarks>
    Public Property ReportName As String


    ''' <summary>
    ''' Represents product name. It appears on the top left corner of the report.
    ''' </summary>
    ''' <remarks>This property is used for displaying product name on report.</remarks>

    Public Property Productname As String

    ''' <summary>
    ''' Represents product version. It appears on the top left corner of the report.
    ''' </summary>
    ''' <remarks>
    ''' This property is used for displaying product version.
    ''' Version should be assigned as a string of n numbers, separated by periods; such as "15.5"  or "1.6.4.1".
    ''' By convention, the first number in version is major version and the second number is minor version.
    ''' Hence, to report version does not need to have more than two numbers.
    ''' </remarks>
    Public Property ProductVersion As String


    ''' <summary>
    ''' Represents the path of the target HTML file.
    ''' </summary>
    ''' <remarks>
    ''' This property helps to set the path and name of the HTML file to which the report should export.
    ''' </remarks>
    Public Property InputFileName As String


    ''' <summary>
    ''' Represents a collections of report header information.
    ''' </summary>
    ''' <remarks>
    ''' This collection is used to display the details of selection criteria on report. For example count.
    ''' </remarks>
    Public Property ReportHeaders As Dictionary(Of String, String)

    ''' <summary>
    ''' This property is used to know whether the assembly is in trial period or in the activated period
    ''' </summary>
    ''' <remarks>Default value is true</remarks>
    Public Property IsEval As Boolean

    ''' <summary>
    ''' Represents the variable used internally to indicate Report Data is available
    ''' </summary>
    Private Property DataAvailable As Boolean

    ''' <summary>
    ''' Represents the error message that will be printed on the report if there is no corresponding data to export
    ''' </summary>
    Private Property ErrorMessageInCaseOfNoEntry As String

    ''' <summary>
    ''' Indicates whether the table header row has been written to the report
    ''' </summary>
    Private Property IsReportInitialized As Boolean

    ''' <summary>
    ''' It has boolean value to indicate whether header is assigned in report
    ''' </summary>
    Private Property IsRecordSetAdded As Boolean


    ''' <summary>
    ''' Variable to count the exported records.
    ''' For an unregistered user, only a limited number of records are allowed.
    ''' </summary>
    Private Property EvalCounter As Long


    ''' <summary>
    ''' Variable set when the record limit of the evaluation version is reached.
    ''' Default value: False (inactive).
    ''' </summary>
    Private Property EvalLimiter As Boolean

    ''' <summary>
    ''' StreamWriter object used to create a HTML file.
    ''' </summary>
    ''' <remarks>Creates HTML file to write the report.</remarks>
    Private Property HTMLWriter As StreamWriter

    ''' <summary>
    ''' Method used to add report header information. Such as "No of Modules: 5"
    ''' </summary>
    Public Sub AddReportHeader(ByVal HeaderName As String, ByVal HeaderValue As String)
        ' Dictionary.Add throws on a duplicate or null key. The error is caught and logged, so for
        ' a repeated header name the first value is kept and the caller sees no error.
        Try
            ReportHeaders.Add(HeaderName, HeaderValue)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, _classname, "AddReportHeader")
        End Try
    End Sub

    ''' <summary>
    ''' To add records from a database.
    ''' Use this method if the records are from access database.
    ''' </summary>
    Public Sub AppendDatareaderforMDB(ByVal dataReader As OleDbDataReader, ByVal Headers As List(Of String))
        Dim recordCount As Long
        Dim FieldText As New StringBuilder
        Dim FirstRowToBeAppended As Boolean = False
        Dim RowValues As String
        Dim ColumnHasNullValue As Boolean = False
        Dim Firstrowtobeappended1 As Boolean = False
        Dim header As String
        Dim column As String
        RowValues = Nothing

        Try
            ' Opens the file in append mode, so StartReportProcessing must already have written
            ' the page head and opened the data table.
            HTMLWriter = New StreamWriter(InputFileName, True)
            With HTMLWriter
                'Assign headers if don't have column header then put blank
                If Not IsReportInitialized Then
                    IsReportInitialized = True
                    ' Headers serve both as column titles and as column names for
                    ' dataReader(column). Each entry must match a column in the result set, and
                    ' the list order sets the column order.
                    For Each header In Headers
                        If Headers.Count >= 1 Then
                            HTMLWriter.WriteLine("     <Th>" & header & "</Th>")
                        End If
                    Next
                    HTMLWriter.WriteLine("    </Tr>")
                End If

                'Assign table values
                Do While (dataReader.Read()) = True
                    If Not DataAvailable Then
                        DataAvailable = True
                    End If
                    .WriteLine("    <Tr Class='Tr'>")
                    For Each column In Headers
                        If Headers.Count >= 1 Then
                            If IsDBNull(dataReader(column).ToString()) Then
                                ' Less-than and greater-than are escaped before CrLf becomes
                                ' <Br/>, so the inserted break tag is not escaped itself. For
                                ' example, "a<b" CrLf "c" becomes "a&lt;b<Br/>c".
                                FieldText.Append(Replace(Replace(Replace("", "<", "&lt;"), ">", "&gt;"), ControlChars.CrLf, "<Br/>"))
                                If FieldText.ToString() = "" Then
                                    ' An empty value becomes &nbsp; so the cell is still drawn
                                    ' with its border and height.
                                    FieldText.Append("&nbsp;")
                                End If
                                .WriteLine("     <Td >" & FieldText.ToString() & "</Td>")
                            Else
                                FieldText.Append(Replace(Replace(Replace(dataReader(column).ToString(), "<", "&lt;"), ">", "&gt;"), ControlChars.CrLf, "<Br/>"))
                                If FieldText.ToString() = "" Then
                                    FieldText.Append("&nbsp;")
                                End If

                                .WriteLine("     <Td>" & FieldText.ToString() & "</Td>")
                            End If
                        End If
                        ' Cleared after every cell so the next value does not append to this one.
                        FieldText.Length = 0
                    Next
                    .WriteLine("    </Tr>")
                    recordCount = recordCount + 1
                    ' EvalCounter is kept on the instance, so the limit counts rows from all
                    ' Append calls together. Once EvalCounter reaches EVAL_RECORD_COUNT the loop
                    ' stops and the remaining reader rows stay unread. The reader is not closed
                    ' here.
                    If Me.IsEval Then
                        Me.EvalCounter = Me.EvalCounter + 1
                        If Me.EvalCounter >= EVAL_RECORD_COUNT Then
                            Me.EvalLimiter = True
                            Exit Do
                        End If
                    End If
                    FieldText.Length = 0
                Loop
            End With
            HTMLWriter.Flush()
            HTMLWriter.Close()

        Catch ex As Exception
            ' Errors are logged and not rethrown, so the caller cannot tell a failed export from a
            ' finished one.
            WriteToLog(Err.Number, Err.Description, _classname, "AppendDataReaderforMDB")
            If HTMLWriter IsNot Nothing Then HTMLWriter.Close()

        End Try
    End Sub


    ''' <summary>
    ''' To add records from database.
    ''' Use this method if the records are from SQL database.
    ''' </summary>
    Public Sub AppendDatareaderforSQL(ByVal dataReader As SqlDataReader, ByVal Headers As List(Of String), Optional ByVal errorMessage As String = "")
        Dim recordCount As Long
        Dim FieldText As New StringBuilder
        Dim FirstRowToBeAppended As Boolean = False
        Dim RowValues As String
        Dim ColumnHasNullValue As Boolean = False
        Dim Firstrowtobeappended1 As Boolean = False
        Dim header As String
        Dim column As String
        RowValues = Nothing

        Try
            ' Only this method sets the message shown when no rows were exported. If no SQL export
            ' ran, that message is empty.
            ErrorMessageInCaseOfNoEntry = errorMessage
            ' Appends to the file started by StartReportProcessing.
            HTMLWriter = New StreamWriter(InputFileName, True)

            With HTMLWriter
                'Assign headers if don't have column header then put blank
                If Not IsReportInitialized Then
                    IsReportInitialized = True
                    For Each header In Headers
                        If Headers.Count >= 1 Then
                            HTMLWriter.WriteLine("     <Th>" & header & "</Th>")
                        End If
                    Next
                    HTMLWriter.WriteLine("    </Tr>")
                End If

                'Assign table values
                Do While (dataReader.Read()) = True

                    If Not DataAvailable Then
                        DataAvailable = True
                    End If

                    .WriteLine("    <Tr Class='Tr'>")
                    For Each column In Headers
                        If Headers.Count >= 1 Then
                            If IsDBNull(dataReader(column).ToString()) Then
                                FieldText.Append(Replace(Replace(Replace("", "<", "&lt;"), ">", "&gt;"), ControlChars.CrLf, "<Br/>"))
                                If FieldText.ToString() = "" Then
                                    FieldText.Append("&nbsp;")
                                End If
                                .WriteLine("     <Td >" & FieldText.ToString() & "</Td>")
                            Else
                                FieldText.Append(Replace(Replace(Replace(dataReader(column).ToString(), "<", "&lt;"), ">", "&gt;"), ControlChars.CrLf, "<Br/>"))
                                If FieldText.ToString() = "" Then
                                    FieldText.Append("&nbsp;")
                                End If
                                .WriteLine("     <Td>" & FieldText.ToString() & "</Td>")
                            End If
                        End If

                        FieldText.Length = 0
                    Next

                    .WriteLine("    </Tr>")
                    recordCount = recordCount + 1
                    ' Counts toward the same shared evaluation limit as the other Append methods.
                    If Me.IsEval Then
                        Me.EvalCounter = Me.EvalCounter + 1
                        If Me.EvalCounter >= EVAL_RECORD_COUNT Then
                            Me.EvalLimiter = True
                            Exit Do
                        End If
                    End If
                    FieldText.Length = 0
                Loop
            End With
            HTMLWriter.Flush()
            HTMLWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, _classname, "AppendDataReaderforSql")
            If HTMLWriter IsNot Nothing Then HTMLWriter.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Method to end report processing by adding end of report line.
    ''' </summary>
    Public Sub EndReportProcessing()
        Try
            HTMLWriter = New StreamWriter(InputFileName, True)
            With HTMLWriter

                ' DataAvailable is set by the first row written by any Append method. Without it,
                ' the report shows ErrorMessageInCaseOfNoEntry in red below the table.
                If Not DataAvailable Then
                    .WriteLine("   </Table>")
                    .WriteLine("   <Br/>")
                    .WriteLine("   <Font Color='Red'>" & ErrorMessageInCaseOfNoEntry & "</Font><Br><Br>")
                End If

                ' Closes the data table opened by StartReportProcessing, and then the body and
                ' document.
                If DataAvailable Then
                    .WriteLine("   </Table>")
                End If
                .WriteLine("   <Br/>")
                .WriteLine("   <Br/><Font style='width:100%;background-color:#ffeee0;text-align:center'>End of report</Font>")
                .WriteLine(" </Body>")
                .WriteLine("</Html>")
            End With
            HTMLWriter.Flush()
            HTMLWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, _classname, "EndReportProcessing")
        End Try
    End Sub

    ''' <summary>
    ''' Method to start report processing by adding report header information (such as product name, version) etc.
    ''' </summary>
    Public Sub StartReportProcessing()
        Try
            ' Opens with append set to False, so an existing file at InputFileName is overwritten
            ' and a new report begins. IsReportInitialized, DataAvailable and EvalCounter are not
            ' reset here, so they keep their values from earlier exports on the same instance.
            HTMLWriter = New StreamWriter(InputFileName, False)
            With HTMLWriter
                .WriteLine("<Html>")
                .WriteLine(" <Head>")
                .WriteLine("  <Title>" & ReportName & "</Title>")
                .WriteLine(" </Head>")
                .WriteLine("  <Style>")
                .WriteLine("  <!--")
                .WriteLine("  HR     {Height:1Px;Width:100%;}")
                .WriteLine("  Table  {Width:100%;Border-Collapse:Collapse;Border:1px Outset}")
                .WriteLine("  TH     {background-color:#d4d0c8;Border:1Px Outset}")
                .WriteLine("  TR     {Text-Align:Left;Vertical-Align:Top;Font-Size:14;Font-Weight:regular}")
                .WriteLine("  TD     {Border-Right:1Px Solid;Vertical-Align:Top;Font-Size:16;}")

                ' Zebra stripes the data rows by position.
                .WriteLine(" tr:nth-child(odd) {background-color:#eee;}")
                .WriteLine("  .TableNone {Width:100%;Border:0Px}")
                .WriteLine("  .TableInfo {Width:0%;Border:0Px}")
                .WriteLine("  .TdNone {Border:0Px}")
                .WriteLine("  .Tr0    {BackGround-Color:#FFFFFF}")
                .WriteLine("  .Tr1    {BackGround-Color:#EEEEEE}")
                .WriteLine("  -->")
                .WriteLine("  </Style>")
                .WriteLine(" <Body>")
                .WriteLine("  <Table Class='TableNone'Border='1'>")
                .WriteLine("    <Tr>")
                .WriteLine("    <Td Class='TdNone'><Font Size='4'><B>" + Productname + " v" + ProductVersion + "</B></Font></Td>")
                ' Date.Now is written in the format of the current culture.
                .WriteLine("    <Td Class='TdNone' Align='Right'>" & Date.Now & "</Td>")
                .WriteLine("    </Tr>")
                .WriteLine("    <Tr><Td Class='TdNone' Colspan='3'><Hr/></Td></Tr>")
                .WriteLine("    <Tr>")
                .WriteLine("    <Td Class='TdNone' ColSpan='3'>")
                .WriteLine("    <Table Border='1' Class='TableInfo'>")
                .WriteLine("    </Tr>")
                ' Counts the header entries written so far, used to split them into groups.
                Dim i As Integer = 0
                For Each key As String In ReportHeaders.Keys
                    ' With more than three entries, a rule and a new info table are started before
                    ' the sixth and the eighth entry (i = 5 and i = 7). For example, eight entries
                    ' are shown in groups of 5, 2 and 1.
                    If ReportHeaders.Keys.Count > 3 Then
                        If i = 5 Or i = 7 Then
                            .WriteLine("  <Table id='ReportTable' Class='TableNone'>")
                            .WriteLine("   <Tr><Td Class='TdNone' Colspan='2'><Hr/></Td></Tr>")
                            .WriteLine("  </Table>")
                            .WriteLine("    <Tr>")
                            .WriteLine("    <Td Class='TdNone' ColSpan='3'>")
                            .WriteLine("    <Table Border='1' Class='TableInfo'>")
                            .WriteLine("    </Tr>")
                        End If
                    End If
                    Dim result As String = String.Empty
                    ReportHeaders.TryGetValue(key, result)
                    .WriteLine("    <Tr>")
                    .WriteLine("    <Td Class='TdNone' VAlign='Top'><B>" & key & ":&nbsp;</B></Td>")
                    ' Only header values are escaped here; header names are written as given.
                    .WriteLine("    <Td Class='TdNone'>" & result.Replace("<", "&lt;").Replace(">", "&gt;") & "</Td>")
                    .WriteLine("    </Tr>")
                    i = i + 1
                Next
                .WriteLine("    </Table>")
                .WriteLine("    </Td>")
                .WriteLine("    </Table>")
                .WriteLine("   <Br>")
                ' Opens the data table and its first row but does not close them. The first Append
                ' call writes the <Th> cells and the closing </Tr>, and EndReportProcessing closes
                ' the table.
                .WriteLine("   <Table>")
                .WriteLine("    <Tr>")
            End With
            HTMLWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, _classname, "StartReportProcessing")
        End Try
    End Sub


    ''' <summary>
    ''' To export content of datagridview to HTML file
    ''' </summary>
    ''' <param name="objRecords">The Datagridview which contains the values to be exported</param>
    Public Sub AppendDataFromGridView(ByRef objRecords As DataGridView)
        ' The same per-row and per-cell rules apply here as in the data reader methods, with the
        ' columns taken from the grid instead of a header list.
        Dim recordCount As Long
        Dim FieldText As New StringBuilder
        Dim column As DataGridViewColumn
        Dim row As DataGridViewRow
        Try
            HTMLWriter = New StreamWriter(InputFileName, True)
            With HTMLWriter
                'Assign headers if the datagridview doesn't have column header then put blank
                If Not IsReportInitialized Then
                    IsReportInitialized = True
                    ' Column header text is used as each heading, and every grid column is
                    ' exported in column order.
                    For Each column In objRecords.Columns
                        If objRecords.Columns.Count >= 1 Then
                            HTMLWriter.WriteLine("     <Th>" & column.HeaderText & "</Th>")
                        End If
                    Next
                    HTMLWriter.WriteLine("    </Tr>")
                End If
                'Assign table values
                For Each row In objRecords.Rows
                    ' Once the evaluation limit has been reached, here or in an earlier Append
                    ' call, the remaining rows are skipped and nothing more is written.
                    If Not EvalLimiter AndAlso Not row.IsNewRow Then
                        If Not DataAvailable Then
                            DataAvailable = True
                        End If
                        .WriteLine("    <Tr Class='Tr'>")
                        For count As Integer = 0 To objRecords.Columns.Count - 1
                            If objRecords.Columns.Count >= 1 Then
                                ' Unset cells (Nothing) and database nulls are both written as
                                ' &nbsp;.
                                If row.Cells(count).Value Is Nothing OrElse IsDBNull(row.Cells(count).Value) Then
                                    FieldText.Append(Replace(Replace(Replace("", "<", "&lt;"), ">", "&gt;"), ControlChars.CrLf, "<Br/>"))
                                    If FieldText.ToString() = "" Then
                                        FieldText.Append("&nbsp;")
                                    End If
                                    .WriteLine("     <Td>" & FieldText.ToString() & "</Td>")
                                Else
                                    FieldText.Append(Replace(Replace(Replace(row.Cells(count).Value.ToString(), "<", "&lt;"), ">", "&gt;"), ControlChars.CrLf, "<Br/>"))
                                    If FieldText.ToString() = "" Then
                                        FieldText.Append("&nbsp;")
                                    End If
                                    .WriteLine("     <Td>" & FieldText.ToString() & "</Td>")
                                End If
                            End If
                            FieldText.Length = 0
                        Next
                        .WriteLine("    </Tr>")
                        recordCount = recordCount + 1
                        If Me.IsEval Then
                            Me.EvalCounter = Me.EvalCounter + 1
                            If Me.EvalCounter >= EVAL_RECORD_COUNT Then
                                'This flag variable set as to identify DataGridView data are written in HTML file or not
                                Me.EvalLimiter = True
                                Exit For
                            End If
                        End If
                        FieldText.Length = 0
                    End If
                Next
            End With
            HTMLWriter.Flush()
            HTMLWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, _classname, "AppendDataFromGridView")
        End Try
    End Sub
    ''' <summary>
    ''' Exports all rows of a DataTable as table rows. Column names are used as headings, and values
    ''' are read by column index in column order.
    ''' </summary>
    Public Sub AppendDataFromDataTable(ByRef objRecords As DataTable)
        Dim recordCount As Long
        Dim FieldText As New StringBuilder

        Dim count As Integer
        Dim column As DataColumn
        Dim row As DataRow
        Try
            HTMLWriter = New StreamWriter(InputFileName, True)
            With HTMLWriter
                'Assign headers if the datatable doesn't have column header then put blank
                If Not IsReportInitialized Then
                    IsReportInitialized = True
                    For Each column In objRecords.Columns
                        If objRecords.Columns.Count >= 1 Then
                            HTMLWriter.WriteLine("     <Th>" & column.ColumnName & "</Th>")
                        End If
                    Next
                    HTMLWriter.WriteLine("    </Tr>")
                End If
                'Assign table values
                For Each row In objRecords.Rows
                    ' Rows are skipped once the shared evaluation limit is reached, as in
                    ' AppendDataFromGridView.
                    If Not EvalLimiter Then
                        If Not DataAvailable Then
                            DataAvailable = True
                        End If
                        .WriteLine("    <Tr Class='Tr'>")
                        For count = 0 To objRecords.Columns.Count - 1
                            If objRecords.Columns.Count >= 1 Then
                                If IsDBNull(row(count).ToString()) Then
                                    FieldText.Append(Replace(Replace(Replace("", "<", "&lt;"), ">", "&gt;"), ControlChars.CrLf, "<Br/>"))
                                    If FieldText.ToString() = "" Then
                                        FieldText.Append("&nbsp;")
                                    End If

                                    .WriteLine("     <Td>" & FieldText.ToString() & "</Td>")
                                Else
                                    ' Escaping and line-break handling are the same as for the
                                    ' other sources, so an empty value becomes &nbsp;.
                                    FieldText.Append(Replace(Replace(Replace(row(count).ToString(), "<", "&lt;"), ">", "&gt;"), ControlChars.CrLf, "<Br/>"))
                                    If FieldText.ToString() = "" Then
                                        FieldText.Append("&nbsp;")
                                    End If
                                    .WriteLine("     <Td>" & FieldText.ToString() & "</Td>")
                                End If
                            End If
                            FieldText.Length = 0
                        Next
                        .WriteLine("    </Tr>")
                        recordCount = recordCount + 1
                        If Me.IsEval Then
                            Me.EvalCounter = Me.EvalCounter + 1
                            If Me.EvalCounter >= EVAL_RECORD_COUNT Then
                                Me.EvalLimiter = True
                                Exit For
                            End If
                        End If
                        FieldText.Length = 0
                    End If
                Next
            End With
            HTMLWriter.Flush()
            HTMLWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, _classname, "AppendDataFromGridView")
        End Try
    End Sub
End Class
