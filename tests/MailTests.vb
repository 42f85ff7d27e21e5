Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports MimeKit
Imports ProfanityDelayService

''' <summary>
''' E-mail alerts through SendMail to an SMTP sink on loopback (STARTTLS, or plain), the log purge
''' and the remote syslog, each on a service started with no licence.
''' </summary>
Public Class MailTests
    Implements IDisposable

    ''' <summary>
    ''' The hashtable test logs this inside a longer line, with a prefix and a trailing period, and
    ''' still expects the alarm mail.
    ''' </summary>
    Private Const HashtableText As String = "Hashtable insert failed. Load factor too high. The most common cause is multiple threads writing to the Hashtable simultaneously"

    ''' <summary>
    ''' Used twice: the sink presents it for STARTTLS, and New adds its raw data to the Mono trust
    ''' store.
    ''' </summary>
    Friend ReadOnly cert As New X509Certificate2(SelfSignedPfx("test"), "test")
    ''' <summary>
    ''' Typed Object so that the Mono.Security members, reached through reflection, are called
    ''' late-bound.
    ''' </summary>
    Private trustStore As Object
    Private trustedCert As Object
    Private sink As SmtpSink
    Private svc As TestService

    ''' <summary>
    ''' MailKit checks the sink's certificate as it would any server's. Mono's TLS looks up trusted
    ''' roots in the user's new-certs store (the one cert-sync --user fills), so the test puts its
    ''' certificate there for its own run and takes it out again in Dispose.
    ''' </summary>
    Public Sub New()
        ' xUnit builds a fresh instance for each test, so each test imports the certificate here
        ' and its Dispose removes it again.
        Dim asm As Reflection.Assembly = Reflection.Assembly.Load("Mono.Security, Version=4.0.0.0, Culture=neutral, PublicKeyToken=0738eb9f132ed756")
        Dim stores As Object = asm.GetType("Mono.Security.X509.X509StoreManager").GetProperty("NewCurrentUser").GetValue(Nothing)
        trustStore = stores.TrustedRoot
        trustedCert = Activator.CreateInstance(asm.GetType("Mono.Security.X509.X509Certificate"), New Object() {cert.RawData})
        trustStore.Import(trustedCert)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The null checks are needed because not every test starts a service or creates a sink;
        ' the service stops first and the certificate leaves the store last.
        If svc IsNot Nothing Then StopService(svc)
        If sink IsNot Nothing Then sink.Dispose()
        trustStore.Remove(trustedCert)
    End Sub

    ''' <summary>The default file with the sink as mail server and one group of one address.</summary>
    Private Function MailSettings(needLogin As Boolean, Optional tls As Boolean = True) As XmlDocument
        ' The sink is kept in the field so Dispose stops it; tls False passes no certificate, so
        ' the sink does not offer STARTTLS.
        sink = New SmtpSink(If(tls, cert, Nothing), needLogin)
        Dim doc As XmlDocument = DefaultSettings()
        SetGlobal(doc, "mailServer", "localhost")
        ' The sink listens on a port the OS picks, so its number is written into the settings on
        ' each run.
        SetGlobal(doc, "mailPort", sink.Port.ToString)
        SetGlobal(doc, "mailFrom", "bds@localhost")
        ' One group with a single recipient, which gets every alert mail in these tests.
        doc.SelectSingleNode("/configuration/globalSettings/mailGroups").InnerXml =
            "<mailGroup><name>Engineers</name><guid>g1</guid><addresss><address><sendTo>eng@localhost</sendTo></address></addresss></mailGroup>"
        Return doc
    End Function

    <Fact>
    Public Sub StartWithNoLicenceMailsTheGracePeriodThroughALoginServer()
        Dim doc As XmlDocument = MailSettings(True)
        SetGlobal(doc, "mailAuth", "true")
        SetGlobal(doc, "mailUser", "bds")
        SetGlobal(doc, "mailPass", "s3cret")
        ' mailAudioSend true must show up as svc.mailsendaudio after start.
        SetGlobal(doc, "mailAudioSend", "true")
        ' Read before Start so the mail bodies can be checked for a link on this port.
        Dim webPort As String = doc.SelectSingleNode("/configuration/globalSettings/webPort").InnerText
        svc = Start(doc)

        Assert.True(svc.mailsendaudio)
        ' With no licence, start-up sends two mails with this subject; the sink must have seen a
        ' login before each one, both with the configured user and password.
        Dim mails As List(Of MimeMessage) = sink.WaitFor("Grace Period", 2)
        Assert.Equal({"bds:s3cret", "bds:s3cret"}, sink.Logins.ToArray())
        ' Joined so each expected phrase is found whichever of the two mails carries it.
        Dim bodies As String = String.Join("|", mails.Select(Function(m) m.HtmlBody))
        Assert.Contains("Grace Period Enabled", bodies)
        Assert.Contains("Grace Period Expired - Delay has been disabled", bodies)
        For Each m As MimeMessage In mails
            Assert.Equal("eng@localhost", m.To.Mailboxes.Single().Address)
            Assert.Contains("Broadcast Delay Service", m.HtmlBody)
            Assert.Contains(":" & webPort & "/", m.HtmlBody)
        Next
    End Sub

    <Fact>
    Public Sub ALogLineWithTheHashtableTextSendsTheAlarm()
        svc = Start(MailSettings(False))
        ' The two grace-period mails come on every run without a licence, so they are awaited
        ' first and the alarm is looked for once start-up mail is done.
        sink.WaitFor("Grace Period", 2)

        ' Goes through the service's logger and never to the sink, so the alarm must come from the
        ' log line itself.
        ProfanityDelay.logger.Warn("Player 1: " & HashtableText & ".")

        Dim alarm As MimeMessage = sink.WaitFor("Hashtable Error Detected", 1).Single()
        Assert.Contains("Hashtable Error Detected", alarm.HtmlBody)
    End Sub

    <Fact>
    Public Sub ThePlainServerOfTheDefaultSettingsGetsTheMails()
        ' Neither STARTTLS nor a login is offered, so the sink accepts MAIL on the plain stream.
        svc = Start(MailSettings(False, False))
        sink.WaitFor("Grace Period", 2)
    End Sub

    <Fact>
    Public Sub CheckLogPurgeDeletesOnlyLogsAndDumpsPastTheirDays()
        Dim doc As XmlDocument = DefaultSettings()
        ' Against these limits, old.log and externalcontrol/old.log at 20 days exceed 14 and
        ' old.mp3 at 100 exceeds 90, while new.log at 10 and new.mp3 at 20 stay, which gives the
        ' expected pair.
        SetGlobal(doc, "keepsLogsForDays", "14")
        SetGlobal(doc, "keepsDumpFilesForDays", "90")
        svc = Start(doc)
        Dim files As New Dictionary(Of String, Integer) From {
            {"logs/old.log", 20}, {"logs/new.log", 10}, {"logs/externalcontrol/old.log", 20},
            {"DumpFiles/old.mp3", 100}, {"DumpFiles/new.mp3", 20}}
        For Each f In files
            Dim p As String = Path.Combine(Folder, f.Key)
            Directory.CreateDirectory(Path.GetDirectoryName(p))
            File.WriteAllText(p, "x")
            ' Creation and write times are both set back, so the age is the same whichever time
            ' the purge reads.
            File.SetCreationTime(p, Date.Now.AddDays(-f.Value))
            File.SetLastWriteTime(p, Date.Now.AddDays(-f.Value))
        Next

        svc.CheckLogPurge()

        ' Survivors are collected and deleted before the assert, so a failing run leaves none of
        ' these files behind.
        Dim left As String() = files.Keys.Where(Function(k) File.Exists(Path.Combine(Folder, k))).ToArray()
        For Each k As String In left
            File.Delete(Path.Combine(Folder, k))
        Next
        Assert.Equal({"logs/new.log", "DumpFiles/new.mp3"}, left)
    End Sub

    <Fact>
    Public Sub SyslogEnabledSendsTheLogLinesToTheRemoteAddress()
        ' Port 0 lets the OS pick a free UDP port, which is then given to the service as the
        ' syslog target.
        Using udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Dim doc As XmlDocument = DefaultSettings()
            SetGlobal(doc, "syslogEnabled", "true")
            SetGlobal(doc, "syslogRemoteAddress", "127.0.0.1")
            SetGlobal(doc, "syslogRemotePort", CType(udp.Client.LocalEndPoint, IPEndPoint).Port.ToString)
            svc = Start(doc)

            ProfanityDelay.logger.Info("syslog check")

            Dim lines As New List(Of String)
            Do
                ' Poll takes microseconds, so 10,000,000 waits up to 10 s for each datagram.
                Assert.True(udp.Client.Poll(10000000, SelectMode.SelectRead), "no syslog line in 10 s")
                Dim from As IPEndPoint = Nothing
                lines.Add(Encoding.UTF8.GetString(udp.Receive(from)))
            Loop Until lines.Last().Contains("syslog check")
            Assert.Contains(lines, Function(l) l.Contains("[INFO ] - syslog check"))
        End Using
    End Sub

End Class

''' <summary>
''' An SMTP server on loopback that offers STARTTLS when given a certificate, asks for AUTH PLAIN
''' when told to, and keeps the logins and the messages it is sent.
''' </summary>
Friend Class SmtpSink
    Implements IDisposable

    ''' <summary>
    ''' Read from the listener after Start, because the listener was bound to port 0.
    ''' </summary>
    Public ReadOnly Port As Integer
    ''' <summary>
    ''' Messages and Logins are filled by Serve threads under SyncLock on the list itself; WaitFor
    ''' reads Messages under the same lock.
    ''' </summary>
    Public ReadOnly Messages As New List(Of MimeMessage)
    Public ReadOnly Logins As New List(Of String)
    Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly cert As X509Certificate2
    Private ReadOnly needLogin As Boolean

    Public Sub New(cert As X509Certificate2, needLogin As Boolean)
        Me.cert = cert
        Me.needLogin = needLogin
        listener.Start()
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    ''' <summary>
    ''' Each connection is served on its own background thread; listener.Stop in Dispose makes
    ''' AcceptTcpClient throw the SocketException that ends the loop.
    ''' </summary>
    Private Sub AcceptLoop()
        Try
            Do
                Dim c As TcpClient = listener.AcceptTcpClient()
                Dim t As New Thread(Sub() Serve(c)) With {.IsBackground = True}
                t.Start()
            Loop
        Catch ex As SocketException
        End Try
    End Sub

    Private Sub Serve(c As TcpClient)
        Try
            Using plain As NetworkStream = c.GetStream()
                Dim r As New StreamReader(plain, Encoding.ASCII)
                Dim w As New StreamWriter(plain, Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
                Dim loggedIn As Boolean = False
                ' The greeting goes first, then one command per line until QUIT, or until the
                ' client closes and ReadLine returns Nothing.
                w.WriteLine("220 localhost ESMTP")
                Do
                    Dim line As String = r.ReadLine()
                    If line Is Nothing Then Exit Do
                    Dim cmd As String = line.ToUpperInvariant()
                    If cmd.StartsWith("EHLO") Then
                        ' A multi-line reply in which every line but the last has a dash: with a
                        ' certificate and login the client sees 250-localhost, 250-STARTTLS, 250
                        ' AUTH PLAIN, and with neither, 250-localhost and 250 HELP.
                        w.WriteLine("250-localhost" & If(cert IsNot Nothing, vbCrLf & "250-STARTTLS", "") & If(needLogin, vbCrLf & "250 AUTH PLAIN", vbCrLf & "250 HELP"))
                    ElseIf cmd = "STARTTLS" Then
                        w.WriteLine("220 Ready to start TLS")
                        ' TLS 1.2 only, over the same NetworkStream, with no client certificate
                        ' and no revocation check; reader and writer are replaced so every later
                        ' line is encrypted, and r.BaseStream no longer being plain marks the
                        ' switch for the MAIL check.
                        Dim ssl As New SslStream(plain)
                        ssl.AuthenticateAsServer(cert, False, Security.Authentication.SslProtocols.Tls12, False)
                        r = New StreamReader(ssl, Encoding.ASCII)
                        w = New StreamWriter(ssl, Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
                    ElseIf cmd.StartsWith("AUTH PLAIN") Then
                        ' Cut from the original line, not the upper-cased one, because base64 is
                        ' case-sensitive; 10 is the length of "AUTH PLAIN". With no argument, 334
                        ' asks for it on the next line.
                        Dim arg As String = line.Substring(10).Trim()
                        If arg = "" Then
                            w.WriteLine("334 ")
                            arg = r.ReadLine()
                        End If
                        ' The decoded form is NUL, user, NUL, password, so parts(1) and parts(2)
                        ' hold user and password; NUL bds NUL s3cret is stored as "bds:s3cret".
                        ' Any credentials are accepted.
                        Dim parts As String() = Encoding.UTF8.GetString(Convert.FromBase64String(arg)).Split(ChrW(0))
                        SyncLock Logins
                            Logins.Add(parts(1) & ":" & parts(2))
                        End SyncLock
                        loggedIn = True
                        w.WriteLine("235 2.7.0 Authentication successful")
                    ElseIf cmd.StartsWith("MAIL") AndAlso (needLogin AndAlso Not loggedIn OrElse cert IsNot Nothing AndAlso r.BaseStream Is plain) Then
                        w.WriteLine("530 5.7.0 Authentication or STARTTLS required")
                    ElseIf cmd = "DATA" Then
                        w.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                        Dim data As New StringBuilder
                        line = r.ReadLine()
                        ' Reads up to the lone "." and removes one leading dot from each other
                        ' line, undoing SMTP dot-stuffing, before MimeKit parses the message.
                        While line IsNot Nothing AndAlso line <> "."
                            data.Append(If(line.StartsWith("."), line.Substring(1), line)).Append(vbCrLf)
                            line = r.ReadLine()
                        End While
                        Dim msg As MimeMessage = MimeMessage.Load(New MemoryStream(Encoding.ASCII.GetBytes(data.ToString())))
                        SyncLock Messages
                            Messages.Add(msg)
                        End SyncLock
                        w.WriteLine("250 OK")
                    ElseIf cmd.StartsWith("QUIT") Then
                        w.WriteLine("221 Bye")
                        Exit Do
                    Else
                        ' Every other command, RCPT and RSET among them, gets a plain success.
                        w.WriteLine("250 OK")
                    End If
                Loop
            End Using
        Catch ex As IOException
        End Try
    End Sub

    ''' <summary>Waits up to 20 s for count messages with this subject and returns them.</summary>
    Public Function WaitFor(subject As String, count As Integer) As List(Of MimeMessage)
        ' Polls every 100 ms for 20 s; the subject must match exactly, and every match is
        ' returned, which can be more than count.
        Dim until As Date = Date.Now.AddSeconds(20)
        Do
            SyncLock Messages
                Dim found As List(Of MimeMessage) = Messages.Where(Function(m) m.Subject = subject).ToList()
                If found.Count >= count Then Return found
            End SyncLock
            Thread.Sleep(100)
        Loop While Date.Now < until
        ' A TimeoutException instead of an assert, which fails the calling test all the same.
        Throw New TimeoutException("no " & count & " mails """ & subject & """ in 20 s")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' This stops only new connections; a Serve thread already running ends when its client
        ' closes.
        listener.Stop()
    End Sub

End Class
