Partial Public Class ProfanityDelay

    ''' <summary>
    ''' The HTML body of a notification mail: the title, the message and the address of the web
    ''' interface on this machine.
    ''' </summary>
    Public Function BuildNotificationBody(msgbody As String, title As String, port As Integer) As String
        Dim web As String = "http://" & Environment.MachineName & ":" & port & "/"
        Return "<html><body><h2>" & Net.WebUtility.HtmlEncode(title) & "</h2>" &
            "<p>" & Net.WebUtility.HtmlEncode(msgbody) & "</p>" &
            "<p>Web interface: <a href=""" & web & """>" & web & "</a></p></body></html>"
    End Function

End Class
