''' <summary>The backup jobs: manual online and offline, and the scheduled -FULL and -TRAN runs.</summary>
Public Class BackupTests
    ''' <summary>What 7za lists in an archive.</summary>
    Private Shared Function ListArchive(ByVal archive As String) As String
        ' Runs 7za's list command with the archive password and the quoted path, and returns
        ' everything it printed. Standard output is redirected, so it must be read to the end
        ' before WaitForExit: a long listing could otherwise fill the pipe and leave both
        ' processes waiting on each other.
        Dim info As New ProcessStartInfo("7za", "l -pARCHIVE_PASSWORD """ & archive & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>
    ''' Reads the database's state (for example ONLINE or OFFLINE) through master, so it works even
    ''' while the database itself can't be opened. The name is spliced into the string literal;
    ''' NewDatabase names are "db" plus eight hex characters.
    ''' </summary>
    Private Shared Function Status(ByVal database As String) As String
        Return CStr(Env.Sql("master", "SELECT DATABASEPROPERTYEX('" & database & "', 'Status')"))
    End Function

    <Fact>
    Public Sub ManualOnlineBackupCompressesAndCopiesToLatestAndMirror()
        Dim env As New Env
        Dim database As String = Env.NewDatabase(True)
        Dim folder As String = env.Folder("Backup/Manual")
        Dim mirror As String = env.Folder("Mirror/Manual")
        Dim driver As New Driver
        driver.OnForm(Of FormMain)(Sub(main)
                                       main.TextBoxFolder.Text = folder
                                       main.TextBoxMirrorFolder.Text = mirror
                                       main.chkZipCompress.Checked = True
                                       main.buttonMBackup.PerformClick()
                                   End Sub)
        ' Env.Manual gives {switch, server:, db:, uid:sa, pwd:}, so the window opens already
        ' connected with this database checked.
        Env.Start(driver, Env.Manual("-MANUAL", database))

        ' OnlyFile asserts that exactly one backup matches. Because the run compressed, this also
        ' shows that the plain .bak stays beside its archive.
        Dim bak As String = Path.GetFileName(Env.OnlyFile(folder, database & "-*-CP-Full.bak"))
        ' The archive takes the backup's name with only the extension changed, for example
        ' "dbX-...-CP-Full.bak" becomes "dbX-...-CP-Full.7z".
        Dim archive As String = bak.Replace(".bak", ".7z")
        Assert.Contains(bak, ListArchive(Path.Combine(folder, archive)))
        ' VERIFYONLY raises a SqlException if the file is not a readable backup set, so this call
        ' is itself an assertion.
        Env.Sql("master", "RESTORE VERIFYONLY FROM DISK = N'" & Path.Combine(folder, bak) & "'")
        ' The mirror and Latest copies can appear after the window reports success, so the driver
        ' keeps answering windows while it polls. The messages shown so far become the failure
        ' text.
        Assert.True(driver.WaitFor(Function() File.Exists(Path.Combine(mirror, archive)) AndAlso File.Exists(Path.Combine(folder, "Latest", archive)) AndAlso File.Exists(Path.Combine(mirror, "Latest", archive))), driver.Shown())
        Assert.Contains("Manual backup successfully done", driver.Shown())
        Assert.Contains("Manual backup Database [" & database & "]", File.ReadAllText(Path.Combine(Application.StartupPath, "BackupLog", "HISTORY_LOG_Manual.log")))
        ' The folder used is written back into the database's ConfigSub settings. The
        ' connected-start test reads the same row to prefill the folder box.
        Assert.Equal(folder, Env.Sql(database, "SELECT AnyValue FROM ConfigSub WHERE ConfigMastId = '#CM761' AND ConfigCode = '1'"))
    End Sub

    <Fact>
    Public Sub ManualBackupOfTenDatabasesWithEveryStepCompletes()
        Dim env As New Env
        Dim databases As String() = Enumerable.Range(0, 10).Select(Function(i) Env.NewDatabase(i = 9)).ToArray
        Dim folder As String = env.Folder("Backup/Manual")
        ' Only the second mirror folder is set.
        Dim mirror As String = env.Folder("Mirror2/Manual")
        Dim driver As New Driver
        driver.OnForm(Of FormMain)(Sub(main)
                                       main.TextBoxFolder.Text = folder
                                       ' The first mirror is cleared, so every copy in the mirror
                                       ' folder below must have come through the second mirror
                                       ' box.
                                       main.TextBoxMirrorFolder.Text = ""
                                       main.TextBoxMirrorFolder1.Text = mirror
                                       main.chkZipCompress.Checked = True
                                       main.CheckBoxVerify.Checked = True
                                       main.buttonMBackup.PerformClick()
                                   End Sub)
        Env.Start(driver, Env.Manual("-MANUAL", databases))
        Assert.Contains("Manual backup successfully done", driver.Shown())
        ' Exactly ten archives means one per database, none skipped and none doubled.
        Assert.Equal(10, Directory.GetFiles(folder, "*-CP-Full.7z").Length)
        Assert.True(driver.WaitFor(Function() Directory.GetFiles(mirror, "*-CP-Full.7z").Length = 10), driver.Shown())
    End Sub

    <Fact>
    Public Sub OfflineBackupCopiesTheDataFileAndBringsTheDatabaseBack()
        Dim env As New Env
        Dim database As String = Env.NewDatabase(True)
        Dim folder As String = env.Folder("Backup/MDF_Backup")
        Dim mirror As String = env.Folder("Mirror/MDF_Backup")
        Dim driver As New Driver
        driver.OnForm(Of FormMain)(Sub(main)
                                       ' -MANUALOFF has to open the window with offline mode
                                       ' already selected.
                                       Assert.True(main.radioOffline.Checked)
                                       main.TextBoxFolder.Text = folder
                                       main.TextBoxMirrorFolder.Text = mirror
                                       main.TextBoxMirrorFolder1.Text = ""
                                       main.chkZipCompress.Checked = False
                                       main.buttonOffline.PerformClick()
                                   End Sub)
        Env.Start(driver, Env.Manual("-MANUALOFF", database))

        Dim copy As String = Env.OnlyFile(folder, database & "-*-Offline-Full.mdf")
        Assert.True(driver.WaitFor(Function() File.Exists(Path.Combine(mirror, Path.GetFileName(copy)))), driver.Shown())
        Assert.Contains("Offline Copy MDF database done successfully", driver.Shown())
        Assert.Equal("ONLINE", Status(database))
        ' NewDatabase inserted two rows into Items, so a count of 2 shows the copy left the data
        ' intact across the offline and online switch.
        Assert.Equal(2, Env.Sql(database, "SELECT COUNT(*) FROM Items"))
    End Sub
End Class

''' <summary>The other buttons of the manual modes: Bring Online, Check Status and Shrink DB.</summary>
Public Class DatabaseButtonTests
    <Fact>
    Public Sub BringOnlineAndCheckStatusInOfflineMode()
        Dim env As New Env
        Dim database As String = Env.NewDatabase(True)
        Dim driver As New Driver
        driver.OnForm(Of FormMain)(Sub(main)
                                       Assert.True(main.buttonOnline.Visible)
                                       ' WITH ROLLBACK IMMEDIATE ends open sessions, including the
                                       ' program's own connection. Without it the ALTER would wait
                                       ' for them to finish.
                                       Env.Sql("master", "ALTER DATABASE [" & database & "] SET OFFLINE WITH ROLLBACK IMMEDIATE")
                                       main.buttonDbStatus.PerformClick()
                                       main.buttonOnline.PerformClick()
                                       main.buttonDbStatus.PerformClick()
                                       main.Close()
                                   End Sub)
        Env.Start(driver, Env.Manual("-MANUALOFF", database))
        ' The three messages must come in click order. They are trimmed because only their wording
        ' is compared.
        Assert.Equal({"Database " & database & " is OFFLINE", "Selected database(s) brought ONLINE successfully", "Database " & database & " is ONLINE"}, driver.Messages.Take(3).Select(Function(m) m.Trim).ToArray)
        Assert.Equal("ONLINE", Env.Sql("master", "SELECT DATABASEPROPERTYEX('" & database & "', 'Status')"))
    End Sub

    <Fact>
    Public Sub ShrinkDbShrinksTheCheckedDatabases()
        Dim env As New Env
        Dim database As String = Env.NewDatabase(True)
        Dim driver As New Driver
        driver.OnForm(Of FormMain)(Sub(main)
                                       main.ButtonShrink.PerformClick()
                                       main.Close()
                                   End Sub)
        Env.Start(driver, Env.Manual("-MANUAL", database))
        ' Equality with the whole of Shown means the success box was the only message shown.
        Assert.Equal("Database(s) shrunk successfully", driver.Shown().Trim)
    End Sub
End Class
