' Stands in for the IIS log reader COM component ("MSWC.IISLog", typed as IISLog.LogScriptingClass;
' CreateObject finds it by its ProgId). It reads IIS log files in the W3C extended format, record
' by record: a file, or every *.log file of a folder in name order. Each "#Fields:" line names the
' columns of the records after it. A field that is missing or "-" reads as Nothing.

Namespace IISLog

    Public Enum IOMode
        ForReading = 1
        ForWriting = 2
    End Enum

    <ProgId("MSWC.IISLog")>
    Public Class LogScriptingClass
        Private ReadOnly _files As New Queue(Of String)()
        Private ReadOnly _record As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private _reader As StreamReader
        Private _fields As String() = {}
        Private _atEnd As Boolean = True

        ''' <summary>Opens a log file or a folder of log files for reading (the only mode here).</summary>
        Public Sub OpenLogFile(ByVal fileName As String, ByVal ioMode As IOMode, ByVal serviceName As String, ByVal serviceInstance As Object, ByVal outputLogFormat As String)
            CloseLogFiles(ioMode)
            If ioMode <> IOMode.ForReading Then Throw New NotSupportedException("Log files can only be read.")
            If Path.DirectorySeparatorChar <> "\"c Then fileName = fileName.Replace("\"c, "/"c)
            If Directory.Exists(fileName) Then
                For Each logFile As String In Directory.GetFiles(fileName, "*.log").OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase)
                    _files.Enqueue(logFile)
                Next
            ElseIf File.Exists(fileName) Then
                _files.Enqueue(fileName)
            Else
                Throw New FileNotFoundException("The log file '" & fileName & "' does not exist.", fileName)
            End If
            _atEnd = False
        End Sub

        ''' <summary>Moves to the next record; past the last one AtEndOfLog becomes True.</summary>
        Public Sub ReadLogRecord()
            _record.Clear()
            Do Until _atEnd
                If _reader Is Nothing Then
                    If _files.Count = 0 Then
                        _atEnd = True
                        Exit Do
                    End If
                    _reader = New StreamReader(_files.Dequeue())
                    _fields = New String() {}
                End If
                Dim line As String = _reader.ReadLine()
                If line Is Nothing Then
                    _reader.Dispose()
                    _reader = Nothing
                ElseIf line.StartsWith("#Fields:", StringComparison.OrdinalIgnoreCase) Then
                    _fields = line.Substring("#Fields:".Length).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                ElseIf Not line.StartsWith("#") AndAlso line.Trim() <> "" Then
                    Dim values As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                    For index As Integer = 0 To Math.Min(_fields.Length, values.Length) - 1
                        _record(_fields(index)) = values(index)
                    Next
                    Exit Do
                End If
            Loop
        End Sub

        Public ReadOnly Property AtEndOfLog As Boolean
            Get
                Return _atEnd
            End Get
        End Property

        Public Sub CloseLogFiles(ByVal ioMode As IOMode)
            If _reader IsNot Nothing Then _reader.Dispose()
            _reader = Nothing
            _files.Clear()
            _record.Clear()
            _atEnd = True
        End Sub

        ''' <summary>The record's date and time (UTC, as IIS logs them).</summary>
        Public ReadOnly Property DateTime As Object
            Get
                Dim day As String = Field("date")
                If day Is Nothing Then Return Nothing
                Return Date.SpecifyKind(Date.Parse(day & " " & If(Field("time"), "00:00:00"), Globalization.CultureInfo.InvariantCulture), DateTimeKind.Utc)
            End Get
        End Property

        Public ReadOnly Property URIStem As String
            Get
                Return Field("cs-uri-stem")
            End Get
        End Property

        Public ReadOnly Property URIQuery As String
            Get
                Return Field("cs-uri-query")
            End Get
        End Property

        Public ReadOnly Property UserName As String
            Get
                Return Field("cs-username")
            End Get
        End Property

        Public ReadOnly Property ClientIP As String
            Get
                Return Field("c-ip")
            End Get
        End Property

        Public ReadOnly Property ServerName As String
            Get
                Return Field("s-computername")
            End Get
        End Property

        Public ReadOnly Property Method As String
            Get
                Return Field("cs-method")
            End Get
        End Property

        ''' <summary>The HTTP status, as a number.</summary>
        Public ReadOnly Property ProtocolStatus As Object
            Get
                Dim status As String = Field("sc-status")
                If status Is Nothing Then Return Nothing
                Return CInt(status)
            End Get
        End Property

        Private Function Field(ByVal name As String) As String
            Dim value As String = Nothing
            If Not _record.TryGetValue(name, value) OrElse value = "-" Then Return Nothing
            Return value
        End Function
    End Class

End Namespace
