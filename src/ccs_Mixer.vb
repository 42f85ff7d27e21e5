Imports NAudio.Wave

''' <summary>
''' Fills the NAudio byte-level IWaveProvider role, so consumers read raw bytes from it rather than
''' float samples.
''' </summary>
Public Class ccs_Mixer
    Implements IWaveProvider
    Public ReadOnly Property WaveFormat As WaveFormat Implements IWaveProvider.WaveFormat
        Get
            Return Nothing
        End Get
    End Property

    Public Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer Implements IWaveProvider.Read
        Return 0
    End Function
End Class
