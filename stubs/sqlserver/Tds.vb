' Stand-in for Microsoft SQL Server, written for this project's tests: the TDS token stream the
' server writes (TdsOut), the request payloads it reads (TdsIn) and the errors it raises (SqlErr).
Imports System.IO
Imports System.Text

''' <summary>
''' SqlErr carries one or more numbered messages, which TdsOut.Errors writes out as ERROR or INFO
''' tokens. TdsOut builds a response token stream in memory, recording its last DONE so that
''' EndBatch can clear that token's MORE bit. TdsIn reads login fields and RPC parameters from a
''' byte array, advancing Pos as each value is read.
''' </summary>
Public Class SqlErr
    Inherits Exception
    Public ReadOnly Msgs As New List(Of Tuple(Of Integer, Integer, String))

    Public Sub New(num As Integer, cls As Integer, text As String)
        MyBase.New(text)
        Add(num, cls, text)
    End Sub

    Public Function Add(num As Integer, cls As Integer, text As String) As SqlErr
        Msgs.Add(Tuple.Create(num, cls, text))
        Return Me
    End Function
End Class

Public Class TdsOut
    Public ReadOnly B As New MemoryStream()
    Public Log As Action(Of String)
    Private LastDone As Integer = -1
    Public Shared ReadOnly Coll As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Sub U8(v As Integer)
        B.WriteByte(CByte(v And &HFF))
    End Sub
    Public Sub U16(v As Integer)
        U8(v) : U8(v >> 8)
    End Sub
    Public Sub I32(v As Integer)
        Raw(BitConverter.GetBytes(v))
    End Sub
    Public Sub I64(v As Long)
        Raw(BitConverter.GetBytes(v))
    End Sub
    Public Sub Raw(b() As Byte)
        Me.B.Write(b, 0, b.Length)
    End Sub
    Public Sub BStr(s As String)
        If s.Length > 255 Then s = s.Substring(0, 255)
        U8(s.Length) : Raw(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub UsStr(s As String)
        U16(s.Length) : Raw(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Function ToArray() As Byte()
        Return B.ToArray()
    End Function

    ' A token with a USHORT length in front of its body.
    Private Sub Tok(type As Integer, body As TdsOut)
        U8(type) : U16(CInt(body.B.Length)) : Raw(body.ToArray())
    End Sub

    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        Dim b As New TdsOut
        b.U8(type) : b.BStr(newValue) : b.BStr(oldValue)
        Tok(&HE3, b)
    End Sub

    Public Sub EnvCollation()
        Dim b As New TdsOut
        b.U8(7) : b.U8(5) : b.Raw(Coll) : b.U8(0)
        Tok(&HE3, b)
    End Sub

    Public Sub LoginAck()
        Dim b As New TdsOut
        b.U8(1) : b.Raw(New Byte() {&H74, 0, 0, 4}) : b.BStr("Microsoft SQL Server") : b.Raw(New Byte() {15, 0, 7, &HD0})
        Tok(&HAD, b)
    End Sub

    ' ERROR (class above 10) or INFO token.
    Public Sub Msg(num As Integer, cls As Integer, text As String, Optional state As Integer = 1)
        Dim b As New TdsOut
        ' The procedure name is always empty and the line number always 1, whereas SQL Server
        ' reports the procedure and the line where the message arose.
        b.I32(num) : b.U8(state) : b.U8(cls) : b.UsStr(text) : b.BStr(Engine.ServerName) : b.BStr("") : b.I32(1)
        Tok(If(cls > 10, &HAA, &HAB), b)
        If Log IsNot Nothing Then Log(If(cls > 10, "Msg " & num & ", Level " & cls & ": ", "") & text)
    End Sub

    Public Sub Errors(e As SqlErr)
        For Each m In e.Msgs
            Msg(m.Item1, m.Item2, m.Item3)
        Next
    End Sub

    Public Const MORE As Integer = 1, ERR As Integer = 2, COUNT As Integer = &H10

    Public Sub Done(token As Integer, status As Integer, cmd As Integer, rows As Long)
        U8(token) : LastDone = CInt(B.Length) : U16(status) : U16(cmd) : I64(rows)
    End Sub

    ' The last DONE of a batch carries no MORE bit; a batch that produced nothing gets one DONE.
    Public Sub EndBatch()
        If LastDone < 0 Then Done(&HFD, 0, 0, 0) : Return
        Dim buf = B.GetBuffer()
        buf(LastDone) = CByte(buf(LastDone) And &HFE)
    End Sub

    ' COLMETADATA and ROW tokens of one result set. Column kinds: N nvarchar, V varbinary, I int,
    ' L bigint, F float, B bit, D datetime. plp marks nvarchar(max)/varbinary(max) columns.
    Public Sub Results(names As List(Of String), kinds() As Char, plp() As Boolean, rows As List(Of Object()))
        U8(&H81) : U16(names.Count)
        For i = 0 To names.Count - 1
            I32(0) : U16(1)
            Select Case kinds(i)
                Case "N"c : U8(&HE7) : U16(If(plp(i), &HFFFF, 8000)) : Raw(Coll)
                Case "V"c : U8(&HA5) : U16(If(plp(i), &HFFFF, 8000))
                Case "I"c : U8(&H26) : U8(4)
                Case "L"c : U8(&H26) : U8(8)
                Case "F"c : U8(&H6D) : U8(8)
                Case "B"c : U8(&H68) : U8(1)
                Case "D"c : U8(&H6F) : U8(8)
            End Select
            BStr(names(i))
        Next
        For Each r In rows
            U8(&HD1)
            For i = 0 To names.Count - 1
                Value(kinds(i), plp(i), r(i))
            Next
        Next
    End Sub

    Private Sub Value(k As Char, plp As Boolean, v As Object)
        If v Is Nothing OrElse TypeOf v Is DBNull Then
            If k = "N"c OrElse k = "V"c Then
                If plp Then I64(-1) Else U16(&HFFFF)
            Else
                U8(0)
            End If
            Return
        End If
        Select Case k
            Case "N"c, "V"c
                Dim b = If(k = "N"c, Encoding.Unicode.GetBytes(CStr(v)), DirectCast(v, Byte()))
                If plp Then
                    I64(b.Length)
                    If b.Length > 0 Then I32(b.Length) : Raw(b)
                    I32(0)
                Else
                    U16(b.Length) : Raw(b)
                End If
            Case "I"c : U8(4) : I32(CInt(v))
            Case "L"c : U8(8) : I64(CLng(v))
            Case "F"c : U8(8) : Raw(BitConverter.GetBytes(CDbl(v)))
            Case "B"c : U8(1) : U8(If(CBool(v), 1, 0))
            Case "D"c
                Dim d = CDate(v)
                U8(8) : I32((d.Date - New DateTime(1900, 1, 1)).Days)
                I32(CInt(Math.Min(25919999, Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))))
        End Select
    End Sub
End Class

Public Class TdsIn
    Public ReadOnly P As Byte()
    Public Pos As Integer
    Private Shared ReadOnly Day1 As New DateTime(1, 1, 1)
    Private Shared ReadOnly Day1900 As New DateTime(1900, 1, 1)
    Public Shared ReadOnly Ansi As Encoding = GetAnsi()

    Private Shared Function GetAnsi() As Encoding
        Try
            Return Encoding.GetEncoding(1252)
        Catch
            Return Encoding.GetEncoding(28591)
        End Try
    End Function

    Public Sub New(p As Byte())
        Me.P = p
    End Sub

    Public Function U8() As Integer
        Pos += 1 : Return P(Pos - 1)
    End Function
    Public Function U16() As Integer
        Pos += 2 : Return P(Pos - 2) Or (CInt(P(Pos - 1)) << 8)
    End Function
    Public Function I32() As Integer
        Pos += 4 : Return BitConverter.ToInt32(P, Pos - 4)
    End Function
    Public Function I64() As Long
        Pos += 8 : Return BitConverter.ToInt64(P, Pos - 8)
    End Function
    Public Function Bytes(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(P, Pos, b, 0, n) : Pos += n
        Return b
    End Function
    Public Function UStr(chars As Integer) As String
        Pos += chars * 2 : Return Encoding.Unicode.GetString(P, Pos - chars * 2, chars * 2)
    End Function
    ' Little-endian unsigned integer of n bytes.
    Private Function UInt(n As Integer) As Long
        Dim v As Long = 0
        For i = n - 1 To 0 Step -1
            v = (v << 8) Or P(Pos + i)
        Next
        Pos += n : Return v
    End Function

    ' LOGIN7 offset/length pair at position at, read as a UTF-16 string.
    Public Function LoginStr(at As Integer) As String
        Dim off = P(at) Or (CInt(P(at + 1)) << 8), n = P(at + 2) Or (CInt(P(at + 3)) << 8)
        Return Encoding.Unicode.GetString(P, off, n * 2)
    End Function

    Private Function Plp() As Byte()
        If I64() = -1 Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = I32()
            If n = 0 Then Return ms.ToArray()
            ms.Write(P, Pos, n) : Pos += n
        Loop
    End Function

    ' One RPC parameter: its name and its value as a .NET object (Nothing for NULL).
    Public Function Param() As KeyValuePair(Of String, Object)
        Dim name = UStr(U8())
        U8()
        Dim ty = U8(), v As Object = Nothing
        Select Case ty
            Case &H26, &H68, &H6D, &H6F, &H24
                U8()
                Dim n = U8()
                If n > 0 Then v = Fixed(ty, n)
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                Dim max = U16()
                ' The five collation bytes are skipped, and varchar and text data is always
                ' decoded with code page 1252, or 28591 where 1252 is unavailable. SQL Server
                ' instead uses the code page of the collation that was sent.
                If ty <> &HA5 AndAlso ty <> &HAD Then Pos += 5
                Dim raw As Byte()
                If max = &HFFFF Then
                    raw = Plp()
                Else
                    Dim n = U16()
                    raw = If(n = &HFFFF, Nothing, Bytes(n))
                End If
                If raw IsNot Nothing Then
                    If ty = &HE7 OrElse ty = &HEF Then
                        v = Encoding.Unicode.GetString(raw)
                    ElseIf ty = &HA7 OrElse ty = &HAF Then
                        v = Ansi.GetString(raw)
                    Else
                        v = raw
                    End If
                End If
            Case &H28
                If U8() > 0 Then v = Day1.AddDays(UInt(3))
            Case &H2A
                Dim sc = U8()
                If U8() > 0 Then
                    Dim units = UInt(If(sc <= 2, 3, If(sc <= 4, 4, 5)))
                    v = Day1.AddDays(UInt(3)).AddTicks(units * CLng(Math.Pow(10, 7 - sc)))
                End If
            Case &H6A, &H6C
                U8() : U8()
                Dim sc = U8(), n = U8()
                If n > 0 Then
                    Dim sign = U8(), mag(15) As Byte
                    Array.Copy(P, Pos, mag, 0, Math.Min(n - 1, 12)) : Pos += n - 1
                    v = New Decimal(BitConverter.ToInt32(mag, 0), BitConverter.ToInt32(mag, 4), BitConverter.ToInt32(mag, 8), sign = 0, CByte(sc))
                End If
            Case Else
                ' Any type code not listed above is refused with error 8016, while SQL Server also
                ' accepts other parameter types such as money, time and datetimeoffset.
                Throw New SqlErr(8016, 16, "The incoming tabular data stream (TDS) remote procedure call (RPC) protocol stream is incorrect. Parameter '" & name & "': data type 0x" & ty.ToString("X2") & " is not supported.")
        End Select
        Return New KeyValuePair(Of String, Object)(name, v)
    End Function

    Private Function Fixed(ty As Integer, n As Integer) As Object
        Select Case ty
            Case &H26
                Select Case n
                    Case 1 : Return U8()
                    Case 2 : Return CShort(UInt(2) - If(P(Pos - 1) >= 128, 65536, 0))
                    Case 4 : Return I32()
                    Case Else : Return I64()
                End Select
            Case &H68 : Return U8() <> 0
            Case &H6D
                If n = 4 Then Pos += 4 : Return CDbl(BitConverter.ToSingle(P, Pos - 4))
                Pos += 8 : Return BitConverter.ToDouble(P, Pos - 8)
            Case &H6F
                If n = 4 Then Return Day1900.AddDays(UInt(2)).AddMinutes(UInt(2))
                Return Day1900.AddDays(I32()).AddMilliseconds(Math.Round(UInt(4) / 0.3))
            Case Else
                Return New Guid(Bytes(16)).ToString()
        End Select
    End Function
End Class
