Imports System.Timers

Partial Public Class DelayUnit

    ' TCP control subscriptions (SUB DELAY_n.X): the unit's state and delay times are read every
    ' SubscriptionIntervalMs and each change goes to the subscribed clients as "STATUS DELAY_n.X=v".
    Public Const SubscriptionIntervalMs As Integer = 200
    Private subscriptionTimer As Timers.Timer
    Private subscriptionState As DelayState.State = DelayState.State.IDLE
    Private subscriptionValues As New Dictionary(Of String, String)

    ''' <summary>
    ''' Starts the unit's network side: every data channel's receiver (and its senders), a TCP data
    ''' relay server for each port in _tcpDataServerPort, and the subscription pushes.
    ''' </summary>
    Public Sub StartNetwork()
        For Each dc As dataChannel In dataPortList
            Try
                dc.connect()
            Catch ex As Exception
                logger.Error("DelayUnit_" & playerid & " data port " & dc.port & " failed: " & ex.Message)
            End Try
        Next
        For Each p As Integer In _tcpDataServerPort.ToList()
            If Not AddTcpDataPort(p, Nothing) Then
                logger.Error("DelayUnit_" & playerid & " TCP data port " & p & " failed to listen")
            End If
        Next
        subscriptionState = _delayState._state
        subscriptionTimer = New Timers.Timer(SubscriptionIntervalMs) With {.AutoReset = False}
        AddHandler subscriptionTimer.Elapsed, AddressOf SubscriptionTick
        subscriptionTimer.Start()
    End Sub

    ''' <summary>
    ''' Closes what StartNetwork opened. The port lists stay as they are.
    ''' </summary>
    Public Sub StopNetwork()
        If Not subscriptionTimer Is Nothing Then
            subscriptionTimer.Stop()
            subscriptionTimer.Dispose()
            subscriptionTimer = Nothing
        End If
        For Each dc As dataChannel In dataPortList
            Try
                dc.close()
            Catch ex As Exception
            End Try
        Next
        For Each s As tcpServerData In _tcpServerDataList
            StopTcpDataServer(s)
        Next
    End Sub

    ''' <summary>
    ''' Pushes BUILD/EXIT when the state enters or leaves BUILDING/EXITING, and the delay times
    ''' when they change while building or exiting and once more at each state change.
    ''' </summary>
    Private Sub SubscriptionTick(sender As Object, e As ElapsedEventArgs)
        Try
            Dim state As DelayState.State = _delayState._state
            Dim changed As Boolean = state <> subscriptionState
            If changed Then
                If state = DelayState.State.BUILDING Or subscriptionState = DelayState.State.BUILDING Then
                    PushSubscription("subtoBuild", "BUILD", IIf(state = DelayState.State.BUILDING, "TRUE", "FALSE"), True)
                End If
                If state = DelayState.State.EXITING Or subscriptionState = DelayState.State.EXITING Then
                    PushSubscription("subtoExit", "EXIT", IIf(state = DelayState.State.EXITING, "TRUE", "FALSE"), True)
                End If
                subscriptionState = state
            End If
            If changed Or state = DelayState.State.BUILDING Or state = DelayState.State.EXITING Then
                PushSubscription("subtoDelayTime", "DELAYTIME", CStr(totalSamples), changed)
                PushSubscription("subtoDelayTimeSeconds", "DELAYTIMESECONDS", CStr(Math.Round((totalSamples / 1000))), changed)
                PushSubscription("subTimeToBuild", "TIMETOBUILD", CStr(TimeToBuild), changed)
                PushSubscription("subTimeToExit", "TIMETOEXIT", CStr(TimeToExit), changed)
            End If
        Catch ex As Exception
        End Try
        ' One tick at a time: a client that is slow to take its line delays the next tick.
        Dim t As Timers.Timer = subscriptionTimer
        If Not t Is Nothing Then
            Try
                t.Start()
            Catch ex As ObjectDisposedException
            End Try
        End If
    End Sub

    Private Sub PushSubscription(subclass As String, key As String, value As String, always As Boolean)
        If Not always AndAlso subscriptionValues.ContainsKey(key) AndAlso subscriptionValues(key) = value Then Exit Sub
        subscriptionValues(key) = value
        tcpControl.broadcastmessage("STATUS DELAY_" & playerid & "." & key & "=" & value & vbCrLf, subclass)
    End Sub

    ''' <summary>
    ''' Starts a TCP data relay server on the port. False when the unit has one there already or the
    ''' port cannot be opened.
    ''' </summary>
    Public Function AddTcpDataPort(port As Integer, guid As String) As Boolean
        If _tcpServerDataList.Exists(Function(s) s.port = port) Then Return False
        Dim server As New tcpServerData(port, Me, guid)
        If Not server.Listen() Then Return False
        _tcpServerDataList.Add(server)
        If Not _tcpDataServerPort.Contains(port) Then _tcpDataServerPort.Add(port)
        BeginTCPDataServerThread = New Thread(AddressOf server.ListenStart) With {.IsBackground = True}
        BeginTCPDataServerThread.Start()
        Return True
    End Function

    ''' <summary>
    ''' Stops the relay server on the port and drops the port from the unit's list.
    ''' </summary>
    Public Function DeleteTcpDataPort(port As String) As Boolean
        Dim p As Integer = CInt(port)
        Dim server As tcpServerData = _tcpServerDataList.Find(Function(s) s.port = p)
        Dim found As Boolean = _tcpDataServerPort.Remove(p)
        If Not server Is Nothing Then
            StopTcpDataServer(server)
            _tcpServerDataList.Remove(server)
            found = True
        End If
        Return found
    End Function

    Private Sub StopTcpDataServer(server As tcpServerData)
        Try
            server.StopListening()
        Catch ex As Exception
        End Try
        For Each c As tcpControlData In server.connectedclients
            Try
                c.stop_server()
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The TCP control servers (the control port serves every unit).
    ''' </summary>
    Public Function GetTcpControlPorts() As List(Of tcpServer)
        Return tcpServer.all_servers
    End Function

    Public Function DeleteTcpControlPort(port As Integer) As Boolean
        Dim server As tcpServer = tcpServer.all_servers.Find(Function(s) s.port = port)
        If server Is Nothing Then Return False
        server.StopListening()
        Return True
    End Function

    Public Function GetTcpDataPorts() As List(Of tcpServerData)
        Return _tcpServerDataList
    End Function

    ''' <summary>
    ''' The control id for a data port that has none: one above the highest in the list, 1 for an
    ''' empty list.
    ''' </summary>
    Public Function GetNextIDUDP(list As List(Of dataChannel)) As Integer
        If list.Count = 0 Then Return 1
        Return list.Max(Function(x) x.controlid) + 1
    End Function

End Class
