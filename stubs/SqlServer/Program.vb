' Stand-in for Microsoft SQL Server: a small TDS 7.4 server on 127.0.0.1 that hands the SQL on to MariaDB.
' The LOGIN7 user and password log in to MariaDB (sql_mode=MSSQL, so brackets quote names); SQL batches and
' sp_executesql calls run there with their parameters by name; `use [db]` switches database; a leading `dbo.`
' means the current database. Result columns go back as INT, NVARCHAR(MAX) or VARBINARY(MAX).
' Usage: dotnet SqlServer.dll [port (1433)] [MariaDB socket]; sqlserver.sh starts it.
Module Program
    Private Const DoneMore As Integer = &H1, DoneError As Integer = &H2, DoneCount As Integer = &H10
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, 0, &H34}
    Private MariaDbSocket As String

    Sub Main(args As String())
        Dim port = If(args.Length > 0, CInt(args(0)), 1433)
        MariaDbSocket = If(args.Length > 1, args(1), "/tmp/sawrapper-sql/mariadb.sock")
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SqlServer stand-in listening on 127.0.0.1:" & port)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    ' One client connection: PRELOGIN, LOGIN7, then SQL batches, RPCs and attentions until it closes.
    Private Sub Serve(client As TcpClient)
        Dim s = client.GetStream(), packetSize = 4096, db As MySqlConnection = Nothing
        Try
            Do
                Dim type As Integer, body = ReadMessage(s, type)
                Dim ms As New MemoryStream, w As New BinaryWriter(ms)
                Select Case type
                    Case &H12 ' PRELOGIN: version 11.0, encryption not supported, no instance, no MARS
                        w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2, 0, 0})
                    Case &H10
                        db = Login(body, w, packetSize)
                    Case &H1 ' SQL batch, after its ALL_HEADERS
                        Dim skip = BitConverter.ToInt32(body, 0)
                        Execute(w, db, Encoding.Unicode.GetString(body, skip, body.Length - skip), New List(Of MySqlParameter), False)
                    Case &H3
                        Rpc(w, db, body)
                    Case &H6 ' attention: everything was answered already
                        Done(w, &HFD, &H20, 0)
                End Select
                Send(s, ms.ToArray(), packetSize)
                If type = &H10 Then
                    If db Is Nothing Then Exit Do
                    packetSize = BitConverter.ToInt32(body, 8)
                End If
            Loop
        Catch ex As IOException ' the client has gone
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        Finally
            If db IsNot Nothing Then db.Dispose()
            client.Close()
        End Try
    End Sub

    ' Reads one message, joining its packets; type is the first packet's type.
    Private Function ReadMessage(s As Stream, ByRef type As Integer) As Byte()
        Dim body As New MemoryStream, header(7) As Byte
        Do
            s.ReadExactly(header, 0, 8)
            type = header(0)
            Dim data(header(2) * 256 + header(3) - 9) As Byte
            s.ReadExactly(data, 0, data.Length)
            body.Write(data, 0, data.Length)
        Loop Until (header(1) And 1) = 1
        Return body.ToArray()
    End Function

    ' Sends a tabular response, split into packets of the negotiated size.
    Private Sub Send(s As Stream, body As Byte(), packetSize As Integer)
        Dim offset = 0, id = 1
        Do
            Dim n = Math.Min(packetSize - 8, body.Length - offset), length = n + 8
            s.Write(New Byte() {4, CByte(If(offset + n = body.Length, 1, 0)), CByte(length >> 8), CByte(length And 255), 0, 0, CByte(id And 255), 0}, 0, 8)
            s.Write(body, offset, n)
            offset += n
            id += 1
        Loop Until offset = body.Length
        s.Flush()
    End Sub

    ' LOGIN7: logs in to MariaDB with the client's user, password and database; Nothing when refused.
    Private Function Login(body As Byte(), w As BinaryWriter, packetSize As Integer) As MySqlConnection
        Dim field = Function(at As Integer) Encoding.Unicode.GetString(body, BitConverter.ToUInt16(body, at), 2 * BitConverter.ToUInt16(body, at + 2))
        Dim password = body.Skip(BitConverter.ToUInt16(body, 44)).Take(2 * BitConverter.ToUInt16(body, 46)).ToArray()
        For i = 0 To password.Length - 1
            Dim b = password(i) Xor &HA5
            password(i) = CByte(((b >> 4) Or (b << 4)) And 255)
        Next
        Dim user = field(40), database = field(68)
        Dim settings As New MySqlConnectionStringBuilder With {.Server = MariaDbSocket, .ConnectionProtocol = MySqlConnectionProtocol.UnixSocket,
            .UserID = user, .Password = Encoding.Unicode.GetString(password), .Database = database, .Pooling = False, .TreatTinyAsBoolean = False}
        Dim db As New MySqlConnection(settings.ConnectionString)
        Try
            db.Open()
            Dim command As New MySqlCommand("SET sql_mode = 'MSSQL'", db)
            command.ExecuteNonQuery()
        Catch ex As MySqlException
            db.Dispose()
            ' MariaDB's reason is added to the message sent to the client, whereas SQL Server
            ' sends only the login failure and keeps the reason in its own log.
            ErrorToken(w, 18456, "Login failed for user '" & user & "'. " & ex.Message)
            Done(w, &HFD, DoneError, 0)
            Return Nothing
        End Try
        EnvChange(w, 1, database, "")
        ' The collation sent is fixed here, where SQL Server sends the collation of the database
        ' logged in to.
        w.Write(New Byte() {&HE3, 8, 0, 7, 5}) : w.Write(Collation) : w.Write(CByte(0))
        Const ProgramName As String = "SqlServer stand-in"
        w.Write(CByte(&HAD)) : w.Write(CUShort(10 + 2 * ProgramName.Length))
        ' The LOGINACK gives this program's own name, where SQL Server gives "Microsoft SQL
        ' Server".
        w.Write(New Byte() {1, &H74, 0, 0, 4}) : BVarChar(w, ProgramName) : w.Write(New Byte() {11, 0, 0, 0})
        EnvChange(w, 4, BitConverter.ToInt32(body, 8).ToString(), packetSize.ToString())
        Done(w, &HFD, 0, 0)
        Return db
    End Function

    ' RPC sp_executesql: the statement, its parameter declarations, then the parameters by name.
    Private Sub Rpc(w As BinaryWriter, db As MySqlConnection, body As Byte())
        Dim p = BitConverter.ToInt32(body, 0), nameLength = BitConverter.ToUInt16(body, p)
        Dim procedure = If(nameLength = &HFFFF, If(BitConverter.ToUInt16(body, p + 2) = 10, "sp_executesql", "?"), Encoding.Unicode.GetString(body, p + 2, 2 * nameLength))
        p += If(nameLength = &HFFFF, 4, 2 + 2 * nameLength) + 2
        Dim sql As String = Nothing, parameters As New List(Of MySqlParameter)
        Try
            ' SQL Server runs any stored procedure named in an RPC; here every procedure but
            ' sp_executesql is refused with error 50000.
            If Not procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException("Only sp_executesql is served, not " & procedure)
            While p < body.Length
                Dim name = Encoding.Unicode.GetString(body, p + 1, 2 * body(p))
                p += 2 + 2 * body(p)
                Dim value = ReadValue(body, p)
                If sql Is Nothing Then
                    sql = CStr(value)
                ElseIf name <> "" Then
                    parameters.Add(New MySqlParameter(name, value))
                End If
            End While
        Catch ex As Exception
            ErrorToken(w, 50000, ex.Message)
            Done(w, &HFE, DoneError, 0)
            Return
        End Try
        Execute(w, db, sql, parameters, True)
    End Sub

    ' A parameter's TYPE_INFO and value: NVARCHAR or NCHAR, NVARCHAR(MAX) read whole from its chunks.
    Private Function ReadValue(b As Byte(), ByRef p As Integer) As Object
        Dim type = b(p)
        ' SQL Server takes parameters of any of its types; here any type but NVARCHAR or NCHAR
        ' makes the whole RPC fail.
        If type <> &HE7 AndAlso type <> &HEF Then Throw New NotSupportedException("Parameter type 0x" & type.ToString("X2") & " is not served")
        Dim maxLength = BitConverter.ToUInt16(b, p + 1), data As New MemoryStream
        p += 8
        If maxLength = &HFFFF Then
            If BitConverter.ToUInt64(b, p) = ULong.MaxValue Then p += 8 : Return DBNull.Value
            p += 8
            Dim chunk As Integer
            Do
                chunk = BitConverter.ToInt32(b, p)
                data.Write(b, p + 4, chunk)
                p += 4 + chunk
            Loop While chunk > 0
        Else
            Dim length = BitConverter.ToUInt16(b, p)
            p += 2
            If length = &HFFFF Then Return DBNull.Value
            data.Write(b, p, length)
            p += length
        End If
        Return Encoding.Unicode.GetString(data.ToArray())
    End Function

    ' Runs a batch or a statement on MariaDB and writes its results; DONEINPROC and DONEPROC for an RPC.
    Private Sub Execute(w As BinaryWriter, db As MySqlConnection, sql As String, parameters As List(Of MySqlParameter), rpc As Boolean)
        Dim doneToken As Byte = If(rpc, &HFF, &HFD)
        Try
            ' Only a batch that is nothing but one USE statement switches database here; SQL
            ' Server also honours USE inside a longer batch, which here goes to MariaDB as it is.
            Dim use = Regex.Match(sql, "^\s*use\s+\[?([^\]]*?)\]?\s*;?\s*$", RegexOptions.IgnoreCase)
            If use.Success Then
                Dim previous = db.Database
                db.ChangeDatabase(use.Groups(1).Value)
                EnvChange(w, 1, use.Groups(1).Value, previous)
                Done(w, doneToken, DoneMore, 0)
            Else
                Using command As New MySqlCommand(Regex.Replace(sql, "(?<![\w.\]])dbo\.", "", RegexOptions.IgnoreCase), db)
                    command.Parameters.AddRange(parameters.ToArray())
                    Using reader = command.ExecuteReader()
                        Dim affected = 0
                        Do
                            If reader.FieldCount > 0 Then
                                Done(w, doneToken, DoneMore Or DoneCount, WriteRows(w, reader))
                            Else
                                Done(w, doneToken, DoneMore Or DoneCount, Math.Max(reader.RecordsAffected - affected, 0))
                                affected = Math.Max(reader.RecordsAffected, 0)
                            End If
                        Loop While reader.NextResult()
                    End Using
                End Using
            End If
        Catch ex As Exception
            ' Errors carry MariaDB's own error numbers, which are not SQL Server's numbers for the
            ' same faults.
            ErrorToken(w, If(TypeOf ex Is MySqlException, DirectCast(ex, MySqlException).Number, 50000), ex.Message)
            Done(w, doneToken, DoneMore Or DoneError, 0)
        End Try
        Done(w, If(rpc, &HFE, &HFD), 0, 0)
    End Sub

    ' COLMETADATA and ROWs of one result: integers as INT, byte arrays as VARBINARY(MAX), the rest as
    ' NVARCHAR(MAX); NULLs kept. Returns the row count.
    Private Function WriteRows(w As BinaryWriter, reader As MySqlDataReader) As Long
        Dim kinds(reader.FieldCount - 1) As Integer ' 0 INT, 1 VARBINARY(MAX), 2 NVARCHAR(MAX)
        w.Write(CByte(&H81)) : w.Write(CUShort(reader.FieldCount))
        For i = 0 To reader.FieldCount - 1
            Dim fieldType = reader.GetFieldType(i), code = Type.GetTypeCode(fieldType)
            kinds(i) = If(code >= TypeCode.SByte AndAlso code <= TypeCode.UInt64, 0, If(fieldType Is GetType(Byte()), 1, 2))
            ' Every column is marked nullable, where SQL Server marks each column by its real
            ' nullability.
            w.Write(0) : w.Write(CUShort(1)) ' user type, flags: nullable
            If kinds(i) = 0 Then w.Write(New Byte() {&H26, 4})
            If kinds(i) = 1 Then w.Write(New Byte() {&HA5, &HFF, &HFF})
            If kinds(i) = 2 Then w.Write(New Byte() {&HE7, &HFF, &HFF}) : w.Write(Collation)
            BVarChar(w, reader.GetName(i))
        Next
        Dim rows = 0L
        While reader.Read()
            w.Write(CByte(&HD1))
            For i = 0 To reader.FieldCount - 1
                Dim value = reader.GetValue(i)
                If kinds(i) = 0 Then
                    If IsDBNull(value) Then w.Write(CByte(0)) Else w.Write(CByte(4)) : w.Write(Convert.ToInt32(value))
                ElseIf IsDBNull(value) Then
                    w.Write(ULong.MaxValue)
                Else
                    Dim data = If(kinds(i) = 1, DirectCast(value, Byte()), Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture)))
                    w.Write(CLng(data.Length))
                    If data.Length > 0 Then w.Write(data.Length) : w.Write(data)
                    w.Write(0)
                End If
            Next
            rows += 1
        End While
        Return rows
    End Function

    Private Sub BVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length)) : w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Sub EnvChange(w As BinaryWriter, type As Byte, newValue As String, oldValue As String)
        w.Write(CByte(&HE3)) : w.Write(CUShort(3 + 2 * (newValue.Length + oldValue.Length)))
        w.Write(type) : BVarChar(w, newValue) : BVarChar(w, oldValue)
    End Sub

    Private Sub ErrorToken(w As BinaryWriter, number As Integer, message As String)
        w.Write(CByte(&HAA)) : w.Write(CUShort(14 + 2 * message.Length))
        ' Severity is always 16 and state 1 here, where SQL Server sets both for each error.
        w.Write(number) : w.Write(New Byte() {1, 16}) : w.Write(CUShort(message.Length)) : w.Write(Encoding.Unicode.GetBytes(message))
        w.Write(New Byte() {0, 0}) : w.Write(0) ' server name, procedure name, line number
    End Sub

    Private Sub Done(w As BinaryWriter, token As Byte, status As Integer, count As Long)
        w.Write(token) : w.Write(CUShort(status)) : w.Write(CUShort(0)) : w.Write(count)
    End Sub
End Module
