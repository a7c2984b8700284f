' Stand-in for Microsoft SQL Server, for this machine only: no SQL Server runs here. It listens on
' 127.0.0.1 at the given port, speaks the part of TDS 7.4 that Mono's SqlClient uses (pre-login,
' login, SQL batches and sp_executesql calls), and hands each statement with its parameters to
' SQLite in the given database file. Start: mono SqlServer.exe <port> <database file>
Module SqlServer
    Private db As SqliteConnection

    Sub Main(ByVal args() As String)
        db = New SqliteConnection("Data Source=" & args(1))
        db.Open()
        ' This stub listens only on loopback and serves every client through one shared SQLite
        ' connection, while SQL Server gives each connection its own session.
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Threading.Thread(Sub() Serve(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim s As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim body As Byte() = ReadMessage(s, type)
                    If body Is Nothing Then Exit Do
                    Dim answer As New MemoryStream
                    Dim w As New BinaryWriter(answer, Encoding.Unicode)
                    Try
                        Select Case type
                            Case &H12 : PreLogin(w)
                            ' The login packet is never read here, so any user name and password
                            ' succeed, while SQL Server checks the credentials and rejects a bad
                            ' login with an error.
                            Case &H10 : Login(w)
                            Case &H1 : Batch(body, w)
                            Case &H3 : Rpc(body, w)
                            Case Else : Throw New NotSupportedException("Message type " & type & " is not supported by the stand-in")
                        End Select
                    Catch ex As Exception When Not TypeOf ex Is IOException
                        Fail(w, ex.Message, If(type = 3, CByte(&HFE), CByte(&HFD)))
                    End Try
                    Send(s, answer.ToArray())
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' A message ends with the packet whose status has bit 0 set.
    Private Function ReadMessage(ByVal s As Stream, ByRef type As Byte) As Byte()
        Dim body As New MemoryStream
        Do
            Dim header As Byte() = ReadExactly(s, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim length As Integer = header(2) * 256 + header(3)
            body.Write(ReadExactly(s, length - 8), 0, length - 8)
            If (header(1) And 1) = 1 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadExactly(ByVal s As Stream, ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = s.Read(buffer, done, count - done)
            If n = 0 Then Return Nothing
            done += n
        End While
        Return buffer
    End Function

    Private Sub Send(ByVal s As Stream, ByVal body As Byte())
        Dim offset As Integer = 0
        Dim id As Byte = 1
        Do
            Dim size As Integer = Math.Min(4088, body.Length - offset)
            Dim last As Boolean = offset + size = body.Length
            Dim header As Byte() = {4, If(last, CByte(1), CByte(0)), CByte((size + 8) \ 256), CByte((size + 8) Mod 256), 0, 0, id, 0}
            s.Write(header, 0, 8)
            s.Write(body, offset, size)
            offset += size
            id = CByte((id + 1) Mod 256)
            If last Then Exit Do
        Loop
        s.Flush()
    End Sub

    Private Sub PreLogin(ByVal w As BinaryWriter)
        ' Option table (token, offset and length big-endian), 0xFF, then the data: VERSION,
        ' ENCRYPTION 2 (not supported), INSTOPT, THREADID (empty) and MARS.
        Dim options As Byte()() = {New Byte() {0}, New Byte() {1}, New Byte() {2}, New Byte() {3}, New Byte() {4}}
        Dim data As Byte()() = {New Byte() {12, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim offset As Integer = options.Length * 5 + 1
        For i As Integer = 0 To options.Length - 1
            w.Write(options(i)(0))
            w.Write(New Byte() {CByte(offset \ 256), CByte(offset Mod 256), 0, CByte(data(i).Length)})
            offset += data(i).Length
        Next
        w.Write(CByte(&HFF))
        For Each d As Byte() In data
            w.Write(d)
        Next
    End Sub

    Private Sub Login(ByVal w As BinaryWriter)
        EnvChange(w, 1, BVarChar("master"), BVarChar("master"))
        EnvChange(w, 7, New Byte() {5, 9, 4, &HD0, 0, &H34}, New Byte() {0})
        EnvChange(w, 4, BVarChar("4096"), BVarChar("4096"))
        Dim name As Byte() = BVarChar("SQLite stand-in")
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + name.Length + 4))
        w.Write(New Byte() {1, &H74, 0, 0, 4})
        w.Write(name)
        w.Write(New Byte() {1, 0, 0, 0})
        Done(w, &HFD, 0, 0, 0)
    End Sub

    Private Sub EnvChange(ByVal w As BinaryWriter, ByVal type As Byte, ByVal newValue As Byte(), ByVal oldValue As Byte())
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + newValue.Length + oldValue.Length))
        w.Write(type)
        w.Write(newValue)
        w.Write(oldValue)
    End Sub

    Private Function BVarChar(ByVal text As String) As Byte()
        Dim bytes As Byte() = Encoding.Unicode.GetBytes(text)
        Dim result(bytes.Length) As Byte
        result(0) = CByte(text.Length)
        bytes.CopyTo(result, 1)
        Return result
    End Function

    Private Sub Done(ByVal w As BinaryWriter, ByVal token As Byte, ByVal status As UShort, ByVal command As UShort, ByVal count As Long)
        w.Write(token)
        w.Write(status)
        w.Write(command)
        w.Write(CULng(Math.Max(0, count)))
    End Sub

    Private Sub Batch(ByVal body As Byte(), ByVal w As BinaryWriter)
        Dim headers As Integer = BitConverter.ToInt32(body, 0)
        ' Apart from the INSERT rewrite, the text goes to SQLite unchanged. T-SQL that SQLite
        ' cannot parse, such as SELECT TOP, fails here with SQLite's message, where SQL Server
        ' would run it.
        Execute(Encoding.Unicode.GetString(body, headers, body.Length - headers), New Dictionary(Of String, Object), w, &HFD)
    End Sub

    ' sp_executesql: the statement, its declarations, then one value per declared name.
    Private Sub Rpc(ByVal body As Byte(), ByVal w As BinaryWriter)
        Dim r As New BinaryReader(New MemoryStream(body), Encoding.Unicode)
        r.BaseStream.Position = r.ReadInt32()
        If r.ReadUInt16() <> &HFFFF OrElse r.ReadUInt16() <> 10 Then Throw New NotSupportedException("Only sp_executesql is supported by the stand-in")
        r.ReadUInt16()
        Dim values As New List(Of Object)
        While r.BaseStream.Position < body.Length
            r.ReadChars(r.ReadByte())
            r.ReadByte()
            values.Add(ReadValue(r))
        End While
        Dim parameters As New Dictionary(Of String, Object)
        If values.Count > 1 Then
            Dim names = RegularExpressions.Regex.Matches(CStr(values(1)), "@\w+")
            For i As Integer = 0 To names.Count - 1
                parameters(names(i).Value) = values(i + 2)
            Next
        End If
        Execute(CStr(values(0)), parameters, w, &HFE)
    End Sub

    ' TYPE_INFO then the value, for the types SqlClient sends: NVARCHAR, VARBINARY and INTN.
    Private Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &HE7, &HA5
                Dim max As Integer = r.ReadUInt16()
                If type = &HE7 Then r.ReadBytes(5)
                Dim bytes As Byte()
                If max = &HFFFF Then
                    bytes = ReadPlp(r)
                Else
                    Dim length As Integer = r.ReadUInt16()
                    bytes = If(length = &HFFFF, Nothing, r.ReadBytes(length))
                End If
                If bytes Is Nothing Then Return DBNull.Value
                If type = &HE7 Then Return Encoding.Unicode.GetString(bytes)
                Return bytes
            Case &H26
                r.ReadByte()
                Select Case r.ReadByte()
                    Case 0 : Return DBNull.Value
                    Case 1 : Return CLng(r.ReadByte())
                    Case 2 : Return CLng(r.ReadInt16())
                    Case 4 : Return CLng(r.ReadInt32())
                    Case Else : Return r.ReadInt64()
                End Select
        End Select
        Throw New NotSupportedException("Parameter type " & type & " is not supported by the stand-in")
    End Function

    Private Function ReadPlp(ByVal r As BinaryReader) As Byte()
        If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
        Dim bytes As New MemoryStream
        Do
            Dim chunk As Integer = r.ReadInt32()
            If chunk = 0 Then Return bytes.ToArray()
            bytes.Write(r.ReadBytes(chunk), 0, chunk)
        Loop
    End Function

    Private Sub Execute(ByVal sql As String, ByVal parameters As Dictionary(Of String, Object), ByVal w As BinaryWriter, ByVal doneToken As Byte)
        ' T-SQL lets INSERT leave out INTO; SQLite does not.
        sql = RegularExpressions.Regex.Replace(sql, "\binsert\s+(?!into\b)", "insert into ", RegularExpressions.RegexOptions.IgnoreCase)
        SyncLock db
            Using cmd As New SqliteCommand(sql, db)
                For Each p In parameters
                    cmd.Parameters.AddWithValue(p.Key, p.Value)
                Next
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    Dim results As Boolean = False
                    Do
                        If reader.FieldCount > 0 Then
                            Dim rows As Integer = Result(reader, w)
                            Done(w, doneToken, &H10, &HC1, rows)
                            results = True
                        End If
                    Loop While reader.NextResult()
                    If Not results Then Done(w, doneToken, &H10, 0, reader.RecordsAffected)
                End Using
            End Using
        End SyncLock
    End Sub

    ' Each column's type is taken from its first non-null value: INTN 8, FLTN 8, VARBINARY(MAX)
    ' or NVARCHAR(MAX).
    Private Function Result(ByVal reader As SqliteDataReader, ByVal w As BinaryWriter) As Integer
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            reader.GetValues(row)
            rows.Add(row)
        End While
        w.Write(CByte(&H81))
        w.Write(CUShort(reader.FieldCount))
        Dim types(reader.FieldCount - 1) As Byte
        For c As Integer = 0 To reader.FieldCount - 1
            types(c) = &HE7
            For Each row As Object() In rows
                If TypeOf row(c) Is Long Or TypeOf row(c) Is Integer Or TypeOf row(c) Is Boolean Then types(c) = &H26 : Exit For
                If TypeOf row(c) Is Double Or TypeOf row(c) Is Single Or TypeOf row(c) Is Decimal Then types(c) = &H6D : Exit For
                If TypeOf row(c) Is Byte() Then types(c) = &HA5 : Exit For
                If Not IsDBNull(row(c)) Then Exit For
            Next
            w.Write(0UI)
            w.Write(CUShort(9))
            w.Write(types(c))
            If types(c) = &H26 Or types(c) = &H6D Then
                w.Write(CByte(8))
            Else
                w.Write(CUShort(&HFFFF))
                If types(c) = &HE7 Then w.Write(New Byte() {9, 4, &HD0, 0, &H34})
            End If
            w.Write(BVarChar(reader.GetName(c)))
        Next
        For Each row As Object() In rows
            w.Write(CByte(&HD1))
            For c As Integer = 0 To row.Length - 1
                Dim v As Object = row(c)
                If types(c) = &H26 Or types(c) = &H6D Then
                    w.Write(If(IsDBNull(v), CByte(0), CByte(8)))
                    If IsDBNull(v) Then Continue For
                    If types(c) = &H26 Then w.Write(Convert.ToInt64(v)) Else w.Write(Convert.ToDouble(v))
                ElseIf IsDBNull(v) Then
                    w.Write(ULong.MaxValue)
                Else
                    Dim bytes As Byte() = If(types(c) = &HA5 AndAlso TypeOf v Is Byte(), DirectCast(v, Byte()), Encoding.Unicode.GetBytes(Convert.ToString(v)))
                    w.Write(CULng(bytes.Length))
                    If bytes.Length > 0 Then
                        w.Write(bytes.Length)
                        w.Write(bytes)
                    End If
                    w.Write(0)
                End If
            Next
        Next
        Return rows.Count
    End Function

    ' An ERROR token then a done token with the error bit: SqlClient throws a SqlException.
    Private Sub Fail(ByVal w As BinaryWriter, ByVal message As String, ByVal doneToken As Byte)
        Dim server As Byte() = BVarChar("stand-in")
        Dim procedure As Byte() = BVarChar("")
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + message.Length * 2 + server.Length + procedure.Length + 4))
        ' This stub reports every failure with the fixed error number 50000, while SQL Server
        ' gives the number of the actual error.
        w.Write(50000)
        w.Write(CByte(1))
        w.Write(CByte(16))
        w.Write(CUShort(message.Length))
        w.Write(Encoding.Unicode.GetBytes(message))
        w.Write(server)
        w.Write(procedure)
        w.Write(0)
        Done(w, doneToken, 2, 0, 0)
    End Sub
End Module
