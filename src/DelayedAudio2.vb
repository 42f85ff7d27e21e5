Imports NAudio.Wave
''' <summary>
''' Copies a buffer into a fixed array of 57601 bytes, since ReDim takes the upper bound; shorter
''' input leaves trailing zeros and longer input makes CopyTo throw.
''' </summary>
Public Class AudioSegment
    Public segment As Byte()

    Public Sub New(buffer As Byte())
        ReDim segment(57600)
        buffer.CopyTo(segment, 0)
    End Sub
End Class

''' <summary>
''' Delays a source stream by pulling from it on each Read, queuing the bytes in a circular buffer
''' and emitting zeros until the audio buffered before the call spans at least _msoffset
''' milliseconds, after which it returns buffered bytes in order.
''' </summary>
Public Class DelayBuffer2
    Implements IWaveProvider

    Private ReadOnly sourceProvider As IWaveProvider

    Private circularBuffer As DordaTroCircularBuffer
    Private ReadOnly waveFormat As WaveFormat
    Private isEmpty As Boolean = True
    Private _msoffset As Integer = 200


    Public Sub New(waveFormat As WaveFormat, sourceProvider As IWaveProvider, Optional ByVal msoffset As Integer = 200)
        If sourceProvider.WaveFormat IsNot waveFormat Then
            If sourceProvider.WaveFormat.BitsPerSample = 32 Then
                Me.sourceProvider = sourceProvider
            Else
                Me.sourceProvider = sourceProvider
            End If
        Else
            Me.sourceProvider = sourceProvider
        End If
        Me.waveFormat = waveFormat
        ' Ten seconds of capacity, allocated by the first AddSamples, which the first Read
        ' triggers.
        BufferLength = waveFormat.AverageBytesPerSecond * 10
        ReadFully = True
        Me._msoffset = msoffset
        PostCensorOffset = msoffset
    End Sub

    Public Property PostCensorOffset As Integer
        Get
            Return Me._msoffset
        End Get
        Set(value As Integer)
            ' Raising the delay just stores it, and Read then outputs zeros until the buffer has
            ' grown to match; lowering it discards the oldest bytes covering the difference so the
            ' output catches up at once.
            If circularBuffer IsNot Nothing Then
                If value > Me._msoffset Then
                    Me._msoffset = value
                    Exit Property
                End If
                Dim dropBytes As Integer = Me._msoffset - value
                dropBytes = CInt(Me.waveFormat.AverageBytesPerSecond / 1000 * dropBytes)
                ' The byte count is rounded down to a whole block so reading stays frame-aligned;
                ' e.g. at 176400 bytes per second and BlockAlign 4, dropping 7 ms gives
                ' CInt(1234.8) = 1235, trimmed to 1232.
                Me.circularBuffer.AdvanceRead(dropBytes - dropBytes Mod Me.waveFormat.BlockAlign)
                Me._msoffset = value
            Else
                Me._msoffset = value
            End If
        End Set
    End Property

    Public Property ReadFully As Boolean
    Public Property BufferLength As Integer

    Public Property BufferDuration() As TimeSpan
        Get
            Return TimeSpan.FromSeconds(Me.BufferLength / Me.waveFormat.AverageBytesPerSecond)
        End Get
        Set(value As TimeSpan)
            Me.BufferLength = value.TotalSeconds * Me.waveFormat.AverageBytesPerSecond
            ' The capacity only grows here; a shorter duration changes BufferLength without
            ' shrinking the existing buffer.
            If circularBuffer IsNot Nothing AndAlso CInt(value.TotalSeconds * Me.waveFormat.AverageBytesPerSecond) > circularBuffer.MaxLength Then
                circularBuffer.ReSizeBuffer(Me.BufferLength)
            End If
        End Set
    End Property

    Public Property DiscardOnBufferOverflow As Boolean

    Public ReadOnly Property BufferedBytes() As Integer
        Get
            If circularBuffer IsNot Nothing Then
                Return circularBuffer.Count
            End If
            Return 0
        End Get
    End Property

    Public ReadOnly Property BufferedDuration() As TimeSpan
        Get
            Return TimeSpan.FromSeconds(Me.BufferedBytes / Me.waveFormat.AverageBytesPerSecond)
        End Get
    End Property

    Private ReadOnly Property IWaveProvider_WaveFormat() As WaveFormat Implements IWaveProvider.WaveFormat
        Get
            Return Me.waveFormat
        End Get
    End Property

    Public Sub AddSamples(buffer As Byte(), offset As Integer, count As Integer)
        If circularBuffer Is Nothing Then
            circularBuffer = New DordaTroCircularBuffer(BufferLength)
        End If

        Dim written As Integer = circularBuffer.Write(buffer, offset, count)
        If written < count AndAlso Not DiscardOnBufferOverflow Then
            Throw New InvalidOperationException("Buffer full")
        End If
    End Sub

    Private Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer Implements IWaveProvider.Read
        Dim bytesRead As Integer = 0

        ' A new scratch array of count bytes is allocated on every call.
        Dim source As Byte() = New Byte(count - 1) {}
        Dim sourceRead As Integer = Me.sourceProvider.Read(source, 0, count)
        ' Samples are queued before the gate, so subtracting sourceRead below measures only what
        ' was buffered before this call.
        Me.AddSamples(source, 0, sourceRead)

        If circularBuffer IsNot Nothing Then
            ' E.g. at 176400 bytes per second with a 200 ms offset, at least 35280 bytes must
            ' already be queued; until then each call adds source audio while returning zeros,
            ' which builds the delay.
            If (Me.BufferedBytes - sourceRead) / Me.waveFormat.AverageBytesPerSecond * 1000 >= Me._msoffset Then ' if greater than ms delay then return audio as is
                bytesRead = circularBuffer.Read(buffer, offset, count)
            Else ' if less return empty buffer
                Array.Clear(buffer, offset, count)
                bytesRead = count
            End If
        End If
        Return bytesRead
    End Function

End Class
