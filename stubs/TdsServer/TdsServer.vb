' Stand-in for SQL Server: a TDS 7.4 listener on 127.0.0.1 that runs each SQL batch and sp_executesql
' call on a SQLite file through Mono.Data.Sqlite; only what SqlClient needs for the project's SQL,
' every column as NVARCHAR. Usage: mono TdsServer.exe <SQLite file> <port>
Module TdsServer

    Sub Main(ByVal args As String())
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(1)))
        listener.Start()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Call New Threading.Thread(Sub() Serve(client, args(0))).Start()
        Loop
    End Sub

    Sub Serve(ByVal client As TcpClient, ByVal sFile As String)
        Dim input As New BinaryReader(client.GetStream())
        Dim db As New SqliteConnection("Data Source=" + sFile)
        db.Open()
        Do
            ' A message is one or more packets; bit 0 of the status marks the last.
            Dim message As New MemoryStream()
            Dim header As Byte()
            Do
                header = input.ReadBytes(8)
                If header.Length < 8 Then Exit Sub
                Dim data As Byte() = input.ReadBytes(header(2) * 256 + header(3) - 8)
                message.Write(data, 0, data.Length)
            Loop Until (header(1) And 1) = 1
            message.Position = 0
            Dim answer As New BinaryWriter(New MemoryStream())
            Select Case header(0)
                Case &H12 ' PRELOGIN: VERSION, and ENCRYPTION not supported
                    answer.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2})
                Case &H10 ' LOGIN7: the collation that SqlClient gives strings, LOGINACK for TDS 7.4, DONE
                    answer.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0, &HAD, 10, 0, 1, &H74, 0, 0, 4, 0, 15, 0, 0, 0})
                    Done(answer, 0, 0)
                Case Else ' SQL batch (1) or sp_executesql (3)
                    Run(db, New BinaryReader(message), header(0), answer)
            End Select
            Send(client.GetStream(), CType(answer.BaseStream, MemoryStream).ToArray())
        Loop
    End Sub

    ' sp_executesql's parameters are the statement, its declarations, then the values. Each result
    ' goes back as its columns, rows and DONE; then DONE with the count, or ERROR in place of it all.
    Sub Run(ByVal db As SqliteConnection, ByVal request As BinaryReader, ByVal type As Byte, ByVal answer As BinaryWriter)
        Try
            request.ReadBytes(request.ReadInt32() - 4 + If(type = 3, 6, 0)) ' ALL_HEADERS, then the procedure's ID and options
            Dim command As New SqliteCommand(db)
            If type = 1 Then command.CommandText = Encoding.Unicode.GetString(request.ReadBytes(CInt(request.BaseStream.Length)))
            Dim index As Integer = 0
            While request.BaseStream.Position < request.BaseStream.Length
                Dim sName As String = Encoding.Unicode.GetString(request.ReadBytes(request.ReadByte() * 2))
                request.ReadByte()
                Dim value As Object = DBNull.Value
                Select Case request.ReadByte()
                    Case &H26 ' INTN
                        Dim data As Byte() = request.ReadBytes(request.ReadBytes(2)(1))
                        If data.Length = 4 Then value = BitConverter.ToInt32(data, 0)
                        If data.Length = 8 Then value = BitConverter.ToInt64(data, 0)
                    Case &HE7 ' NVARCHAR
                        request.ReadBytes(7)
                        Dim length As Integer = request.ReadUInt16()
                        If length <> &HFFFF Then value = Encoding.Unicode.GetString(request.ReadBytes(length))
                    Case Else
                        Throw New NotSupportedException("Parameter type not supported")
                End Select
                If index = 0 Then command.CommandText = value
                If index >= 2 Then command.Parameters.AddWithValue(sName, value)
                index += 1
            End While
            Using reader As SqliteDataReader = command.ExecuteReader()
                Do
                    If reader.FieldCount > 0 Then
                        answer.Write(CByte(&H81))
                        answer.Write(CShort(reader.FieldCount))
                        For i As Integer = 0 To reader.FieldCount - 1
                            answer.Write(New Byte() {0, 0, 0, 0, 1, 0, &HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
                            answer.Write(CByte(reader.GetName(i).Length))
                            answer.Write(Encoding.Unicode.GetBytes(reader.GetName(i)))
                        Next
                        Dim rows As Integer = 0
                        While reader.Read()
                            answer.Write(CByte(&HD1))
                            For i As Integer = 0 To reader.FieldCount - 1
                                Dim data As Byte() = Encoding.Unicode.GetBytes(reader.GetValue(i).ToString())
                                answer.Write(If(reader.IsDBNull(i), &HFFFFUS, CUShort(data.Length)))
                                answer.Write(data)
                            Next
                            rows += 1
                        End While
                        Done(answer, &H11, rows)
                    End If
                Loop While reader.NextResult()
                Done(answer, &H10, Math.Max(0, reader.RecordsAffected))
            End Using
        Catch ex As Exception
            ' ERROR: number, state, class 16, the message, no server or procedure name, line 0
            answer.BaseStream.SetLength(0)
            answer.Write(CByte(&HAA))
            answer.Write(CShort(14 + ex.Message.Length * 2))
            answer.Write(New Byte() {&H50, &HC3, 0, 0, 1, 16})
            answer.Write(CShort(ex.Message.Length))
            answer.Write(Encoding.Unicode.GetBytes(ex.Message))
            answer.Write(New Byte(5) {})
            Done(answer, 2, 0)
        End Try
    End Sub

    Sub Done(ByVal answer As BinaryWriter, ByVal status As Short, ByVal count As Long)
        answer.Write(CByte(&HFD))
        answer.Write(status)
        answer.Write(CShort(0))
        answer.Write(count)
    End Sub

    ' Answers go as type 4 packets of at most 4096 bytes, their header big-endian.
    Sub Send(ByVal stream As Stream, ByVal data As Byte())
        For offset As Integer = 0 To data.Length - 1 Step 4088
            Dim count As Integer = Math.Min(4088, data.Length - offset)
            stream.Write(New Byte() {4, If(offset + count = data.Length, 1, 0), (count + 8) >> 8, (count + 8) And 255, 0, 0, 1, 0}, 0, 8)
            stream.Write(data, offset, count)
        Next
    End Sub

End Module
