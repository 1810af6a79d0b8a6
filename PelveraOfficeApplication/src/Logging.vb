Namespace Logging

    ''' <summary>
    ''' Kind of log file a writer keeps. The plain kinds are named after the product
    ''' (ProductName &amp; "ErrorLog.txt"); ApplicationNameLogFile after the running program.
    ''' </summary>
    Public Enum LogFileType
        PlainText
        Txt
        FlatFile
        ApplicationNameLogFile
    End Enum

    ''' <summary>
    ''' A name and value written at the top of every new log file.
    ''' </summary>
    Public Class LogHeader
        Public Property Name As String
        Public Property Value As String

        Public Sub New(ByVal name As String, ByVal value As String)
            Me.Name = name
            Me.Value = value
        End Sub
    End Class

    Public Interface IErrorLogWriter
        Property ProductName As String
        Property ProductLongName As String
        Property ProductVersion As String
        Property GatewaySignalName As String
        Property EnableSignaling As Boolean
        Property LogHeaders As ArrayList
        Property ErrorLogPath As String
        ReadOnly Property ErrorLogFile As String
        Sub WriteToLog(ByVal source As String, ByVal method As String, ByVal ParamArray details() As Object)
    End Interface

    ''' <summary>
    ''' Creates log writers; the last one created is the ActiveErrorLogWriter that every file writes to.
    ''' </summary>
    Public Class ErrorLog
        Private Shared s_Active As IErrorLogWriter

        Public Shared Function CreateErrorLogWriter(ByVal fileType As LogFileType) As IErrorLogWriter
            s_Active = New TextErrorLogWriter(fileType)
            Return s_Active
        End Function

        Public Shared ReadOnly Property ActiveErrorLogWriter As IErrorLogWriter
            Get
                If s_Active Is Nothing Then
                    ' Until a program sets up its own writer, lines go to the temporary folder.
                    s_Active = New TextErrorLogWriter(LogFileType.ApplicationNameLogFile)
                    s_Active.ErrorLogPath = Path.GetTempPath()
                End If
                Return s_Active
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Writes one dated, tab separated line per call into ErrorLogPath\ErrorLogFile. A new file
    ''' starts with the product and the log headers. Nothing is written while ErrorLogPath is empty.
    ''' When signaling is on, the named event GatewaySignalName is set after each line.
    ''' </summary>
    Friend Class TextErrorLogWriter
        Implements IErrorLogWriter

        Private Shared ReadOnly s_Lock As New Object
        Private ReadOnly m_FileType As LogFileType

        Public Property ProductName As String = "" Implements IErrorLogWriter.ProductName
        Public Property ProductLongName As String = "" Implements IErrorLogWriter.ProductLongName
        Public Property ProductVersion As String = "" Implements IErrorLogWriter.ProductVersion
        Public Property GatewaySignalName As String = "" Implements IErrorLogWriter.GatewaySignalName
        Public Property EnableSignaling As Boolean Implements IErrorLogWriter.EnableSignaling
        Public Property LogHeaders As ArrayList = New ArrayList Implements IErrorLogWriter.LogHeaders
        Public Property ErrorLogPath As String = "" Implements IErrorLogWriter.ErrorLogPath

        Public Sub New(ByVal fileType As LogFileType)
            m_FileType = fileType
        End Sub

        Public ReadOnly Property ErrorLogFile As String Implements IErrorLogWriter.ErrorLogFile
            Get
                Dim name As String = ProductName
                If m_FileType = LogFileType.ApplicationNameLogFile OrElse String.IsNullOrEmpty(name) Then
                    Dim entry = Reflection.Assembly.GetEntryAssembly()
                    name = If(entry IsNot Nothing, entry.GetName().Name, AppDomain.CurrentDomain.FriendlyName)
                End If
                Return Path.Combine(If(ErrorLogPath, ""), name & "ErrorLog.txt")
            End Get
        End Property

        Public Sub WriteToLog(ByVal source As String, ByVal method As String, ByVal ParamArray details() As Object) Implements IErrorLogWriter.WriteToLog
            If String.IsNullOrEmpty(ErrorLogPath) Then Exit Sub
            Dim line As New System.Text.StringBuilder
            line.Append(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")).Append(vbTab).Append(source).Append(vbTab).Append(method)
            If details IsNot Nothing Then
                For Each detail As Object In details
                    line.Append(vbTab).Append(Convert.ToString(detail))
                Next
            End If
            Try
                SyncLock s_Lock
                    Directory.CreateDirectory(ErrorLogPath)
                    Dim file As String = ErrorLogFile
                    Dim isNew As Boolean = Not IO.File.Exists(file)
                    Using writer As New StreamWriter(file, True)
                        If isNew Then
                            writer.WriteLine(ProductLongName & " " & ProductVersion)
                            writer.WriteLine("Machine: " & Environment.MachineName & vbTab & "OS: " & Environment.OSVersion.ToString())
                            If LogHeaders IsNot Nothing Then
                                For Each header As Object In LogHeaders
                                    If TypeOf header Is LogHeader Then
                                        writer.WriteLine(CType(header, LogHeader).Name & ": " & CType(header, LogHeader).Value)
                                    Else
                                        writer.WriteLine(Convert.ToString(header))
                                    End If
                                Next
                            End If
                            writer.WriteLine(New String("-"c, 60))
                        End If
                        writer.WriteLine(line.ToString())
                    End Using
                End SyncLock
                If EnableSignaling AndAlso Not String.IsNullOrEmpty(GatewaySignalName) Then Signal()
            Catch ex As Exception
                ' A log that can't be written must not stop the caller.
            End Try
        End Sub

        Private Shared s_SignalingFailed As Boolean

        Private Sub Signal()
            If s_SignalingFailed Then Exit Sub
            Try
                Dim created As Boolean
                Using signalEvent As New Threading.EventWaitHandle(False, Threading.EventResetMode.AutoReset, GatewaySignalName, created)
                    signalEvent.Set()
                End Using
            Catch ex As Exception
                ' Named events are not available everywhere (Mono); the line is already written.
                s_SignalingFailed = True
            End Try
        End Sub
    End Class

End Namespace
