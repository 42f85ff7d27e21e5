''' <summary>
''' Pairs a LAME MP3 writer with a guid and a LIVE or POST stream type. The constructor sets every
''' field except client.
''' </summary>
Public Class EncoderLameClass

    Public Sub New(lame As LameMP3FileWriter, guid As String, type As StreamType)
        Me.lame = lame
        Me.guid = guid
        Me._streamtype = type
    End Sub

    Public lame As LameMP3FileWriter
    Public guid As String
    Public client As String

    Public Enum StreamType
        LIVE = 0
        POST = 1
    End Enum

    Public _streamtype As StreamType = StreamType.LIVE
End Class
