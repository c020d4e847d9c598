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
        ' Each run of the program is a process of its own: the switches it keeps in shared fields start anew.
        For Each name As String In {"_isManualOff", "_testing"}
            GetType(FormMain).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, False)
        Next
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

    ''' <summary>The one file in the folder that the pattern names.</summary>
    Public Shared Function OnlyFile(ByVal folder As String, ByVal pattern As String) As String
        Return Assert.Single(Directory.GetFiles(folder, pattern))
    End Function

    ''' <summary>A mail server for the test on a free port below 10000 (Email Setup's limit).</summary>
    Public Shared Function StartSmtp() As netDumbster.smtp.SimpleSmtpServer
        Static nextPort As Integer = 9000
        nextPort += 1
        Return netDumbster.smtp.SimpleSmtpServer.Start(nextPort)
    End Function

    ''' <summary>The -MANUAL arguments for the given databases, connected as sa.</summary>
    Public Shared Function Manual(ByVal switch As String, ByVal ParamArray databases As String()) As String()
        Return New String() {switch, "server:" & Server, "db:" & String.Join(",", databases), "uid:sa", "pwd:" & Password}
    End Function
End Class

''' <summary>Steps on the main window that several tests take.</summary>
Public Module Steps
    ''' <summary>Connects through the login dialog that the Connect button (or schedule mode) opens.</summary>
    Public Sub AnswerLogin(ByVal driver As Driver, Optional ByVal password As String = Nothing)
        driver.OnForm(Of LoginForm)(Sub(login)
                                        login.TextBoxServer.Text = Env.Server
                                        login.CheckBox1.Checked = False
                                        login.TextBoxUserName.Text = "sa"
                                        login.TextBoxPassword.Text = If(password, Env.Password)
                                        login.OK.PerformClick()
                                    End Sub)
    End Sub

    Public Sub Check(ByVal main As FormMain, ByVal database As String)
        For i As Integer = 0 To main.CheckedListBoxDataBases.Items.Count - 1
            If main.CheckedListBoxDataBases.Items(i).ToString = "[" & database & "]" Then main.CheckedListBoxDataBases.SetItemChecked(i, True)
        Next
    End Sub

    ''' <summary>
    ''' Saves the full schedule settings in the window's schedule mode (which also writes the
    ''' transaction settings, with Tran for Full in the folders).
    ''' </summary>
    Public Sub SaveScheduleInWindow(ByVal database As String, ByVal folder As String, ByVal mirror As String)
        Dim driver As New Driver
        AnswerLogin(driver)
        driver.Answer = Function(text) If(text.StartsWith("It is recommended"), DialogResult.No, DialogResult.Yes)
        driver.OnForm(Of FormMain)(Sub(main)
                                       main.radioSchedule.Checked = True
                                       Assert.Equal("Disconnect", main.ButtonSourceConnect.Text)
                                       main.TextBoxFolder.Text = folder
                                       main.TextBoxMirrorFolder.Text = mirror
                                       Check(main, database)
                                       main.ButtonSave.PerformClick()
                                       Assert.False(main.ButtonSave.Enabled, driver.Shown())
                                       main.Close()
                                   End Sub)
        Env.Start(driver)
    End Sub
End Module
