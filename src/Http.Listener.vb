' Part of the Http class that builds and starts an embedded WebSocketSharp HTTP server, with TLS
' when enabled. GET and POST events are routed to ProcessGet and ProcessPost, and a WebSocket
' service is hosted at the root path. The constructor copies shared objects from the caller and
' from the ProfanityDelay service before Start, so handlers can use them from the first request.
' Helper methods read a sized upload into memory, build a header that resets the session cookie,
' remove a stored session record, and choose the stylesheet for the current theme.
Imports System.Collections.Generic
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Http
Imports System.Linq
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.ServiceProcess
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.WebSockets
Imports System.Security.Cryptography
Imports WebSocketSharp

Partial Public Class Http
    Public Shared Property ServiceControllerStatus As Object
    Public db As liteDB.litedatabase
    Public LameList As List(Of PlayerLameClass)
    Public settings As New RemoteServerSettings
    Public site As String
    Public port As Integer
    Public websocketport As Integer = 0
    Public logger As log4net.ILog
    Public Event AddNewPlayer As AddNewPlayerEventHandler
    Public Event DeletePlayer As DeletePlayerEventHandler
    Public Event SaveSettings As SaveSettingsEventHandler
    Public EmailServerSettings As EmailSettings
    Public EPLicence As Licence
    Public service As ProfanityDelay
    Public axiagpio As AxiaGPIO
    Public Event AxiaUpdate As AxiaUpdateEventHandler
    Public useSsl As Boolean = False
    ''' <summary>
    ''' Shared, so every Http instance reads the certificate passed to the most recently constructed
    ''' one.
    ''' </summary>
    Private Shared serverCertificate As X509Certificate2 = Nothing
    Private httpsv As WebSocketSharp.Server.HttpServer = Nothing
    Public cssTheme As bootstrapTheme = bootstrapTheme.light
    Public Sub New(ByVal delayUnits As List(Of DelayUnit), ByVal logger As log4net.ILog, ByVal port As Integer, ByRef lamelist As List(Of PlayerLameClass), ByRef email As EmailSettings, ByRef service As ProfanityDelay, ByRef axiagpio As AxiaGPIO, ByVal useSSL As Boolean, Optional ByVal cert As X509Certificate2 = Nothing)
        Me.DelayUnits = delayUnits
        Me.isLicenced = True
        Me.port = port
        Me.logger = logger
        Me.EmailServerSettings = email
        Me.LameList = lamelist
        Me.service = service
        Me.axiagpio = axiagpio
        Me.useSsl = useSSL
        ' The server answers from Start() on, before the caller's initializer sets these again.
        Me.db = service.db
        Me.EPLicence = ProfanityDelay.EPLicence
        Me.cssTheme = service.webTheme
        Http.serverCertificate = cert

        ' TLS is used only when it is requested and a certificate was supplied; otherwise a plain
        ' server is created and useSsl is set to False, so later code sees the mode actually in
        ' use.
        If useSSL And Http.serverCertificate IsNot Nothing Then
            httpsv = New WebSocketSharp.Server.HttpServer( _
    port, True)
        Else
            httpsv = New WebSocketSharp.Server.HttpServer(port)
            Me.useSsl = False
        End If
        ' Static files are served from the www folder under the application's base directory.
        httpsv.DocumentRootPath = System.AppDomain.CurrentDomain.BaseDirectory & "\www"
        AddHandler httpsv.OnGet, AddressOf ProcessGet
        AddHandler httpsv.OnPost, AddressOf ProcessPost
        If Http.serverCertificate IsNot Nothing Then
            httpsv.SslConfiguration.ServerCertificate = Http.serverCertificate
            httpsv.SslConfiguration.EnabledSslProtocols = System.Security.Authentication.SslProtocols.Tls12
        End If

        ' Each WebSocket session at "/" gets a new bdssocket built over the same DelayUnits list
        ' passed to this constructor.
        httpsv.AddWebSocketService(Of bdssocket)(
                   "/",
                   Function() New bdssocket(DelayUnits))
        ' enable get requests
        httpsv.Start()

    End Sub
    ''' <summary>
    ''' Reads exactly length bytes from inputStream into a MemoryStream and returns it rewound.
    ''' length is parsed with Convert.ToInt32, so non-numeric text throws, and Nothing gives 0 and
    ''' an empty stream.
    ''' </summary>
    Public Function GetUploadDataFile(ByVal inputStream As Stream, ByVal length As String) As MemoryStream
        '**********************************************************
        'used to copy data from the input stream in chunks
        '**********************************************************
        Dim strm As New MemoryStream

        '**********************************************************
        'copy the input stream into the output stream using the
        'read and write methods of the respective streams which will
        'use a buffer size no bigger BUFFER_SIZE. By setting the buffer
        'value you can handle large file uploads by chunking the file
        'in as you copy it to the destination stream.
        '**********************************************************
        Dim BUFFER_SIZE As Integer = 4096
        Dim to_read As Integer = 0
        to_read = Convert.ToInt32(length)
        Dim buffer As Byte() = New Byte(BUFFER_SIZE - 1) {}

        While to_read > 0
            Console.WriteLine("starting Read, to_read={0}", to_read)

            ' Each read asks for at most 4096 bytes and never more than remain. For example,
            ' length 10000 is read as 4096, 4096 and then 1808 when the stream fills each request.
            Dim numread As Integer = inputStream.Read(buffer, 0, Math.Min(BUFFER_SIZE, to_read))
            Console.WriteLine("read finished, numread={0}", numread)
            ' A zero-byte read while bytes are still expected means the client closed early, and
            ' it is reported as an exception instead of looping forever.
            If numread = 0 Then
                If to_read = 0 Then
                    Exit While
                Else
                    Throw New Exception("client disconnected during post")
                End If
            End If
            to_read = to_read - numread

            'write the bytes read to the output stream
            strm.Write(buffer, 0, numread)
        End While

        ' Rewinds the stream so the caller reads the upload from its first byte.
        strm.Seek(0, System.IO.SeekOrigin.Begin)

        Return strm


    End Function
    ''' <summary>
    ''' Returns a status line and content type followed by SetCookie's text for JSESSIONID, given an
    ''' empty value and DateTime.MinValue as the expiry.
    ''' </summary>
    Public Function sendNoAuthCookies() As String
        Dim sHttpHeader As String = ""
        sHttpHeader = sHttpHeader + "HTTP/1.0 200 OK" & vbCrLf
        sHttpHeader &= "Content-type: text/html" & vbCrLf
        sHttpHeader = sHttpHeader + SetCookie("JSESSIONID", "", DateTime.MinValue)
        Return sHttpHeader
    End Function
    ''' <summary>
    ''' Finds stored RPCookie records whose SessionID equals the request's JSESSIONID value and
    ''' deletes the first one. When nothing matches, the collection is left unchanged.
    ''' </summary>
    Public Sub expireSession(session As ExtendedCookie)
        Dim collection = Me.db.GetCollection(Of RPCookie)("cookies")
        collection.EnsureIndex(Function(x) x.SessionID)
        Dim sessionid As String = session.cookie("JSESSIONID").Value
        Dim matched As IEnumerable(Of RPCookie) = collection.Find(Function(x) x.SessionID.Equals(sessionid))
        If matched IsNot Nothing And matched.Count > 0 Then
            collection.Delete(matched(0).Id)
        End If
    End Sub
    ''' <summary>
    ''' Maps cssTheme to a stylesheet URL. Any value other than dark falls back to the light
    ''' stylesheet.
    ''' </summary>
    Public Function getCSSThemePath() As String
        Dim url As String
        Select Case cssTheme
            Case bootstrapTheme.light
                url = "/css/bootstrap4-charming.min.css"
            Case bootstrapTheme.dark
                url = "/css/bootstrapdark.min.css"
            Case Else
                url = "/css/bootstrap4-charming.min.css"
        End Select
        Return url
    End Function
End Class
