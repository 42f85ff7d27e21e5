''' <summary>
''' Pairs a LameMP3FileWriter with a guid string and a LIVE or POST stream type; the constructor
''' leaves client unset.
''' </summary>
Public Class PlayerLameClass
    Public lame As LameMP3FileWriter
    Public guid As String
    Public client As String
    Enum StreamType
        LIVE
        POST
    End Enum
    Public _streamtype As StreamType = StreamType.LIVE

    Public Sub New(lame As LameMP3FileWriter, guid As String, type As StreamType)
        Me.lame = lame
        Me.guid = guid
        Me._streamtype = type
    End Sub

End Class
