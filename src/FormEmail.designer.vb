Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class FormEmail
   Inherits System.Windows.Forms.Form

   'Form overrides dispose to clean up the component list.
   <System.Diagnostics.DebuggerNonUserCode()> _
   Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      Try
         If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
         End If
      Finally
         MyBase.Dispose(disposing)
      End Try
   End Sub

   'Required by the Windows Form Designer
   Private components As System.ComponentModel.IContainer

   'NOTE: The following procedure is required by the Windows Form Designer
   'It can be modified using the Windows Form Designer.  
   'Do not modify it using the code editor.
   <System.Diagnostics.DebuggerStepThrough()> _
   Private Sub InitializeComponent()
      Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormEmail))
      Me.Label1 = New System.Windows.Forms.Label()
      Me.Label2 = New System.Windows.Forms.Label()
      Me.Label3 = New System.Windows.Forms.Label()
      Me.Label4 = New System.Windows.Forms.Label()
      Me.Label5 = New System.Windows.Forms.Label()
      Me.ButtonClose = New System.Windows.Forms.Button()
      Me.ButtonOK = New System.Windows.Forms.Button()
      Me.ButtonTest = New System.Windows.Forms.Button()
      Me.CheckBoxEnableSSL = New System.Windows.Forms.CheckBox()
      Me.CheckBoxUseDefaultCred = New System.Windows.Forms.CheckBox()
      Me.TextBoxSMTPHost = New System.Windows.Forms.TextBox()
      Me.TextBoxPassword = New System.Windows.Forms.TextBox()
      Me.TextBoxLogin = New System.Windows.Forms.TextBox()
      Me.TextBoxToEmail = New System.Windows.Forms.TextBox()
      Me.TextBoxFromEmail = New System.Windows.Forms.TextBox()
      Me.TextBoxCopyTo = New System.Windows.Forms.TextBox()
      Me.Label6 = New System.Windows.Forms.Label()
      Me.NumericUpDown1 = New System.Windows.Forms.NumericUpDown()
      Me.Label7 = New System.Windows.Forms.Label()
      Me.GroupBox1 = New System.Windows.Forms.GroupBox()
      CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).BeginInit()
      Me.GroupBox1.SuspendLayout()
      Me.SuspendLayout()
      '
      'Label1
      '
      Me.Label1.AutoSize = True
      Me.Label1.Location = New System.Drawing.Point(12, 13)
      Me.Label1.Name = "Label1"
      Me.Label1.Size = New System.Drawing.Size(30, 13)
      Me.Label1.TabIndex = 0
      Me.Label1.Text = "From"
      '
      'Label2
      '
      Me.Label2.AutoSize = True
      Me.Label2.Location = New System.Drawing.Point(24, 206)
      Me.Label2.Name = "Label2"
      Me.Label2.Size = New System.Drawing.Size(20, 13)
      Me.Label2.TabIndex = 1
      Me.Label2.Text = "To"
      '
      'Label3
      '
      Me.Label3.AutoSize = True
      Me.Label3.Location = New System.Drawing.Point(12, 39)
      Me.Label3.Name = "Label3"
      Me.Label3.Size = New System.Drawing.Size(33, 13)
      Me.Label3.TabIndex = 2
      Me.Label3.Text = "Login"
      '
      'Label4
      '
      Me.Label4.AutoSize = True
      Me.Label4.Location = New System.Drawing.Point(12, 65)
      Me.Label4.Name = "Label4"
      Me.Label4.Size = New System.Drawing.Size(53, 13)
      Me.Label4.TabIndex = 4
      Me.Label4.Text = "Password"
      '
      'Label5
      '
      Me.Label5.AutoSize = True
      Me.Label5.Location = New System.Drawing.Point(12, 91)
      Me.Label5.Name = "Label5"
      Me.Label5.Size = New System.Drawing.Size(62, 13)
      Me.Label5.TabIndex = 6
      Me.Label5.Text = "SMTP Host"
      '
      'ButtonClose
      '
      Me.ButtonClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
      Me.ButtonClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
      Me.ButtonClose.Image = CType(resources.GetObject("ButtonClose.Image"), System.Drawing.Image)
      Me.ButtonClose.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
      Me.ButtonClose.Location = New System.Drawing.Point(12, 261)
      Me.ButtonClose.Name = "ButtonClose"
      Me.ButtonClose.Size = New System.Drawing.Size(78, 23)
      Me.ButtonClose.TabIndex = 7
      Me.ButtonClose.Text = "Close"
      Me.ButtonClose.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
      Me.ButtonClose.UseVisualStyleBackColor = True
      '
      'ButtonOK
      '
      Me.ButtonOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.ButtonOK.Image = CType(resources.GetObject("ButtonOK.Image"), System.Drawing.Image)
      Me.ButtonOK.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
      Me.ButtonOK.Location = New System.Drawing.Point(265, 261)
      Me.ButtonOK.Name = "ButtonOK"
      Me.ButtonOK.Size = New System.Drawing.Size(78, 23)
      Me.ButtonOK.TabIndex = 6
      Me.ButtonOK.Text = "OK"
      Me.ButtonOK.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
      Me.ButtonOK.UseVisualStyleBackColor = True
      '
      'ButtonTest
      '
      Me.ButtonTest.Anchor = System.Windows.Forms.AnchorStyles.Bottom
      Me.ButtonTest.Image = CType(resources.GetObject("ButtonTest.Image"), System.Drawing.Image)
      Me.ButtonTest.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
      Me.ButtonTest.Location = New System.Drawing.Point(138, 261)
      Me.ButtonTest.Name = "ButtonTest"
      Me.ButtonTest.Size = New System.Drawing.Size(78, 23)
      Me.ButtonTest.TabIndex = 5
      Me.ButtonTest.Text = "Test"
      Me.ButtonTest.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
      Me.ButtonTest.UseVisualStyleBackColor = True
      '
      'CheckBoxEnableSSL
      '
      Me.CheckBoxEnableSSL.AutoSize = True
      Me.CheckBoxEnableSSL.Location = New System.Drawing.Point(80, 163)
      Me.CheckBoxEnableSSL.Name = "CheckBoxEnableSSL"
      Me.CheckBoxEnableSSL.Size = New System.Drawing.Size(82, 17)
      Me.CheckBoxEnableSSL.TabIndex = 11
      Me.CheckBoxEnableSSL.Text = "Enable SSL"
      Me.CheckBoxEnableSSL.UseVisualStyleBackColor = True
      '
      'CheckBoxUseDefaultCred
      '
      Me.CheckBoxUseDefaultCred.AutoSize = True
      Me.CheckBoxUseDefaultCred.Location = New System.Drawing.Point(80, 140)
      Me.CheckBoxUseDefaultCred.Name = "CheckBoxUseDefaultCred"
      Me.CheckBoxUseDefaultCred.Size = New System.Drawing.Size(137, 17)
      Me.CheckBoxUseDefaultCred.TabIndex = 10
      Me.CheckBoxUseDefaultCred.Text = "Use Default Credentials"
      Me.CheckBoxUseDefaultCred.UseVisualStyleBackColor = True
      '
      'TextBoxSMTPHost
      '
      Me.TextBoxSMTPHost.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.TextBoxSMTPHost.Location = New System.Drawing.Point(80, 88)
      Me.TextBoxSMTPHost.Name = "TextBoxSMTPHost"
      Me.TextBoxSMTPHost.Size = New System.Drawing.Size(237, 20)
      Me.TextBoxSMTPHost.TabIndex = 7
      '
      'TextBoxPassword
      '
      Me.TextBoxPassword.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.TextBoxPassword.Location = New System.Drawing.Point(80, 62)
      Me.TextBoxPassword.Name = "TextBoxPassword"
      Me.TextBoxPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
      Me.TextBoxPassword.Size = New System.Drawing.Size(237, 20)
      Me.TextBoxPassword.TabIndex = 5
      '
      'TextBoxLogin
      '
      Me.TextBoxLogin.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.TextBoxLogin.Location = New System.Drawing.Point(80, 36)
      Me.TextBoxLogin.Name = "TextBoxLogin"
      Me.TextBoxLogin.Size = New System.Drawing.Size(237, 20)
      Me.TextBoxLogin.TabIndex = 3
      '
      'TextBoxToEmail
      '
      Me.TextBoxToEmail.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.TextBoxToEmail.Location = New System.Drawing.Point(80, 202)
      Me.TextBoxToEmail.Name = "TextBoxToEmail"
      Me.TextBoxToEmail.Size = New System.Drawing.Size(249, 20)
      Me.TextBoxToEmail.TabIndex = 2
      '
      'TextBoxFromEmail
      '
      Me.TextBoxFromEmail.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.TextBoxFromEmail.Location = New System.Drawing.Point(80, 10)
      Me.TextBoxFromEmail.Name = "TextBoxFromEmail"
      Me.TextBoxFromEmail.Size = New System.Drawing.Size(237, 20)
      Me.TextBoxFromEmail.TabIndex = 1
      '
      'TextBoxCopyTo
      '
      Me.TextBoxCopyTo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.TextBoxCopyTo.Location = New System.Drawing.Point(80, 228)
      Me.TextBoxCopyTo.Name = "TextBoxCopyTo"
      Me.TextBoxCopyTo.Size = New System.Drawing.Size(249, 20)
      Me.TextBoxCopyTo.TabIndex = 4
      '
      'Label6
      '
      Me.Label6.AutoSize = True
      Me.Label6.Location = New System.Drawing.Point(23, 231)
      Me.Label6.Name = "Label6"
      Me.Label6.Size = New System.Drawing.Size(21, 13)
      Me.Label6.TabIndex = 3
      Me.Label6.Text = "CC"
      '
      'NumericUpDown1
      '
      Me.NumericUpDown1.Location = New System.Drawing.Point(80, 114)
      Me.NumericUpDown1.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
      Me.NumericUpDown1.Name = "NumericUpDown1"
      Me.NumericUpDown1.Size = New System.Drawing.Size(94, 20)
      Me.NumericUpDown1.TabIndex = 9
      '
      'Label7
      '
      Me.Label7.AutoSize = True
      Me.Label7.Location = New System.Drawing.Point(12, 118)
      Me.Label7.Name = "Label7"
      Me.Label7.Size = New System.Drawing.Size(59, 13)
      Me.Label7.TabIndex = 8
      Me.Label7.Text = "SMTP Port"
      '
      'GroupBox1
      '
      Me.GroupBox1.Controls.Add(Me.TextBoxFromEmail)
      Me.GroupBox1.Controls.Add(Me.Label7)
      Me.GroupBox1.Controls.Add(Me.Label1)
      Me.GroupBox1.Controls.Add(Me.NumericUpDown1)
      Me.GroupBox1.Controls.Add(Me.TextBoxLogin)
      Me.GroupBox1.Controls.Add(Me.Label3)
      Me.GroupBox1.Controls.Add(Me.CheckBoxEnableSSL)
      Me.GroupBox1.Controls.Add(Me.TextBoxPassword)
      Me.GroupBox1.Controls.Add(Me.CheckBoxUseDefaultCred)
      Me.GroupBox1.Controls.Add(Me.Label4)
      Me.GroupBox1.Controls.Add(Me.TextBoxSMTPHost)
      Me.GroupBox1.Controls.Add(Me.Label5)
      Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
      Me.GroupBox1.Name = "GroupBox1"
      Me.GroupBox1.Size = New System.Drawing.Size(330, 184)
      Me.GroupBox1.TabIndex = 0
      Me.GroupBox1.TabStop = False
      '
      'FormEmail
      '
      Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.BackColor = System.Drawing.Color.AliceBlue
      Me.CancelButton = Me.ButtonClose
      Me.ClientSize = New System.Drawing.Size(355, 296)
      Me.Controls.Add(Me.GroupBox1)
      Me.Controls.Add(Me.Label6)
      Me.Controls.Add(Me.TextBoxCopyTo)
      Me.Controls.Add(Me.ButtonTest)
      Me.Controls.Add(Me.ButtonOK)
      Me.Controls.Add(Me.ButtonClose)
      Me.Controls.Add(Me.TextBoxToEmail)
      Me.Controls.Add(Me.Label2)
      Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
      Me.MaximizeBox = False
      Me.MinimizeBox = False
      Me.Name = "FormEmail"
      Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
      Me.Text = "Email Setup"
      CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).EndInit()
      Me.GroupBox1.ResumeLayout(False)
      Me.GroupBox1.PerformLayout()
      Me.ResumeLayout(False)
      Me.PerformLayout()

   End Sub
   Friend WithEvents Label1 As System.Windows.Forms.Label
   Friend WithEvents TextBoxFromEmail As System.Windows.Forms.TextBox
   Friend WithEvents TextBoxToEmail As System.Windows.Forms.TextBox
   Friend WithEvents Label2 As System.Windows.Forms.Label
   Friend WithEvents TextBoxLogin As System.Windows.Forms.TextBox
   Friend WithEvents Label3 As System.Windows.Forms.Label
   Friend WithEvents TextBoxPassword As System.Windows.Forms.TextBox
   Friend WithEvents Label4 As System.Windows.Forms.Label
   Friend WithEvents TextBoxSMTPHost As System.Windows.Forms.TextBox
   Friend WithEvents Label5 As System.Windows.Forms.Label
   Friend WithEvents CheckBoxUseDefaultCred As System.Windows.Forms.CheckBox
   Friend WithEvents CheckBoxEnableSSL As System.Windows.Forms.CheckBox
   Friend WithEvents ButtonClose As System.Windows.Forms.Button
   Friend WithEvents ButtonOK As System.Windows.Forms.Button
   Friend WithEvents ButtonTest As System.Windows.Forms.Button
   Friend WithEvents TextBoxCopyTo As System.Windows.Forms.TextBox
   Friend WithEvents Label6 As System.Windows.Forms.Label
   Friend WithEvents NumericUpDown1 As System.Windows.Forms.NumericUpDown
   Friend WithEvents Label7 As System.Windows.Forms.Label
   Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
End Class
