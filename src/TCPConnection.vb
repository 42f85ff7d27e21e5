Imports System.Net.Sockets

''' <summary>
''' Client link to a text peer (Axia LWRP, Wheatstone blade, TCP data sender). Connect runs in the
''' background: Connected is raised once the link is up, each read is raised as DataReceived text,
''' a failed connect raises SockError and a link the peer drops raises Disconnected. A Disconnect
''' by the owner raises nothing. Connect may be called again after a failure or a drop.
''' </summary>
Public Class TCPConnection
    Public Const DefaultSendTimeoutMs As Integer = 5000
    ' Zero waits without limit: links are idle for long stretches.
    Public Const DefaultReceiveTimeoutMs As Integer = 0

    Public Delegate Sub ConnectedEventHandler(ByVal sender As TCPConnection)
    Public Delegate Sub DisconnectedEventHandler(ByVal sender As TCPConnection, ByVal e As Exception)
    Public Delegate Sub SockErrorEventHandler(ByVal errormsg As String, ByVal sender As TCPConnection)
    Public Delegate Sub DataReceivedEventHandler(ByVal sender As TCPConnection, ByVal Data As String, ByVal BytesReceived As Long)
    Public Delegate Sub connectFailedEventHandler()

    Public Event Connected As ConnectedEventHandler
    Public Event Disconnected As DisconnectedEventHandler
    Public Event SockError As SockErrorEventHandler
    Public Event DataReceived As DataReceivedEventHandler
    ''' <summary>Raised (before SockError) when the address cannot be resolved at all.</summary>
    Public Event connectFailed As connectFailedEventHandler

    Private _client As TcpClient
    Private _stream As NetworkStream
    Private _connected As Boolean
    Private ReadOnly _lock As New Object
    Private ReadOnly _sendLock As New Object

    Public Sub New(address As String, port As Integer)
        Me.address = address
        Me.port = port
    End Sub

    Public Property address As String
    Public Property port As Integer

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return _connected
        End Get
    End Property

    ''' <summary>
    ''' Starts a connect attempt unless one is running or the link is up.
    ''' </summary>
    Public Sub Connect()
        Dim client As TcpClient
        SyncLock _lock
            If _client IsNot Nothing Then Exit Sub
            client = New TcpClient()
            client.SendTimeout = DefaultSendTimeoutMs
            client.ReceiveTimeout = DefaultReceiveTimeoutMs
            _client = client
        End SyncLock
        Dim t As New Thread(Sub() Run(client))
        t.IsBackground = True
        t.Name = "TCPConnection " & address & ":" & port
        t.Start()
    End Sub

    Private Function IsCurrent(client As TcpClient) As Boolean
        SyncLock _lock
            Return _client Is client
        End SyncLock
    End Function

    ' Drops the link if it is still the current one; returns False when the owner already did.
    Private Function Release(client As TcpClient) As Boolean
        SyncLock _lock
            If _client IsNot client Then Return False
            _client = Nothing
            _stream = Nothing
            _connected = False
        End SyncLock
        Try
            client.Close()
        Catch
        End Try
        Return True
    End Function

    Private Sub Run(client As TcpClient)
        Dim stream As NetworkStream
        Try
            client.Connect(address, port)
            stream = client.GetStream()
        Catch ex As Exception
            If Release(client) Then
                Dim se = TryCast(ex, SocketException)
                Try
                    If TypeOf ex Is ArgumentException OrElse (se IsNot Nothing AndAlso (se.SocketErrorCode = SocketError.HostNotFound OrElse se.SocketErrorCode = SocketError.NoData)) Then
                        RaiseEvent connectFailed()
                    End If
                    RaiseEvent SockError(ex.Message, Me)
                Catch
                End Try
            End If
            Exit Sub
        End Try

        SyncLock _lock
            If _client IsNot client Then
                Try
                    client.Close()
                Catch
                End Try
                Exit Sub
            End If
            _stream = stream
            _connected = True
        End SyncLock

        Try
            RaiseEvent Connected(Me)
        Catch
        End Try

        Dim decoder As Decoder = Encoding.UTF8.GetDecoder()
        Dim buffer(8191) As Byte
        Dim reason As Exception = Nothing
        Do
            Dim n As Integer
            Try
                n = stream.Read(buffer, 0, buffer.Length)
            Catch ex As Exception
                reason = ex
                Exit Do
            End Try
            If n < 1 Then
                reason = New SocketException(CInt(SocketError.ConnectionReset))
                Exit Do
            End If
            Dim chars(decoder.GetCharCount(buffer, 0, n) - 1) As Char
            decoder.GetChars(buffer, 0, n, chars, 0)
            Try
                RaiseEvent DataReceived(Me, New String(chars), n)
            Catch
            End Try
        Loop While IsCurrent(client)

        If Release(client) Then
            Try
                RaiseEvent Disconnected(Me, reason)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>Closes the link without raising Disconnected.</summary>
    Public Sub Disconnect()
        Dim client As TcpClient
        SyncLock _lock
            client = _client
            _client = Nothing
            _stream = Nothing
            _connected = False
        End SyncLock
        If client IsNot Nothing Then
            Try
                client.Close()
            Catch
            End Try
        End If
    End Sub

    Public Sub Dispose()
        Disconnect()
    End Sub

    Public Sub SendData(data As String)
        If data Is Nothing Then Exit Sub
        SendData(Encoding.UTF8.GetBytes(data))
    End Sub

    ''' <summary>Nothing is sent, and nothing thrown, while the link is down.</summary>
    Public Sub SendData(data As Byte())
        Dim stream As NetworkStream
        SyncLock _lock
            stream = _stream
        End SyncLock
        If stream Is Nothing OrElse data Is Nothing Then Exit Sub
        Try
            SyncLock _sendLock
                stream.Write(data, 0, data.Length)
            End SyncLock
        Catch
        End Try
    End Sub
End Class
