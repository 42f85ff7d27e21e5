' Opens a TCP listener on every local address at one port and accepts clients in a blocking loop.
' Each accepted client is wrapped in a tcpControlData with the shared DelayUnit, port and log, and
' is kept in connectedclients. Listen must succeed before ListenStart runs. Closing the listener
' from another thread makes the accept throw, which ends the loop.
Imports System.Net
Imports System.Net.Sockets
Imports LiteDB
Imports log4net

Public Class tcpServerData
    Public port As Integer
    Private listener As TcpListener
    Public all_servers As New List(Of tcpServerData)
    Public stop_server As Boolean = False
    Public delayUnit As DelayUnit
    Public datalogger As ILog
    Public log As ILog
    Public id As String = Guid.NewGuid().ToString()
    Public connectedclients As New List(Of tcpControlData)

    Sub New(ByVal port As Integer, delayUnit As DelayUnit, Optional guid As String = Nothing)
        MyBase.New()
        Me.port = port
        Me.delayUnit = delayUnit
        ' The logger name uses the freshly generated id, because the guid argument replaces id
        ' only afterwards.
        log = log4net.LogManager.GetLogger("TCPAppender" + id)
        If Not log4net.LogManager.GetRepository().Configured Then log4net.Config.BasicConfigurator.Configure()
        Logger4net.SetLevel("TCPAppender" + id, "INFO")
        Dim appender As log4net.Appender.IAppender

        appender = Logger4net.CreateFileAppender("TCPAppender_" + id, System.AppDomain.CurrentDomain.BaseDirectory + "\logs\tcp\tcpdataserver.log")
        Logger4net.AddAppender(log, appender)

        If Not guid Is Nothing Then
            id = guid
        End If
        Me.listener = New TcpListener(IPAddress.Any, port)
        all_servers.Add(Me)
    End Sub
    Public Sub DumpQueuedCommand()
        connectedclients.ForEach(Sub(x) x.DumpQueuedCommand())
    End Sub
    Function Listen() As Boolean
        Try
            Me.listener.Start()
        Catch ex As Exception
            ' A failed start, such as a port already in use, is reported as False instead of an
            ' exception.
            Return False
        End Try
        Return True
    End Function
    Sub ListenStart()
        Try
            ' The loop ends only when AcceptTcpClient throws.
            While (True)
                Dim client As TcpClient = listener.AcceptTcpClient()
                ' A client reset before it is set up fails alone; the loop goes on accepting.
                Try
                    connectedclients.Add(New tcpControlData(client, delayUnit, port, log))
                Catch ex As Exception
                    client.Close()
                End Try
            End While
        Catch ex As Exception

        End Try
        Me.listener.Stop()
    End Sub

    ''' <summary>
    ''' Stopping the listener unblocks the accept in ListenStart.
    ''' </summary>
    Sub StopListening()
        listener.Stop()
        Me.listener.Stop
        Me.listener.Server.Close
    End Sub

    Public Event ListenFail()
End Class
