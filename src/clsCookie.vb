' Defines session holders for the WebSocketSharp.Net HTTP listener and a cookie record type.
' ExtendedCookie pairs a cookie collection with login state, and DordaTroHttpListnerResponse pairs
' a response with the same fields; neither has any behaviour beyond field defaults. RPCookie is a
' property bag holding username, password hash, selector hash, expiry text, session ID and group.
Imports WebSocketSharp.Net
''' <summary>
''' Login fields default to logged out and not admin, with empty endpoint and session strings. guid
''' has no default and stays Nothing until assigned.
''' </summary>
Public Class ExtendedCookie
    Public cookie As CookieCollection
    Public rpuser As CookieUser = Nothing
    Public user As bdsuser = Nothing
    Public isLoggedin As Boolean = False
    Public isAdmin As Boolean = False
    Public remoteEndPoint As String = ""
    Public sessionid As String = ""
    Public guid As String
End Class
Public Class DordaTroHttpListnerResponse
    Public response As HttpListenerResponse
    Public rpuser As CookieUser = Nothing
    Public user As bdsuser = Nothing
    Public isLoggedin As Boolean = False
    Public isAdmin As Boolean = False
    Public remoteEndPoint As String = ""
    Public sessionid As String = ""
    ''' <summary>
    ''' Only the response is set here; the user fields keep their logged-out defaults until the
    ''' caller fills them in.
    ''' </summary>
    Public Sub New(response As HttpListenerResponse)
        Me.response = response
    End Sub
End Class
Public Class RPCookie
    Private _Id As Integer
    Private _username As String = ""
    Private _passwordhash As String = ""
    Private _selector_hash As String = ""
    Private _isExpired As Boolean = False
    Private _Expiry As String = ""
    Private _session_id As String = ""
    Private _adGroup As String = ""
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    Property adGroup As String
        Get
            Return _adGroup
        End Get
        Set(value As String)
            _adGroup = value
        End Set
    End Property
    Property Username As String
        Get
            Return _username
        End Get
        Set(value As String)
            _username = value
        End Set
    End Property
    Property PasswordHash As String
        Get
            Return _passwordhash
        End Get
        Set(value As String)
            _passwordhash = value
        End Set
    End Property
    Property SelectorHash As String
        Get
            Return _selector_hash
        End Get
        Set(value As String)
            _selector_hash = value
        End Set
    End Property
    Property isExpired As Boolean
        Get
            Return _isExpired
        End Get
        Set(value As Boolean)
            _isExpired = value
        End Set
    End Property
    ''' <summary>
    ''' Expiry is held as text, not as a date, so any time comparison must parse it first. isExpired
    ''' is a separate flag and is not derived from this value.
    ''' </summary>
    Property Expirey As String
        Get
            Return _Expiry
        End Get
        Set(value As String)
            _Expiry = value
        End Set
    End Property

    Property SessionID As String
        Get
            Return _session_id
        End Get
        Set(value As String)
            _session_id = value
        End Set
    End Property
End Class
