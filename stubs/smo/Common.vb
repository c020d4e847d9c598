' Stands in for Microsoft's SQL Server Management Objects (SMO) for this project's runs and tests:
' the connection part (Microsoft.SqlServer.Management.Common).
Imports System
Imports System.Data.SqlClient
Imports System.Linq

Namespace Microsoft.SqlServer.Management.Common

    ''' <summary>The instance and login that Server sends its T-SQL to.</summary>
    Public Class ServerConnection
        Private _open As SqlConnection

        Public Property ServerInstance As String
        Public Property LoginSecure As Boolean = True
        Public Property Login As String = ""
        Public Property Password As String = ""
        ''' <summary>Seconds; 0 or less leaves the client's default.</summary>
        Public Property ConnectTimeout As Integer = 15
        ''' <summary>Seconds a statement may run; 0 means no limit.</summary>
        Public Property StatementTimeout As Integer = 600

        Public Sub New()
        End Sub

        Public Sub New(ByVal serverInstance As String)
            Me.ServerInstance = serverInstance
        End Sub

        Public ReadOnly Property ConnectionString As String
            Get
                Dim s As String = "Data Source=" & Quote(ServerInstance) & ";Initial Catalog=master;"
                If LoginSecure Then
                    s &= "Integrated Security=True;"
                Else
                    s &= "User ID=" & Quote(Login) & ";Password=" & Quote(Password) & ";"
                End If
                If ConnectTimeout > 0 Then s &= "Connect Timeout=" & ConnectTimeout & ";"
                Return s
            End Get
        End Property

        ''' <summary>Opens a connection kept until Disconnect; a failure throws ConnectionFailureException.</summary>
        Public Sub Connect()
            If _open Is Nothing Then _open = Open()
        End Sub

        Public Sub Disconnect()
            If _open IsNot Nothing Then _open.Dispose()
            _open = Nothing
        End Sub

        ''' <summary>A new open connection to master; the caller disposes it.</summary>
        Friend Function Open() As SqlConnection
            Dim conn As New SqlConnection(ConnectionString)
            Try
                conn.Open()
            Catch ex As Exception
                conn.Dispose()
                ' The server's own text (for example a failed login) is the message, each line once:
                ' the client repeats the lines of an error it met again.
                Dim lines() As String = ex.Message.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Throw New ConnectionFailureException(String.Join(Environment.NewLine, lines.Distinct()), ex)
            End Try
            Return conn
        End Function

        Friend Function NewCommand(ByVal conn As SqlConnection, ByVal sql As String) As SqlCommand
            Dim cmd As New SqlCommand(sql, conn)
            cmd.CommandTimeout = Math.Max(StatementTimeout, 0)
            Return cmd
        End Function

        ' A value with a separator or quote goes in double quotes, as connection strings allow.
        Private Shared Function Quote(ByVal value As String) As String
            If value Is Nothing Then Return ""
            If value.IndexOfAny(New Char() {";"c, "'"c, """"c, "="c}) < 0 AndAlso value.Trim() = value Then Return value
            Return """" & value.Replace("""", """""") & """"
        End Function
    End Class

    ''' <summary>Thrown when the instance cannot be reached or refuses the login.</summary>
    Public Class ConnectionFailureException
        Inherits Exception

        Public Sub New(ByVal message As String, ByVal inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>A message from the server; named by the program's completion handler.</summary>
    Public Class ServerMessageEventArgs
        Inherits EventArgs
    End Class

End Namespace
