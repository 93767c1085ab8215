' Stand-in for the station's SQL Server, which can't be had on these machines. A small TDS 7.4 server
' for System.Data.SqlClient on 127.0.0.1: it answers prelogin and login (any login is taken) and hands
' each stored-procedure call (RPC) to PostgreSQL as SELECT * FROM name(param => value, ...), where the
' procedures live as functions (db/schema.sql). Rows, scalars and PostgreSQL's errors go back as TDS.
' Arguments: port (1433 by default) and the Npgsql connection string (else env STATION_PG).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Globalization
Imports Npgsql

''' <summary>
''' Each accepted connection is served on its own background thread that reads one message at a time
''' and answers only prelogin, login and RPC messages. Any other message type, such as a SQL batch
''' or an attention, is read and dropped with no reply, whereas SQL Server would run the batch or
''' acknowledge the attention.
''' </summary>
Module Program
    Private Source As NpgsqlDataSource
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private ReadOnly Epoch As New DateTime(1900, 1, 1)

    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), 1433)
        Source = NpgsqlDataSource.Create(If(args.Length > 1, args(1), Environment.GetEnvironmentVariable("STATION_PG")))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Try
                Dim stream As NetworkStream = client.GetStream()
                Do
                    Dim type As Byte
                    Dim payload As Byte() = ReadMessage(stream, type)
                    If payload Is Nothing Then Exit Do
                    Select Case type
                        Case &H12 : Send(stream, PreloginReply())
                        Case &H10 : Send(stream, LoginReply())
                        Case &H3 : Send(stream, Rpc(payload))
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' Reads packets until the one whose status has the end-of-message bit; returns the joined payload.
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim body As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFull(stream, header) Then Return Nothing
            type = header(0)
            Dim part(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFull(stream, part) Then Return Nothing
            body.Write(part, 0, part.Length)
            If (header(1) And 1) = 1 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadFull(stream As Stream, buffer As Byte()) As Boolean
        Dim done As Integer = 0
        While done < buffer.Length
            Dim n As Integer = stream.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ' Splits a reply into packets of type 0x04 no larger than the 4096 bytes announced at login.
    Private Sub Send(stream As Stream, payload As Byte())
        Dim offset As Integer = 0
        Dim id As Byte = 1
        Do
            Dim size As Integer = Math.Min(4096 - 8, payload.Length - offset)
            Dim last As Boolean = offset + size >= payload.Length
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(6) = id
            Array.Copy(payload, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
            id = CByte((id + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

    Private Function PreloginReply() As Byte()
        ' VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID, MARS, then the terminator.
        Dim lengths As Integer() = {6, 1, 1, 0, 1}
        Dim data As Byte()() = {New Byte() {15, 0, 7, 208, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim reply As New List(Of Byte)
        Dim offset As Integer = lengths.Length * 5 + 1
        For i As Integer = 0 To lengths.Length - 1
            reply.AddRange({CByte(i), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(lengths(i))})
            offset += lengths(i)
        Next
        reply.Add(&HFF)
        For Each part As Byte() In data
            reply.AddRange(part)
        Next
        Return reply.ToArray()
    End Function

    Private Function LoginReply() As Byte()
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        Dim name As String = "SqlServer stand-in"
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + name.Length * 2 + 4))
        w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, 4})
        BVarchar(w, name)
        w.Write(New Byte() {15, 0, 7, 208})
        EnvChange(w, 1, "AWS", "master")
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + 6 + 1))
        w.Write(New Byte() {7, 5, 9, 4, &HD0, 0, &H34, 0})
        EnvChange(w, 4, "4096", "4096")
        Done(w, &HFD, 0, 0)
        Return ms.ToArray()
    End Function

    Private Sub EnvChange(w As BinaryWriter, type As Byte, newValue As String, oldValue As String)
        w.Write(CByte(&HE3))
        w.Write(CUShort(3 + (newValue.Length + oldValue.Length) * 2))
        w.Write(type)
        BVarchar(w, newValue)
        BVarchar(w, oldValue)
    End Sub

    Private Sub BVarchar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Sub Done(w As BinaryWriter, token As Byte, status As UShort, count As Long)
        w.Write(token)
        w.Write(status)
        w.Write(CUShort(&HC1))
        w.Write(count)
    End Sub

    ' One stored-procedure call: name, then the parameters to the end of the message.
    Private Function Rpc(payload As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(payload), Encoding.Unicode)
        r.BaseStream.Position = r.ReadInt32()
        Dim procedure As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadUInt16() * 2))
        r.ReadUInt16()
        Dim sql As New StringBuilder("SELECT * FROM " & Quote(procedure) & "(")
        Dim values As New List(Of Object)
        While r.BaseStream.Position < payload.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)).TrimStart("@"c)
            ' The parameter's status flags are read and dropped, so an OUTPUT parameter is passed
            ' as a plain input and no RETURNVALUE token ever comes back. SQL Server, by contrast,
            ' returns each output parameter's value.
            r.ReadByte()
            values.Add(ReadValue(r))
            sql.Append(If(values.Count > 1, ", ", "") & Quote(name) & " => $" & values.Count)
        End While
        sql.Append(")")

        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        Try
            Using con As NpgsqlConnection = Source.OpenConnection(), cmd As New NpgsqlCommand(sql.ToString(), con)
                For Each value As Object In values
                    ' Text of unknown type: PostgreSQL converts it to each parameter's declared type.
                    cmd.Parameters.Add(New NpgsqlParameter With {.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Unknown, .Value = value})
                Next
                Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                    If Not (reader.FieldCount = 1 AndAlso reader.GetDataTypeName(0) = "void") Then WriteRows(w, reader)
                End Using
            End Using
            ' The RETURNSTATUS token always carries 0, whatever the function did, where SQL Server
            ' sends the value of the procedure's RETURN statement.
            w.Write(CByte(&H79))
            w.Write(0)
            Done(w, &HFE, 0, 0)
        Catch ex As Exception
            ms.SetLength(0)
            Dim message As String = If(TypeOf ex Is PostgresException, DirectCast(ex, PostgresException).MessageText, ex.Message)
            Dim server As String = "stand-in"
            w.Write(CByte(&HAA))
            w.Write(CUShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + procedure.Length * 2 + 4))
            w.Write(50000)
            w.Write(CByte(1))
            w.Write(CByte(16))
            w.Write(CUShort(message.Length))
            w.Write(Encoding.Unicode.GetBytes(message))
            BVarchar(w, server)
            BVarchar(w, procedure)
            w.Write(1)
            Done(w, &HFE, 2, 0)
        End Try
        Return ms.ToArray()
    End Function

    Private Function Quote(name As String) As String
        Return """" & name.ToLowerInvariant().Replace("""", """""") & """"
    End Function

    ' A result set: COLMETADATA with typed columns, a ROW token for each row, then DONEINPROC.
    Private Sub WriteRows(w As BinaryWriter, reader As NpgsqlDataReader)
        Dim types(reader.FieldCount - 1) As Type
        w.Write(CByte(&H81))
        w.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            types(i) = reader.GetFieldType(i)
            w.Write(0)
            w.Write(CUShort(9))
            Select Case Type.GetTypeCode(types(i))
                ' Integer columns of any width go out as 8-byte INTN and every floating or decimal
                ' column as 8-byte FLTN, so SqlClient reads them as Int64 and Double. SQL Server
                ' describes each column by its declared type, such as int or decimal.
                Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64 : w.Write(New Byte() {&H26, 8})
                Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal : w.Write(New Byte() {&H6D, 8})
                Case TypeCode.DateTime : w.Write(New Byte() {&H6F, 8})
                Case TypeCode.Boolean : w.Write(New Byte() {&H68, 1})
                Case Else
                    types(i) = GetType(String)
                    w.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
            End Select
            BVarchar(w, reader.GetName(i))
        Next
        Dim count As Long = 0
        While reader.Read()
            w.Write(CByte(&HD1))
            For i As Integer = 0 To types.Length - 1
                Dim value As Object = reader.GetValue(i)
                If types(i) Is GetType(String) Then
                    If IsDBNull(value) Then
                        w.Write(UShort.MaxValue)
                    Else
                        Dim bytes As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(value, Inv))
                        w.Write(CUShort(bytes.Length))
                        w.Write(bytes)
                    End If
                ElseIf IsDBNull(value) Then
                    w.Write(CByte(0))
                Else
                    Select Case Type.GetTypeCode(types(i))
                        Case TypeCode.DateTime
                            Dim moment As DateTime = CDate(value)
                            w.Write(CByte(8))
                            w.Write(CInt((moment.Date - Epoch).TotalDays))
                            w.Write(CUInt(Math.Round(moment.TimeOfDay.TotalMilliseconds * 3 / 10)))
                        Case TypeCode.Boolean
                            w.Write(CByte(1))
                            w.Write(If(CBool(value), CByte(1), CByte(0)))
                        Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64
                            w.Write(CByte(8))
                            w.Write(Convert.ToInt64(value))
                        Case Else
                            w.Write(CByte(8))
                            w.Write(Convert.ToDouble(value))
                    End Select
                End If
            Next
            count += 1
        End While
        Done(w, &HFF, &H10, count)
    End Sub

    ' A parameter's TYPE_INFO and value, as the text PostgreSQL reads; Nothing for NULL.
    Private Function ReadValue(r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &HE7
                Dim maxLength As UShort = r.ReadUInt16()
                r.ReadBytes(5)
                Dim bytes As Byte()
                If maxLength = &HFFFF Then
                    If r.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
                    Dim body As New MemoryStream
                    Do
                        Dim chunk As Integer = r.ReadInt32()
                        If chunk = 0 Then Exit Do
                        body.Write(r.ReadBytes(chunk), 0, chunk)
                    Loop
                    bytes = body.ToArray()
                Else
                    Dim length As UShort = r.ReadUInt16()
                    If length = &HFFFF Then Return DBNull.Value
                    bytes = r.ReadBytes(length)
                End If
                Return Encoding.Unicode.GetString(bytes)
            Case Else
                r.ReadByte()
                Dim length As Byte = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Select Case type
                    Case &H26
                        Select Case length
                            Case 1 : Return r.ReadByte().ToString(Inv)
                            Case 2 : Return r.ReadInt16().ToString(Inv)
                            Case 4 : Return r.ReadInt32().ToString(Inv)
                            Case Else : Return r.ReadInt64().ToString(Inv)
                        End Select
                    Case &H68 : Return If(r.ReadByte() = 0, "false", "true")
                    Case &H6D : Return If(length = 4, r.ReadSingle().ToString("R", Inv), r.ReadDouble().ToString("R", Inv))
                    Case &H6F
                        Dim moment As DateTime = Epoch.AddDays(r.ReadInt32()).AddMilliseconds(Math.Round(r.ReadUInt32() * 10 / 3.0))
                        Return moment.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv)
                    Case Else
                        Throw New NotSupportedException("parameter type 0x" & type.ToString("X2"))
                End Select
        End Select
    End Function
End Module
