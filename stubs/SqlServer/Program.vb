' The SQL Server stand-in (stubs/SqlServer): a small TDS 7.4 endpoint for the service's runs and
' tests on a machine without SQL Server. It does no SQL work itself: each stored-procedure call
' (RPC) is handed on to the MariaDB procedure of the same name, with the same parameters, through
' MySqlConnector. Only what this project's client sends is handled: PRELOGIN, LOGIN7 and RPC.
' Usage: SqlServer <port to listen on, 127.0.0.1> <MariaDB host> [<MariaDB port>]
Module Program
    Private MariaDbHost As String
    Private MariaDbPort As UInteger
    ' The collation sent with every NVARCHAR column (Latin1_General, case-insensitive).
    Private ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

    Friend Class Session
        Public Stream As NetworkStream
        Public PacketSize As Integer = 4096
        Public ConnectionString As String
    End Class

    Sub Main(args As String())
        MariaDbHost = args(1)
        MariaDbPort = If(args.Length > 2, CUInt(args(2)), 3306UI)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("listening on port " & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    Sub Serve(client As TcpClient)
        Dim s As New Session With {.Stream = client.GetStream()}
        Try
            Do
                Dim type As Byte
                Dim payload As Byte() = ReadMessage(s.Stream, type)
                Select Case type
                    ' ENCRYPTION is answered as not supported, so a client that requires
                    ' encryption cannot connect. SQL Server, by contrast, can offer TLS.
                    Case &H12 : Send(s, Prelogin())
                    Case &H10 : Send(s, Login(s, payload))
                    Case &H3 : Send(s, Rpc(s, payload))
                    Case Else : Exit Do
                End Select
            Loop
        Catch ex As IOException
            ' The client went away.
        Finally
            client.Close()
        End Try
    End Sub

    ''' <summary>Reads one message: packets up to the one whose status marks it the last.</summary>
    Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            stream.ReadExactly(header)
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(body)
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    ''' <summary>Sends a reply (type 4), cut into packets of the size confirmed at login.</summary>
    Sub Send(s As Session, message As Byte())
        Dim offset As Integer = 0
        Dim number As Integer = 1
        Do
            Dim size As Integer = Math.Min(s.PacketSize - 8, message.Length - offset)
            Dim header(7) As Byte
            header(0) = 4
            header(1) = If(offset + size >= message.Length, 1, 0)
            header(2) = CByte((size + 8) >> 8)
            header(3) = CByte((size + 8) And 255)
            header(6) = CByte(number And 255)
            s.Stream.Write(header, 0, 8)
            s.Stream.Write(message, offset, size)
            offset += size
            number += 1
        Loop Until offset >= message.Length
    End Sub

    Function Prelogin() As Byte()
        ' VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID, MARS
        Dim options As Byte()() = {New Byte() {15, 0, 7, 208, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim m As New MemoryStream()
        Dim offset As Integer = options.Length * 5 + 1
        For i = 0 To options.Length - 1
            m.Write(New Byte() {CByte(i), CByte(offset >> 8), CByte(offset And 255), 0, CByte(options(i).Length)}, 0, 5)
            offset += options(i).Length
        Next
        m.WriteByte(&HFF)
        For Each o In options
            m.Write(o, 0, o.Length)
        Next
        Return m.ToArray()
    End Function

    ''' <summary>A LOGIN7 text: its (offset, length in characters) pair stands at byte At.</summary>
    Function LoginBytes(p As Byte(), At As Integer) As Byte()
        Dim offset As Integer = BitConverter.ToUInt16(p, At)
        Dim length As Integer = BitConverter.ToUInt16(p, At + 2) * 2
        Return p.Skip(offset).Take(length).ToArray()
    End Function

    Function Login(s As Session, p As Byte()) As Byte()
        Dim requested As Integer = BitConverter.ToInt32(p, 8)
        If requested >= 512 Then s.PacketSize = Math.Min(requested, 32767)
        Dim user As String = Encoding.Unicode.GetString(LoginBytes(p, 40))
        Dim database As String = Encoding.Unicode.GetString(LoginBytes(p, 68))
        ' Each password byte: XOR 0xA5, then its two nibbles swapped.
        Dim password As String = Encoding.Unicode.GetString(LoginBytes(p, 44).Select(
            Function(b) CByte((((b Xor &HA5) And 15) << 4) Or ((b Xor &HA5) >> 4))).ToArray())
        s.ConnectionString = New MySqlConnectionStringBuilder With {.Server = MariaDbHost, .Port = MariaDbPort,
            .UserID = user, .Password = password, .Database = database}.ConnectionString
        Dim m As New MemoryStream()
        Dim w As New BinaryWriter(m)
        Try
            ' Credentials are checked by opening a MariaDB connection with them, not against SQL
            ' Server logins. A failure still gives error 18456, as SQL Server does.
            Using c As New MySqlConnection(s.ConnectionString)
                c.Open()
            End Using
        Catch ex As Exception
            WriteError(w, 18456, 14, "Login failed for user '" & user & "'. " & ex.Message)
            WriteDone(w, &HFD, 2, 0)
            Return m.ToArray()
        End Try
        WriteToken(w, &HAD, Sub(t)
                                t.Write(CByte(1))
                                t.Write(New Byte() {&H74, 0, 0, 4})
                                WriteBVarChar(t, "SqlServer stand-in")
                                t.Write(New Byte() {1, 0, 0, 0})
                            End Sub)
        WriteToken(w, &HE3, Sub(t)
                                t.Write(CByte(1))
                                WriteBVarChar(t, database)
                                WriteBVarChar(t, "")
                            End Sub)
        WriteToken(w, &HE3, Sub(t)
                                t.Write(CByte(7))
                                t.Write(CByte(Collation.Length))
                                t.Write(Collation)
                                t.Write(CByte(0))
                            End Sub)
        WriteToken(w, &HE3, Sub(t)
                                t.Write(CByte(4))
                                WriteBVarChar(t, s.PacketSize.ToString())
                                WriteBVarChar(t, s.PacketSize.ToString())
                            End Sub)
        WriteDone(w, &HFD, 0, 0)
        Return m.ToArray()
    End Function

    ''' <summary>
    ''' Calls the MariaDB procedure of the RPC's name on a connection of its own, and returns every
    ''' result set, then RETURNSTATUS and DONEPROC; a failure becomes an ERROR token.
    ''' </summary>
    Function Rpc(s As Session, p As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(p))
        r.ReadBytes(r.ReadInt32() - 4) ' ALL_HEADERS
        Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadUInt16() * 2))
        r.ReadUInt16() ' option flags
        Dim m As New MemoryStream()
        Dim w As New BinaryWriter(m)
        Try
            Using c As New MySqlConnection(s.ConnectionString)
                c.Open()
                Dim cmd As New MySqlCommand(name, c) With {.CommandType = System.Data.CommandType.StoredProcedure, .CommandTimeout = 0}
                Do While r.BaseStream.Position < p.Length
                    Dim parameter As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)).TrimStart("@"c)
                    ' The status byte, which marks output parameters, is ignored. No RETURNVALUE
                    ' tokens come back, unlike SQL Server.
                    r.ReadByte() ' status
                    cmd.Parameters.AddWithValue(parameter, ReadValue(r))
                Loop
                Using reader As MySqlDataReader = cmd.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then WriteResult(w, reader)
                    Loop While reader.NextResult()
                End Using
            End Using
            w.Write(CByte(&H79))
            ' The return status is always 0, whatever the procedure did. SQL Server sends the
            ' procedure's RETURN value.
            w.Write(0)
            WriteDone(w, &HFE, 0, 0)
        Catch ex As Exception
            ' Every failure becomes error 50000, severity 16, with the MariaDB message, not SQL
            ' Server's own error numbers.
            WriteError(w, 50000, 16, ex.Message)
            WriteDone(w, &HFE, 2, 0)
        End Try
        Return m.ToArray()
    End Function

    ''' <summary>One RPC parameter's TYPE_INFO and value.</summary>
    Function ReadValue(r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        If type = &HE7 Then ' NVARCHAR: maximum length, collation, then the value's byte length
            r.ReadBytes(7)
            Dim length As UShort = r.ReadUInt16()
            If length = &HFFFF Then Return DBNull.Value
            Return Encoding.Unicode.GetString(r.ReadBytes(length))
        End If
        r.ReadByte() ' size
        Dim v As Byte() = r.ReadBytes(r.ReadByte())
        If v.Length = 0 Then Return DBNull.Value
        Select Case type
            Case &H26 ' INTN
                Select Case v.Length
                    Case 1 : Return v(0)
                    Case 2 : Return BitConverter.ToInt16(v, 0)
                    Case 4 : Return BitConverter.ToInt32(v, 0)
                    Case Else : Return BitConverter.ToInt64(v, 0)
                End Select
            Case &H68 ' BITN
                Return v(0) <> 0
            Case &H6D ' FLTN
                If v.Length = 4 Then Return BitConverter.ToSingle(v, 0)
                Return BitConverter.ToDouble(v, 0)
            Case &H6F ' DATETIMN: days since 1900-01-01, then 1/300 s since midnight
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(v, 0)).AddMilliseconds(Math.Round(BitConverter.ToInt32(v, 4) * 10 / 3))
        End Select
        ' Parameter types other than NVARCHAR, INTN, BITN, FLTN and DATETIMN end here and become
        ' an error token, where SQL Server accepts them.
        Throw New NotSupportedException("parameter type " & type)
    End Function

    Function TdsType(t As Type) As Byte
        ' Decimal columns go out as FLTN floats, integers and booleans always as 8-byte INTN, and
        ' any other type as NVARCHAR, where SQL Server sends each column's own type.
        If t Is GetType(Double) OrElse t Is GetType(Single) OrElse t Is GetType(Decimal) Then Return &H6D
        If t Is GetType(DateTime) Then Return &H6F
        If Type.GetTypeCode(t) >= TypeCode.Boolean AndAlso Type.GetTypeCode(t) <= TypeCode.UInt64 AndAlso t IsNot GetType(Char) Then Return &H26
        Return &HE7
    End Function

    Sub WriteResult(w As BinaryWriter, reader As MySqlDataReader)
        Dim types(reader.FieldCount - 1) As Byte
        w.Write(CByte(&H81))
        w.Write(CUShort(reader.FieldCount))
        For i = 0 To reader.FieldCount - 1
            types(i) = TdsType(reader.GetFieldType(i))
            w.Write(0) ' user type
            w.Write(CUShort(1)) ' nullable
            w.Write(types(i))
            If types(i) = &HE7 Then
                w.Write(CUShort(8000))
                w.Write(Collation)
            Else
                w.Write(CByte(8))
            End If
            WriteBVarChar(w, reader.GetName(i))
        Next
        Dim rows As Long = 0
        Do While reader.Read()
            w.Write(CByte(&HD1))
            For i = 0 To reader.FieldCount - 1
                WriteValue(w, types(i), reader.GetValue(i))
            Next
            rows += 1
        Loop
        WriteDone(w, &HFF, &H10, rows)
    End Sub

    Sub WriteValue(w As BinaryWriter, type As Byte, value As Object)
        If IsDBNull(value) Then
            If type = &HE7 Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
            Return
        End If
        Select Case type
            Case &H26
                w.Write(CByte(8))
                w.Write(Convert.ToInt64(value))
            Case &H6D
                w.Write(CByte(8))
                w.Write(Convert.ToDouble(value))
            Case &H6F
                Dim d As DateTime = value
                w.Write(CByte(8))
                w.Write(CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays))
                w.Write(CInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
            Case Else
                Dim text As String = value.ToString()
                ' Text is cut at 4000 characters, where SQL Server returns the full value.
                Dim b As Byte() = Encoding.Unicode.GetBytes(text.Substring(0, Math.Min(text.Length, 4000)))
                w.Write(CUShort(b.Length))
                w.Write(b)
        End Select
    End Sub

    ''' <summary>A token with a 2-byte length before its body.</summary>
    Sub WriteToken(w As BinaryWriter, token As Byte, body As Action(Of BinaryWriter))
        Dim m As New MemoryStream()
        body(New BinaryWriter(m))
        w.Write(token)
        w.Write(CUShort(m.Length))
        w.Write(m.ToArray())
    End Sub

    Sub WriteBVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Sub WriteError(w As BinaryWriter, number As Integer, severity As Byte, message As String)
        WriteToken(w, &HAA, Sub(t)
                                t.Write(number)
                                t.Write(CByte(1)) ' state
                                t.Write(severity)
                                t.Write(CUShort(message.Length))
                                t.Write(Encoding.Unicode.GetBytes(message))
                                WriteBVarChar(t, "")
                                WriteBVarChar(t, "")
                                t.Write(0) ' line
                            End Sub)
    End Sub

    ''' <summary>DONE (0xFD), DONEPROC (0xFE) or DONEINPROC (0xFF).</summary>
    Sub WriteDone(w As BinaryWriter, token As Byte, status As UShort, rows As Long)
        w.Write(token)
        w.Write(status)
        w.Write(CUShort(0))
        w.Write(rows)
    End Sub
End Module
