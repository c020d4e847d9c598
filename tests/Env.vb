Imports System.Data.SqlClient

''' <summary>
''' Per-test setup: a settings folder and backup folders of the test's own, a database of its own
''' on the SQL Server stand-in that tests/run started, and the host stand-ins where the program
''' looks for them.
''' </summary>
Public Class Env
    Public Shared ReadOnly Server As String = If(Environment.GetEnvironmentVariable("TEST_SQL_SERVER"), ".\TESTSQL")
    Public Shared ReadOnly Password As String = If(Environment.GetEnvironmentVariable("TEST_SQL_PASSWORD"), "Test_Passw0rd")
    Public Shared ReadOnly Repo As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(New Uri(GetType(Env).Assembly.CodeBase).LocalPath), "..", "..", "..", ".."))
    Public Shared ReadOnly StubBin As String = Path.Combine(Repo, "stubs", "bin")
    Public ReadOnly Root As String

    Public Sub New()
        Root = Path.Combine(Path.GetTempPath(), "backup-test-" & Guid.NewGuid().ToString("N").Substring(0, 10))
        Directory.CreateDirectory(Root)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Root, "data"))
        File.Copy(Path.Combine(StubBin, "Restore.SQL.Server.exe"), Path.Combine(Application.StartupPath, "Restore.SQL.Server.exe"), True)
        File.Copy(Path.Combine(StubBin, "SmartSchedule.exe"), Path.Combine(Application.StartupPath, "..", "SmartSchedule.exe"), True)
    End Sub

    ''' <summary>The program's settings folder (LocalUserAppDataPath) for this test.</summary>
    Public ReadOnly Property Settings As String
        Get
            Return Application.LocalUserAppDataPath
        End Get
    End Property

    ''' <summary>A new folder under the test's root.</summary>
    Public Function Folder(ByVal name As String) As String
        Return Directory.CreateDirectory(Path.Combine(Root, name)).FullName
    End Function

    Public Shared Function ConnectionString(ByVal database As String, Optional ByVal password As String = Nothing) As String
        Return "Server=" & Server & ";User ID=sa;Password=" & If(password, Env.Password) & ";Database=" & database & ";Pooling=false"
    End Function

    ''' <summary>Runs T-SQL batches (split on GO lines) and gives the first value of the last.</summary>
    Public Shared Function Sql(ByVal database As String, ByVal script As String) As Object
        Dim result As Object = Nothing
        Using connection As New SqlConnection(ConnectionString(database))
            connection.Open()
            For Each batch In System.Text.RegularExpressions.Regex.Split(script, "^\s*GO\s*$", System.Text.RegularExpressions.RegexOptions.Multiline)
                If batch.Trim = "" Then Continue For
                Using command As New SqlCommand(batch, connection)
                    result = command.ExecuteScalar()
                End Using
            Next
        End Using
        Return result
    End Function

    ''' <summary>A new database with a table of rows, and the program's schema when asked.</summary>
    Public Shared Function NewDatabase(Optional ByVal withSchema As Boolean = False) As String
        Dim name As String = "db" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Sql("master", "CREATE DATABASE [" & name & "]")
        Sql(name, "CREATE TABLE Items (Id INT PRIMARY KEY, Name NVARCHAR(50))" & vbLf & "GO" & vbLf & "INSERT INTO Items VALUES (1, 'one'), (2, 'two')")
        If withSchema Then Sql(name, File.ReadAllText(Path.Combine(Repo, "src", "Schema.sql")))
        Return name
    End Function

    ''' <summary>Starts FormMain the way the program does, with the driver answering its windows.</summary>
    Public Shared Sub Start(ByVal driver As Driver, ParamArray ByVal args As String())
        driver.Run(Sub() FormMain.Main(args))
    End Sub

    ''' <summary>The -MANUAL arguments for the given databases, connected as sa.</summary>
    Public Shared Function Manual(ByVal switch As String, ByVal ParamArray databases As String()) As String()
        Return New String() {switch, "server:" & Server, "db:" & String.Join(",", databases), "uid:sa", "pwd:" & Password}
    End Function
End Class
