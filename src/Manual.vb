Option Strict On
Option Explicit On

''' <summary>
''' User-scoped settings of the manual and offline backups, kept per Windows user.
''' </summary>
Partial Friend NotInheritable Class Manual
    Inherits Global.System.Configuration.ApplicationSettingsBase

    ''' <summary>
    ''' A single instance is built when the class is first used and is wrapped by Synchronized, so
    ''' threads share it with locked access to its values.
    ''' </summary>
    Private Shared defaultInstance As Manual = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New Manual()), Manual)

    ''' <summary>
    ''' Every caller gets the same shared object here, so a value changed through one caller is seen
    ''' by all the others.
    ''' </summary>
    Public Shared ReadOnly Property [Default]() As Manual
        Get
            Return defaultInstance
        End Get
    End Property

    ''' <summary>
    ''' Each property reads and writes through the base indexer under a key that must match the
    ''' property name exactly; the default string is converted to the property's type, so "" gives
    ''' an empty folder path.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property MDFBackupFolder() As String
        Get
            ' Reading a folder that was never set gives the empty default rather than Nothing.
            Return CType(Me("MDFBackupFolder"), String)
        End Get
        Set(value As String)
            ' A set changes the value in memory only; it reaches the user's settings file when
            ' Save is called on the instance.
            Me("MDFBackupFolder") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property BackupFolder() As String
        Get
            Return CType(Me("BackupFolder"), String)
        End Get
        Set(value As String)
            Me("BackupFolder") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property MirrorFolder() As String
        Get
            Return CType(Me("MirrorFolder"), String)
        End Get
        Set(value As String)
            Me("MirrorFolder") = value
        End Set
    End Property

    ''' <summary>
    ''' MirrorFolder1 is a key distinct from MirrorFolder, so the two hold separate paths.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property MirrorFolder1() As String
        Get
            Return CType(Me("MirrorFolder1"), String)
        End Get
        Set(value As String)
            Me("MirrorFolder1") = value
        End Set
    End Property

    ''' <summary>
    ''' "False" parses to Boolean False, so verify, checksum, zip and mail all start off for a user
    ''' who never saved them.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property isVerify() As Boolean
        Get
            Return CType(Me("isVerify"), Boolean)
        End Get
        Set(value As Boolean)
            Me("isVerify") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property isCheckSum() As Boolean
        Get
            Return CType(Me("isCheckSum"), Boolean)
        End Get
        Set(value As Boolean)
            Me("isCheckSum") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property isZip() As Boolean
        Get
            Return CType(Me("isZip"), Boolean)
        End Get
        Set(value As Boolean)
            Me("isZip") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property isSendMail() As Boolean
        Get
            Return CType(Me("isSendMail"), Boolean)
        End Get
        Set(value As Boolean)
            Me("isSendMail") = value
        End Set
    End Property

    ''' <summary>
    ''' "7" parses to Decimal 7 for a user who never saved a value.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("7")> _
    Public Property deleteFiles() As Decimal
        Get
            Return CType(Me("deleteFiles"), Decimal)
        End Get
        Set(value As Decimal)
            Me("deleteFiles") = value
        End Set
    End Property
End Class
