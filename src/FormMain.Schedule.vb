Imports System.IO
Imports System.Data.SqlClient

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The checks ButtonSave_Click makes before saving, with the same messages; False on the first
    ''' that fails.
    ''' </summary>
    Private Function plValidate() As Boolean
        If ComboBoxBackupTypes.Text = "" Then
            MessageBox.Show("Please choose the backup type from the combo box!", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        If TextBoxFolder.Text = "" Then
            MessageBox.Show("Please choose the backup folder!", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If
        If IO.Directory.Exists(Me.TextBoxFolder.Text) = False Then
            MessageBox.Show("Server backup folder does not exists !", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            TextBoxFolder.Focus()
            Return False
        End If
        If CheckedListBoxDataBases.CheckedItems.Count = 0 Then
            MessageBox.Show("You must select atleast one database for backup!", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' False writes the settings to file: the schedule files in schedule mode, the manual settings
    ''' otherwise. True writes them into the connected database; the schedule file then names that
    ''' database, so -FULL reloads the settings from there.
    ''' </summary>
    Private Sub saveSettings(ByVal toDatabase As Boolean)
        If Not toDatabase Then
            If _isManual Then
                saveManualConfig()
            Else
                ButtonSave_Click(Me, EventArgs.Empty)
            End If
        ElseIf Not String.IsNullOrEmpty(connectedDB) Then
            Dim conString As String = "Server=" & TextBoxSourceServer.Text & "; UID=" & _sourceLogin & "; PWD=" & _sourcePassword & " ; database=" & connectedDB & ";"
            If _isManual Then
                Dim bc As New BackupConfig
                bc.Folder = TextBoxFolder.Text
                bc.MirrorFolder = TextBoxMirrorFolder.Text
                bc.MirrorFolder1 = TextBoxMirrorFolder1.Text
                bc.Verify = CheckBoxVerify.Checked
                bc.DeleteAfter = Convert.ToInt32(NumericUpDownDay.Value)
                For Each db As Object In CheckedListBoxDataBases.CheckedItems
                    bc.Databases.Add(db.ToString)
                Next
                Utilities.updateManualSettings(bc, conString)
            Else
                Dim settingsFile As String = Application.LocalUserAppDataPath & "\full.dat"
                Dim bc As BackupConfig = _xmlHelp.Load(settingsFile)
                bc.ConnectDB = connectedDB
                _xmlHelp.Save(bc, settingsFile)
                Utilities.updateScheduleSettings(bc, conString)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes the old scheduled backups in the background, as ButtonDelBackup_Click does, without
    ''' its message.
    ''' </summary>
    Private Sub deleteOldFilesByThread()
        Dim th As New System.Threading.Thread(AddressOf deleteOldScheduleFiles)
        th.IsBackground = True
        th.Start()
    End Sub

    Private Shared Sub deleteOldScheduleFiles()
        For Each settingsFile As String In New String() {"\full.dat", "\transaction.dat"}
            Try
                If File.Exists(Application.LocalUserAppDataPath & settingsFile) Then
                    deleteOldBackupFiles(Application.LocalUserAppDataPath & settingsFile)
                End If
            Catch ex As Exception
                ' An unhandled exception on this thread would end the program.
            End Try
        Next
    End Sub

    ''' <summary>
    ''' True when a file can be created and deleted in the folder.
    ''' </summary>
    Private Function CheckDirectoryAccess(ByVal folder As String) As Boolean
        Try
            Dim probe As String = CheckPath(folder) & "\" & Path.GetRandomFileName()
            File.WriteAllText(probe, "")
            File.Delete(probe)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub buttonVwSched_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonVwSched.Click
        Dim _fs As New FormSchedule
        Try
            _fs.connection = New SqlConnection("Server=" & TextBoxSourceServer.Text & "; UID=" & _sourceLogin & "; PWD=" & _sourcePassword & " ; database=" & connectedDB & ";")
            _fs.strBKType = ComboBoxBackupTypes.Text
            _fs.dbs = getDbSelectList()
            _fs.txtBKType.Text = ComboBoxBackupTypes.Text
            ' Reads the schedule once here, so that a server error is shown before the window opens.
            _fs.getScheduleDS()
            _fs.ShowDialog()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
        _fs.Dispose()
    End Sub

    Private Sub ButtonTran_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonTran.Click
        runScheduleBackup("Transaction")
    End Sub

    Private Sub BtnOpenFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnOpenFolder.Click
        ' Explorer is named, as Mono does not open a folder given alone to Process.Start.
        Process.Start("explorer.exe", """" & TextBoxFolder.Text & """")
    End Sub

    Private Sub BtnMrFolder1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnMrFolder1.Click
        Process.Start("explorer.exe", """" & TextBoxMirrorFolder.Text & """")
    End Sub

    Private Sub BtnMrFolder2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnMrFolder2.Click
        Process.Start("explorer.exe", """" & TextBoxMirrorFolder1.Text & """")
    End Sub
End Class
