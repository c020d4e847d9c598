Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Mail
Imports System.Web
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography

''' <summary>
''' Backs a SQL Server backup tool. It keeps its settings as ConfigSub rows keyed by ConfigMastId
''' and ConfigCode with the value in AnyValue: '#CM660' holds schedule settings, '#CM761' holds
''' manual settings and '#CM673' holds secondary-server settings. The load functions map these rows
''' into a BackupConfig, and the update subs write them back under the same codes 1 to 8. Other
''' members query msdb and catalog views, send notification mail, restore log backups with SMO and
''' report the last backup date to a remote page. Most database methods open their own connection,
''' show a message box on failure and return an empty or default value instead of throwing.
''' </summary>
Module Utilities
    ''' <summary>
    ''' Method used to send email, Configuration object is passed 
    ''' </summary>
    Public Function SendEmail(ByVal messageStr As String, ByVal config As Configuration) As String
        ' Sends one HTML mail built from the Configuration object and returns an empty string on
        ' success or the exception message on failure. Only the Send call is inside the Try, so a
        ' malformed ToEmailAddress or FromEmailAddress throws from the MailAddress constructors to
        ' the caller.
        Dim smtp As New SmtpClient
        Dim toAddress As New MailAddress(config.ToEmailAddress)
        Dim carbonCopy As MailAddress
        Dim fromAddress As New MailAddress(config.FromEmailAddress)
        Dim eventMsg As New MailMessage(fromAddress, toAddress)
        eventMsg.IsBodyHtml = True
        ' Line breaks become <br> because IsBodyHtml is set, so "Done" & vbNewLine & "OK" is sent
        ' as "Done<br>OK". Only the CR LF pair is replaced; a lone LF stays as it is.
        messageStr = Replace(messageStr, vbNewLine, "<br>")
        eventMsg.Body = messageStr
        ' The copy recipient is optional: an empty CopyToEmailAddress adds no CC.
        If config.CopyToEmailAddress <> "" Then
            carbonCopy = New MailAddress(config.CopyToEmailAddress)
            eventMsg.CC.Add(carbonCopy)
        End If
        eventMsg.BodyEncoding = System.Text.Encoding.UTF8
        ' The subject carries the local send time in the current culture's default date format.
        eventMsg.Subject = "SQL Server Backup Notification at " & DateTime.Now.ToString
        eventMsg.SubjectEncoding = System.Text.Encoding.UTF8
        ' The port is only overridden when SMTPPort differs from Nothing, the default value of its
        ' type; otherwise SmtpClient keeps its own default port.
        If config.SMTPPort <> Nothing Then
            smtp.Port = config.SMTPPort
        End If
        Dim loginInfo As New NetworkCredential(config.EmailLogin, config.EmailPassword)
        smtp.Host = config.SmtpHost
        ' The login below is set as the credentials, which take the place of default credentials
        ' (Mono's SmtpClient refuses UseDefaultCredentials = True).
        smtp.Credentials = loginInfo
        smtp.EnableSsl = config.EnableSSL
        Try
            smtp.Send(eventMsg)
            SendEmail = ""
        Catch ex As Exception
            SendEmail = ex.Message
        End Try
    End Function
#Region "New Function"

    ''' <summary>
    ''' Uses the same message layout as SendEmail, but the SMTP settings come from key/value rows in
    ''' the first table of configDS, where ConfigCode names the setting and AnyValue holds it (the
    ''' shape fillConfigSub returns). Codes are matched case-insensitively and every row is tested
    ''' against every code, so when a code appears twice the later row wins; unknown codes are
    ''' ignored.
    ''' </summary>
    Public Function SendEmailAlert(ByVal messageStr As String, ByVal configDS As DataSet) As String
        Dim smtp As New SmtpClient
        Dim sUID As String
        Dim sPWD As String
        Dim sSenderID As String
        Dim sToVal As String
        Dim sName As String
        Dim sCCVal As String
        ' With no table or no rows nothing is set and sToVal stays Nothing, so the MailAddress
        ' constructor below throws outside the Try and the caller gets an exception rather than a
        ' returned message.
        If configDS.Tables.Count > 0 AndAlso configDS.Tables(0).Rows.Count() > 0 Then

            For Each row As DataRow In configDS.Tables(0).Rows
                If row("ConfigCode").ToString().ToUpper() = "HOST" Then
                    smtp.Host = row("AnyValue").ToString().ToLower()
                End If
                If row("ConfigCode").ToString().ToUpper() = "SSL" Then
                    ' SSL is on only when AnyValue is exactly the text "1.000"; values such as "1"
                    ' or "True" leave EnableSsl False.
                    smtp.EnableSsl = IIf(row("AnyValue").ToString() = "1.000", True, False)
                End If
                If row("ConfigCode").ToString().ToUpper() = "UID" Then
                    sUID = row("AnyValue").ToString()
                End If
                If row("ConfigCode").ToString().ToUpper() = "PWD" Then
                    ' The stored password is in the tilde-separated number form that getDecodePwd
                    ' turns back into text.
                    sPWD = getDecodePwd(row("AnyValue").ToString())
                End If

                If row("ConfigCode").ToString().ToUpper() = "SENDERID" Then
                    sSenderID = row("AnyValue").ToString()
                End If

                If row("ConfigCode").ToString().ToUpper() = "TOVAL" Then
                    sToVal = row("AnyValue").ToString()
                End If

                If row("ConfigCode").ToString().ToUpper() = "NAME" Then
                    sName = row("AnyValue").ToString()
                End If

                If row("ConfigCode").ToString().ToUpper() = "PORT" Then
                    ' Integer.Parse throws on an empty or non-numeric PORT value, and this loop is
                    ' outside any Try, so the exception reaches the caller.
                    smtp.Port = Integer.Parse(row("AnyValue").ToString())
                End If

                If row("ConfigCode").ToString().ToUpper() = "CCVAL" Then
                    sCCVal = row("AnyValue").ToString()
                End If

            Next row
        End If
        Dim toAddress As New MailAddress(sToVal)

        Dim carbonCopy As MailAddress
        ' The NAME row, when present, becomes the display name shown for the sender address.
        Dim fromAddress As New MailAddress(sSenderID, sName)
        Dim eventMsg As New MailMessage(fromAddress, toAddress)
        eventMsg.IsBodyHtml = True
        messageStr = Replace(messageStr, vbNewLine, "<br>")
        eventMsg.Body = messageStr
        ' Unlike SendEmail, a whitespace-only CC value is also treated as absent.
        If Not String.IsNullOrWhiteSpace(sCCVal) Then
            carbonCopy = New MailAddress(sCCVal)
            eventMsg.CC.Add(carbonCopy)
        End If
        eventMsg.BodyEncoding = System.Text.Encoding.UTF8
        eventMsg.Subject = "SQL Server Backup Notification at " & DateTime.Now.ToString
        eventMsg.SubjectEncoding = System.Text.Encoding.UTF8

        ' Without a PORT row SmtpClient keeps its default port, and missing UID or PWD rows leave
        ' those credential parts as Nothing.
        Dim loginInfo As New NetworkCredential(sUID, sPWD)
        ' As in SendEmail, the login is the credentials.
        smtp.Credentials = loginInfo
        Try
            smtp.Send(eventMsg)
            SendEmailAlert = ""
        Catch ex As Exception
            SendEmailAlert = ex.Message
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Returns True when the active ConfigMast row with this ID has a non-zero NumValue, which
    ''' RestoreServerDB uses as an on/off switch for '#CM673'. A NULL NumValue becomes 0 through
    ''' ISNULL, and a missing row makes ExecuteScalar return Nothing, which also converts to 0.
    ''' Either case, or a query error after its message box, yields False.
    ''' </summary>
    Public Function getConfigNByID(ByVal conString As String, configID As String) As Boolean
        Dim cnt As Integer

        Try
            Dim sqlConnection1 As SqlConnection = New SqlConnection(conString)
            Dim cmd1 As SqlCommand = New SqlCommand()

            cmd1.CommandText = " select ISNULL(ConfigMast.NumValue,0) AS NumValue" & _
                               " from ConfigMast" & _
                               " where ConfigMast.R=0 and ConfigMast.T=0 and ConfigMast.ConfigMastID=@configID "
            ' A Nothing ID is sent as an empty string so the parameter always carries a value.
            cmd1.Parameters.AddWithValue("@configID", If(configID, String.Empty))
            cmd1.Connection = sqlConnection1
            sqlConnection1.Open()
            cnt = cmd1.ExecuteScalar


        Catch ex As Exception
            MessageBox.Show("ConString-" & conString & "-" & ex.ToString)
        End Try

        If cnt = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Method used to get last back up status 
    ''' </summary>
    ''' <returns>string</returns>
    Public Function getLastBackupStatus(ByVal conString As String, ByVal strDBS As String, ByVal bkType As String) As String
        Dim strStatus As String = String.Empty
        ' msdb.dbo.backupset marks full database backups with type 'D' and log backups with 'L'.
        ' Any bkType other than "FULL" (in any case) is treated as a log backup.
        Dim bkChar As String = "L"
        If bkType.ToUpper = "FULL" Then
            bkChar = "D"
        End If
        Try
            ' Brackets are stripped because names may arrive quoted, as "[Sales]", while backupset
            ' stores the bare "Sales".
            strDBS = strDBS.Replace("[", "")
            strDBS = strDBS.Replace("]", "")
            Dim sqlConnection1 As SqlConnection = New SqlConnection(conString)
            sqlConnection1.Open()
            Dim cmd1 As SqlCommand = New SqlCommand
            cmd1.Connection = sqlConnection1
            ' Finish dates are sorted newest first, so TOP 1 is the latest backup of that type;
            ' the DateTime result becomes text through assignment to the String variable.
            cmd1.CommandText = " SELECT top 1 backup_finish_date AS Last_bkupdt from msdb.dbo.backupset" & _
                                     " WHERE type = '" & bkChar & "' and database_name=@dbName order by backup_finish_date desc"
            cmd1.Parameters.AddWithValue("@dbName", strDBS)
            strStatus = cmd1.ExecuteScalar

        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
        ' No matching backup, where ExecuteScalar returns Nothing, and a failed query both end
        ' here with the text "None !".
        If String.IsNullOrEmpty(strStatus) Then
            strStatus = "None !"
        End If
        Return strStatus
    End Function
    ''' <summary>
    ''' Method used to get config sub table data from database 
    ''' Values are stored in Dataset
    ''' </summary>
    ''' <returns>Dataset with config values</returns>
    Public Function fillConfigSub(ByVal conString As String, configMastID As String) As DataSet
        ' Returns the active (R=0, T=0) ConfigSub rows of one ConfigMast ID, ordered by
        ' printorder, in a table named "UserConfig" at index 0. RestoreServerDB reads its
        ' ConfigCode and AnyValue columns. After an error the DataSet comes back with no tables.
        Dim fillUserConfig As New DataSet
        Try
            Dim sqlConnection As New SqlConnection(conString)
            Dim cmd As New SqlCommand
            cmd.Connection = sqlConnection
            cmd.CommandText = "select * from ConfigSub where R=0 and T=0 and ConfigmastID = @configMastID order by printorder"
            cmd.Parameters.AddWithValue("@configMastID", If(configMastID, String.Empty))
            Dim da As New SqlDataAdapter
            da.SelectCommand = cmd
            sqlConnection.Open()
            da.Fill(fillUserConfig, "UserConfig")
            sqlConnection.Close()
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
        Return fillUserConfig
    End Function
    ''' <summary>
    ''' Turns a stored password of the form "n~n~...~" back into text. It splits on '~', walks the
    ''' pieces from last to first, adds 5 to each number and takes the sum as one ASCII byte. For
    ''' example, "67~66~" splits into "67", "66" and "", and the empty piece is skipped. Then
    ''' 66+5=71 gives "G" and 67+5=72 gives "H", so the result is "GH".
    ''' </summary>
    Public Function getDecodePwd(strPwd As String) As String
        Dim returnValue As String = String.Empty

        Dim arrPwd As String() = strPwd.Split("~"c)
        For idx As Integer = arrPwd.Length - 1 To 0 Step -1
            If Not String.IsNullOrEmpty(arrPwd(idx)) And arrPwd(idx) <> "~" Then
                ' A non-numeric piece throws FormatException and a sum above 255 makes Byte.Parse
                ' throw OverflowException, and neither is caught here. Sums from 128 to 255 decode
                ' to '?' under the ASCII encoding.
                Dim temp As Integer = (Integer.Parse(arrPwd(idx))) + 5
                Dim asciiCode As Byte() = New Byte(0) {Byte.Parse(temp.ToString)}
                returnValue = (returnValue & System.Text.Encoding.ASCII.GetString(asciiCode))
            End If
        Next

        Return returnValue
    End Function

    ''' <summary>
    ''' Picks a local backup folder, creates its "Manual" or "Schedule" subfolder and returns the
    ''' path. It prefers D:\Backup, then the first ready fixed drive whose name does not start with
    ''' "C", then Backup under the user's Documents folder. Any exception is swallowed and the path
    ''' built so far is returned.
    ''' </summary>
    Public Function getDefaultBackupPath(backuptype As String, srcServer As String) As String

        ' VB string literals have no escape sequences, so this value holds doubled backslashes
        ' literally; Windows treats the repeated separators as one.
        Dim bakPath As String = "D:\\Backup\\"
        Try
            'If default is not an existing directory then move ahead
            If Not My.Computer.FileSystem.DirectoryExists(bakPath) Then
                'get the available drives
                Dim result As IO.DriveInfo() = IO.DriveInfo.GetDrives()
                Dim driveFound As Boolean = False
                For Each sInfo As IO.DriveInfo In result
                    'choose the first ready fixed disk for backup 
                    'do not choose C/c drive 
                    If sInfo.DriveType = IO.DriveType.Fixed And sInfo.IsReady = True And Not sInfo.Name.StartsWith("C") Then
                        bakPath = sInfo.Name & "Backup\"
                        driveFound = True
                        Exit For
                    End If
                Next
                'In case of single disk then backup to mydocuments
                'Or if no other disk available then backup on C drive under Documents folder 
                If Not driveFound Then
                    bakPath = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\Backup\\"
                End If
            End If
            ' Any backuptype other than "manual" (in any case) goes to the Schedule subfolder, for
            ' example "D:\\Backup\\Schedule".
            If backuptype.ToLower() = "manual" Then
                bakPath = bakPath + "Manual"
            Else
                bakPath = bakPath + "Schedule"
            End If
            ' The folder is created on the local path, before any UNC rewrite below.
            If IO.Directory.Exists(bakPath) = False Then
                IO.Directory.CreateDirectory(bakPath)
            End If
            ''************************check server******************
            If srcServer.ToLower().Contains("\") And Not srcServer.ToLower().Contains(Environment.MachineName.ToLower()) Then
                Dim arrSr As String() = srcServer.Split("\"c)
                bakPath = "\\" & arrSr(0) & "\" & bakPath
                bakPath = bakPath.Replace(":", "")
            End If
        Catch ex As Exception

        End Try

        Return bakPath
    End Function
    ''' <summary>
    ''' Returns active company rows joined to their LocSec location, with PhoneNo defaulting to
    ''' 'NA'; updateBackupStatusInWCF reads its first row. The filled DataSet is returned from
    ''' inside the Using, and the empty myData is only returned after an error.
    ''' </summary>
    Public Function getCompanyDetail(ByVal conString As String) As DataSet

        Dim myData As New DataSet
        Try
            Using dbConnection As New SqlConnection(conString)
                Dim myAdapter As New SqlDataAdapter()
                Dim sql As String = " select Company.PhId, Company.AisCustomerId, Company.LocID, CompanyName, LocSec.Name, isnull(LocSec.PhoneNo,'NA') as PhoneNo from Company inner join LocSec on Company.LocId= LocSec.LocSecId where Company.R=0 and Company.T=0"
                myAdapter.SelectCommand = New SqlCommand(sql, dbConnection)
                Dim myCommandBuilder As New SqlCommandBuilder(myAdapter)
                dbConnection.Open()
                Dim custDS As New DataSet()
                myAdapter.Fill(custDS)
                Return custDS
            End Using


        Catch ex As Exception
            MessageBox.Show("ConString :" & conString & "Error : " & ex.ToString)
        End Try
        Return myData
    End Function
    ''' <summary>
    ''' Returns every active schedule setting row ('#CM660'); loadScheduleBackupSettings runs the
    ''' same query itself. After an error the DataSet is empty.
    ''' </summary>
    Public Function getBackupSettings(ByVal conString As String) As DataSet
        Dim myData As New DataSet
        Try
            Using dbConnection As New SqlConnection(conString)
                Dim myAdapter As New SqlDataAdapter()
                Dim sql As String = " select * from ConfigSub where ConfigSub.ConfigMastId='#CM660' and ConfigSub.R=0 and ConfigSub.T=0"
                myAdapter.SelectCommand = New SqlCommand(sql, dbConnection)
                Dim myCommandBuilder As New SqlCommandBuilder(myAdapter)
                dbConnection.Open()
                Dim custDS As New DataSet()
                myAdapter.Fill(custDS)
                Return custDS
            End Using


        Catch ex As Exception
            MessageBox.Show("ConString :" & conString & "Error : " & ex.ToString)
        End Try
        Return myData
    End Function
    ''' <summary>
    ''' Method to load schedule backup settings from database into object
    ''' </summary>
    Public Function loadScheduleBackupSettings(ByVal conStr As String, currentConfig As BackupConfig) As BackupConfig
        ' Builds a new BackupConfig for scheduled backups from the active '#CM660' rows. It copies
        ' server, login, password, ConnectDB and BackupType from currentConfig and forces SQL
        ' login and no checksum. The ConfigCode values map to settings as follows: 1 is the
        ' folder, 2 and 3 are mirror folders, 4 is compression, 5 is verify, 6 is the database
        ' list, 7 is the delete mode and 8 is the delete threshold. These are the codes
        ' updateScheduleSettings writes.
        Dim scheduleconfig As New BackupConfig
        Dim myData As New DataSet
        Try
            Using dbConnection As New SqlConnection(conStr)
                Dim myAdapter As New SqlDataAdapter()
                Dim sql As String = " select * from ConfigSub where ConfigSub.ConfigMastId='#CM660' and ConfigSub.R=0 and ConfigSub.T=0"
                myAdapter.SelectCommand = New SqlCommand(sql, dbConnection)
                Dim myCommandBuilder As New SqlCommandBuilder(myAdapter)
                dbConnection.Open()
                myAdapter.Fill(myData)
            End Using

        Catch ex As Exception
            MessageBox.Show("ConString :" & conStr & "Error : " & ex.ToString)
        End Try
        ' With no rows, including after a load error, the result is a fresh BackupConfig without
        ' the source server settings copied from currentConfig.
        If myData.Tables.Count > 0 AndAlso myData.Tables(0).Rows.Count() > 0 Then
            scheduleconfig.SourceServer = currentConfig.SourceServer
            scheduleconfig.SourceLogin = currentConfig.SourceLogin
            scheduleconfig.SourcePassword = currentConfig.SourcePassword
            scheduleconfig.ConnectDB = currentConfig.ConnectDB
            scheduleconfig.SourceLoginSecure = False
            scheduleconfig.BackupType = currentConfig.BackupType
            scheduleconfig.CheckSum = False
            For Each row As DataRow In myData.Tables(0).Rows
                If row("ConfigCode").ToString() = "1" Then      '1 is config code for folder
                    'Folder found save to backupconfig object
                    If currentConfig.BackupType = BackupConfig.BackupTypes.Full Then
                        ' A folder stored ending in "manual" (in any case) is redirected:
                        ' "E:\Backup\Manual" becomes "E:\Backup\Manual\\..\\Schedule\\Full", which
                        ' is E:\Backup\Schedule\Full, and createDirectory creates it. Other
                        ' folders are used as stored.
                        If row("AnyValue").ToString().ToLower().EndsWith("manual") Then
                            scheduleconfig.Folder = createDirectory((row("AnyValue").ToString() & "\\..\\Schedule\\Full"))
                        Else
                            scheduleconfig.Folder = createDirectory((row("AnyValue").ToString()))
                        End If
                    Else
                        ' For non-full backups, a folder ending in "manual" gets "\\..\\Full"
                        ' instead, so "E:\Backup\Manual" resolves to E:\Backup\Full.
                        If row("AnyValue").ToString().ToLower().EndsWith("manual") Then
                            scheduleconfig.Folder = createDirectory((row("AnyValue").ToString() & "\\..\\Full"))
                        Else
                            scheduleconfig.Folder = createDirectory((row("AnyValue").ToString()))
                        End If
                    End If
                ElseIf row("ConfigCode").ToString() = "2" Then
                    If currentConfig.BackupType = BackupConfig.BackupTypes.Full Then
                        If row("AnyValue").ToString().ToLower().EndsWith("manual") Then
                            scheduleconfig.MirrorFolder = createDirectory(row("AnyValue").ToString() & "\\..\\Schedule\\Full")
                        Else
                            scheduleconfig.MirrorFolder = createDirectory((row("AnyValue").ToString()))
                        End If
                    Else
                        If row("AnyValue").ToString().ToLower().EndsWith("manual") Then
                            scheduleconfig.MirrorFolder = createDirectory(row("AnyValue").ToString() & "\\..\\Full")
                        Else
                            scheduleconfig.MirrorFolder = createDirectory((row("AnyValue").ToString()))
                        End If
                    End If
                ElseIf row("ConfigCode").ToString() = "3" Then
                    'MirrorFolder1 found save to backupconfig object
                    If currentConfig.BackupType = BackupConfig.BackupTypes.Full Then
                        If row("AnyValue").ToString().ToLower().EndsWith("manual") Then
                            scheduleconfig.MirrorFolder1 = createDirectory(row("AnyValue").ToString() & "\\..\\Schedule\\Full")
                        Else
                            scheduleconfig.MirrorFolder1 = createDirectory((row("AnyValue").ToString()))
                        End If
                    Else
                        If row("AnyValue").ToString().ToLower().EndsWith("manual") Then
                            scheduleconfig.MirrorFolder1 = createDirectory(row("AnyValue").ToString() & "\\..\\Full")
                        Else
                            scheduleconfig.MirrorFolder1 = createDirectory(row("AnyValue").ToString())
                        End If
                    End If
                ElseIf row("ConfigCode").ToString() = "4" Then
                    ' Only the exact text "1" turns compression on; updateScheduleSettings always
                    ' stores "1".
                    If row("AnyValue").ToString() = "1" Then
                        scheduleconfig.CompressBackup = True
                    Else
                        scheduleconfig.CompressBackup = False
                    End If
                ElseIf row("ConfigCode").ToString() = "5" Then
                    ' Verify ends up False whatever value is stored.
                    scheduleconfig.Verify = False
                ElseIf row("ConfigCode").ToString() = "6" Then
                    ' The list is split on commas without trimming or dropping empties. "A,B" adds
                    ' "A" and "B", "A, B" adds "A" and " B", and an empty value adds one empty
                    ' name.
                    Dim arr As String() = row("AnyValue").ToString.Split(","c)
                    For Each s As String In arr
                        scheduleconfig.Databases.Add(s)
                    Next
                ElseIf row("ConfigCode").ToString() = "7" Then
                    ' '0' selects age-based deletion (Days); any other value selects count-based
                    ' deletion (Files).
                    If row("AnyValue").ToString() = "0" Then
                        scheduleconfig.BackupDeleteType = BackupConfig.deleteTypes.Days
                    Else
                        scheduleconfig.BackupDeleteType = BackupConfig.deleteTypes.Files
                    End If
                ElseIf row("ConfigCode").ToString() = "8" Then
                    ' Full backups take the stored threshold, and a non-numeric value throws
                    ' outside the Try; every other backup type uses a fixed 200.
                    If currentConfig.BackupType = BackupConfig.BackupTypes.Full Then
                        scheduleconfig.DeleteAfter = Integer.Parse(row("AnyValue").ToString())
                    Else
                        scheduleconfig.DeleteAfter = 200
                    End If

                End If
            Next
        End If

        Return scheduleconfig
    End Function
    ''' <summary>
    ''' method to load manual back up settings from database into object
    ''' </summary>
    Public Function loadManualBackupSettings(conStr As String) As BackupConfig
        ' Maps the '#CM761' rows the same way as loadScheduleBackupSettings, with three
        ' differences. Folders are used exactly as stored, no source server fields are copied, and
        ' DeleteAfter is parsed for every backup type. Returns a default BackupConfig when no rows
        ' load.
        Dim manualconfig As New BackupConfig
        Dim manualData As New DataSet
        Try
            Using dbConnection As New SqlConnection(conStr)
                Dim myAdapter As New SqlDataAdapter()
                Dim sql As String = " select * from ConfigSub where ConfigSub.ConfigMastId='#CM761' and ConfigSub.R=0 and ConfigSub.T=0"
                myAdapter.SelectCommand = New SqlCommand(sql, dbConnection)
                Dim myCommandBuilder As New SqlCommandBuilder(myAdapter)
                dbConnection.Open()
                myAdapter.Fill(manualData)
            End Using

        Catch ex As Exception
            MessageBox.Show("ConString :" & conStr & "Error : " & ex.ToString)
        End Try
        If manualData.Tables.Count > 0 AndAlso manualData.Tables(0).Rows.Count() > 0 Then
            For Each row As DataRow In manualData.Tables(0).Rows
                If row("ConfigCode").ToString() = "1" Then      '1 is config code for folder
                    'Folder found save to backupconfig object
                    manualconfig.Folder = createDirectory((row("AnyValue").ToString()))
                ElseIf row("ConfigCode").ToString() = "2" Then
                    manualconfig.MirrorFolder = createDirectory((row("AnyValue").ToString()))
                ElseIf row("ConfigCode").ToString() = "3" Then
                    manualconfig.MirrorFolder1 = createDirectory((row("AnyValue").ToString()))
                ElseIf row("ConfigCode").ToString() = "4" Then
                    If row("AnyValue").ToString() = "1" Then
                        manualconfig.CompressBackup = True
                    Else
                        manualconfig.CompressBackup = False
                    End If
                ElseIf row("ConfigCode").ToString() = "5" Then
                    manualconfig.Verify = False
                ElseIf row("ConfigCode").ToString() = "6" Then
                    Dim arr As String() = row("AnyValue").ToString.Split(","c)
                    For Each s As String In arr
                        manualconfig.Databases.Add(s)
                    Next
                ElseIf row("ConfigCode").ToString() = "7" Then
                    If row("AnyValue").ToString() = "0" Then
                        manualconfig.BackupDeleteType = BackupConfig.deleteTypes.Days
                    Else
                        manualconfig.BackupDeleteType = BackupConfig.deleteTypes.Files
                    End If
                ElseIf row("ConfigCode").ToString() = "8" Then
                    ' Integer.Parse throws on a non-numeric code 8 value, and this part is outside
                    ' the Try.
                    manualconfig.DeleteAfter = Integer.Parse(row("AnyValue").ToString())
                End If
            Next
        End If

        Return manualconfig
    End Function

    ''' <summary>
    ''' Method used to get reuired company details & update in wcf
    ''' </summary>
    Public Function updateBackupStatusInWCF(ByVal conString As String, ByVal lastBkDt As String) As String
        ' Reports the company and last backup date to a remote page and returns the string found
        ' in its reply. It returns "0" when no internet host answers, there is no company row, the
        ' status is not OK, or the reply has no parsable string.
        Dim wcfValue As String = "0"

        If isConnectionAvailable() Then
            Dim dtcomp As DataSet = getCompanyDetail(conString)
            If dtcomp.Tables.Count > 0 AndAlso dtcomp.Tables(0).Rows.Count > 0 Then
                Dim compRow As DataRow = dtcomp.Tables(0).Rows(0)
                Dim qryStr As String = String.Empty
                ' The query string has six '~'-separated fields: PhId, AisCustomerId encrypted by
                ' encryptText, location name, company name, phone and lastBkDt. A '~' inside any
                ' field would shift the fields the receiver sees.
                qryStr = String.Format("{0}~{1}~{2}~{3}~{4}~{5}", compRow("PhId").ToString(), encryptText(compRow("AisCustomerId").ToString(), "SHARED_SECRET_PLACEHOLDER"), compRow("Name").ToString(), compRow("CompanyName").ToString(), compRow("PhoneNo").ToString(), lastBkDt)
                ' URL-encoding keeps the '~' separators and base64 characters such as '+' and '/'
                ' intact inside the single QueryStr parameter.
                qryStr = HttpUtility.UrlEncode(qryStr)
                Dim reqStr As String = "http://www.vendor.example/wcf/BackupUrl/Default.aspx?QueryStr=" & qryStr
                Dim req As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(reqStr), System.Net.HttpWebRequest)
                ' GetResponse throws a WebException for error statuses and network failures;
                ' nothing here catches it, so it reaches the caller.
                Dim response As System.Net.HttpWebResponse = CType(req.GetResponse(), System.Net.HttpWebResponse)
                If response.StatusCode = HttpStatusCode.OK Then
                    ' The first request is used only for its status and ContentLength. The body is
                    ' read from a second request to the same URL through WebClient, into a buffer
                    ' sized from the first response's length.
                    Dim length As Long = response.ContentLength
                    Using client As New WebClient()
                        Using stream As IO.Stream = client.OpenRead(New Uri(reqStr))
                            Dim bytesRead As Integer = 0
                            Dim buffer(length - 1) As Byte
                            ' InlineAssignHelper stores the count in bytesRead and returns it, so
                            ' the loop ends when Read returns 0 at the end of the stream.
                            While (InlineAssignHelper(bytesRead, stream.Read(buffer, 0, buffer.Length))) > 0
                                Try

                                    ' Each chunk is parsed from its own start, and a chunk that
                                    ' fails to parse is ignored while the loop reads on.
                                    Dim tempstr As New IO.MemoryStream
                                    tempstr.Write(buffer, 0, buffer.Length)
                                    tempstr.Seek(0, IO.SeekOrigin.Begin)
                                    'The response holds one serialized string: stream header, string record, message end
                                    Using bReader As New IO.BinaryReader(tempstr)
                                        ' The expected layout is a single string in .NET binary
                                        ' serialization format. Record type 0 is the stream
                                        ' header, followed by 16 bytes (four Int32 fields). Record
                                        ' type 6 is a string object, followed by its Int32 object
                                        ' id and then the text with a 7-bit encoded length prefix,
                                        ' the same prefix BinaryReader.ReadString reads. Any other
                                        ' leading byte leaves wcfValue unchanged.
                                        If bReader.ReadByte() = 0 Then
                                            bReader.ReadBytes(16)
                                            If bReader.ReadByte() = 6 Then
                                                bReader.ReadInt32()
                                                wcfValue = bReader.ReadString()
                                            End If
                                        End If
                                    End Using

                                Catch ex As Exception

                                End Try

                            End While
                        End Using
                    End Using
                End If
                response.Close()
            End If
        End If

        Return wcfValue
    End Function

    ''' <summary>
    ''' Encrypts plainText with Rijndael and returns base64. Key and IV come from one
    ''' Rfc2898DeriveBytes stream over the secret and fixed salt, key first: with the default
    ''' 256-bit key and 128-bit block, the first 256/8 = 32 bytes are the key and the next 128/8 =
    ''' 16 the IV. The receiver must derive them in the same order with the same secret, salt and
    ''' default iteration count, and equal inputs always give equal output.
    ''' </summary>
    Friend Function encryptText(ByVal plainText As String, _
    ByVal sharedSecret As String) As String
        Dim saltValue As Byte() = System.Text.Encoding.ASCII.GetBytes("SALT_PLACEHOLDER")
        Dim encText As String = Nothing
        Dim rm As RijndaelManaged = Nothing
        Try
            Dim key As New Rfc2898DeriveBytes(sharedSecret, _
             saltValue)
            rm = New RijndaelManaged
            rm.Key = key.GetBytes(CInt(rm.KeySize / 8))
            rm.IV = key.GetBytes(CInt(rm.BlockSize / 8))
            Dim te As ICryptoTransform = rm.CreateEncryptor( _
             rm.Key, rm.IV)
            Using ms As New IO.MemoryStream
                Using cs As New _
                 CryptoStream(ms, te, CryptoStreamMode.Write)
                    ' Disposing the StreamWriter flushes the UTF-8 text and closes the
                    ' CryptoStream, which writes the final padded block. ms.ToArray must come
                    ' after that, or the last block would be missing.
                    Using sw As New IO.StreamWriter(cs)
                        sw.Write(plainText)
                    End Using
                End Using
                encText = Convert.ToBase64String(ms.ToArray)
            End Using
        Finally
            ' Clear wipes the key material from the Rijndael object even when encryption throws.
            If rm IsNot Nothing Then
                rm.Clear()
            End If
        End Try
        Return encText
    End Function

    ''' <summary>
    ''' Pings two public hosts with a 100 ms timeout each and reports True if at least one replies.
    ''' The flag is recomputed from failedCount after each ping, so after the loop it is False only
    ''' when both failed. For example, success then failure gives 1 failure of 2, which is True.
    ''' </summary>
    Private Function isConnectionAvailable() As Boolean
        'Ping google or someother site and 
        Dim isConAvailable As Boolean = False
        Dim PingLst As String() = New String() {"www.google.com", "www.bing.com"}
        Dim Ping As New Ping
        Dim failedCount As Integer = 0
        Try
            For ctr As Integer = 0 To PingLst.Length - 1
                Dim pingReply As System.Net.NetworkInformation.PingReply = Ping.Send(PingLst(ctr), 100)
                If pingReply.Status <> IPStatus.Success Then
                    failedCount = failedCount + 1
                End If
                If failedCount = PingLst.Length Then
                    'error on all ping tries. Can't access internet
                    isConAvailable = False
                Else
                    isConAvailable = True
                End If

            Next

        Catch ex As Exception
            ' Any exception, such as a host name that cannot be resolved, makes the result False
            ' even if an earlier ping succeeded.
            isConAvailable = False
        End Try
        Return isConAvailable
    End Function
    ''' <summary>
    ''' Method to get last WCF notify dated from ConfigSub Table
    ''' ConfigSubID  = '#CFSB_2_13_#H'
    ''' </summary>
    ''' <returns>String</returns>
    Public Function getLastWcfNotifyDt(ByVal conString As String) As String
        ' Reads AnyValue of the single ConfigSub row '#CFSB_2_13_#H', which updateLastWcfNotifyDt
        ' writes. After an error it returns an empty string.
        Dim strDt As String = String.Empty

        Try
            Dim sqlConnection1 As SqlConnection = New SqlConnection(conString)
            Dim cmd1 As SqlCommand = New SqlCommand()
            sqlConnection1.Open()
            cmd1.Connection = sqlConnection1
            cmd1.CommandText = " SELECT top 1 AnyValue from ConfigSub WHERE ConfigSubId='#CFSB_2_13_#H'"
            strDt = CStr(cmd1.ExecuteScalar)
        Catch ex As Exception
            MessageBox.Show("ConString :" & conString & "Error : " & ex.ToString)
        End Try

        Return strDt
    End Function
    ''' <summary>
    ''' Method to update current dated in table for last WCF notification date
    ''' </summary>
    ''' <returns>String</returns>
    Public Function updateLastWcfNotifyDt(ByVal conString As String, ByVal strLogBkDt As String) As String
        ' One parameter feeds both AnyValue and DtValue of the '#CFSB_2_13_#H' row. Returns the
        ' affected row count as text, for example "1", or an empty string after an error.
        Dim strUpd As String = String.Empty
        Try
            Dim sqlConnection1 As SqlConnection = New SqlConnection(conString)
            sqlConnection1.Open()
            Dim cmd1 As New SqlCommand
            cmd1.Connection = sqlConnection1
            cmd1.CommandText = " Update ConfigSub set AnyValue=@bkDt, DtValue=@bkDt WHERE ConfigSubId='#CFSB_2_13_#H'"
            cmd1.Parameters.AddWithValue("@bkDt", If(strLogBkDt, String.Empty))
            strUpd = cmd1.ExecuteNonQuery()
        Catch ex As Exception
            MessageBox.Show("ConString :" & conString & "Error : " & ex.ToString)
        End Try
        Return strUpd
    End Function
    ''' <summary>
    ''' Returns the primary data file path that sysdatabases records for dbName. No such database
    ''' gives Nothing, and an error gives an empty string after the message box.
    ''' </summary>
    Public Function getDatabaseFilePath(conString As String, dbName As String) As String
        Dim filepath As String = String.Empty
        Try
            Dim sqlConnection1 As New SqlConnection(conString)
            sqlConnection1.Open()
            Dim cmd1 As New SqlCommand
            cmd1.Connection = sqlConnection1
            cmd1.CommandText = " SELECT top 1 filename from dbo.sysdatabases WHERE name=@dbName"
            cmd1.Parameters.AddWithValue("@dbName", If(dbName, String.Empty))
            filepath = CType(cmd1.ExecuteScalar(), String)
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
        Return filepath
    End Function
    ''' <summary>
    ''' Assigns value to target and returns it, so a While condition can both store and test the
    ''' Read count.
    ''' </summary>
    Private Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
        target = value
        Return value
    End Function


    ''' <summary>
    ''' Restores one log backup file to the secondary server named in the '#CM673' settings and
    ''' appends a log to &lt;startup folder&gt;\&lt;dbName&gt;_ServerLog.txt. Returns True only
    ''' after a successful restore. It returns False when '#CM673' is switched off, when dbName is
    ''' empty, or when the restore throws.
    ''' </summary>
    Public Function RestoreServerDB(conString As String, dbName As String, backupFileLoc As String) As Boolean
        If getConfigNByID(conString, "#CM673") Then
            If Not String.IsNullOrEmpty(dbName) Then
                Dim sDBDataFilePath As String = String.Empty
                Dim sServerName As String = String.Empty
                Dim bWinAuth As Boolean = False
                Dim sUID As String = String.Empty
                Dim sPWD As String = String.Empty
                Dim strFilePath As String = String.Empty
                'Fill the server settings parameters
                Dim serConfigDS As DataSet = fillConfigSub(conString, "#CM673")
                If Not serConfigDS Is Nothing AndAlso serConfigDS.Tables.Count > 0 AndAlso serConfigDS.Tables(0).Rows.Count() > 0 Then
                    For r As Integer = 0 To serConfigDS.Tables(0).Rows.Count() - 1
                        Dim sConfigCode As String = serConfigDS.Tables(0).Rows(r)("ConfigCode").ToString()
                        Dim sValue As String = serConfigDS.Tables(0).Rows(r)("AnyValue").ToString()
                        ' The setting codes are SN for server name, AT for auth mode ("1" means
                        ' Windows authentication, anything else SQL login), UN for user, PD for
                        ' the encoded password and LC for the data folder. Codes compare
                        ' case-insensitively, and later duplicates win.
                        Select Case sConfigCode.ToUpper
                            Case "SN"
                                sServerName = sValue
                            Case "AT"
                                If sValue = "1" Then
                                    bWinAuth = True
                                End If
                            Case "UN"
                                sUID = sValue
                            Case "PD"
                                sPWD = getDecodePwd(sValue)
                            Case "LC"
                                sDBDataFilePath = sValue
                        End Select

                    Next
                End If
                'Log File
                Dim logFile As String = Application.StartupPath + "\\" + dbName + "_ServerLog.txt"
                Dim logMessage As String = "SQL Server Backup Restore to secondary Server Log for database : " + dbName + vbCrLf
                logMessage = logMessage & "======================================" & vbCrLf
                ' The target name is prefixed, so a backup of "Sales" is restored into "Bak_Sales"
                ' on the secondary server.
                Dim restoreName As String = "Bak_" + dbName
                logMessage = logMessage & "Database Name : " + restoreName + vbCrLf


                'Restore to secondary server
                Dim svrRestore As Restore = New Restore()

                Dim conSvr As New ServerConnection(sServerName)
                If bWinAuth Then
                    conSvr.LoginSecure = True
                Else
                    conSvr.LoginSecure = False
                    conSvr.Login = sUID
                    conSvr.Password = sPWD
                End If
                ' Zero timeouts let the connection and each statement wait without limit, so a
                ' long restore is not cut off.
                conSvr.ConnectTimeout = 0
                conSvr.StatementTimeout = 0
                Dim sver As Server = New Server(conSvr)

                strFilePath = backupFileLoc
                logMessage = logMessage & "Backup file location : " & strFilePath & vbCrLf

                Try
                    svrRestore = New Restore
                    svrRestore.Database = restoreName
                    svrRestore.Devices.AddDevice(strFilePath, DeviceType.File)
                    ' NoRecovery leaves the target in the restoring state so later log backups can
                    ' still be applied in sequence. A log restore needs the target already in that
                    ' state from an earlier restore.
                    svrRestore.NoRecovery = True
                    svrRestore.Action = RestoreActionType.Log
                    ' The LC folder appears only in these log lines.
                    logMessage = logMessage & "Database MDF file location : " & sDBDataFilePath & "\" + restoreName + ".mdf" & vbCrLf
                    logMessage = logMessage & "Database LDF file location : " & sDBDataFilePath & "\" + restoreName + ".ldf" & vbCrLf
                    logMessage = logMessage & "Restore started at : " & Date.Now.ToString & vbCrLf
                    svrRestore.SqlRestore(sver)
                Catch ex As Exception
                    logMessage = logMessage & "Restore to Secondary server failed !!!" & vbCrLf
                    logMessage = logMessage & "==================< End of Restore Server Log >==================" & vbCrLf
                    My.Computer.FileSystem.WriteAllText(logFile, logMessage, True)
                    ' On failure the log is written and the error shown before leaving, and the
                    ' function result stays False.
                    MsgBox("Restore to Secondary Server failed !" + vbCrLf + ex.Message & vbCrLf & ex.InnerException?.ToString, MsgBoxStyle.Critical, "Backup-Restore")
                    svrRestore = Nothing
                    Exit Function
                End Try

                logMessage = logMessage & "Restore to Secondary server successfully finished at : " & Date.Now.ToString & vbCrLf
                logMessage = logMessage & "==================< End of Restore Server Log >==================" & vbCrLf
                My.Computer.FileSystem.WriteAllText(logFile, logMessage, True)
                MsgBox("Restore to Secondary Server successfully done", MsgBoxStyle.Information, "Backup-Restore")
                RestoreServerDB = True

            End If
        End If
    End Function

    ''' <summary>
    ''' Returns sys.databases.state_desc for strDB, for example "ONLINE" or "RESTORING". No matching
    ''' database gives Nothing, and errors silently leave an empty string.
    ''' </summary>
    Public Function getDB_Status(conString As String, strDB As String) As String
        Dim strStatus As String = String.Empty
        Try
            Dim sqlConnection1 As New SqlConnection(conString)
            sqlConnection1.Open()
            Dim cmd1 As New SqlCommand
            cmd1.Connection = sqlConnection1
            cmd1.CommandText = " SELECT top 1 state_desc from sys.databases WHERE name=@dbName"
            cmd1.Parameters.AddWithValue("@dbName", If(strDB, String.Empty))
            strStatus = CType(cmd1.ExecuteScalar(), String)
        Catch ex As Exception

        End Try
        Return strStatus
    End Function


    ''' <summary>
    ''' Method used to get previous restore status of given database
    ''' </summary>
    Public Function getDBRestore_Status(ByVal conString As String, ByVal strDB As String) As DataSet
        ' Returns all restorehistory rows (type and date) for the destination database, unordered,
        ' in a table named "Restore". After an error the DataSet is empty.
        Dim fillRestoreStatus As New DataSet
        Try
            Dim sqlConnection As New SqlConnection(conString)
            Dim commandStatus As New SqlCommand
            commandStatus.Connection = sqlConnection
            commandStatus.CommandText = " select Restore_Type, Restore_date from  msdb.dbo.restorehistory where destination_database_name=@dbName"
            commandStatus.Parameters.AddWithValue("@dbName", If(strDB, String.Empty))
            Dim da As New SqlDataAdapter
            da.SelectCommand = commandStatus
            sqlConnection.Open()
            da.Fill(fillRestoreStatus, "Restore")
            sqlConnection.Close()
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
        Return fillRestoreStatus
    End Function
    ''' <summary>
    ''' Method used to get database size, values are stored in Data set
    ''' </summary>
    ''' <returns>DataSet</returns>
    Public Function getDatabaseSizeByDB(ByVal conString As String, ByVal strDB As String) As DataSet
        ' Returns one row per database file from sys.master_files in table "DBSIZE". Size counts 8
        ' KB pages and integer division truncates: 1280 pages give 1280*8/1024 = 10 MB, while 100
        ' pages give 800/1024 = 0 MB.
        Dim fillDBSize As New DataSet
        Try
            Dim sqlConnection As New SqlConnection(conString)
            Dim commandStatus As New SqlCommand
            commandStatus.Connection = sqlConnection
            commandStatus.CommandText = " SELECT DB_NAME(database_id) AS DBName, Name, Type_desc, Physical_Name, (size*8)/1024 SizeMB FROM sys.master_files WHERE DB_NAME(database_id) = @dbName"
            commandStatus.Parameters.AddWithValue("@dbName", If(strDB, String.Empty))
            Dim da As New SqlDataAdapter
            da.SelectCommand = commandStatus
            sqlConnection.Open()
            da.Fill(fillDBSize, "DBSIZE")
            sqlConnection.Close()
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
        Return fillDBSize
    End Function
    ''' <summary>
    ''' Method to update backup date of current database after backup created successfuly
    ''' </summary>
    Public Sub updateBackupDate(ByVal conString As String, ByVal strDBName As String, ByVal bkType As String)
        ' Moves the finish date of the newest backup of the given type to the current server time,
        ' so a later getLastBackupStatus reports now. Full maps to type 'D' and anything else to
        ' 'L', as in getLastBackupStatus.
        Dim bkChar As String = "L"
        If bkType.ToUpper = "FULL" Then
            bkChar = "D"
        End If
        Try
            strDBName = strDBName.Replace("[", "")
            strDBName = strDBName.Replace("]", "")
            Dim sqlConnection1 As SqlConnection = New SqlConnection(conString)
            sqlConnection1.Open()
            Dim cmd1 As SqlCommand = New SqlCommand
            cmd1.Connection = sqlConnection1
            cmd1.CommandText = " SELECT top 1 backup_set_id from msdb.dbo.backupset" & _
                                     " WHERE type = '" & bkChar & "' and database_name=@dbName order by backup_finish_date desc"
            cmd1.Parameters.AddWithValue("@dbName", strDBName)
            Dim strSetID As String = CType(cmd1.ExecuteScalar, String)
            ' The same command is reused. @dbName stays in its parameter collection but the update
            ' text does not reference it, and @setId has a new name so the two do not clash.
            cmd1.CommandText = " update msdb.dbo.backupset set backup_finish_date=getdate() WHERE backup_set_id = @setId"
            cmd1.Parameters.AddWithValue("@setId", If(strSetID, String.Empty))
            cmd1.ExecuteNonQuery()
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
    End Sub
#Region "Update Backup Settings in DB for Scheduling & Manual"
    ''' <summary>
    ''' Method to update the default backup settings of schedule backup settings used by the user
    ''' </summary>
    Public Sub updateScheduleSettings(ByVal bc As BackupConfig, ByVal conString As String)
        ' Writes a BackupConfig into the eight '#CM660' rows that loadScheduleBackupSettings
        ' reads, using one command on one connection. Folders, the verify flag, the database list
        ' and DeleteAfter come from bc. Compression is always stored as '1' and delete type always
        ' as '0' (Days).
        Dim strDBNames As String = String.Empty
        Try
            Dim sqlConnection1 As SqlConnection = New SqlConnection(conString)
            sqlConnection1.Open()
            Dim cmd1 As SqlCommand = New SqlCommand
            cmd1.Connection = sqlConnection1
            'Update Folder in configsub with #CM660
            cmd1.CommandText = " update ConfigSub set AnyValue= @folder WHERE ConfigMastId = '#CM660' and ConfigCode='1'"
            ' Each statement uses a distinct parameter name because the command keeps every
            ' parameter added before it.
            cmd1.Parameters.AddWithValue("@folder", If(bc.Folder, String.Empty))
            cmd1.ExecuteNonQuery()
            'Update MirrorFolder in configsub with #CM660
            cmd1.CommandText = " update ConfigSub set AnyValue= @mirrorFolder WHERE ConfigMastId = '#CM660' and ConfigCode='2'"
            cmd1.Parameters.AddWithValue("@mirrorFolder", If(bc.MirrorFolder, String.Empty))
            cmd1.ExecuteNonQuery()
            'Update MirrorFolder1 in configsub with #CM660
            cmd1.CommandText = " update ConfigSub set AnyValue= @mirrorFolder1 WHERE ConfigMastId = '#CM660' and ConfigCode='3'"
            cmd1.Parameters.AddWithValue("@mirrorFolder1", If(bc.MirrorFolder1, String.Empty))
            cmd1.ExecuteNonQuery()
            'Update CompressBackup in configsub with #CM660
            cmd1.CommandText = " update ConfigSub set AnyValue= '1' WHERE ConfigMastId = '#CM660' and ConfigCode='4'"
            cmd1.ExecuteNonQuery()
            'Update Verify  in configsub with #CM660
            If bc.Verify Then
                cmd1.CommandText = " update ConfigSub set AnyValue= '1' WHERE ConfigMastId = '#CM660' and ConfigCode='5'"
            Else
                cmd1.CommandText = " update ConfigSub set AnyValue= '0' WHERE ConfigMastId = '#CM660' and ConfigCode='5'"
            End If
            cmd1.ExecuteNonQuery()
            'Update DB Names in configsub with #CM660
            For Each sDBName As String In bc.Databases
                ' The names are joined with a leading comma that Substring(1) drops, then brackets
                ' are removed. For example, {"[A]","[B]"} gives ",[A],[B]", then "[A],[B]", then
                ' "A,B", which the loader splits back on commas.
                strDBNames = strDBNames & "," & sDBName
            Next
            If strDBNames <> "" Then strDBNames = strDBNames.Substring(1)
            strDBNames = strDBNames.Replace("[", "")
            strDBNames = strDBNames.Replace("]", "")
            cmd1.CommandText = " update ConfigSub set AnyValue= @dbNames WHERE ConfigMastId = '#CM660' and ConfigCode='6'"
            cmd1.Parameters.AddWithValue("@dbNames", strDBNames)
            cmd1.ExecuteNonQuery()

            'Update DeleteType in configsub with #CM660
            cmd1.CommandText = " update ConfigSub set AnyValue= '0' WHERE ConfigMastId = '#CM660' and ConfigCode='7'"
            cmd1.ExecuteNonQuery()

            'Update DeleteAfter in configsub with #CM660(OlderThan)
            cmd1.CommandText = " update ConfigSub set AnyValue= '" & bc.DeleteAfter.ToString & "' WHERE ConfigMastId = '#CM660' and ConfigCode='8'"
            cmd1.ExecuteNonQuery()
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Method to update manual backup settings used by the user
    ''' </summary>
    Public Sub updateManualSettings(ByVal bc As BackupConfig, ByVal conString As String)
        ' Performs the same writes as updateScheduleSettings, on the '#CM761' rows that
        ' loadManualBackupSettings reads.
        Dim strDBNames As String = String.Empty
        Try
            Dim sqlConnection1 As SqlConnection = New SqlConnection(conString)
            sqlConnection1.Open()
            Dim cmd1 As SqlCommand = New SqlCommand
            cmd1.Connection = sqlConnection1
            'Update Folder in configsub with #CM761
            cmd1.CommandText = " update ConfigSub set AnyValue= @folder WHERE ConfigMastId = '#CM761' and ConfigCode='1'"
            cmd1.Parameters.AddWithValue("@folder", If(bc.Folder, String.Empty))
            cmd1.ExecuteNonQuery()
            'Update MirrorFolder in configsub with #CM761
            cmd1.CommandText = " update ConfigSub set AnyValue= @mirrorFolder WHERE ConfigMastId = '#CM761' and ConfigCode='2'"
            cmd1.Parameters.AddWithValue("@mirrorFolder", If(bc.MirrorFolder, String.Empty))
            cmd1.ExecuteNonQuery()
            'Update MirrorFolder1 in configsub with #CM761
            cmd1.CommandText = " update ConfigSub set AnyValue= @mirrorFolder1 WHERE ConfigMastId = '#CM761' and ConfigCode='3'"
            cmd1.Parameters.AddWithValue("@mirrorFolder1", If(bc.MirrorFolder1, String.Empty))
            cmd1.ExecuteNonQuery()
            'Update CompressBackup in configsub with #CM761
            cmd1.CommandText = " update ConfigSub set AnyValue= '1' WHERE ConfigMastId = '#CM761' and ConfigCode='4'"
            cmd1.ExecuteNonQuery()
            'Update Verify  in configsub with #CM761
            If bc.Verify Then
                cmd1.CommandText = " update ConfigSub set AnyValue= '1' WHERE ConfigMastId = '#CM761' and ConfigCode='5'"
            Else
                cmd1.CommandText = " update ConfigSub set AnyValue= '0' WHERE ConfigMastId = '#CM761' and ConfigCode='5'"
            End If
            cmd1.ExecuteNonQuery()
            'Update DB Names in configsub with #CM761
            For Each sDBName As String In bc.Databases
                strDBNames = strDBNames & "," & sDBName
            Next
            If strDBNames <> "" Then strDBNames = strDBNames.Substring(1)
            strDBNames = strDBNames.Replace("[", "")
            strDBNames = strDBNames.Replace("]", "")
            cmd1.CommandText = " update ConfigSub set AnyValue= @dbNames WHERE ConfigMastId = '#CM761' and ConfigCode='6'"
            cmd1.Parameters.AddWithValue("@dbNames", strDBNames)
            cmd1.ExecuteNonQuery()

            'Update DeleteType in configsub with #CM761
            cmd1.CommandText = " update ConfigSub set AnyValue= '0' WHERE ConfigMastId = '#CM761' and ConfigCode='7'"
            cmd1.ExecuteNonQuery()

            'Update DeleteAfter in configsub with #CM761(OlderThan)
            cmd1.CommandText = " update ConfigSub set AnyValue= '" & bc.DeleteAfter.ToString & "' WHERE ConfigMastId = '#CM761' and ConfigCode='8'"
            cmd1.ExecuteNonQuery()
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Method to create directory in case the directory doesn't exist , return the created directory path
    ''' </summary>
    Public Function createDirectory(ByVal dirPath As String) As String
        ' Creation errors are ignored and the path is returned unchanged either way; a null or
        ' empty path is returned without touching the disk.
        If Not String.IsNullOrEmpty(dirPath) AndAlso Not IO.Directory.Exists(dirPath) Then
            Try
                IO.Directory.CreateDirectory(dirPath)
            Catch ex As Exception

            End Try
        End If
        Return dirPath
    End Function
    ''' <summary>
    ''' Method to get schedule back up settings from table
    ''' </summary>
    Public Function getScheduleSettings(ByVal conString As String) As DataSet
        ' Unlike getBackupSettings, this returns every '#CM660' row regardless of the R and T
        ' flags, sorted by ConfigCode. Fill opens and closes the connection itself.
        Dim myData As New DataSet
        Try
            Using dbCon As New SqlConnection(conString)
                Dim cmd As New SqlCommand()
                cmd.Connection = dbCon
                cmd.CommandType = CommandType.Text
                cmd.CommandText = " SELECT * from ConfigSub where ConfigMastId = '#CM660' order by ConfigCode"
                Using myAdapter As New SqlDataAdapter(cmd)
                    myAdapter.Fill(myData)
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
        Return myData
    End Function

End Module
