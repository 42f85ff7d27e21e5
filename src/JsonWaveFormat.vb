''' <summary>
''' Holds a length as a TimeSpan and a sample rate stored as text.
''' </summary>
Public Class JsonWaveFormat

    Public length As TimeSpan
    Public samplerate As String

End Class
