' Writes the service's current in-memory configuration back into Settings.xml in the application
' directory. It loads the existing document, edits it in place and saves it over the same file.
' Scalar global settings are overwritten when their element exists, and most of them are appended
' under globalSettings when it does not. List-shaped sections (Wheatstone blades, mail groups and
' every DelayUnit under ProfanityDelay) are emptied and rebuilt from the live collections, so
' entries removed in memory also disappear from the file. Every new element comes from
' CreateSetting or CreateNode on the same XmlDocument, so it can be appended to that document, and
' the Save at the end of the single Try is the only write.
Imports System
Imports NAudio
Imports System.Configuration
Imports System.Runtime.InteropServices
Imports log4net
Imports System.Management
Imports System.Xml
Imports System.DirectoryServices
Imports Microsoft.Win32
Imports System.Data.OleDb
Imports Newtonsoft
Imports XmlReader = System.Xml
Imports System.Security.Cryptography
Imports System.Net.Sockets
Imports System.Net.Mail
Imports System.Threading.Thread
Imports System.Security.Cryptography.X509Certificates

Partial Public Class ProfanityDelay
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Reads fields of this partial class and its DelayUnits, mailGroups and wheatstoneblades
    ''' collections, takes no arguments and reports failure only through the log. The document is
    ''' loaded fresh on each call, so elements this method never touches, such as other children of
    ''' globalSettings, survive the save unchanged.
    ''' </summary>
    Public Sub SaveSettings()
        Try
            Dim doc As XmlDocument = New XmlDocument()
            ' Load throws if the file is missing or is not well-formed XML, and the Catch then
            ' only logs it, so this method never creates a settings file and one must already
            ' exist.
            doc.Load(My.Application.Info.DirectoryPath & "\Settings.xml")

            ' webPort, websocketPort and tcpControl are only refreshed when present and are never
            ' created, so these values reach the file only if it already holds the elements.
            ' Assigning to InnerText turns each value into text by Visual Basic's conversion
            ' rules.
            If Not doc.SelectSingleNode("/configuration/globalSettings/webPort") Is Nothing Then
                doc.SelectSingleNode("/configuration/globalSettings/webPort").InnerText = WebPort
            End If
            If Not doc.SelectSingleNode("/configuration/globalSettings/websocketPort") Is Nothing Then
                doc.SelectSingleNode("/configuration/globalSettings/websocketPort").InnerText = WebSocketPort
            End If
            If Not doc.SelectSingleNode("/configuration/globalSettings/tcpControl") Is Nothing Then
                doc.SelectSingleNode("/configuration/globalSettings/tcpControl").InnerText = TCPControlPort
            End If
            ' sortingMode is upserted: it is overwritten when present, otherwise appended as a new
            ' last child of globalSettings, so its position depends on when it was first added.
            If Not doc.SelectSingleNode("/configuration/globalSettings/sortingMode") Is Nothing Then
                doc.SelectSingleNode("/configuration/globalSettings/sortingMode").InnerText = sortingoptions
            Else
                doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("sortingMode", sortingoptions, doc))
            End If
            ' The VMware flag is read through tlli.HWID, so when tlli is Nothing the element is
            ' left exactly as the file had it, whether present or absent.
            If tlli IsNot Nothing Then
                If Not doc.SelectSingleNode("/configuration/globalSettings/UseVMwareOnly") Is Nothing Then
                    doc.SelectSingleNode("/configuration/globalSettings/UseVMwareOnly").InnerText = tlli.HWID.EnableVMwareDistinctMode
                Else
                    doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("UseVMwareOnly", tlli.HWID.EnableVMwareDistinctMode, doc))
                End If
            End If


            ' Unlike the blocks above, the six mail settings and the password are written without
            ' a presence check. If any of these elements is missing, SelectSingleNode returns
            ' Nothing and the InnerText assignment throws. The Catch logs it and nothing is saved,
            ' which makes these required elements of the file.
            doc.SelectSingleNode("/configuration/globalSettings/mailServer").InnerText = mailsettings.Server.server
            doc.SelectSingleNode("/configuration/globalSettings/mailPort").InnerText = mailsettings.Server.port
            doc.SelectSingleNode("/configuration/globalSettings/mailAuth").InnerText = mailsettings.Server.auth
            doc.SelectSingleNode("/configuration/globalSettings/mailUser").InnerText = mailsettings.Server.user
            doc.SelectSingleNode("/configuration/globalSettings/mailPass").InnerText = mailsettings.Server.pass
            doc.SelectSingleNode("/configuration/globalSettings/mailFrom").InnerText = mailsettings.Server.mailfrom

            doc.SelectSingleNode("/configuration/globalSettings/password").InnerText = EPLicence.loginpassword

            ' There are three outcomes. If the element is present and http is set, the current
            ' cssTheme is written. If it is present and http is Nothing, the stored theme is kept.
            ' If it is absent, it is created with "0" whatever http holds, so the live theme
            ' reaches the file only from the next save on.
            If Not doc.SelectSingleNode("/configuration/globalSettings/webTheme") Is Nothing Then
                If Not http Is Nothing Then
                    doc.SelectSingleNode("/configuration/globalSettings/webTheme").InnerText = http.cssTheme
                End If
            Else
                doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("webTheme", "0", doc))
            End If

            If Not doc.SelectSingleNode("/configuration/globalSettings/mailAudioSend") Is Nothing Then
                ' mailAudioSend is only updated, never created.
                doc.SelectSingleNode("/configuration/globalSettings/mailAudioSend").InnerText = mailsendaudio
            End If

            ' Both retention settings use the live value in both branches, so even the save that
            ' creates them records the current number of days.
            If Not doc.SelectSingleNode("/configuration/globalSettings/keepsLogsForDays") Is Nothing Then
                doc.SelectSingleNode("/configuration/globalSettings/keepsLogsForDays").InnerText = keepsLogsForDays
            Else
                doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("keepsLogsForDays", keepsLogsForDays, doc))
            End If

            If Not doc.SelectSingleNode("/configuration/globalSettings/keepsDumpFilesForDays") Is Nothing Then
                doc.SelectSingleNode("/configuration/globalSettings/keepsDumpFilesForDays").InnerText = keepsDumpFilesForDays
            Else
                doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("keepsDumpFilesForDays", keepsDumpFilesForDays, doc))
            End If

            If Not doc.SelectSingleNode("/configuration/globalSettings/defaultEncodingRate") Is Nothing Then
                doc.SelectSingleNode("/configuration/globalSettings/defaultEncodingRate").InnerText = defaultEncodingRate
            Else
                doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("defaultEncodingRate", defaultEncodingRate, doc))
            End If

            ' A missing useEmberPlus is created with the fixed text "false" rather than from the
            ' useEmberPlus field. The field is written only once the element exists, for example
            ' on the following save.
            If Not doc.SelectSingleNode("/configuration/globalSettings/useEmberPlus") Is Nothing Then
                doc.SelectSingleNode("/configuration/globalSettings/useEmberPlus").InnerText = useEmberPlus
            Else
                doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("useEmberPlus", "false", doc))
            End If

            ' useAxia is read from AxiaGpioObj in both branches, so that object must not be
            ' Nothing when this method runs, or the exception abandons the whole save.
            If Not doc.SelectSingleNode("/configuration/globalSettings/useAxia") Is Nothing Then
                doc.SelectSingleNode("/configuration/globalSettings/useAxia").InnerText = AxiaGpioObj.useAxia
            Else
                doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("useAxia", AxiaGpioObj.useAxia, doc))
            End If

            ' The SSL, syslog and waveMode blocks create missing elements with fixed defaults and
            ' give the live fields only to elements that already exist. For example, a file
            ' without syslogRemotePort gets 514 on this save even if syslogPort holds 1514, and it
            ' gets 1514 on the next save.
            If Not doc.SelectSingleNode("/configuration/globalSettings/useSSL") Is Nothing Then
                doc.SelectSingleNode("/configuration/globalSettings/useSSL").InnerText = useSSL
            Else
                doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("useSSL", False, doc))
            End If

            If Not doc.SelectSingleNode("/configuration/globalSettings/sslCertPath") Is Nothing Then
                doc.SelectSingleNode("/configuration/globalSettings/sslCertPath").InnerText = sslCertPath
            Else
                doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("sslCertPath", "", doc))
            End If

            If Not doc.SelectSingleNode("/configuration/globalSettings/sslCertPass") Is Nothing Then
                doc.SelectSingleNode("/configuration/globalSettings/sslCertPass").InnerText = sslCertPass
            Else
                doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("sslCertPass", "", doc))
            End If

            If Not doc.SelectSingleNode("/configuration/globalSettings/syslogEnabled") Is Nothing Then
                doc.SelectSingleNode("/configuration/globalSettings/syslogEnabled").InnerText = syslogEnabled
            Else
                doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("syslogEnabled", "false", doc))
            End If
            If Not doc.SelectSingleNode("/configuration/globalSettings/syslogRemoteAddress") Is Nothing Then
                doc.SelectSingleNode("/configuration/globalSettings/syslogRemoteAddress").InnerText = syslogServer
            Else
                doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("syslogRemoteAddress", "127.0.0.1", doc))
            End If
            If Not doc.SelectSingleNode("/configuration/globalSettings/syslogRemotePort") Is Nothing Then
                doc.SelectSingleNode("/configuration/globalSettings/syslogRemotePort").InnerText = syslogPort
            Else
                doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("syslogRemotePort", "514", doc))
            End If

            ' waveMode is stored as its ToString text, and a missing element is seeded with ASIO
            ' rather than the current mode.
            If Not doc.SelectSingleNode("/configuration/globalSettings/waveMode") Is Nothing Then
                doc.SelectSingleNode("/configuration/globalSettings/waveMode").InnerText = waveMode.ToString
            Else
                doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("waveMode", "ASIO", doc))
            End If

            ' Both mail group lookups run before the lists are edited. These paths lack a leading
            ' slash, but they are evaluated from the document node, so they address the same
            ' elements as the absolute paths above.
            Dim mailGroupNodes As XmlNodeList = doc.SelectNodes("configuration/globalSettings/mailGroups/mailGroup")
            Dim mailgroupsparent As XmlNode = doc.SelectSingleNode("configuration/globalSettings/mailGroups")

            Dim bladeselementlist As XmlNodeList = doc.SelectNodes("configuration/globalSettings/wheatstoneBlade/blade")
            ' Blades are rewritten only when the wheatstoneBlade container exists. Without it, no
            ' container is created and the entries of wheatstoneblades are not saved at all.
            If Not doc.SelectSingleNode("configuration/globalSettings/wheatstoneBlade") Is Nothing Then
                'remove all elements first
                Dim bladeParent As XmlNode
                bladeParent = doc.SelectSingleNode("configuration/globalSettings/wheatstoneBlade")
                ' Existing blade elements are removed first so the rebuilt list mirrors
                ' wheatstoneblades exactly, with no stale or duplicate entries; an empty
                ' collection leaves an empty container.
                For i As Integer = 0 To bladeselementlist.Count - 1
                    bladeParent.RemoveChild(bladeselementlist(i))
                Next
                'now add back all entries
                For Each sw In wheatstoneblades

                    ' Each entry is a key/value pair: the key supplies guid and name and the value
                    ' supplies address, giving one blade element with three children per entry.
                    Dim bladenode As XmlNode = doc.CreateNode(XmlNodeType.Element, "blade", "")
                    bladenode.AppendChild(CreateSetting("address", sw.Value.address, doc))
                    bladenode.AppendChild(CreateSetting("guid", sw.Key._guid, doc))
                    bladenode.AppendChild(CreateSetting("name", sw.Key.name, doc))
                    bladeParent.AppendChild(bladenode)

                Next
            End If

            ' Every existing mailGroup is removed before the rebuild. If the mailGroups container
            ' is absent, this loop does nothing, but appending the first rebuilt group to Nothing
            ' throws and abandons the save, so the container must exist whenever mailGroups is
            ' non-empty.
            For i As Integer = 0 To mailGroupNodes.Count - 1
                mailgroupsparent.RemoveChild(mailGroupNodes(i))
            Next
            ' Groups are written in list order, each holding name and guid followed by a wrapper
            ' with one child per recipient.
            For i As Integer = 0 To mailGroups.Count - 1
                'Create a new node.
                Dim mailGroupNode As XmlElement = doc.CreateElement("mailGroup")

                mailGroupNode.AppendChild(CreateSetting("name", mailGroups(i).groupname, doc))
                mailGroupNode.AppendChild(CreateSetting("guid", mailGroups(i)._guid, doc))

                ' The wrapper element is written with the name addresss, and a group with no
                ' recipients still gets this element, empty.
                Dim addresses As XmlElement = doc.CreateElement("addresss")

                For x As Integer = 0 To mailGroups(i).address.Count - 1
                    Dim address As XmlElement = doc.CreateElement("address")

                    ' Each recipient stores its address plus the pre- and post-audio flags as
                    ' their ToString text.
                    address.AppendChild(CreateSetting("sendTo", mailGroups(i).address(x).address, doc))
                    address.AppendChild(CreateSetting("sendPreAudio", mailGroups(i).address(x).sendPre.ToString(), doc))
                    address.AppendChild(CreateSetting("sendPostAudio", mailGroups(i).address(x).sendPost.ToString(), doc))

                    addresses.AppendChild(address)
                Next
                mailGroupNode.AppendChild(addresses)

                mailgroupsparent.AppendChild(mailGroupNode)

            Next


            '------------------------------------------
            'delayunitnodes
            Dim delayUnitNodes As XmlNodeList = doc.SelectNodes("configuration/ProfanityDelay/DelayUnit")
            ' Delay units follow the same clear-then-rebuild rule: every DelayUnit is removed and
            ' one is appended per DelayUnits entry. The ProfanityDelay element must exist whenever
            ' any unit is present, for the same reason as mailGroups.
            Dim profanityDelayNode As XmlNode = doc.SelectSingleNode("configuration/ProfanityDelay")

            For i As Integer = 0 To delayUnitNodes.Count - 1
                profanityDelayNode.RemoveChild(delayUnitNodes(i))
            Next


            ' All container elements are created up front so the loops below can fill them. They
            ' are attached to the DelayUnit only after those loops, which fixes their order in the
            ' file.
            For XX = 0 To DelayUnits.Count - 1

                '<DelayUnit>
                Dim DelayUnitnode As XmlNode = doc.CreateNode(XmlNodeType.Element, "DelayUnit", "")

                Dim SettingsNode As XmlNode = doc.CreateNode(XmlNodeType.Element, "Settings", "")
                '<FillSchedule>
                Dim FillSchedule As XmlNode = doc.CreateNode(XmlNodeType.Element, "FillScheduler", "")
                Dim CensorSchedule As XmlNode = doc.CreateNode(XmlNodeType.Element, "CensorScheduler", "")


                Dim TcpDataControlPort As XmlNode = doc.CreateNode(XmlNodeType.Element, "TcpDataControlPort", "")

                Dim UdpDataControlPort As XmlNode = doc.CreateNode(XmlNodeType.Element, "UdpDataControlPort", "")

                Dim AxiaControlPorts As XmlNode = doc.CreateNode(XmlNodeType.Element, "axiaControlPorts", "")

                Dim AxiaStatusPorts As XmlNode = doc.CreateNode(XmlNodeType.Element, "axiaStatusPorts", "")

                Dim WheatstoneControlPorts As XmlNode = doc.CreateNode(XmlNodeType.Element, "wheatstoneControlPorts", "")

                Dim WheatstoneStatusPorts As XmlNode = doc.CreateNode(XmlNodeType.Element, "wheatstoneStatusPorts", "")


                ' The name and the three device IDs sit directly under DelayUnit, ahead of the
                ' Settings element.
                DelayUnitnode.AppendChild(CreateSetting("FriendlyName", DelayUnits(XX).DelayUnitName, doc))
                DelayUnitnode.AppendChild(CreateSetting("WaveinDeviceID", DelayUnits(XX).WaveInDeviceID, doc))
                DelayUnitnode.AppendChild(CreateSetting("WaveoutDeviceID", DelayUnits(XX).WaveOutDeviceID, doc))
                DelayUnitnode.AppendChild(CreateSetting("WavefillDeviceID", DelayUnits(XX).ExtWaveInDeviceID, doc))


                'Settings
                SettingsNode.AppendChild(CreateSetting("PlayerID", DelayUnits(XX).playerid, doc))
                ' asioDriverName is appended to DelayUnitnode, not SettingsNode. So despite its
                ' place in this block it sits beside the device IDs, before Settings, because
                ' Settings is attached later.
                DelayUnitnode.AppendChild(CreateSetting("asioDriverName", DelayUnits(XX).asioDriverName, doc))
                SettingsNode.AppendChild(CreateSetting("DelaySizeMS", DelayUnits(XX).DelaySize, doc))
                SettingsNode.AppendChild(CreateSetting("DumpSizeMS", DelayUnits(XX).DumpSize, doc))
                SettingsNode.AppendChild(CreateSetting("DelayOffsetMS", DelayUnits(XX).InternalDelayOffsetMS, doc))
                SettingsNode.AppendChild(CreateSetting("BuildAfterDump", DelayUnits(XX)._buildAfterDump, doc))
                SettingsNode.AppendChild(CreateSetting("dumpWriteWaitTime", DelayUnits(XX).DumpWriteWaitTime, doc))
                SettingsNode.AppendChild(CreateSetting("WaveWriterLocation", DelayUnits(XX)._WaveWriterLocation, doc))
                SettingsNode.AppendChild(CreateSetting("MinDb", DelayUnits(XX).MinDb, doc))
                SettingsNode.AppendChild(CreateSetting("MaxDb", DelayUnits(XX).MaxDb, doc))
                ' AppendLF is always written as the constant True, whatever the unit holds.
                SettingsNode.AppendChild(CreateSetting("AppendLF", "True", doc))
                SettingsNode.AppendChild(CreateSetting("fillDelayFillAudio", DelayUnits(XX).BuildMode.FillDelayFillAudio, doc))

                ' The mode sub-objects are reduced to the ToString text of their inner mode
                ' values, while the rates below are passed to CreateSetting as they are.
                SettingsNode.AppendChild(CreateSetting("BuildMode", DelayUnits(XX).BuildMode.BuildMode.ToString, doc))
                SettingsNode.AppendChild(CreateSetting("InsertMode", DelayUnits(XX).BuildMode.BuildInsertMode.ToString, doc))
                SettingsNode.AppendChild(CreateSetting("ExitMode", DelayUnits(XX).ExitMode.ExitMode.ToString, doc))
                SettingsNode.AppendChild(CreateSetting("BuildRate", DelayUnits(XX).BuildRate, doc))
                SettingsNode.AppendChild(CreateSetting("ExitRate", DelayUnits(XX).ExitRate, doc))

                SettingsNode.AppendChild(CreateSetting("wasapiLatencyMS", DelayUnits(XX).WasapiLatency, doc))

                ' waveOutputMode copies the global waveMode into every unit, so all units record
                ' the same output mode.
                SettingsNode.AppendChild(CreateSetting("waveOutputMode", waveMode.ToString, doc))

                SettingsNode.AppendChild(CreateSetting("defaultFillFile", DelayUnits(XX)._defaultfillfile, doc))
                SettingsNode.AppendChild(CreateSetting("defaultDumpCensorFile", DelayUnits(XX).DefaultCensorFile, doc))

                SettingsNode.AppendChild(CreateSetting("dumpMode", DelayUnits(XX).DumpMode.DumpMode.ToString, doc))
                SettingsNode.AppendChild(CreateSetting("buildAfterDumpMode", DelayUnits(XX).BuildAfterDumpNode.BuildAfterDumpMode.ToString, doc))

                SettingsNode.AppendChild(CreateSetting("emailGroup", DelayUnits(XX).EmailGroup, doc))

                SettingsNode.AppendChild(CreateSetting("advancedwaveOutLatency", DelayUnits(XX).advancedwaveOutLatency, doc))
                SettingsNode.AppendChild(CreateSetting("advancedwaveOutBuffers", DelayUnits(XX).advancedwaveOutBuffers, doc))

                SettingsNode.AppendChild(CreateSetting("censorfrequency", DelayUnits(XX)._censorFrequency, doc))
                SettingsNode.AppendChild(CreateSetting("censorAmplitude", DelayUnits(XX)._censorAmplitude, doc))
                SettingsNode.AppendChild(CreateSetting("preCensorOffsetTimeMS", DelayUnits(XX)._precensorOffSet, doc))
                ' postCensorOffset stores UsePostCensorOffset, which is separate from the offset
                ' length written as postCensorOffsetTimeMS.
                SettingsNode.AppendChild(CreateSetting("postCensorOffset", DelayUnits(XX).UsePostCensorOffset, doc))
                SettingsNode.AppendChild(CreateSetting("postCensorOffsetTimeMS", DelayUnits(XX).postcensordelayoffset, doc))
                SettingsNode.AppendChild(CreateSetting("postCensorMonitorDevice", DelayUnits(XX).CensorWaveOutDeviceID, doc))
                SettingsNode.AppendChild(CreateSetting("exitoverlaptimeMS", DelayUnits(XX).exitoverlaptimeMS, doc))
                SettingsNode.AppendChild(CreateSetting("rollOutMix", DelayUnits(XX).rolloutwaveout, doc))
                SettingsNode.AppendChild(CreateSetting("rollOutMonitorDevice", DelayUnits(XX).RollWaveOutDeviceID, doc))
                SettingsNode.AppendChild(CreateSetting("censorUnderfill", DelayUnits(XX)._precensorunderfill, doc))
                SettingsNode.AppendChild(CreateSetting("censorOverfill", DelayUnits(XX)._precensoroverfill, doc))


                ' Settings is attached now, after the five direct children above, so in the file
                ' it follows asioDriverName.
                DelayUnitnode.AppendChild(SettingsNode)

                ' Fill and censor schedules share one layout: one schedule element per entry with
                ' name, filename, daysofweek, starttime and endtime, kept in list order under
                ' FillScheduler or CensorScheduler. An empty list yields an empty scheduler
                ' element.
                For xx1 As Integer = 0 To DelayUnits(XX).FillSchedule.Count - 1

                    Dim scheduleNode As XmlNode = doc.CreateNode(XmlNodeType.Element, "schedule", "")
                    scheduleNode.AppendChild(CreateSetting("name", DelayUnits(XX).FillSchedule(xx1).name, doc))
                    scheduleNode.AppendChild(CreateSetting("filename", DelayUnits(XX).FillSchedule(xx1).filename, doc))
                    scheduleNode.AppendChild(CreateSetting("daysofweek", DelayUnits(XX).FillSchedule(xx1).DaysofWeek, doc))
                    scheduleNode.AppendChild(CreateSetting("starttime", DelayUnits(XX).FillSchedule(xx1).starttime, doc))
                    scheduleNode.AppendChild(CreateSetting("endtime", DelayUnits(XX).FillSchedule(xx1).endtime, doc))
                    FillSchedule.AppendChild(scheduleNode)

                Next

                For xx1 As Integer = 0 To DelayUnits(XX).CensorSchedule.Count - 1

                    Dim scheduleNode As XmlNode = doc.CreateNode(XmlNodeType.Element, "schedule", "")
                    scheduleNode.AppendChild(CreateSetting("name", DelayUnits(XX).CensorSchedule(xx1).name, doc))
                    scheduleNode.AppendChild(CreateSetting("filename", DelayUnits(XX).CensorSchedule(xx1).filename, doc))
                    scheduleNode.AppendChild(CreateSetting("daysofweek", DelayUnits(XX).CensorSchedule(xx1).DaysofWeek, doc))
                    scheduleNode.AppendChild(CreateSetting("starttime", DelayUnits(XX).CensorSchedule(xx1).starttime, doc))
                    scheduleNode.AppendChild(CreateSetting("endtime", DelayUnits(XX).CensorSchedule(xx1).endtime, doc))
                    CensorSchedule.AppendChild(scheduleNode)

                Next

                ' Each TCP data server port becomes its own port child, so a unit with ports 5000
                ' and 5001 gets two port elements under TcpDataControlPort.
                For xx1 As Integer = 0 To DelayUnits(XX)._tcpDataServerPort.Count - 1
                    TcpDataControlPort.AppendChild(CreateSetting("port", DelayUnits(XX)._tcpDataServerPort(xx1), doc))
                Next

                'add axia nodes controlports
                For xx1 As Integer = 0 To DelayUnits(XX).ControlPorts.Count - 1
                    Dim controlsettings As XmlNode = doc.CreateNode(XmlNodeType.Element, "controlPort", "")
                    controlsettings.AppendChild(CreateSetting("port", DelayUnits(XX).ControlPorts(xx1)._port, doc))
                    controlsettings.AppendChild(CreateSetting("snakeMode", DelayUnits(XX).ControlPorts(xx1).snakeMode, doc))


                    ' Pins are stored by enumeration member name through [Enum].GetName on
                    ' AxiaControl.ControlType rather than by number; GetName returns Nothing when
                    ' a value matches no defined member.
                    controlsettings.AppendChild(CreateSetting("pin1", [Enum].GetName(GetType(AxiaControl.ControlType), DelayUnits(XX).ControlPorts(xx1)._pin1), doc))
                    controlsettings.AppendChild(CreateSetting("pin2", [Enum].GetName(GetType(AxiaControl.ControlType), DelayUnits(XX).ControlPorts(xx1)._pin2), doc))
                    controlsettings.AppendChild(CreateSetting("pin3", [Enum].GetName(GetType(AxiaControl.ControlType), DelayUnits(XX).ControlPorts(xx1)._pin3), doc))
                    controlsettings.AppendChild(CreateSetting("pin4", [Enum].GetName(GetType(AxiaControl.ControlType), DelayUnits(XX).ControlPorts(xx1)._pin4), doc))
                    controlsettings.AppendChild(CreateSetting("pin5", [Enum].GetName(GetType(AxiaControl.ControlType), DelayUnits(XX).ControlPorts(xx1)._pin5), doc))

                    AxiaControlPorts.AppendChild(controlsettings)
                Next

                'add status nodes statusports
                For xx1 As Integer = 0 To DelayUnits(XX).StatusPorts.Count - 1
                    Dim statussettings As XmlNode = doc.CreateNode(XmlNodeType.Element, "statusPort", "")
                    statussettings.AppendChild(CreateSetting("port", DelayUnits(XX).StatusPorts(xx1)._port, doc))

                    ' Status pins are named from AxiaStatus.Status instead, so Axia control and
                    ' status ports differ mainly in which enumeration names their five pins.
                    statussettings.AppendChild(CreateSetting("pin1", [Enum].GetName(GetType(AxiaStatus.Status), DelayUnits(XX).StatusPorts(xx1)._pin1), doc))
                    statussettings.AppendChild(CreateSetting("pin2", [Enum].GetName(GetType(AxiaStatus.Status), DelayUnits(XX).StatusPorts(xx1)._pin2), doc))
                    statussettings.AppendChild(CreateSetting("pin3", [Enum].GetName(GetType(AxiaStatus.Status), DelayUnits(XX).StatusPorts(xx1)._pin3), doc))
                    statussettings.AppendChild(CreateSetting("pin4", [Enum].GetName(GetType(AxiaStatus.Status), DelayUnits(XX).StatusPorts(xx1)._pin4), doc))
                    statussettings.AppendChild(CreateSetting("pin5", [Enum].GetName(GetType(AxiaStatus.Status), DelayUnits(XX).StatusPorts(xx1)._pin5), doc))


                    AxiaStatusPorts.AppendChild(statussettings)
                Next

                'Add Wheatstone Status Ports
                For xx1 As Integer = 0 To DelayUnits(XX).WSStatusPorts.Count - 1
                    ' Wheatstone ports reuse the Axia enumerations, AxiaStatus.Status here and
                    ' AxiaControl.ControlType for control ports below. Each one also records the
                    ' server it belongs to and holds a single typed entry instead of five pins.
                    Dim statussettings As XmlNode = doc.CreateNode(XmlNodeType.Element, "statusPort", "")
                    statussettings.AppendChild(CreateSetting("port", DelayUnits(XX).WSStatusPorts(xx1)._port, doc))
                    statussettings.AppendChild(CreateSetting("server", DelayUnits(XX).WSStatusPorts(xx1).Server, doc))
                    statussettings.AppendChild(CreateSetting("status", [Enum].GetName(GetType(AxiaStatus.Status), DelayUnits(XX).WSStatusPorts(xx1).type), doc))

                    WheatstoneStatusPorts.AppendChild(statussettings)
                Next
                'Add Wheatstone Control Ports
                For xx1 As Integer = 0 To DelayUnits(XX).WSControlPorts.Count - 1
                    Dim controlsettings As XmlNode = doc.CreateNode(XmlNodeType.Element, "controlPort", "")
                    controlsettings.AppendChild(CreateSetting("port", DelayUnits(XX).WSControlPorts(xx1)._port, doc))
                    controlsettings.AppendChild(CreateSetting("server", DelayUnits(XX).WSControlPorts(xx1).Server, doc))
                    controlsettings.AppendChild(CreateSetting("control", [Enum].GetName(GetType(AxiaControl.ControlType), DelayUnits(XX).WSControlPorts(xx1).type), doc))

                    WheatstoneControlPorts.AppendChild(controlsettings)
                Next


                'add data ports
                Dim dataPortList As XmlNode = doc.CreateNode(XmlNodeType.Element, "dataPorts", "")
                ' Each data port records its receiver's type and port alongside its own id, name,
                ' control id and flags, then nests one txPort per sender in list order.
                For XY = 0 To DelayUnits(XX).dataPortList.Count - 1
                    Dim portNode As XmlNode = doc.CreateNode(XmlNodeType.Element, "port", "")
                    portNode.AppendChild(CreateSetting("datatype", DelayUnits(XX).dataPortList(XY).receiver.type, doc))
                    portNode.AppendChild(CreateSetting("id", DelayUnits(XX).dataPortList(XY).id, doc))
                    portNode.AppendChild(CreateSetting("name", DelayUnits(XX).dataPortList(XY).name, doc))
                    portNode.AppendChild(CreateSetting("receivePort", DelayUnits(XX).dataPortList(XY).receiver.port, doc))
                    portNode.AppendChild(CreateSetting("controlID", DelayUnits(XX).dataPortList(XY).controlid, doc))
                    portNode.AppendChild(CreateSetting("enable", DelayUnits(XX).dataPortList(XY).enabled, doc))
                    portNode.AppendChild(CreateSetting("loggingEnabled", DelayUnits(XX).dataPortList(XY).loggingEnabled, doc))

                    'udp, multicast, tcpclient
                    Dim txports As XmlNode = doc.CreateNode(XmlNodeType.Element, "txPorts", "")
                    For XZ = 0 To DelayUnits(XX).dataPortList(XY).senders.Count - 1
                        Dim txport As XmlNode = doc.CreateNode(XmlNodeType.Element, "txPort", "")
                        txport.AppendChild(CreateSetting("datatype", DelayUnits(XX).dataPortList(XY).senders(XZ).type, doc))
                        txport.AppendChild(CreateSetting("id", DelayUnits(XX).dataPortList(XY).senders(XZ).id, doc))
                        txport.AppendChild(CreateSetting("ctlid", DelayUnits(XX).dataPortList(XY).senders(XZ).ctlid, doc))
                        ' initMsg is passed through Helpers.asciiOctets2String, so the init
                        ' element receives that method's text result rather than the raw field.
                        txport.AppendChild(CreateSetting("init", Helpers.asciiOctets2String(DelayUnits(XX).dataPortList(XY).senders(XZ).initMsg), doc))
                        txport.AppendChild(CreateSetting("address", DelayUnits(XX).dataPortList(XY).senders(XZ).address, doc))
                        txport.AppendChild(CreateSetting("port", DelayUnits(XX).dataPortList(XY).senders(XZ).port, doc))
                        txport.AppendChild(CreateSetting("name", DelayUnits(XX).dataPortList(XY).senders(XZ).name, doc))
                        txport.AppendChild(CreateSetting("enabled", DelayUnits(XX).dataPortList(XY).senders(XZ).enabled, doc))
                        txport.AppendChild(CreateSetting("enabledlog", DelayUnits(XX).dataPortList(XY).senders(XZ).loggingEnabled, doc))

                        txports.AppendChild(txport)
                    Next
                    portNode.AppendChild(txports)

                    dataPortList.AppendChild(portNode)
                Next

                DelayUnitnode.AppendChild(dataPortList)

                ' The containers are attached in a fixed order: dataPorts, Wheatstone status and
                ' control, Axia status and control, TCP and UDP data ports, then the fill and
                ' censor schedules. Containers with no entries are still written as empty
                ' elements.
                DelayUnitnode.AppendChild(WheatstoneStatusPorts)
                DelayUnitnode.AppendChild(WheatstoneControlPorts)

                DelayUnitnode.AppendChild(AxiaStatusPorts)
                DelayUnitnode.AppendChild(AxiaControlPorts)

                DelayUnitnode.AppendChild(TcpDataControlPort)
                DelayUnitnode.AppendChild(UdpDataControlPort)

                DelayUnitnode.AppendChild(FillSchedule)
                DelayUnitnode.AppendChild(CensorSchedule)

                ' The finished unit is appended only after all of its children, and the loop runs
                ' by index, so units keep the order of DelayUnits.
                profanityDelayNode.AppendChild(DelayUnitnode)

            Next
            '---------------------------------------------------------
            doc.Save(My.Application.Info.DirectoryPath & "\Settings.xml")
        Catch ex As Exception
            ' Any failure from Load up to Save lands here. Edits made before the failure lived
            ' only in the in-memory document, so the file keeps its previous contents, and the
            ' caller learns of the failure only through this log entry.
            logger.Error("Settings not saved - " & ex.ToString())
        End Try

    End Sub

End Class
