' Stand-in for Microsoft SQL Server, which can't be had on this machine. It answers the part of the
' TDS protocol that Mono's System.Data.SqlClient uses here: pre-login (no encryption), login (any
' SQL login), SQL batches, RPC sp_executesql and RPC calls of the program's stored procedures
' (SqlServerProcedures.vb). The data lives in a SQLite file (Mono.Data.Sqlite); a new file gets
' db/schema.sql. Statements run on SQLite as written; only "select top N" is rewritten.
Public Class SqlServerStandIn
    Private Const DoneMore As Integer = &H1
    Private Const DoneError As Integer = &H2
    Private Const DoneCount As Integer = &H10
    Private ReadOnly listener As TcpListener
    Private ReadOnly db As SqliteConnection

    Public Sub New(ByVal databaseFile As String, ByVal port As Integer)
        Dim isNew As Boolean = Not File.Exists(databaseFile) OrElse New FileInfo(databaseFile).Length = 0
        db = New SqliteConnection("Data Source=" & databaseFile)
        db.Open()
        If isNew Then
            Execute(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")), New List(Of RpcParam))
        End If
        listener = New TcpListener(IPAddress.Loopback, port)
    End Sub

    Public Sub Start()
        listener.Start()
        Dim acceptThread As New Thread(AddressOf AcceptLoop)
        acceptThread.IsBackground = True
        acceptThread.Start()
    End Sub

    Public Sub [Stop]()
        listener.Stop()
    End Sub

    Private Sub AcceptLoop()
        Do
            Dim client As TcpClient
            Try
                client = listener.AcceptTcpClient()
            Catch ex As Exception
                Return
            End Try
            ' One thread a connection: the program opens several at once during a batch.
            Dim connectionThread As New Thread(Sub() Serve(client))
            connectionThread.IsBackground = True
            connectionThread.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Dim packetSize As Integer = 4096
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Try
                Do
                    Dim messageType As Byte
                    Dim message As Byte() = ReadMessage(stream, messageType)
                    If message Is Nothing Then Return
                    Dim reply As New TdsWriter
                    Select Case messageType
                        Case &H12
                            WritePrelogin(reply)
                        Case &H10
                            packetSize = Login(message, reply)
                        Case &H1, &H3
                            ' All access to the database file goes through this lock.
                            SyncLock db
                                If messageType = &H1 Then SqlBatch(message, reply) Else Rpc(message, reply)
                            End SyncLock
                        Case &H6
                            reply.Done(&HFD, &H20, 0)
                        Case Else
                            reply.ErrorToken("The SQL Server stand-in does not take TDS message type " & messageType & ".")
                            reply.Done(&HFD, DoneError, 0)
                    End Select
                    SendPackets(stream, reply.ToArray(), packetSize)
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ''' <summary>Reads packets up to the one marked end of message; Nothing when the client has gone.</summary>
    Private Shared Function ReadMessage(ByVal stream As Stream, ByRef messageType As Byte) As Byte()
        Dim message As New MemoryStream
        Do
            Dim header As Byte() = ReadExactly(stream, 8)
            If header Is Nothing Then Return Nothing
            messageType = header(0)
            Dim body As Byte() = ReadExactly(stream, (CInt(header(2)) << 8 Or header(3)) - 8)
            If body Is Nothing Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Shared Function ReadExactly(ByVal stream As Stream, ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = stream.Read(buffer, done, count - done)
            If n <= 0 Then Return Nothing
            done += n
        End While
        Return buffer
    End Function

    Private Shared Sub SendPackets(ByVal stream As Stream, ByVal data As Byte(), ByVal packetSize As Integer)
        Dim offset As Integer = 0
        Dim packetId As Integer = 1
        Do
            Dim size As Integer = Math.Min(packetSize - 8, data.Length - offset)
            Dim last As Boolean = offset + size >= data.Length
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(6) = CByte(packetId And &HFF)
            Array.Copy(data, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
            packetId += 1
            If last Then Exit Do
        Loop
    End Sub

    Private Shared Sub WritePrelogin(ByVal reply As TdsWriter)
        ' Options VERSION, ENCRYPTION (not supported), INSTOPT, MARS (off), then the terminator.
        Dim options As Byte()() = {New Byte() {15, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim offset As Integer = options.Length * 5 + 1
        For i As Integer = 0 To options.Length - 1
            reply.Bytes(New Byte() {CByte(i), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(options(i).Length)})
            offset += options(i).Length
        Next
        reply.Bytes(New Byte() {&HFF})
        For Each value As Byte() In options
            reply.Bytes(value)
        Next
    End Sub

    ''' <summary>Takes any login; answers with the database, collation and packet size.</summary>
    Private Shared Function Login(ByVal message As Byte(), ByVal reply As TdsWriter) As Integer
        Dim packetSize As Integer = BitConverter.ToInt32(message, 8)
        Dim databaseOffset As Integer = BitConverter.ToUInt16(message, 68)
        Dim database As String = Encoding.Unicode.GetString(message, databaseOffset, BitConverter.ToUInt16(message, 70) * 2)
        If database = "" Then database = "master"
        reply.EnvChange(1, database, "master")
        Dim collation As New TdsWriter
        collation.Bytes(New Byte() {7, 5, &H9, &H4, &HD0, &H0, &H34, 0})
        reply.Token(&HE3, collation.ToArray())
        reply.EnvChange(4, packetSize.ToString(), "4096")
        Dim ack As New TdsWriter
        ack.Bytes(New Byte() {1, &H74, 0, 0, 4})
        ack.BVarChar("SQL Server stand-in")
        ack.Bytes(New Byte() {15, 0, 7, &HD0})
        reply.Token(&HAD, ack.ToArray())
        reply.Done(&HFD, 0, 0)
        Return packetSize
    End Function

    Private Sub SqlBatch(ByVal message As Byte(), ByVal reply As TdsWriter)
        Dim headersLength As Integer = BitConverter.ToInt32(message, 0)
        Dim sql As String = Encoding.Unicode.GetString(message, headersLength, message.Length - headersLength)
        Dim status As Integer = 0
        Try
            WriteResults(Execute(sql, New List(Of RpcParam)), reply, &HFD)
        Catch ex As Exception
            reply.ErrorToken(ex.Message)
            status = DoneError
        End Try
        reply.Done(&HFD, status, 0)
    End Sub

    Private Sub Rpc(ByVal message As Byte(), ByVal reply As TdsWriter)
        Dim reader As New TdsReader(message, BitConverter.ToInt32(message, 0))
        Dim nameLength As Integer = reader.UInt16()
        Dim procedure As String
        If nameLength = &HFFFF Then
            ' Only procedure ID 10, sp_executesql, is recognised. Other IDs that SQL Server
            ' accepts, such as sp_prepare or sp_execute, become "" and fail as an unknown stored
            ' procedure.
            procedure = If(reader.UInt16() = 10, "sp_executesql", "")
        Else
            procedure = reader.Chars(nameLength)
        End If
        reader.UInt16()
        Dim params As New List(Of RpcParam)
        While reader.Remaining > 0
            params.Add(reader.Param())
        End While
        Dim status As Integer = 0
        Try
            If procedure = "sp_executesql" Then
                ' @stmt and @params come first; the statement's own parameters follow.
                WriteResults(Execute(CStr(params(0).Value), params.GetRange(2, params.Count - 2)), reply, &HFF)
            Else
                CallProcedure(procedure, params, reply)
            End If
        Catch ex As Exception
            reply.ErrorToken(ex.Message)
            status = DoneError
        End Try
        reply.Byte(&H79)
        ' The return status is always 0, whereas SQL Server sends the value the procedure
        ' returned.
        reply.Int(0)
        For i As Integer = 0 To params.Count - 1
            If params(i).Output Then reply.ReturnValue(i, params(i))
        Next
        reply.Done(&HFE, status, 0)
    End Sub

    ''' <summary>The result sets of a statement list and the number of rows it changed.</summary>
    Private Class Outcome
        Public Results As New List(Of ResultSet)
        Public RowsAffected As Integer
    End Class

    Private Function Execute(ByVal sql As String, ByVal params As List(Of RpcParam)) As Outcome
        Dim outcome As New Outcome
        Using command As SqliteCommand = db.CreateCommand()
            command.CommandText = RewriteTop(sql)
            For Each p As RpcParam In params
                command.Parameters.AddWithValue(p.Name, ToSqlite(p.Value))
            Next
            Using reader As SqliteDataReader = command.ExecuteReader()
                Do
                    If reader.FieldCount > 0 Then outcome.Results.Add(ResultSet.Read(reader))
                Loop While reader.NextResult()
                outcome.RowsAffected = reader.RecordsAffected
            End Using
        End Using
        Return outcome
    End Function

    Private Shared Sub WriteResults(ByVal outcome As Outcome, ByVal reply As TdsWriter, ByVal doneToken As Byte)
        For Each result As ResultSet In outcome.Results
            reply.Results(result)
            reply.Done(doneToken, DoneMore Or DoneCount, result.Rows.Count)
        Next
        If outcome.RowsAffected >= 0 Then reply.Done(doneToken, DoneMore Or DoneCount, outcome.RowsAffected)
    End Sub

    Private Shared Function ToSqlite(ByVal value As Object) As Object
        If value Is Nothing Then Return DBNull.Value
        ' DateTime parameters are stored as text to the whole second, so fractions of a second are
        ' dropped. SQL Server's datetime keeps them to about three milliseconds.
        If TypeOf value Is DateTime Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss")
        If TypeOf value Is Boolean Then Return If(CBool(value), 1, 0)
        ' Decimal parameters become double, so a decimal with more digits than a double holds may
        ' lose some. SQL Server's decimal keeps them exactly.
        If TypeOf value Is Decimal Then Return CDbl(value)
        Return value
    End Function

    ''' <summary>T-SQL "select [distinct] top N ..." becomes "select [distinct] ... limit N", the limit
    ''' placed where that select ends: at the parenthesis that closes it, a ";" or the end.</summary>
    Private Shared Function RewriteTop(ByVal sql As String) As String
        ' Only a literal digit count is rewritten. TOP (@n), TOP N PERCENT and TOP in UPDATE or
        ' DELETE, all accepted by SQL Server, are not handled the way SQL Server handles them.
        Dim pattern As New RegularExpressions.Regex("\bselect\s+(distinct\s+)?top\s*\(?\s*(\d+)\s*\)?\s", RegularExpressions.RegexOptions.IgnoreCase)
        Dim match As RegularExpressions.Match = pattern.Match(sql)
        While match.Success
            Dim head As String = "select " & match.Groups(1).Value
            Dim depth As Integer = 0
            Dim quoted As Boolean = False
            Dim i As Integer = match.Index + match.Length
            While i < sql.Length
                Dim c As Char = sql(i)
                If c = "'"c Then quoted = Not quoted
                If Not quoted Then
                    If c = "("c Then depth += 1
                    If c = ")"c Then depth -= 1
                    If depth < 0 OrElse c = ";"c Then Exit While
                End If
                i += 1
            End While
            sql = sql.Substring(0, match.Index) & head & sql.Substring(match.Index + match.Length, i - match.Index - match.Length) &
                  " limit " & match.Groups(2).Value & " " & sql.Substring(i)
            match = pattern.Match(sql)
        End While
        Return sql
    End Function
End Class

''' <summary>One parameter of an RPC call: its name, whether it is an output, its TDS type as sent and
''' its value.</summary>
Public Class RpcParam
    Public Name As String
    Public Output As Boolean
    Public Type As Byte
    Public MaxLength As Integer
    Public TypeInfo As Byte()
    Public Value As Object
End Class

''' <summary>A result set read from SQLite, with the TDS column type each column is sent as.</summary>
Public Class ResultSet
    Public Enum Kind
        Unknown
        Int4
        Int8
        Float
        NVarChar
        NVarCharMax
    End Enum
    Public Names As New List(Of String)
    Public Kinds As New List(Of Kind)
    Public Rows As New List(Of Object())

    Public Shared Function Read(ByVal reader As SqliteDataReader) As ResultSet
        Dim result As New ResultSet
        For i As Integer = 0 To reader.FieldCount - 1
            result.Names.Add(reader.GetName(i))
        Next
        While reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            For i As Integer = 0 To reader.FieldCount - 1
                If reader.IsDBNull(i) Then Continue For
                Try
                    row(i) = reader.GetValue(i)
                Catch ex As FormatException
                    ' A DATETIME column holding text that is not an ISO date.
                    row(i) = reader.GetString(i)
                End Try
                ' Dates come back as text in nvarchar columns, not as SQL Server's datetime type,
                ' so a client reading them gets strings rather than DateTime values.
                If TypeOf row(i) Is DateTime Then row(i) = CDate(row(i)).ToString("yyyy-MM-dd HH:mm:ss")
            Next
            result.Rows.Add(row)
        End While
        For i As Integer = 0 To reader.FieldCount - 1
            Dim columnKind As Kind = Kind.Unknown
            For Each row As Object() In result.Rows
                If row(i) IsNot Nothing Then columnKind = CType(Math.Max(columnKind, KindOf(row(i))), Kind)
            Next
            If columnKind = Kind.Unknown Then
                Dim declared As String = reader.GetDataTypeName(i).ToUpperInvariant()
                columnKind = If(declared.Contains("INT") OrElse declared = "BIT", Kind.Int4,
                             If(New RegularExpressions.Regex("DEC|NUM|FLOAT|REAL|DOUB|MONEY").IsMatch(declared), Kind.Float, Kind.NVarChar))
            End If
            result.Kinds.Add(columnKind)
        Next
        Return result
    End Function

    Private Shared Function KindOf(ByVal value As Object) As Kind
        Select Case Type.GetTypeCode(value.GetType())
            Case TypeCode.Boolean, TypeCode.Byte, TypeCode.Int16, TypeCode.Int32
                Return Kind.Int4
            Case TypeCode.Int64
                Return If(CLng(value) >= Integer.MinValue AndAlso CLng(value) <= Integer.MaxValue, Kind.Int4, Kind.Int8)
            Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                ' Decimal values go out as float, like doubles, whereas SQL Server sends decimal
                ' and money columns in their own types.
                Return Kind.Float
            Case Else
                Return If(Text(value).Length > 4000, Kind.NVarCharMax, Kind.NVarChar)
        End Select
    End Function

    Public Shared Function Text(ByVal value As Object) As String
        Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
    End Function
End Class

''' <summary>Builds the tokens of a TDS reply, little-endian as TDS sends them.</summary>
Public Class TdsWriter
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly buffer As New MemoryStream
    Private ReadOnly writer As New BinaryWriter(buffer)

    Public Function ToArray() As Byte()
        writer.Flush()
        Return buffer.ToArray()
    End Function

    Public Sub Bytes(ByVal value As Byte())
        writer.Write(value)
    End Sub

    Public Sub [Byte](ByVal value As Integer)
        writer.Write(CByte(value))
    End Sub

    Public Sub UInt16(ByVal value As Integer)
        writer.Write(CUShort(value))
    End Sub

    Public Sub Int(ByVal value As Integer)
        writer.Write(value)
    End Sub

    Public Sub BVarChar(ByVal value As String)
        [Byte](value.Length)
        Bytes(Encoding.Unicode.GetBytes(value))
    End Sub

    Public Sub UsVarChar(ByVal value As String)
        UInt16(value.Length)
        Bytes(Encoding.Unicode.GetBytes(value))
    End Sub

    ''' <summary>A token whose body carries its length first.</summary>
    Public Sub Token(ByVal tokenType As Integer, ByVal body As Byte())
        [Byte](tokenType)
        UInt16(body.Length)
        Bytes(body)
    End Sub

    Public Sub EnvChange(ByVal changeType As Integer, ByVal newValue As String, ByVal oldValue As String)
        Dim body As New TdsWriter
        body.Byte(changeType)
        body.BVarChar(newValue)
        body.BVarChar(oldValue)
        Token(&HE3, body.ToArray())
    End Sub

    Public Sub Done(ByVal tokenType As Integer, ByVal status As Integer, ByVal rowCount As Long)
        [Byte](tokenType)
        UInt16(status)
        UInt16(0)
        writer.Write(rowCount)
    End Sub

    Public Sub ErrorToken(ByVal message As String)
        Dim body As New TdsWriter
        ' Every error carries number 50000, state 1 and severity 16 whatever its cause. A client
        ' checking SqlException.Number therefore sees 50000, not SQL Server's specific error
        ' number.
        body.Int(50000)
        body.Byte(1)
        body.Byte(16)
        body.UsVarChar(message)
        body.BVarChar("stand-in")
        body.BVarChar("")
        body.Int(1)
        Token(&HAA, body.ToArray())
    End Sub

    Public Sub Results(ByVal result As ResultSet)
        [Byte](&H81)
        UInt16(result.Names.Count)
        For i As Integer = 0 To result.Names.Count - 1
            Int(0)
            UInt16(1)
            Select Case result.Kinds(i)
                Case ResultSet.Kind.Int4
                    Bytes(New Byte() {&H26, 4})
                Case ResultSet.Kind.Int8
                    Bytes(New Byte() {&H26, 8})
                Case ResultSet.Kind.Float
                    Bytes(New Byte() {&H6D, 8})
                Case Else
                    [Byte](&HE7)
                    UInt16(If(result.Kinds(i) = ResultSet.Kind.NVarCharMax, &HFFFF, 8000))
                    Bytes(Collation)
            End Select
            BVarChar(result.Names(i))
        Next
        For Each row As Object() In result.Rows
            [Byte](&HD1)
            For i As Integer = 0 To row.Length - 1
                Value(result.Kinds(i), row(i))
            Next
        Next
    End Sub

    Private Sub Value(ByVal kind As ResultSet.Kind, ByVal data As Object)
        Select Case kind
            Case ResultSet.Kind.Int4, ResultSet.Kind.Int8, ResultSet.Kind.Float
                If data Is Nothing Then
                    [Byte](0)
                ElseIf kind = ResultSet.Kind.Int4 Then
                    [Byte](4)
                    Int(Convert.ToInt32(data))
                ElseIf kind = ResultSet.Kind.Int8 Then
                    [Byte](8)
                    writer.Write(Convert.ToInt64(data))
                Else
                    [Byte](8)
                    writer.Write(Convert.ToDouble(data))
                End If
            Case ResultSet.Kind.NVarCharMax
                If data Is Nothing Then
                    writer.Write(ULong.MaxValue)
                Else
                    Dim text As Byte() = Encoding.Unicode.GetBytes(ResultSet.Text(data))
                    writer.Write(CLng(text.Length))
                    If text.Length > 0 Then
                        Int(text.Length)
                        Bytes(text)
                    End If
                    Int(0)
                End If
            Case Else
                If data Is Nothing Then
                    UInt16(&HFFFF)
                Else
                    Dim text As Byte() = Encoding.Unicode.GetBytes(ResultSet.Text(data))
                    UInt16(text.Length)
                    Bytes(text)
                End If
        End Select
    End Sub

    ''' <summary>An output parameter's value, sent back in the type the client gave it.</summary>
    Public Sub ReturnValue(ByVal ordinal As Integer, ByVal param As RpcParam)
        [Byte](&HAC)
        UInt16(ordinal)
        BVarChar(param.Name)
        [Byte](1)
        Int(0)
        UInt16(0)
        Bytes(param.TypeInfo)
        Select Case param.Type
            Case &H26
                If param.Value Is Nothing Then
                    [Byte](0)
                Else
                    [Byte](param.MaxLength)
                    Dim number As Byte() = BitConverter.GetBytes(Convert.ToInt64(param.Value))
                    writer.Write(number, 0, param.MaxLength)
                End If
            Case &HE7, &HEF
                Value(If(param.MaxLength = &HFFFF, ResultSet.Kind.NVarCharMax, ResultSet.Kind.NVarChar), param.Value)
            ' Output parameters of any type other than int and nvarchar come back as null,
            ' whatever value was set. SQL Server returns their actual values.
            Case Else
                [Byte](0)
        End Select
    End Sub
End Class

''' <summary>Reads the parameters of an RPC request.</summary>
Public Class TdsReader
    Private ReadOnly data As Byte()
    Private position As Integer

    Public Sub New(ByVal data As Byte(), ByVal start As Integer)
        Me.data = data
        position = start
    End Sub

    Public ReadOnly Property Remaining As Integer
        Get
            Return data.Length - position
        End Get
    End Property

    Public Function Take(ByVal count As Integer) As Byte()
        Dim part(count - 1) As Byte
        Array.Copy(data, position, part, 0, count)
        position += count
        Return part
    End Function

    Public Function [Byte]() As Integer
        position += 1
        Return data(position - 1)
    End Function

    Public Function UInt16() As Integer
        position += 2
        Return BitConverter.ToUInt16(data, position - 2)
    End Function

    Public Function Chars(ByVal count As Integer) As String
        Return Encoding.Unicode.GetString(Take(count * 2))
    End Function

    Public Function Param() As RpcParam
        Dim p As New RpcParam
        p.Name = Chars([Byte]())
        p.Output = ([Byte]() And 1) = 1
        Dim start As Integer = position
        p.Type = CByte([Byte]())
        Select Case p.Type
            Case &H26, &H68, &H6D, &H6F
                p.MaxLength = [Byte]()
            Case &H6A, &H6C
                p.MaxLength = [Byte]()
                Take(2)
            Case &HE7, &HEF
                p.MaxLength = UInt16()
                Take(5)
            Case Else
                Throw New NotSupportedException("The SQL Server stand-in does not take TDS type " & p.Type & ".")
        End Select
        p.TypeInfo = New Byte(position - start - 1) {}
        Array.Copy(data, start, p.TypeInfo, 0, p.TypeInfo.Length)
        p.Value = ReadValue(p)
        Return p
    End Function

    ''' <summary>The value of the types Mono's SqlClient sends for the program's values: int, bit,
    ''' float, decimal, datetime and nvarchar (nvarchar(max) in chunks).</summary>
    Private Function ReadValue(ByVal p As RpcParam) As Object
        If p.Type = &HE7 OrElse p.Type = &HEF Then
            Dim text As Byte()
            If p.MaxLength = &HFFFF Then
                text = ReadPlp()
            Else
                Dim length As Integer = UInt16()
                text = If(length = &HFFFF, Nothing, Take(length))
            End If
            Return If(text Is Nothing, Nothing, Encoding.Unicode.GetString(text))
        End If
        Dim size As Integer = [Byte]()
        If size = 0 Then Return Nothing
        Dim b As Byte() = Take(size)
        Select Case p.Type
            Case &H26
                Select Case size
                    Case 1 : Return CLng(b(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(b, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(b, 0))
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case &H68
                Return b(0) <> 0
            Case &H6D
                Return If(size = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
            Case &H6F
                ' Days since 1900-01-01, then three hundredths of a second since midnight.
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(BitConverter.ToUInt32(b, 4) * 10.0 / 3.0)
            Case Else
                ' decimal: a sign byte (1 positive), then the unscaled value, little-endian.
                Dim magnitude(15) As Byte
                Array.Copy(b, 1, magnitude, 0, size - 1)
                Return New Decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4), BitConverter.ToInt32(magnitude, 8),
                                   b(0) = 0, p.TypeInfo(3))
        End Select
    End Function

    Private Function ReadPlp() As Byte()
        Dim total As ULong = BitConverter.ToUInt64(Take(8), 0)
        If total = ULong.MaxValue Then Return Nothing
        Dim value As New MemoryStream
        Do
            Dim chunk As Integer = BitConverter.ToInt32(Take(4), 0)
            If chunk = 0 Then Return value.ToArray()
            value.Write(Take(chunk), 0, chunk)
        Loop
    End Function
End Class
