''' <summary>The scheduled backups: -FULL and -TRAN from the window's settings, and TRAN BK.</summary>
Public Class ScheduleTests
    ''' <summary>The ConfigSub password form that getDecodePwd reads back.</summary>
    Private Shared Function Encoded(ByVal password As String) As String
        ' Reverses the password, lowers each character code by five and joins the numbers with
        ' "~": "ab" becomes "ba", then 98-5 and 97-5, giving "93~92".
        Return String.Join("~", password.Reverse().Select(Function(c) (AscW(c) - 5).ToString))
    End Function

    <Fact>
    Public Sub ScheduledFullBackupRunsFromTheWindowsSettingsAndMailsItsReport()
        Dim env As New Env
        Dim database As String = Env.NewDatabase(True)
        Dim folder As String = env.Folder("Backup/Schedule/Full")
        Dim mirror As String = env.Folder("Mirror Copies/Schedule/Full")
        SaveScheduleInWindow(database, folder, mirror)
        Dim smtp = Env.StartSmtp()
        ' Switches the '#CM661' row on and sets its PORT value to the port of the local SMTP
        ' server just started, so the mail the run sends can be counted there.
        Env.Sql(database, "UPDATE ConfigMast SET NumValue = 1 WHERE ConfigMastID = '#CM661'" & vbLf & "GO" & vbLf & "UPDATE ConfigSub SET AnyValue = '" & smtp.Configuration.Port & "' WHERE ConfigMastId = '#CM661' AND ConfigCode = 'PORT'")
        Dim history As String = Path.Combine(Application.StartupPath, "BackupLog", "HISTORY_FULL_LOG_Schedule.log")
        ' The history file is deleted first, so the text read after the run comes from this run
        ' only.
        IO.File.Delete(history)

        Dim driver As New Driver
        ' Runs the program with the -FULL argument, the way the scheduled full job starts it.
        Env.Start(driver, "-FULL")
        ' The copy of the application runs a .bat file, which fails here and says so from its thread.
        driver.WaitFor(Function() driver.Shown().Contains("Exception"), 10)
        ' The server is stopped only after the wait, so the report mail sent during the run is
        ' already counted when the assert reads the count.
        smtp.Stop()

        ' The backup's file name, time stamp included, is read from the backup folder and then
        ' looked up in the mirror folder, so the mirror copy must keep the same name.
        Dim bak As String = Path.GetFileName(Env.OnlyFile(folder, database & "-*-FULL-Sch.bak"))
        Assert.True(IO.File.Exists(Path.Combine(mirror, bak)))
        ' The system databases msdb and master are backed up into the same folder as the selected
        ' database.
        Env.OnlyFile(folder, "msdb-*.bak")
        Env.OnlyFile(folder, "master-*.bak")
        Dim log As String = IO.File.ReadAllText(history)
        Assert.Contains("Full backup Database [" & database & "]", log)
        Assert.Contains("Full Backup completed successfully", log)
        Assert.Equal(1, smtp.ReceivedEmailCount)
        ' The batch file that copies the application takes each folder, with its spaces, as one
        ' argument, and copies into no folder where the second mirror folder is not set.
        Dim targets = IO.File.ReadAllLines(Path.Combine(Application.StartupPath, "CompressSmart.bat")).Where(Function(l) l.StartsWith("copy ")).Select(Function(l) Text.RegularExpressions.Regex.Matches(l, """[^""]*""|\S+").Cast(Of Text.RegularExpressions.Match).Last.Value.Trim(""""c))
        ' Each "copy" line of the batch file is split into quoted runs or runs without spaces, and
        ' the last one, with its quotes trimmed, is its destination: for copy "a b\x.exe"
        ' "C:\Backup Full\AppBkup" that is C:\Backup Full\AppBkup. Distinct keeps the first
        ' appearance of each, so the backup folder's target is expected before the mirror's.
        Assert.Equal({folder & "\AppBkup", mirror & "\AppBkup"}, targets.Distinct)
    End Sub

    <Fact>
    Public Sub ScheduledFullBackupGoesOnPastADatabaseThatFails()
        Dim env As New Env
        Dim database As String = Env.NewDatabase(True)
        Dim offline As String = Env.NewDatabase()
        Dim folder As String = env.Folder("Backup/Schedule/Full")
        Dim mirror As String = env.Folder("Mirror/Schedule/Full")
        ' These settings are written straight to the file rather than through the window.
        ' Compression is on, so the selected database's backup ends up as a .7z archive, and the
        ' second mirror folder is empty.
        Dim config As New BackupConfig With {.Folder = folder, .MirrorFolder = mirror, .MirrorFolder1 = "", .SourceServer = Env.Server, .SourceLoginSecure = False, .SourceLogin = "sa", .SourcePassword = Env.Password, .BackupType = BackupConfig.BackupTypes.Full, .CompressBackup = True, .BackupDeleteType = BackupConfig.deleteTypes.Files, .DeleteAfter = 200}
        config.Databases.AddRange({"[" & database & "]", "[" & offline & "]"})
        ' Saved as full.dat in the settings folder, which the -FULL run reads. The key must match
        ' the program's, because the settings tests show that another key reads back nothing.
        Call New XmlHelper("EVVAZO").Save(config, Path.Combine(env.Settings, "full.dat"))
        ' This database is taken offline before the run, so its backup fails while the first
        ' database's backup must still be made.
        Env.Sql("master", "ALTER DATABASE [" & offline & "] SET OFFLINE WITH ROLLBACK IMMEDIATE")
        Dim history As String = Path.Combine(Application.StartupPath, "BackupLog", "HISTORY_FULL_LOG_Schedule.log")
        IO.File.Delete(history)

        Dim driver As New Driver
        Env.Start(driver, "-FULL")
        driver.WaitFor(Function() driver.Shown().Contains("Exception"), 10)
        Dim archive As String = Path.GetFileName(Env.OnlyFile(folder, database & "-*-FULL-Sch.7z"))
        Assert.True(IO.File.Exists(Path.Combine(mirror, archive)))
        Dim log As String = IO.File.ReadAllText(history)
        ' Both the failure line and the final success line must appear, so one failed database
        ' does not end the run.
        Assert.Contains("Full backup Database [" & offline & "] failed", log)
        Assert.Contains("Full Backup completed successfully", log)
    End Sub

    <Fact>
    Public Sub ScheduledLogBackupRestoresOnTheSecondaryServer()
        Dim env As New Env
        Dim database As String = Env.NewDatabase(True)
        Dim folder As String = env.Folder("Backup/Schedule/Full")
        Dim mirror As String = env.Folder("Mirror/Schedule/Full")
        Dim tranFolder As String = env.Folder("Backup/Schedule/Tran")
        ' Before any settings are saved the run fails, and its log says so.
        Dim history As String = Path.Combine(Application.StartupPath, "BackupLog", "HISTORY_TRAN_LOG_Schedule.log")
        ' Deleted so that the "Unknown error" checked next comes from this first run alone.
        IO.File.Delete(history)
        Env.Start(New Driver, "-TRAN")
        Assert.Contains("Unknown error", IO.File.ReadAllText(history))
        SaveScheduleInWindow(database, folder, mirror)
        ' A full backup comes first because a log backup needs one in FULL recovery, as the server
        ' tests show with error 4214. Its file goes to a folder apart from the scheduled ones.
        Env.Sql("master", "BACKUP DATABASE [" & database & "] TO DISK = N'" & env.Folder("first") & "/full.bak'")
        ' Turns the '#CM673' row on and stores the server name under SN and the password, in the
        ' Encoded form, under PD.
        Env.Sql(database, "UPDATE ConfigMast SET NumValue = 1 WHERE ConfigMastID = '#CM673'" & vbLf & "GO" & vbLf &
                "UPDATE ConfigSub SET AnyValue = '" & Env.Server & "' WHERE ConfigMastId = '#CM673' AND ConfigCode = 'SN'" & vbLf & "GO" & vbLf &
                "UPDATE ConfigSub SET AnyValue = '" & Encoded(Env.Password) & "' WHERE ConfigMastId = '#CM673' AND ConfigCode = 'PD'")

        Dim driver As New Driver
        Env.Start(driver, "-TRAN")

        ' The log backup lands in the Tran folder even though the schedule was saved with the Full
        ' folders.
        Dim bak As String = Path.GetFileName(Env.OnlyFile(tranFolder, database & "-*-TRAN-Sch.bak"))
        ' The mirror path is the Full mirror with "Full" replaced by "Tran", so
        ' Mirror/Schedule/Full becomes Mirror/Schedule/Tran.
        Assert.True(IO.File.Exists(Path.Combine(mirror.Replace("Full", "Tran"), bak)))
        Assert.Contains("Restore to Secondary Server successfully done", driver.Shown())
        ' The copy named Bak_ plus the database name stays RESTORING, the state in which SQL
        ' Server keeps accepting further log restores.
        Assert.Equal("RESTORING", Env.Sql("master", "SELECT DATABASEPROPERTYEX('Bak_" & database & "', 'Status')"))
        ' In msdb's restorehistory, restore_type 'L' marks a log restore, so the row read must
        ' record the log backup being restored rather than a full one.
        Assert.Equal("L", Env.Sql("msdb", "SELECT TOP 1 restore_type FROM restorehistory WHERE destination_database_name = 'Bak_" & database & "'"))
    End Sub

    <Fact>
    Public Sub TranBkButtonTakesTheLogBackups()
        Dim env As New Env
        Dim database As String = Env.NewDatabase(True)
        Dim folder As String = env.Folder("Backup/Schedule/Tran")
        ' Transaction-type settings with both mirror folders empty, so only the backup folder is
        ' checked.
        Dim config As New BackupConfig With {.Folder = folder, .MirrorFolder = "", .MirrorFolder1 = "", .SourceServer = Env.Server, .SourceLoginSecure = False, .SourceLogin = "sa", .SourcePassword = Env.Password, .BackupType = BackupConfig.BackupTypes.Transaction, .BackupDeleteType = BackupConfig.deleteTypes.Files, .DeleteAfter = 200}
        config.Databases.Add("[" & database & "]")
        Call New XmlHelper("EVVAZO").Save(config, Path.Combine(env.Settings, "transaction.dat"))
        ' The full backup comes first here too, so a log chain exists for the button's log backup.
        Env.Sql("master", "BACKUP DATABASE [" & database & "] TO DISK = N'" & env.Folder("first") & "/full.bak'")
        Dim driver As New Driver
        ' The handler checks that the transaction button is visible, clicks it and then closes the
        ' main window.
        driver.OnForm(Of FormMain)(Sub(main)
                                       Assert.True(main.ButtonTran.Visible)
                                       main.ButtonTran.PerformClick()
                                       main.Close()
                                   End Sub)
        Env.Start(driver, Env.Manual("-MANUAL", database))
        ' The click must leave a log backup in the folder, named with the -TRAN-Sch suffix of
        ' scheduled log backups.
        Env.OnlyFile(folder, database & "-*-TRAN-Sch.bak")
    End Sub

    <Fact>
    Public Sub ViewSchedSettingsSchedulesALaterDayAtAnEarlierHourInTheUsersDateFormat()
        Dim env As New Env
        Dim database As String = Env.NewDatabase(True)
        ' Midnight, an hour before the clock's, of a day to come, picked where the day comes before the month.
        Dim start As New Date(Today.Year + 1, 1, 5)
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' The culture is switched for the run and put back in the Finally block, even if Start
        ' throws.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Dim driver As New Driver
        driver.OnForm(Of FormSchedule)(Sub(schedule)
                                           ' The date picker and the time picker both get the same
                                           ' value, so the schedule starts on 5 January next year
                                           ' at 00:00.
                                           schedule.dtStartDt.Value = start
                                           schedule.dtStartTM.Value = start
                                           schedule.buttonOK.PerformClick()
                                       End Sub)
        driver.OnForm(Of FormMain)(Sub(main)
                                       ' View Schedule opens the schedule window that is handled
                                       ' above, and that window's OK click stores the schedule.
                                       main.buttonVwSched.PerformClick()
                                       main.Close()
                                   End Sub)
        Try
            Env.Start(driver, Env.Manual("-MANUAL", database))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try

        Assert.Contains("backup has been successfully scheduled", driver.Shown())
        ' The start time read back from SMSMast row '#FULLBK' must equal the picked date and time,
        ' which shows that en-GB's day-first "05/01" was not read month-first as 1 May.
        Assert.Equal(start, CDate(Env.Sql(database, "SELECT StartTime FROM SMSMast WHERE SMSMastID = '#FULLBK'")))
    End Sub

    <Fact>
    Public Sub ScheduledFullBackupLogsAFailedSystemDatabaseBackup()
        Dim env As New Env
        Dim database As String = Env.NewDatabase(True)
        Dim folder As String = env.Folder("Backup/Schedule/Full")
        Dim mirror As String = env.Folder("Mirror/Schedule/Full")
        SaveScheduleInWindow(database, folder, mirror)
        ' The server cannot write msdb's backup file: a folder takes its name for the next minutes.
        Dim start As Date = Now
        ' For a start of 10:00:00 the loop makes folders named msdb-...-10-00-00.bak through
        ' msdb-...-10-05-00.bak, 301 in all, one per second.
        For second As Integer = 0 To 300
            Directory.CreateDirectory(Path.Combine(folder, "msdb-" & start.AddSeconds(second).ToString("yyyy-MM-dd-HH-mm-ss") & ".bak"))
        Next
        Dim history As String = Path.Combine(Application.StartupPath, "BackupLog", "HISTORY_FULL_LOG_Schedule.log")
        IO.File.Delete(history)

        Env.Start(New Driver, "-FULL")

        Dim log As String = IO.File.ReadAllText(history)
        Assert.Contains("Full backup Database [" & database & "]", log)
        ' msdb's failure is logged, while master and the selected database are still backed up and
        ' mirrored.
        Assert.Contains("Full backup Database msdb failed", log)
        Env.OnlyFile(folder, "master-*.bak")
        Assert.True(IO.File.Exists(Path.Combine(mirror, Path.GetFileName(Env.OnlyFile(folder, database & "-*-FULL-Sch.bak")))))
    End Sub
End Class
