<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormSchedule
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.buttonOK = New System.Windows.Forms.Button
        Me.dtStartTM = New System.Windows.Forms.DateTimePicker
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtBKName = New System.Windows.Forms.TextBox
        Me.chkAdvSetting = New System.Windows.Forms.CheckBox
        Me.grpAdvSetting = New System.Windows.Forms.GroupBox
        Me.NumericMins = New System.Windows.Forms.NumericUpDown
        Me.NumericHour = New System.Windows.Forms.NumericUpDown
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.ErrorProvider1 = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.txtBKType = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.dtStartDt = New System.Windows.Forms.DateTimePicker
        Me.grpAdvSetting.SuspendLayout()
        CType(Me.NumericMins, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericHour, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ErrorProvider1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'buttonOK
        '
        Me.buttonOK.Location = New System.Drawing.Point(297, 187)
        Me.buttonOK.Name = "buttonOK"
        Me.buttonOK.Size = New System.Drawing.Size(74, 23)
        Me.buttonOK.TabIndex = 11
        Me.buttonOK.Text = "OK"
        Me.buttonOK.UseVisualStyleBackColor = True
        '
        'dtStartTM
        '
        Me.dtStartTM.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtStartTM.Location = New System.Drawing.Point(278, 70)
        Me.dtStartTM.Name = "dtStartTM"
        Me.dtStartTM.Size = New System.Drawing.Size(109, 20)
        Me.dtStartTM.TabIndex = 8
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(217, 74)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(55, 13)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Start Time"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(13, 22)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(83, 13)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Schedule Name"
        '
        'txtBKName
        '
        Me.txtBKName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBKName.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.HistoryList
        Me.txtBKName.Enabled = False
        Me.txtBKName.Location = New System.Drawing.Point(102, 19)
        Me.txtBKName.Name = "txtBKName"
        Me.txtBKName.Size = New System.Drawing.Size(349, 20)
        Me.txtBKName.TabIndex = 1
        '
        'chkAdvSetting
        '
        Me.chkAdvSetting.AutoSize = True
        Me.chkAdvSetting.Location = New System.Drawing.Point(16, 111)
        Me.chkAdvSetting.Name = "chkAdvSetting"
        Me.chkAdvSetting.Size = New System.Drawing.Size(110, 17)
        Me.chkAdvSetting.TabIndex = 9
        Me.chkAdvSetting.Text = "Advance Settings"
        Me.chkAdvSetting.UseVisualStyleBackColor = True
        '
        'grpAdvSetting
        '
        Me.grpAdvSetting.Controls.Add(Me.NumericMins)
        Me.grpAdvSetting.Controls.Add(Me.NumericHour)
        Me.grpAdvSetting.Controls.Add(Me.Label6)
        Me.grpAdvSetting.Controls.Add(Me.Label5)
        Me.grpAdvSetting.Controls.Add(Me.Label4)
        Me.grpAdvSetting.Enabled = False
        Me.grpAdvSetting.Location = New System.Drawing.Point(16, 134)
        Me.grpAdvSetting.Name = "grpAdvSetting"
        Me.grpAdvSetting.Size = New System.Drawing.Size(435, 47)
        Me.grpAdvSetting.TabIndex = 10
        Me.grpAdvSetting.TabStop = False
        '
        'NumericMins
        '
        Me.NumericMins.Location = New System.Drawing.Point(242, 15)
        Me.NumericMins.Maximum = New Decimal(New Integer() {59, 0, 0, 0})
        Me.NumericMins.Name = "NumericMins"
        Me.NumericMins.Size = New System.Drawing.Size(44, 20)
        Me.NumericMins.TabIndex = 3
        '
        'NumericHour
        '
        Me.NumericHour.Location = New System.Drawing.Point(158, 15)
        Me.NumericHour.Maximum = New Decimal(New Integer() {12, 0, 0, 0})
        Me.NumericHour.Name = "NumericHour"
        Me.NumericHour.Size = New System.Drawing.Size(44, 20)
        Me.NumericHour.TabIndex = 1
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(292, 18)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(28, 13)
        Me.Label6.TabIndex = 4
        Me.Label6.Text = "mins"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(208, 18)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(28, 13)
        Me.Label5.TabIndex = 2
        Me.Label5.Text = "hour"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(51, 19)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(94, 13)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Repeat task every"
        '
        'ErrorProvider1
        '
        Me.ErrorProvider1.ContainerControl = Me
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(377, 187)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(74, 23)
        Me.cmdCancel.TabIndex = 12
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'txtBKType
        '
        Me.txtBKType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBKType.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.HistoryList
        Me.txtBKType.Enabled = False
        Me.txtBKType.Location = New System.Drawing.Point(102, 45)
        Me.txtBKType.Name = "txtBKType"
        Me.txtBKType.ReadOnly = True
        Me.txtBKType.Size = New System.Drawing.Size(202, 20)
        Me.txtBKType.TabIndex = 3
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(13, 48)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(71, 13)
        Me.Label7.TabIndex = 2
        Me.Label7.Text = "Backup Type"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 76)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(55, 13)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "Start Date"
        '
        'dtStartDt
        '
        Me.dtStartDt.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtStartDt.Location = New System.Drawing.Point(102, 71)
        Me.dtStartDt.Name = "dtStartDt"
        Me.dtStartDt.Size = New System.Drawing.Size(109, 20)
        Me.dtStartDt.TabIndex = 8
        '
        'FormSchedule
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(459, 214)
        Me.Controls.Add(Me.grpAdvSetting)
        Me.Controls.Add(Me.chkAdvSetting)
        Me.Controls.Add(Me.txtBKType)
        Me.Controls.Add(Me.txtBKName)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.dtStartDt)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.buttonOK)
        Me.Controls.Add(Me.dtStartTM)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.Name = "FormSchedule"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Backup Scheduler"
        Me.grpAdvSetting.ResumeLayout(False)
        Me.grpAdvSetting.PerformLayout()
        CType(Me.NumericMins, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericHour, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ErrorProvider1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents buttonOK As System.Windows.Forms.Button
    Friend WithEvents dtStartTM As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtBKName As System.Windows.Forms.TextBox
    Friend WithEvents chkAdvSetting As System.Windows.Forms.CheckBox
    Friend WithEvents grpAdvSetting As System.Windows.Forms.GroupBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents ErrorProvider1 As System.Windows.Forms.ErrorProvider
    Friend WithEvents NumericMins As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumericHour As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents txtBKType As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents dtStartDt As System.Windows.Forms.DateTimePicker
End Class
