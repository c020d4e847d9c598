' Event handlers for the main window of a SQL Server backup tool. They connect through SMO, list
' the server's databases, pick backup and mirror folders, switch between manual, schedule and
' offline modes, and mark the configuration as changed. setManualParams and setScheduleParams take
' "key:value" items such as server, db, uid and pwd. They fill the form, open a SQL-login
' connection, check the named databases and keep the connection string in _conString. _isManual is
' shared state: backUpModeChanged can set it to True, so the mode handlers must set it after
' calling that method. FormClosing reads it to decide whether to warn about unsaved changes.
Imports System.IO
Imports System.Timers
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

#Region " Declarations "

    ''' <summary>
    ''' Starts True and is cleared at the end of FormMain_Load, just before the old-file cleanup is
    ''' started.
    ''' </summary>
    Private _loading As Boolean = True
    ''' <summary>
    ''' Starts True. backUpModeChanged sets it to True in its non-offline branch, and the schedule,
    ''' offline and schedule-button handlers set it to False. FormClosing only warns about unsaved
    ''' changes while it is False.
    ''' </summary>
    Private _isManual As Boolean = True
    ''' <summary>
    ''' Holds the connection string taken from the SMO connection after a successful connect in
    ''' setManualParams or setScheduleParams. ButtonBrowse_Click uses it to find the database file
    ''' path. It stays Nothing until one of those methods has connected.
    ''' </summary>
    Private _conString As String
#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

#Region " Form Events "

    ''' <summary>
    ''' The unsaved-changes prompt appears only when ButtonSave is still enabled and the form is not
    ''' in manual mode. Choosing Cancel keeps the window open and skips the save below.
    ''' </summary>
    Private Sub FormMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If (Me.ButtonSave.Enabled = True And Me._isManual = False) Then
            'show a messagebox that asks to continue even if the config was not saved.
            If (MessageBox.Show("You have not saved the changed configuration for '" + Me.ComboBoxBackupTypes.Text + "' backup, do you want to ignore the changes and continue?", Me.Text, MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Cancel) Then
                e.Cancel = True
                Exit Sub
            End If
        End If

        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Try
            If _config IsNot Nothing Then
                ' The encrypted save runs only when the SMTP host, the recipient address and the
                ' email login are all non-empty. If any one is missing, nothing is written here.
                If String.IsNullOrEmpty(_config.SmtpHost) = False And String.IsNullOrEmpty(_config.ToEmailAddress) = False And String.IsNullOrEmpty(_config.EmailLogin) = False Then
                    ' The file is data.dat under the per-user local application data folder.
                    _xmlHelp.SaveEncrypted(_config, System.Windows.Forms.Application.LocalUserAppDataPath & "\data.dat")
                    System.Windows.Forms.Application.DoEvents()
                End If
            End If
        Catch ex As Exception
            Cursor.Current = System.Windows.Forms.Cursors.Default
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Stop, MessageBoxDefaultButton.Button1)
        End Try
        Cursor.Current = Cursors.Default
    End Sub


    ''' <summary>
    ''' ButtonTran is shown only when the host part before the first backslash is this machine
    ''' (compared case-insensitively) or starts with ".". For example, ".\SQLEXPRESS" gives "." and
    ''' shows it. "OTHERHOST\PROD" on a machine with a different name leaves it as it is.
    ''' </summary>
    Private Sub FormMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not String.IsNullOrEmpty(TextBoxSourceServer.Text.Trim) Then
            Dim _s() As String = TextBoxSourceServer.Text.Split(New Char() {"\"c})
            If _s.Length > 0 Then
                If _s(0).ToUpper = Environment.MachineName.ToUpper Or _s(0).ToUpper.StartsWith(".") Then
                    ButtonTran.Visible = True
                End If
            End If
        End If
        _loading = False
        deleteOldFilesByThread()
    End Sub

#End Region

#Region " Controls Event "




    ''' <summary>
    ''' The starting folder comes from the source server text. A local server gives
    ''' "\\&lt;machine&gt;\D\Backup". "SQL01\PROD" gives "\\SQL01\D\Backup". An empty box gives the
    ''' fixed "\\server\D\Backup".
    ''' </summary>
    Private Sub ButtonBrowse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonBrowse.Click
        Dim _fd As New FolderBrowserDialog
        _fd.Description = "Locate backup folder..."
        _fd.ShowNewFolderButton = True

        ' The machine-name test matches the name anywhere in the text, in any case. For example,
        ' "mypc\sql" on machine MYPC takes this branch.
        If TextBoxSourceServer.Text.ToLower.StartsWith(".\") Or TextBoxSourceServer.Text.ToLower.Contains(Environment.MachineName.ToLower) Then
            _fd.SelectedPath = "\\" & Environment.MachineName & "\D\Backup"
        ElseIf String.IsNullOrEmpty(TextBoxSourceServer.Text) = False Then
            Dim _s() As String = TextBoxSourceServer.Text.Split(New Char() {"\"c})
            If _s.Length > 0 Then
                _fd.SelectedPath = "\\" & _s(0) & "\D\Backup"
            End If
        Else
            _fd.SelectedPath = "\\server\D\Backup"
        End If
     
        If _fd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' Takes the first checked database whose name does not end in "_P" (case-sensitive).
            ' If every checked name ends that way, or none is checked, _db stays empty.
            Dim _db As String = String.Empty
            For Each db As Database In CheckedListBoxDataBases.CheckedItems
                If db.Name.EndsWith("_P") = False Then
                    _db = db.Name
                    Exit For
                End If
            Next

            Dim _filepath As String = Utilities.getDatabaseFilePath(Me._conString, _db)
            ' The warning appears when the database file and the chosen folder share a path root.
            ' For example, "E:\Data\Sales.mdf" and "E:\Backups" both give "E:\".
            If System.IO.Path.GetPathRoot(_filepath) = System.IO.Path.GetPathRoot(_fd.SelectedPath) Then
                MessageBox.Show("It is recommend that select other Device / Drive Path because Database[.MDF] file path located in the same drive", "Backup", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

            ' Three folders are created in turn: Full, Tran, and then the one for the selected
            ' backup type. TextBoxFolder keeps only the last result. Each assignment raises
            ' TextChanged and so marks the configuration as changed.
            TextBoxFolder.Text = createFolder(_fd.SelectedPath, "Full", True)

            ' "= Not True" is the same as "= False", so the message shows when the access check
            ' fails for the folder just created.
            If CheckDirectoryAccess(TextBoxFolder.Text) = Not True Then
                MsgBox("Delete Permission denied !", MsgBoxStyle.Information)
            End If

            TextBoxFolder.Text = createFolder(_fd.SelectedPath, "Tran", True)
            If CheckDirectoryAccess(TextBoxFolder.Text) = Not True Then
                MsgBox("Delete Permission denied !", MsgBoxStyle.Information)
            End If
            ' The third argument passes whether schedule mode is selected. The first two calls
            ' always pass True.
            TextBoxFolder.Text = createFolder(_fd.SelectedPath, Me.ComboBoxBackupTypes.Text, radioSchedule.Checked)

            If Not CheckDirectoryAccess(Me.TextBoxFolder.Text) Then
                MsgBox("Delete Permission denied !", MsgBoxStyle.Information)
            End If
        End If

        _fd.Dispose()
        _fd = Nothing
    End Sub

    ''' <summary>
    ''' Like the other TextChanged and CheckedChanged handlers in this class, this marks the
    ''' configuration as changed, which is what leaves ButtonSave enabled for the closing check.
    ''' </summary>
    Private Sub TextBoxFolder_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxFolder.TextChanged
        DataChanged(True)
    End Sub

    Private Sub RadioButtonBackupFiles_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButtonBackupFiles.CheckedChanged
        DataChanged(True)
    End Sub

    Private Sub RadioButtonBackupDays_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButtonBackupDays.CheckedChanged
        DataChanged(True)
    End Sub

    Private Sub ButtonEmailSetup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonEmailSetup.Click
        ' The email dialog receives this form and is shown modally. It is disposed once it closes.
        Dim _fe As New FormEmail(Me)
        _fe.ShowDialog()
        _fe.Dispose()
    End Sub

    Private Sub CheckBoxEmail_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxEmail.CheckedChanged
        DataChanged(True)
    End Sub

#End Region

#Region " Disable Controls "


    Private Sub CheckBoxVerify_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxVerify.CheckedChanged
        DataChanged(True)
    End Sub

    Private Sub CheckBoxCheckSum_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxCheckSum.CheckedChanged
        DataChanged(True)
    End Sub
#End Region

#Region " Destination Sever Events "


    Private Sub TextBoxMirrorFolder_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxMirrorFolder.TextChanged
        DataChanged(True)
    End Sub

    Private Sub ButtonMirrorBrowse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonMirrorBrowse.Click
        Dim _fd As New FolderBrowserDialog
        _fd.Description = "Locate backup mirror folder..."
        _fd.SelectedPath = TextBoxMirrorFolder.Text
        _fd.ShowNewFolderButton = True
        If _fd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' Same three-step folder creation as ButtonBrowse_Click, but with upper-case "FULL"
            ' and "TRAN" names. The mirror box keeps only the last path.
            TextBoxMirrorFolder.Text = createFolder(_fd.SelectedPath, "FULL", True)
            TextBoxMirrorFolder.Text = createFolder(_fd.SelectedPath, "TRAN", True)
            TextBoxMirrorFolder.Text = createFolder(_fd.SelectedPath, Me.ComboBoxBackupTypes.Text, radioSchedule.Checked)
        End If
        _fd.Dispose()
        _fd = Nothing
    End Sub

#End Region

#Region " Backup Command"

    ''' <summary>
    ''' Runs a test backup after confirmation. The combo text is compared exactly and
    ''' case-sensitively. Any text other than "Full" or "Transaction", such as "FULL", leaves _bt at
    ''' the enum's zero value.
    ''' </summary>
    Private Sub ButtonBackup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonBackup.Click
        Dim _bt As BackupConfig.BackupTypes
        If MessageBox.Show("Your are about to testing " & Me.ComboBoxBackupTypes.Text & " backup process based on the selected tables now, Do you want to continue?", Me.Text, MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Cancel Then
            Exit Sub
        End If

        If Me.ComboBoxBackupTypes.Text = "Full" Then
            _bt = BackupConfig.BackupTypes.Full
        ElseIf Me.ComboBoxBackupTypes.Text = "Transaction" Then
            _bt = BackupConfig.BackupTypes.Transaction
        End If
        ' The testing flag is set before PerformBackup, so that call runs as a test rather than as
        ' a scheduled run.
        _testing = True
        PerformBackup(_bt)
    End Sub

#End Region


    Private Sub ButtonSchedule_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSchedule.Click
        Dim startjobservice As String

        ' Nothing happens unless validation passes. Settings are then saved twice, first with
        ' False and then with True, before the scheduler is considered.
        If plValidate() = True Then
            Me._isManual = False
            saveSettings(False)
            saveSettings(True)
            Dim _s() As String = TextBoxSourceServer.Text.Split(New Char() {"\"c})
            ' The scheduler is launched only when the host part exactly matches this machine's
            ' name. A ".\INSTANCE" server does not match here.
            If Environment.MachineName.ToUpper.Equals(_s(0).ToUpper) Then
                ' The executable is looked up one folder above the startup path. For example,
                ' "C:\App\Bin" gives "C:\App\Bin\\..\\SmartSchedule.exe", which resolves to
                ' "C:\App\SmartSchedule.exe".
                startjobservice = Application.StartupPath & "\\..\\" & "SmartSchedule.exe"
                If File.Exists(startjobservice) Then
                    Try
                        Dim p As New System.Diagnostics.Process()
                        p.StartInfo.FileName = startjobservice
                        ' With shell execute turned off, the file is started directly as an
                        ' executable. If the start fails, the full exception text is shown.
                        p.StartInfo.UseShellExecute = False
                        p.StartInfo.CreateNoWindow = False
                        p.Start()
                    Catch ex As Exception
                        MessageBox.Show("Smart Scheduler can not load !" & ex.ToString, "Backup Schedule", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    MessageBox.Show("Smart Scheduler application not found !", "Backup Schedule", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True as soon as any process named SmartSchedule is found, and False when there are
    ''' none.
    ''' </summary>
    Private Shared Function IsProcessRunning(ByVal name As String) As Boolean
        'look for running SmartSchedule processes
        For Each clsProcess As Process In Process.GetProcessesByName("SmartSchedule")
            'If One Is Found, Return True, The Process Is Running
            Return True
        Next
        'If We Have Not Found The Process Then Return False;
        Return False
    End Function

    ''' <summary>
    ''' Only one trailing backslash is removed. "  D:\Backup\ " becomes "D:\Backup", "C:\" becomes
    ''' "C:", and "D:\x\\" becomes "D:\x\".
    ''' </summary>
    Private Shared Function CheckPath(ByVal pathIn As String) As String
        ' Trim the spaces from both the left and right sides of the path.
        pathIn = RTrim(LTrim(pathIn))

        ' Does the right-most (last) character equal "\" ?
        If Len(pathIn) > 0 AndAlso Mid(pathIn, Len(pathIn)) = "\" Then
            ' Yes - strip the right-most (last) character off the path.
            pathIn = Mid(pathIn, 1, Len(pathIn) - 1)
        End If

        ' Return the updated path to the caller.
        Return pathIn
    End Function

#Region " Destination Server "

    Private Sub TextBoxDestinationServer_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        DataChanged(True)
    End Sub

#End Region

#Region " Copy Database "

    Private Sub TextBoxDatabaseNamePrefix_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        DataChanged(True)
    End Sub

#End Region

#Region " CopyLogin "


    Private Sub TextBoxRestoreFolder_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        DataChanged(True)
    End Sub

    Private Sub ButtonSourceSecurity_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

#End Region


    Private Sub buttonMBackup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles buttonMBackup.Click
        PerformManualBackup()
    End Sub

    ''' <summary>
    ''' Items are matched by case-insensitive prefix, and the first matching prefix wins. For
    ''' example, {"server:HOST\INST", "db:Sales,Sales_P", "uid:u", "pwd:p"}. The connect array keeps
    ''' the comma-split database names after the loop, and those names are checked in the list
    ''' later.
    ''' </summary>
    Private Sub setManualParams(ByVal params() As String)
        Dim bkConfig As New BackupConfig
        Dim connect() As String = {}
        Me._sourceLoginSecure = False
        For Each item As String In params
            If item.ToLower.StartsWith("server") Then
                ' Each item is expected as key:value. The value is all the text after the first
                ' colon, and an item with no colon leaves temp(1) out of range.
                Dim temp() As String = item.Split(New Char() {":"c}, 2)
                Me.TextBoxSourceServer.Text = temp(1)
                temp = Nothing
            ElseIf item.ToLower.StartsWith("db") Then
                ' The item is split on every colon. Each part other than "db" is then split on
                ' commas. The upper bound of the outer loop is fixed at the start, so replacing
                ' connect inside it does not extend the loop.
                connect = item.Split(New Char() {":"c})
                For i As Integer = 0 To connect.Length - 1
                    If connect(i).ToLower <> "db" Then
                        connect = connect(i).Split(New Char() {","c})
                        For j As Integer = 0 To connect.Length - 1
                            ' For "db:Sales,Sales_P,Hr", connect becomes {"Sales","Sales_P","Hr"}
                            ' and connectedDB ends as "Hr", the last name not ending in "_P". If
                            ' all names end in "_P", connectedDB keeps any earlier value.
                            If Not connect(j).EndsWith("_P") Then
                                Me.connectedDB = connect(j)
                            End If
                        Next j
                    End If
                Next i
            ElseIf item.ToLower.StartsWith("uid") Then
                Dim temp() As String = item.Split(New Char() {":"c}, 2)
                Me._sourceLogin = temp(1)
                temp = Nothing
            ElseIf item.ToLower.StartsWith("pwd") Then
                Dim temp() As String = item.Split(New Char() {":"c}, 2)
                Me._sourcePassword = temp(1)
                temp = Nothing
            End If
        Next

        ' With no usable database name, the stored manual configuration is loaded, and bkConfig
        ' stays the fresh object created above. Otherwise the settings are read from that database
        ' using a SQL-login connection string built from the parsed values.
        If String.IsNullOrEmpty(Me.connectedDB) Then
            Me.loadManualConfig()
        Else
            bkConfig = Utilities.loadManualBackupSettings("Server=" + Me.TextBoxSourceServer.Text + "; uid=" + Me._sourceLogin + "; Pwd=" + Me._sourcePassword + "; database=" + Me.connectedDB + ";") 
            bkConfig.SourceServer = TextBoxSourceServer.Text
            bkConfig.SourceLogin = Me._sourceLogin
            bkConfig.SourcePassword = Me._sourcePassword
            bkConfig.ConnectDB = Me.connectedDB
            bkConfig.SourceLoginSecure = False
            ' Whatever was loaded, the login type, backup type and checksum are forced to SQL
            ' login, Full and off.
            bkConfig.BackupType = BackupConfig.BackupTypes.Full
            bkConfig.CheckSum = False

            Me.TextBoxFolder.Text = bkConfig.Folder
            Me.TextBoxMirrorFolder.Text = bkConfig.MirrorFolder
            Me.TextBoxMirrorFolder1.Text = bkConfig.MirrorFolder1
            ' Settings that could not be read give a count below the box's minimum.
            Me.NumericUpDownDay.Value = Math.Max(bkConfig.DeleteAfter, Me.NumericUpDownDay.Minimum)
            Me.RadioButtonBackupDays.Checked = True
            If bkConfig.CompressBackup Then Me.chkZipCompress.Checked = True Else Me.chkZipCompress.Checked = False
        End If
        ' SQL authentication is used with the parsed login. A timeout of 0 on both the connect and
        ' the statements means no time limit.
        Dim _connection As New ServerConnection(Me.TextBoxSourceServer.Text)
        With _connection
            .LoginSecure = False
            .Login = Me._sourceLogin
            .Password = Me._sourcePassword
            .ConnectTimeout = 0
        End With
        _connection.StatementTimeout = 0
        Try
            Cursor = Cursors.WaitCursor
            ' A failed connect shows the message, and the window opens not connected.
            _connection.Connect()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        Finally
            ' Finally also runs on the early Return, so the cursor is always restored.
            Cursor = Cursors.Default
        End Try

        ' Every database on the server is added unchecked. The matching below relies on each
        ' item's text being the bracketed name, such as "[Sales]".
        Dim _server As New Server(_connection)
        For Each _db As Database In _server.Databases
            Me.CheckedListBoxDataBases.Items.Add(_db, False)
        Next

        ' Names from the db item are checked first, then those in the loaded settings. Matching
        ' ignores case. Names not found on the server are skipped, and a name listed in both
        ' places is simply checked again.
        For Each _backup As String In connect
            For x As Integer = 0 To Me.CheckedListBoxDataBases.Items.Count - 1
                If Me.CheckedListBoxDataBases.Items(x).ToString.ToLower = "[" & _backup.ToLower & "]" Then
                    Me.CheckedListBoxDataBases.SetItemChecked(x, True)
                End If
            Next x
        Next _backup

        For Each _savedDatabase As String In bkConfig.Databases
            For x As Integer = 0 To Me.CheckedListBoxDataBases.Items.Count - 1
                If Me.CheckedListBoxDataBases.Items(x).ToString.ToLower = "[" & _savedDatabase.ToLower & "]" Then
                    Me.CheckedListBoxDataBases.SetItemChecked(x, True)
                End If
            Next x
        Next _savedDatabase

        ' The connection string is kept before disconnecting, because later lookups such as
        ' ButtonBrowse_Click reconnect with it. The last-backup fields use connectedDB.
        Me._conString = _connection.ConnectionString
        Me.txtLastFullBkDt.Text = Utilities.getLastBackupStatus(Me._conString, connectedDB, "FULL")
        Me.txtLastTranBkDt.Text = Utilities.getLastBackupStatus(Me._conString, connectedDB, "TRAN")
        _connection.Disconnect()
        _connection = Nothing
        _server = Nothing

        ' Puts the form into its connected state. The source server box is locked, the connect
        ' button reads "Disconnect", and the backup type is fixed to "FULL" and disabled.
        Me.TextBoxFolder.Enabled = True
        Me.BtnOpenFolder.Enabled = True
        Me.BtnMrFolder1.Enabled = True
        Me.BtnMrFolder2.Enabled = True
        Me.ButtonBrowse.Enabled = True
        Me.ButtonMirrorBrowse.Enabled = True
        Me.ButtonMirrorBrowse1.Enabled = True
        Me.TextBoxMirrorFolder.Enabled = True
        Me.TextBoxMirrorFolder1.Enabled = True
        Me.RadioButtonBackupDays.Enabled = True
        Me.RadioButtonBackupFiles.Enabled = True

        Me.CheckBoxCheckSum.Enabled = True
        Me.ButtonEmailSetup.Enabled = True
        Me.CheckBoxVerify.Enabled = True
        Me.CheckBoxEmail.Enabled = True
        Me.TextBoxSourceServer.Enabled = False

        Me.ButtonSourceConnect.Text = "Disconnect"
        Me.ButtonSourceConnect.ImageKey = "Connect"
        Me.buttonMBackup.Enabled = True
        Me.ButtonSchedule.Enabled = True
        Me.ButtonShrink.Enabled = True
        Me.ComboBoxBackupTypes.Text = "FULL"
        Me.ComboBoxBackupTypes.Enabled = False
        Me.CheckedListBoxDataBases.Enabled = True
        Me.NumericUpDownDay.Enabled = True
        Me.ButtonSave.Enabled = True
    End Sub

    ''' <summary>
    ''' Parses items the same way as setManualParams, except that the db item is kept as the raw
    ''' colon split. The schedule configuration is always loaded before connecting.
    ''' </summary>
    Private Sub setScheduleParams(ByVal params() As String)
        Dim connect() As String = Nothing
        Me._sourceLoginSecure = False
        For Each item As String In params
            If item.ToLower.StartsWith("server") Then
                Dim temp() As String = item.Split(New Char() {":"c}, 2)
                Me.TextBoxSourceServer.Text = temp(1)
                temp = Nothing
            ElseIf item.ToLower.StartsWith("db") Then
                connect = item.Split(New Char() {":"c})
            ElseIf item.ToLower.StartsWith("uid") Then
                Dim temp() As String = item.Split(New Char() {":"c}, 2)
                Me._sourceLogin = temp(1)
                temp = Nothing
            ElseIf item.ToLower.StartsWith("pwd") Then
                Dim temp() As String = item.Split(New Char() {":"c}, 2)
                Me._sourcePassword = temp(1)
                temp = Nothing
            End If
        Next
        Me.loadScheduleConfig()

        ' Same connection setup as in setManualParams. A failed connect shows the error and
        ' returns before any database is listed.
        Dim _connection As New ServerConnection(Me.TextBoxSourceServer.Text)
        With _connection
            .LoginSecure = False
            .Login = Me._sourceLogin
            .Password = Me._sourcePassword
            .ConnectTimeout = 0
        End With
        _connection.StatementTimeout = 0
        Try
            Cursor = Cursors.WaitCursor
            _connection.Connect()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        Finally
            Cursor = Cursors.Default
        End Try

        Dim _server As New Server(_connection)
        For Each _db As Database In _server.Databases
            Me.CheckedListBoxDataBases.Items.Add(_db, False)
        Next
        ' This starts as a one-element array so that index 0 exists for the last-backup lookups
        ' below, even without a db item.
        Dim _scheduleDatabases() As String = {""}
        ' For "db:Sales,Hr", connect(1) is "Sales,Hr", which gives {"Sales","Hr"}. Without a db
        ' item no database is checked.
        If connect IsNot Nothing Then _scheduleDatabases = connect(1).Split(New Char() {","c})
        For Each _backup As String In _scheduleDatabases
            For x As Integer = 0 To Me.CheckedListBoxDataBases.Items.Count - 1
                If Me.CheckedListBoxDataBases.Items(x).ToString.ToLower = "[" & _backup.ToLower & "]" Then
                    Me.CheckedListBoxDataBases.SetItemChecked(x, True)
                End If
            Next x
        Next

        Me._conString = _connection.ConnectionString
        ' The last-backup status is read for the first listed database only. For "db:Sales,Hr"
        ' that is "Sales".
        Me.txtLastFullBkDt.Text = Utilities.getLastBackupStatus(Me._conString, _scheduleDatabases(0), "FULL")
        Me.txtLastTranBkDt.Text = Utilities.getLastBackupStatus(Me._conString, _scheduleDatabases(0), "TRAN")


        _connection.Disconnect()
        _connection = Nothing
        _server = Nothing

        Me.TextBoxFolder.Enabled = True
        Me.BtnOpenFolder.Enabled = True
        Me.BtnMrFolder1.Enabled = True
        Me.BtnMrFolder2.Enabled = True
        Me.ButtonBrowse.Enabled = True
        Me.ButtonMirrorBrowse.Enabled = True
        Me.ButtonMirrorBrowse1.Enabled = True
        Me.TextBoxMirrorFolder.Enabled = True
        Me.TextBoxMirrorFolder1.Enabled = True
        Me.RadioButtonBackupDays.Enabled = True
        Me.RadioButtonBackupFiles.Enabled = True

        Me.CheckBoxCheckSum.Enabled = True
        Me.ButtonEmailSetup.Enabled = True
        Me.CheckBoxVerify.Enabled = True
        Me.CheckBoxEmail.Enabled = True
        Me.TextBoxSourceServer.Enabled = False

        Me.ButtonSourceConnect.Text = "Disconnect"
        Me.ButtonSourceConnect.ImageKey = "Connect"
        Me.buttonMBackup.Enabled = True
        Me.ButtonSchedule.Enabled = True
        Me.ButtonShrink.Enabled = True
        Me.ComboBoxBackupTypes.Text = "FULL"
        Me.ComboBoxBackupTypes.Enabled = False
        Me.CheckedListBoxDataBases.Enabled = True
        Me.NumericUpDownDay.Enabled = True
        Me.ButtonSave.Enabled = True
    End Sub

    ''' <summary>
    ''' Hides the schedule-only parts, switches retention to the backup-files option and reloads the
    ''' manual configuration.
    ''' </summary>
    Private Sub radioManual_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles radioManual.CheckedChanged
        If radioManual.Checked Then
            Me.backUpModeChanged(False)
            Me.RadioButtonBackupFiles.Checked = True
            loadManualConfig()
        End If
    End Sub

    ''' <summary>
    ''' isEnable is True only for schedule mode. The offline-with-manual case shows the offline
    ''' button and leaves _isManual unchanged. Every other case resets the type to "Full" and sets
    ''' _isManual to True.
    ''' </summary>
    Private Sub backUpModeChanged(ByVal isEnable As Boolean)
        Me.ButtonSave.Visible = isEnable
        Me.ButtonBackup.Visible = isEnable
        Me.RadioButtonBackupDays.Visible = isEnable
        Me.ButtonRefresh.Enabled = isEnable
        Me.lblSchedule.Visible = isEnable
        Me.lblBkType.Enabled = isEnable
        If Me.radioOffline.Checked And Me.RadioManual1.Checked Then
            Me.CheckBoxVerify.Visible = False
            Me.CheckBoxCheckSum.Visible = False
            Me.Label6.Visible = False
            Me.buttonMBackup.Visible = False
            Me.ButtonShrink.Visible = False
            Me.buttonOffline.Visible = True
            Me.chkZipCompress.Visible = True
            Me.ButtonSchedule.Visible = False
        Else
            Me.CheckBoxVerify.Visible = True
            Me.CheckBoxCheckSum.Visible = True
            Me.Label6.Visible = True
            Me.buttonOffline.Visible = False
            Me.buttonOnline.Visible = False
            Me.buttonDbStatus.Visible = False
            Me.buttonMBackup.Visible = True
            Me.ButtonShrink.Visible = True
            Me.chkZipCompress.Visible = True
            Me.ButtonSchedule.Visible = True
            ComboBoxBackupTypes.Text = "Full"
            Me._isManual = True
        End If
        ' While the form is not connected, the save, email, refresh and type controls are
        ' disabled. This overrides the ButtonRefresh setting made above.
        If Me.ButtonSourceConnect.Text = "Connect" Then
            Me.ButtonSave.Enabled = False
            Me.CheckBoxEmail.Enabled = False
            Me.ButtonRefresh.Enabled = False
            Me.ButtonEmailSetup.Enabled = False
            Me.ComboBoxBackupTypes.Enabled = False
        End If
    End Sub

    Private Sub radioSchedule_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles radioSchedule.CheckedChanged
        If radioSchedule.Checked Then
            Me.backUpModeChanged(True)
            Me.buttonMBackup.Visible = False
            Me.ButtonSchedule.Visible = False
            Me.ButtonShrink.Visible = False
            Me.chkZipCompress.Visible = False
            Me.GroupBox4.Visible = False
            ' This must come after backUpModeChanged, because that call sets _isManual back to
            ' True in its non-offline branch.
            Me._isManual = False

            ' If already connected to a local ".\" server, every database is unchecked and the
            ' type-selection handler is re-run. Otherwise the connect handler is called with the
            ' same sender and arguments.
            If (Me.ButtonSourceConnect.Text = "Disconnect") And Me.TextBoxSourceServer.Text.ToLower.StartsWith(".\") Then
                For i As Integer = 0 To Me.CheckedListBoxDataBases.Items.Count - 1
                    Me.CheckedListBoxDataBases.SetItemChecked(i, False)
                Next
                Me.ComboBoxBackupTypes_SelectionChangeCommitted(sender, e)
            Else
                Me.ButtonConnect_Click(sender, e)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same folder creation as ButtonMirrorBrowse_Click, applied to the second mirror box.
    ''' </summary>
    Private Sub ButtonMirrorBrowse1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonMirrorBrowse1.Click
        Dim _fd As New FolderBrowserDialog
        _fd.Description = "Locate backup mirror folder..."
        _fd.SelectedPath = TextBoxMirrorFolder1.Text
        _fd.ShowNewFolderButton = True
        If _fd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            TextBoxMirrorFolder1.Text = createFolder(_fd.SelectedPath, "FULL", True)
            TextBoxMirrorFolder1.Text = createFolder(_fd.SelectedPath, "TRAN", True)
            TextBoxMirrorFolder1.Text = createFolder(_fd.SelectedPath, Me.ComboBoxBackupTypes.Text, radioSchedule.Checked)
        End If
        _fd.Dispose()
        _fd = Nothing
    End Sub

    Private Sub TextBoxMirrorFolder1_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxMirrorFolder1.TextChanged
        DataChanged(True)
    End Sub

    ''' <summary>
    ''' Offline mode shows the compression and retention controls and sets the type to "Full".
    ''' </summary>
    Private Sub radioOffline_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles radioOffline.CheckedChanged
        If Me.radioOffline.Checked Then
            Me.backUpModeChanged(False)
            Me.chkZipCompress.Visible = True
            Me.Label4.Visible = True
            Me.NumericUpDownDay.Visible = True
            Me.RadioButtonBackupFiles.Visible = True
            Me.RadioButtonBackupFiles.Checked = True
            Me.ComboBoxBackupTypes.Text = "Full"
            ' This is set after backUpModeChanged for the same reason, since that call can set
            ' _isManual to True.
            Me._isManual = False
            ' Only when connected is the manual configuration reloaded and the online and status
            ' buttons shown. Otherwise both buttons are hidden.
            If (Me.ButtonSourceConnect.Text = "Disconnect") Then
                Me.loadManualConfig()
                Me.buttonOnline.Visible = True
                Me.buttonDbStatus.Visible = True
            Else
                Me.buttonOnline.Visible = False
                Me.buttonDbStatus.Visible = False
            End If
        End If
    End Sub
End Class
