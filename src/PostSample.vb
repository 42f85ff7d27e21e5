Imports NAudio.Wave

''' <summary>
''' Wraps another NAudio sample provider given at construction and reports that provider's wave
''' format as its own.
''' </summary>
Public Class PostSample
    Implements ISampleProvider
    Private ReadOnly sourceReadBuffer As Single()

    Private ReadOnly sourceProvider As ISampleProvider

    Public Sub New(ByVal sourceProvider As ISampleProvider)
        Me.sourceProvider = sourceProvider
    End Sub

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            ' Passing the source format through means consumers see the same sample rate and
            ' channel count as the wrapped provider.
            Return sourceProvider.WaveFormat
        End Get
    End Property

    Public Function Read(ByVal buffer As Single(), ByVal offset As Integer, ByVal count As Integer) As Integer Implements ISampleProvider.Read
        Return 0
    End Function
End Class
