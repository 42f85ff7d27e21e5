' Loads the service's configuration from Settings.xml in the application folder, applies it, and
' starts or restarts the parts that depend on it. LoadSettings runs once at startup with reload
' False. That run wires the daily log-purge and licence timers, the 30-second heartbeat, the
' licence object and the background threads. Later calls with reload True only re-read global
' values and rebuild the delay units. CreateSettings writes a default file, ReloadPlayer and
' ReloadAllPlayersThreadSafe rebuild one or every unit from that file, and CheckLicenceThreaded
' and CheckLogPurge run from the timers. State is shared through the class fields, chiefly
' DelayUnits, _asioout, http and EPLicence, which these methods replace in place.
Imports System.DirectoryServices.ActiveDirectory
Imports System.IO
Imports System.Management
Imports System.Net.HttpListener
Imports System.Net.Security
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceProcess
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports LiteDB
Imports log4net
Imports lxsoftware
Imports Microsoft.VisualBasic.ApplicationServices

Partial Public Class ProfanityDelay

    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Thread fields hold the background workers started by LoadSettings, SendMail, CheckLicence
    ''' and ReloadWebServer; each is overwritten on the next start, so only the latest thread stays
    ''' referenced.
    ''' </summary>
    Public AxiaGPIOThread As Thread
    Public WSThread As Thread
    Public emberplusthread As Thread
    Public mailSend As Thread
    Public LicenceCheck As Thread
    ''' <summary>
    ''' Both timers get a one-day interval and their Elapsed handlers during the first LoadSettings
    ''' run, so they must already exist by then.
    ''' </summary>
    Public licencetimer As Timers.Timer
    Public logpurge As Timers.Timer
    Public HTTPThread As Thread

    Public webTheme As Integer

    Public LameList As List(Of PlayerLameClass)

    ''' <summary>
    ''' Passed unchanged to every licensing constructor, both for the shared tlli and for each
    ''' temporary object in CheckLicenceThreaded.
    ''' </summary>
    Private bytInitChunk As Byte()

    ''' <summary>
    ''' Retention ages in days used by CheckLogPurge; they keep their previous values when
    ''' Settings.xml lacks the matching node.
    ''' </summary>
    Public keepsLogsForDays As Integer
    Public keepsDumpFilesForDays As Integer
    Public defaultEncodingRate As Integer


    ''' <summary>
    ''' Handed to ccAsioOut whenever ASIO output is built in LoadSettings.
    ''' </summary>
    Public AsioClear As Queue(Of AsioClearObject)
    Public tlli As TreeksLicensingLibraryCore.TLLInterface.TLLInterface
    Public PlayerCount As Integer
    ''' <summary>
    ''' Counts licence checks in a row that could not reach the licensing server. Expired,
    ''' trial-expired and valid outcomes reset it, and once it passes 30 the licence is marked
    ''' invalid.
    ''' </summary>
    Public licencConnectFail As Integer
    Public useEmberPlus As Boolean
    Public emberplus As GlowListener
    Public useSSL As Boolean
    Public sslCertPath As String
    ''' <summary>
    ''' Set by StartHttp from TryLoadCert; Nothing forces SSL off.
    ''' </summary>
    Dim sslcert As X509Certificate2
    Public sslCertPass As String
    Public _asioout As ccAsioOut
    Public syslogServer As String
    Public syslogPort As String


    ''' <summary>
    ''' Writes a fresh Settings.xml of defaults, replacing any file already there. The empty
    ''' ProfanityDelay element is the container for the DelayUnit nodes that LoadSettings and
    ''' ReloadPlayer read. The globalSettings names match the XPaths LoadSettings reads, such as
    ''' keepsLogsForDays, so renaming one here needs the same change there.
    ''' </summary>
    Public Sub CreateSettings()

        Dim xmldoc As New XmlDocument
        xmldoc.CreateXmlDeclaration("1.0", "UTF-8", "")

        Dim root As XmlNode = xmldoc.CreateNode("element", "configuration", "")
        xmldoc.AppendChild(root)

        root.AppendChild(CreateSetting("ProfanityDelay", "", xmldoc))
        Dim globalconfig As XmlNode = xmldoc.CreateNode("element", "globalSettings", "")
        globalconfig.AppendChild(CreateSetting("webPort", "81", xmldoc))
        globalconfig.AppendChild(CreateSetting("webTheme", "0", xmldoc))
        globalconfig.AppendChild(CreateSetting("websocketPort", "8090", xmldoc))

        globalconfig.AppendChild(CreateSetting("tcpControl", "5002", xmldoc))

        globalconfig.AppendChild(CreateSetting("mailServer", "127.0.0.1", xmldoc))
        globalconfig.AppendChild(CreateSetting("mailPort", "25", xmldoc))
        globalconfig.AppendChild(CreateSetting("mailAuth", "false", xmldoc))
        globalconfig.AppendChild(CreateSetting("mailUser", "user", xmldoc))
        globalconfig.AppendChild(CreateSetting("mailPass", "password", xmldoc))
        globalconfig.AppendChild(CreateSetting("mailFrom", "", xmldoc))
        globalconfig.AppendChild(CreateSetting("mailAudioSend", "false", xmldoc))

        globalconfig.AppendChild(CreateSetting("password", "XDSM+8wUrvtsJL6WH8J7GBJqrwmwoNtG", xmldoc))
        globalconfig.AppendChild(CreateSetting("mailGroups", "", xmldoc))

        globalconfig.AppendChild(CreateSetting("wheatstoneBlade", "", xmldoc))
        globalconfig.AppendChild(CreateSetting("censorOffsetms", "700", xmldoc))
        globalconfig.AppendChild(CreateSetting("censorFrequency", "700", xmldoc))
        globalconfig.AppendChild(CreateSetting("censorAmplitude", "0.5", xmldoc))
        globalconfig.AppendChild(CreateSetting("sortingMode", "0", xmldoc))
        globalconfig.AppendChild(CreateSetting("keepsLogsForDays", "14", xmldoc))
        globalconfig.AppendChild(CreateSetting("keepsDumpFilesForDays", "90", xmldoc))
        globalconfig.AppendChild(CreateSetting("defaultEncodingRate", "128", xmldoc))

        globalconfig.AppendChild(CreateSetting("useEmberPlus", "false", xmldoc))
        globalconfig.AppendChild(CreateSetting("useAxia", "false", xmldoc))
        globalconfig.AppendChild(CreateSetting("useSSL", "false", xmldoc))

        globalconfig.AppendChild(CreateSetting("sslCertPath", "", xmldoc))
        globalconfig.AppendChild(CreateSetting("sslCertPass", "", xmldoc))
        globalconfig.AppendChild(CreateSetting("waveMode", "ASIO", xmldoc))

        globalconfig.AppendChild(CreateSetting("syslogEnabled", "false", xmldoc))
        globalconfig.AppendChild(CreateSetting("syslogRemoteAddress", "127.0.0.1", xmldoc))
        globalconfig.AppendChild(CreateSetting("syslogRemotePort", "514", xmldoc))

        root.AppendChild(globalconfig)
        xmldoc.Save(My.Application.Info.DirectoryPath + "\Settings.xml")

    End Sub

    ''' <summary>
    ''' Builds a detached element holding the given text; the caller appends it. All values are
    ''' stored as strings, and LoadSettings converts them back, so "false" becomes a Boolean and
    ''' "14" an Integer.
    ''' </summary>
    Public Function CreateSetting(elementname As String, innertext As String, doc As XmlDocument) As XmlElement
        Dim elem As XmlElement = doc.CreateElement(elementname)
        elem.InnerText = innertext

        Return elem
    End Function

    ''' <summary>
    ''' Runs on HTTPThread. The certificate is loaded first because it decides useSSL, which goes
    ''' into the Http constructor along with the database, theme and licence. The three handlers let
    ''' web requests save settings and add or delete players.
    ''' </summary>
    Public Sub StartHttp()
        sslcert = TryLoadCert()

        ' With no certificate, SSL is forced off. When SSL was on, no certificate loaded, so every
        ' stored certificate is marked inactive and none shows as active in use.
        If sslcert Is Nothing Then
            Dim col = db.GetCollection(Of sslcertificates)("sslcertificates")
            col.EnsureIndex(Function(x) x._guid)

            For Each xssl As sslcertificates In col.FindAll
                If Not useSSL Then Exit For
                xssl.isActive = False
                col.Update(xssl)
            Next
            useSSL = False

        Else
            useSSL = True
        End If

        http = New Http(DelayUnits, logger, WebPort, LameList, mailsettings, Me, AxiaGpioObj, useSSL, sslcert) With {
            .db = db,
            .websocketport = WebSocketPort,
            .EPLicence = EPLicence,
            .cssTheme = webTheme
        }

        AddHandler http.SaveSettings, AddressOf SaveSettings
        AddHandler http.AddNewPlayer, AddressOf AddNewPlayer
        AddHandler http.DeletePlayer, AddressOf DeletePlayer
    End Sub

    ''' <summary>
    ''' Rebuilds one delay unit from disk, looked up by its Guid. The unit's player id finds its
    ''' DelayUnit node through Settings/PlayerID, and only an exact single match continues. An
    ''' unknown Guid, a missing node or duplicate ids therefore return False and leave the running
    ''' unit untouched. No return type is declared, so True or False comes back as Object.
    ''' </summary>
    Public Function ReloadPlayer(guid As String)
        Dim unit As DelayUnit = DelayUnits.Find(Function(x) x.Guid = guid)
        If unit IsNot Nothing Then

            Dim id As Integer = unit.playerid
            Dim xmldoc As New XmlDocument
            xmldoc.Load(My.Application.Info.DirectoryPath + "\Settings.xml")
            Dim NodeList As XmlNodeList = xmldoc.SelectNodes("//DelayUnit[Settings/PlayerID='" & id & "']")
            If NodeList.Count = 1 Then
                Dim jArr As New Newtonsoft.Json.Linq.JArray
                ' The inner JSON travels as the string value of msg, not as a nested object. For
                ' Guid abc the payload is, apart from indentation, [{"msg":"{\"guid\":\"abc\",
                ' \"status\":\"reload\"}"}].
                jArr.Add(New Newtonsoft.Json.Linq.JObject(New Newtonsoft.Json.Linq.JProperty("msg", "{""guid"":""" + guid + """, ""status"":""reload""}")))
                If http IsNot Nothing Then http.BroadcastMessage(jArr.ToString())
                unit.StopDelayUnit()
                DelayUnits.Remove(unit)
                ' Index 0 is used because NodeList holds only the matched node; ASIO output then
                ' re-reads the unit list so it picks up the replacement.
                LoadPlayerSettings(NodeList, xmldoc, 0)
                If _asioout IsNot Nothing Then _asioout.LoadDelayUnits()
                Return True
            End If
        End If
        Return False
    End Function

    Public Sub ReloadWebSocket()

    End Sub

    ''' <summary>
    ''' Stops the web server and runs StartHttp on a new thread, which reloads the certificate and
    ''' rebuilds http. The Catch also starts a new thread, so a failure during teardown, such as
    ''' http being Nothing, still ends with a server thread running.
    ''' </summary>
    Public Sub ReloadWebServer()

        Try

            http.Stop()
            HTTPThread.Abort()
            HTTPThread = Nothing
            http = Nothing

            HTTPThread = New Thread(AddressOf Me.StartHttp)
            HTTPThread.Start()
        Catch ex As Exception
            HTTPThread = New Thread(AddressOf Me.StartHttp)
            HTTPThread.Start()
        End Try

    End Sub


    ''' <summary>
    ''' Entry point that forwards to ReloadAllPlayersThreadSafe with this service as sender.
    ''' </summary>
    Public Sub ReloadAllPlayers(e As EventArgs)

        ReloadAllPlayersThreadSafe(Me, e)

    End Sub

    ''' <summary>
    ''' Stops and clears every unit while holding a lock on DelayUnits, so other code locking the
    ''' list never sees it half-cleared. It then halts ASIO output and reloads from disk on a new
    ''' STA thread. With reload True, LoadSettings skips timers, licensing and server threads, so
    ''' only global values and units are rebuilt. This method returns before the reload finishes.
    ''' </summary>
    Public Function ReloadAllPlayersThreadSafe(sender As Object, e As EventArgs)


        SyncLock DelayUnits
            For i As Integer = 0 To DelayUnits.Count - 1
                DelayUnits(i).StopDelayUnit()
            Next
            DelayUnits.Clear()

        End SyncLock
        If _asioout IsNot Nothing Then
            _asioout.StopAsio()
        End If

        DelayUnitThread = Nothing
        DelayUnitThread = New Thread(AddressOf LoadSettings)
        DelayUnitThread.SetApartmentState(ApartmentState.STA)
        ' The same DelayUnits list is passed in, so LoadSettings hands this now-empty list to a
        ' new ccAsioOut and refills it.
        DelayUnitThread.Start(New ReloadSettings With {.delayunits = DelayUnits, .reload = True})
        Return True
    End Function

    ''' <summary>
    ''' Sends a line on the GPIO connection, adding CRLF unless the UTF-8 bytes already end in 13
    ''' then 10. For example, "GPO 1" goes out with CRLF appended, while text already ending in CRLF
    ''' is sent as is. Nothing is sent when the text is empty or there is no connection.
    ''' </summary>
    Public Sub UpdateAxia(msg As String)
        If msg <> "" And axiaConnection IsNot Nothing Then
            Dim bytes As Byte() = System.Text.UTF8Encoding.UTF8.GetBytes(msg)
            If bytes(bytes.Length - 2) = 13 AndAlso bytes(bytes.Length - 1) = 10 Then
                axiaConnection.SendData(msg)
            Else
                axiaConnection.SendData(msg & vbCrLf)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sends msg only to the connection whose group _guid equals server, stopping at the first
    ''' match; an unknown id sends nothing.
    ''' </summary>
    Public Sub UpdateWS(msg As String, server As String)
        For Each item As KeyValuePair(Of WSServerGroup, TCPConnection) In wheatstoneblades
            If item.Key._guid = server Then
                item.Value.SendData(msg)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Elapsed handler of licencetimer. The timer is stopped while the check thread is created and
    ''' then restarted at once. Because the thread runs on its own, the restart does not wait for
    ''' the check to finish.
    ''' </summary>
    Public Sub CheckLicence()

        licencetimer.Stop()
        LicenceCheck = New Thread(AddressOf Me.CheckLicenceThreaded)
        LicenceCheck.Start()
        licencetimer.Start()

    End Sub

    ''' <summary>
    ''' Re-activates the licence through a fresh licensing object and maps the returned status text
    ''' onto EPLicence.isValid. A demo licence is re-activated as a trial under the owner name; any
    ''' other licence uses its serial number. Matching is by exact string, so any message not listed
    ''' falls through to the valid branch.
    ''' </summary>
    Public Sub CheckLicenceThreaded()

        Dim xmldoc As New XmlDocument
        xmldoc.Load(My.Application.Info.DirectoryPath + "\Settings.xml")
        Dim templicence As New TreeksLicensingLibraryCore.TLLInterface.TLLInterface(bytInitChunk, "YOUR_LICENSING_KEY")

        LoadUseVMwareOnly(xmldoc, templicence)


        If templicence.MyLicense IsNot Nothing Then

            Dim status As String = ""
            If templicence.MyLicense.IsDemo Then
                status = templicence.ActivateTrial(tlli.MyLicense.OwnerName)

            Else
                status = templicence.ActivateSerial(tlli.MyLicense.SerialNumber)

            End If
            logger.Info(status)

            ' A revoked licence is marked invalid without resetting the connection-failure count.
            If status.Equals("Your license has been revoked. Please contact support.") Then ' license revoked
                EPLicence.isValid = False
            ElseIf status.Equals("error|The remote name could not be resolved: 'tllapi.licensing.example'") Then 'unable to connect
                ' With the daily timer, each failed check counts as one day. After the 5th failure
                ' the log shows 25 days remaining, and the 31st failure disables the licence.
                licencConnectFail += 1
                If licencConnectFail > 30 Then
                    EPLicence.isValid = False
                    logger.Info("Unable to connect to licencing Server for 30 Days - Disabling Delay Unit")
                Else
                    logger.Info("Unable to connect to licencing Server - Currently in Grace Period - Days Remaining:" & 30 - licencConnectFail)
                End If
            ElseIf status.Equals("Your license expired.") Then 'license expired
                licencConnectFail = 0
                EPLicence.isValid = False
            ElseIf status.Equals("Trial version has expired.") Then 'trial version has expired
                licencConnectFail = 0
                EPLicence.isValid = False
            Else 'license valid!
                licencConnectFail = 0
                ' A valid answer refreshes the licensed player count on EPLicence; the PlayerCount
                ' field itself is copied only during the first LoadSettings run.
                Dim count As Integer = GetPlayerCount(templicence)
                EPLicence.PlayerCount = count
                If templicence.MyLicense IsNot Nothing Then
                    If templicence.MyLicense.ExpirationDateEnabled Or templicence.MyLicense.IsDemo Then
                        If Not DateTime.Now = DateTime.Parse(templicence.MyLicense.ExpirationDate) Then

                            EPLicence.isValid = True
                        Else

                            EPLicence.isValid = False
                        End If
                    Else
                        EPLicence.isValid = True
                    End If

                    EPLicence.isValid = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Gathers every address from every email group into one list, duplicates included, and sends
    ''' one message to all of them on a new thread so the caller is not held up by SMTP. Nothing is
    ''' sent when mailsettings is Nothing or the groups hold no addresses.
    ''' </summary>
    Public Sub SendMail(subject As String, Optional msgbody As String = "")

        Dim recipients As New List(Of EmailAddress)
        If mailsettings IsNot Nothing Then
            For i As Integer = 0 To mailsettings.emailGroups.Count - 1
                For o As Integer = 0 To mailsettings.emailGroups(i).address.Count - 1
                    recipients.Add(mailsettings.emailGroups(i).address(o))
                Next
            Next

            If recipients.Count > 0 Then
                Dim email As New EmailMessage(mailsettings.Server.server, mailsettings.Server.port, recipients, mailsettings.Server.mailfrom, msgbody, subject) With {
                    .auth = mailsettings.Server.auth, .username = mailsettings.Server.user, .password = mailsettings.Server.pass}
                mailSend = New Thread(AddressOf SendEmailThread)
                mailSend.Start(email)

            End If
        End If

    End Sub

    ''' <summary>
    ''' Thread body for SendMail. Connection, authentication and send errors are logged and
    ''' swallowed, so a failed mail never reaches the caller.
    ''' </summary>
    Public Sub SendEmailThread(ByVal msg As Object)

        Dim client As New MailKit.Net.Smtp.SmtpClient
        Try
            ' msg arrives as Object, so these members are resolved late at run time. Auto connects
            ' over SSL on port 465 and elsewhere in plain text, with STARTTLS when the server offers it.
            client.Connect(CStr(msg.server), CInt(msg.port), MailKit.Security.SecureSocketOptions.Auto)
            If msg.auth Then client.Authenticate(msg.username, msg.password)
            client.Send(msg.msg)
            client.Disconnect(True)
        Catch ex As Exception
            logger.Error("Main Thread Email Send - " & ex.ToString())
        End Try
        ' Disposal sits after the Try so the client is released whether the send failed or not.
        client.Dispose()

    End Sub

    ''' <summary>
    ''' Elapsed handler of logpurge. The timer is stopped during the run so a slow purge is not
    ''' re-entered, and it always restarts because every error is caught. Dump files use
    ''' keepsDumpFilesForDays, while the logs folder and each of its immediate subfolders use
    ''' keepsLogsForDays; deeper folders are not visited.
    ''' </summary>
    Public Sub CheckLogPurge()
        logpurge.Stop()

        Try
            Dim LogPath = My.Application.Info.DirectoryPath + "\logs"
            Dim DumpPath = My.Application.Info.DirectoryPath + "\DumpFiles"
            ' Subfolders are listed before any purge runs, so if the logs folder cannot be read
            ' the Catch skips the dump-file purge as well.
            Dim subFolders As String() = IO.Directory.GetDirectories(LogPath)

            CheckLogPurgeDirectory(DumpPath, keepsDumpFilesForDays, "Dump File")
            CheckLogPurgeDirectory(LogPath, keepsLogsForDays, "Log Purge")

            For Each subfolder In subFolders

                CheckLogPurgeDirectory(subfolder, keepsLogsForDays, "Log Purge")

            Next
        Catch ex As Exception

        End Try

        logpurge.Start()
    End Sub

    ''' <summary>
    ''' Deletes the files directly inside folderPath whose creation time is more than keepForDays
    ''' old. With 14 days, a file created 14.5 days ago is deleted and one exactly 14.0 days old
    ''' stays. A failed delete is logged and the loop moves on; a folder that cannot be read is
    ''' logged under the Log Purge prefix whatever logPrefix is.
    ''' </summary>
    Public Sub CheckLogPurgeDirectory(folderPath As String, keepForDays As Integer, logPrefix As String)
        Try

            Dim di As New IO.DirectoryInfo(folderPath)
            Dim aryFi As IO.FileInfo() = di.GetFiles()
            Dim fi As IO.FileInfo

            For Each fi In aryFi

                If (Now - fi.CreationTime).TotalDays > keepForDays Then

                    logger.Info(logPrefix & " - Deleting " & fi.Name)
                    Try
                        fi.Delete()
                    Catch ex As Exception
                        logger.Info(logPrefix & " - Deleting " & fi.Name & " error " & ex.ToString())
                    End Try
                End If
            Next fi
        Catch ex As Exception
            logger.Info("Log Purge - Deleting " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Applies the optional UseVMwareOnly setting to the shared tlli's hardware-id mode, converting
    ''' the text to Boolean. It acts only when the node exists and no temporary object is passed;
    ''' otherwise nothing changes.
    ''' </summary>
    Public Sub LoadUseVMwareOnly(doc As XmlDocument, Optional tempTlli As TreeksLicensingLibraryCore.TLLInterface.TLLInterface = Nothing)

        If doc.SelectSingleNode("/configuration/globalSettings/UseVMwareOnly") IsNot Nothing AndAlso tempTlli Is Nothing Then
            tlli.HWID.EnableVMwareDistinctMode = doc.SelectSingleNode("/configuration/globalSettings/UseVMwareOnly").InnerText
        End If

    End Sub
    ''' <summary>
    ''' Reads Settings.xml and applies it. The first run (reload False) also sets up timers,
    ''' licensing and the server threads, while a reload rebuilds only global values, wave output
    ''' and delay units. Event handlers are attached only in the first run, so a second first-run
    ''' call would attach them twice.
    ''' </summary>
    Public Sub LoadSettings(settings As ReloadSettings)
        Dim reloaded As Boolean = settings.reload
        Dim unitList As List(Of DelayUnit) = settings.delayunits

        Dim xmldoc As New XmlDocument
        xmldoc.Load(My.Application.Info.DirectoryPath + "\Settings.xml")

        If reloaded = False Then
            ' Log purge runs daily from startup. The licence timer gets the same interval but
            ' starts stopped, and is enabled further down only for an expiring, demo or missing
            ' licence.
            logpurge.Interval = TimeSpan.FromDays(1).TotalMilliseconds
            AddHandler logpurge.Elapsed, AddressOf CheckLogPurge
            logpurge.Enabled = True
            logpurge.Start()

            licencetimer.Interval = TimeSpan.FromDays(1).TotalMilliseconds
            AddHandler licencetimer.Elapsed, AddressOf CheckLicence
            licencetimer.Enabled = False
            licencetimer.Stop()
            ' SendWSHeartBeat fires every 30 seconds.
            wsheartbeat.Interval = TimeSpan.FromSeconds(30).TotalMilliseconds
            AddHandler wsheartbeat.Elapsed, AddressOf SendWSHeartBeat
            wsheartbeat.Enabled = True
            wsheartbeat.Start()


            tlli = New TreeksLicensingLibraryCore.TLLInterface.TLLInterface(bytInitChunk, "YOUR_LICENSING_KEY")

            LoadUseVMwareOnly(xmldoc)
            ' When no licence is loaded, a licence.lic file in the application folder is
            ' registered if it exists.
            If tlli.MyLicense Is Nothing Then
                If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath + "\licence.lic") Then
                    tlli.Register(My.Application.Info.DirectoryPath + "\licence.lic")
                End If
            End If

            logger.Debug(Newtonsoft.Json.JsonConvert.SerializeObject(tlli.HWID).ToString())
            logger.Debug(Newtonsoft.Json.JsonConvert.SerializeObject(tlli.MyLicense).ToString())

            EPLicence = New Licence(logger, db)
            ' Licence notifications go out through SendMail with a body built from the message and
            ' WebPort. Grace-period expiry marks the licence invalid, and DisableCheckTimer stops
            ' the daily check.
            AddHandler EPLicence.sendEmail, Sub(subject As String, msgbody As String) SendMail(subject, BuildNotificationBody(msgbody, "Broadcast Delay Service", WebPort))
            AddHandler EPLicence.EventGracePeriodExpired, Sub() EPLicence.isValid = False

            EPLicence.tlli = tlli
            PlayerCount = EPLicence.PlayerCount
            AddHandler EPLicence.DisableCheckTimer, Sub()
                                                        licencetimer.Stop()
                                                        licencetimer.Enabled = False
                                                    End Sub
            ' For an expiring or demo licence, valid means now is on or before ExpirationDate: an
            ' expiry one day ahead is valid, one day past is invalid. A licence with neither flag
            ' is valid outright. With no licence, validity follows the grace period and the timer
            ' keeps checking daily.
            If tlli.MyLicense IsNot Nothing Then
                If tlli.MyLicense.ExpirationDateEnabled Or tlli.MyLicense.IsDemo Then
                    licencetimer.Enabled = True
                    licencetimer.Start()
                    If DateTime.Now = DateTime.Parse(tlli.MyLicense.ExpirationDate) Or DateTime.Now < DateTime.Parse(tlli.MyLicense.ExpirationDate) Then
                        EPLicence.isValid = True
                    Else
                        EPLicence.isValid = False
                    End If
                Else
                    EPLicence.isValid = True
                End If
            Else
                If EPLicence.isGracePeriodEnabled Then
                    EPLicence.isValid = True
                End If
                licencetimer.Enabled = True
                licencetimer.Start()
            End If
        End If

        'Load Global Settings
        EPLicence.loginpassword = xmldoc.SelectSingleNode("/configuration/globalSettings/password").InnerText

        ' Each optional node below is read only when present; otherwise the field keeps its
        ' earlier value. The text is converted implicitly, so a value that does not convert, such
        ' as "abc" for a day count, throws InvalidCastException.
        If Not xmldoc.SelectSingleNode("/configuration/globalSettings/keepsLogsForDays") Is Nothing Then
            keepsLogsForDays = xmldoc.SelectSingleNode("/configuration/globalSettings/keepsLogsForDays").InnerText
        End If


        If Not xmldoc.SelectSingleNode("/configuration/globalSettings/keepsDumpFilesForDays") Is Nothing Then
            keepsDumpFilesForDays = xmldoc.SelectSingleNode("/configuration/globalSettings/keepsDumpFilesForDays").InnerText
        End If

        If Not xmldoc.SelectSingleNode("/configuration/globalSettings/defaultEncodingRate") Is Nothing Then
            defaultEncodingRate = xmldoc.SelectSingleNode("/configuration/globalSettings/defaultEncodingRate").InnerText
        End If

        If Not xmldoc.SelectSingleNode("/configuration/globalSettings/useEmberPlus") Is Nothing Then
            useEmberPlus = xmldoc.SelectSingleNode("/configuration/globalSettings/useEmberPlus").InnerText
        End If
        If Not xmldoc.SelectSingleNode("/configuration/globalSettings/useAxia") Is Nothing Then
            AxiaGpioObj.useAxia = xmldoc.SelectSingleNode("/configuration/globalSettings/useAxia").InnerText
        End If
        If Not xmldoc.SelectSingleNode("/configuration/globalSettings/useSSL") Is Nothing Then
            useSSL = xmldoc.SelectSingleNode("/configuration/globalSettings/useSSL").InnerText
        End If
        If Not xmldoc.SelectSingleNode("/configuration/globalSettings/sslCertPath") Is Nothing Then
            sslCertPath = xmldoc.SelectSingleNode("/configuration/globalSettings/sslCertPath").InnerText
        End If
        If Not xmldoc.SelectSingleNode("/configuration/globalSettings/sslCertPass") Is Nothing Then
            sslCertPass = xmldoc.SelectSingleNode("/configuration/globalSettings/sslCertPass").InnerText
        End If
        If Not xmldoc.SelectSingleNode("/configuration/globalSettings/syslogRemoteAddress") Is Nothing Then
            syslogServer = xmldoc.SelectSingleNode("/configuration/globalSettings/syslogRemoteAddress").InnerText
        End If
        If Not xmldoc.SelectSingleNode("/configuration/globalSettings/syslogRemotePort") Is Nothing Then
            syslogPort = xmldoc.SelectSingleNode("/configuration/globalSettings/syslogRemotePort").InnerText
        End If
        If Not xmldoc.SelectSingleNode("/configuration/globalSettings/syslogEnabled") Is Nothing Then
            syslogEnabled = xmldoc.SelectSingleNode("/configuration/globalSettings/syslogEnabled").InnerText
        End If
        ' Syslog output is switched on or off on every load, so a reload re-applies the current
        ' setting.
        If syslogEnabled Then
            enableUDPAppender(syslogServer, syslogPort)
        Else
            disableUDPAppender()
        End If
        If Not xmldoc.SelectSingleNode("/configuration/globalSettings/webTheme") Is Nothing Then
            webTheme = xmldoc.SelectSingleNode("/configuration/globalSettings/webTheme").InnerText
        End If

        ' DelayUnit nodes come back in document order, and the player loop below takes them by
        ' position.
        Dim delayunitlist As XmlNodeList = xmldoc.SelectNodes("/configuration/ProfanityDelay/DelayUnit")
        ' When ASIO is wanted but CheckASIO finds no driver, output falls back to WAVEOUT and
        ' SaveSettings is called. Any existing ccAsioOut is stopped before a new one takes
        ' unitList.
        If waveMode = DelayUnit.WaveOutputMode.ASIO Then
            If CheckASIO() Then
                If _asioout IsNot Nothing Then
                    _asioout.StopAsio()
                    _asioout = Nothing
                End If
                _asioout = New ccAsioOut(unitList, AsioClear, logger, asioDriver)
            Else
                waveMode = DelayUnit.WaveOutputMode.WAVEOUT
                SaveSettings()
                logger.Info("No ASIO Drivers Found - Reverting to WAVEIN, Service may need to be restarted")
            End If
        End If




        ' Server-side threads start only on the first load; on a reload they are left running.
        If reloaded = False Then

            AxiaGpioObj.AddConnection(axiaConnection)
            WSThread = New Thread(AddressOf StartWS)
            WSThread.Start()
            If AxiaGpioObj.useAxia Then
                AxiaGPIOThread = New Thread(AddressOf StartAxiaGPIO)
                AxiaGPIOThread.Start()
            End If
            If useEmberPlus Then
                emberplusthread = New Thread(AddressOf StartEmberPlus)
                emberplusthread.Start()
            End If
        End If


        ' Only the first PlayerCount DelayUnit nodes are loaded, and the XmlNodeList indexer
        ' returns Nothing past its end, which the check skips. With 4 licensed players and 2
        ' nodes, indexes 2 and 3 load nothing; with 2 licensed and 4 nodes, the last two stay
        ' unloaded.
        If PlayerCount > 0 Then

            For i = 0 To PlayerCount - 1
                If delayunitlist(i) IsNot Nothing Then
                    LoadPlayerSettings(delayunitlist, xmldoc, i)

                End If
            Next
        End If

        ' ASIO output takes the unit list only after every unit is loaded, so it sees the complete
        ' rebuilt set.
        If _asioout IsNot Nothing AndAlso waveMode = DelayUnit.WaveOutputMode.ASIO Then
            _asioout.LoadDelayUnits()
        End If
        ' HTTP starts last on the first load, so the web server is created after units and licence
        ' exist; TCP control ports follow.
        If reloaded = False Then
            HTTPThread = New Thread(AddressOf StartHttp)
            HTTPThread.Start()
            LoadTcpControlPorts()
        End If

    End Sub

    ''' <summary>
    ''' Creates the Ember listener over DelayUnits, replacing any running one, and relays its
    ''' websocket messages through http. Those relays therefore need http to exist when they fire.
    ''' </summary>
    Public Sub StartEmberPlus()
        useEmberPlus = True
        If emberplus IsNot Nothing Then
            StopEmberPlus()
        End If
        emberplus = New GlowListener(9000, 1024, DelayUnits)
        AddHandler emberplus.WebsocketSend, Sub(str As String) http.BroadcastMessage(str)
        AddHandler emberplus._RaiseCommand, AddressOf HandleEmberPlusCommand
    End Sub

    ''' <summary>
    ''' Clears the flag and disposes the listener; only the command handler is removed before
    ''' disposal.
    ''' </summary>
    Public Sub StopEmberPlus()
        useEmberPlus = False
        If emberplus IsNot Nothing Then
            RemoveHandler emberplus._RaiseCommand, AddressOf HandleEmberPlusCommand
            emberplus.Dispose()
            emberplus = Nothing
        End If
    End Sub

    Public Sub HandleEmberPlusCommand(path As Integer())
        Dim playerindex As Integer = path(1)

    End Sub

    Public Sub StartBDS()


    End Sub

End Class
