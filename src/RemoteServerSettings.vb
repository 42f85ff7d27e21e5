''' <summary>
''' Only the type of Http.settings; nothing reads it.
''' </summary>
Public Class RemoteServerSettings
End Class
