' Stand-in for SQL Server (none on these machines). Started as
'   dotnet SqlServerStandIn.dll PORT "POSTGRESQL-CONNECTION-STRING"
' it listens on 127.0.0.1:PORT, speaks just enough TDS for Mono's SqlClient (login, stored-procedure
' calls) and hands each call on to PostgreSQL as SELECT * FROM name("param" => value, ...). Rows and
' errors go back as TDS.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Npgsql

Module SqlServerStandIn
    Private Const DONE = "fd000000000000000000000000"
    Private Const COLLATION = "0904d00034"
    Private Postgres As NpgsqlDataSource

    Sub Main(ByVal args() As String)
        Postgres = NpgsqlDataSource.Create(args(1))
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Do
            Dim client = listener.AcceptTcpClient()
            Task.Run(Sub() Serve(client.GetStream()))
        Loop
    End Sub

    ''' <summary>Answers one client's messages until it hangs up.</summary>
    Private Sub Serve(ByVal stream As NetworkStream)
        Do
            Dim header(7) As Byte, message As New MemoryStream
            Do
                stream.ReadExactly(header)
                Dim body(header(2) * 256 + header(3) - 9) As Byte
                stream.ReadExactly(body)
                message.Write(body)
            Loop Until (header(1) And 1) = 1
            Dim reply As New BinaryWriter(New MemoryStream)
            Select Case header(0)
                Case &H12
                    reply.Write(FromHex("00000b000601001100 01ff 100003e80000 02"))
                Case &H10
                    ' Any login message gets this same reply; its user name and password are never
                    ' read, whereas SQL Server checks them.
                    reply.Write(FromHex("e308000705" & COLLATION & "00 e313000404"))
                    reply.Write(Ucs2("8000"))
                    reply.Write(CByte(4))
                    reply.Write(Ucs2("4096"))
                    reply.Write(FromHex("ad32000174000004 14"))
                    reply.Write(Ucs2("Microsoft SQL Server"))
                    reply.Write(FromHex("100003e8" & DONE))
                Case &H3
                    Rpc(New BinaryReader(New MemoryStream(message.ToArray())), reply)
                ' Other messages, such as plain SQL batches, are not run at all and get only a
                ' completion token, whereas SQL Server would execute the batch.
                Case Else
                    reply.Write(FromHex(DONE))
            End Select
            Send(stream, CType(reply.BaseStream, MemoryStream).ToArray())
        Loop
    End Sub

    ''' <summary>Replies in packets of at most the negotiated 8000 bytes.</summary>
    Private Sub Send(ByVal stream As Stream, ByVal data() As Byte)
        Dim offset = 0
        Do
            Dim n = Math.Min(7992, data.Length - offset)
            stream.Write(New Byte() {4, If(offset + n = data.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, 1, 0})
            stream.Write(data, offset, n)
            offset += n
        Loop Until offset = data.Length
    End Sub

    Private Sub Rpc(ByVal r As BinaryReader, ByVal o As BinaryWriter)
        ' The headers before the procedure name, which can carry transaction data, are skipped
        ' unread, whereas SQL Server acts on them.
        r.ReadBytes(r.ReadInt32() - 4)
        Dim sql As New StringBuilder("SELECT * FROM " & Encoding.Unicode.GetString(r.ReadBytes(r.ReadUInt16() * 2)).ToLower() & "(")
        r.ReadUInt16()
        Dim cmd = Postgres.CreateCommand()
        Do While r.BaseStream.Position < r.BaseStream.Length
            Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)).TrimStart("@"c).ToLower()
            Dim useDefault = (r.ReadByte() And 2) = 2
            Dim value = ReadValue(r)
            If Not useDefault Then
                cmd.Parameters.Add(New NpgsqlParameter With {.Value = value})
                sql.Append(If(cmd.Parameters.Count > 1, ", """, """") & name & """ => $" & cmd.Parameters.Count)
            End If
        Loop
        cmd.CommandText = sql.Append(")").ToString()
        Dim failed = False
        Try
            Using reader = cmd.ExecuteReader()
                Dim rows As New List(Of Object())
                While reader.Read()
                    Dim row(reader.FieldCount - 1) As Object
                    reader.GetValues(row)
                    rows.Add(row)
                End While
                If reader.GetDataTypeName(0) <> "void" Then
                    o.Write(CByte(&H81))
                    o.Write(CUShort(reader.FieldCount))
                    For i = 0 To reader.FieldCount - 1
                        o.Write(FromHex("00000000 0100" & TypeInfo(reader.GetFieldType(i))))
                        o.Write(CByte(reader.GetName(i).Length))
                        o.Write(Ucs2(reader.GetName(i)))
                    Next
                    For Each row In rows
                        o.Write(CByte(&HD1))
                        For i = 0 To row.Length - 1
                            WriteValue(o, reader.GetFieldType(i), row(i))
                        Next
                    Next
                    o.Write(FromHex("ff1100c100"))
                    o.Write(CLng(rows.Count))
                End If
            End Using
            o.Write(FromHex("7900000000"))
        Catch ex As Exception
            failed = True
            ' Every failure goes back with the same fixed error number, state and class and the
            ' PostgreSQL exception's message, whereas SQL Server reports the number and severity
            ' of the actual error.
            o.Write(CByte(&HAA))
            o.Write(CUShort(14 + 2 * ex.Message.Length))
            o.Write(50000)
            o.Write(New Byte() {1, 16})
            o.Write(CUShort(ex.Message.Length))
            o.Write(Ucs2(ex.Message))
            o.Write(New Byte() {0, 0, 1, 0, 0, 0})
        End Try
        o.Write(FromHex("fe" & If(failed, "02", "00") & "00e000"))
        o.Write(0L)
    End Sub

    ''' <summary>A parameter's TYPE_INFO and value, as in shared/TDS.md.</summary>
    Private Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6F
                r.ReadByte()
                Dim data = r.ReadBytes(r.ReadByte())
                If data.Length = 0 Then Return DBNull.Value
                If type = &H68 Then Return data(0) <> 0
                If type = &H6F Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(data, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(data, 4) / 0.3))
                Return If(data.Length = 8, CObj(BitConverter.ToInt64(data, 0)), BitConverter.ToInt32(data, 0))
            Case &H22
                r.ReadUInt32()
                Dim length = r.ReadUInt32()
                Return If(length = UInteger.MaxValue, DBNull.Value, r.ReadBytes(length))
            Case Else
                Dim max = r.ReadUInt16()
                If type <> &HA5 Then r.ReadBytes(5)
                Dim data As Byte()
                If max = UShort.MaxValue Then
                    If r.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
                    Dim plp As New MemoryStream
                    Dim chunk = r.ReadUInt32()
                    Do While chunk > 0
                        plp.Write(r.ReadBytes(chunk))
                        chunk = r.ReadUInt32()
                    Loop
                    data = plp.ToArray()
                Else
                    Dim length = r.ReadUInt16()
                    If length = UShort.MaxValue Then Return DBNull.Value
                    data = r.ReadBytes(length)
                End If
                If type = &HA5 Then Return data
                Return If(type = &HE7, Encoding.Unicode, Encoding.Latin1).GetString(data)
        End Select
    End Function

    Private Function TypeInfo(ByVal t As Type) As String
        If t Is GetType(String) Then Return "e7ffff" & COLLATION
        If t Is GetType(Byte()) Then Return "a5ffff"
        If t Is GetType(Boolean) Then Return "6801"
        If t Is GetType(Date) Then Return "6f08"
        Return "260" & Runtime.InteropServices.Marshal.SizeOf(t)
    End Function

    ''' <summary>A column value: strings and bytes as PLP, the others with a length byte.</summary>
    Private Sub WriteValue(ByVal o As BinaryWriter, ByVal t As Type, ByVal v As Object)
        Dim data As Byte() = Nothing
        If IsDBNull(v) Then
        ElseIf t Is GetType(String) Then
            data = Ucs2(v)
        ElseIf t Is GetType(Byte()) Then
            data = v
        ElseIf t Is GetType(Boolean) Then
            data = {If(v, 1, 0)}
        ElseIf t Is GetType(Date) Then
            Dim d As Date = v
            data = BitConverter.GetBytes((d - New Date(1900, 1, 1)).Days).Concat(BitConverter.GetBytes(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))).ToArray()
        Else
            data = BitConverter.GetBytes(v)
        End If
        If t IsNot GetType(String) AndAlso t IsNot GetType(Byte()) Then
            o.Write(CByte(If(data Is Nothing, 0, data.Length)))
            If data IsNot Nothing Then o.Write(data)
        ElseIf data Is Nothing Then
            o.Write(ULong.MaxValue)
        Else
            o.Write(CLng(data.Length))
            If data.Length > 0 Then
                o.Write(data.Length)
                o.Write(data)
            End If
            o.Write(0)
        End If
    End Sub

    Private Function FromHex(ByVal s As String) As Byte()
        Return Convert.FromHexString(s.Replace(" ", ""))
    End Function

    Private Function Ucs2(ByVal s As String) As Byte()
        Return Encoding.Unicode.GetBytes(s)
    End Function
End Module
