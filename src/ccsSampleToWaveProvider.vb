Imports System
Imports NAudio.Wave


''' <summary>
''' Passes the source through as bytes and copies the same bytes into postcensorbuffer.
''' </summary>
Public Class ccsSampleToWaveProvider
	Implements IWaveProvider
    Public postcensorbuffer As BufferedWaveProvider
  
    Private ReadOnly source As ISampleProvider
    Private convert As WaveFloatTo16Provider

    Public Sub New(source As ISampleProvider, ByRef postcensorbuffer As IWaveProvider)
        If source.WaveFormat.Encoding <> WaveFormatEncoding.IeeeFloat Then
            Throw New ArgumentException("Must be already floating point")
        End If
        ' The provider passed in must be a BufferedWaveProvider, or this assignment throws.
        Me.postcensorbuffer = postcensorbuffer
        Me.source = source
    End Sub

    Private Function IWaveProvider_Read(buffer() As Byte, offset As Integer, count As Integer) As Integer Implements IWaveProvider.Read
        Dim iTempBuffer(count - 1) As Byte
        Dim iSamplesRead As Integer = 0
        ' count and iSamplesRead are byte counts. A new wave provider wrapper is created on every
        ' call.
        iSamplesRead = source.ToWaveProvider.Read(iTempBuffer, 0, count)
        Array.Copy(iTempBuffer, 0, buffer, offset, iSamplesRead)
        postcensorbuffer.AddSamples(iTempBuffer, 0, iSamplesRead)
        Return iSamplesRead
    End Function

    Private ReadOnly Property WaveFormat() As WaveFormat Implements IWaveProvider.WaveFormat
        Get
            Return source.WaveFormat
        End Get
    End Property
End Class
