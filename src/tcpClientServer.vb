Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports Newtonsoft.Json
Imports log4net

''' <summary>
''' One instance per accepted TcpClient. The constructor registers it in AllConnectedClientList
''' and starts the first async read, so the read loop runs as soon as it is built.
''' </summary>
Public Class tcpClientServer
    'This Object gets created when a Client Connects to us.
    '1 Object per socket. We are a Server to clients so multiple clients can connect but this will get instantiated only for an actual connection. 
    'So it can handle multiple streams of receive and send data.
    Private _client As TcpClient    'Our Instance to the client 
    Dim data As Byte()
    Public Event dataReceived(ByVal data As Byte(), ByVal length As Integer)    'Event Raised when we receive data
    Public Event Disconnected(ByVal sender As tcpClientServer)     'Event Raised when the Client Disconnects
    Public port As Integer 'Server port , local to service.
    Public id As String = Guid.NewGuid().ToString()
    Private _clientIP As String
    ''' <summary>
    ''' Every change to and walk of AllConnectedClientList takes this mutex, because instances
    ''' on different threads add and remove themselves.
    ''' </summary>
    Shared AllClientsMutex As New Mutex
    Public Shared AllConnectedClientList As New List(Of tcpClientServer)
    Public log As ILog
    Public Sub New(ByVal client As TcpClient, ByVal port As Integer, log As ILog)   'Constructor 
        Me.log = log
        Me._client = client
        Me._client.SendTimeout = TCPConnection.DefaultSendTimeoutMs
        Me._client.ReceiveTimeout = TCPConnection.DefaultReceiveTimeoutMs
        Me._clientIP = client.Client.RemoteEndPoint.ToString()
        Me.port = port

        'Add to list
        AllClientsMutex.WaitOne()
        Try
            AllConnectedClientList.Add(Me)
        Finally
            AllClientsMutex.ReleaseMutex()
        End Try

        ' Sized to ReceiveBufferSize because every BeginRead asks for that many bytes into
        ' this same array.
        ReDim data(Me._client.ReceiveBufferSize - 1)
        Me._client.GetStream().BeginRead(Me.data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
    End Sub
    ''' <summary>
    ''' This overload sets no log, so every log line is skipped for this client. A failure during
    ''' setup closes the client and takes it off the list.
    ''' </summary>
    Public Sub New(ByVal client As TcpClient, ByVal port As Integer)   'Constructor 
        Try
            Me._client = client
            Me._client.SendTimeout = TCPConnection.DefaultSendTimeoutMs
            Me._client.ReceiveTimeout = TCPConnection.DefaultReceiveTimeoutMs
            Me._clientIP = client.Client.RemoteEndPoint.ToString()
            Me.port = port

            'Add to list
            AllClientsMutex.WaitOne()
            Try
                AllConnectedClientList.Add(Me)
            Finally
                AllClientsMutex.ReleaseMutex()
            End Try

            ReDim data(Me._client.ReceiveBufferSize - 1)
            Me._client.GetStream().BeginRead(Me.data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
        Catch ex As Exception
            CloseClient()
        End Try

    End Sub
    Private Sub CloseClient()
        ' _client is set to Nothing under the mutex, so a second call, even from another thread,
        ' does nothing and Disconnected is raised at most once.
        AllClientsMutex.WaitOne()
        Try
            If Not _client Is Nothing Then
                _client.Close()
                _client = Nothing
                _clientIP = Nothing
                'Remove from list
                AllConnectedClientList.Remove(Me)
                RaiseEvent Disconnected(Me)
            End If
        Finally
            AllClientsMutex.ReleaseMutex()
        End Try
    End Sub

    'This function is the CallBack function. Its what gets called when we have a bite (packet sent to us from the client)
    Public Sub ReceiveMessage(ByVal ar As System.IAsyncResult)
        Try
            If Not _client.Connected Then
                CloseClient()
                Exit Sub
            End If

            Dim read As Integer
            SyncLock _client.GetStream
                read = _client.GetStream.EndRead(ar)
            End SyncLock

            ' EndRead returns 0 when the remote side has closed the connection.
            If read < 1 Then
                CloseClient()
                Exit Sub
            End If


            ' Exceptions from logging or event handlers are swallowed here so one bad message
            ' does not end the read loop.
            Try

                ' The bytes are copied out because data is reused by the next BeginRead, so
                ' handlers keep their own array of exactly read bytes.
                Dim new_data(read - 1) As Byte
                Array.Copy(data, new_data, read)

                'The below lines do nothing. its for debugging , got fucked with when the server went down.
                Dim localIp As String = CType(_client.Client.LocalEndPoint, IPEndPoint).Address.ToString
                Dim ipadd As IPAddress = IPAddress.Parse(localIp)
                If (log IsNot Nothing) Then
                    log.Info("[TCP RX]:" + _client.Client.RemoteEndPoint.ToString() + " - " + System.Text.Encoding.UTF8.GetString(Helpers.ConvertNonAscii(new_data), 0, read))
                End If
                RaiseEvent dataReceived(new_data, read)
            Catch ex As Exception
            End Try

            ' The next read is started only after this message is handled. Only one read is
            ' ever pending, so handlers see messages in arrival order.
            SyncLock _client.GetStream
                If _client.Connected Then
                    _client.GetStream.BeginRead(data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
                End If
            End SyncLock
        Catch ex As Exception
            'client disconnected. 
            CloseClient()
        End Try
    End Sub

    Public Sub SendMessage(ByVal message As String)
        'Code to send data. 
        Try
            Dim packet As Byte()
            SyncLock _client.GetStream
                Dim nstream As NetworkStream = _client.GetStream
                ' ASCII encoding turns any non-ASCII character into '?'.
                packet = ASCIIEncoding.ASCII.GetBytes(message)
                If _client.Connected Then
                    If log IsNot Nothing Then
                        log.Info("[TCP TX] - " + _client.Client.RemoteEndPoint.ToString() + " - " + System.Text.Encoding.UTF8.GetString(Helpers.ConvertNonAscii(packet), 0, packet.Length))
                    End If
                    nstream.Write(packet, 0, packet.Length)
                    nstream.Flush()
                End If
            End SyncLock
        Catch ex As Exception
            If log IsNot Nothing Then
                log.Error("[TCP TX ERROR] - " + _clientIP + " - " + ex.Message)
            End If
            CloseClient()
        End Try
    End Sub

    Public Sub purgeConnectedClients()
        ' The walk holds the mutex, so read callbacks that take their clients off the list wait
        ' until it ends.
        AllClientsMutex.WaitOne()
        Try
            For i As Integer = 0 To AllConnectedClientList.Count - 1
                Dim Client As tcpClientServer = AllConnectedClientList(i)
                Try
                    Client._client.Close()
                Catch ex As Exception
                    Continue For
                End Try
            Next
        Finally
            AllClientsMutex.ReleaseMutex()
        End Try
    End Sub

    Public Sub disconnectConnectedClient(ip As String, port As String)
        AllClientsMutex.WaitOne()
        Try
            ' Walks backwards so CloseClient's removal does not shift entries that have not been
            ' visited yet.
            For i As Integer = AllConnectedClientList.Count - 1 To 0 Step -1
                Dim Client As tcpClientServer = AllConnectedClientList(i)
                If Client._clientIP = ip & ":" & port Then Client.CloseClient()
            Next
        Finally
            AllClientsMutex.ReleaseMutex()
        End Try
    End Sub

    Sub stop_server()
        Me._client.Close()
    End Sub

    Public Shared messageLock As String = ""
End Class
