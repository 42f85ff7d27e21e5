Imports WebSocketSharp.Server
Imports WebSocketSharp
Imports System.Timers
Imports Newtonsoft.Json.Linq

Public Class bdssocket
    Inherits WebSocketBehavior



    ''' <summary>
    ''' This is the same list object the constructor receives, so commands below change units that
    ''' any other holder of the list sees, and its order sets the order of frames in the meter data.
    ''' </summary>
    Public DelayUnits As List(Of DelayUnit)
    ''' <summary>
    ''' These flags are switched by incoming "control" commands; SendMeterMessage gates the timer
    ''' callback, so meter frames go out only after "metermsgon" or "debugmsgon".
    ''' </summary>
    Public SendAxiaMessage As Boolean = False
    Public SendDebugMessage As Boolean = False
    Public SendMeterMessage As Boolean = False
    ''' <summary>
    ''' Meter timer periods in milliseconds; the timer starts at slowmeter, and the "fastmetermsgon"
    ''' and "slowmetermsgon" commands switch between the two.
    ''' </summary>
    Public slowmeter As Integer = 1000
    Public fastmeter As Integer = 100
    Public metertimer As Timers.Timer
    Public Sub New(DelayUnits As List(Of DelayUnit))
        Me.DelayUnits = DelayUnits

        ' Each instance starts its own timer when constructed, and it ticks whether or not meter
        ' sending is on; ticks do nothing until SendMeterMessage is set, and OnClose stops and
        ' disposes it.
        metertimer = New Timers.Timer() With {.Interval = slowmeter}
        AddHandler metertimer.Elapsed, AddressOf SendMeterDataCallback
        metertimer.Start()
        metertimer.Enabled = True
    End Sub

    Public Property MeterTimerInterval As Integer
        Get
            Return metertimer.Interval
        End Get
        Set(value As Integer)
            metertimer.Interval = value
        End Set
    End Property

    'this is the meter data in binary
    Public Function GetMeterData() As Byte()
        Try
            Dim databuffer As New List(Of Byte())
            ' Builds one fixed 38-byte frame per delay unit, in list order.
            For x As Integer = 0 To DelayUnits.Count - 1
                Dim timeToBuildMs As Integer = 0
                Dim timeToExitMs As Integer = 0
                Dim totalremainingsamples As Integer = 0
                ' While a rollout runs during BUILDING, the remaining count comes from the buffer
                ' opposite the one rolling out: the pong count when ping rolls out, the ping count
                ' when pong does; otherwise the unit's own total is used.
                If DelayUnits(x).PingPongDelayBuffer.rolloutactive And DelayUnits(x).PingPongDelayBuffer.rolloutactivebuffername = "ping" And DelayUnits(x)._delayState._state = DelayState.State.BUILDING Then
                    totalremainingsamples = DelayUnits(x).PingPongDelayBuffer.totalPongSamples
                ElseIf DelayUnits(x).PingPongDelayBuffer.rolloutactive And DelayUnits(x).PingPongDelayBuffer.rolloutactivebuffername = "pong" And DelayUnits(x)._delayState._state = DelayState.State.BUILDING Then
                    totalremainingsamples = DelayUnits(x).PingPongDelayBuffer.totalPingSamples
                Else
                    totalremainingsamples = DelayUnits(x).totalSamples
                End If

                timeToBuildMs = DelayUnits(x).TimeToBuild
                timeToExitMs = DelayUnits(x).TimeToExit

                ' The frame starts 3C 26, then a length byte, 1 and the player id, and it ends 26
                ' 3E; 16-bit values are split high byte first and flags are 0 or 1. Negative dB
                ' levels are sent as magnitude plus 128, so -12 becomes 140 and 5 stays 5, and a
                ' DelaySize of 1000 is sent as 3, 232.
                Dim data() As Byte = New Byte() {&H3C, &H26, 0, 1, DelayUnits(x).playerid, If(DelayUnits(x).outLeftDB < 0, DelayUnits(x).outLeftDB * -1 + 128, DelayUnits(x).outLeftDB), If(DelayUnits(x).outRightDB < 0, DelayUnits(x).outRightDB * -1 + 128, DelayUnits(x).outRightDB), If(DelayUnits(x).inLeftDB < 0, DelayUnits(x).inLeftDB * -1 + 128, DelayUnits(x).inLeftDB), If(DelayUnits(x).inRightDB < 0, DelayUnits(x).inRightDB * -1 + 128, DelayUnits(x).inRightDB), DelayUnits(x).InternalDelayOffsetMS And 255, DelayUnits(x).DelaySize >> 8, DelayUnits(x).DelaySize And 255, totalremainingsamples >> 8, totalremainingsamples And 255, CInt(DelayUnits(x).DelayStatus), If(DelayUnits(x).DelaySafe, CByte(1), CByte(0)), If(DelayUnits(x).Cough Or DelayUnits(x).PostCough, CByte(1), CByte(0)), If(DelayUnits(x).Censor, CByte(1), CByte(0)), CInt(DelayUnits(x).ActiveBufferType), DelayUnits(x).GetPingBufferedDurationSamples >> 8, DelayUnits(x).GetPingBufferedDurationSamples And 255, DelayUnits(x).GetPongBufferedDurationSamples >> 8, DelayUnits(x).GetPongBufferedDurationSamples And 255, If(DelayUnits(x).dumptrigger, CByte(1), CByte(0)), timeToBuildMs >> 8, timeToBuildMs And 255, timeToExitMs >> 8, timeToExitMs And 255, If(DelayUnits(x).PingPongDelayBuffer.pinginput.outLeftDB < 0, DelayUnits(x).PingPongDelayBuffer.pinginput.outLeftDB * -1 + 128, DelayUnits(x).PingPongDelayBuffer.pinginput.outLeftDB), If(DelayUnits(x).PingPongDelayBuffer.pinginput.outRightDB < 0, DelayUnits(x).PingPongDelayBuffer.pinginput.outRightDB * -1 + 128, DelayUnits(x).PingPongDelayBuffer.pinginput.outRightDB), If(DelayUnits(x).PingPongDelayBuffer.ponginput.outLeftDB < 0, DelayUnits(x).PingPongDelayBuffer.ponginput.outLeftDB * -1 + 128, DelayUnits(x).PingPongDelayBuffer.ponginput.outLeftDB), If(DelayUnits(x).PingPongDelayBuffer.ponginput.outRightDB < 0, DelayUnits(x).PingPongDelayBuffer.ponginput.outRightDB * -1 + 128, DelayUnits(x).PingPongDelayBuffer.ponginput.outRightDB), If(DelayUnits(x).PingPongDelayBuffer.rolloutinput.outLeftDB < 0, DelayUnits(x).PingPongDelayBuffer.rolloutinput.outLeftDB * -1 + 128, DelayUnits(x).PingPongDelayBuffer.rolloutinput.outLeftDB), If(DelayUnits(x).PingPongDelayBuffer.rolloutinput.outRightDB < 0, DelayUnits(x).PingPongDelayBuffer.rolloutinput.outRightDB * -1 + 128, DelayUnits(x).PingPongDelayBuffer.rolloutinput.outRightDB), If(DelayUnits(x).postCensorOutLeftDB < 0, DelayUnits(x).postCensorOutLeftDB * -1 + 128, DelayUnits(x).postCensorOutLeftDB), If(DelayUnits(x).postCensorOutRightDB < 0, DelayUnits(x).postCensorOutRightDB * -1 + 128, DelayUnits(x).postCensorOutRightDB), &H26, &H3E}
                ' Overwrites the placeholder third byte with the frame length, which is 38 for
                ' this layout.
                data(2) = data.Length
                databuffer.Add(data)
            Next
            Dim totallen As Integer = 0
            ' The output is the frames placed back to back; with no units this is an empty array,
            ' which the callback still sends.
            Dim totaldata(38 * databuffer.Count - 1) As Byte
            For x As Integer = 0 To databuffer.Count - 1
                ' Copies exactly 38 bytes per frame, so every frame built above must be that long
                ' to match this buffer.
                Array.Copy(databuffer(x), 0, totaldata, totallen, 38)
                totallen = totallen + 38
            Next
            Return totaldata
        Catch ex As Exception
        End Try
        ' Any exception while reading units or building frames lands here and yields Nothing, so
        ' the callback sends nothing for that tick.
        Return Nothing
    End Function

    Protected Overrides Sub OnOpen()
    End Sub

    Protected Overrides Sub OnMessage(e As MessageEventArgs)
        HandleWebSocketReceive(e.Data)
    End Sub

    ''' <summary>
    ''' Commands are JSON objects with a "control" key and, for unit commands, a "delayunit" key
    ''' holding the unit's GUID text; text that does not start with "{" after trimming is ignored.
    ''' </summary>
    Public Sub HandleWebSocketReceive(command As String)
        ' Parse errors and any other failure are swallowed by the catch below, so a bad message
        ' neither closes the session nor gets a reply.
        Try
            'The select statement handles incoming commands for web socket strings. Application specific commands are handled here
            If command.Trim.StartsWith("{") Then
                Dim jsonobj As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(command)
                Dim token As Newtonsoft.Json.Linq.JToken = Nothing
                Dim delayunitguid As String = ""
                ' When "delayunit" is absent, the id stays an empty string and is matched against
                ' each unit's GUID text like any other value.
                If (jsonobj.TryGetValue("delayunit", token)) Then
                    delayunitguid = jsonobj.GetValue("delayunit").ToString
                End If
                ' A missing "control" key makes GetValue return Nothing, so ToString throws and
                ' the catch drops the message; unknown control values match no case and change
                ' nothing.
                Select Case jsonobj.GetValue("control").ToString
                    Case "censoron"
                        ' Finds the first unit whose GUID text equals the requested id exactly; if
                        ' none matches, every unit is left unchanged, and each unit case below
                        ' works the same way.
                        Dim delayunit = DelayUnits.Find(Function(x As DelayUnit) x.DelayUnitGuid.ToString = delayunitguid)
                        If Not delayunit Is Nothing Then
                            delayunit.Censor = True
                        End If
                    Case "censoroff"
                        Dim delayunit = DelayUnits.Find(Function(x As DelayUnit) x.DelayUnitGuid.ToString = delayunitguid)
                        If Not delayunit Is Nothing Then
                            delayunit.Censor = False
                        End If
                    Case "coughon"
                        Dim delayunit = DelayUnits.Find(Function(x As DelayUnit) x.DelayUnitGuid.ToString = delayunitguid)
                        If Not delayunit Is Nothing Then
                            delayunit.Cough = True
                        End If
                    Case "coughoff"
                        Dim delayunit = DelayUnits.Find(Function(x As DelayUnit) x.DelayUnitGuid.ToString = delayunitguid)
                        If Not delayunit Is Nothing Then
                            delayunit.Cough = False
                        End If
                    Case "postcoughon"
                        Dim delayunit = DelayUnits.Find(Function(x As DelayUnit) x.DelayUnitGuid.ToString = delayunitguid)
                        If Not delayunit Is Nothing Then
                            delayunit.PostCough = True
                        End If
                    Case "postcoughoff"
                        Dim delayunit = DelayUnits.Find(Function(x As DelayUnit) x.DelayUnitGuid.ToString = delayunitguid)
                        If Not delayunit Is Nothing Then
                            delayunit.PostCough = False
                        End If
                    Case "axiamsgon"
                        SendAxiaMessage = True
                    Case "axiamsgoff"
                        SendAxiaMessage = False
                    ' Turns on debug and meter output at the 100 ms rate and replies with a text
                    ' acknowledgement on this session.
                    Case "debugmsgon"
                        SendDebugMessage = True
                        SendMeterMessage = True
                        MeterTimerInterval = fastmeter
                        Send("Websocket Debug ON")
                    Case "metermsgon"
                        SendMeterMessage = True
                    Case "metermsgoff"
                        SendMeterMessage = False
                    ' These two cases only change the period; meter frames still go out only while
                    ' SendMeterMessage is set.
                    Case "fastmetermsgon"
                        MeterTimerInterval = fastmeter
                    Case "slowmetermsgon"
                        MeterTimerInterval = slowmeter
                End Select
            End If


        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stops and disposes this session's timer, so no meter ticks run after the connection closes.
    ''' </summary>
    Protected Overrides Sub OnClose(e As CloseEventArgs)
        metertimer.Stop()
        metertimer.Dispose()
    End Sub

    Protected Overrides Sub OnError(e As ErrorEventArgs)
    End Sub

    ''' <summary>
    ''' Runs on each timer tick. The timer is stopped before the build and send so that ticks do not
    ''' pile up while a send is in progress, and the period restarts once the send returns.
    ''' </summary>
    Private Sub SendMeterDataCallback()
        If SendMeterMessage Then
            metertimer.Stop()
            Dim data As Byte() = GetMeterData()
            If data IsNot Nothing Then Me.Context.WebSocket.Send(data)
            metertimer.Start()
        End If
    End Sub

End Class
