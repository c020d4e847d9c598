Imports netDumbster.smtp

''' <summary>The jobs of the main window started with no argument.</summary>
Public Class WindowTests
    <Fact>
    Public Sub MainWindowOpensAndConnectAsksForTheLogin()
        Dim env As New Env
        Dim driver As New Driver
        Dim loginTitle As String = Nothing
        ' This handler acts on the main window. The LoginForm handler below is registered before
        ' Start because the Connect click opens the login form from inside this handler.
        driver.OnForm(Of FormMain)(Sub(main)
                                       Assert.Equal("SQL Server Backup Configuration", main.Text)
                                       Assert.Equal(12, main.ImageList1.Images.Count)
                                       ' Keys(11) is the last of the 12 images.
                                       Assert.Equal("restore.jpg", main.ImageList1.Images.Keys(11))
                                       ' Backup stays disabled until a source server is connected.
                                       Assert.False(main.buttonMBackup.Enabled)
                                       Assert.True(main.ButtonSourceConnect.Enabled)
                                       main.ButtonSourceConnect.PerformClick()
                                       ' Cancelling the login leaves the button on "Connect", so
                                       ' no connection was made.
                                       Assert.Equal("Connect", main.ButtonSourceConnect.Text)
                                       main.Close()
                                   End Sub)
        driver.OnForm(Of LoginForm)(Sub(login)
                                        loginTitle = login.Text
                                        login.Cancel.PerformClick()
                                    End Sub)
        Env.Start(driver)
        ' The title was copied out inside the login handler, because this assert runs only after
        ' Start has returned.
        Assert.Equal("Source SQL Server Authentication", loginTitle)
    End Sub

    <Fact>
    Public Sub ConnectListsTheDatabasesAndShowsALoginFailure()
        Dim env As New Env
        Dim database As String = Env.NewDatabase()
        Dim driver As New Driver
        Dim listed As String() = Nothing
        driver.OnForm(Of FormMain)(Sub(main)
                                       main.TextBoxSourceServer.Text = Env.Server
                                       ' The first login is answered with the wrong password, so
                                       ' Connect fails, the error is shown and the caption stays
                                       ' "Connect". The second login uses the right password.
                                       AnswerLogin(driver, "wrong")
                                       main.ButtonSourceConnect.PerformClick()
                                       Assert.Equal("Connect", main.ButtonSourceConnect.Text)
                                       AnswerLogin(driver)
                                       main.ButtonSourceConnect.PerformClick()
                                       ' Once connected, the caption turns to "Disconnect", backup
                                       ' is enabled and the databases are listed in brackets,
                                       ' master among them.
                                       Assert.Equal("Disconnect", main.ButtonSourceConnect.Text)
                                       Assert.True(main.buttonMBackup.Enabled)
                                       listed = main.CheckedListBoxDataBases.Items.Cast(Of Object).Select(Function(d) d.ToString).ToArray
                                       ' A second click disconnects and empties the list.
                                       main.ButtonSourceConnect.PerformClick()
                                       Assert.Equal(0, main.CheckedListBoxDataBases.Items.Count)
                                       ' Schedule mode takes a local instance only: a server without an instance becomes one.
                                       driver.OnForm(Of LoginForm)(Sub(login)
                                                                       login.TextBoxServer.Text = "localhost"
                                                                       login.OK.PerformClick()
                                                                   End Sub)
                                       main.radioSchedule.Checked = True
                                       ' "localhost" typed at the login becomes ".\localhost" when
                                       ' schedule mode is chosen.
                                       Assert.Equal(".\localhost", main.TextBoxSourceServer.Text)
                                       main.Close()
                                   End Sub)
        Env.Start(driver)
        ' driver.Shown() gathers the messages the program displayed, and the login failure must be
        ' among them.
        Assert.Contains("Login failed for user 'sa'", driver.Shown())
        Assert.Contains("[" & database & "]", listed)
        Assert.Contains("[master]", listed)
    End Sub

    <Fact>
    Public Sub BackupTypeAndRefreshLoadThatTypesSettings()
        Dim env As New Env
        Dim full As String = Env.NewDatabase()
        Dim tran As String = Env.NewDatabase()
        Dim helper As New XmlHelper("EVVAZO")
        ' The full settings use 9 with no delete type set, and the transaction settings use 300
        ' with Files, so each load can be told apart.
        Dim fullConfig As New BackupConfig With {.Folder = env.Folder("Schedule/Full"), .DeleteAfter = 9, .SourceServer = Env.Server}
        fullConfig.Databases.Add("[" & full & "]")
        helper.Save(fullConfig, Path.Combine(env.Settings, "full.dat"))
        Dim tranConfig As New BackupConfig With {.Folder = env.Folder("Schedule/Tran"), .DeleteAfter = 300, .BackupDeleteType = BackupConfig.deleteTypes.Files}
        tranConfig.Databases.Add("[" & tran & "]")
        helper.Save(tranConfig, Path.Combine(env.Settings, "transaction.dat"))
        Dim driver As New Driver
        AnswerLogin(driver)
        ' Every message box is answered with OK, so the run does not stop on one.
        driver.Answer = Function(text) DialogResult.OK
        driver.OnForm(Of FormMain)(Sub(main)
                                       ' Choosing schedule mode connects through the answered
                                       ' login and loads full.dat, checking only the database
                                       ' saved in it.
                                       main.radioSchedule.Checked = True
                                       Assert.Equal(fullConfig.Folder, main.TextBoxFolder.Text)
                                       Assert.Equal(9D, main.NumericUpDownDay.Value)
                                       Assert.Equal({"[" & full & "]"}, main.CheckedListBoxDataBases.CheckedItems.Cast(Of Object).Select(Function(d) d.ToString).ToArray)
                                       main.ComboBoxBackupTypes.Text = "Transaction"
                                       ' With the type set to Transaction, Refresh loads
                                       ' transaction.dat instead.
                                       main.ButtonRefresh.PerformClick()
                                       Assert.Equal(tranConfig.Folder, main.TextBoxFolder.Text)
                                       Assert.Equal(300D, main.NumericUpDownDay.Value)
                                       Assert.True(main.RadioButtonBackupFiles.Checked)
                                       Assert.Equal({"[" & tran & "]"}, main.CheckedListBoxDataBases.CheckedItems.Cast(Of Object).Select(Function(d) d.ToString).ToArray)
                                       main.Close()
                                   End Sub)
        Env.Start(driver)
    End Sub

    <Fact>
    Public Sub EmailSetupLoadsTestsAndStoresTheMailSettings()
        Dim env As New Env
        Dim helper As New XmlHelper("EVVAZO")
        ' These mail settings are saved beforehand, and the form must show the saved host when it
        ' opens.
        helper.SaveEncrypted(New Configuration With {.SmtpHost = "saved.example.org", .ToEmailAddress = "to@example.org", .EmailLogin = "backup"}, Path.Combine(env.Settings, "data.dat"))
        Dim database As String = Env.NewDatabase(True)
        Dim smtp As SimpleSmtpServer = Env.StartSmtp()
        Dim loadedHost As String = Nothing
        Dim driver As New Driver
        driver.OnForm(Of FormEmail)(Sub(mail)
                                        loadedHost = mail.TextBoxSMTPHost.Text
                                        mail.TextBoxSMTPHost.Text = "127.0.0.1"
                                        ' NumericUpDown1 holds the SMTP port, which is set to the
                                        ' local server's port.
                                        mail.NumericUpDown1.Value = smtp.Configuration.Port
                                        mail.CheckBoxEnableSSL.Checked = False
                                        mail.CheckBoxUseDefaultCred.Checked = False
                                        mail.TextBoxFromEmail.Text = "backup@example.org"
                                        mail.TextBoxCopyTo.Text = ""
                                        ' This test mail goes to the local SMTP server and is the
                                        ' only one counted.
                                        mail.ButtonTest.PerformClick()
                                        ' The .invalid domain never resolves, so this second test
                                        ' must fail and say so.
                                        mail.TextBoxSMTPHost.Text = "host.invalid"
                                        mail.ButtonTest.PerformClick()
                                        ' The host is set back before OK, so the stored settings
                                        ' hold the working host.
                                        mail.TextBoxSMTPHost.Text = "127.0.0.1"
                                        mail.ButtonOK.PerformClick()
                                    End Sub)
        driver.OnForm(Of FormMain)(Sub(main)
                                       main.ButtonEmailSetup.PerformClick()
                                       main.Close()
                                   End Sub)
        Env.Start(driver, Env.Manual("-MANUAL", database))
        smtp.Stop()

        Assert.Equal("saved.example.org", loadedHost)
        ' Exactly one mail arrives, because the second test never reached a server.
        Assert.Equal(1, smtp.ReceivedEmailCount)
        Assert.Contains("Test message sent successfully.", driver.Shown())
        Assert.Contains("Failed to send message.", driver.Shown())
        Dim stored As Configuration = helper.LoadEncrypted(Path.Combine(env.Settings, "data.dat"), False)
        Assert.Equal("127.0.0.1", stored.SmtpHost)
        Assert.Equal(smtp.Configuration.Port, stored.SMTPPort)
    End Sub

    <Fact>
    Public Sub DeleteOldFilesKeepsTheNewestScheduledBackups()
        Dim env As New Env
        Dim folder As String = env.Folder("Schedule/Full")
        ' DeleteAfter 2 with the Files rule is expected to keep the two newest Sales backups and
        ' remove the oldest.
        Dim config As New BackupConfig With {.Folder = folder, .DeleteAfter = 2, .BackupDeleteType = BackupConfig.deleteTypes.Files}
        config.Databases.Add("[Sales]")
        Call New XmlHelper("EVVAZO").Save(config, Path.Combine(env.Settings, "full.dat"))
        Dim backups As New List(Of String)
        For age As Integer = 1 To 5
            ' Age 1 gives Sales-2026-12-05, last written a day ago, and age 5 gives
            ' Sales-2026-12-01, written five days ago, so backups(0) is the newest and backups(4)
            ' the oldest.
            Dim file As String = Path.Combine(folder, "Sales-2026-12-0" & (6 - age) & "-02-00-00-FULL-Sch.bak")
            IO.File.WriteAllText(file, "")
            IO.File.SetLastWriteTime(file, Now.AddDays(-age))
            backups.Add(file)
        Next
        ' A Stock backup 30 days old must stay, since only Sales is selected.
        Dim other As String = Path.Combine(folder, "Stock-2026-11-01-02-00-00-FULL-Sch.bak")
        IO.File.WriteAllText(other, "")
        IO.File.SetLastWriteTime(other, Now.AddDays(-30))
        Dim driver As New Driver
        driver.OnForm(Of FormMain)(Sub(main)
                                       ' At the start a thread deletes what is past the kept count.
                                       Assert.True(driver.WaitFor(Function() Not IO.File.Exists(backups(4))))
                                       ' This file is made after the start-up pass, so only the
                                       ' Delete button can remove it.
                                       Dim older As String = Path.Combine(folder, "Sales-2026-10-01-02-00-00-FULL-Sch.bak")
                                       IO.File.WriteAllText(older, "")
                                       IO.File.SetLastWriteTime(older, Now.AddDays(-40))
                                       main.ButtonDelBackup.PerformClick()
                                       Assert.False(IO.File.Exists(older))
                                       main.Close()
                                   End Sub)
        Env.Start(driver)
        ' The two newest Sales backups are kept; the middle ones are not checked.
        Assert.True(backups.Take(2).All(Function(f) IO.File.Exists(f)))
        Assert.True(IO.File.Exists(other))
        Assert.Contains("Deleting Process completed", driver.Shown())
    End Sub

    <Fact>
    Public Sub RestoreAttachStartsTheRestoreProgram()
        Dim env As New Env
        ' The restore program's log sits in the application's folder. It is deleted first, so its
        ' appearing shows a new start.
        Dim log As String = Path.Combine(Application.StartupPath, "Restore.SQL.Server.log")
        IO.File.Delete(log)
        Dim driver As New Driver
        driver.OnForm(Of FormMain)(Sub(main)
                                       main.buttonRestore.PerformClick()
                                       Assert.True(driver.WaitFor(Function() IO.File.Exists(log), 10))
                                       main.Close()
                                   End Sub)
        Env.Start(driver)
        ' The log must record that the restore program started.
        Assert.Contains("started", IO.File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub DeleteOldFilesFinishesWhenTheTransactionFolderIsMissing()
        Dim env As New Env
        ' These settings use the Days rule with DeleteAfter 5.
        Dim config As New BackupConfig With {.Folder = env.Folder("Schedule/Full"), .DeleteAfter = 5, .BackupDeleteType = BackupConfig.deleteTypes.Days}
        config.Databases.Add("[Sales]")
        Call New XmlHelper("EVVAZO").Save(config, Path.Combine(env.Settings, "full.dat"))
        ' The same object is changed after full.dat is saved, so transaction.dat differs only in
        ' type and folder.
        config.BackupType = BackupConfig.BackupTypes.Transaction
        ' The folder path is built with Path.Combine and nothing here creates it, so the
        ' transaction folder does not exist when the delete runs.
        config.Folder = Path.Combine(env.Root, "Schedule/Tran")
        Call New XmlHelper("EVVAZO").Save(config, Path.Combine(env.Settings, "transaction.dat"))
        Dim driver As New Driver
        driver.OnForm(Of FormMain)(Sub(main)
                                       main.ButtonDelBackup.PerformClick()
                                       main.Close()
                                   End Sub)
        Env.Start(driver)
        ' The delete still finishes and shows its message for the case where no transaction files
        ' were deleted.
        Assert.Contains("No Transaction backup files deleted...", driver.Shown())
    End Sub
End Class
