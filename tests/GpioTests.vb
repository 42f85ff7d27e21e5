Imports System.Xml
Imports ProfanityDelayService

''' <summary>
''' Axia LWRP and Wheatstone blade links of a running service, each against a small loopback peer
''' on the port the service dials.
''' </summary>
Public Class GpioTests

    ''' <summary>A loopback peer that keeps what it receives and talks to its latest client.</summary>
    Private Class LinePeer
        Implements IDisposable
        ''' <summary>
        ''' Bound to the fixed port the service dials, so only one LinePeer per port can exist at a
        ''' time; Dispose stops it.
        ''' </summary>
        Private ReadOnly listener As TcpListener
        ''' <summary>
        ''' One buffer shared by every connection the peer has accepted; reads append to it, and
        ''' Text and Clear go through the same lock.
        ''' </summary>
        Private ReadOnly received As New StringBuilder
        ''' <summary>
        ''' The most recently accepted client; Send and Drop act only on it, and it stays Nothing
        ''' until the service first connects.
        ''' </summary>
        Private client As TcpClient

        Public Sub New(port As Integer)
            listener = New TcpListener(IPAddress.Loopback, port)
            listener.Start()
            Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
            t.Start()
        End Sub

        Private Sub AcceptLoop()
            Try
                Do
                    ' Blocks for the next connection, and Dispose stopping the listener makes this
                    ' throw, ending the thread through the empty Catch. Each new connection
                    ' replaces client, so after the service reconnects, Send goes to the new link.
                    Dim c As TcpClient = listener.AcceptTcpClient()
                    client = c
                    Dim t As New Thread(Sub() ReadLoop(c)) With {.IsBackground = True}
                    t.Start()
                Loop
            Catch ex As Exception
            End Try
        End Sub

        Private Sub ReadLoop(c As TcpClient)
            Dim buf(4095) As Byte
            Try
                Do
                    Dim n As Integer = c.GetStream().Read(buf, 0, buf.Length)
                    ' 0 means the service closed its end; errors from a reset link end the loop
                    ' the same way through the Catch.
                    If n < 1 Then Exit Do
                    SyncLock received
                        ' Text is appended as it arrives, and one line may be split across several
                        ' reads, which is why callers wait for whole substrings.
                        received.Append(Encoding.ASCII.GetString(buf, 0, n))
                    End SyncLock
                Loop
            Catch ex As Exception
            End Try
        End Sub

        Public ReadOnly Property Text As String
            Get
                SyncLock received
                    Return received.ToString
                End SyncLock
            End Get
        End Property

        Public Sub Clear()
            SyncLock received
                received.Clear()
            End SyncLock
        End Sub

        Public Sub Send(line As String)
            Dim b As Byte() = Encoding.ASCII.GetBytes(line & vbCrLf)
            ' Precondition: a client has connected, otherwise client is Nothing; the tests first
            ' WaitFor the service's opening lines.
            client.GetStream().Write(b, 0, b.Length)
        End Sub

        ''' <summary>Resets the link, so the fixed port is not left in TIME_WAIT for the next run.</summary>
        Public Sub Drop()
            ' Zero linger makes Close reset the connection instead of closing it in order, so the
            ' service sees an abrupt drop; the link test relies on this for Disconnected with an
            ' exception.
            client.Client.LingerState = New LingerOption(True, 0)
            client.Close()
        End Sub

        ''' <summary>Waits until every part has arrived; fails with what did arrive.</summary>
        Public Sub WaitFor(timeoutMs As Integer, ParamArray parts As String())
            Dim until As Date = Date.Now.AddMilliseconds(timeoutMs)
            ' Polls every 50 ms; parts may appear anywhere and in any order but must be whole, so
            ' "GPO 6 lhhhh" with its CRLF only matches a finished line.
            While Date.Now < until AndAlso Not parts.All(Function(p) Text.Contains(p))
                Thread.Sleep(50)
            End While
            ' Checked one by one after the loop so that a failure names the missing part and shows
            ' the full text received.
            For Each p As String In parts
                Assert.True(Text.Contains(p), "peer lacks """ & p & """ in: " & Text)
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Stopped first so no later connection can replace client; Drop sits in a Try because
            ' no client may ever have connected.
            listener.Stop()
            Try
                Drop()
            Catch ex As Exception
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Checks every 50 ms and once more after the deadline, so a timeout of 0 still tests the
    ''' condition once.
    ''' </summary>
    Private Shared Function WaitUntil(cond As Func(Of Boolean), timeoutMs As Integer) As Boolean
        Dim until As Date = Date.Now.AddMilliseconds(timeoutMs)
        While Date.Now < until
            If cond() Then Return True
            Thread.Sleep(50)
        End While
        Return cond()
    End Function

    <Fact>
    Public Sub AxiaGpiOnControlPortSwitchesCensorAndGpoShowsIt()
        ' The peer owns the port the service dials for this link for the whole test.
        Using peer As New LinePeer(93)
            Dim doc As XmlDocument = DefaultSettings()
            SetGlobal(doc, "useAxia", "true")
            Dim unit As XmlElement = AddUnit(doc, 1)
            ' Control port 5 maps its second pin to censor, and status port 6 maps its first pin
            ' to precensor.
            unit.SelectSingleNode("axiaControlPorts").InnerXml =
                "<controlPort><port>5</port><snakeMode>false</snakeMode><pin1>none</pin1><pin2>censor</pin2><pin3>none</pin3><pin4>none</pin4><pin5>none</pin5></controlPort>"
            unit.SelectSingleNode("axiaStatusPorts").InnerXml =
                "<statusPort><port>6</port><pin1>precensor</pin1><pin2>none</pin2><pin3>none</pin3><pin4>none</pin4><pin5>none</pin5></statusPort>"
            Dim svc As TestService = Start(doc)
            Try
                Dim du As DelayUnit = LoadUnits(svc)(0)
                ' The service's login and setup lines; the link is ready only after CFG GPO, and
                ' Clear then drops them so later waits see only the replies.
                peer.WaitFor(5000, "LOGIN", "VER" & vbCrLf, "ADD GPI" & vbCrLf, "ADD GPO" & vbCrLf, "CFG GPO" & vbCrLf)
                peer.Clear()

                ' Letters are pins 1 to 5 in order, so "hlhhh" pulls pin 2 low and turns censor
                ' on; the status port then reports pin 1 low as "lhhhh".
                peer.Send("GPI 5 hlhhh")
                Assert.True(WaitUntil(Function() du.Censor, 3000), "censor did not turn on")
                peer.WaitFor(2000, "GPO 6 lhhhh" & vbCrLf)

                peer.Clear()
                ' All pins high releases censor, and GPO 6 returns to all high.
                peer.Send("GPI 5 hhhhh")
                Assert.True(WaitUntil(Function() Not du.Censor, 3000), "censor did not turn off")
                peer.WaitFor(2000, "GPO 6 hhhhh" & vbCrLf)

                ' A port no unit lists runs nothing and sends nothing back.
                peer.Clear()
                peer.Send("GPI 7 lllll")
                ' There is nothing to wait for when nothing should happen, so a fixed pause gives
                ' the service time to act before the checks.
                Thread.Sleep(500)
                Assert.False(du.Censor)
                Assert.DoesNotContain("GPO", peer.Text)
            Finally
                StopService(svc)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub BladeSlioEventSwitchesCensorAndSlioShowsItAfterReconnect()
        Const guid As String = "6f1c2b7e-0000-4000-8000-000000000001"
        Using blade As New LinePeer(55776)
            Dim doc As XmlDocument = DefaultSettings()
            SetGlobal(doc, "useAxia", "false")
            doc.SelectSingleNode("/configuration/globalSettings/wheatstoneBlade").InnerXml =
                "<blade><address>127.0.0.1</address><guid>" & guid & "</guid><name>Blade</name></blade>"
            Dim unit As XmlElement = AddUnit(doc, 1)
            unit.SelectSingleNode("wheatstoneControlPorts").InnerXml =
                "<controlPort><port>12</port><server>" & guid & "</server><control>censor</control></controlPort>"
            unit.SelectSingleNode("wheatstoneStatusPorts").InnerXml =
                "<statusPort><port>13</port><server>" & guid & "</server><status>precensor</status></statusPort>"
            Dim svc As TestService = Start(doc)
            Try
                ' These are the service's queries on first connect, sent before the unit is
                ' loaded, so no port subscriptions come yet.
                blade.WaitFor(5000, "<SYS?SLIO>", "<SYS?MODEL>", "<SYS?VERSION>")
                Dim du As DelayUnit = LoadUnits(svc)(0)

                ' The blade came up before the unit was loaded; once dropped, the service
                ' connects again (after 10 s) and subscribes the unit's ports.
                blade.Clear()
                blade.Drop()
                ' 15 s covers the 10 s reconnect delay.
                blade.WaitFor(15000, "<SYS?SLIO>", "<SLIOSUB:12|LVL:1>", "<SLIOSUB:13|LVL:1>")

                blade.Clear()
                ' Level 1 on control port 12 turns censor on and status port 13 follows with level
                ' 1; here 1 is the active level, where the GPI letters used low.
                blade.Send("<SLIOEVENT|SLIO:12|LVL:1>")
                Assert.True(WaitUntil(Function() du.Censor, 3000), "censor did not turn on")
                blade.WaitFor(2000, "<SLIO:13|LVL:1>")

                blade.Send("<SLIOEVENT|SLIO:12|LVL:0>")
                Assert.True(WaitUntil(Function() Not du.Censor, 3000), "censor did not turn off")
                blade.WaitFor(2000, "<SLIO:13|LVL:0>")
            Finally
                StopService(svc)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The reconnect loops rest on these: a refused connect raises SockError, the same link
    ''' connects later, a peer's drop raises Disconnected with an exception, the owner's Disconnect
    ''' raises nothing, and sending while down neither throws nor is sent later.
    ''' </summary>
    <Fact>
    Public Sub LinkReportsRefusalAndDropButNotOwnDisconnect()
        ' FreePort gives a port nothing listens on yet, so the first connect is refused.
        Dim port As Integer = FreePort()
        ' Only errors and drops are recorded; the final assert requires exactly one of each, in
        ' that order.
        Dim events As New List(Of String)
        Dim link As New TCPConnection("127.0.0.1", port)
        AddHandler link.SockError, New TCPConnection.SockErrorEventHandler(Sub(m, s) events.Add("error"))
        AddHandler link.Disconnected, New TCPConnection.DisconnectedEventHandler(Sub(s, e) events.Add("dropped " & (e IsNot Nothing)))
        ' Sends hello on every connect, so the peer receiving hello shows the link came up.
        AddHandler link.Connected, New TCPConnection.ConnectedEventHandler(Sub(s) s.SendData("hello" & vbCrLf))
        ' Sent while down; it must never reach the peer, even after the link connects.
        link.SendData("lost" & vbCrLf)
        link.Connect()
        Assert.True(WaitUntil(Function() events.Contains("error"), 3000), "no SockError on a refused connect")

        ' The peer now listens on the same port, so the same link object connects this time.
        Using peer As New LinePeer(port)
            link.Connect()
            peer.WaitFor(3000, "hello")
            ' A reset from the peer's side must raise Disconnected with a non-null exception,
            ' recorded as "dropped True".
            peer.Drop()
            Assert.True(WaitUntil(Function() events.Contains("dropped True"), 3000), "no Disconnected on a drop")
            link.Connect()
            Assert.True(WaitUntil(Function() link.IsConnected, 3000))
            ' The owner's own disconnect; after the pause, the final array proves it added no
            ' event.
            link.Disconnect()
            Thread.Sleep(300)
            Assert.DoesNotContain("lost", peer.Text)
        End Using
        Assert.Equal({"error", "dropped True"}, events.ToArray)
    End Sub

End Class
