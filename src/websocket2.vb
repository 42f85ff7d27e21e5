Imports System.Net
Imports System.Net.Sockets
Imports WebSocketSharp.Server
Imports WebserverResources
Imports System.Security.Cryptography.X509Certificates

Public Class websocket2
    Public server As WebSocketSharp.Server.WebSocketServer
    Public sslcert As String = ""
    Public usessl As Boolean = False
    Public sslpass As String = ""
    Public port As Integer = 8090
    Public Sub New(ByVal port As Integer, ByVal usessl As Boolean, ByVal delayUnits As List(Of DelayUnit), Optional ByVal cert As X509Certificate2 = Nothing)
        Me.sslcert = sslcert
        Me.sslpass = sslpass
        Me.usessl = usessl
        Me.port = port

        ' Any failure here is swallowed and leaves server as Nothing, which listen checks before
        ' starting.
        Try
            ' SSL is requested only when a certificate is passed; with no certificate the server
            ' is plain even if usessl is True.
            Me.server = New WebSocketSharp.Server.WebSocketServer(IPAddress.Any, port, If(cert IsNot Nothing, Me.usessl, False))
            ' The certificate is set only after construction, and only when the server actually
            ' came up secure.
            If Me.server.IsSecure And cert IsNot Nothing Then
                Me.server.SslConfiguration.ServerCertificate = cert
            End If

            ' Each new session at the root path gets its own bdssocket, but all of them share the
            ' same delayUnits list instance.
            Me.server.AddWebSocketService(Of bdssocket)("/", Function() New bdssocket(delayUnits))
        Catch ex As Exception
        End Try
    End Sub
    Public Sub listen()
        If Me.server IsNot Nothing Then
            Me.server.Start()
        End If

    End Sub
    Public Sub StopListening()
        Me.server.Stop()
    End Sub
    Public Sub BroadcastMessage(ByVal message As String)
        BroadcastMessage(Me.server.WebSocketServices("/"), message)
    End Sub
    Public Sub BroadcastDebugMessage(ByVal message As String)
        BroadcastDebugMessage(Me.server.WebSocketServices("/"), message)
    End Sub
    ''' <summary>
    ''' The broadcast bodies work on the bdssocket host of any server, so Http uses them for its own
    ''' websocket at "/". Every session gets the message once, debug sessions included.
    ''' </summary>
    Public Shared Sub BroadcastMessage(host As WebSocketServiceHost, ByVal message As String)
        host.Sessions.Broadcast(message)
    End Sub
    Public Shared Sub BroadcastDebugMessage(host As WebSocketServiceHost, ByVal message As String)
        ' Every session at the root path is cast to bdssocket, which holds because the service at
        ' that path was registered with that type only.
        For Each session As bdssocket In host.Sessions.Sessions
            If session.SendDebugMessage = True Then
                session.Context.WebSocket.Send(message)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Sends the binary meter frame only to sessions whose SendMeterMessage flag is set, looking
    ''' each one up again by index on the root host.
    ''' </summary>
    Public Sub BroadcastMeterMessage(ByVal message() As Byte)

        For cc = 0 To Me.server.WebSocketServices("/").Sessions.Count - 1
            If TryCast(Me.server.WebSocketServices("/").Sessions.Sessions(cc), bdssocket).SendMeterMessage = True Then
                Me.server.WebSocketServices("/").Sessions.Sessions(cc).Context.WebSocket.Send(message)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Unlike the meter and debug variants, this byte overload reaches every session at the root
    ''' path with no flag check.
    ''' </summary>
    Public Sub BroadcastMessage(ByVal message() As Byte)
        Me.server.WebSocketServices("/").Sessions.Broadcast(message)
    End Sub
    Public Sub BroadcastAxiaMessage(ByVal message As String)
        BroadcastAxiaMessage(Me.server.WebSocketServices("/"), message)
    End Sub
    ''' <summary>
    ''' Same filtering as the debug broadcast, keyed on SendAxiaMessage instead.
    ''' </summary>
    Public Shared Sub BroadcastAxiaMessage(host As WebSocketServiceHost, ByVal message As String)

        For Each session As bdssocket In host.Sessions.Sessions
            If session.SendAxiaMessage = True Then
                session.Context.WebSocket.Send(message)
            End If
        Next
    End Sub
End Class
