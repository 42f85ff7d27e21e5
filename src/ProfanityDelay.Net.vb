Partial Public Class ProfanityDelay

    ''' <summary>
    ''' Stops the TCP control listener, so the restart after a listen failure can bind the port
    ''' again.
    ''' </summary>
    Public Sub StopBdsControlServer()
        If Not new_server Is Nothing Then
            new_server.StopListening()
        End If
    End Sub

End Class
