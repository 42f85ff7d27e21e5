Imports System.Xml
Imports System.Security.Cryptography.X509Certificates

Partial Public Class ProfanityDelay

    ''' <summary>
    ''' The web server's certificate: the active row of "sslcertificates" (its password stored with
    ''' PasswordHash), else the file named by sslCertPath with sslCertPass. Nothing while useSSL is
    ''' off or when neither loads, and the server then runs plain HTTP.
    ''' </summary>
    Public Function TryLoadCert() As X509Certificate2
        If Not useSSL Then Return Nothing
        Try
            Dim col = db.GetCollection(Of sslcertificates)("sslcertificates")
            For Each row As sslcertificates In col.FindAll
                If row.isActive AndAlso File.Exists(row.Filename) Then
                    Return New X509Certificate2(row.Filename, PasswordHash.Decode(row.Password), X509KeyStorageFlags.Exportable)
                End If
            Next
        Catch ex As Exception
            logger.Info("SSL certificate from the database not loaded - " & ex.Message)
        End Try
        Try
            If Not String.IsNullOrEmpty(sslCertPath) AndAlso File.Exists(sslCertPath) Then
                Return New X509Certificate2(sslCertPath, sslCertPass, X509KeyStorageFlags.Exportable)
            End If
        Catch ex As Exception
            logger.Info("SSL certificate " & sslCertPath & " not loaded - " & ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Appends a DelayUnit node with the defaults LoadPlayerSettings needs and the next free
    ''' PlayerID to Settings.xml. It is loaded only while fewer units run than the licence allows.
    ''' </summary>
    Public Sub AddNewPlayer()
        Dim xmldoc As New XmlDocument
        xmldoc.Load(My.Application.Info.DirectoryPath + "\Settings.xml")
        Dim id As Integer = 1
        For Each node As XmlNode In xmldoc.SelectNodes("/configuration/ProfanityDelay/DelayUnit/Settings/PlayerID")
            id = Math.Max(id, CInt(node.InnerText) + 1)
        Next
        Dim frag As XmlDocumentFragment = xmldoc.CreateDocumentFragment()
        frag.InnerXml = "<DelayUnit><FriendlyName>Delay Unit " & id & "</FriendlyName><WaveinDeviceID>0</WaveinDeviceID>" &
            "<WaveoutDeviceID>0</WaveoutDeviceID><WavefillDeviceID>0</WavefillDeviceID><Settings><PlayerID>" & id & "</PlayerID>" &
            "<DelaySizeMS>10000</DelaySizeMS><DumpSizeMS>2500</DumpSizeMS><DelayOffsetMS>0</DelayOffsetMS><BuildAfterDump>False</BuildAfterDump>" &
            "<dumpWriteWaitTime>1000</dumpWriteWaitTime><WaveWriterLocation></WaveWriterLocation><MinDb>-60</MinDb><MaxDb>0</MaxDb>" &
            "<fillDelayFillAudio>True</fillDelayFillAudio><BuildMode>EXPAND</BuildMode><InsertMode>FILE</InsertMode><ExitMode>COMPRESS</ExitMode>" &
            "<BuildRate>50</BuildRate><ExitRate>50</ExitRate><wasapiLatencyMS>100</wasapiLatencyMS><defaultFillFile></defaultFillFile>" &
            "<defaultDumpCensorFile></defaultDumpCensorFile><dumpMode>DUMP</dumpMode><buildAfterDumpMode>DISABLED</buildAfterDumpMode>" &
            "<emailGroup></emailGroup><censorfrequency>700</censorfrequency></Settings><dataPorts/><wheatstoneStatusPorts/>" &
            "<wheatstoneControlPorts/><axiaStatusPorts/><axiaControlPorts/><TcpDataControlPort/><UdpDataControlPort/>" &
            "<FillScheduler/><CensorScheduler/></DelayUnit>"
        frag.SelectSingleNode("DelayUnit/Settings/WaveWriterLocation").InnerText = My.Application.Info.DirectoryPath + "\DumpFiles"
        xmldoc.SelectSingleNode("/configuration/ProfanityDelay").AppendChild(frag)
        xmldoc.Save(My.Application.Info.DirectoryPath + "\Settings.xml")

        If DelayUnits.Count < EPLicence.PlayerCount Then
            Dim nodes As XmlNodeList = xmldoc.SelectNodes("/configuration/ProfanityDelay/DelayUnit")
            LoadPlayerSettings(nodes, xmldoc, nodes.Count - 1)
            If _asioout IsNot Nothing Then _asioout.LoadDelayUnits()
            logger.Info("Delay unit " & id & " added")
        Else
            logger.Info("Delay unit " & id & " written to Settings.xml but not loaded: the licence allows " & EPLicence.PlayerCount & " player(s)")
        End If
    End Sub

    ''' <summary>
    ''' Stops the unit with this DelayUnitGuid, takes it out of DelayUnits and removes its node
    ''' (found by PlayerID) from Settings.xml. An unknown guid changes nothing.
    ''' </summary>
    Public Sub DeletePlayer(guid As String)
        Dim unit As DelayUnit = DelayUnits.Find(Function(x) x.DelayUnitGuid.ToString = guid)
        If unit Is Nothing Then Exit Sub
        unit.StopDelayUnit()
        DelayUnits.Remove(unit)

        Dim xmldoc As New XmlDocument
        xmldoc.Load(My.Application.Info.DirectoryPath + "\Settings.xml")
        For Each node As XmlNode In xmldoc.SelectNodes("/configuration/ProfanityDelay/DelayUnit[Settings/PlayerID='" & unit.playerid & "']")
            node.ParentNode.RemoveChild(node)
        Next
        xmldoc.Save(My.Application.Info.DirectoryPath + "\Settings.xml")
        logger.Info("Delay unit " & unit.playerid & " deleted")
    End Sub

End Class
