Imports System.ComponentModel.Design.Serialization
Imports System.IO
Imports System.Management.Instrumentation
Imports System.Security.Cryptography.X509Certificates
Imports EmberLib.Glow.GlowLengthCounter
Imports HttpMultipartParser
Imports LiteDB
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports ProfanityDelayService.Helpers
Imports TreeksLicensingLibraryCore.core

Partial Public Class Http

#Region "JSON Setters"

    ''' <summary>
    ''' Builds the whole settings snapshot for the web UI and returns it as one JSON array string.
    ''' Each delay unit becomes its own {"DelayUnit":[...]} element, and single-property objects for
    ''' email, blades, audio devices, certificates, licence and service options follow it. Several
    ''' fields carry JSON text inside a string rather than nested objects, so the client has to
    ''' parse those fields a second time. The method also has side effects: it may create the fill
    ''' files folder, and it sorts each unit's port lists in place.
    ''' </summary>
    Private Function buildJsonArray_settings() As String
        Try
            ' Each element of root holds a single named property, so the client finds a setting by
            ' that property name inside an array element.
            Dim root As New JArray

            Dim wavein As New JArray
            Dim waveout As New JArray

            Dim emailGroupList As New JArray
            Dim WSBlades As New JArray
            Dim emailSettingsJson As New JArray

            ' The password is sent as Base64 of its ASCII bytes, so the client must decode it to
            ' read it. ASCII encoding turns any non-ASCII character into '?', and a Nothing
            ' password makes GetBytes throw, which the outer Catch rethrows.
            emailSettingsJson.Add(New JObject(
                 New JProperty("auth", EmailServerSettings.Server.auth),
                    New JProperty("mailfrom", EmailServerSettings.Server.mailfrom),
                    New JProperty("audioSend", EmailServerSettings.Server.sendAudio),
                    New JProperty("server", EmailServerSettings.Server.server),
                    New JProperty("serverport", EmailServerSettings.Server.port),
                    New JProperty("user", EmailServerSettings.Server.user),
                    New JProperty("password", Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(EmailServerSettings.Server.pass)))))


            ' The loop index only drives iteration; the group's own _guid is what goes out as ID.
            For e = 0 To EmailServerSettings.emailGroups.Count - 1
                emailGroupList.Add(New JObject(
                      New JProperty("ID", EmailServerSettings.emailGroups(e)._guid),
                      New JProperty("Name", EmailServerSettings.emailGroups(e).groupname)))
            Next

            ' Each blade pairs its server-group record (name, model, version, slio count) with a
            ' TCP connection. The connection supplies the address and a connected/disconnected
            ' status as it stands at the moment of this call.
            For Each kvp As KeyValuePair(Of WSServerGroup, TCPConnection) In service.wheatstoneblades
                WSBlades.Add(New JObject(
                      New JProperty("guid", kvp.Key._guid),
                      New JProperty("name", kvp.Key.name),
                      New JProperty("address", kvp.Value.address),
                      New JProperty("sliocount", kvp.Key.sliocount),
                      New JProperty("model", kvp.Key.model),
                      New JProperty("version", kvp.Key.version),
                      New JProperty("status", If(kvp.Value.IsConnected, "connected", "disconnected")))
                 )
            Next

            ' Both variables are typed Object, so the member accesses below are late-bound. The
            ' ASIO lists and the wave device lists only need Count, an indexer, FriendlyName and
            ' ID.
            Dim ins = Nothing
            Dim outs = Nothing

            ' In ASIO mode the device lists come from the active ASIO output. If no ASIO output
            ' exists yet, ins and outs stay Nothing and the wavein and waveout arrays are sent
            ' empty.
            If service.waveMode = DelayUnit.WaveOutputMode.ASIO Then
                If service._asioout IsNot Nothing Then
                    ins = service._asioout.GetInputs()
                    outs = service._asioout.GetOutputs()
                End If
            Else
                ins = GetWaveInDevices()
                outs = GetWaveOutDevices()
            End If

            If ins IsNot Nothing Then
                ' ID here is the position in the enumerated list, not a device identifier; the
                ' device's own ID travels as GUID. An index only makes sense against the same
                ' enumeration order.
                For i = 0 To ins.Count - 1
                    wavein.Add(New JObject(
                               New JProperty("ID", i),
                               New JProperty("Name", ins(i).FriendlyName),
                               New JProperty("GUID", ins(i).ID))
                    )
                Next
            End If


            If outs IsNot Nothing Then
                For i = 0 To outs.Count - 1
                    waveout.Add(New JObject(
                                New JProperty("ID", i),
                                New JProperty("Name", outs(i).FriendlyName),
                                New JProperty("GUID", outs(i).ID))
                        )
                Next
            End If

            ' Get the current application directory
            Dim appDirectory As String = AppDomain.CurrentDomain.BaseDirectory

            ' Append the fill files folder to the application directory
            Dim folderPath As String = appDirectory & "\fillfiles"

            ' Creating the folder first stops GetFiles below from throwing on a fresh install. A
            ' failure here is only logged, so GetFiles would then throw and the whole method would
            ' rethrow.
            Try
                ' Check if the folder already exists
                If Not Directory.Exists(folderPath) Then
                    ' Create the new directory
                    Directory.CreateDirectory(folderPath)
                    Console.WriteLine("Folder created successfully.")
                End If
            Catch ex As Exception
                Console.WriteLine("An error occurred: " & ex.Message)
            End Try


            Dim fillfiles As New JArray
            ' Every file in the folder is passed to GetWavFileDuration, whatever its extension.
            ' Length is the total seconds turned into a string in the current culture, e.g. 90.5
            ' seconds gives "90.5", or "90,5" under a comma-decimal culture.
            Dim _files() As String = System.IO.Directory.GetFiles(System.AppDomain.CurrentDomain.BaseDirectory & "\fillfiles")
            For i As Integer = 0 To _files.Count - 1
                Dim wavInfo = GetWavFileDuration(_files(i))
                fillfiles.Add(New JObject(
                              New JProperty("ID", i),
                              New JProperty("Name", Path.GetFileName(_files(i))),
                              New JProperty("Length", wavInfo.length.TotalSeconds.ToString),
                              New JProperty("SampleRate", wavInfo.samplerate))
                             )
            Next

            ' Each unit gets a one-element unitJson array holding its settings object. That array
            ' is wrapped as {"DelayUnit":[...]}, so root starts with one such element per unit, in
            ' DelayUnits order.
            For i2 = 0 To DelayUnits.Count - 1
                Dim unitJson As New JArray
                Dim tcpcontrolports As New JArray
                Dim tcpdataports As New JArray
                Dim customdataports As New JArray


                ' Add fill schedule entries to the JSON array
                Dim fillscheduleJSON As New JArray
                ' ID is the entry's position in FillSchedule, so it shifts when earlier entries
                ' are removed; guid is sent alongside it for each entry.
                For i3 = 0 To DelayUnits(i2).FillSchedule.Count - 1
                    fillscheduleJSON.Add(New JObject(
                                         New JProperty("ID", i3),
                                         New JProperty("Name", DelayUnits(i2).FillSchedule(i3).name),
                                         New JProperty("Filename", DelayUnits(i2).FillSchedule(i3).filename),
                                         New JProperty("DaysOfWeek", DelayUnits(i2).FillSchedule(i3).DaysofWeek),
                                         New JProperty("StartTime", DelayUnits(i2).FillSchedule(i3).starttime),
                                         New JProperty("EndTime", DelayUnits(i2).FillSchedule(i3).endtime),
                                         New JProperty("guid", DelayUnits(i2).FillSchedule(i3).guid)
                                        ))
                Next

                ' Add censor schedule entries to the JSON array
                Dim censorscheduleJSON As New JArray
                ' Censor schedule entries go out with the same seven fields as fill schedule
                ' entries.
                For i4 = 0 To DelayUnits(i2).CensorSchedule.Count - 1
                    censorscheduleJSON.Add(New JObject(
                                           New JProperty("ID", i4),
                                           New JProperty("Name", DelayUnits(i2).CensorSchedule(i4).name),
                                           New JProperty("Filename", DelayUnits(i2).CensorSchedule(i4).filename),
                                           New JProperty("DaysOfWeek", DelayUnits(i2).CensorSchedule(i4).DaysofWeek),
                                           New JProperty("StartTime", DelayUnits(i2).CensorSchedule(i4).starttime),
                                           New JProperty("EndTime", DelayUnits(i2).CensorSchedule(i4).endtime),
                                           New JProperty("guid", DelayUnits(i2).CensorSchedule(i4).guid)
                                          ))
                Next


                ' Only the port number of each listening data port is written out.
                Dim TcpListeningPorts = DelayUnits(i2).GetTcpDataPorts()

                For i3 = 0 To TcpListeningPorts.Count - 1
                    ' Add the port settings to the JSON array
                    tcpdataports.Add(New JObject(
                                    New JProperty("port", TcpListeningPorts(i3).port)
                                    ))

                Next


                ' Sort reorders the unit's own dataPortList, not a copy, so the ascending
                ' controlid order remains after this call. List.Sort is not stable, so entries
                ' with equal controlid may swap places.
                DelayUnits(i2).dataPortList.Sort(
                Function(z, y)
                    Return z.controlid.CompareTo(y.controlid)
                End Function)


                ' The address field joins the names of enabled senders only, separated by ", ".
                ' For example, senders A (enabled), B (disabled) and C (enabled) give "A, C"; with
                ' no enabled sender it is "".
                For i7 = 0 To DelayUnits(i2).dataPortList.Count - 1
                    Dim senderNames As String = ""
                    For i3 = 0 To DelayUnits(i2).dataPortList(i7).senders.Count - 1
                        If DelayUnits(i2).dataPortList(i7).senders(i3).enabled Then
                            If senderNames <> "" Then senderNames += ", "
                            senderNames += DelayUnits(i2).dataPortList(i7).senders(i3).name
                        End If
                    Next

                    customdataports.Add(New JObject(
                                      New JProperty("id", DelayUnits(i2).dataPortList(i7).id),
                                      New JProperty("controlid", DelayUnits(i2).dataPortList(i7).controlid),
                                      New JProperty("enable", DelayUnits(i2).dataPortList(i7).enabled),
                                      New JProperty("name", DelayUnits(i2).dataPortList(i7).name),
                                      New JProperty("port", DelayUnits(i2).dataPortList(i7).port),
                                      New JProperty("datatype", DelayUnits(i2).dataPortList(i7).dataTypeString),
                                      New JProperty("loggingEnabled", DelayUnits(i2).dataPortList(i7).loggingEnabled),
                                      New JProperty("address", senderNames)))
                Next



                ' These four lists are sorted in place by Port so their serialized JSON below
                ' lists ports in ascending order. Like the sort above, this changes the unit's
                ' stored lists.
                DelayUnits(i2).WSControlPorts.Sort(
                Function(z, y)
                    Return z.Port.CompareTo(y.Port)
                End Function)

                DelayUnits(i2).WSStatusPorts.Sort(
                Function(z, y)
                    Return z.Port.CompareTo(y.Port)
                End Function)

                DelayUnits(i2).ControlPorts.Sort(
                Function(z, y)
                    Return z.Port.CompareTo(y.Port)
                End Function)

                DelayUnits(i2).StatusPorts.Sort(
                Function(z, y)
                    Return z.Port.CompareTo(y.Port)
                End Function)

                ' Mode enums go out by name through ToString, while the Axia and WS port lists are
                ' serialized by JsonConvert into strings. FillFiles is repeated in every unit and
                ' again at root level. DefaultCensorFile is read from DelayUnit itself rather than
                ' from the unit instance, so every unit shows the same value.
                unitJson.Add(New JObject(
                       New JProperty("waveinselected", DelayUnits(i2)._waveinDeviceString),
                       New JProperty("waveoutselected", DelayUnits(i2)._waveoutDeviceString),
                       New JProperty("waveinexternal", DelayUnits(i2)._ExtwaveinDeviceString),
                       New JProperty("buildmode", DelayUnits(i2).BuildMode.BuildMode.ToString),
                       New JProperty("filldelayfill", DelayUnits(i2).BuildMode.FillDelayFillAudio),
                       New JProperty("insertmode", DelayUnits(i2).BuildMode.BuildInsertMode.ToString),
                       New JProperty("exitmode", DelayUnits(i2).ExitMode.ExitMode.ToString),
                       New JProperty("dumpmode", DelayUnits(i2).DumpMode.DumpMode.ToString),
                       New JProperty("buildafterdumpmode", DelayUnits(i2).BuildAfterDumpNode.BuildAfterDumpMode.ToString),
                       New JProperty("delaysize", DelayUnits(i2).DelaySize),
                       New JProperty("dumpsize", DelayUnits(i2).DumpSize),
                       New JProperty("usecensoroffset", DelayUnits(i2).UsePostCensorOffset),
                       New JProperty("userolloutdevice", DelayUnits(i2).rolloutwaveout),
                       New JProperty("censoramplitude", DelayUnits(i2)._censorAmplitude),
                       New JProperty("postcensoroffsettimems", DelayUnits(i2).postcensordelayoffset),
                       New JProperty("censorwaveoutdevice", DelayUnits(i2)._censorwaveoutDeviceString),
                       New JProperty("rolloutwaveoutdevice", DelayUnits(i2)._rolloutwaveoutDeviceString),
                       New JProperty("precensoroffsettimems", DelayUnits(i2)._precensorOffSet),
                       New JProperty("buildafterdump", DelayUnits(i2)._buildAfterDump),
                       New JProperty("buildrate", DelayUnits(i2).BuildRate),
                       New JProperty("exitrate", DelayUnits(i2).ExitRate),
                       New JProperty("playerid", DelayUnits(i2).playerid),
                       New JProperty("tcpcontrolports", tcpcontrolports),
                       New JProperty("tcpdataports", tcpdataports),
                       New JProperty("tcpclientdataports", customdataports),
                       New JProperty("delayunitname", DelayUnits(i2).DelayUnitName),
                       New JProperty("guid", DelayUnits(i2).DelayUnitGuid.ToString),
                       New JProperty("fillschedule", fillscheduleJSON),
                       New JProperty("censorschedule", censorscheduleJSON),
                       New JProperty("FillFiles", fillfiles),
                       New JProperty("emailGroup", DelayUnits(i2).EmailGroup),
                       New JProperty("DefaultFillFile", DelayUnits(i2)._defaultfillfile),
                       New JProperty("axiaControlPorts", JsonConvert.SerializeObject(DelayUnits(i2).ControlPorts)),
                       New JProperty("axiaStatusPorts", JsonConvert.SerializeObject(DelayUnits(i2).StatusPorts)),
                       New JProperty("wsControlPorts", JsonConvert.SerializeObject(DelayUnits(i2).WSControlPorts)),
                       New JProperty("wsStatusPorts", JsonConvert.SerializeObject(DelayUnits(i2).WSStatusPorts)),
                       New JProperty("rolloutoffset", DelayUnits(i2).exitoverlaptimeMS),
                       New JProperty("censorfrequency", DelayUnits(i2).censorFrequency),
                       New JProperty("DefaultCensorFile", DelayUnit._defaultcensorfile),
                       New JProperty("censorunderfill", DelayUnits(i2)._precensorunderfill),
                       New JProperty("censoroverfill", DelayUnits(i2)._precensoroverfill)
                       ))

                root.Add(New JObject(
                         New JProperty("DelayUnit", unitJson)
                     ))

            Next

            ' EnsureIndex creates the Filename index only if it does not exist yet. FindAll is
            ' enumerated by SerializeObject, so sslCerts ends up as an indented JSON string, not a
            ' nested array.
            Dim Certificates = db.GetCollection(Of sslcertificates)("sslcertificates")
            Certificates.EnsureIndex(Function(x) x.Filename)
            Dim results As IEnumerable(Of sslcertificates) = Certificates.FindAll
            Dim certificatesJson As String = JsonConvert.SerializeObject(results, Formatting.Indented)

            root.Add(New JObject(
                     New JProperty("emailGroups", If(emailGroupList Is Nothing, "", emailGroupList))
                 ))
            root.Add(New JObject(
                     New JProperty("sslCerts", certificatesJson)
                 ))
            root.Add(New JObject(
                     New JProperty("WSblades", If(WSBlades Is Nothing, "", WSBlades))
                 ))
            root.Add(New JObject(
                     New JProperty("emailSettings", If(emailSettingsJson Is Nothing, "", emailSettingsJson))
                 ))
            root.Add(New JObject(
                     New JProperty("audioMode", service.waveMode)
                 ))
            root.Add(New JObject(
                     New JProperty("wavein", If(wavein Is Nothing, "", wavein))
                 ))
            root.Add(New JObject(
                     New JProperty("waveout", If(waveout Is Nothing, "", waveout))
                 ))
            root.Add(New JObject(
                     New JProperty("webSocketPort", port)
                 ))
            ' The licence object is serialized to a JSON string when one is loaded; otherwise the
            ' field is an empty string.
            root.Add(New JObject(
                 New JProperty("licence", If(EPLicence.tlli.MyLicense IsNot Nothing, JsonConvert.SerializeObject(EPLicence.tlli.MyLicense).ToString, ""))
             ))

            ' This JSON is built by string concatenation, and every value is quoted. VB converts
            ' Booleans to "True"/"False", so the client sees text like
            ' {"isExpired":"False","daysremaining":"12","isEnabled":"True"} and must compare
            ' strings, not JSON booleans.
            root.Add(New JObject(
                 New JProperty("graceperiod", "{""isExpired"":""" & EPLicence.isGracePeriodExpired & """,""daysremaining"":""" & EPLicence.GetRemainingPeriod & """,""isEnabled"":""" & EPLicence.isGracePeriodEnabled & """}")
             ))

            ' Sends every member name of the control-type enum as a JSON string array wrapped in a
            ' string. The following StatusTypes entry does the same for the status enum.
            root.Add(New JObject(
                     New JProperty("ControlTypes", JsonConvert.SerializeObject([Enum].GetNames(GetType(AxiaControl.ControlType))))
                 ))

            root.Add(New JObject(
                     New JProperty("StatusTypes", JsonConvert.SerializeObject([Enum].GetNames(GetType(AxiaStatus.Status))))
                 ))

            root.Add(New JObject(
                     New JProperty("FillFiles", If(fillfiles Is Nothing, "", fillfiles))
                 ))

            ' The port also appears above as webSocketPort, a raw value under a differently cased
            ' key. Here it is quoted together with useSSL, which becomes "True" or "False".
            root.Add(New JObject(
                     New JProperty("WebsocketPort", "{""port"":""" & port & """,""useSSL"":""" & useSsl & """}")
                 ))
            ' All three syslog values are quoted as strings, including the port and the Boolean
            ' enabled flag.
            root.Add(New JObject(
                     New JProperty("syslog", "{""port"":""" & service.syslogPort & """,""syslogEnabled"":""" & service.syslogEnabled & """,""server"":""" & service.syslogServer & """}")
                 ))
            ' This is the executing assembly's four-part version, major.minor.build.revision.
            root.Add(New JObject(
                     New JProperty("fileVersion", System.Reflection.Assembly.GetExecutingAssembly.GetName().Version.ToString)
                 ))

            root.Add(New JObject(
                     New JProperty("sortingOptions", service.sortingoptions)
                 ))
            root.Add(New JObject(
                     New JProperty("logPurge", service.keepsLogsForDays)
                 ))
            root.Add(New JObject(
                     New JProperty("defaultEncodingRate", service.defaultEncodingRate)
                 ))
            root.Add(New JObject(
                     New JProperty("dumpFilePurge", service.keepsDumpFilesForDays)
                 ))
            ' connectedclients is left unquoted, so inside this nested JSON it is a number, unlike
            ' port and guid.
            root.Add(New JObject(
                     New JProperty("bdsControl", "{""port"":""" & service.controlServer.port & """, ""guid"":""" & "4a4afd61-c991-4beb-a18c-c6fdec3117f0" & """,""connectedclients"":" & service.controlServer.ListenerCount & "}")
                 ))
            root.Add(New JObject(
                     New JProperty("cssTheme", cssTheme)
                 ))
            root.Add(New JObject(
                     New JProperty("axiagpio", If(service.AxiaGpioObj IsNot Nothing, JsonConvert.SerializeObject(service.AxiaGpioObj), ""))
                 ))
            ' With an Ember+ instance, connectedclients is the unquoted client count. Without one,
            ' the else branch sends the quoted string "0", so the client must accept both a number
            ' and a string for this field.
            If service.emberplus IsNot Nothing Then
                root.Add(New JObject(
                     New JProperty("emberplus", "{""enabled"":""" & service.useEmberPlus & """, ""guid"":""" & "4a4afd61-c991-4beb-a18c-c6fdec3117f0" & """,""connectedclients"":" & service.emberplus.ClientList.Count & "}")
                 ))
            Else
                root.Add(New JObject(
                     New JProperty("emberplus", "{""enabled"":""" & service.useEmberPlus & """, ""guid"":""4a4afd61-c991-4beb-a18c-c6fdec3117f0"",""connectedclients"":""0""}")
                 ))
            End If

            ' JToken.ToString with no arguments writes indented JSON.
            Return root.ToString

        Catch ex As Exception
            ' Throw without an argument rethrows with the original stack trace, so callers get no
            ' partial JSON when any step fails.
            Throw
        End Try
    End Function

#End Region

End Class
