' Stand-in for the host's SQL Server, which cannot be had here. It speaks the part of TDS 7.4 that
' Mono's System.Data.SqlClient uses (PRELOGIN without encryption, LOGIN7, SQL batches, RPC calls,
' result sets, row counts and ERROR tokens) and does no work of its own: it logs in to PostgreSQL
' with the login's user, password and database, runs each batch there, and runs a stored procedure
' as the PostgreSQL function of that name.
' Usage: SqlServerStandIn [port, 14330] [PostgreSQL host, localhost] [PostgreSQL port, 5432]
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports Npgsql

''' <summary>
''' Serves each client connection on its own task with one PostgreSQL connection, which LOGIN7 opens
''' and the Finally block disposes when the client goes. Each reply is built whole in a TdsWriter
''' and then cut into packets by Send.
''' </summary>
Module Program
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Const PacketSize As Integer = 4096
    Private _pgHost As String = "localhost"
    Private _pgPort As Integer = 5432

    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), 14330)
        If args.Length > 1 Then _pgHost = args(1)
        If args.Length > 2 Then _pgPort = Integer.Parse(args(2))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on port {0}", port)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Task.Run(Sub() Serve(client))
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Dim pg As NpgsqlConnection = Nothing
        Try
            Using client
                Dim stream As NetworkStream = client.GetStream()
                Do
                    Dim type As Byte
                    Dim payload As Byte() = ReadMessage(stream, type)
                    If payload Is Nothing Then Exit Do
                    Dim reply As New TdsWriter
                    Select Case type
                        Case &H12 : WritePrelogin(reply)
                        Case &H10 : pg = Login(payload, reply)
                        Case &H1 : reply = Execute(pg, New TdsReader(payload), False)
                        Case &H3 : reply = Execute(pg, New TdsReader(payload), True)
                        Case &H6 : reply.Done(&HFD, &H20, 0)
                        Case Else : reply.ErrorToken("The stand-in does not take TDS message type " & type)
                    End Select
                    Send(stream, reply.ToArray())
                    If pg Is Nothing AndAlso type = &H10 Then Exit Do
                Loop
            End Using
        Catch ex As IOException
        Finally
            pg?.Dispose()
        End Try
    End Sub

    ''' <summary>Reads the packets of one message; Nothing when the client has gone.</summary>
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If stream.ReadAtLeast(header, 8, False) < 8 Then Return Nothing
            type = header(0)
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            stream.ReadExactly(body)
            message.Write(body)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Sub Send(stream As Stream, data As Byte())
        Dim offset As Integer = 0, packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            stream.Write(New Byte() {4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, 0, packetId, 0})
            stream.Write(data, offset, size)
            offset += size
            packetId = CByte((packetId + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

    Private Sub WritePrelogin(reply As TdsWriter)
        ' Options: VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS (off), terminator.
        Dim lengths As Integer() = {6, 1, 1, 0, 1}
        Dim offset As Integer = lengths.Length * 5 + 1
        For i As Integer = 0 To lengths.Length - 1
            reply.Bytes(New Byte() {CByte(i), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(lengths(i))})
            offset += lengths(i)
        Next
        reply.Bytes(New Byte() {&HFF, 15, 0, 7, &HD0, 0, 0, 2, 0, 0})
    End Sub

    Private Function Login(p As Byte(), reply As TdsWriter) As NpgsqlConnection
        Dim field = Function(at As Integer) p.AsSpan(BitConverter.ToUInt16(p, at), BitConverter.ToUInt16(p, at + 2) * 2).ToArray()
        Dim password As Byte() = field(44)
        For i As Integer = 0 To password.Length - 1
            Dim b As Integer = password(i) Xor &HA5
            password(i) = CByte(((b << 4) Or (b >> 4)) And &HFF)
        Next
        Dim user As String = Encoding.Unicode.GetString(field(40))
        Dim database As String = Encoding.Unicode.GetString(field(68))
        ' An empty database name in LOGIN7 falls back to a PostgreSQL database named after the
        ' user, not to the login's default database as SQL Server does.
        Dim builder As New NpgsqlConnectionStringBuilder With {.Host = _pgHost, .Port = _pgPort, .Username = user,
            .Password = Encoding.Unicode.GetString(password), .Database = If(database = "", user, database), .Pooling = False}
        Dim pg As New NpgsqlConnection(builder.ConnectionString)
        Try
            pg.Open()
        Catch ex As Exception
            pg.Dispose()
            reply.ErrorToken(String.Format("Login failed for user '{0}'. {1}", user, ex.Message), 18456)
            Return Nothing
        End Try
        reply.Token(&HAD, Sub(w)
                              w.Bytes(New Byte() {1, &H74, 0, 0, 4})
                              w.BVarchar("Microsoft SQL Server")
                              w.Bytes(New Byte() {15, 0, 7, &HD0})
                          End Sub)
        reply.Token(&HE3, Sub(w)
                              w.Bytes(New Byte() {1}) : w.BVarchar(builder.Database) : w.BVarchar("")
                          End Sub)
        reply.Token(&HE3, Sub(w)
                              w.Bytes(New Byte() {7, 5}) : w.Bytes(Collation) : w.Bytes(New Byte() {0})
                          End Sub)
        reply.Token(&HE3, Sub(w)
                              ' The packet size is always 4096, whatever the client asked for in
                              ' LOGIN7, where SQL Server grants the requested size.
                              w.Bytes(New Byte() {4}) : w.BVarchar(PacketSize.ToString()) : w.BVarchar("4096")
                          End Sub)
        reply.Done(&HFD, 0, 0)
        Return pg
    End Function

    ''' <summary>
    ''' Runs a SQL batch, or an RPC call: sp_executesql (procedure id 10) with its statement and
    ''' named parameters, or a stored procedure by name as the PostgreSQL function of that name.
    ''' </summary>
    Private Function Execute(pg As NpgsqlConnection, r As TdsReader, isRpc As Boolean) As TdsWriter
        Dim reply As New TdsWriter
        Try
            ' Transaction descriptors in these headers are ignored, unlike SQL Server, which uses
            ' them to tie the request to the client's transaction.
            r.Skip(r.Int32() - 4) ' ALL_HEADERS
            Dim sql As String
            Dim parameters As New List(Of NpgsqlParameter)
            If Not isRpc Then
                sql = Encoding.Unicode.GetString(r.Rest())
            Else
                Dim nameLength As Integer = r.UInt16()
                Dim procId As Integer = If(nameLength = &HFFFF, r.UInt16(), -1)
                Dim procName As String = If(procId < 0, r.Unicode(nameLength), "")
                r.Skip(2) ' option flags
                Dim values As New List(Of KeyValuePair(Of String, Object))
                While Not r.AtEnd
                    Dim name As String = r.Unicode(r.Byte())
                    r.Skip(1) ' status flags
                    values.Add(New KeyValuePair(Of String, Object)(name, r.Value()))
                End While
                If procId = 10 Then
                    sql = CStr(values(0).Value)
                    ' The declaration string, the second value, is skipped, so Npgsql infers each
                    ' parameter's type from its value rather than from the declared SQL type.
                    For Each v In values.Skip(2)
                        parameters.Add(New NpgsqlParameter(v.Key, v.Value))
                    Next
                ElseIf procId < 0 Then
                    Dim placeholders As New List(Of String)
                    For Each v In values
                        parameters.Add(New NpgsqlParameter With {.Value = v.Value})
                        placeholders.Add("$" & parameters.Count)
                    Next
                    ' Parameters go by position as $1, $2 and so on, and their names are dropped,
                    ' while SQL Server binds named procedure parameters by name.
                    sql = String.Format("SELECT * FROM {0}({1})", procName.Replace("[", "").Replace("]", ""), String.Join(", ", placeholders))
                Else
                    Throw New NotSupportedException("The stand-in does not run system procedure " & procId)
                End If
            End If
            ' fn_listextendedproperty's T-SQL 'default' arguments are NULL in PostgreSQL.
            sql = Regex.Replace(sql, "fn_listextendedproperty\s*\([^)]*\)",
                                Function(m) Regex.Replace(m.Value, "\bdefault\b", "NULL", RegexOptions.IgnoreCase), RegexOptions.IgnoreCase)
            Dim affected As Integer
            Using cmd As New NpgsqlCommand(sql, pg)
                cmd.Parameters.AddRange(parameters.ToArray())
                Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                    Do
                        If rd.FieldCount > 0 Then WriteResultSet(rd, reply, If(isRpc, &HFF, &HFD))
                    Loop While rd.NextResult()
                    affected = rd.RecordsAffected
                End Using
            End Using
            ' The return status is always 0, never the procedure's RETURN value as in SQL Server.
            If isRpc Then reply.Bytes(New Byte() {&H79, 0, 0, 0, 0}) ' RETURNSTATUS 0
            reply.Done(If(isRpc, &HFE, &HFD), If(affected >= 0, &H10, 0), Math.Max(affected, 0))
        Catch ex As Exception When TypeOf ex Is NpgsqlException OrElse TypeOf ex Is NotSupportedException OrElse TypeOf ex Is InvalidOperationException
            reply = New TdsWriter
            reply.ErrorToken(ex.Message)
        End Try
        Return reply
    End Function

    ''' <summary>Integers and booleans keep their type; every other value goes as nvarchar(max) text.</summary>
    Private Sub WriteResultSet(rd As NpgsqlDataReader, reply As TdsWriter, doneToken As Byte)
        Dim sizes(rd.FieldCount - 1) As Integer
        reply.Bytes(New Byte() {&H81, CByte(rd.FieldCount And &HFF), CByte(rd.FieldCount >> 8)})
        For i As Integer = 0 To rd.FieldCount - 1
            Dim t As Type = rd.GetFieldType(i)
            sizes(i) = If(t Is GetType(Short), 2, If(t Is GetType(Integer), 4, If(t Is GetType(Long), 8, If(t Is GetType(Boolean), 1, 0))))
            reply.Bytes(New Byte() {0, 0, 0, 0, 1, 0}) ' user type, nullable
            If sizes(i) = 0 Then
                reply.Bytes(New Byte() {&HE7, &HFF, &HFF}) : reply.Bytes(Collation)
            Else
                reply.Bytes(New Byte() {CByte(If(sizes(i) = 1, &H68, &H26)), CByte(sizes(i))})
            End If
            reply.BVarchar(rd.GetName(i))
        Next
        Dim rows As Long = 0
        While rd.Read()
            rows += 1
            reply.Bytes(New Byte() {&HD1})
            For i As Integer = 0 To rd.FieldCount - 1
                Dim value As Object = rd.GetValue(i)
                If sizes(i) = 0 Then
                    If value Is DBNull.Value Then
                        reply.Bytes(BitConverter.GetBytes(ULong.MaxValue))
                    Else
                        Dim text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture))
                        reply.Bytes(BitConverter.GetBytes(CULng(text.Length)))
                        If text.Length > 0 Then reply.Bytes(BitConverter.GetBytes(text.Length)) : reply.Bytes(text)
                        reply.Bytes(BitConverter.GetBytes(0))
                    End If
                ElseIf value Is DBNull.Value Then
                    reply.Bytes(New Byte() {0})
                Else
                    reply.Bytes(New Byte() {CByte(sizes(i))})
                    reply.Bytes(BitConverter.GetBytes(Convert.ToInt64(value)).AsSpan(0, sizes(i)).ToArray())
                End If
            Next
        End While
        reply.Done(doneToken, &H11, rows)
    End Sub

    Private Class TdsReader
        Private ReadOnly _data As Byte()
        Private _at As Integer

        Public Sub New(data As Byte())
            _data = data
        End Sub

        Public ReadOnly Property AtEnd As Boolean
            Get
                Return _at >= _data.Length
            End Get
        End Property

        Public Function Take(count As Integer) As Byte()
            Dim result As Byte() = _data.AsSpan(_at, count).ToArray()
            _at += count
            Return result
        End Function

        Public Sub Skip(count As Integer)
            _at += count
        End Sub

        Public Function [Byte]() As Integer
            Return Take(1)(0)
        End Function

        Public Function UInt16() As Integer
            Return BitConverter.ToUInt16(Take(2), 0)
        End Function

        Public Function Int32() As Integer
            Return BitConverter.ToInt32(Take(4), 0)
        End Function

        Public Function Unicode(chars As Integer) As String
            Return Encoding.Unicode.GetString(Take(chars * 2))
        End Function

        Public Function Rest() As Byte()
            Return Take(_data.Length - _at)
        End Function

        ''' <summary>An RPC parameter's TYPE_INFO and value: integers, bit, float and character types.</summary>
        Public Function Value() As Object
            Dim type As Integer = [Byte]()
            Select Case type
                Case &H26, &H68, &H6D ' INTN, BITN, FLTN
                    Skip(1)
                    Dim data As Byte() = Take([Byte]())
                    If data.Length = 0 Then Return DBNull.Value
                    If type = &H68 Then Return data(0) <> 0
                    If type = &H6D Then Return If(data.Length = 4, BitConverter.ToSingle(data, 0), BitConverter.ToDouble(data, 0))
                    Select Case data.Length
                        Case 1 : Return CShort(data(0))
                        Case 2 : Return BitConverter.ToInt16(data, 0)
                        Case 4 : Return BitConverter.ToInt32(data, 0)
                        Case Else : Return BitConverter.ToInt64(data, 0)
                    End Select
                Case &HE7, &HEF, &HA7, &HAF ' NVARCHAR, NCHAR, VARCHAR, CHAR
                    Dim maxLength As Integer = UInt16()
                    Skip(5)
                    Dim data As Byte()
                    If maxLength = &HFFFF Then
                        If BitConverter.ToUInt64(Take(8), 0) = ULong.MaxValue Then Return DBNull.Value
                        Dim chunks As New MemoryStream
                        Dim chunk As Integer = Int32()
                        While chunk > 0
                            chunks.Write(Take(chunk))
                            chunk = Int32()
                        End While
                        data = chunks.ToArray()
                    Else
                        Dim length As Integer = UInt16()
                        If length = &HFFFF Then Return DBNull.Value
                        data = Take(length)
                    End If
                    Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode, Encoding.Latin1).GetString(data)
                Case &H63, &H23 ' NTEXT, TEXT
                    Skip(9)
                    Dim length As Integer = Int32()
                    If length < 0 Then Return DBNull.Value
                    Return If(type = &H63, Encoding.Unicode, Encoding.Latin1).GetString(Take(length))
                Case Else
                    Throw New NotSupportedException("The stand-in does not take parameters of TDS type 0x" & type.ToString("X2"))
            End Select
        End Function
    End Class

    Private Class TdsWriter
        Private ReadOnly _buffer As New MemoryStream

        Public Sub Bytes(data As Byte())
            _buffer.Write(data)
        End Sub

        Public Sub BVarchar(text As String)
            Bytes(New Byte() {CByte(text.Length)})
            Bytes(Encoding.Unicode.GetBytes(text))
        End Sub

        ''' <summary>A token whose body is preceded by its length.</summary>
        Public Sub Token(type As Byte, body As Action(Of TdsWriter))
            Dim inner As New TdsWriter
            body(inner)
            Dim data As Byte() = inner.ToArray()
            Bytes(New Byte() {type, CByte(data.Length And &HFF), CByte(data.Length >> 8)})
            Bytes(data)
        End Sub

        Public Sub Done(type As Byte, status As Integer, count As Long)
            Bytes(New Byte() {type, CByte(status), 0, 0, 0})
            Bytes(BitConverter.GetBytes(count))
        End Sub

        ''' <summary>An ERROR token of severity 16 and the DONE that marks the error.</summary>
        Public Sub ErrorToken(message As String, Optional number As Integer = 50000)
            Token(&HAA, Sub(w)
                            w.Bytes(BitConverter.GetBytes(number))
                            w.Bytes(New Byte() {1, 16, CByte(message.Length And &HFF), CByte(message.Length >> 8)})
                            w.Bytes(Encoding.Unicode.GetBytes(message))
                            w.BVarchar("SqlServerStandIn") : w.BVarchar("")
                            w.Bytes(BitConverter.GetBytes(1))
                        End Sub)
            Done(&HFD, 2, 0)
        End Sub

        Public Function ToArray() As Byte()
            Return _buffer.ToArray()
        End Function
    End Class
End Module
