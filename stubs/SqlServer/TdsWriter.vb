' Stand-in for Microsoft SQL Server used for tests and the example: builds the TDS token
' stream of one response message (little-endian, strings in UTF-16LE).
Imports System.IO
Imports System.Text

Public Class TdsWriter
    Private ReadOnly ms As New MemoryStream()

    ' SQL_Latin1_General_CP1_CI_AS: LCID 0x0409, flags 0xD0, sort id 52 (code page 1252).
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Public Shared ReadOnly Ansi As Encoding = Encoding.GetEncoding(1252)

    Public Function ToArray() As Byte()
        Return ms.ToArray()
    End Function

    Public Sub U8(v As Integer)
        ms.WriteByte(CByte(v And &HFF))
    End Sub
    Public Sub Bytes(b As Byte())
        ms.Write(b, 0, b.Length)
    End Sub
    Public Sub U16(v As Integer)
        Bytes(BitConverter.GetBytes(CUShort(v And &HFFFF)))
    End Sub
    Public Sub I32(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Public Sub I64(v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Public Sub BVarChar(s As String)
        U8(s.Length)
        Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub UsVarChar(s As String)
        U16(s.Length)
        Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    ' ENVCHANGE with string values (database 1, language 2, packet size 4).
    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        U8(&HE3)
        U16(3 + 2 * (newValue.Length + oldValue.Length))
        U8(type)
        BVarChar(newValue)
        BVarChar(oldValue)
    End Sub

    Public Sub EnvChangeCollation()
        U8(&HE3)
        U16(3 + Collation.Length)
        U8(7)
        U8(Collation.Length)
        Bytes(Collation)
        U8(0)
    End Sub

    Public Sub LoginAck(tdsVersion As Byte())
        Const prog As String = "Microsoft SQL Server"
        U8(&HAD)
        U16(1 + 4 + 1 + 2 * prog.Length + 4)
        U8(1) ' interface: SQL
        Bytes(tdsVersion) ' high byte first
        BVarChar(prog)
        Bytes(New Byte() {15, 0, 7, &HD0}) ' 15.0.2000
    End Sub

    ' DONE (&HFD), DONEPROC (&HFE) or DONEINPROC (&HFF). Status: 1 more, 2 error, &H10 count, &H20 attention.
    Public Sub Done(token As Integer, status As Integer, curCmd As Integer, rowCount As Long)
        U8(token)
        U16(status)
        U16(curCmd)
        I64(rowCount)
    End Sub

    Public Sub ReturnStatus(value As Integer)
        U8(&H79)
        I32(value)
    End Sub

    Public Sub ErrorToken(number As Integer, message As String, procName As String)
        If message.Length > 4000 Then message = message.Substring(0, 4000)
        Const server As String = "SqlServerStandIn"
        U8(&HAA)
        U16(4 + 1 + 1 + 2 + 2 * message.Length + 1 + 2 * server.Length + 1 + 2 * procName.Length + 4)
        I32(number)
        U8(1)  ' state
        U8(16) ' class (severity)
        UsVarChar(message)
        BVarChar(server)
        BVarChar(procName)
        I32(1) ' line number
    End Sub

    ' The TDS type a .NET value is sent as: INTN, BITN, GUIDTYPE, FLTN, DATETIMN, BIGVARBIN or NVARCHAR.
    Public Shared Function TdsTypeOf(t As Type) As Byte
        If t Is GetType(Byte()) Then Return &HA5
        If t Is GetType(Integer) OrElse t Is GetType(Short) OrElse t Is GetType(Byte) OrElse t Is GetType(Long) Then Return &H26
        If t Is GetType(Boolean) Then Return &H68
        If t Is GetType(Guid) Then Return &H24
        ' Decimal is sent here as an 8-byte FLTN, so decimal digits can be rounded. SQL Server
        ' sends decimal and numeric columns as DECIMALN/NUMERICN with their precision and scale.
        If t Is GetType(Double) OrElse t Is GetType(Single) OrElse t Is GetType(Decimal) Then Return &H6D
        If t Is GetType(DateTime) Then Return &H6F
        Return &HE7
    End Function

    ' TYPE_INFO; maxLen only matters for NVARCHAR (-1 = nvarchar(max), sent as PLP).
    Public Sub TypeInfo(tdsType As Byte, t As Type, nvarcharMax As Boolean)
        U8(tdsType)
        Select Case tdsType
            Case &H26 : U8(If(t Is GetType(Long), 8, 4))
            Case &H68 : U8(1)
            Case &H24 : U8(16)
            Case &H6D, &H6F : U8(8)
            Case &HA5 : U16(&HFFFF) ' varbinary(max)
            Case Else
                U16(If(nvarcharMax, &HFFFF, 8000))
                Bytes(Collation)
        End Select
    End Sub

    Public Sub Value(tdsType As Byte, t As Type, nvarcharMax As Boolean, v As Object)
        Dim isNull As Boolean = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case tdsType
            Case &H26
                If isNull Then
                    U8(0)
                ElseIf t Is GetType(Long) Then
                    U8(8) : I64(CLng(v))
                Else
                    U8(4) : I32(CInt(v))
                End If
            Case &H68
                If isNull Then U8(0) Else U8(1) : U8(If(CBool(v), 1, 0))
            Case &H24
                If isNull Then U8(0) Else U8(16) : Bytes(CType(v, Guid).ToByteArray())
            Case &H6D
                If isNull Then U8(0) Else U8(8) : Bytes(BitConverter.GetBytes(Convert.ToDouble(v)))
            Case &H6F
                If isNull Then
                    U8(0)
                Else
                    Dim d As DateTime = CDate(v)
                    Dim days As Integer = (d.Date - New DateTime(1900, 1, 1)).Days
                    Dim ticks As Long = CLng(Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond))
                    If ticks >= 25920000 Then days += 1 : ticks = 0
                    U8(8) : I32(days) : I32(CInt(ticks))
                End If
            Case Else
                Dim s As String = If(isNull, Nothing, If(TypeOf v Is String, CStr(v), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
                If nvarcharMax OrElse tdsType = &HA5 Then
                    If isNull Then
                        I64(-1)
                    Else
                        Dim b As Byte() = If(tdsType = &HA5, CType(v, Byte()), Encoding.Unicode.GetBytes(s))
                        I64(b.Length)
                        If b.Length > 0 Then I32(b.Length) : Bytes(b)
                        I32(0) ' PLP terminator
                    End If
                ElseIf s Is Nothing Then
                    U16(&HFFFF)
                Else
                    U16(2 * s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
                End If
        End Select
    End Sub

    Public Sub ColMetadata(names As String(), types As Type())
        U8(&H81)
        U16(names.Length)
        For i As Integer = 0 To names.Length - 1
            I32(0)  ' user type
            U16(1)  ' flags: nullable
            ' Every string column is declared nvarchar(max) and sent as PLP. SQL Server instead
            ' declares each column with its own type and length.
            TypeInfo(TdsTypeOf(types(i)), types(i), True)
            BVarChar(names(i))
        Next
    End Sub

    Public Sub Row(types As Type(), values As Object())
        U8(&HD1)
        For i As Integer = 0 To types.Length - 1
            Value(TdsTypeOf(types(i)), types(i), True, values(i))
        Next
    End Sub

    ' RETURNVALUE for an output parameter; strings up to 4000 characters go as nvarchar(4000).
    Public Sub ReturnValue(ordinal As Integer, name As String, v As Object)
        Dim t As Type = If(v Is Nothing OrElse TypeOf v Is DBNull, GetType(String), v.GetType())
        Dim tds As Byte = TdsTypeOf(t)
        Dim isMax As Boolean = tds = &HE7 AndAlso Not (TypeOf v Is DBNull) AndAlso Convert.ToString(v).Length > 4000
        U8(&HAC)
        U16(ordinal)
        BVarChar(name)
        U8(1)  ' status: output parameter
        I32(0) ' user type
        U16(1) ' flags
        TypeInfo(tds, t, isMax)
        Value(tds, t, isMax, v)
    End Sub
End Class
