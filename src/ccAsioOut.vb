' Opens an ASIO driver, starts recording and playback on it, and on every driver buffer moves
' audio between hardware channels and a shared list of delay units. The constructor picks the
' named driver or falls back to the first one listed, fills the channel name lists, subscribes to
' driver events and starts playback. Playback-state events are copied onto every delay unit, and a
' stop event restarts playback while any delay unit exists. AsioDataAvailable locks the delay-unit
' list itself, so changes made to that list under the same lock cannot interleave with a buffer.
' The AsioClear queue, shared with the caller, silences output channel pairs for a number of
' callbacks.
Imports NAudio
Imports NAudio.Wave
Imports NAudio.Wave.Asio
Imports System.Diagnostics
Imports System.Runtime.InteropServices

Imports ccsAsio

Imports log4net
Imports NAudio.Utils

Public Class ccAsioOut
    Public _asioout As ccsAsioOutDriver
    Public input As List(Of WaveOutOptions) = New List(Of WaveOutOptions)
    Public output As List(Of WaveOutOptions) = New List(Of WaveOutOptions)

    ''' <summary>
    ''' The caller's own list object, also used as the lock in AsioDataAvailable.
    ''' </summary>
    Public _delayunits As List(Of DelayUnit)
    ''' <summary>
    ''' Used both as the driver sample rate and as the sample count after which the stopwatch
    ''' restarts, which is one second at this rate.
    ''' </summary>
    Public _defaultsamplerate As Integer = 48000
    Public AsioClear As Queue(Of AsioClearObject) = Nothing
    Public stopWatch As New Stopwatch()
    ''' <summary>
    ''' Samples counted since the stopwatch last restarted.
    ''' </summary>
    Public globalcounter As Integer = 0
    Public log As ILog
    Private stoppedHandler As EventHandler(Of StoppedEventArgs)
    Private startHandler As EventHandler
    Private pausedHandler As EventHandler

    Public Sub New(ByRef delayunits As List(Of DelayUnit), ByRef AsioClear As Queue(Of AsioClearObject), log As ILog, Optional asioDriver As String = "")

        Me.AsioClear = AsioClear

        Dim driverfound = False
        Me.log = log
        log.Info("Load Asio Driver")
        Me.AsioClear = AsioClear
        _delayunits = delayunits
        Dim asiodrivers() As String
        Try
            _asioout = New ccsAsioOutDriver
            ' A throwaway driver instance is created only to list names, and it is disposed before
            ' the chosen driver is opened.
            asiodrivers = ccsAsio.ccsAsioOutDriver.GetDriverNames
        Catch ex As Exception
            log.Info("Error Getting Asio Driver ~ Error " & ex.Message)
            Throw
        End Try
        log.Info("Found Asio Drivers")
        For i As Integer = 0 To asiodrivers.Count - 1
            ' Exact match only; with no match, including the empty default, the first listed
            ' driver is loaded, and an empty driver list makes asiodrivers(0) throw.
            If asiodrivers(i) = asioDriver Then
                driverfound = True
            End If
            log.Info(asiodrivers(i))
        Next

        If _asioout IsNot Nothing Then _asioout.Dispose()
        _asioout = Nothing
        If driverfound = True Then
            log.Info("Loading Asio Driver " & asioDriver)
            _asioout = New ccsAsioOutDriver(asioDriver)
        Else
            log.Info("Loading Asio Driver " & asiodrivers(0))
            _asioout = New ccsAsioOutDriver(asiodrivers(0))
        End If
        ' Must run after the driver is open; it appends to the channel lists without clearing
        ' them.
        LoadIO()

        _asioout.ChannelOffset = 0
        _asioout.InputChannelOffset = 0



        ' No wave provider is passed; the outputs are filled directly in AsioDataAvailable.
        _asioout.InitRecordAndPlayback(Nothing, 2, _defaultsamplerate)
        AsioCallbackStats.SampleRate = _defaultsamplerate
        AddHandler _asioout.AudioAvailable, AddressOf AsioDataAvailable
        stoppedHandler = Sub(sender, e)
                             UpdateAsioPlayBackState(PlaybackState.Stopped)
                             If _delayunits.Count > 0 Then
                                 _asioout.Play()
                             End If
                         End Sub
        AddHandler _asioout.PlaybackStopped, stoppedHandler
        startHandler = Sub(sender, e) UpdateAsioPlayBackState(PlaybackState.Playing)
        pausedHandler = Sub(sender, e) UpdateAsioPlayBackState(PlaybackState.Paused)
        AddHandler _asioout.PlaybackStart, startHandler
        AddHandler _asioout.PlaybackPaused, pausedHandler
        _asioout.Play()

    End Sub

    Public Sub StopPlaying()
        If _asioout IsNot Nothing Then
            _asioout.Stop()
        End If
    End Sub

    Public Sub PlayAsio()
        If _asioout IsNot Nothing Then
            _asioout.Play()
        End If

    End Sub

    ''' <summary>
    ''' Handlers are removed before Stop, so the stopped handler cannot call Play on a driver that
    ''' is about to be disposed.
    ''' </summary>
    Public Sub StopAsio()
        RemoveHandler _asioout.AudioAvailable, AddressOf AsioDataAvailable
        RemoveHandler _asioout.PlaybackStopped, stoppedHandler
        RemoveHandler _asioout.PlaybackStart, startHandler
        RemoveHandler _asioout.PlaybackPaused, pausedHandler
        _asioout.Stop()
        _asioout.Dispose()
    End Sub

    Public Sub UpdateAsioPlayBackState(state As PlaybackState)
        If _delayunits IsNot Nothing Then
            For i As Integer = 0 To _delayunits.Count - 1
                _delayunits(i).asioplaystate = state
            Next
        End If

    End Sub

    ''' <summary>
    ''' Sorts the shared list in place on every read; the setter ignores its value. Each ID still
    ''' holds the driver channel index.
    ''' </summary>
    Public Property GetInputs
        Get
            input.Sort(Function(x As WaveOutOptions, y As WaveOutOptions) x.FriendlyName.CompareTo(y.FriendlyName))
            Return input
        End Get
        Set(value)
        End Set
    End Property
    Public Property GetOutputs
        Get
            output.Sort(Function(x As WaveOutOptions, y As WaveOutOptions) x.FriendlyName.CompareTo(y.FriendlyName))
            Return output
        End Get
        Set(value)
        End Set
    End Property

    Public Sub AsioDataAvailable(sender As Object, e As ccsAsio.AsioEventArgs)
        ' Paired with End in the Finally block, so every callback is bracketed even when a buffer
        ' is dropped.
        AsioCallbackStats.Begin(e.SamplesPerBuffer)
        Try

            SyncLock (_delayunits)


                globalcounter += e.SamplesPerBuffer
                ' With 512-sample buffers, the first callback only starts the watch; the counter
                ' reaches 94 × 512 = 48128 ≥ 48000, and the watch then restarts.
                If stopWatch.IsRunning = False Then
                    stopWatch.Start()
                Else
                    If globalcounter >= _defaultsamplerate Then
                        stopWatch.Stop()
                        globalcounter = 0
                        stopWatch.Reset()
                        stopWatch.Restart()
                    End If
                End If

                For i As Integer = 0 To _delayunits.Count - 1
                    ' A stereo interleaved read from two channels starting at the unit's input
                    ' offset, at four bytes per float: 256 samples give 512 floats and 2048 bytes.
                    Dim samples(e.SamplesPerBuffer * 2 - 1) As Single
                    e.GetAsInterleavedSamples(samples, _delayunits(i).asioinputoffset, 2)
                    Dim bytes(e.SamplesPerBuffer * 2 * 4 - 1) As Byte
                    System.Buffer.BlockCopy(samples, 0, bytes, 0, e.SamplesPerBuffer * 2 * 4)
                    _delayunits(i).AddSamples(bytes, bytes.Count)
                    If _delayunits(i).asioexternalinputenable = True Then
                        ' Reuses the same arrays, so the main input bytes are overwritten after
                        ' AddSamples has taken them.
                        e.GetAsInterleavedSamples(samples, _delayunits(i).asioextinputoffset, 2)
                        System.Buffer.BlockCopy(samples, 0, bytes, 0, e.SamplesPerBuffer * 2 * 4)
                        _delayunits(i).AddExternalInSamples(bytes, bytes.Count)
                    End If

                    _asioout.outputBufferStream(_delayunits(i).GetOutput, e.OutputBuffers, _delayunits(i).asiooutputoffset)
                    If _delayunits(i).rolloutwaveout = True Then
                        _asioout.outputBufferStream(_delayunits(i).GetRollOutOutput, e.OutputBuffers, _delayunits(i).asiorolloutoffset)
                    End If

                    If _delayunits(i).UsePostCensorOffset = True Then
                        _asioout.outputBufferStream(_delayunits(i).GetPostCensorOutput, e.OutputBuffers, _delayunits(i).asiopcoutoffset)
                    End If
                    ' Advanced by the byte count of one stereo buffer.
                    _delayunits(i).AsioTimerUpdate(e.SamplesPerBuffer * 2 * 4)
                Next
                ' The bound is fixed at loop start and each pass works on the queue head. With
                ' three queued requests, the head is silenced and counted up to three times in one
                ' callback unless it expires and is dequeued first.
                For i As Integer = 0 To AsioClear.Count - 1
                    ' Each request clears the channels index and index + 1, writing
                    ' SamplesPerBuffer four-byte zeros into each.
                    Dim silence(e.SamplesPerBuffer - 1) As Single
                    Dim clearRequest As AsioClearObject = AsioClear.Peek
                    System.Runtime.InteropServices.Marshal.Copy(
                            silence, 0, e.OutputBuffers(clearRequest.index), silence.Length)
                    System.Runtime.InteropServices.Marshal.Copy(
                        silence, 0, e.OutputBuffers(clearRequest.index + 1), silence.Length)
                    If clearRequest.expired = True Then
                        AsioClear.Dequeue()
                    Else
                        clearRequest.IncrementCount()
                    End If

                Next

            End SyncLock
        Catch ex As Exception
            ' The exception ends this callback's work and releases the lock; the next buffer is
            ' processed normally.
            log.Error("Exception in AsioDataAvailable - audio buffer dropped", ex)
        Finally
            AsioCallbackStats.End()
        End Try

    End Sub

    ''' <summary>
    ''' The ID is the driver channel index.
    ''' </summary>
    Public Sub LoadIO()
        For i As Integer = 0 To _asioout.DriverInputChannelCount - 1
            input.Add(New WaveOutOptions() With {.ID = i, .FriendlyName = _asioout.AsioInputChannelName(i)})
        Next
        For i As Integer = 0 To _asioout.DriverOutputChannelCount - 1
            output.Add(New WaveOutOptions() With {.ID = i, .FriendlyName = _asioout.AsioOutputChannelName(i)})
        Next
    End Sub

    ''' <summary>
    ''' Maps each unit's device strings to channel offsets by exact name. A later duplicate name
    ''' wins, no match leaves the offset unchanged, and any exception is swallowed, leaving the
    ''' remaining units unmapped.
    ''' </summary>
    Public Sub LoadDelayUnits()
        Try
            Dim delayunits = _delayunits
            For i As Integer = 0 To delayunits.Count - 1
                delayunits(i).asioplaystate = _asioout.PlaybackState
                delayunits(i).asioinputs = input
                delayunits(i).asiooutputs = output
                For j = 0 To _asioout.DriverInputChannelCount - 1
                    If _asioout.AsioInputChannelName(j) = delayunits(i)._waveinDeviceString Then
                        delayunits(i).asioinputoffset = j
                    End If
                Next
                For j = 0 To _asioout.DriverOutputChannelCount - 1
                    If _asioout.AsioOutputChannelName(j) = delayunits(i)._waveoutDeviceString Then
                        delayunits(i).asiooutputoffset = j
                    End If
                Next
            Next
        Catch ex As Exception

        End Try
    End Sub

End Class
