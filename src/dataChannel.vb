' Receives data on one TCP or UDP port and forwards each message to a list of senders, holding it
' back while the owning delay unit is delaying. The constructor sets up a per-channel log4net file
' logger and then calls buildPort, which creates the receiver and subscribes dataReceived to it.
' connect then starts the receiver on its own thread and connects each sender. dataReceived picks
' a wait from the delay unit's state and either calls sendMsg at once or hands it to the
' Scheduler. enabled gates forwarding, loggingEnabled gates payload logging, and every log line is
' tagged with the unit's player id, protocol and port.
Imports log4net
Imports log4net.Config
Imports Newtonsoft.Json

Public Class dataChannel
    Public id As String
    Public dt As dataType
    Public receiver As dChannelReceive
    Public senders As New List(Of dChannelSend)
    Public scheduler As New Scheduler
    Public controlid As Integer = 0
    Public name As String = ""
    Public _enabled As Boolean = True
    Public _loggingEnabled As Boolean = False
    Public rxThread As Threading.Thread
    Private _port As Integer

    Public Property enabled As Boolean
        Get
            Return _enabled
        End Get
        Set(value As Boolean)
            _enabled = value
            ' The log line reads receiver, so it depends on buildPort having created one.
            log.Info("[" & "DELAY_" & (delayunit.playerid) & " DATA PORT: " & IIf(receiver.type = dataType.udp, "UDP", "TCP") & " PORT: " & receiver.port & " RX]: " & "Port has been " & IIf(value = True, "Enabled", "Disabled"))
        End Set
    End Property

    Public Property loggingEnabled As Boolean
        Get
            Return _loggingEnabled
        End Get
        Set(value As Boolean)
            _loggingEnabled = value
            log.Info("[" & "DELAY_" & (delayunit.playerid) & " DATA PORT: " & IIf(receiver.type = dataType.udp, "UDP", "TCP") & " PORT: " & receiver.port & " RX]: " & "Port Logging has been " & IIf(value = True, "Enabled", "Disabled"))
        End Set
    End Property

    Public ReadOnly Property dataTypeString() As String
        Get
            ' GetName gives the member name, so tcp becomes TCP. A value that is not a defined
            ' member makes GetName return Nothing, and ToUpper then throws.
            Return [Enum].GetName(GetType(dataType), dt).ToUpper
        End Get
    End Property

    Public Property port() As Integer
        Get
            Return _port
        End Get
        Set(value As Integer)
            ' Only _port changes. The live receiver keeps the port it was built with until
            ' reBuildPort runs.
            _port = value
        End Set
    End Property

    Sub New(dt As dataType, port As Integer, ByRef delayunit As DelayUnit, ByRef log As ILog, controlid As Integer, Optional portid As String = "")
        Me.delayunit = delayunit
        ' An empty portid gets a fresh GUID, so each channel gets its own logger name and
        ' appender.
        If portid = "" Then
            Me.id = Guid.NewGuid.ToString
        Else
            Me.id = portid
        End If
        Me._port = port
        Me.controlid = controlid
        Me.dt = dt
        ' Logger and appender names are built from id, so two channels given the same portid share
        ' one log4net logger.
        Me.log = LogManager.GetLogger("DataPortAppender" & Me.id)
        ' log4net's default configuration is applied only if nothing has configured the repository
        ' yet.
        If Not LogManager.GetRepository().Configured Then BasicConfigurator.Configure()
        Logger4net.SetLevel("DataPortAppender" & Me.id, "INFO")
        ' The path uses only the player id, so every channel of one delay unit writes to the same
        ' rxdataserver.log.
        Dim DataPortAppender = Logger4net.CreateFileAppender("DataPortAppender_" & Me.id, AppDomain.CurrentDomain.BaseDirectory & "\logs\dataports\Delay_" & (delayunit.playerid) & "\rxdataserver.log")
        Logger4net.AddAppender(Me.log, DataPortAppender)
        ' buildPort reads dt, port, log and id, so it must run after they are all set.
        Me.buildPort()
    End Sub

    Public Sub buildPort()
        If dt = dataType.tcp Then
            receiver = New tcpDataReceive(port, log, id)
        ElseIf dt = dataType.udp Then
            receiver = New udpDataReceive(port, log, id)
        Else
            'only tcp and udp and packaged in this library
        End If
        AddHandler receiver.dataReceived, AddressOf dataReceived
    End Sub

    Public Sub reBuildPort()
        log.Info("[" & "DELAY_" & (delayunit.playerid) & " DATA PORT: " & IIf(receiver.type = dataType.udp, "UDP", "TCP") & " PORT: " & receiver.port & " RX]: " & "Rebuild Port")
        ' The handler is removed before disconnecting, so the old receiver's events stop reaching
        ' dataReceived. The new receiver is not connected here, so connect must be called again,
        ' and that also reconnects every sender.
        RemoveHandler receiver.dataReceived, AddressOf dataReceived
        receiver.disconnect()
        receiver = Nothing

        buildPort()
    End Sub

    Public Sub connect()
        ' receiver.connect runs on a new thread, so connect returns without waiting for it.
        ' Senders connect on the caller's thread, each inside its own Try.
        rxThread = New Threading.Thread(New Threading.ThreadStart(Sub()
                                                                      receiver.connect()
                                                                  End Sub))
        rxThread.Start()
        For index = senders.Count - 1 To 0 Step -1
            Try
                senders(index).connect()
            Catch ex As Exception
                log.Error(ex.Message)
            End Try
        Next
    End Sub

    Public Sub addSend(send As dChannelSend)
        ' Contains compares with Equals, so a sender already in the list is neither added again
        ' nor reconnected. Here, unlike connect, a throw from send.connect reaches the caller
        ' after the sender is already in the list.
        If senders.Contains(send) = False Then
            log.Info("[" & "DELAY_" & (delayunit.playerid) & " DATA PORT: " & IIf(receiver.type = dataType.udp, "UDP", "TCP") & " PORT: " & receiver.port & " RX]: " & "Send Added " + JsonConvert.SerializeObject(send))
            senders.Add(send)
            send.connect()
        End If
    End Sub

    Public Sub renmoveSend(send As dChannelSend)
        If senders.Contains(send) = True Then
            log.Info("[" & "DELAY_" & (delayunit.playerid) & " DATA PORT: " & IIf(receiver.type = dataType.udp, "UDP", "TCP") & " PORT: " & receiver.port & " RX]: " & "Send Removed " + JsonConvert.SerializeObject(send))
            ' Disconnect runs before removal, so if it throws the sender stays listed.
            send.disconnect()
            senders.Remove(send)
        End If
    End Sub

    Public Sub dataReceived(data As Byte(), length As Integer)
        Dim deliver As Boolean = True

        If enabled = True Then
            If loggingEnabled = True Then
                log.Info("[" & "DELAY_" & (delayunit.playerid) & " DATA PORT: " & IIf(receiver.type = dataType.udp, "UDP", "TCP") & " PORT: " & receiver.port & " RX]: " & System.Text.Encoding.UTF8.GetString(data))
            End If
        End If

        If enabled = True Then
            ' Forwards at once only when the delay time is 0 and no post-censor offset is in use.
            ' Otherwise a wait is derived from the delay state.
            If delayunit.GetDelayTime = 0 And delayunit.UsePostCensorOffset = False Then
                sendMsg(data)
            Else
                Dim scheduletime As Integer = 0

                ' BUILDING with playback speed 0 waits DelaySize. EXITING in ROLLOUT waits
                ' totalSamples only while rollout is active and otherwise drops the message. Every
                ' other state waits totalSamples.
                If delayunit._delayState.CurrentState = DelayState.State.BUILDING AndAlso delayunit.PingPongDelayBuffer.PlayBackSpeed = 0 Then
                    scheduletime = delayunit.DelaySize
                ElseIf delayunit._delayState.CurrentState = DelayState.State.EXITING And delayunit.ExitMode.ExitMode = ExitModeType.DELAYEXITMODE.ROLLOUT Then
                    If delayunit.PingPongDelayBuffer.rolloutactive = True Then
                        deliver = True
                        scheduletime = delayunit.PingPongDelayBuffer.totalSamples
                    Else
                        ' A dropped message is neither sent nor scheduled, whatever the
                        ' post-censor offset.
                        deliver = False
                    End If
                Else ' playing
                    scheduletime = delayunit.PingPongDelayBuffer.totalSamples
                End If

                ' Example: totalSamples 48000 plus postcensordelayoffset 2000 gives a wait of
                ' 50000. BUILDING at speed 0 with DelaySize 96000 gives 98000.
                If delayunit.UsePostCensorOffset = True Then scheduletime = (scheduletime + delayunit.postcensordelayoffset)

                If deliver = True Then
                    ' A total of 0 sends immediately instead of going through the Scheduler.
                    If scheduletime = 0 Then
                        sendMsg(data)
                    Else
                        ' The lambda holds the data array by reference, not a copy, so it sends
                        ' whatever the array contains when the task runs.
                        scheduler.Execute(Sub()
                                              sendMsg(data)
                                          End Sub, scheduletime)
                    End If
                End If
            End If
        End If
    End Sub

    Public Sub DumpQueuedCommand()
        log.Info("[" & "DELAY_" & (delayunit.playerid) & " DATA PORT: " & IIf(receiver.type = dataType.udp, "UDP", "TCP") & " PORT: " & receiver.port & " RX]: " & "Dump Scheduled Tasks")
        scheduler.DumpScheduledTasks()
    End Sub

    Public Sub close()
        ' Each disconnect runs outside any Try, so one throw skips the later senders, the Clear
        ' and the receiver disconnect. Tasks already in the Scheduler still call sendMsg, which
        ' finds no senders once the list is cleared.
        For index = 0 To senders.Count - 1
            senders(index).disconnect()
        Next
        senders.Clear()
        receiver.disconnect()
    End Sub

    ''' <summary>
    ''' Runs either on the thread that delivered the data or from a Scheduler task, and walks the
    ''' senders from last to first.
    ''' </summary>
    Public Sub sendMsg(data As Byte())
        ' Each sender has its own Try, so one that throws does not stop delivery to the rest.
        For index = senders.Count - 1 To 0 Step -1
            Try
                senders(index).send(data)
            Catch ex As Exception
                log.Error("[" & "DELAY_" & (delayunit.playerid) & " DATA PORT: " & IIf(receiver.type = dataType.udp, "UDP", "TCP") & " PORT: " & receiver.port & " RX] sendMsg: " & ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Both fields are left out of Json.NET output, so serialising a channel does not include the
    ''' delay unit or the logger.
    ''' </summary>
    <JsonIgnore()>
    Public delayunit As DelayUnit

    <JsonIgnore()>
    Public log As ILog

End Class
