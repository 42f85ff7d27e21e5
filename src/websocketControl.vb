Option Compare Text

Imports System.Net.Sockets
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Security.Cryptography.X509Certificates
Imports WebserverResources

Public Class websocketControl


    ''' <summary>
    ''' Registry of live clients keyed by the ip:port text from RemoteEndPoint, shared by every
    ''' instance and by the disconnect paths.
    ''' </summary>
    Public Shared AllConnectedClients As Hashtable = New Hashtable
    Public Shared AllConnectedClientList As List(Of websocketControl) = New List(Of websocketControl)
    Private _client As TcpClient
    Private data As Byte()
    Public Shared messageLock As String = ""
    ''' <summary>
    ''' Shared by all instances, so the certificate loaded by the most recent SSL connection is the
    ''' one held.
    ''' </summary>
    Private Shared serverCertificate As X509Certificate2 = Nothing


    Public Shared Event whocon(whoConnected As String)
    Public Shared Event whodiscon(whoDisconnected As String)
    Public messageReceived As String
    Public whoDisconnected As String
    Public whoConnected As String
    Public whologgedin As Boolean
    Public is_crlf As Boolean


    Public DelayUnits As List(Of DelayUnit)

    Private _clientIP As String
    Public useSsl As Boolean = False
    Public sslcert As String = ""
    Public sslpass As String = ""
    Public Sub New(ByVal client As TcpClient, ByRef Delayunits As List(Of DelayUnit), usessl As Boolean, sslcert As String, sslpass As String)
        _client = client
        _clientIP = client.Client.RemoteEndPoint.ToString()
        DelayUnits = Delayunits
        ' Hashtable.Add throws if an entry with the same endpoint text is still registered, and
        ' then the client never reaches the list or starts reading.
        websocketControl.AllConnectedClients.Add(_clientIP, Me)
        websocketControl.AllConnectedClientList.Add(Me)
        whoConnected = _clientIP
        Me.whologgedin = False
        RaiseEvent whocon(whoConnected)
        data = New Byte(_client.ReceiveBufferSize - 1) {}
        Me.useSsl = usessl
        Me.sslcert = sslcert
        Me.sslpass = sslpass
        If usessl And sslcert <> "" Then
            serverCertificate = New X509Certificate2(sslcert, sslpass)
        End If
        _client.GetStream().BeginRead(data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
    End Sub
    Public Sub ReceiveMessage(ByVal ar As IAsyncResult)
        Try
            If _client.Connected Then
                Dim i As Integer
                SyncLock _client.GetStream()
                    ' EndRead runs under the stream lock that SendMessage also takes, so
                    ' completing a read and writing a reply do not interleave.
                    i = _client.GetStream().EndRead(ar)
                End SyncLock
                ' A zero-byte read means the peer closed; the client leaves both collections and
                ' whodiscon fires with its endpoint text.
                If i < 1 Then
                    _client.Close()
                    AllConnectedClients.Remove(_clientIP)
                    whoDisconnected = _clientIP
                    AllConnectedClientList.Remove(Me)
                    _clientIP = Nothing
                    RaiseEvent whodiscon(whoDisconnected)
                    Return
                End If
                Dim received As String = Encoding.UTF8.GetString(data, 0, i)
                ' Any chunk containing HTTP/1.1 is treated as the opening handshake; everything
                ' else is decoded as a websocket frame.
                If received.Contains("HTTP/1.1") Then
                    ' Turning every 'ey:' into a backtick isolates the text after the first
                    ' Sec-WebSocket-Key header, then the line is cut at the first line feed; for
                    ' 'Sec-WebSocket-Key: abc==\r\nHost: x' this yields ' abc==' and Trim gives
                    ' 'abc=='.
                    Dim parsedstring As String = received.Replace("ey:", "`").Split("`")(1).Replace(vbCr, "").Split(vbLf)(0).Trim()

                    Dim strResponseKey As String = websocket.AcceptKey(parsedstring)
                    Dim crLf As String = Chr(13) + Chr(10)
                    Dim response As String = "HTTP/1.1 101 Switching Protocols" + crLf + "Upgrade: websocket" + crLf + "Connection: Upgrade" + crLf + "Sec-WebSocket-Accept: " + strResponseKey + crLf + crLf
                    _client.GetStream().Write(Text.Encoding.UTF8.GetBytes(response), 0, response.Length)
                Else
                    Dim m As String = websocket.GetDecodedData(data, i)
                    HandleWebSocketReceive(m)
                End If

                ' The next read is armed only while the socket stays connected, keeping one read
                ' pending per client.
                SyncLock _client.GetStream()
                    If _client.Connected Then
                        _client.GetStream().BeginRead(data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            ' A failed read or a request without a key ends the client as a close does.
            whoDisconnected = _clientIP
            ' stop_server closes the socket and drops the hashtable entry; the list entry is
            ' removed on the next line.
            stop_server()
            AllConnectedClientList.Remove(Me)
            RaiseEvent whodiscon(whoDisconnected)
        End Try
    End Sub

    Public Sub HandleWebSocketReceive(command As String)
        Try
            ' Only text starting with a brace is parsed; a missing delayunit or control key throws
            ' on ToString and is swallowed by the Catch.
            If command.Trim.StartsWith("{") Then
                Dim dataJson As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(command)
                Dim delayunit As String = dataJson.GetValue("delayunit").ToString()
                Dim control As String = dataJson.GetValue("control").ToString()
                ' Option Compare Text makes these comparisons case-insensitive, so 'CensorOn'
                ' matches, and the GUID text comparison ignores case as well; control values other
                ' than the four listed change nothing.
                If control = "censoron" Then
                    ' Find returns the first unit whose GUID text matches, or Nothing, in which
                    ' case the command is ignored.
                    Dim _t = DelayUnits.Find(Function(x) x.DelayUnitGuid.ToString = delayunit)
                    If _t IsNot Nothing Then

                        _t.Censor = True
                    End If
                ElseIf control = "censoroff" Then
                    Dim _t = DelayUnits.Find(Function(x) x.DelayUnitGuid.ToString = delayunit)
                    If _t IsNot Nothing Then

                        _t.Censor = False
                    End If
                ElseIf control = "coughon" Then
                    Dim _t = DelayUnits.Find(Function(x) x.DelayUnitGuid.ToString = delayunit)
                    If _t IsNot Nothing Then

                        _t.Cough = True
                    End If
                ElseIf control = "coughoff" Then
                    Dim _t = DelayUnits.Find(Function(x) x.DelayUnitGuid.ToString = delayunit)
                    If _t IsNot Nothing Then

                        _t.Cough = False
                    End If
                End If
            End If

        Catch ex As Exception
        End Try

    End Sub

    Public Sub SendMessage(message As String)
        Try
            Dim data() As Byte
            SyncLock _client.GetStream()
                With _client.GetStream()
                    ' Bytes go out as raw ASCII with no websocket framing, and characters outside
                    ' ASCII become question marks.
                    data = System.Text.Encoding.ASCII.GetBytes(message)
                    If _client.Connected Then
                        .Write(data, 0, data.Length)
                        .Flush()
                    End If
                End With
            End SyncLock

        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' subclass names a public property read by reflection; GetProperty sees properties only, not
    ''' fields, so with an empty or unknown name every connected client gets a framed text message
    ''' instead.
    ''' </summary>
    Public Shared Sub broadcastmessage(msg As String, Optional ByVal subclass As String = "")
        For i As Integer = 0 To websocketControl.AllConnectedClientList.Count - 1
            Dim obj As websocketControl
            ' Each client has its own Try, so one failed write does not stop the loop for the
            ' rest.
            Try
                obj = websocketControl.AllConnectedClientList.Item(i)
                If subclass <> "" And obj.GetType.GetProperty(subclass) IsNot Nothing Then
                    ' When the property exists but is False the client is skipped; when True it
                    ' gets the raw ASCII bytes, not a frame.
                    If obj.GetType.GetProperty(subclass).GetValue(obj) Then
                        With obj._client
                            Dim data() As Byte
                            With .GetStream()
                                data = System.Text.Encoding.ASCII.GetBytes(msg)
                                .Write(data, 0, data.Length)
                                .Flush()
                            End With
                        End With
                    End If
                Else

                    With obj._client
                        If .Connected Then
                            Dim data() As Byte
                            data = websocketdecode.GetFrameFromString(msg, websocketdecode.EOpcodeType.TextFrame)
                            With .GetStream()
                                .Write(data, 0, data.Length)
                                .Flush()
                            End With

                        End If

                    End With


                End If

            Catch ex As Exception

            End Try

        Next

    End Sub

    Public Sub stop_server()

        ' Only the hashtable entry goes here; callers must also remove the instance from
        ' AllConnectedClientList.
        _client.Close()

        AllConnectedClients.Remove(_clientIP)
    End Sub
End Class
