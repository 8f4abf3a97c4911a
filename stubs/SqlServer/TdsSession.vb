' Stand-in for SQL Server: one client connection spoken to in TDS 7.x (prelogin, login, SQL batches, RPC, transactions).

Friend Class TdsSession
    Private Shared LastSpid As Integer = 50
    Private Shared LastTransaction As Long
    ' SQL_Latin1_General_CP1_CI_AS
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly Net As NetworkStream
    Private ReadOnly Spid As Integer = Interlocked.Increment(LastSpid)
    Private ReadOnly Reply As New MemoryStream
    Private ReadOnly W As New BinaryWriter(Reply, Encoding.Unicode)
    Private PacketSize As Integer = 4096
    Private Engine As SqlEngine
    Private TransactionId As Long

    Private Sub New(net As NetworkStream)
        Me.Net = net
    End Sub

    Public Shared Sub Serve(client As TcpClient)
        Dim session As New TdsSession(client.GetStream())
        Try
            session.Run()
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        Finally
            If session.Engine IsNot Nothing Then session.Engine.Dispose()
            client.Close()
        End Try
    End Sub

    Private Sub Run()
        Do
            Dim type, status As Byte
            Dim message = ReadMessage(type, status)
            If message Is Nothing Then Return
            Dim r As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
            ' TransactionId is cleared for both reset bits alike, while SQL Server keeps the open
            ' transaction when the request asks for a reset that skips the transaction (0x10).
            If (status And &H18) <> 0 AndAlso Engine IsNot Nothing Then
                Engine.Reset() ' connection pool reset; acknowledged with ENVCHANGE 18
                TransactionId = 0
                EnvChange(18, {}, {})
            End If
            Select Case type
                Case &H12 : PreloginReply()
                Case &H10
                    Dim newSize = Login(message)
                    Send()
                    If newSize = 0 Then Return
                    PacketSize = newSize
                    Continue Do
                Case 1
                    SkipHeaders(r)
                    Dim sql = Encoding.Unicode.GetString(message, CInt(r.BaseStream.Position), message.Length - CInt(r.BaseStream.Position))
                    Execute(Sub(results) Engine.ExecuteBatch(sql, New Dictionary(Of String, Object), results), False)
                Case 3
                    Try
                        Rpc(r)
                    Catch ex As SqlError ' a parameter of a type not served
                        ErrorToken(ex, 16)
                        Done(&HFE, 2, 0, 0)
                    End Try
                Case &HE : TransactionRequest(r)
                Case 6 : Done(&HFD, &H20, 0, 0) ' attention
                Case Else : Throw New IOException("TDS message type " & type & " not served")
            End Select
            Send()
        Loop
    End Sub

    ''' <summary>One message: the packets up to the one marked end-of-message. Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Dim first = True
        Do
            If Not ReadFully(header, 8) Then Return Nothing
            If first Then type = header(0) : status = header(1) : first = False
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFully(body, body.Length) Then Return Nothing
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Function ReadFully(buffer As Byte(), count As Integer) As Boolean
        Dim done = 0
        While done < count
            Dim n = Net.Read(buffer, done, count - done)
            If n = 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ''' <summary>Sends the tokens written so far as tabular-result packets of the agreed size.</summary>
    Private Sub Send()
        Dim data = Reply.ToArray()
        Dim offset = 0, packetId = 1
        Do
            Dim size = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last = offset + size = data.Length
            Dim packet As New List(Of Byte) From {4, If(last, 1, 0), CByte((size + 8) >> 8), CByte((size + 8) And 255), CByte(Spid >> 8), CByte(Spid And 255), CByte(packetId And 255), 0}
            packet.AddRange(data.Skip(offset).Take(size))
            Net.Write(packet.ToArray(), 0, packet.Count)
            offset += size
            packetId += 1
        Loop While offset < data.Length
        Reply.SetLength(0)
    End Sub

    Private Sub PreloginReply()
        ' VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID, MARS (off)
        W.Write(New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                            11, 0, 12, &H38, 0, 0, 2, 0, 0})
    End Sub

    ''' <summary>LOGIN7 checked against the stand-in's login; returns the packet size agreed, 0 when refused.</summary>
    Private Function Login(p As Byte()) As Integer
        Dim version = BitConverter.ToUInt32(p, 4)
        Dim size = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(p, 8)))
        Dim user = LoginString(p, 40, False), password = LoginString(p, 44, True), database = LoginString(p, 68, False)
        If Not user.Equals(Program.Login, StringComparison.OrdinalIgnoreCase) OrElse password <> Program.Password Then
            ErrorToken(New SqlError(18456, "Login failed for user '" & user & "'."), 14)
            Done(&HFD, 2, 0, 0)
            Return 0
        End If
        Engine = New SqlEngine()
        ' Any database name is accepted and reported as the current one, whereas SQL Server
        ' refuses the login when the requested database cannot be opened.
        EnvChange(1, Encoding.Unicode.GetBytes(If(database = "", "master", database)), Encoding.Unicode.GetBytes("master"))
        EnvChange(7, Collation, {})
        Dim ack As New MemoryStream, a As New BinaryWriter(ack, Encoding.Unicode)
        a.Write(CByte(1))
        a.Write(BitConverter.GetBytes(version).Reverse().ToArray())
        a.Write(CByte(20))
        a.Write(Encoding.Unicode.GetBytes("Microsoft SQL Server"))
        a.Write(New Byte() {11, 0, 12, &H38})
        W.Write(CByte(&HAD))
        W.Write(CUShort(ack.Length))
        W.Write(ack.ToArray())
        EnvChange(4, Encoding.Unicode.GetBytes(size.ToString()), Encoding.Unicode.GetBytes("4096"))
        Done(&HFD, 0, 0, 0)
        Return size
    End Function

    Private Shared Function LoginString(p As Byte(), at As Integer, password As Boolean) As String
        Dim offset = BitConverter.ToUInt16(p, at), length = BitConverter.ToUInt16(p, at + 2) * 2
        Dim bytes = p.Skip(offset).Take(length).ToArray()
        If password Then bytes = bytes.Select(Function(b) CByte((((b Xor &HA5) << 4) Or ((b Xor &HA5) >> 4)) And 255)).ToArray()
        Return Encoding.Unicode.GetString(bytes)
    End Function

    Private Shared Sub SkipHeaders(r As BinaryReader)
        r.BaseStream.Position = r.ReadUInt32()
    End Sub

    ''' <summary>An RPC: sp_executesql (by ProcID 10 or by name) or a procedure of the schema, with its parameters.</summary>
    Private Sub Rpc(r As BinaryReader)
        SkipHeaders(r)
        Dim nameLength = r.ReadUInt16()
        ' Only ProcID 10 is recognized here, while SQL Server also serves other ProcIDs, such as
        ' those of sp_prepare and sp_execute.
        Dim name = If(nameLength = &HFFFF, If(r.ReadUInt16() = 10, "sp_executesql", "#unknown"), Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2)))
        r.ReadUInt16() ' option flags
        Dim params As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim paramName = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            Dim flags = r.ReadByte()
            Dim value = ReadValue(r)
            ' The output-parameter flag (1) is ignored and no RETURNVALUE token is ever written,
            ' whereas SQL Server returns a RETURNVALUE token for each output parameter.
            If (flags And 2) = 0 Then params.Add(New KeyValuePair(Of String, Object)(paramName, value)) ' 2: default value, i.e. not given
        End While
        If name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Dim bound As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each p In params.Skip(2)
                bound(p.Key) = p.Value
            Next
            Execute(Sub(results) Engine.ExecuteBatch(CStr(params(0).Value), bound, results, True), True)
        Else
            Execute(Sub(results) Engine.ExecuteProcedure(name, params, results), True)
        End If
    End Sub

    ''' <summary>A parameter's TYPE_INFO and value, as SqlClient sends them.</summary>
    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6D, &H6F, &H24 ' INTN, BITN, FLTN, DATETIMN, GUID
                r.ReadByte()
                Dim length = r.ReadByte()
                If length = 0 Then Return Nothing
                Select Case type
                    Case &H68 : Return r.ReadByte() <> 0
                    Case &H24 : Return New Guid(r.ReadBytes(16))
                    Case &H6D : Return If(length = 4, CDbl(r.ReadSingle()), r.ReadDouble())
                    Case &H6F
                        If length = 4 Then Return New Date(1900, 1, 1).AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16())
                        Return New Date(1900, 1, 1).AddDays(r.ReadInt32()).AddMilliseconds(Math.Floor(r.ReadUInt32() / 0.3 + 0.5))
                    Case Else
                        Select Case length
                            Case 1 : Return CLng(r.ReadByte())
                            Case 2 : Return CLng(r.ReadInt16())
                            Case 4 : Return CLng(r.ReadInt32())
                            Case Else : Return r.ReadInt64()
                        End Select
                End Select
            Case &H28, &H2A ' DATE, DATETIME2
                Dim scale = If(type = &H2A, r.ReadByte(), 0), length = r.ReadByte()
                If length = 0 Then Return Nothing
                Dim time = r.ReadBytes(length - 3).Concat(New Byte(7) {}).ToArray(), days = r.ReadBytes(3)
                Return New Date(1, 1, 1).AddDays(days(0) + days(1) * 256 + days(2) * 65536).AddTicks(CLng(BitConverter.ToInt64(time, 0) * 10 ^ (7 - scale)))
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                r.ReadBytes(2)
                Dim scale = r.ReadByte(), length = r.ReadByte()
                If length = 0 Then Return Nothing
                Dim positive = r.ReadByte() = 1
                Dim bytes = r.ReadBytes(length - 1).Concat(New Byte(11) {}).ToArray()
                Return CDbl(New Decimal(BitConverter.ToInt32(bytes, 0), BitConverter.ToInt32(bytes, 4), BitConverter.ToInt32(bytes, 8), Not positive, scale))
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' NVARCHAR, NCHAR, VARCHAR, CHAR, VARBINARY, BINARY
                Dim maxLength = r.ReadUInt16()
                If type <> &HA5 AndAlso type <> &HAD Then r.ReadBytes(5) ' collation
                Dim bytes As Byte()
                If maxLength = &HFFFF Then
                    bytes = ReadPlp(r)
                Else
                    Dim length = r.ReadUInt16()
                    bytes = If(length = &HFFFF, Nothing, r.ReadBytes(length))
                End If
                Return Decode(type, bytes)
            Case &H63, &H23 ' NTEXT, TEXT
                r.ReadInt32()
                r.ReadBytes(5)
                Dim length = r.ReadInt32()
                Return Decode(type, If(length = -1, Nothing, r.ReadBytes(length)))
            Case Else
                ' Types such as money, time, datetimeoffset, xml and table-valued parameters fail
                ' here, though SQL Server accepts them.
                Throw New SqlError(8016, "The parameter type 0x" & type.ToString("X2") & " is not served by this stand-in.")
        End Select
    End Function

    Private Shared Function ReadPlp(r As BinaryReader) As Byte()
        If r.ReadUInt64() = UInt64.MaxValue Then Return Nothing
        Dim data As New MemoryStream
        Do
            Dim chunk = r.ReadUInt32()
            If chunk = 0 Then Return data.ToArray()
            data.Write(r.ReadBytes(CInt(chunk)), 0, CInt(chunk))
        Loop
    End Function

    Private Shared Function Decode(type As Byte, bytes As Byte()) As Object
        If bytes Is Nothing Then Return Nothing
        If type = &HA5 OrElse type = &HAD Then Return bytes
        If type = &HE7 OrElse type = &HEF OrElse type = &H63 Then Return Encoding.Unicode.GetString(bytes)
        Return New String(bytes.Select(Function(b) ChrW(b)).ToArray())
    End Function

    ''' <summary>Transaction manager request: begin (5), commit (7), rollback (8); names are accepted at any length.</summary>
    Private Sub TransactionRequest(r As BinaryReader)
        SkipHeaders(r)
        Dim request = r.ReadUInt16()
        Try
            Select Case request
                Case 5
                    Engine.Begin()
                    TransactionId = Interlocked.Increment(LastTransaction)
                    EnvChange(8, BitConverter.GetBytes(TransactionId), {})
                Case 7, 8
                    If request = 7 Then Engine.Commit() Else Engine.Rollback()
                    EnvChange(CByte(request + 2), {}, BitConverter.GetBytes(TransactionId))
                    TransactionId = 0
                ' Other requests, such as a savepoint (9), are refused here, but SQL Server serves
                ' them.
                Case Else
                    Throw New SqlError(8016, "Transaction request " & request & " is not served by this stand-in.")
            End Select
            Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            ErrorToken(ex, 16)
            Done(&HFD, 2, 0, 0)
        End Try
    End Sub

    ''' <summary>Runs statements and writes their results; in a procedure or sp_executesql as DONEINPROC, RETURNSTATUS and DONEPROC.</summary>
    Private Sub Execute(work As Action(Of List(Of Result)), inProcedure As Boolean)
        Dim results As New List(Of Result)
        Dim failure As Exception = Nothing
        Try
            work(results)
        Catch ex As Exception
            failure = ex
        End Try
        For Each res In results
            If res.Columns IsNot Nothing Then WriteRows(res)
            Done(If(inProcedure, &HFF, &HFD), 1 Or If(res.Counted, &H10, 0), res.Command, res.Count)
        Next
        If failure IsNot Nothing Then ErrorToken(failure, 16)
        If inProcedure AndAlso failure Is Nothing Then
            ' The return status is always 0 here, whereas SQL Server sends the procedure's own
            ' RETURN value.
            W.Write(CByte(&H79))
            W.Write(0)
        End If
        Done(If(inProcedure, &HFE, &HFD), If(failure Is Nothing, 0, 2), 0, 0)
    End Sub

    ''' <summary>COLMETADATA and ROW tokens.</summary>
    Private Sub WriteRows(res As Result)
        W.Write(CByte(&H81))
        W.Write(CUShort(res.Columns.Count))
        For Each c In res.Columns
            W.Write(0)
            W.Write(CUShort(1)) ' nullable
            Select Case c.Type
                Case "int", "bigint" : W.Write(New Byte() {&H26, If(c.Type = "int", 4, 8)})
                Case "bit" : W.Write(New Byte() {&H68, 1})
                Case "float" : W.Write(New Byte() {&H6D, 8})
                Case "datetime" : W.Write(New Byte() {&H6F, 8})
                ' Every column type not matched above is described as nvarchar, while SQL Server
                ' describes each column with its own type.
                Case Else
                    W.Write(CByte(&HE7))
                    W.Write(CUShort(If(c.Size = 0, &HFFFF, c.Size * 2)))
                    W.Write(Collation)
            End Select
            W.Write(CByte(c.Name.Length))
            W.Write(Encoding.Unicode.GetBytes(c.Name))
        Next
        For Each row In res.Rows
            W.Write(CByte(&HD1))
            For i = 0 To row.Length - 1
                Dim v = row(i), c = res.Columns(i)
                Select Case c.Type
                    Case "int" : If v Is Nothing Then W.Write(CByte(0)) Else W.Write(CByte(4)) : W.Write(CInt(v))
                    Case "bigint" : If v Is Nothing Then W.Write(CByte(0)) Else W.Write(CByte(8)) : W.Write(CLng(v))
                    Case "bit" : If v Is Nothing Then W.Write(CByte(0)) Else W.Write(CByte(1)) : W.Write(CBool(v))
                    Case "float" : If v Is Nothing Then W.Write(CByte(0)) Else W.Write(CByte(8)) : W.Write(CDbl(v))
                    Case "datetime"
                        If v Is Nothing Then W.Write(CByte(0)) : Continue For
                        Dim d = CDate(v), days = CInt((d.Date - New Date(1900, 1, 1)).TotalDays)
                        Dim ticks = CLng(Math.Floor(d.TimeOfDay.TotalMilliseconds * 0.3 + 0.5))
                        If ticks >= 25920000 Then days += 1 : ticks = 0
                        W.Write(CByte(8))
                        W.Write(days)
                        W.Write(CUInt(ticks))
                    Case Else
                        Dim bytes = If(v Is Nothing, Nothing, Encoding.Unicode.GetBytes(CStr(v)))
                        If c.Size > 0 Then
                            W.Write(CUShort(If(bytes Is Nothing, &HFFFF, bytes.Length)))
                        ElseIf bytes Is Nothing Then
                            W.Write(UInt64.MaxValue)
                        Else
                            W.Write(CULng(bytes.Length))
                            If bytes.Length > 0 Then W.Write(bytes.Length)
                        End If
                        If bytes IsNot Nothing Then W.Write(bytes)
                        If c.Size = 0 AndAlso bytes IsNot Nothing Then W.Write(0)
                End Select
            Next
        Next
    End Sub

    Private Sub Done(token As Byte, status As Integer, command As Integer, count As Long)
        W.Write(token)
        W.Write(CUShort(status))
        W.Write(CUShort(command))
        W.Write(count)
    End Sub

    Private Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte())
        ' strings (database, packet size) go as B_VARCHAR (length in characters), the rest as B_VARBYTE
        Dim unit = If(type = 1 OrElse type = 4, 2, 1)
        W.Write(CByte(&HE3))
        W.Write(CUShort(3 + newValue.Length + oldValue.Length))
        W.Write(type)
        W.Write(CByte(newValue.Length \ unit))
        W.Write(newValue)
        W.Write(CByte(oldValue.Length \ unit))
        W.Write(oldValue)
    End Sub

    Private Sub ErrorToken(ex As Exception, severity As Byte)
        Dim sqlError = TryCast(ex, SqlError)
        Dim text = ex.Message.Replace(vbCrLf, " ").Replace(vbLf, " ")
        Dim server = Encoding.Unicode.GetBytes("127.0.0.1")
        W.Write(CByte(&HAA))
        W.Write(CUShort(4 + 1 + 1 + 2 + text.Length * 2 + 1 + server.Length + 1 + 4))
        W.Write(If(sqlError Is Nothing, 50000, sqlError.Number))
        W.Write(CByte(1)) ' state
        W.Write(severity)
        W.Write(CUShort(text.Length))
        W.Write(Encoding.Unicode.GetBytes(text))
        W.Write(CByte(server.Length \ 2))
        W.Write(server)
        W.Write(CByte(0))
        W.Write(1)
    End Sub
End Class
