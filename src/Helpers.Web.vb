Partial Public Module Helpers

    ''' <summary>
    ''' The last lines of the service log (the file of the "DelayLogger" appender that OnStart adds),
    ''' oldest first. Empty when no such appender or file exists.
    ''' </summary>
    Public Function GetLogs() As List(Of String)
        Dim lines As New List(Of String)
        For Each appender In log4net.LogManager.GetRepository().GetAppenders()
            Dim fileAppender = TryCast(appender, log4net.Appender.FileAppender)
            If fileAppender IsNot Nothing AndAlso fileAppender.Name = "DelayLogger" AndAlso File.Exists(fileAppender.File) Then
                ' The appender only holds the file while it writes, so it can be read beside it.
                Using reader As New StreamReader(New FileStream(fileAppender.File, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete))
                    While Not reader.EndOfStream
                        lines.Add(reader.ReadLine())
                    End While
                End Using
                Exit For
            End If
        Next
        If lines.Count > 1000 Then lines.RemoveRange(0, lines.Count - 1000)
        Return lines
    End Function

End Module
