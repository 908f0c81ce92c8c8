' Stand-in for SQL Server, which can't be had here: it listens on 127.0.0.1:1433, speaks the part
' of TDS that Mono's SqlClient uses (PRELOGIN without encryption, LOGIN7, SQL batches and RPC
' sp_executesql) and runs each statement on SQLite through Microsoft.Data.Sqlite.
' Usage: SqlServer <database file> <schema.sql> [more.sql ...]. The schema runs only when the
' database file does not exist yet; the further files always run.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports Microsoft.Data.Sqlite

Module Program
    Const PacketSize As Integer = 4096
    ' LCID 0x0409, case and accent flags, sort id 52: SQL_Latin1_General_CP1_CI_AS.
    ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Dim db As SqliteConnection
    ReadOnly gate As New Object

    Sub Main(ByVal args As String())
        Dim isNew As Boolean = Not File.Exists(args(0))
        db = New SqliteConnection("Data Source=" & args(0))
        db.Open()
        For i As Integer = If(isNew, 1, 2) To args.Length - 1
            Using cmd As SqliteCommand = db.CreateCommand()
                cmd.CommandText = File.ReadAllText(args(i))
                cmd.ExecuteNonQuery()
            End Using
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:1433, database " & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Threading.Thread(Sub() Serve(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    Sub Serve(ByVal client As TcpClient)
        Using client
            Dim s As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim msg As Byte() = ReadMessage(s, type)
                    If msg Is Nothing Then Exit Do
                    ' Any other message type gets no reply, unlike SQL Server, which answers an
                    ' attention message by cancelling the running request.
                    Select Case type
                        Case &H12 : Send(s, Prelogin())
                        Case &H10 : Send(s, Login())
                        Case &H1 : Send(s, Batch(msg))
                        Case &H3 : Send(s, Rpc(msg))
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' A message is one or more packets: an 8-byte header (type, status, big-endian length, ...)
    ' and the payload; status bit 1 marks the last packet.
    Function ReadMessage(ByVal s As Stream, ByRef type As Byte) As Byte()
        Dim body As New MemoryStream
        Do
            Dim head(7) As Byte
            If Not Fill(s, head) Then Return Nothing
            type = head(0)
            Dim payload((head(2) * 256 + head(3)) - 9) As Byte
            If Not Fill(s, payload) Then Return Nothing
            body.Write(payload, 0, payload.Length)
            If (head(1) And 1) = 1 Then Return body.ToArray()
        Loop
    End Function

    Function Fill(ByVal s As Stream, ByVal buffer As Byte()) As Boolean
        Dim got As Integer = 0
        While got < buffer.Length
            Dim n As Integer = s.Read(buffer, got, buffer.Length - got)
            If n = 0 Then Return False
            got += n
        End While
        Return True
    End Function

    Sub Send(ByVal s As Stream, ByVal data As Byte())
        Dim id As Byte = 1
        Dim offset As Integer = 0
        Do
            Dim size As Integer = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(6) = id
            Array.Copy(data, offset, packet, 8, size)
            s.Write(packet, 0, packet.Length)
            offset += size
            id = CByte((id + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

    Function Tokens(ByVal write As Action(Of BinaryWriter)) As Byte()
        Dim out As New MemoryStream
        write(New BinaryWriter(out, Encoding.Unicode))
        Return out.ToArray()
    End Function

    ' Options VERSION, ENCRYPTION (2: not supported, so LOGIN7 arrives in clear) and MARS (off).
    Function Prelogin() As Byte()
        ' The reply is fixed and ignores the client's own PRELOGIN options.
        Return {0, 0, 16, 0, 6, 1, 0, 22, 0, 1, 4, 0, 23, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2, 0}
    End Function

    ''' <summary>
    ''' The LOGIN7 message is never read, so any user name and password is accepted and the database
    ''' is always project, unlike SQL Server, which checks the credentials.
    ''' </summary>
    Function Login() As Byte()
        Return Tokens(Sub(w)
                          EnvChange(w, 1, "project")
                          w.Write(CByte(&HE3))
                          w.Write(CUShort(1 + 1 + Collation.Length + 1))
                          w.Write(CByte(7))
                          w.Write(CByte(Collation.Length))
                          w.Write(Collation)
                          w.Write(CByte(0))
                          EnvChange(w, 4, CStr(PacketSize))
                          Dim name As String = "SQL Server stand-in"
                          w.Write(CByte(&HAD))
                          w.Write(CUShort(1 + 4 + 1 + name.Length * 2 + 4))
                          w.Write(CByte(1))
                          w.Write(New Byte() {&H74, 0, 0, 4})
                          BVarChar(w, name)
                          w.Write(New Byte() {15, 0, 7, &HD0})
                          Done(w, &HFD, 0, 0)
                      End Sub)
    End Function

    Sub EnvChange(ByVal w As BinaryWriter, ByVal type As Byte, ByVal value As String)
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + 1 + value.Length * 2 + 1))
        w.Write(type)
        BVarChar(w, value)
        w.Write(CByte(0))
    End Sub

    Sub BVarChar(ByVal w As BinaryWriter, ByVal value As String)
        w.Write(CByte(value.Length))
        w.Write(Encoding.Unicode.GetBytes(value))
    End Sub

    ' DONE, DONEPROC or DONEINPROC; SqlClient counts the rows only where the command is no SELECT.
    Sub Done(ByVal w As BinaryWriter, ByVal token As Byte, ByVal status As Integer, ByVal rows As Long, Optional ByVal command As Integer = 0)
        w.Write(token)
        w.Write(CUShort(status))
        w.Write(CUShort(command))
        w.Write(rows)
    End Sub

    ' A batch is ALL_HEADERS (its total length first) and the statement in UTF-16.
    Function Batch(ByVal msg As Byte()) As Byte()
        Dim start As Integer = BitConverter.ToInt32(msg, 0)
        Return Execute(Encoding.Unicode.GetString(msg, start, msg.Length - start), New Dictionary(Of String, Object), &HFD)
    End Function

    ' RPC sp_executesql (proc id 10): @stmt, @params, then the values of the declared parameters.
    Function Rpc(ByVal msg As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(msg), Encoding.Unicode)
        r.BaseStream.Position = r.ReadInt32()
        Dim nameLength As Integer = r.ReadUInt16()
        Dim proc As Integer = If(nameLength = &HFFFF, r.ReadUInt16(), -1)
        If proc = -1 Then r.ReadBytes(nameLength * 2)
        r.ReadUInt16()
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < msg.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            values.Add(New KeyValuePair(Of String, Object)(name, ReadValue(r)))
        End While
        ' Any other procedure, and sp_executesql called by name rather than by id, fails here,
        ' where SQL Server would run it.
        If proc <> 10 Then Return Tokens(Sub(w) Failure(w, "Only sp_executesql is supported", &HFE))
        Dim parameters As New Dictionary(Of String, Object)
        For i As Integer = 2 To values.Count - 1
            parameters(values(i).Key) = values(i).Value
        Next
        Return Execute(CStr(values(0).Value), parameters, &HFE)
    End Function

    ' TYPE_INFO and the value of one RPC parameter, for the types the site sends: int, bigint,
    ' float, bit, decimal or numeric, nvarchar.
    Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &H26, &H6D, &H68 ' INTN, FLTN, BITN
                r.ReadByte()
                Dim length As Integer = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                If type = &H68 Then Return CLng(r.ReadByte())
                If type = &H6D Then Return r.ReadDouble()
                Return If(length = 4, r.ReadInt32(), r.ReadInt64())
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                r.ReadByte()
                r.ReadByte()
                Dim scale As Integer = r.ReadByte()
                Dim length As Integer = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim positive As Boolean = r.ReadByte() = 1
                Dim magnitude As New BigInteger(r.ReadBytes(length - 1).Concat(New Byte() {0}).ToArray())
                If Not positive Then magnitude = -magnitude
                If scale = 0 Then Return CLng(magnitude)
                Return CDbl(magnitude) / Math.Pow(10, scale)
            Case &HE7 ' NVARCHAR
                Dim maxLength As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                Dim data As Byte()
                If maxLength = &HFFFF Then
                    If r.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
                    Dim chunks As New MemoryStream
                    Do
                        Dim chunk As Integer = r.ReadInt32()
                        If chunk = 0 Then Exit Do
                        chunks.Write(r.ReadBytes(chunk), 0, chunk)
                    Loop
                    data = chunks.ToArray()
                Else
                    Dim length As Integer = r.ReadUInt16()
                    If length = &HFFFF Then Return DBNull.Value
                    data = r.ReadBytes(length)
                End If
                Return Encoding.Unicode.GetString(data)
            Case Else
                ' This exception is caught neither here nor in Serve, so no error token goes back
                ' as SQL Server would send one.
                Throw New NotSupportedException("TDS type " & type)
        End Select
    End Function

    ' SQL Server reads a number glued to the next word (balance=140where) as the number and a
    ' keyword; SQLite refuses that token, so a space goes between them, outside quotes.
    Function Unglue(ByVal sql As String) As String
        Dim text As New StringBuilder
        Dim quoted As Boolean = False
        For i As Integer = 0 To sql.Length - 1
            Dim ch As Char = sql(i)
            If ch = "'"c Then quoted = Not quoted
            text.Append(ch)
            If Not quoted AndAlso Char.IsDigit(ch) AndAlso i + 1 < sql.Length AndAlso (Char.IsLetter(sql(i + 1)) OrElse sql(i + 1) = "_"c) Then
                Dim j As Integer = i
                While j > 0 AndAlso (Char.IsDigit(sql(j - 1)) OrElse sql(j - 1) = "."c)
                    j -= 1
                End While
                If j = 0 OrElse Not (Char.IsLetter(sql(j - 1)) OrElse "_@#$[".Contains(sql(j - 1))) Then text.Append(" "c)
            End If
        Next
        Return text.ToString()
    End Function

    Function Execute(ByVal sql As String, ByVal parameters As Dictionary(Of String, Object), ByVal finalToken As Byte) As Byte()
        Return Tokens(Sub(w)
                          ' Requests from all clients run one at a time on a single shared SQLite
                          ' connection, so session state such as temp tables is not kept apart per
                          ' client as SQL Server keeps it.
                          SyncLock gate
                              Try
                                  Using cmd As SqliteCommand = db.CreateCommand()
                                      ' Statements run as SQLite SQL, so T-SQL that SQLite lacks,
                                      ' such as TOP or GETDATE(), fails instead of running.
                                      cmd.CommandText = Unglue(sql)
                                      For Each p As KeyValuePair(Of String, Object) In parameters
                                          cmd.Parameters.AddWithValue(p.Key, p.Value)
                                      Next
                                      Using reader As SqliteDataReader = cmd.ExecuteReader()
                                          Do
                                              If reader.FieldCount > 0 Then
                                                  Dim rows As Integer = WriteResult(w, reader)
                                                  Done(w, If(finalToken = &HFE, &HFF, &HFD), &H11, rows, &HC1)
                                              End If
                                          Loop While reader.NextResult()
                                          If finalToken = &HFE Then
                                              w.Write(CByte(&H79))
                                              w.Write(0)
                                          End If
                                          Done(w, finalToken, If(reader.RecordsAffected >= 0, &H10, 0), Math.Max(reader.RecordsAffected, 0))
                                      End Using
                                  End Using
                              Catch ex As SqliteException
                                  w.BaseStream.SetLength(0)
                                  Failure(w, ex.Message, finalToken)
                              End Try
                          End SyncLock
                      End Sub)
    End Function

    Sub Failure(ByVal w As BinaryWriter, ByVal message As String, ByVal finalToken As Byte)
        Dim server As String = "stand-in"
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4))
        ' Every error carries number 50000, state 1 and severity 16, whatever SQLite reported, not
        ' SQL Server's own error numbers.
        w.Write(50000)
        w.Write(CByte(1))
        w.Write(CByte(16))
        w.Write(CUShort(message.Length))
        w.Write(Encoding.Unicode.GetBytes(message))
        BVarChar(w, server)
        w.Write(CByte(0))
        w.Write(1)
        Done(w, finalToken, 2, 0)
    End Sub

    ' Column types come from the values SQLite returns: integers as int (bigint when one is too
    ' large), reals as float, text as nvarchar; a column of NULLs is an int.
    Function WriteResult(ByVal w As BinaryWriter, ByVal reader As SqliteDataReader) As Integer
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            reader.GetValues(row)
            rows.Add(row)
        End While
        Dim types(reader.FieldCount - 1) As Byte
        w.Write(CByte(&H81))
        w.Write(CUShort(reader.FieldCount))
        For c As Integer = 0 To reader.FieldCount - 1
            Dim values As IEnumerable(Of Object) = rows.Select(Function(row) row(c)).Where(Function(v) v IsNot DBNull.Value)
            ' A column of dates or decimals, which SQL Server sends as its own types, arrives here
            ' as nvarchar, float or int.
            If values.Any(Function(v) TypeOf v Is String) Then
                types(c) = &HE7
            ElseIf values.Any(Function(v) TypeOf v Is Double) Then
                types(c) = &H6D
            ElseIf values.Any(Function(v) CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue) Then
                types(c) = 8
            Else
                types(c) = 4
            End If
            w.Write(0)
            w.Write(CUShort(1))
            Select Case types(c)
                Case &HE7
                    w.Write(types(c))
                    w.Write(CUShort(8000))
                    w.Write(Collation)
                Case &H6D
                    w.Write(types(c))
                    w.Write(CByte(8))
                Case Else
                    w.Write(CByte(&H26))
                    w.Write(types(c))
            End Select
            BVarChar(w, reader.GetName(c))
        Next
        For Each row As Object() In rows
            w.Write(CByte(&HD1))
            For c As Integer = 0 To row.Length - 1
                Dim v As Object = row(c)
                Select Case types(c)
                    Case &HE7
                        If v Is DBNull.Value Then
                            w.Write(CUShort(&HFFFF))
                        Else
                            Dim data As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                            w.Write(CUShort(data.Length))
                            w.Write(data)
                        End If
                    Case Else
                        If v Is DBNull.Value Then
                            w.Write(CByte(0))
                        ElseIf types(c) = &H6D Then
                            w.Write(CByte(8))
                            w.Write(CDbl(v))
                        ElseIf types(c) = 8 Then
                            w.Write(CByte(8))
                            w.Write(CLng(v))
                        Else
                            w.Write(CByte(4))
                            w.Write(CInt(v))
                        End If
                End Select
            Next
        Next
        Return rows.Count
    End Function
End Module
