' A dialog for editing the shared email settings held in FormMain._config. On load, it fills the
' controls from that config and shows placeholder values wherever a string is empty or the port is
' zero. OK and Test both copy the controls back into the config; Test then sends a message through
' Utilities.SendEmail and reports the result. UserCancelled tells the caller whether OK ended the
' dialog. When the sender field is validated, the host, port and SSL settings are replaced to
' match provider names found in the address.
Imports System.Net.Mail

Public Class FormEmail
   Inherits System.Windows.Forms.Form
   
   ''' <summary>
   ''' Starts True, so every way of closing except OK, including the window's close box, reads as a
   ''' cancel.
   ''' </summary>
   Public UserCancelled As Boolean = True
   ''' <summary>
   ''' Set by the constructor; the settings themselves go through the shared FormMain._config.
   ''' </summary>
   Private _mainForm As FormMain

   Private Sub ButtonTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonTest.Click
      Dim err As String
      ' SendEmail reads from FormMain._config, so the typed values are saved first. They stay in
      ' the config even if the dialog is then cancelled.
      SaveEmailSettings()
      err = Utilities.SendEmail("Test mail from SQL Server Backup utility", FormMain._config)
      ' SendEmail signals success with an empty string; any other text is the error message shown.
      If err = "" Then
         MessageBox.Show("Test message sent successfully.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
      Else
         MessageBox.Show("Failed to send message. Error: " & err, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
      End If
   End Sub

   Sub New(ByVal mainForm As FormMain)
      InitializeComponent()
      _mainForm = mainForm
   End Sub

   Private Sub SaveEmailSettings()
      'Save configuration
      FormMain._config.ToEmailAddress = TextBoxToEmail.Text
      FormMain._config.CopyToEmailAddress = TextBoxCopyTo.Text
      FormMain._config.FromEmailAddress = TextBoxFromEmail.Text
      FormMain._config.EmailLogin = TextBoxLogin.Text
      FormMain._config.SmtpHost = TextBoxSMTPHost.Text
      FormMain._config.EmailPassword = TextBoxPassword.Text
      FormMain._config.EnableSSL = CheckBoxEnableSSL.Checked
      FormMain._config.UseDefaultCredentials = CheckBoxUseDefaultCred.Checked
      ' The control holds a Decimal, and CInt rounds any fraction to an Integer.
      FormMain._config.SMTPPort = CInt(NumericUpDown1.Value)
   End Sub
   Private Sub ButtonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOK.Click
      SaveEmailSettings()
      UserCancelled = False
      Me.Close()
   End Sub

   Private Sub ButtonClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonClose.Click
      UserCancelled = True
      Me.Close()
   End Sub

    Private Sub FormEmail_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Fill with values from config
        If FormMain._config.ToEmailAddress = "" Then
            TextBoxToEmail.Text = "manager@gmail.com"
        Else
            TextBoxToEmail.Text = FormMain._config.ToEmailAddress
        End If
        If FormMain._config.CopyToEmailAddress = "" Then
            TextBoxCopyTo.Text = "director@gmail.com"
        Else
            TextBoxCopyTo.Text = FormMain._config.CopyToEmailAddress
        End If
        If FormMain._config.FromEmailAddress = "" Then
            TextBoxFromEmail.Text = "company@gmail.com"
        Else
            TextBoxFromEmail.Text = FormMain._config.FromEmailAddress
        End If
        If FormMain._config.EmailLogin = "" Then
            TextBoxLogin.Text = "comapny"
        Else
            TextBoxLogin.Text = FormMain._config.EmailLogin
        End If
        If FormMain._config.SmtpHost = "" Then
            TextBoxSMTPHost.Text = "smtp.gmail.com"
        Else
            TextBoxSMTPHost.Text = FormMain._config.SmtpHost
        End If
        ' Port 0 counts as unset and becomes 465.
        If FormMain._config.SMTPPort = 0 Then
            NumericUpDown1.Value = 465
        Else
            NumericUpDown1.Value = FormMain._config.SMTPPort
        End If
        ' The password and both check boxes have no fallback and take the config values as they
        ' are.
        TextBoxPassword.Text = FormMain._config.EmailPassword
        CheckBoxEnableSSL.Checked = FormMain._config.EnableSSL
        CheckBoxUseDefaultCred.Checked = FormMain._config.UseDefaultCredentials
    End Sub

   Private Sub TextBoxFromEmail_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxFromEmail.Validated
      Dim fromAddress As String = TextBoxFromEmail.Text
      ' The checks do not exclude one another, so the last match wins. For example, an address
      ' containing both "gmail" and "hotmail" ends with smtp.live.com, port 587 and SSL off. Any
      ' manual edits to these controls are overwritten each time the field is validated.
      If fromAddress.ToLower.Contains("gmail") = True Then
         TextBoxSMTPHost.Text = "smtp.gmail.com"
         NumericUpDown1.Value = 465
         CheckBoxEnableSSL.Checked = True
      End If
      If fromAddress.ToLower.Contains("yahoo") = True Then
         TextBoxSMTPHost.Text = "smtp.mail.yahoo.com"
         NumericUpDown1.Value = 587
         CheckBoxEnableSSL.Checked = False
      End If
      If fromAddress.ToLower.Contains("rediff") = True Then
         TextBoxSMTPHost.Text = "smtp.rediffmail.com"
         NumericUpDown1.Value = 110
         CheckBoxEnableSSL.Checked = False
      End If
      If fromAddress.ToLower.Contains("hotmail") = True Then
         TextBoxSMTPHost.Text = "smtp.live.com"
         NumericUpDown1.Value = 587
         CheckBoxEnableSSL.Checked = False
      End If

   End Sub
End Class
