' Stand-in for Microsoft SQL Server, written for this project's tests: one client connection
' speaking TDS 7.4: PRELOGIN, LOGIN7 (SQL login), SQL batches, RPC of sp_executesql, attention.
Imports Prms = System.Collections.Generic.Dictionary(Of String, Object)
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

Public Class Session
    Private Shared LastId As Integer = 50
    Public Id As Integer, Login As String = "", LoginDb As String = "master", Db As String = "master"
    Public Killed, NoCount, FmtOnly As Boolean
    Private ReadOnly Net As NetworkStream, Sock As Socket
    Private PacketSize As Integer = 4096, LoggedIn As Boolean

    Public Sub New(sock As Socket)
        Me.Sock = sock
        If sock IsNot Nothing Then Net = New NetworkStream(sock, True)
        Id = Threading.Interlocked.Increment(LastId)
    End Sub

    Private Function ReadFull(n As Integer) As Byte()
        Dim b(n - 1) As Byte, got = 0
        While got < n
            Dim r = Net.Read(b, got, n - got)
            If r <= 0 Then Return Nothing
            got += r
        End While
        Return b
    End Function

    ' One message, which may span several packets: its type, the status of its first packet, its payload.
    Private Function ReadMsg(ByRef type As Integer, ByRef status As Integer) As Byte()
        Dim ms As New MemoryStream, first = True
        Do
            Dim h = ReadFull(8)
            If h Is Nothing Then Return Nothing
            If first Then type = h(0) : status = h(1) : first = False
            Dim body = ReadFull(h(2) * 256 + h(3) - 8)
            If body Is Nothing Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (h(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    Private Sub Send(data As Byte())
        Dim pos = 0, pid = 1
        Do
            Dim n = Math.Min(PacketSize - 8, data.Length - pos), last = pos + n >= data.Length
            Dim p(n + 7) As Byte
            p(0) = 4 : p(1) = CByte(If(last, 1, 0)) : p(2) = CByte((n + 8) >> 8) : p(3) = CByte((n + 8) And 255)
            p(4) = CByte((Id >> 8) And 255) : p(5) = CByte(Id And 255) : p(6) = CByte(pid And 255)
            Array.Copy(data, pos, p, 8, n)
            Net.Write(p, 0, p.Length)
            pos += n : pid += 1
            If last Then Exit Do
        Loop
    End Sub

    Public Sub Run()
        Try
            Dim type, status As Integer
            Do
                Dim p = ReadMsg(type, status)
                If p Is Nothing Then Exit Do
                If type = &H12 Then
                    ' PRELOGIN: VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS.
                    Send(New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                                     15, 0, 7, &HD0, 0, 0, 2, 0, 0})
                ElseIf type = &H10 Then
                    If Not DoLogin(p) Then Exit Do
                ElseIf LoggedIn AndAlso (type = 1 OrElse type = 3 OrElse type = 14) Then
                    If Not Request(type, status, p) Then Exit Do
                ElseIf LoggedIn AndAlso type = 6 Then
                    Dim o As New TdsOut
                    o.Done(&HFD, &H20, 0, 0)
                    Send(o.ToArray())
                Else
                    Exit Do
                End If
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As Exception
            Console.Error.WriteLine("session " & Id & ": " & ex.ToString())
        Finally
            SyncLock Engine.Gate
                Engine.Sessions.Remove(Me)
            End SyncLock
            Try
                Net.Close()
            Catch
            End Try
        End Try
    End Sub

    Private Function DoLogin(p As Byte()) As Boolean
        Dim r As New TdsIn(p), o As New TdsOut
        Dim size = BitConverter.ToInt32(p, 8), user = r.LoginStr(40), wanted = r.LoginStr(68)
        ' The password is sent with each byte's nibbles swapped and then XOR 0xA5.
        Dim raw = New Byte(2 * (p(46) Or (CInt(p(47)) << 8)) - 1) {}
        Array.Copy(p, p(44) Or (CInt(p(45)) << 8), raw, 0, raw.Length)
        For i = 0 To raw.Length - 1
            Dim b = raw(i) Xor &HA5
            raw(i) = CByte(((b << 4) And &HF0) Or (b >> 4))
        Next
        Dim pwd = Encoding.Unicode.GetString(raw)
        SyncLock Engine.Gate
            Dim d = Engine.FindDb(If(wanted = "", "master", wanted))
            If Not (Same(user, Engine.LoginName) AndAlso pwd = Engine.LoginPwd) Then
                o.Msg(18456, 14, "Login failed for user '" & user & "'.")
            ElseIf d Is Nothing OrElse d.State <> "ONLINE" Then
                o.Msg(4060, 11, "Cannot open database """ & wanted & """ requested by the login. The login failed.")
                o.Msg(18456, 14, "Login failed for user '" & user & "'.")
            Else
                Login = user : LoginDb = d.Name : Db = d.Name : LoggedIn = True
                Engine.Sessions.Add(Me)
            End If
        End SyncLock
        If Not LoggedIn Then
            o.Done(&HFD, TdsOut.ERR, 0, 0)
            Send(o.ToArray())
            Return False
        End If
        Dim ps = If(size <= 0, 4096, Math.Max(512, Math.Min(32767, size)))
        o.EnvChange(1, Db, "master")
        o.Msg(5701, 0, "Changed database context to '" & Db & "'.", 2)
        o.EnvCollation()
        o.EnvChange(2, "us_english", "")
        o.Msg(5703, 0, "Changed language setting to us_english.")
        o.LoginAck()
        o.EnvChange(4, ps.ToString(), "4096")
        o.Done(&HFD, 0, 0, 0)
        Send(o.ToArray())
        PacketSize = ps
        Return True
    End Function

    Private Function Request(type As Integer, status As Integer, p As Byte()) As Boolean
        Dim o As New TdsOut, r As New TdsIn(p) With {.Pos = If(type = 14, 0, BitConverter.ToInt32(p, 0))}, ok = True
        ' An attention (the client's timeout or Cancel) or a closed connection interrupts a running query.
        Using watch As New Threading.Timer(Sub(x)
                                               Try
                                                   If Sock.Poll(0, SelectMode.SelectRead) Then Engine.Interrupt(Me)
                                               Catch
                                               End Try
                                           End Sub, Nothing, 250, 250)
            SyncLock Engine.Gate
                ' A pooled connection taken again resets: the session starts over in its login database.
                If (status And 8) <> 0 Then Db = LoginDb : Killed = False : NoCount = False : FmtOnly = False
                Try
                    If Killed Then
                        ok = False
                        Throw New SqlErr(596, 21, "Cannot continue the execution because the session is in the kill state.")
                    ElseIf type = 14 Then
                        o.Done(&HFD, 0, 0, 0)
                    ElseIf type = 1 Then
                        Engine.Execute(Me, Encoding.Unicode.GetString(p, r.Pos, p.Length - r.Pos), New Prms, o, False)
                    Else
                        Rpc(r, o)
                    End If
                Catch e As SqlErr
                    o.Errors(e)
                    o.Done(&HFD, TdsOut.ERR, 0, 0)
                End Try
                Engine.Running = Nothing
            End SyncLock
        End Using
        Send(o.ToArray())
        Return ok
    End Function

    ' RPC: sp_executesql (procedure id 10 or by name) with @stmt, @params and the values.
    Private Sub Rpc(r As TdsIn, o As TdsOut)
        Dim n = r.U16(), proc = If(n = &HFFFF, "#" & r.U16(), r.UStr(n))
        r.U16()
        Dim vals As New List(Of KeyValuePair(Of String, Object))
        While r.Pos < r.P.Length AndAlso r.P(r.Pos) <> &H80 AndAlso r.P(r.Pos) <> &HFF AndAlso r.P(r.Pos) <> &HFE
            vals.Add(r.Param())
        End While
        If proc <> "#10" AndAlso Not proc.ToLowerInvariant().EndsWith("sp_executesql") Then
            Throw New SqlErr(2812, 16, "Could not find stored procedure '" & proc & "'.")
        End If
        If vals.Count = 0 Then Throw New SqlErr(201, 16, "Procedure or function 'sp_executesql' expects parameter '@statement', which was not supplied.")
        Dim prms As New Prms(StringComparer.OrdinalIgnoreCase)
        For Each kv In vals.Skip(2)
            prms(If(kv.Key.StartsWith("@"), kv.Key, "@" & kv.Key)) = kv.Value
        Next
        Engine.Execute(Me, CStr(vals(0).Value), prms, o, True)
    End Sub
End Class
