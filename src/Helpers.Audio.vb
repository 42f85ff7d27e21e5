Imports NAudio.Wave

Partial Public Module Helpers

    ''' <summary>
    ''' A peak sample value (1.0 = full scale) as a meter value in dB, held between minDb and maxDb.
    ''' Silence and NaN give minDb.
    ''' </summary>
    Public Function GetMeterValue(peak As Single, minDb As Double, maxDb As Double) As Integer
        Dim db As Double = minDb
        If Not Single.IsNaN(peak) AndAlso Math.Abs(peak) > 0 Then
            db = 20 * Math.Log10(Math.Abs(peak))
        End If
        If db < minDb Then db = minDb
        If db > maxDb Then db = maxDb
        Return CInt(Math.Round(db))
    End Function

    ''' <summary>The WinMM input devices; empty where WinMM is missing.</summary>
    Public Function GetWaveInDevices() As List(Of WaveOutOptions)
        Dim devices As New List(Of WaveOutOptions)
        Try
            For i As Integer = 0 To WaveIn.DeviceCount - 1
                devices.Add(New WaveOutOptions With {.FriendlyName = WaveIn.GetCapabilities(i).ProductName, .ID = i.ToString})
            Next
        Catch ex As Exception
        End Try
        Return devices
    End Function

    ''' <summary>The WinMM output devices; empty where WinMM is missing.</summary>
    Public Function GetWaveOutDevices() As List(Of WaveOutOptions)
        Dim devices As New List(Of WaveOutOptions)
        Try
            For i As Integer = 0 To WaveOut.DeviceCount - 1
                devices.Add(New WaveOutOptions With {.FriendlyName = WaveOut.GetCapabilities(i).ProductName, .ID = i.ToString})
            Next
        Catch ex As Exception
        End Try
        Return devices
    End Function

End Module
