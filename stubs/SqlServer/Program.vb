' A stand-in for SQL Server, for running and testing the program without one: it listens on
' localhost port 1433, answers the TDS protocol as System.Data.SqlClient speaks it (no encryption,
' any login) and hands the SQL to SQLite. The first argument is the database file (pubs.db by
' default); pubs.sql is loaded into it when the file does not exist yet.
Module Program

    ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    Dim Db As SqliteConnection

    Sub Main(args As String())
        Dim file = If(args.Length > 0, args(0), "pubs.db")
        Dim fresh = Not IO.File.Exists(file)
        Db = New SqliteConnection("Data Source=" & file)
        Db.Open()
        If fresh Then
            Using cmd = Db.CreateCommand()
                cmd.CommandText = IO.File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "pubs.sql"))
                cmd.ExecuteNonQuery()
            End Using
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:1433, database " & file)
        Do
            Dim client = listener.AcceptTcpClient()
            Task.Run(Sub() Serve(client.GetStream()))
        Loop
    End Sub

    Sub Serve(s As NetworkStream)
        Dim head(7) As Byte
        Try
            Do
                Dim message As New MemoryStream
                Do
                    s.ReadExactly(head)
                    Dim data(head(2) * 256 + head(3) - 9) As Byte
                    s.ReadExactly(data)
                    message.Write(data)
                Loop Until (head(1) And 1) = 1
                Dim msg = message.ToArray(), w = NewWriter()
                Select Case head(0)
                    Case &H12 ' PRELOGIN: VERSION and ENCRYPTION (not supported)
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2})
                    Case &H10 ' LOGIN7: any login is accepted
                        ' The database is always reported as pubs and the packet size as 4096,
                        ' whatever the login asked for, where SQL Server would switch to the
                        ' requested database and use the negotiated size.
                        EnvChange(w, 1, "pubs", "master")
                        Token(w, &HE3, New Byte() {7, 5}.Concat(Collation).Concat({CByte(0)}).ToArray())
                        EnvChange(w, 4, "4096", "4096")
                        Dim ack = NewWriter()
                        ack.Write(New Byte() {1, &H74, 0, 0, 4})
                        BVarChar(ack, "pubs stand-in")
                        ack.Write(New Byte() {11, 0, 0, 0})
                        Token(w, &HAD, Bytes(ack))
                        Done(w, 0, 0)
                    Case 1 ' SQL batch after ALL_HEADERS
                        Dim skip = BitConverter.ToInt32(msg, 0)
                        Execute(w, Encoding.Unicode.GetString(msg, skip, msg.Length - skip), New List(Of Object()))
                    Case 3 ' RPC: sp_executesql
                        Rpc(w, New BinaryReader(New MemoryStream(msg)))
                End Select
                Send(s, Bytes(w))
            Loop
        Catch ex As IOException
        End Try
    End Sub

    Sub Rpc(w As BinaryWriter, r As BinaryReader)
        r.ReadBytes(r.ReadInt32() - 4)
        Dim nameLength = r.ReadUInt16()
        r.ReadBytes(If(nameLength = &HFFFF, 2, nameLength * 2))
        r.ReadUInt16()
        Dim values As New List(Of Object())
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            Dim value As Object = DBNull.Value
            Select Case r.ReadByte()
                Case &HE7 ' nvarchar
                    r.ReadBytes(7)
                    Dim n = r.ReadUInt16()
                    If n <> &HFFFF Then value = Encoding.Unicode.GetString(r.ReadBytes(n))
                Case &H6D ' real or float
                    r.ReadByte()
                    Select Case r.ReadByte()
                        ' SQL Server compares a money column with a real as real: 19.99 reads as 19.99
                        Case 4 : value = CDbl(CDec(r.ReadSingle()))
                        Case 8 : value = r.ReadDouble()
                    End Select
                Case Else
                    ' Only nvarchar and float parameters are read in this stub; any other type
                    ' ends the connection through the IOException caught in Serve, while SQL
                    ' Server accepts int, datetime and its other types.
                    Throw New IOException("parameter type not supported")
            End Select
            values.Add({name, value})
        End While
        ' The first value is the statement, the second the declaration of the parameters.
        Execute(w, values(0)(1), values.Skip(2).ToList())
    End Sub

    Sub Execute(w As BinaryWriter, sql As String, values As List(Of Object()))
        ' T-SQL's UPDATE t SET ... FROM t WHERE ... names its own target in FROM.
        sql = Regex.Replace(sql, "^(\s*UPDATE\s+(\w+)\s.*?)\sFROM\s+\2\s+(WHERE\s)", "$1 $3",
                            RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        SyncLock Db
            Try
                Using cmd = Db.CreateCommand()
                    cmd.CommandText = sql
                    For Each v In values
                        cmd.Parameters.AddWithValue(v(0), v(1))
                    Next
                    Using r = cmd.ExecuteReader()
                        Done(w, &H10, If(r.FieldCount > 0, Rows(w, r), r.RecordsAffected))
                    End Using
                End Using
            Catch ex As SqliteException
                ' Every SQLite failure is sent as error 50000, state 1, class 16 with SQLite's own
                ' message, where SQL Server would give its own error number and text.
                Dim e = NewWriter()
                e.Write(50000) : e.Write(New Byte() {1, 16})
                e.Write(CUShort(ex.Message.Length)) : e.Write(Encoding.Unicode.GetBytes(ex.Message))
                BVarChar(e, "") : BVarChar(e, "") : e.Write(1)
                Token(w, &HAA, Bytes(e))
                Done(w, 2, 0)
            End Try
        End SyncLock
    End Sub

    ' Writes COLMETADATA and a ROW for each row: money as money, integers as bigint, reals as
    ' float and everything else as nvarchar. Returns the number of rows.
    Function Rows(w As BinaryWriter, r As SqliteDataReader) As Long
        Dim types(r.FieldCount - 1) As Byte, count As Long
        w.Write(CByte(&H81)) : w.Write(CUShort(r.FieldCount))
        For i = 0 To r.FieldCount - 1
            Select Case r.GetDataTypeName(i).ToLower()
                Case "money" : types(i) = &H6E
                Case "integer", "int" : types(i) = &H26
                Case "real", "float" : types(i) = &H6D
                ' Any column whose declared type is not money, integer or real, dates included,
                ' goes out as nvarchar(8000) text, unlike SQL Server, which sends each column in
                ' its own type.
                Case Else : types(i) = &HE7
            End Select
            w.Write(0) : w.Write(CUShort(1)) : w.Write(types(i))
            If types(i) = &HE7 Then w.Write(CUShort(8000)) : w.Write(Collation) Else w.Write(CByte(8))
            BVarChar(w, r.GetName(i))
        Next
        While r.Read()
            w.Write(CByte(&HD1))
            For i = 0 To r.FieldCount - 1
                If types(i) <> &HE7 Then w.Write(CByte(If(r.IsDBNull(i), 0, 8)))
                If r.IsDBNull(i) Then
                    If types(i) = &HE7 Then w.Write(UShort.MaxValue)
                    Continue For
                End If
                Select Case types(i)
                    Case &H6E
                        Dim m = CLng(r.GetDecimal(i) * 10000)
                        w.Write(CInt(m >> 32)) : w.Write(CUInt(m And &HFFFFFFFFL))
                    Case &H26 : w.Write(r.GetInt64(i))
                    Case &H6D : w.Write(r.GetDouble(i))
                    Case Else
                        Dim text = Encoding.Unicode.GetBytes(r.GetString(i))
                        w.Write(CUShort(text.Length)) : w.Write(text)
                End Select
            Next
            count += 1
        End While
        Return count
    End Function

    Sub Done(w As BinaryWriter, status As UShort, count As Long)
        w.Write(CByte(&HFD)) : w.Write(status) : w.Write(CUShort(0)) : w.Write(count)
    End Sub

    Sub EnvChange(w As BinaryWriter, type As Byte, newValue As String, oldValue As String)
        Dim e = NewWriter()
        e.Write(type) : BVarChar(e, newValue) : BVarChar(e, oldValue)
        Token(w, &HE3, Bytes(e))
    End Sub

    Sub Token(w As BinaryWriter, token As Byte, body As Byte())
        w.Write(token) : w.Write(CUShort(body.Length)) : w.Write(body)
    End Sub

    Sub BVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length)) : w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Function NewWriter() As BinaryWriter
        Return New BinaryWriter(New MemoryStream)
    End Function

    Function Bytes(w As BinaryWriter) As Byte()
        Return CType(w.BaseStream, MemoryStream).ToArray()
    End Function

    ' Sends a reply as packets of at most the packet size, 4096 bytes.
    Sub Send(s As Stream, body As Byte())
        Dim pos = 0, id = 1
        Do
            Dim n = Math.Min(4088, body.Length - pos)
            s.Write(New Byte() {4, If(pos + n = body.Length, 1, 0), (n + 8) \ 256, (n + 8) Mod 256, 0, 0, id Mod 256, 0})
            s.Write(body, pos, n)
            pos += n : id += 1
        Loop While pos < body.Length
    End Sub

End Module
