' Runs one scheduled SQL Server backup, full or transaction log, for each database in the saved
' settings, then verifies, compresses, mirrors and reports on the resulting files. PerformBackup
' picks a settings file by backup type and loads it, then builds an SMO connection for the backups
' and a connection string to master for the helper calls. Each database is backed up through SMO
' and optionally verified; full runs also back up msdb and master and may compress the files to
' .7z before they are copied to up to two mirror folders. All progress builds up in one log
' string, which is written to the current log file only when some step failed and is appended to
' the history log at the end.
Imports System.IO
Imports System.Web.Mail
Imports System.Data.SqlClient
Imports Microsoft.SqlServer.Management.Smo


Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shared method, so it works only through shared state such as _xmlHelp and _testing. Each
    ''' failure path sets noErrorflag to False so that the Finally block writes the log and shows
    ''' the tray balloon.
    ''' </summary>
    Private Shared Sub PerformBackup(backupType As BackupConfig.BackupTypes)
        Dim backupLogText As String = ""
        Dim backupStatus As String = ""
        Dim dtStart As Date = Now
        ' Starts as the per-user application data folder and becomes the path of the .dat file
        ' that _xmlHelp.Load reads. The same path is later passed to deleteOldBackupFiles.
        Dim logfile As String = Application.LocalUserAppDataPath & "\"
        Dim currentLogFile As String = ""
        Dim backupstart As DateTime = DateTime.Now
        Dim backupLogFolder As String = ""
        Dim historyLogFilePath As String = ""
        Dim noErrorflag As Boolean = True
        Dim connstr As String = ""
        Dim sevenZipFileToMirror As String

        Try
            Select Case backupType
                Case BackupConfig.BackupTypes.Full
                    logfile = logfile & "full.dat"
                    backupStatus = "Full"
                Case BackupConfig.BackupTypes.Transaction
                    ' A transaction run reads transaction.dat only when that file exists.
                    ' Otherwise it reuses full.dat, and the Full-to-Tran folder renames below then
                    ' give it its own folders.
                    If File.Exists(logfile & "transaction.dat") Then
                        logfile = logfile & "transaction.dat"
                    Else
                        logfile = logfile & "full.dat"
                    End If
                    backupStatus = "Transaction Log"
            End Select

            ' The log files are named first, so that a failure while the settings load is logged.
            backupLogFolder = Application.StartupPath & "\BackupLog"
            If Not My.Computer.FileSystem.DirectoryExists(backupLogFolder) Then My.Computer.FileSystem.CreateDirectory(backupLogFolder)

            If backupType = BackupConfig.BackupTypes.Full Then
                ' Full and transaction runs keep separate current and history logs, so one kind of
                ' run never deletes or overwrites the other's current log.
                currentLogFile = backupLogFolder & "\CURRENT_FULL_LOG_Schedule.log"
                historyLogFilePath = backupLogFolder & "\HISTORY_FULL_LOG_Schedule.log"
            Else
                currentLogFile = backupLogFolder & "\CURRENT_TRAN_LOG_Schedule.log"
                historyLogFilePath = backupLogFolder & "\HISTORY_TRAN_LOG_Schedule.log"
            End If

            Dim backupCnf = _xmlHelp.Load(logfile)
            ' An empty Folder is taken as a blank or failed load, and the same file is read again
            ' through a helper keyed by the upper-case machine name.
            If String.IsNullOrEmpty(backupCnf.Folder) Then
                'Restoring last saved config if data not found
                Dim xmlHelpNameWise As New XmlHelper(Environment.MachineName.ToUpper)
                backupCnf = xmlHelpNameWise.Load(logfile)
            End If
            If Not String.IsNullOrEmpty(backupCnf.ConnectDB) Then
                'only while connections
                backupCnf = Utilities.loadScheduleBackupSettings("Server=" & backupCnf.SourceServer & "; UID=" & backupCnf.SourceLogin & "; PWD=" & backupCnf.SourcePassword & " ; database=" & backupCnf.ConnectDB & ";", backupCnf)
            End If

            ' The literal "Master" in this string is what later steps replace to point at another
            ' database, for example "database=Master;" becomes "database=Sales;". String.Replace
            ' is case-sensitive, so this spelling must stay as it is.
            connstr = " Server=" & backupCnf.SourceServer & If(backupCnf.SourceLoginSecure, "; Integrated Security=True", "; UID=" & backupCnf.SourceLogin & "; PWD=" & backupCnf.SourcePassword) & " ; database=Master; "
            ' Builds a zero-padded year-month-day-hour-minute-second stamp in 24-hour form, for
            ' example month 3 becomes "03", so backup file names sort in time order.
            Dim strtime As String = backupstart.Year & "-" & String.Format("{0:00}", backupstart.Month) & "-" & String.Format("{0:00}", backupstart.Day) & "-" & String.Format("{0:00}", backupstart.Hour) & "-" & String.Format("{0:00}", backupstart.Minute) & "-" & String.Format("{0:00}", backupstart.Second)

            'In case of Transaction log backup fullpath and mirrorlogfolder doesn't have "Tran" folder
            'Updating the Full folder with "Tran"

            If backupType = BackupConfig.BackupTypes.Transaction Then
                ' Every "Full" in each path becomes "Tran", for example "D:\Backup\Full" becomes
                ' "D:\Backup\Tran". The match is case-sensitive. If a mirror folder is Nothing,
                ' Replace throws and the outer Catch ends the run.
                backupCnf.Folder = backupCnf.Folder.Replace("Full", "Tran")
                backupCnf.MirrorFolder = backupCnf.MirrorFolder.Replace("Full", "Tran")
                backupCnf.MirrorFolder1 = backupCnf.MirrorFolder1.Replace("Full", "Tran")
            End If

            ' The current log is removed at the start of each run unless it is read-only. Because
            ' it is rewritten only on failure, a fully successful run leaves no current log
            ' behind.
            If File.Exists(currentLogFile) And Not My.Computer.FileSystem.GetFileInfo(currentLogFile).IsReadOnly Then My.Computer.FileSystem.DeleteFile(currentLogFile)
            backupLogText = backupLogText & "SQL Server Backup Log:" & vbNewLine
            backupLogText = backupLogText & "Date Begin:" & dtStart.ToString & vbNewLine
            backupLogText = backupLogText & "=============================================================" & vbNewLine
            ' Lets pending window messages run, since the whole backup runs on the calling thread.
            Application.DoEvents()

            Dim connection As New Microsoft.SqlServer.Management.Common.ServerConnection(backupCnf.SourceServer)
            If backupCnf.SourceLoginSecure Then
                connection.LoginSecure = True
            Else
                connection.LoginSecure = False
                connection.Login = backupCnf.SourceLogin
                connection.Password = backupCnf.SourcePassword
            End If
            ' Zero means no time limit, so long backups of large databases are not cut off by a
            ' timeout.
            connection.ConnectTimeout = 0
            connection.StatementTimeout = 0
            Dim server As New Microsoft.SqlServer.Management.Smo.Server(connection)
            ' One slot per configured database. i advances only after a backup succeeds, so the
            ' successful names fill the front and any failed slots stay Nothing at the end. An
            ' empty database list gives an empty array.
            Dim bakfiles As String() = New String(backupCnf.Databases.Count - 1) {}
            Dim i As Integer = 0

            For Each database_field As String In backupCnf.Databases
                ' Database entries are bracketed, and Substring(1, Length - 2) strips the first
                ' and last characters, so "[Sales]" is shown as "Sales". The dialog blocks the run
                ' until the user answers. If the user answers No, the log backup is still
                ' attempted and its failure is logged below.
                If backupType = BackupConfig.BackupTypes.Transaction AndAlso Not isFullRecoveryModel(database_field, connstr) Then
                    If MessageBox.Show("Database " & database_field.Substring(1, database_field.Length - 2) & " is not in FULL recovery mode !!" & vbNewLine & "Transaction Log backup can not be taken..." & vbNewLine & vbNewLine & "Would you like to change Recovery Model to 'FULL' ?", "Backup Error", MessageBoxButtons.YesNo, MessageBoxIcon.Error) = Windows.Forms.DialogResult.Yes Then
                        setFullRecoveryModel(database_field, connstr)
                    End If
                End If
                Dim backupFileName As String = ""
                Try
                    Dim backupDB As New Microsoft.SqlServer.Management.Smo.Backup

                    ' SMO takes the bare name, so "[Sales]" becomes "Sales".
                    backupDB.Database = Replace(Replace(database_field.ToString(), "[", ""), "]", "")
                    If _testing Then
                        ' Mid takes the first four letters of the upper-cased enum name, so Full
                        ' gives "FULL" and Transaction gives "TRAN", for example
                        ' "Sales-<strtime>-FULL-Sch.bak". Transaction runs always use TRAN,
                        ' whatever BackupType is configured.
                        backupFileName = backupDB.Database & "-" & strtime & "-" & Mid(backupCnf.BackupType.ToString.ToUpper, 1, 4) & "-Test.bak"
                    Else
                        If backupType = BackupConfig.BackupTypes.Transaction Then
                            backupFileName = backupDB.Database & "-" & strtime & "-TRAN-Sch.bak"
                        Else
                            backupFileName = backupDB.Database & "-" & strtime & "-" & Mid(backupCnf.BackupType.ToString.ToUpper, 1, 4) & "-Sch.bak"
                        End If
                    End If

                    ' Falls back to the default schedule path when the folder is missing. Because
                    ' backupCnf.Folder itself is reassigned, the verification, compression,
                    ' mirroring and application-backup steps all use the fallback too.
                    If String.IsNullOrEmpty(backupCnf.Folder) Or Not My.Computer.FileSystem.DirectoryExists(backupCnf.Folder) Then
                        backupCnf.Folder = Utilities.getDefaultBackupPath("Schedule", server.ToString)
                    End If
                    backupDB.Devices.AddDevice(CheckPath(backupCnf.Folder) & "\" & backupFileName, DeviceType.File)

                    ' Settings configured for Full give a database backup on full runs and a
                    ' truncating log backup on transaction runs. Settings configured for
                    ' Transaction always give a log backup.
                    If backupCnf.BackupType = BackupConfig.BackupTypes.Full Then
                        If backupType = BackupConfig.BackupTypes.Transaction Then
                            backupDB.Action = BackupActionType.Log
                            backupDB.LogTruncation = BackupTruncateLogType.Truncate
                        Else
                            backupDB.Action = BackupActionType.Database
                        End If
                    ElseIf backupCnf.BackupType = BackupConfig.BackupTypes.Transaction Then
                        backupDB.Action = BackupActionType.Log
                        backupDB.LogTruncation = BackupTruncateLogType.Truncate
                    End If
                    ' Initialize overwrites any backup sets already in the file instead of
                    ' appending to them.
                    backupDB.Initialize = True
                    backupDB.PercentCompleteNotification = 10
                    backupDB.Checksum = backupCnf.CheckSum

                    Application.DoEvents()
                    backupDB.SqlBackup(server)

                    ' The name is recorded only after SqlBackup returns, so only files that were
                    ' written take part in compression and mirroring.
                    bakfiles(i) = backupFileName
                    i = i + 1
                    backupLogText = backupLogText & backupStatus & " backup Database " & database_field.ToString() & " to " & backupDB.Devices(0).Name & " completed @" & Date.Now.ToString & vbNewLine

                    If backupType = BackupConfig.BackupTypes.Transaction Then
                        'restore the .TRAN file immediately above the original
                        Dim restoreDbName As String = backupDB.Database
                        ' One "_P" suffix, in either case, is stripped, so the log backup of
                        ' "Sales_P" is restored into "Sales". A name that still ends in "_p" after
                        ' stripping, such as "X_P_P" becoming "X_P", is not restored. A restore
                        ' failure lands in the same Catch and is logged as a failed backup, even
                        ' though the file name is already recorded.
                        If backupDB.Database.ToUpper.EndsWith("_P") Then
                            restoreDbName = restoreDbName.Substring(0, restoreDbName.Length - 2)
                        End If
                        If Not restoreDbName.ToLower.EndsWith("_p") Then
                            Utilities.RestoreServerDB(connstr.Replace("Master", restoreDbName), restoreDbName, backupCnf.Folder & "\" & backupFileName)
                        End If
                    End If
                Catch ex As Exception
                    noErrorflag = False
                    ' Takes the inner exception's message when one exists, since SMO wraps the
                    ' server error.
                    backupLogText = backupLogText & backupStatus & " backup Database " & database_field.ToString() & " failed " & If(ex.InnerException, ex).Message.ToString & " @" & Date.Now.ToString & vbNewLine
                End Try

                'verify the .BAK file here after each BACKUP
                If backupCnf.Verify Then
                    ' Runs whether or not the backup above succeeded. After a failed backup, the
                    ' verification failure is logged as well.
                    Try
                        Dim restoreDB As New Microsoft.SqlServer.Management.Smo.Restore
                        restoreDB.Devices.AddDevice(CheckPath(backupCnf.Folder) & "\" & backupFileName, DeviceType.File)
                        restoreDB.PercentCompleteNotification = 10
                        Application.DoEvents()

                        ' SqlVerify checks the backup set in the file without restoring it, and a
                        ' False result marks the run as failed.
                        If Not restoreDB.SqlVerify(server) Then
                            noErrorflag = False
                            backupLogText = backupLogText & "Verification failed " & backupStatus & " backup of Database " & database_field.ToString() & " from device " & restoreDB.Devices(0).Name & " @" & Date.Now.ToString & vbNewLine
                        Else
                            backupLogText = backupLogText & "Verifying " & backupStatus & " backup of Database " & database_field.ToString & " from " & restoreDB.Devices(0).Name & " completed @" & Date.Now.ToString & vbNewLine
                        End If
                    Catch ex As Exception
                        noErrorflag = False
                        backupLogText = backupLogText & "Verification failed for " & backupStatus & " backup of Database " & database_field.ToString() & "Error: " & If(ex.InnerException, ex).Message.ToString & " @" & Date.Now.ToString & vbNewLine
                    End Try
                End If
                ' Called for each database, whether its backup succeeded or failed.
                updateBackupDate(connstr, database_field, backupStatus)
            Next

            'Need to update msdb locally at the database location
            'msdb is the SQL Server Agent database, it contains the backup & restore tables...so storing the msdb db at the database location
            If backupStatus = "Full" Then
                ' System databases are backed up only on full runs, into the same folder as the
                ' user backups. A failure is logged as for the user databases, and the run goes on.
                For Each systemDatabase As String In {"msdb", "master"}
                    Try
                        BackupDatabase(server, systemDatabase, backupCnf.Folder)
                    Catch ex As Exception
                        noErrorflag = False
                        backupLogText = backupLogText & backupStatus & " backup Database " & systemDatabase & " failed " & If(ex.InnerException, ex).Message.ToString & " @" & Date.Now.ToString & vbNewLine
                    End Try
                Next
            End If

            If backupStatus = "Full" AndAlso backupCnf.CompressBackup Then

                Dim objMainForm As New FormMain

                Dim fpath As String = backupCnf.Folder
                For Each filename As String In bakfiles
                    ' The slots of databases whose backup failed are empty.
                    If filename Is Nothing Then Continue For
                    ' Drops the four-character ".bak" and adds ".7z", so
                    ' "Sales-<strtime>-FULL-Sch.bak" becomes "Sales-<strtime>-FULL-Sch.7z".
                    objMainForm.compressBackupFile(fpath & "\" & filename, fpath & "\" & filename.Substring(0, filename.Length - 4) & ".7z")
                Next


            End If

            ' For each recorded file, the .7z beside it is mirrored if it exists, otherwise the
            ' .bak. Either way the .bak must still exist. An empty slot turns the path into the
            ' folder plus a backslash, which File.Exists reports as missing, so that slot is
            ' logged as skipped.
            For Each backupFileToMirror As String In bakfiles
                Try
                    If IO.File.Exists(CheckPath(backupCnf.Folder) & "\" & backupFileToMirror) Then
                        sevenZipFileToMirror = backupFileToMirror.Substring(0, backupFileToMirror.Length - 4) & ".7z"
                        If backupCnf.MirrorFolder <> "" Then
                            ' Whether the folder was created is judged only by the
                            ' Directory.Exists check that follows.
                            createDirectory(backupCnf.MirrorFolder)
                            If System.IO.Directory.Exists(backupCnf.MirrorFolder) Then
                                If IO.File.Exists(CheckPath(backupCnf.Folder) & "\" & sevenZipFileToMirror) Then
                                    ' Overwrite is False, so a file already in the mirror throws,
                                    ' and the Catch below logs a mirroring error.
                                    IO.File.Copy(CheckPath(backupCnf.Folder) & "\" & sevenZipFileToMirror, CheckPath(backupCnf.MirrorFolder) & "\" & sevenZipFileToMirror, False)
                                    backupLogText = backupLogText & "Mirroring first backup file for " & backupStatus & " backup of Database " & backupFileToMirror & " copied to " & backupCnf.MirrorFolder & " completed @ " & Date.Now.ToString & vbNewLine
                                Else
                                    IO.File.Copy(CheckPath(backupCnf.Folder) & "\" & backupFileToMirror, CheckPath(backupCnf.MirrorFolder) & "\" & backupFileToMirror, False)
                                    backupLogText = backupLogText & "Mirroring first backup file for " & backupStatus & " backup of Database " & backupFileToMirror & " copied to " & backupCnf.MirrorFolder & " completed @ " & Date.Now.ToString & vbNewLine
                                End If
                            Else
                                noErrorflag = False
                                backupLogText = backupLogText & "Skipping mirroring as first mirroring folder " & backupCnf.MirrorFolder & " could not be found." & vbNewLine
                            End If
                        Else
                            'Mirroring item if null in config
                            createDirectory(Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\\Backup\\Schedule")
                        End If
                        ' The second mirror is tried on its own. An exception from the first copy
                        ' skips it for that file, though.
                        If backupCnf.MirrorFolder1 <> "" Then

                            createDirectory(backupCnf.MirrorFolder1)
                            If System.IO.Directory.Exists(backupCnf.MirrorFolder1) Then
                                If IO.File.Exists(CheckPath(backupCnf.Folder) & "\" & sevenZipFileToMirror) Then
                                    ' OnlyErrorDialogs may show an error dialog, and
                                    ' ThrowException turns a cancel into an
                                    ' OperationCanceledException, which is logged as a
                                    ' cancellation below.
                                    FileIO.FileSystem.CopyFile(CheckPath(backupCnf.Folder) & "\" & sevenZipFileToMirror, CheckPath(backupCnf.MirrorFolder1) & "\" & sevenZipFileToMirror, FileIO.UIOption.OnlyErrorDialogs, FileIO.UICancelOption.ThrowException)
                                    backupLogText = backupLogText & "Mirroring second backup file for " & backupStatus & " backup of Database " & backupFileToMirror & " copied to " & backupCnf.MirrorFolder1 & " completed @ " & Date.Now.ToString & vbNewLine
                                Else
                                    FileIO.FileSystem.CopyFile(CheckPath(backupCnf.Folder) & "\" & backupFileToMirror, CheckPath(backupCnf.MirrorFolder1) & "\" & backupFileToMirror, FileIO.UIOption.OnlyErrorDialogs, FileIO.UICancelOption.ThrowException)
                                    backupLogText = backupLogText & "Mirroring second backup file for " & backupStatus & " backup of Database " & backupFileToMirror & " copied to " & backupCnf.MirrorFolder1 & " completed @ " & Date.Now.ToString & vbNewLine
                                End If
                            Else
                                noErrorflag = False
                                backupLogText = backupLogText & "Skipping mirroring as second mirroring folder " & backupCnf.MirrorFolder1 & " could not be found." & vbNewLine
                            End If
                        End If
                    Else
                        noErrorflag = False
                        backupLogText = backupLogText & "Skipping mirroring as file " & CheckPath(backupCnf.Folder) & "\" & backupFileToMirror & " could not be found." & vbNewLine
                    End If
                Catch ex As Exception
                    noErrorflag = False
                    If TypeOf ex Is OperationCanceledException Then
                        backupLogText = backupLogText & "Cancelled mirroring the backup file for " & backupStatus & " backup of Database " & backupFileToMirror & " by user/system request, Error: " & If(ex.InnerException, ex).Message.ToString & " @" & Date.Now.ToString & vbNewLine
                    Else
                        backupLogText = backupLogText & "Error while mirroring the backup file for " & backupStatus & " backup of Database " & backupFileToMirror & ", Error: " & If(ex.InnerException, ex).Message.ToString & " @" & Date.Now.ToString & vbNewLine
                    End If
                End Try
                backupLogText = backupLogText & vbNewLine
            Next

            backupLogText = backupLogText & vbNewLine
            Application.DoEvents()
            'handle test case
            If _testing Then
                _testing = False
                Return
            End If

            'Run only after full backup
            'Full application backup to be done after full backup is over
            If backupStatus = "Full" Then
                ' The three folders are joined with semicolons and handed to applicationBackupCopy
                ' on a new thread. The run does not wait for that thread, so the log records only
                ' that the copy started.
                Dim pathsToBackup As String = backupCnf.Folder & ";" & backupCnf.MirrorFolder & ";" & backupCnf.MirrorFolder1
                Dim th As New System.Threading.Thread(AddressOf My.Forms.FormMain.applicationBackupCopy)
                th.Start(pathsToBackup)
                backupLogText &= " Application backup being done at " & Date.Now.ToString & vbNewLine
            End If

            'delete old db files
            backupLogText &= deleteOldBackupFiles(logfile)

            'Update Status in WCF table if found 
            Dim DBname As String = backupCnf.Databases(0).ToString
            DBname = DBname.Replace("[", "")
            DBname = DBname.Replace("]", "")


            If DBname.EndsWith("_P") Then DBname = DBname.Substring(0, DBname.Length - 2)
            connstr = connstr.Replace("Master", DBname)
            Dim lastBackupVal As String = String.Empty

            If backupStatus = "Full" Then
                lastBackupVal = Utilities.getLastBackupStatus(connstr, DBname, "FULL")
                ' DateTime.Parse throws on text it cannot read, which sends the run to the outer
                ' Catch. A valid value is reformatted as month-day-year with 12-hour time.
                lastBackupVal = DateTime.Parse(lastBackupVal).ToString("MM-dd-yyyy hh:mm:ss tt")

                ' A return of "1" counts as success, and any other value is logged as a connection
                ' failure.
                If Utilities.updateBackupStatusInWCF(connstr, lastBackupVal) = "1" Then
                    backupLogText &= "WCF backup updated successfully" & vbNewLine
                Else
                    backupLogText &= "WCF backup updation failed due internet connection !" & vbNewLine
                End If
            End If
            backupLogText &= vbNewLine

            'Sending the backup report by mail
            Dim checkCM661 As Boolean = Utilities.getConfigNByID(connstr, "#CM661")
            ' The report is mailed only when the "#CM661" setting is true, and that setting is
            ' read through the retargeted connection string.
            If checkCM661 Then
                Application.DoEvents()
                Dim str As String = String.Empty

                Dim dtEnd As Date = Now
                backupLogText = backupLogText & vbNewLine & "BackUp Start Date and Time : " & backupstart.ToString
                backupLogText = backupLogText & vbNewLine & "BackUp End Date and Time : " & dtEnd.ToString

                str = "SQL Server Backup Report @ " & Date.Now.ToString() & vbNewLine & backupLogText & vbNewLine & "Backup Operation Time : " & DateDiff(DateInterval.Minute, dtStart, dtEnd).ToString & " Minute(s)." & vbNewLine & "End of Log"

                Dim dsConfig As DataSet = Utilities.fillConfigSub(connstr, "#CM661")

                Dim strReturn As String = Utilities.SendEmailAlert(str, dsConfig)
                ' A non-empty return is the error text from sending the mail.
                If strReturn <> "" Then
                    'Error occured, log the error
                    backupLogText = backupLogText & "Failed to send email for " & backupStatus & " backup notification. Error: " & strReturn & vbNewLine
                End If
            End If

            ' This line is added whenever the code gets this far, even after per-database or
            ' mirroring failures. noErrorflag, not this text, decides whether the current log is
            ' written.
            backupLogText = backupLogText & backupStatus & " Backup completed successfully @ " & Now.ToString & vbNewLine & "End of Log."
            backupLogText = backupLogText & vbNewLine & "***************************************************************" & vbNewLine

            Application.DoEvents()
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            ' Any exception outside the per-step handlers ends the run here. The Finally block
            ' still runs afterwards and appends the same text to the history log.
            backupLogText = backupLogText & "Unknown error " & ex.Message & " while backup." & vbNewLine
            My.Computer.FileSystem.WriteAllText(currentLogFile, backupLogText, False)
            Return
        Finally
            ' On any recorded failure the whole log replaces the current log file and a tray
            ' balloon appears. The balloon text always names the mirror folders, whichever step
            ' failed.
            If Not noErrorflag Then
                noErrorflag = True
                My.Computer.FileSystem.WriteAllText(currentLogFile, backupLogText, False)

                Dim notifyIcon As System.Windows.Forms.NotifyIcon
                notifyIcon = New NotifyIcon
                notifyIcon.Visible = True
                notifyIcon.BalloonTipTitle = "Schedule Backup"
                notifyIcon.BalloonTipText = "Backup file could not copy to mirror folder(s)"
                notifyIcon.Icon = System.Drawing.SystemIcons.Application
                notifyIcon.ShowBalloonTip(6000)
                ' The icon stays for the time the balloon is shown.
                Threading.Thread.Sleep(6000)
                For i As Integer = 1 To 1000
                    If i = 1000 Then
                        notifyIcon.Dispose()
                    End If
                Next
            End If

            ' The history log is appended to unless it exists and is read-only, in which case it
            ' is left unchanged.
            If Not File.Exists(historyLogFilePath) OrElse Not My.Computer.FileSystem.GetFileInfo(historyLogFilePath).IsReadOnly Then My.Computer.FileSystem.WriteAllText(historyLogFilePath, backupLogText, True)
            Application.DoEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Shows the value's ToString in a message box titled "Backup".
    ''' </summary>
    Private Sub showMsg(msg As Object)
        MessageBox.Show(msg.ToString, "Backup")
    End Sub

End Class
