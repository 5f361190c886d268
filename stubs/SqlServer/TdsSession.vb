''' <summary>
''' Stand-in for Microsoft SQL Server: one client connection. Speaks as much TDS 7.4 as
''' System.Data.SqlClient uses (PRELOGIN without encryption, LOGIN7, SQLBatch, RPC, attention)
''' and runs each batch, sp_executesql statement and procedure call on its own MariaDB connection.
''' </summary>
Public Class TdsSession

    Private Const DONE_MORE As Integer = &H1, DONE_ERROR As Integer = &H2, DONE_COUNT As Integer = &H10, DONE_ATTN As Integer = &H20
    ' Traditional Chinese: LCID 0x0404 (code page 950), case-insensitive.
    Private Shared ReadOnly Collation As Byte() = {&H4, &H4, &H10, 0, 0}

    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _mariaDb As String
    Private _db As MySqlConnection
    Private _packetId As Byte
    Private _buffer As New MemoryStream
    Private _out As New BinaryWriter(_buffer, Encoding.Unicode)

    Public Sub New(ByVal client As TcpClient, ByVal mariaDb As String)
        _client = client
        _client.NoDelay = True
        _stream = client.GetStream()
        _mariaDb = mariaDb
    End Sub

    Public Sub Run()
        Try
            Dim bType As Byte
            Dim data As Byte() = ReadMessage(bType)
            Do While data IsNot Nothing
                Select Case bType
                    Case &H12 : SendPreLogin()
                    Case &H10 : Login(data)
                    Case &H1 : Execute(Encoding.Unicode.GetString(data, BitConverter.ToInt32(data, 0), data.Length - BitConverter.ToInt32(data, 0)), New List(Of KeyValuePair(Of String, Object)), False)
                    Case &H3 : Rpc(data)
                    Case &H6 : WriteDone(&HFD, DONE_ATTN, 0, 0) : Send()
                    ' Any other message type, such as the transaction manager request (14) that
                    ' SqlConnection.BeginTransaction sends, gets an error here, where SQL Server
                    ' would start or end the transaction.
                    Case Else : WriteError(New NotSupportedException("TDS packet type " & bType)) : WriteDone(&HFD, DONE_ERROR, 0, 0) : Send()
                End Select
                data = ReadMessage(bType)
            Loop
        Catch ex As Exception
        Finally
            If _db IsNot Nothing Then _db.Dispose()
            _client.Close()
        End Try
    End Sub

#Region "Packets"

    ' A message may span several packets; the last one carries status bit 1 (end of message).
    Private Function ReadMessage(ByRef bType As Byte) As Byte()
        Dim body As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadExact(header) Then Return Nothing
            bType = header(0)
            Dim payload(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadExact(payload) Then Return Nothing
            body.Write(payload, 0, payload.Length)
            If (header(1) And 1) = 1 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadExact(ByVal data As Byte()) As Boolean
        Dim iRead As Integer = 0
        Do While iRead < data.Length
            Dim n As Integer = _stream.Read(data, iRead, data.Length - iRead)
            If n = 0 Then Return False
            iRead += n
        Loop
        Return True
    End Function

    ' Sends what was written as one reply (type 4), in packets of at most 4096 bytes.
    Private Sub Send()
        Dim payload As Byte() = _buffer.ToArray()
        Dim iOffset As Integer = 0
        Do
            Dim iSize As Integer = Math.Min(4088, payload.Length - iOffset)
            Dim bLast As Byte = If(iOffset + iSize = payload.Length, CByte(1), CByte(0))
            _stream.Write(New Byte() {4, bLast, CByte((iSize + 8) >> 8), CByte((iSize + 8) And 255), 0, 0, _packetId, 0}, 0, 8)
            _stream.Write(payload, iOffset, iSize)
            _packetId = CByte((_packetId + 1) And 255)
            iOffset += iSize
        Loop While iOffset < payload.Length
        _buffer.SetLength(0)
    End Sub

#End Region

#Region "Login"

    ' VERSION 16.0, ENCRYPTION not supported (so no TLS), INSTOPT and MARS off.
    Private Sub SendPreLogin()
        ' Encryption is always answered as not supported, where SQL Server can offer TLS.
        _out.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2, 0, 0})
        Send()
    End Sub

    ''' <summary>
    ''' Only the database name is read; the user name and password are ignored, where SQL Server
    ''' refuses a login it cannot verify.
    ''' </summary>
    Private Sub Login(ByVal data As Byte())
        Dim strDatabase As String = Encoding.Unicode.GetString(data, BitConverter.ToUInt16(data, 68), BitConverter.ToUInt16(data, 70) * 2)
        Try
            Dim builder As New MySqlConnectionStringBuilder(_mariaDb)
            builder.Database = strDatabase
            _db = New MySqlConnection(builder.ConnectionString)
            _db.Open()
        Catch ex As Exception
            WriteError(ex)
            WriteDone(&HFD, DONE_ERROR, 0, 0)
            Send()
            Return
        End Try
        WriteEnvChange(1, strDatabase)
        ' The packet size is always reported as 4096, whatever size the client asked for.
        WriteEnvChange(4, "4096")
        _out.Write(New Byte() {&HE3, 8, 0, 7, 5})
        _out.Write(Collation)
        _out.Write(CByte(0))
        Dim strProgram As String = "Microsoft SQL Server"
        _out.Write(CByte(&HAD))
        _out.Write(CUShort(10 + strProgram.Length * 2))
        _out.Write(New Byte() {1, &H74, 0, 0, 4})
        WriteBVarChar(strProgram)
        _out.Write(New Byte() {16, 0, 0, 0})
        WriteDone(&HFD, 0, 0, 0)
        Send()
    End Sub

    Private Sub WriteEnvChange(ByVal bType As Byte, ByVal strValue As String)
        _out.Write(CByte(&HE3))
        _out.Write(CUShort(3 + strValue.Length * 4))
        _out.Write(bType)
        WriteBVarChar(strValue)
        WriteBVarChar(strValue)
    End Sub

#End Region

#Region "Requests"

    ' RPC: sp_executesql (ProcID 10) runs its statement with its @-named parameters; any other
    ' name is a procedure, called with the parameters in the order they came.
    Private Sub Rpc(ByVal data As Byte())
        Dim iPos As Integer = BitConverter.ToInt32(data, 0)
        Dim iNameLength As Integer = BitConverter.ToUInt16(data, iPos)
        Dim strName As String = "sp_executesql"
        If iNameLength = &HFFFF Then
            If BitConverter.ToUInt16(data, iPos + 2) <> 10 Then strName = "ProcID " & BitConverter.ToUInt16(data, iPos + 2)
            iPos += 4
        Else
            strName = Encoding.Unicode.GetString(data, iPos + 2, iNameLength * 2)
            iPos += 2 + iNameLength * 2
        End If
        iPos += 2
        Dim params As New List(Of KeyValuePair(Of String, Object))
        Try
            Do While iPos < data.Length
                Dim strParam As String = Encoding.Unicode.GetString(data, iPos + 1, data(iPos) * 2)
                iPos += 1 + data(iPos) * 2
                params.Add(New KeyValuePair(Of String, Object)(strParam, ReadValue(data, iPos)))
            Loop
        Catch ex As Exception
            WriteError(ex)
            WriteDone(&HFE, DONE_ERROR, 0, 0)
            Send()
            Return
        End Try

        If strName.ToLower = "sp_executesql" Then
            Dim strSql As String = CStr(params(0).Value)
            params.RemoveRange(0, Math.Min(2, params.Count))
            Execute(strSql, params, True)
        Else
            Dim names As New List(Of String)
            For i As Integer = 0 To params.Count - 1
                names.Add("@p" & i)
                params(i) = New KeyValuePair(Of String, Object)("@p" & i, params(i).Value)
            Next
            ' Parameter names are dropped and values bound by position, where SQL Server matches
            ' @names to the procedure's parameters, so they must come in declaration order.
            Execute("CALL " & strName & "(" & String.Join(",", names) & ")", params, True)
        End If
    End Sub

    ' Runs the SQL on MariaDB and writes each result set, the rows that statements changed and
    ' any error; a procedure call (RPC) ends with RETURNSTATUS and DONEPROC.
    Private Sub Execute(ByVal strSql As String, ByVal params As List(Of KeyValuePair(Of String, Object)), ByVal isRpc As Boolean)
        Dim bDone As Byte = If(isRpc, CByte(&HFF), CByte(&HFD))
        Dim iStatus As Integer = 0
        Try
            Using cmd As New MySqlCommand(strSql, _db)
                For Each p As KeyValuePair(Of String, Object) In params
                    cmd.Parameters.AddWithValue(p.Key, p.Value)
                Next
                Using reader As MySqlDataReader = cmd.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then WriteResult(reader, bDone)
                    Loop While reader.NextResult()
                    If reader.RecordsAffected >= 0 Then WriteDone(bDone, DONE_MORE Or DONE_COUNT, &HC5, reader.RecordsAffected)
                End Using
            End Using
        Catch ex As Exception
            WriteError(ex)
            iStatus = DONE_ERROR
        End Try
        If isRpc Then
            _out.Write(CByte(&H79))
            ' RETURNSTATUS is always 0, where SQL Server sends the procedure's return value.
            _out.Write(0I)
            WriteDone(&HFE, iStatus, 0, 0)
        Else
            WriteDone(&HFD, iStatus, 0, 0)
        End If
        Send()
    End Sub

    ' A parameter's TYPE_INFO and value, as SqlClient sends them.
    Private Function ReadValue(ByVal data As Byte(), ByRef iPos As Integer) As Object
        Dim bType As Byte = data(iPos + 1)
        iPos += 2
        Select Case bType
            Case &HE7, &HEF, &HA7, &HAF     ' NVARCHAR, NCHAR, VARCHAR, CHAR
                Dim enc As Encoding = Encoding.Unicode
                If bType = &HA7 OrElse bType = &HAF Then enc = Encoding.GetEncoding(New CultureInfo(BitConverter.ToInt32(data, iPos + 2) And &HFFFFF).TextInfo.ANSICodePage)
                Dim isPlp As Boolean = BitConverter.ToUInt16(data, iPos) = &HFFFF
                iPos += 7
                Dim bytes As New MemoryStream
                If isPlp Then
                    If BitConverter.ToInt64(data, iPos) = -1 Then iPos += 8 : Return DBNull.Value
                    iPos += 8
                    Do
                        Dim iChunk As Integer = BitConverter.ToInt32(data, iPos)
                        bytes.Write(data, iPos + 4, iChunk)
                        iPos += 4 + iChunk
                        If iChunk = 0 Then Exit Do
                    Loop
                Else
                    Dim iLength As Integer = BitConverter.ToUInt16(data, iPos)
                    iPos += 2
                    If iLength = &HFFFF Then Return DBNull.Value
                    bytes.Write(data, iPos, iLength)
                    iPos += iLength
                End If
                Return enc.GetString(bytes.ToArray())
            Case &H6A, &H6C                 ' DECIMALN, NUMERICN: length, precision, scale
                Dim bPrecision As Byte = data(iPos + 1), bScale As Byte = data(iPos + 2)
                Dim iLength As Integer = data(iPos + 3)
                iPos += 4 + iLength
                If iLength = 0 Then Return DBNull.Value
                Dim mantissa(15) As Byte
                Array.Copy(data, iPos - iLength + 1, mantissa, 0, iLength - 1)
                Dim parts(3) As Integer
                For i As Integer = 0 To 3
                    parts(i) = BitConverter.ToInt32(mantissa, i * 4)
                Next
                Return New SqlDecimal(bPrecision, bScale, data(iPos - iLength) = 1, parts).Value
            Case &H26, &H6D, &H6F, &H68     ' INTN, FLTN, DATETIMN, BITN
                Dim iLength As Integer = data(iPos + 1)
                iPos += 2 + iLength
                Dim iAt As Integer = iPos - iLength
                If iLength = 0 Then Return DBNull.Value
                Select Case bType * 16 + iLength
                    Case &H261 : Return CInt(data(iAt))
                    Case &H262 : Return CInt(BitConverter.ToInt16(data, iAt))
                    Case &H264 : Return BitConverter.ToInt32(data, iAt)
                    Case &H268 : Return BitConverter.ToInt64(data, iAt)
                    Case &H6D4 : Return BitConverter.ToSingle(data, iAt)
                    Case &H6D8 : Return BitConverter.ToDouble(data, iAt)
                    Case &H6F4 : Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(data, iAt)).AddMinutes(BitConverter.ToUInt16(data, iAt + 2))
                    Case &H6F8 : Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(data, iAt)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(data, iAt + 4) / 0.3))
                    Case Else : Return data(iAt) <> 0
                End Select
        End Select
        ' Other parameter types, for example uniqueidentifier, varbinary or datetime2, end the
        ' request with an error, though SQL Server accepts them.
        Throw New NotSupportedException("TDS parameter type 0x" & Hex(bType))
    End Function

#End Region

#Region "Replies"

    ' COLMETADATA, a ROW for each row, then DONE (DONEINPROC in a procedure) with the row count.
    Private Sub WriteResult(ByVal reader As MySqlDataReader, ByVal bDone As Byte)
        Dim schema = reader.GetColumnSchema()
        Dim types(reader.FieldCount - 1) As Byte, scales(reader.FieldCount - 1) As Byte
        _out.Write(CByte(&H81))
        _out.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            _out.Write(0I)
            _out.Write(CUShort(1))
            Select Case Type.GetTypeCode(reader.GetFieldType(i))
                Case TypeCode.Decimal
                    scales(i) = CByte(Math.Min(If(schema(i).NumericScale, 0), 18))
                    types(i) = &H6A
                    ' Decimal columns are always declared with precision 38 and a scale of at most
                    ' 18, not with the column's own precision as SQL Server reports it.
                    _out.Write(New Byte() {&H6A, 17, 38, scales(i)})
                ' Smaller integer types are sent as a 4-byte int, so the client reads Int32 where
                ' SQL Server would give Byte or Int16.
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32
                    types(i) = 4
                    _out.Write(New Byte() {&H26, 4})
                Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64
                    types(i) = 8
                    _out.Write(New Byte() {&H26, 8})
                ' Single is widened to an 8-byte float, so the client reads Double.
                Case TypeCode.Single, TypeCode.Double
                    types(i) = &H6D
                    _out.Write(New Byte() {&H6D, 8})
                Case TypeCode.DateTime
                    types(i) = &H6F
                    _out.Write(New Byte() {&H6F, 8})
                Case TypeCode.Boolean
                    types(i) = &H68
                    _out.Write(New Byte() {&H68, 1})
                Case Else
                    types(i) = &HE7
                    _out.Write(New Byte() {&HE7, &H40, &H1F})
                    _out.Write(Collation)
            End Select
            WriteBVarChar(reader.GetName(i))
        Next

        Dim lngRows As Long = 0
        Do While reader.Read()
            _out.Write(CByte(&HD1))
            For i As Integer = 0 To reader.FieldCount - 1
                Dim value As Object = reader.GetValue(i)
                If IsDBNull(value) Then
                    If types(i) = &HE7 Then _out.Write(UShort.MaxValue) Else _out.Write(CByte(0))
                    Continue For
                End If
                Select Case types(i)
                    Case &H6A
                        Dim dec As SqlDecimal = SqlDecimal.ConvertToPrecScale(New SqlDecimal(CDec(value)), 38, scales(i))
                        _out.Write(New Byte() {17, If(dec.IsPositive, CByte(1), CByte(0))})
                        For Each iPart As Integer In dec.Data
                            _out.Write(iPart)
                        Next
                    Case 4
                        _out.Write(CByte(4))
                        _out.Write(Convert.ToInt32(value))
                    Case 8
                        _out.Write(CByte(8))
                        _out.Write(Convert.ToInt64(value))
                    Case &H6D
                        _out.Write(CByte(8))
                        _out.Write(Convert.ToDouble(value))
                    Case &H6F
                        Dim dt As Date = CDate(value)
                        _out.Write(CByte(8))
                        _out.Write((dt.Date - New Date(1900, 1, 1)).Days)
                        _out.Write(CUInt(Math.Round((dt - dt.Date).TotalMilliseconds * 0.3)))
                    Case &H68
                        _out.Write(CByte(1))
                        _out.Write(If(CBool(value), CByte(1), CByte(0)))
                    Case Else
                        Dim strValue As String = Convert.ToString(value, CultureInfo.InvariantCulture)
                        ' Text over 4000 characters is cut to 4000, where SQL Server sends the
                        ' whole nvarchar(max) value.
                        If strValue.Length > 4000 Then strValue = strValue.Substring(0, 4000)
                        _out.Write(CUShort(strValue.Length * 2))
                        _out.Write(Encoding.Unicode.GetBytes(strValue))
                End Select
            Next
            lngRows += 1
        Loop
        WriteDone(bDone, DONE_MORE Or DONE_COUNT, &HC1, lngRows)
    End Sub

    Private Sub WriteDone(ByVal bToken As Byte, ByVal iStatus As Integer, ByVal iCommand As Integer, ByVal lngCount As Long)
        _out.Write(bToken)
        _out.Write(CUShort(iStatus))
        _out.Write(CUShort(iCommand))
        _out.Write(lngCount)
    End Sub

    ' ERROR, class 16, under the numbers and in the words of a Traditional Chinese SQL Server for
    ' a duplicate key (2627), a foreign key (547) and a NULL in a required column (515).
    Private Sub WriteError(ByVal ex As Exception)
        Dim iNumber As Integer = 50000
        Dim strText As String = ex.Message
        Dim dbEx As MySqlException = TryCast(ex, MySqlException)
        If dbEx IsNot Nothing Then
            iNumber = dbEx.Number
            ' Errors not mapped below keep MariaDB's number and message, and other exceptions go
            ' out as 50000, so only these three match SQL Server's numbers.
            Select Case iNumber
                Case 1062
                    iNumber = 2627
                    strText = "違反 PRIMARY KEY 條件約束。無法在物件中插入重複的索引鍵。" & strText
                Case 1451, 1452
                    Dim m As Match = Regex.Match(strText, "`(\w+)`, CONSTRAINT `\w+` FOREIGN KEY \(`(\w+)`\)")
                    iNumber = 547
                    strText = "陳述式與 FOREIGN KEY 條件約束衝突。衝突發生於資料表 '" & m.Groups(1).Value & "', column '" & m.Groups(2).Value & "'。"
                Case 1048
                    iNumber = 515
                    strText = "無法插入 NULL 值到資料行 '" & Regex.Match(strText, "'(\w+)'").Groups(1).Value & "'；資料行不允許 Null。"
            End Select
        End If
        _out.Write(CByte(&HAA))
        _out.Write(CUShort(14 + strText.Length * 2))
        _out.Write(iNumber)
        _out.Write(New Byte() {1, 16})
        _out.Write(CUShort(strText.Length))
        _out.Write(Encoding.Unicode.GetBytes(strText))
        _out.Write(New Byte() {0, 0})
        ' Server and procedure names are always empty and the line number is always 1.
        _out.Write(1I)
    End Sub

    Private Sub WriteBVarChar(ByVal strValue As String)
        _out.Write(CByte(strValue.Length))
        _out.Write(Encoding.Unicode.GetBytes(strValue))
    End Sub

#End Region

End Class
