''' <summary>
''' Holds SoundTouch tempo, anti-aliasing and quick-seek flags, plus numeric SoundTouch setting
''' identifiers in a nested enum.
''' </summary>
Public Class SoundTouchProfile

    Public Property UseTempo As Boolean


    Public Property UseAntiAliasing As Boolean

    Public Property UseQuickSeek As Boolean

    ''' <summary>
    ''' UseQuickSeek is not set here and stays False until assigned.
    ''' </summary>
    Public Sub New(useTempo As Boolean, useAntiAliasing As Boolean)
        Me.UseTempo = useTempo
        Me.UseAntiAliasing = useAntiAliasing
    End Sub
End Class
Public Class SoundTouchSettings
    Public Enum SettingId

        UseAaFilter = 0
        AaFilterLength = 1
        UseQuickSeek = 2
        SequenceMs = 3
        SeekWindowMs = 4
        OverlapMs = 5
        ''' <summary>
        ''' The identifiers jump from 5 to 8, so 6 and 7 have no name here.
        ''' </summary>
        Latency = 8

    End Enum

End Class
