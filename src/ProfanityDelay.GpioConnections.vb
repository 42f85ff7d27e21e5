' Handles the TCP connections to the blades held in wheatstoneblades and to the GPIO device
' tracked by AxiaGpioObj, and rebroadcasts what they report to web clients as JSON through http.
' Incoming data is split into lines and each line is routed by its text to the Process* handlers,
' to the stored device fields, or to the gpilist and gpolist dictionaries. Subscription commands
' go back to a blade when its status is refreshed or requested. A disconnect or socket error logs
' the event, clears state where needed, and passes StartWS or StartAxiaGPIO to Execute with a
' delay value.
Imports System.ServiceProcess
Imports ListBoxAppender
Imports log4net
Imports log4net.Appender
Imports log4net.Layout
Imports System.Threading
Imports System.Collections.Generic
Imports System.CodeDom
Imports System.Linq
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class ProfanityDelay
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Last reported state of each output, keyed by output number; UpdateGlobalGPO fills it and
    ''' both GPIO failure handlers empty it.
    ''' </summary>
    Public gpolist As Dictionary(Of Integer, String)
    ''' <summary>
    ''' Last reported state of each input, filled by UpdateGlobalGPI from every GPI line and emptied
    ''' on GPIO disconnect or socket error.
    ''' </summary>
    Public gpilist As Dictionary(Of Integer, String)


    Public sliocount As Integer

    'Update WS Control Status
    Public Sub SendWSStatusUpdate(sender As TCPConnection, Optional subscribe As String = Nothing)

        ' Stays empty when sender is not found in wheatstoneblades, so the FindAll below then
        ' matches only ports whose server guid is also empty.
        Dim wsguid As String = ""

        'Get GUID
        For Each ws In wheatstoneblades
            If ws.Value Is sender Then
                wsguid = ws.Key._guid
                Exit For
            End If
        Next

        'Send GPIO - This triggers the Delay Unit to update everything
        For i As Integer = 0 To DelayUnits.Count - 1

            'Send GPIO - This triggers the Delay Unit to update everything
            Dim ports As List(Of WSStatus) = DelayUnits(i).WSStatusPorts.FindAll(Function(x) x._server._guid = wsguid)
            ' The unit's current state decides which of its status ports on this blade are
            ' subscribed again; a state not listed in the Select sends nothing.
            Dim state As DelayState.State = DelayUnits(i).DelayStatus

            'Kick GPIO
            Select Case (state)

                Case DelayState.State.BUILDING
                    ' Each matching port gets one command, e.g. port 12 gives "<SLIOSUB:12|LVL:1>"
                    ' followed by CRLF; the build, exit, idle and indelay lines are the same in
                    ' all four listed states.
                    ports.FindAll(Function(x) x.StatusObj = AxiaStatus.Status.build).ForEach(Sub(i1) sender.SendData("<SLIOSUB:" & i1._port & "|LVL:1>" & vbCrLf))
                    ports.FindAll(Function(x) x.StatusObj = AxiaStatus.Status.exit).ForEach(Sub(i1) sender.SendData("<SLIOSUB:" & i1._port & "|LVL:1>" & vbCrLf))
                    ports.FindAll(Function(x) x.StatusObj = AxiaStatus.Status.idle).ForEach(Sub(i1) sender.SendData("<SLIOSUB:" & i1._port & "|LVL:1>" & vbCrLf))
                    ports.FindAll(Function(x) x.StatusObj = AxiaStatus.Status.indelay).ForEach(Sub(i1) sender.SendData("<SLIOSUB:" & i1._port & "|LVL:1>" & vbCrLf))

                Case DelayState.State.EXITING
                    ports.FindAll(Function(x) x.StatusObj = AxiaStatus.Status.build).ForEach(Sub(i1) sender.SendData("<SLIOSUB:" & i1._port & "|LVL:1>" & vbCrLf))
                    ports.FindAll(Function(x) x.StatusObj = AxiaStatus.Status.exit).ForEach(Sub(i1) sender.SendData("<SLIOSUB:" & i1._port & "|LVL:1>" & vbCrLf))
                    ports.FindAll(Function(x) x.StatusObj = AxiaStatus.Status.idle).ForEach(Sub(i1) sender.SendData("<SLIOSUB:" & i1._port & "|LVL:1>" & vbCrLf))
                    ports.FindAll(Function(x) x.StatusObj = AxiaStatus.Status.indelay).ForEach(Sub(i1) sender.SendData("<SLIOSUB:" & i1._port & "|LVL:1>" & vbCrLf))

                Case DelayState.State.IDLE
                    ports.FindAll(Function(x) x.StatusObj = AxiaStatus.Status.build).ForEach(Sub(i1) sender.SendData("<SLIOSUB:" & i1._port & "|LVL:1>" & vbCrLf))
                    ports.FindAll(Function(x) x.StatusObj = AxiaStatus.Status.exit).ForEach(Sub(i1) sender.SendData("<SLIOSUB:" & i1._port & "|LVL:1>" & vbCrLf))
                    ports.FindAll(Function(x) x.StatusObj = AxiaStatus.Status.idle).ForEach(Sub(i1) sender.SendData("<SLIOSUB:" & i1._port & "|LVL:1>" & vbCrLf))
                    ports.FindAll(Function(x) x.StatusObj = AxiaStatus.Status.indelay).ForEach(Sub(i1) sender.SendData("<SLIOSUB:" & i1._port & "|LVL:1>" & vbCrLf))
                    ' Only the IDLE case also subscribes the delayfull and delayempty ports.
                    ports.FindAll(Function(x) x.StatusObj = AxiaStatus.Status.delayfull).ForEach(Sub(i1) sender.SendData("<SLIOSUB:" & i1._port & "|LVL:1>" & vbCrLf))
                    ports.FindAll(Function(x) x.StatusObj = AxiaStatus.Status.delayempty).ForEach(Sub(i1) sender.SendData("<SLIOSUB:" & i1._port & "|LVL:1>" & vbCrLf))

                Case DelayState.State.IN_DELAY
                    ports.FindAll(Function(x) x.StatusObj = AxiaStatus.Status.build).ForEach(Sub(i1) sender.SendData("<SLIOSUB:" & i1._port & "|LVL:1>" & vbCrLf))
                    ports.FindAll(Function(x) x.StatusObj = AxiaStatus.Status.exit).ForEach(Sub(i1) sender.SendData("<SLIOSUB:" & i1._port & "|LVL:1>" & vbCrLf))
                    ports.FindAll(Function(x) x.StatusObj = AxiaStatus.Status.idle).ForEach(Sub(i1) sender.SendData("<SLIOSUB:" & i1._port & "|LVL:1>" & vbCrLf))
                    ports.FindAll(Function(x) x.StatusObj = AxiaStatus.Status.indelay).ForEach(Sub(i1) sender.SendData("<SLIOSUB:" & i1._port & "|LVL:1>" & vbCrLf))

            End Select
        Next
    End Sub

    'Subscribe to WS Control
    Public Sub SendSub(sender As TCPConnection, Optional subscribe As String = Nothing)

        Dim wsguid As String = ""

        ' With no port given, every control and status port that any delay unit has on this blade
        ' is subscribed; with a port given, only that one is sent.
        If subscribe Is Nothing Then

            'Get GUID
            For Each ws In wheatstoneblades
                If ws.Value Is sender Then
                    wsguid = ws.Key._guid
                    Exit For
                End If
            Next

            'Send GPIO - This triggers the Delay Unit to update everything
            For i As Integer = 0 To DelayUnits.Count - 1
                Dim wscontrols = DelayUnits(i).WSControlPorts.FindAll(Function(x) x._server._guid = wsguid)
                Dim wsstatus = DelayUnits(i).WSStatusPorts.FindAll(Function(x) x._server._guid = wsguid)

                ' Control ports go first, then status ports, repeated for each delay unit in list
                ' order.
                For j As Integer = 0 To wscontrols.Count - 1
                    sender.SendData("<SLIOSUB:" & wscontrols(j)._port & "|LVL:1>" & vbCrLf)
                Next

                For j As Integer = 0 To wsstatus.Count - 1
                    sender.SendData("<SLIOSUB:" & wsstatus(j)._port & "|LVL:1>" & vbCrLf)
                Next
            Next
        Else
            ' The subscribe text is put into the command exactly as given, with no check that it
            ' is a port number.
            sender.SendData("<SLIOSUB:" + subscribe + "|LVL:1>" + vbCrLf)
        End If
    End Sub

    'Send Data
    Public Sub WSDisconnected(sender As TCPConnection, e As Exception)
        wslogger.Error("Wheatstone Blade - " & sender.address & " Disconnected")

        ' The guid goes to web clients so they can tell which blade went down.
        Dim wsguid As String = Helpers.GetWSServerGUID(wheatstoneblades, sender)

        Dim g As New JArray
        ' The wsmsg value is JSON built as plain text, e.g. {"guid":"abc",
        ' "status":"disconnected"}, so clients get it as a string inside the outer JSON and must
        ' parse it a second time.
        g.Add(
            New JObject(
                New JProperty("wsmsg", "{""guid"":" & """" & wsguid & """, " & """status"":" & """" & "disconnected" & """" & "}")))

        If http IsNot Nothing Then
            http.BroadcastMessage(g.ToString)
        End If

        ' StartWS is passed to Execute with 10000, the same pair used after a socket error, so
        ' both failure paths lead back to StartWS.
        Execute(AddressOf StartWS, 10000)
    End Sub

    Public Sub WSSocketError(errormsg As String, sender As TCPConnection)
        wslogger.Error("Wheatstone Socket Error - " & sender.address & " Disconnected")

        'send str to client
        Dim wsguid As String = Helpers.GetWSServerGUID(wheatstoneblades, sender)

        Dim g As New JArray
        g.Add(
            New JObject(
                New JProperty("wsmsg", "{""guid"":" & """" & wsguid & """, " & """status"":" & """" & "socket error" & """" & "}")))

        If http IsNot Nothing Then
            http.BroadcastMessage(g.ToString)
        End If

        Execute(AddressOf StartWS, 10000)
    End Sub

    'Received Data || delaychange||serverguid||delayguid||serveraddress|newdelay
    Public Sub WSDataReceived(sender As TCPConnection, Data As String, BytesReceived As Long)
        wslogger.Info("Wheatstone Receieve - " & sender.address & " - " & Data)
        ' Because vbCr is listed before vbCrLf, a CRLF ending splits at the CR and leaves an empty
        ' string; empty lines match no branch below and are skipped.
        Dim lines As String() = Data.Split({vbCr, vbCrLf, vbLf}, StringSplitOptions.None)

        For i As Integer = 0 To lines.Count - 1
            'process buffer
            If lines(i).Contains("<SLIOEVENT") Then
                ' Event lines are handed over together with the sending blade's guid so
                ' ProcessSLIOEvent can tell blades apart.
                ProcessSLIOEvent(lines(i), Helpers.GetWSServerGUID(wheatstoneblades, sender))

            ElseIf lines(i).Contains("SYS|SLIO:") Then
                'check server
                Dim server = Helpers.GetWSServerGroup(wheatstoneblades, sender)
                ' server.Key is Nothing when sender is not in wheatstoneblades; the reply is then
                ' dropped.
                If server.Key IsNot Nothing Then
                    ' "<SYS|SLIO:16>" becomes 16; text that is not a number makes CInt throw, and
                    ' nothing in this method catches it.
                    server.Key.sliocount = CInt(lines(i).Replace("<SYS|SLIO:", "").Replace(">", ""))

                    Dim g As New JArray
                    g.Add(
                           New JObject(
                               New JProperty("wsmsg", "{""guid"":" & """" & server.Key._guid & """, " & """sliocount"":" & """" & server.Key.sliocount & """" & "}")))


                    If http IsNot Nothing Then
                        http.BroadcastMessage(g.ToString)
                    End If
                End If

            ElseIf lines(i).Contains("SYS|MODEL:") Then
                'check server
                Dim server = Helpers.GetWSServerGroup(wheatstoneblades, sender)
                If server.Key IsNot Nothing Then
                    ' "<SYS|MODEL:xyz>" leaves "xyz", stored on the blade's entry and broadcast in
                    ' the same text-built format.
                    server.Key.model = lines(i).Replace("<SYS|MODEL:", "").Replace(">", "")
                    Dim g As New JArray
                    g.Add(
                           New JObject(
                               New JProperty("wsmsg", "{""guid"":" & """" & server.Key._guid & """, " & """model"":" & """" & server.Key.model & """" & "}")))


                    If http IsNot Nothing Then
                        http.BroadcastMessage(g.ToString)
                    End If
                End If

            ElseIf lines(i).Contains("SYS|VERSION:") Then
                'check server
                Dim server = Helpers.GetWSServerGroup(wheatstoneblades, sender)
                If server.Key IsNot Nothing Then
                    ' The version text is taken the same way as the model, by removing the prefix
                    ' and every ">".
                    server.Key.version = lines(i).Replace("<SYS|VERSION:", "").Replace(">", "")
                    Dim g As New JArray
                    g.Add(
                           New JObject(
                               New JProperty("wsmsg", "{""guid"":" & """" & server.Key._guid & """, " & """version"":" & """" & server.Key.version & """" & "}")))


                    If http IsNot Nothing Then
                        http.BroadcastMessage(g.ToString)
                    End If
                End If

            End If

        Next
    End Sub

    Public Sub AxiaGpioDisconnected(sender As TCPConnection, e As Exception)
        ' connectCounter goes up on both disconnects and socket errors, so it counts failures on
        ' either path.
        AxiaGpioObj.connectCounter += 1

        ' The flag is cleared and ClearStatus runs before serializing, so the broadcast below
        ' already shows the disconnected state.
        AxiaGpioObj.AxiaConnected = False

        'Clear the statuses
        AxiaGpioObj.ClearStatus()

        axialogger.Error("Axia GPIO Disconnected")
        gpilist.Clear()
        gpolist.Clear()

        Dim w As New JArray
        w.Add(
            New JObject(
                New JProperty("axiagpio", JsonConvert.SerializeObject(AxiaGpioObj))))

        If http IsNot Nothing Then
            http.BroadcastAxiaMessage(w.ToString)
        End If

        ' Disconnect retries pass 10000 to Execute, while socket errors pass 5000.
        Execute(AddressOf StartAxiaGPIO, 10000)


    End Sub

    ''' <summary>
    ''' Each delay unit is asked in turn to resend its outputs through UpdateSnakeModeGPO.
    ''' </summary>
    Public Sub SendStatusUpdate()

        'Send GPIO - This triggers the Delay Unit to update everything
        For i As Integer = 0 To DelayUnits.Count - 1
            DelayUnits(i).UpdateSnakeModeGPO()
        Next

    End Sub

    ''' <summary>
    ''' An empty line is not sent; any other line is wrapped twice, as
    ''' [{"axiamsg":[{"axiamsg":line}]}], and any exception during wrapping or broadcast is ignored.
    ''' </summary>
    Public Sub SendAxiaWebSocket(Data As String)
        Try
            'Send axia status to websocket
            If Data <> "" Then
                Dim j As New JArray
                Dim k As New JArray
                k.Add(
                    New JObject(
                        New JProperty("axiamsg", Data)))

                j.Add(
                    New JObject(
                        New JProperty("axiamsg", k)))

                If http IsNot Nothing Then
                    http.BroadcastAxiaMessage(j.ToString)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Unlike a disconnect, this path leaves AxiaConnected and the device status as they are and
    ''' broadcasts nothing to clients.
    ''' </summary>
    Public Sub AxiaGpioSocketError(errormsg As String, sender As TCPConnection)
        AxiaGpioObj.connectCounter += 1

        axialogger.Error("Axia Socket Error - " & errormsg)
        gpilist.Clear()
        gpolist.Clear()

        Execute(AddressOf StartAxiaGPIO, 5000)
    End Sub

    Public Sub AxiaGpioDataReceived(sender As TCPConnection, Data As String, BytesReceived As Long)
        axialogger.Info("AXIA Receieve - " & Data)
        Dim lines As String() = Data.Split({vbCr, vbCrLf, vbLf}, StringSplitOptions.None)

        For i As Integer = 0 To lines.Count - 1

            ' Every line is sent on as it came before it is parsed, so clients see replies no
            ' branch below handles.
            SendAxiaWebSocket(lines(i))

            ' Order of tests matters: "CFG GPO" is checked before "GPO", so config lines never
            ' reach ProcessGPOMessage, and "GPI" is checked before "GPO", so a line with both goes
            ' to the input handlers.
            If lines(i).Contains("VER LWRP") Then
                ' Only the output and input counts become integers; the other version fields stay
                ' as returned by get_lwrpval.
                AxiaGpioObj.ngpo = CInt(Helpers.get_lwrpval(lines(i), "NGPO"))
                AxiaGpioObj.ngpi = CInt(Helpers.get_lwrpval(lines(i), "NGPI"))
                AxiaGpioObj.nsrc = Helpers.get_lwrpval(lines(i), "NSRC")
                AxiaGpioObj.ndst = Helpers.get_lwrpval(lines(i), "NDST")
                AxiaGpioObj.lwrp = Helpers.get_lwrpval(lines(i), "LWRP")
                AxiaGpioObj.devn = Helpers.get_lwrpval(lines(i), "DEVN")
                AxiaGpioObj.sysv = Helpers.get_lwrpval(lines(i), "SYSV")

                'send axia status to client
                Dim g As New JArray
                g.Add(
                    New JObject(
                        New JProperty("axiagpio", JsonConvert.SerializeObject(AxiaGpioObj))))

                If http IsNot Nothing Then
                    http.BroadcastAxiaMessage(g.ToString)
                End If

            ElseIf lines(i).Contains("CFG GPO") Then
                'Update GPO Window
                ProcessCFGGPO(lines(i))

                ' The config line is wrapped the same way as in SendAxiaWebSocket but sent through
                ' BroadcastMessage, not BroadcastAxiaMessage.
                Dim j As New JArray
                Dim k As New JArray
                k.Add(
                    New JObject(
                        New JProperty("axiamsg", lines(i))))

                j.Add(
                    New JObject(
                        New JProperty("axiamsg", k)))

                If http IsNot Nothing Then
                    http.BroadcastMessage(j.ToString)
                End If

            ElseIf lines(i).Contains("GPI") Then
                'update all delay units
                ProcessGPIMessage(lines(i))
                ' Input lines update both the delay units and the stored gpilist state.
                UpdateGlobalGPI(lines(i))

            ElseIf lines(i).Contains("GPO") Then
                ProcessGPOMessage(lines(i))

            End If

        Next

    End Sub

    Public Sub UpdateGlobalGPO(msg As String)

        ' Config lines are ignored; only plain status lines change gpolist.
        If Not msg.Contains("CFG") Then
            'was a status
            'replace the current gpio values
            msg = msg.Replace("GPO ", "")
            ' For "GPO 3 hllll", removing "GPO " leaves "3 hllll", so the number is "3" and the
            ' state is the last five characters, "hllll".
            Dim gponum As String = Left(msg, msg.IndexOf(" "))
            Dim gpostate As String = Right(msg, 5)
            ' A number already stored gets its state replaced, a new one is added, so each output
            ' keeps one entry.
            If gpolist.ContainsKey(gponum) Then
                gpolist.Item(gponum) = gpostate
            Else
                gpolist.Add(gponum, gpostate)
            End If
        End If


    End Sub

    Public Sub UpdateGlobalGPI(msg As String)

        ' Replace removes every "GPI " in the line, not just the leading one, before the number is
        ' cut at the first space.
        msg = msg.Replace("GPI ", "")
        Dim gpinum As String = Left(msg, msg.IndexOf(" "))
        ' State is taken as the last five characters, e.g. "GPI 2 lhhhh" stores "lhhhh" under 2.
        Dim gpistate As String = Right(msg, 5)
        If gpilist.ContainsKey(gpinum) Then
            gpilist.Item(gpinum) = gpistate
        Else
            gpilist.Add(gpinum, gpistate)
        End If

    End Sub
End Class
