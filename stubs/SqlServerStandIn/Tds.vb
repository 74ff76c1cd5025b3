' A stand-in for SQL Server: TDS 7.4 packets and tokens (writing results, reading RPC parameters).
Imports System.IO
Imports System.Numerics
Imports System.Text

''' <summary>A result column: its name and its SQL Server type.</summary>
Public Class ColumnInfo
    Public Name As String
    Public SqlType As String      ' INT, BIGINT, SMALLINT, TINYINT, BIT, DECIMAL, FLOAT, NVARCHAR, DATETIME, VARBINARY, BINARY
    Public Length As Integer      ' NVARCHAR chars / VARBINARY bytes, -1 = MAX
    Public Precision As Integer
    Public Scale As Integer
End Class

''' <summary>An RPC parameter as the client sent it.</summary>
Public Class RpcParam
    Public Name As String
    Public Status As Byte
    Public TypeInfo As Byte()     ' raw TYPE_INFO, echoed back in RETURNVALUE
    Public TypeId As Byte
    Public Value As Object        ' .NET value or DBNull
    Public ReadOnly Property IsOutput As Boolean
        Get
            Return (Status And 1) <> 0
        End Get
    End Property
End Class

Public Module Tds
    Public ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Public ReadOnly BaseDate As New DateTime(1900, 1, 1)

    ''' <summary>Reads one whole message (all packets up to EOM). Returns Nothing at end of stream.</summary>
    Public Function ReadMessage(s As Stream, ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream()
        Dim hdr(7) As Byte
        Dim first = True
        Do
            If Not ReadExact(s, hdr, 8) Then Return Nothing
            If first Then type = hdr(0) : status = hdr(1) : first = False
            Dim len = (CInt(hdr(2)) << 8) Or hdr(3)
            Dim body(len - 9) As Byte
            If len > 8 AndAlso Not ReadExact(s, body, len - 8) Then Return Nothing
            ms.Write(body, 0, len - 8)
            ' Only the EOM bit of a header's status is tested; the reset-connection bits that
            ' pooled clients set have no effect here, whereas SQL Server resets the session on
            ' them.
            If (hdr(1) And 1) <> 0 Then Exit Do
        Loop
        Return ms.ToArray()
    End Function

    Private Function ReadExact(s As Stream, buf As Byte(), n As Integer) As Boolean
        Dim got = 0
        While got < n
            Dim r = s.Read(buf, got, n - got)
            If r <= 0 Then Return False
            got += r
        End While
        Return True
    End Function

    ''' <summary>Sends a message as packets of type 4 (tabular result).</summary>
    Public Sub SendMessage(s As Stream, payload As Byte(), Optional type As Byte = 4)
        Const MaxBody = 4096 - 8
        Dim pos = 0, pid As Byte = 1
        Do
            Dim n = Math.Min(MaxBody, payload.Length - pos)
            Dim last = (pos + n >= payload.Length)
            Dim pkt(n + 7) As Byte
            pkt(0) = type : pkt(1) = If(last, CByte(1), CByte(0))
            pkt(2) = CByte((n + 8) >> 8) : pkt(3) = CByte((n + 8) And &HFF)
            ' The SPID bytes 4 and 5 and the window byte 7 stay 0 in every packet, where SQL
            ' Server puts the session's process id into the SPID field.
            pkt(6) = pid : pid = CByte((pid + 1) And &HFF)
            Buffer.BlockCopy(payload, pos, pkt, 8, n)
            s.Write(pkt, 0, pkt.Length)
            pos += n
        Loop While pos < payload.Length
        s.Flush()
    End Sub
End Module

''' <summary>Builds a token stream.</summary>
Public Class TdsWriter
    Private ReadOnly ms As New MemoryStream()
    Private ReadOnly w As BinaryWriter

    Public Sub New()
        w = New BinaryWriter(ms, Encoding.Unicode)
    End Sub

    Public Function ToArray() As Byte()
        w.Flush()
        Return ms.ToArray()
    End Function

    Public Sub U8(v As Integer)
        w.Write(CByte(v And &HFF))
    End Sub
    Public Sub U16(v As Integer)
        w.Write(CUShort(v And &HFFFF))
    End Sub
    Public Sub I32(v As Integer)
        w.Write(v)
    End Sub
    Public Sub I64(v As Long)
        w.Write(v)
    End Sub
    Public Sub Bytes(b As Byte())
        w.Write(b)
    End Sub
    Public Sub BVarChar(s As String)
        s = If(s, "")
        U8(s.Length) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub USVarChar(s As String)
        s = If(s, "")
        U16(s.Length) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        Dim nb = Encoding.Unicode.GetBytes(newValue), ob = Encoding.Unicode.GetBytes(oldValue)
        U8(&HE3) : U16(3 + nb.Length + ob.Length)
        U8(type) : U8(newValue.Length) : Bytes(nb) : U8(oldValue.Length) : Bytes(ob)
    End Sub

    Public Sub EnvChangeCollation()
        U8(&HE3) : U16(1 + 1 + Collation.Length + 1)
        U8(7) : U8(Collation.Length) : Bytes(Collation) : U8(0)
    End Sub

    ''' <summary>INFO (&amp;HAB) or ERROR (&amp;HAA) token.</summary>
    Public Sub Message(tokenType As Integer, number As Integer, state As Integer, cls As Integer, text As String, procName As String, line As Integer)
        ' Every INFO and ERROR token names the server "StandIn", where SQL Server sends its own
        ' server name.
        Const server = "StandIn"
        text = If(text, "") : procName = If(procName, "")
        U8(tokenType)
        U16(4 + 1 + 1 + 2 + text.Length * 2 + 1 + server.Length * 2 + 1 + procName.Length * 2 + 4)
        I32(number) : U8(state) : U8(cls) : USVarChar(text) : BVarChar(server) : BVarChar(procName) : I32(line)
    End Sub

    Public Sub LoginAck()
        Const prog = "Microsoft SQL Server"
        U8(&HAD) : U16(1 + 4 + 1 + prog.Length * 2 + 4)
        U8(1) : Bytes(New Byte() {&H74, 0, 0, 4}) : BVarChar(prog)
        ' The acknowledgment always claims TDS 7.4 and server version 16.0 build 1 whatever the
        ' client sent, where SQL Server reports its real version and the TDS version agreed with
        ' the client.
        U8(16) : U8(0) : U8(0) : U8(1)
    End Sub

    ''' <summary>DONE (&amp;HFD), DONEPROC (&amp;HFE) or DONEINPROC (&amp;HFF).</summary>
    Public Sub Done(token As Integer, status As Integer, cmd As Integer, count As Long)
        U8(token) : U16(status) : U16(cmd) : I64(count)
    End Sub

    Public Sub ColMetadata(cols As List(Of ColumnInfo))
        U8(&H81) : U16(cols.Count)
        For Each c In cols
            ' Every column gets the same flags, nullable and nothing else, where SQL Server sets
            ' them from the real column, such as identity, computed or updatable.
            I32(0) : U16(1) ' user type, flags: nullable
            TypeInfo(c)
            ' an expression column without alias: SQL Server names it "" (a B_VARCHAR name holds 255 chars at most)
            BVarChar(If(c.Name IsNot Nothing AndAlso c.Name.Length > 128, "", c.Name))
        Next
    End Sub

    Public Sub TypeInfo(c As ColumnInfo)
        Select Case c.SqlType
            Case "INT" : U8(&H26) : U8(4)
            Case "BIGINT" : U8(&H26) : U8(8)
            Case "SMALLINT" : U8(&H26) : U8(2)
            Case "TINYINT" : U8(&H26) : U8(1)
            Case "BIT" : U8(&H68) : U8(1)
            Case "FLOAT" : U8(&H6D) : U8(8)
            Case "DATETIME" : U8(&H6F) : U8(8)
            Case "DECIMAL" : U8(&H6A) : U8(DecimalLength(c.Precision)) : U8(c.Precision) : U8(c.Scale)
            Case "BINARY" : U8(&HAD) : U16(c.Length)
            Case "VARBINARY" : U8(&HA5) : U16(If(c.Length < 0 OrElse c.Length > 8000, &HFFFF, c.Length))
            Case Else : U8(&HE7) : U16(If(c.Length < 0 OrElse c.Length > 4000, &HFFFF, c.Length * 2)) : Bytes(Collation)
        End Select
    End Sub

    Public Shared Function DecimalLength(p As Integer) As Integer
        Return If(p <= 9, 5, If(p <= 19, 9, If(p <= 28, 13, 17)))
    End Function

    Public Sub Row(cols As List(Of ColumnInfo), values As Object())
        U8(&HD1)
        For i = 0 To cols.Count - 1
            Dim tmp As New TdsWriter()
            Try
                tmp.Value(cols(i), values(i))
                Bytes(tmp.ToArray())
            Catch ex As Exception ' a stored value that does not fit the column type goes out as NULL
                Value(cols(i), DBNull.Value)
            End Try
        Next
    End Sub

    ''' <summary>Writes a value in the format of the column's TYPE_INFO.</summary>
    Public Sub Value(c As ColumnInfo, v As Object)
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        Dim inv = Globalization.CultureInfo.InvariantCulture
        Select Case c.SqlType
            Case "INT", "BIGINT", "SMALLINT", "TINYINT"
                If isNull Then U8(0) : Return
                Dim n = Convert.ToInt64(If(TypeOf v Is Byte(), 0, v), inv)
                Select Case c.SqlType
                    Case "INT" : U8(4) : I32(CInt(n))
                    Case "BIGINT" : U8(8) : I64(n)
                    Case "SMALLINT" : U8(2) : w.Write(CShort(n))
                    Case Else : U8(1) : U8(CInt(n))
                End Select
            Case "BIT"
                If isNull Then U8(0) : Return
                U8(1) : U8(If(ToBool(v), 1, 0))
            Case "FLOAT"
                If isNull Then U8(0) : Return
                U8(8) : w.Write(Convert.ToDouble(v, inv))
            Case "DATETIME"
                If isNull Then U8(0) : Return
                Dim d = ToDate(v)
                U8(8) : I32(CInt((d.Date - BaseDate).TotalDays))
                w.Write(CUInt(Math.Round(d.TimeOfDay.Ticks / 10000000.0 * 300.0)))
            Case "DECIMAL"
                If isNull Then U8(0) : Return
                Dim dv = ToDecimal(v)
                Dim len = DecimalLength(c.Precision)
                Dim scaled = BigInteger.Abs(New BigInteger(Math.Round(dv * CDec(Math.Pow(10, c.Scale)))))
                Dim mag = scaled.ToByteArray()
                U8(len) : U8(If(dv < 0, 0, 1))
                For i = 0 To len - 2
                    U8(If(i < mag.Length, mag(i), 0))
                Next
            Case "BINARY", "VARBINARY"
                Dim b As Byte() = If(isNull, Nothing, ToBytes(v))
                If c.SqlType = "VARBINARY" AndAlso (c.Length < 0 OrElse c.Length > 8000) Then
                    Plp(b)
                ElseIf b Is Nothing Then
                    U16(&HFFFF)
                Else
                    U16(b.Length) : Bytes(b)
                End If
            Case Else
                Dim b As Byte() = If(isNull, Nothing, Encoding.Unicode.GetBytes(ToText(v)))
                If c.Length < 0 OrElse c.Length > 4000 Then
                    Plp(b)
                ElseIf b Is Nothing Then
                    U16(&HFFFF)
                Else
                    U16(b.Length) : Bytes(b)
                End If
        End Select
    End Sub

    Private Sub Plp(b As Byte())
        If b Is Nothing Then I64(-1) : Return
        I64(b.Length)
        If b.Length > 0 Then I32(b.Length) : Bytes(b)
        I32(0)
    End Sub

    Public Shared Function ToBool(v As Object) As Boolean
        If TypeOf v Is String Then
            Dim s = CStr(v).Trim()
            Return s = "1" OrElse s.Equals("true", StringComparison.OrdinalIgnoreCase)
        End If
        Return Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture) <> 0
    End Function

    Public Shared Function ToDecimal(v As Object) As Decimal
        If TypeOf v Is String Then Return Decimal.Parse(CStr(v), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture)
        Return Convert.ToDecimal(v, Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Shared Function ToDate(v As Object) As DateTime
        If TypeOf v Is DateTime Then Return CDate(v)
        If TypeOf v Is String Then
            Dim s = CStr(v).Trim()
            Dim fmts = {"yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFF"}
            Dim d As DateTime
            If DateTime.TryParseExact(s, fmts, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
            Return DateTime.Parse(s, Globalization.CultureInfo.InvariantCulture)
        End If
        ' A number 0 becomes 1899-12-30 here, whereas SQL Server casts 0 to datetime as
        ' 1900-01-01.
        Return DateTime.FromOADate(Convert.ToDouble(v)) ' a number: days as SQLite would keep them
    End Function

    Public Shared Function ToBytes(v As Object) As Byte()
        If TypeOf v Is Byte() Then Return CType(v, Byte())
        If TypeOf v Is Long OrElse TypeOf v Is Integer Then
            Dim b = BitConverter.GetBytes(Convert.ToInt64(v)) : Array.Reverse(b) : Return b
        End If
        Return Encoding.Unicode.GetBytes(v.ToString())
    End Function

    Public Shared Function ToText(v As Object) As String
        If TypeOf v Is Double Then Return CDbl(v).ToString("R", Globalization.CultureInfo.InvariantCulture)
        If TypeOf v Is Byte() Then Return Convert.ToHexString(CType(v, Byte()))
        Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
    End Function
End Class

''' <summary>Reads the body of a SQL batch or RPC request.</summary>
Public Class TdsReader
    Private ReadOnly b As Byte()
    Public Pos As Integer

    Public Sub New(data As Byte())
        b = data
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= b.Length
        End Get
    End Property

    Public Sub SkipAllHeaders()
        If b.Length >= 4 Then
            Dim total = BitConverter.ToInt32(b, 0)
            If total >= 4 AndAlso total <= b.Length Then Pos = total
        End If
    End Sub

    Public Function U8() As Byte
        Pos += 1 : Return b(Pos - 1)
    End Function
    Public Function U16() As Integer
        Pos += 2 : Return BitConverter.ToUInt16(b, Pos - 2)
    End Function
    Public Function I32() As Integer
        Pos += 4 : Return BitConverter.ToInt32(b, Pos - 4)
    End Function
    Public Function I64() As Long
        Pos += 8 : Return BitConverter.ToInt64(b, Pos - 8)
    End Function
    Public Function Take(n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Buffer.BlockCopy(b, Pos, r, 0, n) : Pos += n
        Return r
    End Function
    Public Function Chars(n As Integer) As String
        Dim s = Encoding.Unicode.GetString(b, Pos, n * 2) : Pos += n * 2
        Return s
    End Function
    Public Function RestAsText() As String
        Dim s = Encoding.Unicode.GetString(b, Pos, b.Length - Pos) : Pos = b.Length
        Return s
    End Function

    ''' <summary>One RPC parameter: name, status, TYPE_INFO, value.</summary>
    Public Function ReadParam() As RpcParam
        Dim p As New RpcParam()
        p.Name = Chars(U8())
        p.Status = U8()
        Dim tiStart = Pos
        Dim t = U8()
        p.TypeId = t
        Dim maxLen = 0, scale = 0, isPlp = False
        Select Case t
            Case &H26, &H68, &H6F ' INTN BITN DATETIMN
                maxLen = U8()
            Case &H6C ' NUMERICN (a Decimal)
                maxLen = U8() : U8() : scale = U8()
            Case &HE7 ' NVARCHAR
                maxLen = U16() : Take(5) : isPlp = (maxLen = &HFFFF)
            Case &HA5, &HAD ' VARBINARY BINARY
                maxLen = U16() : isPlp = (maxLen = &HFFFF)
            ' Parameters of other types, such as FLOAT, DATETIME2 or UNIQUEIDENTIFIER, fail the
            ' whole RPC here, while SQL Server accepts them.
            Case Else
                Throw New NotSupportedException("Parameter type 0x" & Hex(t) & " is not supported by the stand-in")
        End Select
        p.TypeInfo = New Byte(Pos - tiStart - 1) {}
        Buffer.BlockCopy(b, tiStart, p.TypeInfo, 0, p.TypeInfo.Length)
        p.Value = ReadValue(t, maxLen, scale, isPlp)
        Return p
    End Function

    Private Function ReadValue(t As Byte, maxLen As Integer, scale As Integer, isPlp As Boolean) As Object
        If t = &HA5 OrElse t = &HAD OrElse t = &HE7 Then
            Dim data As Byte()
            If isPlp Then
                Dim total = I64()
                If total = -1 Then Return DBNull.Value
                Dim ms As New MemoryStream()
                Do
                    Dim n = I32()
                    If n = 0 Then Exit Do
                    ms.Write(Take(n), 0, n)
                Loop
                data = ms.ToArray()
            Else
                Dim n = U16()
                If n = &HFFFF Then Return DBNull.Value
                data = Take(n)
            End If
            If t = &HE7 Then Return Encoding.Unicode.GetString(data)
            Return data
        End If
        Dim len = U8()
        If len = 0 Then Return DBNull.Value
        Dim v = Take(len)
        Select Case t
            Case &H26
                Select Case len
                    Case 1 : Return CLng(v(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(v, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(v, 0))
                    Case Else : Return BitConverter.ToInt64(v, 0)
                End Select
            Case &H68 : Return v(0) <> 0
            Case &H6C
                Dim mag(len - 1) As Byte
                Buffer.BlockCopy(v, 1, mag, 0, len - 1)
                Dim bi = New BigInteger(mag) ' trailing zero byte keeps it positive
                Dim d = CDec(bi) / CDec(Math.Pow(10, scale))
                Return If(v(0) = 0, -d, d)
            Case &H6F
                Return BaseDate.AddDays(BitConverter.ToInt32(v, 0)).AddTicks(CLng(Math.Round(BitConverter.ToUInt32(v, 4) * 10000000.0 / 300.0)))
        End Select
        Return v
    End Function
End Class
