Imports System.Collections.Concurrent
Imports System.Xml
Imports EmberLib.Glow
Imports EmberLib.Glow.Framing
Imports ProfanityDelayService

''' <summary>The Ember+ provider on 127.0.0.1:9000 (useEmberPlus), with a consumer written here.</summary>
Public Class EmberTests

    ''' <summary>
    ''' Fixed port the provider listens on; StopAll closes that listener after each test so the next
    ''' test can connect here again.
    ''' </summary>
    Private Const EmberPort As Integer = 9000

    ''' <summary>A consumer: raw bytes as they arrive, and every Glow root the provider sends.</summary>
    Private Class Consumer : Implements IDisposable
        ''' <summary>
        ''' Replaced after each failed connect attempt in New, so it holds the final connection only
        ''' once New returns.
        ''' </summary>
        Public Client As New TcpClient
        ''' <summary>
        ''' Every byte read so far, guarded by SyncLock on itself because the reader thread appends
        ''' while RawText copies and clears it.
        ''' </summary>
        Public Raw As New List(Of Byte)
        ''' <summary>
        ''' Filled by the GlowReader callback in arrival order; NextRoot takes from the front, so
        ''' tests must read replies in the order they asked for them.
        ''' </summary>
        Public Roots As New BlockingCollection(Of GlowContainer)
        Private _reader As GlowReader

        Public Sub New()
            ' The provider may not be listening yet right after the service starts, so connects
            ' are retried every 100 ms for up to 10 s before the SocketException is rethrown.
            Dim until As Date = Date.Now.AddSeconds(10)
            Do
                Try
                    Client.Connect(IPAddress.Loopback, EmberPort)
                    Exit Do
                Catch ex As SocketException
                    If Date.Now > until Then Throw
                    Client = New TcpClient
                    Thread.Sleep(100)
                End Try
            Loop
            _reader = New GlowReader(Sub(s, e) Roots.Add(CType(e.Root, GlowContainer)), Nothing)
            Dim t As New Thread(Sub()
                                    Dim buf(4095) As Byte
                                    Try
                                        Do
                                            ' Blocks until bytes arrive; a return of 0 means the
                                            ' provider closed the link, and closing Client in
                                            ' Dispose makes Read throw, which the empty Catch
                                            ' turns into the thread's quiet end.
                                            Dim n As Integer = Client.GetStream().Read(buf, 0, buf.Length)
                                            If n = 0 Then Exit Do
                                            SyncLock Raw
                                                ' The n bytes are copied before ReadBytes runs and
                                                ' before the next Read reuses buf, so once NextRoot
                                                ' has a root, its bytes are already in Raw.
                                                Raw.AddRange(buf.Take(n))
                                            End SyncLock
                                            _reader.ReadBytes(buf, 0, n)
                                        Loop
                                    Catch ex As Exception
                                    End Try
                                End Sub)
            t.IsBackground = True
            t.Start()
        End Sub

        ''' <summary>Glow BER in one S101 package (flags first and last, DTD Glow 2.31).</summary>
        Public Sub Send(ber As Byte())
            ' The fixed header goes before the BER payload, and Frame is given the full length of
            ' the joined array.
            Dim data As Byte() = New Byte() {0, &HE, 0, 1, &HC0, 1, 2, &H1F, 2}.Concat(ber).ToArray()
            Dim bytes As Byte() = EmberLib.Framing.S101.Frame(data, data.Length)
            Client.GetStream().Write(bytes, 0, bytes.Length)
        End Sub

        Public Function NextRoot() As GlowContainer
            Dim root As GlowContainer = Nothing
            ' Waits at most 3 s, so a missing reply fails the test here instead of hanging it.
            Assert.True(Roots.TryTake(root, 3000), "no Glow reply")
            Return root
        End Function

        ''' <summary>
        ''' Sleeps first so late bytes can land, then returns them as dash-separated hex and empties
        ''' Raw; RawText(0) is how a test discards everything seen so far.
        ''' </summary>
        Public Function RawText(waitMs As Integer) As String
            Thread.Sleep(waitMs)
            SyncLock Raw
                Dim s As String = BitConverter.ToString(Raw.ToArray())
                Raw.Clear()
                Return s
            End SyncLock
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Client.Close()
        End Sub
    End Class

    ''' <summary>BER: single-byte tag, short length, content.</summary>
    Private Shared Function Tlv(tag As Integer, ParamArray content As Byte()()) As Byte()
        ' The length goes in one byte, so content must fit the BER short form (up to 127 bytes);
        ' above 255 bytes CByte throws OverflowException.
        Dim c As Byte() = content.SelectMany(Function(x) x).ToArray()
        ' Tlv(2, {1}) gives 02-01-01, and Command(32) nests that as 62-05-A0-03-02-01-20.
        Return New Byte() {CByte(tag), CByte(c.Length)}.Concat(c).ToArray()
    End Function

    ''' <summary>Root [APP 0] { RootElementCollection [APP 11] { [0] element } }</summary>
    Private Shared Function Root(element As Byte()) As Byte()
        ' Three nested wrappers: for the 7-byte Command(32) the result is 60-0B-6B-09-A0-07
        ' followed by the command bytes.
        Return Tlv(&H60, Tlv(&H6B, Tlv(&HA0, element)))
    End Function

    ''' <summary>An element: path or number [0], children [2] { ElementCollection [APP 4] { [0] child } }</summary>
    Private Shared Function Element(tag As Integer, first As Byte(), child As Byte()) As Byte()
        ' first is a RELATIVE-OID path (universal tag 13) for qualified elements or an INTEGER
        ' number (tag 2) for plain ones; the child goes under the children collection, so elements
        ' can nest down to a command, as the second request of the first test does.
        Return Tlv(tag, Tlv(&HA0, first), Tlv(&HA2, Tlv(&H64, Tlv(&HA0, child))))
    End Function

    ''' <summary>Command [APP 2] { number [0] }: 30 subscribe, 32 getDirectory</summary>
    Private Shared Function Command(number As Byte) As Byte()
        Return Tlv(&H62, Tlv(&HA0, Tlv(2, {number})))
    End Function

    ''' <summary>
    ''' Enables Ember+ and adds unit 1, then reads the TCP control port from the same settings so
    ''' tests can drive the unit over that text protocol; units are loaded after Start so the tree
    ''' has a unit to show.
    ''' </summary>
    Private Shared Function StartWithUnit(ByRef tcpPort As Integer) As TestService
        Dim doc As XmlDocument = DefaultSettings()
        SetGlobal(doc, "useEmberPlus", "true")
        AddUnit(doc, 1)
        tcpPort = CInt(doc.SelectSingleNode("/configuration/globalSettings/tcpControl").InnerText)
        Dim svc As TestService = Start(doc)
        LoadUnits(svc)
        Return svc
    End Function

    Private Shared Sub StopAll(svc As TestService)
        ' OnStop leaves the Ember+ listener open, and the next test needs the port again
        svc.StopEmberPlus()
        StopService(svc)
    End Sub

    <Fact>
    Public Sub ConsumerReadsTheTreeAndSetsCensor()
        Dim tcpPort As Integer
        Dim svc As TestService = StartWithUnit(tcpPort)
        Try
            Using c As New Consumer
                c.Send(Root(Command(32)))
                ' A getDirectory at the root must answer with exactly one top-level node.
                Assert.Equal("ProfanityDelay", c.NextRoot().Children.Single().Identifier)

                ' QualifiedNode [APP 10] 1, then Node [APP 3] 1 holding Node 1: both give the unit
                c.Send(Root(Element(&H6A, Tlv(13, {1}), Command(32))))
                c.Send(Root(Element(&H63, Tlv(2, {1}), Element(&H63, Tlv(2, {1}), Command(32)))))
                ' Both requests name node 1.1, so each reply carries one element with that path;
                ' the second reply is kept as unit for its parameters.
                Assert.Equal({1, 1}, c.NextRoot().Children.Single().Path)
                Dim unit As GlowContainer = c.NextRoot().Children.Single()
                Assert.Equal({1, 1}, unit.Path)
                ' Position matters: the later requests address censor as 1.1.1 and delaystate as
                ' 1.1.5 by this order.
                Assert.Equal({"censor", "postcensor", "cough", "postcough", "delaystate"}, unit.Children.Select(Function(p) p.Identifier).ToArray())
                Assert.Equal(False, unit.Children(0).Value)
                Dim state As String = TcpControl(tcpPort, "GET DELAY_1.DELAYSTATE" & vbCrLf)
                ' The Ember+ value uses underscores where the TCP control reply uses spaces, hence
                ' the Replace.
                Assert.Contains("DELAYSTATE=" & CStr(unit.Children(4).Value).Replace("_", " "), state)

                ' QualifiedParameter [APP 9] 1.1.1, contents [1] SET { value [2] BOOLEAN TRUE }
                c.RawText(0)
                c.Send(Root(Tlv(&H69, Tlv(&HA0, Tlv(13, {1, 1, 1})), Tlv(&HA1, Tlv(&H31, Tlv(&HA2, Tlv(1, {&HFF})))))))
                Assert.Equal(True, c.NextRoot().Children.Single().Value)
                ' the answer in raw BER: QualifiedParameter 1.1.1 { identifier "censor", value TRUE }
                Assert.Contains("60-20-6B-1E-A0-1C-69-1A-A0-05-0D-03-01-01-01-A1-11-31-0F-A0-08-0C-06-63-65-6E-73-6F-72-A2-03-01-01-FD-DF", c.RawText(0))
                ' The unit's own flag is polled for up to 3 s instead of asserted at once after
                ' the Glow reply.
                Dim until As Date = Date.Now.AddSeconds(3)
                Do Until svc.DelayUnits(0).Censor OrElse Date.Now > until
                    Thread.Sleep(50)
                Loop
                Assert.True(svc.DelayUnits(0).Censor)

                Dim http As Object = svc.http
                ' buildJsonArray_settings is non-public, so it is found on the runtime type of
                ' http, held as Object, and invoked by reflection.
                Dim json As String = CStr(http.GetType().GetMethod("buildJsonArray_settings", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(http, Nothing))
                ' The search starts at the "emberplus" key, where the quote before the colon
                ' appears escaped; the count 1 is the one open consumer.
                Assert.Contains("connectedclients\"":1}", json.Substring(json.IndexOf("""emberplus""")))
            End Using
        Finally
            StopAll(svc)
        End Try
    End Sub

    <Fact>
    Public Sub SubscriberGetsCensorAndDelayStateChanges()
        Dim tcpPort As Integer
        Dim svc As TestService = StartWithUnit(tcpPort)
        Try
            Using subscriber As New Consumer, other As New Consumer
                ' a path that does not exist changes nothing, and the connection stays
                subscriber.Send(Root(Element(&H69, Tlv(13, {1, 9, 1}), Command(30))))
                subscriber.Send(Root(Element(&H69, Tlv(13, {1, 1, 1}), Command(30))))
                ' Subscribing answers at once with the current value, censor off.
                Assert.Equal(False, subscriber.NextRoot().Children.Single().Value)

                ' Logs in and sets censor over TCP control; the subscriber must then get an
                ' unrequested push for 1.1.1.
                TcpControl(tcpPort, "LOGIN admin password" & vbCrLf & "SET DELAY_1.CENSOR=TRUE" & vbCrLf)
                Dim pushed As GlowContainer = subscriber.NextRoot().Children.Single()
                Assert.Equal({1, 1, 1}, pushed.Path)
                Assert.Equal(True, pushed.Value)

                ' 1.1.5 is delaystate, the fifth child in the order the first test checks.
                subscriber.Send(Root(Element(&H69, Tlv(13, {1, 1, 5}), Command(30))))
                Assert.Equal("IDLE", subscriber.NextRoot().Children.Single().Value)
                TcpControl(tcpPort, "LOGIN admin password" & vbCrLf & "SET DELAY_1.DELAYCONTROL=BUILD" & vbCrLf)
                Assert.Equal("BUILDING", subscriber.NextRoot().Children.Single().Value)
                ' a consumer that did not subscribe gets nothing
                Assert.Equal(0, other.Roots.Count)
            End Using
        Finally
            StopAll(svc)
        End Try
    End Sub

End Class
