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
        ' count and bytesRead are byte counts. The source reads into a Single array of its own:
        ' NAudio's SampleToWaveProvider hands it the byte array seen as Singles, and Array.Clear or
        ' Array.Copy on that view covers only a quarter of it under Mono.
        Dim samples(count \ 4 - 1) As Single
        Dim bytesRead As Integer = source.Read(samples, 0, samples.Length) * 4
        System.Buffer.BlockCopy(samples, 0, buffer, offset, bytesRead)
        If postcensorbuffer IsNot Nothing Then postcensorbuffer.AddSamples(buffer, offset, bytesRead)
        Return bytesRead
    End Function

    Private ReadOnly Property WaveFormat() As WaveFormat Implements IWaveProvider.WaveFormat
        Get
            Return source.WaveFormat
        End Get
    End Property
End Class
