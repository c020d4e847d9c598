Imports System
Imports System.Xml.Serialization
''' <summary>
''' XmlSerializer calls the parameterless New before applying stored elements, so the date that New
''' records is overwritten by saved values wherever they are present.
''' </summary>
<XmlRoot(ElementName:="Configuration", Namespace:="http://www.w3.org/2001/XMLSchema-instance", IsNullable:=False)>
Public Class Configuration
    Private _routeId As Integer
    Private _version As Integer
    Private _networkId As Integer
    Private _lastNetwork As String = ""
    Private _cellId As Integer
    Private _operatorId As Integer
    ''' <summary>
    ''' Default value, replaced by the Keycode argument in SetAppRegistered.
    ''' </summary>
    Private _frameworkVersion As String = "Framework 2.0.1"
    Private _toEmailAddress As String
    Private _fromEmailAddress As String
    Private _copyToEmailAddress As String
    Private _emailLogin As String
    Private _emailPassword As String
    Private _smtpHost As String
    ''' <summary>
    ''' Defaults to True, while SMTPPort and EnableSSL start at 0 and False because they have no
    ''' initializer.
    ''' </summary>
    Private _useDefaultCredentials As Boolean = True
    Private _smtpPort As Integer
    Private _enableSSL As Boolean
    Public Property SMTPPort() As Integer
        Get
            Return _smtpPort
        End Get
        Set(value As Integer)
            _smtpPort = value
        End Set
    End Property
    Public Property ToEmailAddress() As String
        Get
            Return _toEmailAddress
        End Get
        Set(value As String)
            _toEmailAddress = value
        End Set
    End Property
    Public Property CopyToEmailAddress() As String
        Get
            Return _copyToEmailAddress
        End Get
        Set(value As String)
            _copyToEmailAddress = value
        End Set
    End Property
    Public Property EmailLogin() As String
        Get
            Return _emailLogin
        End Get
        Set(value As String)
            _emailLogin = value
        End Set
    End Property
    Public Property EmailPassword() As String
        Get
            Return _emailPassword
        End Get
        Set(value As String)
            _emailPassword = value
        End Set
    End Property
    Public Property SmtpHost() As String
        Get
            Return _smtpHost
        End Get
        Set(value As String)
            _smtpHost = value
        End Set
    End Property
    Public Property UseDefaultCredentials() As Boolean
        Get
            Return _useDefaultCredentials
        End Get
        Set(value As Boolean)
            _useDefaultCredentials = value
        End Set
    End Property
    Public Property EnableSSL() As Boolean
        Get
            Return _enableSSL
        End Get
        Set(value As Boolean)
            _enableSSL = value
        End Set
    End Property
    Public Property FromEmailAddress() As String
        Get
            Return _fromEmailAddress
        End Get
        Set(value As String)
            _fromEmailAddress = value
        End Set
    End Property
    Public Property FrameworkVersion() As String
        Get
            Return _frameworkVersion
        End Get
        Set(value As String)
            _frameworkVersion = value
        End Set
    End Property
    Public Property Version() As Integer
        Get
            Return _version
        End Get
        Set(value As Integer)
            _version = value
        End Set
    End Property
    Public Property LastNetwork() As String
        Get
            Return _lastNetwork
        End Get
        Set(value As String)
            _lastNetwork = value
        End Set
    End Property

    Public Property CellId() As Integer
        Get
            Return _cellId
        End Get
        Set(value As Integer)
            _cellId = value
        End Set
    End Property

    Public Property routeId() As Integer
        Get
            Return _routeId
        End Get
        Set(value As Integer)
            _routeId = value
        End Set
    End Property

    Public Property OperatorId() As Integer
        Get
            Return _operatorId
        End Get
        Set(value As Integer)
            _operatorId = value
        End Set
    End Property
    ''' <summary>
    ''' Splits today's date across three properties: month in OperatorId, year in CellId, day in
    ''' routeId. IsAppValid rebuilds a date from them in year, month, day order, so the mapping here
    ''' and there must stay in step.
    ''' </summary>
    Sub New()
        Dim dt As DateTime = DateTime.Now
        OperatorId = dt.Month
        CellId = dt.Year
        routeId = dt.Day
    End Sub
    ''' <summary>
    ''' Stores UserName in LastNetwork, which IsAppValid compares against, so a later IsAppValid
    ''' call with the same name returns 2. It also sets NetworkId to 1 and puts Keycode into
    ''' FrameworkVersion.
    ''' </summary>
    Public Sub SetAppRegistered(UserName As String, Keycode As String)
        LastNetwork = UserName
        NetworkId = 1
        FrameworkVersion = Keycode
    End Sub

    Public Property NetworkId() As Integer
        Get
            Return _networkId
        End Get
        Set(value As Integer)
            _networkId = value
        End Set
    End Property

    ''' <summary>
    ''' Returns 2 when UserName equals LastNetwork. Otherwise it returns 1 if the stored date plus
    ''' Length days is still later than now, else 3. Length is 30 when Version is 0 and stays 0
    ''' otherwise, so a nonzero Version gives 3 unless the stored date lies in the future.
    ''' </summary>
    Public Function IsAppValid(UserName As String) As Integer
        ' Uses VB string equality, which follows the project's Option Compare setting.
        Select Case UserName
            Case LastNetwork
                Return 2
        End Select
        Dim Length As Integer
        If Version = 0 Then
            Length = 30
        End If
        ' The rebuilt date has a midnight time, while DateTime.Now carries the current time. With
        ' Version 0 and a stored day D, any moment on day D+29 gives 1, and from midnight of day
        ' D+30 on the result is 3. Values that form no valid date make this constructor throw
        ' ArgumentOutOfRangeException.
        Dim dt As New DateTime(CellId, OperatorId, routeId)
        ' Compare is positive only when the first date is later, so an exact tie yields 3.
        Dim DateDiff As Integer = DateTime.Compare(dt.AddDays(Length), DateTime.Now)
        If DateDiff > 0 Then
            Return 1
        Else
            Return 3
        End If
    End Function

End Class
