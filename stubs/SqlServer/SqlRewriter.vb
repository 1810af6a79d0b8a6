' Stands in for Microsoft SQL Server: splits T-SQL batches into statements and rewrites what T-SQL
' and SQLite spell differently (brackets, TOP, GETDATE, + on strings, ISNULL, CAST/CONVERT types,
' identity columns, catalog views, case-insensitive text columns).

Public Enum TokKind
    Word
    Quoted
    Str
    Num
    Bin
    Var
    Op
    Raw
End Enum

Public Class Tok
    Public Kind As TokKind
    Public Text As String

    Public Sub New(kind As TokKind, text As String)
        Me.Kind = kind : Me.Text = text
    End Sub

    Public Function Is_(word As String) As Boolean
        Return Kind = TokKind.Word AndAlso String.Equals(Text, word, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function IsOp(op As String) As Boolean
        Return Kind = TokKind.Op AndAlso Text = op
    End Function

    Public ReadOnly Property Upper As String
        Get
            Return If(Kind = TokKind.Word, Text.ToUpperInvariant(), "")
        End Get
    End Property

    ''' <summary>Identifier value: a word or a quoted name.</summary>
    Public ReadOnly Property IsName As Boolean
        Get
            Return Kind = TokKind.Quoted OrElse (Kind = TokKind.Word AndAlso Not SqlText.Keywords.Contains(Upper))
        End Get
    End Property

    Public Function Sql() As String
        Select Case Kind
            Case TokKind.Quoted : Return SqlText.QuoteName(Text)
            Case TokKind.Str : Return "'" & Text.Replace("'", "''") & "'"
            Case TokKind.Bin : Return "X'" & If(Text.Length Mod 2 = 1, "0", "") & Text & "'"
            Case TokKind.Word : Return If(Text.StartsWith("#"), SqlText.QuoteName(Text), Text)
            Case Else : Return Text
        End Select
    End Function

    Public Overrides Function ToString() As String
        Return Sql()
    End Function
End Class

''' <summary>One statement of a batch; IF and BEGIN...END hold the statements under them.</summary>
Public Class Stmt
    Public Tokens As New List(Of Tok)
    Public Kind As String = ""
    Public Condition As List(Of Tok)
    Public Body As New List(Of Stmt)
    Public ElseBody As New List(Of Stmt)
End Class

Public Module SqlText
    Public ReadOnly Keywords As New HashSet(Of String)(StringComparer.Ordinal) From {
        "SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "AS", "ON", "JOIN", "INNER", "LEFT", "RIGHT", "OUTER", "CROSS", "FULL",
        "GROUP", "BY", "ORDER", "HAVING", "UNION", "ALL", "DISTINCT", "INTO", "VALUES", "SET", "UPDATE", "INSERT", "DELETE",
        "CASE", "WHEN", "THEN", "ELSE", "END", "IS", "LIKE", "IN", "BETWEEN", "EXISTS", "ASC", "DESC", "LIMIT", "COLLATE",
        "ESCAPE", "TOP", "CREATE", "TABLE", "ALTER", "DROP", "ADD", "COLUMN", "PRIMARY", "KEY", "WITH", "EXCEPT", "INTERSECT",
        "IF", "BEGIN", "DECLARE", "EXEC", "EXECUTE", "USE", "DBCC", "TRUNCATE", "PRINT", "COMMIT", "ROLLBACK", "RETURN", "OFFSET"}

    Private ReadOnly StartWords As New HashSet(Of String)(StringComparer.Ordinal) From {
        "SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "ALTER", "DROP", "SET", "DECLARE", "EXEC", "EXECUTE", "USE", "DBCC",
        "TRUNCATE", "PRINT", "BEGIN", "COMMIT", "ROLLBACK", "IF", "RETURN", "MERGE", "GO"}

    Private ReadOnly IsoDateTime As New Regex("^\d{4}-\d{2}-\d{2}[T ]\d{2}:\d{2}:\d{2}(\.\d{1,7})?$")

    Public Function QuoteName(name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function

#Region "Tokens"
    Public Function Tokenize(sql As String) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim i = 0, n = sql.Length
        While i < n
            Dim c = sql(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                While i < n AndAlso sql(i) <> vbLf : i += 1 : End While
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2)
                i = If(e < 0, n, e + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sql(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1
                r.Add(New Tok(TokKind.Str, ReadQuoted(sql, i, "'"c)))
            ElseIf c = "["c Then
                r.Add(New Tok(TokKind.Quoted, ReadQuoted(sql, i, "]"c)))
            ElseIf c = """"c Then
                r.Add(New Tok(TokKind.Quoted, ReadQuoted(sql, i, """"c)))
            ElseIf c = "0"c AndAlso i + 1 < n AndAlso (sql(i + 1) = "x"c OrElse sql(i + 1) = "X"c) Then
                Dim s = i + 2
                i = s
                While i < n AndAlso Uri.IsHexDigit(sql(i)) : i += 1 : End While
                r.Add(New Tok(TokKind.Bin, sql.Substring(s, i - s)))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                Dim s = i
                While i < n AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                If i < n AndAlso (sql(i) = "e"c OrElse sql(i) = "E"c) AndAlso i + 1 < n AndAlso (Char.IsDigit(sql(i + 1)) OrElse sql(i + 1) = "-"c OrElse sql(i + 1) = "+"c) Then
                    i += 2
                    While i < n AndAlso Char.IsDigit(sql(i)) : i += 1 : End While
                End If
                r.Add(New Tok(TokKind.Num, sql.Substring(s, i - s)))
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                Dim s = i
                i += 1
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "@"c OrElse sql(i) = "#"c OrElse sql(i) = "$"c) : i += 1 : End While
                Dim w = sql.Substring(s, i - s)
                r.Add(New Tok(If(c = "@"c, TokKind.Var, TokKind.Word), w))
            Else
                Dim two = If(i + 1 < n, sql.Substring(i, 2), "")
                If two = "<=" OrElse two = ">=" OrElse two = "<>" OrElse two = "!=" OrElse two = "!<" OrElse two = "!>" OrElse two = "||" OrElse two = "+=" OrElse two = "-=" Then
                    r.Add(New Tok(TokKind.Op, If(two = "!<", ">=", If(two = "!>", "<=", two))))
                    i += 2
                Else
                    r.Add(New Tok(TokKind.Op, c.ToString()))
                    i += 1
                End If
            End If
        End While
        Return r
    End Function

    Private Function ReadQuoted(sql As String, ByRef i As Integer, close As Char) As String
        Dim sb As New StringBuilder()
        i += 1
        While i < sql.Length
            If sql(i) = close Then
                If i + 1 < sql.Length AndAlso sql(i + 1) = close Then
                    sb.Append(close) : i += 2 : Continue While
                End If
                i += 1
                Return sb.ToString()
            End If
            sb.Append(sql(i)) : i += 1
        End While
        ' A string or quoted name with no closing quote runs to the end of the text and is kept.
        ' SQL Server rejects the batch with an unclosed quotation mark error.
        Return sb.ToString()
    End Function

    ''' <summary>Index of the parenthesis that closes the one at open.</summary>
    Public Function Closing(t As IList(Of Tok), open As Integer) As Integer
        Dim depth = 0
        For i = open To t.Count - 1
            If t(i).IsOp("(") Then depth += 1
            If t(i).IsOp(")") Then
                depth -= 1
                If depth = 0 Then Return i
            End If
        Next
        ' An unbalanced parenthesis makes the last token count as the closing one. SQL Server
        ' would reject such a statement as a syntax error.
        Return t.Count - 1
    End Function

    ''' <summary>Splits tokens at commas outside parentheses.</summary>
    Public Function SplitCommas(t As IList(Of Tok), start As Integer, [end] As Integer) As List(Of List(Of Tok))
        Dim r As New List(Of List(Of Tok))
        Dim cur As New List(Of Tok)
        Dim depth = 0
        For i = start To [end] - 1
            If t(i).IsOp("(") Then depth += 1
            If t(i).IsOp(")") Then depth -= 1
            If depth = 0 AndAlso t(i).IsOp(",") Then
                r.Add(cur) : cur = New List(Of Tok)
            Else
                cur.Add(t(i))
            End If
        Next
        If cur.Count > 0 Then r.Add(cur)
        Return r
    End Function

    Public Function Join(t As IEnumerable(Of Tok)) As String
        Return String.Join(" ", t.Select(Function(x) x.Sql()))
    End Function
#End Region

#Region "Statements"
    Public Function ParseBatch(t As List(Of Tok)) As List(Of Stmt)
        Dim p = 0
        Dim r As New List(Of Stmt)
        While p < t.Count
            If t(p).IsOp(";") OrElse t(p).Is_("GO") Then p += 1 : Continue While
            r.Add(ParseOne(t, p))
        End While
        Return r
    End Function

    Private Function ParseOne(t As List(Of Tok), ByRef p As Integer) As Stmt
        While p < t.Count AndAlso t(p).IsOp(";") : p += 1 : End While
        Dim s As New Stmt()
        If p >= t.Count Then Return s
        Dim kw = t(p).Upper
        Dim nextKw = If(p + 1 < t.Count, t(p + 1).Upper, "")
        If kw = "IF" Then
            s.Kind = "IF"
            p += 1
            s.Condition = New List(Of Tok)
            Dim depth = 0
            While p < t.Count
                If t(p).IsOp("(") Then depth += 1
                If t(p).IsOp(")") Then depth -= 1
                If depth = 0 AndAlso s.Condition.Count > 0 AndAlso StartWords.Contains(t(p).Upper) Then Exit While
                s.Condition.Add(t(p)) : p += 1
            End While
            s.Body.Add(ParseOne(t, p))
            Dim q = p
            While q < t.Count AndAlso t(q).IsOp(";") : q += 1 : End While
            If q < t.Count AndAlso t(q).Is_("ELSE") Then
                p = q + 1
                s.ElseBody.Add(ParseOne(t, p))
            End If
            Return s
        End If
        If kw = "BEGIN" AndAlso nextKw <> "TRAN" AndAlso nextKw <> "TRANSACTION" AndAlso nextKw <> "DISTRIBUTED" Then
            s.Kind = "BLOCK"
            p += 1
            While p < t.Count AndAlso Not t(p).Is_("END")
                If t(p).IsOp(";") Then p += 1 : Continue While
                s.Body.Add(ParseOne(t, p))
            End While
            p += 1
            Return s
        End If
        s.Kind = kw
        s.Tokens.Add(t(p))
        p += 1
        Dim d = 0, caseDepth = 0
        Dim sawSelect = (kw = "SELECT"), sawSet = False
        While p < t.Count
            Dim tk = t(p)
            If tk.IsOp("(") Then d += 1
            If tk.IsOp(")") Then d -= 1
            If d = 0 Then
                If tk.IsOp(";") Then Exit While
                Dim u = tk.Upper
                Dim prev = s.Tokens(s.Tokens.Count - 1).Upper
                If u = "CASE" Then
                    caseDepth += 1
                ElseIf u = "END" Then
                    If caseDepth = 0 Then Exit While
                    caseDepth -= 1
                ElseIf u = "ELSE" Then
                    If caseDepth = 0 Then Exit While
                ElseIf StartWords.Contains(u) Then
                    Dim continues = False
                    Select Case u
                        Case "SELECT"
                            continues = prev = "UNION" OrElse prev = "ALL" OrElse prev = "EXCEPT" OrElse prev = "INTERSECT" OrElse
                                ((kw = "INSERT" OrElse kw = "WITH") AndAlso Not sawSelect) OrElse (kw = "CREATE" AndAlso prev = "AS")
                            sawSelect = True
                        Case "SET"
                            continues = (kw = "UPDATE" AndAlso Not sawSet) OrElse kw = "ALTER"
                            sawSet = True
                        Case "DROP" : continues = kw = "ALTER"
                        Case "DELETE", "UPDATE", "INSERT" : continues = prev = "ON" OrElse prev = "FOR" OrElse prev = "OF"
                        Case "EXEC", "EXECUTE" : continues = kw = "INSERT"
                        Case "IF" : continues = prev = "TABLE" OrElse prev = "VIEW" OrElse prev = "INDEX" OrElse prev = "DATABASE"
                    End Select
                    If Not continues Then Exit While
                End If
            End If
            s.Tokens.Add(tk)
            p += 1
        End While
        Return s
    End Function
#End Region

#Region "Rewriting"
    ''' <summary>Turns the tokens of one T-SQL statement into SQLite text.</summary>
    Public Function ToSqlite(src As IList(Of Tok), db As String, tranCount As Integer) As String
        Dim t = New List(Of Tok)(src)
        RewriteNames(t, db)
        RewriteAliasAssign(t)
        RewriteFunctions(t, db, tranCount)
        RewriteTop(t)
        ' ISO date-times in the sortable form they are stored in, so that comparisons with stored values hold.
        For i = 0 To t.Count - 1
            If t(i).Kind = TokKind.Str AndAlso IsoDateTime.IsMatch(t(i).Text) Then
                t(i) = New Tok(TokKind.Str, Date.Parse(t(i).Text, CultureInfo.InvariantCulture).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture))
            End If
        Next
        Return Join(RewritePlus(t))
    End Function

    Public Sub RewriteNames(t As List(Of Tok), db As String)
        Dim i = 0
        While i < t.Count
            Dim a = t(i)
            If (a.Kind = TokKind.Word OrElse a.Kind = TokKind.Quoted) AndAlso i + 2 < t.Count AndAlso t(i + 1).IsOp(".") Then
                Dim first = a.Text.ToLowerInvariant()
                ' db..name and db.dbo.name: the database part goes when it is this one or master.
                If (first = db.ToLowerInvariant() OrElse first = "master" OrElse first = "tempdb") AndAlso i + 3 < t.Count AndAlso
                   (t(i + 2).IsOp(".") OrElse (t(i + 3).IsOp(".") AndAlso (t(i + 2).Is_("dbo") OrElse t(i + 2).Is_("sys") OrElse t(i + 2).Is_("INFORMATION_SCHEMA")))) Then
                    t.RemoveRange(i, 2)
                    If t(i).IsOp(".") Then t.RemoveAt(i)
                    Continue While
                End If
                If first = "dbo" AndAlso (t(i + 2).Kind = TokKind.Word OrElse t(i + 2).Kind = TokKind.Quoted) Then
                    t.RemoveRange(i, 2)
                    Continue While
                End If
                If (first = "sys" OrElse first = "information_schema") AndAlso t(i + 2).Kind = TokKind.Word Then
                    Dim view = first & "_" & t(i + 2).Text.ToLowerInvariant()
                    t.RemoveRange(i, 3)
                    t.Insert(i, New Tok(TokKind.Word, view))
                    ' SQLite may reorder an inner join; CROSS JOIN keeps the catalog's own row order, as SQL Server gives it.
                    If i >= 2 AndAlso t(i - 1).Is_("JOIN") AndAlso t(i - 2).Is_("INNER") Then t(i - 2) = New Tok(TokKind.Word, "CROSS")
                End If
            ElseIf a.Is_("sysdatabases") OrElse a.Is_("sysobjects") Then
                t(i) = New Tok(TokKind.Word, If(a.Is_("sysdatabases"), "sys_databases", "sys_objects"))
            End If
            i += 1
        End While
    End Sub

    ' T-SQL functions SQLite lacks run in the stand-in's own function tsql('name', args...).
    Private ReadOnly OwnFunctions As New HashSet(Of String)(StringComparer.Ordinal) From {
        "LEN", "CHARINDEX", "DATALENGTH", "DATEADD", "DATEDIFF", "DATEPART", "DATENAME", "YEAR", "MONTH", "DAY", "NEWID",
        "LEFT", "RIGHT", "STR", "SPACE", "REPLICATE", "CONCAT", "CEILING", "FLOOR", "ISNUMERIC", "ISDATE"}

    Private Function OwnCall(name As String, args As IEnumerable(Of Tok)) As List(Of Tok)
        Dim r As New List(Of Tok) From {New Tok(TokKind.Raw, "tsql"), New Tok(TokKind.Op, "("), New Tok(TokKind.Str, name)}
        If args.Any() Then r.Add(New Tok(TokKind.Op, ",")) : r.AddRange(args)
        r.Add(New Tok(TokKind.Op, ")"))
        Return r
    End Function

    Private Sub RewriteFunctions(t As List(Of Tok), db As String, tranCount As Integer)
        Dim i = 0
        While i < t.Count
            Dim a = t(i)
            Dim call_ = i + 1 < t.Count AndAlso t(i + 1).IsOp("(")
            If a.Kind = TokKind.Var AndAlso a.Text.StartsWith("@@") Then
                Select Case a.Text.ToUpperInvariant()
                    Case "@@IDENTITY" : t(i) = New Tok(TokKind.Raw, "last_insert_rowid()")
                    Case "@@ROWCOUNT" : t(i) = New Tok(TokKind.Raw, "changes()")
                    Case "@@TRANCOUNT" : t(i) = New Tok(TokKind.Raw, tranCount.ToString())
                    ' @@ERROR always gives 0 here, whatever the previous statement did. In SQL
                    ' Server it gives the error number of the last statement run, and 0 only when
                    ' that statement succeeded.
                    Case "@@ERROR" : t(i) = New Tok(TokKind.Raw, "0")
                    ' @@SPID is a fixed 51 here for every connection. SQL Server gives each
                    ' session its own id.
                    Case "@@SPID" : t(i) = New Tok(TokKind.Raw, "51")
                    ' @@VERSION is fixed text here and does not depend on any server. SQL Server
                    ' reports its own version, edition and operating system.
                    Case "@@VERSION" : t(i) = New Tok(TokKind.Str, "Microsoft SQL Server 2012 (SQL Server stand-in on SQLite)")
                    Case "@@SERVERNAME" : t(i) = New Tok(TokKind.Str, Environment.MachineName)
                End Select
            ElseIf a.Kind = TokKind.Word Then
                Dim u = a.Upper
                Dim close = If(call_, Closing(t, i + 1), i)
                If u = "CURRENT_TIMESTAMP" OrElse (call_ AndAlso (u = "GETDATE" OrElse u = "SYSDATETIME" OrElse u = "GETUTCDATE" OrElse u = "SYSUTCDATETIME")) Then
                    Dim utc = u.Contains("UTC")
                    If call_ Then t.RemoveRange(i + 1, close - i)
                    t(i) = New Tok(TokKind.Raw, "strftime('%Y-%m-%d %H:%M:%f','now'" & If(utc, "", ",'localtime'") & ")")
                ElseIf call_ Then
                    Dim repl As List(Of Tok) = Nothing
                    Dim args = t.GetRange(i + 2, Math.Max(0, close - i - 2))
                    If OwnFunctions.Contains(u) Then
                        If (u = "DATEADD" OrElse u = "DATEDIFF" OrElse u = "DATEPART" OrElse u = "DATENAME") AndAlso args.Count > 0 AndAlso args(0).Kind = TokKind.Word Then
                            args(0) = New Tok(TokKind.Str, args(0).Text.ToLowerInvariant())
                        End If
                        repl = OwnCall(u.ToLowerInvariant(), args)
                    Else
                        Select Case u
                            Case "ISNULL" : t(i) = New Tok(TokKind.Word, "IFNULL")
                            Case "COUNT_BIG" : t(i) = New Tok(TokKind.Word, "COUNT")
                            ' Both names become last_insert_rowid(), so IDENT_CURRENT's table
                            ' argument is dropped. In SQL Server, IDENT_CURRENT('t') gives the
                            ' last identity made for table t by any session or scope.
                            ' SCOPE_IDENTITY gives the last one made in the current scope only.
                            Case "SCOPE_IDENTITY", "IDENT_CURRENT" : repl = New List(Of Tok) From {New Tok(TokKind.Raw, "last_insert_rowid()")}
                            ' DB_NAME becomes the current database name even when an argument is
                            ' given, so the argument is dropped. In SQL Server, DB_NAME(id) gives
                            ' the name of the database with that id.
                            Case "DB_NAME" : repl = New List(Of Tok) From {New Tok(TokKind.Str, db)}
                            Case "OBJECT_ID"
                                ' Only tables and views are looked up in sqlite_master, and any
                                ' second argument (the object type) is dropped. SQL Server's
                                ' OBJECT_ID also finds procedures, functions, constraints and
                                ' other schema objects. It also checks the type when one is
                                ' passed.
                                repl = New List(Of Tok) From {New Tok(TokKind.Raw, "(SELECT rowid FROM main.sqlite_master WHERE type IN ('table','view') AND name =")}
                                repl.AddRange(OwnCall("objname", SplitCommas(t, i + 2, close)(0)))
                                repl.Add(New Tok(TokKind.Raw, "COLLATE NOCASE)"))
                            Case "CAST", "CONVERT"
                                Dim expr As List(Of Tok), typ As List(Of Tok)
                                If u = "CAST" Then
                                    Dim asAt = args.Count, depth = 0
                                    For k = 0 To args.Count - 1
                                        If args(k).IsOp("(") Then depth += 1
                                        If args(k).IsOp(")") Then depth -= 1
                                        If depth = 0 AndAlso args(k).Is_("AS") Then asAt = k
                                    Next
                                    expr = args.GetRange(0, asAt)
                                    typ = args.Skip(asAt + 1).ToList()
                                Else
                                    Dim parts = SplitCommas(t, i + 2, close)
                                    ' CONVERT's third argument (the style) is dropped, since only
                                    ' parts 0 and 1 are read. SQL Server uses the style to choose
                                    ' the date or number format of the conversion.
                                    typ = parts(0) : expr = If(parts.Count > 1, parts(1), New List(Of Tok))
                                End If
                                Dim info = TypeInfo(If(typ.Count > 0, typ(0).Text, "nvarchar"))
                                If info.Kind = ColKind.DateTime Then
                                    repl = OwnCall("datetime", expr)
                                Else
                                    repl = New List(Of Tok) From {New Tok(TokKind.Raw, "CAST"), New Tok(TokKind.Op, "(")}
                                    repl.AddRange(expr)
                                    repl.Add(New Tok(TokKind.Word, "AS")) : repl.Add(New Tok(TokKind.Word, StorageClass(info.Kind))) : repl.Add(New Tok(TokKind.Op, ")"))
                                End If
                        End Select
                    End If
                    If repl IsNot Nothing Then
                        t.RemoveRange(i, close - i + 1)
                        t.InsertRange(i, repl)
                        ' Go on inside the replacement (its own name is Raw, so it is not met again).
                    End If
                ElseIf u = "COLLATE" AndAlso i + 1 < t.Count Then
                    t(i + 1) = New Tok(TokKind.Word, If(t(i + 1).Text.ToUpperInvariant().Contains("_CS"), "BINARY", "NOCASE"))
                ElseIf u = "WITH" AndAlso i + 2 < t.Count AndAlso t(i + 1).IsOp("(") AndAlso t(i + 2).Kind = TokKind.Word AndAlso
                       {"NOLOCK", "READUNCOMMITTED", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "TABLOCK", "TABLOCKX", "READPAST", "PAGLOCK", "XLOCK", "NOWAIT"}.Contains(t(i + 2).Upper) Then
                    ' Table hints such as NOLOCK or UPDLOCK are removed with no effect in their
                    ' place. In SQL Server they change locking and isolation for that table
                    ' reference.
                    t.RemoveRange(i, Closing(t, i + 1) - i + 1)
                    Continue While
                End If
            End If
            i += 1
        End While
    End Sub

    Private ReadOnly ListEnds As String() = {"FROM", "INTO", "WHERE", "GROUP", "ORDER", "HAVING", "UNION", "EXCEPT", "INTERSECT"}

    ''' <summary>
    ''' The select list that starts after index sel: first the tokens before its items (SELECT,
    ''' DISTINCT, TOP n), then one entry per item; listEnd is where the list ends.
    ''' </summary>
    Private Function SelectItems(t As List(Of Tok), sel As Integer, ByRef listEnd As Integer) As List(Of List(Of Tok))
        Dim start = sel + 1
        While start < t.Count AndAlso (t(start).Is_("DISTINCT") OrElse t(start).Is_("ALL")) : start += 1 : End While
        If start < t.Count AndAlso t(start).Is_("TOP") Then
            start += If(start + 1 < t.Count AndAlso t(start + 1).IsOp("("), Closing(t, start + 1) - start + 1, 2)
            If start < t.Count AndAlso t(start).Is_("PERCENT") Then start += 1
        End If
        Dim depth = 0
        listEnd = t.Count
        For i = start To t.Count - 1
            If t(i).IsOp("(") Then depth += 1
            If t(i).IsOp(")") Then
                depth -= 1
                If depth < 0 Then listEnd = i : Exit For
            End If
            If depth = 0 AndAlso (ListEnds.Contains(t(i).Upper) OrElse t(i).IsOp(";")) Then listEnd = i : Exit For
        Next
        Dim items = SplitCommas(t, start, listEnd)
        items.Insert(0, t.GetRange(sel, start - sel))
        Return items
    End Function

    ''' <summary>T-SQL's SELECT name = expr becomes SELECT expr AS name.</summary>
    Private Sub RewriteAliasAssign(t As List(Of Tok))
        For sel = t.Count - 1 To 0 Step -1
            If Not t(sel).Is_("SELECT") Then Continue For
            Dim listEnd = 0
            Dim items = SelectItems(t, sel, listEnd)
            Dim changed = False
            Dim rebuilt As New List(Of Tok)(items(0))
            For k = 1 To items.Count - 1
                Dim item = items(k)
                If k > 1 Then rebuilt.Add(New Tok(TokKind.Op, ","))
                If item.Count > 2 AndAlso item(0).IsName AndAlso item(1).IsOp("=") Then
                    rebuilt.AddRange(item.Skip(2)) : rebuilt.Add(New Tok(TokKind.Word, "AS")) : rebuilt.Add(item(0))
                    changed = True
                Else
                    rebuilt.AddRange(item)
                End If
            Next
            If changed Then
                t.RemoveRange(sel, listEnd - sel)
                t.InsertRange(sel, rebuilt)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The names SQL Server gives the columns of the statement's result: the alias, the column's
    ''' own name, or "" for an expression without alias; Nothing when a * leaves it open.
    ''' </summary>
    Public Function ResultNames(src As List(Of Tok)) As List(Of String)
        Dim t = New List(Of Tok)(src)
        RewriteAliasAssign(t)
        Dim sel = -1, depth = 0
        For i = 0 To t.Count - 1
            If t(i).IsOp("(") Then depth += 1
            If t(i).IsOp(")") Then depth -= 1
            If depth = 0 AndAlso t(i).Is_("SELECT") Then sel = i : Exit For
        Next
        If sel < 0 Then Return Nothing
        Dim listEnd = 0
        Dim names As New List(Of String)
        For Each item In SelectItems(t, sel, listEnd).Skip(1)
            If item.Count = 0 Then Return Nothing
            Dim last = item(item.Count - 1)
            If last.IsOp("*") Then Return Nothing
            Dim prev = If(item.Count > 1, item(item.Count - 2), Nothing)
            If prev IsNot Nothing AndAlso prev.Is_("AS") Then
                names.Add(last.Text)
            ElseIf prev IsNot Nothing AndAlso (last.IsName OrElse last.Kind = TokKind.Str) AndAlso (prev.IsName OrElse prev.IsOp(")") OrElse prev.Kind = TokKind.Str OrElse prev.Kind = TokKind.Num OrElse prev.Is_("END")) Then
                names.Add(last.Text)
            ElseIf last.IsName AndAlso (item.Count = 1 OrElse (prev IsNot Nothing AndAlso prev.IsOp("."))) Then
                names.Add(last.Text)
            Else
                names.Add("")
            End If
        Next
        Return names
    End Function

    ''' <summary>SELECT TOP n ... becomes SELECT ... LIMIT n, at the end of that SELECT's parentheses.</summary>
    Private Sub RewriteTop(t As List(Of Tok))
        Do
            Dim at = -1, depthAt = 0, depth = 0
            For i = 0 To t.Count - 1
                If t(i).IsOp("(") Then depth += 1
                If t(i).IsOp(")") Then depth -= 1
                If t(i).Is_("TOP") AndAlso i > 0 AndAlso (t(i - 1).Is_("SELECT") OrElse t(i - 1).Is_("DISTINCT") OrElse t(i - 1).Is_("ALL")) Then
                    at = i : depthAt = depth : Exit For
                End If
            Next
            If at < 0 Then Return
            Dim limit As List(Of Tok)
            If at + 1 < t.Count AndAlso t(at + 1).IsOp("(") Then
                Dim close = Closing(t, at + 1)
                limit = t.GetRange(at + 1, close - at)
                t.RemoveRange(at, close - at + 1)
            Else
                limit = t.GetRange(at + 1, 1)
                t.RemoveRange(at, 2)
            End If
            ' PERCENT is dropped and the number is kept as a row count. For example, TOP 10
            ' PERCENT gives LIMIT 10 rows here, while SQL Server returns ten percent of the rows.
            If at < t.Count AndAlso t(at).Is_("PERCENT") Then t.RemoveAt(at)
            ' WITH TIES is dropped, so exactly n rows come back. SQL Server also returns any
            ' further rows that tie with the last one on the ORDER BY values.
            If at < t.Count AndAlso t(at).Is_("WITH") AndAlso at + 1 < t.Count AndAlso t(at + 1).Is_("TIES") Then t.RemoveRange(at, 2)
            Dim endAt = t.Count
            depth = depthAt
            For i = at To t.Count - 1
                If t(i).IsOp("(") Then depth += 1
                If t(i).IsOp(")") Then
                    depth -= 1
                    If depth < depthAt Then endAt = i : Exit For
                End If
            Next
            limit.Insert(0, New Tok(TokKind.Raw, "LIMIT"))
            t.InsertRange(endAt, limit)
        Loop
    End Sub

    ''' <summary>
    ''' T-SQL's + adds numbers and joins strings; SQLite's only adds. Each a + b becomes
    ''' tsql('add', a, b), which decides by the values.
    ''' </summary>
    Private Function RewritePlus(t As List(Of Tok)) As List(Of Tok)
        ' Units: one token, a parenthesised group with the function name before it, or CASE ... END.
        Dim units As New List(Of List(Of Tok))
        Dim i = 0
        While i < t.Count
            If t(i).IsOp("(") OrElse (i + 1 < t.Count AndAlso t(i + 1).IsOp("(") AndAlso (t(i).Kind = TokKind.Word OrElse t(i).Kind = TokKind.Raw) AndAlso Not Keywords.Contains(t(i).Upper)) Then
                Dim open = If(t(i).IsOp("("), i, i + 1)
                Dim close = Closing(t, open)
                Dim u As New List(Of Tok)
                If open > i Then u.Add(t(i))
                u.Add(t(open))
                u.AddRange(RewritePlus(t.GetRange(open + 1, Math.Max(0, close - open - 1))))
                If close > open Then u.Add(t(close))
                units.Add(u)
                i = close + 1
            ElseIf t(i).Is_("CASE") Then
                Dim depth = 0, k = i
                For k = i To t.Count - 1
                    If t(k).Is_("CASE") Then depth += 1
                    If t(k).Is_("END") Then
                        depth -= 1
                        If depth = 0 Then Exit For
                    End If
                Next
                k = Math.Min(k, t.Count - 1)
                Dim u As New List(Of Tok) From {t(i)}
                u.AddRange(RewritePlus(t.GetRange(i + 1, Math.Max(0, k - i - 1))))
                If k > i Then u.Add(t(k))
                units.Add(u)
                i = k + 1
            Else
                units.Add(New List(Of Tok) From {t(i)})
                i += 1
            End If
        End While

        Dim isOperand = Function(u As List(Of Tok)) As Boolean
                            Dim f = u(0)
                            If u.Count > 1 Then Return True
                            Select Case f.Kind
                                Case TokKind.Op : Return False
                                Case TokKind.Word : Return Not Keywords.Contains(f.Upper) OrElse f.Upper = "NULL"
                                Case Else : Return True
                            End Select
                        End Function
        Dim isOp = Function(u As List(Of Tok), ops As String()) u.Count = 1 AndAlso u(0).Kind = TokKind.Op AndAlso ops.Contains(u(0).Text)
        Dim mulOps = {"*", "/", "%", "||", "&", "|", "^"}
        Dim addOps = {"+", "-"}

        Dim r As New List(Of Tok)
        Dim p = 0
        ' A term: operand units joined by higher-precedence operators, with a leading sign.
        Dim readTerm = Function() As List(Of Tok)
                           Dim term As New List(Of Tok)
                           If isOp(units(p), addOps) Then term.AddRange(units(p)) : p += 1
                           term.AddRange(units(p)) : p += 1
                           While p + 1 < units.Count AndAlso isOp(units(p), mulOps) AndAlso isOperand(units(p + 1))
                               term.AddRange(units(p)) : term.AddRange(units(p + 1)) : p += 2
                           End While
                           Return term
                       End Function
        Dim prevOperand = False
        While p < units.Count
            Dim startsTerm = isOperand(units(p)) OrElse (Not prevOperand AndAlso isOp(units(p), addOps) AndAlso p + 1 < units.Count AndAlso isOperand(units(p + 1)))
            If Not startsTerm OrElse prevOperand Then
                r.AddRange(units(p))
                prevOperand = isOperand(units(p))
                p += 1
                Continue While
            End If
            Dim acc = readTerm()
            Dim hasPlus = False
            While p + 1 < units.Count AndAlso isOp(units(p), addOps) AndAlso (isOperand(units(p + 1)) OrElse (p + 2 < units.Count AndAlso isOp(units(p + 1), addOps) AndAlso isOperand(units(p + 2))))
                Dim op = units(p)(0).Text
                p += 1
                Dim term = readTerm()
                Dim joined As New List(Of Tok)
                If op = "+" Then
                    hasPlus = True
                    joined.Add(New Tok(TokKind.Raw, "tsql('add',")) : joined.AddRange(acc) : joined.Add(New Tok(TokKind.Op, ","))
                    joined.AddRange(term) : joined.Add(New Tok(TokKind.Op, ")"))
                Else
                    joined.Add(New Tok(TokKind.Op, "(")) : joined.AddRange(acc) : joined.Add(New Tok(TokKind.Op, "-"))
                    joined.AddRange(term) : joined.Add(New Tok(TokKind.Op, ")"))
                End If
                acc = joined
            End While
            r.AddRange(acc)
            prevOperand = True
        End While
        Return r
    End Function
#End Region

#Region "Types"
    ''' <summary>The result column a declared (T-SQL or SQLite) type gives.</summary>
    Public Function TypeInfo(declared As String) As SqlColumn
        Dim c As New SqlColumn()
        Dim d = If(declared, "").Trim().ToLowerInvariant()
        Dim args As String() = {}
        Dim p = d.IndexOf("("c)
        If p >= 0 Then
            args = d.Substring(p + 1).TrimEnd(")"c, " "c).Split(","c).Select(Function(x) x.Trim()).ToArray()
            d = d.Substring(0, p).Trim()
        End If
        Dim n = If(args.Length > 0, If(args(0) = "max" OrElse args(0) = "-1", -1, Val(args(0))), 0)
        Select Case d
            Case "int", "integer", "int identity" : c.Kind = ColKind.Int : c.Size = 4
            Case "bigint" : c.Kind = ColKind.Int : c.Size = 8
            Case "smallint" : c.Kind = ColKind.Int : c.Size = 2
            Case "tinyint" : c.Kind = ColKind.Int : c.Size = 1
            Case "bit", "boolean" : c.Kind = ColKind.Bit : c.Size = 1
            Case "float", "double", "double precision" : c.Kind = ColKind.Float : c.Size = 8
            ' real is sized 8 bytes here, the same as float. SQL Server stores real as a 4-byte
            ' single-precision value.
            Case "real" : c.Kind = ColKind.Float : c.Size = 8
            Case "decimal", "numeric", "dec"
                c.Kind = ColKind.Decimal
                c.Precision = CByte(If(args.Length > 0, Math.Max(1, Math.Min(38, CInt(n))), 18))
                c.Scale = CByte(If(args.Length > 1, Val(args(1)), 0))
            Case "money" : c.Kind = ColKind.Decimal : c.Precision = 19 : c.Scale = 4
            Case "smallmoney" : c.Kind = ColKind.Decimal : c.Precision = 10 : c.Scale = 4
            Case "datetime", "smalldatetime", "date", "datetime2", "datetimeoffset", "timestamp without time zone" : c.Kind = ColKind.DateTime
            Case "uniqueidentifier", "guid" : c.Kind = ColKind.Guid : c.Size = 16
            Case "varbinary", "binary", "image", "blob", "rowversion", "timestamp"
                c.Kind = ColKind.Binary : c.Size = If(d = "image" OrElse d = "blob", -1, If(n = 0, 8000, CInt(n)))
            Case "text", "ntext", "xml", "clob"
                c.Kind = ColKind.Text : c.Size = -1
            Case Else
                c.Kind = ColKind.Text
                c.Size = If(n < 0, -1, If(n > 0, CInt(n), If(d = "sysname", 128, If(d = "" OrElse d.StartsWith("n"), 4000, 8000))))
        End Select
        Return c
    End Function

    Public Function StorageClass(k As ColKind) As String
        Select Case k
            Case ColKind.Int, ColKind.Bit : Return "INTEGER"
            Case ColKind.Float : Return "REAL"
            Case ColKind.Decimal : Return "NUMERIC"
            Case ColKind.Binary : Return "BLOB"
            Case Else : Return "TEXT"
        End Select
    End Function

    ''' <summary>
    ''' One column definition of CREATE TABLE or ALTER TABLE ADD, in SQLite form: an identity
    ''' column becomes INTEGER PRIMARY KEY AUTOINCREMENT, (max) becomes (-1), text columns compare
    ''' without regard to case.
    ''' </summary>
    Public Function ColumnDefinition(def As List(Of Tok), db As String) As String
        If def.Count = 0 Then Return ""
        Dim head = def(0).Upper
        If head = "CONSTRAINT" OrElse head = "PRIMARY" OrElse head = "UNIQUE" OrElse head = "FOREIGN" OrElse head = "CHECK" OrElse head = "INDEX" Then
            Dim c As New List(Of Tok)
            Dim i = 0
            While i < def.Count
                If def(i).Is_("CLUSTERED") OrElse def(i).Is_("NONCLUSTERED") Then i += 1 : Continue While
                If def(i).Is_("WITH") AndAlso i + 1 < def.Count AndAlso def(i + 1).IsOp("(") Then i = Closing(def, i + 1) + 1 : Continue While
                If def(i).Is_("ON") AndAlso i = def.Count - 2 Then Exit While
                c.Add(def(i)) : i += 1
            End While
            If head = "INDEX" Then Return ""
            Return Join(c)
        End If
        Dim sb As New StringBuilder(def(0).Sql())
        Dim k = 1
        Dim typeText = ""
        While k < def.Count AndAlso def(k).Kind = TokKind.Word AndAlso Not {"IDENTITY", "NOT", "NULL", "DEFAULT", "CONSTRAINT", "PRIMARY", "UNIQUE", "COLLATE", "REFERENCES", "CHECK", "ROWGUIDCOL", "SPARSE"}.Contains(def(k).Upper)
            typeText &= If(typeText = "", "", " ") & def(k).Text
            k += 1
        End While
        If k < def.Count AndAlso def(k).IsOp("(") Then
            Dim close = Closing(def, k)
            typeText &= "(" & String.Join(",", def.GetRange(k + 1, close - k - 1).Where(Function(x) Not x.IsOp(",")).Select(Function(x) If(x.Is_("max"), "-1", x.Text))) & ")"
            k = close + 1
        End If
        If typeText = "" Then typeText = "sql_variant"
        Dim rest As New List(Of Tok)
        Dim identity = False, collate = False
        While k < def.Count
            Dim x = def(k)
            If x.Is_("IDENTITY") Then
                identity = True
                If k + 1 < def.Count AndAlso def(k + 1).IsOp("(") Then k = Closing(def, k + 1)
            ElseIf x.Is_("CLUSTERED") OrElse x.Is_("NONCLUSTERED") OrElse x.Is_("ROWGUIDCOL") OrElse x.Is_("SPARSE") Then
            ElseIf x.Is_("COLLATE") AndAlso k + 1 < def.Count Then
                collate = True
                rest.Add(x) : rest.Add(New Tok(TokKind.Word, If(def(k + 1).Text.ToUpperInvariant().Contains("_CS"), "BINARY", "NOCASE")))
                k += 1
            Else
                rest.Add(x)
            End If
            k += 1
        End While
        If identity Then
            sb.Append(" INTEGER PRIMARY KEY AUTOINCREMENT")
            Dim pk = rest.FindIndex(Function(x) x.Is_("PRIMARY"))
            If pk >= 0 Then rest.RemoveRange(pk, Math.Min(2, rest.Count - pk))
        Else
            sb.Append(" ").Append(typeText)
        End If
        Dim restSql = ToSqlite(rest, db, 0)
        If restSql <> "" Then sb.Append(" ").Append(restSql)
        If Not identity AndAlso Not collate AndAlso (TypeInfo(typeText).Kind = ColKind.Text OrElse TypeInfo(typeText).Kind = ColKind.Guid) Then sb.Append(" COLLATE NOCASE")
        Return sb.ToString()
    End Function
#End Region
End Module
