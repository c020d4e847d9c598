' The form edits the start time and repeat interval of one backup schedule row in SMSMast, either
' the full-backup row or the transaction-backup row. On load, getScheduleDS reads the row through
' the shared connection and setControls copies it into the pickers. On OK, plValidate rejects past
' start times, then post combines date and time, turns hours and minutes into a minute count, and
' updates the row. For transaction schedules, post first checks each database named in dbs and
' offers to switch any in simple recovery to full. The caller must set connection, strBKType and
' dbs before the form loads.
Imports DataAccess
Imports System.Data.SqlClient

Public Class FormSchedule
    Public connection As SqlConnection
    ''' <summary>
    ''' getScheduleDS picks its row from strBKType compared with "Full", while post picks its row
    ''' from txtBKType.Text compared with "transaction", so the caller must keep the two consistent.
    ''' </summary>
    Public strBKType, dbs As String

    Private Sub chkAdvSetting_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAdvSetting.CheckedChanged
        If chkAdvSetting.Checked Then
            Me.grpAdvSetting.Enabled = True
        Else
            Me.grpAdvSetting.Enabled = False
            ' Clearing both spinners makes post store an interval of 0 minutes whenever advanced
            ' settings are off.
            Me.NumericHour.Value = 0
            Me.NumericMins.Value = 0
        End If
    End Sub

    Private Sub buttonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonOK.Click
        If post() Then
            MessageBox.Show(Me.txtBKType.Text + " backup has been successfully scheduled..")
            Me.Close()
        Else
            MessageBox.Show("Schedule of " + Me.txtBKType.Text + " backup failed..")
            Me.dtStartDt.Focus()
        End If
    End Sub

    Private Function post() As Boolean
        post = False
        If plValidate() Then
            Dim StartDt As Date
            ' The date picker's hour, minute and second are subtracted to reach midnight of the
            ' chosen day (milliseconds stay), then the time picker's hour and minute are added; a
            ' date value at 14:22:10 with a time of 09:30 gives the same day at 09:30:00.
            Dim dtStartTM As Date = Me.dtStartDt.Value.AddHours(0 - Me.dtStartDt.Value.Hour).AddMinutes(0 - Me.dtStartDt.Value.Minute).AddSeconds(0 - Me.dtStartDt.Value.Second)
            dtStartTM = dtStartTM.AddHours(Me.dtStartTM.Value.Hour)
            dtStartTM = dtStartTM.AddMinutes(Me.dtStartTM.Value.Minute)
            StartDt = dtStartTM

            Dim mins As Integer
            ' For example, 2 hours and 15 minutes gives 135.
            mins = (CInt(Me.NumericHour.Value.ToString) * 60) + Integer.Parse(Me.NumericMins.Value.ToString)

            If connection.State = ConnectionState.Closed Then
                connection.Open()
            End If

            Dim dbCommand As New SqlCommand
            Try
                dbCommand.Connection = connection

                Dim strSQL As String = "update SMSMast set DtTime =@StartDt, StartTime=@StartDt, Mins=@Mins, LastExDt=@LastExDt where SMSMastID='#FULLBK'"
                ' The last character of dbs is dropped before splitting on commas, so a list such
                ' as "[a],[b]," yields "[a]" and "[b]".
                Dim dbList As String = dbs.Substring(0, dbs.Length - 1)
                Dim dbChk As String() = dbList.Split(","c)

                If Me.txtBKType.Text.ToLower = "transaction" Then
                    For Each s As String In dbChk
                        ' Strips one wrapping character from each end, turning "[a]" into "a".
                        s = s.Substring(1, s.Length - 2)
                        If checkDbRecovery(dbCommand, s).ToLower = "simple" Then
                            If MessageBox.Show(s & " Database is in Simple Recovery Mode !!! " & vbCrLf & "Transaction Log Backup can not be taken " & vbCrLf & "Set Recovery Mode as FULL ?", "Backup Scheduler", MessageBoxButtons.YesNo, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                                setDbRecovery(dbCommand, s)
                            End If
                        End If
                    Next
                    ' Only the text "transaction", in any case, selects the #TRANBK row; any other
                    ' text updates #FULLBK.
                    strSQL = "update SMSMast set DtTime =@StartDt, StartTime=@StartDt, Mins=@Mins, LastExDt=@LastExDt where SMSMastID='#TRANBK'"
                End If

                dbCommand.CommandText = strSQL
                dbCommand.Parameters.Clear()
                dbCommand.Parameters.AddWithValue("@StartDt", StartDt)
                dbCommand.Parameters.AddWithValue("@Mins", mins)
                ' The stored last run is set one minute before the first scheduled start.
                dbCommand.Parameters.AddWithValue("@LastExDt", StartDt.AddMinutes(-1))
                dbCommand.ExecuteNonQuery()
                post = True
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
            End Try
            connection.Close()
            dbCommand.Dispose()
        End If
    End Function

    Private Sub setControls()
        Dim dsSchedule As DataTable = getScheduleDS()
        If Not dsSchedule Is Nothing And dsSchedule.Rows.Count > 0 Then
            Dim dr As DataRow = dsSchedule.Rows(0)

            Me.dtStartDt.Value = dr.Item("StartTime")
            Me.dtStartTM.Value = dr.Item("StartTime")
            ' A positive stored minute count ticks advanced settings and enables its group; 135
            ' then shows as 2 hours and 15 minutes.
            If dr.Item("mins").ToString > 0 Then
                Me.chkAdvSetting.Checked = True
            Else
                Me.chkAdvSetting.Checked = False
            End If
            Me.NumericHour.Value = CInt(dr.Item("mins")) \ 60
            Me.NumericMins.Value = dr.Item("mins").ToString Mod 60
        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' A time equal to the current minute passes; each failure shows a message and focuses the
    ''' offending picker.
    ''' </summary>
    Private Function plValidate() As Boolean
        If Me.dtStartDt.Value.Date < Date.Now.Date Then
            MessageBox.Show("Invalid Start Date, Please set valid Date")
            Me.dtStartDt.Focus()
            plValidate = False
        ElseIf Me.dtStartDt.Value.Date = Date.Now.Date AndAlso Me.dtStartTM.Value.TimeOfDay < Date.Now.TimeOfDay Then
            MessageBox.Show("Invalid Schedule Time !!! Please set valid Time")
            Me.dtStartTM.Focus()
            plValidate = False
        Else
            plValidate = True
        End If
    End Function

    Public Function getScheduleDS() As DataTable
        Dim strBKType As String
        ' Any value other than "Full", including Nothing, maps to #TRANBK.
        If Me.strBKType = "Full" Then
            strBKType = "#FULLBK"
        Else
            strBKType = "#TRANBK"
        End If
        Dim dbObj As New DataAccess.DataBase
        Dim SQLstr As String = "Select SMSMastID, StartTime, StopTime, Mins from SMSMast where SMSMastID='" & strBKType & "'"
        getScheduleDS = dbObj.ExecuteDatatable(connection, CommandType.Text, SQLstr)
    End Function

    Private Sub FormSchedule_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        setControls()
    End Sub

    ''' <summary>
    ''' Returns the recovery model upper-cased, or an empty string when dbName is empty, the query
    ''' fails or returns null. It reuses the caller's command and replaces its text and parameters,
    ''' so post must reset both afterwards.
    ''' </summary>
    Private Shared Function checkDbRecovery(ByVal command As SqlCommand, ByVal dbName As String) As String
        Dim ret As Object = Nothing

        If Not String.IsNullOrEmpty(dbName) Then
            Try
                command.CommandText = "SELECT DATABASEPROPERTYEX(@dbName, 'Recovery')"
                command.Parameters.Clear()
                command.Parameters.AddWithValue("@dbName", dbName)
                ret = command.ExecuteScalar()
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
            End Try
        End If
        Return Convert.ToString(ret).ToUpper
    End Function

    Private Shared Sub setDbRecovery(ByVal command As SqlCommand, ByVal dbName As String)
        If Not String.IsNullOrEmpty(dbName) Then
            Try
                ' Closing brackets are doubled so the name stays one bracketed identifier. Errors
                ' are only shown, so post still goes on to save the schedule.
                command.CommandText = "alter database [" & dbName.Replace("]", "]]") & "] set recovery FULL"
                command.Parameters.Clear()
                command.ExecuteNonQuery()
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
            End Try
        End If
    End Sub

End Class
