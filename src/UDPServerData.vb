' Receives UDP datagrams on one port and hands each to SendMsg, either at once or through the
' scheduler after a hold time taken from the shared DelayUnit's state, so the data keeps pace with
' the delay. Start binds the receive client and arms an asynchronous receive. OnUdpData completes
' each datagram and then arms the next, so one receive is outstanding at a time. Enable reports
' changes to TCP control clients and to SendWebsocketUpdate listeners. Close and Dispose release
' both clients, and each instance writes to its own log file named after its ports and address.
Imports log4net

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Threading
Imports System.Security.Permissions
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class UDPServerData
    Implements IDisposable
    Public receivingUdpClient As UdpClient
    Public RemoteIpEndPoint As New IPEndPoint(IPAddress.Any, 0)
    Dim SocketNO As Integer
    Dim disposedValue As Boolean = False
    Public DelayUnit As DelayUnit
    Public _RXPORT As Integer
    Public _TXPORT As Integer
    Public _SendAddress As String
    Public id As String = ""
    Private bytCommand() As Byte = {}
    Private udpClient As New UdpClient()
    Public scheduler As New Scheduler

    Public datalogger As ILog
    Public log As ILog
    Public ControlID As Integer
    Public Enabled As Boolean = True
    Public Event SendWebsocketUpdate(ByVal str As String)
    Public Sub New(ByVal rxport As Integer, ByVal txport As Integer, ByVal txaddress As String, delayUnit As DelayUnit, controlid As Integer, enabled As Boolean, Optional id As String = Nothing)
        If id Is Nothing Then
            Me.id = Guid.NewGuid().ToString()
        Else
            Me.id = id
        End If
        Me._RXPORT = rxport
        Me._TXPORT = txport
        Me._SendAddress = txaddress

        Me.DelayUnit = delayUnit
        Me.ControlID = controlid
        log = log4net.LogManager.GetLogger("UDPAppender" + id)
        If Not log4net.LogManager.GetRepository().Configured Then log4net.Config.BasicConfigurator.Configure()
        Logger4net.SetLevel("UDPAppender" + id, "INFO")
        Dim appender As log4net.Appender.IAppender

        ' Colons in the send address become underscores, so an IPv6 text form still gives a valid
        ' file name; rxport 5000 and txport 6000 give udpdataserver_5000_<address>_6000.log.
        appender = Logger4net.CreateFileAppender("UDPAppender_" + id, System.AppDomain.CurrentDomain.BaseDirectory + "\logs\udp\udpdataserver_" & rxport & "_" + txaddress.Replace(":", "_") + "_" & txport & ".log")
        Logger4net.AddAppender(log, appender)

        If Not id Is Nothing Then
            Me.id = id
        End If
        ' Enabled starts as True, so this assignment broadcasts only when the instance is created
        ' disabled.
        Me.Enable = enabled

    End Sub
    Public Property Enable() As Boolean
        Get
            Return Me.Enabled
        End Get
        Set(value As Boolean)
            ' Announces only real changes, so setting the same value twice sends nothing.
            If value <> Me.Enabled Then
                Me.Enabled = value
                ' Convert.ToInt32 turns True into 1 and False into 0 for the control line, while
                ' the websocket JSON below carries the text True or False.
                tcpControl.broadcastmessage("STATUS DELAY_" + CStr(Me.DelayUnit.playerid) + ".UDPDATAPORT." + CStr(Me.ControlID) + ".ENABLE=" + Convert.ToInt32(value).ToString() + vbCrLf, "")
                Dim wsstr As New JArray
                wsstr.Add(New JObject(New JProperty("wsudp", "{""guid"":""" + id + """, ""enabled"":""" & Me.Enable & """}")))

                RaiseEvent SendWebsocketUpdate(wsstr.ToString)
            End If

        End Set
    End Property
    Public Sub BuildLoggerConfig()

    End Sub

    Public Sub Start()
        Try


            Dim rxEndPoint = New IPEndPoint(IPAddress.Any, Me._RXPORT)
            log.Info("Creating IP EndPoint - 0.0.0.0" + ":" & Me._RXPORT)
            receivingUdpClient = New UdpClient()
            log.Info("Creating UDPClient")
            ' Both options must be set before Bind so that other sockets can bind the same receive
            ' port.
            receivingUdpClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            log.Info("Set Socket ReuseAddress to True")

            receivingUdpClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ExclusiveAddressUse, False)
            log.Info("Set Socket Exclusive Use to False")

            receivingUdpClient.Client.Bind(rxEndPoint)
            ' The client is passed as the async state, and OnUdpData reads it back to end the
            ' receive and to start the next one.
            receivingUdpClient.BeginReceive(New AsyncCallback(AddressOf OnUdpData), receivingUdpClient)
            log.Info("Register CallBack")


        Catch ex As Exception
            ' A failed start is logged and closes both clients; it is not rethrown.
            log.Error("[Start]:" + ex.Message)
            Me.Dispose()

        End Try
    End Sub
    Sub StopListening()
        receivingUdpClient.Close()
    End Sub

    Public Sub SendMsg(ByVal msg As Byte())
    End Sub
    Public Sub DumpQueuedCommand()
        scheduler.DumpScheduledTasks()
    End Sub

    Public Sub OnUdpData(ByVal result As System.IAsyncResult)
        Try
            Dim myMessage As Byte()

            Dim listener As UdpClient = TryCast(result.AsyncState, UdpClient)
            Dim groupEP As New IPEndPoint(0, 0)

            ' EndReceive fills groupEP with the sender's endpoint and returns only this datagram's
            ' bytes.
            myMessage = listener.EndReceive(result, groupEP)
            Dim deliver As Boolean = True
            log.Info("[UDP RX]:" + System.Text.Encoding.UTF8.GetString(myMessage))
            ' With no delay and no post-censor offset, the datagram bypasses the scheduler.
            If Me.DelayUnit.GetDelayTime() = 0 And Me.DelayUnit.UsePostCensorOffset = False Then
                SendMsg(myMessage)
            Else
                Dim scheduleTime As Integer = 0
                ' While the buffer is building and playback is stopped, the hold is the full
                ' DelaySize rather than the samples buffered so far.
                If Me.DelayUnit._delayState.CurrentState = DelayState.State.BUILDING AndAlso Me.DelayUnit.PingPongDelayBuffer.PlayBackSpeed = 0 Then
                    scheduleTime = Me.DelayUnit.DelaySize
                ElseIf Me.DelayUnit._delayState.CurrentState = DelayState.State.EXITING And Me.DelayUnit.ExitMode.ExitMode = ExitModeType.DELAYEXITMODE.ROLLOUT Then
                    If (Me.DelayUnit.PingPongDelayBuffer.rolloutactive = True) Then
                        deliver = True
                        scheduleTime = Me.DelayUnit.PingPongDelayBuffer.totalSamples

                    Else
                        deliver = False
                    End If
                Else
                    scheduleTime = Me.DelayUnit.PingPongDelayBuffer.totalSamples
                End If
                If Me.DelayUnit.UsePostCensorOffset = True Then
                    ' The offset is added on top of every case above; for example, totalSamples
                    ' 48000 with an offset of 2000 gives 50000.
                    scheduleTime = scheduleTime + Me.DelayUnit.postcensordelayoffset
                End If


                If deliver = True Then

                    If scheduleTime = 0 Then
                        SendMsg(myMessage)
                    Else
                        ' scheduleTime is the hold time given to the scheduler. The lambda
                        ' captures this datagram's own array from EndReceive.
                        scheduler.Execute(Sub() SendMsg(myMessage), scheduleTime)

                    End If
                End If

            End If
            ' The next receive is armed only after this datagram is handled, so callbacks for one
            ' listener never overlap.
            listener.BeginReceive(New AsyncCallback(AddressOf OnUdpData), listener)


        Catch ex As Exception
            log.Error("[OnUdpData]:" + ex.Message)
            ' The next receive is still started; on a closed listener it throws and receiving ends.
            Try
                CType(result.AsyncState, UdpClient).BeginReceive(New AsyncCallback(AddressOf OnUdpData), result.AsyncState)
            Catch
            End Try
        End Try

    End Sub
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not (Me.disposedValue) Then
            ' Dispose(True) closes both clients; disposedValue is set afterwards so a repeated
            ' call skips this block.
            log.Error("Disposing")
            If (disposing) Then
                Me.Close()
            End If

        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        System.GC.SuppressFinalize(Me)
    End Sub
    Public Sub Close()
        ' Each client is set to Nothing after closing, so Close can be called again safely.
        If receivingUdpClient IsNot Nothing Then
            receivingUdpClient.Close()
            receivingUdpClient = Nothing
        End If
        If udpClient IsNot Nothing Then
            udpClient.Close()
            udpClient = Nothing
        End If

    End Sub

    Private Sub InsertTickHandlerData(sender As Object, e As EventArgs)
        Dim Timer As InsertTimerData = DirectCast(sender, InsertTimerData)
        ' Stopping first keeps the timer from firing a second time before its message is sent and
        ' the timer disposed.
        Timer.Stop()
        SendMsg(Timer.msg)

        Timer.Dispose()
    End Sub

End Class
