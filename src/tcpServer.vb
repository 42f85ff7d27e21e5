' Accepts TCP clients on a port and relays what each client sends to the other connected clients,
' either at once or after a delay taken from a DelayUnit. tcpServer runs a blocking accept loop,
' hands each socket to a tcpControl, re-raises that client's WebsocketSend as its own event, and
' reports stops and failures through RaiseFailure and RestartService. Logger4net builds the
' log4net loggers and appenders that each server writes to. tcpControlData keeps every live
' connection in one shared list guarded by a Mutex. For each connection it chains asynchronous
' reads and passes each message to ProcessMessage, which either broadcasts it at once or queues
' the broadcast on that connection's Scheduler.
Imports log4net
Imports log4net.Config
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Each instance owns one listener and one logger whose name carries the instance id, and whose
''' file name carries the port and start time, so servers never write to each other's log.
''' </summary>
Public Class tcpServer
    Public port As Integer
    Dim listener As TcpListener
    ''' <summary>
    ''' The constructor adds to this list only if it reaches its last step, and StopListening
    ''' removes from it, so ListenerCount counts servers that were built without error and not yet
    ''' stopped, whether or not they ever listened.
    ''' </summary>
    Public Shared all_servers As New List(Of tcpServer)
    Public stop_server As Boolean = False
    Public DelayUnits As List(Of DelayUnit)
    Public Event RaiseFailure(port As Integer)
    Public Event WebsocketSend(str As String)
    Public Event RestartService()
    Public EPLicence As Licence
    Public datalogger As ILog
    Public log As ILog
    Public id As String = Guid.NewGuid.ToString()
    ''' <summary>
    ''' Any exception is swallowed, so a caller gets an instance even when building the logger or
    ''' listener failed part way.
    ''' </summary>
    Sub New(port As Integer, delayUnits As List(Of DelayUnit))
        Try
            Me.port = port
            Me.DelayUnits = delayUnits
            Me.log = LogManager.GetLogger("TCPControlAppender" & id)
            ' BasicConfigurator only runs while the repository is unconfigured, so the first
            ' server installs a console appender and later servers leave the existing
            ' configuration alone.
            If Not LogManager.GetRepository().Configured Then BasicConfigurator.Configure()
            Logger4net.SetLevel("TCPControlAppender" & id, "INFO")
            Dim log_appender As log4net.Appender.IAppender = Logger4net.CreateFileAppender("TCPControlAppender_" & id, AppDomain.CurrentDomain.BaseDirectory & "\logs\tcpcontrol\tcpcontrolserver_" & port & "_" & DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss") & ".log")
            Logger4net.AddAppender(log, log_appender)
            ' IPAddress.Any binds every local interface; the listener is only created here and
            ' does not accept until Listen starts it.
            listener = New TcpListener(IPAddress.Any, port)
            all_servers.Add(Me)
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Loop flag for Listen. A thread blocked in AcceptTcpClient only leaves the loop when the
    ''' listener is stopped and the accept throws.
    ''' </summary>
    Public listenbool As Boolean = False
    Public ReadOnly Property ListenerCount As Integer
        Get
            Return all_servers.Count
        End Get
    End Property
    ''' <summary>
    ''' The port is stored first because RestartServer builds the new listener from Me.port. The
    ''' chain ends in Listen, so this call blocks its caller for as long as the new listener runs.
    ''' </summary>
    Public Sub ChangePort(ByVal port As Integer)
        Me.port = port
        ClearPort()
    End Sub

    ''' <summary>
    ''' Runs on the caller's thread until the accept loop ends. It then raises RestartService, after
    ''' RaiseFailure if the end came from an exception.
    ''' </summary>
    Public Sub Listen()
        Try
            listenbool = True
            listener.Start()
        Catch ex As Exception
            Me.log.Error("[TCP CONTROL] Listener Start Port Failure - " & ex.ToString)
            RaiseEvent RaiseFailure(Me.port)
        End Try
        Try
            Do While listenbool
                ' AcceptTcpClient blocks here. Stopping the listener makes it throw, and that
                ' exception is how the loop ends. A client that is gone before it is read ends only
                ' itself.
                Dim accepted As TcpClient = listener.AcceptTcpClient
                Dim client As tcpControl = Nothing
                Try
                    client = New tcpControl(accepted, Me.DelayUnits, Me.port, Me.log)
                    ' The lambda re-raises each client's WebsocketSend as this server's event, so
                    ' a handler subscribes once per server rather than once per client.
                    AddHandler client.WebsocketSend, Sub(str As String) RaiseEvent WebsocketSend(str)
                    client.Start()
                Catch ex As Exception
                    ' If the tcpControl was never built, only the raw socket exists and is closed;
                    ' otherwise the wrapper closes it. Either way the loop goes on to the next
                    ' accept.
                    If client Is Nothing Then accepted.Close() Else client.CloseClient()
                End Try
            Loop
        Catch x As ThreadAbortException
            ' The runtime re-throws a ThreadAbortException when this handler ends, so after an
            ' abort the RestartService below is not reached.
            RaiseEvent RaiseFailure(Me.port)
        Catch ex As Exception
            Me.log.Error("[TCP CONTROL] Port Failure - " & ex.ToString)
            RaiseEvent RaiseFailure(Me.port)
        End Try
        ' Raised after any non-abort end, including a stop by StopListening or ClearPort. Whoever
        ' handles it decides whether listening starts again.
        RaiseEvent RestartService()
    End Sub

    ''' <summary>
    ''' Another thread blocked in Listen sees its accept fail and raises RaiseFailure and
    ''' RestartService. The calling thread then takes over listening through RestartServer.
    ''' </summary>
    Public Sub ClearPort()
        Try
            listenbool = False
            ' After StopListening the field is Nothing, so this throws, the catch logs it and no
            ' restart happens.
            listener.Stop()
            listener = Nothing
            RestartServer()
        Catch ex As Exception
            Me.log.Error("[TCP CONTROL] Close Port Failure - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Always binds IPAddress.Any on the current port and then blocks in Listen. Errors from
    ''' building the listener, or any that escape Listen's own handlers, are logged here.
    ''' </summary>
    Public Sub RestartServer()
        Try
            listener = New TcpListener(IPAddress.Any, port)
            Listen()
        Catch ex As Exception
            Me.log.Error("[TCP CONTROL] Restart Port Failure - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' After this, a blocked accept in Listen fails, so RaiseFailure and RestartService fire. The
    ''' restart stops this server again while a DEL may still be stopping it: one at a time.
    ''' </summary>
    Public Sub StopListening()
        ' Removal comes before the lock, so ListenerCount drops even if stopping then throws.
        all_servers.Remove(Me)
        SyncLock Me
            If listener IsNot Nothing Then
                listener.Stop()
                listener.Stop()
                ' The underlying socket is closed as well, and the field is cleared so a second
                ' call finds Nothing and does nothing.
                listener.Server.Close()
                listener = Nothing
            End If
        End SyncLock
    End Sub
End Class

''' <summary>
''' Every helper casts to Hierarchy.Logger, which holds only for loggers from log4net's default
''' hierarchy repository; any other logger type makes the cast throw.
''' </summary>
Public Class Logger4net
    Sub New()

    End Sub
    ''' <summary>
    ''' Resolves the logger by name. LogManager returns one logger per name, so this reaches the
    ''' same logger as the ILog overload given that name.
    ''' </summary>
    Sub AddAppender(loggerName As String, appender As log4net.Appender.IAppender)
        CType(LogManager.GetLogger(loggerName).Logger, log4net.Repository.Hierarchy.Logger).AddAppender(appender)
    End Sub
    Public Shared Sub AddAppender(log As log4net.ILog, appender As log4net.Appender.IAppender)
        CType(log.Logger, log4net.Repository.Hierarchy.Logger).AddAppender(appender)
    End Sub
    Public Shared Sub RemoveAppender(log As log4net.ILog, appender As log4net.Appender.IAppender)
        CType(log.Logger, log4net.Repository.Hierarchy.Logger).RemoveAppender(appender)
    End Sub

    Public Shared Sub SetLevel(loggerName As String, levelName As String)
        Dim log As log4net.Repository.Hierarchy.Logger = CType(log4net.LogManager.GetLogger(loggerName).Logger, log4net.Repository.Hierarchy.Logger)

        ' The level is looked up by name in this hierarchy's LevelMap, so levelName must be a
        ' registered level name such as INFO.
        log.Level = log.Hierarchy.LevelMap(levelName)
    End Sub
    ''' <summary>
    ''' ActivateOptions runs only after all properties are set, on the layout before it is assigned
    ''' and on the appender last, since log4net applies the settings on activation.
    ''' </summary>
    Public Shared Function CreateFileAppender(name As String, fileName As String) As log4net.Appender.IAppender
        Dim appender As log4net.Appender.RollingFileAppender = New log4net.Appender.RollingFileAppender()
        appender.Name = name
        appender.File = fileName
        appender.AppendToFile = True
        ' Rolls to a new file by date. With StaticLogFileName False and
        ' PreserveLogFileNameExtension True, the -yyyyMMdd suffix goes before the extension, so
        ' x.log is written as x-yyyyMMdd.log.
        appender.RollingStyle = log4net.Appender.RollingFileAppender.RollingMode.Date
        appender.MaximumFileSize = "30000KB"
        appender.MaxSizeRollBackups = 10
        appender.DatePattern = "-yyyyMMdd"
        appender.StaticLogFileName = False
        appender.PreserveLogFileNameExtension = True
        Dim layout As log4net.Layout.PatternLayout = New log4net.Layout.PatternLayout()
        layout.ConversionPattern = "%date [%-5level] - %message%newline"
        ' MinimalLock opens the file only around each write, so other processes can read or move
        ' it between writes, at the cost of an open and close per message.
        appender.LockingModel = New log4net.Appender.FileAppender.MinimalLock()
        layout.ActivateOptions()
        appender.Layout = layout
        appender.ActivateOptions()
        Return appender
    End Function
    ''' <summary>
    ''' Returns Nothing instead of throwing. This happens for a host name that resolves to no
    ''' address, and for any exception, such as an unknown host or a port string that is not a
    ''' number when it is converted to RemotePort. A host name is replaced by its first resolved
    ''' address, which may be IPv4 or IPv6.
    ''' </summary>
    Public Shared Function CreateUDPAppender(name As String, remoteaddress As String, remoteport As String) As log4net.Appender.IAppender
        Try

            Dim address As IPAddress = Nothing
            IPAddress.TryParse(remoteaddress, address)
            If address Is Nothing Then 'not an ip address
                Dim he = Dns.GetHostEntry(remoteaddress)
                If he.AddressList.Count > 0 Then
                    remoteaddress = he.AddressList(0).ToString
                Else
                    Return Nothing
                End If
            End If
            Dim appender As log4net.Appender.UdpAppender = New log4net.Appender.UdpAppender()
            appender.Name = name

            appender.RemoteAddress = IPAddress.Parse(remoteaddress)
            appender.RemotePort = remoteport
            ' LocalPort 0 lets the system choose the sending port.
            appender.LocalPort = 0

            Dim layout As log4net.Layout.PatternLayout = New log4net.Layout.PatternLayout
            layout.ConversionPattern = "%date [%-5level] - %message%newline"
            layout.ActivateOptions()
            appender.Layout = layout
            appender.ActivateOptions()
            Return appender
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

End Class

''' <summary>
''' One instance exists per accepted socket. The constructor registers it and starts reading, and
''' the read chain runs until CloseClient clears _client and removes it from the list.
''' </summary>
Public Class tcpControlData

    Dim _client As TcpClient
    Dim data As Byte()
    ''' <summary>
    ''' Holds every live connection across all ports. The shown code touches it only under
    ''' AllClientsMutex, and because a Mutex can be re-entered by the thread that owns it,
    ''' CloseClient can run inside the list walks.
    ''' </summary>
    Public Shared AllConnectedClientList As New List(Of tcpControlData)
    ''' <summary>
    ''' The object in this shared field is the lock in ProcessMessage, so messages from every
    ''' connection choose their delay and get queued one at a time.
    ''' </summary>
    Public Shared messageLock As String = ""
    Public messageReceived As String
    Public whoDisconnected As String
    Public whoConnected As String
    Public whologgedin As Boolean
    Public whologgedin_dst As Boolean
    Public whologgedin_src As Boolean
    ''' <summary>
    ''' Is \r\n terminated
    ''' </summary>
    ''' <remarks></remarks>
    Public is_crlf As Boolean
    Private Shared AllClientsMutex As Mutex = New Mutex()
    Dim _subtoBuild As Boolean = False
    Dim _subtoExit As Boolean = False
    Public port As Integer
    Public id As String = Guid.NewGuid().ToString
    Public DelayUnit As DelayUnit
    ''' <summary>
    ''' Each connection has its own scheduler, so the broadcasts it queues sit apart from those of
    ''' other connections.
    ''' </summary>
    Public scheduler As Scheduler = New Scheduler

    Public datalogger As ILog
    Public log As ILog
    ''' <summary>
    ''' These events are Shared, so one handler sees connects and disconnects from every instance.
    ''' Each carries the remote endpoint text, address and port.
    ''' </summary>
    Public Shared Event whocon(whoConnected As String)
    Public Shared Event whodiscon(whoDisconnected As String)
    ''' <summary>
    ''' Public properties like this one can be named as the subclass filter of broadcastmessage.
    ''' Fields such as whologgedin cannot, since only GetProperty is consulted.
    ''' </summary>
    Public Property subtoBuild() As Boolean
        Get
            Return _subtoBuild
        End Get
        Set(ByVal value As Boolean)
            _subtoBuild = value
        End Set
    End Property
    Public Property subtoExit() As Boolean
        Get
            Return _subtoExit
        End Get
        Set(ByVal value As Boolean)
            _subtoExit = value
        End Set
    End Property

    Private _clientIP As String

    ''' <summary>
    ''' The check runs under the list mutex, so of two threads closing the same client only the
    ''' first closes it and raises whodiscon with its address.
    ''' </summary>
    Private Sub CloseClient()
        AllClientsMutex.WaitOne()
        Try
            If _client IsNot Nothing Then
                _client.Close()
                _client = Nothing
                Me.whoDisconnected = _clientIP
                _clientIP = Nothing
                AllConnectedClientList.Remove(Me)
                RaiseEvent whodiscon(Me.whoDisconnected)
            End If
        Finally
            AllClientsMutex.ReleaseMutex()
        End Try
    End Sub
    Sub New(client As TcpClient, delayUnit As DelayUnit, port As Integer, log As ILog)
        Me.log = log
        Me.DelayUnit = delayUnit
        _client = client
        ' These timeouts bound the blocking writes in SendMessage and broadcastmessage. The reads
        ' here are asynchronous, so ReceiveTimeout does not bound them.
        _client.SendTimeout = TCPConnection.DefaultSendTimeoutMs
        _client.ReceiveTimeout = TCPConnection.DefaultReceiveTimeoutMs
        ' This endpoint text, copied into whoConnected, is the identity that broadcastmessage
        ' compares with the sender and that disconnectConnectedClient matches.
        _clientIP = client.Client.RemoteEndPoint.ToString
        Me.port = port
        AllClientsMutex.WaitOne()
        Try
            AllConnectedClientList.Add(Me)
        Finally
            AllClientsMutex.ReleaseMutex()
        End Try
        Me.whoConnected = _clientIP
        Me.whologgedin = False
        RaiseEvent whocon(Me.whoConnected)
        ' The array length equals ReceiveBufferSize: with a size of 8192, the indexes run 0 to
        ' 8191, which matches the count given to BeginRead.
        ReDim data(_client.ReceiveBufferSize - 1)

        _client.GetStream().BeginRead(data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
    End Sub

    Public Sub DumpQueuedCommand()
        scheduler.DumpScheduledTasks()
    End Sub
    ''' <summary>
    ''' Each call finishes one read and then starts the next, so at most one read per client is
    ''' outstanding on the shared data buffer.
    ''' </summary>
    Public Sub ReceiveMessage(ar As IAsyncResult)
        Try
            If _client.Connected Then
                Dim bytesRead As Integer
                SyncLock _client.GetStream()
                    bytesRead = _client.GetStream().EndRead(ar)
                End SyncLock
                ' Zero bytes means the peer closed its side of the connection.
                If bytesRead < 1 Then
                    'the client has disconnected from the server
                    CloseClient()
                    Exit Sub
                End If
                Try
                    'received byte buffer to string :
                    Dim ReceivedBytes As Byte() = New Byte(bytesRead - 1) {}
                    Array.Copy(data, ReceivedBytes, bytesRead)

                    log.Info("[TCP RX]:" & _client.Client.RemoteEndPoint.ToString() & " - " & System.Text.Encoding.UTF8.GetString(Helpers.ConvertNonAscii(ReceivedBytes), 0, bytesRead))
                    ' The sender is this client's endpoint text, which keeps broadcastmessage from
                    ' echoing the message back to it. The third argument is the local address the
                    ' client connected to.
                    ProcessMessage(ReceivedBytes, _clientIP, CType(_client.Client.LocalEndPoint, IPEndPoint).Address.ToString)
                Catch ex As Exception

                End Try

                ' The read is re-armed even when processing threw, since that catch is empty. Only
                ' a lost connection or a failed read ends the chain.
                SyncLock _client.GetStream()
                    If _client.Connected Then
                        _client.GetStream().BeginRead(data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            ' A failed read, such as a reset by the peer, ends the client.
            CloseClient()
        End Try

    End Sub
    ''' <summary>
    ''' ASCII encoding turns each character above 127 into a question mark. Any failure, including a
    ''' write timeout, is logged and closes this client.
    ''' </summary>
    Public Sub SendMessage(message As String)
        Try
            SyncLock _client.GetStream()
                Dim NetStream = _client.GetStream()
                Dim SendingBuffer = Encoding.ASCII.GetBytes(message)
                If _client.Connected Then
                    log.Info("[TCP TX] - " & _client.Client.RemoteEndPoint.ToString() & " - " & System.Text.Encoding.UTF8.GetString(Helpers.ConvertNonAscii(SendingBuffer), 0, SendingBuffer.Length))
                    NetStream.Write(SendingBuffer, 0, SendingBuffer.Length)
                    NetStream.Flush()
                End If
            End SyncLock
        Catch ex As Exception
            If log IsNot Nothing Then log.Error("[TCP TX ERROR] - " & _clientIP & " - " & ex.Message)
            CloseClient()
        End Try
    End Sub
    Public Sub purgeConnectedClients()

        ' No port filter is applied: every client in the shared list is closed, including this
        ' one, and taken off the list. The walk holds the mutex and goes backwards, so the
        ' removals shift no entry that has not been visited yet.
        AllClientsMutex.WaitOne()
        Try
            For index = AllConnectedClientList.Count - 1 To 0 Step -1
                Dim aclient = AllConnectedClientList.Item(index)
                Try
                    ' CloseClient takes the same mutex again, which this thread already owns, so
                    ' it does not deadlock.
                    aclient.CloseClient()
                Catch ex As Exception
                    log.Info("[TCP TX ERROR]:" & _client.Client.RemoteEndPoint.ToString() & " - " & ex.Message)
                End Try

            Next
        Finally
            AllClientsMutex.ReleaseMutex()
        End Try

    End Sub

    Public Sub disconnectConnectedClient(ip As String, port As String)

        ' Walking backwards under the mutex keeps indexes valid after CloseClient's removal.
        AllClientsMutex.WaitOne()
        Try
            For index = AllConnectedClientList.Count - 1 To 0 Step -1
                Dim aclient = AllConnectedClientList.Item(index)
                ' The text ip & ":" & port must equal the stored endpoint text exactly, including
                ' the brackets an IPv6 endpoint carries.
                If aclient.whoConnected = ip & ":" & port Then
                    aclient.CloseClient()
                End If
            Next
        Finally
            AllClientsMutex.ReleaseMutex()
        End Try

    End Sub

    ''' <summary>
    ''' Closes only the socket. The entry stays in the list and _client is kept, so a later
    ''' CloseClient still removes it and raises whodiscon.
    ''' </summary>
    Sub stop_server()
        _client.Close()


    End Sub
    ''' <summary>
    ''' subclass names a Boolean property as a filter: with "subtoBuild", only clients whose
    ''' subtoBuild is True receive msg. An empty or unknown name sends to every client except the
    ''' sender.
    ''' </summary>
    Shared Sub broadcastmessage(msg As Byte(), sender As String, Optional subclass As String = "")
        ' The list is copied under its mutex, so clients that connect or leave on other threads
        ' during the sends skip or shift no entry.
        Dim clients As tcpControlData()
        AllClientsMutex.WaitOne()
        Try
            clients = AllConnectedClientList.ToArray()
        Finally
            AllClientsMutex.ReleaseMutex()
        End Try
        For index = 0 To clients.Length - 1
            Try
                Dim aclient = clients(index)
                Dim clientEndPoint As String = aclient.whoConnected
                If clientEndPoint <> sender Then
                    If subclass <> "" And (Not aclient.GetType().GetProperty(subclass) Is Nothing) Then
                        Dim subscribed As Object = aclient.GetType().GetProperty(subclass).GetValue(aclient)
                        If subscribed Then
                            Dim NetStream = aclient._client.GetStream()
                            aclient.log.Info("[TCP TX] - " & aclient._client.Client.RemoteEndPoint.ToString() & " - " & System.Text.Encoding.UTF8.GetString(Helpers.ConvertNonAscii(msg), 0, msg.Length))

                            ' GetStream returns the same stream each time, so this lock is shared
                            ' with SendMessage, and a broadcast and a direct send to one client
                            ' never interleave their bytes.
                            SyncLock NetStream
                                NetStream.Write(msg, 0, msg.Length)
                                NetStream.Flush()
                            End SyncLock
                        End If
                    Else
                        Dim NetStream = aclient._client.GetStream()
                        aclient.log.Info("[TCP TX] - " & aclient._client.Client.RemoteEndPoint.ToString() & " - " & System.Text.Encoding.UTF8.GetString(Helpers.ConvertNonAscii(msg), 0, msg.Length))
                        SyncLock NetStream
                            NetStream.Write(msg, 0, msg.Length)
                            NetStream.Flush()
                        End SyncLock
                    End If

                End If
            Catch ex2 As System.IO.IOException

                Try
                    clients(index).CloseClient()

                Catch ex As Exception
                End Try


            Catch ex As Exception

            End Try

        Next
    End Sub
    ''' <summary>
    ''' The tick's address is the sender, so the client at that address is skipped. The tick is
    ''' disposed after its single send.
    ''' </summary>
    Private Sub InsertTickHandlerData(sender As Object, e As EventArgs)
        Dim tick = CType(sender, InsertTimerData)
        broadcastmessage(tick.msg, tick.theip)
        tick.Dispose()
    End Sub
    ''' <summary>
    ''' Picks how long to hold a message from the DelayUnit state, then broadcasts it now, queues
    ''' it, or drops it.
    ''' </summary>
    Public Sub ProcessMessage(msg As Byte(), sender As String, ip As String)
        SyncLock messageLock
            ' With no delay and no offset, nothing is queued and the message goes out at once.
            If Me.DelayUnit.GetDelayTime = 0 And (Me.DelayUnit.UsePostCensorOffset = False) Then

                broadcastmessage(msg, sender)
                Exit Sub

            End If
            Dim delays As Integer = 0
            ' During a build with playback stopped, the message waits the full DelaySize rather
            ' than the amount buffered so far.
            If Me.DelayUnit._delayState.CurrentState = DelayState.State.BUILDING AndAlso Me.DelayUnit.PingPongDelayBuffer.PlayBackSpeed = 0 Then
                'during build delay is delaysize
                delays = Me.DelayUnit.DelaySize
            ElseIf Me.DelayUnit._delayState.CurrentState = DelayState.State.EXITING And Me.DelayUnit.ExitMode.ExitMode = ExitModeType.DELAYEXITMODE.ROLLOUT Then
                ' During a rollout exit, a message is only sent once the buffer has nearly
                ' drained. With exitoverlaptimeMS at 500 the limit is 520, so a totalSamples of
                ' 600 drops the message unsent, while 510 sends it after the active buffer's
                ' duration.
                If Me.DelayUnit.PingPongDelayBuffer.totalSamples <= Me.DelayUnit.exitoverlaptimeMS + 20 Then 'then last flush
                    ' The Double is converted to Integer by rounding, with halves going to the
                    ' even number: 12.5 becomes 12.
                    delays = Me.DelayUnit.PingPongDelayBuffer.BufferedDurationInActiveBuffer.TotalMilliseconds
                Else
                    Exit Sub
                End If
            Else
                delays = Me.DelayUnit.PingPongDelayBuffer.totalSamples
            End If
            ' When the offset is enabled it is added once. With totalSamples 2000 and an offset of
            ' 150, the message waits 2150.
            If Me.DelayUnit.UsePostCensorOffset Then
                delays += Me.DelayUnit.postcensordelayoffset
            End If
            ' A small total, or a negative offset, can leave delays below 1, and then the message
            ' is sent at once instead of being queued.
            If delays < 1 Then
                broadcastmessage(msg, sender)
                Exit Sub
            End If

            ' msg and sender are captured by the closure, so each queued send keeps its own copy
            ' made in ReceiveMessage.
            Me.scheduler.Execute(Sub()
                                     broadcastmessage(msg, sender)
                                 End Sub, delays)
        End SyncLock
    End Sub
End Class
