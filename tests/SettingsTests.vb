Imports System.Xml
Imports ProfanityDelayService

Public Class SettingsTests

    ''' <summary>
    ''' Maps each child of globalSettings to its lower-cased inner XML, so "True" and "true" compare
    ''' equal. When two children share a name, the later one wins.
    ''' </summary>
    Private Shared Function Globals(file As String) As Dictionary(Of String, String)
        Dim doc As New XmlDocument
        doc.Load(file)
        Dim values As New Dictionary(Of String, String)
        For Each node As XmlNode In doc.SelectSingleNode("/configuration/globalSettings").ChildNodes
            values(node.Name) = node.InnerXml.ToLowerInvariant
        Next
        Return values
    End Function

    <Fact>
    Public Sub DefaultFileAndHandEditsSurviveASave()
        Dim doc As XmlDocument = DefaultSettings()
        ' Two blades give a multi-element list that must survive the save.
        doc.SelectSingleNode("/configuration/globalSettings/wheatstoneBlade").InnerXml =
            "<blade><address>127.0.0.1</address><guid>b1</guid><name>One</name></blade><blade><address>127.0.0.2</address><guid>b2</guid><name>Two</name></blade>"
        doc.SelectSingleNode("/configuration/globalSettings/mailGroups").InnerXml =
            "<mailGroup><name>Night</name><guid>g1</guid><addresss><address><sendTo>a@localhost</sendTo><sendPreAudio>True</sendPreAudio><sendPostAudio>False</sendPostAudio></address></addresss></mailGroup>"
        ' The websocket port node is removed, so the service starts with that setting missing.
        Dim socketPort As XmlNode = doc.SelectSingleNode("/configuration/globalSettings/websocketPort")
        socketPort.ParentNode.RemoveChild(socketPort)
        Dim svc As TestService = Start(doc)
        Dim file As String = Path.Combine(Folder, "Settings.xml")
        Try
            ' the blades are joined on their own thread (WSThread)
            svc.WSThread.Join(5000)
            ' Read from Settings.xml on disk after start. This is the baseline that the save must
            ' keep.
            Dim before As Dictionary(Of String, String) = Globals(file)
            svc.keepsLogsForDays = 3
            ' The one value changed is put into the expected set as well.
            before("keepsLogsForDays") = "3"
            svc.SaveSettings()
            Dim after As Dictionary(Of String, String) = Globals(file)
            For Each pair In before
                Assert.True(after.ContainsKey(pair.Key), pair.Key & " was dropped")
                ' Comparing "key=value" strings makes a mismatch show which key differs.
                Assert.Equal(pair.Key & "=" & pair.Value, pair.Key & "=" & after(pair.Key))
            Next
        Finally
            StopService(svc)
        End Try
    End Sub

    <Fact>
    Public Sub ASaveThatFailsSaysSoInTheLog()
        Dim doc As XmlDocument = DefaultSettings()
        Dim user As XmlNode = doc.SelectSingleNode("/configuration/globalSettings/mailUser")
        ' With mailUser removed, the save is expected to fail and log that it did.
        user.ParentNode.RemoveChild(user)
        Dim svc As TestService = Start(doc)
        Dim memory As New log4net.Appender.MemoryAppender
        ' The memory appender is configured after Start, so it catches only what is logged from
        ' here on.
        log4net.Config.BasicConfigurator.Configure(memory)
        Try
            svc.SaveSettings()
            ' One logged message beginning "Settings not saved" is enough.
            Assert.Contains(memory.GetEvents(), Function(e) e.RenderedMessage.StartsWith("Settings not saved"))
        Finally
            StopService(svc)
        End Try
    End Sub

    <Fact>
    Public Sub UnitChangedOverTcpComesBackAfterReloadAndRestart()
        Dim doc As XmlDocument = DefaultSettings()
        Dim unit As XmlElement = AddUnit(doc, 1)
        unit.SelectSingleNode("TcpDataControlPort").InnerXml = "<port>" & FreePort() & "</port>"
        unit.SelectSingleNode("FillScheduler").InnerXml = "<schedule><name>Morning</name><filename>fill.wav</filename><daysofweek>62</daysofweek><starttime>06:00</starttime><endtime>10:00</endtime></schedule>"
        unit.AppendChild(doc.CreateElement("asioDriverName")).InnerText = "DriverX"
        Dim tcpPort As Integer = CInt(doc.SelectSingleNode("/configuration/globalSettings/tcpControl").InnerText)
        Dim svc As TestService = Start(doc)
        Try
            LoadUnits(svc)
            ' Changes two values over the control port. The reload and the restart below must both
            ' bring them back.
            TcpControl(tcpPort, "LOGIN admin password" & vbCrLf & "SET DELAY_1.DELAYSIZE=7000,BUILDRATE=30" & vbCrLf)
            Dim first As DelayUnit = svc.DelayUnits(0)
            Assert.Equal(7000, first.DelaySize)
            ' ReloadPlayer returns True and replaces the unit object with a new one.
            Assert.True(svc.ReloadPlayer(first.Guid))
            Dim reloaded As DelayUnit = svc.DelayUnits(0)
            Assert.NotSame(first, reloaded)
            Assert.Equal(7000, reloaded.DelaySize)
            Assert.Equal(30, reloaded.BuildRate)
            Assert.Equal("DriverX", reloaded.asioDriverName)
            ' The relay port, the driver name and the fill schedule from the settings all come
            ' back in the reloaded unit.
            Assert.Single(reloaded._tcpDataServerPort)
            Assert.Equal("fill.wav", reloaded.FillSchedule(0).filename)
        Finally
            StopService(svc)
        End Try
        Dim saved As New XmlDocument
        ' The restart reads the Settings.xml the first service saved, not the document written by
        ' the test.
        saved.Load(Path.Combine(Folder, "Settings.xml"))
        svc = Start(saved)
        Try
            Dim again As DelayUnit = LoadUnits(svc)(0)
            Assert.Equal(7000, again.DelaySize)
            Assert.Equal(30, again.BuildRate)
        Finally
            StopService(svc)
        End Try
    End Sub

End Class
