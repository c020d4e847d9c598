Imports System.Data.SqlClient

''' <summary>The command line switches and the jobs of the window that -MANUAL opens connected.</summary>
Public Class CommandLineTests
    <Fact>
    Public Sub ManualOpensConnectedWithTheNamedDatabasesAndTheirSettings()
        Dim env As New Env
        Dim other As String = Env.NewDatabase()
        Dim connected As String = Env.NewDatabase(True)
        Dim folder As String = env.Folder("Saved/Manual")
        ' Written before the program starts, so the folder box can only get it by being loaded at
        ' startup.
        Env.Sql(connected, "UPDATE ConfigSub SET AnyValue = '" & folder & "' WHERE ConfigMastId = '#CM761' AND ConfigCode = '1'")
        Dim checkedItems As String() = Nothing
        Dim driver As New Driver
        driver.OnForm(Of FormMain)(Sub(main)
                                       ' The button reads Disconnect and the server box is locked
                                       ' only while a connection is open.
                                       Assert.Equal("Disconnect", main.ButtonSourceConnect.Text)
                                       Assert.False(main.TextBoxSourceServer.Enabled)
                                       Assert.True(main.radioManual.Checked)
                                       Assert.Equal(folder, main.TextBoxFolder.Text)
                                       ' Copied inside the handler because the list is gone once
                                       ' the window closes. Items appear as bracketed names.
                                       checkedItems = main.CheckedListBoxDataBases.CheckedItems.Cast(Of Object).Select(Function(d) d.ToString).ToArray
                                       main.Close()
                                   End Sub)
        Env.Start(driver, Env.Manual("-manual", other, connected))
        ' Both sides are sorted because the list's order is not part of the check.
        Assert.Equal({"[" & other & "]", "[" & connected & "]"}.OrderBy(Function(n) n), checkedItems.OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub ManualWithoutAUsableDatabaseOrWithAWrongPasswordStillOpensTheWindow()
        Dim database As String = Env.NewDatabase()
        Dim states As New List(Of String)
        Dim driver As New Driver
        driver.OnForm(Of FormMain)(Sub(main)
                                       states.Add(main.ButtonSourceConnect.Text & " " & main.CheckedListBoxDataBases.CheckedItems.Count)
                                       main.Close()
                                   End Sub)
        ' The "_P" suffix names a database that does not exist. The server login still works, so
        ' the result is "Disconnect 0".
        Dim args As String() = Env.Manual("-MANUAL", database & "_P")
        Env.Start(driver, args)
        ' A filtered copy without the db: entry; args itself keeps that entry for the next run.
        Env.Start(driver, args.Where(Function(a) Not a.StartsWith("db:")).ToArray)
        ' Index 4 is the pwd: entry in Env.Manual's order. A failed login leaves the button at
        ' Connect, and a login error box is shown.
        args(4) = "pwd:wrong"
        Env.Start(driver, args)
        ' A database without the program's tables gives no settings.
        Env.Start(driver, Env.Manual("-MANUAL", database))
        ' The last entry, "Disconnect 1", shows that a database without settings is still
        ' connected and checked.
        Assert.Equal({"Disconnect 0", "Disconnect 0", "Connect 0", "Disconnect 1"}, states)
        Assert.Contains("Login failed for user 'sa'", driver.Shown())
    End Sub

    <Fact>
    Public Sub UnknownSwitchGivesTheNotice()
        Dim driver As New Driver
        ' No form handler is set, so the notice box gets the default Yes and the program ends.
        Env.Start(driver, "-weekly")
        Assert.Equal("Only accepted command line parameters are -Log, -Tran, -Manual and -Full for backups!", driver.Shown())
    End Sub

    <Fact>
    Public Sub SaveScheduleWritesTheSettingsAndStartsTheScheduler()
        Dim env As New Env
        Dim database As String = Env.NewDatabase(True)
        Dim folder As String = env.Folder("Backup/Schedule/Full")
        Dim mirror As String = env.Folder("Mirror/Schedule/Full")
        ' SmartSchedule.exe is copied one folder above StartupPath by Env. The test treats this
        ' log appearing as the sign that it was started, so the log is deleted first to stop an
        ' earlier run's file from passing.
        Dim log As String = Path.GetFullPath(Path.Combine(Application.StartupPath, "..", "SmartSchedule.log"))
        IO.File.Delete(log)
        Dim driver As New Driver
        ' Prompts that begin "It is recommended" are declined and every other prompt is accepted.
        driver.Answer = Function(text) If(text.StartsWith("It is recommended"), DialogResult.No, DialogResult.Yes)
        driver.OnForm(Of FormMain)(Sub(main)
                                       main.TextBoxFolder.Text = folder
                                       main.TextBoxMirrorFolder.Text = mirror
                                       main.ButtonSchedule.PerformClick()
                                       main.Close()
                                   End Sub)
        Dim args As String() = Env.Manual("-MANUAL", database)
        ' The scheduler is started for a server named after this machine.
        args(1) = "server:" & Environment.MachineName & Env.Server.Substring(1)
        Env.Start(driver, args)

        ' full.dat is read back with the same XmlHelper key the program uses for its settings
        ' files.
        Dim saved As BackupConfig = New XmlHelper("EVVAZO").Load(Path.Combine(env.Settings, "full.dat"))
        Assert.Equal(folder, saved.Folder)
        Assert.Equal(database, saved.ConnectDB)
        ' The transaction settings get the same folder with Full replaced by Tran, so
        ' "...\Backup\Schedule\Full" becomes "...\Backup\Schedule\Tran".
        Assert.Equal(folder.Replace("Full", "Tran"), New XmlHelper("EVVAZO").Load(Path.Combine(env.Settings, "transaction.dat")).Folder)
        ' The schedule is also stored in ConfigSub under another master id: code 1 holds the
        ' folder and code 6 holds the connected database.
        Assert.Equal(folder, Env.Sql(database, "SELECT AnyValue FROM ConfigSub WHERE ConfigMastId = '#CM660' AND ConfigCode = '1'"))
        Assert.Equal(database, Env.Sql(database, "SELECT AnyValue FROM ConfigSub WHERE ConfigMastId = '#CM660' AND ConfigCode = '6'"))
        Assert.True(driver.WaitFor(Function() IO.File.Exists(log), 10), "the scheduler was not started")
    End Sub

    <Fact>
    Public Sub ViewSchedSettingsShowsAndWritesTheSchedule()
        Dim env As New Env
        Dim database As String = Env.NewDatabase(True)
        Dim start As Date = Today.AddDays(1).AddHours(23).AddMinutes(50)
        Dim shown As Date
        Dim driver As New Driver
        driver.OnForm(Of FormSchedule)(Sub(schedule)
                                           ' The picker's first value is captured before the test
                                           ' changes it.
                                           shown = schedule.dtStartDt.Value
                                           ' A start of yesterday is refused with "Invalid Start
                                           ' Date" and the dialog stays open, so the next click on
                                           ' OK can save.
                                           schedule.dtStartDt.Value = Today.AddDays(-1)
                                           schedule.buttonOK.PerformClick()
                                           schedule.dtStartDt.Value = start.Date
                                           ' The start is entered in two parts, the date in one
                                           ' picker and the time of day in the other.
                                           schedule.dtStartTM.Value = start
                                           schedule.chkAdvSetting.Checked = True
                                           ' One hour and fifteen minutes are stored as a single
                                           ' minute count: 1 × 60 + 15 = 75.
                                           schedule.NumericHour.Value = 1
                                           schedule.NumericMins.Value = 15
                                           schedule.buttonOK.PerformClick()
                                       End Sub)
        driver.OnForm(Of FormMain)(Sub(main)
                                       main.buttonVwSched.PerformClick()
                                       main.Close()
                                   End Sub)
        Env.Start(driver, Env.Manual("-MANUAL", database))

        Assert.Equal(New Date(2026, 1, 1, 2, 0, 0), shown)
        Assert.StartsWith("Invalid Start Date", driver.Shown())
        Assert.Contains("backup has been successfully scheduled", driver.Shown())
        ' Both columns are needed, and Env.Sql returns only the first value, so the row is read
        ' with its own reader.
        Using connection As New SqlConnection(Env.ConnectionString(database))
            connection.Open()
            Dim row = New SqlCommand("SELECT StartTime, Mins FROM SMSMast WHERE SMSMastID = '#FULLBK'", connection).ExecuteReader()
            row.Read()
            Assert.Equal(start, CDate(row(0)))
            Assert.Equal(75, CInt(row(1)))
        End Using
    End Sub

    <Fact>
    Public Sub OpenFolderButtonsShowTheirFolders()
        Dim env As New Env
        Dim database As String = Env.NewDatabase(True)
        Dim log As String = Path.Combine(Env.StubBin, "explorer.log")
        IO.File.Delete(log)
        Dim folders As String() = {env.Folder("Backup/Manual"), env.Folder("Mirror1"), env.Folder("Mirror2")}
        Dim driver As New Driver
        driver.OnForm(Of FormMain)(Sub(main)
                                       main.TextBoxFolder.Text = folders(0)
                                       main.TextBoxMirrorFolder.Text = folders(1)
                                       main.TextBoxMirrorFolder1.Text = folders(2)
                                       main.BtnOpenFolder.PerformClick()
                                       main.BtnMrFolder1.PerformClick()
                                       main.BtnMrFolder2.PerformClick()
                                       ' The lines are written by separate processes that can
                                       ' finish after the clicks return, so the handler waits up
                                       ' to 10 seconds for all three.
                                       Assert.True(driver.WaitFor(Function() IO.File.Exists(log) AndAlso IO.File.ReadAllLines(log).Length = 3, 10))
                                       main.Close()
                                   End Sub)
        Env.Start(driver, Env.Manual("-MANUAL", database))
        ' Sorted on both sides because the processes may write in any order.
        Assert.Equal(folders.OrderBy(Function(f) f), IO.File.ReadAllLines(log).OrderBy(Function(f) f))
    End Sub
End Class

''' <summary>The folder buttons: the folder dialog and the Backup layout made under the chosen folder.</summary>
Public Class FolderTests
    <Fact>
    Public Sub BrowseMakesTheBackupLayoutUnderTheChosenFolder()
        Dim env As New Env
        Dim database As String = Env.NewDatabase(True)
        Dim chosen As String = env.Folder("Chosen")
        Dim mirror As String = env.Folder("Mirror")
        Dim folders As String() = Nothing
        Dim driver As New Driver
        driver.OnForm(Of FormMain)(Sub(main)
                                       driver.ChosenFolder = chosen
                                       main.ButtonBrowse.PerformClick()
                                       driver.ChosenFolder = mirror
                                       main.ButtonMirrorBrowse.PerformClick()
                                       folders = {main.TextBoxFolder.Text, main.TextBoxMirrorFolder.Text}
                                       main.Close()
                                   End Sub)
        Env.Start(driver, Env.Manual("-MANUAL", database))

        ' Each box gets "\Backup\Manual" appended to the chosen folder, not the chosen folder
        ' itself.
        Assert.Equal({chosen & "\Backup\Manual", mirror & "\Backup\Manual"}, folders)
        For Each root As String In {chosen, mirror}
            For Each layout As String In {"Backup/Manual", "Backup/Schedule/Full", "Backup/Schedule/Tran"}
                Assert.True(Directory.Exists(Path.Combine(root, layout)), layout)
            Next
        Next
        ' The data files of the stand-in are on the same drive as the chosen folder.
        Assert.StartsWith("It is recommend that select other Device", driver.Shown())
        ' Only the drive warning may appear; a delete-permission message would mean the folder
        ' check failed.
        Assert.DoesNotContain("Delete Permission denied", driver.Shown())
    End Sub
End Class
