' Stands in for Microsoft's SQL Server Management Objects (SMO) for this project's runs and tests:
' backup, verify and restore to and from disk files (Microsoft.SqlServer.Management.Smo).
Imports System
Imports System.Collections.Generic

Namespace Microsoft.SqlServer.Management.Smo

    Public MustInherit Class BackupRestoreBase
        ''' <summary>The database name, without brackets.</summary>
        Public Property Database As String
        Public ReadOnly Property Devices As New BackupDeviceList
        ''' <summary>Percent step of the server's progress messages (STATS) for a backup; 0 for none.</summary>
        Public Property PercentCompleteNotification As Integer

        ' "DISK = N'a', DISK = N'b'"; throws when nothing is there to work on.
        Friend Function Disks(ByVal srv As Server, ByVal operation As String, ByVal needsDatabase As Boolean) As String
            If Devices.Count = 0 Then Throw srv.Failed(operation, New InvalidOperationException("No backup device was added."))
            If needsDatabase AndAlso String.IsNullOrEmpty(Database) Then Throw srv.Failed(operation, New InvalidOperationException("The Database property is not set."))
            Return String.Join(", ", Devices.ConvertAll(Function(d) "DISK = " & Server.Literal(d.Name)))
        End Function

        Friend Shared Function WithOptions(ByVal options As List(Of String)) As String
            Return If(options.Count = 0, "", " WITH " & String.Join(", ", options))
        End Function
    End Class

    Public Class Backup
        Inherits BackupRestoreBase

        Public Property Action As BackupActionType = BackupActionType.Database
        ''' <summary>Kept for the callers; a log backup always frees the backed-up log space.</summary>
        Public Property LogTruncation As BackupTruncateLogType = BackupTruncateLogType.Truncate
        ''' <summary>True overwrites the file (INIT); False appends to it.</summary>
        Public Property Initialize As Boolean
        Public Property Checksum As Boolean
        Public Property CopyOnly As Boolean

        Public Sub SqlBackup(ByVal srv As Server)
            Dim devs As String = Me.Disks(srv, "Backup", True)
            Dim options As New List(Of String)
            If Initialize Then options.Add("INIT")
            If Checksum Then options.Add("CHECKSUM")
            If CopyOnly Then options.Add("COPY_ONLY")
            If PercentCompleteNotification > 0 Then options.Add("STATS = " & PercentCompleteNotification)
            srv.Execute("Backup", If(Action = BackupActionType.Log, "BACKUP LOG ", "BACKUP DATABASE ") &
                Server.Bracket(Database) & " TO " & devs & WithOptions(options))
        End Sub
    End Class

    Public Class Restore
        Inherits BackupRestoreBase

        Public Property Action As RestoreActionType = RestoreActionType.Database
        Public Property NoRecovery As Boolean

        ''' <summary>True when the backup file reads back whole; False when the server reports an error
        ''' on it. A server that cannot be reached throws FailedOperationException.</summary>
        Public Function SqlVerify(ByVal srv As Server) As Boolean
            Return srv.TryExecute("Verify", "RESTORE VERIFYONLY FROM " & Disks(srv, "Verify", False))
        End Function

        Public Sub SqlRestore(ByVal srv As Server)
            Dim devs As String = Me.Disks(srv, "Restore", True)
            Dim options As New List(Of String)
            If NoRecovery Then options.Add("NORECOVERY")
            srv.Execute("Restore", If(Action = RestoreActionType.Log, "RESTORE LOG ", "RESTORE DATABASE ") &
                Server.Bracket(Database) & " FROM " & devs & WithOptions(options))
        End Sub
    End Class

    Public Class BackupDeviceList
        Inherits List(Of BackupDeviceItem)

        Public Sub AddDevice(ByVal name As String, ByVal deviceType As DeviceType)
            Add(New BackupDeviceItem(name, deviceType))
        End Sub
    End Class

    Public Class BackupDeviceItem
        Public Sub New(ByVal name As String, ByVal deviceType As DeviceType)
            Me.Name = name
            Me.DeviceType = deviceType
        End Sub

        ''' <summary>The file path.</summary>
        Public ReadOnly Property Name As String
        Public ReadOnly Property DeviceType As DeviceType
    End Class

    ''' <summary>Only disk files are supported.</summary>
    Public Enum DeviceType
        File = 2
    End Enum

    Public Enum BackupActionType
        Database = 0
        Log = 2
    End Enum

    Public Enum BackupTruncateLogType
        Truncate = 2
    End Enum

    Public Enum RestoreActionType
        Database = 0
        Log = 4
    End Enum

    ''' <summary>Progress of a backup or restore; named by the program's progress handler.</summary>
    Public Class PercentCompleteEventArgs
        Inherits EventArgs

        Public Sub New(ByVal percent As Integer)
            Me.Percent = percent
        End Sub

        Public ReadOnly Property Percent As Integer
    End Class

End Namespace
