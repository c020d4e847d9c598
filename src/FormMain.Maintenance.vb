' Database maintenance actions for the main form: shrinking the selected databases on the source
' server through SMO, writing timestamped full backups, and pruning old .bak files from a backup
' folder and two mirror folders, either by age in days or by how many to keep. The delete button
' reads full.dat and then transaction.dat from the user's local app-data folder. Each file goes
' through deleteOldBackupFiles, which picks a strategy from the loaded BackupConfig and, for the
' full settings file only, also prunes msdb and master backups through deleteOldDatabaseBackups.
' The instance handlers share the form's source server text box and the _sourceLoginSecure,
' _sourceLogin and _sourcePassword fields to connect. The shared helpers report drive type, free
' space and database size.
Imports System.IO
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shrinks each database named in the selection list, one by one, on the server typed in the
    ''' source box, using integrated or SQL login depending on _sourceLoginSecure.
    ''' </summary>
    Private Sub ButtonShrink_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonShrink.Click
        ' The backup button stays disabled while the shrink runs, and every exit path below
        ' re-enables it and restores the default cursor.
        buttonMBackup.Enabled = False
        Cursor = Cursors.WaitCursor

        Dim source As String = TextBoxSourceServer.Text
        Dim srcServerConn As ServerConnection = New ServerConnection(source)
        If (Me._sourceLoginSecure = True) Then
            srcServerConn.LoginSecure = True
        Else
            srcServerConn.LoginSecure = False
            srcServerConn.Login = _sourceLogin
            srcServerConn.Password = _sourcePassword
        End If
        ' Zero means no time limit for connecting or for running statements, so a long shrink is
        ' not cut off by a timeout.
        srcServerConn.ConnectTimeout = 0
        srcServerConn.StatementTimeout = 0

        Dim sourceServer As Server = New Server(srcServerConn)

        Dim dbName As String = getDbSelectList()
        If String.IsNullOrEmpty(dbName) Then
            MessageBox.Show("No Database selected !! ")
            buttonMBackup.Enabled = True
            Cursor = Cursors.Default
            Return
        End If

        ' The selection string is expected to end with one separator, which is dropped before
        ' splitting: "[a],[b]," becomes "[a],[b]" and then the two entries "[a]" and "[b]".
        dbName = dbName.Substring(0, dbName.Length - 1)
        Dim dbs() As String = dbName.Split(",")

        For Each bdb As String In dbs
            Try
                ' Square brackets are removed because the Databases collection is indexed by the
                ' plain name, so "[Sales]" is looked up as "Sales".
                bdb = Replace(Replace(bdb.ToString, "[", ""), "]", "")
                ' TruncateOnly releases unused space at the end of the files without moving data
                ' pages.
                sourceServer.Databases(bdb).Shrink(20, ShrinkMethod.TruncateOnly)
            Catch ex As Exception
                ' The first failure ends the loop, so databases earlier in the list stay shrunk
                ' and later ones are not attempted; the success message is then not shown.
                MessageBox.Show("Shrink Database " + bdb.ToString + " failed " + If(ex.InnerException IsNot Nothing, ex.InnerException, ex).Message.ToString())
                buttonMBackup.Enabled = True
                Cursor = Cursors.Default
                Return
            End Try
        Next
        buttonMBackup.Enabled = True
        Cursor = Cursors.Default
        MessageBox.Show("Database(s) shrunk successfully ")
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Only two outcomes are reported, so any result other than writable is shown as
        ' "readable".
        If (isDirectoryWritable("\\storage01.example\D\del")) Then
            showMsg("writeable")
        Else
            showMsg("readable")
        End If
    End Sub

    ''' <summary>
    ''' Writes a full database backup of dbName into bkPath as a new file named from the current
    ''' local time, with checksums enabled.
    ''' </summary>
    Private Shared Sub BackupDatabase(ByVal sourceServer As Microsoft.SqlServer.Management.Smo.Server, ByVal dbName As String, ByVal bkPath As String)
        Try
            Dim bdt As DateTime = DateTime.Now
            ' Each part is zero-padded to two digits and the hour is on the 24-hour clock, so
            ' 2:05:09 PM gives "-yyyy-MM-dd-14-05-09.bak" with the date filled in.
            Dim bkFile As String = "-" & bdt.Year & _
                       "-" & String.Format("{0:00}", bdt.Month) & _
                       "-" & String.Format("{0:00}", bdt.Day) & _
                       "-" & String.Format("{0:00}", bdt.Hour) & _
                       "-" & String.Format("{0:00}", bdt.Minute) & _
                       "-" & String.Format("{0:00}", bdt.Second) & ".bak"

            Dim bk As Backup = New Backup()
            bk.Database = dbName
            ' The full path is bkPath, a backslash, the database name and the timestamp suffix,
            ' e.g. "D:\bk\master-yyyy-MM-dd-14-05-09.bak", which the "master-*.bak" pattern in
            ' deleteOldDatabaseBackups matches.
            bk.Devices.AddDevice(bkPath + "\" + dbName & bkFile, Microsoft.SqlServer.Management.Smo.DeviceType.File)
            bk.Action = Microsoft.SqlServer.Management.Smo.BackupActionType.Database
            ' Initialize overwrites any backup sets already in the target file instead of
            ' appending to them.
            bk.Initialize = True
            ' Progress notifications are raised every 10 percent, but no handler for them is
            ' attached here.
            bk.PercentCompleteNotification = 10
            bk.Checksum = True
            bk.SqlBackup(sourceServer)

        Catch ex As Exception
            ' A bare Throw rethrows the original exception with its stack trace, so callers see
            ' the SMO error unchanged.
            Throw
        End Try

    End Sub

    Private Shared Sub updateBackupDate(ByVal conString As String, ByVal dbName As String, ByVal bkpType As String)
        ' The backup date is updated only when the last recorded one is more than three days
        ' before today. A database with no recorded backup ("None !") is left as it is.
        Dim lastBackup As DateTime
        ' The comparison is strict: with today at midnight as the base, a backup recorded four
        ' days ago qualifies, while one recorded exactly three days ago at 00:00 does not.
        If DateTime.TryParse(Utilities.getLastBackupStatus(conString, dbName, bkpType), lastBackup) AndAlso lastBackup < DateTime.Today.AddDays(-3) Then
            Utilities.updateBackupDate(conString, dbName, bkpType)
        End If
    End Sub
    'delete old system databases (msdb and master) backups
    Private Shared Sub deleteOldDatabaseBackups(ByVal dbName As String, ByVal dbPath As String)
        ' At most this many files can be kept without pruning; pruning starts only from the eighth
        ' file.
        Dim keepFiles As Integer = 7

        Dim backupFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = _
           My.Computer.FileSystem.GetFiles(dbPath, _
                          Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, dbName & "-*.bak")
        Dim delFileInfo As New System.Collections.ArrayList()
        ' With seven or fewer matching files nothing is read or deleted; dbPath must exist, or
        ' GetFiles throws.
        If (backupFiles.Count > keepFiles) Then
            For Each bkFile As String In backupFiles
                Dim delf As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(bkFile)
                ' Get the information for each file   
                Dim di As DeleteFileInfo = New DeleteFileInfo
                di.FileName = delf.FullName
                ' Last write time is the age used for sorting and for the cutoff, not the
                ' timestamp in the file name.
                di.FileDate = delf.LastWriteTime()
                delFileInfo.Add(di)
            Next

            delFileInfo.Sort()
            ' Index 7 is the eighth sorted entry, so the eight newest backups are kept.
            Dim compareDate As DateTime = CType(delFileInfo.Item(keepFiles), DeleteFileInfo).FileDate

            ' The second pass reads each file's time from disk again and deletes only files
            ' strictly older than the cutoff, so files sharing the cutoff's exact time survive.
            For Each bkFile As String In backupFiles
                Dim delf As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(bkFile)
                If (delf.LastWriteTime < compareDate) Then
                    System.IO.File.Delete(delf.FullName)
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Reports whether a path is on a drive that is neither a network drive nor a removable drive.
    ''' </summary>
    Public Shared Function isLocalDrive(ByVal strPath As String) As Boolean
        ' A null or empty path returns False. A path starting with \\ is a network share and
        ' returns False without any drive lookup.
        isLocalDrive = False
        If Not String.IsNullOrEmpty(strPath) Then
            If strPath.StartsWith("\\") Then
                isLocalDrive = False
            Else
                Dim drive As System.IO.DriveInfo = New System.IO.DriveInfo(strPath)
                ' Fixed, CD-ROM, RAM, unknown and no-root drive types all fall to the True branch.
                If (drive.DriveType = System.IO.DriveType.Network) Or (drive.DriveType = System.IO.DriveType.Removable) Then
                    isLocalDrive = False
                Else
                    isLocalDrive = True
                End If
            End If
        End If


    End Function

    ''' <summary>
    ''' Returns bytes available to the current user on a fixed drive; for any other drive type
    ''' freeSpace keeps its default of 0, so the result is 0.
    ''' </summary>
    Public Shared Function getFreeDiskSpace(ByVal myDrive As String) As Double
        getFreeDiskSpace = Nothing
        Dim freeSpace As Long
        Dim drive As System.IO.DriveInfo = New System.IO.DriveInfo(myDrive)
        If drive.DriveType = IO.DriveType.Fixed Then
            freeSpace = drive.AvailableFreeSpace

        End If
        Return freeSpace

    End Function

    ''' <summary>
    ''' SMO reports these three figures in kilobytes, so multiplying by 1024 gives bytes, comparable
    ''' with getFreeDiskSpace: 500 + 200 + 300 KB gives 1,024,000 bytes.
    ''' </summary>
    Public Shared Function getDatabaseSize(ByVal sourceServer As Server, ByVal dbName As String) As Double
        getDatabaseSize = Nothing

        Dim db As Database = sourceServer.Databases(dbName)
        Return (db.DataSpaceUsage + db.IndexSpaceUsage + db.SpaceAvailable) * 1024
    End Function
    Public Shared Sub checkScheduleBackup()

    End Sub
    ''' <summary>
    ''' Creates the folder only when it is missing; any error from CreateDirectory is swallowed, so
    ''' a caller that needs the folder must check that it exists afterwards.
    ''' </summary>
    Public Shared Sub createDirectory(ByVal directory As String)
        If System.IO.Directory.Exists(directory) = False Then
            Try
                System.IO.Directory.CreateDirectory(directory)
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Prunes scheduled backup files for every database in one settings file and returns a log of
    ''' how many were deleted, or an empty string when nothing was counted.
    ''' </summary>
    Public Shared Function deleteOldBackupFiles(ByVal bkTypeSettingFile As String) As String
        Dim delFilesLog As String = String.Empty
        Dim delFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = Nothing
        Dim keepFiles As Integer

        Dim bkTypeSetting As BackupConfig = _xmlHelp.Load(bkTypeSettingFile)

        '-----Load database list from the default connection
        If (Not (String.IsNullOrEmpty(bkTypeSetting.ConnectDB))) And Not (String.IsNullOrEmpty(bkTypeSetting.SourceServer)) Then
            ' When both a server and a connect database are set, the settings are reloaded through
            ' a SQL-login connection and the returned object replaces the file's settings,
            ' including the database list used below.
            bkTypeSetting = Utilities.loadScheduleBackupSettings("Server=" & bkTypeSetting.SourceServer & "; UID=" & bkTypeSetting.SourceLogin & "; PWD=" & bkTypeSetting.SourcePassword & " ; database=" & bkTypeSetting.ConnectDB & ";", bkTypeSetting)
        End If
        '----End loading database list
        If bkTypeSetting.BackupType = BackupConfig.BackupTypes.Full Then
            If bkTypeSetting.BackupDeleteType = BackupConfig.deleteTypes.Days Then
                Dim deletedFileNumber As Integer = 0
                Dim deletedMirrorFileNumber As Integer = 0

                Dim daysAfter As Integer = bkTypeSetting.DeleteAfter * -1
                ' The cutoff is today's midnight minus DeleteAfter days, so DeleteAfter = 7
                ' removes files last written at or before midnight seven days ago.
                Dim deletedDate As Date = DateAdd(DateInterval.Day, daysAfter, Date.Now.Date)
                '--------------------
                For Each dbName As String In bkTypeSetting.Databases
                    If Directory.Exists(bkTypeSetting.Folder) Then
                        ' Brackets are stripped from the name, so "[Sales]" searches for
                        ' "Sales-*Sch.bak" in the top folder only.
                        delFiles = My.Computer.FileSystem.GetFiles(bkTypeSetting.Folder, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, (Replace(Replace(dbName.ToString, "[", ""), "]", "") & "-*" & "Sch" & ".bak"))
                    End If
                    ' If the backup folder is missing, delFiles keeps its initial Nothing and the
                    ' function leaves at once, returning Nothing; the log and the msdb/master
                    ' cleanup below are then skipped.
                    If (delFiles Is Nothing) Then
                        Exit Function
                    End If
                    For Each delFile As String In delFiles
                        ' Get the information for each file   
                        Dim fi As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(delFile)
                        ' Age is judged by last write time, and a file written exactly at the
                        ' cutoff is deleted as well (<=).
                        If (fi.LastWriteTime <= deletedDate) Then
                            fi.Delete()
                            deletedFileNumber = deletedFileNumber + 1
                        End If
                    Next
                    ' Mirror folders are optional; each one that exists is pruned with the same
                    ' name pattern and the same cutoff as the main folder.
                    If Directory.Exists(bkTypeSetting.MirrorFolder) Then
                        delFiles = Nothing
                        delFiles = My.Computer.FileSystem.GetFiles(bkTypeSetting.MirrorFolder, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, (Replace(Replace(dbName.ToString, "[", ""), "]", "") & "-*" & "Sch" & ".bak"))
                        For Each delFile As String In delFiles
                            ' Get the information for each file   
                            Dim fi As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(delFile)
                            If (fi.LastWriteTime <= deletedDate) Then
                                fi.Delete()
                                deletedMirrorFileNumber = deletedMirrorFileNumber + 1
                            End If
                        Next
                    End If
                    If Directory.Exists(bkTypeSetting.MirrorFolder1) Then
                        delFiles = Nothing
                        delFiles = My.Computer.FileSystem.GetFiles(bkTypeSetting.MirrorFolder1, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, (Replace(Replace(dbName.ToString, "[", ""), "]", "") & "-*" & "Sch" & ".bak"))
                        For Each delFile As String In delFiles
                            ' Get the information for each file   
                            Dim fi As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(delFile)
                            If (fi.LastWriteTime <= deletedDate) Then
                                fi.Delete()
                            End If
                        Next
                    End If
                Next
                If (deletedFileNumber > 0) Then
                    delFilesLog = delFilesLog & "Deleted " & deletedFileNumber.ToString & " old backup files @ " & DateTime.Now.ToString & vbNewLine
                End If
                If (deletedMirrorFileNumber > 0) Then
                    delFilesLog = delFilesLog & "Deleted " & deletedMirrorFileNumber.ToString & " old mirrored backup files @ " & DateTime.Now.ToString & vbNewLine
                End If
            Else
                'Delete N number of backups per database
                keepFiles = bkTypeSetting.DeleteAfter
                ' In this mode DeleteAfter is a count of files to keep per database rather than a
                ' number of days.
                Dim deletedFileNumber As Integer = 0
                Dim deletedMirrorFileNumber As Integer = 0
                For Each dbName As String In bkTypeSetting.Databases
                    Dim dbFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = Nothing
                    delFiles = Nothing

                    If Directory.Exists(bkTypeSetting.Folder) Then
                        dbFiles = My.Computer.FileSystem.GetFiles(bkTypeSetting.Folder, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, (Replace(Replace(dbName.ToString, "[", ""), "]", "") & "-*" & "Sch" & ".bak"))
                    End If
                    ' As in the days branch, a missing main folder ends the whole function with
                    ' Nothing.
                    If (dbFiles Is Nothing) Then
                        Exit Function
                    End If
                    Dim delFileInfo As New System.Collections.ArrayList()
                    For Each delFile As String In dbFiles
                        Dim delf As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(delFile)

                        ' Get the information for each file   
                        Dim di As DeleteFileInfo = New DeleteFileInfo
                        di.FileName = delf.FullName
                        di.FileDate = delf.LastWriteTime()
                        delFileInfo.Add(di)

                    Next

                    delFileInfo.Sort()
                    ' With keepFiles = 3 and only three files nothing is deleted; with five files,
                    ' the entry at index 3 in the sorted list supplies the cutoff time.
                    If (delFileInfo.Count <= keepFiles) Then
                        Continue For
                    End If
                    ' Files strictly older than this entry's write time are deleted; files with
                    ' the same time are kept.
                    Dim compareDate As DateTime = CType(delFileInfo.Item(keepFiles), DeleteFileInfo).FileDate

                    For Each delFile As String In dbFiles
                        Dim delf As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(delFile)
                        If (delf.LastWriteTime < compareDate) Then
                            System.IO.File.Delete(delf.FullName)
                            deletedFileNumber = deletedFileNumber + 1
                        End If
                    Next

                    ' Mirror files are compared against the cutoff taken from the main folder, not
                    ' against their own count, so a mirror keeps whatever is at least as new as
                    ' the main folder's kept files.
                    If Directory.Exists(bkTypeSetting.MirrorFolder) Then
                        delFiles = Nothing
                        Dim delMirrorFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
                        delMirrorFiles = My.Computer.FileSystem.GetFiles(bkTypeSetting.MirrorFolder, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, (Replace(Replace(dbName.ToString, "[", ""), "]", "") & "-*" & "Sch" & ".bak"))

                        If (delMirrorFiles Is Nothing) Then
                            Exit Function
                        Else
                            For Each delFile As String In delMirrorFiles
                                Dim delf As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(delFile)
                                If (delf.LastWriteTime < compareDate) Then
                                    System.IO.File.Delete(delf.FullName)
                                    deletedFileNumber = deletedFileNumber + 1
                                End If
                            Next
                        End If
                    End If
                    If Directory.Exists(bkTypeSetting.MirrorFolder1) Then
                        delFiles = Nothing
                        Dim delMirrorFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
                        delMirrorFiles = My.Computer.FileSystem.GetFiles(bkTypeSetting.MirrorFolder1, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, (Replace(Replace(dbName.ToString, "[", ""), "]", "") & "-*" & "Sch" & ".bak"))

                        If (delMirrorFiles Is Nothing) Then
                            Exit Function
                        Else
                            For Each delFile As String In delMirrorFiles
                                Dim delf As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(delFile)
                                If (delf.LastWriteTime < compareDate) Then
                                    System.IO.File.Delete(delf.FullName)
                                    deletedFileNumber = deletedFileNumber + 1
                                End If
                            Next
                        End If
                    End If
                Next
                If (deletedFileNumber > 0) Then
                    delFilesLog = delFilesLog & "Deleted " & deletedFileNumber.ToString & " old backup files @ " & DateTime.Now.ToString & vbNewLine
                End If
                If (deletedMirrorFileNumber > 0) Then
                    delFilesLog = delFilesLog & "Deleted " & deletedMirrorFileNumber.ToString & " old mirrored backup files @ " & DateTime.Now.ToString & vbNewLine
                End If
            End If
        Else 'delete transaction backup
            ' For transaction settings with any delete type other than Days, nothing is deleted
            ' and an empty log is returned.
            If bkTypeSetting.BackupDeleteType = BackupConfig.deleteTypes.Days Then
                Dim deletedFileNumber As Integer = 0
                Dim deletedMirrorFileNumber As Integer = 0

                For Each dbName As String In bkTypeSetting.Databases
                    If Directory.Exists(bkTypeSetting.Folder) Then
                        ' Transaction backups are matched by "-*TRAN-Sch.bak" after the database
                        ' name, so "[Sales]" searches for "Sales-*TRAN-Sch.bak".
                        delFiles = My.Computer.FileSystem.GetFiles(bkTypeSetting.Folder, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, (Replace(Replace(dbName.ToString, "[", ""), "]", "") & "-*TRAN-" & "Sch" & ".bak"))
                    End If
                    If (delFiles Is Nothing) Then
                        Exit Function
                    End If

                    Dim delFileInfo As New System.Collections.ArrayList()

                    For Each delFile As String In delFiles
                        Dim delf As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(delFile)
                        Dim di As DeleteFileInfo = New DeleteFileInfo
                        di.FileName = delf.FullName
                        di.FileDate = delf.LastWriteTime()
                        delFileInfo.Add(di)
                    Next
                    delFileInfo.Sort()
                    ' Same cutoff as the full days mode: today's midnight minus DeleteAfter days.
                    Dim compareDate As DateTime = DateAdd(DateInterval.Day, bkTypeSetting.DeleteAfter * -1, Date.Now.Date)


                    For Each delFile As String In delFiles
                        Dim delf As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(delFile)
                        ' In the main folder a file exactly at the cutoff is kept (<), while the
                        ' mirror loops below delete it too (<=).
                        If (delf.LastWriteTime < compareDate) Then
                            System.IO.File.Delete(delf.FullName)
                            deletedFileNumber = deletedFileNumber + 1
                        End If
                    Next
                    If Directory.Exists(bkTypeSetting.MirrorFolder) Then
                        delFiles = My.Computer.FileSystem.GetFiles(bkTypeSetting.MirrorFolder, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, (Replace(Replace(dbName.ToString, "[", ""), "]", "") & "-*" & "TRAN-" & "Sch" & ".bak"))
                        For Each delFile As String In delFiles
                            Dim fi As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(delFile)

                            If (fi.LastWriteTime <= compareDate) Then
                                fi.Delete()
                                deletedMirrorFileNumber = deletedMirrorFileNumber + 1
                            End If

                        Next
                    End If

                    If Directory.Exists(bkTypeSetting.MirrorFolder1) Then
                        delFiles = My.Computer.FileSystem.GetFiles(bkTypeSetting.MirrorFolder1, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, (Replace(Replace(dbName.ToString, "[", ""), "]", "") & "-*TRAN-" & "Sch" & ".bak"))
                        For Each delFile As String In delFiles
                            ' Get the information for each file   
                            Dim fi As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(delFile)
                            If (fi.LastWriteTime <= compareDate) Then
                                fi.Delete()
                                deletedMirrorFileNumber = deletedMirrorFileNumber + 1
                            End If
                        Next
                    End If
                Next
                If (deletedFileNumber > 0) Then
                    delFilesLog = delFilesLog & "Deleted " & deletedFileNumber.ToString & " old backup Tran Log files @ " & DateTime.Now.ToString & vbNewLine
                End If
                If (deletedMirrorFileNumber > 0) Then
                    delFilesLog = delFilesLog & "Deleted " & deletedMirrorFileNumber.ToString & " old mirrored backup Tran Log files @ " & DateTime.Now.ToString & vbNewLine
                End If
            End If
        End If
        '-----------Delete system databases backup (msdb and master)-------
        If (bkTypeSettingFile.ToLower.EndsWith("full.dat") And Not (String.IsNullOrEmpty(bkTypeSetting.Folder))) Then
            ' msdb and master backups in the main folder are pruned to the newest entries only
            ' when the settings file name ends with "full.dat", compared in lower case.
            deleteOldDatabaseBackups("msdb", bkTypeSetting.Folder)
            deleteOldDatabaseBackups("master", bkTypeSetting.Folder)
        End If
        '----------End--Delete system databases backup (msdb and master)--------

        Return delFilesLog
    End Function

    Private Sub ButtonDelBackup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonDelBackup.Click
        Dim delMsg As String = String.Empty
        ' LocalUserAppDataPath is the per-user local application data folder for this application,
        ' where both settings files are expected.
        Dim bkTypeSettingFile As String = Application.LocalUserAppDataPath + "\full.dat"
        If System.IO.File.Exists(bkTypeSettingFile) Then

            ' A Nothing result from an early exit compares equal to String.Empty in Visual Basic,
            ' so it is reported as "No Full backup files deleted...".
            delMsg = deleteOldBackupFiles(bkTypeSettingFile)

            If (delMsg <> String.Empty) Then
                delMsg = "Full Backup Log" & vbNewLine & delMsg
            Else
                delMsg = "No Full backup files deleted..."
            End If


            bkTypeSettingFile = Application.LocalUserAppDataPath + "\transaction.dat"


            ' The transaction settings file is processed only when full.dat exists, because this
            ' check is nested inside the first one.
            If System.IO.File.Exists(bkTypeSettingFile) Then
                Dim tempLog As String = deleteOldBackupFiles(bkTypeSettingFile)
                If (tempLog <> String.Empty) Then
                    delMsg = delMsg & vbNewLine & "Transaction Backup Log" & vbNewLine & tempLog
                Else
                    delMsg = delMsg & vbNewLine & "No Transaction backup files deleted..."
                End If

            End If

        End If


        ' When full.dat is missing, delMsg stays empty and only the completion line is shown.
        MsgBox("Deleting Process completed..." & vbNewLine & delMsg, MsgBoxStyle.Information)
    End Sub

    Private Function getDatabaseSizeByDB(ByVal dbName As String) As DataSet
        ' Builds a connection string to the given database on the source server, using integrated
        ' security when _sourceLoginSecure is set and the stored SQL login otherwise, and passes
        ' it on with the database name.
        Return Utilities.getDatabaseSizeByDB("Server =" + Me.TextBoxSourceServer.Text + If(_sourceLoginSecure, "; Integrated Security=True", "; UID=" & _sourceLogin & "; PWD=" & _sourcePassword) & "; database =" & dbName, dbName)
    End Function


End Class
