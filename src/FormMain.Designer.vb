Partial Class FormMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormMain))
        Me.ButtonSourceConnect = New System.Windows.Forms.Button
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.CheckedListBoxDataBases = New System.Windows.Forms.CheckedListBox
        Me.TextBoxSourceServer = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblInstance = New System.Windows.Forms.Label
        Me.ComboBoxBackupTypes = New System.Windows.Forms.ComboBox
        Me.lblBkType = New System.Windows.Forms.Label
        Me.ButtonRefresh = New System.Windows.Forms.Button
        Me.HelpProvider1 = New System.Windows.Forms.HelpProvider
        Me.CheckBoxCheckSum = New System.Windows.Forms.CheckBox
        Me.CheckBoxVerify = New System.Windows.Forms.CheckBox
        Me.ButtonMirrorBrowse = New System.Windows.Forms.Button
        Me.TextBoxMirrorFolder = New System.Windows.Forms.TextBox
        Me.ButtonBrowse = New System.Windows.Forms.Button
        Me.TextBoxFolder = New System.Windows.Forms.TextBox
        Me.ButtonEmailSetup = New System.Windows.Forms.Button
        Me.ButtonSave = New System.Windows.Forms.Button
        Me.ButtonSchedule = New System.Windows.Forms.Button
        Me.ButtonDelete = New System.Windows.Forms.Button
        Me.NumericUpDownDay = New System.Windows.Forms.NumericUpDown
        Me.RadioButtonBackupDays = New System.Windows.Forms.RadioButton
        Me.RadioButtonBackupFiles = New System.Windows.Forms.RadioButton
        Me.ButtonBackup = New System.Windows.Forms.Button
        Me.ButtonShrink = New System.Windows.Forms.Button
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.grpManual = New System.Windows.Forms.GroupBox
        Me.radioManual = New System.Windows.Forms.RadioButton
        Me.radioOffline = New System.Windows.Forms.RadioButton
        Me.RadioManual1 = New System.Windows.Forms.RadioButton
        Me.txtLastTranBkDt = New System.Windows.Forms.TextBox
        Me.radioSchedule = New System.Windows.Forms.RadioButton
        Me.Button1 = New System.Windows.Forms.Button
        Me.txtLastFullBkDt = New System.Windows.Forms.TextBox
        Me.lblSchedule = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.TextBoxMirrorFolder1 = New System.Windows.Forms.TextBox
        Me.buttonDbStatus = New System.Windows.Forms.Button
        Me.BtnOpenFolder = New System.Windows.Forms.Button
        Me.BtnMrFolder1 = New System.Windows.Forms.Button
        Me.BtnMrFolder2 = New System.Windows.Forms.Button
        Me.Label6 = New System.Windows.Forms.Label
        Me.ButtonMirrorBrowse1 = New System.Windows.Forms.Button
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.buttonVwSched = New System.Windows.Forms.Button
        Me.CheckBoxEmail = New System.Windows.Forms.CheckBox
        Me.GroupBox4 = New System.Windows.Forms.GroupBox
        Me.buttonMBackup = New System.Windows.Forms.Button
        Me.buttonOffline = New System.Windows.Forms.Button
        Me.buttonOnline = New System.Windows.Forms.Button
        Me.ButtonClose = New System.Windows.Forms.Button
        Me.Label4 = New System.Windows.Forms.Label
        Me.buttonRestore = New System.Windows.Forms.Button
        Me.chkZipCompress = New System.Windows.Forms.CheckBox
        Me.ButtonDelBackup = New System.Windows.Forms.Button
        Me.Button2 = New System.Windows.Forms.Button
        Me.ButtonTran = New System.Windows.Forms.Button
        CType(Me.NumericUpDownDay, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        Me.grpManual.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.SuspendLayout()
        '
        'ButtonSourceConnect
        '
        Me.ButtonSourceConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.HelpProvider1.SetHelpString(Me.ButtonSourceConnect, "Connect to server and retrieve the databases")
        Me.ButtonSourceConnect.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ButtonSourceConnect.ImageKey = "disconnect"
        Me.ButtonSourceConnect.ImageList = Me.ImageList1
        Me.ButtonSourceConnect.Location = New System.Drawing.Point(317, 66)
        Me.ButtonSourceConnect.Name = "ButtonSourceConnect"
        Me.HelpProvider1.SetShowHelp(Me.ButtonSourceConnect, True)
        Me.ButtonSourceConnect.Size = New System.Drawing.Size(98, 23)
        Me.ButtonSourceConnect.TabIndex = 7
        Me.ButtonSourceConnect.Text = "Connect"
        Me.ButtonSourceConnect.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonSourceConnect.UseVisualStyleBackColor = True
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "connect")
        Me.ImageList1.Images.SetKeyName(1, "disconnect")
        Me.ImageList1.Images.SetKeyName(2, "save")
        Me.ImageList1.Images.SetKeyName(3, "close")
        Me.ImageList1.Images.SetKeyName(4, "delete")
        Me.ImageList1.Images.SetKeyName(5, "refresh")
        Me.ImageList1.Images.SetKeyName(6, "backupfolder")
        Me.ImageList1.Images.SetKeyName(7, "eps_closedHS.png")
        Me.ImageList1.Images.SetKeyName(8, "PrimaryKeyHS.png")
        Me.ImageList1.Images.SetKeyName(9, "SychronizeListHS.png")
        Me.ImageList1.Images.SetKeyName(10, "Calendar_scheduleHS.png")
        Me.ImageList1.Images.SetKeyName(11, "restore.jpg")
        '
        'CheckedListBoxDataBases
        '
        Me.CheckedListBoxDataBases.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CheckedListBoxDataBases.CheckOnClick = True
        Me.CheckedListBoxDataBases.Enabled = False
        Me.CheckedListBoxDataBases.FormattingEnabled = True
        Me.HelpProvider1.SetHelpString(Me.CheckedListBoxDataBases, "Databases you want to backup")
        Me.CheckedListBoxDataBases.Location = New System.Drawing.Point(122, 125)
        Me.CheckedListBoxDataBases.Name = "CheckedListBoxDataBases"
        Me.HelpProvider1.SetShowHelp(Me.CheckedListBoxDataBases, True)
        Me.CheckedListBoxDataBases.Size = New System.Drawing.Size(293, 154)
        Me.CheckedListBoxDataBases.TabIndex = 12
        '
        'TextBoxSourceServer
        '
        Me.TextBoxSourceServer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.HelpProvider1.SetHelpString(Me.TextBoxSourceServer, "Sql Server Instance name of source sever")
        Me.TextBoxSourceServer.Location = New System.Drawing.Point(122, 68)
        Me.TextBoxSourceServer.Name = "TextBoxSourceServer"
        Me.HelpProvider1.SetShowHelp(Me.TextBoxSourceServer, True)
        Me.TextBoxSourceServer.Size = New System.Drawing.Size(189, 20)
        Me.TextBoxSourceServer.TabIndex = 6
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(10, 125)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(58, 13)
        Me.Label1.TabIndex = 11
        Me.Label1.Text = "Databases"
        '
        'lblInstance
        '
        Me.lblInstance.AutoSize = True
        Me.lblInstance.Location = New System.Drawing.Point(10, 71)
        Me.lblInstance.Name = "lblInstance"
        Me.lblInstance.Size = New System.Drawing.Size(106, 13)
        Me.lblInstance.TabIndex = 5
        Me.lblInstance.Text = "SQL Server Instance"
        '
        'ComboBoxBackupTypes
        '
        Me.ComboBoxBackupTypes.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ComboBoxBackupTypes.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxBackupTypes.Enabled = False
        Me.ComboBoxBackupTypes.FormattingEnabled = True
        Me.HelpProvider1.SetHelpString(Me.ComboBoxBackupTypes, "Type of backup you want to configure")
        Me.ComboBoxBackupTypes.Items.AddRange(New Object() {"Full", "Transaction"})
        Me.ComboBoxBackupTypes.Location = New System.Drawing.Point(122, 94)
        Me.ComboBoxBackupTypes.Name = "ComboBoxBackupTypes"
        Me.HelpProvider1.SetShowHelp(Me.ComboBoxBackupTypes, True)
        Me.ComboBoxBackupTypes.Size = New System.Drawing.Size(189, 21)
        Me.ComboBoxBackupTypes.TabIndex = 9
        '
        'lblBkType
        '
        Me.lblBkType.AutoSize = True
        Me.lblBkType.Enabled = False
        Me.lblBkType.Location = New System.Drawing.Point(10, 97)
        Me.lblBkType.Name = "lblBkType"
        Me.lblBkType.Size = New System.Drawing.Size(71, 13)
        Me.lblBkType.TabIndex = 8
        Me.lblBkType.Text = "Backup Type"
        '
        'ButtonRefresh
        '
        Me.ButtonRefresh.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonRefresh.Enabled = False
        Me.HelpProvider1.SetHelpString(Me.ButtonRefresh, "Refresh the configurations for backup type selected")
        Me.ButtonRefresh.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ButtonRefresh.ImageIndex = 5
        Me.ButtonRefresh.ImageList = Me.ImageList1
        Me.ButtonRefresh.Location = New System.Drawing.Point(317, 92)
        Me.ButtonRefresh.Name = "ButtonRefresh"
        Me.HelpProvider1.SetShowHelp(Me.ButtonRefresh, True)
        Me.ButtonRefresh.Size = New System.Drawing.Size(98, 23)
        Me.ButtonRefresh.TabIndex = 10
        Me.ButtonRefresh.Text = "Refresh"
        Me.ButtonRefresh.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonRefresh.UseVisualStyleBackColor = True
        '
        'CheckBoxCheckSum
        '
        Me.CheckBoxCheckSum.AutoSize = True
        Me.CheckBoxCheckSum.Enabled = False
        Me.HelpProvider1.SetHelpString(Me.CheckBoxCheckSum, "Compute the checksum value during backup to increase the reliability of backup me" & _
                "dia.")
        Me.CheckBoxCheckSum.Location = New System.Drawing.Point(201, 101)
        Me.CheckBoxCheckSum.Name = "CheckBoxCheckSum"
        Me.HelpProvider1.SetShowHelp(Me.CheckBoxCheckSum, True)
        Me.CheckBoxCheckSum.Size = New System.Drawing.Size(76, 17)
        Me.CheckBoxCheckSum.TabIndex = 8
        Me.CheckBoxCheckSum.Text = "Checksum"
        Me.CheckBoxCheckSum.UseVisualStyleBackColor = True
        '
        'CheckBoxVerify
        '
        Me.CheckBoxVerify.AutoSize = True
        Me.CheckBoxVerify.Enabled = False
        Me.HelpProvider1.SetHelpString(Me.CheckBoxVerify, "Verify the backup sets after backup.")
        Me.CheckBoxVerify.Location = New System.Drawing.Point(134, 101)
        Me.CheckBoxVerify.Name = "CheckBoxVerify"
        Me.HelpProvider1.SetShowHelp(Me.CheckBoxVerify, True)
        Me.CheckBoxVerify.Size = New System.Drawing.Size(52, 17)
        Me.CheckBoxVerify.TabIndex = 7
        Me.CheckBoxVerify.Text = "Verify"
        Me.CheckBoxVerify.UseVisualStyleBackColor = True
        '
        'ButtonMirrorBrowse
        '
        Me.ButtonMirrorBrowse.Enabled = False
        Me.HelpProvider1.SetHelpString(Me.ButtonMirrorBrowse, "Browse and locate the mirroring backup folder")
        Me.ButtonMirrorBrowse.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ButtonMirrorBrowse.ImageIndex = 6
        Me.ButtonMirrorBrowse.ImageList = Me.ImageList1
        Me.ButtonMirrorBrowse.Location = New System.Drawing.Point(9, 45)
        Me.ButtonMirrorBrowse.Name = "ButtonMirrorBrowse"
        Me.HelpProvider1.SetShowHelp(Me.ButtonMirrorBrowse, True)
        Me.ButtonMirrorBrowse.Size = New System.Drawing.Size(137, 22)
        Me.ButtonMirrorBrowse.TabIndex = 2
        Me.ButtonMirrorBrowse.Text = "Local/Mirror folder-I"
        Me.ButtonMirrorBrowse.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonMirrorBrowse.UseVisualStyleBackColor = True
        '
        'TextBoxMirrorFolder
        '
        Me.TextBoxMirrorFolder.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxMirrorFolder.Enabled = False
        Me.HelpProvider1.SetHelpString(Me.TextBoxMirrorFolder, "Backup folder location.")
        Me.TextBoxMirrorFolder.Location = New System.Drawing.Point(152, 45)
        Me.TextBoxMirrorFolder.Multiline = True
        Me.TextBoxMirrorFolder.Name = "TextBoxMirrorFolder"
        Me.HelpProvider1.SetShowHelp(Me.TextBoxMirrorFolder, True)
        Me.TextBoxMirrorFolder.Size = New System.Drawing.Size(240, 22)
        Me.TextBoxMirrorFolder.TabIndex = 3
        Me.ToolTip1.SetToolTip(Me.TextBoxMirrorFolder, "Mirror copy of the backup file to be copied")
        '
        'ButtonBrowse
        '
        Me.ButtonBrowse.Enabled = False
        Me.HelpProvider1.SetHelpString(Me.ButtonBrowse, "Browse and locate the backup folder")
        Me.ButtonBrowse.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ButtonBrowse.ImageIndex = 6
        Me.ButtonBrowse.ImageList = Me.ImageList1
        Me.ButtonBrowse.Location = New System.Drawing.Point(10, 17)
        Me.ButtonBrowse.Name = "ButtonBrowse"
        Me.HelpProvider1.SetShowHelp(Me.ButtonBrowse, True)
        Me.ButtonBrowse.Size = New System.Drawing.Size(136, 22)
        Me.ButtonBrowse.TabIndex = 0
        Me.ButtonBrowse.Text = "Server backup folder"
        Me.ButtonBrowse.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonBrowse.UseVisualStyleBackColor = True
        '
        'TextBoxFolder
        '
        Me.TextBoxFolder.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxFolder.Enabled = False
        Me.HelpProvider1.SetHelpString(Me.TextBoxFolder, "Backup folder location.")
        Me.TextBoxFolder.Location = New System.Drawing.Point(152, 17)
        Me.TextBoxFolder.Multiline = True
        Me.TextBoxFolder.Name = "TextBoxFolder"
        Me.HelpProvider1.SetShowHelp(Me.TextBoxFolder, True)
        Me.TextBoxFolder.Size = New System.Drawing.Size(240, 22)
        Me.TextBoxFolder.TabIndex = 1
        '
        'ButtonEmailSetup
        '
        Me.ButtonEmailSetup.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.HelpProvider1.SetHelpString(Me.ButtonEmailSetup, "Configuration for email sender account.")
        Me.ButtonEmailSetup.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ButtonEmailSetup.ImageIndex = 7
        Me.ButtonEmailSetup.ImageList = Me.ImageList1
        Me.ButtonEmailSetup.Location = New System.Drawing.Point(77, 11)
        Me.ButtonEmailSetup.Name = "ButtonEmailSetup"
        Me.HelpProvider1.SetShowHelp(Me.ButtonEmailSetup, True)
        Me.ButtonEmailSetup.Size = New System.Drawing.Size(63, 27)
        Me.ButtonEmailSetup.TabIndex = 3
        Me.ButtonEmailSetup.Text = "Setup..."
        Me.ButtonEmailSetup.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonEmailSetup.UseVisualStyleBackColor = True
        '
        'ButtonSave
        '
        Me.ButtonSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonSave.Enabled = False
        Me.HelpProvider1.SetHelpString(Me.ButtonSave, "Save backup configurations for current backup type")
        Me.ButtonSave.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ButtonSave.ImageIndex = 2
        Me.ButtonSave.ImageList = Me.ImageList1
        Me.ButtonSave.Location = New System.Drawing.Point(11, 525)
        Me.ButtonSave.Name = "ButtonSave"
        Me.HelpProvider1.SetShowHelp(Me.ButtonSave, True)
        Me.ButtonSave.Size = New System.Drawing.Size(90, 27)
        Me.ButtonSave.TabIndex = 8
        Me.ButtonSave.Text = "Save"
        Me.ButtonSave.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonSave.UseVisualStyleBackColor = True
        Me.ButtonSave.Visible = False
        '
        'ButtonSchedule
        '
        Me.ButtonSchedule.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.HelpProvider1.SetHelpString(Me.ButtonSchedule, "Configuration for task scheduler.")
        Me.ButtonSchedule.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ButtonSchedule.ImageIndex = 10
        Me.ButtonSchedule.ImageList = Me.ImageList1
        Me.ButtonSchedule.Location = New System.Drawing.Point(160, 524)
        Me.ButtonSchedule.Name = "ButtonSchedule"
        Me.HelpProvider1.SetShowHelp(Me.ButtonSchedule, True)
        Me.ButtonSchedule.Size = New System.Drawing.Size(128, 27)
        Me.ButtonSchedule.TabIndex = 9
        Me.ButtonSchedule.Text = "Save/Schedule ..."
        Me.ButtonSchedule.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ToolTip1.SetToolTip(Me.ButtonSchedule, "Schedule Runs only on server")
        Me.ButtonSchedule.UseVisualStyleBackColor = True
        '
        'ButtonDelete
        '
        Me.ButtonDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonDelete.Enabled = False
        Me.HelpProvider1.SetHelpString(Me.ButtonDelete, "Delete the configuration for current backup type")
        Me.ButtonDelete.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ButtonDelete.ImageIndex = 4
        Me.ButtonDelete.ImageList = Me.ImageList1
        Me.ButtonDelete.Location = New System.Drawing.Point(287, 525)
        Me.ButtonDelete.Name = "ButtonDelete"
        Me.HelpProvider1.SetShowHelp(Me.ButtonDelete, True)
        Me.ButtonDelete.Size = New System.Drawing.Size(90, 27)
        Me.ButtonDelete.TabIndex = 13
        Me.ButtonDelete.Text = "Delete"
        Me.ButtonDelete.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonDelete.UseVisualStyleBackColor = True
        Me.ButtonDelete.Visible = False
        '
        'NumericUpDownDay
        '
        Me.NumericUpDownDay.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.NumericUpDownDay.Enabled = False
        Me.HelpProvider1.SetHelpString(Me.NumericUpDownDay, "Number of backup files you want to keep")
        Me.NumericUpDownDay.Location = New System.Drawing.Point(97, 492)
        Me.NumericUpDownDay.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.NumericUpDownDay.Minimum = New Decimal(New Integer() {3, 0, 0, 0})
        Me.NumericUpDownDay.Name = "NumericUpDownDay"
        Me.HelpProvider1.SetShowHelp(Me.NumericUpDownDay, True)
        Me.NumericUpDownDay.Size = New System.Drawing.Size(41, 20)
        Me.NumericUpDownDay.TabIndex = 5
        Me.NumericUpDownDay.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.NumericUpDownDay.Value = New Decimal(New Integer() {7, 0, 0, 0})
        '
        'RadioButtonBackupDays
        '
        Me.RadioButtonBackupDays.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.RadioButtonBackupDays.AutoSize = True
        Me.RadioButtonBackupDays.Checked = True
        Me.RadioButtonBackupDays.Enabled = False
        Me.HelpProvider1.SetHelpString(Me.RadioButtonBackupDays, "Deletes the old backup files after n number days")
        Me.RadioButtonBackupDays.Location = New System.Drawing.Point(238, 494)
        Me.RadioButtonBackupDays.Name = "RadioButtonBackupDays"
        Me.HelpProvider1.SetShowHelp(Me.RadioButtonBackupDays, True)
        Me.RadioButtonBackupDays.Size = New System.Drawing.Size(95, 17)
        Me.RadioButtonBackupDays.TabIndex = 7
        Me.RadioButtonBackupDays.TabStop = True
        Me.RadioButtonBackupDays.Text = "Backup Day(s)"
        Me.RadioButtonBackupDays.UseVisualStyleBackColor = True
        Me.RadioButtonBackupDays.Visible = False
        '
        'RadioButtonBackupFiles
        '
        Me.RadioButtonBackupFiles.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.RadioButtonBackupFiles.AutoSize = True
        Me.RadioButtonBackupFiles.Enabled = False
        Me.HelpProvider1.SetHelpString(Me.RadioButtonBackupFiles, "Deletes the old backup files after n number files")
        Me.RadioButtonBackupFiles.Location = New System.Drawing.Point(144, 494)
        Me.RadioButtonBackupFiles.Name = "RadioButtonBackupFiles"
        Me.HelpProvider1.SetShowHelp(Me.RadioButtonBackupFiles, True)
        Me.RadioButtonBackupFiles.Size = New System.Drawing.Size(92, 17)
        Me.RadioButtonBackupFiles.TabIndex = 6
        Me.RadioButtonBackupFiles.Text = "Backup File(s)"
        Me.RadioButtonBackupFiles.UseVisualStyleBackColor = True
        '
        'ButtonBackup
        '
        Me.ButtonBackup.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonBackup.Enabled = False
        Me.HelpProvider1.SetHelpString(Me.ButtonBackup, "Peform backup based on the options displayed.")
        Me.ButtonBackup.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ButtonBackup.ImageIndex = 9
        Me.ButtonBackup.ImageList = Me.ImageList1
        Me.ButtonBackup.Location = New System.Drawing.Point(190, 525)
        Me.ButtonBackup.Name = "ButtonBackup"
        Me.HelpProvider1.SetShowHelp(Me.ButtonBackup, True)
        Me.ButtonBackup.Size = New System.Drawing.Size(90, 27)
        Me.ButtonBackup.TabIndex = 11
        Me.ButtonBackup.Text = "Test Backup"
        Me.ButtonBackup.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonBackup.UseVisualStyleBackColor = True
        Me.ButtonBackup.Visible = False
        '
        'ButtonShrink
        '
        Me.ButtonShrink.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonShrink.Enabled = False
        Me.HelpProvider1.SetHelpString(Me.ButtonShrink, "Delete the configuration for current backup type")
        Me.ButtonShrink.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ButtonShrink.ImageIndex = 4
        Me.ButtonShrink.Location = New System.Drawing.Point(289, 525)
        Me.ButtonShrink.Name = "ButtonShrink"
        Me.HelpProvider1.SetShowHelp(Me.ButtonShrink, True)
        Me.ButtonShrink.Size = New System.Drawing.Size(90, 27)
        Me.ButtonShrink.TabIndex = 15
        Me.ButtonShrink.Text = "Shrink DB"
        Me.ButtonShrink.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonShrink.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox2.Controls.Add(Me.grpManual)
        Me.GroupBox2.Controls.Add(Me.RadioManual1)
        Me.GroupBox2.Controls.Add(Me.txtLastTranBkDt)
        Me.GroupBox2.Controls.Add(Me.radioSchedule)
        Me.GroupBox2.Controls.Add(Me.Button1)
        Me.GroupBox2.Controls.Add(Me.txtLastFullBkDt)
        Me.GroupBox2.Controls.Add(Me.TextBoxSourceServer)
        Me.GroupBox2.Controls.Add(Me.ButtonSourceConnect)
        Me.GroupBox2.Controls.Add(Me.lblSchedule)
        Me.GroupBox2.Controls.Add(Me.CheckedListBoxDataBases)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Controls.Add(Me.Label10)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.Label9)
        Me.GroupBox2.Controls.Add(Me.lblInstance)
        Me.GroupBox2.Controls.Add(Me.ComboBoxBackupTypes)
        Me.GroupBox2.Controls.Add(Me.lblBkType)
        Me.GroupBox2.Controls.Add(Me.ButtonRefresh)
        Me.GroupBox2.Location = New System.Drawing.Point(11, 12)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(427, 290)
        Me.GroupBox2.TabIndex = 0
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Backup / Source"
        '
        'grpManual
        '
        Me.grpManual.Controls.Add(Me.radioManual)
        Me.grpManual.Controls.Add(Me.radioOffline)
        Me.grpManual.Location = New System.Drawing.Point(122, 8)
        Me.grpManual.Name = "grpManual"
        Me.grpManual.Size = New System.Drawing.Size(189, 54)
        Me.grpManual.TabIndex = 2
        Me.grpManual.TabStop = False
        '
        'radioManual
        '
        Me.radioManual.AutoSize = True
        Me.radioManual.Checked = True
        Me.radioManual.Location = New System.Drawing.Point(6, 12)
        Me.radioManual.Name = "radioManual"
        Me.radioManual.Size = New System.Drawing.Size(55, 17)
        Me.radioManual.TabIndex = 0
        Me.radioManual.TabStop = True
        Me.radioManual.Text = "Online"
        Me.ToolTip1.SetToolTip(Me.radioManual, "For taking the manual back on Online...")
        Me.radioManual.UseVisualStyleBackColor = True
        '
        'radioOffline
        '
        Me.radioOffline.AutoSize = True
        Me.radioOffline.Location = New System.Drawing.Point(6, 33)
        Me.radioOffline.Name = "radioOffline"
        Me.radioOffline.Size = New System.Drawing.Size(84, 17)
        Me.radioOffline.TabIndex = 1
        Me.radioOffline.Text = "Offline [.mdf]"
        Me.ToolTip1.SetToolTip(Me.radioOffline, "To take the Offline Backup, User need to close the application prior to this..so " & _
                "that no access to the DB")
        Me.radioOffline.UseVisualStyleBackColor = True
        '
        'RadioManual1
        '
        Me.RadioManual1.AutoSize = True
        Me.RadioManual1.Checked = True
        Me.RadioManual1.Location = New System.Drawing.Point(122, 19)
        Me.RadioManual1.Name = "RadioManual1"
        Me.RadioManual1.Size = New System.Drawing.Size(60, 17)
        Me.RadioManual1.TabIndex = 1
        Me.RadioManual1.TabStop = True
        Me.RadioManual1.Text = "Manual"
        Me.RadioManual1.UseVisualStyleBackColor = True
        Me.RadioManual1.Visible = False
        '
        'txtLastTranBkDt
        '
        Me.txtLastTranBkDt.BackColor = System.Drawing.Color.White
        Me.txtLastTranBkDt.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLastTranBkDt.ForeColor = System.Drawing.Color.Blue
        Me.txtLastTranBkDt.Location = New System.Drawing.Point(13, 219)
        Me.txtLastTranBkDt.Name = "txtLastTranBkDt"
        Me.txtLastTranBkDt.ReadOnly = True
        Me.txtLastTranBkDt.Size = New System.Drawing.Size(103, 18)
        Me.txtLastTranBkDt.TabIndex = 6
        Me.txtLastTranBkDt.TabStop = False
        '
        'radioSchedule
        '
        Me.radioSchedule.AutoSize = True
        Me.radioSchedule.Location = New System.Drawing.Point(122, 45)
        Me.radioSchedule.Name = "radioSchedule"
        Me.radioSchedule.Size = New System.Drawing.Size(70, 17)
        Me.radioSchedule.TabIndex = 3
        Me.radioSchedule.Text = "Schedule"
        Me.ToolTip1.SetToolTip(Me.radioSchedule, "Scheduling the Backup as per user request")
        Me.radioSchedule.UseVisualStyleBackColor = True
        Me.radioSchedule.Visible = False
        '
        'Button1
        '
        Me.Button1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button1.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Button1.ImageIndex = 11
        Me.Button1.Location = New System.Drawing.Point(13, 40)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(63, 27)
        Me.Button1.TabIndex = 3
        Me.Button1.Text = "Del"
        Me.Button1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Button1.UseVisualStyleBackColor = True
        Me.Button1.Visible = False
        '
        'txtLastFullBkDt
        '
        Me.txtLastFullBkDt.BackColor = System.Drawing.Color.White
        Me.txtLastFullBkDt.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLastFullBkDt.ForeColor = System.Drawing.Color.Blue
        Me.txtLastFullBkDt.Location = New System.Drawing.Point(13, 182)
        Me.txtLastFullBkDt.Name = "txtLastFullBkDt"
        Me.txtLastFullBkDt.ReadOnly = True
        Me.txtLastFullBkDt.Size = New System.Drawing.Size(103, 18)
        Me.txtLastFullBkDt.TabIndex = 6
        Me.txtLastFullBkDt.TabStop = False
        '
        'lblSchedule
        '
        Me.lblSchedule.AutoSize = True
        Me.lblSchedule.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSchedule.ForeColor = System.Drawing.Color.Purple
        Me.lblSchedule.Location = New System.Drawing.Point(198, 47)
        Me.lblSchedule.Name = "lblSchedule"
        Me.lblSchedule.Size = New System.Drawing.Size(122, 13)
        Me.lblSchedule.TabIndex = 4
        Me.lblSchedule.Text = "Runs on Server only"
        Me.lblSchedule.Visible = False
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(10, 203)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(63, 13)
        Me.Label8.TabIndex = 11
        Me.Label8.Text = "Transaction"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(10, 166)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(23, 13)
        Me.Label10.TabIndex = 11
        Me.Label10.Text = "Full"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(10, 142)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(100, 13)
        Me.Label3.TabIndex = 11
        Me.Label3.Text = "Last Backup Status"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(10, 23)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(74, 13)
        Me.Label9.TabIndex = 0
        Me.Label9.Text = "Backup Mode"
        '
        'TextBoxMirrorFolder1
        '
        Me.TextBoxMirrorFolder1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxMirrorFolder1.Enabled = False
        Me.TextBoxMirrorFolder1.Location = New System.Drawing.Point(152, 73)
        Me.TextBoxMirrorFolder1.Multiline = True
        Me.TextBoxMirrorFolder1.Name = "TextBoxMirrorFolder1"
        Me.TextBoxMirrorFolder1.Size = New System.Drawing.Size(240, 22)
        Me.TextBoxMirrorFolder1.TabIndex = 5
        Me.ToolTip1.SetToolTip(Me.TextBoxMirrorFolder1, "Second Mirror opy of the backup file to be copied")
        '
        'buttonDbStatus
        '
        Me.buttonDbStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.buttonDbStatus.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.buttonDbStatus.ImageIndex = 9
        Me.buttonDbStatus.Location = New System.Drawing.Point(170, 525)
        Me.buttonDbStatus.Name = "buttonDbStatus"
        Me.buttonDbStatus.Size = New System.Drawing.Size(105, 27)
        Me.buttonDbStatus.TabIndex = 10
        Me.buttonDbStatus.Text = "Check Status"
        Me.buttonDbStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ToolTip1.SetToolTip(Me.buttonDbStatus, "Checking the Database Status [Online / Offline]")
        Me.buttonDbStatus.UseVisualStyleBackColor = True
        Me.buttonDbStatus.Visible = False
        '
        'BtnOpenFolder
        '
        Me.BtnOpenFolder.Enabled = False
        Me.BtnOpenFolder.ImageKey = "backupfolder"
        Me.BtnOpenFolder.ImageList = Me.ImageList1
        Me.BtnOpenFolder.Location = New System.Drawing.Point(392, 17)
        Me.BtnOpenFolder.Name = "BtnOpenFolder"
        Me.BtnOpenFolder.Size = New System.Drawing.Size(23, 22)
        Me.BtnOpenFolder.TabIndex = 0
        Me.BtnOpenFolder.TabStop = False
        Me.BtnOpenFolder.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.ToolTip1.SetToolTip(Me.BtnOpenFolder, "Open Windows Folder")
        Me.BtnOpenFolder.UseVisualStyleBackColor = True
        '
        'BtnMrFolder1
        '
        Me.BtnMrFolder1.Enabled = False
        Me.BtnMrFolder1.ImageIndex = 6
        Me.BtnMrFolder1.ImageList = Me.ImageList1
        Me.BtnMrFolder1.Location = New System.Drawing.Point(392, 45)
        Me.BtnMrFolder1.Name = "BtnMrFolder1"
        Me.BtnMrFolder1.Size = New System.Drawing.Size(23, 22)
        Me.BtnMrFolder1.TabIndex = 0
        Me.BtnMrFolder1.TabStop = False
        Me.BtnMrFolder1.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.ToolTip1.SetToolTip(Me.BtnMrFolder1, "Open Windows Folder")
        Me.BtnMrFolder1.UseVisualStyleBackColor = True
        '
        'BtnMrFolder2
        '
        Me.BtnMrFolder2.Enabled = False
        Me.BtnMrFolder2.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.BtnMrFolder2.ImageIndex = 6
        Me.BtnMrFolder2.ImageList = Me.ImageList1
        Me.BtnMrFolder2.Location = New System.Drawing.Point(392, 73)
        Me.BtnMrFolder2.Name = "BtnMrFolder2"
        Me.BtnMrFolder2.Size = New System.Drawing.Size(23, 22)
        Me.BtnMrFolder2.TabIndex = 0
        Me.BtnMrFolder2.TabStop = False
        Me.BtnMrFolder2.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.ToolTip1.SetToolTip(Me.BtnMrFolder2, "Open Windows Folder")
        Me.BtnMrFolder2.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(10, 102)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(75, 13)
        Me.Label6.TabIndex = 6
        Me.Label6.Text = "Media Checks"
        '
        'ButtonMirrorBrowse1
        '
        Me.ButtonMirrorBrowse1.Enabled = False
        Me.ButtonMirrorBrowse1.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ButtonMirrorBrowse1.ImageIndex = 6
        Me.ButtonMirrorBrowse1.ImageList = Me.ImageList1
        Me.ButtonMirrorBrowse1.Location = New System.Drawing.Point(10, 73)
        Me.ButtonMirrorBrowse1.Name = "ButtonMirrorBrowse1"
        Me.ButtonMirrorBrowse1.Size = New System.Drawing.Size(136, 22)
        Me.ButtonMirrorBrowse1.TabIndex = 4
        Me.ButtonMirrorBrowse1.Text = "Local/Mirror folder-II"
        Me.ButtonMirrorBrowse1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonMirrorBrowse1.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox3.Controls.Add(Me.TextBoxFolder)
        Me.GroupBox3.Controls.Add(Me.BtnMrFolder2)
        Me.GroupBox3.Controls.Add(Me.BtnMrFolder1)
        Me.GroupBox3.Controls.Add(Me.BtnOpenFolder)
        Me.GroupBox3.Controls.Add(Me.ButtonBrowse)
        Me.GroupBox3.Controls.Add(Me.TextBoxMirrorFolder1)
        Me.GroupBox3.Controls.Add(Me.TextBoxMirrorFolder)
        Me.GroupBox3.Controls.Add(Me.buttonVwSched)
        Me.GroupBox3.Controls.Add(Me.ButtonMirrorBrowse1)
        Me.GroupBox3.Controls.Add(Me.ButtonMirrorBrowse)
        Me.GroupBox3.Controls.Add(Me.CheckBoxVerify)
        Me.GroupBox3.Controls.Add(Me.Label6)
        Me.GroupBox3.Controls.Add(Me.CheckBoxCheckSum)
        Me.GroupBox3.Location = New System.Drawing.Point(11, 308)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(427, 125)
        Me.GroupBox3.TabIndex = 1
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "File Location"
        '
        'buttonVwSched
        '
        Me.buttonVwSched.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.buttonVwSched.BackColor = System.Drawing.SystemColors.Control
        Me.buttonVwSched.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.buttonVwSched.ImageIndex = 11
        Me.buttonVwSched.Location = New System.Drawing.Point(303, 97)
        Me.buttonVwSched.Name = "buttonVwSched"
        Me.buttonVwSched.Size = New System.Drawing.Size(118, 25)
        Me.buttonVwSched.TabIndex = 3
        Me.buttonVwSched.Text = "View Sched Settings"
        Me.buttonVwSched.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.buttonVwSched.UseVisualStyleBackColor = False
        '
        'CheckBoxEmail
        '
        Me.CheckBoxEmail.AutoSize = True
        Me.CheckBoxEmail.Location = New System.Drawing.Point(17, 18)
        Me.CheckBoxEmail.Name = "CheckBoxEmail"
        Me.CheckBoxEmail.Size = New System.Drawing.Size(51, 17)
        Me.CheckBoxEmail.TabIndex = 2
        Me.CheckBoxEmail.Text = "Email"
        Me.CheckBoxEmail.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox4.Controls.Add(Me.CheckBoxEmail)
        Me.GroupBox4.Controls.Add(Me.ButtonEmailSetup)
        Me.GroupBox4.Location = New System.Drawing.Point(11, 439)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(146, 44)
        Me.GroupBox4.TabIndex = 2
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Notifications"
        '
        'buttonMBackup
        '
        Me.buttonMBackup.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.buttonMBackup.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.buttonMBackup.ImageIndex = 9
        Me.buttonMBackup.ImageList = Me.ImageList1
        Me.buttonMBackup.Location = New System.Drawing.Point(12, 525)
        Me.buttonMBackup.Name = "buttonMBackup"
        Me.buttonMBackup.Size = New System.Drawing.Size(145, 27)
        Me.buttonMBackup.TabIndex = 9
        Me.buttonMBackup.Text = "Manual Online Backup"
        Me.buttonMBackup.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.buttonMBackup.UseVisualStyleBackColor = True
        '
        'buttonOffline
        '
        Me.buttonOffline.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.buttonOffline.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.buttonOffline.ImageIndex = 9
        Me.buttonOffline.Location = New System.Drawing.Point(12, 524)
        Me.buttonOffline.Name = "buttonOffline"
        Me.buttonOffline.Size = New System.Drawing.Size(145, 27)
        Me.buttonOffline.TabIndex = 9
        Me.buttonOffline.Text = " Manual Offline Backup"
        Me.buttonOffline.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.buttonOffline.UseVisualStyleBackColor = True
        '
        'buttonOnline
        '
        Me.buttonOnline.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.buttonOnline.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.buttonOnline.ImageIndex = 9
        Me.buttonOnline.Location = New System.Drawing.Point(275, 525)
        Me.buttonOnline.Name = "buttonOnline"
        Me.buttonOnline.Size = New System.Drawing.Size(105, 27)
        Me.buttonOnline.TabIndex = 12
        Me.buttonOnline.Text = "Bring Online"
        Me.buttonOnline.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.buttonOnline.UseVisualStyleBackColor = True
        Me.buttonOnline.Visible = False
        '
        'ButtonClose
        '
        Me.ButtonClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonClose.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ButtonClose.ImageIndex = 3
        Me.ButtonClose.ImageList = Me.ImageList1
        Me.ButtonClose.Location = New System.Drawing.Point(379, 525)
        Me.ButtonClose.Name = "ButtonClose"
        Me.ButtonClose.Size = New System.Drawing.Size(59, 27)
        Me.ButtonClose.TabIndex = 14
        Me.ButtonClose.Text = "Close"
        Me.ButtonClose.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonClose.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(8, 496)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(83, 13)
        Me.Label4.TabIndex = 4
        Me.Label4.Text = "Delete files after"
        '
        'buttonRestore
        '
        Me.buttonRestore.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.buttonRestore.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.buttonRestore.ImageIndex = 11
        Me.buttonRestore.ImageList = Me.ImageList1
        Me.buttonRestore.Location = New System.Drawing.Point(233, 450)
        Me.buttonRestore.Name = "buttonRestore"
        Me.buttonRestore.Size = New System.Drawing.Size(104, 27)
        Me.buttonRestore.TabIndex = 3
        Me.buttonRestore.Text = "Restore/Attach"
        Me.buttonRestore.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.buttonRestore.UseVisualStyleBackColor = True
        '
        'chkZipCompress
        '
        Me.chkZipCompress.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkZipCompress.AutoSize = True
        Me.chkZipCompress.Checked = True
        Me.chkZipCompress.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkZipCompress.Location = New System.Drawing.Point(297, 495)
        Me.chkZipCompress.Name = "chkZipCompress"
        Me.chkZipCompress.Size = New System.Drawing.Size(149, 17)
        Me.chkZipCompress.TabIndex = 3
        Me.chkZipCompress.Text = "ZIP/Compress backup file"
        Me.chkZipCompress.UseVisualStyleBackColor = True
        '
        'ButtonDelBackup
        '
        Me.ButtonDelBackup.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonDelBackup.BackColor = System.Drawing.SystemColors.Control
        Me.ButtonDelBackup.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ButtonDelBackup.ImageIndex = 4
        Me.ButtonDelBackup.Location = New System.Drawing.Point(348, 450)
        Me.ButtonDelBackup.Name = "ButtonDelBackup"
        Me.ButtonDelBackup.Size = New System.Drawing.Size(90, 27)
        Me.ButtonDelBackup.TabIndex = 15
        Me.ButtonDelBackup.TabStop = False
        Me.ButtonDelBackup.Text = "Delete old files"
        Me.ButtonDelBackup.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonDelBackup.UseVisualStyleBackColor = False
        '
        'Button2
        '
        Me.Button2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button2.ForeColor = System.Drawing.Color.AliceBlue
        Me.Button2.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Button2.ImageIndex = 11
        Me.Button2.Location = New System.Drawing.Point(434, -2)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(18, 17)
        Me.Button2.TabIndex = 3
        Me.Button2.Text = "."
        Me.Button2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Button2.UseVisualStyleBackColor = True
        '
        'ButtonTran
        '
        Me.ButtonTran.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonTran.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ButtonTran.ImageIndex = 9
        Me.ButtonTran.Location = New System.Drawing.Point(163, 450)
        Me.ButtonTran.Name = "ButtonTran"
        Me.ButtonTran.Size = New System.Drawing.Size(64, 27)
        Me.ButtonTran.TabIndex = 9
        Me.ButtonTran.Text = "TRAN BK"
        Me.ButtonTran.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonTran.UseVisualStyleBackColor = True
        Me.ButtonTran.Visible = False
        '
        'FormMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.AliceBlue
        Me.ClientSize = New System.Drawing.Size(453, 559)
        Me.Controls.Add(Me.ButtonSchedule)
        Me.Controls.Add(Me.ButtonDelBackup)
        Me.Controls.Add(Me.ButtonShrink)
        Me.Controls.Add(Me.ButtonBackup)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.chkZipCompress)
        Me.Controls.Add(Me.RadioButtonBackupFiles)
        Me.Controls.Add(Me.buttonRestore)
        Me.Controls.Add(Me.RadioButtonBackupDays)
        Me.Controls.Add(Me.NumericUpDownDay)
        Me.Controls.Add(Me.ButtonDelete)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.ButtonClose)
        Me.Controls.Add(Me.ButtonSave)
        Me.Controls.Add(Me.buttonDbStatus)
        Me.Controls.Add(Me.buttonOnline)
        Me.Controls.Add(Me.ButtonTran)
        Me.Controls.Add(Me.buttonOffline)
        Me.Controls.Add(Me.buttonMBackup)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.HelpButton = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(461, 500)
        Me.Name = "FormMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SQL Server Backup Configuration"
        CType(Me.NumericUpDownDay, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.grpManual.ResumeLayout(False)
        Me.grpManual.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
