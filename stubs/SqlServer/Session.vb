Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Npgsql

''' <summary>One client connection: TDS messages in, PostgreSQL statements out.</summary>
Class Session
    ' Message types (client) and the tabular result type (server).
    Private Const SqlBatch As Byte = 1, Rpc As Byte = 3, Attention As Byte = 6, Login7 As Byte = &H10, TransactionManager As Byte = &HE, PreLogin As Byte = &H12, TabularResult As Byte = 4
    ' Done statuses.
    Private Const DoneMore As Short = 1, DoneError As Short = 2, DoneCount As Short = &H10, DoneAttention As Short = &H20
    Private Shared ReadOnly Utf16 As Encoding = Encoding.Unicode
    ' Latin1_General, case-insensitive; sent with every string column.
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, 0, &H34}
    Private Shared ReadOnly BitColumns As New HashSet(Of String)

    Private ReadOnly m_Client As TcpClient
    Private ReadOnly m_Stream As NetworkStream
    Private ReadOnly m_Messages As New System.Collections.Concurrent.BlockingCollection(Of KeyValuePair(Of Byte, Byte()))
    Private ReadOnly m_Lock As New Object
    Private m_Out As New MemoryStream
    Private m_PacketSize As Integer = 4096
    Private m_Pg As NpgsqlConnection
    Private m_Database As String
    Private m_Tran As NpgsqlTransaction
    Private m_TranId As Long
    Private m_Running As NpgsqlCommand
    Private m_Attention As Boolean
    Private m_Prepared As New Dictionary(Of Integer, String())

    Public Sub New(ByVal client As TcpClient)
        m_Client = client
        m_Stream = client.GetStream()
    End Sub

    Public Sub Run()
        Dim reader As New Thread(AddressOf ReadMessages)
        reader.IsBackground = True
        reader.Start()
        Try
            For Each message As KeyValuePair(Of Byte, Byte()) In m_Messages.GetConsumingEnumerable()
                Handle(message.Key, message.Value)
                ' A lost PostgreSQL connection ends this one too, so the client's pool drops it.
                If m_Client.Client Is Nothing OrElse (m_Pg IsNot Nothing AndAlso m_Pg.State <> Data.ConnectionState.Open) Then Exit For
            Next
        Catch ex As Exception
            Console.Error.WriteLine("Session ended: " & ex.Message)
        Finally
            If m_Pg IsNot Nothing Then m_Pg.Dispose()
            m_Client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads whole messages. An ATTENTION that arrives while a statement runs cancels it at once;
    ''' the reply is sent when the statement has stopped.
    ''' </summary>
    Private Sub ReadMessages()
        Try
            Do
                Dim header(7) As Byte
                Dim data As New MemoryStream
                Dim type As Byte, reset As Boolean = False
                Do
                    ReadExactly(header, 8)
                    type = header(0)
                    If data.Length = 0 Then reset = (header(1) And 8) <> 0
                    Dim body((header(2) * 256 + header(3)) - 9) As Byte
                    ReadExactly(body, body.Length)
                    data.Write(body, 0, body.Length)
                Loop Until (header(1) And 1) <> 0
                If type = Attention Then
                    SyncLock m_Lock
                        If m_Running IsNot Nothing Then
                            m_Attention = True
                            m_Running.Cancel()
                            Continue Do
                        End If
                    End SyncLock
                End If
                If reset Then m_Messages.Add(New KeyValuePair(Of Byte, Byte())(0, Nothing))
                m_Messages.Add(New KeyValuePair(Of Byte, Byte())(type, data.ToArray()))
            Loop
        Catch ex As Exception
            m_Messages.CompleteAdding()
        End Try
    End Sub

    Private Sub ReadExactly(ByVal buffer As Byte(), ByVal count As Integer)
        Dim read As Integer = 0
        Do While read < count
            Dim n As Integer = m_Stream.Read(buffer, read, count - read)
            If n = 0 Then Throw New EndOfStreamException()
            read += n
        Loop
    End Sub

    Private Sub Handle(ByVal type As Byte, ByVal data As Byte())
        Select Case type
            Case 0
                ' RESETCONNECTION from the connection pool: what the last user left open goes.
                If m_Tran IsNot Nothing Then EndTransaction(False)
                m_Out.SetLength(0)
                Return
            Case PreLogin
                ' VERSION, ENCRYPTION (not supported: the login goes in clear), INSTOPT, THREADID, MARS.
                Dim options As Byte()() = {New Byte() {16, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
                Dim offset As Integer = options.Length * 5 + 1
                For i As Integer = 0 To options.Length - 1
                    m_Out.WriteByte(CByte(i))
                    WriteBigEndian(offset, 2)
                    WriteBigEndian(options(i).Length, 2)
                    offset += options(i).Length
                Next
                m_Out.WriteByte(&HFF)
                For Each o As Byte() In options
                    m_Out.Write(o, 0, o.Length)
                Next
            Case Login7
                If Not Login(data) Then
                    Send()
                    m_Client.Close()
                    Return
                End If
            Case SqlBatch
                Dim text As String = Utf16.GetString(data, HeadersLength(data), data.Length - HeadersLength(data))
                Execute(text, New Dictionary(Of String, Object), False)
            Case Rpc
                HandleRpc(data, HeadersLength(data))
            Case TransactionManager
                HandleTransactionRequest(data, HeadersLength(data))
            Case Attention
                ' The statement it was meant for has already finished.
                WriteDone(&HFD, DoneAttention, 0, 0)
        End Select
        Send()
    End Sub

    Private Shared Function HeadersLength(ByVal data As Byte()) As Integer
        Return BitConverter.ToInt32(data, 0)
    End Function

    Private Function Login(ByVal data As Byte()) As Boolean
        Dim field = Function(offsetPosition As Integer) Utf16.GetString(data, BitConverter.ToUInt16(data, offsetPosition), BitConverter.ToUInt16(data, offsetPosition + 2) * 2)
        m_PacketSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(data, 8)))
        Dim user As String = field(40)
        ' The password is obfuscated by the protocol: each byte XOR A5, then its nibbles swapped back.
        Dim pwd(BitConverter.ToUInt16(data, 46) * 2 - 1) As Byte
        For i As Integer = 0 To pwd.Length - 1
            Dim b As Integer = data(BitConverter.ToUInt16(data, 44) + i) Xor &HA5
            pwd(i) = CByte(((b << 4) And &HF0) Or (b >> 4))
        Next
        Dim database As String = field(68)
        If database = "" Then database = "master"
        ' The login name is compared case-sensitively, unlike SQL Server under its default
        ' case-insensitive collation, where login names match whatever their case.
        If user <> LoginName OrElse Utf16.GetString(pwd) <> LoginPassword Then
            WriteError(18456, "Login failed for user '" & user & "'.", 14)
            WriteDone(&HFD, DoneError, 0, 0)
            Return False
        End If
        Try
            m_Pg = OpenDatabase(database)
            m_Database = database
            LoadBitColumns()
        Catch ex As PostgresException
            WriteError(4060, "Cannot open database """ & database & """ requested by the login. The login failed.", 11)
            WriteDone(&HFD, DoneError, 0, 0)
            Return False
        End Try
        WriteEnvChange(1, BVarchar(database), BVarchar("master"))
        WriteEnvChange(7, BVarbyte(Collation), BVarbyte({}))
        WriteEnvChange(4, BVarchar(CStr(m_PacketSize)), BVarchar("4096"))
        Dim ack As New MemoryStream
        ack.WriteByte(1)
        ack.Write({&H74, 0, 0, 4}, 0, 4)
        Dim name As Byte() = BVarchar("SQL Server stand-in")
        ack.Write(name, 0, name.Length)
        ack.Write({16, 0, 0, 1}, 0, 4)
        m_Out.WriteByte(&HAD)
        WriteInt(ack.Length, 2)
        ack.WriteTo(m_Out)
        WriteDone(&HFD, 0, 0, 0)
        Return True
    End Function

    ''' <summary>Columns declared bit (domain tsqlbit) go back to the client as bit.</summary>
    Private Sub LoadBitColumns()
        Using cmd As New NpgsqlCommand("SELECT DISTINCT column_name FROM information_schema.columns WHERE domain_name = 'tsqlbit'", m_Pg, m_Tran)
            Using rdr As NpgsqlDataReader = cmd.ExecuteReader()
                SyncLock BitColumns
                    Do While rdr.Read()
                        BitColumns.Add(rdr.GetString(0))
                    Loop
                End SyncLock
            End Using
        End Using
    End Sub

    Private Sub HandleRpc(ByVal data As Byte(), ByVal pos As Integer)
        Dim procId As Integer = 0
        Dim nameLength As Integer = BitConverter.ToUInt16(data, pos)
        pos += 2
        If nameLength = &HFFFF Then
            procId = BitConverter.ToUInt16(data, pos)
            pos += 2
        Else
            Dim procName As String = Utf16.GetString(data, pos, nameLength * 2).ToLowerInvariant()
            pos += nameLength * 2
            ' The names of the procedure ids 10 to 15.
            procId = Array.IndexOf({"sp_executesql", "sp_prepare", "sp_execute", "sp_prepexec", "sp_prepexecrpc", "sp_unprepare"}, procName) + 10
        End If
        pos += 2
        Dim names As New List(Of String), values As New List(Of Object)
        Do While pos < data.Length AndAlso data(pos) < &H80
            Dim name As String = Utf16.GetString(data, pos + 1, data(pos) * 2)
            pos += 1 + data(pos) * 2 + 1
            names.Add(name.TrimStart("@"c).ToLowerInvariant())
            values.Add(ReadValue(data, pos))
        Loop
        Try
            Select Case procId
                Case 10 ' sp_executesql @stmt, @params, values...
                    Execute(CStr(values(0)), Bind(names, values, 2, If(values.Count > 1, CStr(values(1)), Nothing)), True)
                Case 13 ' sp_prepexec @handle OUTPUT, @params, @stmt, values...
                    Dim handle As Integer = m_Prepared.Count + 1
                    m_Prepared(handle) = {CStr(values(2)), CStr(values(1))}
                    If Execute(CStr(values(2)), Bind(names, values, 3, CStr(values(1))), True, False) Then
                        WriteReturnValue(names(0), handle)
                        WriteDone(&HFE, 0, 0, 0)
                    End If
                Case 12 ' sp_execute @handle, values...
                    Dim prepared As String() = m_Prepared(CInt(values(0)))
                    Execute(prepared(0), Bind(names, values, 1, prepared(1)), True)
                Case 15 ' sp_unprepare @handle
                    m_Prepared.Remove(CInt(values(0)))
                    WriteDone(&HFE, 0, 0, 0)
                Case Else
                    ' Only sp_executesql, sp_prepexec, sp_execute and sp_unprepare run;
                    ' sp_prepare, sp_prepexecrpc and any other id or name end here, and the
                    ' message leaves out the procedure name that SQL Server's error 2812 gives.
                    Throw New TSqlException(2812, "Could not find stored procedure.")
            End Select
        Catch ex As TSqlException
            WriteError(ex.Number, ex.Message, 16)
            WriteDone(&HFE, DoneError, 0, 0)
        End Try
    End Sub

    ''' <summary>Parameter values by name; those sent without a name take theirs from the definitions.</summary>
    Private Shared Function Bind(ByVal names As List(Of String), ByVal values As List(Of Object), ByVal first As Integer, ByVal definitions As String) As Dictionary(Of String, Object)
        Dim defined As New List(Of String)
        If definitions IsNot Nothing Then
            For Each m As RegularExpressions.Match In RegularExpressions.Regex.Matches(definitions, "@(\w+)")
                defined.Add(m.Groups(1).Value.ToLowerInvariant())
            Next
        End If
        Dim result As New Dictionary(Of String, Object)
        For i As Integer = first To values.Count - 1
            Dim name As String = names(i)
            If name = "" AndAlso i - first < defined.Count Then name = defined(i - first)
            result(name) = values(i)
        Next
        Return result
    End Function

    Private Sub HandleTransactionRequest(ByVal data As Byte(), ByVal pos As Integer)
        Select Case BitConverter.ToUInt16(data, pos)
            Case 5 ' begin
                Try
                    ' The isolation level carried in the begin request is ignored and Npgsql's
                    ' default is used, unlike SQL Server, which applies the requested level.
                    m_Tran = m_Pg.BeginTransaction()
                Catch ex As Exception
                    WriteError(3902, ex.Message, 16)
                    WriteDone(&HFD, DoneError, 0, 0)
                    Return
                End Try
                m_TranId += 1
                WriteEnvChange(8, BVarbyte(BitConverter.GetBytes(m_TranId)), BVarbyte({}))
            Case 7, 8 ' commit, rollback
                If m_Tran Is Nothing Then
                    WriteError(3903, "The COMMIT or ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.", 16)
                    WriteDone(&HFD, DoneError, 0, 0)
                    Return
                End If
                Try
                    EndTransaction(BitConverter.ToUInt16(data, pos) = 7)
                Catch ex As PostgresException
                    WriteError(ErrorNumber(ex), ex.MessageText, 16)
                    WriteDone(&HFD, DoneError, 0, 0)
                    Return
                End Try
            Case Else
                ' Requests other than begin, commit and rollback, saving a savepoint among them,
                ' get error 3907 here, unlike SQL Server, which carries them out.
                WriteError(3907, "Distributed transactions are not supported.", 16)
                WriteDone(&HFD, DoneError, 0, 0)
                Return
        End Select
        WriteDone(&HFD, 0, 0, 0)
    End Sub

    Private Sub EndTransaction(ByVal commit As Boolean)
        Dim tran As NpgsqlTransaction = m_Tran
        m_Tran = Nothing
        WriteEnvChange(If(commit, 9, 10), BVarbyte({}), BVarbyte(BitConverter.GetBytes(m_TranId)))
        If commit Then tran.Commit() Else tran.Rollback()
    End Sub

    ''' <summary>
    ''' Runs one batch or procedure call. Returns False when it failed or was cancelled; then the
    ''' closing DONE has been written already.
    ''' </summary>
    Private Function Execute(ByVal statement As String, ByVal parameters As Dictionary(Of String, Object), ByVal inProc As Boolean, Optional ByVal closeProc As Boolean = True) As Boolean
        Dim doneToken As Byte = If(inProc, &HFF, &HFD)
        Dim mark As Long = m_Out.Length
        Try
            Dim values As New List(Of Object)
            Dim sql As String = TSql.Rewrite(statement, parameters, values)
            Using cmd As New NpgsqlCommand(sql, m_Pg, m_Tran)
                cmd.CommandTimeout = 0
                For Each v As Object In values
                    cmd.Parameters.Add(New NpgsqlParameter() With {.Value = v})
                Next
                SyncLock m_Lock
                    m_Running = cmd
                    m_Attention = False
                End SyncLock
                Try
                    ' SqlClient (Mono) can send its ATTENTION only between two reads of the answer, so
                    ' while the statement runs a packet that restates the current database goes out now and then.
                    Dim running As Task(Of NpgsqlDataReader) = Task.Run(Function() cmd.ExecuteReader())
                    Do Until running.Wait(250)
                        Dim pending As MemoryStream = m_Out
                        m_Out = New MemoryStream
                        WriteEnvChange(1, BVarchar(m_Database), BVarchar(m_Database))
                        Send(False)
                        m_Out = pending
                    Loop
                    Using rdr As NpgsqlDataReader = running.Result
                        Do
                            If rdr.FieldCount > 0 Then
                                Dim rows As Long = WriteResultSet(rdr)
                                WriteDone(doneToken, DoneMore Or DoneCount, &HC1, rows)
                            End If
                        Loop While rdr.NextResult()
                        If rdr.RecordsAffected >= 0 Then WriteDone(doneToken, DoneMore Or DoneCount, 0, rdr.RecordsAffected)
                    End Using
                Finally
                    SyncLock m_Lock
                        m_Running = Nothing
                    End SyncLock
                End Try
            End Using
            If sql.Contains("tsqlbit") Then LoadBitColumns()
        Catch wrapped As AggregateException When wrapped.InnerException IsNot Nothing
            Return Failed(wrapped.InnerException, mark, inProc)
        Catch ex As Exception When TypeOf ex Is PostgresException OrElse TypeOf ex Is TSqlException OrElse TypeOf ex Is NpgsqlException
            Return Failed(ex, mark, inProc)
        End Try
        If inProc Then WriteReturnStatus()
        If closeProc Then WriteDone(If(inProc, &HFE, &HFD), 0, 0, 0)
        ' An ATTENTION that came when the statement had finished anyway still gets its answer.
        If m_Attention Then WriteDone(&HFD, DoneAttention, 0, 0)
        Return True
    End Function

    ''' <summary>Replaces what the failed statement wrote with its error, or with the answer to an ATTENTION.</summary>
    Private Function Failed(ByVal ex As Exception, ByVal mark As Long, ByVal inProc As Boolean) As Boolean
        m_Out.SetLength(mark)
        If m_Attention Then
            WriteDone(&HFD, DoneAttention, 0, 0)
            Return False
        End If
        If TypeOf ex Is PostgresException Then
            ' The message text is PostgreSQL's own, not SQL Server's wording for the same error.
            WriteError(ErrorNumber(DirectCast(ex, PostgresException)), DirectCast(ex, PostgresException).MessageText, 16)
        ElseIf TypeOf ex Is TSqlException Then
            WriteError(DirectCast(ex, TSqlException).Number, ex.Message, 16)
        Else
            WriteError(50000, ex.Message, 16)
        End If
        WriteDone(If(inProc, &HFE, &HFD), DoneError, 0, 0)
        Return False
    End Function

    ''' <summary>SQL Server's numbers for the PostgreSQL errors that the project or SqlClient read.</summary>
    Private Shared Function ErrorNumber(ByVal ex As PostgresException) As Integer
        ' SQL states not listed here come back as number 50000, where SQL Server would raise its
        ' own specific number.
        Select Case ex.SqlState
            Case "53100" : Return 1105  ' disk full: could not allocate space
            Case "42P01" : Return 208   ' invalid object name
            Case "42P07" : Return 2714  ' object already exists
            Case "42703" : Return 207   ' invalid column name
            Case "23505" : Return 2627  ' unique key violation
            Case "23502" : Return 515   ' NULL into NOT NULL column
            Case "42601" : Return 102   ' syntax error
            Case "40P01" : Return 1205  ' deadlock
            Case "57014" : Return 3617  ' cancelled
            Case Else : Return 50000
        End Select
    End Function

    Private Function WriteResultSet(ByVal rdr As NpgsqlDataReader) As Long
        Dim kinds(rdr.FieldCount - 1) As Byte
        m_Out.WriteByte(&H81)
        WriteInt(rdr.FieldCount, 2)
        For i As Integer = 0 To rdr.FieldCount - 1
            Dim t As Type = rdr.GetFieldType(i)
            WriteInt(0, 4)          ' user type
            ' Every column is declared nullable, unlike SQL Server, which sets this flag from the
            ' column's definition.
            WriteInt(1, 2)          ' flags: nullable
            ' A smallint column goes out as bit whenever any tsqlbit column in any database seen
            ' so far shares its result name, unlike SQL Server, which types each column by its own
            ' declaration.
            If t Is GetType(Integer) OrElse t Is GetType(Long) OrElse (t Is GetType(Short) AndAlso Not IsBitColumn(rdr.GetName(i))) Then
                kinds(i) = &H26
                m_Out.WriteByte(&H26)
                m_Out.WriteByte(CByte(If(t Is GetType(Integer), 4, If(t Is GetType(Long), 8, 2))))
            ElseIf t Is GetType(Boolean) OrElse t Is GetType(Short) Then
                kinds(i) = &H68
                m_Out.Write({&H68, 1}, 0, 2)
            ElseIf t Is GetType(Double) OrElse t Is GetType(Single) OrElse t Is GetType(Decimal) Then
                kinds(i) = &H6D
                m_Out.Write({&H6D, 8}, 0, 2)
            ElseIf t Is GetType(DateTime) Then
                kinds(i) = &H6F
                m_Out.Write({&H6F, 8}, 0, 2)
            ElseIf t Is GetType(Byte()) Then
                kinds(i) = &HA5
                m_Out.Write({&HA5, &HFF, &HFF}, 0, 3)
            Else
                ' Every other type, text included, is declared nvarchar(max), and binary above
                ' varbinary(max); SQL Server declares each column's own type and length.
                kinds(i) = &HE7
                m_Out.Write({&HE7, &HFF, &HFF}, 0, 3)
                m_Out.Write(Collation, 0, 5)
            End If
            Dim name As Byte() = BVarchar(rdr.GetName(i))
            m_Out.Write(name, 0, name.Length)
        Next
        Dim rows As Long = 0
        Do While rdr.Read()
            rows += 1
            m_Out.WriteByte(&HD1)
            For i As Integer = 0 To rdr.FieldCount - 1
                WriteValue(kinds(i), If(rdr.IsDBNull(i), Nothing, rdr.GetValue(i)))
            Next
            If m_Out.Length > 1 << 20 Then Send(False)
        Loop
        Return rows
    End Function

    Private Shared Function IsBitColumn(ByVal name As String) As Boolean
        SyncLock BitColumns
            Return BitColumns.Contains(name)
        End SyncLock
    End Function

    Private Sub WriteValue(ByVal kind As Byte, ByVal value As Object)
        Select Case kind
            Case &H26
                If value Is Nothing Then
                    m_Out.WriteByte(0)
                ElseIf TypeOf value Is Short Then
                    m_Out.WriteByte(2) : WriteInt(CShort(value), 2)
                ElseIf TypeOf value Is Integer Then
                    m_Out.WriteByte(4) : WriteInt(CInt(value), 4)
                Else
                    m_Out.WriteByte(8) : WriteInt(CLng(value), 8)
                End If
            Case &H68
                If value Is Nothing Then m_Out.WriteByte(0) Else m_Out.Write({1, CByte(If(CBool(value), 1, 0))}, 0, 2)
            Case &H6D
                If value Is Nothing Then m_Out.WriteByte(0) Else m_Out.WriteByte(8) : m_Out.Write(BitConverter.GetBytes(CDbl(value)), 0, 8)
            Case &H6F
                If value Is Nothing Then
                    m_Out.WriteByte(0)
                Else
                    ' Days since 1900-01-01 and 1/300 seconds since midnight.
                    Dim d As DateTime = CDate(value)
                    Dim ticks As Long = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                    Dim days As Integer = (d.Date - New DateTime(1900, 1, 1)).Days
                    If ticks >= 25920000 Then days += 1 : ticks = 0
                    m_Out.WriteByte(8)
                    WriteInt(days, 4)
                    WriteInt(ticks, 4)
                End If
            Case Else
                ' Partially length-prefixed: total length, one chunk, terminator.
                If value Is Nothing Then
                    WriteInt(-1, 8)
                Else
                    Dim bytes As Byte() = If(TypeOf value Is Byte(), DirectCast(value, Byte()), Utf16.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)))
                    WriteInt(bytes.Length, 8)
                    If bytes.Length > 0 Then WriteInt(bytes.Length, 4) : m_Out.Write(bytes, 0, bytes.Length)
                    WriteInt(0, 4)
                End If
        End Select
    End Sub

    ''' <summary>Reads one parameter (TYPE_INFO and value) as a .NET value, DBNull for NULL.</summary>
    Private Shared Function ReadValue(ByVal data As Byte(), ByRef pos As Integer) As Object
        Dim type As Byte = data(pos)
        pos += 1
        Select Case type
            Case &H26, &H68, &H6D, &H6F, &H24, &H6A, &H6C ' INTN, BITN, FLTN, DATETIMN, GUID, DECIMALN, NUMERICN
                Dim scale As Integer = 0
                pos += 1
                If type = &H6A OrElse type = &H6C Then scale = data(pos + 1) : pos += 2
                Dim length As Integer = data(pos)
                pos += 1
                If length = 0 Then Return DBNull.Value
                Dim start As Integer = pos
                pos += length
                Select Case type
                    Case &H26
                        Select Case length
                            Case 1 : Return CShort(data(start))
                            Case 2 : Return BitConverter.ToInt16(data, start)
                            Case 4 : Return BitConverter.ToInt32(data, start)
                            Case Else : Return BitConverter.ToInt64(data, start)
                        End Select
                    Case &H68 : Return data(start) <> 0
                    Case &H6D : Return If(length = 4, CDbl(BitConverter.ToSingle(data, start)), BitConverter.ToDouble(data, start))
                    Case &H6F
                        If length = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(data, start)).AddMinutes(BitConverter.ToUInt16(data, start + 2))
                        Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(data, start)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(data, start + 4) / 0.3))
                    Case &H24
                        Return New Guid(data.Skip(start).Take(16).ToArray())
                    Case Else
                        Dim magnitude As Decimal = 0
                        For i As Integer = length - 1 To 1 Step -1
                            magnitude = magnitude * 256 + data(start + i)
                        Next
                        magnitude /= CDec(Math.Pow(10, scale))
                        Return If(data(start) = 1, magnitude, -magnitude)
                End Select
            Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD ' NVARCHAR, VARCHAR, NCHAR, CHAR, VARBINARY, BINARY
                Dim maxLength As Integer = BitConverter.ToUInt16(data, pos)
                pos += 2
                Dim isText As Boolean = type <> &HA5 AndAlso type <> &HAD
                If isText Then pos += 5
                Dim bytes As Byte()
                If maxLength = &HFFFF Then
                    Dim total As Long = BitConverter.ToInt64(data, pos)
                    pos += 8
                    If total = -1 Then Return DBNull.Value
                    Dim chunks As New MemoryStream
                    Do
                        Dim chunk As Integer = BitConverter.ToInt32(data, pos)
                        pos += 4
                        If chunk = 0 Then Exit Do
                        chunks.Write(data, pos, chunk)
                        pos += chunk
                    Loop
                    bytes = chunks.ToArray()
                Else
                    Dim length As Integer = BitConverter.ToUInt16(data, pos)
                    pos += 2
                    If length = &HFFFF Then Return DBNull.Value
                    bytes = data.Skip(pos).Take(length).ToArray()
                    pos += length
                End If
                If Not isText Then Return bytes
                ' Varchar and char values are decoded as Latin-1 whatever collation they carry,
                ' whereas SQL Server uses the collation's code page, which for Latin1_General is
                ' 1252 and differs in bytes 0x80 to 0x9F.
                Return If(type = &HE7 OrElse type = &HEF, Utf16.GetString(bytes), Encoding.Latin1.GetString(bytes))
            Case Else
                ' Parameter types outside the lists above, such as date, datetime2, money or xml,
                ' fail with 8016 here, unlike SQL Server, which accepts them.
                Throw New TSqlException(8016, "Parameter type 0x" & type.ToString("X2") & " is not supported.")
        End Select
    End Function

    ' Token writers.

    Private Sub WriteInt(ByVal value As Long, ByVal size As Integer)
        For i As Integer = 0 To size - 1
            m_Out.WriteByte(CByte((value >> (8 * i)) And &HFF))
        Next
    End Sub

    Private Sub WriteBigEndian(ByVal value As Integer, ByVal size As Integer)
        For i As Integer = size - 1 To 0 Step -1
            m_Out.WriteByte(CByte((value >> (8 * i)) And &HFF))
        Next
    End Sub

    Private Shared Function BVarchar(ByVal s As String) As Byte()
        Return New Byte() {CByte(s.Length)}.Concat(Utf16.GetBytes(s)).ToArray()
    End Function

    Private Shared Function BVarbyte(ByVal b As Byte()) As Byte()
        Return New Byte() {CByte(b.Length)}.Concat(b).ToArray()
    End Function

    Private Sub WriteEnvChange(ByVal type As Integer, ByVal newValue As Byte(), ByVal oldValue As Byte())
        m_Out.WriteByte(&HE3)
        WriteInt(1 + newValue.Length + oldValue.Length, 2)
        m_Out.WriteByte(CByte(type))
        m_Out.Write(newValue, 0, newValue.Length)
        m_Out.Write(oldValue, 0, oldValue.Length)
    End Sub

    Private Sub WriteDone(ByVal token As Byte, ByVal status As Short, ByVal command As Short, ByVal rows As Long)
        m_Out.WriteByte(token)
        WriteInt(status, 2)
        WriteInt(command, 2)
        WriteInt(rows, 8)
    End Sub

    Private Sub WriteError(ByVal number As Integer, ByVal message As String, ByVal severity As Byte)
        Dim server As Byte() = BVarchar("stand-in")
        Dim text As Byte() = Utf16.GetBytes(message)
        m_Out.WriteByte(&HAA)
        WriteInt(4 + 1 + 1 + 2 + text.Length + server.Length + 1 + 4, 2)
        WriteInt(number, 4)
        m_Out.WriteByte(1)
        m_Out.WriteByte(severity)
        WriteInt(message.Length, 2)
        m_Out.Write(text, 0, text.Length)
        m_Out.Write(server, 0, server.Length)
        m_Out.WriteByte(0)
        ' The procedure name is empty and the line number always 0, unlike SQL Server, which
        ' reports the line of the batch where the error arose.
        WriteInt(0, 4)
    End Sub

    Private Sub WriteReturnStatus()
        m_Out.WriteByte(&H79)
        WriteInt(0, 4)
    End Sub

    Private Sub WriteReturnValue(ByVal name As String, ByVal value As Integer)
        WriteReturnStatus()
        Dim nameBytes As Byte() = BVarchar("@" & name)
        m_Out.WriteByte(&HAC)
        WriteInt(0, 2)
        m_Out.Write(nameBytes, 0, nameBytes.Length)
        m_Out.WriteByte(1)
        WriteInt(0, 4)
        WriteInt(1, 2)
        m_Out.Write({&H26, 4, 4}, 0, 3)
        WriteInt(value, 4)
    End Sub

    ''' <summary>Sends what was written as packets of the negotiated size; the last one ends the message.</summary>
    Private Sub Send(Optional ByVal last As Boolean = True)
        Dim data As Byte() = m_Out.ToArray()
        m_Out = New MemoryStream
        Dim pos As Integer = 0, packetId As Integer = 1
        Do
            Dim size As Integer = Math.Min(m_PacketSize - 8, data.Length - pos)
            Dim isLast As Boolean = last AndAlso pos + size = data.Length
            Dim packet(size + 7) As Byte
            packet(0) = TabularResult
            packet(1) = CByte(If(isLast, 1, 0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            ' Bytes 4 and 5, the SPID, stay 0, unlike SQL Server, which puts the session's process
            ' id there.
            packet(6) = CByte(packetId And &HFF)
            Array.Copy(data, pos, packet, 8, size)
            m_Stream.Write(packet, 0, packet.Length)
            pos += size
            packetId += 1
        Loop While pos < data.Length
    End Sub
End Class
