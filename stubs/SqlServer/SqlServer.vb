' Stand-in for SQL Server: not the real server. It listens on 127.0.0.1 and speaks just enough of
' the TDS protocol for System.Data.SqlClient: pre-login (no encryption), login, SQL batches, RPC
' calls to sp_executesql (string parameters) and attention. Every statement, with its parameters,
' is handed to SQLite over the database file given on the command line; the rows, column names,
' types and NULLs it gives go back as a result set, its errors as TDS errors.
'     mono SqlServer.exe PORT DATABASE_FILE
' Connection string: "Data Source=127.0.0.1,PORT;Initial Catalog=NAME;User ID=X;Password=X"
' (any login is accepted; the catalog name is only echoed).
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Microsoft.Data.Sqlite

Module SqlServer

    ' Message types of the TDS packet header.
    Private Const SQL_BATCH As Byte = &H1
    Private Const RPC As Byte = &H3
    Private Const ATTENTION As Byte = &H6
    Private Const LOGIN7 As Byte = &H10
    Private Const PRELOGIN As Byte = &H12

    ' Tokens of a reply.
    Private Const DONE As Byte = &HFD
    Private Const DONEPROC As Byte = &HFE
    Private Const DONEINPROC As Byte = &HFF
    Private Const DONE_MORE As Integer = &H1
    Private Const DONE_ERROR As Integer = &H2
    Private Const DONE_COUNT As Integer = &H10
    Private Const DONE_ATTN As Integer = &H20

    ' Types used for result columns and read from parameters.
    Private Const INTN As Byte = &H26
    Private Const FLTN As Byte = &H6D
    Private Const BIGVARBINARY As Byte = &HA5
    Private Const BIGVARCHAR As Byte = &HA7
    Private Const BIGCHAR As Byte = &HAF
    Private Const NVARCHAR As Byte = &HE7
    Private Const NCHAR As Byte = &HEF
    Private Const NTEXT As Byte = &H63
    Private Const MAX_LENGTH As Integer = &HFFFF

    ' Latin1_General_CI_AS (code page 1252), sent as the server's collation.
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub Main(args As String())
        Dim port = Integer.Parse(args(0))
        Dim databaseFile = Path.GetFullPath(args(1))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1," & port & " over " & databaseFile)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client, databaseFile)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    ''' <summary>One client connection: one SQLite connection, messages answered in turn.</summary>
    Private Sub Serve(connection As TcpClient, databaseFile As String)
        Try
            Using client = connection, db As New SqliteConnection("Data Source=" & databaseFile)
                db.Open()
                Dim stream = client.GetStream()
                Do
                    Dim type As Byte
                    Dim message = ReadMessage(stream, type)
                    If message Is Nothing Then Exit Do
                    Select Case type
                        Case PRELOGIN : Send(stream, PreLoginReply())
                        Case LOGIN7 : Send(stream, LoginReply(message))
                        Case SQL_BATCH : Send(stream, BatchReply(db, message))
                        Case RPC : Send(stream, RpcReply(db, message))
                        Case ATTENTION : Send(stream, DoneToken(DONE, DONE_ATTN, 0))
                    End Select
                Loop
            End Using
        Catch ex As IOException
            ' The client went away.
        End Try
    End Sub

#Region "Packets"

    ''' <summary>Reads the packets of one message and returns its joined payload (Nothing at end of stream).</summary>
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim payload As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(stream, header) Then Return Nothing
            type = header(0)
            Dim data(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFully(stream, data) Then Return Nothing
            payload.Write(data, 0, data.Length)
            If (header(1) And 1) <> 0 Then Return payload.ToArray()
        Loop
    End Function

    Private Function ReadFully(stream As Stream, buffer As Byte()) As Boolean
        Dim read = 0
        While read < buffer.Length
            Dim n = stream.Read(buffer, read, buffer.Length - read)
            If n = 0 Then Return False
            read += n
        End While
        Return True
    End Function

    ''' <summary>Sends a reply as tabular-result packets of at most 4096 bytes, the last marked end of message.</summary>
    Private Sub Send(stream As Stream, reply As Byte())
        Dim offset = 0
        Dim packetId = 1
        Do
            Dim size = Math.Min(4096 - 8, reply.Length - offset)
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = If(offset + size >= reply.Length, 1, 0)
            packet(2) = (size + 8) >> 8
            packet(3) = (size + 8) And 255
            packet(6) = packetId And 255
            Array.Copy(reply, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
            packetId += 1
        Loop While offset < reply.Length
    End Sub

#End Region

#Region "Login"

    ''' <summary>Version 14.0, encryption not supported, instance matched, no MARS.</summary>
    Private Function PreLoginReply() As Byte()
        Dim options = {0, 6, 1, 1, 2, 1, 4, 1}   ' (option, length) pairs: VERSION, ENCRYPTION, INSTOPT, MARS
        Dim values As Byte() = {14, 0, 0, 0, 0, 0, 2, 0, 0}
        Dim reply As New MemoryStream()
        Dim offset = options.Length \ 2 * 5 + 1
        For i = 0 To options.Length - 1 Step 2
            reply.Write({CByte(options(i)), CByte(offset >> 8), CByte(offset And 255), 0, CByte(options(i + 1))}, 0, 5)
            offset += options(i + 1)
        Next
        reply.WriteByte(&HFF)
        reply.Write(values, 0, values.Length)
        Return reply.ToArray()
    End Function

    ''' <summary>Accepts any login: database and collation changes, login acknowledgement (TDS 7.4), DONE.</summary>
    Private Function LoginReply(login As Byte()) As Byte()
        Dim database = Encoding.Unicode.GetString(login, BitConverter.ToUInt16(login, 68), BitConverter.ToUInt16(login, 70) * 2)
        If database = "" Then database = "master"
        Dim reply As New BinaryWriter(New MemoryStream())

        Dim envChange As New BinaryWriter(New MemoryStream())
        envChange.Write(CByte(1))
        WriteBVarChar(envChange, database)
        WriteBVarChar(envChange, "")
        WriteToken(reply, &HE3, envChange)

        envChange = New BinaryWriter(New MemoryStream())
        envChange.Write(CByte(7))
        envChange.Write(CByte(Collation.Length))
        envChange.Write(Collation)
        envChange.Write(CByte(0))
        WriteToken(reply, &HE3, envChange)

        Dim loginAck As New BinaryWriter(New MemoryStream())
        loginAck.Write(CByte(1))
        loginAck.Write(New Byte() {&H74, 0, 0, &H4})
        WriteBVarChar(loginAck, "SqlServer stand-in")
        loginAck.Write(New Byte() {14, 0, 0, 0})
        WriteToken(reply, &HAD, loginAck)

        reply.Write(DoneToken(DONE, 0, 0))
        Return DirectCast(reply.BaseStream, MemoryStream).ToArray()
    End Function

#End Region

#Region "Statements"

    ''' <summary>A SQL batch: the text after the ALL_HEADERS block, run without parameters.</summary>
    Private Function BatchReply(db As SqliteConnection, message As Byte()) As Byte()
        Dim headersLength = BitConverter.ToInt32(message, 0)
        Dim sql = Encoding.Unicode.GetString(message, headersLength, message.Length - headersLength)
        Return Execute(db, sql, New Dictionary(Of String, Object), DONE, DONE)
    End Function

    ''' <summary>
    ''' An RPC call to sp_executesql: the first parameter is the statement, the second declares the
    ''' parameters, the rest are their values by name.
    ''' </summary>
    Private Function RpcReply(db As SqliteConnection, message As Byte()) As Byte()
        Dim sql As String = Nothing
        Dim parameters As New Dictionary(Of String, Object)
        Try
            Dim r As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
            r.BaseStream.Position = r.ReadInt32()
            Dim nameLength = r.ReadUInt16()
            Dim procedure = If(nameLength = &HFFFF, If(r.ReadUInt16() = 10, "sp_executesql", "?"), New String(r.ReadChars(nameLength)))
            If Not procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                Throw New NotSupportedException("Only sp_executesql can be called, not " & procedure)
            End If
            r.ReadUInt16()   ' option flags
            Dim index = 0
            While r.BaseStream.Position < r.BaseStream.Length
                Dim name = New String(r.ReadChars(r.ReadByte()))
                r.ReadByte()   ' status flags
                Dim value = ReadValue(r)
                If index = 0 Then
                    sql = value
                ElseIf index > 1 Then
                    parameters(name) = value
                End If
                index += 1
            End While
        Catch ex As NotSupportedException
            Return ErrorReply(0, ex.Message, DONEPROC)
        End Try
        Return Execute(db, sql, parameters, DONEINPROC, DONEPROC)
    End Function

    ''' <summary>A parameter value of a character type (Nothing for NULL).</summary>
    Private Function ReadValue(r As BinaryReader) As String
        Dim type = r.ReadByte()
        If type = NTEXT Then   ' a statement longer than 4000 characters
            r.ReadBytes(4 + 5)   ' maximum length, collation
            Dim length = r.ReadInt32()
            Return If(length < 0, Nothing, Encoding.Unicode.GetString(r.ReadBytes(length)))
        End If
        If type <> NVARCHAR AndAlso type <> NCHAR AndAlso type <> BIGVARCHAR AndAlso type <> BIGCHAR Then
            Throw New NotSupportedException("Parameter type 0x" & type.ToString("X2") & " is not supported")
        End If
        Dim maxLength = r.ReadUInt16()
        r.ReadBytes(5)   ' collation
        Dim data As Byte() = Nothing
        If maxLength = MAX_LENGTH Then
            Dim total = r.ReadUInt64()
            If total <> &HFFFFFFFFFFFFFFFFUL Then
                Dim chunks As New MemoryStream()
                Dim chunk = r.ReadUInt32()
                While chunk > 0
                    chunks.Write(r.ReadBytes(chunk), 0, chunk)
                    chunk = r.ReadUInt32()
                End While
                data = chunks.ToArray()
            End If
        Else
            Dim length = r.ReadUInt16()
            If length <> MAX_LENGTH Then data = r.ReadBytes(length)
        End If
        If data Is Nothing Then Return Nothing
        Return If(type = NVARCHAR OrElse type = NCHAR, Encoding.Unicode, Encoding.GetEncoding(1252)).GetString(data)
    End Function

    ''' <summary>
    ''' Runs the statement(s) on SQLite and writes each result set (columns, rows, DONE) and a final
    ''' DONE with the rows changed; a SQLite error becomes an ERROR token and a DONE marked error.
    ''' </summary>
    Private Function Execute(db As SqliteConnection, sql As String, parameters As Dictionary(Of String, Object), innerDone As Byte, finalDone As Byte) As Byte()
        Dim reply As New BinaryWriter(New MemoryStream())
        Try
            Using command = db.CreateCommand()
                command.CommandText = sql
                For Each parameter In parameters
                    command.Parameters.AddWithValue(parameter.Key, If(parameter.Value, DBNull.Value))
                Next
                Using reader = command.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then
                            Dim rows As New List(Of Object())
                            While reader.Read()
                                Dim row(reader.FieldCount - 1) As Object
                                reader.GetValues(row)
                                rows.Add(row)
                            End While
                            WriteResultSet(reply, reader, rows)
                            reply.Write(DoneToken(innerDone, DONE_MORE Or DONE_COUNT, rows.Count))
                        End If
                    Loop While reader.NextResult()
                    Dim changed = reader.RecordsAffected
                    reply.Write(DoneToken(finalDone, If(changed >= 0, DONE_COUNT, 0), Math.Max(changed, 0)))
                End Using
            End Using
        Catch ex As SqliteException
            reply.Write(ErrorReply(ex.SqliteErrorCode, ex.Message, finalDone))
        End Try
        Return DirectCast(reply.BaseStream, MemoryStream).ToArray()
    End Function

    ''' <summary>ERROR token (class 16) followed by a DONE marked error.</summary>
    Private Function ErrorReply(number As Integer, text As String, finalDone As Byte) As Byte()
        Dim reply As New BinaryWriter(New MemoryStream())
        Dim body As New BinaryWriter(New MemoryStream())
        body.Write(number)
        body.Write(CByte(1))    ' state
        body.Write(CByte(16))   ' class
        body.Write(CUShort(text.Length))
        body.Write(Encoding.Unicode.GetBytes(text))
        WriteBVarChar(body, "SqlServer")
        WriteBVarChar(body, "")
        body.Write(1)           ' line
        WriteToken(reply, &HAA, body)
        reply.Write(DoneToken(finalDone, DONE_ERROR, 0))
        Return DirectCast(reply.BaseStream, MemoryStream).ToArray()
    End Function

#End Region

#Region "Result sets"

    ''' <summary>
    ''' Column metadata and rows. A column's type follows what SQLite gave: integers as bigint, numbers
    ''' as float, blobs as varbinary(max), anything else as nvarchar(max); a column of NULLs only
    ''' follows its declared type.
    ''' </summary>
    Private Sub WriteResultSet(reply As BinaryWriter, reader As SqliteDataReader, rows As List(Of Object()))
        Dim types(reader.FieldCount - 1) As Byte
        reply.Write(CByte(&H81))
        reply.Write(CUShort(reader.FieldCount))
        For i = 0 To reader.FieldCount - 1
            Dim column = i
            Dim kinds = rows.Select(Function(row) row(column)).Where(Function(v) Not IsDBNull(v)).Select(Function(v) v.GetType()).Distinct().ToList()
            If kinds.Count = 0 Then
                Dim declared = reader.GetDataTypeName(i).ToUpperInvariant()
                types(i) = If(declared.Contains("INT"), INTN,
                           If(declared.Contains("REAL") OrElse declared.Contains("FLOA") OrElse declared.Contains("DOUB"), FLTN,
                           If(declared = "BLOB", BIGVARBINARY, NVARCHAR)))
            ElseIf kinds.All(Function(k) k Is GetType(Long)) Then
                types(i) = INTN
            ElseIf kinds.All(Function(k) k Is GetType(Long) OrElse k Is GetType(Double)) Then
                types(i) = FLTN
            ElseIf kinds.All(Function(k) k Is GetType(Byte())) Then
                types(i) = BIGVARBINARY
            Else
                types(i) = NVARCHAR
            End If
            reply.Write(0)               ' user type
            reply.Write(CUShort(1))      ' flags: nullable
            reply.Write(types(i))
            Select Case types(i)
                Case INTN, FLTN : reply.Write(CByte(8))
                Case BIGVARBINARY : reply.Write(CUShort(MAX_LENGTH))
                Case NVARCHAR
                    reply.Write(CUShort(MAX_LENGTH))
                    reply.Write(Collation)
            End Select
            WriteBVarChar(reply, reader.GetName(i))
        Next
        For Each row In rows
            reply.Write(CByte(&HD1))
            For i = 0 To row.Length - 1
                Dim value = row(i)
                Select Case types(i)
                    Case INTN, FLTN
                        If IsDBNull(value) Then
                            reply.Write(CByte(0))
                        Else
                            reply.Write(CByte(8))
                            If types(i) = INTN Then reply.Write(CLng(value)) Else reply.Write(CDbl(value))
                        End If
                    Case Else
                        If IsDBNull(value) Then
                            reply.Write(&HFFFFFFFFFFFFFFFFUL)
                        Else
                            Dim data = If(types(i) = BIGVARBINARY, DirectCast(value, Byte()),
                                          Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture)))
                            reply.Write(CULng(data.Length))
                            If data.Length > 0 Then
                                reply.Write(data.Length)
                                reply.Write(data)
                            End If
                            reply.Write(0)
                        End If
                End Select
            Next
        Next
    End Sub

#End Region

#Region "Tokens"

    Private Function DoneToken(token As Byte, status As Integer, count As Long) As Byte()
        Dim done As New BinaryWriter(New MemoryStream())
        done.Write(token)
        done.Write(CUShort(status))
        done.Write(CUShort(0))
        done.Write(count)
        Return DirectCast(done.BaseStream, MemoryStream).ToArray()
    End Function

    ''' <summary>Token byte, 2-byte length, body.</summary>
    Private Sub WriteToken(reply As BinaryWriter, token As Byte, body As BinaryWriter)
        Dim data = DirectCast(body.BaseStream, MemoryStream).ToArray()
        reply.Write(token)
        reply.Write(CUShort(data.Length))
        reply.Write(data)
    End Sub

    Private Sub WriteBVarChar(writer As BinaryWriter, text As String)
        writer.Write(CByte(text.Length))
        writer.Write(Encoding.Unicode.GetBytes(text))
    End Sub

#End Region

End Module
