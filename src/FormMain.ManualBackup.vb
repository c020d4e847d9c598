Imports System.IO
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports System.Threading


Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Performs the Manual Backup of the database
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub PerformManualBackup()
        ' The button stays disabled while the backup runs. It is re-enabled after a full run,
        ' after a failed database backup and after a mirroring error.
        ButtonShrink.Enabled = False
        Dim logText As String = ""
        ' currTime marks the start of the run. At the e-mail step it is compared with the end time
        ' to report how long the operation took in minutes.
        Dim currTime As DateTime = Now()
        Dim backupType As String = ComboBoxBackupTypes.Text()
        Dim mirrorCopyStarted As Boolean = False
        Dim currentLogFile As String = ""
        Dim historyLogFile As String = ""
        Dim date_str As String
        Dim now_ As DateTime = DateTime.Now ' Date Time used in the backup file name
        Dim logPath As String = ""

        ' A new progress form is created for every run. The Finally block closes and disposes it
        ' on every exit path, including each Exit Sub.
        _progressForm = New FormProgress
        Try
            ' The stamp is yyyy-MM-dd-HH-mm with two-digit parts and no seconds. Two runs in the
            ' same minute therefore produce the same file name, and Initialize = True overwrites
            ' the earlier file.
            date_str = now_.Year & "-" + String.Format("{0:00}", now_.Month) & "-" + String.Format("{0:00}", now_.Day) & "-" + String.Format("{0:00}", now_.Hour) & "-" + String.Format("{0:00}", now_.Minute)

            ' Log files are kept in a BackupLog folder under the program's folder, which is
            ' created on first use.
            logPath = Application.StartupPath & "\BackupLog"
            If Not My.Computer.FileSystem.DirectoryExists(logPath) Then
                My.Computer.FileSystem.CreateDirectory(logPath)
            End If
            currentLogFile = logPath & "\CURRENT_LOG_Manual.log"
            historyLogFile = logPath & "\HISTORY_LOG_Manual.log"

            logText += "SQL Server Backup Log:" & vbCrLf
            logText += "Date Begin:" & currTime.ToString & vbCrLf
            logText += "=============================================================" & vbCrLf

            Dim backupPath As String
            Dim mirrorBackupPath As String

            ' If the primary folder is blank, a default path is offered. Cancelling ends the
            ' method before any connection is made.
            If String.IsNullOrEmpty(TextBoxFolder.Text.Trim()) Then
                Dim path As String = Utilities.getDefaultBackupPath("Manual", TextBoxSourceServer.Text)
                If MsgBox("Primary Backup path not set !" & vbCrLf & "Do you want to set below mentioned path ?" & vbCrLf _
                          & vbCrLf & "Path : " & path, MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                    TextBoxFolder.Text = path
                Else
                    Exit Sub
                End If
            End If

            backupPath = TextBoxFolder.Text

            mirrorBackupPath = TextBoxMirrorFolder.Text
            Dim mirrorBackupPath1 As String = TextBoxMirrorFolder1.Text
            Dim serverName As String = TextBoxSourceServer.Text

            ' The bar stays hidden until the folders and the database selection have been checked.
            _progressForm.ProgressBar1.Visible = False

            _progressForm.Label1.Text = "Processing Manual Backup. Please wait..."
            _progressForm.Show()

            ' Only a missing primary folder aborts the run. A missing mirror folder below only
            ' produces a warning, and the backup goes on.
            If Not Directory.Exists(backupPath) Then
                Dim path As String = Utilities.getDefaultBackupPath("Manual", TextBoxSourceServer.Text)
                MsgBox(backupPath & vbCrLf & "Manual backup aborted ! Server backup folder not exists !")
                logText += "Manual backup aborted ! Server backup folder '" & backupPath & "' not accessible." & vbCrLf
                Exit Sub
            End If

            ' Directory.Exists("") is False, so an empty mirror box is excluded by the
            ' IsNullOrEmpty test rather than by the existence check.
            If Not String.IsNullOrEmpty(mirrorBackupPath) And Not Directory.Exists(mirrorBackupPath) Then
                MsgBox(mirrorBackupPath & vbCrLf & "Local/Mirror backup folder-I can not find ! " & vbCrLf & vbCrLf _
                    & "Manual backup file will not copy to this folder")
                logText += "Mirror Folder-I -> '" & mirrorBackupPath & "' not found, Manual backup fil not copied to this folder." & vbCrLf
            End If

            If Not String.IsNullOrEmpty(mirrorBackupPath1) And Not Directory.Exists(mirrorBackupPath1) Then
                MsgBox(mirrorBackupPath1 & vbCrLf & "Local/Mirror backup folder-II can not find ! " & vbCrLf & vbCrLf _
                    & "Manual backup file will not copy to this folder")
                logText += "Mirror Folder-II -> '" & mirrorBackupPath1 & "' not found, Manual backup file not copied to this folder." & vbCrLf
            End If

            Me.Cursor = Cursors.WaitCursor
            Dim conn As ServerConnection

            conn = New ServerConnection(serverName)
            If _sourceLoginSecure Then
                conn.LoginSecure = True
            Else
                conn.LoginSecure = False
                conn.Login = _sourceLogin
                conn.Password = _sourcePassword
            End If
            ' Both timeouts are zero, which removes the limit. A long backup is therefore not cut
            ' off by SMO's statement timeout.
            conn.ConnectTimeout = 0
            conn.StatementTimeout = 0
            Dim sqlServer As Server
            sqlServer = New Server(conn)

            ' getDbSelectList ends each checked item with a comma. For example, "[A],[B]," becomes
            ' "[A],[B]" here and then splits into {"[A]","[B]"}.
            Dim dbname As String = getDbSelectList()
            If String.IsNullOrEmpty(dbname) Then
                MessageBox.Show("No Database selected !! ")
                Exit Sub
            Else
                dbname = dbname.Substring(0, dbname.Length - 1)
            End If
            _progressForm.ProgressBar1.Maximum = 100
            _progressForm.ProgressBar1.Visible = True

            ' DoEvents lets the progress form paint before the long, blocking work on the UI
            ' thread begins.
            Application.DoEvents()

            Dim databases() As String = dbname.Split(","c)
            Dim smoBackup As Backup

            Dim backupCount As Integer = 0 ' to count the backup files , to reduce the size of series if one database fails to backup

            ' The array has one slot per database. Any failed backup ends the method, so every
            ' slot is filled by the time the loop completes.
            Dim backupFiles(databases.Length - 1) As String 'Array for all of the backup file names to be used by multithreaded copy operations
            For Each database In databases

                ' The free-space check runs only for local paths. A folder starting with "\\"
                ' skips it, and the backup is attempted without any check.
                If Not TextBoxFolder.Text.StartsWith("\\") Then
                    ' To take Locally present backup so Disk Space may be checked !
                    Dim requiredSpace As Double = getDatabaseSize(sqlServer, (Replace(Replace(database.ToString, "[", ""), "]", "")))
                    Dim freeDiskSpaceAvailabe As Double = getFreeDiskSpace(TextBoxFolder.Text)
                    ' If the size is equal to or larger than the free space, the whole run stops.
                    ' Databases already backed up in this run keep their files, but they are not
                    ' mirrored or logged.
                    If requiredSpace >= freeDiskSpaceAvailabe Then
                        logText += "Low Disk Space in path " & TextBoxFolder.Text & " Backup of database " & database.ToString() & " can not be taken..." & DateTime.Now.ToString & vbCrLf
                        MessageBox.Show("No enough disk space available in path " & TextBoxFolder.Text & vbCrLf & "Manual Backup failed ! ")
                        Exit Sub
                    End If
                End If

                ' The size query takes the name without brackets, so "[Sales]" is passed as
                ' "Sales".
                Dim ds As DataSet = getDatabaseSizeByDB((Replace(Replace(database.ToString, "[", ""), "]", "")))
                If (ds.Tables.Count > 0) And (ds.Tables(0).Rows.Count > 0) Then
                    'Log file size shrink check for manual backup
                    Dim matchingRows() As DataRow = ds.Tables(0).Select("Type_desc='LOG'")
                    ' The warning is given only when there is exactly one LOG row. A database with
                    ' several log files is not checked. Going over 2048 MB only warns, and the
                    ' backup continues.
                    If (matchingRows.Length = 1) Then
                        If Double.Parse(matchingRows(0).Item("sizeMB").ToString) > 2048 Then
                            logText += "LOG File size exceeds 2 GB ! " & vbCrLf
                            MessageBox.Show("LOG File size exceeded ! " & vbCrLf & "LDF Size : " & matchingRows(0).Item("sizeMB").ToString & " MB" & vbCrLf & "Please shrink the database " & (Replace(Replace(database.ToString, "[", ""), "]", "")), "Backup")
                        End If
                    End If
                End If
                Dim backupFileName As String = ""
                Try
                    smoBackup = New Backup ' TIME GOES ON CHANGING IN FILE NAME
                    smoBackup.Database = (Replace(Replace(database.ToString, "[", ""), "]", ""))

                    ' Mid takes the first four characters of the type. For example, "Sales" with
                    ' "Transaction" gives "Sales-<stamp>-CP-Tran.bak", and "Full" gives
                    ' "...-CP-Full.bak".
                    backupFileName = smoBackup.Database & "-" & date_str & "-CP-" & Mid(backupType, 1, 4) & ".bak"

                    smoBackup.Devices.AddDevice(CheckPath(TextBoxFolder.Text) + "\" + backupFileName, DeviceType.File)

                    ' The comparison ignores case. Only "full" and "transaction" set Action
                    ' explicitly.
                    If backupType.ToLower() = "full" Then
                        smoBackup.Action = BackupActionType.Database
                    ElseIf backupType.ToLower() = "transaction" Then
                        smoBackup.Action = BackupActionType.Log
                        smoBackup.LogTruncation = BackupTruncateLogType.Truncate
                    End If

                    smoBackup.Initialize = True
                    smoBackup.PercentCompleteNotification = 10
                    smoBackup.Checksum = CheckBoxCheckSum.Checked
                    ' Increment stops at Maximum, so with many databases the bar simply stays
                    ' full.
                    _progressForm.ProgressBar1.Increment(5)
                    _progressForm.Label1.Text = "Manual backup of database " & database.ToString() & "..."
                    ' SqlBackup blocks the UI thread until the backup finishes. This DoEvents
                    ' makes sure the new label is drawn first.
                    Application.DoEvents()
                    ' A copy-only backup does not change the server's regular backup sequence, so
                    ' these manual files do not interfere with scheduled backups.
                    smoBackup.CopyOnly = True
                    smoBackup.SqlBackup(sqlServer)

                    ' backupCount is the next free slot. It also matches the loop position,
                    ' because any failure exits before the count is increased.
                    backupFiles(backupCount) = backupFileName
                    backupCount += 1

                    logText += "Manual backup Database " & database.ToString & " to " & smoBackup.Devices(0).Name & " completed @" & DateTime.Now.ToString & vbCrLf
                Catch ex As Exception
                    ' The inner exception's message is preferred when there is one, since it
                    ' usually carries the server's error text.
                    MessageBox.Show("Manual backup Database " & database.ToString & " failed " & If(ex.InnerException, ex).Message.ToString())
                    logText += "Manual backup Database " & database.ToString & " failed " & If(ex.InnerException, ex).Message.ToString() & " @" & DateTime.Now.ToString & vbCrLf
                    ButtonShrink.Enabled = True
                    ' Leaving here skips compression, mirroring, e-mail and the history log, but
                    ' Finally still closes the progress form.
                    Exit Sub
                End Try
            Next


            ' compressBackupFile waits for 7za to exit. The .7z archive, written next to its .bak
            ' in the primary folder, therefore exists before the mirror steps look for it.
            If chkZipCompress.Checked Then ' if the Database Full Backup Zipping is checked By DBA
                For Each bfile As String In backupFiles
                    _progressForm.ProgressBar1.Minimum = backupFiles.Length : _progressForm.ProgressBar1.Increment(2)
                    _progressForm.Label1.Text = "Zip / Compressing the database " & bfile & "..."
                    compressBackupFile(bfile)
                    If CheckBoxVerify.Checked Then
                        Try
                            _progressForm.ProgressBar1.Increment(2)
                            _progressForm.Label1.Text = "Verifying Manual backup of database " & bfile & "..."
                            Application.DoEvents()
                        Catch ex As Exception
                            logText += "Verification failed for Manual backup of Database " & bfile & "Error: " & ex.InnerException.Message.ToString & " @" & DateTime.Now.ToString & vbCrLf
                        End Try
                    End If
                Next
            End If


            Dim x As Integer = 0
            Dim file7z As String
            Dim threadData1 As String

            'Threading Mode in the backup for Mirror Operations

            For Each backupFile As String In backupFiles

                ' This swaps ".bak" for ".7z". For example, "Sales-<stamp>-CP-Full.bak" becomes
                ' "Sales-<stamp>-CP-Full.7z". The archive is preferred for the Latest folder if it
                ' exists.
                Dim origBakName As String = backupFile.Substring(0, backupFile.Length - 4) & ".7z"
                If File.Exists(CheckPath(backupPath) + "\" + origBakName) Then
                    ' The string "source;folder;name" is what copyToLatestFolder splits. It copies
                    ' into <folder>\Latest\<name>.
                    threadData1 = CheckPath(backupPath) + "\" + origBakName & ";" & CheckPath(backupPath) & ";" & origBakName
                Else
                    threadData1 = CheckPath(backupPath) + "\" + backupFile & ";" & CheckPath(backupPath) & ";" & backupFile
                End If

                ' These threads are started and never joined. They are foreground threads, so the
                ' process stays alive until each copy finishes, even after the form closes.
                Dim backupMirror As New Thread(AddressOf copyToLatestFolder)
                backupMirror.Start(threadData1)
            Next


            ' When both mirror boxes are empty, no mirror work is done and the "being copied"
            ' message is not shown.
            If mirrorBackupPath = "" AndAlso mirrorBackupPath1 = "" Then
                ' skip copy
            Else

                'Threading for mirror operations
                For Each backupFile As String In backupFiles
                    Try
                        ' Only files whose .bak is still in the primary folder are mirrored.
                        ' Otherwise a skip line is logged.
                        If File.Exists(CheckPath(backupPath) + "\" + backupFile) Then
                            _progressForm.ProgressBar1.Minimum = backupFiles.Length : _progressForm.ProgressBar1.Increment(1)
                            _progressForm.Label1.Text = "Copying the database to mirror folders...."
                            file7z = backupFile.Substring(0, backupFile.Length - 4) & ".7z"

                            ' Mirror Directory Creation
                            createDirectory(mirrorBackupPath)

                            ' If the first mirror folder still does not exist after the attempt to
                            ' create it, the Desktop\Backup\Manual folder is used instead. The new
                            ' value persists for the remaining files.
                            If mirrorBackupPath <> "" AndAlso Not Directory.Exists(mirrorBackupPath) Then
                                mirrorBackupPath = System.Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\\Backup\\Manual"
                                createDirectory(mirrorBackupPath)
                            End If
                            ' An empty first mirror box fails this test and also the ElseIf below,
                            ' so it is skipped without a log line.
                            If Directory.Exists(mirrorBackupPath) Then
                                If isDirectoryWritable(mirrorBackupPath) Then
                                    mirrorCopyStarted = True
                                    Dim fileData As String
                                    ' The archive is mirrored when compression is on and the .7z
                                    ' exists; otherwise the .bak is mirrored. fileData
                                    ' ("source;target") feeds copyFile, and threadData1 feeds the
                                    ' mirror's Latest folder.
                                    If (chkZipCompress.Checked And File.Exists(CheckPath(backupPath) + "\" + file7z)) Then
                                        ' Text need to be resused several times so the variable
                                        fileData = CheckPath(backupPath) + "\" + file7z & ";" & CheckPath(mirrorBackupPath) + "\" + file7z
                                        threadData1 = CheckPath(backupPath) + "\" + file7z & ";" & CheckPath(mirrorBackupPath) & ";" & file7z
                                    Else
                                        fileData = CheckPath(backupPath) + "\" + backupFile & ";" & CheckPath(mirrorBackupPath) + "\" + backupFile
                                        threadData1 = CheckPath(backupPath) + "\" + backupFile & ";" & CheckPath(mirrorBackupPath) & ";" & backupFile
                                    End If

                                    Dim backupMirror As New Thread(AddressOf copyFile)
                                    backupMirror.Start(fileData)

                                    Dim backupMirror1 As New Thread(AddressOf copyToLatestFolder)
                                    backupMirror1.Start(threadData1)


                                    ' x counts entries of backupFiles, which are in the same order
                                    ' as databases, so databases(x) names the database of this
                                    ' file.
                                    logText += "Mirroring backup file for Manual" & backupType & " backup of Database " & databases(x) & " completed @ " & DateTime.Now.ToString() & vbCrLf
                                Else
                                    ' The warning is shown on its own thread so the dialog does
                                    ' not hold up the remaining files.
                                    Dim showWarning As New Thread(AddressOf showMsg)
                                    showWarning.Start(mirrorBackupPath + " is write Protected, Can not be copied !")
                                End If
                            ElseIf mirrorBackupPath <> "" Then
                                logText += "Skipping mirroring as mirroring folder " & mirrorBackupPath & " could not be found." & vbCrLf
                            End If

                            ' Mirror Directory Creation
                            createDirectory(mirrorBackupPath1)

                            ' The second mirror has no Desktop fallback and no "not found" log
                            ' line. It is simply skipped when missing.
                            If Directory.Exists(mirrorBackupPath1) Then
                                If isDirectoryWritable(mirrorBackupPath1) Then
                                    mirrorCopyStarted = True
                                    Dim fileData As String
                                    If (chkZipCompress.Checked And File.Exists(CheckPath(backupPath) + "\" + file7z)) Then
                                        ' Text need to be resused several times so the variable
                                        fileData = CheckPath(backupPath) + "\" + file7z & ";" & CheckPath(mirrorBackupPath1) + "\" + file7z
                                        threadData1 = CheckPath(backupPath) + "\" + file7z & ";" & CheckPath(mirrorBackupPath1) & ";" & file7z
                                    Else
                                        fileData = CheckPath(backupPath) + "\" + backupFile & ";" & CheckPath(mirrorBackupPath1) + "\" + backupFile
                                        threadData1 = CheckPath(backupPath) + "\" + backupFile & ";" & CheckPath(mirrorBackupPath1) & ";" & backupFile
                                    End If
                                    Dim backupMirror As New Thread(AddressOf copyFile)
                                    backupMirror.Start(fileData)

                                    Dim backupMirror1 As New Thread(AddressOf copyToLatestFolder)
                                    backupMirror1.Start(threadData1)

                                Else
                                    Dim showWarning As New Thread(AddressOf showMsg)
                                    showWarning.Start(mirrorBackupPath1 + " is write Protected, Can not be copied !")
                                End If
                            End If

                        Else
                            logText += "Skipping mirroring as file " & CheckPath(backupPath) & "\" & backupFile & " could not be found." & vbCrLf
                        End If
                    Catch ex As Exception
                        ' Cancellation and other errors are logged separately. Either way the loop
                        ' goes on to the next file.
                        If TypeOf ex Is System.OperationCanceledException Then
                            logText += "Cancelled mirroring the backup file for Manual" & backupType & " backup of Database " & databases(x) & " by user/system request, Error: " & If(ex.InnerException, ex).Message.ToString() & " @" & DateTime.Now.ToString & vbCrLf
                        Else
                            logText += "Error while mirroring the backup file for Manual" & backupType & " backup of Database " & databases(x) & ", Error: " & If(ex.InnerException, ex).Message.ToString() & " @" & DateTime.Now.ToString & vbCrLf
                        End If
                        ButtonShrink.Enabled = True
                    End Try
                    ' x advances for every file, including skipped ones, so the database index
                    ' stays aligned.
                    x += 1
                    logText += vbCrLf
                Next
            End If
            logText += vbCrLf
            Application.DoEvents()
            _progressForm.ProgressBar1.Increment(2)
            Application.DoEvents()
            If CheckBoxEmail.Checked Then
                Application.DoEvents()
                _progressForm.ProgressBar1.Increment(2)
                _progressForm.Label1.Text = "Sending email..."
                Application.DoEvents()
                Dim endTime As DateTime = Now()
                Dim mailFail As String
                ' The e-mail body is the log as it stands now. The completion lines added later
                ' are not part of it. A non-empty return value is treated as the error text.
                mailFail = Utilities.SendEmail("SQL Server Backup Report @ " & DateTime.Now.ToString & vbCrLf & logText & vbCrLf & "Backup Operation Time : " & DateDiff(DateInterval.Minute, currTime, endTime).ToString & " Minute(s)" & vbCrLf & "End of Log", _config)
                If mailFail <> "" Then
                    logText += "Failed to send email for Manual backup notification. Error: " & mailFail & vbCrLf
                End If
            End If

            _progressForm.ProgressBar1.Increment(2)
            _progressForm.Label1.Text = "Deleting the old backup files..."

            ' Zero turns cleanup off. Otherwise the value is passed as deleteOldManualBackupFiles'
            ' count of files to keep, for the primary and both mirror folders. Its patterns match
            ' only "-CP-Full" names, so "Tran" copies are left alone.
            If (NumericUpDownDay.Value > 0) Then
                Dim days As Integer = Convert.ToInt32(NumericUpDownDay.Value.ToString)
                Dim db As String = ""
                For Each database In databases
                    db = Replace(Replace(database.ToString, "[", ""), "]", "")
                    deleteOldManualBackupFiles(TextBoxFolder.Text, days, db)
                    deleteOldManualBackupFiles(TextBoxMirrorFolder.Text, days, db)
                    deleteOldManualBackupFiles(TextBoxMirrorFolder1.Text, days, db)
                Next
            End If

            ' The bar is set straight to 100, whatever the increments above added up to.
            _progressForm.ProgressBar1.Value = 100
            _progressForm.Label1.Text = "Manual Backup procedures completed successfully"

            logText += "Manual Backup completed successfully @ " & Now.ToString() & vbCrLf & "End of Log."
            logText += vbCrLf & "***************************************************************" & vbCrLf
            ' mirrorCopyStarted is set only when a copy thread was started for at least one
            ' mirror.
            If Not mirrorCopyStarted Then
                MessageBox.Show("Manual backup successfully done ")
            Else
                MessageBox.Show("-- Manual backup successfully done in " & backupPath & " directory --" + vbCrLf + vbCrLf + " Backup files are being copied to Mirror folders...")
            End If
            ButtonShrink.Enabled = True

            ' The history log is appended to on success. The write is skipped if the file exists
            ' and is read-only.
            If Not File.Exists(historyLogFile) OrElse Not My.Computer.FileSystem.GetFileInfo(historyLogFile).IsReadOnly Then
                My.Computer.FileSystem.WriteAllText(historyLogFile, logText, True)
            End If
            ' A non-empty connectedDB stores the settings through saveSettings; otherwise they go
            ' to the manual config file.
            If Not String.IsNullOrEmpty(connectedDB) Then
                ' Save config to db
                saveSettings(True)
            Else
                ' Save config to file
                saveManualConfig()
            End If
            ' Closing the form does not stop copy threads that are still running.
            Close()

        Catch excep As Exception
            logText += "Unknown error " & excep.Message & " while backup." & vbCrLf
            ' On an unexpected error, the current log file is overwritten rather than appended to,
            ' and the log text is shown to the user.
            If Not File.Exists(currentLogFile) OrElse Not My.Computer.FileSystem.GetFileInfo(currentLogFile).IsReadOnly Then
                My.Computer.FileSystem.WriteAllText(currentLogFile, logText, False)
            End If
            Me.Cursor = Cursors.Default
            MessageBox.Show(logText)
        Finally
            ' Finally also runs on every Exit Sub above, so the cursor is always reset and the
            ' progress form is released.
            Me.Cursor = Cursors.Default
            Application.DoEvents()
            _progressForm.Close()
            _progressForm.Dispose()
        End Try

    End Sub


    ''' <summary>
    ''' Copy given file to "Latest" folder under backup destination folder
    ''' </summary>
    ''' <param name="backupLatestFile"></param>
    ''' <remarks></remarks>
    Private Shared Sub copyToLatestFolder(ByVal backupLatestFile As Object)
        ' The argument is "source;folder;name", sent as one Object because the thread start takes
        ' a single parameter.
        Dim backupFilePath As String() = backupLatestFile.ToString().Split(";"c)
        ' The Latest folder is created under the given folder the first time it is needed.
        If Not Directory.Exists(backupFilePath(1) & "\Latest") Then
            Directory.CreateDirectory(backupFilePath(1) & "\Latest")
        End If

        Dim attr As System.IO.FileInfo
        attr = My.Computer.FileSystem.GetFileInfo(backupFilePath(1) & "\Latest")
        If attr.IsReadOnly Then ' if folder is write Protected
            attr.IsReadOnly = False
        End If

        Try
            ' The name is "<db>-yyyy-MM-dd-HH-mm-CP-<type>": the stamp in the pattern keeps out the
            ' files of other databases whose names start with the same text.
            Dim tokens = backupFilePath(2).Split("-"c)
            ' Dropping the seven trailing tokens leaves the database name, even if it contains
            ' hyphens. For example, "A-B-yyyy-MM-dd-HH-mm-CP-Full.bak" splits into 9 tokens, and
            ' joining the first 2 gives "A-B". The pattern then removes every earlier copy of that
            ' database, .bak or .7z.
            Dim fileList() As String = System.IO.Directory.GetFiles(backupFilePath(1) & "\Latest\", String.Join("-", tokens, 0, tokens.Length - 7) & "-????-??-??-??-??-*.*")
            For Each fileName As String In fileList
                File.Delete(fileName)
            Next

            ' The old copies are deleted even when the source file is missing. In that case Latest
            ' ends up with no file for that database.
            If File.Exists(backupFilePath(0)) Then
                Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(backupFilePath(0), backupFilePath(1) & "\Latest\" & backupFilePath(2), _
                                        Microsoft.VisualBasic.FileIO.UIOption.AllDialogs, Microsoft.VisualBasic.FileIO.UICancelOption.ThrowException)
            End If

        Catch ex As Exception
            ' This runs on a thread of its own, where an exception would end the program.
            MessageBox.Show(ex.Message, "Backup")
        End Try
    End Sub

    ''' <summary>
    ''' Add the handler to handle the progress state
    ''' </summary>
    ''' <param name="sender">the caller of the event</param>
    ''' <param name="e">the percent completed info captured for backup </param>
    ''' <remarks></remarks>
    Private Shared Sub ProgressEventHandler(ByVal sender As Object, ByVal e As PercentCompleteEventArgs)
        ' _progressForm is a shared field set when a manual backup starts. The handler writes the
        ' reported percent to the bar and lets the form repaint.
        _progressForm.ProgressBar1.Value = e.Percent
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Add the handler to handle the complete state of the backup process
    ''' </summary>
    ''' <param name="sender">the caller of the event</param>
    ''' <param name="e">the server message captured for backup completion</param>
    ''' <remarks></remarks>
    Private Shared Sub BackupCompleteEventHandler(ByVal sender As Object, ByVal e As ServerMessageEventArgs)
        ' The handler marks the form as finished by setting the label and filling the bar to 100.
        _progressForm.Label1.Text = "Backup Completed Successfully"
        _progressForm.ProgressBar1.Value = 100
        Application.DoEvents()
    End Sub

End Class
