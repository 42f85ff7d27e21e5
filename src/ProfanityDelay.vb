' Runs the broadcast delay engine as a Windows service. OnStart optionally waits, opens the LiteDB
' user store, sets up log4net loggers and reads global settings from Settings.xml into fields. It
' then passes the DelayUnits list to LoadSettings on a separate STA thread. Mail and Wheatstone
' settings are read into shared fields and lists that AddWS, StartWS and SendWSHeartBeat later
' use, so GetWSBlades must fill wsServerGroups before StartWS builds connections from it. External
' control runs over TCPConnection objects: one local Axia GPIO link and one link per Wheatstone
' blade, whose connect handlers send a command sequence and then push a JSON status message
' through http when it exists. A TCP control server runs on its own thread and restarts itself on
' request, up to five times.
Imports System.Xml
Imports System.ServiceProcess
Imports System.Threading
Imports System.Timers
Imports System.IO
Imports System.Math
Imports System.Management
Imports NAudio.Wave
Imports NAudio.Dsp
Imports System.Runtime.InteropServices
Imports System.Net
Imports System.Net.Sockets
Imports System.Security
Imports System.Security.Cryptography
Imports System.Net.Http
Imports LameDLLWrap
Imports Newtonsoft.Json
Imports EmberLib
Imports EmberLib.Glow
Imports EmberLib.Framing
Imports HttpMultipartParser
Imports NAudio
Imports NAudio.CoreAudioApi
Imports LiteDB
Imports System.Configuration.Install
Imports Newtonsoft.Json.Linq


Partial Public Class ProfanityDelay
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Opened by LoadDatabase and also handed to tcpControl.db, so the service and the control
    ''' server work on the same store.
    ''' </summary>
    Public db As LiteDatabase
    ''' <summary>
    ''' SendWSHeartBeat stops this timer around each round of sends and starts it again afterwards.
    ''' </summary>
    Public wsheartbeat As System.Timers.Timer

    Friend WithEvents ProfanityDelayService As System.ServiceProcess.ServiceController

    Public axiaConnection As TCPConnection
    Public AxiaGpioObj As AxiaGPIO

    Public DelayUnitThread As Thread
    Public TcpControlThread As Thread
    ''' <summary>
    ''' Counts RestartService events from the control server; a restart happens only while the count
    ''' is below 6.
    ''' </summary>
    Public tcpControlFail As Integer
    Public TCPControlPort As Integer
    ''' <summary>
    ''' OnStart hooks OnAdd and Empty on this list, so it must already exist when OnStart runs.
    ''' </summary>
    Public DelayUnits As DelayList(Of DelayUnit)
    Public Shared logger As log4net.ILog
    Public axialogger As log4net.ILog
    Public wslogger As log4net.ILog

    Public http As Http
    Public asioDriver As String
    Public WebPort As Integer
    Public WebSocketPort As Integer
    Public controlServer As tcpServer

    Public mailGroups As List(Of EmailGroup)
    Public mailServer As String
    Public mailPort As String
    Public mailAuth As Boolean
    Public mailUser As String
    Public mailPass As String
    Public mailFrom As String
    Public mailsendaudio As Boolean
    Private mailsettings As EmailSettings


    Public sortingoptions As Sorting
    Public Shared EPLicence As Licence
    ''' <summary>
    ''' Maps each server group to its blade connection; AddWS and StartWS add entries and
    ''' SendWSHeartBeat walks every entry.
    ''' </summary>
    Public wheatstoneblades As Dictionary(Of WSServerGroup, TCPConnection)
    Public wsServerGroups As List(Of WSServerGroup)

    Public waveMode As DelayUnit.WaveOutputMode

    Private udpAppender As log4net.Appender.IAppender


    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Each argument containing "delaystart" is read as "/delaystart=<milliseconds>", and
        ' start-up sleeps that long before doing anything else, e.g. "/delaystart=5000" waits five
        ' seconds; any other text around the number makes CInt throw.
        If args.Count > 0 Then
            For i = 0 To args.Count - 1
                If args(i).Contains("delaystart") = True Then
                    Thread.Sleep(CInt(args(i).Replace("/delaystart=", "")))
                End If
            Next
        End If

        ' The database is opened before any logger exists, so a failure here never reaches the log
        ' file.
        LoadDatabase()

        logger = log4net.LogManager.GetLogger("DelayLogger")

        ' Configure the default BasicConfiguration
        log4net.Config.BasicConfigurator.Configure()

        ' The custom appender raises SpecificLogMessageReceived, which
        ' OnSpecificLogMessageReceived turns into a logged error and an alert mail.
        Dim _appender As New CustomLogAppender
        AddHandler _appender.SpecificLogMessageReceived, AddressOf OnSpecificLogMessageReceived

        Logger4net.SetLevel("DelayLogger", "ALL")

        Dim _fileAppender As log4net.Appender.IAppender = Logger4net.CreateFileAppender("DelayLogger", AppDomain.CurrentDomain.BaseDirectory + "\logs\BroadcastDelayService.log")

        Dim hierarchy As log4net.Repository.Hierarchy.Hierarchy = log4net.LogManager.GetRepository

        ' Both appenders sit on the root logger, so loggers that inherit root appenders also write
        ' through them.
        hierarchy.Root.AddAppender(_appender)

        hierarchy.Root.AddAppender(_fileAppender)

        hierarchy.Configured = True

        ' The Axia and Wheatstone loggers get their own files under logs\externalcontrol and log
        ' only at INFO and above.
        axialogger = log4net.LogManager.GetLogger("AxiaLogger")
        ' Configure the default BasicConfiguration
        log4net.Config.BasicConfigurator.Configure()
        Logger4net.SetLevel("AxiaLogger", "INFO")
        Dim _axiaappender As log4net.Appender.IAppender = Logger4net.CreateFileAppender("AxiaLogger", AppDomain.CurrentDomain.BaseDirectory + "\logs\externalcontrol\axia.log")
        Logger4net.AddAppender(axialogger, _axiaappender)

        wslogger = log4net.LogManager.GetLogger("WheatstoneLogger")
        ' Configure the default BasicConfiguration
        log4net.Config.BasicConfigurator.Configure()
        Logger4net.SetLevel("WheatstoneLogger", "INFO")
        Dim _wsappender As log4net.Appender.IAppender = Logger4net.CreateFileAppender("WheatstoneLogger", AppDomain.CurrentDomain.BaseDirectory + "\logs\externalcontrol\wheatstone.log")
        Logger4net.AddAppender(wslogger, _wsappender)

        logger.Info("Starting Broadcast Delay Service")
        logger.Info(Reflection.Assembly.GetExecutingAssembly().GetName().Version)
        ' A missing Settings.xml is created first, so the Load below always has a file to read.
        If Not System.IO.File.Exists(My.Application.Info.DirectoryPath & "\Settings.xml") Then
            CreateSettings()
        End If
        Dim doc As New XmlDocument
        doc.Load(My.Application.Info.DirectoryPath & "\Settings.xml")

        ' Each global setting is read only when its node exists; otherwise the field keeps its
        ' current value. Values go through implicit conversion, e.g. "8080" becomes Integer 8080
        ' and "true" becomes True, while non-numeric port text throws and ends OnStart.
        If Not doc.SelectSingleNode("/configuration/globalSettings/mailAudioSend") Is Nothing Then
            mailsendaudio = doc.SelectSingleNode("/configuration/globalSettings/mailAudioSend").InnerText
        End If

        If Not doc.SelectSingleNode("/configuration/globalSettings/waveMode") Is Nothing Then
            ' Enum.Parse throws on a name that is not a WaveOutputMode member, which also ends
            ' OnStart.
            waveMode = System.Enum.Parse(GetType(DelayUnit.WaveOutputMode), doc.SelectSingleNode("/configuration/globalSettings/waveMode").InnerText)
        End If

        If Not doc.SelectSingleNode("/configuration/globalSettings/webPort") Is Nothing Then
            WebPort = doc.SelectSingleNode("/configuration/globalSettings/webPort").InnerText
        End If

        If Not doc.SelectSingleNode("/configuration/globalSettings/asioDriver") Is Nothing Then
            asioDriver = doc.SelectSingleNode("/configuration/globalSettings/asioDriver").InnerText
        End If

        If Not doc.SelectSingleNode("/configuration/globalSettings/websocketPort") Is Nothing Then
            WebSocketPort = doc.SelectSingleNode("/configuration/globalSettings/websocketPort").InnerText
        End If

        If Not doc.SelectSingleNode("/configuration/globalSettings/tcpControl") Is Nothing Then
            TCPControlPort = doc.SelectSingleNode("/configuration/globalSettings/tcpControl").InnerText
        End If

        If Not doc.SelectSingleNode("/configuration/globalSettings/sortingMode") Is Nothing Then
            sortingoptions = [Enum].Parse(GetType(Sorting), doc.SelectSingleNode("/configuration/globalSettings/sortingMode").InnerText)
        End If

        ' GetMailGroups must run before the settings objects below are built, because it fills the
        ' mail fields they copy.
        GetMailGroups(doc)
        ' Fills only wsServerGroups; no blade connection is opened here.
        GetWSBlades(doc)

        Dim EmailServerSettings As New EmailServerSettings With {
            .sendAudio = mailsendaudio,
            .mailfrom = mailFrom,
            .auth = mailAuth,
            .pass = mailPass,
            .port = mailPort,
            .server = mailServer,
            .user = mailUser
        }

        ' emailGroups holds the same list object as mailGroups, so groups added to mailGroups
        ' later are seen through mailsettings too, while the server strings above are copied by
        ' value.
        mailsettings = New EmailSettings With {
            .emailGroups = mailGroups,
            .Server = EmailServerSettings
        }

        ' Handlers are attached before the loading thread starts, so units added while
        ' LoadSettings runs already raise OnAdd.
        AddHandler DelayUnits.OnAdd, AddressOf DelayListOnAdd
        AddHandler DelayUnits.Empty, AddressOf DelayListEmpty

        doc = Nothing

        DelayUnitThread = New Thread(AddressOf LoadSettings)
        ' SetApartmentState must be called before Start, otherwise the thread state cannot change.
        DelayUnitThread.SetApartmentState(ApartmentState.STA)
        ' reload = False marks this as the first load, and the same DelayUnits list the handlers
        ' watch is passed in.
        DelayUnitThread.Start(New ReloadSettings With {.delayunits = Me.DelayUnits, .reload = False})
    End Sub

    ''' <summary>
    ''' Writes the sender, serialized to JSON, to the main log and sends an alert mail for every
    ''' such message.
    ''' </summary>
    Private Sub OnSpecificLogMessageReceived(sender As Object, message As String, loggername As String)
        logger.Error("Hashtable Message Detected from Logger - " + loggername + JsonConvert.SerializeObject(sender))

        SendMail("Hashtable Error Detected", "Hashtable Error Detected")
    End Sub

    ''' <summary>
    ''' Removes any existing UDP appender first, so repeated calls never leave two of them attached;
    ''' port 514 is the standard syslog port.
    ''' </summary>
    Public Sub enableUDPAppender(host As String, Optional port As String = "514")

        disableUDPAppender()
        udpAppender = Nothing
        udpAppender = Logger4net.CreateUDPAppender("DelayLogger", host, port)
        ' CreateUDPAppender returns Nothing when the host cannot be resolved, and syslog output
        ' then stays off.
        If udpAppender Is Nothing Then
            logger.Debug("Unable to Resolve DNS Name")
            Exit Sub
        End If
        Logger4net.AddAppender(logger, udpAppender)
        logger.Debug("External Syslog Enabled")
    End Sub

    Public Sub disableUDPAppender()
        ' The appender is detached and closed but not set to Nothing; enableUDPAppender clears the
        ' field before it builds a new one.
        If Not udpAppender Is Nothing Then
            Logger4net.RemoveAppender(logger, udpAppender)
            udpAppender.Close()
        End If
    End Sub

    Public Sub updateUDPAppender(host As String, Optional port As String = "514")
        ' Enabling already replaces any current appender, so updating is the same operation.
        enableUDPAppender(host, port)
    End Sub

    ''' <summary>
    ''' Opens bdsserver.db in the service directory and keeps a non-unique index on Username.
    ''' </summary>
    Public Sub LoadDatabase()
        db = New LiteDatabase(AppDomain.CurrentDomain.BaseDirectory + "\bdsserver.db")

        Dim users = db.GetCollection(Of bdsuser)("users")
        users.EnsureIndex(Function(x) x.Username, False)
        ' Equals here is case-sensitive, so only a user named exactly "admin" counts.
        Dim admins As IEnumerable(Of bdsuser) = users.Find(Function(x) x.Username.Equals("admin"))

        ' When no such user exists, an admin account with a hashed default password is inserted,
        ' so the store has an admin login after every start.
        If admins.Count() < 1 Then
            Dim newuser As New bdsuser With {
                .isAdmin = True,
                .Username = "admin",
                .Password = PasswordHash.Encode("password")
            }
            users.Insert(newuser)

        End If


    End Sub

    Public Sub LoadTcpControlPorts()

        ' The port is passed as the thread's start argument and arrives in BeginTcpServer as its
        ' Integer parameter.
        TcpControlThread = New Thread(AddressOf BeginTcpServer)
        TcpControlThread.Start(TCPControlPort)


    End Sub

    Public Sub BeginTcpServer(port As Integer)
        Try

            ' The control server shares the live DelayUnits list and the licence object with the
            ' service.
            controlServer = New tcpServer(port, Me.DelayUnits) With {.EPLicence = EPLicence}
            tcpControl.db = db
            ' Control server messages go to web clients only once http has been created; before
            ' that they are dropped.
            AddHandler controlServer.WebsocketSend, New tcpServer.WebsocketSendEventHandler(Sub(str)
                                                                                                If Not http Is Nothing Then
                                                                                                    http.BroadcastMessage(str)
                                                                                                End If

                                                                                            End Sub)
            ' Each restart request increments tcpControlFail; requests 1 to 5 stop the server and
            ' start a new listener thread, and from the sixth on the server is left stopped.
            AddHandler controlServer.RestartService, New tcpServer.RestartServiceEventHandler(Sub()
                                                                                                  tcpControlFail += 1
                                                                                                  If tcpControlFail < 6 Then
                                                                                                      StopBdsControlServer()

                                                                                                      LoadTcpControlPorts()
                                                                                                  End If
                                                                                              End Sub)
            controlServer.Listen()


        Catch ex As ThreadAbortException


        Catch ex As Exception

            logger.Error("BDSProtocolServer " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' A missing server node reads as empty ("false" for mailAuth). An unparsable flag ends the
    ''' whole read silently; groups added before the failure stay.
    ''' </summary>
    Private Sub GetMailGroups(doc As XmlDocument)
        Try
            mailServer = If(doc.SelectSingleNode("/configuration/globalSettings/mailServer")?.InnerText, "")
            mailPort = If(doc.SelectSingleNode("/configuration/globalSettings/mailPort")?.InnerText, "")
            mailAuth = If(doc.SelectSingleNode("/configuration/globalSettings/mailAuth")?.InnerText, "false")
            mailUser = If(doc.SelectSingleNode("/configuration/globalSettings/mailUser")?.InnerText, "")
            mailPass = If(doc.SelectSingleNode("/configuration/globalSettings/mailPass")?.InnerText, "")
            mailFrom = If(doc.SelectSingleNode("/configuration/globalSettings/mailFrom")?.InnerText, "")


            ' A mailGroup lacking either a name or a guid child is skipped completely.
            Dim mailGroupNodes = doc.SelectNodes("/configuration/globalSettings/mailGroups/mailGroup")
            Dim mailName As XmlNode
            Dim mailGuid As XmlNode

            For i = 0 To mailGroupNodes.Count - 1
                mailName = mailGroupNodes(i).SelectSingleNode("name")
                mailGuid = mailGroupNodes(i).SelectSingleNode("guid")

                If Not mailName Is Nothing AndAlso Not mailGuid Is Nothing Then

                    Dim group As New EmailGroup(mailName.InnerText, mailGuid.InnerText)

                    ' An address is either structured, with a sendTo child and optional
                    ' sendPreAudio and sendPostAudio flags that default to True, or plain text
                    ' with both flags True. E.g. sendTo plus sendPreAudio "false" gives pre False
                    ' and post True.
                    Dim addressNodes = mailGroupNodes(i).SelectNodes("addresss/address")
                    For Each address As XmlNode In addressNodes
                        Dim sendTo = address.SelectSingleNode("sendTo")
                        Dim sendPre = address.SelectSingleNode("sendPreAudio")
                        Dim sendPost = address.SelectSingleNode("sendPostAudio")
                        If Not sendTo Is Nothing Then
                            Dim sndPre As Boolean = True
                            If Not sendPre Is Nothing Then
                                sndPre = Boolean.Parse(sendPre.InnerText)
                            End If
                            Dim sndPost As Boolean = True
                            If Not sendPost Is Nothing Then
                                sndPost = Boolean.Parse(sendPost.InnerText)
                            End If

                            group.address.Add(New EmailAddress With {.address = sendTo.InnerText, .sendPre = sndPre, .sendPost = sndPost})
                        Else
                            ' Plain-text entries that are empty or whitespace are ignored.
                            If Not address.InnerText.Trim = String.Empty Then
                                group.address.Add(New EmailAddress With {.address = address.InnerText, .sendPre = True, .sendPost = True})
                            End If
                        End If
                    Next

                    ' A group is added only after all its addresses are read, so a bad flag drops
                    ' the group that holds it as well as every later one.
                    mailGroups.Add(group)
                End If
            Next
        Catch ex As Exception

        End Try

    End Sub

    Public Sub AddWS(name As String, address As String)

        ' The new group gets a fresh GUID, unlike groups read from Settings.xml, which keep their
        ' stored guid.
        Dim tmp As New WSServerGroup(address, Guid.NewGuid.ToString, name)
        wsServerGroups.Add(tmp)

        ' Blades are reached on port 55776, or on 5010 while a debugger is attached; StartWS
        ' follows the same rule.
        Dim portnum As Integer = 55776

        If Debugger.IsAttached Then
            portnum = 5010
        End If

        Dim newconn As New TCPConnection(address, portnum)
        AddHandler newconn.Connected, New TCPConnection.ConnectedEventHandler(AddressOf WSConnected)
        AddHandler newconn.Disconnected, New TCPConnection.DisconnectedEventHandler(AddressOf WSDisconnected)
        AddHandler newconn.SockError, New TCPConnection.SockErrorEventHandler(AddressOf WSSocketError)
        AddHandler newconn.DataReceived, New TCPConnection.DataReceivedEventHandler(AddressOf WSDataReceived)
        wheatstoneblades.Add(tmp, newconn)

        ' The connection is stored unconnected; StartWS is handed to Execute with 500, and when it
        ' runs it connects this entry because the entry is already in wheatstoneblades.
        Execute(AddressOf StartWS, 500)


    End Sub


    Private Sub GetWSBlades(doc As XmlDocument)
        Try
            Dim bladeNodes = doc.SelectNodes("/configuration/globalSettings/wheatstoneBlade/blade")
            Dim ipAddress As XmlNode
            Dim groupGuid As XmlNode
            Dim groupName As XmlNode

            ' Each blade needs address, guid and name children; a missing one throws inside the
            ' loop, which ends the read and keeps the blades added before it.
            For i = 0 To bladeNodes.Count - 1
                ipAddress = bladeNodes(i).SelectSingleNode("address")
                groupGuid = bladeNodes(i).SelectSingleNode("guid")
                groupName = bladeNodes(i).SelectSingleNode("name")

                wsServerGroups.Add(New WSServerGroup(ipAddress.InnerText, groupGuid.InnerText, groupName.InnerText))
            Next

        Catch ex As Exception

        End Try

    End Sub

    Public Sub StartAxiaGPIO()
        ' Does nothing unless useAxia is set. Any existing link is disconnected first, so only one
        ' Axia connection is held at a time.
        If AxiaGpioObj.useAxia Then
            If Not axiaConnection Is Nothing Then
                axiaConnection.Disconnect()

                axiaConnection = Nothing
            End If
            axiaConnection = New TCPConnection("127.0.0.1", 93)
            AddHandler axiaConnection.Connected, New TCPConnection.ConnectedEventHandler(AddressOf AxiaGpioConnected)
            AddHandler axiaConnection.Disconnected, New TCPConnection.DisconnectedEventHandler(AddressOf AxiaGpioDisconnected)
            AddHandler axiaConnection.SockError, New TCPConnection.SockErrorEventHandler(AddressOf AxiaGpioSocketError)
            AddHandler axiaConnection.DataReceived, New TCPConnection.DataReceivedEventHandler(AddressOf AxiaGpioDataReceived)
            ' A failed connect clears useAxia, so later calls do not retry until the flag is set
            ' again.
            AddHandler axiaConnection.connectFailed, New TCPConnection.connectFailedEventHandler(Sub()
                                                                                               AxiaGpioObj.useAxia = False
                                                                                           End Sub)
            axiaConnection.Connect()
        End If
    End Sub

    Public Sub StopAxiaGPIO()
        ' Status and flags are reset before the socket is closed; with no connection the call does
        ' nothing.
        If Not axiaConnection Is Nothing Then
            AxiaGpioObj.ClearStatus()
            AxiaGpioObj.AxiaConnected = False
            AxiaGpioObj.useAxia = False
            axiaConnection.Disconnect()
            axiaConnection.Dispose()
            axiaConnection = Nothing
        End If

    End Sub

    Public Sub StartWS()

        ' For each group, an existing link is reconnected only when it is not connected, and a
        ' group without a link gets a new one with the standard handlers, which connects at once.
        For i = 0 To wsServerGroups.Count - 1

            If wheatstoneblades.ContainsKey(wsServerGroups(i)) Then
                If wheatstoneblades(wsServerGroups(i)).IsConnected = False Then
                    wheatstoneblades(wsServerGroups(i)).Connect()
                End If
            Else

                Dim newconn As New TCPConnection(wsServerGroups(i).groupname, If(Debugger.IsAttached, 5010, 55776))
                AddHandler newconn.Connected, New TCPConnection.ConnectedEventHandler(AddressOf WSConnected)
                AddHandler newconn.Disconnected, New TCPConnection.DisconnectedEventHandler(AddressOf WSDisconnected)
                AddHandler newconn.SockError, New TCPConnection.SockErrorEventHandler(AddressOf WSSocketError)
                AddHandler newconn.DataReceived, New TCPConnection.DataReceivedEventHandler(AddressOf WSDataReceived)
                wheatstoneblades.Add(wsServerGroups(i), newconn)
                newconn.Connect()
            End If
        Next

    End Sub

    Public Sub AxiaGpioConnected(ByVal sender As TCPConnection)
        ' Resets the connect counter and gives AxiaGpioObj the live connection before any command
        ' is sent.
        AxiaGpioObj.connectCounter = 0
        AxiaGpioObj.AxiaConnected = True
        AxiaGpioObj.connection = axiaConnection
        axialogger.Info("Axia GPIO Connected")

        ' The login, version query and GPI/GPO registration commands go out as one CRLF-separated
        ' block.
        axiaConnection.SendData(vbCrLf & "LOGIN user" & vbCrLf & "VER" & vbCrLf & "ADD GPI" & vbCrLf & "ADD GPO" & vbCrLf & "CFG GPO" & vbCrLf)

        SendStatusUpdate()

        Dim jsonarray As New Newtonsoft.Json.Linq.JArray

        ' The GPIO object is serialized to a JSON string and stored as the value of "axiagpio", so
        ' clients receive an array like [{"axiagpio":"{...}"}] whose inner JSON is a string.
        jsonarray.Add(New Newtonsoft.Json.Linq.JObject(New Newtonsoft.Json.Linq.JProperty("axiagpio", Newtonsoft.Json.JsonConvert.SerializeObject(AxiaGpioObj))))

        If Not http Is Nothing Then
            http.BroadcastAxiaMessage(jsonarray.ToString)
        End If


    End Sub

    Public Sub WSConnected(ByVal sender As TCPConnection)
        wslogger.Info("Connected to Wheatstone Blade - " + sender.address)
        ' Three system queries go out, each wrapped in CRLF, before the subscription and status
        ' messages for this blade.
        sender.SendData(vbCrLf & "<SYS?SLIO>" & vbCrLf)
        sender.SendData(vbCrLf & "<SYS?MODEL>" & vbCrLf)
        sender.SendData(vbCrLf & "<SYS?VERSION>" & vbCrLf)
        SendSub(sender, Nothing)
        SendWSStatusUpdate(sender, Nothing)
        Dim jsonarray As New Newtonsoft.Json.Linq.JArray

        Dim wsguid As String = Helpers.GetWSServerGUID(wheatstoneblades, sender)

        ' The status message is built as a JSON string by concatenation and then nested as a
        ' string value, e.g. [{"wsmsg":"{\"guid\": \"<guid>\", \"status\":\"connected\"}"}].
        jsonarray.Add(New Newtonsoft.Json.Linq.JObject(New Newtonsoft.Json.Linq.JProperty("wsmsg", "{""guid"": """ & wsguid & """, ""status"":""connected""}")))

        If Not http Is Nothing Then
            http.BroadcastMessage(jsonarray.ToString)
        End If


    End Sub

    Public Sub SendWSHeartBeat()
        ' The timer is stopped while the heartbeat "<>" goes to every blade in the map, connected
        ' or not, and started again afterwards, so the next tick is counted from the end of this
        ' round.
        wsheartbeat.Stop()
        For Each row As KeyValuePair(Of WSServerGroup, TCPConnection) In wheatstoneblades
            row.Value.SendData("<>" & vbCrLf)
        Next
        wsheartbeat.Start()
    End Sub


End Class
