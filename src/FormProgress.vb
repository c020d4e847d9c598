''' <summary>
''' Small window that shows the progress of a manual backup.
''' </summary>
Public Class FormProgress
    Inherits System.Windows.Forms.Form

    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents Label1 As System.Windows.Forms.Label

    ''' <summary>
    ''' Lays out in code: both controls sit at x 12 and are 360 wide, so 12 + 360 + 12 gives the
    ''' client width of 384; the bar ends at 40 + 23 = 63, which leaves 13 below it in the height of
    ''' 76.
    ''' </summary>
    Public Sub New()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        Me.Label1.Location = New System.Drawing.Point(12, 12)
        Me.Label1.Size = New System.Drawing.Size(360, 20)
        Me.ProgressBar1.Location = New System.Drawing.Point(12, 40)
        Me.ProgressBar1.Size = New System.Drawing.Size(360, 23)
        Me.ClientSize = New System.Drawing.Size(384, 76)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ProgressBar1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        ' With no control box the title bar shows no close button.
        Me.ControlBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Backup"
        Me.ResumeLayout(False)
    End Sub
End Class
