' Write-only Stream that encodes 16-bit PCM or 32-bit float audio to MP3 with LAME and writes each
' encoded chunk to every stream in encodelist. Audio arrives either by direct Write calls or
' through AddSamples, which fills a BufferedWaveProvider. On each TimerTick of an EventTimer,
' OnTimerStream reads m_Milliseconds worth of audio from that buffer and passes it to Write. Write
' gathers bytes in inBuffer, which holds one second of input, and calls Encode each time it fills.
' Flush encodes the remainder and drains LAME, and Dispose stops the timer before releasing LAME.
Imports System.IO
Imports System.Runtime.InteropServices
Imports NAudio.Wave
Imports LameDLLWrap
Imports System.Threading
Imports CCSTimer

Public Class webencoder
    Inherits Stream

#Region "Instance Fields"
    ''' <summary>
    ''' Set to Nothing by Dispose, and CanWrite and Encode both test for that.
    ''' </summary>
    Private _lame As LibMp3Lame
    Private inputFormat As WaveFormat
    Private m_TimerStream As New EventTimer
    ''' <summary>
    ''' Mirrors IsRunning after each start or stop, and OnTimerStream returns early while it is
    ''' False.
    ''' </summary>
    Private m_IsTimerStreamRunning As Boolean = False
    ''' <summary>
    ''' Tick length in milliseconds, which also fixes how many bytes each tick reads.
    ''' </summary>
    Private m_Milliseconds As UInteger = 10
#End Region

#Region "Construction"
    Private _encode As delEncode = Nothing

    Delegate Function delEncode() As Integer

    Private Shared Sub LameMP3FileWriter()

    End Sub

    ''' <summary>
    ''' When True, Flush disposes every stream in encodelist after writing the final MP3 bytes.
    ''' </summary>
    Public disposeOutput As Boolean = False
    Public guid As String

    Public lamelist As List(Of PlayerLameClass)
    Private ReadOnly myExitEvent As New ManualResetEvent(False)
    ''' <summary>
    ''' Declared Object, so the Set call in Dispose is late-bound and works on any stored object
    ''' that has a Set method, such as a wait handle.
    ''' </summary>
    Public exitevent As Object

    Public Sub New(format As WaveFormat, ByVal quality As LAMEPreset, Optional bitrate As Integer = 128)

        ' Accepted input is 1 or 2 channels, 16-bit PCM or 32-bit IEEE float, and 8000 to 48000 Hz
        ' inclusive. Anything else throws before LAME is created.
        If format Is Nothing Then
            Throw New ArgumentNullException("format")
        End If
        If (format.Channels <> 1) AndAlso (format.Channels <> 2) Then
            Throw New ArgumentException(String.Format("Unsupported number of channels {0}", format.Channels), "format")
        End If
        If (format.Encoding <> WaveFormatEncoding.Pcm) AndAlso (format.Encoding <> WaveFormatEncoding.IeeeFloat) Then
            Throw New ArgumentException(String.Format("Unsupported encoding format {0}", format.Encoding.ToString()), "format")
        End If
        If (format.Encoding = WaveFormatEncoding.Pcm) AndAlso (format.BitsPerSample <> 16) Then
            Throw New ArgumentException(String.Format("Unsupported PCM sample size {0}", format.BitsPerSample), "format")
        End If
        If (format.Encoding = WaveFormatEncoding.IeeeFloat) AndAlso (format.BitsPerSample <> 32) Then
            Throw New ArgumentException(String.Format("Unsupported Float sample size {0}", format.BitsPerSample), "format")
        End If
        If (format.SampleRate < 8000) OrElse (format.SampleRate > 48000) Then
            Throw New ArgumentException(String.Format("Unsupported Sample Rate {0}", format.SampleRate), "format")
        End If

        _lame = New LibMp3Lame()
        inputFormat = format
        Me.audiobuffer = New BufferedWaveProvider(format)
        ' With overflow discarding on, AddSamples drops audio beyond the buffer's capacity instead
        ' of throwing.
        Me.audiobuffer.DiscardOnBufferOverflow = True
        Me.audiobuffer.BufferDuration = New TimeSpan(0, 0, 0, 1, 100)  '1100ms
        Me.disposeOutput = False
        ' Example: 48 kHz stereo 16-bit has 192000 bytes per second, so ArrayUnion allocates 24000
        ' doubles, which is 192000 bytes, and Encode runs once per second of audio written.
        Me.inBuffer = New ArrayUnion(format.AverageBytesPerSecond)
        ' The size is 1.25 times the sample rate plus 7200, so 48000 Hz gives 60000 + 7200 = 67200
        ' bytes.
        Me.outBuffer = New Byte(CInt(format.SampleRate * 5 / 4 + 7200 - 1)) {}

        'initialise lame
        _lame.InputSampleRate = format.SampleRate
        _lame.NumChannels = format.Channels
        _lame.SetPreset(quality)
        _lame.BitRate = bitrate
        ' InitParams applies the settings above, so it runs only after rate, channels, preset and
        ' bitrate are set.
        _lame.InitParams()

        Me.lamelist = Me.lamelist
        ' The tick handler is attached first, and the timer starts last, once every buffer and
        ' LAME exist for a tick to use.
        InitTimerStream()
        StartTimerStream()
    End Sub

#End Region

    Public Sub AddStream(_stream As Stream)
        ' A stream added here receives MP3 bytes from the next Encode or Flush onward, and earlier
        ' output is not replayed to it.
        encodelist.Add(_stream)
    End Sub

    Public Sub AddSamples(ByVal sender As Object, ByVal we As WaveInEventArgs)
        ' The signature fits NAudio's DataAvailable handler, and only BytesRecorded bytes of the
        ' event buffer are queued.
        audiobuffer.AddSamples(we.Buffer, 0, we.BytesRecorded)
    End Sub

    Private Sub StopTimerStream()
        If (m_TimerStream.IsRunning) Then
            m_TimerStream.Stop()
            ' Re-read after Stop, so any later tick sees the flag False and returns at once.
            m_IsTimerStreamRunning = m_TimerStream.IsRunning
        End If
    End Sub

    Private Sub StartTimerStream()
        m_TimerStream.Start(m_Milliseconds, 0)
        m_IsTimerStreamRunning = m_TimerStream.IsRunning
    End Sub

    ''' <summary>
    ''' Any failure in reading, writing or encoding is printed and stops the timer, and nothing in
    ''' this class starts it again.
    ''' </summary>
    Private Sub OnTimerStream()
        Try
            If (Not m_IsTimerStreamRunning) Then Return
            ' Each tick reads one tick's worth of the input format, whole frames (1920 bytes for
            ' 48 kHz stereo 16-bit at 10 ms ticks). Only the ret bytes returned are written.
            Dim buf = New Byte(inputFormat.ConvertLatencyToByteSize(m_Milliseconds) - 1) {}
            ' BufferedWaveProvider pads with zeros when ReadFully is true, which is its default.
            ' On underrun ret therefore still equals buf.Length, and silence is encoded.
            Dim ret = audiobuffer.Read(buf, 0, buf.Length)
            Write(buf, 0, ret)

        Catch ex As Exception
            Console.WriteLine(ex.Message)
            StopTimerStream()
        End Try
    End Sub

    Private Sub InitTimerStream()
        AddHandler m_TimerStream.TimerTick, AddressOf OnTimerStream
    End Sub

    Private Sub RemoveOldLameEncoder(guid As String)
        For i = lamelist.Count - 1 To 0 Step -1
            lamelist.RemoveAt(i)
        Next
    End Sub

    Public Sub UpdateEncoderQuality(quality As Integer)
        _lame.SetPreset(quality)
    End Sub

    Public Sub UpdateEncoderBitrate(bitrate As Integer)
        ' InitParams runs again so the new bitrate reaches LAME's settings.
        _lame.BitRate = bitrate
        _lame.InitParams()
    End Sub

#Region "Dispose"
    ''' <summary>
    ''' Stops the stream timer, so no tick is encoding when LAME is released, signals exitevent if
    ''' one was given, then releases LAME. After this CanWrite is False and Encode throws.
    ''' </summary>
    Protected Overrides Sub Dispose(final As Boolean)
        StopTimerStream()
        If exitevent IsNot Nothing Then
            exitevent.Set()
        End If

        If _lame IsNot Nothing Then
            _lame.Dispose()
            _lame = Nothing
        End If

        MyBase.Dispose(final)
    End Sub
#End Region

    Private Sub Encode()
        If _lame Is Nothing Then
            Throw New InvalidOperationException("Output Stream closed.")
        End If
        ' Needs at least one sample per channel (one frame). LAME is given inPosition / 2 16-bit
        ' values, or inPosition / 4 floats for float input.
        If inPosition >= inputFormat.BlockAlign Then
            ' Example: 1920 bytes of 16-bit input pass 960 values, and the same bytes as float
            ' input pass 480. LAME returns the number of MP3 bytes placed in outBuffer, which can
            ' be 0 while it gathers a frame.
            Dim ret = If(inputFormat.Encoding = WaveFormatEncoding.IeeeFloat,
                         _lame.Write(inBuffer.floats, CInt(inPosition / 4), outBuffer, outBuffer.Length, False),
                         _lame.Write(inBuffer.shorts, CInt(inPosition / 2), outBuffer, outBuffer.Length, False))

            If ret > 0 Then
                Dim obj As Object = Nothing

                ' Every registered stream gets the same MP3 bytes. A stream whose write throws is
                ' removed from encodelist. The list is walked from its end, so a removal skips no
                ' other stream.
                For index = encodelist.Count - 1 To 0 Step -1
                    Try
                        obj = encodelist.Item(index)
                        ' obj is typed Object, so this Write call is late-bound.
                        obj.Write(outBuffer, 0, ret)
                    Catch ex As Exception
                        encodelist.Remove(obj)
                    End Try
                Next

                _outputByteCount += ret
            End If

            ' These run even when ret is 0 or less: the input is counted as consumed and the
            ' buffer is emptied. Input smaller than one frame is never counted and stays buffered.
            _inputByteCount += inPosition
            inPosition = 0
        End If
    End Sub

    ''' <summary>
    ''' Explicit layout puts every array field at offset 16, so all six refer to one array and each
    ''' reinterprets the same memory without copying. Each one's Length reads as the doubles count,
    ''' which is why sizes come from nBytes.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Private Class ArrayUnion
        <FieldOffset(0)>
        Public ReadOnly nBytes As Integer

        ''' <summary>
        ''' nBytes is always a multiple of 8, so these divisions are whole before the implicit
        ''' conversion back to Integer.
        ''' </summary>
        Public ReadOnly Property nShorts As Integer
            Get
                Return nBytes / 2
            End Get
        End Property
        Public ReadOnly Property nInts As Integer
            Get
                Return nBytes / 4
            End Get
        End Property
        Public ReadOnly Property nLongs As Integer
            Get
                Return nBytes / 8
            End Get
        End Property
        Public ReadOnly Property nFloats As Integer
            Get
                Return nBytes / 4
            End Get
        End Property
        Public ReadOnly Property nDoubles As Integer
            Get
                Return doubles.Length
            End Get
        End Property

        <FieldOffset(16)>
        Public ReadOnly bytes As Byte()
        <FieldOffset(16)>
        Public ReadOnly shorts As Int16()
        <FieldOffset(16)>
        Public ReadOnly ints As Integer()
        <FieldOffset(16)>
        Public ReadOnly longs As Long()
        <FieldOffset(16)>
        Public ReadOnly floats As Single()
        <FieldOffset(16)>
        Public ReadOnly doubles As Double()

        Public Sub New(reqBytes As Integer)
            ' Rounds up to whole doubles: reqBytes 192000 gives 24000, and reqBytes 10 gives
            ' CInt(2.125) = 2 doubles, or 16 bytes. The result is never below reqBytes.
            Dim nDoubles As Integer = CInt((reqBytes + 7) / 8)
            doubles = New Double(nDoubles - 1) {}
            nBytes = nDoubles * 8
        End Sub

        Private Sub New()
            Throw New Exception("Default constructor cannot be called for ArrayUnion")
        End Sub
    End Class

    Private Event OnData As Action(Of Byte(), Integer)
    Public Sub BroadcastData(data As Byte(), sz As Integer)
        RaiseEvent OnData(data, sz)
    End Sub

#Region "Stream Methods"
    Public Overrides ReadOnly Property CanRead As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanSeek As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanWrite As Boolean
        Get
            Return Not _lame Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' Position and Length always read 0 because output goes to encodelist, not to this stream.
    ''' </summary>
    Public Overrides Property Position As Long
        Get
            Return 0
        End Get
        Set(value As Long)
            Throw New NotSupportedException()
        End Set
    End Property

    Public Overrides ReadOnly Property Length As Long
        Get
            Return 0
        End Get
    End Property

    Private inBuffer As ArrayUnion = Nothing
    ''' <summary>
    ''' Count of bytes currently filled in inBuffer. Only Encode resets it, and only when at least
    ''' one whole frame was present.
    ''' </summary>
    Private inPosition As Integer
    Protected outBuffer As Byte()

    Private _inputByteCount As Long = 0
    Public audiobuffer As BufferedWaveProvider
    Private _outputByteCount As Long = 0

    Public Overrides Sub Write(buffer1 As Byte(), offset As Integer, count As Integer)
        ' Copies in chunks no larger than the space left. Example: a 192000-byte buffer holding
        ' 191000 bytes and a 1920-byte write copies 1000 bytes, encodes, then copies 920 bytes
        ' into the emptied buffer.
        While count > 0
            Dim nCopy = Math.Min(inBuffer.nBytes - inPosition, count)
            Buffer.BlockCopy(buffer1, offset, inBuffer.bytes, inPosition, nCopy)
            inPosition += nCopy
            count -= nCopy
            offset += nCopy
            If inPosition >= inBuffer.nBytes Then
                Encode()
            End If
        End While
    End Sub

    ''' <summary>
    ''' Destination streams shared by Encode and Flush, each of which removes a stream whose write
    ''' throws.
    ''' </summary>
    Public encodelist As New List(Of Stream)
    Public Overrides Sub Flush()
        ' A remainder smaller than one frame is left buffered because Encode skips it. After
        ' Dispose, Flush throws.
        If inPosition > 0 Then
            Encode()
        End If

        Dim ret As Integer = _lame.Flush(outBuffer, outBuffer.Length)
        If ret > 0 Then
            Dim obj As Object = Nothing

            For index = encodelist.Count - 1 To 0 Step -1
                Try
                    obj = encodelist.Item(index)
                    obj.Write(outBuffer, 0, ret)
                Catch ex As Exception
                    encodelist.Remove(obj)
                End Try
            Next

            _outputByteCount += ret
        End If

        ' Disposed streams stay in encodelist, so a later Encode or Flush that writes to them
        ' drops any that throw.
        If disposeOutput = True Then
            For index = 0 To encodelist.Count - 1
                encodelist.Item(index).Dispose()
            Next
        End If
    End Sub

    Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
        ' Reading, SetLength and Seek all throw NotSupportedException, matching CanRead and
        ' CanSeek being False.
        Throw New NotSupportedException()
    End Function

    Public Overrides Sub SetLength(value As Long)
        Throw New NotSupportedException()
    End Sub

    Public Overrides Function [Seek](offset As Long, origin As SeekOrigin) As Long
        Throw New NotSupportedException()
    End Function
#End Region

End Class
