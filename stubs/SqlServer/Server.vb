' Stands in for Microsoft SQL Server: a TDS server on 127.0.0.1 that keeps each database in an SQLite
' file (through Mono.Data.Sqlite) and runs each statement there.
'
' Settings (environment variables):
'   SPFR_SQL_PORT      port to listen on (default 1433)
'   SPFR_SQL_USER      the SQL login that is accepted (default spfr)
'   SPFR_SQL_PASSWORD  its password (default spfr)
'   SPFR_SQL_DATA      folder of the database files, <name>.sqlite (default ./sqldata)
'   SPFR_SQL_TRACE     1: print every batch and RPC it receives

Public Module Program
    Public DataFolder As String
    Public LoginName As String
    Public LoginPassword As String
    Public ServerName As String = Environment.MachineName
    Public ReadOnly Trace As Boolean = Environment.GetEnvironmentVariable("SPFR_SQL_TRACE") = "1"
    Private ReadOnly Generations As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    Private Function Setting(name As String, fallback As String) As String
        Dim v = Environment.GetEnvironmentVariable(name)
        Return If(String.IsNullOrEmpty(v), fallback, v)
    End Function

    Public Sub Main()
        Dim port = CInt(Setting("SPFR_SQL_PORT", "1433"))
        LoginName = Setting("SPFR_SQL_USER", "spfr")
        LoginPassword = Setting("SPFR_SQL_PASSWORD", "spfr")
        DataFolder = Path.GetFullPath(Setting("SPFR_SQL_DATA", "sqldata"))
        Directory.CreateDirectory(DataFolder)
        SqliteFunction.RegisterFunction(GetType(TsqlFunction))
        If DatabaseFile("master") Is Nothing Then CreateDatabaseFile("master")
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port & ", data in " & DataFolder)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Call New Session(client).Run()) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

#Region "Database files"
    Public Function DatabaseFile(name As String) As String
        For Each f In Directory.GetFiles(DataFolder, "*.sqlite")
            If String.Equals(Path.GetFileNameWithoutExtension(f), name, StringComparison.OrdinalIgnoreCase) Then Return f
        Next
        Return Nothing
    End Function

    Public Function DatabaseNames() As List(Of String)
        Dim names = Directory.GetFiles(DataFolder, "*.sqlite").Select(Function(f) Path.GetFileNameWithoutExtension(f)).ToList()
        names.Sort(StringComparer.OrdinalIgnoreCase)
        names.Remove("master") : names.Insert(0, "master")
        Return names
    End Function

    Public Sub CreateDatabaseFile(name As String)
        For Each c In Path.GetInvalidFileNameChars()
            name = name.Replace(c, "_"c)
        Next
        Using c As New SqliteConnection("Data Source=" & Path.Combine(DataFolder, name & ".sqlite") & ";Version=3")
            c.Open()
            Using cmd = c.CreateCommand()
                cmd.CommandText = "PRAGMA journal_mode=WAL"
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Bump(name)
    End Sub

    Public Sub DeleteDatabaseFile(file As String)
        Bump(Path.GetFileNameWithoutExtension(file))
        For Each suffix In {"", "-wal", "-shm", "-journal"}
            If IO.File.Exists(file & suffix) Then IO.File.Delete(file & suffix)
        Next
    End Sub

    ''' <summary>Changes when a database is created or dropped, so that sessions reopen their file.</summary>
    Public Function Generation(name As String) As Integer
        SyncLock Generations
            Dim g = 0
            Generations.TryGetValue(name, g)
            Return g
        End SyncLock
    End Function

    Private Sub Bump(name As String)
        SyncLock Generations
            Generations(name) = Generation(name) + 1
        End SyncLock
    End Sub
#End Region

#Region "Values"
    Public Function ParseDate(v As Object) As Date?
        If TypeOf v Is Date Then Return CDate(v)
        If TypeOf v Is DateTimeOffset Then Return CType(v, DateTimeOffset).DateTime
        Dim s = TryCast(v, String)
        If s Is Nothing Then Return Nothing
        s = s.Trim()
        Dim d As Date
        If Date.TryParseExact(s, {"yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd", "yyyy-MM-dd HH:mm", "yyyyMMdd", "yyyy-MM-ddTHH:mm:ss.FFFFFFFK"},
                              CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        If Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        If Date.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function

    Public Function FormatDate(d As Date) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A client value as SQLite stores it: dates as sortable text, bits as 0/1.</summary>
    Public Function ToSqliteValue(v As Object) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
        If TypeOf v Is Date Then Return FormatDate(CDate(v))
        If TypeOf v Is DateTimeOffset Then Return FormatDate(CType(v, DateTimeOffset).DateTime)
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        ' Decimals are stored as doubles. A value with more than about 15 significant digits comes
        ' back rounded, where SQL Server's decimal stays exact.
        If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return CDbl(v)
        If TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then Return CLng(v)
        If TypeOf v Is Guid OrElse TypeOf v Is TimeSpan Then Return v.ToString().ToUpperInvariant()
        Return v
    End Function

    Public Function IsNumber(v As Object) As Boolean
        Return TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte OrElse TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal OrElse TypeOf v Is Boolean
    End Function

    ''' <summary>A stored value as the column's .NET type for the wire; Nothing for NULL or what does not convert.</summary>
    Public Function ToColumnValue(v As Object, c As SqlColumn) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
        Dim inv = CultureInfo.InvariantCulture
        Dim s = TryCast(v, String)
        Try
            Select Case c.Kind
                Case ColKind.Int
                    If IsNumber(v) Then Return CLng(Math.Round(Convert.ToDouble(v, inv)))
                    Dim l As Long, d As Double
                    If s IsNot Nothing AndAlso Long.TryParse(s.Trim(), l) Then Return l
                    If s IsNot Nothing AndAlso Double.TryParse(s, NumberStyles.Float, inv, d) Then Return CLng(Math.Round(d))
                    Return Nothing
                Case ColKind.Bit
                    If IsNumber(v) Then Return Convert.ToDouble(v, inv) <> 0
                    If s IsNot Nothing Then Return s.Trim() = "1" OrElse s.Trim().Equals("true", StringComparison.OrdinalIgnoreCase)
                    Return Nothing
                Case ColKind.Float
                    If IsNumber(v) Then Return Convert.ToDouble(v, inv)
                    Dim d As Double
                    If s IsNot Nothing AndAlso Double.TryParse(s, NumberStyles.Float, inv, d) Then Return d
                    Return Nothing
                Case ColKind.Decimal
                    If IsNumber(v) Then Return Convert.ToDecimal(v, inv)
                    Dim d As Decimal
                    If s IsNot Nothing AndAlso Decimal.TryParse(s, NumberStyles.Float, inv, d) Then Return d
                    Return Nothing
                Case ColKind.DateTime
                    Dim d = ParseDate(v)
                    If d.HasValue Then Return d.Value
                    Return Nothing
                Case ColKind.Guid
                    If TypeOf v Is Guid Then Return v
                    If TypeOf v Is Byte() AndAlso CType(v, Byte()).Length = 16 Then Return New Guid(CType(v, Byte()))
                    Dim g As Guid
                    If s IsNot Nothing AndAlso Guid.TryParse(s, g) Then Return g
                    Return Nothing
                Case ColKind.Binary
                    If TypeOf v Is Byte() Then Return v
                    Return Encoding.UTF8.GetBytes(Convert.ToString(v, inv))
                Case Else
                    If s IsNot Nothing Then Return s
                    If TypeOf v Is Date Then Return FormatDate(CDate(v))
                    If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
                    If TypeOf v Is Double Then Return CDbl(v).ToString("R", inv)
                    If TypeOf v Is Byte() Then Return BitConverter.ToString(CType(v, Byte())).Replace("-", "")
                    Return Convert.ToString(v, inv)
            End Select
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region
End Module

''' <summary>An error that goes back to the client as an ERROR token.</summary>
Public Class SqlFault
    Inherits Exception
    Public ReadOnly Number As Integer
    Public ReadOnly Severity As Integer

    Public Sub New(number As Integer, severity As Integer, text As String)
        MyBase.New(text)
        Me.Number = number : Me.Severity = severity
    End Sub

    ''' <summary>SQLite's message in the words and numbers SQL Server uses for the same fault.</summary>
    Public Shared Function FromSqlite(ex As Exception) As SqlFault
        Dim msg = ex.Message.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Last().Trim()
        Dim m = Regex.Match(msg, "^no such table: (?:\w+\.)?(.+)$")
        If m.Success Then Return New SqlFault(208, 16, "Invalid object name '" & m.Groups(1).Value & "'.")
        m = Regex.Match(msg, "^no such column: (.+)$")
        If m.Success Then Return New SqlFault(207, 16, "Invalid column name '" & m.Groups(1).Value & "'.")
        m = Regex.Match(msg, "^(?:table|index|view) ""?(.+?)""? already exists$")
        If m.Success Then Return New SqlFault(2714, 16, "There is already an object named '" & m.Groups(1).Value & "' in the database.")
        m = Regex.Match(msg, "^near ""(.*)"": syntax error$")
        If m.Success Then Return New SqlFault(102, 15, "Incorrect syntax near '" & m.Groups(1).Value & "'.")
        m = Regex.Match(msg, "^NOT NULL constraint failed: (.+)\.(.+)$")
        If m.Success Then Return New SqlFault(515, 16, "Cannot insert the value NULL into column '" & m.Groups(2).Value & "', table '" & m.Groups(1).Value & "'; column does not allow nulls. INSERT fails.")
        If msg.StartsWith("UNIQUE constraint failed") Then Return New SqlFault(2627, 14, "Violation of UNIQUE KEY constraint. Cannot insert duplicate key. (" & msg & ")")
        If msg.Contains("duplicate column name") Then Return New SqlFault(2705, 16, "Column names in each table must be unique. (" & msg & ")")
        ' Any other SQLite message keeps its own wording under number 50000, the number SQL Server
        ' gives to user-raised messages, not to its own errors.
        Return New SqlFault(50000, 16, msg)
    End Function
End Class

''' <summary>One client connection: its login, current database, settings and SQLite connection.</summary>
Public Class Session
    Private ReadOnly client As TcpClient
    Private stream As NetworkStream
    Private packetSize As Integer = 4096
    Private db As String = "master"
    Private loginDb As String = "master"
    Private conn As SqliteConnection
    Private connDb As String
    Private connGen As Integer
    Private loggedIn, noCount, fmtOnly, browse, stopBatch, inProc As Boolean
    Private vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private tranCount As Integer
    Private tranId As Long
    Private ReadOnly w As New TdsWriter()
    Private lastDone As Long = -1
    Private bulkTable As String

    Private Class Result
        Public Columns As New List(Of SqlColumn)
        Public Rows As New List(Of Object())
    End Class

    Public Sub New(c As TcpClient)
        client = c
    End Sub

    Public Sub Run()
        Try
            client.NoDelay = True
            stream = client.GetStream()
            Do
                Dim msg = ReadMessage(stream)
                If msg Is Nothing Then Exit Do
                If (msg.Status And &H18) <> 0 Then ResetSession((msg.Status And &H8) <> 0)
                Select Case msg.Type
                    Case MsgPrelogin
                        w.Bytes(PreloginReply())
                        w.Send(stream, MsgReply, packetSize)
                    Case MsgLogin7
                        loggedIn = Login(Login7.Parse(msg.Data))
                        If Not loggedIn Then Exit Do
                    Case Else
                        ' Nothing runs before a login has been accepted.
                        If Not loggedIn Then Exit Do
                End Select
                Select Case msg.Type
                    Case MsgSqlBatch
                        Dim r As New TdsReader(msg.Data)
                        r.SkipAllHeaders()
                        RunBatch(Encoding.Unicode.GetString(msg.Data, r.Pos, msg.Data.Length - r.Pos))
                    Case MsgRpc
                        RunRpc(msg.Data)
                    Case MsgBulkLoad
                        Run(Sub() BulkLoad(msg.Data))
                    Case MsgTransaction
                        Run(Sub() TransactionRequest(msg.Data))
                    ' Each request runs to its end before the next message is read. An attention
                    ' therefore cancels nothing and only gets a DONE with the attention bit 0x20,
                    ' where SQL Server would stop the running request.
                    Case MsgAttention
                        w.Done(&HFD, &H20, 0, 0)
                        w.Send(stream, MsgReply, packetSize)
                End Select
            Loop
        Catch ex As Exception
            If Trace Then Console.WriteLine("connection ended: " & ex.Message)
        Finally
            If conn IsNot Nothing Then conn.Dispose()
            client.Close()
        End Try
    End Sub

    Private Function Login(l As Login7) As Boolean
        packetSize = Math.Max(512, Math.Min(32767, If(l.PacketSize = 0, 4096, l.PacketSize)))
        Dim dbName = If(l.Database = "", "master", l.Database)
        Dim file = DatabaseFile(dbName)
        If Trace Then Console.WriteLine("login " & l.UserName & " to " & dbName & If(l.Integrated, " (integrated)", ""))
        ' Integrated (Windows) logins are always refused, and the one login from the environment
        ' is the only one accepted. SQL Server accepts Windows logins and every login defined on
        ' the server.
        Dim credentialsOk = Not l.Integrated AndAlso String.Equals(l.UserName, LoginName, StringComparison.OrdinalIgnoreCase) AndAlso l.Password = LoginPassword
        If Not credentialsOk OrElse file Is Nothing Then
            If credentialsOk Then
                w.Message(True, 4060, 1, 11, "Cannot open database """ & dbName & """ requested by the login. The login failed.", ServerName)
            End If
            w.Message(True, 18456, 1, 14, "Login failed for user '" & l.UserName & "'.", ServerName)
            w.Done(&HFD, 2, 0, 0)
            w.Send(stream, MsgReply, 4096)
            Return False
        End If
        db = Path.GetFileNameWithoutExtension(file)
        loginDb = db
        w.EnvChange(1, db, "master")
        w.Message(False, 5701, 2, 0, "Changed database context to '" & db & "'.", ServerName)
        w.EnvChangeBytes(7, TdsWriter.DefaultCollation, New Byte() {})
        w.EnvChange(2, "us_english", "")
        w.LoginAck("Microsoft SQL Server")
        w.EnvChange(4, packetSize.ToString(), "4096")
        w.Done(&HFD, 0, 0, 0)
        w.Send(stream, MsgReply, 4096)
        Return True
    End Function

    ' A pooled connection taken again: back to the login's database and settings.
    Private Sub ResetSession(withTransaction As Boolean)
        db = loginDb
        noCount = False : fmtOnly = False : browse = False
        vars.Clear()
        If withTransaction AndAlso tranCount > 0 Then
            Try
                Execute("ROLLBACK")
            Catch ex As Exception
            End Try
            tranCount = 0
        End If
    End Sub

    ''' <summary>Runs a request and sends its answer: an error becomes an ERROR token.</summary>
    Private Sub Run(work As Action, Optional last As Boolean = True)
        lastDone = -1
        stopBatch = False
        Dim failed = False
        Try
            work()
        Catch ex As SqlFault
            failed = True
            w.Message(True, ex.Number, 1, ex.Severity, ex.Message, ServerName)
        Catch ex As SqliteException
            failed = True
            Dim f = SqlFault.FromSqlite(ex)
            w.Message(True, f.Number, 1, f.Severity, f.Message, ServerName)
        Catch ex As Exception
            failed = True
            If Trace Then Console.WriteLine(ex.ToString())
            w.Message(True, 50000, 1, 16, ex.Message, ServerName)
        End Try
        fmtOnly = False : browse = False
        If inProc Then
            w.ReturnStatus(If(failed, -6, 0))
            w.Done(&HFE, If(failed, 2, 0) Or If(last, 0, 1), 0, 0)
        ElseIf lastDone >= 0 AndAlso Not failed Then
            w.Buffer.GetBuffer()(CInt(lastDone)) = CByte(w.Buffer.GetBuffer()(CInt(lastDone)) And &HFE)
        Else
            w.Done(&HFD, If(failed, 2, 0), 0, 0)
        End If
        inProc = False
        If last Then w.Send(stream, MsgReply, packetSize)
    End Sub

    Private Sub DoneStmt(curCmd As Integer, count As Long, hasCount As Boolean)
        lastDone = w.Done(If(inProc, &HFF, &HFD), 1 Or If(hasCount AndAlso Not noCount, &H10, 0), curCmd, count)
    End Sub

#Region "Requests"
    Private Sub RunBatch(sql As String)
        If Trace Then Console.WriteLine("batch [" & db & "]: " & sql)
        Run(Sub()
                Dim t = Tokenize(sql)
                If t.Count > 2 AndAlso t(0).Is_("INSERT") AndAlso t(1).Is_("BULK") Then
                    RewriteNames(t, db)
                    Dim k = 2
                    While k + 1 < t.Count AndAlso t(k + 1).IsOp(".") : k += 2 : End While
                    ' Only the table name of INSERT BULK is kept. Its column list and WITH options
                    ' are not read, so the columns come from the COLMETADATA of the bulk load that
                    ' follows.
                    bulkTable = t(k).Text
                    DoneStmt(0, 0, False)
                    Return
                End If
                RunStatements(ParseBatch(t))
            End Sub)
    End Sub

    Private Sub RunRpc(data As Byte())
        ' Each call of the request: its procedure and parameters.
        Dim calls As New List(Of KeyValuePair(Of String, List(Of KeyValuePair(Of String, Object))))
        Dim parseError As Exception = Nothing
        Try
            Dim r As New TdsReader(data)
            r.SkipAllHeaders()
            Do
                Dim nameLen = r.U16()
                ' Of the well-known procedure IDs, only 10 (sp_executesql) is recognised. Any
                ' other ID, such as 11 for sp_prepare or 13 for sp_prepexec, becomes sp_unknown
                ' and fails with 2812, where SQL Server runs it.
                Dim procName = If(nameLen = &HFFFF, If(r.U16() = 10, "sp_executesql", "sp_unknown"), r.UnicodeString(nameLen))
                r.U16()
                Dim args As New List(Of KeyValuePair(Of String, Object))
                While Not r.AtEnd AndAlso r.Data(r.Pos) <> &HFF AndAlso r.Data(r.Pos) <> &H80
                    Dim name = r.BVarChar()
                    ' The parameter's status byte is skipped. OUTPUT parameters are bound like
                    ' inputs, and no value for them ever comes back, unlike SQL Server.
                    r.B()
                    Dim info = r.TypeInfo(False)
                    args.Add(New KeyValuePair(Of String, Object)(name, r.Value(info)))
                End While
                calls.Add(New KeyValuePair(Of String, List(Of KeyValuePair(Of String, Object)))(procName, args))
                If r.AtEnd Then Exit Do
                r.B()
            Loop
        Catch ex As Exception
            parseError = ex
        End Try
        If parseError IsNot Nothing Then
            inProc = True
            Run(Sub() Throw New SqlFault(8009, 16, "The RPC request could not be read: " & parseError.Message))
            Return
        End If
        For Each c In calls
            Dim isLast = c.Equals(calls(calls.Count - 1))
            If Trace Then Console.WriteLine("rpc [" & db & "] " & c.Key & ": " & String.Join(" | ", c.Value.Select(Function(a) a.Key & "=" & Convert.ToString(a.Value))))
            inProc = True
            Run(Sub() RunProcedure(c.Key, c.Value), isLast)
        Next
    End Sub

    Private Sub RunProcedure(name As String, args As List(Of KeyValuePair(Of String, Object)))
        If Not name.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Throw New SqlFault(2812, 16, "Could not find stored procedure '" & name & "'.")
        End If
        Dim outer = vars
        vars = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Try
            ' The second argument, the parameter declaration string, is never read. Variables keep
            ' the .NET types their values arrived with, and none of the declared types is applied.
            For i = 2 To args.Count - 1
                vars(args(i).Key) = args(i).Value
            Next
            RunStatements(ParseBatch(Tokenize(CStr(args(0).Value))))
        Finally
            vars = outer
        End Try
    End Sub

    Private Sub TransactionRequest(data As Byte())
        Dim r As New TdsReader(data)
        r.SkipAllHeaders()
        ' Only begin (5), commit (7) and rollback (8) act. Any other transaction manager request,
        ' such as save (9), gets a plain DONE with nothing done. The begin request's isolation
        ' level and the transaction name are not used.
        Select Case r.U16()
            Case 5
                BeginTran()
            Case 7, 8
                Dim commit = data(r.Pos - 2) = 7
                r.BVarChar()
                Dim beginNew = Not r.AtEnd AndAlso (r.B() And 1) <> 0
                If commit Then CommitTran() Else RollbackTran()
                If beginNew Then BeginTran()
        End Select
    End Sub

    ''' <summary>The rows of a bulk load (after INSERT BULK) go into the table the statement named.</summary>
    Private Sub BulkLoad(data As Byte())
        Dim r As New TdsReader(data)
        If data.Length > 0 AndAlso data(0) <> &H81 Then r.SkipAllHeaders()
        Dim cols As New List(Of SqlColumn)
        Dim rows As New List(Of Object())
        While Not r.AtEnd
            Select Case r.B()
                Case &H81
                    Dim n = r.U16()
                    If n = &HFFFF Then n = 0
                    For i = 1 To n
                        r.I32() : r.U16()
                        Dim c = r.TypeInfo(True)
                        c.Name = r.BVarChar()
                        cols.Add(c)
                    Next
                Case &HD1
                    rows.Add(cols.Select(Function(c) r.Value(c)).ToArray())
                Case &HFD, &HFE, &HFF
                    r.Pos += 12
                Case Else
                    Exit While
            End Select
        End While
        If bulkTable Is Nothing Then Throw New SqlFault(4804, 16, "The bulk load has no INSERT BULK statement before it.")
        Dim sql = "INSERT INTO " & QuoteName(bulkTable) & " (" & String.Join(", ", cols.Select(Function(c) QuoteName(c.Name))) & ") VALUES (" &
                  String.Join(", ", cols.Select(Function(c, i) "@p" & i)) & ")"
        Dim own = tranCount = 0
        If own Then Execute("BEGIN")
        Try
            InsertRows(sql, rows)
            If own Then Execute("COMMIT")
        Catch ex As Exception
            If own Then Execute("ROLLBACK")
            Throw
        End Try
        bulkTable = Nothing
        DoneStmt(0, rows.Count, True)
    End Sub
#End Region

#Region "Statements"
    Private Sub RunStatements(list As List(Of Stmt))
        For Each s In list
            If stopBatch Then Return
            RunStatement(s)
        Next
    End Sub

    Private Sub RunStatement(s As Stmt)
        Dim t = s.Tokens
        Select Case s.Kind
            Case "IF"
                Dim test = New List(Of Tok) From {New Tok(TokKind.Word, "CASE"), New Tok(TokKind.Word, "WHEN")}
                test.AddRange(s.Condition)
                test.AddRange({New Tok(TokKind.Word, "THEN"), New Tok(TokKind.Num, "1"), New Tok(TokKind.Word, "ELSE"), New Tok(TokKind.Num, "0"), New Tok(TokKind.Word, "END")})
                If Convert.ToInt64(Scalar(test)) = 1 Then
                    RunStatements(s.Body)
                Else
                    RunStatements(s.ElseBody)
                End If
            Case "BLOCK" : RunStatements(s.Body)
            Case "", "GO" : Return
            Case "USE" : UseDatabase(t(1).Text)
            Case "SET" : RunSet(t)
            Case "DECLARE"
                For Each item In SplitCommas(t, 1, t.Count)
                    If item.Count > 1 AndAlso item(1).Is_("TABLE") Then Throw New SqlFault(50000, 16, "Table variables are not supported by the SQL Server stand-in.")
                    Dim eq = item.FindIndex(Function(x) x.IsOp("="))
                    ' The declared type is ignored: the variable holds whatever Scalar returns,
                    ' and without an initializer it is DBNull. DECLARE @x int = '5' keeps a string
                    ' here, where SQL Server would hold the integer 5.
                    vars(item(0).Text) = If(eq > 0, Scalar(item.Skip(eq + 1).ToList()), DBNull.Value)
                Next
            Case "PRINT"
                w.Message(False, 0, 1, 0, Convert.ToString(Scalar(t.Skip(1).ToList())), ServerName)
            ' Every DBCC command is accepted and only prints the completion message. SQL Server
            ' would actually carry out the check or maintenance asked for.
            Case "DBCC"
                w.Message(False, 2528, 1, 10, "DBCC execution completed. If DBCC printed error messages, contact your system administrator.", ServerName)
                DoneStmt(0, 0, False)
            Case "BEGIN" : BeginTran() : DoneStmt(0, 0, False)
            Case "COMMIT" : CommitTran() : DoneStmt(0, 0, False)
            ' Any ROLLBACK undoes and ends the whole transaction, because a savepoint name is
            ' never read. SQL Server would roll back only to that savepoint.
            Case "ROLLBACK" : RollbackTran() : DoneStmt(0, 0, False)
            Case "RETURN" : stopBatch = True
            Case "EXEC", "EXECUTE" : RunExec(t)
            Case "CREATE" : RunCreate(t)
            Case "DROP" : RunDrop(t)
            Case "ALTER" : RunAlter(t)
            ' TRUNCATE runs as DELETE FROM, so it reports a row count, and SQLite keeps the
            ' AUTOINCREMENT counter. SQL Server resets the identity seed on TRUNCATE TABLE.
            Case "TRUNCATE" : NonQuery("DELETE FROM " & ToSqlite(t.Skip(2).ToList(), db, tranCount), Nothing, &HC4)
            Case "SELECT", "WITH" : RunSelect(t)
            Case "INSERT", "UPDATE", "DELETE", "MERGE"
                Dim fixedTokens = New List(Of Tok)(t)
                If s.Kind = "INSERT" AndAlso Not fixedTokens(1).Is_("INTO") Then fixedTokens.Insert(1, New Tok(TokKind.Word, "INTO"))
                If s.Kind = "DELETE" AndAlso Not fixedTokens(1).Is_("FROM") Then fixedTokens.Insert(1, New Tok(TokKind.Word, "FROM"))
                NonQuery(ToSqlite(fixedTokens, db, tranCount), fixedTokens, If(s.Kind = "INSERT", &HC3, If(s.Kind = "DELETE", &HC4, &HC5)))
            Case Else
                Throw New SqlFault(102, 15, "Incorrect syntax near '" & t(0).Text & "'.")
        End Select
    End Sub

    Private Sub RunSet(t As List(Of Tok))
        If t.Count < 2 Then Return
        If t(1).Kind = TokKind.Var Then
            Dim op = t(2).Text
            Dim value = Scalar(t.Skip(3).ToList())
            ' Only += combines with the old value. -=, *= and the other compound operators just
            ' assign the right-hand side, so SET @n -= 1 with @n = 5 leaves 1 here and 4 in SQL
            ' Server.
            If op = "+=" Then value = TsqlFunction.Add(vars(t(1).Text), value)
            vars(t(1).Text) = value
            Return
        End If
        Dim isOn = t(t.Count - 1).Is_("ON")
        ' Only NOCOUNT, FMTONLY and NO_BROWSETABLE change anything. Every other SET option, such
        ' as XACT_ABORT, ANSI_NULLS, DATEFIRST or TRANSACTION ISOLATION LEVEL, is accepted and
        ' ignored.
        Select Case t(1).Upper
            Case "NOCOUNT" : noCount = isOn
            Case "FMTONLY" : fmtOnly = isOn
            Case "NO_BROWSETABLE" : browse = isOn
        End Select
    End Sub

    Private Sub RunSelect(t As List(Of Tok))
        Dim listStart = 1
        While listStart < t.Count AndAlso (t(listStart).Is_("DISTINCT") OrElse t(listStart).Is_("ALL")) : listStart += 1 : End While
        Dim from = FindWord(t, "FROM")
        ' SELECT @v = expr, ... FROM ...: the last row's values go into the variables.
        If t(0).Is_("SELECT") AndAlso listStart + 1 < t.Count AndAlso t(listStart).Kind = TokKind.Var AndAlso t(listStart + 1).IsOp("=") Then
            Dim listEnd = If(from < 0, t.Count, from)
            Dim names As New List(Of String)
            Dim q = t.Take(listStart).ToList()
            For Each item In SplitCommas(t, listStart, listEnd)
                If q.Count > listStart Then q.Add(New Tok(TokKind.Op, ","))
                names.Add(item(0).Text)
                q.AddRange(item.Skip(2))
            Next
            q.AddRange(t.Skip(listEnd))
            Dim res = Query(q)
            If res.Rows.Count > 0 Then
                For i = 0 To names.Count - 1
                    vars(names(i)) = res.Rows(res.Rows.Count - 1)(i)
                Next
            End If
            DoneStmt(&HC1, res.Rows.Count, True)
            Return
        End If
        Dim into = FindWord(t, "INTO")
        If into > 0 AndAlso (from < 0 OrElse into < from) Then
            SelectInto(t, into)
            Return
        End If
        SendResult(Query(t))
    End Sub

    ''' <summary>SELECT ... INTO new FROM ...: a table with the result's columns and types, filled with its rows.</summary>
    Private Sub SelectInto(t As List(Of Tok), into As Integer)
        Dim target = t(into + 1).Text
        Dim q = t.Take(into).Concat(t.Skip(into + 2)).ToList()
        Dim wasFmt = fmtOnly
        fmtOnly = False
        Dim res = Query(q)
        fmtOnly = wasFmt
        Dim defs = res.Columns.Select(Function(c) QuoteName(c.Name) & " " & DeclaredType(c))
        Execute("CREATE " & If(target.StartsWith("#"), "TEMP ", "") & "TABLE " & QuoteName(target) & " (" & String.Join(", ", defs) & ")")
        InsertRows("INSERT INTO " & QuoteName(target) & " VALUES (" & String.Join(", ", res.Columns.Select(Function(c, i) "@p" & i)) & ")", res.Rows)
        DoneStmt(&HC3, res.Rows.Count, True)
    End Sub

    ''' <summary>Runs an INSERT whose values are @p0, @p1, ... once for each row.</summary>
    Private Sub InsertRows(sql As String, rows As List(Of Object()))
        Using cmd = Connection().CreateCommand()
            cmd.CommandText = sql
            For Each row In rows
                cmd.Parameters.Clear()
                For i = 0 To row.Length - 1
                    cmd.Parameters.Add(New SqliteParameter("@p" & i, ToSqliteValue(row(i))))
                Next
                cmd.ExecuteNonQuery()
            Next
        End Using
    End Sub

    Private Shared Function DeclaredType(c As SqlColumn) As String
        Select Case c.Kind
            Case ColKind.Int : Return If(c.Size = 8, "bigint", If(c.Size = 2, "smallint", If(c.Size = 1, "tinyint", "int")))
            Case ColKind.Bit : Return "bit"
            Case ColKind.Float : Return "float"
            Case ColKind.Decimal : Return "decimal(" & c.Precision & "," & c.Scale & ")"
            Case ColKind.DateTime : Return "datetime"
            Case ColKind.Guid : Return "uniqueidentifier"
            Case ColKind.Binary : Return "varbinary(-1)"
            ' SQLite's NOCASE folds only ASCII letters. 'É' and 'é' still compare as different
            ' here, though a case-insensitive SQL Server collation treats them alike.
            Case Else : Return "nvarchar(" & If(c.Size < 0, -1, c.Size) & ") COLLATE NOCASE"
        End Select
    End Function

    Private Sub RunExec(t As List(Of Tok))
        Dim k = 1
        If k + 1 < t.Count AndAlso t(k).Kind = TokKind.Var AndAlso t(k + 1).IsOp("=") Then k += 2
        While k + 1 < t.Count AndAlso (t(k + 1).IsOp(".") OrElse t(k).IsOp(".")) : k += 1 : End While
        Dim name = t(k).Text
        Dim args = SplitCommas(t, k + 1, t.Count)
        Select Case name.ToLowerInvariant()
            Case "sp_tablecollations_100", "sp_tablecollations_90", "sp_tablecollations"
                ' The bulk copy asks for the collation of each column of its target table.
                Dim parts = Tokenize(If(args.Count > 0, args(0)(0).Text, ""))
                Dim table = parts.LastOrDefault(Function(x) x.Kind = TokKind.Word OrElse x.Kind = TokKind.Quoted)
                Dim res As New Result()
                res.Columns.Add(New SqlColumn With {.Name = "colid", .Kind = ColKind.Int, .Size = 4})
                res.Columns.Add(New SqlColumn With {.Name = "name", .Kind = ColKind.Text, .Size = 128})
                res.Columns.Add(New SqlColumn With {.Name = "tds_collation_100", .Kind = ColKind.Binary, .Size = 5})
                res.Columns.Add(New SqlColumn With {.Name = "collation_name", .Kind = ColKind.Text, .Size = 128})
                If table IsNot Nothing Then
                    For Each c In TableColumns(table.Text)
                        Dim isText = TypeInfo(c.Value.Type).Kind = ColKind.Text
                        ' Every text column reports the same default collation, and collation_name
                        ' is always NULL. SQL Server names each column's own collation.
                        res.Rows.Add(New Object() {c.Value.Ordinal, c.Key, If(isText, TdsWriter.DefaultCollation, Nothing), Nothing})
                    Next
                End If
                SendResult(res)
            Case "sp_executesql"
                Dim outer = New Dictionary(Of String, Object)(vars, StringComparer.OrdinalIgnoreCase)
                Dim sql = Convert.ToString(Scalar(args(0)))
                ' The inner batch still sees every variable of the outer batch, which SQL Server's
                ' sp_executesql does not allow. Only arguments written @name = value are bound,
                ' not positional ones, and the copy taken first is put back, so nothing set inside
                ' reaches the caller.
                For Each a In args.Skip(2)
                    If a.Count > 2 AndAlso a(0).Kind = TokKind.Var AndAlso a(1).IsOp("=") Then vars(a(0).Text) = Scalar(a.Skip(2).ToList())
                Next
                Try
                    RunStatements(ParseBatch(Tokenize(sql)))
                Finally
                    vars = outer
                End Try
            ' EXEC sp_reset_connection does nothing here. Only the reset bits in a message's
            ' status run ResetSession.
            Case "sp_reset_connection"
            Case Else
                Throw New SqlFault(2812, 16, "Could not find stored procedure '" & name & "'.")
        End Select
    End Sub

    Private Sub RunCreate(t As List(Of Tok))
        RewriteNames(t, db)
        Dim what = t(1).Upper
        If what = "DATABASE" Then
            Dim name = t(2).Text
            If DatabaseFile(name) IsNot Nothing Then Throw New SqlFault(1801, 16, "Database '" & name & "' already exists. Choose a different database name.")
            CreateDatabaseFile(name)
            DoneStmt(0, 0, False)
        ElseIf what = "TABLE" Then
            Dim name = t(2).Text
            Dim open = t.FindIndex(3, Function(x) x.IsOp("("))
            If open < 0 Then Throw New SqlFault(102, 15, "Incorrect syntax near '" & name & "'.")
            Dim defs = SplitCommas(t, open + 1, Closing(t, open)).Select(Function(d) ColumnDefinition(d, db)).Where(Function(d) d <> "")
            Execute("CREATE " & If(name.StartsWith("#"), "TEMP ", "") & "TABLE " & QuoteName(name) & " (" & String.Join(", ", defs) & ")")
            DoneStmt(0, 0, False)
        ElseIf {"INDEX", "UNIQUE", "CLUSTERED", "NONCLUSTERED"}.Contains(what) Then
            Dim at = t.FindIndex(Function(x) x.Is_("INDEX"))
            Dim onAt = t.FindIndex(Function(x) x.Is_("ON"))
            Dim open = t.FindIndex(Function(x) x.IsOp("("))
            Dim table = t(onAt + 1).Text
            ' The index is stored as <table>_<index> because SQLite index names share one
            ' namespace per database, where SQL Server only needs them unique per table. Only the
            ' column list in parentheses is kept, so INCLUDE, WHERE and WITH clauses after it are
            ' dropped.
            Execute("CREATE " & If(t.Take(at).Any(Function(x) x.Is_("UNIQUE")), "UNIQUE ", "") & "INDEX " & QuoteName(table & "_" & t(at + 1).Text) &
                    " ON " & QuoteName(table) & " " & Join(t.GetRange(open, Closing(t, open) - open + 1)))
            DoneStmt(0, 0, False)
        ElseIf what = "VIEW" Then
            Execute(ToSqlite(t, db, tranCount))
            DoneStmt(0, 0, False)
        ElseIf what = "LOGIN" OrElse what = "USER" OrElse what = "SCHEMA" OrElse what = "STATISTICS" Then
            DoneStmt(0, 0, False)
        Else
            ' CREATE PROCEDURE, FUNCTION, TRIGGER and any other kind not matched above end here.
            ' No stored procedure can exist, and EXEC of a user procedure name always gives 2812.
            Throw New SqlFault(50000, 16, "CREATE " & what & " is not supported by the SQL Server stand-in.")
        End If
    End Sub

    Private Sub RunDrop(t As List(Of Tok))
        RewriteNames(t, db)
        Dim what = t(1).Upper
        Dim k = 2
        Dim ifExists = t.Count > 3 AndAlso t(2).Is_("IF") AndAlso t(3).Is_("EXISTS")
        If ifExists Then k = 4
        Dim names = SplitCommas(t, k, t.Count)
        Select Case what
            Case "DATABASE"
                For Each n In names
                    Dim name = n(0).Text
                    Dim file = DatabaseFile(name)
                    If file Is Nothing Then
                        If ifExists Then Continue For
                        Throw New SqlFault(3701, 11, "Cannot drop the database '" & name & "', because it does not exist or you do not have permission.")
                    End If
                    If String.Equals(name, db, StringComparison.OrdinalIgnoreCase) Then Throw New SqlFault(3702, 16, "Cannot drop database """ & name & """ because it is currently in use.")
                    If String.Equals(name, "master", StringComparison.OrdinalIgnoreCase) Then Throw New SqlFault(3708, 16, "Cannot drop the database 'master' because it is a system database.")
                    DeleteDatabaseFile(file)
                Next
            Case "TABLE", "VIEW"
                For Each n In names
                    Dim name = n(n.Count - 1).Text
                    Try
                        Execute("DROP " & what & If(ifExists, " IF EXISTS ", " ") & QuoteName(name))
                    Catch ex As SqliteException
                        Throw New SqlFault(3701, 11, "Cannot drop the " & what.ToLowerInvariant() & " '" & name & "', because it does not exist or you do not have permission.")
                    End Try
                Next
            Case "INDEX"
                For Each n In names
                    ' DROP INDEX ix ON t, or DROP INDEX t.ix
                    Dim onAt = n.FindIndex(Function(x) x.Is_("ON"))
                    Dim full = If(onAt > 0, n(onAt + 1).Text & "_" & n(0).Text, n(0).Text & "_" & n(n.Count - 1).Text)
                    Execute("DROP INDEX IF EXISTS " & QuoteName(full))
                Next
            Case Else
                Throw New SqlFault(50000, 16, "DROP " & what & " is not supported by the SQL Server stand-in.")
        End Select
        DoneStmt(0, 0, False)
    End Sub

    Private Sub RunAlter(t As List(Of Tok))
        RewriteNames(t, db)
        ' ALTER DATABASE (recovery, auto-shrink ...) has nothing to change in a file of SQLite.
        If t(1).Is_("TABLE") Then
            Dim table = QuoteName(t(2).Text)
            Dim k = 3
            While k < t.Count AndAlso (t(k).Is_("WITH") OrElse t(k).Is_("CHECK") OrElse t(k).Is_("NOCHECK")) : k += 1 : End While
            ' Added constraints, keys and indexes are skipped. ALTER COLUMN, DROP CONSTRAINT and
            ' the other forms fall through and report success without any change, where SQL Server
            ' would apply them.
            If k < t.Count AndAlso t(k).Is_("ADD") Then
                For Each item In SplitCommas(t, k + 1, t.Count)
                    If item.Count > 0 AndAlso item(0).Is_("COLUMN") Then item.RemoveAt(0)
                    If item.Count = 0 OrElse {"CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "DEFAULT", "INDEX"}.Contains(item(0).Upper) Then Continue For
                    Execute("ALTER TABLE " & table & " ADD COLUMN " & ColumnDefinition(item, db))
                Next
            ElseIf k + 1 < t.Count AndAlso t(k).Is_("DROP") AndAlso t(k + 1).Is_("COLUMN") Then
                For Each item In SplitCommas(t, k + 2, t.Count)
                    If item.Count > 2 AndAlso item(0).Is_("IF") Then item.RemoveRange(0, 2)
                    Execute("ALTER TABLE " & table & " DROP COLUMN " & QuoteName(item(0).Text))
                Next
            End If
        End If
        DoneStmt(0, 0, False)
    End Sub

    Private Sub UseDatabase(name As String)
        Dim file = DatabaseFile(name)
        If file Is Nothing Then Throw New SqlFault(911, 16, "Database '" & name & "' does not exist. Make sure that the name is entered correctly.")
        Dim old = db
        db = Path.GetFileNameWithoutExtension(file)
        w.EnvChange(1, db, old)
        w.Message(False, 5701, 1, 0, "Changed database context to '" & db & "'.", ServerName)
        DoneStmt(0, 0, False)
    End Sub

    Private Sub BeginTran()
        If tranCount = 0 Then
            Execute("BEGIN")
            tranId += 1
            w.EnvChangeBytes(8, BitConverter.GetBytes(tranId), New Byte() {})
        End If
        tranCount += 1
    End Sub

    Private Sub CommitTran()
        If tranCount = 0 Then Throw New SqlFault(3902, 16, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        tranCount -= 1
        If tranCount = 0 Then
            Execute("COMMIT")
            w.EnvChangeBytes(9, New Byte() {}, BitConverter.GetBytes(tranId))
        End If
    End Sub

    Private Sub RollbackTran()
        If tranCount = 0 Then Throw New SqlFault(3903, 16, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        tranCount = 0
        Execute("ROLLBACK")
        w.EnvChangeBytes(10, New Byte() {}, BitConverter.GetBytes(tranId))
    End Sub

    Private Shared Function FindWord(t As List(Of Tok), word As String) As Integer
        Dim depth = 0
        For i = 0 To t.Count - 1
            If t(i).IsOp("(") Then depth += 1
            If t(i).IsOp(")") Then depth -= 1
            If depth = 0 AndAlso t(i).Is_(word) Then Return i
        Next
        Return -1
    End Function
#End Region

#Region "SQLite"
    Private Function Connection() As SqliteConnection
        Dim gen = Generation(db)
        If conn Is Nothing OrElse Not String.Equals(connDb, db, StringComparison.OrdinalIgnoreCase) OrElse gen <> connGen Then
            ' Switching database, or finding the file recreated, closes the SQLite connection.
            ' That rolls back any open transaction and zeroes tranCount. In SQL Server a USE
            ' inside a transaction leaves it open.
            If conn IsNot Nothing Then conn.Dispose() : conn = Nothing : tranCount = 0
            Dim file = DatabaseFile(db)
            If file Is Nothing Then Throw New SqlFault(911, 16, "Database '" & db & "' does not exist. Make sure that the name is entered correctly.")
            conn = New SqliteConnection("Data Source=" & file & ";Version=3;FailIfMissing=True")
            conn.Open()
            connDb = db : connGen = gen
            Dim name = db.Replace("'", "''")
            Const userTables = " name NOT LIKE 'sqlite!_%' ESCAPE '!' "
            Const columns = " FROM main.sqlite_master m JOIN pragma_table_info(m.name, 'main') p WHERE m.type IN ('table','view') AND m." & userTables
            ' sys_indexes and sys_index_columns never have rows because of WHERE 0. Every object
            ' has schema_id 1 (dbo), and object_id is the sqlite_master rowid, unlike SQL Server's
            ' catalog.
            Execute("PRAGMA busy_timeout=30000;PRAGMA synchronous=NORMAL;" &
                "CREATE TEMP TABLE sys_databases (name TEXT COLLATE NOCASE, database_id INTEGER, create_date DATETIME, state_desc TEXT, recovery_model_desc TEXT, compatibility_level INTEGER);" &
                "CREATE TEMP TABLE sys_database_files (file_id INTEGER, type INTEGER, type_desc TEXT COLLATE NOCASE, name TEXT COLLATE NOCASE, physical_name TEXT, size INTEGER, max_size INTEGER);" &
                "CREATE TEMP VIEW sys_objects AS SELECT name COLLATE NOCASE AS name, rowid AS object_id, 1 AS schema_id, CASE type WHEN 'table' THEN 'U' ELSE 'V' END AS type, CASE type WHEN 'table' THEN 'USER_TABLE' ELSE 'VIEW' END AS type_desc FROM main.sqlite_master WHERE type IN ('table','view') AND" & userTables & ";" &
                "CREATE TEMP VIEW sys_tables AS SELECT name, object_id, schema_id, type, type_desc FROM sys_objects WHERE type = 'U';" &
                "CREATE TEMP VIEW sys_views AS SELECT name, object_id, schema_id, type, type_desc FROM sys_objects WHERE type = 'V';" &
                "CREATE TEMP VIEW sys_schemas AS SELECT 1 AS schema_id, 'dbo' AS name;" &
                "CREATE TEMP VIEW sys_columns AS SELECT m.rowid AS object_id, p.cid + 1 AS column_id, p.name COLLATE NOCASE AS name, tsql('typeid', p.type) AS system_type_id, tsql('typeid', p.type) AS user_type_id, tsql('bytes', p.type) AS max_length, CASE WHEN p.""notnull"" THEN 0 ELSE 1 END AS is_nullable, CASE WHEN p.pk = 1 AND m.sql LIKE '%AUTOINCREMENT%' THEN 1 ELSE 0 END AS is_identity" & columns & ";" &
                "CREATE TEMP VIEW sys_types AS SELECT column1 AS system_type_id, column1 AS user_type_id, column2 COLLATE NOCASE AS name FROM (VALUES (56,'int'),(127,'bigint'),(52,'smallint'),(48,'tinyint'),(104,'bit'),(62,'float'),(59,'real'),(106,'decimal'),(108,'numeric'),(60,'money'),(61,'datetime'),(42,'datetime2'),(40,'date'),(58,'smalldatetime'),(36,'uniqueidentifier'),(231,'nvarchar'),(239,'nchar'),(167,'varchar'),(175,'char'),(35,'text'),(99,'ntext'),(165,'varbinary'),(173,'binary'),(34,'image'),(241,'xml'));" &
                "CREATE TEMP VIEW sys_indexes AS SELECT NULL AS object_id, NULL AS index_id, NULL AS name, 0 AS is_primary_key, 0 AS is_unique, NULL AS type_desc WHERE 0;" &
                "CREATE TEMP VIEW sys_index_columns AS SELECT NULL AS object_id, NULL AS index_id, NULL AS column_id, NULL AS key_ordinal WHERE 0;" &
                "CREATE TEMP VIEW sys_default_constraints AS SELECT 'DF_' || m.name || '_' || p.name AS name, NULL AS object_id, m.rowid AS parent_object_id, p.cid + 1 AS parent_column_id, '(' || p.dflt_value || ')' AS definition" & columns & " AND p.dflt_value IS NOT NULL;" &
                "CREATE TEMP VIEW information_schema_tables AS SELECT '" & name & "' AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, name COLLATE NOCASE AS TABLE_NAME, CASE type WHEN 'table' THEN 'BASE TABLE' ELSE 'VIEW' END AS TABLE_TYPE FROM main.sqlite_master WHERE type IN ('table','view') AND" & userTables & ";" &
                "CREATE TEMP VIEW information_schema_columns AS SELECT '" & name & "' AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, m.name COLLATE NOCASE AS TABLE_NAME, p.name COLLATE NOCASE AS COLUMN_NAME, p.cid + 1 AS ORDINAL_POSITION, p.dflt_value AS COLUMN_DEFAULT, CASE WHEN p.""notnull"" THEN 'NO' ELSE 'YES' END AS IS_NULLABLE, tsql('typename', p.type) AS DATA_TYPE, tsql('charlength', p.type) AS CHARACTER_MAXIMUM_LENGTH" & columns & ";")
        End If
        Return conn
    End Function

    Private Sub Execute(sql As String)
        Using cmd = Connection().CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>A command with the statement's @variables bound; the catalog tables are filled first when it reads them.</summary>
    Private Function Command(sql As String, tokens As IEnumerable(Of Tok)) As SqliteCommand
        Dim c = Connection()
        If sql.IndexOf("sys_databases", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Execute("DELETE FROM temp.sys_databases")
            Dim names = DatabaseNames()
            For i = 0 To names.Count - 1
                Using cmd = c.CreateCommand()
                    ' Every database is listed as ONLINE, SIMPLE recovery and compatibility level
                    ' 110, with the file's last write time as create_date. database_id is the
                    ' position in the sorted list, with master first, so adding a database can
                    ' shift the ids of others. SQL Server's ids stay fixed.
                    cmd.CommandText = "INSERT INTO temp.sys_databases VALUES (@n, @i, @d, 'ONLINE', 'SIMPLE', 110)"
                    cmd.Parameters.Add(New SqliteParameter("@n", names(i)))
                    cmd.Parameters.Add(New SqliteParameter("@i", CLng(i + 1)))
                    cmd.Parameters.Add(New SqliteParameter("@d", FormatDate(IO.File.GetLastWriteTime(DatabaseFile(names(i))))))
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End If
        If sql.IndexOf("sys_database_files", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Dim file = DatabaseFile(db)
            Execute("DELETE FROM temp.sys_database_files")
            For Each f In {New Object() {1L, 0L, "ROWS", db, file}, New Object() {2L, 1L, "LOG", db & "_log", file & "-wal"}}
                Using cmd = c.CreateCommand()
                    cmd.CommandText = "INSERT INTO temp.sys_database_files VALUES (@a, @b, @c, @d, @e, @s, -1)"
                    For k = 0 To 4 : cmd.Parameters.Add(New SqliteParameter("@" & ChrW(97 + k), f(k))) : Next
                    Dim path = CStr(f(4))
                    cmd.Parameters.Add(New SqliteParameter("@s", If(IO.File.Exists(path), New FileInfo(path).Length \ 8192, 0L)))
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End If
        Dim command_ = c.CreateCommand()
        command_.CommandText = sql
        If tokens IsNot Nothing Then
            For Each name In tokens.Where(Function(x) x.Kind = TokKind.Var AndAlso Not x.Text.StartsWith("@@")).Select(Function(x) x.Text).Distinct(StringComparer.OrdinalIgnoreCase)
                If Not vars.ContainsKey(name) Then Throw New SqlFault(137, 15, "Must declare the scalar variable """ & name & """.")
                command_.Parameters.Add(New SqliteParameter(name, ToSqliteValue(vars(name))))
            Next
        End If
        Return command_
    End Function

    Private Sub NonQuery(sql As String, tokens As List(Of Tok), curCmd As Integer)
        If fmtOnly Then DoneStmt(curCmd, 0, False) : Return
        Using cmd = Command(sql, tokens)
            DoneStmt(curCmd, cmd.ExecuteNonQuery(), True)
        End Using
    End Sub

    Private Function Scalar(expr As List(Of Tok)) As Object
        Dim q = New List(Of Tok) From {New Tok(TokKind.Word, "SELECT")}
        q.AddRange(expr)
        Using cmd = Command(ToSqlite(q, db, tranCount), q)
            Using r = cmd.ExecuteReader()
                If r.Read() Then Return Cell(r, 0)
            End Using
        End Using
        Return DBNull.Value
    End Function

    Private Shared Function Cell(r As SqliteDataReader, i As Integer) As Object
        If r.IsDBNull(i) Then Return DBNull.Value
        For Each read In New Func(Of Object)() {Function() r.GetValue(i), Function() r.GetInt64(i), Function() r.GetDouble(i), Function() r.GetString(i)}
            Try
                Return read()
            Catch ex As Exception
            End Try
        Next
        Return DBNull.Value
    End Function

    Private Class ColumnDecl
        Public Type As String
        Public Ordinal As Integer
        Public Key As Boolean
        Public Identity As Boolean
    End Class

    ''' <summary>Declared columns of a table, by name, as PRAGMA table_info gives them.</summary>
    Private Function TableColumns(table As String) As Dictionary(Of String, ColumnDecl)
        Dim r As New Dictionary(Of String, ColumnDecl)(StringComparer.OrdinalIgnoreCase)
        Dim autoIncrement = False
        Using cmd = Connection().CreateCommand()
            cmd.CommandText = "SELECT sql FROM sqlite_master WHERE name = @n UNION ALL SELECT sql FROM sqlite_temp_master WHERE name = @n"
            cmd.Parameters.Add(New SqliteParameter("@n", table))
            autoIncrement = Convert.ToString(cmd.ExecuteScalar()).ToUpperInvariant().Contains("AUTOINCREMENT")
        End Using
        Using cmd = Connection().CreateCommand()
            cmd.CommandText = "PRAGMA table_info(" & QuoteName(table) & ")"
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim type = Convert.ToString(Cell(rd, 2))
                    Dim pk = Convert.ToInt64(Cell(rd, 5)) > 0
                    r(Convert.ToString(Cell(rd, 1))) = New ColumnDecl With {.Type = type, .Ordinal = r.Count + 1, .Key = pk,
                        .Identity = pk AndAlso autoIncrement AndAlso type.Equals("INTEGER", StringComparison.OrdinalIgnoreCase)}
                End While
            End Using
        End Using
        Return r
    End Function

    ''' <summary>Runs a query: columns typed from the declared types of their tables, or else from the values.</summary>
    Private Function Query(t As List(Of Tok)) As Result
        Dim res As New Result()
        Dim sql = ToSqlite(t, db, tranCount)
        Using cmd = Command(sql, t)
            Using r = cmd.ExecuteReader()
                Dim schema As DataTable = Nothing
                Try
                    schema = r.GetSchemaTable()
                Catch ex As Exception
                End Try
                For i = 0 To r.FieldCount - 1
                    Dim c As New SqlColumn With {.Name = r.GetName(i)}
                    If schema IsNot Nothing AndAlso i < schema.Rows.Count Then
                        c.BaseTable = NullIfEmpty(schema.Rows(i)("BaseTableName"))
                        c.BaseColumn = NullIfEmpty(schema.Rows(i)("BaseColumnName"))
                    End If
                    If c.BaseColumn Is Nothing Then c.BaseTable = Nothing
                    res.Columns.Add(c)
                Next
                If Not fmtOnly Then
                    While r.Read()
                        Dim row(r.FieldCount - 1) As Object
                        For i = 0 To row.Length - 1 : row(i) = Cell(r, i) : Next
                        res.Rows.Add(row)
                    End While
                End If
            End Using
        End Using
        Dim names = ResultNames(t)
        If names IsNot Nothing AndAlso names.Count = res.Columns.Count Then
            For i = 0 To names.Count - 1
                If names(i) = "" AndAlso res.Columns(i).BaseColumn Is Nothing Then res.Columns(i).Name = ""
            Next
        End If
        Dim tables As New Dictionary(Of String, Dictionary(Of String, ColumnDecl))(StringComparer.OrdinalIgnoreCase)
        For ci = 0 To res.Columns.Count - 1
            Dim i = ci
            Dim c = res.Columns(i)
            Dim decl As ColumnDecl = Nothing
            If c.BaseTable IsNot Nothing Then
                If Not tables.ContainsKey(c.BaseTable) Then tables(c.BaseTable) = TableColumns(c.BaseTable)
                tables(c.BaseTable).TryGetValue(c.BaseColumn, decl)
            End If
            If decl IsNot Nothing AndAlso decl.Type <> "" Then
                Dim info = TypeInfo(decl.Type)
                c.Kind = info.Kind : c.Size = info.Size : c.Precision = info.Precision : c.Scale = info.Scale
                c.IsKey = decl.Key : c.Identity = decl.Identity
                If c.Kind = ColKind.Int AndAlso c.Size = 4 AndAlso res.Rows.Any(Function(row) IsBig(row(i))) Then c.Size = 8
            Else
                c.IsExpression = True
                InferType(c, res.Rows.Select(Function(row) row(i)).Where(Function(v) v IsNot Nothing AndAlso Not TypeOf v Is DBNull).ToList())
            End If
        Next
        Return res
    End Function

    Private Shared Function NullIfEmpty(v As Object) As String
        Dim s = If(v Is Nothing OrElse TypeOf v Is DBNull, Nothing, Convert.ToString(v))
        Return If(String.IsNullOrEmpty(s), Nothing, s)
    End Function

    Private Shared Function IsBig(v As Object) As Boolean
        Return (TypeOf v Is Long AndAlso (CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue)) OrElse
               (TypeOf v Is Double AndAlso Math.Abs(CDbl(v)) > Integer.MaxValue)
    End Function

    Private Shared ReadOnly DateLike As New Regex("^\d{4}-\d{2}-\d{2}([ T]\d{2}:\d{2}(:\d{2}(\.\d+)?)?)?$")

    ''' <summary>The type of a computed column, from the values it holds (NULL alone: int, as SQL Server).</summary>
    Private Shared Sub InferType(c As SqlColumn, values As List(Of Object))
        ' A computed column's type comes from the values returned, not from the expression. SELECT
        ' 1.0 gives float rather than numeric(2,1), 'abc' gives text of size 4000, a string shaped
        ' like a date gives datetime, and an empty result gives int.
        c.Kind = ColKind.Int : c.Size = 4
        If values.Count = 0 Then Return
        If values.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte) Then
            If values.Any(Function(v) IsBig(v)) Then c.Size = 8
        ElseIf values.All(Function(v) IsNumber(v)) Then
            c.Kind = ColKind.Float : c.Size = 8
        ElseIf values.All(Function(v) TypeOf v Is Boolean) Then
            c.Kind = ColKind.Bit : c.Size = 1
        ElseIf values.All(Function(v) TypeOf v Is Date OrElse (TypeOf v Is String AndAlso DateLike.IsMatch(CStr(v)))) Then
            c.Kind = ColKind.DateTime
        ElseIf values.All(Function(v) TypeOf v Is Guid) Then
            c.Kind = ColKind.Guid : c.Size = 16
        ElseIf values.All(Function(v) TypeOf v Is Byte()) Then
            c.Kind = ColKind.Binary : c.Size = -1
        Else
            c.Kind = ColKind.Text
            c.Size = If(values.Any(Function(v) Convert.ToString(v, CultureInfo.InvariantCulture).Length > 4000), -1, 4000)
        End If
    End Sub

    Private Sub SendResult(res As Result)
        w.ColMetadata(res.Columns)
        If browse Then w.BrowseInfo(res.Columns)
        For Each row In res.Rows
            w.Row(res.Columns, res.Columns.Select(Function(c, i) ToColumnValue(row(i), c)).ToArray())
        Next
        DoneStmt(&HC1, res.Rows.Count, True)
    End Sub
#End Region
End Class

''' <summary>
''' The T-SQL functions that SQLite lacks, called as tsql('name', args...) by the rewritten
''' statements, and + on values that may be numbers or strings.
''' </summary>
<SqliteFunction(Name:="tsql", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Public Class TsqlFunction
    Inherits SqliteFunction

    Public Shared Function Add(a As Object, b As Object) As Object
        If a Is Nothing OrElse b Is Nothing OrElse TypeOf a Is DBNull OrElse TypeOf b Is DBNull Then Return DBNull.Value
        Dim inv = CultureInfo.InvariantCulture
        If TypeOf a Is String AndAlso TypeOf b Is String Then Return CStr(a) & CStr(b)
        Dim x As Double, y As Double
        Dim aNum = TypeOf a Is Long OrElse TypeOf a Is Double OrElse (TypeOf a Is String AndAlso Double.TryParse(CStr(a), NumberStyles.Float, inv, x))
        Dim bNum = TypeOf b Is Long OrElse TypeOf b Is Double OrElse (TypeOf b Is String AndAlso Double.TryParse(CStr(b), NumberStyles.Float, inv, y))
        ' When either side is not numeric, the two are joined as text. 'a' + 1 gives 'a1' here,
        ' where SQL Server fails to convert 'a' to int.
        If Not (aNum AndAlso bNum) Then Return Convert.ToString(a, inv) & Convert.ToString(b, inv)
        If TypeOf a Is Long AndAlso TypeOf b Is Long Then Return CLng(a) + CLng(b)
        Dim d = Convert.ToDouble(a, inv) + Convert.ToDouble(b, inv)
        If d = Math.Floor(d) AndAlso Not (TypeOf a Is Double OrElse TypeOf b Is Double) AndAlso Math.Abs(d) < Long.MaxValue Then Return CLng(d)
        Return d
    End Function

    Private Shared Function Part(p As String) As String
        Select Case p.ToLowerInvariant()
            Case "yy", "yyyy", "year" : Return "year"
            Case "qq", "q", "quarter" : Return "quarter"
            Case "mm", "m", "month" : Return "month"
            Case "dy", "y", "dayofyear" : Return "dayofyear"
            Case "dd", "d", "day" : Return "day"
            Case "wk", "ww", "week" : Return "week"
            Case "dw", "w", "weekday" : Return "weekday"
            Case "hh", "hour" : Return "hour"
            Case "mi", "n", "minute" : Return "minute"
            Case "ss", "s", "second" : Return "second"
            ' An unrecognised date part is treated as millisecond, microsecond and nanosecond
            ' included, instead of raising the error SQL Server gives.
            Case Else : Return "millisecond"
        End Select
    End Function

    Public Overrides Function Invoke(args As Object()) As Object
        Dim inv = CultureInfo.InvariantCulture
        Dim a = args.Skip(1).ToArray()
        If a.Any(Function(x) x Is Nothing OrElse TypeOf x Is DBNull) AndAlso CStr(args(0)) <> "concat" AndAlso CStr(args(0)) <> "newid" Then
            Return If(CStr(args(0)) = "isnumeric" OrElse CStr(args(0)) = "isdate", CObj(0L), DBNull.Value)
        End If
        Dim s = Function(k As Integer) Convert.ToString(a(k), inv)
        Dim n = Function(k As Integer) CInt(Convert.ToDouble(a(k), inv))
        Select Case CStr(args(0))
            Case "add" : Return Add(a(0), a(1))
            Case "len" : Return CLng(s(0).TrimEnd(" "c).Length)
            ' Every string is measured as UTF-16. DATALENGTH('abc') gives 6 here, where SQL Server
            ' gives 3 for that varchar literal and 6 only for nvarchar.
            Case "datalength" : Return CLng(If(TypeOf a(0) Is Byte(), CType(a(0), Byte()).Length, Encoding.Unicode.GetByteCount(s(0))))
            Case "charindex"
                Dim start = If(a.Length > 2, Math.Max(1, n(2)), 1)
                If start > s(1).Length Then Return 0L
                Return CLng(s(1).IndexOf(s(0), start - 1, StringComparison.OrdinalIgnoreCase) + 1)
            Case "left" : Return s(0).Substring(0, Math.Max(0, Math.Min(n(1), s(0).Length)))
            Case "right" : Return s(0).Substring(Math.Max(0, s(0).Length - Math.Max(0, n(1))))
            Case "space" : Return New String(" "c, Math.Max(0, n(0)))
            Case "replicate" : Return String.Concat(Enumerable.Repeat(s(0), Math.Max(0, n(1))))
            ' STR ignores its length and decimals arguments. It always rounds to a whole number
            ' with banker's rounding and pads to 10, so STR(3.14159, 6, 2) gives '         3'
            ' instead of '  3.14', and STR(2.5) gives 2 where SQL Server gives 3.
            Case "str" : Return Math.Round(Convert.ToDouble(a(0), inv)).ToString(inv).PadLeft(10)
            Case "concat" : Return String.Concat(a.Select(Function(x) If(TypeOf x Is DBNull, "", Convert.ToString(x, inv))))
            ' CEILING and FLOOR always return an integer. SQL Server keeps the argument's type, so
            ' FLOOR(2.5) is 2 here and 2.0 there.
            Case "ceiling" : Return CLng(Math.Ceiling(Convert.ToDouble(a(0), inv)))
            Case "floor" : Return CLng(Math.Floor(Convert.ToDouble(a(0), inv)))
            Case "newid" : Return Guid.NewGuid().ToString().ToUpperInvariant()
            Case "isnumeric"
                Dim d As Double
                ' NumberStyles.Float allows no currency symbol or thousands separator.
                ' ISNUMERIC('$') and ISNUMERIC('1,000') give 0 here, though SQL Server returns 1
                ' for both.
                Return If(TypeOf a(0) Is Long OrElse TypeOf a(0) Is Double OrElse Double.TryParse(s(0), NumberStyles.Float, inv, d), 1L, 0L)
            Case "isdate" : Return If(ParseDate(a(0)).HasValue, 1L, 0L)
            Case "datetime"
                Dim d = ParseDate(a(0))
                Return If(d.HasValue, CObj(FormatDate(d.Value)), DBNull.Value)
            Case "year", "month", "day"
                Return DatePartOf(CStr(args(0)), a(0))
            Case "datepart" : Return DatePartOf(Part(s(0)), a(1))
            Case "datename"
                Dim d = ParseDate(a(1))
                If Not d.HasValue Then Return DBNull.Value
                If Part(s(0)) = "month" Then Return d.Value.ToString("MMMM", inv)
                If Part(s(0)) = "weekday" Then Return d.Value.DayOfWeek.ToString()
                Return Convert.ToString(DatePartOf(Part(s(0)), a(1)), inv)
            Case "dateadd"
                Dim d = ParseDate(a(2))
                If Not d.HasValue Then Return DBNull.Value
                Dim k = Convert.ToDouble(a(1), inv)
                Dim r As Date
                Select Case Part(s(0))
                    Case "year" : r = d.Value.AddYears(CInt(k))
                    Case "quarter" : r = d.Value.AddMonths(3 * CInt(k))
                    Case "month" : r = d.Value.AddMonths(CInt(k))
                    Case "week" : r = d.Value.AddDays(7 * k)
                    Case "hour" : r = d.Value.AddHours(k)
                    Case "minute" : r = d.Value.AddMinutes(k)
                    Case "second" : r = d.Value.AddSeconds(k)
                    Case "millisecond" : r = d.Value.AddMilliseconds(k)
                    Case Else : r = d.Value.AddDays(k)
                End Select
                Return FormatDate(r)
            Case "datediff"
                Dim d1 = ParseDate(a(1)), d2 = ParseDate(a(2))
                If Not d1.HasValue OrElse Not d2.HasValue Then Return DBNull.Value
                Dim x = d1.Value, y = d2.Value
                Select Case Part(s(0))
                    Case "year" : Return CLng(y.Year - x.Year)
                    Case "quarter" : Return CLng((y.Year - x.Year) * 4 + (y.Month - 1) \ 3 - (x.Month - 1) \ 3)
                    Case "month" : Return CLng((y.Year - x.Year) * 12 + y.Month - x.Month)
                    Case "week" : Return CLng((y.Date.AddDays(-y.DayOfWeek) - x.Date.AddDays(-x.DayOfWeek)).TotalDays / 7)
                    Case "hour" : Return CLng(Math.Floor((y - x.Date.AddHours(x.Hour)).TotalHours))
                    Case "minute" : Return CLng(Math.Floor((New Date(y.Year, y.Month, y.Day, y.Hour, y.Minute, 0) - New Date(x.Year, x.Month, x.Day, x.Hour, x.Minute, 0)).TotalMinutes))
                    ' Seconds are counted as whole elapsed seconds, not as boundaries crossed.
                    ' From .900 of one second to .100 of the next gives 0 here and 1 in SQL
                    ' Server.
                    Case "second" : Return CLng(Math.Floor((y - x).TotalSeconds))
                    Case "millisecond" : Return CLng((y - x).TotalMilliseconds)
                    Case Else : Return CLng((y.Date - x.Date).TotalDays)
                End Select
            Case "objname"
                Dim parts = Tokenize(s(0)).Where(Function(x) x.Kind = TokKind.Word OrElse x.Kind = TokKind.Quoted).ToList()
                Return If(parts.Count = 0, s(0), parts(parts.Count - 1).Text)
            Case "typename"
                Dim name = s(0).Split("("c)(0).Trim().ToLowerInvariant()
                Return If(name = "integer", "int", If(name = "", "sql_variant", name))
            Case "typeid"
                Dim ids As New Dictionary(Of String, Long) From {{"int", 56}, {"integer", 56}, {"bigint", 127}, {"smallint", 52}, {"tinyint", 48}, {"bit", 104}, {"float", 62}, {"real", 59},
                    {"decimal", 106}, {"numeric", 108}, {"money", 60}, {"datetime", 61}, {"datetime2", 42}, {"date", 40}, {"smalldatetime", 58}, {"uniqueidentifier", 36},
                    {"nvarchar", 231}, {"nchar", 239}, {"varchar", 167}, {"char", 175}, {"text", 35}, {"ntext", 99}, {"varbinary", 165}, {"binary", 173}, {"image", 34}, {"xml", 241}}
                Dim id As Long = 0
                ids.TryGetValue(s(0).Split("("c)(0).Trim().ToLowerInvariant(), id)
                Return id
            Case "charlength", "bytes"
                Dim info = TypeInfo(s(0))
                If info.Kind = ColKind.Text Then Return If(info.Size < 0, -1L, CLng(info.Size) * If(CStr(args(0)) = "bytes" AndAlso s(0).ToLowerInvariant().StartsWith("n"), 2, 1))
                If info.Kind = ColKind.Binary Then Return CLng(info.Size)
                Return If(CStr(args(0)) = "bytes", CObj(CLng(If(info.Kind = ColKind.DateTime, 8, If(info.Kind = ColKind.Decimal, 17, Math.Max(1, info.Size))))), DBNull.Value)
        End Select
        Return DBNull.Value
    End Function

    Private Shared Function DatePartOf(p As String, v As Object) As Object
        Dim d = ParseDate(v)
        If Not d.HasValue Then Return DBNull.Value
        Dim x = d.Value
        Select Case p
            Case "year" : Return CLng(x.Year)
            Case "quarter" : Return CLng((x.Month - 1) \ 3 + 1)
            Case "month" : Return CLng(x.Month)
            Case "dayofyear" : Return CLng(x.DayOfYear)
            Case "week" : Return CLng(CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(x, CalendarWeekRule.FirstDay, DayOfWeek.Sunday))
            ' Sunday is always 1 because SET DATEFIRST is ignored. SQL Server shifts the weekday
            ' number with DATEFIRST.
            Case "weekday" : Return CLng(x.DayOfWeek) + 1
            Case "hour" : Return CLng(x.Hour)
            Case "minute" : Return CLng(x.Minute)
            Case "second" : Return CLng(x.Second)
            Case "millisecond" : Return CLng(x.Millisecond)
            Case Else : Return CLng(x.Day)
        End Select
    End Function
End Class
