Imports System.Net
Imports System.Net.Sockets
Imports log4net
Imports Newtonsoft.Json.Linq

''' <summary>
''' The Ember+ provider's TCP listener: each consumer that connects gets its own EmberClient, fed by
''' a receive thread, and all of them share one RegistryProvider.
''' </summary>
Public Class GlowListener : Implements IDisposable

    ''' <summary>
    ''' Raised by SendClientCount with a JSON array holding the consumer count, after each accept
    ''' and after each CloseClient that took a consumer out of the list.
    ''' </summary>
    Public Event WebsocketSend(str As String)
    Public Event _RaiseCommand(path As Integer())

    ''' <summary>
    ''' The accept callback, the receive threads and Dispose all touch this list, so each change is
    ''' made under SyncLock on the list itself.
    ''' </summary>
    Public ClientList As New List(Of EmberClient)

    Private _listener As TcpListener
    Private _maxPackageLength As Integer
    Private _delayunits As List(Of DelayUnit)
    ''' <summary>
    ''' One registry serves every consumer; each EmberClient gets this same instance when it is
    ''' accepted.
    ''' </summary>
    Private _registry As New RegistryProvider
    Private _logger As ILog = ProfanityDelay.logger

    ''' <summary>
    ''' A port that cannot be bound is logged and leaves the listener without consumers, as
    ''' tcpServer does.
    ''' </summary>
    Public Sub New(port As Integer, maxPackageLength As Integer, delayunits As List(Of DelayUnit))
        _maxPackageLength = maxPackageLength
        _delayunits = delayunits
        Try
            _listener = New TcpListener(IPAddress.Any, port)
            _listener.Start()
            ' Only one accept is pending at a time, because AcceptSocket starts the next one after
            ' each connection.
            _listener.BeginAcceptSocket(AddressOf AcceptSocket, Nothing)
        Catch ex As Exception
            If _logger IsNot Nothing Then _logger.Error("[EMBER+] cannot listen on port " & port & " - " & ex.Message)
        End Try
    End Sub

    Private Sub AcceptSocket(ar As IAsyncResult)
        Dim socket As Socket
        Try
            socket = _listener.EndAcceptSocket(ar)
            ' The next accept starts before this consumer is set up, so a slow setup does not hold
            ' up other connections. After Dispose stops the listener, EndAcceptSocket throws and
            ' the chain ends.
            _listener.BeginAcceptSocket(AddressOf AcceptSocket, Nothing)
        Catch ex As Exception
            ' the listener was stopped
            Return
        End Try
        Dim client As New EmberClient(Me, socket, _maxPackageLength, _registry, _delayunits, _logger)
        SyncLock ClientList
            ClientList.Add(client)
        End SyncLock
        SendClientCount()
        Dim t As New Thread(Sub() Receive(client))
        ' A background thread does not keep the process alive at shutdown.
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub Receive(client As EmberClient)
        ' Each Receive fills at most _maxPackageLength bytes, and client.Read is given the count
        ' of valid bytes rather than the buffer length.
        Dim buffer(_maxPackageLength - 1) As Byte
        Try
            Do
                Dim socket As Socket = client.Socket
                Dim count As Integer = socket.Receive(buffer)
                ' Zero bytes means the consumer closed its side. A socket error goes to the catch
                ' instead, and both paths end in CloseClient.
                If count = 0 Then Exit Do
                client.Read(buffer, count)
            Loop
        Catch ex As Exception
            If _logger IsNot Nothing Then _logger.Info("[EMBER+] consumer closed - " & ex.Message)
        End Try
        CloseClient(client)
    End Sub

    ''' <summary>Raised by the registry for a parameter a consumer sets; the path is the parameter's.</summary>
    Public Sub RaiseCommand(path As Integer())
        RaiseEvent _RaiseCommand(path)
    End Sub

    Public Sub CloseClient(client As EmberClient)
        Dim removed As Boolean
        SyncLock ClientList
            removed = ClientList.Remove(client)
        End SyncLock
        client.Dispose()
        ' Only the call that removes the client sends a count. A client closed again, for example
        ' after Dispose cleared the list, sends none.
        If removed Then SendClientCount()
    End Sub

    Private Sub SendClientCount()
        Dim jsonStr As New JArray(
            New JObject(
                New JProperty("emberplus", "{""enabled"":""True"", ""guid"":""4a4afd61-c991-4beb-a18c-c6fdec3117f0"",""connectedclients"":" & CStr(ClientList.Count) & "}")
            )
        )
        ' An exception thrown by a WebsocketSend handler is logged here and does not reach the
        ' accept or receive thread.
        Try
            RaiseEvent WebsocketSend(jsonStr.ToString)
        Catch ex As Exception
            If _logger IsNot Nothing Then _logger.Error("[EMBER+] websocket send failed - " & ex.Message)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If _listener IsNot Nothing Then _listener.Stop()
        Catch ex As Exception
        End Try
        Dim clients As List(Of EmberClient)
        SyncLock ClientList
            ' The clients are copied and cleared under the lock but disposed outside it.
            clients = ClientList.ToList()
            ClientList.Clear()
        End SyncLock
        For Each client As EmberClient In clients
            client.Dispose()
        Next
    End Sub
End Class
