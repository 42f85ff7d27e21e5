Partial Public Class ProfanityDelay

    ''' <summary>
    ''' Stops the TCP control listener, so the restart after a listen failure can bind the port
    ''' again.
    ''' </summary>
    Public Sub StopBdsControlServer()
        If Not controlServer Is Nothing Then
            controlServer.StopListening()
        End If
    End Sub

End Class
