' Stand-in for Microsoft SQL Server used for tests and the example: reads the RPC request
' (procedure name and parameters with their TYPE_INFO and values) of one TDS message.
Imports System.Text

Public Class RpcParam
    Public Name As String      ' as sent, e.g. "@ClientGUID"
    Public ByRefValue As Boolean
    Public Value As Object     ' DBNull.Value for NULL
End Class

Public Class RpcCall
    Public ProcName As String  ' Nothing when the client sent a ProcID
    Public Params As New List(Of RpcParam)
End Class

Public Class TdsReader
    Private ReadOnly buf As Byte()
    Public Pos As Integer

    Public Sub New(data As Byte())
        buf = data
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= buf.Length
        End Get
    End Property

    Public Function U8() As Integer
        Pos += 1
        Return buf(Pos - 1)
    End Function
    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(buf, Pos - 2)
    End Function
    Public Function I32() As Integer
        Pos += 4
        Return BitConverter.ToInt32(buf, Pos - 4)
    End Function
    Public Function I64() As Long
        Pos += 8
        Return BitConverter.ToInt64(buf, Pos - 8)
    End Function
    Public Function Bytes(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(buf, Pos, b, 0, n)
        Pos += n
        Return b
    End Function
    Public Function UStr(chars As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(2 * chars))
    End Function

    ' RPC request: ALL_HEADERS, then one or more RPCs separated by a batch flag byte.
    Public Function ReadRpcCalls() As List(Of RpcCall)
        Dim calls As New List(Of RpcCall)
        ' The ALL_HEADERS block is skipped unread, so a transaction descriptor the client sends
        ' has no effect, while SQL Server runs the call in that transaction.
        Pos = I32() ' skip ALL_HEADERS (its total length includes the length field)
        Do
            Dim c As New RpcCall()
            Dim nameLen As Integer = U16()
            ' A ProcID leaves ProcName Nothing rather than naming the special procedure that SQL
            ' Server would run for that ID.
            If nameLen = &HFFFF Then U16() Else c.ProcName = UStr(nameLen)
            U16() ' option flags
            While Not AtEnd AndAlso buf(Pos) <> &HFF AndAlso buf(Pos) <> &H80 AndAlso buf(Pos) <> &HFE
                Dim p As New RpcParam()
                p.Name = UStr(U8())
                ' Of the status flags only the by-reference bit is kept; a default-value flag,
                ' which makes SQL Server use the parameter's default, is ignored here, as are the
                ' option flags above.
                p.ByRefValue = (U8() And 1) <> 0
                p.Value = ReadTypedValue()
                c.Params.Add(p)
            End While
            calls.Add(c)
            If AtEnd Then Exit Do
            U8() ' batch flag
        Loop Until AtEnd
        Return calls
    End Function

    ' TYPE_INFO followed by the value; returns DBNull.Value for NULL.
    Public Function ReadTypedValue() As Object
        Dim type As Integer = U8()
        Dim len As Integer
        Select Case type
            Case &H1F : Return DBNull.Value                        ' NULLTYPE
            Case &H30, &H32 : len = 1                              ' INT1, BIT
            Case &H34 : len = 2                                    ' INT2
            Case &H38, &H3A, &H3B, &H7A : len = 4                  ' INT4, DATETIM4, FLT4, MONEY4
            Case &H3C, &H3D, &H3E, &H7F : len = 8                  ' MONEY, DATETIME, FLT8, INT8
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F                ' GUID, INTN, BITN, FLTN, MONEYN, DATETIMN
                U8()
                len = U8()
            Case &H6A, &H6C                                        ' DECIMALN, NUMERICN
                U8()
                U8() ' precision
                Dim scale As Integer = U8()
                len = U8()
                If len = 0 Then Return DBNull.Value
                Return ReadDecimal(len, scale)
            Case &H28                                              ' DATEN
                len = U8()
                If len = 0 Then Return DBNull.Value
                Return ReadDate()
            Case &H29, &H2A                                        ' TIMEN, DATETIME2N
                Dim scale As Integer = U8()
                len = U8()
                If len = 0 Then Return DBNull.Value
                Dim t As TimeSpan = ReadTime(scale, If(type = &H29, len, len - 3))
                If type = &H29 Then Return t
                Return ReadDate().Add(t)
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD                ' (N)(VAR)CHAR, (VAR)BINARY
                Dim maxLen As Integer = U16()
                Dim isChar As Boolean = type <> &HA5 AndAlso type <> &HAD
                If isChar Then Bytes(5) ' collation
                Dim data As Byte()
                If maxLen = &HFFFF Then
                    data = ReadPlp()
                Else
                    Dim n As Integer = U16()
                    data = If(n = &HFFFF, Nothing, Bytes(n))
                End If
                If data Is Nothing Then Return DBNull.Value
                If Not isChar Then Return data
                ' Non-Unicode text is decoded with the one fixed TdsWriter.Ansi encoding, and the
                ' collation bytes are skipped, whereas SQL Server decodes by the collation's code
                ' page.
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(data), TdsWriter.Ansi.GetString(data))
            Case &H23, &H63, &H22                                  ' TEXT, NTEXT, IMAGE
                I32() ' max length
                If type <> &H22 Then Bytes(5) ' collation
                Dim n As Integer = I32()
                If n = -1 Then Return DBNull.Value
                Dim data As Byte() = Bytes(n)
                If type = &H22 Then Return data
                Return If(type = &H63, Encoding.Unicode.GetString(data), TdsWriter.Ansi.GetString(data))
            Case &HF1                                              ' XML
                If U8() = 1 Then UStr(U8()) : UStr(U8()) : UStr(U16())
                Dim data As Byte() = ReadPlp()
                Return If(data Is Nothing, CObj(DBNull.Value), Encoding.Unicode.GetString(data))
            Case Else
                ' Types outside this list, such as sql_variant or table-valued parameters, throw
                ' here, whereas SQL Server accepts them.
                Throw New NotSupportedException("The SQL Server stand-in does not support TDS type 0x" & type.ToString("X2") & " in RPC parameters")
        End Select
        If len = 0 Then Return DBNull.Value
        Select Case type
            Case &H24 : Return New Guid(Bytes(16)) ' same mixed-endian layout as Guid.ToByteArray
            Case &H32, &H68 : Return U8() <> 0
            Case &H30, &H34, &H38, &H7F, &H26
                Select Case len
                    Case 1 : Return CShort(U8())
                    Case 2 : Return CShort(U16() - If(buf(Pos - 1) >= &H80, 65536, 0))
                    Case 4 : Return I32()
                    Case Else : Return I64()
                End Select
            Case &H3B, &H3E, &H6D
                If len = 4 Then Return CDbl(BitConverter.ToSingle(Bytes(4), 0))
                Return BitConverter.ToDouble(Bytes(8), 0)
            Case &H3C, &H7A, &H6E
                If len = 4 Then Return I32() / 10000D
                Dim high As Long = I32()
                Return ((high << 32) Or CLng(CUInt(I32() And &HFFFFFFFFL))) / 10000D
            Case Else ' DATETIME, DATETIM4, DATETIMN
                Dim baseDate As New DateTime(1900, 1, 1)
                If len = 4 Then Return baseDate.AddDays(U16()).AddMinutes(U16())
                Dim days As Integer = I32()
                Dim ticks As Long = CUInt(I32() And &HFFFFFFFFL)
                Return baseDate.AddDays(days).AddTicks(CLng(Math.Round(ticks * TimeSpan.TicksPerSecond / 300.0)))
        End Select
    End Function

    ' PLP: total length (-1 = NULL), chunks each with a 4-byte length, a zero-length terminator.
    Private Function ReadPlp() As Byte()
        If I64() = -1 Then Return Nothing
        Dim result As New IO.MemoryStream()
        Do
            Dim n As Integer = I32()
            If n = 0 Then Exit Do
            result.Write(buf, Pos, n)
            Pos += n
        Loop
        Return result.ToArray()
    End Function

    Private Function ReadDecimal(len As Integer, scale As Integer) As Decimal
        Dim positive As Boolean = U8() = 1
        Dim mag(15) As Byte
        Array.Copy(Bytes(len - 1), mag, len - 1)
        ' Magnitudes above 96 bits throw, though SQL Server's decimal takes up to 38 digits.
        If BitConverter.ToInt32(mag, 12) <> 0 Then Throw New OverflowException("decimal parameter too large for the SQL Server stand-in")
        Return New Decimal(BitConverter.ToInt32(mag, 0), BitConverter.ToInt32(mag, 4), BitConverter.ToInt32(mag, 8), Not positive, CByte(scale))
    End Function

    Private Function ReadDate() As DateTime
        Dim b As Byte() = Bytes(3)
        Return New DateTime(1, 1, 1).AddDays(b(0) Or (b(1) << 8) Or (b(2) << 16))
    End Function

    Private Function ReadTime(scale As Integer, n As Integer) As TimeSpan
        Dim b(7) As Byte
        Array.Copy(Bytes(n), b, n)
        Dim units As Long = BitConverter.ToInt64(b, 0)
        For i As Integer = scale To 6
            units *= 10
        Next
        Return TimeSpan.FromTicks(units)
    End Function
End Class
