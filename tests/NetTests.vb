Imports System.Xml
Imports ProfanityDelayService

''' <summary>
''' One service for the class: unit 1 with a UDP and a TCP data port (peers listen on loopback)
''' and a TCP relay port, unit 12 for the control verbs and subscriptions.
''' </summary>
Public Class NetFixture
    Implements IDisposable

    ''' <summary>
    ''' The running service, started in the constructor and stopped in Dispose. Through
    ''' IClassFixture every test in NetTests shares this one instance, so a change one test makes to
    ''' a unit or to the control server stays in place for the tests that follow.
    ''' </summary>
    Public svc As TestService
    ''' <summary>
    ''' The control port comes from the default settings. The other three ports are taken from
    ''' FreePort and are written into unit 1's settings before the service starts.
    ''' </summary>
    Public tcpControlPort, udpRx, tcpRx, relayPort As Integer
    Public udpPeer As UdpClient
    Public tcpPeer As TcpListener
    ''' <summary>
    ''' Filled by the accept thread and read by tests and Dispose. Each of them locks the list
    ''' itself before touching it.
    ''' </summary>
    Public peerConnections As New List(Of TcpClient)

    Public Sub New()
        Dim doc As XmlDocument = DefaultSettings()
        tcpControlPort = CInt(doc.SelectSingleNode("/configuration/globalSettings/tcpControl").InnerText)
        udpRx = FreePort() : tcpRx = FreePort() : relayPort = FreePort()
        ' Binding to loopback port 0 lets the system choose a free port. That port then becomes
        ' the transmit port of unit 1's UDP data port.
        udpPeer = New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
        tcpPeer = New TcpListener(IPAddress.Loopback, 0)
        ' The listener is started before the service loads. Connections the unit makes before the
        ' accept thread runs therefore wait in the backlog instead of being refused.
        tcpPeer.Start()
        ' The TCP sender connects while the unit loads (once on addSend, again on connect): keep
        ' every connection it makes.
        Dim t As New Thread(Sub()
                                ' Once Dispose stops tcpPeer, AcceptTcpClient throws and the empty
                                ' Catch ends the loop. The thread is a background thread, so it
                                ' never holds the process open.
                                Try
                                    Do
                                        Dim c As TcpClient = tcpPeer.AcceptTcpClient()
                                        SyncLock peerConnections
                                            peerConnections.Add(c)
                                        End SyncLock
                                    Loop
                                Catch
                                End Try
                            End Sub) With {.IsBackground = True}
        t.Start()
        Dim unit1 As XmlElement = AddUnit(doc, 1)
        ' The UDP port (controlID 1) sends to udpPeer, and the TCP port (controlID 2) sends to
        ' tcpPeer. The init text is the literal characters backslash-r-backslash-n. Later tests
        ' find it saved that way, while the peer receives "hi" followed by CR LF.
        unit1.SelectSingleNode("dataPorts").InnerXml =
            DataPort(dataType.udp, udpRx, 1, CType(udpPeer.Client.LocalEndPoint, IPEndPoint).Port, "") &
            DataPort(dataType.tcp, tcpRx, 2, CType(tcpPeer.LocalEndpoint, IPEndPoint).Port, "hi\r\n")
        unit1.SelectSingleNode("TcpDataControlPort").InnerXml = "<port>" & relayPort & "</port>"
        ' Unit 12 gets no data ports. It is the target of the control-verb and subscription tests.
        AddUnit(doc, 12)
        svc = Start(doc)
        LoadUnits(svc)
        ' The constructor returns only after the unit's TCP data port and relay port accept
        ' connections, so tests can connect at once. The UDP receive port is not waited on here.
        WaitForPort(tcpRx)
        WaitForPort(relayPort)
    End Sub

    ''' <summary>
    ''' Builds one data port element with a single txPort that always has ctlid 1 and address
    ''' 127.0.0.1. Fresh Guids give every port a distinct id. For example, DataPort(dataType.udp,
    ''' 5000, 1, 6000, "") yields name in1, receivePort 5000 and a txPort to port 6000 named out1.
    ''' </summary>
    Private Shared Function DataPort(datatype As Integer, rx As Integer, ctl As Integer, tx As Integer, init As String) As String
        Return "<port><datatype>" & datatype & "</datatype><id>" & Guid.NewGuid.ToString & "</id><name>in" & ctl & "</name><receivePort>" & rx &
            "</receivePort><controlID>" & ctl & "</controlID><enable>True</enable><loggingEnabled>False</loggingEnabled><txPorts><txPort><datatype>" & datatype &
            "</datatype><id>" & Guid.NewGuid.ToString & "</id><ctlid>1</ctlid><init>" & init & "</init><address>127.0.0.1</address><port>" & tx &
            "</port><name>out" & ctl & "</name><enabled>True</enabled><enabledlog>False</enabledlog></txPort></txPorts></port>"
    End Function

    Public Function Unit(id As Integer) As DelayUnit
        ' List.Find returns Nothing when no loaded unit has that playerid.
        Return svc.DelayUnits.Find(Function(u) u.playerid = id)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The service is stopped before the peers, then the accepted connections are closed under
        ' the same lock the accept thread uses.
        StopService(svc)
        tcpPeer.Stop()
        udpPeer.Close()
        SyncLock peerConnections
            peerConnections.ForEach(Sub(c) c.Close())
        End SyncLock
    End Sub
End Class

Public Class NetTests
    Implements IClassFixture(Of NetFixture)

    Private ReadOnly f As NetFixture

    Public Sub New(fixture As NetFixture)
        f = fixture
    End Sub

    ''' <summary>
    ''' Blocking connect on loopback. It throws SocketException when nothing listens on the port,
    ''' and one test relies on that.
    ''' </summary>
    Private Function Connect(port As Integer) As TcpClient
        Dim c As New TcpClient
        c.Connect(IPAddress.Loopback, port)
        Return c
    End Function

    Private Shared Sub Send(c As TcpClient, text As String)
        ' No line ending is added. Control verbs carry their own vbCrLf.
        Dim b As Byte() = Encoding.ASCII.GetBytes(text)
        c.GetStream.Write(b, 0, b.Length)
    End Sub

    ''' <summary>What arrives within ms, or until the text holds untilText.</summary>
    Private Shared Function Receive(c As TcpClient, ms As Integer, Optional untilText As String = Nothing) As String
        Dim sb As New StringBuilder
        ' The upper bound 65535 gives a 65536-byte buffer.
        Dim buf(65535) As Byte
        Dim endAt As Date = Date.Now.AddMilliseconds(ms)
        ' With untilText Nothing the loop always runs until the deadline. Otherwise it stops at
        ' the first check that finds untilText, and the result may hold more than untilText when
        ' one read carried extra bytes.
        While Date.Now < endAt AndAlso (untilText Is Nothing OrElse Not sb.ToString.Contains(untilText))
            ' Checking Available keeps Read from blocking, so the deadline holds even when nothing
            ' arrives.
            If c.Available > 0 Then
                Dim n As Integer = c.GetStream.Read(buf, 0, buf.Length)
                sb.Append(Encoding.ASCII.GetString(buf, 0, n))
            Else
                Thread.Sleep(10)
            End If
        End While
        Return sb.ToString
    End Function

    ''' <summary>What the first of the connections to receive untilText within ms has received.</summary>
    Private Shared Function ReceiveAny(cs As TcpClient(), ms As Integer, untilText As String) As String
        ' Texts build up per connection across rounds, so a message split over several reads still
        ' matches. Appending with & to an element that is still Nothing treats it as an empty
        ' string.
        Dim texts(cs.Length - 1) As String
        Dim endAt As Date = Date.Now.AddMilliseconds(ms)
        Do
            For i As Integer = 0 To cs.Length - 1
                ' Each Receive call lasts about 10 ms, so one round over three connections takes
                ' about 30 ms. Do...Loop While runs at least one round even when ms has already
                ' passed.
                texts(i) &= Receive(cs(i), 10)
                If texts(i).Contains(untilText) Then Return texts(i)
            Next
        Loop While Date.Now < endAt
        ' When no connection saw untilText, everything received is returned, joined in connection
        ' order.
        Return String.Concat(texts)
    End Function

    Private Shared Sub WaitFor(cond As Func(Of Boolean), ms As Integer)
        Dim endAt As Date = Date.Now.AddMilliseconds(ms)
        While Not cond() AndAlso Date.Now < endAt
            Thread.Sleep(20)
        End While
        ' The condition is evaluated once more after the loop, so a condition that turns true
        ' right at the deadline still passes.
        Assert.True(cond(), "condition not met within " & ms & " ms")
    End Sub

    <Fact>
    Public Sub LoginGatesSetAndSetChangesTheUnitWithoutAReply()
        Dim refused As String = "ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf
        Assert.Equal(refused, TcpControl(f.tcpControlPort, "SET DELAY_12.BUILDRATE=60" & vbCrLf))
        ' A bare LOGIN or a wrong password is refused and SET stays gated.
        Assert.Equal(refused & refused, TcpControl(f.tcpControlPort, "LOGIN" & vbCrLf & "SET DELAY_12.BUILDRATE=60" & vbCrLf))
        Assert.Equal(refused & refused, TcpControl(f.tcpControlPort, "LOGIN admin wrong" & vbCrLf & "SET DELAY_12.BUILDRATE=60" & vbCrLf))
        ' The refused SETs left unit 12's BuildRate at 50.
        Assert.Equal(50, f.Unit(12).BuildRate)
        ' Four commands in one packet: each is answered in turn, a good SET answers nothing.
        Dim reply As String = TcpControl(f.tcpControlPort, "LOGIN admin password" & vbCrLf & "SET DELAY_12.BUILDRATE=60, EXITRATE=70" & vbCrLf &
                                         "GET DELAY_12.BUILDRATE,EXITRATE" & vbCrLf & "SET DELAY_12.NOSUCH=1" & vbCrLf)
        ' A SET with two keys after a comma and a space sets both, and GET answers the keys in the
        ' order asked. Unit 12 keeps BuildRate 60 and ExitRate 70 for the tests that follow.
        Assert.Equal("USER LOGGED IN" & vbCrLf & "STATUS DELAY_12.BUILDRATE=60,EXITRATE=70" & vbCrLf & "ERROR IN COMMAND" & vbCrLf, reply)
        Assert.Equal(70, f.Unit(12).ExitRate)
    End Sub

    <Fact>
    Public Sub AResetControlConnectionLeavesTheClientList()
        Dim c As TcpClient = Connect(f.tcpControlPort)
        ' The client's local endpoint text is what the server records as whoConnected for this
        ' connection.
        Dim ep As String = c.Client.LocalEndPoint.ToString
        ' Any scans a ToArray snapshot rather than the live list.
        Dim listed As Func(Of Boolean) = Function() Global.ProfanityDelayService.tcpControl.AllConnectedClientList.ToArray.Any(Function(x) x.whoConnected = ep)
        Send(c, "GET DELAYUNITS" & vbCrLf)
        ' The GET round trip, read up to END, shows the server has taken the connection before the
        ' list is checked.
        Receive(c, 2000, "END")
        Assert.True(listed())
        ' Linger on with a zero timeout makes the close send a reset instead of a normal shutdown.
        c.LingerState = New LingerOption(True, 0)
        c.Client.Close()
        WaitFor(Function() Not listed(), 3000)
    End Sub

    <Fact>
    Public Sub GetAnswersStatusLinesAndRejectsUnknownUnits()
        Assert.Equal("STATUS" & vbCrLf & "BEGIN" & vbCrLf & "ID=1 NAME=Studio 1" & vbCrLf & "ID=12 NAME=Studio 12" & vbCrLf & "END" & vbCrLf,
                     TcpControl(f.tcpControlPort, "GET DELAYUNITS" & vbCrLf))
        ' These values are unit 12's delay size and dump size, untouched by the other tests.
        Assert.Equal("STATUS DELAY_12.DELAYSIZE=2000,DUMPSIZE=500" & vbCrLf, TcpControl(f.tcpControlPort, "GET DELAY_12.DELAYSIZE,DUMPSIZE" & vbCrLf))
        Dim dataports As String = TcpControl(f.tcpControlPort, "GET DELAY_1.DATAPORT" & vbCrLf)
        ' The port name in1 comes back upper-cased as IN1, and RXPORT is the fixture's udpRx.
        Assert.Contains("ID=1 NAME=IN1 DATATYPE=UDP RXPORT=" & f.udpRx & " ENABLE=TRUE" & vbCrLf, dataports)
        Assert.Contains("DATATYPE=TCP TXADDRESS=127.0.0.1 TXPORT=", dataports)
        ' For TCPCONTROLPORT the key after "DELAY_12." is left empty. A BEGIN/END block follows,
        ' listing the service's own control port.
        Assert.Equal("STATUS DELAY_12." & vbCrLf & "BEGIN" & vbCrLf & "PORT=" & f.tcpControlPort & vbCrLf & "END" & vbCrLf,
                     TcpControl(f.tcpControlPort, "GET DELAY_12.TCPCONTROLPORT" & vbCrLf))
        ' No unit has id 7, so the request is refused like an unknown key.
        Assert.Equal("ERROR IN COMMAND" & vbCrLf, TcpControl(f.tcpControlPort, "GET DELAY_7.DELAYSIZE" & vbCrLf))
        Assert.Equal("ERROR IN COMMAND" & vbCrLf, TcpControl(f.tcpControlPort, "GET DELAY_12.NOSUCH" & vbCrLf))
    End Sub

    <Fact>
    Public Sub AddAndDelOpenAndCloseARelayPortAndSaveIt()
        Dim p As Integer = FreePort()
        Assert.Equal("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf, TcpControl(f.tcpControlPort, "ADD DELAY_12.TCPDATAPORT=" & p & vbCrLf))
        ' Adding the same port a second time answers FAILED rather than opening it twice.
        Assert.Equal("USER LOGGED IN" & vbCrLf & "STATUS TCPDATAPORT " & p & " ADDED" & vbCrLf & "STATUS TCPDATAPORT " & p & " FAILED" & vbCrLf,
                     TcpControl(f.tcpControlPort, "LOGIN admin password" & vbCrLf & "ADD DELAY_12.TCPDATAPORT=" & p & vbCrLf & "ADD DELAY_12.TCPDATAPORT=" & p & vbCrLf))
        ' The connect succeeding shows the new port is listening.
        Connect(p).Close()
        ' p is the only port listed, so unit 12 had no relay port before this test.
        Assert.Equal("STATUS DELAY_12." & vbCrLf & "BEGIN" & vbCrLf & "PORT=" & p & vbCrLf & "END" & vbCrLf,
                     TcpControl(f.tcpControlPort, "GET DELAY_12.TCPDATAPORT" & vbCrLf))
        ' Saved as LoadPlayerSettings reads it.
        Dim doc As New XmlDocument
        doc.Load(Path.Combine(Folder, "Settings.xml"))
        Assert.Equal(p.ToString, doc.SelectSingleNode("//DelayUnit[Settings/PlayerID='12']/TcpDataControlPort/port").InnerText)
        ' The same file still holds unit 1's TCP init as literal text. The query picks the txPort
        ' with datatype 0, and the test expects the TCP port's init there.
        Assert.Equal("hi\r\n", doc.SelectSingleNode("//DelayUnit[Settings/PlayerID='1']//txPort[datatype='0']/init").InnerText)
        ' The second DEL of the removed port answers DEL FAILED.
        Assert.Equal("USER LOGGED IN" & vbCrLf & "STATUS TCPDATAPORT " & p & " DELETED" & vbCrLf & "STATUS TCPDATAPORT " & p & " DEL FAILED" & vbCrLf,
                     TcpControl(f.tcpControlPort, "LOGIN admin password" & vbCrLf & "DEL DELAY_12.TCPDATAPORT=" & p & vbCrLf & "DEL DELAY_12.TCPDATAPORT=" & p & vbCrLf))
        Assert.Throws(Of SocketException)(Sub() Connect(p))
        ' Unit 12 is back to no relay ports, so later tests see it as it was.
        Assert.Empty(f.Unit(12).GetTcpDataPorts())
    End Sub

    <Fact>
    Public Sub ARelayPortGoesOnAfterAClientResetsAtOnce()
        ' Connections reset as soon as they are made: one reset before the server reads its address.
        For i As Integer = 1 To 10
            Using reset As TcpClient = Connect(f.relayPort)
                reset.Client.LingerState = New LingerOption(True, 0)
            End Using
        Next
        ' Gives the server time to handle the ten resets before the real clients connect.
        Thread.Sleep(300)
        Using relayA As TcpClient = Connect(f.relayPort), relayB As TcpClient = Connect(f.relayPort)
            ' Lets the relay register both clients before anything is sent.
            Thread.Sleep(200)
            Send(relayA, "after-reset")
            ' Equality shows relayB got only relayA's text, forwarded after the resets.
            Assert.Equal("after-reset", Receive(relayB, 3000, "after-reset"))
        End Using
    End Sub

    <Fact>
    Public Sub SubscribersGetPushesOfTheirUnitOnly()
        ' These are open connections rather than TcpControl calls, because pushes arrive on the
        ' connection that subscribed.
        Using sub12 As TcpClient = Connect(f.tcpControlPort), sub1 As TcpClient = Connect(f.tcpControlPort)
            Send(sub1, "LOGIN admin password" & vbCrLf & "SUB DELAY_1.BUILD,DELAYTIME" & vbCrLf)
            ' The SUB reply echoes each key as TRUE and is followed straight away by a DELAYTIME
            ' status for the unit.
            Assert.Contains("SUB DELAY_1.BUILD=TRUE,DELAYTIME=TRUE" & vbCrLf & "STATUS DELAY_1.DELAYTIME=", Receive(sub1, 2000, "DELAYTIME=TRUE" & vbCrLf & "STATUS DELAY_1.DELAYTIME="))
            Send(sub12, "LOGIN admin password" & vbCrLf & "SUB DELAY_12.BUILD,EXIT,DELAYTIME" & vbCrLf)
            Receive(sub12, 2000, "DELAY_12.DELAYTIME=")
            ' Drains sub1 so the final check sees only what arrives after this point.
            Receive(sub1, 300)
            Send(sub12, "SET DELAY_12.DELAYCONTROL=BUILD" & vbCrLf)
            Dim pushed As String = Receive(sub12, 3000, "BUILD=TRUE")
            ' Keeps reading for 1.5 s after BUILD=TRUE to gather the delay-time pushes.
            pushed &= Receive(sub12, 1500)
            Assert.Contains("STATUS DELAY_12.BUILD=TRUE" & vbCrLf, pushed)
            ' The delay time is pushed as it grows.
            Dim times As List(Of Integer) = pushed.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).
                Where(Function(l) l.StartsWith("STATUS DELAY_12.DELAYTIME=")).Select(Function(l) CInt(l.Substring(26))).ToList
            ' "STATUS DELAY_12.DELAYTIME=" is 7+9+10 = 26 characters, so Substring(26) leaves only
            ' the number. For example, "STATUS DELAY_12.DELAYTIME=1500" gives 1500.
            Assert.True(times.Count >= 2, pushed)
            Assert.True(times.Last > times.First, pushed)
            Send(sub12, "UNSUB DELAY_12.DELAYTIME" & vbCrLf)
            ' UNSUB answers with a SUB line whose key is now FALSE.
            Assert.Contains("SUB DELAY_12.DELAYTIME=FALSE", Receive(sub12, 2000, "DELAYTIME=FALSE"))
            Send(sub12, "SET DELAY_12.DELAYCONTROL=EXIT" & vbCrLf)
            pushed = Receive(sub12, 3000, "EXIT=TRUE")
            Assert.Contains("STATUS DELAY_12.EXIT=TRUE" & vbCrLf, pushed)
            ' EXIT is still pushed because it is still subscribed. Delay time is no longer pushed
            ' after the UNSUB.
            Assert.DoesNotContain("DELAYTIME=", pushed)
            ' Unit 1's subscriber heard nothing of unit 12.
            Assert.DoesNotContain("DELAY_12", Receive(sub1, 200))
        End Using
    End Sub

    <Fact>
    Public Sub DataIsForwardedAtOnceWhenIdleAndAfterTheDelayOnceBuilt()
        Dim du As DelayUnit = f.Unit(1)
        Using sender As New UdpClient
            Dim started As Date = Date.Now
            sender.Send(Encoding.ASCII.GetBytes("idle"), 4, New IPEndPoint(IPAddress.Loopback, f.udpRx))
            Dim from As New IPEndPoint(IPAddress.Any, 0)
            ' The timeout makes Receive throw instead of hanging when nothing is forwarded.
            f.udpPeer.Client.ReceiveTimeout = 5000
            Assert.Equal("idle", Encoding.ASCII.GetString(f.udpPeer.Receive(from)))
            ' Under 500 ms means the data passed straight through while no delay was built.
            Assert.True((Date.Now - started).TotalMilliseconds < 500)

            ' Only the login is answered, because a good SET sends no reply.
            Assert.Equal("USER LOGGED IN" & vbCrLf, TcpControl(f.tcpControlPort, "LOGIN admin password" & vbCrLf & "SET DELAY_1.DELAYCONTROL=BUILD" & vbCrLf))
            ' Waits up to 8 s for at least 1000 ms of delay to build.
            WaitFor(Function() du.GetDelayTime() >= 1000, 8000)
            Using tcpIn As TcpClient = Connect(f.tcpRx), relayA As TcpClient = Connect(f.relayPort), relayB As TcpClient = Connect(f.relayPort)
                Thread.Sleep(200)
                ' The delay is sampled just before sending, and both timings are measured against
                ' it.
                Dim delay As Integer = du.GetDelayTime()
                started = Date.Now
                sender.Send(Encoding.ASCII.GetBytes("late"), 4, New IPEndPoint(IPAddress.Loopback, f.udpRx))
                Send(tcpIn, "tcp-late")
                Send(relayA, "relay-late")
                Assert.Equal("late", Encoding.ASCII.GetString(f.udpPeer.Receive(from)))
                Dim udpMs As Double = (Date.Now - started).TotalMilliseconds
                ' The window runs from 300 ms early to 1500 ms late. For example, a delay of 1200
                ' ms allows 900 to 2700 ms.
                Assert.InRange(udpMs, delay - 300, delay + 1500)
                Assert.Equal("relay-late", Receive(relayB, 3000, "relay-late"))
                Dim peers As TcpClient()
                ' A copy is taken under the lock because the accept thread may still be adding
                ' connections.
                SyncLock f.peerConnections
                    peers = f.peerConnections.ToArray
                End SyncLock
                ' The sender's init message went out when it connected. It connects twice, each time
                ' on its own thread, so the connection it keeps need not be the last one accepted.
                Assert.Equal("hi" & vbCrLf & "tcp-late", ReceiveAny(peers, 3000, "tcp-late"))
                Dim tcpMs As Double = (Date.Now - started).TotalMilliseconds
                Assert.InRange(tcpMs, delay - 300, delay + 1500)
                ' The sending relay client gets nothing of its own text back.
                Assert.Equal("", Receive(relayA, 300))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DumpingTheDataQueueWhileASendRunsDoesNotThrow()
        Dim s As New Scheduler, running As New ManualResetEvent(False), release As New ManualResetEvent(False)
        ' The task signals that it runs, then blocks on release for up to 3 s.
        s.Execute(Sub()
                      running.Set()
                      release.WaitOne(3000)
                  End Sub, 1)
        ' The dump below happens only once the task is known to be running.
        Assert.True(running.WaitOne(3000))
        s.DumpScheduledTasks()
        ' Lets the blocked task finish. The test passes if the dump did not throw.
        release.Set()
    End Sub

    <Fact>
    Public Sub ADataClientDisconnectedByAddressIsTheOnlyOneClosed()
        Using a As TcpClient = Connect(f.tcpRx), b As TcpClient = Connect(f.tcpRx)
            ' Gives the server time to take both connections.
            Thread.Sleep(300)
            Dim ep As IPEndPoint = CType(a.Client.LocalEndPoint, IPEndPoint)
            ' The entry at index 0 need not be a's. The address and port passed in pick which
            ' client is disconnected.
            tcpClientServer.AllConnectedClientList(0).disconnectConnectedClient(ep.Address.ToString, ep.Port.ToString)
            a.ReceiveTimeout = 3000
            ' A read returning 0 means the server closed a's connection. The timeout makes a
            ' missing close fail the test rather than hang it.
            Assert.Equal(0, a.GetStream.Read(New Byte(0) {}, 0, 1))
            ' Waits 300000 µs, that is 0.3 s. No readable state on b means b got neither data nor
            ' a close.
            Assert.False(b.Client.Poll(300000, SelectMode.SelectRead))
        End Using
    End Sub

    ''' <summary>Relay clients as the server lists them and as its whodiscon event reports them.</summary>
    Private Shared Function Listed(who As String) As Boolean
        ' Nothing entries are skipped before whoConnected is compared with the client's local
        ' endpoint text.
        Return tcpControlData.AllConnectedClientList.ToArray.Any(Function(c) c IsNot Nothing AndAlso c.whoConnected = who)
    End Function

    ''' <summary>
    ''' whodiscon is a shared event, so reports are gathered in a ConcurrentQueue. The Finally
    ''' removes the handler so it does not keep collecting during later tests.
    ''' </summary>
    Private Shared Sub WithDisconnects(body As Action(Of Concurrent.ConcurrentQueue(Of String)))
        Dim gone As New Concurrent.ConcurrentQueue(Of String)
        Dim h As tcpControlData.whodisconEventHandler = Sub(w) gone.Enqueue(w)
        AddHandler tcpControlData.whodiscon, h
        Try
            body(gone)
        Finally
            RemoveHandler tcpControlData.whodiscon, h
        End Try
    End Sub

    <Fact>
    Public Sub ThePostCensorOffsetDelaysDataOnce()
        Dim du As DelayUnit = f.Unit(1)
        ' The Finally below puts both values back, because unit 1 belongs to the shared fixture.
        du.postcensordelayoffset = 3000 : du.UsePostCensorOffset = True
        Try
            Using sender As New UdpClient, relayA As TcpClient = Connect(f.relayPort), relayB As TcpClient = Connect(f.relayPort)
                Thread.Sleep(200)
                Dim delay As Integer = du.GetDelayTime(), started As Date = Date.Now, from As New IPEndPoint(IPAddress.Any, 0)
                sender.Send(Encoding.ASCII.GetBytes("offset"), 6, New IPEndPoint(IPAddress.Loopback, f.udpRx))
                Send(relayA, "relay-offset")
                f.udpPeer.Client.ReceiveTimeout = 9000
                Assert.Equal("offset", Encoding.ASCII.GetString(f.udpPeer.Receive(from)))
                ' The delay held (at most the 2000 ms delay size) plus the offset, not twice the offset.
                Assert.InRange((Date.Now - started).TotalMilliseconds, delay + 2700, 5500)
                Assert.Equal("relay-offset", Receive(relayB, 3000, "relay-offset"))
                ' The relay data is held by the offset as well, timed from the same start.
                Assert.InRange((Date.Now - started).TotalMilliseconds, delay + 2700, 5500)
            End Using
        Finally
            du.UsePostCensorOffset = False : du.postcensordelayoffset = 0
        End Try
    End Sub

    <Fact>
    Public Sub RelayClientsThatCloseOrDropAreUnlistedAndReportedByTheirAddress()
        WithDisconnects(Sub(gone)
                            Dim a As TcpClient = Connect(f.relayPort), b As TcpClient = Connect(f.relayPort)
                            Dim aw As String = a.Client.LocalEndPoint.ToString, bw As String = b.Client.LocalEndPoint.ToString
                            WaitFor(Function() Listed(aw) AndAlso Listed(bw), 3000)
                            ' a closes normally, while b below is reset with a zero linger.
                            a.Close()
                            b.LingerState = New LingerOption(True, 0)
                            b.Client.Close()
                            ' Both the normal close and the reset must be reported by address and
                            ' removed from the list.
                            WaitFor(Function() gone.Contains(aw) AndAlso gone.Contains(bw) AndAlso Not Listed(aw) AndAlso Not Listed(bw), 3000)
                        End Sub)
    End Sub

    <Fact>
    Public Sub RelayClientsDisconnectedByAddressOrPurgedAreUnlistedAndReportedByTheirAddress()
        WithDisconnects(Sub(gone)
                            Using a As TcpClient = Connect(f.relayPort), b As TcpClient = Connect(f.relayPort), c As TcpClient = Connect(f.relayPort)
                                Dim aw As String = a.Client.LocalEndPoint.ToString, bw As String = b.Client.LocalEndPoint.ToString, cw As String = c.Client.LocalEndPoint.ToString
                                WaitFor(Function() Listed(aw) AndAlso Listed(bw) AndAlso Listed(cw), 3000)
                                Dim ca As tcpControlData = tcpControlData.AllConnectedClientList.Find(Function(x) x.whoConnected = aw)
                                ' The call goes to a's entry but names b's port, and only b is
                                ' expected to go.
                                ca.disconnectConnectedClient("127.0.0.1", CType(b.Client.LocalEndPoint, IPEndPoint).Port)
                                WaitFor(Function() gone.Contains(bw) AndAlso Not Listed(bw), 3000)
                                Assert.DoesNotContain(aw, gone)
                                ' The purge removes the remaining listed clients, a and c.
                                ca.purgeConnectedClients()
                                WaitFor(Function() gone.Contains(cw) AndAlso Not Listed(aw) AndAlso Not Listed(cw), 3000)
                                ' Waits a little longer so that a second report of a would be
                                ' caught.
                                Thread.Sleep(300)
                                Assert.Equal(1, gone.Where(Function(w) w = aw).Count)
                            End Using
                        End Sub)
    End Sub

    <Fact>
    Public Sub ReceivePortsMoveWhenSetAndCloseEndsTheirConnections()
        Using peer As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0)), sender As New UdpClient
            Dim from As New IPEndPoint(IPAddress.Any, 0), p1 As Integer = FreePort(), p2 As Integer = FreePort()
            ' Polls for up to 5000000 µs, that is 5 s. It returns an empty string when nothing
            ' came, so the assert fails instead of blocking.
            Dim received As Func(Of String) = Function() If(peer.Client.Poll(5000000, SelectMode.SelectRead), Encoding.ASCII.GetString(peer.Receive(from)), "")
            Dim udp As New dataChannel(dataType.udp, p1, f.Unit(12), Nothing, 8), tcp As New dataChannel(dataType.tcp, p1, f.Unit(12), Nothing, 9)
            For Each dc As dataChannel In {udp, tcp}
                ' Both channels send whatever they receive to the local peer.
                dc.addSend(New udpDataClientSend("127.0.0.1", CType(peer.Client.LocalEndPoint, IPEndPoint).Port, "", "out", 1, dc.log, True, "t"))
            Next
            ' Set before connect, the UDP port is the one connect opens.
            udp.receiver.port = p2
            udp.connect()
            udp.rxThread.Join(2000)
            ' The data goes to p2, the port set before connect, not to p1.
            sender.Send(Encoding.ASCII.GetBytes("udp"), 3, New IPEndPoint(IPAddress.Loopback, p2))
            Assert.Equal("udp", received())
            udp.close()
            ' A TCP port set while listening returns and listens on the new port; a client that left is no obstacle.
            tcp.connect()
            WaitForPort(p1)
            Thread.Sleep(200)
            ' The port is set on its own thread so that a setter which never returns fails the
            ' Join instead of hanging the test.
            Dim mover As New Thread(Sub() tcp.receiver.port = p2) With {.IsBackground = True}
            mover.Start()
            Assert.True(mover.Join(3000))
            ' Gives the channel time to listen on the new port.
            Thread.Sleep(500)
            Using c As TcpClient = Connect(p2)
                Send(c, "tcp")
                Assert.Equal("tcp", received())
                tcp.close()
                Assert.True(c.Client.Poll(3000000, SelectMode.SelectRead))
                ' Readable with zero bytes means close ended the client's connection.
                Assert.Equal(0, c.Client.Receive(New Byte(0) {}))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DelClosesTheControlPortAndTheServiceOpensItAgain()
        Dim old As tcpServer = f.svc.controlServer
        ' Both ports are given in one DEL. The control port answers DELETED, while port 1 answers
        ' DEL FAILED.
        Assert.Equal("USER LOGGED IN" & vbCrLf & "STATUS TCPCONTROLPORT " & f.tcpControlPort & " DELETED" & vbCrLf & "STATUS TCPCONTROLPORT 1 DEL FAILED" & vbCrLf,
                     TcpControl(f.tcpControlPort, "LOGIN admin password" & vbCrLf & "DEL DELAY_1.TCPCONTROLPORT=" & f.tcpControlPort & ",1" & vbCrLf))
        ' The closed listener's accept fails; the service then starts another server on the port.
        WaitFor(Function() f.svc.controlServer IsNot old, 5000)
        WaitForControlPort(f.tcpControlPort)
        ' The old server has left the shared server list and the new one has joined it. The
        ' fixture's control port stays the same for later tests.
        Assert.DoesNotContain(old, tcpServer.all_servers)
        Assert.Contains(f.svc.controlServer, tcpServer.all_servers)
    End Sub

    <Fact>
    Public Sub ClientsResetBeforeTheyAreReadLeaveTheControlServerListening()
        Dim server As tcpServer = f.svc.controlServer
        For i = 1 To 20
            Dim c As TcpClient = Connect(f.tcpControlPort)
            c.LingerState = New LingerOption(True, 0)
            c.Client.Close()
        Next
        Thread.Sleep(500)
        WaitForControlPort(f.tcpControlPort)
        ' The same server object is still in use after the twenty resets, so none of them made the
        ' service start a new one.
        Assert.Same(server, f.svc.controlServer)
    End Sub

End Class
