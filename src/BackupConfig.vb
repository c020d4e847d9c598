Imports System
Imports System.Collections.Generic
Imports System.Xml.Serialization
''' <summary>
''' XmlSerializer maps each public read/write property below to a child element named after the
''' property. Renaming a property therefore changes the XML, and a value saved under the old name is
''' dropped on load, leaving the field initializer value in place.
''' </summary>
<XmlRoot(ElementName:="BackupConfig", Namespace:="http://www.w3.org/2001/XMLSchema-instance", IsNullable:=False)>
Public Class BackupConfig
    ''' <summary>
    ''' The serializer writes enum values by member name, not by number, so renaming a member stops
    ''' existing files from loading. Full is the zero member and therefore the default.
    ''' </summary>
    Enum BackupTypes
        Full
        Differential
        Transaction
    End Enum
    ''' <summary>
    ''' Serialized by member name, as with BackupTypes, so renaming Days or Files breaks stored
    ''' files.
    ''' </summary>
    Enum deleteTypes
        Days
        Files
    End Enum
    ''' <summary>
    ''' Stays Full, the zero member, when the parameterless constructor is used.
    ''' </summary>
    Private _backupTypes As BackupTypes
    ''' <summary>
    ''' Initializers run in both constructors and before XmlSerializer fills any property. When the
    ''' XML omits an element, a loaded config keeps these defaults: 1, Days, logging on, and email,
    ''' verify, checksum and compress off.
    ''' </summary>
    Private _deleteAfter As Integer = 1
    ''' <summary>
    ''' Created up front so Databases returns a usable list on a fresh object. The getter hands out
    ''' this same instance, so a caller adding names changes the configuration directly.
    ''' </summary>
    Private _databases As New List(Of String)
    Private _deleteType As deleteTypes = deleteTypes.Days
    Private _legal As Integer
    Private _sourceServer As String
    Private _folder As String
    Private _logEvent As Boolean = True
    Private _sendEmail As Boolean = False
    Private _verify As Boolean = False
    Private _checkSum As Boolean = False
    Private _compress As Boolean = False
    Private _mirrorFolder As String
    Private _mirrorFolder1 As String
    Private _restoreFolder As String
    Private _sourceLoginSecure As Boolean = True
    Private _sourceLogin As String
    Private _sourcePassword As String
    Private _connectDB As String
    Private _destinationLogin As String
    ''' <summary>
    ''' Held as a String while the matching source flag is a Boolean, so it round-trips through XML
    ''' as free text rather than true or false.
    ''' </summary>
    Private _destinationLoginSecure As String
    Private _destinationPassword As String
    Private _destinationServer As Boolean = True
    Private _databaseNamePrefix As Boolean = True

    ''' <summary>
    ''' Sets only the backup type; every other field keeps its initializer.
    ''' </summary>
    Public Sub New(backupType As BackupTypes)
        _backupTypes = backupType
    End Sub
    ''' <summary>
    ''' XmlSerializer needs this public parameterless constructor to create instances when reading
    ''' XML; removing it makes deserialization of BackupConfig fail.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Property Verify() As Boolean
        Get
            Return _verify
        End Get
        Set(value As Boolean)
            _verify = value
        End Set
    End Property
    Public Property SourceLoginSecure() As Boolean
        Get
            Return _sourceLoginSecure
        End Get
        Set(value As Boolean)
            _sourceLoginSecure = value
        End Set
    End Property
    Public Property SourceLogin() As String
        Get
            Return _sourceLogin
        End Get
        Set(value As String)
            _sourceLogin = value
        End Set
    End Property
    Public Property SourcePassword() As String
        Get
            Return _sourcePassword
        End Get
        Set(value As String)
            _sourcePassword = value
        End Set
    End Property

    Public Property ConnectDB() As String
        Get
            Return _connectDB
        End Get
        Set(value As String)
            _connectDB = value
        End Set
    End Property
    Public Property DestinationLoginSecure() As String
        Get
            Return _destinationLoginSecure
        End Get
        Set(value As String)
            _destinationLoginSecure = value
        End Set
    End Property
    Public Property DestinationLogin() As String
        Get
            Return _destinationLogin
        End Get
        Set(value As String)
            _destinationLogin = value
        End Set
    End Property
    Public Property DestinationPassword() As String
        Get
            Return _destinationPassword
        End Get
        Set(value As String)
            _destinationPassword = value
        End Set
    End Property

    Public Property CheckSum() As Boolean
        Get
            Return _checkSum
        End Get
        Set(value As Boolean)
            _checkSum = value
        End Set
    End Property
    Public Property LogEvent() As Boolean
        Get
            Return _logEvent
        End Get
        Set(value As Boolean)
            _logEvent = value
        End Set
    End Property
    Public Property SendEmail() As Boolean
        Get
            Return _sendEmail
        End Get
        Set(value As Boolean)
            _sendEmail = value
        End Set
    End Property
    Public Property Folder() As String
        Get
            Return _folder
        End Get
        Set(value As String)
            _folder = value
        End Set
    End Property
    Public Property RestoreFolder() As String
        Get
            Return _restoreFolder
        End Get
        Set(value As String)
            _restoreFolder = value
        End Set
    End Property
    Public Property MirrorFolder() As String
        Get
            Return _mirrorFolder
        End Get
        Set(value As String)
            _mirrorFolder = value
        End Set
    End Property
    Public Property MirrorFolder1() As String
        Get
            Return _mirrorFolder1
        End Get
        Set(value As String)
            _mirrorFolder1 = value
        End Set
    End Property
    Public Property SourceServer() As String
        Get
            Return _sourceServer
        End Get
        Set(value As String)
            _sourceServer = value
        End Set
    End Property

    Public Property DestinationServer() As Boolean
        Get
            Return _destinationServer
        End Get
        Set(value As Boolean)
            _destinationServer = value
        End Set
    End Property
    ''' <summary>
    ''' Serialized as CompressBackup, the property name, not under the field name _compress.
    ''' </summary>
    Public Property CompressBackup() As Boolean
        Get
            Return _compress
        End Get
        Set(value As Boolean)
            _compress = value
        End Set
    End Property

    Public Property DatabaseNamePrefix() As Boolean
        Get
            Return _databaseNamePrefix
        End Get
        Set(value As Boolean)
            _databaseNamePrefix = value
        End Set
    End Property

    ''' <summary>
    ''' The XML element is BackupType, taken from this property rather than from the field
    ''' _backupTypes.
    ''' </summary>
    Public Property BackupType() As BackupTypes
        Get
            Return _backupTypes
        End Get
        Set(value As BackupTypes)
            _backupTypes = value
        End Set
    End Property

    ''' <summary>
    ''' No range check: zero or negative values are stored as given.
    ''' </summary>
    Public Property DeleteAfter() As Integer
        Get
            Return _deleteAfter
        End Get
        Set(value As Integer)
            _deleteAfter = value
        End Set
    End Property

    ''' <summary>
    ''' The element is named BackupDeleteType and its value is written as Days or Files.
    ''' </summary>
    Public Property BackupDeleteType() As deleteTypes
        Get
            Return _deleteType
        End Get
        Set(value As deleteTypes)
            _deleteType = value
        End Set
    End Property

    ''' <summary>
    ''' The setter accepts any list, including Nothing, and replaces the one created at
    ''' construction. References that callers took from the getter earlier then no longer reflect
    ''' the configuration.
    ''' </summary>
    Public Property Databases() As List(Of String)
        Get
            Return _databases
        End Get
        Set(value As List(Of String))
            _databases = value
        End Set
    End Property
End Class
