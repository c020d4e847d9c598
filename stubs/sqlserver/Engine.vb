' Stand-in for Microsoft SQL Server, written for this project's tests: the catalog of databases
' (each one the SQLite file <data>/<name>.mdf, listed in <data>/catalog.txt) and the running of
' T-SQL batches on them, with results typed the way SQL Server types them.
Imports Prms = System.Collections.Generic.Dictionary(Of String, Object)
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

' What a statement runs with: the session, the parameters, the reply's tokens, and whether it
' runs inside sp_executesql (DONEINPROC rather than DONE).
Public Class Ctx
    Public S As Session, P As Prms, O As TdsOut, InProc As Boolean

    Public Sub Done(status As Integer, Optional cmd As Integer = 0, Optional rows As Long = 0)
        O.Done(If(InProc, &HFF, &HFD), status Or TdsOut.MORE, cmd, rows)
    End Sub

    ' A name, a string or the value of a parameter.
    Public Function Nm(t As Tok) As String
        If t.K <> "v"c Then Return t.T
        For Each kv In P
            If Same(kv.Key, t.T) Then Return Convert.ToString(kv.Value, Inv)
        Next
        Throw New SqlErr(137, 15, "Must declare the scalar variable """ & t.T & """.")
    End Function
End Class

Public Class DbInfo
    Public Id As Integer, Name As String, State As String = "ONLINE", Recovery As String = "FULL", Chain As Boolean, Created As String
    Public ReadOnly Property Mdf As String
        Get
            Return Path.Combine(Engine.DataDir, Name & ".mdf")
        End Get
    End Property
End Class

Public Module Engine
    Public DataDir As String, ServerName As String, LoginName As String, LoginPwd As String
    Public ReadOnly Gate As New Object()
    Public ReadOnly Dbs As New List(Of DbInfo)
    Public ReadOnly Sessions As New List(Of Session)
    Public CurrentDb As String = "master", CurrentSpid As Integer
    Public Running As SqliteCommand, RunningFor As Session   ' the query under way, cancelled on attention
    Public Const DateFmt As String = "yyyy-MM-dd HH:mm:ss.fff"
    Public ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private ReadOnly Conns As New Dictionary(Of String, SqliteConnection)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Attached As New Dictionary(Of SqliteConnection, HashSet(Of String))
    Private ReadOnly DateText As New Regex("^\d{4}-\d\d-\d\d( \d\d:\d\d(:\d\d(\.\d+)?)?)?$")

    Private Const SysDdl As String = "ATTACH DATABASE ':memory:' AS sys;" &
        "CREATE TABLE sys.databases(name NVARCHAR(128) COLLATE NOCASE, database_id INT, create_date DATETIME, compatibility_level INT, collation_name NVARCHAR(128), " &
        "user_access_desc NVARCHAR(60), is_read_only BIT, state INT, state_desc NVARCHAR(60), recovery_model INT, recovery_model_desc NVARCHAR(60));" &
        "CREATE TABLE sys.master_files(database_id INT, file_id INT, type INT, type_desc NVARCHAR(60), name NVARCHAR(128) COLLATE NOCASE, " &
        "physical_name NVARCHAR(260), state INT, state_desc NVARCHAR(60), size INT, max_size INT, growth INT);" &
        "CREATE TABLE sys.sysdatabases(name NVARCHAR(128) COLLATE NOCASE, dbid INT, crdate DATETIME, cmptlevel INT, filename NVARCHAR(260));"

    Private Const MsdbDdl As String =
        "CREATE TABLE IF NOT EXISTS backupset(backup_set_id INTEGER PRIMARY KEY AUTOINCREMENT, name NVARCHAR(128), database_name NVARCHAR(128) COLLATE NOCASE, " &
        "type CHAR(1) COLLATE NOCASE, is_copy_only BIT, backup_start_date DATETIME, backup_finish_date DATETIME, backup_size BIGINT, recovery_model NVARCHAR(60), " &
        "has_backup_checksums BIT, user_name NVARCHAR(128), server_name NVARCHAR(128), physical_device_name NVARCHAR(260));" &
        "CREATE TABLE IF NOT EXISTS restorehistory(restore_history_id INTEGER PRIMARY KEY AUTOINCREMENT, restore_date DATETIME, " &
        "destination_database_name NVARCHAR(128) COLLATE NOCASE, user_name NVARCHAR(128), restore_type CHAR(1) COLLATE NOCASE, [replace] BIT, [recovery] BIT, " &
        "physical_device_name NVARCHAR(260));"

    ' Stops the running query (sqlite3_interrupt, which Mono.Data.Sqlite keeps internal).
    Public Sub Interrupt(s As Session)
        Dim c = Running
        If c Is Nothing OrElse RunningFor IsNot s Then Return
        Try
            Dim lite = GetType(SqliteConnection).GetField("_sql", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(c.Connection)
            lite.GetType().GetMethod("Cancel", BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(lite, Nothing)
        Catch
        End Try
    End Sub

    Public Function Same(a As String, b As String) As Boolean
        Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function NowText() As String
        Return DateTime.Now.ToString(DateFmt, Inv)
    End Function

    Public Sub Start(dir As String)
        DataDir = Path.GetFullPath(dir)
        Directory.CreateDirectory(Path.Combine(DataDir, "Backup"))
        For Each f In {GetType(FnDbName), GetType(FnDbId), GetType(FnDbProperty), GetType(FnObjName)}
            SqliteFunction.RegisterFunction(f)
        Next
        Dim cat = Path.Combine(DataDir, "catalog.txt")
        If File.Exists(cat) Then
            For Each l In File.ReadAllLines(cat)
                Dim f = l.Split(ControlChars.Tab)
                If f.Length >= 6 Then Dbs.Add(New DbInfo With {.Id = CInt(f(0)), .Name = f(1), .State = f(2), .Recovery = f(3), .Chain = f(4) = "1", .Created = f(5)})
            Next
        End If
        For Each sd In {"master:1:SIMPLE", "tempdb:2:SIMPLE", "model:3:FULL", "msdb:4:SIMPLE"}
            Dim p = sd.Split(":"c)
            If FindDb(p(0)) Is Nothing Then Dbs.Add(New DbInfo With {.Id = CInt(p(1)), .Name = p(0), .Recovery = p(2), .Created = NowText()})
        Next
        Dim tmp = FindDb("tempdb")
        File.Delete(tmp.Mdf) : tmp.State = "ONLINE" : tmp.Created = NowText()
        For Each d In Dbs.Where(Function(y) y.Id <= 4)
            Exec(Conn(d), "PRAGMA user_version = 1")
        Next
        Exec(Conn(FindDb("msdb")), MsdbDdl)
        SaveCatalog()
    End Sub

    Public Sub SaveCatalog()
        File.WriteAllLines(Path.Combine(DataDir, "catalog.txt"),
            Dbs.OrderBy(Function(d) d.Id).Select(Function(d) String.Join(ControlChars.Tab, d.Id, d.Name, d.State, d.Recovery, If(d.Chain, 1, 0), d.Created)))
    End Sub

    Public Function FindDb(name As String) As DbInfo
        Return Dbs.FirstOrDefault(Function(d) Same(d.Name, name))
    End Function

    ' The database, which must exist and be online.
    Public Function Need(name As String) As DbInfo
        Dim d = FindDb(name)
        If d Is Nothing Then Throw New SqlErr(911, 16, "Database '" & name & "' does not exist. Make sure that the name is entered correctly.")
        If d.State = "OFFLINE" Then Throw New SqlErr(942, 14, "Database '" & d.Name & "' cannot be opened because it is offline.")
        If d.State = "RESTORING" Then Throw New SqlErr(927, 14, "Database '" & d.Name & "' cannot be opened. It is in the middle of a restore.")
        Return d
    End Function

    Public Function OtherUsers(d As DbInfo, s As Session) As List(Of Session)
        Return Sessions.Where(Function(y) y IsNot s AndAlso Not y.Killed AndAlso Same(y.Db, d.Name)).ToList()
    End Function

    ' Size of a file in 8 KB pages.
    Public Function Pages(f As String) As Integer
        Return If(File.Exists(f), CInt((New FileInfo(f).Length + 8191) \ 8192), 0)
    End Function

    Public Function Conn(d As DbInfo) As SqliteConnection
        Dim c As SqliteConnection = Nothing
        If Conns.TryGetValue(d.Name, c) Then Return c
        c = New SqliteConnection("Data Source=" & d.Mdf & ";Pooling=False")
        c.Open()
        Exec(c, SysDdl)
        Conns(d.Name) = c
        Attached(c) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Return c
    End Function

    ' Closes every database file (before a file is taken offline, replaced or dropped).
    Public Sub CloseAll()
        For Each c In Conns.Values
            c.Close() : c.Dispose()
        Next
        Conns.Clear() : Attached.Clear()
    End Sub

    Private Function Command(c As SqliteConnection, sql As String, a() As Object) As SqliteCommand
        Dim cmd As New SqliteCommand(sql, c)
        For i = 0 To a.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, ToLite(a(i)))
        Next
        Return cmd
    End Function

    Public Sub Exec(c As SqliteConnection, sql As String, ParamArray a() As Object)
        Using cmd = Command(c, sql, a)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Scalar(c As SqliteConnection, sql As String, ParamArray a() As Object) As Object
        Using cmd = Command(c, sql, a)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Function ToLite(v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        If TypeOf v Is DateTime Then Return CDate(v).ToString(DateFmt, Inv)
        If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
        If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return CDbl(v)
        Return v
    End Function

    ' Fills the catalog views of connection c from the catalog.
    Private Sub RefreshSys(c As SqliteConnection)
        Exec(c, "DELETE FROM sys.databases; DELETE FROM sys.master_files; DELETE FROM sys.sysdatabases")
        For Each d In Dbs
            Dim st = If(d.State = "ONLINE", 0, If(d.State = "RESTORING", 1, 6)), logf = d.Mdf & "-journal"
            ' Compatibility level 150, the collation, MULTI_USER, not read-only, unlimited max
            ' size and growth 1024 are the same fixed values for every database, whatever ALTER
            ' DATABASE has set, whereas SQL Server reports each database's own settings.
            Exec(c, "INSERT INTO sys.databases VALUES(@p0,@p1,@p2,150,'SQL_Latin1_General_CP1_CI_AS','MULTI_USER',0,@p3,@p4,@p5,@p6)",
                 d.Name, d.Id, d.Created, st, d.State, If(d.Recovery = "SIMPLE", 3, If(d.Recovery = "FULL", 1, 2)), d.Recovery)
            Exec(c, "INSERT INTO sys.master_files VALUES(@p0,1,0,'ROWS',@p1,@p2,@p3,@p4,@p5,-1,1024)", d.Id, d.Name, d.Mdf, st, d.State, Pages(d.Mdf))
            Exec(c, "INSERT INTO sys.master_files VALUES(@p0,2,1,'LOG',@p1,@p2,@p3,@p4,@p5,-1,1024)", d.Id, d.Name & "_log", logf, st, d.State, Pages(logf))
            Exec(c, "INSERT INTO sys.sysdatabases VALUES(@p0,@p1,@p2,150,@p3)", d.Name, d.Id, d.Created, d.Mdf)
        Next
    End Sub

    ' Runs a batch (or the statement of sp_executesql when inProc) and writes its tokens to o.
    Public Sub Execute(s As Session, sql As String, prms As Prms, o As TdsOut, inProc As Boolean)
        CurrentSpid = s.Id : CurrentDb = s.Db : Running = Nothing
        Try
            RunAll(New Ctx With {.S = s, .P = prms, .O = o, .InProc = inProc}, TSql.Parse(TSql.Split(TSql.Lex(sql))))
            If inProc Then
                o.U8(&H79) : o.I32(0) : o.Done(&HFE, 0, &HE0, 0)
            Else
                o.EndBatch()
            End If
        Catch ex As Exception
            Dim e = TryCast(ex, SqlErr)
            If e Is Nothing Then e = FromLite(ex)
            o.Errors(e)
            o.Done(If(inProc, &HFE, &HFD), TdsOut.ERR, 0, 0)
        End Try
    End Sub

    Private Sub RunAll(x As Ctx, list As List(Of Stmt))
        For Each st In list
            If st.Cond IsNot Nothing Then
                Dim yes As Boolean
                Using cmd = Prepare(x, st.Cond, "SELECT CASE WHEN ", " THEN 1 ELSE 0 END")
                    yes = CInt(cmd.ExecuteScalar()) = 1
                End Using
                If yes Then RunAll(x, st.Body) Else If st.Alt IsNot Nothing Then RunAll(x, st.Alt)
            ElseIf st.Body IsNot Nothing Then
                RunAll(x, st.Body)
            Else
                Statement(x, st.T)
            End If
        Next
    End Sub

    Private Sub Statement(x As Ctx, t As List(Of Tok))
        Dim w = t(0).T.ToUpperInvariant(), w2 = If(t.Count > 1, t(1).T.ToUpperInvariant(), "")
        If w = "USE" Then
            Admin.Use(x, t)
        ElseIf (w = "CREATE" OrElse w = "DROP" OrElse w = "ALTER") AndAlso w2 = "DATABASE" Then
            Admin.Database(x, t)
        ElseIf w = "BACKUP" Then
            Admin.Backup(x, t)
        ElseIf w = "RESTORE" Then
            Admin.Restore(x, t)
        ElseIf w = "DBCC" Then
            Admin.Dbcc(x, t)
        ElseIf w = "SET" Then
            SetOption(x.S, t)
            x.Done(0)
        ElseIf w = "PRINT" AndAlso t.Count > 1 Then
            ' Only the first token after PRINT is printed, taken as a name, a string or a
            ' parameter's value, whereas SQL Server evaluates the whole expression, so PRINT 'a' +
            ' 'b' prints just a here.
            x.O.Msg(0, 0, x.Nm(t(1)))
            x.Done(0)
        Else
            ' Rewritten as DELETE FROM, the statement reports the rows it removed and leaves
            ' identity counters alone, whereas SQL Server's TRUNCATE TABLE returns no row count
            ' and reseeds the identity.
            If w = "TRUNCATE" AndAlso w2 = "TABLE" Then t = New List(Of Tok)(t) : t(0) = New Tok("w"c, "DELETE") : t(1) = New Tok("w"c, "FROM")
            Sql(x, t)
        End If
    End Sub

    Private ReadOnly SetOptions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "ANSI_NULLS", "ANSI_PADDING", "ANSI_WARNINGS", "ANSI_NULL_DFLT_ON", "ARITHABORT", "CONCAT_NULL_YIELDS_NULL", "QUOTED_IDENTIFIER",
        "NUMERIC_ROUNDABORT", "XACT_ABORT", "TEXTSIZE", "LOCK_TIMEOUT", "TRANSACTION", "DATEFORMAT", "DATEFIRST", "LANGUAGE",
        "DEADLOCK_PRIORITY", "IMPLICIT_TRANSACTIONS", "NO_BROWSETABLE", "CURSOR_CLOSE_ON_COMMIT", "NOCOUNT", "FMTONLY"}

    ' Session options: NOCOUNT and FMTONLY change what is sent; the others have nothing to change here.
    Private Sub SetOption(s As Session, t As List(Of Tok))
        If t.Count < 3 OrElse Not SetOptions.Contains(t(1).T) Then
            Throw New SqlErr(195, 15, "'" & If(t.Count > 1, t(1).T, "SET") & "' is not a recognized SET option.")
        End If
        If t(1).Kw("NOCOUNT") Then s.NoCount = t(2).Kw("ON")
        If t(1).Kw("FMTONLY") Then s.FmtOnly = t(2).Kw("ON")
    End Sub

    ' A statement translated for SQLite on the connection of the session's database, with the
    ' databases it names attached and the catalog views filled when it reads them.
    Private Function Prepare(x As Ctx, t As List(Of Tok), before As String, after As String) As SqliteCommand
        Dim d = Need(x.S.Db), refs As New List(Of String), used As New HashSet(Of String)
        Dim text = before & TSql.Translate(t, d.Name, x.P, refs, used) & after
        Dim c = Conn(d)
        For Each r In refs
            Dim other = Need(r)
            If Attached(c).Add(other.Name) Then Exec(c, "ATTACH DATABASE @p0 AS " & TSql.QName(other.Name), other.Mdf)
        Next
        If text.Contains("sys.") Then RefreshSys(c)
        Dim cmd As New SqliteCommand(text, c)
        For Each u In used
            cmd.Parameters.AddWithValue(u, ToLite(x.P(u)))
        Next
        CurrentDb = d.Name
        Return cmd
    End Function

    Private Sub Sql(x As Ctx, t As List(Of Tok))
        Dim kind = t(0).T.ToUpperInvariant(), s = x.S
        Dim cmdNo = Array.IndexOf({"SELECT", "", "INSERT", "DELETE", "UPDATE"}, kind)
        If s.FmtOnly AndAlso kind <> "SELECT" Then x.Done(0) : Return
        Using cmd = Prepare(x, t, "", "")
            Running = cmd : RunningFor = s
            Using rd = cmd.ExecuteReader()
                If rd.FieldCount > 0 Then
                    Dim rows As New List(Of Object())
                    ' Under FMTONLY a SELECT is still run by SQLite and only its rows are left
                    ' unread, whereas SQL Server returns the column metadata without running the
                    ' query.
                    While Not s.FmtOnly AndAlso rd.Read()
                        Dim r(rd.FieldCount - 1) As Object
                        For i = 0 To r.Length - 1
                            r(i) = Cell(rd, i)
                        Next
                        rows.Add(r)
                    End While
                    WriteResult(x.O, rd, rows)
                    x.Done(If(s.NoCount, 0, TdsOut.COUNT), &HC1, rows.Count)
                Else
                    x.Done(If(cmdNo >= 2 AndAlso Not s.NoCount, TdsOut.COUNT, 0), If(cmdNo >= 2, &HC1 + cmdNo, 0), Math.Max(0, rd.RecordsAffected))
                End If
            End Using
            Running = Nothing
        End Using
    End Sub

    ' A value as Mono.Data.Sqlite reads it; text it cannot convert to the declared type comes as text.
    Private Function Cell(rd As SqliteDataReader, i As Integer) As Object
        Try
            Return rd.GetValue(i)
        Catch
            Try
                Return rd.GetString(i)
            Catch
                Return DBNull.Value
            End Try
        End Try
    End Function

    Private Sub WriteResult(o As TdsOut, rd As SqliteDataReader, rows As List(Of Object()))
        Dim n = rd.FieldCount, names As New List(Of String), kinds(n - 1) As Char, plp(n - 1) As Boolean
        For i = 0 To n - 1
            names.Add(rd.GetName(i))
            Dim decl = ""
            Try
                decl = rd.GetDataTypeName(i)
            Catch
            End Try
            Dim c = i, k = Kind(If(decl, ""), rows.Select(Function(r) r(c)).ToList())
            ' When a value does not fit the chosen kind, the whole column falls back to the wider
            ' integer kind or to text, so a column's type can change with its data, whereas SQL
            ' Server fixes it by the column or expression.
            For Each tryKind In {k, If(k = "I"c, "L"c, "N"c), "N"c}
                Dim ok = True, vals(rows.Count - 1) As Object
                For r = 0 To rows.Count - 1
                    If Not Conv(tryKind, rows(r)(i), vals(r)) Then ok = False : Exit For
                Next
                If ok Then
                    kinds(i) = tryKind
                    For r = 0 To rows.Count - 1
                        rows(r)(i) = vals(r)
                    Next
                    Exit For
                End If
            Next
            plp(i) = (kinds(i) = "N"c AndAlso rows.Exists(Function(r) TypeOf r(c) Is String AndAlso CStr(r(c)).Length > 4000)) OrElse
                     (kinds(i) = "V"c AndAlso rows.Exists(Function(r) TypeOf r(c) Is Byte() AndAlso DirectCast(r(c), Byte()).Length > 8000))
        Next
        o.Results(names, kinds, plp, rows)
    End Sub

    ' The SQL Server type of a column: by its declared type, or for an expression by its values.
    Private Function Kind(decl As String, vals As List(Of Object)) As Char
        Dim d = decl.ToUpperInvariant()
        If d = "" Then
            vals = vals.Where(Function(v) Not TypeOf v Is DBNull).ToList()
            If vals.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Integer) Then Return "I"c
            If vals.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Double) Then Return "F"c
            If vals.All(Function(v) TypeOf v Is Byte()) Then Return "V"c
            Return If(vals.All(Function(v) TypeOf v Is String AndAlso DateText.IsMatch(CStr(v))), "D"c, "N"c)
        End If
        ' Declared types collapse into a few kinds: SMALLINT and TINYINT go with INT, every CHAR
        ' and TEXT type together, DECIMAL, NUMERIC and MONEY with FLOAT and REAL, DATE and TIME
        ' together, and UNIQUEIDENTIFIER with text, whereas SQL Server sends each column's own
        ' type.
        For Each k In {"BIGINT:L", "INT:I", "BIT:B", "CHAR:N", "TEXT:N", "UNIQUE:N", "BIN:V", "BLOB:V", "IMAGE:V", "DATE:D", "TIME:D",
                       "REAL:F", "FLOA:F", "DOUB:F", "DEC:F", "NUM:F", "MONEY:F"}
            If d.Contains(k.Substring(0, k.Length - 2)) Then Return k.Last()
        Next
        Return "N"c
    End Function

    ' A value as the given kind; False when it is not one.
    Private Function Conv(k As Char, v As Object, ByRef r As Object) As Boolean
        r = v
        If TypeOf v Is DBNull Then Return True
        Dim str = TryCast(v, String), l As Long, dbl As Double, d As DateTime
        Try
            Select Case k
                Case "I"c, "L"c
                    If str IsNot Nothing AndAlso Not Long.TryParse(str, NumberStyles.Integer, Inv, l) Then Return False
                    If str Is Nothing Then l = Convert.ToInt64(v, Inv)
                    If k = "I"c AndAlso (l < Integer.MinValue OrElse l > Integer.MaxValue) Then Return False
                    r = If(k = "I"c, CObj(CInt(l)), l)
                Case "F"c
                    If str IsNot Nothing AndAlso Not Double.TryParse(str, NumberStyles.Float, Inv, dbl) Then Return False
                    r = If(str Is Nothing, Convert.ToDouble(v, Inv), dbl)
                Case "B"c
                    r = Convert.ToBoolean(v, Inv)
                Case "D"c
                    If TypeOf v Is DateTime Then Return True
                    If str Is Nothing OrElse Not ParseDate(str, d) Then Return False
                    r = d
                Case "V"c
                    Return TypeOf v Is Byte()
                Case Else
                    r = If(TypeOf v Is DateTime, CDate(v).ToString(DateFmt, Inv),
                           If(TypeOf v Is Byte(), "0x" & BitConverter.ToString(DirectCast(v, Byte())).Replace("-", ""), Convert.ToString(v, Inv)))
            End Select
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Function ParseDate(s As String, ByRef d As DateTime) As Boolean
        ' Text that is not in these fixed formats is read by the machine's culture and then the
        ' invariant one; SET DATEFORMAT and SET LANGUAGE are accepted but do not change this,
        ' unlike in SQL Server.
        Return DateTime.TryParseExact(s, {DateFmt, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd"}, Inv, DateTimeStyles.None, d) OrElse
            DateTime.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, d) OrElse DateTime.TryParse(s, Inv, DateTimeStyles.None, d)
    End Function

    ' An SQLite error as the SQL Server error that means the same.
    Private Function FromLite(ex As Exception) As SqlErr
        Dim m = ex.Message.Split({ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).Last().Trim()
        ' Every UNIQUE or PRIMARY KEY failure gets error 2627 with the PRIMARY KEY text and no
        ' constraint name, whereas SQL Server gives 2601 for a unique index and names the UNIQUE
        ' KEY or PRIMARY KEY constraint; unlisted errors come back as 50000 with SQLite's text.
        Dim maps = {
            Tuple.Create("no such table: (?:\w+\.)?(.+)", 208, 16, "Invalid object name '$1'."),
            Tuple.Create("no such column: (.+)", 207, 16, "Invalid column name '$1'."),
            Tuple.Create("(?:table|index) (\S+) already exists", 2714, 16, "There is already an object named '$1' in the database."),
            Tuple.Create("near ""(.*)"": syntax error", 102, 15, "Incorrect syntax near '$1'."),
            Tuple.Create("(?:UNIQUE|PRIMARY KEY) constraint failed: (\w+)\.\w+", 2627, 14, "Violation of PRIMARY KEY constraint. Cannot insert duplicate key in object 'dbo.$1'."),
            Tuple.Create("NOT NULL constraint failed: (\w+)\.(\w+)", 515, 16, "Cannot insert the value NULL into column '$2', table '$1'; column does not allow nulls. INSERT fails.")}
        For Each mp In maps
            Dim r = Regex.Match(m, mp.Item1, RegexOptions.IgnoreCase)
            If r.Success Then Return New SqlErr(mp.Item2, mp.Item3, r.Result(mp.Item4))
        Next
        If Not TypeOf ex Is SqliteException Then Console.Error.WriteLine(ex.ToString())
        Return New SqlErr(50000, 16, m)
    End Function
End Module
