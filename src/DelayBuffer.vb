Imports NAudio.Wave
''' <summary>
''' Buffers raw audio bytes pushed in through AddSamples in a DordaTroCircularBuffer and hands them
''' out through IWaveProvider.Read, tracking the average, maximum and minimum fill level measured
''' after each write.
''' </summary>
Public Class DelayBuffer
    Implements IWaveProvider

    Public Event DelayFull(sender As Object)
    Public Event DelayNotFull(sender As Object)
    Public Event DelayEmpty(sender As Object)
    Public Event DelayNotEmpty(sender As Object)
    Public Event BufferEmpty(sender As Object)
    Public Event BufferNotEmpty(sender As Object)

    Private circularBuffer As DordaTroCircularBuffer
    Private ReadOnly waveFormat As WaveFormat
    Private isEmpty As Boolean = True
    Private _msoffset As Integer = 200
    Private _cough
    Private _flag As Boolean = False
    Private _flag2 As Boolean = False
    Private _flag3 As Boolean = False
    Private _flag4 As Boolean = False
    ''' <summary>
    ''' Set by the constructor and overwritten by the BufferDuration setter with half the new
    ''' duration in milliseconds, e.g. 2.5 s gives 1250.
    ''' </summary>
    Public desiredlength As Integer
    ''' <summary>
    ''' Holds the fill levels from the most recent writes, at most divisor of them, from which
    ''' average is recomputed.
    ''' </summary>
    Public values As New Queue(Of Integer)
    Public divisor As Integer = 30
    Public average As Double
    Public max As Double
    ''' <summary>
    ''' Starts at Double.MaxValue so the first recorded fill level becomes the minimum; max starts
    ''' at 0, and ClearBuffer resets neither.
    ''' </summary>
    Public min As Double = Double.MaxValue


    Public Sub New(waveFormat As WaveFormat, ByVal desiredlength As Integer, Optional ByVal msoffset As Integer = 200)
        Me.desiredlength = desiredlength
        Me.waveFormat = waveFormat
        ' Five seconds of audio at the given format, e.g. 176400 bytes per second gives 882000
        ' bytes; the circular buffer takes this size when AddSamples first creates it.
        BufferLength = waveFormat.AverageBytesPerSecond * 5
        ReadFully = True
        Me._msoffset = msoffset
    End Sub

    Public Event StopPlayBackRate()


    Public Property ReadFully As Boolean
    Public Property BufferLength As Integer

    ''' <summary>Running average (and max/min) of the buffered bytes over the last divisor writes.</summary>
    Private Sub CalculateAverage(nextValue As Integer)
        values.Enqueue(nextValue)
        ' Only one old entry is dropped per call, so lowering divisor shrinks the window gradually
        ' rather than at once.
        If values.Count > divisor Then values.Dequeue()
        average = values.Average()
        max = Math.Max(max, nextValue)
        min = Math.Min(min, nextValue)
    End Sub

    Public Property BufferDuration() As TimeSpan
        Get
            Return TimeSpan.FromSeconds(Me.BufferLength / Me.waveFormat.AverageBytesPerSecond)
        End Get
        Set(value As TimeSpan)
            ' The Double product is converted implicitly to Integer, rounding to the nearest whole
            ' byte.
            Me.BufferLength = value.TotalSeconds * Me.waveFormat.AverageBytesPerSecond
            desiredlength = CInt(value.TotalMilliseconds / 2)
            ' The existing buffer is only enlarged here; a shorter duration changes BufferLength
            ' but keeps the current capacity.
            If circularBuffer IsNot Nothing AndAlso CInt(value.TotalSeconds * Me.waveFormat.AverageBytesPerSecond) > circularBuffer.MaxLength Then
                circularBuffer.ReSizeBuffer(Me.BufferLength)
            End If
        End Set
    End Property

    Public Property DiscardOnBufferOverflow As Boolean

    Public ReadOnly Property BufferedBytes() As Integer
        Get
            If circularBuffer Is Nothing Then
                Return 0
            Else
                Return circularBuffer.Count
            End If
        End Get
    End Property

    Public ReadOnly Property AverageBufferedBytes() As Integer
        Get
            Return average
        End Get
    End Property

    Public ReadOnly Property BufferedDuration() As TimeSpan
        Get
            Return TimeSpan.FromSeconds(Me.BufferedBytes / Me.waveFormat.AverageBytesPerSecond)
        End Get
    End Property

    Public ReadOnly Property AverageBufferedDuration() As TimeSpan
        Get
            Return TimeSpan.FromSeconds(Me.AverageBufferedBytes / Me.waveFormat.AverageBytesPerSecond)
        End Get
    End Property

    Private ReadOnly Property IWaveProvider_WaveFormat() As WaveFormat Implements IWaveProvider.WaveFormat
        Get
            Return Me.waveFormat
        End Get
    End Property

    Public Sub AddSamples(buffer As Byte(), offset As Integer, count As Integer, desiredbuffer As Integer)
        If circularBuffer Is Nothing Then
            circularBuffer = New DordaTroCircularBuffer(BufferLength)
        End If

        Dim written As Integer = circularBuffer.Write(buffer, offset, count)
        ' When DiscardOnBufferOverflow is True, bytes the buffer could not take are silently lost
        ' instead.
        If written < count AndAlso Not DiscardOnBufferOverflow Then
            Throw New InvalidOperationException("Buffer full")
        End If
        CalculateAverage(circularBuffer.Count)

    End Sub

    Public Sub DumpAll(waveformat As WaveFormat)
        Me.ClearBuffer()
    End Sub

    ''' <summary>
    ''' Requires that AddSamples has already created the circular buffer; before that circularBuffer
    ''' is Nothing and this call throws.
    ''' </summary>
    Public Sub AdvanceWrite(count As Integer)
        circularBuffer.AdvanceWrite(count)
    End Sub

    Public Sub ClearBuffer()
        If circularBuffer IsNot Nothing Then
            circularBuffer.Reset()
        End If
    End Sub

    Public Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer Implements IWaveProvider.Read
        Dim bytesRead As Integer = 0
        If circularBuffer IsNot Nothing Then
            bytesRead = circularBuffer.Read(buffer, offset, count)
            ' Checked on every Read, so StopPlayBackRate is raised repeatedly for as long as 38400
            ' bytes or fewer remain after the read.
            If circularBuffer.Count <= 38400 Then
                RaiseEvent StopPlayBackRate()
            End If
        End If

        ' Pads the unfilled tail with zeros and reports the full count, so the caller never sees a
        ' short read; before the first AddSamples the whole request is zeros.
        If Me.ReadFully AndAlso bytesRead < count Then
            Array.Clear(buffer, offset + bytesRead, count - bytesRead)
            bytesRead = count
        End If
        Return bytesRead

    End Function

End Class
