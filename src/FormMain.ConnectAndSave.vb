' Connects the form to a SQL Server instance through SMO, lists its databases, and loads, edits
' and saves backup settings for each backup type. The Connect button shows a login dialog, builds
' a ServerConnection, fills the checked list with the server's databases, then calls the
' backup-type handler to load the "Full" settings from a per-user .dat file through XmlHelper. The
' Save button validates the fields and writes a BackupConfig back to the matching file. Saving
' Full also writes transaction.dat. DataChanged ties the Save, Refresh and Backup buttons to
' whether edits are unsaved, and it does nothing while _loading is set. Manual-mode values are
' kept in Manual.Default user settings, and a corrupted settings file can be deleted and reloaded.
Imports System.IO
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

#Region "Source"
    ''' <summary>
    ''' The button caption selects the branch: "Connect" logs in and lists databases, and any other
    ''' caption resets the form to its disconnected state. The login credentials chosen here stay in
    ''' _sourceLogin, _sourcePassword and _sourceLoginSecure, which ButtonSave_Click later copies
    ''' into the saved config.
    ''' </summary>
    Private Sub ButtonConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSourceConnect.Click
        If ButtonSourceConnect.Text = "Connect" Then
            'clear out the previous list            
            Me.CheckedListBoxDataBases.Items.Clear()
            ' Lets the cleared list repaint before the dialog and the server query block the UI
            ' thread.
            Application.DoEvents()
            Dim objSqlConnection As ServerConnection
            Dim newServer As Server
            Me.Cursor = Cursors.WaitCursor
            Try
                ' The instance name is only provisional here, because it is replaced by the
                ' dialog's server text once the user confirms.
                objSqlConnection = New ServerConnection(Me.TextBoxSourceServer.Text)
                Dim frmConnection As New LoginForm(False)
                'default windows authentication
                frmConnection.TextBoxServer.Text = TextBoxSourceServer.Text
                ' CheckBox1 holds the integrated-security choice; its checked state is later
                ' copied to LoginSecure, and the login and password are only applied when it is
                ' unchecked.
                frmConnection.CheckBox1.Checked = _sourceLoginSecure
                frmConnection.TextBoxUserName.Text = _sourceLogin
                frmConnection.TextBoxPassword.Text = _sourcePassword
                frmConnection.Text = "Source SQL Server Authentication"
                ' In scheduled mode the dialog is pre-filled from the saved Full config, replacing
                ' the session values set just above. The settings files are named in lower case,
                ' so "full.dat" is the file the combo box loads for "Full".
                If Not _isManual Then
                    Dim dataFullConfigPath As String = Application.LocalUserAppDataPath & "\"
                    dataFullConfigPath = dataFullConfigPath & "full.dat"
                    Dim mycfg As BackupConfig
                    ' Only the server, login and password come from the saved file, so the
                    ' authentication checkbox keeps the session value set above.
                    mycfg = _xmlHelp.Load(dataFullConfigPath)
                    frmConnection.TextBoxServer.Text = mycfg.SourceServer
                    frmConnection.TextBoxUserName.Text = mycfg.SourceLogin
                    frmConnection.TextBoxPassword.Text = mycfg.SourcePassword
                End If

                frmConnection.ShowDialog()
                ' On cancel, the dialog is disposed and the handler returns with the database list
                ' already cleared; the Finally block still restores the cursor.
                If Not frmConnection.UserCancelled Then
                    Me.TextBoxSourceServer.Text = frmConnection.TextBoxServer.Text
                    ' Scheduled settings are kept only for a local instance, written with a ".\"
                    ' prefix. The server text is rewritten to ".\" plus the part after the last
                    ' backslash, so "HOST\SQL01" becomes ".\SQL01" and "HOST" becomes ".\HOST". It
                    ' returns without connecting whichever button is pressed.
                    If Not _isManual And Not TextBoxSourceServer.Text.ToLower.StartsWith(".\") Then
                        MessageBox.Show("Schedule settings allowed only in Server..", Me.Text, MessageBoxButtons.OKCancel, MessageBoxIcon.Information)
                        Dim splstr() As String = TextBoxSourceServer.Text.Split("\"c)
                        TextBoxSourceServer.Text = ".\" + splstr(splstr.Length - 1)
                        Return
                    End If
                    ' Stored for the session so the next Connect pre-fills the dialog and Save
                    ' writes the same credentials into the config file.
                    objSqlConnection.LoginSecure = frmConnection.CheckBox1.Checked
                    _sourceLoginSecure = frmConnection.CheckBox1.Checked
                    _sourceLogin = frmConnection.TextBoxUserName.Text
                    _sourcePassword = frmConnection.TextBoxPassword.Text
                    ' _backupFolder is empty until a save in this session sets it. Examples:
                    ' ".\SQL01" or a name containing this machine's name gives "D:\Backup\Manual";
                    ' "HOST\SQL01" passes only "HOST" to getDefaultBackupPath; "HOST" passes
                    ' "HOST" unchanged.
                    If _backupFolder = "" Then
                        If TextBoxSourceServer.Text.ToLower.StartsWith(".\") Or TextBoxSourceServer.Text.ToLower.Contains(Environment.MachineName.ToLower) Then
                            TextBoxFolder.Text = "D:\Backup\Manual"
                        ElseIf TextBoxSourceServer.Text.ToLower.Contains("\") Then
                            Dim strArray() As String = TextBoxSourceServer.Text.Split("\"c)
                            TextBoxFolder.Text = Utilities.getDefaultBackupPath("manual", strArray(0))
                        Else
                            TextBoxFolder.Text = Utilities.getDefaultBackupPath("manual", TextBoxSourceServer.Text)
                        End If
                    Else
                        TextBoxFolder.Text = _backupFolder
                    End If
                    TextBoxMirrorFolder.Text = _mirrorFolder
                    TextBoxMirrorFolder1.Text = _mirrorFolder1
                    ' The instance is taken again from the dialog, and with SQL authentication the
                    ' login and password as well.
                    objSqlConnection.ServerInstance = frmConnection.TextBoxServer.Text
                    If Not frmConnection.CheckBox1.Checked Then
                        objSqlConnection.Login = frmConnection.TextBoxUserName.Text
                        objSqlConnection.Password = frmConnection.TextBoxPassword.Text
                    End If

                Else
                    frmConnection.Dispose()
                    frmConnection = Nothing
                    Return
                End If
                frmConnection.Dispose()
                frmConnection = Nothing
                ' Zero removes the connect and statement time limits, so listing databases on a
                ' slow server waits rather than failing.
                objSqlConnection.ConnectTimeout = 0
                objSqlConnection.StatementTimeout = 0
                ' Kept for DataChanged, which queries last-backup dates with this connection
                ' string after the SMO connection below is closed.
                _conString = objSqlConnection.ConnectionString
                newServer = New Server(objSqlConnection)
                Dim db As Database
                ' Enumerating Databases opens the connection on demand. Each list item is a
                ' Database object, and other methods match saved names against its ToString text.
                For Each db In newServer.Databases
                    Me.CheckedListBoxDataBases.Items.Add(db, False)
                Next
                objSqlConnection.Disconnect()
                objSqlConnection = Nothing
                newServer = Nothing
                ' Setting Text in code does not raise SelectionChangeCommitted, so the handler is
                ' called directly to load the Full settings and enable the editing controls.
                ComboBoxBackupTypes.Text = "Full"
                Me.TextBoxSourceServer.Enabled = False
                ComboBoxBackupTypes_SelectionChangeCommitted(sender, e)
                Me.ButtonSourceConnect.Text = "Disconnect"
                buttonMBackup.Enabled = True
                ButtonSchedule.Enabled = True
                ButtonShrink.Enabled = True
                buttonOffline.Enabled = True
                ' With this option, deletion by file count is forced, the by-days choice is
                ' hidden, and the online and status buttons appear only when the offline option is
                ' also selected.
                If RadioManual1.Checked Then
                    'MDF backup
                    RadioButtonBackupFiles.Checked = True
                    RadioButtonBackupDays.Visible = False
                    If radioOffline.Checked Then
                        buttonOnline.Visible = True
                        buttonDbStatus.Visible = True
                    Else
                        buttonOnline.Visible = False
                        buttonDbStatus.Visible = False
                    End If
                End If
                ButtonSourceConnect.ImageKey = "Connect"
            Catch ex As Exception
                ButtonDelete.Enabled = False

                ButtonSave.Enabled = False
                ComboBoxBackupTypes.Enabled = False
                NumericUpDownDay.Enabled = False
                MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                ButtonSourceConnect.ImageKey = "Disconnect"
                buttonMBackup.Enabled = False
                ButtonSchedule.Enabled = False
                ButtonShrink.Enabled = False
                buttonOffline.Enabled = False
                buttonOnline.Visible = False
                buttonDbStatus.Visible = False
                ButtonSchedule.Enabled = False

            Finally
                Me.Cursor = Cursors.Default
            End Try
        Else
            'disconnect
            If ButtonSave.Enabled = True And Not _isManual = True Then
                If Not TextBoxSourceServer.Text.ToLower.StartsWith(".\") Then
                    MessageBox.Show("Schedule settings allowed only in Server...", Me.Text, MessageBoxButtons.OKCancel, MessageBoxIcon.Information)
                ElseIf MessageBox.Show("You have not saved the changed configuration for '" & Me.ComboBoxBackupTypes.Text & "' backup, do you want to ignore the changes and continue?", Me.Text, MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Cancel Then
                    Exit Sub
                End If
            End If
            txtLastFullBkDt.Text = ""
            txtLastTranBkDt.Text = ""
            Me.TextBoxSourceServer.Enabled = True
            Me.CheckedListBoxDataBases.Enabled = False
            Me.TextBoxFolder.Enabled = False
            Me.BtnOpenFolder.Enabled = False
            Me.BtnMrFolder1.Enabled = False
            Me.BtnMrFolder2.Enabled = False
            Me.ButtonBrowse.Enabled = False
            Me.ButtonMirrorBrowse.Enabled = False
            Me.ButtonMirrorBrowse1.Enabled = False
            Me.TextBoxMirrorFolder.Enabled = False
            Me.TextBoxMirrorFolder1.Enabled = False
            Me.RadioButtonBackupDays.Enabled = False
            Me.RadioButtonBackupFiles.Enabled = False
            Me.CheckBoxCheckSum.Enabled = False
            Me.CheckBoxVerify.Enabled = False
            chkZipCompress.Enabled = False

            Me.CheckedListBoxDataBases.Items.Clear()
            Me.ButtonDelete.Enabled = False
            Me.TextBoxFolder.Text = Nothing
            Me.TextBoxMirrorFolder.Text = Nothing
            Me.TextBoxMirrorFolder1.Text = Nothing
            Me.ButtonSourceConnect.Text = "Connect"
            Me.NumericUpDownDay.Enabled = False
            ' Turns Save and Refresh off. The list was just cleared, so no last-backup lookup
            ' runs; the Backup button it enables is switched off again at the end of the handler.
            DataChanged(False)
            Me.ComboBoxBackupTypes.Enabled = False
            ButtonSourceConnect.ImageKey = "Disconnect"
            buttonMBackup.Enabled = False
            ButtonSchedule.Enabled = False
            ButtonShrink.Enabled = False
            buttonOffline.Enabled = False
            CheckBoxEmail.Enabled = False
            ButtonEmailSetup.Enabled = False
            buttonOnline.Visible = False
            buttonDbStatus.Visible = False
        End If
        ' Runs after both branches, including after the backup-type handler enabled Backup during
        ' a connect, so Backup stays off until a successful save calls DataChanged(False).
        ButtonBackup.Enabled = False
    End Sub

    ''' <summary>
    ''' Called by the user's combo choice, by Connect and by Refresh. It reloads the chosen type's
    ''' file, overwriting any unsaved form edits in scheduled mode, and ends by marking the form as
    ''' changed.
    ''' </summary>
    Private Sub ComboBoxBackupTypes_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxBackupTypes.SelectionChangeCommitted
        Me.CheckedListBoxDataBases.Focus()
        Application.DoEvents()
        Dim manXmlHelper As New XmlHelper("EVVAZO")
        ' The file name is the combo text in lower case, so "Transaction" reads "transaction.dat",
        ' the same file that saving Full also writes.
        Me._backupConfig = manXmlHelper.Load(Application.LocalUserAppDataPath & "\" & Me.ComboBoxBackupTypes.Text.ToLower & ".dat")

        ' The delete-type radios follow the file first; the Transaction case below then forces
        ' deletion by file count regardless of what was stored.
        If _backupConfig.BackupDeleteType = BackupConfig.deleteTypes.Days Then
            Me.RadioButtonBackupDays.Checked = True
            Me.RadioButtonBackupFiles.Checked = False
        Else
            Me.RadioButtonBackupFiles.Checked = True
            Me.RadioButtonBackupDays.Checked = False
        End If
        Select Case Me.ComboBoxBackupTypes.Text
            Case "Full"
                _backupConfig.BackupType = BackupConfig.BackupTypes.Full
                RadioButtonBackupDays.Visible = True
                ' Raising Minimum above the current Value makes NumericUpDown lift the Value to
                ' the new minimum, which raises ValueChanged and so DataChanged(True).
                Me.NumericUpDownDay.Minimum = 3
            Case "Transaction"
                _backupConfig.BackupType = BackupConfig.BackupTypes.Transaction
                RadioButtonBackupFiles.Checked = True
                RadioButtonBackupDays.Visible = False
                Me.NumericUpDownDay.Minimum = 200
        End Select

        If radioOffline.Checked And RadioManual1.Checked Then
            buttonOnline.Visible = True
            buttonDbStatus.Visible = True
        Else
            buttonOnline.Visible = False
            buttonDbStatus.Visible = False
        End If
        ' In manual mode, only the radios, the retention minimum and the enabled states change;
        ' the folders, options and checked databases on the form are left as they are.
        If Not _isManual Then
            If _backupConfig.BackupType = BackupConfig.BackupTypes.Full Then
                ' A stored value of 1 is shown as 7, and any other value is shown as stored, for
                ' example 10 stays 10. The value must lie between the control's Minimum (3 here)
                ' and Maximum, or the assignment throws.
                If _backupConfig.DeleteAfter = 1 Then
                    NumericUpDownDay.Value = 7
                Else
                    NumericUpDownDay.Value = _backupConfig.DeleteAfter
                End If
            Else
                ' Values under 200 are raised to the Transaction minimum, so 50 becomes 200 and
                ' 300 stays 300.
                If _backupConfig.DeleteAfter < 200 Then
                    NumericUpDownDay.Value = 200
                ElseIf _backupConfig.DeleteAfter < 200 Then
                    NumericUpDownDay.Value = 200
                Else
                    NumericUpDownDay.Value = _backupConfig.DeleteAfter
                End If
            End If
            ' With no saved folder, a local server uses "D:\Backup"; otherwise the whole server
            ' text is placed in a UNC path, so "HOST" gives "\\HOST\D\Backup" and "HOST\SQL01"
            ' gives "\\HOST\SQL01\D\Backup".
            If _backupConfig.Folder = String.Empty Then
                If TextBoxSourceServer.Text.ToLower.StartsWith(".\") Or TextBoxSourceServer.Text.ToLower.Contains(Environment.MachineName.ToLower) Then
                    TextBoxFolder.Text = "D:\Backup"
                Else
                    TextBoxFolder.Text = "\\" & Me.TextBoxSourceServer.Text & "\D\Backup"
                End If
            Else
                TextBoxFolder.Text = _backupConfig.Folder
            End If
            TextBoxMirrorFolder.Text = _backupConfig.MirrorFolder
            TextBoxMirrorFolder1.Text = _backupConfig.MirrorFolder1
            Me.CheckBoxEmail.Checked = _backupConfig.SendEmail
            Me.CheckBoxVerify.Checked = _backupConfig.Verify
            Me.CheckBoxCheckSum.Checked = _backupConfig.CheckSum
            Dim cnt As Integer
            ' All items are unchecked first so databases from the previously loaded type do not
            ' stay selected.
            For cnt = 0 To Me.CheckedListBoxDataBases.Items.Count - 1
                Me.CheckedListBoxDataBases.SetItemChecked(cnt, False)
            Next
            ' Saved names are compared with each item's ToString, the same text ButtonSave_Click
            ' stores, so a saved database that is no longer on the server is simply skipped. Each
            ' SetItemChecked raises ItemCheck, which calls DataChanged(True).
            For Each cnfDb As String In _backupConfig.Databases
                For cnt = 0 To Me.CheckedListBoxDataBases.Items.Count - 1
                    If Me.CheckedListBoxDataBases.Items.Item(cnt).ToString = cnfDb Then
                        Me.CheckedListBoxDataBases.SetItemChecked(cnt, True)
                    End If
                Next
            Next
        End If
        Me.ButtonDelete.Enabled = True

        Me.NumericUpDownDay.Enabled = True
        Me.CheckedListBoxDataBases.Enabled = True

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
        Me.CheckBoxVerify.Enabled = True
        Me.chkZipCompress.Enabled = True
        ButtonBackup.Enabled = True
        ButtonSchedule.Enabled = True
        Me.CheckBoxEmail.Enabled = True
        Me.ButtonEmailSetup.Enabled = True
        ' Marks the freshly loaded settings as changed: Save and Refresh turn on and Backup turns
        ' off.
        Me.DataChanged(True)
    End Sub

    Private Sub ButtonClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The checks run in order, and the first one that fails shows a message and exits without
    ''' writing anything. Only then is a BackupConfig filled from the form and the session
    ''' credentials, and saved to the per-type file.
    ''' </summary>
    Private Sub ButtonSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSave.Click
        Dim res As BackupConfig = New BackupConfig()

        If ComboBoxBackupTypes.Text = "" Then
            MessageBox.Show("Please choose the backup type from the combo box!", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' Opens the combo's list so the user can pick a type straight away.
            ComboBoxBackupTypes.DroppedDown = True
            Exit Sub
        End If
        If TextBoxFolder.Text = "" Then
            MessageBox.Show("Please choose the backup folder!", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ' Runs the Browse button's handler and then returns, so the user must press Save again
            ' afterwards.
            ButtonBrowse.PerformClick()
            Exit Sub
        End If

        If String.IsNullOrEmpty(TextBoxMirrorFolder.Text) And String.IsNullOrEmpty(TextBoxMirrorFolder1.Text) Then
            MessageBox.Show("Please select the Network / Removable drive for mirror copy", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' When isLocalDrive reports true, Yes returns to edit the path and No carries on with the
        ' save.
        If Not String.IsNullOrEmpty(Me.TextBoxMirrorFolder.Text) And isLocalDrive(Me.TextBoxMirrorFolder.Text) Then
            If MessageBox.Show("It is recommended to select the Network / Removable path in Local/Mirror-I Path" & vbNewLine & "Would you like to reset the path ?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Information) = Windows.Forms.DialogResult.Yes Then
                Me.TextBoxMirrorFolder.Focus()

                Exit Sub
            End If

        End If
        If Not String.IsNullOrEmpty(Me.TextBoxMirrorFolder1.Text) And isLocalDrive(Me.TextBoxMirrorFolder1.Text) Then
            If MessageBox.Show("It is recommended to select the Network / Removable path in Local/Mirror-II Path " & vbNewLine & "Would you like to reset the path ?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Information) = Windows.Forms.DialogResult.Yes Then
                Me.TextBoxMirrorFolder1.Focus()
                Exit Sub
            End If
        End If


        ' Collects the checked databases by their ToString text, which is also what the
        ' backup-type handler compares against when it restores the checks.
        Dim hasDbs As Boolean = False
        Dim cnt As Integer
        For cnt = 0 To Me.CheckedListBoxDataBases.Items.Count - 1
            If Me.CheckedListBoxDataBases.GetItemChecked(cnt) Then
                Me.CheckedListBoxDataBases.SetItemChecked(cnt, True)
                hasDbs = True
                res.Databases.Add(Me.CheckedListBoxDataBases.Items(cnt).ToString)
                ' dbs gathers the names as a comma-terminated list, for example "a,b," for two
                ' databases.
                dbs = dbs & CheckedListBoxDataBases.Items(cnt).ToString & ","
            End If
        Next

        If Not hasDbs Then
            MessageBox.Show("You must select atleast one database for backup!", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' Folder existence is tested only after a database is selected, and each mirror path is
        ' tested only when it is not empty.
        If IO.Directory.Exists(Me.TextBoxFolder.Text) = False Then
            MessageBox.Show("Server backup folder does not exists !", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            TextBoxFolder.Focus()
            Exit Sub

        End If

        If TextBoxMirrorFolder.Text <> "" And IO.Directory.Exists(Me.TextBoxMirrorFolder.Text) = False Then
            MessageBox.Show("Local/Mirror folder does not exists !", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            TextBoxMirrorFolder.Focus()
            Exit Sub
        End If
        If TextBoxMirrorFolder1.Text <> "" And IO.Directory.Exists(Me.TextBoxMirrorFolder1.Text) = False Then
            MessageBox.Show("Local/Mirror folder does not exists !", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            TextBoxMirrorFolder1.Focus()
            Exit Sub
        End If

        res.SourceServer = Me.TextBoxSourceServer.Text
        res.DeleteAfter = Convert.ToInt32(Me.NumericUpDownDay.Value)
        res.Folder = Me.TextBoxFolder.Text
        res.MirrorFolder = Me.TextBoxMirrorFolder.Text
        res.MirrorFolder1 = Me.TextBoxMirrorFolder1.Text

        res.Verify = Me.CheckBoxVerify.Checked
        res.CheckSum = Me.CheckBoxCheckSum.Checked
        ' The credentials come from the values stored at connect time, not from any control on
        ' this form.
        res.SourceLoginSecure = _sourceLoginSecure
        res.SourcePassword = _sourcePassword
        res.SourceLogin = _sourceLogin
        res.SendEmail = CheckBoxEmail.Checked
        ' Remembered for the session so the next Connect fills the folder boxes with these paths
        ' instead of the computed defaults.
        _backupFolder = TextBoxFolder.Text
        _mirrorFolder = TextBoxMirrorFolder.Text
        _mirrorFolder1 = TextBoxMirrorFolder1.Text

        If Me.RadioButtonBackupDays.Checked Then
            res.BackupDeleteType = BackupConfig.deleteTypes.Days

        Else
            res.BackupDeleteType = BackupConfig.deleteTypes.Files

        End If


        Select Case Me.ComboBoxBackupTypes.Text
            Case "Full"
                res.BackupType = BackupConfig.BackupTypes.Full

            Case "Transaction"
                res.BackupType = BackupConfig.BackupTypes.Transaction

        End Select
        Cursor.Current = Cursors.WaitCursor
        'Save the xml file in the local user settings for each user
        Try
            ' Built with the same argument as the loader in the backup-type handler, which reads
            ' these files back.
            Dim xmlutil As New XmlHelper("EVVAZO")
            xmlutil.Save(res, Application.LocalUserAppDataPath & "\" & Me.ComboBoxBackupTypes.Text.ToLower & ".dat")
            ' Saving Full also overwrites transaction.dat with the same settings. "Full" in each
            ' of the three paths becomes "Tran", so "D:\Backup\Full" gives "D:\Backup\Tran". The
            ' replace is case-sensitive, so "full" is left as it is. BackupType stays Full in that
            ' file, but loading a type always resets BackupType from the combo box text.
            If Me.ComboBoxBackupTypes.Text.ToLower = "full" Then
                res.Folder = res.Folder.Replace("Full", "Tran")
                res.MirrorFolder = res.MirrorFolder.Replace("Full", "Tran")
                res.MirrorFolder1 = res.MirrorFolder1.Replace("Full", "Tran")
                xmlutil.Save(res, Application.LocalUserAppDataPath & "\transaction.dat")
            End If

            Application.DoEvents()

            ' Only a successful write clears the changed state, which enables Backup and disables
            ' Save and Refresh; after an exception, Save stays enabled for another attempt.
            DataChanged(False)
        Catch ex As Exception
            Cursor.Current = Cursors.Default
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        End Try
        Cursor.Current = Cursors.Default
    End Sub

#End Region


    ''' <summary>
    ''' Writes the form's manual options to the Manual.Default user settings. The offline option
    ''' chooses whether the folder goes to MDFBackupFolder or BackupFolder, so each mode keeps its
    ''' own folder.
    ''' </summary>
    Private Sub saveManualConfig()
        Try
            If radioOffline.Checked Then
                Manual.Default.MDFBackupFolder = Me.TextBoxFolder.Text
            Else
                Manual.Default.BackupFolder = Me.TextBoxFolder.Text
            End If
            Manual.Default.MirrorFolder = Me.TextBoxMirrorFolder.Text
            Manual.Default.MirrorFolder1 = Me.TextBoxMirrorFolder1.Text
            Manual.Default.isVerify = Me.CheckBoxVerify.Checked
            Manual.Default.isCheckSum = CheckBoxCheckSum.Checked
            Manual.Default.isZip = chkZipCompress.Checked
            Manual.Default.isSendMail = CheckBoxEmail.Checked
            Manual.Default.deleteFiles = Me.NumericUpDownDay.Value
            Manual.Default.Save()
        Catch ex As System.Configuration.ConfigurationException
            Dim userPath = Application.LocalUserAppDataPath
            ' The outer exception carries the settings file name in its inner
            ' ConfigurationException. Deleting that file and reloading brings the settings back to
            ' their defaults, but the values from the form are not written again here.
            Dim filename = CType(ex.InnerException, System.Configuration.ConfigurationException).Filename
            If MessageBox.Show("Backup has detected that your user settings file has become corrupted. This may be due to a crash or improper exiting of the program. Backup must reset your user settings and restart in order to continue." & Constants.vbNewLine & _
              "Click Yes to reset your user settings and continue. " & Constants.vbNewLine & _
              "Click No if you wish to attempt manual repair or Backup will not save user setting." & Constants.vbNewLine & "User Path : " & userPath, "Error", MessageBoxButtons.YesNo, MessageBoxIcon.Error) = Windows.Forms.DialogResult.Yes Then
                File.Delete(filename)
                Manual.Default.Reload()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Fills the form from Manual.Default like loadManualConfig, but keeps the folder already in
    ''' the text box unless it is empty or no longer exists.
    ''' </summary>
    Private Sub loadScheduleConfig()
        Try
            If String.IsNullOrEmpty(Me.TextBoxFolder.Text) Or My.Computer.FileSystem.DirectoryExists(Me.TextBoxFolder.Text) = False Then
                ' The whole server text is passed here, so "HOST\SQL01" reaches
                ' getDefaultBackupPath intact, unlike Connect, which passes only "HOST".
                Me.TextBoxFolder.Text = Utilities.getDefaultBackupPath("manual", Me.TextBoxSourceServer.Text)
            End If
            Me.TextBoxMirrorFolder.Text = Manual.Default.MirrorFolder
            Me.TextBoxMirrorFolder1.Text = Manual.Default.MirrorFolder1
            Me.CheckBoxVerify.Checked = Manual.Default.isVerify
            Me.CheckBoxCheckSum.Checked = Manual.Default.isCheckSum
            chkZipCompress.Checked = Manual.Default.isZip
            CheckBoxEmail.Checked = Manual.Default.isSendMail
            ' The stored count must fit the control's current Minimum and Maximum, or the
            ' assignment throws.
            Me.NumericUpDownDay.Value = Manual.Default.deleteFiles
        Catch ex As System.Configuration.ConfigurationException
            Dim userPath = Application.LocalUserAppDataPath
            Dim filename = CType(ex.InnerException, System.Configuration.ConfigurationException).Filename
            If MessageBox.Show("Backup has detected that your user settings file has become corrupted. This may be due to a crash or improper exiting of the program. Backup must reset your user settings in order to continue." & Constants.vbNewLine & _
              "Click Yes to reset your user settings and continue. " & Constants.vbNewLine & _
              "Click No if you wish to attempt manual repair or Backup will not save user setting." & Constants.vbNewLine & "User Path : " & userPath, "Error", MessageBoxButtons.YesNo, MessageBoxIcon.Error) = Windows.Forms.DialogResult.Yes Then
                File.Delete(filename)
                Manual.Default.Reload()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Reads the folder for the current mode (MDF or regular), then falls back to the default
    ''' manual path when that folder is empty or missing. The remaining options are restored as
    ''' stored.
    ''' </summary>
    Private Sub loadManualConfig()
        Try
            If radioOffline.Checked Then
                Me.TextBoxFolder.Text = Manual.Default.MDFBackupFolder
            Else
                Me.TextBoxFolder.Text = Manual.Default.BackupFolder
            End If
            ''''''validate folder
            If String.IsNullOrEmpty(Me.TextBoxFolder.Text) Or My.Computer.FileSystem.DirectoryExists(Me.TextBoxFolder.Text) = False Then
                Me.TextBoxFolder.Text = Utilities.getDefaultBackupPath("manual", Me.TextBoxSourceServer.Text)
            End If
            Me.TextBoxMirrorFolder.Text = Manual.Default.MirrorFolder
            Me.TextBoxMirrorFolder1.Text = Manual.Default.MirrorFolder1
            Me.CheckBoxVerify.Checked = Manual.Default.isVerify
            Me.CheckBoxCheckSum.Checked = Manual.Default.isCheckSum
            chkZipCompress.Checked = Manual.Default.isZip
            CheckBoxEmail.Checked = Manual.Default.isSendMail
            Me.NumericUpDownDay.Value = Manual.Default.deleteFiles
        Catch ex As System.Configuration.ConfigurationException
            Dim userPath = Application.LocalUserAppDataPath
            Dim filename = CType(ex.InnerException, System.Configuration.ConfigurationException).Filename
            If MessageBox.Show("Backup has detected that your user settings file has become corrupted. This may be due to a crash or improper exiting of the program. Backup must reset your user settings in order to continue." & Constants.vbNewLine & _
              "Click Yes to reset your user settings and continue. " & Constants.vbNewLine & _
              "Click No if you wish to attempt manual repair or Backup will not save user setting." & Constants.vbNewLine & "User Path : " & userPath, "Error", MessageBoxButtons.YesNo, MessageBoxIcon.Error) = Windows.Forms.DialogResult.Yes Then
                File.Delete(filename)
                Manual.Default.Reload()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Reads rows from the first table. ConfigCode "1", "2" and "3" set the backup folder, the
    ''' first mirror and the second mirror; codes "4" to "8" and any other code change nothing.
    ''' Later rows with the same code overwrite earlier ones. Only ConfigurationException is caught,
    ''' so other errors reach the caller.
    ''' </summary>
    Private Sub loadManualConfig(ByVal configDS As DataSet)
        Try
            If Not configDS Is DBNull.Value And configDS.Tables.Count > 0 And configDS.Tables(0).Rows.Count > 0 Then
                For Each dr As DataRow In configDS.Tables(0).Rows
                    If dr("ConfigCode").ToString = "1" Then
                        Me.TextBoxFolder.Text = dr("AnyValue").ToString
                    ElseIf dr("ConfigCode").ToString = "2" Then
                        Me.TextBoxMirrorFolder.Text = dr("AnyValue").ToString
                    ElseIf dr("ConfigCode").ToString = "3" Then
                        Me.TextBoxMirrorFolder1.Text = dr("AnyValue").ToString
                    ElseIf dr("ConfigCode").ToString = "4" Then

                    ElseIf dr("ConfigCode").ToString = "5" Then
                    ElseIf dr("ConfigCode").ToString = "6" Then
                    ElseIf dr("ConfigCode").ToString = "7" Then
                    ElseIf dr("ConfigCode").ToString = "8" Then
                    End If
                Next
            End If
        Catch ex As System.Configuration.ConfigurationException
        End Try
    End Sub

    ''' <summary>
    ''' Programmatic changes count as edits as well, such as the Minimum and Value assignments in
    ''' the backup-type handler.
    ''' </summary>
    Private Sub NumericUpDownDay_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NumericUpDownDay.ValueChanged
        DataChanged(True)
    End Sub

    ''' <summary>
    ''' True means unsaved edits exist: Save and Refresh follow the value and Backup takes the
    ''' opposite, so a backup can only start from saved settings. While _loading is set, nothing
    ''' changes.
    ''' </summary>
    Private Sub DataChanged(ByVal value As Boolean)

        If _loading Then Exit Sub
        ButtonSave.Enabled = value
        ButtonRefresh.Enabled = value
        ButtonBackup.Enabled = Not value
        ' Uses the highlighted item, not the checked ones, and runs two server queries through
        ' _conString on every call while an item is selected.
        If CheckedListBoxDataBases.SelectedItems.Count > 0 Then
            txtLastFullBkDt.Text = Utilities.getLastBackupStatus(_conString, Me.CheckedListBoxDataBases.SelectedItem.ToString, "FULL")
            txtLastTranBkDt.Text = Utilities.getLastBackupStatus(_conString, Me.CheckedListBoxDataBases.SelectedItem.ToString, "TRAN")

        End If
    End Sub

    ''' <summary>
    ''' Reloads the selected type's file, discarding unsaved edits; the reload ends with
    ''' DataChanged(True), so Save stays enabled.
    ''' </summary>
    Private Sub ButtonRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonRefresh.Click
        ComboBoxBackupTypes_SelectionChangeCommitted(sender, e)
    End Sub

    ''' <summary>
    ''' ItemCheck is raised before the check state actually changes, so only the changed flag is
    ''' updated here and the item's state is not read.
    ''' </summary>
    Private Sub CheckedListBoxDataBases_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles CheckedListBoxDataBases.ItemCheck
        DataChanged(True)
    End Sub

    Private Sub ButtonDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonDelete.Click

    End Sub

End Class
