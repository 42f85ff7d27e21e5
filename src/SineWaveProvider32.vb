' Produces a sine tone as float samples for NAudio, with 700 Hz at a quarter of full scale as the
' defaults. The sample counter persists between Read calls, so each buffer continues the waveform.
Imports NAudio
Imports NAudio.Wave

Public Class SineWaveProvider32
    Inherits WaveProvider32

    Private sample As Integer

    Public Sub New()
        Frequency = 700
        Amplitude = 0.25F ' let's not hurt our ears
    End Sub

    Public Property Frequency As Single
    Public Property Amplitude As Single

    Public Overrides Function Read(ByVal buffer() As Single, ByVal offset As Integer, ByVal sampleCount As Integer) As Integer
        Dim sampleRate As Integer = WaveFormat.SampleRate
        For n As Integer = 0 To sampleCount - 1
            buffer(n + offset) = CSng((Amplitude * Math.Sin((2 * Math.PI * sample * Frequency) / sampleRate)))
            ' The counter advances once per frame, so every channel in a frame gets the same
            ' value.
            If (n + 1) Mod WaveFormat.Channels = 0 Then sample += 1
            If sample >= sampleRate Then
                sample = 0
            End If
        Next
        Return sampleCount
    End Function
End Class
