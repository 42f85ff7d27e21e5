Imports System.Collections.Concurrent
Imports System.Xml
Imports EmberLib.Glow
Imports EmberLib.Glow.Framing
Imports EmberLib.Glow.Types
Imports ProfanityDelayService

''' <summary>The Ember+ provider on 127.0.0.1:9000 (useEmberPlus), with a consumer written here.</summary>
Public Class EmberTests

    Private Const EmberPort As Integer = 9000

    ''' <summary>A consumer: raw bytes as they arrive, and every Glow root the provider sends.</summary>
    Private Class Consumer : Implements IDisposable
        Public Client As New TcpClient
        Public Raw As New List(Of Byte)
        Public Roots As New BlockingCollection(Of GlowContainer)
        Private _reader As GlowReader

        Public Sub New()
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
                                            Dim n As Integer = Client.GetStream().Read(buf, 0, buf.Length)
                                            If n = 0 Then Exit Do
                                            SyncLock Raw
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

        ''' <summary>The element in a root, framed as one S101 package.</summary>
        Public Shared Function Frame(element As GlowContainer) As Byte()
            Dim root As New GlowRootElementCollection
            root.Children.Add(element)
            Dim bytes As New List(Of Byte)
            Dim output As New GlowOutput(False, 1024, 0, Sub(s, e) bytes.AddRange(e.FramedPackage.Take(e.FramedPackageLength)))
            root.Encode(output)
            output.Finish()
            Return bytes.ToArray()
        End Function

        Public Sub Send(bytes As Byte())
            Client.GetStream().Write(bytes, 0, bytes.Length)
        End Sub

        Public Sub Send(element As GlowContainer)
            Send(Frame(element))
        End Sub

        Public Function NextRoot() As GlowContainer
            Dim root As GlowContainer = Nothing
            Assert.True(Roots.TryTake(root, 3000), "no Glow reply")
            Return root
        End Function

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

    Private Shared Function Command(element As GlowContainer, number As Integer) As GlowContainer
        element.Children.Add(New GlowCommand(number))
        Return element
    End Function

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
                c.Send(Command(New GlowQualifiedNode({1}), GlowCommandType.GetDirectory))
                Dim unit As GlowContainer = c.NextRoot().Children.Single()
                Assert.Equal({1, 1}, unit.Path)
                Assert.Equal({"censor", "postcensor", "cough", "postcough", "delaystate"}, unit.Children.Select(Function(p) p.Identifier).ToArray())
                Assert.Equal(False, unit.Children(0).Value)
                Dim state As String = TcpControl(tcpPort, "GET DELAY_1.DELAYSTATE" & vbCrLf)
                Assert.Contains("DELAYSTATE=" & CStr(unit.Children(4).Value).Replace("_", " "), state)

                ' True travels as 0xFF, escaped FD DF: the frame is cut between the two bytes
                Dim frame As Byte() = Consumer.Frame(New GlowQualifiedParameter({1, 1, 1}) With {.Value = True})
                Dim cut As Integer = Array.IndexOf(frame, CByte(&HFD)) + 1
                Assert.True(cut > 0)
                c.Send(frame.Take(cut).ToArray())
                Thread.Sleep(100)
                c.Send(frame.Skip(cut).ToArray())
                Dim reply As GlowContainer = c.NextRoot().Children.Single()
                Assert.Equal({1, 1, 1}, reply.Path)
                Dim until As Date = Date.Now.AddSeconds(3)
                Do Until svc.DelayUnits(0).Censor OrElse Date.Now > until
                    Thread.Sleep(50)
                Loop
                Assert.True(svc.DelayUnits(0).Censor)

                c.Send(Command(New GlowQualifiedParameter({1, 1, 1}), GlowCommandType.GetDirectory))
                Assert.Equal(True, c.NextRoot().Children.Single().Value)

                Dim http As Object = svc.http
                Dim json As String = CStr(http.GetType().GetMethod("buildJsonArray_settings", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(http, Nothing))
                Assert.Contains("connectedclients\"":1}", json.Substring(json.IndexOf("""emberplus""")))
            End Using
        Finally
            StopAll(svc)
        End Try
    End Sub

    <Fact>
    Public Sub SubscriberGetsTheCensorSetOverTcpControl()
        Dim tcpPort As Integer
        Dim svc As TestService = StartWithUnit(tcpPort)
        Try
            Using subscriber As New Consumer, other As New Consumer
                subscriber.Send(Command(New GlowQualifiedParameter({1, 1, 1}), GlowCommandType.Subscribe))
                Assert.Equal(False, subscriber.NextRoot().Children.Single().Value)

                TcpControl(tcpPort, "LOGIN" & vbCrLf & "SET DELAY_1.CENSOR=TRUE" & vbCrLf)
                Dim pushed As GlowContainer = subscriber.NextRoot().Children.Single()
                Assert.Equal({1, 1, 1}, pushed.Path)
                Assert.Equal(True, pushed.Value)
                ' a consumer that did not subscribe gets nothing
                Assert.Equal(0, other.Roots.Count)
            End Using
        Finally
            StopAll(svc)
        End Try
    End Sub

    ''' <summary>
    ''' S101 on the wire: the keep-alive answer with its CRC escaped (FC -> FD DC); a frame with a bad
    ''' CRC is dropped and the connection stays; a frame cut short by a new BOF is dropped.
    ''' </summary>
    <Fact>
    Public Sub FramingAnswersKeepAliveAndDropsBadFrames()
        Dim listener As New GlowListener(EmberPort, 1024, New List(Of DelayUnit))
        Try
            Using c As New Consumer
                Dim request As Byte() = {&HFE, 0, &HE, 1, 1, &H94, &HE4, &HFF}
                Dim answer As String = "FE-00-0E-02-01-FD-DC-CE-FF"
                c.Send(request)
                Assert.Equal(answer, c.RawText(500))

                c.Send(New Byte() {&HFE, 0, &HE, 1, 1, &H94, &HE5, &HFF})
                Assert.Equal("", c.RawText(500))

                c.Send(New Byte() {&HFE, 0, &HE, 1}.Concat(request).ToArray())
                Assert.Equal(answer, c.RawText(500))
                Assert.Equal(1, listener.ClientList.Count)
            End Using
        Finally
            listener.Dispose()
        End Try
    End Sub

End Class
