Imports System.Data.SqlClient

Namespace DataAccess
    Public Class DataBase
        ''' <summary>
        ''' Runs the command on the given connection and returns its first result set. The adapter
        ''' opens and closes the connection when it is closed.
        ''' </summary>
        Public Function ExecuteDatatable(ByVal connection As SqlConnection, ByVal commandType As CommandType, ByVal commandText As String) As DataTable
            Dim table As New DataTable
            Using command As New SqlCommand(commandText, connection)
                command.CommandType = commandType
                Using adapter As New SqlDataAdapter(command)
                    adapter.Fill(table)
                End Using
            End Using
            Return table
        End Function
    End Class
End Namespace
