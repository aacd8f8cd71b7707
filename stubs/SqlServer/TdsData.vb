' Part of the SQL Server stand-in (stubs/SqlServer): the TDS 7.x tokens and data types that SQL
' Server writes to and reads from its clients, in the little-endian layout of MS-TDS.

''' <summary>
''' Builds the payload of a response message token by token.
''' </summary>
Public Class TdsWriter
    Public Const ErrorToken As Byte = &HAA, InfoToken As Byte = &HAB
    Public Const DoneToken As Byte = &HFD, DoneProcToken As Byte = &HFE, DoneInProcToken As Byte = &HFF
    Public Const DoneMore As Integer = 1, DoneError As Integer = 2, DoneCount As Integer = &H10, DoneAttn As Integer = &H20
    Private Const SelectCommand As Integer = &HC1
    ''' <summary>SQL_Latin1_General_CP1_CI_AS.</summary>
    Private Shared ReadOnly CollationBytes As Byte() = {9, 4, &HD0, 0, &H34}
    Private ReadOnly data As New MemoryStream
    Private lastDone As Long = -1

    Public Function ToArray() As Byte()
        Return data.ToArray()
    End Function

    Public Function PutByte(b As Integer) As TdsWriter
        data.WriteByte(CByte(b And 255))
        Return Me
    End Function

    Public Function PutBytes(bytes As Byte()) As TdsWriter
        data.Write(bytes, 0, bytes.Length)
        Return Me
    End Function

    Public Function PutUShort(value As Integer) As TdsWriter
        Return PutBytes(BitConverter.GetBytes(CUShort(value And &HFFFF)))
    End Function

    Public Function PutInt(value As Integer) As TdsWriter
        Return PutBytes(BitConverter.GetBytes(value))
    End Function

    Public Function PutLong(value As Long) As TdsWriter
        Return PutBytes(BitConverter.GetBytes(value))
    End Function

    ''' <summary>B_VARCHAR: length in characters as one byte, then UCS-2.</summary>
    Public Function PutBVarChar(text As String) As TdsWriter
        Return PutByte(text.Length).PutBytes(Encoding.Unicode.GetBytes(text))
    End Function

    ''' <summary>US_VARCHAR: length in characters as two bytes, then UCS-2.</summary>
    Public Function PutUSVarChar(text As String) As TdsWriter
        Return PutUShort(text.Length).PutBytes(Encoding.Unicode.GetBytes(text))
    End Function

    ''' <summary>ENVCHANGE of a B_VARCHAR value: 1 database, 4 packet size.</summary>
    Public Function EnvChange(type As Byte, newValue As String, oldValue As String) As TdsWriter
        PutByte(&HE3).PutUShort(3 + (newValue.Length + oldValue.Length) * 2)
        Return PutByte(type).PutBVarChar(newValue).PutBVarChar(oldValue)
    End Function

    ''' <summary>ENVCHANGE 7: the SQL collation.</summary>
    Public Function Collation() As TdsWriter
        Return PutByte(&HE3).PutUShort(8).PutByte(7).PutByte(5).PutBytes(CollationBytes).PutByte(0)
    End Function

    ''' <summary>LOGINACK for the SQL_TSQL interface.</summary>
    Public Function LoginAck(tdsVersion As Integer, program As String, programVersion As Byte()) As TdsWriter
        PutByte(&HAD).PutUShort(10 + program.Length * 2).PutByte(1)
        PutBytes(BitConverter.GetBytes(tdsVersion).Reverse().ToArray())
        Return PutBVarChar(program).PutBytes(programVersion)
    End Function

    ''' <summary>ERROR or INFO token.</summary>
    Public Function Message(token As Byte, number As Integer, state As Byte, severity As Byte, text As String) As TdsWriter
        PutByte(token).PutUShort(14 + (text.Length + ServerName.Length) * 2)
        PutInt(number).PutByte(state).PutByte(severity)
        Return PutUSVarChar(text).PutBVarChar(ServerName).PutBVarChar("").PutInt(1)
    End Function

    ''' <summary>DONE, DONEPROC or DONEINPROC.</summary>
    Public Function Done(token As Byte, status As Integer, command As Integer, count As Long) As TdsWriter
        lastDone = data.Length
        Return PutByte(token).PutUShort(status).PutUShort(command).PutLong(count)
    End Function

    ''' <summary>
    ''' Ends a batch's response: the last DONE, if nothing came after it, no longer says more
    ''' follows; else a final DONE is added.
    ''' </summary>
    Public Function Finish() As TdsWriter
        If lastDone >= 0 AndAlso lastDone + 13 = data.Length Then
            Dim bytes As Byte() = data.GetBuffer()
            bytes(lastDone + 1) = bytes(lastDone + 1) And Not CByte(DoneMore)
            Return Me
        End If
        Return Done(DoneToken, 0, 0, 0)
    End Function

    ''' <summary>
    ''' Writes the engine's result items, each result set and row count ended by a DONE of the
    ''' given kind that says more follows. Returns whether an error was among them.
    ''' </summary>
    Public Function Results(items As List(Of Object), doneKind As Byte) As Boolean
        For Each item As Object In items
            If TypeOf item Is ResultSet Then
                PutResultSet(item)
                Done(doneKind, DoneCount Or DoneMore, SelectCommand, item.Rows.Count)
            ElseIf TypeOf item Is InfoMessage Then
                Message(InfoToken, item.Number, 1, 0, item.Message)
            ElseIf TypeOf item Is RowCount Then
                Done(doneKind, DoneCount Or DoneMore, 0, item.Count)
            ElseIf TypeOf item Is SqlError Then
                Message(ErrorToken, item.Number, item.State, item.Severity, item.Message)
                Done(doneKind, DoneError Or DoneMore, 0, 0)
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' COLMETADATA and a ROW per row. Integer is INTN(4), Long INTN(8), String NVARCHAR(4000), or
    ''' NVARCHAR(MAX) when a value is longer than 4000 characters.
    ''' </summary>
    Public Sub PutResultSet(rs As ResultSet)
        Dim count As Integer = rs.Columns.Count
        Dim isMax(count - 1) As Boolean
        PutByte(&H81).PutUShort(count)
        For i As Integer = 0 To count - 1
            Dim type As Type = rs.Columns(i).Type
            Dim column As Integer = i
            PutInt(0).PutUShort(1)
            If type Is GetType(String) Then
                isMax(i) = rs.Rows.Any(Function(row) Not IsNull(row(column)) AndAlso CStr(row(column)).Length > 4000)
                PutByte(&HE7).PutUShort(If(isMax(i), &HFFFF, 8000)).PutBytes(CollationBytes)
            Else
                PutByte(&H26).PutByte(If(type Is GetType(Long), 8, 4))
            End If
            PutBVarChar(rs.Columns(i).Name)
        Next
        For Each row As Object() In rs.Rows
            PutByte(&HD1)
            For i As Integer = 0 To count - 1
                Dim type As Type = rs.Columns(i).Type
                Dim value As Object = row(i)
                If type Is GetType(String) Then
                    Dim bytes As Byte() = If(IsNull(value), Nothing, Encoding.Unicode.GetBytes(CStr(value)))
                    If isMax(i) AndAlso bytes Is Nothing Then
                        PutLong(-1)
                    ElseIf isMax(i) Then
                        PutLong(bytes.Length).PutInt(bytes.Length).PutBytes(bytes).PutInt(0)
                    ElseIf bytes Is Nothing Then
                        PutUShort(&HFFFF)
                    Else
                        PutUShort(bytes.Length).PutBytes(bytes)
                    End If
                ElseIf IsNull(value) Then
                    PutByte(0)
                ElseIf type Is GetType(Long) Then
                    PutByte(8).PutLong(CLng(value))
                Else
                    PutByte(4).PutInt(CInt(value))
                End If
            Next
        Next
    End Sub

    Private Shared Function IsNull(value As Object) As Boolean
        Return value Is Nothing OrElse IsDBNull(value)
    End Function
End Class

''' <summary>
''' Reads the fields of a request message, RPC parameters among them.
''' </summary>
Public Class TdsReader
    Private ReadOnly data As Byte()
    Public Pos As Integer

    Public Sub New(data As Byte())
        Me.data = data
    End Sub

    Public Function ReadByte() As Byte
        Pos += 1
        Return data(Pos - 1)
    End Function

    Public Function ReadBytes(count As Integer) As Byte()
        Dim bytes(count - 1) As Byte
        Array.Copy(data, Pos, bytes, 0, count)
        Pos += count
        Return bytes
    End Function

    Public Function ReadUShort() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(data, Pos - 2)
    End Function

    Public Function ReadInt() As Integer
        Pos += 4
        Return BitConverter.ToInt32(data, Pos - 4)
    End Function

    Public Function ReadLong() As Long
        Pos += 8
        Return BitConverter.ToInt64(data, Pos - 8)
    End Function

    Public Function ReadUnicode(characters As Integer) As String
        Return Encoding.Unicode.GetString(ReadBytes(characters * 2))
    End Function

    ''' <summary>
    ''' Reads a parameter's TYPE_INFO and value. tinyint, smallint, int and bit come back as
    ''' Integer, bigint as Long, character types as String; Nothing is NULL.
    ''' </summary>
    Public Function ReadValue() As Object
        Dim type As Byte = ReadByte()
        Select Case type
            Case &H30, &H32 ' INT1, BIT
                Return CInt(ReadByte())
            Case &H34 ' INT2
                Return CInt(ReadShort())
            Case &H38 ' INT4
                Return ReadInt()
            Case &H7F ' INT8
                Return ReadLong()
            Case &H26, &H68 ' INTN, BITN
                ReadByte()
                Select Case ReadByte()
                    Case 0 : Return Nothing
                    Case 1 : Return CInt(ReadByte())
                    Case 2 : Return CInt(ReadShort())
                    Case 4 : Return ReadInt()
                    Case Else : Return ReadLong()
                End Select
            Case &HE7, &HEF, &HA7, &HAF ' NVARCHAR, NCHAR, BIGVARCHAR, BIGCHAR
                Dim max As Integer = ReadUShort()
                Pos += 5
                Dim bytes As Byte() = If(max = &HFFFF, ReadPlp(), ReadShortBytes())
                Return Decode(bytes, type = &HE7 OrElse type = &HEF)
            Case &H63, &H23 ' NTEXT, TEXT
                ReadInt()
                Pos += 5
                Dim length As Integer = ReadInt()
                Return Decode(If(length = -1, Nothing, ReadBytes(length)), type = &H63)
            Case Else
                Throw New SqlError(8016, "The stand-in does not take parameters of TDS type 0x" & Hex(type) & ".")
        End Select
    End Function

    Public Function ReadShort() As Short
        Pos += 2
        Return BitConverter.ToInt16(data, Pos - 2)
    End Function

    ''' <summary>A USHORT length, 0xFFFF for NULL, then the bytes.</summary>
    Private Function ReadShortBytes() As Byte()
        Dim length As Integer = ReadUShort()
        Return If(length = &HFFFF, Nothing, ReadBytes(length))
    End Function

    ''' <summary>A PLP value: total length (all ones for NULL), then chunks up to a zero length.</summary>
    Private Function ReadPlp() As Byte()
        If ReadLong() = -1 Then Return Nothing
        Dim bytes As New MemoryStream
        Do
            Dim length As Integer = ReadInt()
            If length = 0 Then Return bytes.ToArray()
            bytes.Write(ReadBytes(length), 0, length)
        Loop
    End Function

    Private Shared Function Decode(bytes As Byte(), unicode As Boolean) As String
        If bytes Is Nothing Then Return Nothing
        Return If(unicode, Encoding.Unicode, Encoding.GetEncoding(1252)).GetString(bytes)
    End Function
End Class
