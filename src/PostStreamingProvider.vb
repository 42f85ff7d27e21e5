Imports NAudio.Wave

''' <summary>
''' The post-delay stage of a delay unit: passes the delayed audio on, puts the censor tone over it
''' while Censor is on, and mutes it while PostCough is on. The source is always read, so the delay
''' keeps moving under the tone or the mute.
''' </summary>
Public Class PostStreamingProvider
    Implements ISampleProvider

    Private ReadOnly source As ISampleProvider
    Private ReadOnly sinewaveprovider As SineWaveProvider32
    Public Property Censor As Boolean
    Public Property PostCough As Boolean

    Public Sub New(source As ISampleProvider)
        Me.source = source
        sinewaveprovider = New SineWaveProvider32()
        sinewaveprovider.SetWaveFormat(source.WaveFormat.SampleRate, source.WaveFormat.Channels)
    End Sub

    Public Property CensorAmpltiude As Single
        Get
            Return sinewaveprovider.Amplitude
        End Get
        Set(value As Single)
            sinewaveprovider.Amplitude = value
        End Set
    End Property

    Public Property CensorFrequency As Single
        Get
            Return sinewaveprovider.Frequency
        End Get
        Set(value As Single)
            sinewaveprovider.Frequency = value
        End Set
    End Property

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return source.WaveFormat
        End Get
    End Property

    Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
        Dim samplesRead As Integer = source.Read(buffer, offset, count)
        If Censor Then
            samplesRead = sinewaveprovider.Read(buffer, offset, count)
        ElseIf PostCough Then
            Array.Clear(buffer, offset, count)
            samplesRead = count
        End If
        Return samplesRead
    End Function
End Class
