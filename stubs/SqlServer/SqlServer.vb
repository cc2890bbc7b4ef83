' Stand-in for SQL Server, for sqlServerInter (005_part): it listens on 127.0.0.1 and speaks the part of
' TDS 7.4 that Mono's SqlClient uses: prelogin (no encryption), login (any user accepted), SQL batch,
' RPC sp_executesql with its parameters (int, bigint, smallint, tinyint, float, real, bit, nvarchar,
' ntext, varbinary, NULL) and attention. Each statement runs on SQLite through Mono.Data.Sqlite, on the
' database file given on the command line. Result sets go back as column metadata and rows, other
' statements as a done token with the affected row count, SQLite's errors as error tokens.
' Start: mono SqlServer.exe PORT DATABASEFILE (port 0 takes a free one; the first line printed names it).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Mono.Data.Sqlite

Module SqlServer
    Const packetSize As Integer = 4096
    Const doneMore As Integer = &H1, doneError As Integer = &H2, doneCount As Integer = &H10, doneAttention As Integer = &H20

    Sub Main(ByVal args() As String)
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("listening on " & listener.LocalEndpoint.ToString())
        Console.Out.Flush()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New Threading.Thread(Sub() serve(client, args(1)))
            session.IsBackground = True
            session.Start()
        Loop
    End Sub

    ''' <summary>
    ''' One client connection on its own SQLite connection: each request message gets one reply message.
    ''' </summary>
    Sub serve(ByVal client As TcpClient, ByVal databaseFile As String)
        Try
            Using db As New SqliteConnection("Data Source=" & databaseFile)
                db.Open()
                Dim stream As NetworkStream = client.GetStream()
                Dim type As Byte
                Dim request() As Byte = readMessage(stream, type)
                While request IsNot Nothing
                    Dim reply As New MemoryStream
                    Dim w As New BinaryWriter(reply, Encoding.Unicode)
                    Try
                        Select Case type
                            Case &H12
                                prelogin(w)
                            Case &H10
                                login(request, w)
                            Case &H1 ' SQL batch: the text follows the ALL_HEADERS block
                                Dim skip As Integer = BitConverter.ToInt32(request, 0)
                                run(db, Encoding.Unicode.GetString(request, skip, request.Length - skip), New List(Of SqliteParameter), w, False)
                            Case &H3
                                rpc(db, request, w)
                            Case &H6
                                done(w, &HFD, doneAttention, 0, 0)
                            Case Else
                                Throw New NotSupportedException("request type " & type & " is not served")
                        End Select
                    Catch ex As Exception
                        reply.SetLength(0)
                        failure(w, ex.Message, If(type = &H3, &HFE, &HFD))
                    End Try
                    writeMessage(stream, reply.ToArray())
                    request = readMessage(stream, type)
                End While
            End Using
        Catch ex As IOException
            ' The client went away.
        Finally
            client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the packets of one message up to the one marked end of message; Nothing at end of stream.
    ''' </summary>
    Function readMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not readFully(stream, header) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not readFully(stream, body) Then Return Nothing
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Function readFully(ByVal stream As Stream, ByVal buffer() As Byte) As Boolean
        Dim got As Integer = 0
        While got < buffer.Length
            Dim n As Integer = stream.Read(buffer, got, buffer.Length - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ''' <summary>
    ''' Sends a reply as tabular result packets (type 4) of at most packetSize bytes.
    ''' </summary>
    Sub writeMessage(ByVal stream As Stream, ByVal message() As Byte)
        Dim offset As Integer = 0
        Dim id As Integer = 1
        Do
            Dim size As Integer = Math.Min(packetSize - 8, message.Length - offset)
            Dim last As Boolean = (offset + size = message.Length)
            Dim header() As Byte = {4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, CByte(id And 255), 0}
            stream.Write(header, 0, 8)
            stream.Write(message, offset, size)
            offset += size
            id += 1
        Loop Until offset = message.Length
    End Sub

    Sub prelogin(ByVal w As BinaryWriter)
        ' Option table: VERSION (0) at offset 11, 6 bytes; ENCRYPTION (1) at offset 17, 1 byte; end.
        ' Version 14.0; encryption 2 = not supported, so nothing is encrypted.
        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 14, 0, 0, 0, 0, 0, 2})
    End Sub

    ''' <summary>
    ''' Any user is accepted. The database named in the login becomes the current one.
    ''' </summary>
    Sub login(ByVal request() As Byte, ByVal w As BinaryWriter)
        Dim database As String = Encoding.Unicode.GetString(request, BitConverter.ToUInt16(request, 68), 2 * BitConverter.ToUInt16(request, 70))
        token(w, &HE3, Sub(b) envChange(b, 1, database))
        ' Default collation (LCID 1033, case-insensitive), which the client sends back with text parameters.
        token(w, &HE3, Sub(b) b.Write(New Byte() {7, 5, 9, 4, &HD0, 0, &H34, 0}))
        token(w, &HE3, Sub(b) envChange(b, 4, packetSize.ToString()))
        token(w, &HAD, Sub(b)
                           b.Write(New Byte() {1, &H74, 0, 0, 4}) ' SQL interface, TDS 7.4
                           bVarchar(b, "SQL Server stand-in")
                           b.Write(New Byte() {14, 0, 0, 0})
                       End Sub)
        done(w, &HFD, 0, 0, 0)
    End Sub

    Sub envChange(ByVal w As BinaryWriter, ByVal type As Byte, ByVal value As String)
        w.Write(type)
        bVarchar(w, value)
        bVarchar(w, "")
    End Sub

    ''' <summary>
    ''' Only sp_executesql is served: its first parameter is the statement, its second the parameter
    ''' declarations, the rest the values bound to the statement's @names.
    ''' </summary>
    Sub rpc(ByVal db As SqliteConnection, ByVal request() As Byte, ByVal w As BinaryWriter)
        Dim pos As Integer = BitConverter.ToInt32(request, 0)
        Dim nameLength As Integer = BitConverter.ToUInt16(request, pos)
        Dim name As String
        If nameLength = &HFFFF Then
            name = If(BitConverter.ToUInt16(request, pos + 2) = 10, "sp_executesql", "procedure " & BitConverter.ToUInt16(request, pos + 2))
            pos += 4
        Else
            name = Encoding.Unicode.GetString(request, pos + 2, 2 * nameLength)
            pos += 2 + 2 * nameLength
        End If
        pos += 2 ' option flags
        Dim parameters As New List(Of SqliteParameter)
        While pos < request.Length
            Dim parameterName As String = Encoding.Unicode.GetString(request, pos + 1, 2 * request(pos))
            pos += 2 + 2 * request(pos) ' name, then status flags
            parameters.Add(New SqliteParameter(parameterName, readValue(request, pos)))
        End While
        If name.ToLowerInvariant() <> "sp_executesql" OrElse parameters.Count = 0 Then Throw New NotSupportedException(name & " is not served")
        Dim sql As String = CStr(parameters(0).Value)
        parameters.RemoveRange(0, Math.Min(2, parameters.Count))
        run(db, sql, parameters, w, True)
    End Sub

    ''' <summary>
    ''' One parameter value: its TYPE_INFO, then the value. A NULL comes back as DBNull.
    ''' </summary>
    Function readValue(ByVal request() As Byte, ByRef pos As Integer) As Object
        Dim type As Byte = request(pos)
        Select Case type
            Case &H26, &H6D, &H68 ' INTN, FLTN, BITN: maximum length, length, value
                Dim length As Integer = request(pos + 2)
                Dim start As Integer = pos + 3
                pos = start + length
                If length = 0 Then Return DBNull.Value
                If type = &H68 Then Return request(start) <> 0
                If type = &H6D Then Return If(length = 4, CDbl(BitConverter.ToSingle(request, start)), BitConverter.ToDouble(request, start))
                Select Case length
                    Case 1 : Return request(start)
                    Case 2 : Return BitConverter.ToInt16(request, start)
                    Case 4 : Return BitConverter.ToInt32(request, start)
                    Case Else : Return BitConverter.ToInt64(request, start)
                End Select
            Case &HE7, &HEF, &HA5, &HAD ' NVARCHAR, NCHAR (with collation), VARBINARY, BINARY
                Dim maxLength As Integer = BitConverter.ToUInt16(request, pos + 1)
                pos += If(type = &HE7 OrElse type = &HEF, 8, 3)
                Dim data() As Byte = readBytes(request, pos, maxLength = &HFFFF)
                If data Is Nothing Then Return DBNull.Value
                If type = &HE7 OrElse type = &HEF Then Return Encoding.Unicode.GetString(data)
                Return data
            Case &H63 ' NTEXT (a statement over 4000 characters): maximum length, collation, length, text
                Dim length As Integer = BitConverter.ToInt32(request, pos + 10)
                pos += 14 + Math.Max(length, 0)
                If length < 0 Then Return DBNull.Value
                Return Encoding.Unicode.GetString(request, pos - length, length)
            Case Else
                Throw New NotSupportedException("parameter type " & type & " is not served")
        End Select
    End Function

    ''' <summary>
    ''' A length-prefixed value, or for a (max) type a PLP value in chunks; Nothing for NULL.
    ''' </summary>
    Function readBytes(ByVal request() As Byte, ByRef pos As Integer, ByVal plp As Boolean) As Byte()
        Dim data As New MemoryStream
        If plp Then
            If BitConverter.ToUInt64(request, pos) = ULong.MaxValue Then pos += 8 : Return Nothing
            pos += 8
            Dim chunk As Integer
            Do
                chunk = BitConverter.ToInt32(request, pos)
                data.Write(request, pos + 4, chunk)
                pos += 4 + chunk
            Loop While chunk > 0
        Else
            Dim length As Integer = BitConverter.ToUInt16(request, pos)
            pos += 2
            If length = &HFFFF Then Return Nothing
            data.Write(request, pos, length)
            pos += length
        End If
        Return data.ToArray()
    End Function

    ''' <summary>
    ''' Runs the statements on SQLite: each result set goes back as metadata, rows and a done token;
    ''' the last done token carries the affected row count. inProc: the done tokens of an RPC.
    ''' </summary>
    Sub run(ByVal db As SqliteConnection, ByVal sql As String, ByVal parameters As List(Of SqliteParameter), ByVal w As BinaryWriter, ByVal inProc As Boolean)
        Dim affected As Integer
        Using command As New SqliteCommand(sql, db)
            For Each p As SqliteParameter In parameters
                command.Parameters.Add(p)
            Next
            Using reader As SqliteDataReader = command.ExecuteReader()
                Do
                    If reader.FieldCount > 0 Then resultSet(reader, w, If(inProc, &HFF, &HFD))
                Loop While reader.NextResult()
                reader.Close()
                affected = reader.RecordsAffected
            End Using
        End Using
        done(w, If(inProc, &HFE, &HFD), If(affected >= 0, doneCount, 0), 0, Math.Max(affected, 0))
    End Sub

    ''' <summary>
    ''' Column types follow the reader's field types: integers as INTN, Double and Single as FLTN,
    ''' Boolean as BITN, byte arrays as varbinary(max), anything else as nvarchar(max) text.
    ''' </summary>
    Sub resultSet(ByVal reader As SqliteDataReader, ByVal w As BinaryWriter, ByVal doneToken As Byte)
        Dim types(reader.FieldCount - 1) As Type
        w.Write(CByte(&H81))
        w.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            types(i) = reader.GetFieldType(i)
            w.Write(0) ' user type
            w.Write(CUShort(1)) ' flags: nullable
            Select Case fixedSize(types(i))
                Case 0
                    w.Write(New Byte() {If(types(i) Is GetType(Byte()), &HA5, &HE7), &HFF, &HFF})
                    If types(i) IsNot GetType(Byte()) Then w.Write(New Byte() {9, 4, &HD0, 0, &H34})
                Case Else
                    w.Write(New Byte() {fixedType(types(i)), fixedSize(types(i))})
            End Select
            bVarchar(w, reader.GetName(i))
        Next
        Dim rows As Long = 0
        While reader.Read()
            w.Write(CByte(&HD1))
            For i As Integer = 0 To reader.FieldCount - 1
                writeValue(w, types(i), reader.GetValue(i))
            Next
            rows += 1
        End While
        done(w, doneToken, doneMore Or doneCount, &HC1, rows)
    End Sub

    Function fixedSize(ByVal t As Type) As Byte
        Select Case Type.GetTypeCode(t)
            Case TypeCode.Byte, TypeCode.Boolean : Return 1
            Case TypeCode.Int16 : Return 2
            Case TypeCode.Int32, TypeCode.Single : Return 4
            Case TypeCode.Int64, TypeCode.Double : Return 8
            Case Else : Return 0
        End Select
    End Function

    Function fixedType(ByVal t As Type) As Byte
        If t Is GetType(Boolean) Then Return &H68
        If t Is GetType(Double) OrElse t Is GetType(Single) Then Return &H6D
        Return &H26
    End Function

    Sub writeValue(ByVal w As BinaryWriter, ByVal t As Type, ByVal value As Object)
        Dim size As Byte = fixedSize(t)
        If size = 0 Then
            If Convert.IsDBNull(value) Then w.Write(ULong.MaxValue) : Return
            Dim data() As Byte = If(t Is GetType(Byte()), DirectCast(value, Byte()), Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)))
            w.Write(CLng(data.Length))
            If data.Length > 0 Then
                w.Write(data.Length)
                w.Write(data)
            End If
            w.Write(0) ' last chunk
        ElseIf Convert.IsDBNull(value) Then
            w.Write(CByte(0))
        Else
            w.Write(size)
            If t Is GetType(Boolean) Then
                w.Write(CByte(If(Convert.ToBoolean(value), 1, 0)))
            ElseIf t Is GetType(Double) Then
                w.Write(Convert.ToDouble(value))
            ElseIf t Is GetType(Single) Then
                w.Write(Convert.ToSingle(value))
            Else
                w.Write(BitConverter.GetBytes(Convert.ToInt64(value)), 0, size)
            End If
        End If
    End Sub

    Sub failure(ByVal w As BinaryWriter, ByVal message As String, ByVal doneToken As Byte)
        token(w, &HAA, Sub(b)
                           b.Write(50000) ' number
                           b.Write(New Byte() {1, 16}) ' state, class (an error)
                           b.Write(CUShort(message.Length))
                           b.Write(Encoding.Unicode.GetBytes(message))
                           bVarchar(b, "") ' server
                           bVarchar(b, "") ' procedure
                           b.Write(1) ' line
                       End Sub)
        done(w, doneToken, doneError, 0, 0)
    End Sub

    Sub done(ByVal w As BinaryWriter, ByVal doneToken As Byte, ByVal status As Integer, ByVal command As Integer, ByVal rows As Long)
        w.Write(doneToken)
        w.Write(CUShort(status))
        w.Write(CUShort(command))
        w.Write(rows)
    End Sub

    ''' <summary>
    ''' A token with a two-byte length: fill writes its body.
    ''' </summary>
    Sub token(ByVal w As BinaryWriter, ByVal type As Byte, ByVal fill As Action(Of BinaryWriter))
        Dim body As New MemoryStream
        fill(New BinaryWriter(body))
        w.Write(type)
        w.Write(CUShort(body.Length))
        w.Write(body.ToArray())
    End Sub

    Sub bVarchar(ByVal w As BinaryWriter, ByVal s As String)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub
End Module
