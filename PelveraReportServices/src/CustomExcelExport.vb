''' <summary>
''' Writes the report as an Excel workbook (.XLSX, also for the XLS format) with one sheet.
''' Call order as for the CSV and HTML exporters: StartReportProcessing (recreates the file with
''' the product line and the report headers), any number of Append calls (each reopens the file
''' to add rows), then EndReportProcessing.
''' </summary>
Public Class CustomExcelExport
#Region "Properties"

    Dim ClassName_P As String = "Pelvera.ReportServices - CustomExcelExport"
    Public Property ReportName() As String
    Public Property Productname() As String
    Public Property ProductVersion() As String
    Public Property InputFileName() As String
    Public Property XLSVersion() As String
    Public Property ReportHeaders() As New Dictionary(Of String, String)

    ''' <summary>
    ''' Defaults to True, so the row limit applies unless a caller clears this.
    ''' </summary>
    Public Property IsEval() As Boolean = True

    Private Property DataAvailable() As Boolean
    Private Property ErrorMessageInCaseOfNoEntry() As String
    Private Property IsReportInitialized() As Boolean
    Private Property EvalCounter() As Long = 0
    Private Property EvalLimiter() As Boolean = False
#End Region

    Public Sub AddReportHeader(HeaderName As String, HeaderValue As String)
        Try
            ReportHeaders.Add(HeaderName, HeaderValue)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, ClassName_P, "AddReportHeader")
        End Try
    End Sub

    ''' <summary>
    ''' One row of text cells.
    ''' </summary>
    Private Function NewRow(ByVal values As IEnumerable(Of String)) As Row
        Dim r As New Row
        For Each v As String In values
            r.Append(New Cell With {.DataType = CellValues.InlineString, .InlineString = New InlineString(New Text(If(v, String.Empty)))})
        Next
        Return r
    End Function

    ''' <summary>
    ''' Opens the workbook, adds the rows at the end of the sheet, saves and closes it.
    ''' </summary>
    Private Sub AppendRows(ByVal rows As List(Of Row))
        Using doc As SpreadsheetDocument = SpreadsheetDocument.Open(InputFileName, True)
            Dim ws As Worksheet = doc.WorkbookPart.WorksheetParts.First().Worksheet
            ws.GetFirstChild(Of SheetData)().Append(rows)
            ws.Save()
        End Using
    End Sub

    ''' <summary>
    ''' Adds the column titles on the first call, then one row per record until the evaluation
    ''' limit is reached. The limit counts rows over all Append calls on this instance.
    ''' </summary>
    Private Sub AppendRecords(ByVal titles As IEnumerable(Of String), ByVal records As IEnumerable(Of IEnumerable(Of String)))
        Dim rows As New List(Of Row)
        If Not IsReportInitialized Then
            IsReportInitialized = True
            rows.Add(NewRow(titles))
        End If
        For Each record In records
            If EvalLimiter Then Exit For
            DataAvailable = True
            rows.Add(NewRow(record))
            If IsEval Then
                EvalCounter += 1
                If EvalCounter >= EVAL_RECORD_COUNT Then EvalLimiter = True
            End If
        Next
        AppendRows(rows)
    End Sub

    ''' <summary>
    ''' Reads the reader lazily, so rows past the evaluation limit stay unread.
    ''' </summary>
    Private Iterator Function ReaderRecords(ByVal dataReader As IDataReader, ByVal Headers As List(Of String)) As IEnumerable(Of IEnumerable(Of String))
        While Not EvalLimiter AndAlso dataReader.Read()
            Yield Headers.Select(Function(col) dataReader(col).ToString()).ToList()
        End While
    End Function

#Region "Appending Data"
    Public Sub AppendDatareaderforSQL(ByVal dataReader As SqlDataReader, Headers As List(Of String), Optional ByVal errorMessage As String = "")
        Try
            ErrorMessageInCaseOfNoEntry = errorMessage
            AppendRecords(Headers, ReaderRecords(dataReader, Headers))
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, ClassName_P, "AppendDataReaderforSQL")
        End Try
    End Sub

    Public Sub AppendDatareaderforMDB(ByVal dataReader As OleDbDataReader, Headers As List(Of String))
        Try
            AppendRecords(Headers, ReaderRecords(dataReader, Headers))
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, ClassName_P, "AppendDataReaderforMDB")
        End Try
    End Sub

    Public Sub AppendDataFromGridView(ByRef grd As DataGridView)
        Try
            Dim titles = grd.Columns.Cast(Of DataGridViewColumn)().Select(Function(c) c.HeaderText)
            Dim records = grd.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).Select(Function(r) r.Cells.Cast(Of DataGridViewCell)().Select(Function(c) If(c.Value Is Nothing, String.Empty, c.Value.ToString())))
            AppendRecords(titles, records)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, ClassName_P, "AppendDataFromGridView")
        End Try
    End Sub
#End Region

#Region "EndStartReportProcessing"
    Public Sub StartReportProcessing()
        Try
            ' Create overwrites any existing file, so a new report always starts from an empty
            ' workbook.
            Using doc As SpreadsheetDocument = SpreadsheetDocument.Create(InputFileName, SpreadsheetDocumentType.Workbook)
                Dim wbPart As WorkbookPart = doc.AddWorkbookPart()
                wbPart.Workbook = New Workbook()
                Dim wsPart As WorksheetPart = wbPart.AddNewPart(Of WorksheetPart)()
                Dim data As New SheetData()
                data.Append(NewRow({Productname & " v" & ProductVersion, Date.Now.ToString()}))
                data.Append(New Row())
                For Each key As String In ReportHeaders.Keys
                    data.Append(NewRow({key, ReportHeaders(key)}))
                Next
                data.Append(New Row())
                wsPart.Worksheet = New Worksheet(data)
                wbPart.Workbook.AppendChild(New Sheets()).Append(New Sheet With {.Id = wbPart.GetIdOfPart(wsPart), .SheetId = 1UI, .Name = "Report"})
                wbPart.Workbook.Save()
            End Using
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, ClassName_P, "StartReportProcessing")
        End Try
    End Sub

    Public Sub EndReportProcessing()
        Try
            ' Writes the message only when no Append call on this instance produced a row.
            If Not DataAvailable Then AppendRows(New List(Of Row) From {NewRow({ErrorMessageInCaseOfNoEntry})})
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, ClassName_P, "EndReportProcessing")
        End Try
    End Sub
#End Region
End Class
