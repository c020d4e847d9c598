' Takes copies of SQL Server database data files while the databases are offline. It also reports
' and restores online status, builds scripts that back up the application folder, chooses backup
' folders, prunes old backups and checks recovery models. The offline button reads the checked
' databases from the list box. For each one it opens a master connection, takes the database
' offline if it is online, copies its primary file into the backup folder and brings it back
' online. It then hands mirror copies to worker threads and optional 7-Zip compression to an
' external process. Connection strings are rebuilt per database from the source server text box
' and the shared login fields, and database work for one click stops at the first failure.
Imports System.IO
Imports System.Threading
Imports System.Collections.ObjectModel
Imports System.Text
Imports System.Data.SqlClient
Imports System.Security.AccessControl

Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common


Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

#Region "Variables Declaration"

#End Region

#Region "Functions"

#Region "Single Database"
    ''' <summary>
    ''' Works in phases whose order matters: every database is copied before any mirror or
    ''' compression work starts, because the mirror loop reads the file names gathered in
    ''' copiedMdfFiles. The email is sent after the mirror threads are started, so it does not wait
    ''' for them to finish.
    ''' </summary>
    Private Sub buttonOffline_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonOffline.Click

        ' The confirmation sits outside the Try, so declining here also skips the Finally and
        ' saveManualConfig is not called.
        If MessageBox.Show("Note : If any application is running or any active connection, this will drop the active connection and take the Offline Backup forcibly" & ControlChars.NewLine & ControlChars.NewLine & "Would you like to take the Offline[MDF] Backup ?", "Backup", MessageBoxButtons.YesNo) <> Windows.Forms.DialogResult.Yes Then
            Return
        End If

        Dim db As String
        Dim logTxt As String = ""
        Dim dateBegin As DateTime = Now
        'Get the time
        Dim time As DateTime = System.DateTime.Now
        Dim dateCurrentTime As String
        ' Becomes True once any mirror copy thread is started; it picks which closing message is
        ' shown.
        Dim flagMirrorCopy As Boolean = False

        Try
            ' Builds a yyyy-MM-dd-HH-mm-ss stamp with every part but the year padded to two
            ' digits, so 9 seconds becomes 09; all files of one run share it even when the copies
            ' take several minutes.
            dateCurrentTime = time.Year & "-" & String.Format("{0:00}", time.Month) & "-" & String.Format("{0:00}", time.Day) & "-" & String.Format("{0:00}", time.Hour) & "-" & String.Format("{0:00}", time.Minute) & "-" & String.Format("{0:00}", time.Second)

            ' logTxt leaves this method only inside the email text and in the message box of the
            ' outer Catch.
            logTxt = "=============================================================" & ControlChars.NewLine
            logTxt += "SQL Server Backup Log:" & ControlChars.NewLine
            logTxt += "Date Begin:" & dateBegin.ToString & ControlChars.NewLine
            logTxt += "=============================================================" & ControlChars.NewLine

            Dim folder As String = TextBoxFolder.Text
            Dim mirrorFolder As String = TextBoxMirrorFolder.Text
            Dim mirrorFolder1 As String = TextBoxMirrorFolder1.Text
            ' Set True after each successful copy; since any failure returns from the method, it
            ' is True after the loop whenever at least one database was processed.
            Dim flagDbCopied As Boolean = False

            ' The backup folder must exist; a mirror folder is checked only when its text box is
            ' filled, and an empty one is simply not used.
            If Not System.IO.Directory.Exists(folder) Then
                MsgBox("Manual backup aborted !, Backup Folder does not exist ! ")
                logTxt += "Manual backup aborted ! Server backup folder '" & folder & "' not accessible." & ControlChars.NewLine
                Return

            ElseIf Not String.IsNullOrEmpty(mirrorFolder) And Not System.IO.Directory.Exists(mirrorFolder) Then
                MsgBox("Manual backup aborted !, Local/Mirror backup folder-I does not exist ! ")
                logTxt += "Manual backup aborted ! Folder '" & mirrorFolder & "' not accessible." & ControlChars.NewLine
                Return

            ElseIf Not String.IsNullOrEmpty(mirrorFolder1) And Not System.IO.Directory.Exists(mirrorFolder1) Then
                MsgBox("Manual backup aborted !, Local/Mirror backup folder-II does not exist ! ")
                logTxt += "Manual backup aborted ! Folder '" & mirrorFolder1 & "' not accessible." & ControlChars.NewLine
                Return
            End If

            ' Returns each checked item's text followed by a comma, or Nothing when nothing is
            ' checked.
            Dim dbList As String = getDbSelectList()

            If (String.IsNullOrEmpty(dbList)) Then
                MessageBox.Show("No Database selected !! ")
                Return
            End If

            ' Removes the trailing comma so Split yields one entry per checked database, e.g.
            ' "A,B," becomes "A,B" and then two entries.
            dbList = dbList.Substring(0, dbList.Length - 1)
            Dim dbs() As String = dbList.Split(",")
            Dim copiedMdfFiles As String = Nothing

            'Iterate each db and create the offline copy
            For Each db In dbs

                Dim MDFFileName As String = ""
                Dim connString As String = ""

                ' Each database gets its own connection to master on the source server, using
                ' Windows authentication or the stored login and password.
                connString = " Server=" + TextBoxSourceServer.Text + If(_sourceLoginSecure, "; Integrated Security=True", "; UID=" + _sourceLogin + "; PWD=" + _sourcePassword) + " ; database=Master; "

                Dim sqlConnection1 As New SqlConnection(connString)
                Dim cmd As New SqlCommand
                ' Only a database that this run took offline is brought online again.
                Dim takenOffline As Boolean = False

                sqlConnection1.Open()

                Try

                    ' Drops the first and last character of the item text to get the bare database
                    ' name; the quoting in the SQL below is applied to this bare name.
                    db = db.Substring(1, db.Length - 2)

                    ' A database named Sales gives Sales-<stamp>-Offline-Full.mdf, so files from
                    ' separate runs differ at least by the second.
                    MDFFileName = db + "-" + dateCurrentTime + "-Offline-Full.mdf"

                    cmd.Connection = sqlConnection1

                    'check db status , if online , bring it offline
                    cmd.CommandText = "SELECT DATABASEPROPERTYEX('" & db.Replace("'", "''") & "', 'Status')"
                    Dim state As Object
                    state = cmd.ExecuteScalar()

                    ' Only an ONLINE database is taken offline; one that is already offline is
                    ' copied as it stands and left offline, since takenOffline stays False.
                    If checkDbStatus(cmd, db) = "ONLINE" Then
                        'check if application/process is using current database
                        If checkDbAccess(cmd, db) Then
                            If MessageBox.Show("Are you sure, You want to continue ?", "Backup", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then
                                sqlConnection1.Close()
                                ' Declining returns before this database is altered and ends the
                                ' run for it and all later databases; the Finally still saves the
                                ' manual settings.
                                Return
                            End If
                        End If

                        ' Change database to offline
                        cmd.CommandText = "USE master ALTER DATABASE [" + db.Replace("]", "]]") + "] SET OFFLINE WITH ROLLBACK IMMEDIATE"
                        cmd.ExecuteNonQuery()
                        takenOffline = True
                    End If

                    ' sysdatabases.filename holds the path of the primary data file, and that
                    ' single path is the only file copied.
                    cmd.CommandText = "SELECT  filename as current_location from dbo.sysdatabases where name = '" & db.Replace("'", "''") & "'"

                    Dim currentDBLocation As Object = cmd.ExecuteScalar()

                    'File copy

                    Dim targetFilePath As String = folder + "\" + MDFFileName
                    Dim sourceFilePath As String = currentDBLocation.ToString()

                    If Not String.IsNullOrEmpty(currentDBLocation.ToString()) AndAlso folder IsNot Nothing Then
                        ' AllDialogs shows the Windows copy progress dialog, and ThrowException
                        ' turns a user cancel into an exception that lands in the Catch below,
                        ' which brings the database back online.
                        Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(sourceFilePath, targetFilePath, Microsoft.VisualBasic.FileIO.UIOption.AllDialogs, Microsoft.VisualBasic.FileIO.UICancelOption.ThrowException)
                    End If

                    ' Builds a comma list with a trailing comma; concatenating onto Nothing starts
                    ' the list with the first name.
                    copiedMdfFiles += MDFFileName + ","

                    flagDbCopied = True

                    'Bring db back online
                    cmd.CommandText = "USE master ALTER DATABASE [" + db.Replace("]", "]]") + "] SET ONLINE WITH ROLLBACK IMMEDIATE"
                    ' Only a database this run took offline is brought online again, so each
                    ' database ends in the state it had before the copy.
                    If takenOffline Then cmd.ExecuteNonQuery()

                    sqlConnection1.Close()

                Catch ex As Exception

                    ' Any failure in the block above puts the database back online if this run
                    ' took it offline, shows the error and ends the whole run, so later databases,
                    ' mirror copies, email and closing the form are skipped.
                    flagDbCopied = False

                    'Bring db back online
                    cmd.CommandText = "USE master ALTER DATABASE [" + db.Replace("]", "]]") + "] SET ONLINE WITH ROLLBACK IMMEDIATE"
                    If takenOffline Then cmd.ExecuteNonQuery()

                    sqlConnection1.Close()

                    ' Prefers the inner exception's message when there is one, as it usually
                    ' carries the server's own error text.
                    Dim errorMessage As String = If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message)
                    MessageBox.Show("Offline Copy Database " + db.ToString() + " failed " + errorMessage)
                    logTxt += "Offline Copy Database " + db + " failed " + errorMessage + " @" & DateTime.Now.ToString & ControlChars.NewLine
                    Return

                End Try
            Next

            'Copy files to mirrors
            If flagDbCopied Then

                ' The trailing comma leaves an empty last entry; the IsNullOrEmpty checks below
                ' skip mirror and compression work for it.
                Dim listOfOffLineMdfFiles() As String = copiedMdfFiles.Split(",")
                Dim copyFiles As String = Nothing

                Dim sourceFile As String
                For Each offline_backup As String In listOfOffLineMdfFiles

                    sourceFile = folder + "\" + offline_backup

                    If Not String.IsNullOrEmpty(mirrorFolder) And Not String.IsNullOrEmpty(offline_backup) Then
                        flagMirrorCopy = True
                        copyFiles = sourceFile + ";" + mirrorFolder + "\" + offline_backup
                        ' Each mirror copy runs on its own thread so the UI stays responsive;
                        ' copyFile receives "source;target" as one string. The threads are not
                        ' joined, so copies can still be running after the form closes.
                        Dim fileCopyThd1 As New Thread(New ParameterizedThreadStart(AddressOf copyFile))
                        fileCopyThd1.Start(copyFiles)
                    End If

                    If Not String.IsNullOrEmpty(mirrorFolder1) And Not String.IsNullOrEmpty(offline_backup) Then
                        flagMirrorCopy = True
                        copyFiles = sourceFile + ";" + mirrorFolder1 + "\" + offline_backup
                        Dim fileCopyThd2 As New Thread(New ParameterizedThreadStart(AddressOf copyFile))
                        fileCopyThd2.Start(copyFiles)
                    End If


                    ' Logged once the mirror threads have been started, not when they finish; the
                    ' empty last entry also adds a line here.
                    logTxt += "Offline Database " + offline_backup + "  copied @" & DateTime.Now.ToString & ControlChars.NewLine


                    ' compressBackupFile waits for 7za to exit, so the archive, if 7za succeeded,
                    ' is already in place when it is checked below.
                    If chkZipCompress.Checked = True And Not String.IsNullOrEmpty(offline_backup) Then

                        'compressing
                        compressBackupFile(offline_backup)

                        ' Swaps the four-character .mdf extension for .7z, giving the same archive
                        ' path compressBackupFile produced; a mirror thread may still be reading
                        ' the .mdf at this point.
                        sourceFile = sourceFile.Substring(0, sourceFile.Length - 4) + ".7z"

                        If Not String.IsNullOrEmpty(mirrorFolder) And Not String.IsNullOrEmpty(offline_backup) Then

                            ' isDirectoryWritable only checks that the folder's access control
                            ' list can be read.
                            If isDirectoryWritable(mirrorFolder) Then

                                ' Without an archive, for instance when 7za failed, the mirror
                                ' copy is skipped with no message.
                                If System.IO.File.Exists(sourceFile) Then
                                    copyFiles = sourceFile + ";" + mirrorFolder + "\" + offline_backup.Substring(0, offline_backup.Length - 4) + ".7z"
                                    Dim fileCopyThd1 As New Thread(New ParameterizedThreadStart(AddressOf copyFile))
                                    fileCopyThd1.Start(copyFiles)
                                End If

                            Else

                                ' The warning is shown from a separate thread so the loop goes on
                                ' to the next file without waiting for the user.
                                Dim msgDataThd As New Thread(New ParameterizedThreadStart(AddressOf showMsg))
                                msgDataThd.Start(mirrorFolder + " Directory/Folder is Write Protected, Can not be copied ")

                            End If


                        End If

                        If Not String.IsNullOrEmpty(mirrorFolder1) And Not String.IsNullOrEmpty(offline_backup) Then

                            If isDirectoryWritable(mirrorFolder1) Then

                                If System.IO.File.Exists(sourceFile) Then
                                    copyFiles = sourceFile + ";" + mirrorFolder1 + "\" + offline_backup.Substring(0, offline_backup.Length - 4) + ".7z"
                                    Dim fileCopyThd2 As New Thread(New ParameterizedThreadStart(AddressOf copyFile))
                                    fileCopyThd2.Start(copyFiles)
                                End If

                            Else

                                Dim msgDataThd As New Thread(New ParameterizedThreadStart(AddressOf showMsg))
                                msgDataThd.Start(mirrorFolder1 + " Directory/Folder is Write Protected, Can not be copied ")

                            End If

                        End If

                    End If ' zip file

                Next

            End If


            'send email
            If CheckBoxEmail.Checked Then
                Dim dateEndLog As DateTime = Now
                ' SendEmail's result is treated as an error text unless it is empty. The reported
                ' duration is the minutes between dateBegin and the moment of sending, measured
                ' before the mirror threads finish.
                Dim result As String = Utilities.SendEmail("SQL Server Backup Report @ " + DateTime.Now.ToString & ControlChars.NewLine & _
                                                logTxt & ControlChars.NewLine & _
                                                "Backup Operation Time : " + DateDiff(DateInterval.Minute, dateBegin, dateEndLog).ToString + " Minute(s)" & ControlChars.NewLine & _
                                                "End of Log", _config)
                If result <> "" Then
                    logTxt += "Failed to send email for Manual backup notification. Error: " & result & vbNewLine
                End If
            End If

            logTxt += "Offline Database file copied successfully @ " & Now.ToString & ControlChars.NewLine & "End of Log."

            If Not flagMirrorCopy Then
                MessageBox.Show("Offline copy MDF database done successfully ")
            Else
                MessageBox.Show("-- Offline Copy MDF database done successfully -- " + ControlChars.NewLine + ControlChars.NewLine + " File(s) are being copied to mirror folders ")
            End If

            ' Reached only after every database was copied; _isManual is set before the form
            ' closes.
            Me._isManual = True

            Me.Close()

        Catch ex As Exception

            logTxt += "Unknown error " & ex.Message & " while backup." & vbNewLine
            MessageBox.Show(logTxt)
        Finally

            ' Runs on every exit from the Try, including the early returns for missing folders, an
            ' empty selection and copy errors.
            saveManualConfig()

        End Try

    End Sub

#Region "Enable/Disable UI components"

    ''' <summary>
    ''' Enabling the group reloads the saved manual settings and then calls the offline or manual
    ''' radio handler directly, so the controls those handlers govern match the loaded choice;
    ''' unchecking disables the group and shows GroupBox4.
    ''' </summary>
    Private Sub RadioManual1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioManual1.CheckedChanged
        If RadioManual1.Checked Then
            grpManual.Enabled = True
            loadManualConfig()

            If radioOffline.Checked Then
                radioOffline_CheckedChanged(sender, e)
            Else
                radioManual_CheckedChanged(sender, e)
            End If

        Else
            grpManual.Enabled = False

            GroupBox4.Visible = True
        End If
    End Sub

#End Region
#End Region

#Region "All Databases"

    ''' <summary>
    ''' Brings each checked offline database online, opening one connection per database. Any status
    ''' other than OFFLINE, including an empty one for a name the server does not know, is reported
    ''' as already ONLINE. The first error ends the loop, and the success message appears only when
    ''' at least one database changed and no error came up.
    ''' </summary>
    Private Sub buttonOnline_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonOnline.Click

        Dim successfull As Boolean = False

        Dim dbList As String = getDbSelectList()
        Dim db As String

        If (String.IsNullOrEmpty(dbList)) Then
            MessageBox.Show("No Database selected !! ")
            Return
        End If

        dbList = dbList.Substring(0, dbList.Length - 1)
        Dim dbs() As String = dbList.Split(",")

        For Each db In dbs
            Try

                db = db.Substring(1, db.Length - 2)

                Dim connString As String = " Server=" + TextBoxSourceServer.Text + If(_sourceLoginSecure, "; Integrated Security=True", "; UID=" + _sourceLogin + "; PWD=" + _sourcePassword) + " ; database=Master; "

                Dim connection As SqlConnection = _
                 New SqlConnection(connString)

                connection.Open()

                Dim command As SqlCommand = New SqlCommand

                command.Connection = connection

                If (checkDbStatus(command, db) = "OFFLINE") Then
                    ' ROLLBACK IMMEDIATE ends any sessions waiting on the database so the state
                    ' change is not blocked.
                    command.CommandText = "USE master ALTER DATABASE [" + db.Replace("]", "]]") + "] SET ONLINE WITH ROLLBACK IMMEDIATE"

                    command.ExecuteNonQuery()

                    successfull = True
                Else
                    MessageBox.Show("Database " + db + " is already ONLINE ")
                End If

                connection.Close()

            Catch ex As Exception
                Dim errorMessage As String = If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message)
                MessageBox.Show("Database " + db + " bring online failed " + errorMessage)
                Return
            End Try
        Next

        If successfull Then
            MessageBox.Show("Selected database(s) brought ONLINE successfully")
        End If

    End Sub

    ''' <summary>
    ''' Decides whether a database is in use by trying a plain SET OFFLINE, which fails while other
    ''' connections hold it; that exception is taken to mean in use, and the message is shown here.
    ''' It overwrites the caller's command text, and when the statement succeeds the database is
    ''' left offline and False is returned.
    ''' </summary>
    Private Shared Function checkDbAccess(ByVal command As SqlCommand, ByVal db As String) As Boolean
        Dim appInUse As Boolean = False
        Try
            command.CommandText = "USE master ALTER DATABASE [" + db.Replace("]", "]]") + "] SET OFFLINE"
            command.ExecuteNonQuery()
        Catch ex As Exception
            MessageBox.Show(db + " database is currently in use ")
            appInUse = True
        End Try
        Return appInUse
    End Function

    ''' <summary>
    ''' Returns True when Directory.GetAccessControl can read the folder's security descriptor, and
    ''' False for any other failure, such as a missing folder or denied access. Write permission
    ''' itself is not tested.
    ''' </summary>
    Private Shared Function isDirectoryWritable(ByVal folderPath As String) As Boolean
        Dim isWritable As Boolean
        Dim accessControl As DirectorySecurity
        Try
            accessControl = Directory.GetAccessControl(folderPath)
            isWritable = True
        Catch ex As PlatformNotSupportedException
            ' Mono cannot read access control lists; the folder is taken as readable.
            isWritable = True
        Catch ex As Exception
            isWritable = False
        End Try
        Return isWritable
    End Function

    ''' <summary>
    ''' Returns the Status property upper-cased, e.g. ONLINE, OFFLINE or RESTORING. A name the
    ''' server does not know gives SQL NULL, which arrives as DBNull and returns an empty string. If
    ''' the query itself fails, the error is shown, state stays Nothing and the ToString call throws
    ''' to the caller.
    ''' </summary>
    Private Shared Function checkDbStatus(ByVal command As SqlCommand, ByVal db As String) As String
        Dim state As Object = Nothing
        Try
            ' Doubling single quotes keeps a name that contains an apostrophe inside the string
            ' literal.
            command.CommandText = "SELECT DATABASEPROPERTYEX('" & db.Replace("'", "''") & "', 'Status')"
            state = command.ExecuteScalar()
        Catch ex As Exception
            MessageBox.Show(ex.ToString())
        End Try
        Return state.ToString().ToUpper()
    End Function

    ''' <summary>
    ''' Builds one report line per checked database and shows them all in one message box; any
    ''' status other than OFFLINE is listed as ONLINE. The first error shows its message and drops
    ''' the report gathered so far.
    ''' </summary>
    Private Sub buttonDbStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonDbStatus.Click

        Dim sdbResult As String = ""

        Dim dbList As String = getDbSelectList()
        Dim db As String

        If (String.IsNullOrEmpty(dbList)) Then
            MessageBox.Show("No Database selected !! ")
            Return
        End If

        dbList = dbList.Substring(0, dbList.Length - 1)
        Dim dbs() As String = dbList.Split(",")


        For Each db In dbs

            Try
                db = db.Substring(1, db.Length - 2)

                Dim connString As String = " Server=" + TextBoxSourceServer.Text + If(_sourceLoginSecure, "; Integrated Security=True", "; UID=" + _sourceLogin + "; PWD=" + _sourcePassword) + " ; database=Master; "

                Dim conn As SqlConnection = _
                 New SqlConnection(connString)

                conn.Open()

                Dim cmd As SqlCommand = New SqlCommand With {.Connection = conn}

                If checkDbStatus(cmd, db) = "OFFLINE" Then
                    sdbResult = sdbResult + "Database " + db + " is OFFLINE  " + ControlChars.NewLine
                Else
                    sdbResult = sdbResult + "Database " + db + " is ONLINE  " + ControlChars.NewLine
                End If

                conn.Close()

            Catch ex As Exception
                MessageBox.Show(If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message))
                Return
            End Try
        Next

        MessageBox.Show(sdbResult)

    End Sub
#End Region

#Region "Common"

    ''' <summary>
    ''' Returns the text of every checked item, each followed by a comma, e.g. checked items A and B
    ''' give "A,B,"; with none checked it returns Nothing. Callers depend on that trailing comma
    ''' when they strip it before splitting.
    ''' </summary>
    Private Function getDbSelectList() As String
        Dim i As Integer
        Dim selListBoxVal As String = Nothing
        With CheckedListBoxDataBases
            For i = 0 To .Items.Count - 1
                If .GetItemChecked(i) Then
                    .SetItemChecked(i, True)
                    selListBoxVal += .Items(i).ToString() + ","
                End If
            Next

        End With
        Return selListBoxVal
    End Function

#End Region

#Region "Schedule Backup"

    ''' <summary>
    ''' Maps "Full" and "Transaction", compared exactly and case-sensitively, to PerformBackup; any
    ''' other string does nothing.
    ''' </summary>
    Public Sub runScheduleBackup(ByVal backupType As String)
        If (backupType = "Full") Then
            PerformBackup(BackupConfig.BackupTypes.Full)
        ElseIf (backupType = "Transaction") Then
            PerformBackup(BackupConfig.BackupTypes.Transaction)
        End If
    End Sub

#End Region

#Region "File Compression using 7 zip"

    'Compress the backup files
    Private Sub compressBackupFile(ByVal backupFile As String)
        ' Both paths lie in the backup folder; the target drops the last four characters, so
        ' Sales-<stamp>-Offline-Full.mdf gives the target Sales-<stamp>-Offline-Full.
        Dim srcFile As String = TextBoxFolder.Text + "\" + backupFile
        Dim trgtFile As String = TextBoxFolder.Text + "\" + backupFile.Substring(0, backupFile.Length - 4)
        compressBackupFile(srcFile, trgtFile)
    End Sub

    'Overloaded function to support the schedule backup
    Private Sub compressBackupFile(ByVal strSrcFile As String, ByVal trgtFile As String)
        Try
            Dim AppPath As String = Application.StartupPath
            ' Runs through cmd /C. -bd turns off the progress indicator and -mx=1 picks the
            ' fastest compression level. 7za appends .7z because the target has no extension. A
            ' 7za failure does not raise here; callers only see that the .7z is missing. 7za is
            ' named alone and found in the working directory, the program's folder, whose path
            ' may hold spaces.
            Dim Args As String = "/C 7za a -bd -mx=1 -pARCHIVE_PASSWORD """ & trgtFile & """ """ & strSrcFile & """"
            Dim ps As New Process
            ps.StartInfo.FileName = "CMD.exe"
            ps.StartInfo.WorkingDirectory = AppPath
            ps.StartInfo.Arguments = Args
            ps.StartInfo.UseShellExecute = False
            ps.StartInfo.CreateNoWindow = True
            ps.Start()
            ' WaitForExit blocks the calling thread, which for the offline button is the UI
            ' thread, until 7za is done.
            ps.WaitForExit()
        Catch ex As Exception
            MessageBox.Show("Error while compressing the backup file" + ex.ToString(), "Compress File", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

    Private Sub copyFile(ByVal copyFiles As Object)
        ' Expects "source;target": part 0 is the source file and part 1 the full destination file
        ' path.
        Dim strFolderPaths() As String = copyFiles.ToString().Split(";")
        Try
            ' AllDialogs shows the Windows progress dialog, and ThrowException makes a user cancel
            ' raise an exception that the Catch reports.
            Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(strFolderPaths(0), strFolderPaths(1), Microsoft.VisualBasic.FileIO.UIOption.AllDialogs, Microsoft.VisualBasic.FileIO.UICancelOption.ThrowException)
        Catch ex As Exception
            ' This runs on a thread of its own, where an exception would end the program.
            MessageBox.Show(ex.Message, "Backup")
        End Try
    End Sub

#Region "Backup Application"
    'Feature : Backup the application and copy it to the mirror folders
    Private Sub applicationBackupCopy(ByVal strBKPFldr As Object)

        ' Expects "backupFolder;mirror1;mirror2" with all three parts present, since index 2 is
        ' read; an empty mirror part skips that mirror. Every folder gets an AppBkup subfolder.
        Dim strFolderPaths() As String = strBKPFldr.ToString().Split(";")
        Dim folder As String = strFolderPaths(0) + "\AppBkup"
        Dim mirrorFolder As String = strFolderPaths(1) + "\AppBkup"
        Dim mirrorFolder1 As String = strFolderPaths(2) + "\AppBkup"
        'Create a backup folder for future use
        Try

            Dim dirInfo As New DirectoryInfo(folder)
            If Not dirInfo.Exists Then
                dirInfo.Create()
            End If

            ' Two of these paths carry a trailing space; the TrimEnd calls below remove it before
            ' a path is written into a script line.
            Dim appLocation As String = Application.StartupPath + "\CompressSmart.bat"
            Dim xtractappLoc As String = Application.StartupPath + "\ExtractSmart.bat "
            ' Points at a Smart folder two levels above the program folder.
            Dim smartFilesDir As String = Application.StartupPath + "\\..\\..\\Smart"
            Dim zip7LocPath As String = Application.StartupPath + "\7za.exe "

            'Check if the compressSmart.bat is avaialble , if not create one
            If Not File.Exists(appLocation) Then
                ' Creating the StreamWriter creates an empty file so the later steps find it; its
                ' content is replaced below.
                Dim writer As New StreamWriter(appLocation)
                Dim fi As New FileInfo(appLocation)
                If fi.IsReadOnly Then
                    fi.IsReadOnly = False
                End If
                writer.Close()
            End If

            'Check if the extractSmart.bat is avaialble , if not create one
            If Not File.Exists(xtractappLoc) Then
                Dim writer As New StreamWriter(xtractappLoc)
                Dim fi As New FileInfo(xtractappLoc)
                'If the file is read-only change it to normal so that it can replaced
                If fi.IsReadOnly Then
                    fi.IsReadOnly = False
                End If
                writer.Close()
            End If

            Dim SB As New StringBuilder

            'data to write
            SB.AppendLine("""" + folder + "\7za.exe"" x Smart.7z ")
            SB.AppendLine("exit")

            'clear the content
            If File.Exists(xtractappLoc) Then
                Dim filePropertiesExtract As New FileInfo(xtractappLoc)
                'If the file is read-only change it to normal so that it can replaced
                If filePropertiesExtract.IsReadOnly Then
                    filePropertiesExtract.IsReadOnly = False
                End If
            End If
            ' WriteAllText replaces the whole file; the read-only flag is cleared first because
            ' writing to a read-only file fails.
            File.WriteAllText(xtractappLoc, SB.ToString())

            SB = New StringBuilder

            'data to write
            'Check whether the Smart folder is available in the said location
            If System.IO.Directory.Exists(smartFilesDir) Then
                ' The compress script starts with 7za's u command, which updates the AppBkup
                ' archive from the Smart folder's contents; the line is left out when the Smart
                ' folder does not exist.
                SB.AppendLine("""" + zip7LocPath.TrimEnd() + """ u """ + folder + "\smart"" """ + smartFilesDir + """ -w -bd")
            End If

            ' 7za.exe and ExtractSmart.bat are copied next to the archive so the backup folder can
            ' be extracted without the program.
            If System.IO.File.Exists(zip7LocPath) Then
                SB.AppendLine("copy """ + zip7LocPath.TrimEnd() + """ """ + folder + """")
            End If

            If System.IO.File.Exists(xtractappLoc) Then
                SB.AppendLine("copy """ + xtractappLoc.TrimEnd() + """ """ + folder + """")
            End If

            ' The mirror folder is created here, before the script runs, so each copy line places
            ' the file inside the folder instead of creating a file named after it.
            If Not String.IsNullOrEmpty(strFolderPaths(1)) Then
                If Not System.IO.Directory.Exists(mirrorFolder) Then
                    My.Computer.FileSystem.CreateDirectory(mirrorFolder)
                End If
                SB.AppendLine("copy """ + folder + "\Smart.7z"" """ + mirrorFolder + """")
                SB.AppendLine("copy """ + folder + "\7za.exe"" """ + mirrorFolder + """")
                SB.AppendLine("copy """ + folder + "\ExtractSmart.bat"" """ + mirrorFolder + """")
            End If

            If Not String.IsNullOrEmpty(strFolderPaths(2)) Then
                If Not System.IO.Directory.Exists(mirrorFolder1) Then
                    My.Computer.FileSystem.CreateDirectory(mirrorFolder1)
                End If
                SB.AppendLine("copy """ + folder + "\Smart.7z"" """ + mirrorFolder1 + """")
                SB.AppendLine("copy """ + folder + "\7za.exe"" """ + mirrorFolder1 + """")
                SB.AppendLine("copy """ + folder + "\ExtractSmart.bat"" """ + mirrorFolder1 + """")
            End If

            ' Exit ends the batch session, so WaitForExit below returns.
            SB.AppendLine("Exit")

            'Write to the file
            If File.Exists(appLocation) Then
                Dim fileProperties As New FileInfo(appLocation)
                'If the file is read-only change it to normal so that it can replaced
                If fileProperties.IsReadOnly Then
                    fileProperties.IsReadOnly = False
                End If
            End If
            File.WriteAllText(appLocation, SB.ToString())

            ' Runs CompressSmart.bat hidden and waits, so this method returns only after the
            ' archive and all copies are done; it takes its argument as an Object, the form a
            ' ParameterizedThreadStart needs.
            Dim ps As New Process
            ps.StartInfo.FileName = appLocation
            ps.StartInfo.UseShellExecute = False
            ps.StartInfo.CreateNoWindow = True
            ps.Start()
            ps.WaitForExit()
            ps.Dispose()

        Catch ex As Exception
            MessageBox.Show(ex.ToString())
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Returns the folder to use for a backup inside a Backup tree: scheduled full backups go to
    ''' Backup\Schedule\Full, scheduled transaction backups to Backup\Schedule\Tran, and manual ones
    ''' to Backup\Manual, or Backup\MDF_Backup when the offline option is chosen. A path that
    ''' already ends in its target folder is returned unchanged and nothing is created. On error the
    ''' message is shown and the input path is returned.
    ''' </summary>
    Private Function createFolder(ByVal path As String, ByVal backupType As String, ByVal isSchedule As Boolean) As String
        Dim folder As String = path
        Try
            If isSchedule Then
                If backupType.ToUpper() = "FULL" Then
                    ' E.g. D:\Data gives D:\Data\Backup\Schedule\Full;
                    ' D:\Data\Backup\Schedule\Tran first climbs three levels to D:\Data and then
                    ' gives the same result.
                    If (Not path.ToLower().EndsWith("backup\schedule\full")) Then
                        'Creates 2 folders if the folder not available
                        If path.ToLower().EndsWith("\manual") Then
                            path = System.IO.Path.GetFullPath(path + "\..\..")
                        End If
                        If path.ToLower().EndsWith("\tran") Then
                            path = System.IO.Path.GetFullPath(path + "\..\..\..")
                        End If
                        If path.ToLower().EndsWith("\schedule") Then
                            folder = path + "\Full"
                        ElseIf path.ToLower().EndsWith("\backup") Then
                            folder = path + "\Schedule\Full"
                        Else
                            folder = path + "\Backup\Schedule\Full"
                        End If
                        ' CreateDirectory makes every missing level and does nothing when the
                        ' folder already exists.
                        My.Computer.FileSystem.CreateDirectory(folder)
                    End If
                Else
                    ' Any backupType other than FULL, compared case-insensitively, is treated as a
                    ' transaction backup.
                    If (Not path.ToLower().EndsWith("backup\schedule\tran")) Then
                        'Creates 2 folders if the folder not available

                        If path.ToLower().EndsWith("\manual") Then
                            path = System.IO.Path.GetFullPath(path + "\..\..")
                        End If
                        If path.ToLower().EndsWith("\full") Then
                            path = System.IO.Path.GetFullPath(path + "\..\..\..")
                        End If
                        If path.ToLower().EndsWith("\schedule") Then
                            folder = path + "\Tran"
                        ElseIf path.ToLower().EndsWith("\backup") Then
                            folder = path + "\Schedule\Tran"
                        Else
                            folder = path + "\Backup\Schedule\Tran"
                        End If
                        My.Computer.FileSystem.CreateDirectory(folder)
                    End If
                End If
            Else
                ' A path ending in \Manual is used as it is, even when the offline option is
                ' chosen.
                If Not path.ToLower.EndsWith("\manual") Then
                    If path.ToLower.EndsWith("\schedule") Then
                        ' From X\Backup\Schedule two levels up gives X, and then X\Backup\Manual;
                        ' from X\Backup\Schedule\Full three levels up also gives X.
                        path = System.IO.Path.GetFullPath(path + "\..\..")
                    ElseIf path.ToLower.EndsWith("\schedule\full") Or path.ToLower.EndsWith("\schedule\tran") Then
                        path = System.IO.Path.GetFullPath(path + "\..\..\..")
                    End If
                    ' GetFullPath also resolves a relative path against the current directory
                    ' before the suffix tests.
                    path = System.IO.Path.GetFullPath(path)
                    If path.ToLower().EndsWith("\backup") Then
                        If radioOffline.Checked Then
                            folder = path + "\MDF_Backup"
                        Else
                            folder = path + "\Manual"
                        End If

                    Else
                        If radioOffline.Checked Then
                            folder = path + "\Backup\MDF_Backup"
                        Else
                            folder = path + "\Backup\Manual"
                        End If

                    End If
                    My.Computer.FileSystem.CreateDirectory(folder)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.ToString())
        End Try
        Return folder
    End Function

#End Region
#Region "Backup Restore"
    ''' <summary>
    ''' Starts the restore program from the program folder and does not wait for it; Start raises if
    ''' that file is missing.
    ''' </summary>
    Private Sub buttonRestore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonRestore.Click


        Dim AppPath As String = Application.StartupPath + "\Restore.SQL.Server.exe"
        Dim ps As New Process
        ps.StartInfo.FileName = AppPath
        ps.StartInfo.UseShellExecute = False
        ps.StartInfo.CreateNoWindow = True
        ps.Start()

    End Sub
#End Region

#Region "Delete old backup files"

    ''' <summary>
    ''' This function deletes the manual backup files which are older than selected days
    ''' </summary>
    ''' <param name="backupFilePath">Backup file path</param>
    ''' <param name="noOfFiles">Number of files to keep</param>
    ''' <param name="db">database name</param>
    ''' <remarks></remarks>
    Private Sub deleteOldManualBackupFiles(ByVal backupFilePath As String, ByVal noOfFiles As Integer, ByVal db As String)
        ' Nothing happens when the folder does not exist.
        If IO.Directory.Exists(backupFilePath) Then
            Try
                Dim My_Files As ReadOnlyCollection(Of String)
                ' The name is followed by the yyyy-MM-dd-HH-mm stamp, so files of other databases
                ' whose names start with db do not match. The .7z pattern is searched only when no
                ' .bak file is found.
                My_Files = My.Computer.FileSystem.GetFiles(backupFilePath, FileIO.SearchOption.SearchTopLevelOnly, db & "-????-??-??-??-??-CP-Full.bak")

                If My_Files.Count = 0 Then
                    My_Files = My.Computer.FileSystem.GetFiles(backupFilePath, FileIO.SearchOption.SearchTopLevelOnly, db & "-????-??-??-??-??-CP-Full.7z")
                End If

                'sort the files
                Dim dcfiles As New ArrayList()
                ' Wraps each file's full name and last write time in a DeleteFileInfo; the Sort
                ' below uses that type's own comparison, which decides which files count as the
                ' ones kept.
                For Each filePath As String In My_Files
                    Dim finfo As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(filePath)
                    Dim dcfinfo As New DeleteFileInfo()
                    dcfinfo.FileName = finfo.FullName
                    dcfinfo.FileDate = finfo.LastWriteTime
                    dcfiles.Add(dcfinfo)
                Next

                'sort the files based on the date
                dcfiles.Sort()

                'Delete the files
                Dim count As Decimal = 1
                ' count starts at 1 and rises for every file, whether kept or deleted; a noOfFiles
                ' of 0 or less deletes every matched file.
                Dim z7filepath As String = Nothing
                For Each df As DeleteFileInfo In dcfiles
                    ' Files past noOfFiles in the sorted order are deleted: a value of 3 with 5
                    ' files deletes the 4th and 5th.
                    If count > noOfFiles Then

                        'remove the 7z file
                        If df.FileName.EndsWith("bak") Then
                            ' For a .bak file the .7z with the same base name is deleted too; when
                            ' the list came from the .7z pattern, only the .7z itself is removed.
                            z7filepath = df.FileName.Substring(0, df.FileName.Length - 4) + ".7z"
                            If File.Exists(z7filepath) Then
                                IO.File.Delete(z7filepath)
                            End If
                        End If

                        'remove the bak file
                        IO.File.Delete(df.FileName)
                    End If
                    count += 1
                Next

            Catch ex As Exception
                ' The first failed deletion stops the rest of the pass.
                MessageBox.Show(ex.ToString())
                Return
            End Try
        End If
    End Sub
#End Region

#Region "Recovery Model and backup type"
    ''' <summary>
    ''' This function checks whether selected database is in simple recovery
    ''' </summary>
    ''' <returns> TRUE if Recovery mode is FULL and FALSE if Recovery mode is SIMPLE</returns>
    ''' <remarks></remarks>
    Private Shared Function isFullRecoveryModel(ByVal strDB As String, ByVal conString As String) As Boolean
        ' Starts True, so a failed query or any model other than SIMPLE, such as BULK_LOGGED,
        ' counts as full recovery. Each call opens and closes its own connection from conString.
        Dim isFullRecoveryMode As Boolean = True
        Try
            Dim sqlConn As New SqlConnection(conString)
            sqlConn.Open()
            Dim sqlComm As New SqlCommand With {.Connection = sqlConn}
            sqlComm.CommandText = "SELECT DATABASEPROPERTYEX('" & strDB.Replace("'", "''") & "', 'Recovery')"
            Dim state As Object
            state = sqlComm.ExecuteScalar()
            ' For a name the server does not know, the property is NULL, ToString gives an empty
            ' string and the result stays True.
            If state.ToString().ToUpper() = "SIMPLE" Then
                isFullRecoveryMode = False
            End If
            sqlConn.Close()
        Catch ex As Exception
            MessageBox.Show(ex.ToString())
        End Try
        Return isFullRecoveryMode
    End Function
    ''' <summary>
    ''' This function sets the databse recovery model to FULL.
    ''' </summary>
    ''' <param name="strDB">database name</param>
    ''' <param name="conString">connection string</param>
    ''' <remarks></remarks>
    Private Shared Sub setFullRecoveryModel(ByVal strDB As String, ByVal conString As String)
        ' Opens its own connection and runs ALTER DATABASE with SET RECOVERY FULL; the closing
        ' bracket is doubled so the name stays inside the brackets. Errors are shown, not raised,
        ' so callers cannot tell whether the change took effect.
        Try
            Dim sqlConn As New SqlConnection(conString)
            sqlConn.Open()
            Dim sqlComm As New SqlCommand With {.Connection = sqlConn}
            sqlComm.CommandText = "alter database [" & strDB.Replace("]", "]]") & "]  set RECOVERY FULL"
            Dim rowsAffected As Object
            rowsAffected = sqlComm.ExecuteScalar()
            sqlConn.Close()
        Catch ex As Exception
            MessageBox.Show("Error while setting the recovery model ! " & ControlChars.NewLine + ex.ToString())
        End Try
    End Sub
#End Region

End Class
