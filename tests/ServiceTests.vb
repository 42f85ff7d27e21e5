Imports System.Xml
Imports ProfanityDelayService

Public Class ServiceTests

    <Fact>
    Public Sub StartsAnswersAndStopsWithNoUnitBehindTheLicence()
        Dim doc As XmlDocument = DefaultSettings()
        AddUnit(doc, 1)
        Dim tcpPort As Integer = CInt(doc.SelectSingleNode("/configuration/globalSettings/tcpControl").InnerText)
        Dim webPort As Integer = CInt(doc.SelectSingleNode("/configuration/globalSettings/webPort").InnerText)
        Dim svc As TestService = Start(doc, "/delaystart=10")
        Try
            Dim reply As String = TcpControl(tcpPort, "GET DELAYUNITS" & vbCrLf)
            ' The reply is an empty BEGIN/END block even though the settings hold unit 1.
            Assert.Equal("STATUS" & vbCrLf & "BEGIN" & vbCrLf & "END" & vbCrLf, reply)
            Assert.Empty(svc.DelayUnits)
            ' The database file is created in Folder even with no unit loaded.
            Assert.True(File.Exists(Path.Combine(Folder, "bdsserver.db")))

            ' The daily licence check finds no licence, as the start did, and loads no unit.
            svc.CheckLicenceThreaded()
            Assert.Null(svc.tlli.MyLicense)
            Assert.Empty(svc.DelayUnits)
            ' With no licence found, no players are counted.
            Assert.Equal(0, ProfanityDelay.EPLicence.PlayerCount)
        Finally
            StopService(svc)
        End Try
        ' Once the service stops, both the control port and the web port refuse connections.
        Assert.Throws(Of SocketException)(Sub() Call New TcpClient().Connect(IPAddress.Loopback, tcpPort))
        Assert.Throws(Of SocketException)(Sub() Call New TcpClient().Connect(IPAddress.Loopback, webPort))
    End Sub

End Class
