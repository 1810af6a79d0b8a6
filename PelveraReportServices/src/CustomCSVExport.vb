' Builds a CSV report file in several passes, reopening the file at InputFileName in every call.
' StartReportProcessing truncates the file and writes a preamble of product name and version, a
' timestamp and the ReportHeaders pairs. The append methods then add rows from a SQL or OLE DB
' data reader, a DataGridView or a DataTable, and EndReportProcessing finishes the report.
' Properties carry state between these calls: only the first append writes the column header row,
' DataAvailable records whether any data row was written, and in eval mode a record counter shared
' by all appends stops output at EVAL_RECORD_COUNT rows. Every cell is wrapped by DblQuotes and
' CRLF pairs inside a value become spaces, so each record stays on one line.
Imports System.IO
Imports System.Text
Imports System.Data.OleDb
Imports System.Windows.Forms
Public Class CustomCSVExport
#Region "Properties"

    ''' <summary>
    ''' Passed to WriteToLog as the source name in every catch block of the class.
    ''' </summary>
    Dim ClassName_P As String = "Pelvera.ReportServices - CustomCSVExport"
    Public Property ReportName() As String

    Public Property Productname() As String
    Public Property ProductVersion() As String
    ''' <summary>
    ''' Every method opens a new StreamWriter on this path, so it must be set before
    ''' StartReportProcessing and kept the same for the whole report.
    ''' </summary>
    Public Property InputFileName() As String

    ''' <summary>
    ''' Keys and values are stored as given; StartReportProcessing wraps them by DblQuotes.
    ''' </summary>
    Public Property ReportHeaders() As New Dictionary(Of String, String)

    ''' <summary>
    ''' Defaults to True, so row capping applies unless the caller sets it to False before
    ''' appending.
    ''' </summary>
    Public Property IsEval() As Boolean = True

    ''' <summary>
    ''' Set by the first data row any append method writes; EndReportProcessing reads it to decide
    ''' whether to write the no-entry message.
    ''' </summary>
    Private Property DataAvailable() As Boolean
    ''' <summary>
    ''' Only AppendDatareaderforSQL assigns this; if it was never set, EndReportProcessing passes
    ''' Nothing to WriteLine, which writes an empty line.
    ''' </summary>
    Private Property ErrorMessageInCaseOfNoEntry() As String
    ''' <summary>
    ''' Makes sure only the first append call writes a column header row, even if later calls pass
    ''' different columns.
    ''' </summary>
    Private Property IsReportInitialized() As Boolean
    Private Property IsRecordSetAdded() As Boolean

    ''' <summary>
    ''' Holds only the writer of the current call; each method creates and closes its own, so no
    ''' file handle stays open between calls.
    ''' </summary>
    Private Property CSVWriter() As StreamWriter

    ''' <summary>
    ''' Counts rows written in eval mode across all append calls; nothing in this class resets it.
    ''' </summary>
    Private Property EvalCounter() As Long = 0
    ''' <summary>
    ''' Set once EvalCounter reaches EVAL_RECORD_COUNT; while it is True the grid and table appends
    ''' skip every remaining row.
    ''' </summary>
    Private Property EvalLimiter() As Boolean = False
#End Region
    ''' <summary>
    ''' Dictionary.Add throws on a duplicate or null key; the exception is logged and the value
    ''' already stored for that key is kept.
    ''' </summary>
    Public Sub AddReportHeader(HeaderName As String, HeaderValue As String)
        Try
            ReportHeaders.Add(HeaderName, HeaderValue)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, ClassName_P, "AddReportHeader")
        End Try

    End Sub
    ''' <summary>
    ''' Wraps the value in single quotes and doubles each single quote inside, so it's becomes
    ''' 'it''s'. A Nothing argument throws on ToString.
    ''' </summary>
    Public Function Quotes(ByVal data As Object) As String
        Return "'" & Replace(data.ToString, "'", "''") & "'"
    End Function
    ''' <summary>
    ''' Standard CSV field quoting: each embedded double quote is doubled and the result is wrapped,
    ''' so a"b is written as "a""b". DBNull.Value gives an empty string, so a null database cell
    ''' becomes "".
    ''' </summary>
    Public Function DblQuotes(ByVal data As Object) As String
        Return """" & data.ToString.Replace("""", """""") & """"
    End Function

#Region "Appending Data"

    ''' <summary>
    ''' Reads each row's columns by the names in Headers, in that order. A name the reader lacks
    ''' throws; the exception is caught and logged, and rows already written stay in the file
    ''' because Dispose flushes it. errorMessage is kept for EndReportProcessing.
    ''' </summary>
    Public Sub AppendDatareaderforSQL(ByVal dataReader As System.Data.SqlClient.SqlDataReader, Headers As List(Of String), Optional ByVal errorMessage As String = "")
        Dim sb As New StringBuilder
        Dim hasData As Boolean = False
        Dim isCollectionObject As Boolean = False
        Dim isPropertyObject As Boolean = False
        Dim isFieldObject As Boolean = False
        Dim isReservedObject As Boolean = False
        Dim reservedObjectType As String = String.Empty
        Dim NoOfRecords As Long

        Try
            ErrorMessageInCaseOfNoEntry = errorMessage

            ' True opens in append mode, which also creates the file if StartReportProcessing was
            ' never called.
            CSVWriter = New StreamWriter(InputFileName, True)
            With CSVWriter
                If Not IsReportInitialized Then
                    IsReportInitialized = True
                    Dim sbe As New StringBuilder
                    For Each col In Headers
                        sbe.Append(DblQuotes(col)).Append(",")
                    Next
                    ' Drops the trailing comma left by the loop; with an empty Headers list
                    ' nothing is appended, so an empty line is written.
                    If sbe.ToString.EndsWith(",") Then sbe.Remove(sbe.Length - 1, 1)
                    CSVWriter.WriteLine(sbe.ToString())
                End If
                While dataReader.Read

                    If Not DataAvailable Then DataAvailable = True

                    For Each col In Headers
                        Dim cellData As String = String.Empty

                        If Headers.Count >= 1 Then
                            ' Only CRLF pairs are replaced; a lone CR or LF stays inside the
                            ' quoted field. For example, line1 CRLF line2 is written as "line1
                            ' line2".
                            If dataReader(col).ToString().Contains(vbCrLf) = True Then
                                cellData = dataReader(col).ToString().Replace(vbCrLf, " ")
                                sb.Append(DblQuotes(cellData)).Append(",")
                            Else
                                cellData = dataReader(col).ToString()
                                sb.Append(DblQuotes(cellData)).Append(",")
                            End If
                        End If

                    Next
                    If sb.ToString.EndsWith(",") Then sb.Remove(sb.Length - 1, 1)
                    .WriteLine(sb.ToString)
                    ' The row that brings EvalCounter up to EVAL_RECORD_COUNT is still written
                    ' before the loop exits: with a limit of 3, rows one to three are written and
                    ' reading stops after the third.
                    If IsEval Then
                        EvalCounter += 1
                        If EvalCounter >= EVAL_RECORD_COUNT Then
                            EvalLimiter = True
                            Exit While
                        End If
                    End If
                    NoOfRecords += 1
                    ' Clears the builder so the next row starts empty.
                    sb.Length = 0
                End While
            End With

            CSVWriter.Flush()
            CSVWriter.Close()

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, ClassName_P, "AppendDataReaderforSQL")
            ' Dispose flushes any buffered rows and releases the file, so later calls can reopen
            ' it.
            If CSVWriter IsNot Nothing Then CSVWriter.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as AppendDatareaderforSQL for an OLE DB reader, except that no no-entry message
    ''' is recorded, so ErrorMessageInCaseOfNoEntry keeps whatever value it held before.
    ''' </summary>
    Public Sub AppendDatareaderforMDB(ByVal dataReader As System.Data.OleDb.OleDbDataReader, Headers As List(Of String))
        Dim sb As New StringBuilder
        Dim hasData As Boolean = False
        Dim isCollectionObject As Boolean = False
        Dim isPropertyObject As Boolean = False
        Dim isFieldObject As Boolean = False
        Dim isReservedObject As Boolean = False
        Dim reservedObjectType As String = String.Empty
        Dim NoOfRecords As Long
        Try
            CSVWriter = New StreamWriter(InputFileName, True)
            With CSVWriter
                If Not IsReportInitialized Then
                    IsReportInitialized = True
                    Dim sbe As New StringBuilder
                    For Each col In Headers
                        sbe.Append(DblQuotes(col)).Append(",")
                    Next
                    If sbe.ToString.EndsWith(",") Then sbe.Remove(sbe.Length - 1, 1)
                    CSVWriter.WriteLine(sbe.ToString())
                End If
                While dataReader.Read

                    If Not DataAvailable Then DataAvailable = True

                    For Each col In Headers
                        Dim cellData As String = String.Empty

                        If Headers.Count >= 1 Then
                            If dataReader(col).ToString().Contains(vbCrLf) = True Then
                                cellData = dataReader(col).ToString().Replace(vbCrLf, " ")
                                sb.Append(DblQuotes(cellData)).Append(",")
                            Else
                                cellData = dataReader(col).ToString()
                                sb.Append(DblQuotes(cellData)).Append(",")
                            End If
                        End If

                    Next
                    If sb.ToString.EndsWith(",") Then sb.Remove(sb.Length - 1, 1)
                    .WriteLine(sb.ToString)
                    If IsEval Then
                        EvalCounter += 1
                        If EvalCounter >= EVAL_RECORD_COUNT Then
                            EvalLimiter = True
                            Exit While
                        End If
                    End If
                    NoOfRecords += 1
                    sb.Length = 0
                End While
            End With

            CSVWriter.Flush()
            CSVWriter.Close()

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, ClassName_P, "AppendDataReaderforMDB")
            If CSVWriter IsNot Nothing Then CSVWriter.Dispose()
        End Try
    End Sub

#End Region

#Region "EndStartReportProcessing"

    ''' <summary>
    ''' Appends ErrorMessageInCaseOfNoEntry only when no append wrote a data row, so an empty result
    ''' leaves a visible line after the column headers. When rows exist, it only opens and closes
    ''' the file.
    ''' </summary>
    Public Sub EndReportProcessing()
        Try
            CSVWriter = New StreamWriter(InputFileName, True)
            With CSVWriter
                If Not DataAvailable Then .WriteLine(ErrorMessageInCaseOfNoEntry)
            End With
            CSVWriter.Flush()
            CSVWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, ClassName_P, "EndReportProcessing")
        End Try
    End Sub
    ''' <summary>
    ''' Must run before any append, because opening with append set to False truncates any earlier
    ''' file. IsReportInitialized, DataAvailable and the eval state are not reset here, so a reused
    ''' instance writes no column header row for its next report.
    ''' </summary>
    Public Sub StartReportProcessing()
        Try
            CSVWriter = New StreamWriter(InputFileName, False)
            With CSVWriter
                ' The first line holds the quoted product name with " v" and the version, then the
                ' current local time as formatted by ToString in the current culture.
                .WriteLine(DblQuotes(Productname & " v" & ProductVersion) & "," & DblQuotes(Date.Now))
                .WriteLine()
                Dim Value As String
                Dim Key As String
                ' Each header becomes a two-field line "key","value", in the dictionary's
                ' enumeration order; TryGetValue always succeeds because the key comes from Keys.
                For Each Key In ReportHeaders.Keys
                    Value = String.Empty
                    ReportHeaders.TryGetValue(Key, Value)
                    .WriteLine(DblQuotes(Key) & "," & DblQuotes(Value))
                Next
                ' The blank line separates the preamble from the column header row written by the
                ' first append.
                .WriteLine()
            End With
            CSVWriter.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, ClassName_P, "StartReportProcessing")
        End Try
    End Sub
#End Region

#Region "Append Data From GridView/Datatable"
    ''' <summary>
    ''' Column headers come from HeaderText and cells are read by column index. Convert.ToString
    ''' turns a Nothing cell value into an empty string, so an empty cell is written as "".
    ''' </summary>
    Public Sub AppendDataFromGridView(ByRef grd As DataGridView)
        Dim sb As New StringBuilder
        Dim NoOfRecords As Long
        Try

            CSVWriter = New StreamWriter(InputFileName, True)
            With CSVWriter
                If Not IsReportInitialized Then
                    IsReportInitialized = True
                    Dim sbe As New StringBuilder
                    For Each col As DataGridViewColumn In grd.Columns
                        sbe.Append(DblQuotes(col.HeaderText)).Append(",")
                    Next
                    If sbe.ToString.EndsWith(",") Then sbe.Remove(sbe.Length - 1, 1)
                    CSVWriter.WriteLine(sbe.ToString())
                End If
                For Each row As DataGridViewRow In grd.Rows

                    ' Skips the grid's placeholder new row. Once this call or any earlier append
                    ' has set EvalLimiter, every row is passed over and at most the header row is
                    ' written.
                    If Not EvalLimiter AndAlso Not row.IsNewRow Then

                        If Not DataAvailable Then DataAvailable = True
                        For colIndex As Integer = 0 To grd.Columns.Count - 1
                            If grd.Columns.Count >= 1 Then
                                If Convert.ToString(row.Cells(colIndex).Value).Contains(vbCrLf) = True Then
                                    Dim cellData As String = String.Empty
                                    cellData = Convert.ToString(row.Cells(colIndex).Value).Replace(vbCrLf, " ")
                                    sb.Append(DblQuotes(cellData)).Append(",")
                                Else
                                    sb.Append(DblQuotes(Convert.ToString(row.Cells(colIndex).Value))).Append(",")
                                End If
                            End If
                        Next
                        If sb.ToString.EndsWith(",") Then sb.Remove(sb.Length - 1, 1)
                        .WriteLine(sb.ToString)

                        If IsEval Then
                            EvalCounter += 1
                            If EvalCounter >= EVAL_RECORD_COUNT Then
                                EvalLimiter = True
                                Exit For
                            End If
                        End If
                        NoOfRecords += 1
                        sb.Length = 0
                    End If
                Next
            End With
            CSVWriter.Flush()
            CSVWriter.Close()

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, ClassName_P, "AppendDataFromGridView")
        End Try
    End Sub

    ''' <summary>
    ''' Column headers come from Caption and each cell from row(index).ToString, so DBNull values
    ''' become empty quoted fields. Row and eval handling follow the grid version.
    ''' </summary>
    Public Sub AppendDataFromDatatable(ByRef grd As DataTable)
        Dim sb As New StringBuilder
        Dim NoOfRecords As Long
        Try
            CSVWriter = New StreamWriter(InputFileName, True)
            With CSVWriter
                If Not IsReportInitialized Then
                    IsReportInitialized = True
                    Dim sbe As New StringBuilder
                    For Each col As DataColumn In grd.Columns
                        sbe.Append(DblQuotes(col.Caption)).Append(",")
                    Next
                    If sbe.ToString.EndsWith(",") Then sbe.Remove(sbe.Length - 1, 1)
                    CSVWriter.WriteLine(sbe.ToString())
                End If
                For Each row As DataRow In grd.Rows

                    If Not EvalLimiter Then

                        If Not DataAvailable Then DataAvailable = True
                        For colIndex As Integer = 0 To grd.Columns.Count - 1
                            If grd.Columns.Count >= 1 Then
                                If row(colIndex).ToString().Contains(vbCrLf) = True Then
                                    Dim cellData As String = String.Empty
                                    cellData = row(colIndex).ToString().Replace(vbCrLf, " ")
                                    sb.Append(DblQuotes(cellData)).Append(",")
                                Else
                                    sb.Append(DblQuotes(row(colIndex).ToString())).Append(",")
                                End If
                            End If
                        Next
                        If sb.ToString.EndsWith(",") Then sb.Remove(sb.Length - 1, 1)
                        .WriteLine(sb.ToString)

                        If IsEval Then
                            EvalCounter += 1
                            If EvalCounter >= EVAL_RECORD_COUNT Then
                                EvalLimiter = True
                                Exit For
                            End If
                        End If
                        NoOfRecords += 1
                        sb.Length = 0
                    End If
                Next
            End With
            CSVWriter.Flush()
            CSVWriter.Close()

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, ClassName_P, "AppendDataFromGridView")
        End Try
    End Sub

#End Region
End Class
