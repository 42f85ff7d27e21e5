''' <summary>
''' A plain data holder for a grace-period record. It keeps start and end times, grace and expiry
''' flags, a hardware ID and a player count, all as strings, plus an integer Id and a GUID generated
''' once per instance. The flags default to the text "False" and the player count to "0", so callers
''' compare or parse text rather than test Booleans or numbers. datetimeStart, datetimeEnd and
''' hardwareID stay Nothing until set. The _guid setter replaces the generated GUID with any string
''' it is given.
''' </summary>
Public Class gracePeriod
    Private _datetimeStart As String
    Private _datetimeEnd As String
    Private _isGracePeriod As String = "False"
    Private _isExpired As String = "False"
    Private _hardwareId As String
    Private _playercount As String = "0"
    Private _Id As Integer
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property
    Private __guid As String = System.Guid.NewGuid().ToString()
    Public Property _guid() As String
        Get
            Return __guid
        End Get
        Set(ByVal value As String)
            __guid = value
        End Set
    End Property
    Property datetimeStart As String
        Get
            Return _datetimeStart
        End Get
        Set(value As String)
            _datetimeStart = value
        End Set
    End Property
    Property datetimeEnd As String
        Get
            Return _datetimeEnd
        End Get
        Set(value As String)
            _datetimeEnd = value
        End Set
    End Property
    Property isGracePeriod As String
        Get
            Return _isGracePeriod
        End Get
        Set(value As String)
            _isGracePeriod = value
        End Set
    End Property
    Property isExpired As String
        Get
            Return _isExpired
        End Get
        Set(value As String)
            _isExpired = value
        End Set
    End Property
    Property hardwareID As String
        Get
            Return _hardwareId
        End Get
        Set(value As String)
            _hardwareId = value
        End Set
    End Property

    Property playerCount As String
        Get
            Return _playercount.ToString()
        End Get
        Set(value As String)
            _playercount = value
        End Set
    End Property
End Class
