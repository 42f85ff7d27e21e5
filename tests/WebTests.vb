Imports System.Diagnostics
Imports System.Net.Http
Imports System.Xml
Imports Newtonsoft.Json.Linq
Imports ProfanityDelayService
Imports WebSocketSharp

Public Class WebTests

    ''' <summary>
    ''' One HTTP reply as the tests see it: status code, body decoded as UTF-8, and headers, filled
    ''' in the same way for success and error statuses.
    ''' </summary>
    Private Class Answer
        Public Status As Integer
        Public Text As String
        Public Headers As WebHeaderCollection
    End Class

    ''' <summary>
    ''' The same Settings.xml that TestHost.Start writes before starting the service; tests re-read
    ''' it from disk to check what a POST made the service persist.
    ''' </summary>
    Private Shared ReadOnly SettingsFile As String = Path.Combine(Folder, "Settings.xml")

    ''' <summary>The service on a default Settings.xml; with a unit, that unit is loaded behind the licence check.</summary>
    Private Function StartWeb(withUnit As Boolean, Optional configure As Action(Of XmlDocument) = Nothing) As TestService
        ' Order matters: the unit node is added before configure runs, so a configure callback can
        ' edit that unit's children, as the FillScheduler test does.
        Dim doc As XmlDocument = DefaultSettings()
        If withUnit Then AddUnit(doc, 1)
        If configure IsNot Nothing Then configure(doc)
        ' Start saves the document, deletes both database files and waits for the web and control
        ' ports, so every test begins with a fresh session store.
        Dim svc As TestService = Start(doc)
        ' LoadUnits has to come after Start because it reads the Settings.xml that Start saved and
        ' loads the units into the running service.
        If withUnit Then LoadUnits(svc)
        Return svc
    End Function

    ''' <summary>
    ''' Builds the base URL from svc.WebPort, the port the running service reports, rather than
    ''' re-reading Settings.xml, so it follows whichever port the service is actually using.
    ''' </summary>
    Private Function Base(svc As TestService) As String
        Return "http://127.0.0.1:" & svc.WebPort
    End Function

    Private Function Send(url As String, Optional method As String = "GET", Optional body As Byte() = Nothing, Optional jar As CookieContainer = Nothing,
                          Optional contentType As String = "application/x-www-form-urlencoded") As Answer
        Dim req As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        req.Method = method
        ' Redirects are not followed, so the login's 303 and its Location header reach the test
        ' rather than the page it points to.
        req.AllowAutoRedirect = False
        ' Keep-alive is off, so each request opens its own connection and none is reused across
        ' the server restarts that several tests trigger.
        req.KeepAlive = False
        ' With no jar the request gets an empty container and carries no session cookie, which is
        ' how the tests send unauthenticated requests.
        req.CookieContainer = If(jar, New CookieContainer)
        If body IsNot Nothing Then
            req.ContentType = contentType
            req.ContentLength = body.Length
            Using s As Stream = req.GetRequestStream()
                s.Write(body, 0, body.Length)
            End Using
        End If
        Dim res As HttpWebResponse
        ' HttpWebRequest throws for 4xx and 5xx statuses. When a response came back, it is
        ' unwrapped so tests can assert 401, 403 or 404. A WebException without a response, such
        ' as a refused connection, still propagates, and Answers relies on that.
        Try
            res = CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            res = CType(ex.Response, HttpWebResponse)
        End Try
        Using res
            Using reader As New StreamReader(res.GetResponseStream(), Encoding.UTF8)
                Return New Answer With {.Status = CInt(res.StatusCode), .Text = reader.ReadToEnd(), .Headers = res.Headers}
            End Using
        End Using
    End Function

    Private Function Post(url As String, form As String, jar As CookieContainer) As Answer
        Return Send(url, "POST", Encoding.UTF8.GetBytes(form), jar)
    End Function

    ''' <summary>
    ''' The multipart body is built with MultipartFormDataContent but sent through Send. Its
    ''' Content-Type header is passed along because that header carries the boundary the server
    ''' needs to split the parts.
    ''' </summary>
    Private Function Upload(url As String, jar As CookieContainer, fileName As String, data As Byte(), Optional password As String = Nothing) As Answer
        Using content As New MultipartFormDataContent()
            ' The password part goes first when given. With fileName Nothing no file part is
            ' added, which the fill-file test uses to provoke a 400.
            If password IsNot Nothing Then content.Add(New StringContent(password), "password")
            If fileName IsNot Nothing Then content.Add(New ByteArrayContent(data), "file", fileName)
            Return Send(url, "POST", content.ReadAsByteArrayAsync().Result, jar, content.Headers.ContentType.ToString)
        End Using
    End Function

    ''' <summary>
    ''' Fails the test unless the seeded admin login answers 303, and returns the jar that now holds
    ''' the JSESSIONID cookie.
    ''' </summary>
    Private Function Login(svc As TestService) As CookieContainer
        Dim jar As New CookieContainer
        Assert.Equal(303, Post(Base(svc) & "/login", "username=admin&password=password", jar).Status)
        Return jar
    End Function

    ''' <summary>
    ''' Sends a GET with the session, asserts 200 and parses the body. A non-JSON body therefore
    ''' fails at parsing rather than returning Nothing.
    ''' </summary>
    Private Function Json(svc As TestService, route As String, jar As CookieContainer) As JToken
        Dim a As Answer = Send(Base(svc) & route, jar:=jar)
        Assert.Equal(200, a.Status)
        Return JToken.Parse(a.Text)
    End Function

    ''' <summary>The value of the single-key object named key in the settings JSON.</summary>
    Private Function Setting(settings As JToken, key As String) As JToken
        ' The settings JSON is an array of single-key objects. The first object containing the key
        ' wins, and an absent key gives Nothing. Every element is cast to JObject.
        For Each item As JObject In settings
            If item.ContainsKey(key) Then Return item(key)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Re-reads the file on each call, so it shows what the service wrote after a save. A missing
    ''' element throws a NullReferenceException rather than returning Nothing.
    ''' </summary>
    Private Function GlobalSetting(name As String) As String
        Dim doc As New XmlDocument
        doc.Load(SettingsFile)
        Return doc.SelectSingleNode("/configuration/globalSettings/" & name).InnerText
    End Function

    ''' <summary>
    ''' Silent 8 kHz mono 16-bit PCM. For seconds = 2 the data chunk is 8000*2*2 = 32000 bytes, the
    ''' RIFF size is 36 + 32000 = 32036 and the whole file is 32044 bytes.
    ''' </summary>
    Private Function Wav(seconds As Integer) As Byte()
        Dim rate As Integer = 8000
        Using ms As New MemoryStream, w As New BinaryWriter(ms)
            w.Write(Encoding.ASCII.GetBytes("RIFF")) : w.Write(36 + rate * 2 * seconds) : w.Write(Encoding.ASCII.GetBytes("WAVEfmt "))
            ' Fmt chunk of 16 bytes: format 1 (PCM), 1 channel, sample rate, byte rate rate*2 =
            ' 16000, block align 2 and 16 bits per sample.
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(rate) : w.Write(rate * 2) : w.Write(CShort(2)) : w.Write(CShort(16))
            ' An array declared with upper bound n - 1 has n elements, all zero, so the data chunk
            ' is exactly the declared size of silence.
            w.Write(Encoding.ASCII.GetBytes("data")) : w.Write(rate * 2 * seconds) : w.Write(New Byte(rate * 2 * seconds - 1) {})
            w.Flush()
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Polls every 100 ms until the condition holds or the seconds run out. The condition is
    ''' evaluated once more for the assert, and the failure message is built only when it is needed.
    ''' </summary>
    Private Sub WaitUntil(condition As Func(Of Boolean), Optional seconds As Integer = 5, Optional what As Func(Of String) = Nothing)
        Dim until As Date = Date.Now.AddSeconds(seconds)
        While Not condition() AndAlso Date.Now < until
            Thread.Sleep(100)
        End While
        Assert.True(condition(), If(what Is Nothing, "", what()))
    End Sub

    ''' <summary>Whether the page answers 200 now (False while the server restarts).</summary>
    Private Function Answers(url As String) As Boolean
        ' False both for a non-200 answer and for a WebException without a response, as happens
        ' while the server is down between a restart's stop and start.
        Try
            Return Send(url).Status = 200
        Catch ex As WebException
            Return False
        End Try
    End Function

    <Fact>
    Public Sub ServesTheLoginPageAndTheThemeStylesheetWithoutASession()
        ' With webTheme set to 1, theme.css is expected to be the bootstrapdark stylesheet from
        ' the www folder, served byte for byte without a session.
        Dim svc As TestService = StartWeb(False, Sub(d) SetGlobal(d, "webTheme", "1"))
        Try
            Dim page As Answer = Send(Base(svc) & "/")
            Assert.Equal(200, page.Status)
            Assert.Contains("action=""/login""", page.Text)
            Assert.Equal(File.ReadAllText(Path.Combine(Folder, "www", "css", "bootstrapdark.min.css")), Send(Base(svc) & "/css/theme.css").Text)
            Assert.Equal(404, Send(Base(svc) & "/css/none.css").Status)
        Finally
            StopService(svc)
        End Try
    End Sub

    <Fact>
    Public Sub LogsInWithTheSeededAdminAndLogsOut()
        Dim svc As TestService = StartWeb(False)
        Try
            Dim jar As New CookieContainer
            ' A wrong password gives 401 and must not leave a usable JSESSIONID, either no cookie
            ' at all or an empty one.
            Assert.Equal(401, Post(Base(svc) & "/login", "username=admin&password=wrong", jar).Status)
            Dim refused As Cookie = jar.GetCookies(New Uri(Base(svc)))("JSESSIONID")
            Assert.True(refused Is Nothing OrElse refused.Value = "")
            Dim ok As Answer = Post(Base(svc) & "/login", "username=admin&password=password", jar)
            Assert.Equal(303, ok.Status)
            Assert.Equal("/status.html", ok.Headers("Location"))
            Dim sessionid As String = jar.GetCookies(New Uri(Base(svc)))("JSESSIONID").Value
            ' Exactly one stored cookie row must match the new session id, so a login creates a
            ' single server-side session.
            Assert.Equal(1, svc.db.GetCollection(Of RPCookie)("cookies").FindAll().Count(Function(x) x.SessionID = sessionid))
            Assert.Equal(200, Send(Base(svc) & "/status.html", jar:=jar).Status)

            ' A second container keeps a copy of the session id, because logout clears it from the
            ' jar through the Set-Cookie reply.
            Dim old As New CookieContainer
            old.Add(New Uri(Base(svc)), New Cookie("JSESSIONID", sessionid))
            Dim out As Answer = Send(Base(svc) & "/logout", jar:=jar)
            Assert.Equal(200, out.Status)
            Assert.Contains("JSESSIONID=;", out.Headers("Set-Cookie"))
            Assert.Equal(0, svc.db.GetCollection(Of RPCookie)("cookies").FindAll().Count(Function(x) x.SessionID = sessionid))
            ' Replaying the old id gives 401, which shows the row was removed on the server and
            ' not only the browser cookie cleared.
            Assert.Equal(401, Send(Base(svc) & "/api/status", jar:=old).Status)
        Finally
            StopService(svc)
        End Try
    End Sub

    <Fact>
    Public Sub RefusesEveryOtherRouteWithoutALiveSession()
        Dim svc As TestService = StartWeb(False)
        Try
            ' The file contents are captured first so the final comparison proves that none of the
            ' refused POSTs or the upload wrote to Settings.xml.
            Dim before As String = File.ReadAllText(SettingsFile)
            For Each route As String In {"/status.html", "/api/settings", "/api/status", "/download/settings.xml"}
                Assert.Equal(401, Send(Base(svc) & route).Status)
            Next
            Dim nobody As New CookieContainer
            For Each route As String In {"/settings/save", "/players/add", "/blades/add"}
                Assert.Equal(401, Post(Base(svc) & route, "keepsLogsForDays=1&name=x&address=127.0.0.1", nobody).Status)
            Next
            Assert.Equal(401, Upload(Base(svc) & "/upload/fillfile", nobody, "x.wav", Wav(1)).Status)
            Assert.Equal(before, File.ReadAllText(SettingsFile))

            ' A session past its expiry is refused and marked expired.
            Dim jar As CookieContainer = Login(svc)
            Dim sessionid As String = jar.GetCookies(New Uri(Base(svc)))("JSESSIONID").Value
            Dim cookies = svc.db.GetCollection(Of RPCookie)("cookies")
            Dim row As RPCookie = cookies.FindAll().First(Function(x) x.SessionID = sessionid)
            ' Expiry is stored as round-trip ("o") text. Moving it one minute into the past is
            ' enough for the next request to be refused and the row flagged isExpired.
            row.Expirey = DateTime.UtcNow.AddMinutes(-1).ToString("o")
            cookies.Update(row)
            Assert.Equal(401, Send(Base(svc) & "/api/status", jar:=jar).Status)
            Assert.True(cookies.FindAll().First(Function(x) x.SessionID = sessionid).isExpired)
        Finally
            StopService(svc)
        End Try
    End Sub

    <Fact>
    Public Sub StatusSettingsAndScheduleJsonShowTheRunningUnit()
        ' The schedule is injected through configure, which runs after AddUnit, so the unit node's
        ' FillScheduler element already exists to receive it.
        Dim svc As TestService = StartWeb(True, Sub(d) d.SelectSingleNode("//DelayUnit/FillScheduler").InnerXml =
            "<schedule><name>Morning</name><filename>fill.wav</filename><daysofweek>62</daysofweek><starttime>06:00</starttime><endtime>09:00</endtime></schedule>")
        Try
            Dim jar As CookieContainer = Login(svc)
            Dim guid As String = svc.DelayUnits(0).DelayUnitGuid.ToString
            Dim status As JToken = Json(svc, "/api/status", jar)("delayunits")(0)
            Assert.Equal(guid, status("guid").ToString)
            ' 2000 is the DelaySizeMS that AddUnit writes for every unit.
            Assert.Equal("2000", status("delaytime").ToString)

            Dim settings As JToken = Json(svc, "/api/settings", jar)
            Dim unit As JToken = Setting(settings, "DelayUnit")(0)
            Assert.Equal("Studio 1", unit("delayunitname").ToString)
            Assert.Equal(2000, CInt(unit("delaysize")))
            ' The websocket port reported in settings equals the web port; the websocket test
            ' connects on WebPort.
            Assert.Equal(svc.WebPort, CInt(Setting(settings, "webSocketPort")))

            Dim fill As JToken = Json(svc, "/api/fillschedules?guid=" & guid, jar)(0)("DelayUnit")(0)
            Assert.Equal("Morning", fill("fillschedule")(0)("Name").ToString)
            Assert.Empty(Json(svc, "/api/censorschedules?guid=" & guid, jar)(0)("DelayUnit")(0)("censorschedule"))
            ' A guid matching no unit gives 404 rather than an empty list.
            Assert.Equal(404, Send(Base(svc) & "/api/fillschedules?guid=nobody", jar:=jar).Status)
        Finally
            StopService(svc)
        End Try
    End Sub

    <Fact>
    Public Sub LogsAndLicenceJsonFollowTheService()
        Dim svc As TestService = StartWeb(False)
        Try
            Dim jar As CookieContainer = Login(svc)
            ' Each log entry's text is read as the value of its first property.
            Dim logs As JArray = CType(Json(svc, "/api/logs", jar)(0)("Logs"), JArray)
            Assert.Contains(logs, Function(x) x.First.First.ToString.Contains("Starting Broadcast Delay Service"))

            ' EPLicence is shared state. The test restores isValid to True, so later tests in the
            ' run keep the licence it found valid.
            ProfanityDelay.EPLicence.isValid = False
            Assert.Equal("Not License", Json(svc, "/api/licence", jar)("name").ToString)
            ProfanityDelay.EPLicence.isValid = True
            Assert.Equal("", Json(svc, "/api/licence", jar)("name").ToString)
        Finally
            StopService(svc)
        End Try
    End Sub

    <Fact>
    Public Sub DownloadsSettingsXmlAndTheDebugText()
        Dim svc As TestService = StartWeb(False)
        Try
            Dim jar As CookieContainer = Login(svc)
            Dim xml As Answer = Send(Base(svc) & "/download/settings.xml", jar:=jar)
            Assert.Equal("attachment; filename=""settings.xml""", xml.Headers("Content-Disposition"))
            Assert.Equal(File.ReadAllText(SettingsFile), xml.Text)

            svc.http.BroadcastDebugMessage("unit 1 debug line")
            ' A raw request is used instead of Send, because Send decodes bodies as UTF-8 while
            ' the debug text is read back as UTF-16 (Encoding.Unicode).
            Dim req As HttpWebRequest = CType(WebRequest.Create(Base(svc) & "/download/debug.txt"), HttpWebRequest)
            req.CookieContainer = jar
            Using res As WebResponse = req.GetResponse(), ms As New MemoryStream
                res.GetResponseStream().CopyTo(ms)
                Assert.Equal("attachment; filename=""debug.txt""", res.Headers("Content-Disposition"))
                Assert.Contains("unit 1 debug line", Encoding.Unicode.GetString(ms.ToArray()))
            End Using
        Finally
            StopService(svc)
        End Try
    End Sub

    <Fact>
    Public Sub WebsocketControlsTheUnitAndStreamsMeters()
        Dim svc As TestService = StartWeb(True)
        ' OnMessage runs on the websocket's own thread, so received texts and frames go into
        ' concurrent queues that the test thread reads.
        Dim texts As New Concurrent.ConcurrentQueue(Of String)
        Dim frames As New Concurrent.ConcurrentQueue(Of Byte())
        Dim ws As New WebSocket("ws://127.0.0.1:" & svc.WebPort & "/")
        Try
            AddHandler ws.OnMessage, Sub(s, e)
                                         If e.IsBinary Then frames.Enqueue(e.RawData) Else texts.Enqueue(e.Data)
                                     End Sub
            ws.Connect()
            Dim guid As String = svc.DelayUnits(0).DelayUnitGuid.ToString
            ws.Send("{""control"":""debugmsgon""}")
            ws.Send("{""control"":""coughon"",""delayunit"":""" & guid & """}")
            ' Waits for the debug acknowledgement and at least three binary meter frames. On
            ' timeout the message lists what did arrive.
            WaitUntil(Function() texts.Contains("Websocket Debug ON") AndAlso frames.Count >= 3, 5, Function() "texts " & String.Join("|", texts) & ", frames " & frames.Count)
            Assert.True(svc.DelayUnits(0).Cough)
            Dim frame As Byte() = frames.Last()
            ' Meter frames are 38 bytes long, and the third byte equals that length. The test pins
            ' only the length and the first five bytes.
            Assert.Equal(38, frame.Length)
            Assert.Equal({CByte(&H3C), CByte(&H26), CByte(38), CByte(1), CByte(1)}, frame.Take(5).ToArray)
            ' An offset of more than a byte still streams, as its low byte
            Post(Base(svc) & "/settings/save", "guid=" & guid & "&offset=300", Login(svc))
            ' Waiting for two frames past the current count ensures the last frame was built after
            ' the save. Byte 9 then carries 300 And 255 = 44.
            Dim n As Integer = frames.Count
            WaitUntil(Function() frames.Count >= n + 2)
            Assert.Equal(CByte(300 And 255), frames.Last()(9))

            ' A debug session gets a broadcast once and the debug messages; a plain one only the broadcast.
            Dim plain As New Concurrent.ConcurrentQueue(Of String)
            Using ws2 As New WebSocket("ws://127.0.0.1:" & svc.WebPort & "/")
                AddHandler ws2.OnMessage, Sub(s, e) plain.Enqueue(If(e.IsBinary, "meter", e.Data))
                ' A second session without debug on, used to check who receives which broadcast.
                ws2.Connect()
                ' a meter frame: the server holds the session before the broadcasts
                ws2.Send("{""control"":""metermsgon""}")
                ' The first meter frame shows the server already holds this session, so the
                ' broadcasts below cannot arrive before it is registered.
                WaitUntil(Function() plain.Contains("meter"))
                svc.http.BroadcastMessage("to all")
                svc.http.BroadcastDebugMessage("to debug")
                svc.http.BroadcastAxiaMessage("to axia")
                WaitUntil(Function() texts.Contains("to debug") AndAlso plain.Contains("to all"))
                ' After both expected messages arrive, the test waits a little longer so any
                ' duplicate or misrouted message has time to arrive before the negative checks.
                Thread.Sleep(300)
                ' The debug session must get the general broadcast once, not once as a plain
                ' session and again as a debug one.
                Assert.Equal(1, texts.Where(Function(x) x = "to all").Count)
                Assert.DoesNotContain("to debug", plain)
                Assert.DoesNotContain("to axia", texts)
            End Using
        Finally
            ws.Close()
            StopService(svc)
        End Try
    End Sub

    <Fact>
    Public Sub SavePostWritesGlobalAndUnitValues()
        Dim svc As TestService = StartWeb(True)
        Try
            Dim jar As CookieContainer = Login(svc)
            Dim guid As String = svc.DelayUnits(0).DelayUnitGuid.ToString
            ' One form mixes global keys with unit keys selected by guid. "Studio+A" is
            ' form-decoded to "Studio A".
            Dim ok As Answer = Post(Base(svc) & "/settings/save", "keepsLogsForDays=5&mailServer=localhost&guid=" & guid & "&delaysize=3000&delayunitname=Studio+A", jar)
            Assert.Equal(200, ok.Status)
            Assert.Equal("5", GlobalSetting("keepsLogsForDays"))
            Assert.Equal("localhost", GlobalSetting("mailServer"))
            Dim doc As New XmlDocument
            doc.Load(SettingsFile)
            Assert.Equal("3000", doc.SelectSingleNode("//DelayUnit/Settings/DelaySizeMS").InnerText)
            Assert.Equal("Studio A", doc.SelectSingleNode("//DelayUnit/FriendlyName").InnerText)
            Dim settings As JToken = Json(svc, "/api/settings", jar)
            ' keepsLogsForDays is reported back in the settings JSON under the name logPurge.
            Assert.Equal(5, CInt(Setting(settings, "logPurge")))
            Assert.Equal(3000, CInt(Setting(settings, "DelayUnit")(0)("delaysize")))
        Finally
            StopService(svc)
        End Try
    End Sub

    <Fact>
    Public Sub SavePostSwitchesSyslogAxiaAndEmberPlus()
        Dim svc As TestService = StartWeb(False)
        ' Stands in for an Axia peer: with useAxia on, the service is expected to connect to
        ' loopback port 93.
        Dim axia As New TcpListener(IPAddress.Loopback, 93)
        ' Syslog goes to an ephemeral UDP port bound here, and that port is posted as
        ' syslogRemotePort.
        Using syslog As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Try
                axia.Start()
                Dim jar As CookieContainer = Login(svc)
                Dim udpPort As Integer = CType(syslog.Client.LocalEndPoint, IPEndPoint).Port
                Dim form As String = "syslogEnabled=True&syslogRemoteAddress=127.0.0.1&syslogRemotePort=" & udpPort & "&useAxia=True&useEmberPlus=True"
                Assert.Equal(200, Post(Base(svc) & "/settings/save", form, jar).Status)
                Assert.Equal("True", GlobalSetting("useAxia"))
                ' Accept is called after the save. A connection the service already made waits in
                ' the listener backlog, so it is not missed.
                Dim peer As Task(Of TcpClient) = axia.AcceptTcpClientAsync()
                Assert.True(peer.Wait(5000))
                Assert.NotNull(svc.emberplus)

                ' The timeout makes Receive throw instead of blocking forever, so the loop below
                ' ends the test if the line never arrives.
                syslog.Client.ReceiveTimeout = 5000
                ProfanityDelay.logger.Info("syslog line from the web test")
                Dim from As New IPEndPoint(IPAddress.Any, 0)
                ' Other datagrams may come first, such as startup log lines, so datagrams are read
                ' until one contains the test's line.
                Do
                Loop Until Encoding.UTF8.GetString(syslog.Receive(from)).Contains("syslog line from the web test")

                Assert.Equal(200, Post(Base(svc) & "/settings/save", "syslogEnabled=False&useAxia=False&useEmberPlus=False", jar).Status)
                ' Switching these off must drop the Ember+ and Axia objects, not just change the
                ' saved flags.
                Assert.Null(svc.emberplus)
                Assert.Null(svc.axiaConnection)
                Assert.Equal("False", GlobalSetting("syslogEnabled"))
                peer.Result.Close()
            Finally
                axia.Stop()
                StopService(svc)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AddPlayerWritesALoadableNodeButTheLicenceKeepsItUnloaded()
        Dim svc As TestService = StartWeb(False)
        Try
            Dim jar As CookieContainer = Login(svc)
            Dim a As Answer = Post(Base(svc) & "/players/add", "", jar)
            ' With the default settings and the licence as it stands, adding a player is refused
            ' with 403 and nothing is loaded. The node is still written to the file.
            Assert.Equal(403, a.Status)
            Assert.Contains("licence allows 0 player", a.Text)
            Assert.Empty(svc.DelayUnits)

            Dim doc As New XmlDocument
            doc.Load(SettingsFile)
            Dim nodes As XmlNodeList = doc.SelectNodes("/configuration/ProfanityDelay/DelayUnit")
            Assert.Equal(1, nodes.Count)
            ' Loading the written node directly, the way LoadUnits does, shows it is complete
            ' enough to become a unit with player id 1.
            svc.LoadPlayerSettings(nodes, doc, 0)
            Assert.Equal(1, svc.DelayUnits(0).playerid)
        Finally
            StopService(svc)
        End Try
    End Sub

    <Fact>
    Public Sub DeletePlayerStopsTheUnitAndRemovesItsNode()
        Dim svc As TestService = StartWeb(True)
        Try
            Dim jar As CookieContainer = Login(svc)
            ' An unknown guid gives 404 and must leave the single loaded unit in place.
            Assert.Equal(404, Post(Base(svc) & "/players/delete", "guid=nobody", jar).Status)
            Assert.Single(svc.DelayUnits)
            Dim guid As String = svc.DelayUnits(0).DelayUnitGuid.ToString
            Assert.Equal(200, Post(Base(svc) & "/players/delete", "guid=" & guid, jar).Status)
            Assert.Empty(svc.DelayUnits)
            Dim doc As New XmlDocument
            doc.Load(SettingsFile)
            Assert.Equal(0, doc.SelectNodes("//DelayUnit").Count)
        Finally
            StopService(svc)
        End Try
    End Sub

    <Fact>
    Public Sub ReloadPlayersPostReloadsWithinTheLicence()
        Dim svc As TestService = StartWeb(True)
        Try
            Dim jar As CookieContainer = Login(svc)
            Assert.Single(svc.DelayUnits)
            ' The reload runs on DelayUnitThread, so the test joins that thread before checking.
            ' Within the licence no unit comes back.
            Assert.Equal(200, Post(Base(svc) & "/players/reload", "", jar).Status)
            svc.DelayUnitThread.Join(10000)
            Assert.Empty(svc.DelayUnits)
        Finally
            StopService(svc)
        End Try
    End Sub

    <Fact>
    Public Sub BladePostConnectsToTheBladeAndSavesIt()
        Dim svc As TestService = StartWeb(False)
        Dim blade As New TcpListener(IPAddress.Loopback, 55776)
        Try
            blade.Start()
            Dim jar As CookieContainer = Login(svc)
            Assert.Equal(200, Post(Base(svc) & "/blades/add", "name=Blade+1&address=127.0.0.1", jar).Status)
            Dim peer As Task(Of TcpClient) = blade.AcceptTcpClientAsync()
            ' Any connection from the service, even one made before Accept was called, shows the
            ' blade was dialled. The XML check then shows it was saved.
            Assert.True(peer.Wait(5000))
            peer.Result.Close()
            Dim doc As New XmlDocument
            doc.Load(SettingsFile)
            Assert.Equal("Blade 1", doc.SelectSingleNode("//wheatstoneBlade/blade/name").InnerText)
        Finally
            blade.Stop()
            StopService(svc)
        End Try
    End Sub

    <Fact>
    Public Sub UploadedFillFileIsListedWithItsLength()
        Dim svc As TestService = StartWeb(False)
        Try
            Dim jar As CookieContainer = Login(svc)
            ' A password part with no file part gives 400.
            Assert.Equal(400, Upload(Base(svc) & "/upload/fillfile", jar, Nothing, Nothing, "x").Status)
            Assert.Equal(200, Upload(Base(svc) & "/upload/fillfile", jar, "web-test-fill.wav", Wav(2)).Status)
            Dim files As JToken = Setting(Json(svc, "/api/settings", jar), "FillFiles")
            Dim entry As JToken = files.Children().First(Function(x) x("Name").ToString = "web-test-fill.wav")
            ' Length is in whole seconds: Wav(2) gives 32000 data bytes at 16000 bytes per second,
            ' so the length is 2.
            Assert.Equal("2", entry("Length").ToString)
            Assert.Equal("8000", entry("SampleRate").ToString)
        Finally
            ' The uploaded file is deleted here in Finally, because it stays in the fillfiles
            ' folder after the service stops.
            File.Delete(Path.Combine(Folder, "fillfiles", "web-test-fill.wav"))
            StopService(svc)
        End Try
    End Sub

    <Fact>
    Public Sub UploadedCertificateRestartsTheServerOnHttpsUntilUseSslIsSavedOff()
        Dim svc As TestService = StartWeb(True)
        ' The validation callback is process-wide, so it is saved here and restored in Finally,
        ' letting later tests check certificates normally again.
        Dim check As System.Net.Security.RemoteCertificateValidationCallback = ServicePointManager.ServerCertificateValidationCallback
        Try
            Dim jar As CookieContainer = Login(svc)
            ' Bytes that are not a PFX are refused with 400.
            Assert.Equal(400, Upload(Base(svc) & "/upload/certificate", jar, "bad.pfx", New Byte() {1, 2, 3}, "pw").Status)
            Assert.Equal(200, Upload(Base(svc) & "/upload/certificate", jar, "web.pfx", SelfSignedPfx("pw"), "pw").Status)
            ' Exactly one certificate row is active, and it is the uploaded one.
            Assert.EndsWith("web.pfx", svc.db.GetCollection(Of sslcertificates)("sslcertificates").FindAll().Single(Function(x) x.isActive).Filename)

            ' Accepts the self-signed test certificate for every HttpWebRequest in the process
            ' until the callback is restored.
            ServicePointManager.ServerCertificateValidationCallback = Function(s, c, ch, e) True
            Dim https As String = "https://127.0.0.1:" & svc.WebPort
            ' The server restarts on HTTPS at the same port, and Answers stays False until the new
            ' listener is up.
            WaitUntil(Function() Answers(https & "/"), 10)
            Assert.Contains("action=""/login""", Send(https & "/").Text)
            Assert.True(svc.http.useSsl)
            Assert.Equal("True", GlobalSetting("useSSL"))

            ' The status page's fast meters over wss, while requests keep answering
            Dim frames As Integer = 0
            Using ws As New WebSocket("wss://127.0.0.1:" & svc.WebPort & "/")
                ws.SslConfiguration.ServerCertificateValidationCallback = Function(s, c, ch, e) True
                ' The websocket client is pinned to TLS 1.2 for the wss handshake.
                ws.SslConfiguration.EnabledSslProtocols = Security.Authentication.SslProtocols.Tls12
                AddHandler ws.OnMessage, Sub(s, e)
                                             If e.IsBinary Then Interlocked.Increment(frames)
                                         End Sub
                ws.Connect()
                ws.Send("{""control"":""metermsgon""}")
                ws.Send("{""control"":""fastmetermsgon""}")
                ' About three seconds of fast meters while status requests keep returning 200. The
                ' frame count must land between 15 and 40.
                For i As Integer = 1 To 10
                    Thread.Sleep(300)
                    Assert.Equal(200, Send(https & "/api/status", jar:=jar).Status)
                Next
                Assert.InRange(frames, 15, 40)
            End Using
            ' One meter send at a time: building the frame leaves the timer stopped, as the send callback set it
            Dim meter As New bdssocket(svc.DelayUnits)
            meter.metertimer.Stop()
            Assert.Equal(38, meter.GetMeterData().Length)
            Assert.False(meter.metertimer.Enabled)

            ' useSSL saved off: plain HTTP again, though the certificate still loads
            Assert.Equal(200, Send(https & "/settings/save", "POST", Encoding.UTF8.GetBytes("useSSL=False"), jar).Status)
            Assert.Equal("False", GlobalSetting("useSSL"))
            WaitUntil(Function() Answers(Base(svc) & "/"), 10)
            Assert.False(svc.http.useSsl)

            ' Saved on again: HTTPS with the uploaded certificate, which stays active
            Assert.Equal(200, Send(Base(svc) & "/settings/save", "POST", Encoding.UTF8.GetBytes("useSSL=True"), jar).Status)
            WaitUntil(Function() Answers(https & "/"), 10)
            Assert.True(svc.http.useSsl)
            ' The switch back to HTTPS reuses the uploaded certificate, so it must still be the
            ' single active row.
            Assert.EndsWith("web.pfx", svc.db.GetCollection(Of sslcertificates)("sslcertificates").FindAll().Single(Function(x) x.isActive).Filename)
        Finally
            ServicePointManager.ServerCertificateValidationCallback = check
            StopService(svc)
            ' The uploaded certificate folder and the openssl working folder are removed, so later
            ' runs start without a stored certificate.
            For Each dir As String In {"certificates", "test-cert"}
                If Directory.Exists(Path.Combine(Folder, dir)) Then Directory.Delete(Path.Combine(Folder, dir), True)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub WebPortPostMovesTheServer()
        Dim svc As TestService = StartWeb(False)
        Try
            Dim jar As CookieContainer = Login(svc)
            Dim oldPort As Integer = svc.WebPort
            Dim newPort As Integer = FreePort()
            ' Once saved, the server moves to the new port. The old port must then refuse
            ' connections, which surfaces as a SocketException from Connect.
            Assert.Equal(200, Post(Base(svc) & "/settings/save", "webPort=" & newPort, jar).Status)
            Assert.Equal(newPort.ToString, GlobalSetting("webPort"))
            WaitForPort(newPort)
            ' The URL is built from newPort directly, because the session cookie must work on the
            ' moved server.
            Assert.Equal(200, Send("http://127.0.0.1:" & newPort & "/api/status", jar:=jar).Status)
            Assert.Throws(Of SocketException)(Sub() Call New TcpClient().Connect(IPAddress.Loopback, oldPort))
        Finally
            StopService(svc)
        End Try
    End Sub

End Class
