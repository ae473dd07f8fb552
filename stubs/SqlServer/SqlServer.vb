' Stand-in for Microsoft SQL Server, which cannot be had here. It speaks the part of TDS 7.4 that
' System.Data.SqlClient uses (PRELOGIN without encryption, LOGIN7, SQL batches, RPC calls and
' sp_executesql) on 127.0.0.1 and keeps its data in one SQLite file through Mono.Data.Sqlite.
' The tables and the procedures the library calls are defined in schema.sql, read at start.
' Usage: mono SqlServer.exe PORT DATABASE_FILE
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Module SqlServer

    Private ReadOnly Collation() As Byte = {&H9, &H4, &HD0, &H0, &H34}
    Private Const PacketSize As Integer = 4096
    Private db As SqliteConnection

    Sub Main(ByVal args() As String)
        db = New SqliteConnection("Data Source=" & args(1))
        db.Open()
        Using schema As New SqliteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")), db)
            schema.ExecuteNonQuery()
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("Listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim message As Byte() = Nothing
            Try
                Do
                    Select Case ReadMessage(stream, message)
                        Case -1 : Exit Do
                        Case &H12 : Reply(stream, PreloginReply())
                        Case &H10 : Reply(stream, LoginReply())
                        Case &H1 : Reply(stream, Batch(message))
                        Case &H3 : Reply(stream, Rpc(message))
                        Case &H6 : Reply(stream, Done(&HFD, &H20, 0, 0))
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' One request: the packets up to the one marked end of message. Returns its type, or -1 when
    ' the client has gone.
    Private Function ReadMessage(ByVal stream As Stream, ByRef message As Byte()) As Integer
        Dim body As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFull(stream, header) Then Return -1
            Dim data(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFull(stream, data) Then Return -1
            body.Write(data, 0, data.Length)
        Loop Until (header(1) And 1) = 1
        message = body.ToArray()
        Return header(0)
    End Function

    Private Function ReadFull(ByVal stream As Stream, ByVal buffer() As Byte) As Boolean
        Dim done As Integer = 0
        While done < buffer.Length
            Dim count As Integer = stream.Read(buffer, done, buffer.Length - done)
            If count = 0 Then Return False
            done += count
        End While
        Return True
    End Function

    ' Sends the tokens as tabular-result packets of at most PacketSize bytes.
    Private Sub Reply(ByVal stream As Stream, ByVal tokens() As Byte)
        Dim offset As Integer = 0
        Do
            Dim size As Integer = Math.Min(PacketSize - 8, tokens.Length - offset)
            Dim last As Boolean = offset + size = tokens.Length
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = If(last, 1, 0)
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(6) = 1
            Array.Copy(tokens, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
            If last Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' Encryption is always answered as not supported, so the session never switches to TLS, unlike
    ''' a SQL Server that offers or requires it.
    ''' </summary>
    Private Function PreloginReply() As Byte()
        ' VERSION (6 bytes at offset 11) and ENCRYPTION "not supported" (1 byte at offset 17).
        Return {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2}
    End Function

    ''' <summary>
    ''' Any login is accepted: the user name, password and database in the LOGIN7 message are never
    ''' read, unlike SQL Server, which checks them. The database is always reported as master.
    ''' </summary>
    Private Function LoginReply() As Byte()
        Dim w As New TokenWriter()
        w.EnvChange(1, BVarChar("master"), BVarChar("master"))
        w.EnvChange(4, BVarChar(CStr(PacketSize)), BVarChar(CStr(PacketSize)))
        w.EnvChange(7, New Byte() {5}.Concat(Collation).ToArray(), {0})
        Dim ack As New TokenWriter()
        ack.Write(CByte(1))
        ack.Write(New Byte() {&H74, 0, 0, 4})
        ack.Write(BVarChar("SqlServer stand-in"))
        ack.Write(New Byte() {11, 0, 0, 0})
        w.Write(CByte(&HAD))
        w.Write(CShort(ack.Length))
        w.Write(ack.ToArray())
        w.Write(Done(&HFD, 0, 0, 0))
        Return w.ToArray()
    End Function

    Private Function Batch(ByVal message() As Byte) As Byte()
        Dim headers As Integer = BitConverter.ToInt32(message, 0)
        Dim w As New TokenWriter()
        Try
            ' Apart from the EXEC form that Execute recognises, the batch text runs as SQLite's
            ' SQL, not T-SQL, so T-SQL-only syntax fails here where SQL Server would run it.
            Execute(Encoding.Unicode.GetString(message, headers, message.Length - headers), New Dictionary(Of String, Object), w, &HFD)
            w.Write(Done(&HFD, 0, 0, 0))
        Catch ex As Exception
            w.ErrorToken(ex.Message)
            w.Write(Done(&HFD, 2, 0, 0))
        End Try
        Return w.ToArray()
    End Function

    ' A procedure called by name, or sp_executesql with @stmt and the values by name.
    Private Function Rpc(ByVal message() As Byte) As Byte()
        Dim w As New TokenWriter()
        Try
            Dim r As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
            r.ReadBytes(r.ReadInt32() - 4)
            Dim nameLength As Integer = r.ReadUInt16()
            Dim name As String = If(nameLength = &HFFFF, If(r.ReadUInt16() = 10, "sp_executesql", ""), New String(r.ReadChars(nameLength)))
            r.ReadUInt16()
            ' A parameter sent without a name is keyed by its position.
            Dim values As New List(Of KeyValuePair(Of String, Object))
            While r.BaseStream.Position < r.BaseStream.Length
                Dim paramName As String = New String(r.ReadChars(r.ReadByte()))
                r.ReadByte()
                values.Add(New KeyValuePair(Of String, Object)(If(paramName = "", CStr(values.Count), paramName), ReadValue(r)))
            End While
            If name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                Execute(CStr(values(0).Value), values.Skip(2).ToDictionary(Function(p) p.Key, Function(p) p.Value), w, &HFF)
            Else
                Dim definition() As String = ProcedureDefinition(name)
                If definition Is Nothing Then Throw New ArgumentException("Could not find stored procedure '" & name & "'.")
                CallProcedure(definition, values.ToDictionary(Function(p) p.Key, Function(p) p.Value, StringComparer.OrdinalIgnoreCase), w, &HFF)
            End If
            w.Write(CByte(&H79))
            w.Write(0)
            w.Write(Done(&HFE, 0, 0, 0))
        Catch ex As Exception
            w.ErrorToken(ex.Message)
            w.Write(Done(&HFE, 2, 0, 0))
        End Try
        Return w.ToArray()
    End Function

    ' TYPE_INFO and value of one RPC parameter: the whole-number, bit, float and character types.
    Private Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6D
                r.ReadByte()
                Dim size As Integer = r.ReadByte()
                Dim data() As Byte = r.ReadBytes(size)
                Select Case True
                    Case size = 0 : Return DBNull.Value
                    Case type = &H6D : Return If(size = 4, BitConverter.ToSingle(data, 0), BitConverter.ToDouble(data, 0))
                    Case size = 1 : Return CLng(data(0))
                    Case size = 2 : Return CLng(BitConverter.ToInt16(data, 0))
                    Case size = 4 : Return CLng(BitConverter.ToInt32(data, 0))
                    Case Else : Return BitConverter.ToInt64(data, 0)
                End Select
            Case &HE7, &HA7, &HEF, &HAF
                Dim maxLength As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                Dim data() As Byte
                If maxLength = &HFFFF Then
                    If r.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
                    Dim chunks As New MemoryStream()
                    Dim chunk As Integer = r.ReadInt32()
                    While chunk > 0
                        chunks.Write(r.ReadBytes(chunk), 0, chunk)
                        chunk = r.ReadInt32()
                    End While
                    data = chunks.ToArray()
                Else
                    Dim size As Integer = r.ReadUInt16()
                    If size = &HFFFF Then Return DBNull.Value
                    data = r.ReadBytes(size)
                End If
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(data), Encoding.GetEncoding(1252).GetString(data))
            Case Else
                ' Any other parameter type is refused here, unlike SQL Server, which accepts every
                ' TDS type in an RPC call.
                Throw New NotSupportedException("Parameter type 0x" & type.ToString("X2") & " is not supported by the stand-in.")
        End Select
    End Function

    ' A text whose first word (after EXEC) names a procedure calls it with the literals that
    ' follow; any other text runs in SQLite with the parameters bound by name.
    Private Sub Execute(ByVal text As String, ByVal values As Dictionary(Of String, Object), ByVal w As TokenWriter, ByVal doneToken As Byte)
        Dim procCall As Match = Regex.Match(text, "^\s*(?:EXEC(?:UTE)?\s+)?\[?(\w+)\]?(?:\s+|$)", RegexOptions.IgnoreCase)
        Dim definition() As String = If(procCall.Success, ProcedureDefinition(procCall.Groups(1).Value), Nothing)
        If definition IsNot Nothing Then
            Dim args As New Dictionary(Of String, Object)
            For Each literal As Match In Regex.Matches(text.Substring(procCall.Length), "\G\s*(?:N?'((?:[^']|'')*)'|([-+]?\d+(?:\.\d+)?))\s*(?:,|$)", RegexOptions.IgnoreCase)
                args.Add(CStr(args.Count), If(literal.Groups(1).Success, CObj(literal.Groups(1).Value.Replace("''", "'")), If(literal.Groups(2).Value.Contains("."), CObj(Double.Parse(literal.Groups(2).Value, Globalization.CultureInfo.InvariantCulture)), CObj(Long.Parse(literal.Groups(2).Value)))))
            Next
            CallProcedure(definition, args, w, doneToken)
        Else
            RunSql(text, values, w, doneToken)
        End If
    End Sub

    Private Function ProcedureDefinition(ByVal name As String) As String()
        ' Every connection shares the one SQLite connection under this lock, so requests run one
        ' at a time, unlike SQL Server, which runs sessions concurrently.
        SyncLock db
            Using cmd As New SqliteCommand("SELECT params, body FROM procedures WHERE name = @name", db)
                cmd.Parameters.AddWithValue("@name", name)
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    If Not reader.Read() Then Return Nothing
                    Return {reader.GetString(0), reader.GetString(1)}
                End Using
            End Using
        End SyncLock
    End Function

    ' Binds each declared parameter by position (keys "0", "1", ...) or by name; one not given is NULL.
    Private Sub CallProcedure(ByVal definition() As String, ByVal args As Dictionary(Of String, Object), ByVal w As TokenWriter, ByVal doneToken As Byte)
        Dim bound As New Dictionary(Of String, Object)
        Dim declared() As String = definition(0).Split({","c}, StringSplitOptions.RemoveEmptyEntries)
        For i As Integer = 0 To declared.Length - 1
            Dim paramName As String = declared(i).Trim()
            Dim value As Object = DBNull.Value
            If Not args.TryGetValue(CStr(i), value) AndAlso Not args.TryGetValue(paramName, value) Then value = DBNull.Value
            bound(paramName) = value
        Next
        RunSql(definition(1), bound, w, doneToken)
    End Sub

    Private Sub RunSql(ByVal sql As String, ByVal values As Dictionary(Of String, Object), ByVal w As TokenWriter, ByVal doneToken As Byte)
        SyncLock db
            Using cmd As New SqliteCommand(sql, db)
                For Each pair In values
                    cmd.Parameters.AddWithValue(pair.Key, pair.Value)
                Next
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    Do
                        If reader.FieldCount = 0 Then
                            w.Write(Done(doneToken, &H11, 0, reader.RecordsAffected))
                            Continue Do
                        End If
                        Dim rows As New List(Of Object())
                        While reader.Read()
                            Dim row(reader.FieldCount - 1) As Object
                            reader.GetValues(row)
                            rows.Add(row)
                        End While
                        w.ResultSet(reader, rows)
                        w.Write(Done(doneToken, &H11, &HC1, rows.Count))
                    Loop While reader.NextResult()
                End Using
            End Using
        End SyncLock
    End Sub

    Private Function Done(ByVal token As Byte, ByVal status As Short, ByVal command As Short, ByVal count As Long) As Byte()
        Dim w As New TokenWriter()
        w.Write(token)
        w.Write(status)
        w.Write(command)
        w.Write(count)
        Return w.ToArray()
    End Function

    Private Function BVarChar(ByVal text As String) As Byte()
        Return New Byte() {CByte(text.Length)}.Concat(Encoding.Unicode.GetBytes(text)).ToArray()
    End Function

    Private Function IsWholeNumber(ByVal value As Object) As Boolean
        Return TypeOf value Is Long OrElse TypeOf value Is Integer OrElse TypeOf value Is Short OrElse TypeOf value Is Byte OrElse TypeOf value Is Boolean
    End Function

    Private Class TokenWriter
        Inherits BinaryWriter

        Public Sub New()
            MyBase.New(New MemoryStream(), Encoding.Unicode)
        End Sub

        Public ReadOnly Property Length As Integer
            Get
                Return CInt(BaseStream.Length)
            End Get
        End Property

        Public Function ToArray() As Byte()
            Return CType(BaseStream, MemoryStream).ToArray()
        End Function

        Public Sub EnvChange(ByVal type As Byte, ByVal newValue() As Byte, ByVal oldValue() As Byte)
            Write(CByte(&HE3))
            Write(CShort(1 + newValue.Length + oldValue.Length))
            Write(type)
            Write(newValue)
            Write(oldValue)
        End Sub

        Public Sub ErrorToken(ByVal message As String)
            Dim text() As Byte = Encoding.Unicode.GetBytes(message)
            Dim server() As Byte = BVarChar("127.0.0.1")
            Write(CByte(&HAA))
            Write(CShort(4 + 1 + 1 + 2 + text.Length + server.Length + 1 + 4))
            Write(50000)
            Write(CByte(1))
            Write(CByte(16))
            Write(CShort(message.Length))
            Write(text)
            Write(server)
            Write(CByte(0))
            Write(1)
        End Sub

        ' COLMETADATA and ROW tokens: a column whose values are all whole numbers is a BIGINT,
        ' any other an NVARCHAR(MAX).
        Public Sub ResultSet(ByVal reader As SqliteDataReader, ByVal rows As List(Of Object()))
            ' The type is chosen from the rows of this result only, so one column can come back as
            ' BIGINT in one query and NVARCHAR(MAX) in the next, unlike SQL Server, where it
            ' follows the column's declared type.
            Dim whole(reader.FieldCount - 1) As Boolean
            Write(CByte(&H81))
            Write(CShort(reader.FieldCount))
            For i As Integer = 0 To reader.FieldCount - 1
                Dim column As Integer = i
                whole(i) = rows.Any(Function(row) Not IsDBNull(row(column))) AndAlso rows.All(Function(row) IsDBNull(row(column)) OrElse IsWholeNumber(row(column)))
                Write(0)
                Write(CShort(1))
                If whole(i) Then
                    Write(New Byte() {&H26, 8})
                Else
                    Write(New Byte() {&HE7, &HFF, &HFF})
                    Write(Collation)
                End If
                Write(BVarChar(reader.GetName(i)))
            Next
            For Each row As Object() In rows
                Write(CByte(&HD1))
                For i As Integer = 0 To row.Length - 1
                    If whole(i) Then
                        Write(CByte(If(IsDBNull(row(i)), 0, 8)))
                        If Not IsDBNull(row(i)) Then Write(Convert.ToInt64(row(i)))
                    ElseIf IsDBNull(row(i)) Then
                        Write(ULong.MaxValue)
                    Else
                        Dim text() As Byte = Encoding.Unicode.GetBytes(Convert.ToString(row(i), Globalization.CultureInfo.InvariantCulture))
                        Write(CLng(text.Length))
                        If text.Length > 0 Then
                            Write(text.Length)
                            Write(text)
                        End If
                        Write(0)
                    End If
                Next
            Next
        End Sub
    End Class

End Module
