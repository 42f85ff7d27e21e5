' Stand-in for the ASIO audio device driver: one file-backed device, paced in real time (asio-in.wav in, asio-out.wav out).
' The device reads its input channels from asio-in.wav beside the program (AppDomain BaseDirectory; looped; silence when
' the file is absent; samples are taken as they are, at the file's own rate) and appends its output channels to
' asio-out.wav beside the program (IEEE float, DriverOutputChannelCount channels, sample rate of InitRecordAndPlayback),
' flushed about every 100 ms and on Stop and Dispose.
' Members:
'   ccsAsio.ccsAsioOutDriver (IDisposable)
'     New(), New(driverName As String)            only New(driverName) opens asio-in.wav
'     Shared GetDriverNames() As String()          {"File ASIO"}
'     ReadOnly SamplesPerBuffer As Integer = 480 (frames per callback)
'     ChannelOffset, InputChannelOffset As Integer (output channel of an InitRecordAndPlayback source; first input channel)
'     InitRecordAndPlayback(waveProvider As IWaveProvider, recordChannels As Integer, recordOnlySampleRate As Integer)
'     Play(), [Stop](), Dispose(), ReadOnly PlaybackState As NAudio.Wave.PlaybackState
'     Events: AudioAvailable As EventHandler(Of AsioEventArgs) (once per buffer, on a background thread),
'             PlaybackStopped As EventHandler(Of StoppedEventArgs), PlaybackStart As EventHandler,
'             PlaybackPaused As EventHandler (never raised: nothing pauses the device)
'     ReadOnly DriverInputChannelCount (asio-in.wav's channel count, at least 2), DriverOutputChannelCount (8)
'     AsioInputChannelName(i) As String ("Input 1"...), AsioOutputChannelName(i) As String ("Output 1"...)
'     outputBufferStream(source As Object, buffers As IntPtr(), channelOffset As Integer): reads SamplesPerBuffer
'       frames from source (ISampleProvider, or IWaveProvider of any format NAudio converts to samples; Nothing = no-op)
'       and writes its first two channels (a mono source to both) to channels channelOffset and channelOffset + 1.
'   ccsAsio.AsioEventArgs: ReadOnly SamplesPerBuffer As Integer, ReadOnly OutputBuffers As IntPtr() (one buffer of
'     SamplesPerBuffer floats per output channel; contents are kept from the previous callback),
'     GetAsInterleavedSamples(samples As Single(), firstChannel As Integer, channelCount As Integer)
'     (channels beyond the device read as silence).
Imports System.Diagnostics
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports NAudio.Wave

Namespace ccsAsio

    Public Class AsioEventArgs
        Inherits EventArgs

        Private ReadOnly _inputs As Single()()
        Private ReadOnly _inputOffset As Integer

        Public Sub New(inputs As Single()(), inputOffset As Integer, outputBuffers As IntPtr(), samplesPerBuffer As Integer)
            _inputs = inputs
            _inputOffset = inputOffset
            Me.OutputBuffers = outputBuffers
            Me.SamplesPerBuffer = samplesPerBuffer
        End Sub

        Public ReadOnly Property SamplesPerBuffer As Integer
        Public ReadOnly Property OutputBuffers As IntPtr()

        ''' <summary>
        ''' Fills samples with SamplesPerBuffer frames of channelCount interleaved input channels from firstChannel on.
        ''' </summary>
        Public Sub GetAsInterleavedSamples(samples As Single(), firstChannel As Integer, channelCount As Integer)
            For c As Integer = 0 To channelCount - 1
                Dim ch As Integer = _inputOffset + firstChannel + c
                Dim src As Single() = If(ch >= 0 AndAlso ch < _inputs.Length, _inputs(ch), Nothing)
                For f As Integer = 0 To SamplesPerBuffer - 1
                    samples(f * channelCount + c) = If(src Is Nothing, 0.0F, src(f))
                Next
            Next
        End Sub
    End Class

    Public Class ccsAsioOutDriver
        Implements IDisposable

        Private Const DeviceName As String = "File ASIO"
        Private Const OutputChannels As Integer = 8

        Private ReadOnly _sync As New Object
        Private _reader As WaveFileReader
        Private _inputSource As ISampleProvider
        Private _inputChannels As Integer = 2
        Private _writer As WaveFileWriter
        Private _sampleRate As Integer = 48000
        Private _playSource As IWaveProvider
        Private _inputs As Single()()
        Private _outputBuffers As IntPtr()
        Private _thread As Thread
        Private _generation As Integer
        Private _state As PlaybackState = PlaybackState.Stopped
        Private _disposed As Boolean

        Public Event AudioAvailable As EventHandler(Of AsioEventArgs)
        Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs)
        Public Event PlaybackStart As EventHandler
        Public Event PlaybackPaused As EventHandler

        Public ReadOnly Property SamplesPerBuffer As Integer = 480
        Public Property ChannelOffset As Integer
        Public Property InputChannelOffset As Integer

        Public Shared Function GetDriverNames() As String()
            Return New String() {DeviceName}
        End Function

        Public Sub New()
        End Sub

        Public Sub New(driverName As String)
            Dim path As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "asio-in.wav")
            If File.Exists(path) Then
                _reader = New WaveFileReader(path)
                _inputSource = _reader.ToSampleProvider()
                _inputChannels = Math.Max(2, _reader.WaveFormat.Channels)
            End If
        End Sub

        Public ReadOnly Property DriverInputChannelCount As Integer
            Get
                Return _inputChannels
            End Get
        End Property

        Public ReadOnly Property DriverOutputChannelCount As Integer
            Get
                Return OutputChannels
            End Get
        End Property

        Public Function AsioInputChannelName(index As Integer) As String
            Return "Input " & (index + 1)
        End Function

        Public Function AsioOutputChannelName(index As Integer) As String
            Return "Output " & (index + 1)
        End Function

        Public ReadOnly Property PlaybackState As PlaybackState
            Get
                Return _state
            End Get
        End Property

        ''' <summary>
        ''' Opens asio-out.wav and the channel buffers. waveProvider (may be Nothing) is played to channels ChannelOffset
        ''' and ChannelOffset + 1 before each AudioAvailable; recordChannels is not needed (all inputs are offered).
        ''' </summary>
        Public Sub InitRecordAndPlayback(waveProvider As IWaveProvider, recordChannels As Integer, recordOnlySampleRate As Integer)
            SyncLock _sync
                If _writer IsNot Nothing Then Throw New InvalidOperationException("Already initialised")
                _playSource = waveProvider
                _sampleRate = If(recordOnlySampleRate > 0, recordOnlySampleRate, 48000)
                ReDim _inputs(_inputChannels - 1)
                For i As Integer = 0 To _inputChannels - 1
                    _inputs(i) = New Single(SamplesPerBuffer - 1) {}
                Next
                Dim zeros(SamplesPerBuffer - 1) As Single
                ReDim _outputBuffers(OutputChannels - 1)
                For i As Integer = 0 To OutputChannels - 1
                    _outputBuffers(i) = Marshal.AllocHGlobal(SamplesPerBuffer * 4)
                    Marshal.Copy(zeros, 0, _outputBuffers(i), SamplesPerBuffer)
                Next
                Dim path As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "asio-out.wav")
                Dim fs As New FileStream(path, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
                _writer = New WaveFileWriter(fs, WaveFormat.CreateIeeeFloatWaveFormat(_sampleRate, OutputChannels))
            End SyncLock
        End Sub

        Public Sub Play()
            SyncLock _sync
                If _disposed OrElse _writer Is Nothing Then Throw New InvalidOperationException("Not initialised")
                If _state = PlaybackState.Playing Then Return
                _generation += 1
                Dim gen As Integer = _generation
                _state = PlaybackState.Playing
                _thread = New Thread(Sub() Run(gen)) With {.IsBackground = True, .Name = "ccsAsio"}
                _thread.Start()
            End SyncLock
            RaiseEvent PlaybackStart(Me, EventArgs.Empty)
        End Sub

        Public Sub [Stop]()
            Halt(PlaybackState.Stopped)
            RaiseEvent PlaybackStopped(Me, New StoppedEventArgs())
        End Sub

        ''' <summary>Ends the callback thread (waits for it unless called from it) and flushes asio-out.wav.</summary>
        Private Sub Halt(newState As PlaybackState)
            Dim t As Thread
            SyncLock _sync
                _generation += 1
                _state = newState
                t = _thread
                _thread = Nothing
            End SyncLock
            If t IsNot Nothing AndAlso t IsNot Thread.CurrentThread Then t.Join(2000)
            SyncLock _sync
                If _writer IsNot Nothing Then _writer.Flush()
            End SyncLock
        End Sub

        Private Sub Run(gen As Integer)
            Dim sw As Stopwatch = Stopwatch.StartNew()
            Dim buffers As Long = 0
            Dim msPerBuffer As Double = SamplesPerBuffer * 1000.0 / _sampleRate
            Dim interleaved(OutputChannels * SamplesPerBuffer - 1) As Single
            Dim channel(SamplesPerBuffer - 1) As Single
            While gen = Volatile.Read(_generation) AndAlso Not _disposed
                ReadInput()
                If _playSource IsNot Nothing Then outputBufferStream(_playSource, _outputBuffers, ChannelOffset)
                Try
                    RaiseEvent AudioAvailable(Me, New AsioEventArgs(_inputs, InputChannelOffset, _outputBuffers, SamplesPerBuffer))
                Catch ex As Exception
                End Try
                SyncLock _sync
                    If _disposed Then Exit While
                    For c As Integer = 0 To OutputChannels - 1
                        Marshal.Copy(_outputBuffers(c), channel, 0, SamplesPerBuffer)
                        For f As Integer = 0 To SamplesPerBuffer - 1
                            interleaved(f * OutputChannels + c) = channel(f)
                        Next
                    Next
                    _writer.WriteSamples(interleaved, 0, interleaved.Length)
                    buffers += 1
                    If buffers Mod 10 = 0 Then _writer.Flush()
                End SyncLock
                Dim wait As Double = buffers * msPerBuffer - sw.Elapsed.TotalMilliseconds
                If wait > 0 Then
                    Thread.Sleep(CInt(Math.Ceiling(wait)))
                ElseIf wait < -1000 Then
                    ' More than a second behind (a stalled callback): pace from now on instead of catching up.
                    sw.Restart()
                    buffers = 0
                End If
            End While
        End Sub

        ''' <summary>Fills the per-channel input buffers from asio-in.wav, looping at its end; silence without it.</summary>
        Private Sub ReadInput()
            Dim fileChannels As Integer = If(_inputSource Is Nothing, 0, _inputSource.WaveFormat.Channels)
            If fileChannels = 0 Then
                For Each ch As Single() In _inputs
                    Array.Clear(ch, 0, ch.Length)
                Next
                Return
            End If
            Dim interleaved(SamplesPerBuffer * fileChannels - 1) As Single
            Dim got As Integer = 0
            Dim rewound As Boolean = False
            While got < interleaved.Length
                Dim n As Integer = _inputSource.Read(interleaved, got, interleaved.Length - got)
                If n > 0 Then
                    got += n
                    rewound = False
                ElseIf rewound Then
                    Exit While
                Else
                    _reader.Position = 0
                    rewound = True
                End If
            End While
            For f As Integer = 0 To SamplesPerBuffer - 1
                For c As Integer = 0 To _inputs.Length - 1
                    _inputs(c)(f) = If(c < fileChannels, interleaved(f * fileChannels + c), 0.0F)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Reads SamplesPerBuffer frames from source and writes its first two channels to buffers(channelOffset) and
        ''' buffers(channelOffset + 1). A short read is padded with silence; channels outside buffers are skipped.
        ''' </summary>
        Public Sub outputBufferStream(source As Object, buffers As IntPtr(), channelOffset As Integer)
            Dim provider As ISampleProvider = TryCast(source, ISampleProvider)
            If provider Is Nothing AndAlso TypeOf source Is IWaveProvider Then
                provider = CType(source, IWaveProvider).ToSampleProvider()
            End If
            If provider Is Nothing Then Return
            Dim channels As Integer = provider.WaveFormat.Channels
            Dim interleaved(SamplesPerBuffer * channels - 1) As Single
            Dim got As Integer = 0
            While got < interleaved.Length
                Dim n As Integer = provider.Read(interleaved, got, interleaved.Length - got)
                If n <= 0 Then Exit While
                got += n
            End While
            Dim samples(SamplesPerBuffer - 1) As Single
            For c As Integer = 0 To 1
                Dim target As Integer = channelOffset + c
                If target < 0 OrElse target >= buffers.Length Then Continue For
                Dim srcChannel As Integer = Math.Min(c, channels - 1)
                For f As Integer = 0 To SamplesPerBuffer - 1
                    samples(f) = interleaved(f * channels + srcChannel)
                Next
                Marshal.Copy(samples, 0, buffers(target), SamplesPerBuffer)
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dim t As Thread
            SyncLock _sync
                If _disposed Then Return
                _disposed = True
                _generation += 1
                _state = PlaybackState.Stopped
                t = _thread
                _thread = Nothing
            End SyncLock
            If t IsNot Nothing AndAlso t IsNot Thread.CurrentThread Then t.Join(2000)
            SyncLock _sync
                If _writer IsNot Nothing Then _writer.Dispose()
                _writer = Nothing
                If _reader IsNot Nothing Then _reader.Dispose()
                _reader = Nothing
                _inputSource = Nothing
                If _outputBuffers IsNot Nothing Then
                    For Each p As IntPtr In _outputBuffers
                        Marshal.FreeHGlobal(p)
                    Next
                End If
                _outputBuffers = Nothing
            End SyncLock
        End Sub
    End Class

End Namespace
