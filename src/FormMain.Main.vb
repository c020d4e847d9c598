' Decides between unattended command-line runs and the interactive window. Main first loads the
' mail configuration into the shared _config, then switches on the upper-cased first argument.
' -MANUAL and -MANUALOFF open a modal FormMain through manualBackup and then call
' checkScheduleBackup. -TRAN/-LOG and -FULL reload the configuration and call PerformBackup with
' the matching backup type. With no arguments, Main shows the form directly. The shared fields
' _config, _xmlHelp and _isManualOff carry state from Main into forms created later, so Main must
' set them before it builds those forms.
Imports System.Web.Mail
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    Private _backupConfig As BackupConfig
    ''' <summary>
    ''' Public and Shared so every FormMain instance reads the same configuration loaded in Main;
    ''' each reload below replaces it for all of them.
    ''' </summary>
    Public Shared _config As Configuration

    Private Shared _testing As Boolean = False
    Private Shared _xmlHelp As XmlHelper
    Private Shared _progressForm As FormProgress

    ' these values are set on a per server basis.
    Private _sourceLoginSecure As Boolean
    Private _sourceLogin, _sourcePassword As String
    Private _backupFolder, _mirrorFolder, _mirrorFolder1 As String
    Private _serverName As String
    Private dbs As String
    Private connectedDB As String 'to hold what server is selected in the drop down list
    ''' <summary>
    ''' Set to True only by the -MANUALOFF branch and never reset here; manualBackup and
    ''' scheduleBackup read it to pre-select the offline option on the form they build.
    ''' </summary>
    Private Shared _isManualOff As Boolean = False

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ButtonSourceConnect As System.Windows.Forms.Button
    Friend WithEvents CheckedListBoxDataBases As System.Windows.Forms.CheckedListBox
    Friend WithEvents TextBoxSourceServer As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblInstance As System.Windows.Forms.Label
    Friend WithEvents ComboBoxBackupTypes As System.Windows.Forms.ComboBox
    Friend WithEvents lblBkType As System.Windows.Forms.Label
    Friend WithEvents ButtonRefresh As System.Windows.Forms.Button
    Friend WithEvents HelpProvider1 As System.Windows.Forms.HelpProvider
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents radioSchedule As System.Windows.Forms.RadioButton
    Friend WithEvents radioManual As System.Windows.Forms.RadioButton
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents lblSchedule As System.Windows.Forms.Label
    Friend WithEvents radioOffline As System.Windows.Forms.RadioButton
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents grpManual As System.Windows.Forms.GroupBox
    Friend WithEvents RadioManual1 As System.Windows.Forms.RadioButton
    Friend WithEvents txtLastTranBkDt As System.Windows.Forms.TextBox
    Friend WithEvents txtLastFullBkDt As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents CheckBoxCheckSum As System.Windows.Forms.CheckBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents CheckBoxVerify As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonMirrorBrowse As System.Windows.Forms.Button
    Friend WithEvents ButtonMirrorBrowse1 As System.Windows.Forms.Button
    Friend WithEvents TextBoxMirrorFolder As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxMirrorFolder1 As System.Windows.Forms.TextBox
    Friend WithEvents ButtonBrowse As System.Windows.Forms.Button
    Friend WithEvents TextBoxFolder As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents ButtonEmailSetup As System.Windows.Forms.Button
    Friend WithEvents CheckBoxEmail As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents buttonMBackup As System.Windows.Forms.Button
    Friend WithEvents buttonOffline As System.Windows.Forms.Button
    Friend WithEvents buttonOnline As System.Windows.Forms.Button
    Friend WithEvents buttonDbStatus As System.Windows.Forms.Button
    Friend WithEvents ButtonSave As System.Windows.Forms.Button
    Friend WithEvents ButtonClose As System.Windows.Forms.Button
    Friend WithEvents ButtonSchedule As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents ButtonDelete As System.Windows.Forms.Button
    Friend WithEvents NumericUpDownDay As System.Windows.Forms.NumericUpDown
    Friend WithEvents RadioButtonBackupDays As System.Windows.Forms.RadioButton
    Friend WithEvents buttonRestore As System.Windows.Forms.Button
    Friend WithEvents RadioButtonBackupFiles As System.Windows.Forms.RadioButton
    Friend WithEvents chkZipCompress As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonBackup As System.Windows.Forms.Button
    Friend WithEvents ButtonShrink As System.Windows.Forms.Button
    Friend WithEvents ButtonDelBackup As System.Windows.Forms.Button
    Friend WithEvents buttonVwSched As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents ButtonTran As System.Windows.Forms.Button
    Friend WithEvents BtnMrFolder2 As System.Windows.Forms.Button
    Friend WithEvents BtnMrFolder1 As System.Windows.Forms.Button
    Friend WithEvents BtnOpenFolder As System.Windows.Forms.Button

#Region "Main Entry Point"
    ''' <summary>
    ''' Windows Forms dialogs shown with ShowDialog need the main thread in a single-threaded
    ''' apartment.
    ''' </summary>
    <STAThread()>
    Public Shared Sub Main(ByVal cmdArgs() As String)
        Try
            ' The helper is built before the load below. Its flag is True with no arguments or
            ' when the first argument begins with -MANUAL: for example "-manualoff" upper-cases to
            ' "-MANUALOFF", which passes StartsWith, while "-full" does not.
            _xmlHelp = New XmlHelper("EVVAZO")
            ' The mail settings are loaded before any window is used. A read failure is shown only
            ' where a window opens, not on the unattended -FULL and -TRAN runs.
            _config = _xmlHelp.LoadEncrypted(Application.LocalUserAppDataPath & "\data.dat", cmdArgs.Length = 0 OrElse UCase(cmdArgs(0)).StartsWith("-MANUAL"))

            If cmdArgs.Length > 0 Then  'run as console app

                ' Matching is case-insensitive through UCase but otherwise exact, so "-MANUAL2"
                ' falls to Case Else even though it passed the StartsWith test above.
                Select Case UCase(cmdArgs(0))
                    Case "-MANUAL"
                        ' The whole argument array, with the switch still at index 0, is handed
                        ' on; manualBackup returns only after its modal form closes, so
                        ' checkScheduleBackup runs afterwards.
                        manualBackup(cmdArgs)
                        checkScheduleBackup()
                        ' This reads the checkbox on the My.Forms default FormMain instance, a
                        ' separate object from the form manualBackup created and disposed; when it
                        ' is checked, the configuration is reloaded with the flag True.
                        If My.Forms.FormMain.CheckBoxEmail.CheckState = CheckState.Checked Then
                            FormMain._config = _xmlHelp.LoadEncrypted(Application.LocalUserAppDataPath & "\data.dat", True)
                        End If
                    Case "-MANUALOFF"
                        ' Must be set before manualBackup, which reads it while building the form.
                        _isManualOff = True
                        manualBackup(cmdArgs)
                        checkScheduleBackup()
                        If My.Forms.FormMain.CheckBoxEmail.CheckState = CheckState.Checked Then
                            FormMain._config = _xmlHelp.LoadEncrypted(Application.LocalUserAppDataPath & "\data.dat", True)
                        End If
                    ' -TRAN and -LOG are synonyms, and both run a transaction-log backup.
                    Case "-TRAN", "-LOG"
                        ' Reloaded with the flag False, the same value the initial load used for
                        ' these switches.
                        _config = _xmlHelp.LoadEncrypted(Application.LocalUserAppDataPath & "\data.dat", False)
                        PerformBackup(BackupConfig.BackupTypes.Transaction)
                    Case "-FULL"
                        _config = _xmlHelp.LoadEncrypted(Application.LocalUserAppDataPath & "\data.dat", False)
                        PerformBackup(BackupConfig.BackupTypes.Full)
                    Case Else
                        ' Any other switch only shows this notice; no backup runs and Main
                        ' returns.
                        MessageBox.Show("Only accepted command line parameters are -Log, -Tran, -Manual and -Full for backups!", "SQL Server Backup", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End Select
            Else ' run as GUI app

                System.Windows.Forms.Application.EnableVisualStyles()
                ' ShowDialog blocks until the user closes the form, after which Dispose releases
                ' it and its controls.
                With New FormMain
                    ' These four actions start disabled; nothing in Main enables them.
                    .buttonMBackup.Enabled = False
                    .ButtonSchedule.Enabled = False
                    .ButtonShrink.Enabled = False
                    .buttonOffline.Enabled = False

                    .ShowDialog()
                    .Dispose()
                End With

            End If
        Catch m As Exception
            ' The new exception copies the message and the caught exception's inner exception, not
            ' the caught exception itself, so its type and stack trace are not carried forward.
            Throw New Exception(m.Message, m.InnerException)
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Builds a form flagged as manual, lets setManualParams apply the command-line arguments, then
    ''' shows it modally and disposes it before returning to Main.
    ''' </summary>
    Private Shared Sub manualBackup(ByVal params() As String)
        Dim f = New FormMain
        f._isManual = True
        f.setManualParams(params)
        ' This assignment comes after setManualParams, so when _isManualOff is True the offline
        ' option is checked whatever the parameters selected before.
        If _isManualOff Then
            f.radioOffline.Checked = True
        End If
        f.ShowDialog()
        f.Dispose()
        f = Nothing
    End Sub

    ''' <summary>
    ''' Same sequence as manualBackup, but marks the form as not manual and applies the arguments
    ''' through setScheduleParams.
    ''' </summary>
    Private Shared Sub scheduleBackup(ByVal params() As String)
        Dim f = New FormMain
        f._isManual = False
        f.setScheduleParams(params)
        If _isManualOff Then
            f.radioOffline.Checked = True
        End If
        f.ShowDialog()
        f.Dispose()
        f = Nothing
    End Sub

End Class
