' Stand-in for Microsoft SQL Server, written for this project's tests: T-SQL tokens, the split of a
' batch into statements (IF / BEGIN ... END included) and the rewrites that let SQLite run the
' T-SQL of the program (TOP, ISNULL, GETDATE(), dbo. and db.dbo. names, IDENTITY, ...).
Imports Prms = System.Collections.Generic.Dictionary(Of String, Object)
Imports System.Text

''' <summary>
''' Lex turns a T-SQL batch into tokens, Split cuts them into statements at semicolons and statement
''' keywords, and Parse nests those into IF, ELSE and BEGIN ... END blocks. Translate rewrites one
''' plain statement's tokens into SQLite text, using Name for dotted names and VarText for variables
''' and parameters.
''' </summary>
Public Class Tok
    Public K As Char   ' w word, q quoted name, s string, n number, v @variable, o other
    Public T As String ' as written; names unquoted, strings unescaped
    Public Sub New(k As Char, t As String)
        Me.K = k : Me.T = t
    End Sub
    Public Function Kw(word As String) As Boolean
        Return K = "w"c AndAlso Same(T, word)
    End Function
    Public ReadOnly Property IsName As Boolean
        Get
            Return K = "w"c OrElse K = "q"c
        End Get
    End Property
End Class

Public Class Stmt
    Public T As List(Of Tok)                  ' a plain statement
    Public Cond As List(Of Tok)               ' IF condition
    Public Body As List(Of Stmt), Alt As List(Of Stmt)
End Class

Public Module TSql
    Public Const NowExpr As String = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')"

    Public Function Lex(sql As String) As List(Of Tok)
        Dim r As New List(Of Tok), i = 0, n = sql.Length
        While i < n
            Dim c = sql(i)
            If Char.IsWhiteSpace(c) Then i += 1 : Continue While
            If c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                While i < n AndAlso sql(i) <> ControlChars.Lf : i += 1 : End While
                Continue While
            End If
            If c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2)
                i = If(e < 0, n, e + 2) : Continue While
            End If
            If (c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sql(i + 1) = "'"c Then i += 1 : c = "'"c
            If c = "'"c OrElse c = "["c OrElse c = """"c Then
                Dim close = If(c = "["c, "]"c, c), sb As New StringBuilder, j = i + 1
                Do
                    If j >= n Then Throw New SqlErr(105, 15, "Unclosed quotation mark after the character string '" & sb.ToString() & "'.")
                    If sql(j) = close Then
                        If j + 1 < n AndAlso sql(j + 1) = close Then sb.Append(close) : j += 2 : Continue Do
                        Exit Do
                    End If
                    sb.Append(sql(j)) : j += 1
                Loop
                r.Add(New Tok(If(c = "'"c, "s"c, "q"c), sb.ToString())) : i = j + 1 : Continue While
            End If
            Dim st = i
            If c = "@"c OrElse Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                i += 1
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse "_@#$".IndexOf(sql(i)) >= 0) : i += 1 : End While
                r.Add(New Tok(If(c = "@"c, "v"c, "w"c), sql.Substring(st, i - st))) : Continue While
            End If
            If Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                i += 1
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                r.Add(New Tok("n"c, sql.Substring(st, i - st))) : Continue While
            End If
            If i + 1 < n AndAlso Array.IndexOf({"<=", ">=", "<>", "!=", "||", "!<", "!>"}, sql.Substring(i, 2)) >= 0 Then
                r.Add(New Tok("o"c, sql.Substring(i, 2))) : i += 2 : Continue While
            End If
            r.Add(New Tok("o"c, c.ToString())) : i += 1
        End While
        Return r
    End Function

    Private ReadOnly Starters As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "USE", "CREATE", "ALTER", "DROP", "INSERT", "UPDATE", "DELETE", "SELECT", "BACKUP", "RESTORE", "DBCC",
        "SET", "IF", "ELSE", "BEGIN", "END", "PRINT", "DECLARE", "EXEC", "EXECUTE", "TRUNCATE", "COMMIT", "ROLLBACK"}

    ' Statements of a batch: split at ";" and where a statement keyword starts a new statement, as
    ' SQL Server reads "USE master ALTER DATABASE ..." as two statements.
    Public Function Split(t As List(Of Tok)) As List(Of List(Of Tok))
        Dim res As New List(Of List(Of Tok)), cur As New List(Of Tok), depth = 0, cases = 0
        Dim flush = Sub()
                        If cur.Count > 0 Then res.Add(cur)
                        cur = New List(Of Tok)
                    End Sub
        For i = 0 To t.Count - 1
            Dim k = t(i)
            If depth = 0 AndAlso k.K = "o"c AndAlso k.T = ";" Then flush() : Continue For
            If depth = 0 AndAlso k.K = "w"c AndAlso cur.Count > 0 AndAlso Starters.Contains(k.T) AndAlso Not Continues(cur, k, cases) Then flush()
            cur.Add(k)
            If k.T = "(" AndAlso k.K = "o"c Then depth += 1
            If k.T = ")" AndAlso k.K = "o"c Then depth -= 1
            If k.Kw("CASE") Then cases += 1
            If k.Kw("END") AndAlso cases > 0 Then
                cases -= 1
            ElseIf cur.Count = 1 AndAlso (k.Kw("END") OrElse k.Kw("ELSE") OrElse
                    (k.Kw("BEGIN") AndAlso Not (i + 1 < t.Count AndAlso (t(i + 1).Kw("TRAN") OrElse t(i + 1).Kw("TRANSACTION"))))) Then
                flush()
            ElseIf cur.Count = 2 AndAlso cur(0).Kw("USE") Then
                flush()
            End If
        Next
        flush()
        Return res
    End Function

    Private Function Continues(cur As List(Of Tok), k As Tok, cases As Integer) As Boolean
        Dim first = cur(0), prev = cur(cur.Count - 1)
        Select Case k.T.ToUpperInvariant()
            Case "END", "ELSE" : Return cases > 0
            Case "SELECT"
                Return prev.Kw("UNION") OrElse prev.Kw("ALL") OrElse prev.Kw("EXCEPT") OrElse prev.Kw("INTERSECT") OrElse prev.Kw("AS") OrElse
                    first.Kw("WITH") OrElse (first.Kw("INSERT") AndAlso Not cur.Exists(Function(x) x.Kw("VALUES")))
            Case "SET" : Return first.Kw("UPDATE") OrElse first.Kw("ALTER")
            Case "UPDATE", "DELETE", "INSERT" : Return prev.Kw("ON") OrElse prev.Kw("FOR")
            Case "ROLLBACK" : Return prev.Kw("WITH")
            Case Else : Return False
        End Select
    End Function

    ' IF / ELSE / BEGIN ... END structure over the split statements.
    Public Function Parse(list As List(Of List(Of Tok))) As List(Of Stmt)
        Dim res As New List(Of Stmt), i = 0
        While i < list.Count
            res.Add(ParseOne(list, i))
        End While
        Return res
    End Function

    Private Function ParseOne(list As List(Of List(Of Tok)), ByRef i As Integer) As Stmt
        Dim t = list(i), s As New Stmt
        i += 1
        If t(0).Kw("IF") Then
            s.Cond = t.GetRange(1, t.Count - 1)
            If i >= list.Count Then Throw New SqlErr(102, 15, "Incorrect syntax near '" & t(t.Count - 1).T & "'.")
            s.Body = New List(Of Stmt) From {ParseOne(list, i)}
            If i < list.Count AndAlso list(i)(0).Kw("ELSE") Then
                i += 1
                s.Alt = New List(Of Stmt) From {ParseOne(list, i)}
            End If
        ElseIf t.Count = 1 AndAlso t(0).Kw("BEGIN") Then
            s.Body = New List(Of Stmt)
            While i < list.Count AndAlso Not (list(i).Count = 1 AndAlso list(i)(0).Kw("END"))
                s.Body.Add(ParseOne(list, i))
            End While
            i += 1
        ElseIf t.Count = 1 AndAlso (t(0).Kw("END") OrElse t(0).Kw("ELSE")) Then
            Throw New SqlErr(156, 15, "Incorrect syntax near the keyword '" & t(0).T.ToUpperInvariant() & "'.")
        Else
            s.T = t
        End If
        Return s
    End Function

    Public Function QName(n As String) As String
        Return If(n.Contains("]"), """" & n.Replace("""", """""") & """", "[" & n & "]")
    End Function

    ' Index of the ")" that closes the "(" at position i.
    Public Function Closing(t As List(Of Tok), i As Integer) As Integer
        Dim d = 0
        For j = i To t.Count - 1
            If t(j).K = "o"c AndAlso t(j).T = "(" Then d += 1
            If t(j).K = "o"c AndAlso t(j).T = ")" Then d -= 1 : If d = 0 Then Return j
        Next
        Throw New SqlErr(102, 15, "Incorrect syntax near '" & t(t.Count - 1).T & "'.")
    End Function

    ' The statement as SQLite text. refs gets the other databases it names, used the parameters
    ' it reads.
    Public Function Translate(t As List(Of Tok), curDb As String, prms As Prms,
                              refs As List(Of String), used As HashSet(Of String)) As String
        Dim o As New List(Of String), depth = 0, ident = False, isCreate = t(0).Kw("CREATE")
        Dim pend As New Stack(Of KeyValuePair(Of Integer, String))   ' (depth, text) added before the ")" closing depth
        Dim i = 0
        While i < t.Count
            Dim k = t(i), nx = If(i + 1 < t.Count, t(i + 1), New Tok("o"c, ""))
            Dim prev = If(i > 0, t(i - 1), New Tok("o"c, ""))
            Select Case k.K
                Case "s"c : o.Add("'" & k.T.Replace("'", "''") & "'")
                Case "n"c : o.Add(k.T)
                Case "v"c : o.Add(VarText(k, prms, used))
                Case "o"c
                    If k.T = "(" Then depth += 1
                    If k.T = ")" Then
                        While pend.Count > 0 AndAlso pend.Peek().Key >= depth
                            o.Add(pend.Pop().Value)
                        End While
                        depth -= 1
                    End If
                    ' The + becomes || only when a string literal sits beside it, so two text
                    ' columns joined with + are added as numbers by SQLite, whereas SQL Server
                    ' concatenates them.
                    o.Add(If(k.T = "+" AndAlso (prev.K = "s"c OrElse nx.K = "s"c), "||", k.T))
                Case Else
                    If i = 0 AndAlso ((k.Kw("INSERT") AndAlso Not nx.Kw("INTO")) OrElse (k.Kw("DELETE") AndAlso Not nx.Kw("FROM"))) Then
                        o.Add(k.T & If(k.Kw("INSERT"), " INTO", " FROM")) : i += 1 : Continue While
                    End If
                    If k.K = "w"c AndAlso nx.T <> "." Then
                        Dim handled = True
                        Select Case k.T.ToUpperInvariant()
                            Case "ISNULL" : o.Add("IFNULL")
                            ' SQLite's LENGTH counts trailing spaces and SQL Server's LEN ignores
                            ' them, so 'ab  ' gives 4 here and 2 there.
                            Case "LEN" : o.Add("LENGTH")
                            Case "CURRENT_TIMESTAMP" : o.Add(NowExpr)
                            Case "GETDATE", "SYSDATETIME", "GETUTCDATE", "NEWID"
                                If nx.T <> "(" Then
                                    handled = False
                                Else
                                    ' NEWID yields 32 lowercase hex digits with no hyphens, unlike
                                    ' SQL Server's uniqueidentifier. SYSDATETIME gets the same
                                    ' millisecond text as GETDATE here, not the finer precision of
                                    ' datetime2.
                                    o.Add(If(k.Kw("NEWID"), "lower(hex(randomblob(16)))", If(k.Kw("GETUTCDATE"), NowExpr.Replace(",'localtime'", ""), NowExpr)))
                                    i = Closing(t, i + 1)
                                End If
                            Case "SCOPE_IDENTITY" : o.Add("last_insert_rowid")
                            Case "TOP"
                                If Not (prev.Kw("SELECT") OrElse prev.Kw("DISTINCT") OrElse prev.Kw("ALL")) Then
                                    handled = False
                                ElseIf nx.T = "(" Then
                                    Dim e = Closing(t, i + 1)
                                    pend.Push(New KeyValuePair(Of Integer, String)(depth, "LIMIT " & Translate(t.GetRange(i + 1, e - i), curDb, prms, refs, used)))
                                    i = e
                                Else
                                    pend.Push(New KeyValuePair(Of Integer, String)(depth, "LIMIT " & If(nx.K = "v"c, VarText(nx, prms, used), nx.T)))
                                    i += 1
                                End If
                                ' PERCENT is dropped, so TOP 10 PERCENT returns at most 10 rows
                                ' rather than SQL Server's ten percent of the rows.
                                If i + 1 < t.Count AndAlso t(i + 1).Kw("PERCENT") Then i += 1
                            Case "CLUSTERED", "NONCLUSTERED"
                            Case "IDENTITY"
                                If nx.T <> "(" OrElse o.Count = 0 Then
                                    handled = False
                                Else
                                    ' The seed and increment inside the parentheses are skipped.
                                    ' SQLite numbers the rows from 1 upward by 1, whatever values
                                    ' SQL Server would have used.
                                    i = Closing(t, i + 1)
                                    o(o.Count - 1) = "INTEGER" : o.Add("PRIMARY KEY AUTOINCREMENT") : ident = True
                                    If i + 2 < t.Count AndAlso t(i + 1).Kw("PRIMARY") AndAlso t(i + 2).Kw("KEY") Then i += 2
                                End If
                            Case "PRIMARY"
                                If ident AndAlso nx.Kw("KEY") Then o.Add("UNIQUE") : i += 1 Else handled = False
                            Case "ON"
                                If isCreate AndAlso nx.IsName AndAlso Same(nx.T, "PRIMARY") Then i += 1 Else handled = False
                            Case "TEXTIMAGE_ON" : i += 1
                            Case "WITH"
                                If nx.T = "(" Then i = Closing(t, i + 1) Else handled = False
                            Case "MAX"
                                If prev.T = "(" AndAlso nx.T = ")" AndAlso o.Count > 0 Then o.RemoveAt(o.Count - 1) : depth -= 1 : i += 1 Else handled = False
                            Case "COLLATE"
                                ' Only case sensitivity carries over. Names containing _CS compare
                                ' as BINARY and all others as NOCASE, which folds only ASCII
                                ' letters. Accent and other collation options are ignored.
                                o.Add("COLLATE " & If(nx.T.ToUpperInvariant().Contains("_CS"), "BINARY", "NOCASE")) : i += 1
                            Case "NOT"
                                If nx.Kw("FOR") Then i += 2 Else handled = False
                            Case "OBJECT_ID"
                                If nx.T = "(" Then
                                    ' Only tables and views in sqlite_master are found, and the id
                                    ' is their rowid. SQL Server's OBJECT_ID also finds
                                    ' procedures, functions and other schema-scoped objects.
                                    o.Add("(SELECT rowid FROM sqlite_master WHERE type IN ('table','view') AND lower(name) = lower(objname")
                                    pend.Push(New KeyValuePair(Of Integer, String)(depth + 1, "))"))
                                Else
                                    handled = False
                                End If
                            Case Else : handled = False
                        End Select
                        If handled Then i += 1 : Continue While
                    End If
                    o.Add(Name(t, i, curDb, refs))
                    ' A text column compares without regard to case, as SQL Server's default collation does.
                    If isCreate AndAlso depth = 1 AndAlso t(1).Kw("TABLE") AndAlso prev.IsName AndAlso Not prev.Kw("CONSTRAINT") AndAlso i >= 2 AndAlso
                            (t(i - 2).T = "(" OrElse t(i - 2).T = ",") AndAlso (k.T.ToUpperInvariant().Contains("CHAR") OrElse k.T.ToUpperInvariant().Contains("TEXT")) Then
                        Dim j = i
                        If j + 1 < t.Count AndAlso t(j + 1).T = "(" Then
                            j = Closing(t, j + 1)
                            If Not t(i + 2).Kw("MAX") Then o.Add(String.Join(" ", t.GetRange(i + 1, j - i).Select(Function(x) x.T)))
                        End If
                        If Not (j + 1 < t.Count AndAlso t(j + 1).Kw("COLLATE")) Then o.Add("COLLATE NOCASE")
                        i = j
                    End If
            End Select
            i += 1
        End While
        While pend.Count > 0
            o.Add(pend.Pop().Value)
        End While
        Return String.Join(" ", o)
    End Function

    ' A name, dotted or not: dbo. goes, db.dbo.t becomes [db].t (the other database attached),
    ' sys.x and sysdatabases read the catalog tables. i moves to the name's last part.
    Private Function Name(t As List(Of Tok), ByRef i As Integer, curDb As String, refs As List(Of String)) As String
        Dim raw As New List(Of String) From {t(i).T}, outp As New List(Of String) From {If(t(i).K = "q"c, QName(t(i).T), t(i).T)}
        While i + 2 < t.Count AndAlso t(i + 1).K = "o"c AndAlso t(i + 1).T = "."
            Dim nx = t(i + 2)
            If nx.IsName OrElse nx.T = "*" Then
                raw.Add(nx.T) : outp.Add(If(nx.K = "q"c, QName(nx.T), nx.T)) : i += 2
            ElseIf nx.T = "." Then
                raw.Add("") : outp.Add("") : i += 1
            Else
                Exit While
            End If
        End While
        Dim low = raw.Select(Function(x) x.ToLowerInvariant()).ToList()
        If raw.Count >= 3 AndAlso low(1) = "sys" Then
            Return "sys." & String.Join(".", outp.Skip(2))
        ElseIf raw.Count >= 3 AndAlso (low(1) = "dbo" OrElse low(1) = "") Then
            If low(2) = "sysdatabases" Then Return "sys.sysdatabases"
            If Same(raw(0), curDb) Then Return String.Join(".", outp.Skip(2))
            refs.Add(raw(0))
            Return QName(raw(0)) & "." & String.Join(".", outp.Skip(2))
        ElseIf raw.Count >= 2 AndAlso low(0) = "dbo" Then
            If low(1) = "sysdatabases" Then Return "sys.sysdatabases"
            Return String.Join(".", outp.Skip(1))
        ElseIf raw.Count = 1 AndAlso low(0) = "sysdatabases" Then
            Return "sys.sysdatabases"
        End If
        Return String.Join(".", outp)
    End Function

    Private Function VarText(k As Tok, prms As Prms, used As HashSet(Of String)) As String
        Select Case k.T.ToUpperInvariant()
            Case "@@VERSION" : Return "'Microsoft SQL Server 2019 (RTM) - 15.0.2000.5 (X64) (stand-in over SQLite ' || sqlite_version() || ')'"
            Case "@@SERVERNAME" : Return "'" & Engine.ServerName & "'"
            Case "@@SPID" : Return Engine.CurrentSpid.ToString()
            ' changes() counts only rows altered by INSERT, UPDATE or DELETE, whereas SQL Server's
            ' @@ROWCOUNT also counts the rows a SELECT returned.
            Case "@@ROWCOUNT" : Return "changes()"
            Case "@@IDENTITY" : Return "last_insert_rowid()"
            ' Both are fixed at 0, where SQL Server reports the open transaction depth and the
            ' last statement's error number.
            Case "@@TRANCOUNT", "@@ERROR" : Return "0"
        End Select
        For Each key In prms.Keys
            If Same(key, k.T) Then used.Add(key) : Return key
        Next
        Throw New SqlErr(137, 15, "Must declare the scalar variable """ & k.T & """.")
    End Function
End Module
