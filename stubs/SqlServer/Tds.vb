' Part of the SQL Server stand-in (stubs/SqlServer): the server side of one TDS 7.x connection,
' standing in for SQL Server's network protocol layer as .NET's SqlClient meets it.

''' <summary>
''' One client connection: PRELOGIN, LOGIN7, then SQL batches, RPCs and attentions until the
''' client closes the socket. Never encrypts.
''' </summary>
Public Class TdsConnection
    Private Const Tabular As Byte = 4
    Private Shared lastSpid As Integer = 50
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly spid As Integer
    Private packetSize As Integer = 4096
    Private session As Session

    Public Sub New(client As TcpClient)
        Me.client = client
        stream = client.GetStream()
        spid = Interlocked.Increment(lastSpid)
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim message As Byte() = ReadMessage(type)
                If message Is Nothing Then Exit Do
                Select Case type
                    Case &H12 : Send(Prelogin())
                    Case &H10 : If Not Login(message) Then Exit Do
                    Case 1 : Send(Batch(message))
                    Case 3 : Send(Rpc(message))
                    Case 6 : Send(New TdsWriter().Done(TdsWriter.DoneToken, TdsWriter.DoneAttn, 0, 0).ToArray())
                    Case Else : Exit Do
                End Select
            Loop
        Catch ex As IOException
            ' The client went away.
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        Finally
            client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the packets of one message and returns its payload; Nothing once the client has closed.
    ''' </summary>
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim payload As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadExactly(header) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadExactly(body) Then Return Nothing
            payload.Write(body, 0, body.Length)
            If (header(1) And 1) <> 0 Then Return payload.ToArray()
        Loop
    End Function

    Private Function ReadExactly(buffer As Byte()) As Boolean
        Dim done As Integer = 0
        While done < buffer.Length
            Dim n As Integer = stream.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ''' <summary>Sends a response message in packets of the negotiated size.</summary>
    Private Sub Send(message As Byte())
        Dim offset As Integer = 0
        Dim packetId As Integer = 1
        Do
            Dim count As Integer = Math.Min(packetSize - 8, message.Length - offset)
            Dim packet(count + 7) As Byte
            packet(0) = Tabular
            packet(1) = If(offset + count = message.Length, 1, 0)
            packet(2) = (count + 8) >> 8
            packet(3) = (count + 8) And 255
            packet(4) = spid >> 8
            packet(5) = spid And 255
            packet(6) = packetId And 255
            Array.Copy(message, offset, packet, 8, count)
            stream.Write(packet, 0, packet.Length)
            offset += count
            packetId += 1
        Loop While offset < message.Length
    End Sub

    ''' <summary>
    ''' PRELOGIN answer: VERSION, ENCRYPTION not supported, INSTOPT matched, THREADID, no MARS.
    ''' The client's own options are not looked at.
    ''' </summary>
    Private Function Prelogin() As Byte()
        Dim v As Version = ProductVersion
        Dim options As Byte()() = {
            New Byte() {v.Major, v.Minor, v.Build >> 8, v.Build And 255, 0, 0},
            New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim w As New TdsWriter
        Dim offset As Integer = options.Length * 5 + 1
        For i As Integer = 0 To options.Length - 1
            w.PutByte(i).PutByte(offset >> 8).PutByte(offset And 255).PutByte(0).PutByte(options(i).Length)
            offset += options(i).Length
        Next
        w.PutByte(&HFF)
        For Each o As Byte() In options
            w.PutBytes(o)
        Next
        Return w.ToArray()
    End Function

    ''' <summary>
    ''' LOGIN7: logs in through the engine. On success answers LOGINACK and the database,
    ''' collation and packet size; on failure the error, and the connection is then closed.
    ''' </summary>
    Private Function Login(message As Byte()) As Boolean
        Dim requestedSize As Integer = BitConverter.ToInt32(message, 8)
        Dim password As Byte() = LoginField(message, 44)
        For i As Integer = 0 To password.Length - 1
            Dim b As Integer = password(i) Xor &HA5
            password(i) = ((b << 4) And &HF0) Or (b >> 4)
        Next
        Dim w As New TdsWriter
        Try
            SyncLock EngineLock
                session = Program.Engine.Login(Encoding.Unicode.GetString(LoginField(message, 40)),
                    Encoding.Unicode.GetString(password), Encoding.Unicode.GetString(LoginField(message, 68)))
            End SyncLock
        Catch ex As SqlError
            w.Message(TdsWriter.ErrorToken, ex.Number, ex.State, ex.Severity, ex.Message)
            Send(w.Done(TdsWriter.DoneToken, TdsWriter.DoneError, 0, 0).ToArray())
            Return False
        End Try
        Dim v As Version = ProductVersion
        w.EnvChange(1, session.Database, "master").Collation()
        w.LoginAck(&H730B0003, "Microsoft SQL Server", New Byte() {v.Major, v.Minor, v.Build >> 8, v.Build And 255})
        If requestedSize > 0 Then w.EnvChange(4, requestedSize.ToString(), packetSize.ToString())
        Send(w.Done(TdsWriter.DoneToken, 0, 0, 0).ToArray())
        If requestedSize > 0 Then packetSize = requestedSize
        Return True
    End Function

    ''' <summary>The bytes of a LOGIN7 variable field whose offset and length (in characters) are at <paramref name="at"/>.</summary>
    Private Function LoginField(message As Byte(), at As Integer) As Byte()
        Dim offset As Integer = BitConverter.ToUInt16(message, at)
        Dim bytes(BitConverter.ToUInt16(message, at + 2) * 2 - 1) As Byte
        Array.Copy(message, offset, bytes, 0, bytes.Length)
        Return bytes
    End Function

    ''' <summary>SQLBatch: ALL_HEADERS, then the text of the batch.</summary>
    Private Function Batch(message As Byte()) As Byte()
        Dim start As Integer = BitConverter.ToInt32(message, 0)
        Dim w As New TdsWriter
        w.Results(Execute(Encoding.Unicode.GetString(message, start, message.Length - start), Nothing), TdsWriter.DoneToken)
        Return w.Finish().ToArray()
    End Function

    ''' <summary>
    ''' RPC: ALL_HEADERS, the procedure by name or by id (10 is sp_executesql), option flags, then
    ''' parameters. sp_executesql runs its @stmt with the parameters after the declaration; any
    ''' other procedure runs as "exec name @p = @p, ..." with all its parameters.
    ''' </summary>
    Private Function Rpc(message As Byte()) As Byte()
        Dim r As New TdsReader(message)
        r.Pos = r.ReadInt()
        Dim nameLength As Integer = r.ReadUShort()
        Dim proc As String
        If nameLength = &HFFFF Then
            Dim id As Integer = r.ReadUShort()
            proc = If(id = 10, "sp_executesql", "procid " & id)
        Else
            proc = r.ReadUnicode(nameLength)
        End If
        r.ReadUShort()
        Dim items As List(Of Object)
        Try
            Dim params As New List(Of KeyValuePair(Of String, Object))
            While r.Pos < message.Length
                Dim name As String = r.ReadUnicode(r.ReadByte())
                r.ReadByte()
                params.Add(New KeyValuePair(Of String, Object)(name, r.ReadValue()))
            End While
            Dim sql As String
            If proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                sql = params(0).Value
                params.RemoveRange(0, Math.Min(2, params.Count))
            Else
                sql = "exec " & proc & " " & String.Join(", ", params.Select(Function(p) p.Key & " = " & p.Key))
            End If
            Dim dictionary As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each p As KeyValuePair(Of String, Object) In params
                dictionary(p.Key) = p.Value
            Next
            items = Execute(sql, dictionary)
        Catch ex As SqlError
            items = New List(Of Object) From {ex}
        End Try
        Dim w As New TdsWriter
        Dim failed As Boolean = w.Results(items, TdsWriter.DoneInProcToken)
        w.PutByte(&H79).PutInt(0)
        Return w.Done(TdsWriter.DoneProcToken, If(failed, TdsWriter.DoneError, 0), 0, 0).ToArray()
    End Function

    ''' <summary>Runs a batch in the engine; an exception it throws becomes the batch's error.</summary>
    Private Function Execute(sql As String, params As IDictionary(Of String, Object)) As List(Of Object)
        Try
            SyncLock EngineLock
                Return Program.Engine.Execute(session, sql, params)
            End SyncLock
        Catch ex As SqlError
            Return New List(Of Object) From {ex}
        Catch ex As Exception
            Console.Error.WriteLine(ex)
            Return New List(Of Object) From {New SqlError(50000, ex.Message)}
        End Try
    End Function
End Class
