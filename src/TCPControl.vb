Imports System.Net.Sockets
Imports log4net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class tcpControl
    ''' <summary>
    ''' The connection this instance owns. Reads, writes and CloseClient all act on it, and its
    ''' stream object is the lock that keeps a send from overlapping EndRead or BeginRead.
    ''' </summary>
    Private _client As TcpClient
    ''' <summary>
    ''' Receive buffer, sized in Start to the socket's ReceiveBufferSize and reused by every
    ''' BeginRead. ReceiveMessage decodes only the first bytesRead bytes of it, so bytes left over
    ''' from an earlier read are never looked at.
    ''' </summary>
    Private data() As Byte
    ' Clients add and remove themselves on callback threads, so each change and walk of the list
    ' holds its lock.
    Public Shared AllConnectedClientList As New List(Of tcpControl)()
    ''' <summary>
    ''' Shared lock object for ProcessMessage. Commands from all connections therefore run one at a
    ''' time, even though each arrives on its own read callback thread.
    ''' </summary>
    Public Shared messageLock As String = ""
    ''' <summary>
    ''' Shared database that LOGIN reads its users collection from. If it is not assigned when a
    ''' LOGIN arrives, the lookup throws and ProcessMessage replies ERROR IN COMMAND.
    ''' </summary>
    Public Shared db As LiteDB.LiteDatabase
    ''' <summary>
    ''' Shared events carrying the remote endpoint text ("ip:port") of a client that connected or
    ''' disconnected. Because they are Shared, a handler hears about every connection, not just one
    ''' instance.
    ''' </summary>
    Public Shared Event whocon(whoConnected As String)
    Public Shared Event whodiscon(whoDisconnected As String)
    ''' <summary>
    ''' Carries JSON text for web clients: a connection count on connect and disconnect, and a
    ''' refreshsettings notice after a successful SET.
    ''' </summary>
    Public Event WebsocketSend(str As String)
    Public messageReceived As String
    Public whoDisconnected As String
    Public whoConnected As String
    ''' <summary>
    ''' Set only by LOGIN. SET, ADD, DEL, SUB and UNSUB reply NOT LOGGED IN while it is False; GET
    ''' does not check it.
    ''' </summary>
    Public whologgedin As Boolean
    Public whologgedin_dst As Boolean
    Public whologgedin_src As Boolean
    ''' <summary>
    ''' Becomes True once any non-empty line has been received on this connection, and nothing here
    ''' resets it.
    ''' </summary>
    Public is_crlf As Boolean
    Private _subtoBuild As Boolean = False
    Private _subtoExit As Boolean = False
    Private _subtoDelayTime As Boolean = False
    Private _subTimeToBuild As Boolean = False
    Private _subTimeToExit As Boolean = False
    ''' <summary>
    ''' Per-topic lists of delay-unit ids this connection has subscribed to. broadcastmessage sends
    ''' a status line only when the matching flag property is True and the id parsed from the
    ''' message is in that topic's list. SUB appends without checking, so a repeated SUB leaves
    ''' duplicates, and UNSUB removes one occurrence.
    ''' </summary>
    Public subtoDelayTimeList As New List(Of Integer)
    Public subtoTimeToBuildList As New List(Of Integer)
    Public subtoTimeToExitList As New List(Of Integer)
    Public subtoBuildList As New List(Of Integer)
    Public subtoExitList As New List(Of Integer)
    Private _subtoDelayTimeSeconds As Boolean = False
    Public subtoDelayTimeSecondsList As New List(Of Integer)
    ''' <summary>
    ''' Delay units handed in by the creator. GetDelayUnit searches this list by playerid and
    ''' SendDelayUnits lists it.
    ''' </summary>
    Public DelayUnits As List(Of DelayUnit)
    ''' <summary>
    ''' Remote endpoint text captured at construction. ReceiveMessage uses it to find this entry on
    ''' disconnect and then clears it.
    ''' </summary>
    Private _clientIP As String
    ''' <summary>
    ''' Random per-instance identifier, separate from the endpoint-based whoConnected.
    ''' </summary>
    Public id As String = Guid.NewGuid().ToString()
    Public port As Integer
    Public EPLicence As Licence
    Public datalogger As log4net.ILog
    Public log As log4net.ILog
    ''' <summary>
    ''' broadcastmessage reads these Boolean properties by name through reflection, so each property
    ''' name must equal the subclass string passed to it. If a name no longer matches, broadcasts
    ''' for that topic go to every connected client.
    ''' </summary>
    Public Property subtoBuild As Boolean
        Get
            Return _subtoBuild
        End Get
        Set(value As Boolean)
            _subtoBuild = value
        End Set
    End Property
    Public Property subtoExit As Boolean
        Get
            Return _subtoExit
        End Get
        Set(value As Boolean)
            _subtoExit = value
        End Set
    End Property
    Public Property subtoDelayTime As Boolean
        Get
            Return _subtoDelayTime
        End Get
        Set(value As Boolean)
            _subtoDelayTime = value
        End Set
    End Property
    Public Property subTimeToBuild As Boolean
        Get
            Return _subTimeToBuild
        End Get
        Set(value As Boolean)
            _subTimeToBuild = value
        End Set
    End Property
    Public Property subTimeToExit As Boolean
        Get
            Return _subTimeToExit
        End Get
        Set(value As Boolean)
            _subTimeToExit = value
        End Set
    End Property
    Public Property subtoDelayTimeSeconds As Boolean
        Get
            Return _subtoDelayTimeSeconds
        End Get
        Set(value As Boolean)
            _subtoDelayTimeSeconds = value
        End Set
    End Property
    Public Event raiseWebRefresh()
    ''' <summary>
    ''' Applies the shared default timeouts to the socket and registers the instance in
    ''' AllConnectedClientList before Start runs, so the count Start publishes already includes this
    ''' client. Nothing is read from the socket until Start is called.
    ''' </summary>
    Public Sub New(ByVal client As TcpClient, ByVal delayUnits As List(Of DelayUnit), ByVal port As Integer, ByVal log As log4net.ILog)
        Me.port = port
        Me.DelayUnits = delayUnits
        Me.log = log
        _client = client
        _client.SendTimeout = TCPConnection.DefaultSendTimeoutMs
        _client.ReceiveTimeout = TCPConnection.DefaultReceiveTimeoutMs
        ' The "ip:port" text of the remote endpoint becomes both the key ReceiveMessage removes by
        ' and the whoConnected value that disconnectConnectedClient matches.
        _clientIP = client.Client.RemoteEndPoint.ToString()
        SyncLock AllConnectedClientList
            AllConnectedClientList.Add(Me)
        End SyncLock
        whoConnected = _clientIP
        whologgedin = False
    End Sub
    ''' <summary>
    ''' Announces the connection, then arms the first asynchronous read. From then on ReceiveMessage
    ''' re-arms itself after each read until the connection ends.
    ''' </summary>
    Public Sub Start()
        RaiseEvent whocon(whoConnected)
        ' The bdsControl value is JSON held as a string inside the outer JSON, so receivers must
        ' parse it a second time. For port 5001 with two clients, the inner text carries
        ' "port":5001 and "connectedclients":2.
        Dim jsonStr As JArray = New JArray(
            New JObject(
                    New JProperty("bdsControl", "{""port"":" & CStr(port) & ", ""guid"":""4a4afd61-c991-4beb-a18c-c6fdec3117f0"",""connectedclients"":" & CStr(AllConnectedClientList.Count) & "}")
            )
        )
        RaiseEvent WebsocketSend(jsonStr.ToString)

        ' ReDim with an upper bound of Size-1 gives exactly ReceiveBufferSize bytes, which matches
        ' the count passed to BeginRead.
        ReDim data(_client.ReceiveBufferSize - 1)
        _client.GetStream.BeginRead(data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
    End Sub

    ''' <summary>
    ''' Read callback. It ends the pending read and treats a zero-byte read as a disconnect.
    ''' Otherwise it hands each CRLF-separated line to ProcessMessage and starts the next read.
    ''' Replies are written synchronously from inside this callback through SendMessage.
    ''' </summary>
    Public Sub ReceiveMessage(ByVal ar As IAsyncResult)

        Try
            If Not _client.Connected Then CloseClient() : Exit Sub
            Dim bytesRead As Integer
            ' Same lock as SendMessage, so ending a read never overlaps a write on the stream.
            SyncLock _client.GetStream
                bytesRead = _client.GetStream.EndRead(ar)
            End SyncLock
            ' A zero-byte read means the remote side closed the connection in an orderly way.
            If bytesRead < 1 Then
                'The client has disconnected from the server
                _client.Close()
                whoDisconnected = _clientIP
                SyncLock AllConnectedClientList
                    ' Exit For is required: the loop bound was fixed before RemoveAt, so
                    ' continuing after a removal would index past the shortened list.
                    For i = 0 To AllConnectedClientList.Count - 1
                        If AllConnectedClientList(i)._clientIP = _clientIP Then
                            AllConnectedClientList.RemoveAt(i)
                            Exit For
                        End If
                    Next
                End SyncLock
                _clientIP = Nothing
                RaiseEvent whodiscon(whoDisconnected)
                ' The count is taken after the removal above, so it reflects only the clients that
                ' remain.
                Dim jsonStr As JArray = New JArray(
                    New JObject(
                        New JProperty("bdsControl", "{""port"":" & CStr(port) & ", ""guid"":""4a4afd61-c991-4beb-a18c-c6fdec3117f0"",""connectedclients"":" & CStr(AllConnectedClientList.Count) & "}")
                    )
                )
                RaiseEvent WebsocketSend(jsonStr.ToString)
                Return
            End If
            log.Info("[TCP CONTROL RX]:" & System.Text.Encoding.UTF8.GetString(data, 0, bytesRead))
            ' Example: the bytes "SET DELAY_1.BUILDRATE=5\r\nGET DELAY_1.BUILDRATE\r\n" split into
            ' the two commands plus a trailing empty string. ProcessMessage ignores that empty
            ' string because its first word is empty.
            Dim lines As String() = Split(System.Text.Encoding.UTF8.GetString(data, 0, bytesRead), vbCrLf)
            For Each line As String In lines
                ' Strips any CR or LF that was not part of a CRLF pair, such as the LF ending a
                ' line from a client that sends LF only.
                line = line.Replace(vbCr, "")
                line = line.Replace(vbLf, "")
                If line <> "" Then
                    is_crlf = True
                End If
                Dim ip As System.Net.IPAddress
                ' The local endpoint address is passed along with each line. An exception for one
                ' line is caught here, so the remaining lines of the read still run.
                Try
                    ip = CType(_client.Client.LocalEndPoint, System.Net.IPEndPoint).Address
                    ProcessMessage(line, _clientIP, ip.ToString)
                Catch ex As Exception
                End Try
            Next
            ' Re-arms only while connected. If a reply failed and SendMessage closed the client,
            ' no further read is started.
            SyncLock _client.GetStream
                If _client.Connected Then
                    _client.GetStream.BeginRead(data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
                End If
            End SyncLock
        Catch
            ' A reset connection or a closed client: close it and leave the list.
            CloseClient()
        End Try
    End Sub

    ''' <summary>
    ''' Writes under the stream lock using ASCII encoding, so characters outside ASCII are sent as
    ''' '?'. Any failure is logged and closes the client, which also removes it from
    ''' AllConnectedClientList.
    ''' </summary>
    Public Sub SendMessage(ByVal message As String)
        Try
            SyncLock _client.GetStream
                Dim strm As NetworkStream
                strm = _client.GetStream
                Dim w As Byte() = System.Text.Encoding.ASCII.GetBytes(message)
                If _client.Connected Then
                    log.Info("[TCP CONTROL TX] - " & _client.Client.RemoteEndPoint.ToString & " - " & System.Text.Encoding.UTF8.GetString(w, 0, w.Length))
                    strm.Write(w, 0, w.Length)
                    strm.Flush()
                End If
            End SyncLock

        Catch ex As Exception
            'This will catch a closed client for a send as well
            If log IsNot Nothing Then
                log.Error("[TCP CONTROL TX ERROR] - " & _clientIP & " - " & ex.Message)
            End If
            Me.CloseClient()
        End Try
    End Sub
    ''' <summary>
    ''' Removes this instance by reference, not by endpoint text. Errors from Close are ignored so
    ''' the list removal still happens. It raises no disconnect event and sends no websocket update.
    ''' </summary>
    Friend Sub CloseClient()
        Try
            If _client IsNot Nothing Then
                _client.Close()
            End If
        Catch
        End Try
        SyncLock AllConnectedClientList
            AllConnectedClientList.Remove(Me)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Closes every connection and raises whodiscon once per client, then empties the list. Because
    ''' the list is cleared only at the end, the loop can index freely without adjusting for
    ''' removals. An error on one client does not stop the others.
    ''' </summary>
    Public Sub purgeConnectedClients()
        SyncLock AllConnectedClientList
            For i = 0 To AllConnectedClientList.Count - 1
                Dim c As tcpControl = AllConnectedClientList(i)
                Try
                    c._client.Close()
                    whoDisconnected = c._clientIP
                    RaiseEvent whodiscon(whoDisconnected)
                Catch ex As Exception
                End Try
            Next
            AllConnectedClientList.Clear()
        End SyncLock
    End Sub
    ''' <summary>
    ''' Matches on whoConnected, which holds the RemoteEndPoint text, so ip and port joined by a
    ''' colon must equal that text exactly. Only the first match is closed. Exit For also keeps the
    ''' loop from indexing past the list after RemoveAt.
    ''' </summary>
    Public Sub disconnectConnectedClient(ip As String, port As String)
        SyncLock AllConnectedClientList
            For i = 0 To AllConnectedClientList.Count - 1
                Dim c As tcpControl = AllConnectedClientList(i)
                If c.whoConnected = ip & ":" & port Then
                    c._client.Close()
                    AllConnectedClientList.RemoveAt(i)
                    whoDisconnected = c._clientIP
                    RaiseEvent whodiscon(whoDisconnected)
                    Exit For
                End If
            Next
        End SyncLock
    End Sub


    ''' <summary>
    ''' Sends msg from a snapshot of the client list, so no lock is held during network writes and a
    ''' client leaving mid-broadcast cannot disturb the loop. With subclass empty, every connected
    ''' client receives msg, logged in or not. With subclass naming a subscription property, a
    ''' client receives msg only if its flag is True and its topic list holds the unit id taken from
    ''' msg.
    ''' </summary>
    Public Shared Sub broadcastmessage(ByVal msg As String, Optional subclass As String = "")
        Dim client As tcpControl
        Dim clients As tcpControl()
        SyncLock AllConnectedClientList
            clients = AllConnectedClientList.ToArray
        End SyncLock
        For i = 0 To clients.Count - 1
            Try
                client = clients(i)
                Dim sock As TcpClient

                ' subclass is looked up as a property name by reflection. An empty or unknown name
                ' falls through to the Else branch, which sends to every connected client.
                If subclass <> "" And Not client.[GetType]().GetProperty(subclass) Is Nothing Then
                    Dim check = client.[GetType]().GetProperty(subclass).GetValue(client)
                    If check Then
                        sock = client._client
                        Dim clientList = Nothing
                        ' The unit id is read from the message itself. "STATUS
                        ' DELAY_3.DELAYTIME=1200" loses its prefix and becomes "3.DELAYTIME=1200";
                        ' the part before the first dot, "3", is the id checked against the list.
                        Dim playerid As String = msg.Replace("STATUS DELAY_", "")
                        playerid = Split(playerid, ".")(0)
                        ' For the two time-to topics the property names differ from the list field
                        ' names (subTimeToBuild reads subtoTimeToBuildList), so this table is the
                        ' only link between them.
                        Select Case subclass
                            Case "subtoDelayTime"
                                clientList = client.subtoDelayTimeList
                            Case "subTimeToBuild"
                                clientList = client.subtoTimeToBuildList
                            Case "subTimeToExit"
                                clientList = client.subtoTimeToExitList
                            Case "subtoDelayTimeSeconds"
                                clientList = client.subtoDelayTimeSecondsList
                            Case "subtoBuild"
                                clientList = client.subtoBuildList
                            Case "subtoExit"
                                clientList = client.subtoExitList
                        End Select
                        ' clientList is declared without a type, so Contains is bound at run time
                        ' against the integer list, with the string id as its argument.
                        If Not clientList Is Nothing Then
                            If clientList.Contains(playerid) Then
                                Dim clientStream As NetworkStream = sock.GetStream()
                                Dim packet As Byte() = System.Text.Encoding.ASCII.GetBytes(msg)
                                client.log.Info("[TCP CONTROL TX] - " & client._client.Client.RemoteEndPoint.ToString & " - " & System.Text.Encoding.UTF8.GetString(packet, 0, packet.Length))
                                clientStream.Write(packet, 0, packet.Length)
                                clientStream.Flush()
                            End If
                        End If
                    End If
                Else
                    sock = client._client
                    If sock.Connected Then
                        Dim clientStream As NetworkStream = sock.GetStream()
                        Dim packet As Byte() = System.Text.Encoding.ASCII.GetBytes(msg)
                        clientStream.Write(packet, 0, packet.Length)
                        clientStream.Flush()
                    End If

                End If

            Catch ex As System.IO.IOException
                Try
                    ' Closes the socket only and leaves the list entry in place. Other exceptions
                    ' are ignored, so one client cannot stop the rest of the broadcast.
                    clients(i)._client.Close()
                Catch
                End Try
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Dispatches one command line on its first space-separated word, with all work done under the
    ''' shared messageLock. GET needs no login; every other verb except LOGIN needs whologgedin. A
    ''' handler that returns False gets the generic ERROR IN COMMAND reply. So does any exception a
    ''' handler throws, such as a failed Enum.Parse or CInt.
    ''' </summary>
    Public Sub ProcessMessage(ByVal str As String, theIP As String, ip As String)
        Try
            Dim a = Split(str, " ")

            SyncLock messageLock
                ' An empty first word, as from a blank line, produces no reply at all.
                If a(0) <> "" Then
                    If a(0) = "LOGIN" Then
                        ' LOGIN <user> <password>, checked against the users of bdsserver.db as the web
                        ' login checks them.
                        whologgedin = False
                        ' Needs at least a user word and a password word. The password is only the
                        ' third space-separated word, so a password containing a space cannot
                        ' match.
                        If a.Count > 2 Then
                            Dim name As String = a(1)
                            Dim user As bdsuser = db.GetCollection(Of bdsuser)("users").FindOne(Function(x) x.Username.Equals(name))
                            If user IsNot Nothing AndAlso PasswordHash.Decode(user.Password) = a(2) Then
                                whologgedin = True
                            End If
                        End If
                        ' Replies to every LOGIN attempt, successful or not. A failure uses the
                        ' same wording as the NOT LOGGED IN replies of the other commands.
                        SendMessage(If(whologgedin, "USER LOGGED IN", "ERROR IN COMMAND - NOT LOGGED IN") & vbCrLf)

                    ElseIf a(0) = "SET" Then
                        If whologgedin Then
                            If Not process_set_messages(str) Then
                                SendMessage("ERROR IN COMMAND" & vbCrLf)
                            End If
                        Else
                            SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                        End If
                    ElseIf a(0) = "ADD" Then
                        If whologgedin Then
                            If Not process_add_messages(str) Then
                                SendMessage("ERROR IN COMMAND" & vbCrLf)
                            End If
                        Else
                            SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                        End If
                    ElseIf a(0) = "DEL" Then
                        If whologgedin Then
                            If Not process_del_messages(str) Then
                                SendMessage("ERROR IN COMMAND" & vbCrLf)
                            End If
                        Else
                            SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                        End If
                    ElseIf a(0) = "GET" Then
                        ' The exact text GET DELAYUNITS lists all units. Every other GET goes
                        ' through GetDelayUnit and needs a DELAY_<id>. prefix.
                        If str = "GET DELAYUNITS" Then
                            SendDelayUnits()
                        ElseIf Not process_get_messages(str) Then
                            SendMessage("ERROR IN COMMAND" & vbCrLf)
                        End If
                    ElseIf a(0) = "SUB" Then
                        If whologgedin Then
                            If Not process_sub_messages(str) Then
                                SendMessage("ERROR IN COMMAND" & vbCrLf)
                            End If
                        Else
                            SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                        End If
                    ElseIf a(0) = "UNSUB" Then
                        If whologgedin Then
                            If Not process_unsub_messages(str) Then
                                SendMessage("ERROR IN COMMAND" & vbCrLf)
                            End If
                        Else
                            SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                        End If
                    Else
                        SendMessage("ERROR IN COMMAND" & vbCrLf)
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            SendMessage("ERROR IN COMMAND" & vbCrLf)
        End Try

    End Sub
    ''' <summary>
    ''' Closes only the socket. List membership and events are left to other paths.
    ''' </summary>
    Public Sub stop_server()
        _client.Close()
    End Sub
    ''' <summary>
    ''' Extracts the id between "DELAY_" and the first dot. Mid is 1-based while IndexOf is 0-based.
    ''' For "GET DELAY_2.BUILDRATE", "DELAY_" is at 4, so Mid starts at 11, which is the "2". The
    ''' dot is at 11, giving a length of 11 - 10 = 1 and the id "2". If Mid gets a negative length
    ''' it throws outside the Try, and ProcessMessage answers ERROR IN COMMAND.
    ''' </summary>
    Private Function GetDelayUnit(ByVal str As String) As DelayUnit
        Dim playerid As String = Mid(str, str.IndexOf("DELAY_") + 7, str.IndexOf(".") - (str.IndexOf("DELAY_") + 6))
        Try
            Return DelayUnits.Find(Function(x) x.playerid = playerid)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Handles DEL DELAY_&lt;id&gt;.TCPCONTROLPORT=... and TCPDATAPORT=..., sending one STATUS line
    ''' per listed port, then saves the unit's settings. found is True once a label is recognized,
    ''' even if every port failed, so per-port failures bring no ERROR IN COMMAND. An unknown id
    ''' leaves du Nothing, and the du.playerid access that follows throws into ProcessMessage's
    ''' catch.
    ''' </summary>
    Private Function process_del_messages(ByVal str As String) As Boolean
        Dim found As Boolean = False
        Dim du As DelayUnit = GetDelayUnit(str)
        ' Removes the exact command prefix, so the text must read DEL DELAY_<id>. with a single
        ' space and the id written as CStr(du.playerid) gives it.
        Dim tstr As String = str.Replace("DEL DELAY_" & CStr(du.playerid) & ".", "").Trim
        Dim tlabel As String
        ' The label is the text before the first "=", or the whole remainder when there is no "=".
        If tstr.Contains("=") Then
            tlabel = Microsoft.VisualBasic.Left(tstr, tstr.IndexOf("=")).Trim
        Else
            tlabel = tstr
        End If
        Select Case tlabel
            Case "TCPCONTROLPORT"
                Dim ports As String = Helpers.GetSetState(tstr, "TCPCONTROLPORT")
                ' The value is split on commas and each item trimmed, so a list of two ports gives
                ' two deletions and two STATUS replies.
                Dim args As String() = Split(ports, ",")
                For i = 0 To args.Count - 1
                    If du.DeleteTcpControlPort(CInt(args(i).Trim)) Then
                        SendMessage("STATUS TCPCONTROLPORT" & " " & args(i) & " " & "DELETED" & vbCrLf)
                    Else
                        SendMessage("STATUS TCPCONTROLPORT" & " " & args(i) & " " & "DEL FAILED" & vbCrLf)
                    End If
                Next
                found = True
            Case "TCPDATAPORT"
                Dim ports As String = Helpers.GetSetState(tstr, "TCPDATAPORT")
                Dim args As String() = Split(ports, ",")
                For i = 0 To args.Count - 1
                    If du.DeleteTcpDataPort(args(i).Trim) Then
                        SendMessage("STATUS TCPDATAPORT" & " " & args(i) & " " & "DELETED" & vbCrLf)
                    Else
                        SendMessage("STATUS TCPDATAPORT" & " " & args(i) & " " & "DEL FAILED" & vbCrLf)
                    End If
                Next
                found = True
            ' UDPDATAPORT and unknown labels leave found False. The caller then replies ERROR IN
            ' COMMAND and nothing is saved.
            Case "UDPDATAPORT"
            Case Else
        End Select
        If found Then
            du.SaveSetting()
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Same shape as process_del_messages, but it checks for an unknown unit first. Only
    ''' TCPDATAPORT is acted on: each comma-separated port is added with its own STATUS reply, and
    ''' settings are saved once afterwards. A non-numeric port makes CInt throw, ending in ERROR IN
    ''' COMMAND after any STATUS replies already sent for earlier ports.
    ''' </summary>
    Private Function process_add_messages(ByVal str As String) As Boolean
        Dim found As Boolean = False
        Dim du As DelayUnit = GetDelayUnit(str)
        If du Is Nothing Then
            Return False
        Else
            Dim tstr As String = str.Replace("ADD DELAY_" & CStr(du.playerid) & ".", "").Trim
            Dim tlabel As String
            If tstr.Contains("=") Then
                tlabel = Microsoft.VisualBasic.Left(tstr, tstr.IndexOf("=")).Trim
            Else
                tlabel = tstr
            End If
            Select Case tlabel
                Case "TCPDATAPORT"
                    Dim ports As String = Helpers.GetSetState(tstr, "TCPDATAPORT")
                    Dim args As String() = Split(ports, ",")
                    For i = 0 To args.Count - 1
                        If du.AddTcpDataPort(CInt(args(i).Trim), Nothing) Then
                            SendMessage("STATUS TCPDATAPORT" & " " & args(i) & " " & "ADDED" & vbCrLf)
                        Else
                            SendMessage("STATUS TCPDATAPORT" & " " & args(i) & " " & "FAILED" & vbCrLf)
                        End If
                    Next
                    found = True
                Case "UDPDATAPORT"
                Case Else
            End Select
            If found Then
                du.SaveSetting()
                Return True
            End If
            Return False
        End If
    End Function

    ''' <summary>
    ''' Applies a comma-separated list of LABEL=value settings to one unit; for example, "SET
    ''' DELAY_1.BUILDRATE=5,EXITRATE=5" sets both. If any item is recognized, the unit is saved once
    ''' and a refreshsettings notice goes to web clients. Unrecognized items are skipped without a
    ''' reply of their own. An exception midway leaves earlier items applied but not saved.
    ''' </summary>
    Private Function process_set_messages(ByVal str As String) As Boolean
        Dim found As Boolean = False
        Dim du As DelayUnit = GetDelayUnit(str)
        If du Is Nothing Then
            Return False
        Else
            Dim sargs As String = str.Replace("SET DELAY_" & CStr(du.playerid) & ".", "").Trim
            ' Because items are split on commas, no value can itself contain a comma.
            Dim args As String() = Split(sargs, ",")
            For x = 0 To args.Count - 1
                Dim tlabel As String
                ' A label before "=" is trimmed; an item without "=" is matched exactly as it
                ' stands.
                If args(x).Contains("=") Then
                    tlabel = Microsoft.VisualBasic.Left(args(x), args(x).IndexOf("=")).Trim
                Else
                    tlabel = args(x)
                End If
                Select Case tlabel
                    Case "CENSOR" : du.Censor = Helpers.GetSetState(args(x), "CENSOR") : found = True
                    Case "CENSORPOST" : du.CensorPost = Helpers.GetSetState(args(x), "CENSORPOST") : found = True
                    Case "COUGH" : du.Cough = Helpers.GetSetState(args(x), "COUGH") : found = True
                    Case "POSTCOUGH" : du.PostCough = Helpers.GetSetState(args(x), "POSTCOUGH") : found = True
                    ' Enum.Parse needs the text to name a member of the enum type. Anything else
                    ' throws, and the whole command answers ERROR IN COMMAND.
                    Case "DUMPMODE" : du.DumpMode.DumpMode = [Enum].Parse(GetType(DumpModeType.DELAYDUMPMODE), Helpers.GetSetState(args(x), "DUMPMODE")) : found = True
                    Case "OPENDEVICES" : du.OpenAudioDevices() : found = True
                    Case "WAVEINDEVICE" : du.WaveInDevice = Helpers.GetSetState(args(x), "WAVEINDEVICE") : found = True
                    Case "WAVEOUTDEVICE" : du.WaveOutDevice = Helpers.GetSetState(args(x), "WAVEOUTDEVICE") : found = True
                    ' Only the value RESET counts; any other ASIOSTATS value leaves found
                    ' unchanged.
                    Case "ASIOSTATS"
                        If Helpers.GetSetState(args(x), "ASIOSTATS") = "RESET" Then
                            AsioCallbackStats.Reset()
                            found = True
                        End If
                    Case "BUILDRATE" : du.BuildRate = CInt(Helpers.GetSetState(args(x), "BUILDRATE")) : found = True
                    Case "EXITRATE" : du.ExitRate = CInt(Helpers.GetSetState(args(x), "EXITRATE")) : found = True
                    Case "DELAYSIZE" : du.DelaySize = CInt(Helpers.GetSetState(args(x), "DELAYSIZE")) : found = True
                    Case "DUMPWRITEWAITTIME" : du.DumpWriteWaitTime = CInt(Helpers.GetSetState(args(x), "DUMPWRITEWAITTIME")) : found = True
                    Case "DELAYBUILDMODE" : du.BuildMode.BuildMode = CInt([Enum].Parse(GetType(BuildModeType.DELAYBUILDMODE), Helpers.GetSetState(args(x), "DELAYBUILDMODE"))) : found = True
                    Case "DELAYEXITMODE" : du.ExitMode.ExitMode = CInt([Enum].Parse(GetType(ExitModeType.DELAYEXITMODE), Helpers.GetSetState(args(x), "DELAYEXITMODE"))) : found = True
                    Case "DUMPSIZE" : du.DumpSize = CInt(Helpers.GetSetState(args(x), "DUMPSIZE")) : found = True
                    Case "DELAYINSERTMODE" : du.BuildMode.BuildInsertMode = [Enum].Parse(GetType(BuildModeType.INSERTMODE), Helpers.GetSetState(args(x), "DELAYINSERTMODE")) : found = True
                    ' Values other than BUILD, DUMP, DUMPALL and EXIT do nothing and leave found
                    ' unchanged. DUMP and DUMPALL differ only in the flag passed to DumpDelay.
                    Case "DELAYCONTROL"
                        If Helpers.GetSetState(args(x), "DELAYCONTROL") = "BUILD" Then
                            du.BuildDelay() : found = True
                        ElseIf Helpers.GetSetState(args(x), "DELAYCONTROL") = "DUMP" Then
                            du.DumpDelay(False) : found = True
                        ElseIf Helpers.GetSetState(args(x), "DELAYCONTROL") = "DUMPALL" Then
                            du.DumpDelay(True) : found = True
                        ElseIf Helpers.GetSetState(args(x), "DELAYCONTROL") = "EXIT" Then
                            found = True
                            du.ExitDelay(-1)
                        End If
                    Case "UDPDATAPORT"
                    Case Else
                        ' Data-port items carry ids in dotted form. "DATAPORT.2.TX.4.ENABLE=TRUE"
                        ' splits on dots into DATAPORT, 2, TX, 4 and ENABLE=TRUE, so dp(1) is the
                        ' channel's controlid "2" and dp(3) is the sender's ctlid "4". Without
                        ' ".TX." the item targets the channel itself through dp(1). Their labels
                        ' contain dots and match no named Case, which is why they arrive here.
                        If args(x).Contains("DATAPORT.") Then
                            If args(x).Contains(".TX.") Then
                                Dim dp() As String = args(x).Split(".")
                                Dim en As String = Helpers.GetSetState(args(x), "ENABLE")
                                Dim channel As dataChannel = du.dataPortList.Find(Function(item) item.controlid = CInt(dp(1)))
                                If Not channel Is Nothing Then
                                    ' A value containing "&" makes the change exclusive across the
                                    ' channel's senders. With TRUE, the named sender is enabled
                                    ' and every other one disabled; with FALSE, the named one is
                                    ' disabled and every other one enabled. found is set only when
                                    ' the value holds TRUE or FALSE and the channel has at least
                                    ' one sender.
                                    If en.Contains("&") Then
                                        For i = 0 To channel.senders.Count - 1
                                            If en.Contains("TRUE") Then
                                                If channel.senders(i).ctlid = CInt(dp(3)) Then
                                                    channel.senders(i).enabled = True
                                                Else
                                                    channel.senders(i).enabled = False
                                                End If
                                                found = True
                                            ElseIf en.Contains("FALSE") Then
                                                If channel.senders(i).ctlid = CInt(dp(3)) Then
                                                    channel.senders(i).enabled = False
                                                Else
                                                    channel.senders(i).enabled = True
                                                End If
                                                found = True
                                            End If
                                        Next
                                    Else
                                        ' Without "&", the ENABLE value is assigned directly to
                                        ' every matching sender. FindAll returns an empty list
                                        ' rather than Nothing, so found becomes True even when no
                                        ' sender matches.
                                        Dim senders = channel.senders.FindAll(Function(item) item.ctlid = CInt(dp(3)))
                                        If Not senders Is Nothing Then
                                            senders.ForEach(Sub(item) item.enabled = en)
                                            found = True
                                        End If
                                    End If

                                End If
                            Else
                                Dim dp() As String = args(x).Split(".")
                                Dim en As String = Helpers.GetSetState(args(x), "ENABLE")
                                ' Same exclusive rule as for senders, applied across all data
                                ' channels of the unit and comparing controlid with Int(dp(1)).
                                If en.Contains("&") Then
                                    For i = 0 To du.dataPortList.Count - 1
                                        If en.Contains("TRUE") Then
                                            If du.dataPortList(i).controlid = Microsoft.VisualBasic.Int(dp(1)) Then
                                                du.dataPortList(i).enabled = True
                                            Else
                                                du.dataPortList(i).enabled = False
                                            End If
                                            found = True
                                        ElseIf en.Contains("FALSE") Then
                                            If du.dataPortList(i).controlid = Microsoft.VisualBasic.Int(dp(1)) Then
                                                du.dataPortList(i).enabled = False
                                            Else
                                                du.dataPortList(i).enabled = True
                                            End If
                                            found = True
                                        End If
                                    Next
                                Else
                                    Dim channels = du.dataPortList.FindAll(Function(item) item.controlid = CInt(dp(1)))
                                    If Not channels Is Nothing Then
                                        channels.ForEach(Sub(item) item.enabled = en)
                                        found = True
                                    End If
                                End If
                            End If
                        End If
                End Select
            Next
            ' The refresh notice is sent once per command, not once per item.
            If found Then
                du.SaveSetting()
                Dim jsonStr As JArray = New JArray(
                    New JObject(
                            New JProperty("refreshsettings", "{""status"":""refreshsettings""}")
                        )
                    )
                RaiseEvent WebsocketSend(jsonStr.ToString)
                Return True
            End If
            Return False
        End If
    End Function
    ''' <summary>
    ''' Sends the unit list as one block: "STATUS", a CRLF, "BEGIN", one "ID=&lt;id&gt;
    ''' NAME=&lt;name&gt;" line per unit, then "END" and a final CRLF. An empty list still sends
    ''' BEGIN and END.
    ''' </summary>
    Private Sub SendDelayUnits()
        Dim str As String = vbCrLf & "BEGIN" & vbCrLf
        For i = 0 To DelayUnits.Count - 1
            str = str & "ID=" & CStr(DelayUnits(i).playerid) & " NAME=" & DelayUnits(i).DelayUnitName & vbCrLf
        Next
        str = str & "END"
        SendMessage("STATUS" & str & vbCrLf)
    End Sub

    ''' <summary>
    ''' Reads one or more comma-separated keys of one unit and answers them in a single reply,
    ''' "STATUS DELAY_&lt;id&gt;.KEY=VALUE,KEY=VALUE", in request order and upper-cased, device
    ''' names included. Unknown keys get an empty slot and are left out. If no key is known, no
    ''' STATUS is sent and the False return makes ProcessMessage reply ERROR IN COMMAND.
    ''' </summary>
    Private Function process_get_messages(ByVal str As String) As Boolean
        Dim found As Boolean = False
        Dim du As DelayUnit = GetDelayUnit(str)
        If du Is Nothing Then
            Return False
        Else
            Dim vargs As String = str.Replace("GET DELAY_" & CStr(du.playerid) & ".", "").Trim
            Dim args As String() = Split(vargs, ",")
            ' VB array bounds are inclusive, so this holds one slot per key plus one extra slot
            ' that stays empty.
            Dim values(Split(vargs, ",").Count) As String
            For x = 0 To args.Count - 1
                Dim tstr = args(x).Trim
                Select Case tstr
                    Case "WAVEINDEVICE"
                        ' List keys (the device lists, the ports and DATAPORT) put a multi-line
                        ' BEGIN ... END block into their slot, so the combined reply spans several
                        ' lines.
                        Dim str2 = vbCrLf & "BEGIN" & vbCrLf
                        Dim indevices = du.GetWaveInDevices()
                        For d = 0 To indevices.Count - 1
                            If indevices IsNot Nothing Then
                                str2 = str2 & "ID=" & d.ToString & " NAME=" & indevices(d).FriendlyName & vbCrLf
                            End If
                        Next
                        str2 = str2 & "END"
                        values(x) = str2
                        found = True
                    Case "WAVEOUTDEVICE"
                        Dim str2 = vbCrLf & "BEGIN" & vbCrLf
                        Dim outdevices = du.GetWaveOutDevices()
                        For d = 0 To outdevices.Count - 1
                            If outdevices IsNot Nothing Then
                                str2 = str2 & "ID=" & d.ToString & " NAME=" & outdevices(d).FriendlyName & vbCrLf
                            End If
                        Next
                        str2 = str2 & "END"
                        values(x) = str2
                        found = True
                    Case "DELAYSTATE"
                        values(x) = ("DELAYSTATE=" & System.Enum.GetName(GetType(DelayState.State), du.DelayStatus).Replace("_", " "))
                        found = True
                    Case "DELAYSAFE"
                        values(x) = ("DELAYSAFE=" & CStr(du.DelaySafe))
                        found = True
                    Case "ASIOSTATS"
                        values(x) = ("ASIOSTATS=" & AsioCallbackStats.Report())
                        found = True
                    Case "BUILDRATE"
                        values(x) = ("BUILDRATE=" & CStr(du.BuildRate))
                        found = True
                    Case "EXITRATE"
                        values(x) = ("EXITRATE=" & CStr(du.ExitRate))
                        found = True
                    Case "DELAYTIME"
                        values(x) = ("DELAYTIME=" & CStr(du._totalSamplesDelayTime))
                        found = True
                    Case "DELAYTIMESECONDS"
                        ' Rounds totalSamples divided by 1000: 12345 gives 12.345 and is reported
                        ' as 12. Math.Round uses banker's rounding, so 2500 gives 2 and 3500 gives
                        ' 4.
                        values(x) = ("DELAYTIMESECONDS=" & CStr(Math.Round((du.totalSamples / 1000))))
                        found = True
                    Case "AVGDELAYTIME"
                        values(x) = ("AVGDELAYTIME=" & CStr(du.AverageDelayTime))
                        found = True
                    Case "PROCESSEDSAMPLES"
                        values(x) = ("PROCESSEDSAMPLES=" & CStr(du.processSamples))
                        found = True
                    Case "UNPROCESSEDSAMPLES"
                        values(x) = ("UNPROCESSEDSAMPLES=" & CStr(du.unprocessSamples))
                        found = True
                    Case "DELAYEDSAMPLES"
                        values(x) = ("DELAYEDSAMPLES=" & du.totalSamples)
                        found = True
                    Case "DELAYSIZE"
                        values(x) = ("DELAYSIZE=" & CStr(du.DelaySize))
                        found = True
                    Case "DUMPWRITEWAITTIME"
                        values(x) = ("DUMPWRITEWAITTIME=" & CStr(du.DumpWriteWaitTime))
                        found = True
                    Case "DELAYBUILDMODE"
                        values(x) = ("DELAYBUILDMODE=" & du.BuildMode.ToString)
                        found = True
                    Case "DELAYEXITMODE"
                        values(x) = ("DELAYEXITMODE=" & du.ExitMode.ToString)
                        found = True
                    Case "DUMPSIZE"
                        values(x) = ("DUMPSIZE=" & CStr(du.DumpSize))
                        found = True
                    Case "DELAYINSERTMODE"
                        values(x) = ("DELAYINSERTMODE=" & du.BuildMode.BuildInsertMode)
                        found = True
                    Case "TCPCONTROLPORT"
                        Dim str2 = vbCrLf & "BEGIN" & vbCrLf
                        Dim tcpcontrolports = du.GetTcpControlPorts()
                        For d As Integer = 0 To tcpcontrolports.Count - 1
                            If tcpcontrolports IsNot Nothing Then
                                str2 = str2 & "PORT=" & tcpcontrolports(d).port.ToString & vbCrLf
                            End If
                        Next
                        str2 = str2 & "END"
                        values(x) = str2
                        found = True
                    Case "TCPDATAPORT"
                        Dim str2 = vbCrLf & "BEGIN" & vbCrLf
                        Dim tcpdataports = du.GetTcpDataPorts()
                        For d As Integer = 0 To tcpdataports.Count - 1
                            If tcpdataports IsNot Nothing Then
                                str2 = str2 & "PORT=" & tcpdataports(d).port.ToString & vbCrLf
                            End If
                        Next
                        str2 = str2 & "END"
                        values(x) = str2
                        found = True
                    Case "DATAPORT"
                        ' Unlike the other list keys, this block starts with the word DATAPORT.
                        ' Each channel line is followed by one line per sender giving its type,
                        ' address and port.
                        Dim str2 = "DATAPORT" & vbCrLf & "BEGIN" & vbCrLf
                        For z = 0 To du.dataPortList.Count - 1
                            str2 = str2 & "ID=" & du.dataPortList(z).controlid & " NAME=" & du.dataPortList(z).name.ToString & " DATATYPE=" & System.Enum.GetName(GetType(dataType), du.dataPortList(z).receiver.type) & " RXPORT=" & du.dataPortList(z).port.ToString & " ENABLE=" & du.dataPortList(z).enabled.ToString & vbCrLf
                            For i = 0 To du.dataPortList(z).senders.Count - 1
                                str2 = str2 & "DATATYPE=" & System.Enum.GetName(GetType(dataType), du.dataPortList(z).senders(i).type) & " TXADDRESS=" & du.dataPortList(z).senders(i).address.ToString & " TXPORT=" & CStr(du.dataPortList(z).senders(i).port) & vbCrLf
                            Next
                        Next
                        str2 = str2 & "END"
                        values(x) = str2
                        found = True
                End Select
            Next
            ' Joins the filled slots with commas, skipping the slots of unknown keys.
            Dim s As String = ""
            If Split(vargs, ",").Count > 0 Then
                For i = 0 To Split(vargs, ",").Count - 1
                    If values(i) <> "" Then
                        If i = 0 Then
                            s = values(i).ToUpper
                        Else
                            s = s & "," & values(i).ToUpper
                        End If
                    End If
                Next
            End If
            If s <> "" Then
                ' The id is written back as CStr(du.playerid), which keeps the "STATUS
                ' DELAY_<id>." form that broadcastmessage parses ids from.
                SendMessage("STATUS" & " DELAY_" & CStr(du.playerid) & "." & s & vbCrLf)
            End If
            If found Then
                Return True
            End If
            Return False
        End If
    End Function
    ''' <summary>
    ''' Subscribes this connection to push topics for one unit. Each known key appends the unit id
    ''' to its list and sets the flag that broadcastmessage checks. The reply line starts with SUB.
    ''' DELAYTIME, TIMETOBUILD, TIMETOEXIT and DELAYTIMESECONDS also carry a STATUS line with the
    ''' current value, so the client has that value at once.
    ''' </summary>
    Private Function process_sub_messages(ByVal str As String) As Boolean
        Dim found As Boolean = False
        Dim du As DelayUnit = GetDelayUnit(str)
        If du Is Nothing Then
            Return False
        Else
            Dim vargs As String = str.Replace("SUB DELAY_" & CStr(du.playerid) & ".", "").Trim
            Dim args As String() = Split(vargs, ",")
            Dim values(Split(vargs, ",").Count) As String
            For x = 0 To args.Count - 1
                Dim tstr = args(x).Trim
                Select Case tstr
                    Case "BUILD"
                        subtoBuildList.Add(du.playerid)
                        subtoBuild = True
                        values(x) = ("BUILD=TRUE")
                        found = True
                    Case "EXIT"
                        subtoExitList.Add(du.playerid)
                        subtoExit = True
                        values(x) = ("EXIT=TRUE")
                        found = True
                    Case "DELAYTIME"
                        subtoDelayTime = True
                        subtoDelayTimeList.Add(du.playerid)
                        ' The embedded CRLF makes this slot two lines, and the later ToUpper
                        ' applies to both of them.
                        values(x) = ("DELAYTIME=TRUE" & vbCrLf & "STATUS" & " DELAY_" & CStr(du.playerid) & ".DELAYTIME=" & CStr(du.totalSamples))
                        found = True
                    Case "TIMETOBUILD"
                        subTimeToBuild = True
                        subtoTimeToBuildList.Add(du.playerid)
                        values(x) = ("TIMETOBUILD=TRUE" & vbCrLf & "STATUS" & " DELAY_" & CStr(du.playerid) & ".TIMETOBUILD=" & CStr(du.TimeToBuild))
                        found = True
                    Case "TIMETOEXIT"
                        subTimeToExit = True
                        subtoTimeToExitList.Add(du.playerid)
                        values(x) = ("TIMETOEXIT=TRUE" & vbCrLf & "STATUS" & " DELAY_" & CStr(du.playerid) & ".TIMETOEXIT=" & CStr(du.TimeToExit))
                        found = True
                    Case "DELAYTIMESECONDS"
                        subtoDelayTimeSeconds = True
                        subtoDelayTimeSecondsList.Add(du.playerid)
                        values(x) = ("DELAYTIMESECONDS=TRUE" & vbCrLf & "STATUS" & " DELAY_" & CStr(du.playerid) & ".DELAYTIMESECONDS=" & CStr(Math.Round((du.totalSamples / 1000))))
                        found = True
                End Select
            Next
            Dim s As String = ""
            If Split(vargs, ",").Count > 0 Then
                For i = 0 To Split(vargs, ",").Count - 1
                    If values(i) <> "" Then
                        If i = 0 Then
                            s = values(i).ToUpper
                        Else
                            s = s & "," & values(i).ToUpper
                        End If
                    End If
                Next
            End If
            If s <> "" Then
                SendMessage("SUB" & " DELAY_" & CStr(du.playerid) & "." & s & vbCrLf)
            End If
            If found Then
                Return True
            End If
            Return False
        End If
    End Function
    ''' <summary>
    ''' Reverses SUB for BUILD, EXIT, DELAYTIME and DELAYTIMESECONDS; any other topic leaves an
    ''' empty slot. Remove drops one occurrence of the id, but the flag is cleared for the whole
    ''' connection. broadcastmessage therefore stops that topic for every unit still listed until a
    ''' new SUB sets the flag again.
    ''' </summary>
    Private Function process_unsub_messages(ByVal str As String) As Boolean
        Dim found As Boolean = False
        Dim du As DelayUnit = GetDelayUnit(str)
        If du Is Nothing Then
            Return False
        Else
            Dim vargs As String = str.Replace("UNSUB DELAY_" & CStr(du.playerid) & ".", "").Trim
            Dim args As String() = Split(vargs, ",")
            Dim values(Split(vargs, ",").Count) As String
            For x = 0 To args.Count - 1
                Dim tstr = args(x).Trim
                Select Case tstr
                    Case "BUILD"
                        subtoBuildList.Remove(du.playerid)
                        subtoBuild = False
                        values(x) = ("BUILD=FALSE")
                        found = True
                    Case "EXIT"
                        subtoExitList.Remove(du.playerid)
                        subtoExit = False
                        values(x) = ("EXIT=FALSE")
                        found = True
                    Case "DELAYTIME"
                        subtoDelayTimeList.Remove(du.playerid)
                        subtoDelayTime = False
                        values(x) = ("DELAYTIME=FALSE")
                        found = True
                    Case "DELAYTIMESECONDS"
                        subtoDelayTimeSecondsList.Remove(du.playerid)
                        subtoDelayTimeSeconds = False
                        values(x) = ("DELAYTIMESECONDS=FALSE")
                        found = True
                End Select
            Next
            Dim s As String = ""
            If Split(vargs, ",").Count > 0 Then
                For i = 0 To Split(vargs, ",").Count - 1
                    If values(i) <> "" Then
                        If i = 0 Then
                            s = values(i).ToUpper
                        Else
                            s = s & "," & values(i).ToUpper
                        End If
                    End If
                Next
            End If
            ' The reply uses the SUB verb here too, with each topic reported as =FALSE.
            If s <> "" Then
                SendMessage("SUB" & " DELAY_" & CStr(du.playerid) & "." & s & vbCrLf)
            End If
            If found Then
                Return True
            End If
            Return False
        End If

    End Function

End Class
