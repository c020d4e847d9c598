Imports System.Data.SqlClient
Imports System.Reflection
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo

''' <summary>What the jobs rest on in the server: SMO's calls and the program's own queries.</summary>
Public Class ServerTests
    ''' <summary>
    ''' Signs in as sa with SQL authentication, and a Nothing password means Env.Password. Connect
    ''' is called at once, so a wrong password throws here rather than on the first command.
    ''' </summary>
    Private Shared Function Connect(Optional ByVal password As String = Nothing) As Server
        Dim connection As New ServerConnection(Env.Server) With {.LoginSecure = False, .Login = "sa", .Password = If(password, Env.Password)}
        connection.Connect()
        Return New Server(connection)
    End Function

    Private Shared Function BackupTo(ByVal server As Server, ByVal database As String, ByVal file As String, ByVal action As BackupActionType) As Backup
        ' Initialize overwrites any backup sets already in the file, so reusing a name, as the log
        ' test does with full.bak, keeps a single set. Checksum writes checksums that verification
        ' can test.
        Dim backup As New Backup With {.Database = database, .Action = action, .Initialize = True, .Checksum = True}
        backup.Devices.AddDevice(file, DeviceType.File)
        backup.SqlBackup(server)
        Return backup
    End Function

    Private Shared Function Verify(ByVal server As Server, ByVal file As String) As Boolean
        Dim restore As New Restore
        restore.Devices.AddDevice(file, DeviceType.File)
        ' The asserts below expect SqlVerify to return False, not to throw, for a damaged or
        ' missing file.
        Return restore.SqlVerify(server)
    End Function

    <Fact>
    Public Sub BackupIsRecordedAndVerifiesUntilDamaged()
        Dim env As New Env
        Dim database As String = Env.NewDatabase()
        Dim server As Server = Connect()
        Dim file As String = env.Folder("bak") & "\" & database & ".bak"
        ' Two seconds on either side allow for rounding of the recorded time.
        Dim before As Date = Now.AddSeconds(-2)
        BackupTo(server, database, file, BackupActionType.Database)

        ' This call passes the database name in brackets for FULL. The TRAN call passes it bare
        ' and expects "None !", because no log backup was made.
        Dim last As Date = Date.Parse(Utilities.getLastBackupStatus(Env.ConnectionString("master"), "[" & database & "]", "FULL"))
        Assert.InRange(last, before, Now.AddSeconds(2))
        Assert.Equal("None !", Utilities.getLastBackupStatus(Env.ConnectionString("master"), database, "TRAN"))
        Assert.True(Verify(server, file))

        Dim bytes As Byte() = IO.File.ReadAllBytes(file.Replace("\", "/"))
        ' Flips every bit of the middle byte, so &H3C becomes &HC3, and the file no longer matches
        ' what the backup wrote.
        bytes(bytes.Length \ 2) = CByte(bytes(bytes.Length \ 2) Xor &HFF)
        IO.File.WriteAllBytes(file.Replace("\", "/"), bytes)
        Assert.False(Verify(server, file))
        Assert.False(Verify(server, file & ".missing"))
    End Sub

    <Fact>
    Public Sub WrongPasswordGivesTheLoginError()
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Connect("wrong"))
        Assert.Contains("Login failed for user 'sa'", ex.Message)
    End Sub

    <Fact>
    Public Sub LogBackupNeedsFullRecovery()
        Dim env As New Env
        Dim database As String = Env.NewDatabase()
        Dim server As Server = Connect()
        Dim folder As String = env.Folder("bak")
        BackupTo(server, database, folder & "\full.bak", BackupActionType.Database)
        ' In SIMPLE recovery SQL Server refuses a log backup with error 4208. SMO wraps the
        ' SqlException, so the number is read from InnerException.
        Env.Sql("master", "ALTER DATABASE [" & database & "] SET RECOVERY SIMPLE")
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() BackupTo(server, database, folder & "\log.bak", BackupActionType.Log))
        Assert.Equal(4208, CType(ex.InnerException, SqlException).Number)

        ' Back in FULL recovery the log chain starts again with a full backup.
        Env.Sql("master", "ALTER DATABASE [" & database & "] SET RECOVERY FULL")
        ex = Assert.ThrowsAny(Of Exception)(Sub() BackupTo(server, database, folder & "\log.bak", BackupActionType.Log))
        Assert.Equal(4214, CType(ex.InnerException, SqlException).Number)
        ' After the new full backup, the log backup succeeds and verifies.
        BackupTo(server, database, folder & "\full.bak", BackupActionType.Database)
        BackupTo(server, database, folder & "\log.bak", BackupActionType.Log)
        Assert.True(Verify(server, folder & "\log.bak"))
    End Sub

    <Fact>
    Public Sub OfflineAndOnlineAreSeenByCheckDbStatus()
        Dim database As String = Env.NewDatabase()
        ' checkDbStatus is private and shared in FormMain, so it is reached by reflection and
        ' invoked with no instance.
        Dim checkDbStatus As MethodInfo = GetType(FormMain).GetMethod("checkDbStatus", BindingFlags.NonPublic Or BindingFlags.Static)
        Using connection As New SqlConnection(Env.ConnectionString("master"))
            connection.Open()
            Dim command As New SqlCommand With {.Connection = connection}
            ' It is given a command on an open master connection and a bare database name, and
            ' returns the database's state as text.
            Assert.Equal("ONLINE", checkDbStatus.Invoke(Nothing, {command, database}))
            command.CommandText = "USE master ALTER DATABASE [" & database & "] SET OFFLINE WITH ROLLBACK IMMEDIATE"
            command.ExecuteNonQuery()
            Assert.Equal("OFFLINE", checkDbStatus.Invoke(Nothing, {command, database}))
            Dim ex = Assert.ThrowsAny(Of SqlException)(Sub() Env.Sql("master", "USE [" & database & "] SELECT COUNT(*) FROM Items"))
            ' Error 942 is what SQL Server raises when a query tries to open a database that is
            ' offline.
            Assert.Equal(942, ex.Number)
            command.CommandText = "USE master ALTER DATABASE [" & database & "] SET ONLINE WITH ROLLBACK IMMEDIATE"
            command.ExecuteNonQuery()
            Assert.Equal("ONLINE", checkDbStatus.Invoke(Nothing, {command, database}))
            ' An unknown database name yields an empty string, not an error.
            Assert.Equal("", checkDbStatus.Invoke(Nothing, {command, "nosuchdb"}))
        End Using
        ' The two rows are still there once the database is back online.
        Assert.Equal(2, Env.Sql(database, "SELECT COUNT(*) FROM Items"))
    End Sub
End Class
