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

End Module
