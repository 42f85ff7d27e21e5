' A log4net appender that ignores every logging event except those whose rendered message contains
' the Hashtable "load factor too high" text. For each match it raises SpecificLogMessageReceived
' with the message and the logger name.
Imports log4net.Appender


Public Class CustomLogAppender
    Inherits AppenderSkeleton

    Public Event SpecificLogMessageReceived(sender As Object, message As String, loggername As String)
    Protected Overrides Sub Append(loggingEvent As log4net.Core.LoggingEvent)
        Dim msg = loggingEvent.RenderedMessage
        If msg.Contains("Hashtable insert failed. Load factor too high. The most common cause is multiple threads writing to the Hashtable simultaneously") Then
            RaiseEvent SpecificLogMessageReceived(Me, msg, loggingEvent.LoggerName)
        End If
    End Sub
End Class
