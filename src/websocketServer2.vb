''' <summary>
''' Accepts TCP clients on a port on every interface and hands each one, with the shared DelayUnits
''' list and SSL settings, to a new websocketControl. Listen blocks in that accept loop until
''' accepting fails, then raises RaiseFailure; StopListening, called from elsewhere, closes the
''' listener and so ends the loop.
''' </summary>
Public Class websocketServer2

    Public port As Integer
    Dim listener As System.Net.Sockets.TcpListener
    Public stop_server As Boolean = False
    ''' <summary>
    ''' Each constructed instance is added here, and this class never removes it.
    ''' </summary>
    Public Shared all_servers As New List(Of websocketServer2)

    Public Event RaiseFailure(ByVal port As Integer)

    Public DelayUnits As List(Of DelayUnit)

    Public useSsl As Boolean = False
    Public sslcert As String = ""
    Public sslpass As String = ""

    Public Sub New(ByVal port As Integer, ByVal form As List(Of DelayUnit), usessl As Boolean, sslcert As String, sslpass As String)
        Me.port = port
        DelayUnits = form
        useSsl = usessl
        Me.sslcert = sslcert
        Me.sslpass = sslpass
        listener = New System.Net.Sockets.TcpListener(System.Net.IPAddress.Any, port)
        all_servers.Add(Me)
    End Sub


    Public Sub Listen()

        Try
            listener.Start()
        Catch ex As Exception
            ' Start can fail, for example when the port is already bound; Listen then returns
            ' without accepting.
            RaiseEvent RaiseFailure(port)
            Return
        End Try

        Try
            While True
                ' Each client gets its own websocketControl, and the loop keeps no reference to
                ' it.
                Dim socket = New websocketControl(listener.AcceptTcpClient, DelayUnits, useSsl, sslcert, sslpass)
            End While
        Catch ex As Exception
            ' StopListening closing the listener while AcceptTcpClient is blocked also lands here.
            RaiseEvent RaiseFailure(port)
        End Try

        ' StopListening may already have set listener to Nothing.
        Dim currentListener = listener
        If currentListener IsNot Nothing Then
            currentListener.Stop()
        End If

    End Sub

    Public Sub StopListening()

        listener.Stop()
        listener.Stop()
        listener.Server.Close()
        listener = Nothing

    End Sub

End Class
