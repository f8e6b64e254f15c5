' Stand-in for SQL Server, which can't run here: it speaks the part of TDS 7.4 that Mono's
' SqlClient uses, on loopback, and hands each statement to SQLite. Sign-in is not rebuilt: it
' checks no password. Arguments: port, database file, schema file.
Module TdsServer
    Private DatabaseFile As String
    Private ReadOnly SessionOptions As New Regex("^(\s*set\s+(ansi_nulls|quoted_identifier)\s+on\b)+", RegexOptions.IgnoreCase)
    ' VERSION 15.0.2000, ENCRYPTION not supported, INSTOPT and MARS off.
    Private ReadOnly PreloginAnswer As Byte() = {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, 255, 15, 0, 7, 208, 0, 0, 2, 0, 0}

    Sub Main(args As String())
        DatabaseFile = args(1)
        Using db = Open(), command As New SqliteCommand(File.ReadAllText(args(2)), db)
            command.ExecuteNonQuery()
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Call New Thread(Sub() Serve(client)) With {.IsBackground = True}.Start()
        Loop
    End Sub

    Private Function Open() As SqliteConnection
        Dim db As New SqliteConnection("Data Source=" & DatabaseFile)
        db.Open()
        Return db
    End Function

    Private Sub Serve(client As TcpClient)
        Try
            Using stream = client.GetStream(), db = Open()
                Dim data As Byte() = Nothing
                Do
                    Select Case ReadMessage(stream, data)
                        Case -1 : Exit Do
                        Case &H12 : Send(stream, PreloginAnswer)
                        Case &H10 : Send(stream, LoginAnswer(data))
                        Case 1 : Send(stream, Run(db, Encoding.Unicode.GetString(data, BitConverter.ToInt32(data, 0), data.Length - BitConverter.ToInt32(data, 0)), New List(Of String), New List(Of Object)))
                        Case 3 : Send(stream, Rpc(db, data))
                    End Select
                Loop
            End Using
        Catch ex As IOException
        Finally
            client.Close()
        End Try
    End Sub

    ' Joins the packets of one message; answers its type, or -1 once the client has gone.
    Private Function ReadMessage(stream As Stream, ByRef data As Byte()) As Integer
        Dim body As New MemoryStream, header(7) As Byte
        Do
            If Not ReadFully(stream, header) Then Return -1
            Dim part((CInt(header(2)) << 8 Or header(3)) - 9) As Byte
            If Not ReadFully(stream, part) Then Return -1
            body.Write(part, 0, part.Length)
        Loop Until (header(1) And 1) = 1
        data = body.ToArray()
        Return header(0)
    End Function

    Private Function ReadFully(stream As Stream, buffer As Byte()) As Boolean
        Dim done = 0
        While done < buffer.Length
            Dim count = stream.Read(buffer, done, buffer.Length - done)
            If count = 0 Then Return False
            done += count
        End While
        Return True
    End Function

    ' Sends a reply in packets of at most 4096 bytes, the packet size that the login sets.
    Private Sub Send(stream As Stream, data As Byte())
        Dim offset = 0
        Do
            Dim size = Math.Min(4088, data.Length - offset)
            Dim header As Byte() = {4, If(offset + size = data.Length, 1, 0), (size + 8) >> 8, (size + 8) And 255, 0, 0, 1, 0}
            stream.Write(header, 0, 8)
            stream.Write(data, offset, size)
            offset += size
        Loop While offset < data.Length
    End Sub

    Private Function BVarChar(text As String) As Byte()
        Return New Byte() {text.Length}.Concat(Encoding.Unicode.GetBytes(text)).ToArray()
    End Function

    Private Function Token(kind As Byte, body As IEnumerable(Of Byte)) As Byte()
        Dim bytes = body.ToArray()
        Return New Byte() {kind}.Concat(BitConverter.GetBytes(CUShort(bytes.Length))).Concat(bytes).ToArray()
    End Function

    Private Function Done(status As Integer, count As Long) As Byte()
        Return New Byte() {&HFD}.Concat(BitConverter.GetBytes(CUShort(status))).Concat({0, 0}).Concat(BitConverter.GetBytes(count)).ToArray()
    End Function

    ' ENVCHANGE for the database (named at offset 68 of LOGIN7), the collation and the packet
    ' size, then LOGINACK for TDS 7.4 and DONE.
    Private Function LoginAnswer(login As Byte()) As Byte()
        Dim database = Encoding.Unicode.GetString(login, BitConverter.ToUInt16(login, 68), BitConverter.ToUInt16(login, 70) * 2)
        Return Token(&HE3, New Byte() {1}.Concat(BVarChar(database)).Concat({0})) _
            .Concat(Token(&HE3, {7, 5, 9, 4, 208, 0, 52, 0})) _
            .Concat(Token(&HE3, New Byte() {4}.Concat(BVarChar("4096")).Concat(BVarChar("4096")))) _
            .Concat(Token(&HAD, New Byte() {1, &H74, 0, 0, 4}.Concat(BVarChar("SQL Server stand-in")).Concat({15, 0, 7, 208}))) _
            .Concat(Done(0, 0)).ToArray()
    End Function

    ' An RPC call of sp_executesql: the statement, the parameters' declaration, then each
    ' parameter by its @name.
    Private Function Rpc(db As SqliteConnection, data As Byte()) As Byte()
        Dim reader As New BinaryReader(New MemoryStream(data))
        reader.ReadBytes(reader.ReadInt32() - 4)
        reader.ReadBytes(6)
        Dim names As New List(Of String), values As New List(Of Object)
        While reader.BaseStream.Position < data.Length
            names.Add(Encoding.Unicode.GetString(reader.ReadBytes(reader.ReadByte() * 2)))
            reader.ReadByte()
            values.Add(ReadValue(reader))
        End While
        Return Run(db, values(0), names.Skip(2).ToList(), values.Skip(2).ToList())
    End Function

    ' A parameter's TYPE_INFO and value: nvarchar, int, bigint, bit, varbinary (MAX as PLP).
    Private Function ReadValue(reader As BinaryReader) As Object
        Dim type = reader.ReadByte()
        If type = &H26 OrElse type = &H68 Then
            reader.ReadByte()
            Dim raw = reader.ReadBytes(reader.ReadByte())
            Select Case raw.Length
                Case 0 : Return DBNull.Value
                Case 1 : Return raw(0)
                Case 4 : Return BitConverter.ToInt32(raw, 0)
                Case Else : Return BitConverter.ToInt64(raw, 0)
            End Select
        End If
        Dim maximum = reader.ReadUInt16()
        If type = &HE7 Then reader.ReadBytes(5)
        Dim bytes As Byte() = Nothing
        If maximum = &HFFFF Then
            If reader.ReadUInt64() <> UInt64.MaxValue Then
                Dim chunks As New MemoryStream
                Dim size = reader.ReadInt32()
                While size > 0
                    chunks.Write(reader.ReadBytes(size), 0, size)
                    size = reader.ReadInt32()
                End While
                bytes = chunks.ToArray()
            End If
        Else
            Dim size = reader.ReadUInt16()
            If size <> &HFFFF Then bytes = reader.ReadBytes(size)
        End If
        If bytes Is Nothing Then Return DBNull.Value
        If type = &HE7 Then Return Encoding.Unicode.GetString(bytes)
        Return bytes
    End Function

    ' Runs the statements on SQLite: each result set as COLMETADATA, ROW and DONE, then a closing
    ' DONE with the rows written; a failure as ERROR and DONE.
    Private Function Run(db As SqliteConnection, sql As String, names As List(Of String), values As List(Of Object)) As Byte()
        Dim answer As New List(Of Byte)
        Try
            Using command As New SqliteCommand(SessionOptions.Replace(sql, ""), db)
                For i = 0 To names.Count - 1
                    command.Parameters.AddWithValue(names(i), values(i))
                Next
                Using reader = command.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then answer.AddRange(ResultSet(reader))
                    Loop While reader.NextResult()
                    Return answer.Concat(Done(If(reader.RecordsAffected >= 0, &H10, 0), Math.Max(reader.RecordsAffected, 0))).ToArray()
                End Using
            End Using
        Catch ex As SqliteException
            Dim message = Encoding.Unicode.GetBytes(ex.Message)
            Return Token(&HAA, BitConverter.GetBytes(50000).Concat({1, 16}).Concat(BitConverter.GetBytes(CUShort(message.Length \ 2))).Concat(message).Concat({0, 0, 1, 0, 0, 0})).Concat(Done(2, 0)).ToArray()
        End Try
    End Function

    ' Each column's type is that of its first value that is not NULL: bigint, float, nvarchar(max)
    ' or varbinary(max).
    Private Function ResultSet(reader As SqliteDataReader) As Byte()
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            reader.GetValues(row)
            rows.Add(row)
        End While
        Dim types(reader.FieldCount - 1) As Byte
        Dim answer As New List(Of Byte) From {&H81}
        answer.AddRange(BitConverter.GetBytes(CUShort(reader.FieldCount)))
        For column = 0 To reader.FieldCount - 1
            Dim sample = rows.Select(Function(r) r(column)).FirstOrDefault(Function(v) Not IsDBNull(v))
            types(column) = If(TypeOf sample Is Long, &H26, If(TypeOf sample Is Double, &H6D, If(TypeOf sample Is Byte(), &HA5, &HE7)))
            answer.AddRange({0, 0, 0, 0, 1, 0, types(column)})
            answer.AddRange(If(types(column) = &H26 OrElse types(column) = &H6D, New Byte() {8}, If(types(column) = &HA5, New Byte() {255, 255}, New Byte() {255, 255, 9, 4, 208, 0, 52})))
            answer.AddRange(BVarChar(reader.GetName(column)))
        Next
        For Each row In rows
            answer.Add(&HD1)
            For column = 0 To row.Length - 1
                Dim value = row(column)
                If types(column) = &H26 OrElse types(column) = &H6D Then
                    answer.Add(If(IsDBNull(value), 0, 8))
                    If Not IsDBNull(value) Then answer.AddRange(If(types(column) = &H26, BitConverter.GetBytes(Convert.ToInt64(value)), BitConverter.GetBytes(Convert.ToDouble(value))))
                ElseIf IsDBNull(value) Then
                    answer.AddRange(BitConverter.GetBytes(UInt64.MaxValue))
                Else
                    Dim bytes = If(types(column) = &HA5, DirectCast(value, Byte()), Encoding.Unicode.GetBytes(Convert.ToString(value)))
                    answer.AddRange(BitConverter.GetBytes(CLng(bytes.Length)))
                    If bytes.Length > 0 Then answer.AddRange(BitConverter.GetBytes(bytes.Length).Concat(bytes))
                    answer.AddRange({0, 0, 0, 0})
                End If
            Next
        Next
        Return answer.Concat(Done(&H11, rows.Count)).ToArray()
    End Function
End Module
