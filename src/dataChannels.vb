Imports System.Net.Sockets

''' <summary>
''' Accepts TCP connections on a port and re-raises, through its own dataReceived event, every chunk
''' that any accepted client delivers. The live clients are kept in connectedclients. Accepting runs
''' in ListenStart, either on the caller's thread through connect or on a new thread after a port
''' change. closeConnection or a port change stops it by stopping the listener.
''' </summary>
Public Class tcpDataReceive
    Implements dChannelReceive

    ''' <summary>
    ''' Kept in step with listener, because the port setter rebuilds the listener from this value.
    ''' </summary>
    Private _rxport As Integer
    Public name As String
    Public id As String
    Private listener As System.Net.Sockets.TcpListener
    ''' <summary>
    ''' Within this class the list is guarded by _connectedclientsMutex: the accept loop adds to it,
    ''' each client's Disconnected handler removes from it and StopClients clears it. Code outside
    ''' the class that touches it is not covered by that lock.
    ''' </summary>
    Public connectedclients As New List(Of tcpClientServer)
    Public Event dataReceived(data() As Byte, length As Integer) Implements dChannelReceive.dataReceived
    Public _dataType As dataType = dataType.tcp
    ''' <summary>
    ''' Set only by closeConnection, and nothing in this class reads it.
    ''' </summary>
    Public closeDown As Boolean = False
    Private _accessList As New List(Of accessList)
    Private _loggingEnabled As Boolean = False

    <Newtonsoft.Json.JsonIgnore>
    Public log As log4net.ILog

    ''' <summary>
    ''' Binds nothing yet: the listener is only created for all local addresses on rxport, and it
    ''' starts in Listen or ListenStart. An empty id is replaced by a fresh GUID string.
    ''' </summary>
    Public Sub New(rxport As Integer, log As log4net.ILog, Optional id As String = "")
        If id = "" Then
            Me.id = Guid.NewGuid().ToString()
        Else
            Me.id = id
        End If

        _rxport = rxport
        listener = New System.Net.Sockets.TcpListener(Net.IPAddress.Any, rxport)
        Me.log = log
    End Sub

    Public Sub closeConnection() Implements dChannelReceive.closeConnection

        ' Stopping the listener makes the blocking AcceptTcpClient in ListenStart throw, which
        ' ends the accept loop through its Catch.
        closeDown = True
        listener.Stop()
        ' With the field cleared, the port setter knows not to start a new listener later.
        listener = Nothing
        StopClients()

    End Sub

    ''' <summary>Stops and forgets every accepted client, each in its own Try, under the list mutex.</summary>
    Private Sub StopClients()
        _connectedclientsMutex.WaitOne()
        Try
            For i As Integer = 0 To connectedclients.Count - 1
                ' Each stop_server runs in its own Try, so one failing client does not keep the
                ' rest from being stopped or the list from being cleared.
                Try
                    connectedclients(i).stop_server()
                Catch ex As Exception
                End Try
            Next
            connectedclients.Clear()
        Finally
            ' The mutex is released even if Clear throws, so later adds and removes are not
            ' blocked.
            _connectedclientsMutex.ReleaseMutex()
        End Try

    End Sub

    Public Property port() As Integer Implements dChannelReceive.port
        Get
            Return _rxport
        End Get
        Set
            ' Example: changing 5000 to 5001 stops every client, stops the old listener (its loop
            ' exits on the accept exception) and starts a fresh accept loop on 5001 on a new
            ' thread. Assigning the same value restarts nothing.
            If Value <> _rxport Then
                _rxport = Value
                'stop all connected clients and shutdown listener
                StopClients()
                ' After closeConnection there is no listener to move, so only the port changes.
                If Not listener Is Nothing Then
                    listener.Stop()
                    listener = Nothing
                    listener = New System.Net.Sockets.TcpListener(Net.IPAddress.Any, port)
                    ' A new thread is needed because ListenStart blocks for the listener's whole
                    ' lifetime, so running it inline would hang the caller of the setter.
                    Call New Threading.Thread(AddressOf ListenStart).Start()
                End If
            Else
                _rxport = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Always reports True, whatever the listener state, and ignores assignments.
    ''' </summary>
    Public Property isConnected As Object Implements dChannelReceive.isConnected
        Get
            Return True
        End Get
        Set(value As Object)

        End Set
    End Property

    Public ReadOnly Property type As dataType Implements dChannelReceive.type
        Get
            Return _dataType
        End Get
    End Property

    ''' <summary>
    ''' The setter replaces the list object itself, and addACL and removeAcl then work on the new
    ''' list.
    ''' </summary>
    Public Property accessList As List(Of accessList) Implements dChannelReceive.accessList
        Get
            Return _accessList
        End Get
        Set(value As List(Of accessList))
            _accessList = value
        End Set
    End Property

    Public Property loggingEnabled As Boolean Implements dChannelReceive.loggingEnabled
        Get
            Return _loggingEnabled
        End Get
        Set(value As Boolean)
            _loggingEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Starts the listener without accepting anyone. It logs and returns False when Start throws,
    ''' for example when the port is already bound, and otherwise returns True.
    ''' </summary>
    Public Function Listen() As Boolean
        Try
            listener.Start()

        Catch ex As Exception
            log.Error(ex.Message)
            Return False
        End Try


        Return True
    End Function

    ''' <summary>
    ''' One Mutex is shared by the accept loop, the per-client Disconnected handlers (which run on
    ''' whatever thread raises them) and StopClients.
    ''' </summary>
    Private _connectedclientsMutex As New System.Threading.Mutex
    Public Sub ListenStart()
        ' A port change replaces the field, so this loop keeps to the listener it started with.
        Dim listener As System.Net.Sockets.TcpListener = Me.listener
        Try

            listener.Start()
            ' The loop has no exit test: it ends only when AcceptTcpClient or a later step throws,
            ' such as after the listener is stopped.
            Do
                ' Blocks until a client connects, then wraps the connection together with the port
                ' value current at accept time.
                Dim client As New tcpClientServer(listener.AcceptTcpClient(), port)
                ' Handlers are attached before the client joins the list, so its data and its
                ' disconnect are forwarded from the first event on.
                AddHandler client.dataReceived, Sub(data As Byte(), length As Integer)
                                                    RaiseEvent dataReceived(data, length)
                                                End Sub
                AddHandler client.Disconnected, Sub(c As tcpClientServer)
                                                    _connectedclientsMutex.WaitOne()
                                                    Try
                                                        connectedclients.Remove(c)
                                                    Finally
                                                        _connectedclientsMutex.ReleaseMutex()
                                                    End Try
                                                End Sub

                _connectedclientsMutex.WaitOne()
                Try
                    connectedclients.Add(client)
                Finally
                    _connectedclientsMutex.ReleaseMutex()
                End Try

            Loop Until False
        Catch ex As Exception
            log.Error(ex.Message)
        End Try

        ' Stops the listener this loop started, which after a port change is the old one and not
        ' the field.
        If Not listener Is Nothing Then
            listener.Stop()
        End If

    End Sub

    Public Sub connect() Implements dChannelReceive.connect
        ' Runs the accept loop on the caller's thread, so connect does not return until listening
        ' ends.
        ListenStart()
    End Sub
    Public Sub disconnect() Implements dChannelReceive.disconnect
        closeConnection()
    End Sub

    Public Sub addACL(acl As accessList) Implements dChannelReceive.addACL
        ' Adds without checking for an existing entry with the same id.
        _accessList.Add(acl)
    End Sub

    Public Sub removeAcl(acl As accessList) Implements dChannelReceive.removeAcl
        ' Removes the first entry equal to acl under the list's equality, and does nothing when
        ' none matches.
        _accessList.Remove(acl)
    End Sub
End Class
''' <summary>
''' Receives UDP datagrams on a port and raises dataReceived once per datagram. connect binds a
''' socket and starts a chain of asynchronous receives, where each OnUdpData completion starts the
''' next one. Closing the socket through closeConnection or a port change ends the chain.
''' </summary>
Public Class udpDataReceive
    Implements dChannelReceive

    Public _dataType As dataType = dataType.udp
    Private _rxport As Integer
    Public name As String
    Public id As String
    Public Event dataReceived(data() As Byte, length As Integer) Implements dChannelReceive.dataReceived


    ''' <summary>
    ''' Nothing before connect and after closeConnection; the port setter checks this to decide
    ''' whether to rebind.
    ''' </summary>
    Public receivingUdpClient As System.Net.Sockets.UdpClient
    Public RemoteIpEndPoint As New Net.IPEndPoint(Net.IPAddress.Any, 0)
    Private _accessList As New List(Of accessList)
    Private _loggingEnabled As Boolean = False


    <Newtonsoft.Json.JsonIgnore>
    Public log As log4net.ILog

    Public Sub New(rxport As Integer, log As log4net.ILog, Optional id As String = "")
        If id = "" Then
            Me.id = Guid.NewGuid().ToString()
        Else
            Me.id = id
        End If

        _rxport = rxport
        Me.log = log
    End Sub

    ''' <summary>
    ''' Completion callback for BeginReceive. It runs on a thread-pool thread, so dataReceived
    ''' handlers run there as well.
    ''' </summary>
    Sub OnUdpData(result As System.IAsyncResult)


        Try
            ' this is what had been passed into BeginReceive as the second parameter:
            Dim socket = TryCast(result.AsyncState, UdpClient)
            ' points towards whoever had sent the message:
            Dim source As New Net.IPEndPoint(0, 0)
            ' get the actual message and fill out the source:
            Dim message As Byte() = socket.EndReceive(result, source)

            ' The event is raised before the next BeginReceive, so a slow handler delays reading
            ' the following datagrams. Each raise carries one whole datagram, with length equal to
            ' its byte count.
            RaiseEvent dataReceived(message, message.Length)

            ' schedule the next receive operation once reading is done:
            socket.BeginReceive(AddressOf OnUdpData, socket)

        Catch ex As ObjectDisposedException
            ' The socket was closed by disconnect or a port change, which ends receiving.
        Catch ex As Exception
            log.Error(ex.Message)
            ' The next receive is still started; on a closed socket it throws and receiving ends.
            Try
                ' Uses AsyncState rather than the field, because the field may already hold a
                ' newer client or Nothing.
                CType(result.AsyncState, UdpClient).BeginReceive(AddressOf OnUdpData, result.AsyncState)
            Catch
            End Try
        End Try

    End Sub

    Public Sub closeConnection() Implements dChannelReceive.closeConnection

        If Not receivingUdpClient Is Nothing Then
            ' Closing completes any pending BeginReceive, and OnUdpData then sees an
            ' ObjectDisposedException, which ends the receive chain.
            receivingUdpClient.Close()
            receivingUdpClient = Nothing
        End If

    End Sub

    Public Property port() As Integer Implements dChannelReceive.port
        Get
            Return _rxport
        End Get
        Set
            ' Example: moving from 9000 to 9001 while connected closes the 9000 socket, and
            ' connect binds 9001 at once. A bind failure there throws out of the setter.
            If Value <> _rxport Then
                _rxport = Value
                ' Before connect or after disconnect there is no client, so only the port changes.
                If Not receivingUdpClient Is Nothing Then
                    receivingUdpClient.Close()
                    receivingUdpClient = Nothing
                    connect()
                End If
            Else
                _rxport = Value
            End If
        End Set
    End Property
    Public Property isConnected As Object Implements dChannelReceive.isConnected
        Get
            Return True
        End Get
        Set(value As Object)

        End Set
    End Property

    Public ReadOnly Property type As dataType Implements dChannelReceive.type
        Get
            Return _dataType
        End Get
    End Property

    Public Property accessList As List(Of accessList) Implements dChannelReceive.accessList
        Get
            Return _accessList
        End Get
        Set(value As List(Of accessList))
            _accessList = value
        End Set
    End Property

    Public Property loggingEnabled As Boolean Implements dChannelReceive.loggingEnabled
        Get
            Return _loggingEnabled
        End Get
        Set(value As Boolean)
            _loggingEnabled = value
        End Set
    End Property

    Public Sub connect() Implements dChannelReceive.connect

        Dim ipep As New Net.IPEndPoint(Net.IPAddress.Any, _rxport)

        receivingUdpClient = New UdpClient

        ' Both options are set before Bind, which is where they take effect, so the port can be
        ' shared with other sockets bound the same way.
        receivingUdpClient.Client.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.ReuseAddress, True)
        receivingUdpClient.Client.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.ExclusiveAddressUse, False)
        receivingUdpClient.Client.Bind(ipep)

        ' The client itself is passed as the async state, so OnUdpData keeps using the socket that
        ' began the receive even after the field changes.
        receivingUdpClient.BeginReceive(AddressOf OnUdpData, receivingUdpClient)

    End Sub

    Public Sub disconnect() Implements dChannelReceive.disconnect
        closeConnection()
    End Sub

    Public Sub addACL(acl As accessList) Implements dChannelReceive.addACL
        ' Matches by id, so a second entry with an id already present is ignored.
        Dim res = accessList.Find(Function(x) acl.id = x.id)

        If res Is Nothing Then
            _accessList.Add(acl)
        End If
    End Sub

    Public Sub removeAcl(acl As accessList) Implements dChannelReceive.removeAcl
        ' Looks up by id first, and nothing is removed when no entry has that id.
        Dim res = accessList.Find(Function(x) acl.id = x.id)

        If Not res Is Nothing Then
            _accessList.Remove(acl)
        End If
    End Sub
End Class
''' <summary>
''' Sends datagrams to a configured address and port. No connection is held: connect does nothing,
''' and each send targets the current address and port, so changes to them apply to the next send.
''' enabled gates sending, and loggingEnabled adds each payload to the log.
''' </summary>
Public Class udpDataClientSend
    Implements dChannelSend

    Private udpClient As UdpClient
    Private _address As String
    Private _port As Integer
    Public _ctlid As Integer
    Public id As String
    Private _name As String
    Private _initMsg() As Byte
    Private _enabled As Boolean
    Private _loggingEnabled As Boolean

    <Newtonsoft.Json.JsonIgnore>
    Public log As log4net.ILog

    ''' <summary>
    ''' Order matters: log is set first so the enabled setter can log, and address and port are set
    ''' before it so its message includes them.
    ''' </summary>
    Public Sub New(address As String, port As Integer, init As String, name As String, ctlid As Integer, log As log4net.ILog, enabled As Boolean, id As String)
        Me.log = log
        _address = address
        _port = port
        initMsgString = init
        _name = name
        _ctlid = ctlid
        ' Assigning enabled here writes an Enabled or Disabled line to the log at construction
        ' time.
        Me.enabled = enabled
        Me.id = id
        udpClient = New UdpClient()
    End Sub

    ReadOnly Property enabledInt As Integer
        Get
            If enabled = True Then
                Return 1
            Else
                Return 0
            End If
        End Get
    End Property

    Property enabled As Boolean Implements dChannelSend.enabled
        Get
            Return _enabled
        End Get
        Set(value As Boolean)
            _enabled = value
            Try
                log?.Info("[UDP TX] - " & _address & ":" & port & " - Port has been " & If(value, "Enabled", "Disabled"))
            Catch ex As Exception
                log?.Error("An unexpected error occurred: " & ex.Message)
            End Try

        End Set
    End Property

    ReadOnly Property dataTypeString As String Implements dChannelSend.dataTypeString
        Get
            ' GetName returns the member's name, udp, which is upper-cased to "UDP".
            Return [Enum].GetName(GetType(dataType), ProfanityDelayService.dataType.udp).ToUpper
        End Get
    End Property

    Public ReadOnly Property dataType As dataType
        Get
            Return ProfanityDelayService.dataType.udp
        End Get
    End Property

    Property initMsgString As String Implements dChannelSend.initMsgString
        Get
            Return Helpers.asciiOctets2String(initMsg)
        End Get
        Set(value As String)
            ' VB strings have no escapes, so a typed backslash-n or backslash-r arrives as two
            ' characters and is turned into LF or CR here. Example: A, B, \, r, \, n becomes A, B,
            ' CR, LF, which is four bytes after UTF-8 encoding.
            initMsg = System.Text.Encoding.UTF8.GetBytes(value.Replace("\n", vbLf).Replace("\r", vbCr))
        End Set
    End Property

    Public ReadOnly Property type As dataType Implements dChannelSend.type
        Get
            Return ProfanityDelayService.dataType.udp
        End Get
    End Property

    ''' <summary>
    ''' Always True, since UDP keeps no connection to report on.
    ''' </summary>
    Public Property isConnected As Boolean Implements dChannelSend.isConnected
        Get
            Return True
        End Get
        Set(value As Boolean)

        End Set
    End Property

    Public Property address As String Implements dChannelSend.address
        Get
            Return _address
        End Get
        Set(value As String)
            _address = value
        End Set
    End Property

    Public Property port As Integer Implements dChannelSend.port
        Get
            Return _port
        End Get
        Set(value As Integer)
            _port = value
        End Set
    End Property

    Private Property dChannelSend_id As String Implements dChannelSend.id
        Get
            Return id
        End Get
        Set(value As String)
            id = value
        End Set
    End Property

    Public Property name As String Implements dChannelSend.name
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property

    Public Property initMsg As Byte() Implements dChannelSend.initMsg
        Get
            Return _initMsg
        End Get
        Set(value As Byte())
            _initMsg = value
        End Set
    End Property

    ''' <summary>
    ''' Does nothing, because the socket is made in the constructor and addressed on each send.
    ''' </summary>
    Public Sub connect() Implements dChannelSend.connect
    End Sub

    Private Property dChannelSend_ctlid As Integer Implements dChannelSend.ctlid
        Get
            Return _ctlid
        End Get
        Set(value As Integer)
            _ctlid = value
        End Set
    End Property

    Public Property loggingEnabled As Boolean Implements dChannelSend.loggingEnabled
        Get
            Return _loggingEnabled
        End Get
        Set(value As Boolean)
            _loggingEnabled = value
            log?.Info("[UDP TX] - " & address & ":" & port & " - Port Logging has been " & If(value, "Enabled", "Disabled"))
        End Set
    End Property

    Public Sub disconnect() Implements dChannelSend.disconnect
        ' After this the client is Nothing, so any later send fails inside its Try and is only
        ' logged.
        udpClient.Close()
        udpClient = Nothing
    End Sub

    Public Sub send(data() As Byte) Implements dChannelSend.send
        Try
            If enabled = True Then
                ' Connect on a UdpClient only fixes the default remote endpoint, which the Send
                ' overload without an endpoint needs. Redoing it on each send picks up address or
                ' port changes.
                udpClient.Connect(address, port)
                udpClient.Send(data, data.Length)
                ' The payload is logged decoded as UTF-8, so non-text bytes appear as replacement
                ' characters.
                If loggingEnabled = True Then log.Info("[UDP TX] - " & address & ":" & port & " - " + System.Text.Encoding.UTF8.GetString(data))
            End If
        Catch ex As Exception
            ' On failure the payload is logged at Info and the exception message at Error, and the
            ' exception is not rethrown.
            log.Info("[UDP TX ERROR] - " & address & ":" & port & " - " + System.Text.Encoding.UTF8.GetString(data))
            log.Error(ex.Message)
        End Try
    End Sub

End Class
''' <summary>
''' Sends data over an outgoing TCP connection wrapped in TCPConnection. After each disconnect or
''' socket error it re-creates that connection 15 seconds later, until closeConnect sets closeDown.
''' On every successful connect, the initial message, if there is one, goes out first.
''' </summary>
Public Class tcpDataClientSend
    Implements dChannelSend

    Public txport As Integer
    Public txaddress As String
    Public name As String
    Public _ctlid As Integer
    Public id As String
    Public tcpCtx As TCPConnection
    Private _connected As Boolean
    Public initMsg() As Byte
    Public sendInitMsg As Boolean
    Public closeDown As Boolean

    <Newtonsoft.Json.JsonIgnore>
    Public log As log4net.ILog

    Public Sub New(address As String, port As Integer, init As String, name As String, ctlid As Integer, log As log4net.ILog, enabled As Boolean, id As String)
        Me.log = log
        txaddress = address
        txport = port
        initMsgString = init
        ' Derived once from the constructor's init string: an empty string gives zero bytes and no
        ' initial message. Later changes to initMsgString do not update this flag.
        sendInitMsg = initMsg.Length > 0
        Me.name = name
        _ctlid = ctlid
        ' log, address and port are set before this line so the setter's log line is complete.
        Me.enabled = enabled
        Me.id = id
    End Sub

    ReadOnly Property enabledInt As Integer
        Get
            If enabled = True Then
                Return 1
            Else
                Return 0
            End If
        End Get
    End Property
    ReadOnly Property dataTypeString As String Implements dChannelSend.dataTypeString
        Get
            Return [Enum].GetName(GetType(dataType), dataType.tcp).ToUpper
        End Get
    End Property
    ReadOnly Property type As dataType Implements dChannelSend.type
        Get
            Return ProfanityDelayService.dataType.tcp
        End Get
    End Property

    Property initMsgString As String Implements dChannelSend.initMsgString
        Get
            Return Helpers.asciiOctets2String(initMsg)
        End Get
        Set(value As String)
            initMsg = System.Text.Encoding.UTF8.GetBytes(value.Replace("\n", vbLf).Replace("\r", vbCr))
        End Set
    End Property

    Public Property isConnected As Boolean Implements dChannelSend.isConnected
        Get
            Return _connected
        End Get
        Set(value As Boolean)
            _connected = value
        End Set
    End Property

    Public Property address As String Implements dChannelSend.address
        Get
            Return txaddress
        End Get
        Set(value As String)
            txaddress = value
        End Set
    End Property

    Public Property port As Integer Implements dChannelSend.port
        Get
            Return txport
        End Get
        Set(value As Integer)
            txport = value
        End Set
    End Property

    ''' <summary>
    ''' The setter ignores assignments made through the interface; the public id field can still be
    ''' changed directly.
    ''' </summary>
    Private Property dChannelSend_id As String Implements dChannelSend.id
        Get
            Return id
        End Get
        Set(value As String)

        End Set
    End Property

    Private Property dChannelSend_name As String Implements dChannelSend.name
        Get
            Return name
        End Get
        Set(value As String)
            name = value
        End Set
    End Property

    ''' <summary>
    ''' Assignments through the interface are ignored here too; only the public initMsg field or
    ''' initMsgString changes the bytes.
    ''' </summary>
    Private Property dChannelSend_initMsg As Byte() Implements dChannelSend.initMsg
        Get
            Return initMsg
        End Get
        Set(value As Byte())

        End Set
    End Property

    Private Property dChannelSend_ctlid As Integer Implements dChannelSend.ctlid
        Get
            Return _ctlid
        End Get
        Set(value As Integer)
            _ctlid = value
        End Set
    End Property
    Private _enabled As Boolean

    Public Property enabled As Boolean Implements dChannelSend.enabled
        Get
            Return _enabled
        End Get
        Set(value As Boolean)
            _enabled = value
            log?.Info("[TCP TX] - " & address & ":" & port & " - Port has been " & If(value, "Enabled", "Disabled"))
        End Set
    End Property

    Private _loggingEnabled As Boolean
    Public Property loggingEnabled As Boolean Implements dChannelSend.loggingEnabled
        Get
            Return _loggingEnabled
        End Get
        Set(value As Boolean)
            _loggingEnabled = value
            log?.Info("[TCP TX] - " & address & ":" & port & " - Port logging has been " & If(value, "Enabled", "Disabled"))
        End Set
    End Property

    Public Sub closeConnect()
        ' closeDown is assigned only here, so afterwards no disconnect or socket error schedules
        ' another StartConnect, and retries already scheduled skip their action.
        closeDown = True
        If Not tcpCtx Is Nothing Then
            tcpCtx.Disconnect()
            tcpCtx = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Any existing connection is disconnected and disposed first, so each instance holds at most
    ''' one TCPConnection. Handlers are attached before Connect so an early Connected event is not
    ''' missed.
    ''' </summary>
    Public Sub StartConnect()
        If Not tcpCtx Is Nothing Then
            tcpCtx.Disconnect()
            tcpCtx.Dispose()
            tcpCtx = Nothing
        End If

        tcpCtx = New TCPConnection(txaddress, txport)
        AddHandler tcpCtx.Connected, AddressOf ctxConnected
        AddHandler tcpCtx.Disconnected, AddressOf Disconnected
        AddHandler tcpCtx.SockError, AddressOf SocketError
        AddHandler tcpCtx.DataReceived, AddressOf DataReceived
        tcpCtx.Connect()
    End Sub

    Public Sub sendData(data() As Byte)
        ' Unlike send, this has no Try and no enabled check, and it throws if StartConnect has not
        ' run or closeConnect has cleared tcpCtx.
        tcpCtx.SendData(data)
    End Sub

    Public Sub ctxConnected(sender As TCPConnection)
        isConnected = True
        ' initMsg is sent on every reconnect too, ahead of any data sent afterwards through send.
        If sendInitMsg = True Then
            tcpCtx.SendData(initMsg)
        End If
    End Sub


    'tx data received from remote
    Public Sub DataReceived(sender As TCPConnection, Data As String, BytesReceived As Long)
    End Sub

    Public Sub Disconnected(sender As TCPConnection, e As Exception)
        log.Error("[TCP TX DISCONNECTED] - " & address & ":" & port)
        log.Error("[TCP TX DISCONNECTED - ERROR] - " & e.Message)
        isConnected = False
        ' Example: a drop at time t schedules StartConnect for about t + 15 s; calling
        ' closeConnect in between makes Execute skip it.
        If closeDown = False Then
            ' Execute is not awaited, so this handler returns at once and the retry runs after the
            ' delay.
            Execute(AddressOf StartConnect, 15000)
        End If
    End Sub

    Public Sub SocketError(errormsg As String, sender As TCPConnection)
        log.Error("[TCP TX ERROR] - " & address & ":" & port)
        log.Error(errormsg)
        isConnected = False
        ' Follows the same retry path as Disconnected.
        If closeDown = False Then
            Execute(AddressOf StartConnect, 15000)
        End If
    End Sub

    Public Sub connect() Implements dChannelSend.connect
        StartConnect()
    End Sub

    Public Sub disconnect() Implements dChannelSend.disconnect
        closeConnect()
    End Sub

    Public Sub send(data() As Byte) Implements dChannelSend.send
        Try
            If enabled = True Then
                ' Throws into the Catch when tcpCtx is Nothing, and the data is not kept for
                ' later.
                tcpCtx.SendData(data)
                If loggingEnabled = True Then log.Info("[TCP TX] - " & address & ":" & port & " - " + System.Text.Encoding.UTF8.GetString(data))
            End If
        Catch ex As Exception
            log.Error("[TCP TX ERROR] - " & address & ":" & port)
            log.Error(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Waits timeoutInMilliseconds and checks closeDown again after the wait, running action only
    ''' if it is still False.
    ''' </summary>
    Async Function Execute(action As System.Action, timeoutInMilliseconds As Integer) As Task
        Await Task.Delay(timeoutInMilliseconds)
        If closeDown = False Then
            action()
        End If
    End Function

End Class
