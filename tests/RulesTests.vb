''' <summary>The rules and error paths that the jobs rest on.</summary>
Public Class RulesTests
    ''' <summary>
    ''' Makes an empty file and backdates its last write time by daysOld days. The date in its name
    ''' is set by the caller and is independent of that age.
    ''' </summary>
    Private Shared Function OldFile(ByVal folder As String, ByVal name As String, ByVal daysOld As Integer) As String
        Dim file As String = Path.Combine(folder, name)
        IO.File.WriteAllText(file, "")
        IO.File.SetLastWriteTime(file, Now.AddDays(-daysOld))
        Return file
    End Function

    <Fact>
    Public Sub DeleteOldFilesByAgeRemovesOnlyBackupsPastTheDays()
        Dim env As New Env
        Dim folder As String = env.Folder("Schedule/Full")
        Dim mirror As String = env.Folder("Mirror/Full")
        Dim config As New BackupConfig With {.Folder = folder, .MirrorFolder = mirror, .DeleteAfter = 5, .BackupDeleteType = BackupConfig.deleteTypes.Days}
        config.Databases.Add("[Sales]")
        Call New XmlHelper("EVVAZO").Save(config, Path.Combine(env.Settings, "full.dat"))
        Dim old As String = OldFile(folder, "Sales-2026-11-01-02-00-00-FULL-Sch.bak", 10)
        Dim oldMirror As String = OldFile(mirror, "Sales-2026-11-01-02-00-00-FULL-Sch.bak", 10)
        Dim recent As String = OldFile(folder, "Sales-2026-12-14-02-00-00-FULL-Sch.bak", 2)
        ' A manual CP-Full file ten days old must survive, because the scheduled cleanup leaves
        ' manual backups alone.
        Dim manual As String = OldFile(folder, "Sales-2026-11-01-02-00-CP-Full.bak", 10)
        ' The transaction settings are cleaned up in the same run.
        Dim tranFolder As String = env.Folder("Schedule/Tran")
        Dim tranMirror As String = env.Folder("Mirror2/Tran")
        Dim tranConfig As New BackupConfig With {.Folder = tranFolder, .MirrorFolder = env.Folder("Mirror1/Tran"), .MirrorFolder1 = tranMirror, .DeleteAfter = 5, .BackupDeleteType = BackupConfig.deleteTypes.Days, .BackupType = BackupConfig.BackupTypes.Transaction}
        tranConfig.Databases.Add("[Sales]")
        Call New XmlHelper("EVVAZO").Save(tranConfig, Path.Combine(env.Settings, "transaction.dat"))
        Dim oldTran As String = OldFile(tranFolder, "Sales-2026-11-01-02-00-00-TRAN-Sch.bak", 10)
        Dim oldTranMirror As String = OldFile(tranMirror, "Sales-2026-11-01-02-00-00-TRAN-Sch.bak", 10)
        Dim recentTran As String() = {OldFile(tranFolder, "Sales-2026-12-13-02-00-00-TRAN-Sch.bak", 2), OldFile(tranFolder, "Sales-2026-12-14-02-00-00-TRAN-Sch.bak", 1)}
        ' Sales2 is ten days old and sits in the first transaction mirror, yet it must stay. Only
        ' [Sales] is listed, and the shared "Sales" prefix must not pull it in.
        Dim otherDatabase As String = OldFile(tranConfig.MirrorFolder, "Sales2-2026-11-01-02-00-00-TRAN-Sch.bak", 10)
        Dim driver As New Driver
        driver.OnForm(Of FormMain)(Sub(main)
                                       ' The mirror deletions can finish after the window appears,
                                       ' so the handler waits up to 10 seconds before closing.
                                       driver.WaitFor(Function() Not IO.File.Exists(oldMirror) AndAlso Not IO.File.Exists(oldTranMirror), 10)
                                       main.Close()
                                   End Sub)
        Env.Start(driver)
        Assert.False(IO.File.Exists(old))
        Assert.False(IO.File.Exists(oldMirror))
        Assert.True(IO.File.Exists(recent))
        Assert.True(IO.File.Exists(manual))
        Assert.False(IO.File.Exists(oldTran))
        Assert.False(IO.File.Exists(oldTranMirror))
        Assert.True(recentTran.All(Function(f) IO.File.Exists(f)))
        Assert.True(IO.File.Exists(otherDatabase))
    End Sub

    <Fact>
    Public Sub DeleteOldFilesShowsTheErrorWhenTheConnectedDatabaseHasNoSettings()
        Dim env As New Env
        Dim config As New BackupConfig With {.Folder = env.Folder("Schedule/Full"), .SourceServer = Env.Server, .SourceLoginSecure = False, .SourceLogin = "sa", .SourcePassword = Env.Password, .ConnectDB = Env.NewDatabase()}
        config.Databases.Add("[Sales]")
        Dim driver As New Driver
        driver.OnForm(Of FormMain)(Sub(main)
                                       ' Written once the window is open, so that only the button reads it.
                                       Call New XmlHelper("EVVAZO").Save(config, Path.Combine(env.Settings, "full.dat"))
                                       main.ButtonDelBackup.PerformClick()
                                       main.Close()
                                   End Sub)
        Env.Start(driver)
        Assert.Contains("ConString :", driver.Shown())
        Assert.Contains("Deleting Process completed... No Full backup files deleted...", driver.Shown())
    End Sub

    <Fact>
    Public Sub SaveScheduleIsRefusedWithoutADatabaseOrAnExistingFolder()
        Dim env As New Env
        Dim database As String = Env.NewDatabase(True)
        Dim driver As New Driver
        driver.OnForm(Of FormMain)(Sub(main)
                                       main.TextBoxFolder.Text = Path.Combine(env.Root, "missing")
                                       main.ButtonSchedule.PerformClick()
                                       main.TextBoxFolder.Text = env.Folder("Backup/Schedule/Full")
                                       For i As Integer = 0 To main.CheckedListBoxDataBases.Items.Count - 1
                                           main.CheckedListBoxDataBases.SetItemChecked(i, False)
                                       Next
                                       main.ButtonSchedule.PerformClick()
                                       main.Close()
                                   End Sub)
        Env.Start(driver, Env.Manual("-MANUAL", database))
        Assert.Equal("Server backup folder does not exists !" & vbLf & "You must select atleast one database for backup!", driver.Shown())
        Assert.False(IO.File.Exists(Path.Combine(env.Settings, "full.dat")))
        ' Neither refused save may write the settings file or the folder row, so the row stays
        ' empty.
        Assert.Equal("", Env.Sql(database, "SELECT AnyValue FROM ConfigSub WHERE ConfigMastId = '#CM660' AND ConfigCode = '1'"))
    End Sub

    <Fact>
    Public Sub ManualBackupKeepsTheNewestFilesAndStopsOnAServerError()
        Dim env As New Env
        Dim database As String = Env.NewDatabase(True)
        Dim folder As String = env.Folder("Backup/Manual")
        For age As Integer = 1 To 4
            OldFile(folder, database & "-2026-11-0" & age & "-02-00-CP-Full.bak", age + 10)
            ' A database whose name starts with this one's keeps its backups and its Latest copy.
            OldFile(folder, database & "x-2026-11-0" & age & "-02-00-CP-Full.bak", age + 10)
        Next
        ' A Latest copy of the x database that must survive this database's Latest cleanup.
        Dim latest As String = OldFile(env.Folder("Backup/Manual/Latest"), database & "x-2026-11-01-02-00-CP-Full.bak", 11)
        Dim driver As New Driver
        driver.OnForm(Of FormMain)(Sub(main)
                                       main.TextBoxFolder.Text = folder
                                       main.TextBoxMirrorFolder.Text = ""
                                       main.TextBoxMirrorFolder1.Text = ""
                                       main.chkZipCompress.Checked = False
                                       main.NumericUpDownDay.Value = 3
                                       main.buttonMBackup.PerformClick()
                                   End Sub)
        Env.Start(driver, Env.Manual("-MANUAL", database))
        Dim kept As String() = Directory.GetFiles(folder, database & "-*-CP-Full.bak").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray
        Assert.Equal(3, kept.Length)
        Assert.DoesNotContain(database & "-2026-11-04-02-00-CP-Full.bak", kept)
        Assert.DoesNotContain(database & "-2026-11-03-02-00-CP-Full.bak", kept)
        Assert.Equal(4, Directory.GetFiles(folder, database & "x-*").Length)
        ' Latest for this database ends with exactly one file, the new backup.
        Assert.True(driver.WaitFor(Function() Directory.GetFiles(Path.GetDirectoryName(latest), database & "-*").Length = 1))
        Assert.True(IO.File.Exists(latest))

        Dim failing As New Driver
        failing.OnForm(Of FormMain)(Sub(main)
                                        main.TextBoxFolder.Text = Path.Combine(folder, "gone")
                                        ' A fresh empty folder, so any file found in it afterwards
                                        ' must come from the failed run.
                                        Directory.CreateDirectory(main.TextBoxFolder.Text)
                                        main.TextBoxMirrorFolder.Text = ""
                                        Env.Sql("master", "ALTER DATABASE [" & database & "] SET OFFLINE WITH ROLLBACK IMMEDIATE")
                                        main.buttonMBackup.PerformClick()
                                        ' The database is brought back online before closing, so
                                        ' the later calls against it work.
                                        Env.Sql("master", "ALTER DATABASE [" & database & "] SET ONLINE")
                                        main.Close()
                                    End Sub)
        Env.Start(failing, Env.Manual("-MANUAL", database))
        Assert.Contains("Database '" & database & "' cannot be opened because it is offline", failing.Shown())
        Assert.Empty(Directory.GetFiles(Path.Combine(folder, "gone")))
    End Sub

    <Fact>
    Public Sub DeleteOldFilesByCountLeavesTheBackupsOfADatabaseWithALongerName()
        Dim env As New Env
        Dim folder As String = env.Folder("Schedule/Full")
        Dim config As New BackupConfig With {.Folder = folder, .MirrorFolder = "", .MirrorFolder1 = "", .DeleteAfter = 3, .BackupDeleteType = BackupConfig.deleteTypes.Files}
        config.Databases.AddRange({"[Sales]", "[Sales2]"})
        Call New XmlHelper("EVVAZO").Save(config, Path.Combine(env.Settings, "full.dat"))
        Dim oldest As String = Nothing
        For age As Integer = 1 To 5
            oldest = OldFile(folder, "Sales-2026-11-0" & age & "-02-00-00-FULL-Sch.bak", age)
        Next
        Dim other As String() = {OldFile(folder, "Sales2-2026-10-10-02-00-00-FULL-Sch.bak", 10), OldFile(folder, "Sales2-2026-10-11-02-00-00-FULL-Sch.bak", 11)}
        Dim driver As New Driver
        driver.OnForm(Of FormMain)(Sub(main)
                                       driver.WaitFor(Function() Not IO.File.Exists(oldest), 10)
                                       main.Close()
                                   End Sub)
        Env.Start(driver)
        Assert.False(IO.File.Exists(oldest))
        Assert.True(other.All(Function(f) IO.File.Exists(f)))
    End Sub

    <Fact>
    Public Sub DeleteOldFilesKeepsTheEightNewestSystemDatabaseBackups()
        Dim env As New Env
        Dim folder As String = env.Folder("Schedule/Full")
        Dim config As New BackupConfig With {.Folder = folder, .DeleteAfter = 5, .BackupDeleteType = BackupConfig.deleteTypes.Days}
        config.Databases.Add("[Sales]")
        Call New XmlHelper("EVVAZO").Save(config, Path.Combine(env.Settings, "full.dat"))
        Dim msdb As New List(Of String)
        For age As Integer = 1 To 9
            ' Nine msdb backups aged 1 to 9 days, without the scheduled-backup suffix.
            msdb.Add(OldFile(folder, "msdb-2026-11-0" & age & "-02-00-00.bak", age))
        Next
        Dim master As String = OldFile(folder, "master-2026-11-01-02-00-00.bak", 30)
        Dim driver As New Driver
        driver.OnForm(Of FormMain)(Sub(main)
                                       ' msdb(8) is the oldest (9 days). The eight newest must
                                       ' stay even though three of them, aged 6 to 8 days, are
                                       ' past the five-day limit.
                                       driver.WaitFor(Function() Not IO.File.Exists(msdb(8)), 10)
                                       main.Close()
                                   End Sub)
        Env.Start(driver)
        Assert.False(IO.File.Exists(msdb(8)))
        Assert.True(msdb.Take(8).All(Function(f) IO.File.Exists(f)))
        ' A single master backup 30 days old stays, because it is within the eight kept for that
        ' database.
        Assert.True(IO.File.Exists(master))
    End Sub
End Class
