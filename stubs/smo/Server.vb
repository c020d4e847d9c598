' Stands in for Microsoft's SQL Server Management Objects (SMO) for this project's runs and tests:
' the server, its databases and the exceptions (Microsoft.SqlServer.Management.Smo).
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports Microsoft.SqlServer.Management.Common

Namespace Microsoft.SqlServer.Management.Smo

    Public Class Server
        Private _databases As DatabaseCollection

        Public Sub New(ByVal connection As ServerConnection)
            ConnectionContext = connection
        End Sub

        Friend ReadOnly Property ConnectionContext As ServerConnection

        Public ReadOnly Property Databases As DatabaseCollection
            Get
                If _databases Is Nothing Then _databases = New DatabaseCollection(Me)
                Return _databases
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return ConnectionContext.ServerInstance
        End Function

        ''' <summary>Runs one statement; a failure throws FailedOperationException holding the server's exception.</summary>
        Friend Sub Execute(ByVal operation As String, ByVal sql As String)
            Try
                Using conn As SqlConnection = ConnectionContext.Open()
                    ConnectionContext.NewCommand(conn, sql).ExecuteNonQuery()
                End Using
            Catch ex As Exception
                Throw Failed(operation, ex)
            End Try
        End Sub

        ''' <summary>False when the server answers the statement with an error; other failures as for Execute.</summary>
        Friend Function TryExecute(ByVal operation As String, ByVal sql As String) As Boolean
            Try
                Using conn As SqlConnection = ConnectionContext.Open()
                    Try
                        ConnectionContext.NewCommand(conn, sql).ExecuteNonQuery()
                    Catch ex As SqlException
                        Return False
                    End Try
                End Using
            Catch ex As Exception
                Throw Failed(operation, ex)
            End Try
            Return True
        End Function

        ''' <summary>The first row of a query, or Nothing; failures as for Execute.</summary>
        Friend Function QueryRow(ByVal operation As String, ByVal sql As String) As Object()
            Try
                Using conn As SqlConnection = ConnectionContext.Open()
                    Using reader As SqlDataReader = ConnectionContext.NewCommand(conn, sql).ExecuteReader()
                        If Not reader.Read() Then Return Nothing
                        Dim row(reader.FieldCount - 1) As Object
                        reader.GetValues(row)
                        Return row
                    End Using
                End Using
            Catch ex As Exception
                Throw Failed(operation, ex)
            End Try
        End Function

        ' The inner exception is the server's (or the client's) own, not the connection wrapper.
        Friend Function Failed(ByVal operation As String, ByVal ex As Exception) As FailedOperationException
            If TypeOf ex Is ConnectionFailureException AndAlso ex.InnerException IsNot Nothing Then ex = ex.InnerException
            Return New FailedOperationException(operation & " failed for Server '" & ToString() & "'.", ex)
        End Function

        Friend Shared Function Bracket(ByVal name As String) As String
            Return "[" & name.Replace("]", "]]") & "]"
        End Function

        Friend Shared Function Literal(ByVal text As String) As String
            Return "N'" & text.Replace("'", "''") & "'"
        End Function
    End Class

    ''' <summary>The server's databases, read from sys.databases on first use.</summary>
    Public Class DatabaseCollection
        Implements IEnumerable(Of Database)

        Private ReadOnly _server As Server
        Private _list As List(Of Database)

        Friend Sub New(ByVal server As Server)
            _server = server
        End Sub

        Private ReadOnly Property List As List(Of Database)
            Get
                If _list Is Nothing Then
                    Dim names As New List(Of Database)
                    Dim conn As SqlConnection = _server.ConnectionContext.Open()
                    Try
                        Using reader As SqlDataReader = _server.ConnectionContext.NewCommand(conn, "SELECT name FROM sys.databases ORDER BY name").ExecuteReader()
                            While reader.Read()
                                names.Add(New Database(_server, reader.GetString(0)))
                            End While
                        End Using
                    Catch ex As SqlException
                        Throw New FailedOperationException(ex.Message, ex)
                    Finally
                        conn.Dispose()
                    End Try
                    _list = names
                End If
                Return _list
            End Get
        End Property

        ''' <summary>The database of that name (case ignored), or Nothing.</summary>
        Default Public ReadOnly Property Item(ByVal name As String) As Database
            Get
                ' The list is read once per collection and this stub has no Refresh, unlike SMO's
                ' collections, so databases created or dropped afterwards stay unseen through the
                ' same Server.
                Return List.Find(Function(d) String.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Database) Implements IEnumerable(Of Database).GetEnumerator
            Return List.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Database
        Private ReadOnly _server As Server
        Private _dataKB As Double = -1

        Friend Sub New(ByVal server As Server, ByVal name As String)
            _server = server
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String

        ''' <summary>"[Name]"; the program strips the brackets and stores this text in its settings.</summary>
        Public Overrides Function ToString() As String
            Return "[" & Name & "]"
        End Function

        ''' <summary>KB in the data files (their whole allocated size).</summary>
        Public ReadOnly Property DataSpaceUsage As Double
            Get
                ' The size is read once and kept until Shrink runs on this same object, whereas
                ' SMO's DataSpaceUsage reports the space that data occupies rather than the files'
                ' whole allocated size.
                If _dataKB < 0 Then
                    Dim row() As Object = _server.QueryRow("Read sizes of database '" & Name & "'",
                        "SELECT SUM(CASE WHEN type_desc = 'ROWS' THEN size ELSE 0 END), SUM(CASE WHEN type_desc = 'LOG' THEN size ELSE 0 END) FROM sys.master_files WHERE database_id = DB_ID(" & Server.Literal(Name) & ")")
                    ' size counts 8 KB pages; a database without files gives NULL.
                    _dataKB = If(row Is Nothing OrElse IsDBNull(row(0)), 0, Convert.ToDouble(row(0)) * 8)
                End If
                Return _dataKB
            End Get
        End Property

        ''' <summary>Always 0: index pages are counted in DataSpaceUsage.</summary>
        Public ReadOnly Property IndexSpaceUsage As Double
            Get
                Return 0
            End Get
        End Property

        ''' <summary>Always 0: free space inside the files is not known here.</summary>
        Public ReadOnly Property SpaceAvailable As Double
            Get
                Return 0
            End Get
        End Property

        Public Sub Shrink(ByVal percentFreeSpace As Integer, ByVal method As ShrinkMethod)
            Dim sql As String = "DBCC SHRINKDATABASE (" & Server.Literal(Name) & ", " & percentFreeSpace
            If method = ShrinkMethod.TruncateOnly Then sql &= ", TRUNCATEONLY"
            _server.Execute("Shrink database '" & Name & "'", sql & ")")
            _dataKB = -1
        End Sub
    End Class

    ''' <summary>
    ''' SMO's ShrinkMethod also has NoTruncate (1) and EmptyFile (3); this stub defines only Default
    ''' and TruncateOnly, so Shrink can send only these two forms of DBCC SHRINKDATABASE.
    ''' </summary>
    Public Enum ShrinkMethod
        [Default] = 0
        TruncateOnly = 2
    End Enum

    ''' <summary>Thrown by a failed operation; InnerException is the server's exception.</summary>
    Public Class FailedOperationException
        Inherits Exception

        Public Sub New(ByVal message As String, ByVal inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

End Namespace
