' Builds one delay unit from a player node of the XML configuration and registers it with the
' service; it also holds the service entry point, disposal and a delayed-action helper.
' LoadPlayerSettings first creates the unit and subscribes the service's handlers to its events.
' It then copies required settings, and optional ones with fallbacks, onto the unit, followed by
' schedules, control and status ports, TCP control ports and data ports with their senders. Only
' after the unit is fully configured is it appended to DelayUnits and told to start loading. Main
' hands the single service instance to ServiceBase.Run.
Imports System.DirectoryServices
Imports System.Management
Imports System.Net.Mail
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports System.Xml
Imports LiteDB
Imports Logger
Imports Timer
Imports websocket.Client
Imports websocket.Server

Partial Public Class ProfanityDelay
    Inherits ServiceBase

#Region "Declarations"

#End Region


#Region "SchemaFile"
    ''' <summary>
    ''' Nodes(i) is the player element being loaded and doc is the whole configuration, read only
    ''' for global fallbacks. A required element that is missing makes SelectSingleNode return
    ''' Nothing, so .InnerText throws and the unit is never added. Text that CInt, CSng, CBool or
    ''' CDbl cannot convert also throws and stops the load.
    ''' </summary>
    Public Sub LoadPlayerSettings(Nodes As XmlNodeList, doc As XmlDocument, i As Integer)
        ' The PlayerID is fixed at construction, so it must be parsed before any other setting is
        ' applied.
        Dim newDelay As New DelayUnit(New DelayUnitSettings(), ProfanityDelay.logger, LameList, CInt(Nodes(i).SelectSingleNode("Settings/PlayerID").InnerText), mailsettings)
        AddHandler newDelay.UpdateAxia, AddressOf UpdateAxia
        AddHandler newDelay.UpdateWS, AddressOf UpdateWS
        AddHandler newDelay.ReloadPlayer, AddressOf ReloadPlayer
        AddHandler newDelay.SaveSettings, AddressOf SaveSettings
        AddHandler newDelay.UpdateEmber, AddressOf UpdateEmber
        ' The http check runs each time the event fires, not at subscription, so messages raised
        ' while http is Nothing are dropped rather than failing.
        AddHandler newDelay.DebugMessage, Sub(message As String)
                                              If Not http Is Nothing Then
                                                  http.BroadcastDebugMessage(message)
                                              End If
                                          End Sub

        AddHandler newDelay.BroadcastMessage, Sub(message As String)
                                                  If Not http Is Nothing Then
                                                      http.BroadcastMessage(message)
                                                  End If
                                              End Sub
        ' The clear request is queued on AsioClear as an AsioClearObject carrying the output
        ' index, rather than acting on the output inside the event.
        AddHandler newDelay.ClearAsioOutput, Sub(index As Integer)
                                                 AsioClear.Enqueue(New AsioClearObject(index))
                                             End Sub
        ' WaveOutMode is copied in both branches. The input and output collections are shared only
        ' when an _asioout instance already exists.
        If Not _asioout Is Nothing Then
            newDelay.asioinputs = _asioout.input
            newDelay.asiooutputs = _asioout.output
            newDelay.WaveOutMode = Me.waveMode
        Else
            newDelay.WaveOutMode = Me.waveMode
        End If
        ' A per-player censorAmplitude overrides the global one. The global element under
        ' /configuration/globalSettings is required only when the player has none.
        If Not Nodes(i).SelectSingleNode("Settings/censorAmplitude") Is Nothing Then
            newDelay._censorAmplitude = CSng(Nodes(i).SelectSingleNode("Settings/censorAmplitude").InnerText)
        Else
            newDelay._censorAmplitude = CSng(doc.SelectSingleNode("/configuration/globalSettings/censorAmplitude").InnerText)
        End If
        ' XPath matching is case-sensitive, so the lowercase censorfrequency element is required
        ' here. The optional censorFrequency element read further down overrides it. For example,
        ' censorfrequency 1000 with censorFrequency 800 leaves 800.
        newDelay.censorFrequency = CInt(Nodes(i).SelectSingleNode("Settings/censorfrequency").InnerText)
        newDelay.InternalDelayOffsetMS = CInt(Nodes(i).SelectSingleNode("Settings/DelayOffsetMS").InnerText)
        newDelay.DelayUnitName = ((Nodes(i).SelectSingleNode("FriendlyName").InnerText))
        newDelay.WaveInDeviceID = ((Nodes(i).SelectSingleNode("WaveinDeviceID").InnerText))
        newDelay.ExtWaveInDeviceID = ((Nodes(i).SelectSingleNode("WavefillDeviceID").InnerText))
        newDelay.WaveOutDeviceID = ((Nodes(i).SelectSingleNode("WaveoutDeviceID").InnerText))
        If Not Nodes(i).SelectSingleNode("asioDriverName") Is Nothing Then
            newDelay.asioDriverName = Nodes(i).SelectSingleNode("asioDriverName").InnerText
        End If

        newDelay.DumpSize = CInt(Nodes(i).SelectSingleNode("Settings/DumpSizeMS").InnerText)
        newDelay.DelaySize = CInt(Nodes(i).SelectSingleNode("Settings/DelaySizeMS").InnerText)
        newDelay.DumpWriteWaitTime = CInt(Nodes(i).SelectSingleNode("Settings/dumpWriteWaitTime").InnerText)
        ' Missing underfill or overfill elements give 0 rather than keeping whatever the unit had.
        If Not Nodes(i).SelectSingleNode("Settings/censorUnderfill") Is Nothing Then
            newDelay._precensorunderfill = CInt(Nodes(i).SelectSingleNode("Settings/censorUnderfill").InnerText)
        Else
            newDelay._precensorunderfill = 0
        End If
        If Not Nodes(i).SelectSingleNode("Settings/censorOverfill") Is Nothing Then
            newDelay._precensoroverfill = CInt(Nodes(i).SelectSingleNode("Settings/censorOverfill").InnerText)
        Else
            newDelay._precensoroverfill = 0
        End If
        ' These optional settings are assigned only when present, so a missing element keeps the
        ' DelayUnit's own default.
        If Not Nodes(i).SelectSingleNode("Settings/advancedwaveOutLatency") Is Nothing Then
            newDelay.advancedwaveOutLatency = CInt(Nodes(i).SelectSingleNode("Settings/advancedwaveOutLatency").InnerText)
        End If
        If Not Nodes(i).SelectSingleNode("Settings/advancedwaveOutBuffers") Is Nothing Then
            newDelay.advancedwaveOutBuffers = CInt(Nodes(i).SelectSingleNode("Settings/advancedwaveOutBuffers").InnerText)
        End If
        If Not Nodes(i).SelectSingleNode("Settings/exitoverlaptimeMS") Is Nothing Then
            newDelay.exitoverlaptimeMS = CInt(Nodes(i).SelectSingleNode("Settings/exitoverlaptimeMS").InnerText)
        End If
        If Not Nodes(i).SelectSingleNode("Settings/censorFrequency") Is Nothing Then
            newDelay.censorFrequency = CInt(Nodes(i).SelectSingleNode("Settings/censorFrequency").InnerText)
        End If
        If Not Nodes(i).SelectSingleNode("Settings/postCensorOffset") Is Nothing Then
            newDelay.UsePostCensorOffset = CBool(Nodes(i).SelectSingleNode("Settings/postCensorOffset").InnerText)
        End If
        If Not Nodes(i).SelectSingleNode("Settings/postCensorOffsetTimeMS") Is Nothing Then
            newDelay._postcensordelayoffset = CInt(Nodes(i).SelectSingleNode("Settings/postCensorOffsetTimeMS").InnerText)
        End If
        If Not Nodes(i).SelectSingleNode("Settings/preCensorOffsetTimeMS") Is Nothing Then
            newDelay._precensorOffSet = CInt(Nodes(i).SelectSingleNode("Settings/preCensorOffsetTimeMS").InnerText)
        End If
        If Not Nodes(i).SelectSingleNode("Settings/postCensorMonitorDevice") Is Nothing Then
            newDelay.CensorWaveOutDevice = Nodes(i).SelectSingleNode("Settings/postCensorMonitorDevice").InnerText
        End If
        If Not Nodes(i).SelectSingleNode("Settings/rollOutMix") Is Nothing Then
            newDelay.rolloutwaveout = CBool(Nodes(i).SelectSingleNode("Settings/rollOutMix").InnerText)
        End If
        If Not Nodes(i).SelectSingleNode("Settings/rollOutMonitorDevice") Is Nothing Then
            newDelay.RolloutWaveOutDevice = Nodes(i).SelectSingleNode("Settings/rollOutMonitorDevice").InnerText
        End If
        If Not Nodes(i).SelectSingleNode("Settings/fillDelayFillAudio") Is Nothing Then
            newDelay.BuildMode.FillDelayFillAudio = CBool(Nodes(i).SelectSingleNode("Settings/fillDelayFillAudio").InnerText)
        End If
        ' Enum.Parse without the ignoreCase flag needs the exact member name, or a numeric string.
        ' It returns Object, which is converted implicitly on assignment.
        newDelay.BuildMode.BuildMode = [Enum].Parse(GetType(BuildModeType.DELAYBUILDMODE), Nodes(i).SelectSingleNode("Settings/BuildMode").InnerText)
        newDelay.ExitMode.ExitMode = [Enum].Parse(GetType(ExitModeType.DELAYEXITMODE), Nodes(i).SelectSingleNode("Settings/ExitMode").InnerText)
        ' A missing buildAfterDumpMode means DISABLED. This mode is separate from the required
        ' BuildAfterDump boolean assigned below.
        If Not Nodes(i).SelectSingleNode("Settings/buildAfterDumpMode") Is Nothing Then
            newDelay.BuildAfterDumpNode.BuildAfterDumpMode = [Enum].Parse(GetType(BuildAfterDumpType.BUILDAFTERDUMP), Nodes(i).SelectSingleNode("Settings/buildAfterDumpMode").InnerText)
        Else
            newDelay.BuildAfterDumpNode.BuildAfterDumpMode = BuildAfterDumpType.BUILDAFTERDUMP.DISABLED
        End If
        newDelay.DumpMode.DumpMode = [Enum].Parse(GetType(DumpModeType.DELAYDUMPMODE), Nodes(i).SelectSingleNode("Settings/dumpMode").InnerText)
        newDelay.BuildMode.BuildInsertMode = [Enum].Parse(GetType(BuildModeType.INSERTMODE), Nodes(i).SelectSingleNode("Settings/InsertMode").InnerText)
        newDelay.BuildRate = CInt(Nodes(i).SelectSingleNode("Settings/BuildRate").InnerText)
        newDelay.ExitRate = CInt(Nodes(i).SelectSingleNode("Settings/ExitRate").InnerText)
        ' A new Guid is generated on every load, so the same player node gets a different
        ' DelayUnitGuid each time it is loaded.
        newDelay.DelayUnitGuid = Guid.NewGuid
        newDelay.WasapiLatency = CInt(Nodes(i).SelectSingleNode("Settings/wasapiLatencyMS").InnerText)
        newDelay._WaveWriterLocation = Nodes(i).SelectSingleNode("Settings/WaveWriterLocation").InnerText
        newDelay.MinDb = CDbl(Nodes(i).SelectSingleNode("Settings/MinDb").InnerText)
        newDelay.MaxDb = CDbl(Nodes(i).SelectSingleNode("Settings/MaxDb").InnerText)
        newDelay._defaultfillfile = Nodes(i).SelectSingleNode("Settings/defaultFillFile").InnerText
        newDelay._buildAfterDump = CBool(Nodes(i).SelectSingleNode("Settings/BuildAfterDump").InnerText)
        newDelay.DefaultCensorFile = Nodes(i).SelectSingleNode("Settings/defaultDumpCensorFile").InnerText
        ' The unit takes the service-wide WebPort, not a per-player value.
        newDelay.webPort = WebPort
        newDelay.EmailGroup = Nodes(i).SelectSingleNode("Settings/emailGroup").InnerText

        ' Each schedule's fields are read by position and not by element name. Children 0 to 4 go
        ' to the constructor, with child 2 parsed as an integer. Reordering the children, or
        ' adding a comment node inside a schedule, shifts every argument.
        Dim scheduleNodes As XmlNodeList = Nodes(i).SelectNodes("FillScheduler/schedule")

        For x As Integer = 0 To scheduleNodes.Count - 1
            newDelay.FillSchedule.Add(New FillSchedule(scheduleNodes(x).ChildNodes(0).InnerText, scheduleNodes(x).ChildNodes(1).InnerText, CInt(scheduleNodes(x).ChildNodes(2).InnerText), scheduleNodes(x).ChildNodes(3).InnerText, scheduleNodes(x).ChildNodes(4).InnerText))
        Next

        ' Censor schedules use the same five-child positional layout as fill schedules.
        scheduleNodes = Nodes(i).SelectNodes("CensorScheduler/schedule")

        For x As Integer = 0 To scheduleNodes.Count - 1
            newDelay.CensorSchedule.Add(New CensorSchedule(scheduleNodes(x).ChildNodes(0).InnerText, scheduleNodes(x).ChildNodes(1).InnerText, CInt(scheduleNodes(x).ChildNodes(2).InnerText), scheduleNodes(x).ChildNodes(3).InnerText, scheduleNodes(x).ChildNodes(4).InnerText))
        Next
        ' Control port layout: child 0 is the port number, child 1 the snakeMode, and children 2
        ' to 6 the five pin types. The pin texts are lowercased before the case-sensitive parse,
        ' so only lowercase ControlType member names can match.
        Dim ctlnodes As XmlNodeList = Nodes(i).SelectNodes("axiaControlPorts/controlPort")
        For x As Integer = 0 To ctlnodes.Count - 1
            newDelay.ControlPorts.Add(New AxiaControl(CInt(ctlnodes(x).ChildNodes(0).InnerText)) With {
                ._pin1 = System.Enum.Parse(GetType(AxiaControl.ControlType), ctlnodes(x).ChildNodes(2).InnerText.ToLower),
                ._pin2 = System.Enum.Parse(GetType(AxiaControl.ControlType), ctlnodes(x).ChildNodes(3).InnerText.ToLower),
                ._pin3 = System.Enum.Parse(GetType(AxiaControl.ControlType), ctlnodes(x).ChildNodes(4).InnerText.ToLower),
                ._pin4 = System.Enum.Parse(GetType(AxiaControl.ControlType), ctlnodes(x).ChildNodes(5).InnerText.ToLower),
                ._pin5 = System.Enum.Parse(GetType(AxiaControl.ControlType), ctlnodes(x).ChildNodes(6).InnerText.ToLower),
                .snakeMode = ctlnodes(x).ChildNodes(1).InnerText.ToLower})
        Next
        ' Status ports have no snakeMode child, so the five pin types sit at children 1 to 5 and
        ' not 2 to 6.
        Dim statusnodes As XmlNodeList = Nodes(i).SelectNodes("axiaStatusPorts/statusPort")
        For x As Integer = 0 To statusnodes.Count - 1
            newDelay.StatusPorts.Add(New AxiaStatus(CInt(statusnodes(x).ChildNodes(0).InnerText)) With {
                ._pin1 = System.Enum.Parse(GetType(AxiaStatus.Status), statusnodes(x).ChildNodes(1).InnerText.ToLower),
                ._pin2 = System.Enum.Parse(GetType(AxiaStatus.Status), statusnodes(x).ChildNodes(2).InnerText.ToLower),
                ._pin3 = System.Enum.Parse(GetType(AxiaStatus.Status), statusnodes(x).ChildNodes(3).InnerText.ToLower),
                ._pin4 = System.Enum.Parse(GetType(AxiaStatus.Status), statusnodes(x).ChildNodes(4).InnerText.ToLower),
                ._pin5 = System.Enum.Parse(GetType(AxiaStatus.Status), statusnodes(x).ChildNodes(5).InnerText.ToLower)})
        Next
        ' Each entry reads the number from child 0, a lowercased server from child 1, and a type
        ' from child 2 parsed as AxiaStatus.Status.
        If Not Nodes(i).SelectSingleNode("wheatstoneStatusPorts") Is Nothing Then
            Dim wsstatusnodes As XmlNodeList = Nodes(i).SelectNodes("wheatstoneStatusPorts/statusPort")
            For x As Integer = 0 To wsstatusnodes.Count - 1
                newDelay.WSStatusPorts.Add(New WSStatus(CInt(wsstatusnodes(x).ChildNodes(0).InnerText)) With {.Server = wsstatusnodes(x).ChildNodes(1).InnerText.ToLower, .type = System.Enum.Parse(GetType(AxiaStatus.Status), wsstatusnodes(x).ChildNodes(2).InnerText.ToLower)})
            Next
        End If
        ' Control entries use the same three-child layout but parse the type as
        ' AxiaControl.ControlType.
        If Not Nodes(i).SelectSingleNode("wheatstoneControlPorts") Is Nothing Then
            Dim wsctlnodes As XmlNodeList = Nodes(i).SelectNodes("wheatstoneControlPorts/controlPort")
            For x As Integer = 0 To wsctlnodes.Count - 1
                newDelay.WSControlPorts.Add(New WSControl(CInt(wsctlnodes(x).ChildNodes(0).InnerText)) With {.Server = wsctlnodes(x).ChildNodes(1).InnerText.ToLower, .type = System.Enum.Parse(GetType(AxiaControl.ControlType), wsctlnodes(x).ChildNodes(2).InnerText.ToLower)})
            Next
        End If
        ' Only the first child of each port element is read, as an integer, and several ports may
        ' be listed for one unit.
        Dim tcpserverNodes As XmlNodeList = Nodes(i).SelectNodes("TcpDataControlPort/port")
        For x As Integer = 0 To tcpserverNodes.Count - 1
            newDelay._tcpDataServerPort.Add(CInt(tcpserverNodes(x).ChildNodes(0).InnerText))
        Next
        Dim portNodes As XmlNodeList = Nodes(i).SelectNodes("dataPorts/port")

        ' Each data port is appended to dataPortList at the end of its iteration. When controlID
        ' is absent, GetNextIDUDP therefore sees the ports already loaded in this loop as well as
        ' any earlier ones.
        For x As Integer = 0 To portNodes.Count - 1
            Dim pid As Integer = 0
            ' Without an enable element the port is loaded disabled.
            Dim portEnabled As Boolean = False
            If portNodes(x).SelectSingleNode("controlID") Is Nothing Then
                pid = newDelay.GetNextIDUDP(newDelay.dataPortList)
            Else
                pid = CInt(portNodes(x).SelectSingleNode("controlID").InnerText)
            End If
            If Not portNodes(x).SelectSingleNode("enable") Is Nothing Then
                portEnabled = CBool(portNodes(x).SelectSingleNode("enable").InnerText)
            End If
            ' The datatype, receivePort and id elements are required for every data port.
            Dim port As New dataChannel(CInt(portNodes(x).SelectSingleNode("datatype").InnerText), CInt(portNodes(x).SelectSingleNode("receivePort").InnerText), newDelay, ProfanityDelay.logger, pid, portNodes(x).SelectSingleNode("id").InnerText)

            port.name = portNodes(x).SelectSingleNode("name").InnerText
            ' A port with no enable element stays disabled, because portEnabled defaults to
            ' False.
            port.enabled = portEnabled


            If Not portNodes(x).SelectSingleNode("loggingEnabled") Is Nothing Then
                port.loggingEnabled = CBool(portNodes(x).SelectSingleNode("loggingEnabled").InnerText)
            End If

            ' The datatype value selects the sender class. Values that match neither dataType.tcp
            ' nor dataType.udp are skipped without any error. Every sender shares the owning
            ' port's log.
            Dim txNodes As XmlNodeList = portNodes(x).SelectNodes("txPorts/txPort")

            For y As Integer = 0 To txNodes.Count - 1
                If CInt(txNodes(y).SelectSingleNode("datatype").InnerText) = dataType.tcp Then
                    ' The TCP sender receives the port element's text unconverted, whereas the UDP
                    ' branch below converts it with CInt.
                    Dim sendingTCPPort As New tcpDataClientSend(txNodes(y).SelectSingleNode("address").InnerText, txNodes(y).SelectSingleNode("port").InnerText, txNodes(y).SelectSingleNode("init").InnerText, txNodes(y).SelectSingleNode("name").InnerText, CInt(txNodes(y).SelectSingleNode("ctlid").InnerText), port.log, CBool(txNodes(y).SelectSingleNode("enabled").InnerText), txNodes(y).SelectSingleNode("id").InnerText)


                    If Not txNodes(y).SelectSingleNode("enabledlog") Is Nothing Then
                        sendingTCPPort.loggingEnabled = CBool(txNodes(y).SelectSingleNode("enabledlog").InnerText)
                    End If
                    port.addSend(sendingTCPPort)
                ElseIf CInt(txNodes(y).SelectSingleNode("datatype").InnerText) = dataType.udp Then
                    Dim sendingUDPPort As New udpDataClientSend(txNodes(y).SelectSingleNode("address").InnerText, CInt(txNodes(y).SelectSingleNode("port").InnerText), txNodes(y).SelectSingleNode("init").InnerText, txNodes(y).SelectSingleNode("name").InnerText, CInt(txNodes(y).SelectSingleNode("ctlid").InnerText), port.log, CBool(txNodes(y).SelectSingleNode("enabled").InnerText), txNodes(y).SelectSingleNode("id").InnerText)
                    If Not txNodes(y).SelectSingleNode("enabledlog") Is Nothing Then
                        sendingUDPPort.loggingEnabled = CBool(txNodes(y).SelectSingleNode("enabledlog").InnerText)
                    End If
                    port.addSend(sendingUDPPort)
                End If
            Next
            ' Appending inside the loop is what lets the next port's GetNextIDUDP call see this
            ' port's ID.
            newDelay.dataPortList.Add(port)
        Next

        ' The unit is added to DelayUnits before StartLoad, so it is already listed while loading
        ' begins.
        DelayUnits.Add(newDelay)
        newDelay.StartLoad()
    End Sub
#End Region


    ''' <summary>
    ''' Designer components are released only for an explicit dispose. The Finally block ensures the
    ''' base class is disposed even if that step throws.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso (Not components Is Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    ''' <summary>
    ''' ServiceBase.Run registers the listed instances with the service control manager and blocks
    ''' until they stop. The process is meant to be started as a service, not run directly.
    ''' </summary>
    <MTAThread()>
    <System.Diagnostics.DebuggerNonUserCode()>
    Shared Sub Main()
        Dim ServicesToRun() As ServiceBase

        ' More than one user Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New ServiceBase() {New ProfanityDelay}

        ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.ProfanityDelayService = New System.ServiceProcess.ServiceController()
        '
        'ProfanityDelayService
        '
        Me.ServiceName = "ProfanityDelayService"

    End Sub

    ''' <summary>
    ''' Waits asynchronously for the given number of milliseconds and then runs action on the
    ''' continuation. An exception from action faults the returned Task instead of being thrown to
    ''' the caller. For example, Execute(a, 500) runs a about half a second after the call, while
    ''' the caller continues at once unless it awaits. Task.Delay treats -1 as an infinite wait and
    ''' throws for any other negative value.
    ''' </summary>
    Public Async Function Execute(ByVal action As Action, ByVal timeoutInMilliseconds As Integer) As Task
        Await Task.Delay(timeoutInMilliseconds)
        action()
    End Function

End Class
