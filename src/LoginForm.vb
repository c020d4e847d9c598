''' <summary>
''' Asks for the server and the login used to connect to it.
''' </summary>
Public Class LoginForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Starts True so closing by Esc or the title bar counts as cancelled; only OK clears it.
    ''' </summary>
    Public UserCancelled As Boolean = True

    ''' <summary>
    ''' Friend, so code elsewhere in the assembly can reach these controls and read their Text and
    ''' Checked values.
    ''' </summary>
    Friend WithEvents TextBoxServer As System.Windows.Forms.TextBox
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents TextBoxUserName As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxPassword As System.Windows.Forms.TextBox
    Friend WithEvents OK As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button

    ''' <summary>
    ''' With serverReadOnly the server name can be read but not changed.
    ''' </summary>
    Public Sub New(ByVal serverReadOnly As Boolean)
        Me.TextBoxServer = New System.Windows.Forms.TextBox()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.TextBoxUserName = New System.Windows.Forms.TextBox()
        Me.TextBoxPassword = New System.Windows.Forms.TextBox()
        Me.OK = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        ' Each label sits 3 pixels below the top of its text box (15 against 12, 71 against 68, 99
        ' against 96).
        AddLabel("Server", 15)
        Me.TextBoxServer.Location = New System.Drawing.Point(100, 12)
        Me.TextBoxServer.Size = New System.Drawing.Size(200, 20)
        Me.TextBoxServer.ReadOnly = serverReadOnly
        ' CheckBox1 starts unchecked and its handler has not run yet, so the login and password
        ' boxes start enabled.
        Me.CheckBox1.Location = New System.Drawing.Point(100, 40)
        Me.CheckBox1.Size = New System.Drawing.Size(200, 20)
        Me.CheckBox1.Text = "Windows Authentication"
        AddLabel("Login", 71)
        Me.TextBoxUserName.Location = New System.Drawing.Point(100, 68)
        Me.TextBoxUserName.Size = New System.Drawing.Size(200, 20)
        AddLabel("Password", 99)
        Me.TextBoxPassword.Location = New System.Drawing.Point(100, 96)
        Me.TextBoxPassword.Size = New System.Drawing.Size(200, 20)
        Me.TextBoxPassword.UseSystemPasswordChar = True
        ' The buttons keep the default size of 75 by 23, so OK spans 144 to 219 and Cancel spans
        ' 225 to 300, ending where the text boxes end at 100 + 200.
        Me.OK.Location = New System.Drawing.Point(144, 128)
        Me.OK.Text = "OK"
        Me.Cancel.Location = New System.Drawing.Point(225, 128)
        Me.Cancel.Text = "Cancel"
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.TextBoxServer, Me.CheckBox1, Me.TextBoxUserName, Me.TextBoxPassword, Me.OK, Me.Cancel})
        ' Enter clicks OK and Esc clicks Cancel, so both keys go through the handlers below that
        ' set UserCancelled.
        Me.AcceptButton = Me.OK
        Me.CancelButton = Me.Cancel
        Me.ClientSize = New System.Drawing.Size(314, 164)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Labels go straight into Controls and are kept in no field, so afterwards they can be reached
    ''' only through Controls.
    ''' </summary>
    Private Sub AddLabel(ByVal text As String, ByVal top As Integer)
        Dim label As New System.Windows.Forms.Label()
        label.Location = New System.Drawing.Point(12, top)
        label.Size = New System.Drawing.Size(85, 20)
        label.Text = text
        Me.Controls.Add(label)
    End Sub

    ''' <summary>
    ''' Disabling only greys the boxes; any text already typed stays in them.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        ' Windows authentication takes no login or password.
        TextBoxUserName.Enabled = Not CheckBox1.Checked
        TextBoxPassword.Enabled = Not CheckBox1.Checked
    End Sub

    Private Sub OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK.Click
        ' Set before Close, so the value is in place by the time the form has closed.
        UserCancelled = False
        Me.Close()
    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        ' Set again so that a form shown a second time after OK still reports the cancel.
        UserCancelled = True
        Me.Close()
    End Sub
End Class
