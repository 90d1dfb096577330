' Stand-in for Microsoft SQL Server, which cannot be had here. It listens on 127.0.0.1, speaks as
' much of the TDS protocol as SqlClient needs for the plug-in's statements (pre-login, login,
' MARS framing, SQL batches and sp_executesql calls) and hands every statement to SQLite as it
' is. The database that a login names is the file <data folder>/<name>.db. When it starts, it
' makes each database of <schema folder>/<name>.sql that has no tables yet from that script.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

''' <summary>
''' Main seeds the databases and then accepts connections without end, giving each a TdsConnection
''' on a background thread; that connection opens its SQLite file at login through OpenDatabase,
''' splits each batch with SplitStatements before running it, and builds every reply with
''' TokenWriter.
''' </summary>
Module Program

    Private dataFolder, schemaFolder As String

    Sub Main(ByVal args() As String)
        If args.Length <> 3 Then
            Console.Error.WriteLine("usage: SqlServer.exe PORT DATAFOLDER SCHEMAFOLDER")
            Environment.Exit(2)
        End If
        dataFolder = args(1)
        schemaFolder = args(2)
        Directory.CreateDirectory(dataFolder)
        For Each script As String In Directory.GetFiles(schemaFolder, "*.sql")
            Using conn As SqliteConnection = OpenDatabase(Path.GetFileNameWithoutExtension(script)),
                  count As New SqliteCommand("SELECT count(*) FROM sqlite_master", conn)
                If CLng(count.ExecuteScalar()) = 0 Then
                    For Each statement As String In SplitStatements(IO.File.ReadAllText(script))
                        Using command As New SqliteCommand(statement, conn)
                            command.ExecuteNonQuery()
                        End Using
                    Next
                End If
            End Using
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:{0}", args(0))
        Do
            Dim connection As New TdsConnection(listener.AcceptTcpClient())
            Dim worker As New Thread(AddressOf connection.Serve) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    ''' <summary>
    ''' Opens the SQLite file of a database.
    ''' </summary>
    Friend Function OpenDatabase(ByVal name As String) As SqliteConnection
        Dim conn As New SqliteConnection("Data Source=" & Path.Combine(dataFolder, name & ".db"))
        conn.Open()
        Using command As New SqliteCommand("PRAGMA busy_timeout=10000", conn)
            command.ExecuteNonQuery()
        End Using
        Return conn
    End Function

    ''' <summary>
    ''' Splits a batch at the semicolons that stand outside quotes and brackets.
    ''' </summary>
    Friend Function SplitStatements(ByVal sql As String) As List(Of String)
        Dim parts As New List(Of String)
        Dim start As Integer = 0
        Dim closer As Char = ChrW(0)
        For i As Integer = 0 To sql.Length - 1
            Dim c As Char = sql(i)
            If closer <> ChrW(0) Then
                If c = closer Then closer = ChrW(0)
            ElseIf c = "'"c OrElse c = """"c Then
                closer = c
            ElseIf c = "["c Then
                closer = "]"c
            ElseIf c = ";"c Then
                parts.Add(sql.Substring(start, i - start))
                start = i + 1
            End If
        Next
        parts.Add(sql.Substring(start))
        Return parts.Select(Function(part) part.Trim()).Where(Function(part) part.Length > 0).ToList()
    End Function

End Module

''' <summary>
''' Little-endian token stream of a TDS response.
''' </summary>
Friend Class TokenWriter
    Inherits BinaryWriter

    Public Sub New()
        MyBase.New(New MemoryStream(), Encoding.Unicode)
    End Sub

    Public Function ToArray() As Byte()
        Return CType(BaseStream, MemoryStream).ToArray()
    End Function

    Public Sub WriteBVarchar(ByVal text As String)
        Write(CByte(text.Length))
        Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Public Sub WriteUsVarchar(ByVal text As String)
        Write(CUShort(text.Length))
        Write(Encoding.Unicode.GetBytes(text))
    End Sub

    'A token whose body follows a USHORT length
    Public Sub WriteToken(ByVal token As Byte, ByVal body As TokenWriter)
        Dim bytes() As Byte = body.ToArray()
        Write(token)
        Write(CUShort(bytes.Length))
        Write(bytes)
    End Sub

    Public Sub WriteEnvChange(ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String)
        Dim body As New TokenWriter()
        body.Write(type)
        body.WriteBVarchar(newValue)
        body.WriteBVarchar(oldValue)
        WriteToken(&HE3, body)
    End Sub

    Public Sub WriteDone(ByVal token As Byte, ByVal status As Integer, ByVal curCmd As Integer, ByVal count As Long)
        Write(token)
        Write(CUShort(status))
        Write(CUShort(curCmd))
        Write(count)
    End Sub

    Public Sub WriteError(ByVal message As String)
        Dim body As New TokenWriter()
        body.Write(50000)
        body.Write(CByte(1))
        body.Write(CByte(16))
        body.WriteUsVarchar(message)
        body.WriteBVarchar("SqlServer")
        body.WriteBVarchar(String.Empty)
        body.Write(1)
        WriteToken(&HAA, body)
    End Sub

End Class

''' <summary>
''' One client connection, served on its own thread until the client closes it.
''' </summary>
Friend Class TdsConnection

    Private Const DoneMore As Integer = &H1, DoneError As Integer = &H2, DoneCount As Integer = &H10, DoneAttn As Integer = &H20
    Private Const SmpSyn As Byte = &H1, SmpAck As Byte = &H2, SmpFin As Byte = &H4, SmpData As Byte = &H8
    'SQL_Latin1_General_CP1_CI_AS
    Private Shared ReadOnly Collation() As Byte = {&H9, &H4, &HD0, &H0, &H34}

    ''' <summary>
    ''' A MARS session, or the connection itself before MARS: the request being gathered, the
    ''' DATA packets received and sent.
    ''' </summary>
    Private Class Session
        Public Request As New MemoryStream()
        Public RequestType As Byte
        Public Received, Sent As Integer
    End Class

    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly sessions As New Dictionary(Of Integer, Session)
    Private db As SqliteConnection
    Private packetSize As Integer = 4096
    Private marsRequested, mars As Boolean

    Public Sub New(ByVal client As TcpClient)
        Me.client = client
        stream = client.GetStream()
    End Sub

    Private Function ReadExactly(ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = stream.Read(buffer, done, count - done)
            If n = 0 Then Return Nothing
            done += n
        End While
        Return buffer
    End Function

    Public Sub Serve()
        Dim plain As New Session()
        Try
            Do
                If mars Then
                    Dim smp() As Byte = ReadExactly(16)
                    If smp Is Nothing Then Exit Do
                    Dim sid As Integer = BitConverter.ToUInt16(smp, 2)
                    Dim packet() As Byte = ReadExactly(BitConverter.ToInt32(smp, 4) - 16)
                    If packet Is Nothing Then Exit Do
                    Select Case smp(1)
                        Case SmpSyn
                            sessions(sid) = New Session()
                        Case SmpFin
                            sessions.Remove(sid)
                        Case SmpData
                            Dim session As Session = sessions(sid)
                            session.Received += 1
                            If Gather(session, packet) Then
                                Send(Respond(session), sid, session)
                            Else
                                SendSmp(SmpAck, sid, session, New Byte() {})
                            End If
                    End Select
                Else
                    Dim header() As Byte = ReadExactly(8)
                    If header Is Nothing Then Exit Do
                    Dim body() As Byte = ReadExactly((CInt(header(2)) << 8 Or header(3)) - 8)
                    If body Is Nothing Then Exit Do
                    If Gather(plain, header.Concat(body).ToArray()) Then
                        Dim isLogin As Boolean = plain.RequestType = &H10
                        Send(Respond(plain), -1, plain)
                        'After the login the client frames everything in MARS sessions when it asked for MARS
                        If isLogin AndAlso marsRequested Then mars = True
                    End If
                End If
            Loop
        Catch ex As IOException
        Finally
            If db IsNot Nothing Then db.Dispose()
            client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Adds a TDS packet to the session's request; True when it was the request's last packet.
    ''' </summary>
    Private Function Gather(ByVal session As Session, ByVal packet() As Byte) As Boolean
        session.RequestType = packet(0)
        session.Request.Write(packet, 8, packet.Length - 8)
        Return (packet(1) And 1) <> 0
    End Function

    Private Sub SendSmp(ByVal flags As Byte, ByVal sid As Integer, ByVal session As Session, ByVal payload() As Byte)
        Dim w As New TokenWriter()
        w.Write(CByte(&H53))
        w.Write(flags)
        w.Write(CUShort(sid))
        w.Write(16 + payload.Length)
        If flags = SmpData Then session.Sent += 1
        w.Write(session.Sent)
        w.Write(session.Received + 4)
        w.Write(payload)
        Dim bytes() As Byte = w.ToArray()
        stream.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>
    ''' Sends a response as TDS packets of the negotiated size, each in a DATA packet of its
    ''' session under MARS.
    ''' </summary>
    Private Sub Send(ByVal response() As Byte, ByVal sid As Integer, ByVal session As Session)
        Dim offset As Integer = 0
        Dim packetId As Integer = 1
        Do
            Dim size As Integer = Math.Min(packetSize - 8, response.Length - offset)
            Dim last As Boolean = offset + size = response.Length
            Dim packet(size + 7) As Byte
            packet(0) = &H4
            packet(1) = CByte(If(last, 1, 0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(5) = &H34
            packet(6) = CByte(packetId And &HFF)
            Array.Copy(response, offset, packet, 8, size)
            If mars Then
                SendSmp(SmpData, sid, session, packet)
            Else
                stream.Write(packet, 0, packet.Length)
            End If
            offset += size
            packetId += 1
            If last Then Exit Do
        Loop
    End Sub

    Private Function Respond(ByVal session As Session) As Byte()
        Dim request() As Byte = session.Request.ToArray()
        session.Request.SetLength(0)
        Select Case session.RequestType
            Case &H12
                Return PreLogin(request)
            Case &H10
                Return Login(request)
            Case &H1
                Dim headers As Integer = BitConverter.ToInt32(request, 0)
                Return Execute(Encoding.Unicode.GetString(request, headers, request.Length - headers), New Dictionary(Of String, Object), False)
            Case &H3
                Return Rpc(request)
            Case Else
                'Attention, and anything else this stand-in does not take
                Dim w As New TokenWriter()
                ' Any other request type, such as a transaction manager request, gets an empty
                ' DONE here and is not carried out, unlike SQL Server, which acts on it.
                w.WriteDone(&HFD, If(session.RequestType = &H6, DoneAttn, 0), 0, 0)
                Return w.ToArray()
        End Select
    End Function

    Private Function PreLogin(ByVal request() As Byte) As Byte()
        Dim i As Integer = 0
        While request(i) <> &HFF
            Dim offset As Integer = CInt(request(i + 1)) << 8 Or request(i + 2)
            If request(i) = &H4 Then marsRequested = request(offset) = 1
            i += 5
        End While
        'VERSION, ENCRYPTION (not supported), INSTOPT, MARS as asked
        Dim options()() As Byte = {New Byte() {12, 0, 7, 208, 0, 0}, New Byte() {2}, New Byte() {0}, Nothing, New Byte() {CByte(If(marsRequested, 1, 0))}}
        Dim w As New TokenWriter()
        Dim offsetOfData As Integer = 5 * 4 + 1
        For token As Integer = 0 To options.Length - 1
            If options(token) Is Nothing Then Continue For
            w.Write(CByte(token))
            w.Write(CByte(offsetOfData >> 8))
            w.Write(CByte(offsetOfData And &HFF))
            w.Write(CByte(0))
            w.Write(CByte(options(token).Length))
            offsetOfData += options(token).Length
        Next
        w.Write(CByte(&HFF))
        For Each value() As Byte In options.Where(Function(o) o IsNot Nothing)
            w.Write(value)
        Next
        Return w.ToArray()
    End Function

    Private Function Login(ByVal request() As Byte) As Byte()
        ' The user name and password in the login record are never read or checked, so any login
        ' succeeds, where SQL Server refuses a login whose credentials it does not accept.
        Dim requestedSize As Integer = BitConverter.ToInt32(request, 8)
        Dim database As String = Encoding.Unicode.GetString(request, BitConverter.ToUInt16(request, 68), 2 * BitConverter.ToUInt16(request, 70))
        ' An empty database name opens master here, whereas SQL Server falls back to the login's
        ' default database.
        If database = String.Empty Then database = "master"
        db = Program.OpenDatabase(database)

        Dim w As New TokenWriter()
        w.WriteEnvChange(1, database, "master")
        Dim collationChange As New TokenWriter()
        collationChange.Write(CByte(7))
        collationChange.Write(CByte(Collation.Length))
        collationChange.Write(Collation)
        collationChange.Write(CByte(0))
        w.WriteToken(&HE3, collationChange)
        Dim ack As New TokenWriter()
        ack.Write(CByte(1))
        ack.Write(New Byte() {&H74, 0, 0, &H4})
        ack.WriteBVarchar("SqlServer")
        ack.Write(New Byte() {12, 0, 7, 208})
        w.WriteToken(&HAD, ack)
        w.WriteEnvChange(4, CStr(requestedSize), CStr(packetSize))
        w.WriteDone(&HFD, 0, 0, 0)
        ' The client's requested packet size is taken as it is, while SQL Server keeps the
        ' negotiated size within its own limits.
        packetSize = requestedSize
        Return w.ToArray()
    End Function

    ''' <summary>
    ''' A remote procedure call: only sp_executesql, whose first parameter is the statement,
    ''' its second the parameters' declarations, and the rest their values.
    ''' </summary>
    Private Function Rpc(ByVal request() As Byte) As Byte()
        Dim pos As Integer = BitConverter.ToInt32(request, 0)
        Dim nameLength As Integer = BitConverter.ToUInt16(request, pos)
        pos += 2
        Dim procedure As String
        If nameLength = &HFFFF Then
            procedure = If(BitConverter.ToUInt16(request, pos) = 10, "sp_executesql", "procedure " & BitConverter.ToUInt16(request, pos))
            pos += 2
        Else
            procedure = Encoding.Unicode.GetString(request, pos, 2 * nameLength)
            pos += 2 * nameLength
        End If
        pos += 2
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While pos < request.Length
            Dim name As String = Encoding.Unicode.GetString(request, pos + 1, 2 * request(pos))
            pos += 1 + 2 * request(pos) + 1
            values.Add(New KeyValuePair(Of String, Object)(name, ReadValue(request, pos)))
        End While
        If Not procedure.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse values.Count = 0 Then
            Dim w As New TokenWriter()
            w.WriteError("Only sp_executesql is supported, not " & procedure)
            w.WriteDone(&HFE, DoneError, 0, 0)
            Return w.ToArray()
        End If
        Return Execute(CStr(values(0).Value), values.Skip(2).ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value), True)
    End Function

    ''' <summary>
    ''' Reads a parameter's TYPE_INFO and value at pos, and moves pos past them.
    ''' </summary>
    Private Shared Function ReadValue(ByVal data() As Byte, ByRef pos As Integer) As Object
        Dim type As Byte = data(pos)
        pos += 1
        Select Case type
            Case &H26, &H6D, &H68 'INTN, FLTN, BITN
                pos += 1
                Dim length As Integer = data(pos)
                pos += 1 + length
                Select Case If(length = 0, 0, type * 16 + length)
                    Case 0 : Return DBNull.Value
                    Case &H26 * 16 + 1 : Return CInt(data(pos - 1))
                    Case &H26 * 16 + 2 : Return CInt(BitConverter.ToInt16(data, pos - 2))
                    Case &H26 * 16 + 4 : Return BitConverter.ToInt32(data, pos - 4)
                    Case &H26 * 16 + 8 : Return BitConverter.ToInt64(data, pos - 8)
                    Case &H6D * 16 + 4 : Return CDbl(BitConverter.ToSingle(data, pos - 4))
                    Case &H6D * 16 + 8 : Return BitConverter.ToDouble(data, pos - 8)
                    Case Else : Return data(pos - 1) <> 0
                End Select
            Case &HE7 'NVARCHAR
                Dim maxLength As Integer = BitConverter.ToUInt16(data, pos)
                pos += 2 + 5
                Dim bytes() As Byte
                If maxLength = &HFFFF Then
                    bytes = ReadPlp(data, pos)
                Else
                    Dim length As Integer = BitConverter.ToUInt16(data, pos)
                    pos += 2
                    If length = &HFFFF Then Return DBNull.Value
                    bytes = data.Skip(pos).Take(length).ToArray()
                    pos += length
                End If
                If bytes Is Nothing Then Return DBNull.Value
                Return Encoding.Unicode.GetString(bytes)
            ' Only INTN, FLTN, BITN and NVARCHAR parameters are read; SQL Server accepts every
            ' parameter type of the protocol.
            Case Else
                Throw New NotSupportedException(String.Format("Parameter type 0x{0:X2} is not supported", type))
        End Select
    End Function

    'A partially length-prefixed value: its total length, then chunks up to one of length 0
    Private Shared Function ReadPlp(ByVal data() As Byte, ByRef pos As Integer) As Byte()
        Dim total As Long = BitConverter.ToInt64(data, pos)
        pos += 8
        If total = -1 Then Return Nothing
        Dim bytes As New MemoryStream()
        Do
            Dim chunk As Integer = BitConverter.ToInt32(data, pos)
            pos += 4
            If chunk = 0 Then Exit Do
            bytes.Write(data, pos, chunk)
            pos += chunk
        Loop
        Return bytes.ToArray()
    End Function

    ''' <summary>
    ''' Runs each statement in turn on SQLite: a query answers its columns, rows and a DONE with
    ''' its count, any other statement a DONE with the rows it changed. A statement that SQLite
    ''' refuses answers an ERROR with SQLite's message and ends the batch.
    ''' </summary>
    Private Function Execute(ByVal sql As String, ByVal parameters As Dictionary(Of String, Object), ByVal inProc As Boolean) As Byte()
        Dim w As New TokenWriter()
        Dim statements As List(Of String) = Program.SplitStatements(sql)
        Dim doneToken As Byte = CByte(If(inProc, &HFF, &HFD))
        Dim failed As Boolean = False
        For i As Integer = 0 To statements.Count - 1
            Dim more As Integer = If(i < statements.Count - 1 OrElse inProc, DoneMore, 0)
            Try
                Using command As New SqliteCommand(statements(i), db)
                    For Each parameter As KeyValuePair(Of String, Object) In parameters
                        command.Parameters.AddWithValue(parameter.Key, parameter.Value)
                    Next
                    Using reader As SqliteDataReader = command.ExecuteReader()
                        If reader.FieldCount > 0 Then
                            Dim count As Integer = WriteResult(w, reader)
                            w.WriteDone(doneToken, more Or DoneCount, &HC1, count)
                        Else
                            Dim count As Integer = reader.RecordsAffected
                            w.WriteDone(doneToken, more Or If(count >= 0, DoneCount, 0), 0, Math.Max(count, 0))
                        End If
                    End Using
                End Using
            Catch ex As SqliteException
                w.WriteError(ex.Message)
                w.WriteDone(doneToken, DoneError Or If(inProc, DoneMore, 0), 0, 0)
                failed = True
                Exit For
            End Try
        Next
        If statements.Count = 0 AndAlso Not inProc Then w.WriteDone(doneToken, 0, 0, 0)
        If inProc Then
            w.Write(CByte(&H79))
            w.Write(If(failed, 1, 0))
            w.WriteDone(&HFE, 0, 0, 0)
        End If
        Return w.ToArray()
    End Function

    ''' <summary>
    ''' Writes COLMETADATA and the ROWs of a query. A column declared int is an int, one declared
    ''' float or real a float, anything else nvarchar; a column with no declared type takes the
    ''' type of its first value. Returns the number of rows.
    ''' </summary>
    Private Shared Function WriteResult(ByVal w As TokenWriter, ByVal reader As SqliteDataReader)
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            For i As Integer = 0 To row.Length - 1
                Try
                    row(i) = reader.GetValue(i)
                Catch ex As Exception
                    ' A value the reader fails to produce is sent as NULL, so a conversion failure
                    ' shows up as a null column rather than an error as it would from SQL Server.
                    row(i) = DBNull.Value
                End Try
            Next
            rows.Add(row)
        End While
        Dim kinds(reader.FieldCount - 1) As Char
        For i As Integer = 0 To kinds.Length - 1
            Dim declared As String = reader.GetDataTypeName(i).ToLowerInvariant()
            If declared = String.Empty Then
                Dim column As Integer = i
                Dim first As Object = rows.Select(Function(r) r(column)).FirstOrDefault(Function(v) Not IsDBNull(v))
                declared = If(TypeOf first Is Long OrElse TypeOf first Is Integer, "bigint", If(TypeOf first Is Double, "float", "text"))
            End If
            kinds(i) = If(declared.StartsWith("int"), "I"c, If(declared.Contains("int"), "L"c,
                       If({"float", "real", "double", "decimal", "numeric"}.Any(Function(t) declared.Contains(t)), "F"c, "S"c)))
        Next

        ' Result columns are only ever described as int, bigint, float or nvarchar with an
        ' 8000-byte maximum in one fixed collation, where SQL Server describes each column by its
        ' real type, length and collation.
        w.Write(CByte(&H81))
        w.Write(CUShort(kinds.Length))
        For i As Integer = 0 To kinds.Length - 1
            w.Write(0)
            w.Write(CUShort(1))
            Select Case kinds(i)
                Case "I"c : w.Write(New Byte() {&H26, 4})
                Case "L"c : w.Write(New Byte() {&H26, 8})
                Case "F"c : w.Write(New Byte() {&H6D, 8})
                Case Else
                    w.Write(CByte(&HE7))
                    w.Write(CUShort(8000))
                    w.Write(Collation)
            End Select
            w.WriteBVarchar(reader.GetName(i))
        Next
        For Each row() As Object In rows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To kinds.Length - 1
                Dim value As Object = row(i)
                If kinds(i) = "S"c Then
                    If IsDBNull(value) Then
                        w.Write(CUShort(&HFFFF))
                    Else
                        Dim bytes() As Byte = Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture))
                        w.Write(CUShort(bytes.Length))
                        w.Write(bytes)
                    End If
                ElseIf IsDBNull(value) Then
                    w.Write(CByte(0))
                ElseIf kinds(i) = "I"c Then
                    w.Write(CByte(4))
                    w.Write(Convert.ToInt32(value, CultureInfo.InvariantCulture))
                ElseIf kinds(i) = "L"c Then
                    w.Write(CByte(8))
                    w.Write(Convert.ToInt64(value, CultureInfo.InvariantCulture))
                Else
                    w.Write(CByte(8))
                    w.Write(Convert.ToDouble(value, CultureInfo.InvariantCulture))
                End If
            Next
        Next
        Return rows.Count
    End Function

End Class
