' Stand-in for Microsoft SQL Server, written for this project's tests: the statements on whole
' databases: USE, CREATE / DROP / ALTER DATABASE, BACKUP, RESTORE and DBCC SHRINKDATABASE.
' A backup file holds a text header (database, type, recovery model, date, image length), the
' database's SQLite image and the SHA-256 of both.
Imports Prms = System.Collections.Generic.Dictionary(Of String, Object)
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Module Admin
    Private Const Magic As String = "SQLSERVER-STANDIN-BACKUP 1"

    Private Function Syntax(t As List(Of Tok), i As Integer) As SqlErr
        Return New SqlErr(102, 15, "Incorrect syntax near '" & If(i < t.Count, t(i).T, t(t.Count - 1).T) & "'.")
    End Function

    Public Sub Use(x As Ctx, t As List(Of Tok))
        If t.Count < 2 Then Throw Syntax(t, 0)
        Dim d = Need(x.Nm(t(1))), old = x.S.Db
        x.S.Db = d.Name : CurrentDb = d.Name
        x.O.EnvChange(1, d.Name, old)
        x.O.Msg(5701, 0, "Changed database context to '" & d.Name & "'.", 2)
        x.Done(0)
    End Sub

    Public Sub Database(x As Ctx, t As List(Of Tok))
        If t.Count < 3 Then Throw Syntax(t, 1)
        Dim name = x.Nm(t(2)), d = FindDb(name)
        Select Case t(0).T.ToUpperInvariant()
            Case "CREATE"
                If d IsNot Nothing Then Throw New SqlErr(1801, 16, "Database '" & name & "' already exists. Choose a different database name.")
                If name = "" OrElse name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Throw New SqlErr(102, 15, "Incorrect syntax near '" & name & "'.")
                d = New DbInfo With {.Id = Dbs.Max(Function(y) y.Id) + 1, .Name = name, .Recovery = FindDb("model").Recovery, .Created = NowText()}
                If File.Exists(d.Mdf) Then
                    Throw New SqlErr(5170, 16, "Cannot create file '" & d.Mdf & "' because it already exists. Change the file path or the file name, and retry the operation.") _
                        .Add(1802, 16, "CREATE DATABASE failed. Some file names listed could not be created. Check related errors.")
                End If
                Dbs.Add(d)
                Exec(Conn(d), "PRAGMA user_version = 1")
            Case "DROP"
                Dim ifExists = t(2).Kw("IF") AndAlso t.Count > 4 AndAlso t(3).Kw("EXISTS")
                For i = If(ifExists, 4, 2) To t.Count - 1
                    If t(i).T = "," Then Continue For
                    name = x.Nm(t(i)) : d = FindDb(name)
                    If d Is Nothing AndAlso ifExists Then Continue For
                    If d Is Nothing Then Throw New SqlErr(3701, 11, "Cannot drop the database '" & name & "', because it does not exist or you do not have permission.")
                    If d.Id <= 4 Then Throw New SqlErr(3708, 16, "Cannot drop the database '" & d.Name & "' because it is a system database.")
                    If OtherUsers(d, Nothing).Count > 0 Then Throw New SqlErr(3702, 16, "Cannot drop database """ & d.Name & """ because it is currently in use.")
                    CloseAll()
                    File.Delete(d.Mdf) : File.Delete(d.Mdf & "-journal")
                    Dbs.Remove(d)
                Next
            Case Else
                If d Is Nothing Then
                    Throw New SqlErr(5011, 14, "User does not have permission to alter database '" & name & "', the database does not exist, or the database is not in a state that allows access checks.") _
                        .Add(5069, 16, "ALTER DATABASE statement failed.")
                End If
                If t.Count < 5 OrElse Not t(3).Kw("SET") Then Throw Syntax(t, 3)
                Dim rollback = t.Exists(Function(y) y.Kw("ROLLBACK")), opt = t(4).T.ToUpperInvariant()
                Dim others = OtherUsers(d, x.S)
                Select Case opt
                    Case "OFFLINE", "SINGLE_USER", "RESTRICTED_USER"
                        If opt = "OFFLINE" AndAlso d.Id <= 4 Then Throw New SqlErr(5058, 16, "Option 'OFFLINE' cannot be set in database '" & d.Name & "'.")
                        If d.State = "RESTORING" Then Throw New SqlErr(5052, 16, "ALTER DATABASE is not permitted while a database is in the Restoring state.")
                        If others.Count > 0 AndAlso d.State = "ONLINE" Then
                            If Not rollback Then
                                Throw New SqlErr(5061, 16, "ALTER DATABASE failed because a lock could not be placed on database '" & d.Name & "'. Try again later.") _
                                    .Add(5069, 16, "ALTER DATABASE statement failed.")
                            End If
                            ' The sessions are marked, not disconnected: Mono's pool would hand a disconnected
                            ' connection out again and its first command would fail. A marked session starts
                            ' over when its next request resets the connection (a pooled connection taken
                            ' again), and gets error 596 otherwise.
                            For Each y In others
                                y.Killed = True
                            Next
                            x.O.Msg(5060, 0, "Nonqualified transactions are being rolled back. Estimated rollback completion: 100%.")
                        End If
                        ' SINGLE_USER and RESTRICTED_USER change nothing beyond ending the other
                        ' sessions: no access mode is stored, and sys.databases always shows
                        ' MULTI_USER, whereas SQL Server keeps the mode and refuses further
                        ' connections that it does not allow.
                        If opt = "OFFLINE" Then CloseAll() : d.State = "OFFLINE"
                    Case "ONLINE", "MULTI_USER"
                        If d.State = "RESTORING" Then Throw New SqlErr(5052, 16, "ALTER DATABASE is not permitted while a database is in the Restoring state.")
                        If opt = "ONLINE" Then d.State = "ONLINE"
                    Case "RECOVERY"
                        Dim v = If(t.Count > 5, t(5).T.ToUpperInvariant(), "")
                        If v <> "FULL" AndAlso v <> "SIMPLE" AndAlso v <> "BULK_LOGGED" Then Throw Syntax(t, 5)
                        ' Leaving or entering SIMPLE breaks the log chain: the next log backup needs a full one first.
                        If v <> d.Recovery AndAlso (v = "SIMPLE" OrElse d.Recovery = "SIMPLE") Then d.Chain = False
                        d.Recovery = v
                    Case Else
                        Throw Syntax(t, 4)
                End Select
        End Select
        SaveCatalog()
        x.Done(0)
    End Sub

    ' The values of DISK = ... in a BACKUP or RESTORE statement.
    Private Function Disks(x As Ctx, t As List(Of Tok)) As List(Of String)
        Dim r As New List(Of String)
        For i = 0 To t.Count - 3
            If t(i).Kw("DISK") AndAlso t(i + 1).T = "=" Then r.Add(x.Nm(t(i + 2)))
        Next
        Return r
    End Function

    ' The options after WITH: name (upper case) and value.
    Private Function Options(x As Ctx, t As List(Of Tok)) As Dictionary(Of String, String)
        Dim r As New Dictionary(Of String, String), i = t.FindIndex(Function(y) y.Kw("WITH")) + 1
        If i = 0 Then Return r
        While i < t.Count
            Dim key = t(i).T.ToUpperInvariant()
            r(key) = If(i + 2 < t.Count AndAlso t(i + 1).T = "=", x.Nm(t(i + 2)), "")
            While i < t.Count AndAlso t(i).T <> "," : i += 1 : End While
            i += 1
        End While
        Return r
    End Function

    ' A path as the program sends it (Windows separators) as a path of this machine.
    Private Function DiskPath(p As String) As String
        p = p.Replace("\"c, "/"c)
        Return If(Path.IsPathRooted(p), p, Path.Combine(DataDir, "Backup", p))
    End Function

    Private Function OsErr(p As String, code As Integer) As SqlErr
        Dim text = If(code = 2, "The system cannot find the file specified.", If(code = 3, "The system cannot find the path specified.", "Access is denied."))
        Return New SqlErr(3201, 16, "Cannot open backup device '" & p & "'. Operating system error " & code & "(" & text & ").")
    End Function

    ' Reads and checks a backup file: its header fields, and its image in image.
    Private Function ReadBackup(p As String, ByRef image As Byte()) As Dictionary(Of String, String)
        Dim f = DiskPath(p), b As Byte()
        Try
            b = File.ReadAllBytes(f)
        Catch ex As FileNotFoundException
            Throw OsErr(p, 2)
        Catch ex As DirectoryNotFoundException
            Throw OsErr(p, 3)
        Catch ex As Exception
            Throw OsErr(p, 5)
        End Try
        Dim bad = New SqlErr(3241, 16, "The media family on device '" & p & "' is incorrectly formed. SQL Server cannot process this media family.")
        Dim hEnd = -1
        For i = 0 To Math.Min(b.Length, 65536) - 2
            If b(i) = 10 AndAlso b(i + 1) = 10 Then hEnd = i + 2 : Exit For
        Next
        If hEnd < 0 Then Throw bad
        Dim lines = Encoding.UTF8.GetString(b, 0, hEnd).Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        If lines(0) <> Magic Then Throw bad
        Dim h As New Dictionary(Of String, String)
        For Each l In lines.Skip(1)
            Dim eq = l.IndexOf("="c)
            If eq > 0 Then h(l.Substring(0, eq)) = l.Substring(eq + 1)
        Next
        Dim len As Integer
        If Not h.ContainsKey("length") OrElse Not Integer.TryParse(h("length"), len) OrElse hEnd + len + 32 <> b.Length Then Throw bad
        Dim hash = SHA256.Create().ComputeHash(b, 0, hEnd + len)
        For i = 0 To 31
            If hash(i) <> b(hEnd + len + i) Then Throw bad
        Next
        If Not h.ContainsKey("database") OrElse Not h.ContainsKey("type") OrElse Not h.ContainsKey("recovery") Then Throw bad
        image = New Byte(len - 1) {}
        Array.Copy(b, hEnd, image, 0, len)
        Return h
    End Function

    Private Sub Processed(o As TdsOut, verb As String, d As DbInfo, bytes As Long, start As DateTime)
        Dim pages = (bytes + 8191) \ 8192, secs = Math.Max(0.001, (DateTime.Now - start).TotalSeconds)
        o.Msg(4035, 0, "Processed " & pages & " pages for database '" & d.Name & "', file '" & d.Name & "' on file 1.")
        o.Msg(3014, 0, verb & " successfully processed " & pages & " pages in " & secs.ToString("0.000", Inv) &
              " seconds (" & (bytes / 1048576.0 / secs).ToString("0.000", Inv) & " MB/sec).")
    End Sub

    Public Sub Backup(x As Ctx, t As List(Of Tok))
        Dim isLog = t.Count > 1 AndAlso t(1).Kw("LOG"), verb = "BACKUP " & If(isLog, "LOG", "DATABASE")
        Try
            If t.Count < 3 OrElse Not (isLog OrElse t(1).Kw("DATABASE")) Then Throw Syntax(t, 1)
            Dim name = x.Nm(t(2)), disks = Admin.Disks(x, t), opts = Options(x, t)
            If disks.Count = 0 Then Throw Syntax(t, 3)
            Dim d = FindDb(name)
            If d IsNot Nothing AndAlso d.Name = "tempdb" Then Throw New SqlErr(3147, 16, "Backup and restore operations are not allowed on database tempdb.")
            d = Need(name)
            If isLog AndAlso d.Recovery = "SIMPLE" Then
                Throw New SqlErr(4208, 16, "The statement BACKUP LOG is not allowed while the recovery model is SIMPLE. Use BACKUP DATABASE or change the recovery model using ALTER DATABASE.")
            End If
            If isLog AndAlso Not d.Chain Then Throw New SqlErr(4214, 16, "BACKUP LOG cannot be performed because there is no current database backup.")
            Dim start = DateTime.Now, copyOnly = opts.ContainsKey("COPY_ONLY")
            Conn(d)
            Dim image = File.ReadAllBytes(d.Mdf)
            Dim head = Encoding.UTF8.GetBytes(Magic & vbLf & "database=" & d.Name & vbLf & "type=" & If(isLog, "L", "D") & vbLf & "recovery=" & d.Recovery & vbLf &
                "copy_only=" & If(copyOnly, 1, 0) & vbLf & "date=" & start.ToString(DateFmt, Inv) & vbLf & "length=" & image.Length & vbLf & vbLf)
            Dim ms As New MemoryStream
            ms.Write(head, 0, head.Length) : ms.Write(image, 0, image.Length)
            Dim hash = SHA256.Create().ComputeHash(ms.ToArray())
            ms.Write(hash, 0, hash.Length)
            For Each p In disks
                Try
                    ' Each device gets a whole copy that replaces any file already there, whereas
                    ' SQL Server appends a backup set unless INIT or FORMAT is given, and splits
                    ' the data across all devices when more than one is named.
                    File.WriteAllBytes(DiskPath(p), ms.ToArray())
                Catch ex As DirectoryNotFoundException
                    Throw OsErr(p, 3)
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                    Throw OsErr(p, 5)
                End Try
            Next
            If opts.ContainsKey("STATS") Then
                Dim stepPct = 10
                Integer.TryParse(opts("STATS"), stepPct)
                If stepPct <= 0 OrElse stepPct > 100 Then stepPct = 10
                For pct = stepPct To 100 Step stepPct
                    x.O.Msg(3211, 0, pct & " percent processed.")
                Next
            End If
            ' A DIFFERENTIAL option is read but ignored, so such a backup is written and recorded
            ' as a full one (type D) and starts the log chain, whereas SQL Server records a
            ' differential backup with type I.
            If Not isLog AndAlso Not copyOnly AndAlso d.Recovery <> "SIMPLE" Then d.Chain = True : SaveCatalog()
            Exec(Conn(FindDb("msdb")), "INSERT INTO backupset(name, database_name, type, is_copy_only, backup_start_date, backup_finish_date, backup_size, " &
                 "recovery_model, has_backup_checksums, user_name, server_name, physical_device_name) VALUES(@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9,@p10,@p11)",
                 d.Name & "-" & If(isLog, "Log", "Full") & " Database Backup", d.Name, If(isLog, "L", "D"), copyOnly, start, DateTime.Now, ms.Length,
                 d.Recovery, opts.ContainsKey("CHECKSUM"), x.S.Login, ServerName, disks(0))
            Processed(x.O, verb, d, image.Length, start)
            x.Done(0)
        Catch e As SqlErr
            Throw e.Add(3013, 16, verb & " is terminating abnormally.")
        End Try
    End Sub

    Public Sub Restore(x As Ctx, t As List(Of Tok))
        Dim what = If(t.Count > 1, t(1).T.ToUpperInvariant(), ""), verb = If(what = "VERIFYONLY", "VERIFY DATABASE", "RESTORE " & what)
        Try
            Dim disks = Admin.Disks(x, t), opts = Options(x, t), image As Byte() = Nothing
            If what = "VERIFYONLY" Then
                If disks.Count = 0 Then Throw Syntax(t, 2)
                For Each p In disks
                    ReadBackup(p, image)
                Next
                x.O.Msg(3262, 0, "The backup set on file 1 is valid.")
                x.Done(0)
                Return
            End If
            ' Only DATABASE, LOG and VERIFYONLY are handled here; RESTORE HEADERONLY, FILELISTONLY
            ' and LABELONLY, which SQL Server accepts, get a syntax error.
            If (what <> "DATABASE" AndAlso what <> "LOG") OrElse t.Count < 3 Then Throw Syntax(t, 1)
            Dim name = x.Nm(t(2)), d = FindDb(name), start = DateTime.Now
            If disks.Count = 0 Then
                ' RESTORE DATABASE x WITH RECOVERY: a database left restoring comes online.
                If d Is Nothing Then Throw New SqlErr(911, 16, "Database '" & name & "' does not exist. Make sure that the name is entered correctly.")
                If d.State = "RESTORING" AndAlso Not opts.ContainsKey("NORECOVERY") Then d.State = "ONLINE" : SaveCatalog()
                x.O.Msg(3014, 0, verb & " successfully processed 0 pages in 0.001 seconds (0.000 MB/sec).")
                x.Done(0)
                Return
            End If
            Dim h = ReadBackup(disks(0), image)
            If h("type") <> If(what = "LOG", "L", "D") Then
                Throw New SqlErr(3135, 16, "The backup set in file '" & disks(0) & "' was created by BACKUP " & If(h("type") = "L", "LOG", "DATABASE") & " and cannot be used for this restore operation.")
            End If
            If Same(name, "master") Then
                Throw New SqlErr(3108, 16, "To restore the master database, the server must be running in single-user mode.")
            End If
            If Same(name, "tempdb") Then Throw New SqlErr(3147, 16, "Backup and restore operations are not allowed on database tempdb.")
            If d IsNot Nothing Then
                If Same(x.S.Db, d.Name) Then
                    Throw New SqlErr(3102, 16, "RESTORE cannot process database '" & d.Name & "' because it is in use by this session. It is recommended that the master database be used when performing this operation.")
                End If
                If OtherUsers(d, x.S).Count > 0 Then Throw New SqlErr(3101, 16, "Exclusive access could not be obtained because the database is in use.")
                If what = "LOG" AndAlso d.State <> "RESTORING" Then
                    Throw New SqlErr(3117, 16, "The log or differential backup cannot be restored because no files are ready to rollforward.")
                End If
                ' SQL Server also refuses, with error 3159, to overwrite an online database in
                ' FULL or BULK_LOGGED recovery whose log tail has not been backed up; this stub
                ' has no such check.
                If what = "DATABASE" AndAlso d.State = "ONLINE" AndAlso Not opts.ContainsKey("REPLACE") AndAlso Not Same(h("database"), d.Name) Then
                    Throw New SqlErr(3154, 16, "The backup set holds a backup of a database other than the existing '" & d.Name & "' database.")
                End If
            Else
                d = New DbInfo With {.Id = Dbs.Max(Function(y) y.Id) + 1, .Name = name, .Created = NowText()}
                If name = "" OrElse name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Throw Syntax(t, 2)
                Dbs.Add(d)
            End If
            CloseAll()
            ' A log restore also replaces the whole file, because a log backup here holds the
            ' whole database; SQL Server rolls log records forward onto the restored files
            ' instead, and MOVE options, read into opts, relocate nothing here.
            File.WriteAllBytes(d.Mdf, image)
            File.Delete(d.Mdf & "-journal")
            d.Recovery = h("recovery")
            ' STANDBY leaves the database RESTORING and unreadable here, whereas SQL Server opens
            ' it read-only between log restores.
            d.State = If(opts.ContainsKey("NORECOVERY") OrElse opts.ContainsKey("STANDBY"), "RESTORING", "ONLINE")
            d.Chain = d.Recovery <> "SIMPLE"
            SaveCatalog()
            Exec(Conn(FindDb("msdb")), "INSERT INTO restorehistory(restore_date, destination_database_name, user_name, restore_type, [replace], [recovery], physical_device_name) " &
                 "VALUES(@p0,@p1,@p2,@p3,@p4,@p5,@p6)", DateTime.Now, d.Name, x.S.Login, h("type"), opts.ContainsKey("REPLACE"), d.State = "ONLINE", disks(0))
            Processed(x.O, verb, d, image.Length, start)
            x.Done(0)
        Catch e As SqlErr
            Throw e.Add(3013, 16, verb & " is terminating abnormally.")
        End Try
    End Sub

    ' DBCC SHRINKDATABASE (db | id | 0, [target percent], [NOTRUNCATE | TRUNCATEONLY]): VACUUM of the file.
    Public Sub Dbcc(x As Ctx, t As List(Of Tok))
        If t.Count < 4 OrElse Not t(1).Kw("SHRINKDATABASE") OrElse t(2).T <> "(" Then
            Throw New SqlErr(2526, 16, "Incorrect DBCC statement. Check the documentation for the correct DBCC syntax and options.")
        End If
        Dim a = t(3), d As DbInfo
        If a.K = "n"c Then
            d = If(a.T = "0", FindDb(x.S.Db), Dbs.FirstOrDefault(Function(y) y.Id.ToString() = a.T))
        Else
            d = FindDb(x.Nm(a))
        End If
        If d Is Nothing Then
            Throw New SqlErr(2520, 16, "Could not find database '" & a.T & "'. The database either does not exist, or was dropped before a statement tried to use it. Verify if the database exists by querying the sys.databases view.")
        End If
        Need(d.Name)
        Dim c = Conn(d)
        ' The target percent and NOTRUNCATE or TRUNCATEONLY are ignored: every shrink is a full
        ' VACUUM, whereas SQL Server moves pages or releases trailing free space according to
        ' those options.
        Exec(c, "VACUUM")
        Dim used = CInt(CLng(Scalar(c, "PRAGMA page_count")) - CLng(Scalar(c, "PRAGMA freelist_count")))
        Dim pageKb = CLng(Scalar(c, "PRAGMA page_size")) \ 1024, size = Pages(d.Mdf)
        Dim usedPages = CInt((used * pageKb + 7) \ 8)
        ' A single row is returned, for the data file only, with MinimumSize fixed at 1, whereas
        ' SQL Server reports each shrunk file and its actual minimum size.
        x.O.Results(New List(Of String) From {"DbId", "FileId", "CurrentSize", "MinimumSize", "UsedPages", "EstimatedPages"},
                  "IIIIII".ToCharArray(), New Boolean(5) {}, New List(Of Object()) From {New Object() {d.Id, 1, size, 1, usedPages, usedPages}})
        If Not t.Exists(Function(y) y.Kw("NO_INFOMSGS")) Then
            x.O.Msg(2528, 0, "DBCC execution completed. If DBCC printed error messages, contact your system administrator.")
        End If
        x.Done(TdsOut.COUNT, &HC1, 1)
    End Sub
End Module
