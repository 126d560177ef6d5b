' Stand-in for Microsoft SQL Server used for tests and the example: one client connection.
' Reads TDS messages (reassembling packets), answers PRELOGIN, LOGIN7, RPC, SQL batch and
' attention messages, and splits each response into packets of the negotiated size.
Imports System.IO
Imports System.Net.Sockets
Imports Npgsql

Public Class TdsSession
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly backend As PgBackend
    Private packetSize As Integer = 4096
    Private Shared ReadOnly trace As Boolean = Environment.GetEnvironmentVariable("TDS_STANDIN_TRACE") = "1"

    Public Sub New(client As TcpClient, backend As PgBackend)
        Me.client = client
        Me.stream = client.GetStream()
        Me.backend = backend
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Integer
                Dim message As Byte() = ReadMessage(type)
                If message Is Nothing Then Exit Do
                If trace Then Console.WriteLine("TDS message type " & type & ", " & message.Length & " bytes")
                Select Case type
                    Case &H12 : Send(PreLoginResponse())
                    Case &H10 : Send(LoginResponse(message))
                    Case 3 : Send(RpcResponse(message))
                    Case 1 : Send(BatchResponse(message))
                    Case 6
                        Dim w As New TdsWriter()
                        w.Done(&HFD, &H20, 0, 0)
                        Send(w.ToArray())
                    Case Else
                        Dim w As New TdsWriter()
                        w.ErrorToken(50000, "The SQL Server stand-in does not support TDS message type " & type, "")
                        w.Done(&HFD, 2, 0, 0)
                        Send(w.ToArray())
                End Select
            Loop
        Catch ex As IOException
            ' client went away
        Catch ex As Exception
            Console.Error.WriteLine("SQL Server stand-in: connection failed: " & ex.ToString())
        Finally
            client.Close()
        End Try
    End Sub

    ' One message: the payloads of packets up to the one with the EOM status bit (1).
    ' The RESETCONNECTION bit (8) is ignored: there is no session state to reset.
    Private Function ReadMessage(ByRef type As Integer) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadExactly(header, 8) Then Return Nothing
            type = header(0)
            Dim length As Integer = (CInt(header(2)) << 8) Or header(3)
            Dim payload(length - 9) As Byte
            If Not ReadExactly(payload, length - 8) Then Return Nothing
            message.Write(payload, 0, payload.Length)
            If (header(1) And 1) <> 0 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(buffer As Byte(), count As Integer) As Boolean
        Dim got As Integer = 0
        While got < count
            Dim n As Integer = stream.Read(buffer, got, count - got)
            If n = 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ' Response messages are packet type 4, split at the packet size, EOM on the last.
    Private Sub Send(message As Byte())
        Dim offset As Integer = 0
        Dim packetId As Integer = 1
        Do
            Dim n As Integer = Math.Min(packetSize - 8, message.Length - offset)
            Dim last As Boolean = offset + n >= message.Length
            Dim packet(n + 7) As Byte
            packet(0) = 4
            packet(1) = CByte(If(last, 1, 0))
            packet(2) = CByte((n + 8) >> 8)
            packet(3) = CByte((n + 8) And &HFF)
            packet(6) = CByte(packetId And &HFF)
            Array.Copy(message, offset, packet, 8, n)
            stream.Write(packet, 0, packet.Length)
            offset += n
            packetId += 1
            If last Then Exit Do
        Loop
    End Sub

    Private Function PreLoginResponse() As Byte()
        ' Options: VERSION (6 bytes), ENCRYPTION = ENCRYPT_NOT_SUP, INSTOPT, THREADID (empty), MARS off.
        Dim options As Byte()() = {New Byte() {15, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim w As New TdsWriter()
        Dim offset As Integer = options.Length * 5 + 1
        For i As Integer = 0 To options.Length - 1
            w.U8(i)
            w.U8(offset >> 8) : w.U8(offset And &HFF)
            w.U8(0) : w.U8(options(i).Length)
            offset += options(i).Length
        Next
        w.U8(&HFF)
        For Each o As Byte() In options
            w.Bytes(o)
        Next
        Return w.ToArray()
    End Function

    Private Function LoginResponse(login As Byte()) As Byte()
        Dim r As New TdsReader(login)
        r.Pos = 4
        Dim version As Integer = r.I32()
        Dim requested As Integer = r.I32()
        r.Pos = 68
        Dim dbOffset As Integer = r.U16()
        Dim dbLength As Integer = r.U16()
        r.Pos = dbOffset
        Dim database As String = If(dbLength > 0, r.UStr(dbLength), "master")
        If requested >= 512 AndAlso requested <= 32767 Then packetSize = requested

        Dim w As New TdsWriter()
        w.EnvChange(1, database, "master")
        w.EnvChangeCollation()
        w.EnvChange(2, "us_english", "")
        Dim v As Byte() = BitConverter.GetBytes(version)
        Array.Reverse(v) ' LOGIN7 has it little-endian, LOGINACK high byte first
        w.LoginAck(v)
        w.EnvChange(4, packetSize.ToString(), "4096")
        w.Done(&HFD, 0, 0, 0)
        Return w.ToArray()
    End Function

    Private Function BatchResponse(batch As Byte()) As Byte()
        Dim r As New TdsReader(batch)
        r.Pos = r.I32() ' skip ALL_HEADERS
        Dim w As New TdsWriter()
        ' Unlike SQL Server, which runs the batch text, a batch here succeeds only when its text
        ' after ALL_HEADERS is blank. Any other text gets error 50000 and a DONE with the error
        ' bit 2.
        If r.UStr((batch.Length - r.Pos) \ 2).Trim() = "" Then
            w.Done(&HFD, 0, 0, 0)
        Else
            w.ErrorToken(50000, "The SQL Server stand-in does not support SQL batches, only stored procedure calls (RPC)", "")
            w.Done(&HFD, 2, 0, 0)
        End If
        Return w.ToArray()
    End Function

    Private Function RpcResponse(message As Byte()) As Byte()
        Dim w As New TdsWriter()
        Dim calls As List(Of RpcCall)
        Try
            calls = New TdsReader(message).ReadRpcCalls()
        Catch ex As Exception
            w.ErrorToken(50000, "The SQL Server stand-in could not read the RPC request: " & ex.Message, "")
            w.Done(&HFE, 2, 0, 0)
            Return w.ToArray()
        End Try
        For i As Integer = 0 To calls.Count - 1
            Dim more As Integer = If(i < calls.Count - 1, 1, 0)
            Dim c As RpcCall = calls(i)
            Try
                ' SQL Server also accepts a procedure ID in place of a name for its built-in
                ' procedures such as sp_executesql. Here such a call gets error 50000, and the
                ' loop goes on to the next call.
                If c.ProcName Is Nothing Then Throw New NotSupportedException("The SQL Server stand-in does not support procedure IDs, only procedure names")
                Dim result As PgResult = ExecuteWatchingAttention(c)
                If result Is Nothing Then Exit For ' attention: the answer is only the DONE below
                Dim part As New TdsWriter() ' so that a failure half-way leaves no partial tokens
                WriteResult(part, c, result)
                part.ReturnStatus(0)
                WriteReturnValues(part, c, result)
                part.Done(&HFE, more, 0, 0)
                w.Bytes(part.ToArray())
            Catch ex As Exception
                Dim number As Integer = 50000
                Dim text As String = ex.Message
                Dim pgError As PostgresException = TryCast(ex, PostgresException)
                If pgError IsNot Nothing Then
                    text = pgError.MessageText
                    ' Error numbers are not SQL Server's own. A PostgreSQL error whose SQLSTATE is
                    ' five digits, such as 23505, is sent as number 23505. Any other SQLSTATE, and
                    ' any other exception, keeps 50000.
                    If pgError.SqlState.Length = 5 AndAlso pgError.SqlState.All(AddressOf Char.IsDigit) Then number = Integer.Parse(pgError.SqlState)
                Else
                    Console.Error.WriteLine("SQL Server stand-in: " & c.ProcName & ": " & ex.ToString())
                End If
                w.ErrorToken(number, text, If(c.ProcName, ""))
                w.Done(&HFE, more Or 2, 0, 0)
            End Try
        Next
        If attention Then
            w = New TdsWriter()
            w.Done(&HFD, &H20, 0, 0)
        End If
        Return w.ToArray()
    End Function

    ' Runs the call while watching the socket: an attention message from the client cancels
    ' the PostgreSQL command, and then Nothing is returned.
    Private attention As Boolean
    Private Function ExecuteWatchingAttention(c As RpcCall) As PgResult
        attention = False
        Using cancel As New Threading.CancellationTokenSource()
            Dim work = Task.Run(Function() backend.Execute(c.ProcName, c.Params, cancel.Token))
            While Not CType(work, IAsyncResult).AsyncWaitHandle.WaitOne(50)
                If Not attention AndAlso client.Available > 0 Then
                    Dim type As Integer
                    If ReadMessage(type) IsNot Nothing AndAlso type = 6 Then attention = True : cancel.Cancel()
                End If
            End While
            If attention Then Return Nothing
            Return work.GetAwaiter().GetResult()
        End Using
    End Function

    ' Output parameters take the first row's columns of the same name; then no result set is sent.
    Private Shared Function ReturnsOutputs(c As RpcCall, result As PgResult) As Boolean
        If result.IsVoid Then Return False
        Return c.Params.Exists(Function(p) p.ByRefValue AndAlso ColumnOf(result, p) >= 0)
    End Function

    Private Shared Function ColumnOf(result As PgResult, p As RpcParam) As Integer
        Dim name As String = p.Name.TrimStart("@"c)
        Return Array.FindIndex(result.Names, Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Shared Sub WriteResult(w As TdsWriter, c As RpcCall, result As PgResult)
        If result.IsVoid OrElse ReturnsOutputs(c, result) Then Return
        w.ColMetadata(result.Names, result.Types)
        For Each row As Object() In result.Rows
            w.Row(result.Types, row)
        Next
        w.Done(&HFF, &H11, &HC1, result.Rows.Count) ' DONEINPROC: more, count; SELECT
    End Sub

    Private Shared Sub WriteReturnValues(w As TdsWriter, c As RpcCall, result As PgResult)
        If Not ReturnsOutputs(c, result) Then Return
        For i As Integer = 0 To c.Params.Count - 1
            Dim p As RpcParam = c.Params(i)
            If Not p.ByRefValue Then Continue For
            Dim col As Integer = ColumnOf(result, p)
            Dim v As Object = If(col >= 0 AndAlso result.Rows.Count > 0, result.Rows(0)(col), DBNull.Value)
            w.ReturnValue(i, p.Name, v)
        Next
    End Sub
End Class
