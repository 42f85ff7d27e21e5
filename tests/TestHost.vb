Imports System.Runtime.InteropServices
Imports System.Xml
Imports ProfanityDelayService

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The service as mono-service runs it: OnStart, then OnStop.</summary>
Public Class TestService
    Inherits ProfanityDelay

    Public Sub Start(ParamArray args As String())
        OnStart(args)
    End Sub

    Public Sub StopService()
        OnStop()
    End Sub
End Class

''' <summary>
''' Shared set-up: the service runs in-process in the test folder, from a Settings.xml the test
''' writes there, and units are loaded from their XML by LoadPlayerSettings, behind the licence
''' check.
''' </summary>
Public Module TestHost

    Public ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)

    Public Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    ''' <summary>The default file of CreateSettings, with free web and TCP control ports.</summary>
    Public Function DefaultSettings() As XmlDocument
        Dim pd As New ProfanityDelay
        pd.CreateSettings()
        Dim doc As New XmlDocument
        doc.Load(Path.Combine(Folder, "Settings.xml"))
        SetGlobal(doc, "webPort", FreePort().ToString)
        SetGlobal(doc, "tcpControl", FreePort().ToString)
        Return doc
    End Function

    Public Sub SetGlobal(doc As XmlDocument, name As String, value As String)
        Dim node As XmlNode = doc.SelectSingleNode("/configuration/globalSettings/" & name)
        If node Is Nothing Then
            node = doc.CreateElement(name)
            doc.SelectSingleNode("/configuration/globalSettings").AppendChild(node)
        End If
        node.InnerText = value
    End Sub

    ''' <summary>
    ''' Adds a DelayUnit node as SaveSettings writes it. In ASIO mode the device ids are channel
    ''' numbers of the ccsAsio stand-in.
    ''' </summary>
    Public Function AddUnit(doc As XmlDocument, id As Integer, Optional inDevice As String = "0", Optional outDevice As String = "0") As XmlElement
        Dim frag As XmlDocumentFragment = doc.CreateDocumentFragment()
        frag.InnerXml = "<DelayUnit><FriendlyName>Studio " & id & "</FriendlyName><WaveinDeviceID>" & inDevice & "</WaveinDeviceID>" &
            "<WaveoutDeviceID>" & outDevice & "</WaveoutDeviceID><WavefillDeviceID>" & inDevice & "</WavefillDeviceID><Settings>" &
            "<PlayerID>" & id & "</PlayerID><DelaySizeMS>2000</DelaySizeMS><DumpSizeMS>500</DumpSizeMS><DelayOffsetMS>0</DelayOffsetMS>" &
            "<BuildAfterDump>False</BuildAfterDump><dumpWriteWaitTime>1000</dumpWriteWaitTime><WaveWriterLocation>" & Folder & "/dumps</WaveWriterLocation>" &
            "<MinDb>-60</MinDb><MaxDb>0</MaxDb><fillDelayFillAudio>False</fillDelayFillAudio><BuildMode>EXPAND</BuildMode><InsertMode>FILE</InsertMode>" &
            "<ExitMode>COMPRESS</ExitMode><BuildRate>50</BuildRate><ExitRate>50</ExitRate><wasapiLatencyMS>100</wasapiLatencyMS>" &
            "<defaultFillFile></defaultFillFile><defaultDumpCensorFile></defaultDumpCensorFile><dumpMode>DUMP</dumpMode>" &
            "<buildAfterDumpMode>DISABLED</buildAfterDumpMode><emailGroup></emailGroup><censorfrequency>700</censorfrequency>" &
            "<censorAmplitude>0.5</censorAmplitude><censorUnderfill>0</censorUnderfill><censorOverfill>0</censorOverfill></Settings>" &
            "<dataPorts/><wheatstoneStatusPorts/><wheatstoneControlPorts/><axiaStatusPorts/><axiaControlPorts/><TcpDataControlPort/>" &
            "<FillScheduler/><CensorScheduler/></DelayUnit>"
        Dim unit As XmlElement = CType(frag.FirstChild, XmlElement)
        doc.SelectSingleNode("/configuration/ProfanityDelay").AppendChild(unit)
        Return unit
    End Function

    ''' <summary>Writes the file and starts the service on it with a fresh database; returns once both ports answer.</summary>
    Public Function Start(doc As XmlDocument, ParamArray args As String()) As TestService
        doc.Save(Path.Combine(Folder, "Settings.xml"))
        File.Delete(Path.Combine(Folder, "bdsserver.db"))
        File.Delete(Path.Combine(Folder, "bdsserver-log.db"))
        Dim svc As New TestService
        svc.Start(args)
        svc.DelayUnitThread.Join(30000)
        WaitForPort(CInt(doc.SelectSingleNode("/configuration/globalSettings/webPort").InnerText))
        WaitForControlPort(CInt(doc.SelectSingleNode("/configuration/globalSettings/tcpControl").InnerText))
        Return svc
    End Function

    ''' <summary>Loads every DelayUnit node of Settings.xml as LoadSettings would past the licence check.</summary>
    Public Function LoadUnits(svc As TestService) As List(Of DelayUnit)
        Dim doc As New XmlDocument
        doc.Load(Path.Combine(Folder, "Settings.xml"))
        Dim nodes As XmlNodeList = doc.SelectNodes("/configuration/ProfanityDelay/DelayUnit")
        For i As Integer = 0 To nodes.Count - 1
            svc.LoadPlayerSettings(nodes, doc, i)
        Next
        If svc._asioout IsNot Nothing Then svc._asioout.LoadDelayUnits()
        Return svc.DelayUnits
    End Function

    Public Sub StopService(svc As TestService)
        svc.StopService()
        log4net.LogManager.ResetConfiguration()
    End Sub

    Public Sub WaitForPort(port As Integer)
        Dim until As Date = Date.Now.AddSeconds(20)
        Do
            Try
                Using c As New TcpClient
                    c.Connect(IPAddress.Loopback, port)
                    Return
                End Using
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Loop While Date.Now < until
        Throw New TimeoutException("port " & port & " did not open")
    End Sub

    ''' <summary>
    ''' Waits for a control server that answers a LOGIN. A bare connect that closes before the server
    ''' reads it ends the server's accept loop until the service restarts it.
    ''' </summary>
    Public Sub WaitForControlPort(port As Integer)
        Dim until As Date = Date.Now.AddSeconds(20)
        Do
            Try
                If TcpControl(port, "LOGIN admin password" & vbCrLf, 200) <> "" Then Return
            Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is IOException
            End Try
            Thread.Sleep(100)
        Loop While Date.Now < until
        Throw New TimeoutException("control port " & port & " did not answer")
    End Sub

    ''' <summary>Sends lines to the TCP control port and returns what came back within the wait.</summary>
    Public Function TcpControl(port As Integer, text As String, Optional waitMs As Integer = 500) As String
        Using c As New TcpClient
            c.Connect(IPAddress.Loopback, port)
            Dim s As NetworkStream = c.GetStream()
            Dim b As Byte() = Encoding.ASCII.GetBytes(text)
            s.Write(b, 0, b.Length)
            Thread.Sleep(waitMs)
            Dim reply As New StringBuilder
            Dim buf(65535) As Byte
            While s.DataAvailable
                Dim n As Integer = s.Read(buf, 0, buf.Length)
                reply.Append(Encoding.ASCII.GetString(buf, 0, n))
            End While
            Return reply.ToString
        End Using
    End Function

    ''' <summary>A self-signed CN=localhost PFX made by openssl, in the legacy encryption Mono reads.</summary>
    Public Function SelfSignedPfx(password As String) As Byte()
        Dim dir As String = Path.Combine(Folder, "test-cert")
        Directory.CreateDirectory(dir)
        For Each args As String In {"req -x509 -newkey rsa:2048 -nodes -keyout key.pem -out cert.pem -days 30 -subj /CN=localhost -addext subjectAltName=DNS:localhost",
                                    "pkcs12 -export -out cert.pfx -inkey key.pem -in cert.pem -passout pass:" & password & " -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1"}
            Using p As Process = Process.Start(New ProcessStartInfo("openssl", args) With {.WorkingDirectory = dir, .UseShellExecute = False, .RedirectStandardError = True})
                p.StandardError.ReadToEnd()
                p.WaitForExit()
            End Using
        Next
        Return File.ReadAllBytes(Path.Combine(dir, "cert.pfx"))
    End Function

    ' LAME's MP3 decoder, to read back what the encoder and the dump recordings wrote.
    <DllImport("libmp3lame.so.0")> Friend Function hip_decode_init() As IntPtr
    End Function
    <DllImport("libmp3lame.so.0")> Friend Function hip_decode(hip As IntPtr, mp3 As Byte(), len As UIntPtr, left As Short(), right As Short()) As Integer
    End Function
    <DllImport("libmp3lame.so.0")> Friend Function hip_decode_exit(hip As IntPtr) As Integer
    End Function
End Module
