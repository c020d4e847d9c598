' Stand-in for Microsoft SQL Server, written for this project's tests: SQL Server's catalog
' functions (DB_NAME, DB_ID, DATABASEPROPERTYEX, the name part of OBJECT_ID) as SQLite functions.
Imports Mono.Data.Sqlite

<SqliteFunction(Name:="db_name", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Public Class FnDbName
    Inherits SqliteFunction
    Public Overrides Function Invoke(a() As Object) As Object
        If a.Length = 0 Then Return Engine.CurrentDb
        If a(0) Is Nothing OrElse TypeOf a(0) Is DBNull Then Return DBNull.Value
        Dim d = Engine.Dbs.FirstOrDefault(Function(x) x.Id.ToString() = Convert.ToString(a(0), Engine.Inv))
        Return If(d Is Nothing, CObj(DBNull.Value), d.Name)
    End Function
End Class

<SqliteFunction(Name:="db_id", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Public Class FnDbId
    Inherits SqliteFunction
    Public Overrides Function Invoke(a() As Object) As Object
        Dim d = Engine.FindDb(If(a.Length = 0, Engine.CurrentDb, Convert.ToString(a(0), Engine.Inv)))
        Return If(d Is Nothing, CObj(DBNull.Value), d.Id)
    End Function
End Class

<SqliteFunction(Name:="databasepropertyex", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class FnDbProperty
    Inherits SqliteFunction
    Public Overrides Function Invoke(a() As Object) As Object
        Dim d = Engine.FindDb(Convert.ToString(a(0), Engine.Inv))
        If d Is Nothing Then Return DBNull.Value
        Select Case Convert.ToString(a(1), Engine.Inv).ToUpperInvariant()
            Case "STATUS" : Return d.State
            Case "RECOVERY" : Return d.Recovery
            Case "COLLATION" : Return "SQL_Latin1_General_CP1_CI_AS"
            Case "USERACCESS" : Return "MULTI_USER"
            Case "UPDATEABILITY" : Return "READ_WRITE"
            Case Else : Return DBNull.Value
        End Select
    End Function
End Class

' OBJECT_ID('dbo.[T]') looks the table up in sqlite_master by its bare name.
<SqliteFunction(Name:="objname", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Public Class FnObjName
    Inherits SqliteFunction
    Public Overrides Function Invoke(a() As Object) As Object
        If a.Length = 0 OrElse a(0) Is Nothing OrElse TypeOf a(0) Is DBNull Then Return DBNull.Value
        Dim n = Convert.ToString(a(0), Engine.Inv).Split("."c).Last()
        Return n.Trim("["c, "]"c, """"c)
    End Function
End Class
