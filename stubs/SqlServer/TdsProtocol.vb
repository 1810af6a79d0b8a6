' Stands in for Microsoft SQL Server: the TDS protocol (packets, tokens, LOGIN7, RPC parameters and
' bulk-load rows) as Mono's System.Data.SqlClient speaks it.

''' <summary>What a column (or parameter) holds on the wire.</summary>
Public Enum ColKind
    Int
    Bit
    Float
    [Decimal]
    DateTime
    Guid
    Text
    AnsiText
    Binary
    Null
End Enum

''' <summary>One column of a result set, of a bulk load or one RPC parameter.</summary>
Public Class SqlColumn
    Public Name As String = ""
    Public Kind As ColKind = ColKind.Text
    ' Bytes for Int/Float, characters for Text (-1: max), bytes for Binary (-1: max).
    Public Size As Integer = 4000
    Public Precision As Byte = 18
    Public Scale As Byte = 0
    Public Identity As Boolean
    Public IsKey As Boolean
    Public IsExpression As Boolean
    Public BaseTable As String
    Public BaseColumn As String
    ' Filled by the reader: the TDS type byte and whether values come length-prefixed (False for
    ' the fixed-length types), partially (PLP) or as text pointers.
    Public TdsType As Byte
    Public Fixed As Boolean
    Public Plp As Boolean
    Public TextPointer As Boolean

    Public ReadOnly Property IsPlpOut As Boolean
        Get
            Return (Kind = ColKind.Text AndAlso (Size < 0 OrElse Size > 4000)) OrElse (Kind = ColKind.Binary AndAlso (Size < 0 OrElse Size > 8000))
        End Get
    End Property
End Class

Public Class TdsMessage
    Public Type As Byte
    Public Status As Byte
    Public Data As Byte()
End Class

''' <summary>Builds a reply message: tokens written into a buffer, sent in packets.</summary>
Public Class TdsWriter
    Public ReadOnly Buffer As New MemoryStream()
    Public Shared ReadOnly DefaultCollation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly BaseDate As New Date(1, 1, 1)

    Public Sub B(v As Integer)
        Buffer.WriteByte(CByte(v And &HFF))
    End Sub
    Public Sub U16(v As Integer)
        B(v) : B(v >> 8)
    End Sub
    Public Sub I32(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Public Sub I64(v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Public Sub Bytes(b As Byte())
        Buffer.Write(b, 0, b.Length)
    End Sub
    Public Sub BVarChar(s As String)
        If s Is Nothing Then s = ""
        B(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub USVarChar(s As String)
        If s Is Nothing Then s = ""
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    ' A token with a 2-byte length: BeginLength leaves room, EndLength fills it in.
    Private Function BeginLength() As Long
        Dim p = Buffer.Position
        U16(0)
        Return p
    End Function
    Private Sub EndLength(p As Long)
        Dim len = CInt(Buffer.Position - p - 2)
        Dim back = Buffer.Position
        Buffer.Position = p : U16(len) : Buffer.Position = back
    End Sub

    Public Sub LoginAck(progName As String)
        B(&HAD)
        Dim p = BeginLength()
        B(1)
        ' The interface and TDS version bytes, and the program version after the name, are fixed
        ' here, whatever the client asked for in LOGIN7; SQL Server answers with the version it
        ' negotiated and its own build.
        Bytes(New Byte() {&H74, 0, 0, &H4})
        BVarChar(progName)
        Bytes(New Byte() {11, 0, 0, 0})
        EndLength(p)
    End Sub

    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        B(&HE3)
        Dim p = BeginLength()
        B(type) : BVarChar(newValue) : BVarChar(oldValue)
        EndLength(p)
    End Sub

    Public Sub EnvChangeBytes(type As Integer, newValue As Byte(), oldValue As Byte())
        B(&HE3)
        Dim p = BeginLength()
        B(type)
        B(newValue.Length) : Bytes(newValue)
        B(oldValue.Length) : Bytes(oldValue)
        EndLength(p)
    End Sub

    Public Sub Message(isError As Boolean, number As Integer, state As Integer, severity As Integer, text As String, server As String)
        B(If(isError, &HAA, &HAB))
        Dim p = BeginLength()
        I32(number) : B(state) : B(severity)
        ' The procedure name is always empty and the line number is always 1, whereas SQL Server
        ' reports the procedure and the line within the batch or procedure where the message
        ' arose.
        USVarChar(text) : BVarChar(server) : BVarChar("") : I32(1)
        EndLength(p)
    End Sub

    ''' <summary>Writes DONE (0xFD), DONEPROC (0xFE) or DONEINPROC (0xFF); returns where its status is.</summary>
    Public Function Done(token As Integer, status As Integer, curCmd As Integer, count As Long) As Long
        B(token)
        Dim p = Buffer.Position
        U16(status) : U16(curCmd) : I64(count)
        Return p
    End Function

    Public Sub ReturnStatus(v As Integer)
        B(&H79) : I32(v)
    End Sub

    Public Sub ColMetadata(cols As IList(Of SqlColumn))
        B(&H81) : U16(cols.Count)
        For Each c In cols
            I32(0)
            Dim flags As Integer = &H1 Or If(c.Identity, &H10, If(c.IsExpression, 0, &H8))
            U16(flags)
            Select Case c.Kind
                Case ColKind.Int : B(&H26) : B(c.Size)
                Case ColKind.Bit : B(&H68) : B(1)
                Case ColKind.Float : B(&H6D) : B(c.Size)
                ' Decimal columns always declare and send 17 bytes, while SQL Server picks 5, 9,
                ' 13 or 17 bytes from the precision.
                Case ColKind.Decimal : B(&H6A) : B(17) : B(c.Precision) : B(c.Scale)
                Case ColKind.DateTime : B(&H2A) : B(7)
                Case ColKind.Guid : B(&H24) : B(16)
                Case ColKind.Binary : B(&HA5) : U16(If(c.IsPlpOut, &HFFFF, Math.Max(1, c.Size)))
                ' Every text column carries the same collation bytes, whatever collation the
                ' column has; SQL Server sends each column's own collation.
                Case Else : B(&HE7) : U16(If(c.IsPlpOut, &HFFFF, Math.Max(1, c.Size) * 2)) : Bytes(DefaultCollation)
            End Select
            BVarChar(c.Name)
        Next
    End Sub

    ''' <summary>TABNAME and COLINFO, sent after COLMETADATA when the client asks for browse (key) information.</summary>
    Public Sub BrowseInfo(cols As IList(Of SqlColumn))
        Dim tables As New List(Of String)
        For Each c In cols
            If c.BaseTable IsNot Nothing AndAlso Not tables.Contains(c.BaseTable) Then tables.Add(c.BaseTable)
        Next
        B(&HA4)
        Dim p = BeginLength()
        For Each t In tables
            B(1) : USVarChar(t)
        Next
        EndLength(p)
        B(&HA5)
        p = BeginLength()
        For i = 0 To cols.Count - 1
            Dim c = cols(i)
            B(i + 1)
            B(If(c.BaseTable Is Nothing, 0, tables.IndexOf(c.BaseTable) + 1))
            Dim diff = c.BaseColumn IsNot Nothing AndAlso c.BaseColumn <> c.Name
            B(If(c.IsExpression, &H4, 0) Or If(c.IsKey, &H8, 0) Or If(diff, &H20, 0))
            If diff Then BVarChar(c.BaseColumn)
        Next
        EndLength(p)
    End Sub

    ''' <summary>A ROW token; each value is already of the column's .NET type, or Nothing for NULL.</summary>
    Public Sub Row(cols As IList(Of SqlColumn), values As Object())
        B(&HD1)
        For i = 0 To cols.Count - 1
            Dim c = cols(i)
            Dim v = values(i)
            Select Case c.Kind
                Case ColKind.Int
                    If v Is Nothing Then B(0) : Continue For
                    B(c.Size)
                    Dim l = CLng(v)
                    Select Case c.Size
                        Case 1 : B(CInt(l))
                        Case 2 : U16(CInt(l))
                        Case 4 : I32(CInt(l))
                        Case Else : I64(l)
                    End Select
                Case ColKind.Bit
                    If v Is Nothing Then B(0) Else B(1) : B(If(CBool(v), 1, 0))
                Case ColKind.Float
                    If v Is Nothing Then B(0) : Continue For
                    B(c.Size)
                    If c.Size = 4 Then Bytes(BitConverter.GetBytes(CSng(v))) Else Bytes(BitConverter.GetBytes(CDbl(v)))
                Case ColKind.Decimal
                    Dim bits As Integer() = Nothing
                    Try
                        If v IsNot Nothing Then bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(Math.Round(CDec(v), c.Scale)) * CDec(Math.Pow(10, c.Scale))))
                    Catch ex As OverflowException
                    End Try
                    If bits Is Nothing Then B(0) : Continue For
                    B(17) : B(If(CDec(v) < 0, 0, 1))
                    I32(bits(0)) : I32(bits(1)) : I32(bits(2)) : I32(0)
                Case ColKind.DateTime
                    If v Is Nothing Then B(0) : Continue For
                    Dim dt = CDate(v)
                    B(8)
                    Dim ticks = dt.TimeOfDay.Ticks
                    For k = 0 To 4 : B(CInt((ticks >> (8 * k)) And &HFF)) : Next
                    Dim days = CInt((dt.Date - BaseDate).TotalDays)
                    B(days) : B(days >> 8) : B(days >> 16)
                Case ColKind.Guid
                    If v Is Nothing Then B(0) Else B(16) : Bytes(CType(v, Guid).ToByteArray())
                Case ColKind.Binary
                    WriteBytesValue(c, If(v Is Nothing, Nothing, CType(v, Byte())))
                Case Else
                    WriteBytesValue(c, If(v Is Nothing, Nothing, Encoding.Unicode.GetBytes(CStr(v))))
            End Select
        Next
    End Sub

    Private Sub WriteBytesValue(c As SqlColumn, data As Byte())
        If c.IsPlpOut Then
            If data Is Nothing Then I64(-1) : Return
            I64(data.Length)
            If data.Length > 0 Then I32(data.Length) : Bytes(data)
            I32(0)
        Else
            If data Is Nothing Then U16(&HFFFF) : Return
            Dim max = If(c.Kind = ColKind.Binary, 8000, 65534)
            If data.Length > max Then ReDim Preserve data(max - 1)
            U16(data.Length) : Bytes(data)
        End If
    End Sub

    ''' <summary>Sends the buffer as one message of packets no longer than packetSize.</summary>
    Public Sub Send(s As Stream, type As Byte, packetSize As Integer)
        Dim data = Buffer.ToArray()
        Dim chunk = Math.Max(512, packetSize) - 8
        Dim offset = 0
        Dim id = 1
        Dim packets As New MemoryStream()
        Do
            Dim n = Math.Min(chunk, data.Length - offset)
            Dim last = offset + n >= data.Length
            ' Bytes 4 and 5 (the SPID) are always 0, unlike SQL Server, which puts the session's
            ' process id there.
            Dim header As Byte() = {type, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, CByte(id And &HFF), 0}
            packets.Write(header, 0, 8)
            packets.Write(data, offset, n)
            offset += n : id += 1
            If last Then Exit Do
        Loop
        packets.WriteTo(s)
        s.Flush()
        Buffer.SetLength(0)
    End Sub
End Class

''' <summary>Reads the fields of one request message.</summary>
Public Class TdsReader
    Public ReadOnly Data As Byte()
    Public Pos As Integer
    Private Shared ReadOnly Ansi As Encoding = GetAnsi()

    Public Sub New(d As Byte())
        Data = d
    End Sub

    Private Shared Function GetAnsi() As Encoding
        Try
            Return Encoding.GetEncoding(1252)
        Catch ex As Exception
            Return Encoding.GetEncoding(28591)
        End Try
    End Function

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= Data.Length
        End Get
    End Property
    Public Function B() As Integer
        Pos += 1
        Return Data(Pos - 1)
    End Function
    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(Data, Pos - 2)
    End Function
    Public Function I32() As Integer
        Pos += 4
        Return BitConverter.ToInt32(Data, Pos - 4)
    End Function
    Public Function I64() As Long
        Pos += 8
        Return BitConverter.ToInt64(Data, Pos - 8)
    End Function
    Public Function Bytes(n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Array.Copy(Data, Pos, r, 0, n)
        Pos += n
        Return r
    End Function
    Public Function UnicodeString(chars As Integer) As String
        Dim s = Encoding.Unicode.GetString(Data, Pos, chars * 2)
        Pos += chars * 2
        Return s
    End Function
    Public Function BVarChar() As String
        Return UnicodeString(B())
    End Function
    Public Function USVarChar() As String
        Return UnicodeString(U16())
    End Function
    ''' <summary>Skips the ALL_HEADERS block that starts SQL batch, RPC and transaction requests.</summary>
    Public Sub SkipAllHeaders()
        If Data.Length >= 4 Then
            Dim total = BitConverter.ToInt32(Data, 0)
            If total >= 4 AndAlso total <= Data.Length Then Pos = total
        End If
    End Sub

    ''' <summary>Reads a TYPE_INFO; inColMetadata adds the table name that text/ntext/image carry there.</summary>
    Public Function TypeInfo(inColMetadata As Boolean) As SqlColumn
        Dim c As New SqlColumn()
        Dim t = CByte(B())
        c.TdsType = t
        Select Case t
            Case &H30 : c.Kind = ColKind.Int : c.Size = 1 : c.Fixed = True
            Case &H34 : c.Kind = ColKind.Int : c.Size = 2 : c.Fixed = True
            Case &H38 : c.Kind = ColKind.Int : c.Size = 4 : c.Fixed = True
            Case &H7F : c.Kind = ColKind.Int : c.Size = 8 : c.Fixed = True
            Case &H32 : c.Kind = ColKind.Bit : c.Size = 1 : c.Fixed = True
            Case &H3B : c.Kind = ColKind.Float : c.Size = 4 : c.Fixed = True
            Case &H3E : c.Kind = ColKind.Float : c.Size = 8 : c.Fixed = True
            Case &H3A : c.Kind = ColKind.DateTime : c.Size = 4 : c.Fixed = True
            Case &H3D : c.Kind = ColKind.DateTime : c.Size = 8 : c.Fixed = True
            Case &H7A : c.Kind = ColKind.Decimal : c.Size = 4 : c.Fixed = True
            Case &H3C : c.Kind = ColKind.Decimal : c.Size = 8 : c.Fixed = True
            Case &H1F : c.Kind = ColKind.Null : c.Fixed = True : c.Size = 0
            Case &H26 : c.Kind = ColKind.Int : c.Size = B()
            Case &H68 : c.Kind = ColKind.Bit : c.Size = B()
            Case &H6D : c.Kind = ColKind.Float : c.Size = B()
            Case &H6E : c.Kind = ColKind.Decimal : c.Size = B()
            Case &H6F : c.Kind = ColKind.DateTime : c.Size = B()
            Case &H6A, &H6C : c.Kind = ColKind.Decimal : c.Size = B() : c.Precision = CByte(B()) : c.Scale = CByte(B())
            Case &H28 : c.Kind = ColKind.DateTime
            Case &H29, &H2A, &H2B : c.Kind = ColKind.DateTime : c.Scale = CByte(B())
            Case &H24 : c.Kind = ColKind.Guid : c.Size = B()
            Case &HE7, &HEF
                c.Kind = ColKind.Text : c.Size = U16() : Pos += 5
                c.Plp = (c.Size = &HFFFF)
            Case &HA7, &HAF
                c.Kind = ColKind.AnsiText : c.Size = U16() : Pos += 5
                c.Plp = (c.Size = &HFFFF)
            Case &HA5, &HAD
                c.Kind = ColKind.Binary : c.Size = U16()
                c.Plp = (c.Size = &HFFFF)
            Case &H63, &H23, &H22
                c.Kind = If(t = &H63, ColKind.Text, If(t = &H23, ColKind.AnsiText, ColKind.Binary))
                c.Size = I32()
                If t <> &H22 Then Pos += 5
                If inColMetadata Then
                    c.TextPointer = True
                    Dim parts = B()
                    For k = 1 To parts : USVarChar() : Next
                End If
            Case &HF1
                c.Kind = ColKind.Text : c.Plp = True
                If B() = 1 Then BVarChar() : BVarChar() : USVarChar()
            Case Else
                ' Types outside this list, such as sql_variant, CLR UDTs or table-valued
                ' parameters, are rejected here, though SQL Server accepts them.
                Throw New NotSupportedException("TDS type 0x" & t.ToString("X2") & " is not supported.")
        End Select
        Return c
    End Function

    ''' <summary>Reads one value of the given type: DBNull for NULL, else a .NET value.</summary>
    Public Function Value(c As SqlColumn) As Object
        If c.Kind = ColKind.Null Then Return DBNull.Value
        If c.Plp Then Return PlpValue(c)
        If c.TextPointer Then
            Dim ptr = B()
            If ptr = 0 Then Return DBNull.Value
            Pos += ptr + 8
            Dim n = I32()
            Return Decode(c, Bytes(n))
        End If
        If c.TdsType = &H63 OrElse c.TdsType = &H23 OrElse c.TdsType = &H22 Then
            Dim n = I32()
            If n = -1 Then Return DBNull.Value
            Return Decode(c, Bytes(n))
        End If
        Select Case c.Kind
            Case ColKind.Text, ColKind.AnsiText, ColKind.Binary
                Dim n = U16()
                If n = &HFFFF Then Return DBNull.Value
                Return Decode(c, Bytes(n))
        End Select
        Dim len = If(c.Fixed, c.Size, B())
        If len = 0 Then Return DBNull.Value
        Select Case c.Kind
            Case ColKind.Int
                Select Case len
                    Case 1 : Return CLng(B())
                    Case 2 : Return CLng(CShort(U16() - If(Data(Pos - 1) >= &H80, 65536, 0)))
                    Case 4 : Return CLng(I32())
                    Case Else : Return I64()
                End Select
            Case ColKind.Bit : Return B() <> 0
            Case ColKind.Float
                If len = 4 Then Pos += 4 : Return CDbl(BitConverter.ToSingle(Data, Pos - 4))
                Pos += 8 : Return BitConverter.ToDouble(Data, Pos - 8)
            Case ColKind.Decimal
                If c.TdsType = &H6A OrElse c.TdsType = &H6C Then
                    Dim positive = B() = 1
                    Dim mag = Bytes(len - 1)
                    ReDim Preserve mag(15)
                    Dim d As New Decimal(BitConverter.ToInt32(mag, 0), BitConverter.ToInt32(mag, 4), BitConverter.ToInt32(mag, 8), Not positive, c.Scale)
                    Return d
                End If
                If len = 4 Then Return CDec(I32()) / 10000D
                Dim hi = CLng(I32()), lo = CLng(CUInt(I32() And &HFFFFFFFFL))
                Return CDec((hi << 32) Or lo) / 10000D
            Case ColKind.DateTime
                Select Case c.TdsType
                    Case &H3A, &H3D, &H6F
                        If len = 4 Then
                            Dim d4 = U16(), m4 = U16()
                            Return New Date(1900, 1, 1).AddDays(d4).AddMinutes(m4)
                        End If
                        Dim days = I32(), ticks = CLng(CUInt(I32() And &HFFFFFFFFL))
                        Return New Date(1900, 1, 1).AddDays(days).AddMilliseconds(Math.Round(ticks * 10 / 3.0))
                    Case &H28
                        Return New Date(1, 1, 1).AddDays(Read3())
                    Case Else
                        Dim timeLen = len - If(c.TdsType = &H29, 0, 3) - If(c.TdsType = &H2B, 2, 0)
                        Dim t As Long = 0
                        For k = 0 To timeLen - 1 : t = t Or (CLng(B()) << (8 * k)) : Next
                        t *= CLng(Math.Pow(10, 7 - c.Scale))
                        If c.TdsType = &H29 Then Return New Date(1, 1, 1).AddTicks(t)
                        Dim d = New Date(1, 1, 1).AddDays(Read3()).AddTicks(t)
                        If c.TdsType = &H2B Then
                            Dim offset = CShort(U16() - If(Data(Pos - 1) >= &H80, 65536, 0))
                            d = d.AddMinutes(offset)
                        End If
                        Return d
                End Select
            Case ColKind.Guid
                Return New Guid(Bytes(16))
        End Select
        Return DBNull.Value
    End Function

    Private Function Read3() As Integer
        Return B() Or (B() << 8) Or (B() << 16)
    End Function

    Private Function PlpValue(c As SqlColumn) As Object
        Dim total = I64()
        If total = -1 Then Return DBNull.Value
        Dim ms As New MemoryStream()
        Do
            Dim n = I32()
            If n = 0 Then Exit Do
            ms.Write(Data, Pos, n) : Pos += n
        Loop
        Return Decode(c, ms.ToArray())
    End Function

    Private Function Decode(c As SqlColumn, b As Byte()) As Object
        Select Case c.Kind
            Case ColKind.Binary : Return b
            ' ANSI text is decoded as code page 1252 (or Latin-1) whatever its collation, while
            ' SQL Server uses the code page of the value's collation.
            Case ColKind.AnsiText : Return Ansi.GetString(b)
            Case Else : Return Encoding.Unicode.GetString(b)
        End Select
    End Function
End Class

''' <summary>The fields of a LOGIN7 request that the stand-in uses.</summary>
Public Class Login7
    Public UserName As String = ""
    Public Password As String = ""
    Public Database As String = ""
    Public PacketSize As Integer = 4096
    Public Integrated As Boolean

    Public Shared Function Parse(d As Byte()) As Login7
        Dim l As New Login7()
        l.PacketSize = BitConverter.ToInt32(d, 8)
        ' The integrated-security flag is only recorded, and no SSPI exchange follows. Apart from
        ' that flag, only packet size, user, password and database are read, while SQL Server also
        ' checks the requested TDS version and other LOGIN7 fields.
        l.Integrated = (d(25) And &H80) <> 0
        l.UserName = Field(d, 40)
        Dim po = BitConverter.ToUInt16(d, 44), pn = BitConverter.ToUInt16(d, 46) * 2
        Dim pw(pn - 1) As Byte
        For i = 0 To pn - 1
            Dim x = d(po + i) Xor &HA5
            pw(i) = CByte(((x And &HF) << 4) Or (x >> 4))
        Next
        l.Password = Encoding.Unicode.GetString(pw)
        l.Database = Field(d, 68)
        Return l
    End Function

    Private Shared Function Field(d As Byte(), at As Integer) As String
        Dim o = BitConverter.ToUInt16(d, at), n = BitConverter.ToUInt16(d, at + 2)
        Return Encoding.Unicode.GetString(d, o, n * 2)
    End Function
End Class

Public Module TdsIo
    Public Const MsgSqlBatch As Byte = 1
    Public Const MsgRpc As Byte = 3
    Public Const MsgReply As Byte = 4
    Public Const MsgAttention As Byte = 6
    Public Const MsgBulkLoad As Byte = 7
    Public Const MsgTransaction As Byte = 14
    Public Const MsgLogin7 As Byte = 16
    Public Const MsgPrelogin As Byte = 18

    ''' <summary>Reads one whole message (all its packets); Nothing when the client has gone.</summary>
    Public Function ReadMessage(s As Stream) As TdsMessage
        Dim body As New MemoryStream()
        Dim header(7) As Byte
        Dim msg As TdsMessage = Nothing
        Do
            If Not ReadExactly(s, header, 8) Then Return Nothing
            If msg Is Nothing Then msg = New TdsMessage() With {.Type = header(0), .Status = header(1)}
            Dim length = header(2) * 256 + header(3) - 8
            If length > 0 Then
                Dim part(length - 1) As Byte
                If Not ReadExactly(s, part, length) Then Return Nothing
                body.Write(part, 0, length)
            End If
            If (header(1) And 1) <> 0 Then Exit Do
        Loop
        msg.Data = body.ToArray()
        Return msg
    End Function

    Private Function ReadExactly(s As Stream, buf As Byte(), n As Integer) As Boolean
        Dim got = 0
        While got < n
            Dim r = s.Read(buf, got, n - got)
            If r <= 0 Then Return False
            got += r
        End While
        Return True
    End Function

    ''' <summary>The PRELOGIN answer: version 11.0, encryption not supported, no instance, no MARS.</summary>
    Public Function PreloginReply() As Byte()
        Dim w As New TdsWriter()
        Dim dataStart = 5 * 5 + 1
        Dim options = {New Integer() {0, 6}, New Integer() {1, 1}, New Integer() {2, 1}, New Integer() {3, 0}, New Integer() {4, 1}}
        Dim offset = dataStart
        For Each o In options
            w.B(o(0)) : w.B(offset >> 8) : w.B(offset) : w.B(0) : w.B(o(1))
            offset += o(1)
        Next
        w.B(&HFF)
        w.Bytes(New Byte() {11, 0, 0, 0, 0, 0})
        w.B(2)
        w.B(0)
        w.B(0)
        Return w.Buffer.ToArray()
    End Function
End Module
