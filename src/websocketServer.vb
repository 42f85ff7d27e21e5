Imports System.Net.Sockets
Imports System.Net

Public Class websocketServer

    Public Shared all_servers As New List(Of websocketServer)

    Public port As Integer
    Dim listener As TcpListener
    Public stop_server As Boolean = False
    Public DelayUnits As List(Of DelayUnit)

    Public Event RaiseFailure(ByVal port As Integer)

    Public Sub New(port As Integer, form As List(Of DelayUnit))
        Me.port = port

        DelayUnits = form

        listener = New TcpListener(IPAddress.Any, port)

        all_servers.Add(Me)
    End Sub

    Public Sub Listen()
        'listener.Start throws an exception when the port is already in use,
        'so its errors are caught separately
        Try
            listener.Start()
        Catch ex As Exception
            RaiseEvent RaiseFailure(port)
            Return
        End Try

        Try
            ' AcceptTcpClient blocks, and this loop ends only when it throws. StopListening
            ' stopping the listener is one way that happens. Each accepted client gets its own
            ' websocketControl.
            While True
                Dim client As New websocketControl(listener.AcceptTcpClient(), DelayUnits)
            End While
        Catch ex As Exception
            RaiseEvent RaiseFailure(port)
        End Try

        ' Read into a local because StopListening on another thread sets the field to Nothing.
        Dim currentListener = listener
        If currentListener IsNot Nothing Then
            currentListener.Stop()
        End If
    End Sub

    'stops the listener
    Public Sub StopListening()
        listener.Stop()
        listener.Stop()
        listener.Server.Close()
        listener = Nothing
    End Sub
End Class
