' A stand-in for SQL Server, which can't be had here. It speaks TDS 7.4 to the pages'
' System.Data.SqlClient and hands each call on to PostgreSQL:
'   a stored procedure call  X(@A, @B OUTPUT)  runs  SELECT * FROM dbo.x(a => $1)  with the input
'   parameters only, passed untyped so PostgreSQL resolves them against the function; output
'   parameters are filled by name from the one returned row; without output parameters the rows
'   come back as a result set. sp_executesql turns each @Name into its $n; a plain batch runs as is.
' One PostgreSQL connection per client connection, with search_path = dbo.
' Settings: argument 1 or RX_LISTEN (address:port, default 127.0.0.1:1433),
'           argument 2 or RX_PG (the PostgreSQL connection string).

Module Program
    Public PgConnString As String
    Public Cp1252 As Encoding

    Sub Main(args As String())
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Cp1252 = Encoding.GetEncoding(1252)
        Dim listen As String = If(args.Length > 0, args(0), If(Environment.GetEnvironmentVariable("RX_LISTEN"), "127.0.0.1:1433"))
        PgConnString = If(args.Length > 1, args(1), If(Environment.GetEnvironmentVariable("RX_PG"),
            "Host=127.0.0.1;Port=5432;Username=requestxpress;Password=requestxpress;Database=requestXpress"))
        ' A backend is a client connection (pg_backend_pid() is its @@SPID): never hand one on to another.
        PgConnString &= ";Pooling=false"
        Dim i = listen.LastIndexOf(":"c)
        Dim server As New TcpListener(IPAddress.Parse(listen.Substring(0, i)), CInt(listen.Substring(i + 1)))
        server.Start()
        Console.WriteLine("SQL Server stand-in listening on " & listen)
        Do
            Dim client = server.AcceptTcpClient()
            Dim t As New Thread(Sub() Call New Session().Run(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub
End Module

' The TYPE_INFO of a parameter or column: type byte, length, scale, and its bytes as sent.
Class TypeInfo
    Public T As Integer, Len As Integer, Scale As Integer, Raw As Byte()
    Sub New(t As Integer, len As Integer, ParamArray raw As Byte())
        Me.T = t : Me.Len = len : Me.Raw = raw
    End Sub
    ReadOnly Property IsPlp As Boolean
        Get
            Return Len = &HFFFF AndAlso (T = &HA7 OrElse T = &HAF OrElse T = &HE7 OrElse T = &HEF OrElse T = &HA5 OrElse T = &HAD)
        End Get
    End Property
End Class

Class Param
    Public Name As String, Status As Integer, Type As TypeInfo, Value As Object, Ordinal As Integer
End Class

Class Session
    Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}   ' SQL_Latin1_General_CP1_CI_AS
    Shared ReadOnly Day0 As New DateTime(1900, 1, 1)
    Dim Net As NetworkStream
    Dim Pg As NpgsqlConnection
    Dim Out As New MemoryStream()
    Dim W As New BinaryWriter(Out)
    Dim PacketId As Integer

    Sub Run(client As TcpClient)
        Try
            Net = client.GetStream()
            Do
                Dim type As Integer
                Dim msg = ReadMessage(type)
                If msg Is Nothing Then Exit Do
                Try
                    Select Case type
                        Case &H12 : PreLogin()
                        Case &H10 : Login(msg)
                        Case &H1 : Batch(msg)
                        Case &H3 : Rpc(msg)
                        ' An attention is only answered with a DONE carrying the attention bit;
                        ' each request has already finished before the next message is read, so
                        ' there is nothing to cancel.
                        Case &H6 : Done(&HFD, &H20, 0, 0)
                        Case Else : Throw New NotSupportedException("TDS message type 0x" & Hex(type) & " is not supported")
                    End Select
                Catch ex As Exception
                    ' Whatever this request wrote is dropped: the client gets the error alone.
                    Out.SetLength(0)
                    Dim pgEx = TryCast(ex, PostgresException)
                    ErrorToken(If(pgEx IsNot Nothing, pgEx.MessageText, ex.Message))
                    Done(&HFD, &H2, 0, 0)
                End Try
                Flush()
                If type = &H10 AndAlso Pg Is Nothing Then Exit Do
            Loop
        Catch ex As Exception
            Console.Error.WriteLine("SQL Server stand-in: " & ex.Message)
        Finally
            client.Close()
            If Pg IsNot Nothing Then Pg.Dispose()
        End Try
    End Sub

    ' ---- packets ----

    Function ReadMessage(ByRef type As Integer) As Byte()
        Dim body As New MemoryStream(), h(7) As Byte
        Do
            If Not ReadFull(h) Then Return Nothing
            type = h(0)
            Dim b(h(2) * 256 + h(3) - 9) As Byte
            If Not ReadFull(b) Then Return Nothing
            body.Write(b, 0, b.Length)
            ' Status bit 0x01 ends the message; 0x08 (reset connection) is ignored.
            If (h(1) And 1) <> 0 Then Return body.ToArray()
        Loop
    End Function

    Function ReadFull(b As Byte()) As Boolean
        Dim n = 0
        While n < b.Length
            Dim k = Net.Read(b, n, b.Length - n)
            If k = 0 Then Return False
            n += k
        End While
        Return True
    End Function

    Sub Flush()
        Dim data = Out.ToArray(), pos = 0
        Do
            Dim n = Math.Min(4088, data.Length - pos)
            Dim last = pos + n >= data.Length
            PacketId = (PacketId + 1) And 255
            ' Packets carry at most 4088 bytes of data plus the 8-byte header, whatever packet
            ' size the client asked for at login, unlike SQL Server, which uses the agreed packet
            ' size.
            Dim h As Byte() = {4, If(last, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, PacketId, 0}
            Net.Write(h, 0, 8)
            Net.Write(data, pos, n)
            pos += n
        Loop Until pos >= data.Length
        Out.SetLength(0)
    End Sub

    ' ---- writing tokens ----

    Sub B(x As Integer)
        W.Write(CByte(x And 255))
    End Sub
    Sub U2(x As Integer)
        W.Write(CUShort(x And &HFFFF))
    End Sub
    Sub BVar(s As String)
        B(s.Length) : W.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    ' Starts a token with a USHORT length; EndLen fills it in.
    Function BeginLen(token As Integer) As Long
        B(token) : U2(0)
        Return Out.Position
    End Function
    Sub EndLen(start As Long)
        Dim p = Out.Position
        Out.Position = start - 2 : U2(CInt(p - start)) : Out.Position = p
    End Sub

    Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        B(token) : U2(status) : U2(curCmd) : W.Write(count)
    End Sub

    Sub ErrorToken(text As String)
        If text.Length > 4000 Then text = text.Substring(0, 4000)
        Dim p = BeginLen(&HAA)
        W.Write(50000) : B(1) : B(16)
        U2(text.Length) : W.Write(Encoding.Unicode.GetBytes(text))
        BVar("") : BVar("") : W.Write(0)
        EndLen(p)
    End Sub

    ' ---- login ----

    Sub PreLogin()
        ' VERSION, ENCRYPTION = NOT_SUP, INSTOPT, MARS; offsets count from the start of the message.
        Dim opts As Integer(,) = {{0, 21, 6}, {1, 27, 1}, {2, 28, 1}, {4, 29, 1}}
        For i = 0 To 3
            B(opts(i, 0)) : B(0) : B(opts(i, 1)) : B(0) : B(opts(i, 2))
        Next
        B(&HFF)
        W.Write(New Byte() {11, 0, 12, 56, 0, 0, 2, 0, 0})
    End Sub

    ''' <summary>
    ''' Only the database name is read from the login record; the user name and password are never
    ''' checked, so any login succeeds once PostgreSQL connects, unlike SQL Server, which rejects
    ''' wrong credentials.
    ''' </summary>
    Sub Login(msg As Byte())
        Dim dbOffset = BitConverter.ToUInt16(msg, 68), dbLen = BitConverter.ToUInt16(msg, 70)
        Dim db = Encoding.Unicode.GetString(msg, dbOffset, dbLen * 2)
        Try
            Pg = New NpgsqlConnection(PgConnString)
            Pg.Open()
            Using cmd As New NpgsqlCommand("SET search_path = dbo", Pg)
                cmd.ExecuteNonQuery()
            End Using
        Catch
            Pg = Nothing
            Throw
        End Try
        If db = "" Then db = Pg.Database
        ' The requested database is only echoed back; queries still run in the PostgreSQL database
        ' named in the connection string.
        Dim p = BeginLen(&HE3) : B(1) : BVar(db) : BVar("") : EndLen(p)                    ' database
        p = BeginLen(&HE3) : B(7) : B(5) : W.Write(Collation) : B(0) : EndLen(p)          ' collation
        p = BeginLen(&HAD) : B(1) : W.Write(New Byte() {&H74, 0, 0, 4})                   ' LOGINACK
        BVar("Microsoft SQL Server") : W.Write(New Byte() {11, 0, 12, 56}) : EndLen(p)
        ' The feature-extension acknowledgement holds only its terminator, so none of the features
        ' the client asked for is acknowledged.
        If (msg(27) And &H10) <> 0 Then B(&HAE) : B(&HFF)                                ' FEATUREEXTACK
        Done(&HFD, 0, 0, 0)
    End Sub

    ' ---- requests ----

    Sub Batch(msg As Byte())
        Dim skip = BitConverter.ToInt32(msg, 0)
        Dim sql = Encoding.Unicode.GetString(msg, skip, msg.Length - skip)
        Execute(sql, New List(Of Param)(), &HFD)
        Done(&HFD, 0, 0, 0)
    End Sub

    Sub Rpc(msg As Byte())
        Dim r As New BinaryReader(New MemoryStream(msg))
        r.ReadBytes(r.ReadInt32() - 4)                                  ' ALL_HEADERS
        Do While r.BaseStream.Position < msg.Length
            Dim n = r.ReadUInt16(), name As String = Nothing, id = 0
            If n = &HFFFF Then id = r.ReadUInt16() Else name = Str(r, n)
            r.ReadUInt16()                                              ' option flags
            Dim ps As New List(Of Param)
            Do While r.BaseStream.Position < msg.Length
                Dim c = msg(r.BaseStream.Position)
                If c = &HFF OrElse c = &H80 OrElse c = &HFE Then r.ReadByte() : Exit Do
                Dim p As New Param With {.Name = Str(r, r.ReadByte()), .Ordinal = ps.Count}
                p.Status = r.ReadByte()
                p.Type = ReadType(r)
                p.Value = ReadValue(r, p.Type)
                If (p.Status And 2) <> 0 Then p.Value = Nothing
                ps.Add(p)
            Loop
            If id = 10 Then
                ExecuteSql(ps)
            ElseIf name IsNot Nothing Then
                CallProcedure(name, ps)
            Else
                ' Only procedure id 10 is served by id; other ids that SQL Server accepts, such as
                ' sp_prepexec, fail here.
                Throw New NotSupportedException("procedure id " & id & " is not supported")
            End If
        Loop
    End Sub

    Shared Function Str(r As BinaryReader, chars As Integer) As String
        Return Encoding.Unicode.GetString(r.ReadBytes(chars * 2))
    End Function

    ' sp_executesql: @stmt, @params, then the values; each @Name in the text becomes its $n.
    Sub ExecuteSql(ps As List(Of Param))
        Dim values = ps.Skip(2).ToList()
        Dim sql = Regex.Replace(CStr(ps(0).Value), "@@?\w+",
            Function(m)
                Dim i = values.FindIndex(Function(p) String.Equals(p.Name, m.Value, StringComparison.OrdinalIgnoreCase))
                Return If(i < 0, m.Value, "$" & (i + 1))
            End Function)
        Execute(sql, values, &HFF)
        W.Write(CByte(&H79)) : W.Write(0)                               ' RETURNSTATUS 0
        Done(&HFE, 0, 0, 0)
    End Sub

    Sub CallProcedure(name As String, ps As List(Of Param))
        name = name.Replace("[", "").Replace("]", "")
        If name.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase) Then name = name.Substring(4)
        Dim inputs = ps.Where(Function(p) (p.Status And 1) = 0).ToList()
        Dim outputs = ps.Where(Function(p) (p.Status And 1) <> 0).ToList()
        Dim args = inputs.Select(Function(p, i) """" & p.Name.TrimStart("@"c).ToLowerInvariant() & """ => $" & (i + 1))
        Dim sql = "SELECT * FROM dbo.""" & name.ToLowerInvariant() & """(" & String.Join(", ", args) & ")"
        If outputs.Count = 0 Then
            Execute(sql, inputs, &HFF)
            ' The return status is always 0, here and on the output-parameter path, unlike SQL
            ' Server, which returns the procedure's RETURN value.
            W.Write(CByte(&H79)) : W.Write(0)
        Else
            Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Using cmd = Command(sql, inputs), rd = cmd.ExecuteReader()
                If rd.Read() Then
                    For i = 0 To rd.FieldCount - 1
                        If rd.GetDataTypeName(i) <> "void" Then row(rd.GetName(i)) = rd.GetValue(i)
                    Next
                End If
            End Using
            W.Write(CByte(&H79)) : W.Write(0)
            For Each p In outputs
                Dim v As Object = Nothing
                If Not row.TryGetValue(p.Name.TrimStart("@"c), v) AndAlso outputs.Count = 1 AndAlso row.Count = 1 Then v = row.Values.First()
                B(&HAC) : U2(p.Ordinal) : BVar(p.Name) : B(1) : W.Write(0) : U2(0)
                W.Write(p.Type.Raw)
                WriteValue(p.Type, v)
            Next
        End If
        Done(&HFE, 0, 0, 0)
    End Sub

    Function Command(sql As String, values As List(Of Param)) As NpgsqlCommand
        Dim cmd As New NpgsqlCommand(sql, Pg)
        For Each p In values
            Dim v = p.Value
            Dim np As New NpgsqlParameter()
            If TypeOf v Is Byte() Then
                np.NpgsqlDbType = NpgsqlDbType.Bytea : np.Value = v
            Else
                np.NpgsqlDbType = NpgsqlDbType.Unknown
                If v Is Nothing Then
                    np.Value = DBNull.Value
                ElseIf TypeOf v Is DateTime Then
                    np.Value = CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff")
                ElseIf TypeOf v Is Boolean Then
                    np.Value = If(CBool(v), "true", "false")
                ElseIf TypeOf v Is Double Then
                    np.Value = CDbl(v).ToString("R")
                Else
                    np.Value = Convert.ToString(v)
                End If
            End If
            cmd.Parameters.Add(np)
        Next
        Return cmd
    End Function

    ' Runs sql and sends each result set (COLMETADATA, ROWs, then doneToken with the count).
    Sub Execute(sql As String, values As List(Of Param), doneToken As Integer)
        Using cmd = Command(sql, values), rd = cmd.ExecuteReader()
            Do
                If rd.FieldCount > 0 AndAlso Not (rd.FieldCount = 1 AndAlso rd.GetDataTypeName(0) = "void") Then
                    Dim types(rd.FieldCount - 1) As TypeInfo
                    B(&H81) : U2(rd.FieldCount)
                    For i = 0 To rd.FieldCount - 1
                        types(i) = ColumnType(rd.GetFieldType(i))
                        ' Every column is sent with user type 0 and marked nullable, whatever
                        ' PostgreSQL reports about the column.
                        W.Write(0) : U2(1) : W.Write(types(i).Raw)
                        Dim n = rd.GetName(i)
                        BVar(If(n.Length > 128, n.Substring(0, 128), n))
                    Next
                    Dim count = 0L
                    Dim row(rd.FieldCount - 1) As Object
                    While rd.Read()
                        rd.GetValues(row)
                        B(&HD1)
                        For i = 0 To row.Length - 1
                            WriteValue(types(i), row(i))
                        Next
                        count += 1
                    End While
                    Done(doneToken, &H11, &HC1, count)
                End If
            Loop While rd.NextResult()
            If rd.RecordsAffected >= 0 Then Done(doneToken, &H11, 0, rd.RecordsAffected)
        End Using
    End Sub

    Shared Function ColumnType(t As Type) As TypeInfo
        If t Is GetType(Short) Then Return New TypeInfo(&H26, 2, &H26, 2)
        If t Is GetType(Integer) Then Return New TypeInfo(&H26, 4, &H26, 4)
        If t Is GetType(Long) Then Return New TypeInfo(&H26, 8, &H26, 8)
        If t Is GetType(Boolean) Then Return New TypeInfo(&H68, 1, &H68, 1)
        If t Is GetType(DateTime) OrElse t Is GetType(DateOnly) Then Return New TypeInfo(&H6F, 8, &H6F, 8)
        ' Single, Double and Decimal columns all go out as 8-byte floats, where SQL Server sends
        ' real as 4 bytes and decimal as DECIMALN; any type not listed here, text included, goes
        ' out as nvarchar(max).
        If t Is GetType(Double) OrElse t Is GetType(Single) OrElse t Is GetType(Decimal) Then Return New TypeInfo(&H6D, 8, &H6D, 8)
        If t Is GetType(Byte()) Then Return New TypeInfo(&HA5, &HFFFF, &HA5, &HFF, &HFF)
        Return New TypeInfo(&HE7, &HFFFF, &HE7, &HFF, &HFF, Collation(0), Collation(1), Collation(2), Collation(3), Collation(4))
    End Function

    ' ---- values ----

    Shared Function ReadType(r As BinaryReader) As TypeInfo
        Dim start = r.BaseStream.Position
        Dim ti As New TypeInfo(r.ReadByte(), 0)
        Select Case ti.T
            Case &H26, &H68, &H6D, &H6F, &H24 : ti.Len = r.ReadByte()      ' INTN BITN FLTN DATETIMN GUID
            Case &H6A, &H6C : ti.Len = r.ReadByte() : r.ReadByte() : ti.Scale = r.ReadByte()   ' DECIMALN NUMERICN
            Case &HA7, &HAF, &HE7, &HEF : ti.Len = r.ReadUInt16() : r.ReadBytes(5)   ' varchar char nvarchar nchar
            Case &HA5, &HAD : ti.Len = r.ReadUInt16()                       ' varbinary binary
            Case &H23, &H63 : ti.Len = r.ReadInt32() : r.ReadBytes(5)       ' text ntext
            Case &H22 : ti.Len = r.ReadInt32()                              ' image
            Case Else : Throw New NotSupportedException("parameter type 0x" & Hex(ti.T) & " is not supported")
        End Select
        Dim p = r.BaseStream.Position
        r.BaseStream.Position = start
        ti.Raw = r.ReadBytes(CInt(p - start))
        Return ti
    End Function

    Shared Function ReadValue(r As BinaryReader, ti As TypeInfo) As Object
        Dim b As Byte()
        Select Case ti.T
            Case &H23, &H63, &H22
                Dim n = r.ReadInt32()
                If n = -1 Then Return Nothing
                b = r.ReadBytes(n)
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD
                If ti.IsPlp Then
                    If r.ReadUInt64() = UInt64.MaxValue Then Return Nothing
                    Dim ms As New MemoryStream()
                    Do
                        Dim n = r.ReadInt32()
                        If n = 0 Then Exit Do
                        ms.Write(r.ReadBytes(n), 0, n)
                    Loop
                    b = ms.ToArray()
                Else
                    Dim n = r.ReadUInt16()
                    If n = &HFFFF Then Return Nothing
                    b = r.ReadBytes(n)
                End If
            Case Else
                Dim n = r.ReadByte()
                If n = 0 Then Return Nothing
                b = r.ReadBytes(n)
                Select Case ti.T
                    Case &H26
                        Return If(n = 1, CLng(b(0)), If(n = 2, BitConverter.ToInt16(b, 0), If(n = 4, BitConverter.ToInt32(b, 0), BitConverter.ToInt64(b, 0))))
                    Case &H68 : Return b(0) <> 0
                    Case &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                    Case &H6F
                        If n = 4 Then Return Day0.AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                        Return Day0.AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) / 0.3))
                    Case &H24 : Return New Guid(b)
                    Case Else                                                    ' decimal: sign, then the magnitude
                        Dim m(15) As Byte
                        Array.Copy(b, 1, m, 0, n - 1)
                        Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), b(0) = 0, CByte(ti.Scale))
                End Select
        End Select
        Select Case ti.T
            Case &HA7, &HAF, &H23 : Return Cp1252.GetString(b)
            Case &HE7, &HEF, &H63 : Return Encoding.Unicode.GetString(b)
            Case Else : Return b
        End Select
    End Function

    ' Writes v (a PostgreSQL value, or Nothing/DBNull) as a value of the TYPE_INFO ti.
    Sub WriteValue(ti As TypeInfo, v As Object)
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case ti.T
            Case &H26
                If isNull Then B(0) : Return
                Dim x = CLng(v)
                B(ti.Len)
                Select Case ti.Len
                    Case 1 : B(CInt(x))
                    Case 2 : W.Write(CShort(x))
                    Case 4 : W.Write(CInt(x))
                    Case Else : W.Write(x)
                End Select
            Case &H68
                If isNull Then B(0) Else B(1) : B(If(CBool(v), 1, 0))
            Case &H6D
                If isNull Then B(0) : Return
                B(ti.Len)
                If ti.Len = 4 Then W.Write(CSng(v)) Else W.Write(CDbl(v))
            Case &H6F
                If isNull Then B(0) : Return
                Dim d = ToDate(v)
                B(ti.Len)
                If ti.Len = 4 Then
                    Dim minutes = CInt(Math.Round(d.TimeOfDay.TotalMinutes))
                    U2((d.Date - Day0).Days + minutes \ 1440) : U2(minutes Mod 1440)
                Else
                    Dim ticks = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                    W.Write((d.Date - Day0).Days + CInt(ticks \ 25920000)) : W.Write(CInt(ticks Mod 25920000))
                End If
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD
                Dim bytes As Byte() = Nothing
                If Not isNull Then
                    If TypeOf v Is Byte() Then
                        bytes = v
                    Else
                        Dim s = If(TypeOf v Is DateTime OrElse TypeOf v Is DateOnly, ToDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff"), Convert.ToString(v))
                        bytes = If(ti.T = &HE7 OrElse ti.T = &HEF, Encoding.Unicode.GetBytes(s), Cp1252.GetBytes(s))
                    End If
                End If
                If ti.IsPlp Then
                    If isNull Then W.Write(-1L) : Return
                    W.Write(CLng(bytes.Length))
                    If bytes.Length > 0 Then W.Write(bytes.Length) : W.Write(bytes)
                    W.Write(0)
                Else
                    If isNull Then U2(&HFFFF) : Return
                    Dim n = Math.Min(bytes.Length, ti.Len)
                    U2(n) : W.Write(bytes, 0, n)
                End If
            Case Else
                Throw New NotSupportedException("output parameter type 0x" & Hex(ti.T) & " is not supported")
        End Select
    End Sub

    ' timestamp (without time zone) and date come as they are; timestamptz comes as UTC and goes back as local time.
    Shared Function ToDate(v As Object) As DateTime
        If TypeOf v Is DateOnly Then Return CType(v, DateOnly).ToDateTime(TimeOnly.MinValue)
        If TypeOf v Is DateTimeOffset Then Return CType(v, DateTimeOffset).LocalDateTime
        Dim d = CDate(v)
        Return If(d.Kind = DateTimeKind.Utc, d.ToLocalTime(), d)
    End Function
End Class
