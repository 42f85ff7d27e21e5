' Delays an incoming audio stream through two alternating delay buffers, ping and pong, plus a
' rollout buffer, and plays the result out as an NAudio sample provider. AddSamples writes input
' into the active buffer, and into the rollout buffer when DelayState is not IDLE, while always
' feeding the inactive buffer, so a switch through ActiveBuffer finds the other buffer already
' filled. Each buffer drains through a VarispeedSampleProvider whose PlaybackRate sets its pace,
' and the ping and pong controllers are combined in a ccMixingSampleProvider whose inputs the
' TurnOn and TurnOff methods enable. Read pulls from that mixer or, while Censor is on, outputs a
' sine tone instead. Fill-level changes surface as the DelayFull, DelayNotFull, DelayEmpty and
' DelayNotEmpty events, and DumpTime shortens the delay by discarding audio from the active
' buffer.
Imports log4net
Imports System.Linq.Expressions
Imports NAudio.Wave
Imports System.IO
Imports ccAsio
Imports NAudio.Dsp
Imports NAudio.CoreAudioApi

''' <summary>
''' Implements ISampleProvider so the whole ping/pong chain can be handed to an output as a single
''' source through Read and WaveFormat.
''' </summary>
Public Class PingPongDelayBuffer
    Implements NAudio.Wave.ISampleProvider

    'This Class uses 2 Delay Circular Buffers to allow minimum interruption of the audio stream during content insertion

    Enum BufferType
        ping
        pong
    End Enum

    ''' <summary>
    ''' Starts as ping; assign through ActiveBuffer rather than this field, because only the
    ''' property setter clears the other buffers and swaps the mixer inputs.
    ''' </summary>
    Public _activebuffer As BufferType = BufferType.ping
    Public pingspeedcontroller As VarispeedSampleProvider 'Pingwavestream gets send to this
    Public pongspeedcontroller As VarispeedSampleProvider 'Pongwavestream gets send to this
    ''' <summary>
    ''' Set by TurnOnInActiveBuffer; while True, AddSamples stops writing to the active buffer, and
    ''' ToggleActiveBuffer or TurnOffInActiveBuffer set it back to False.
    ''' </summary>
    Public rolloutactive As Boolean = False
    ''' <summary>
    ''' Records which buffer was active when TurnOnInActiveBuffer enabled the other input, and
    ''' becomes "none" after a toggle or TurnOffInActiveBuffer.
    ''' </summary>
    Public rolloutactivebuffername As String = "ping"
    Public rolloutspeedcontroller As VarispeedSampleProvider
    Public ping As DelayBuffer 'Pingwavestream read from here with PingSampleProvider
    Public pong As DelayBuffer 'Pongwavestream read from here with PongSampleProvider
    ''' <summary>
    ''' Receives input only while DelayState is not IDLE, and is emptied on every ActiveBuffer
    ''' switch, DumpTime and ClearBuffer.
    ''' </summary>
    Public rollout As DelayBuffer
    Public rolloutwaveout As WaveOutEvent
    Public canreadrollout As Boolean
    Public pingpongmixer As ccMixingSampleProvider

    Public pinginput As ccMixerInput
    Public ponginput As ccMixerInput
    Public rolloutinput As ccMixerInput


    Public _waveformat As WaveFormat
    ''' <summary>
    ''' When True, AddSamples stops writing to the active and rollout buffers but keeps filling the
    ''' inactive one.
    ''' </summary>
    Public StopInputRecording As Boolean = False
    Private _desiredbuffer As Integer


    Private _PlayBackSpeed As Double
    Public sinewaveprovider As SineWaveProvider32
    Public Event DelayEmpty(Sender As Object, e As EventArgs)
    Public Event DelayNotEmpty(Sender As Object, e As EventArgs)
    Public Event DelayFull(Sender As Object, e As EventArgs)
    Public Event DelayNotFull(Sender As Object, e As EventArgs)
    ''' <summary>
    ''' These four flags mirror the last state reported by CheckCurrentBufferState; events relayed
    ''' from the DelayBuffer instances do not update them.
    ''' </summary>
    Public _DelayFull As Boolean = False
    Public _DelayNotFull As Boolean = False
    Public _DelayEmpty As Boolean = False
    Public _DelayNotEmpty As Boolean = False
    Private _fullRaised As Boolean = False
    Private _notFullRaised As Boolean = False
    Private _emptyRaised As Boolean = False
    Private _notEmptyRaised As Boolean = False
    Public logger As ILog
    ''' <summary>
    ''' Posts the log call through LogDispatcher when one is set, so it runs on the dispatcher
    ''' rather than on the calling thread; otherwise it logs directly.
    ''' </summary>
    Private Sub LogDebug(ByVal msg As String)
        If LogDispatcher IsNot Nothing Then
            LogDispatcher.Post(Sub() logger.Debug(msg))
        Else
            logger.Debug(msg)
        End If
    End Sub

    Public LogDispatcher As StatusDispatcher
    Public _censor As Boolean = False
    Public unitname As Integer
    Public _lowlatencymode As Boolean = False
    ''' <summary>
    ''' Any state other than IDLE makes AddSamples copy input into the rollout buffer as well.
    ''' </summary>
    Public _delaystate As Global.ProfanityDelayService.DelayState.State = Global.ProfanityDelayService.DelayState.State.IDLE


    Public Property DelayState() As DelayState.State
        Get
            Return _delaystate
        End Get
        Set(value As DelayState.State)
            _delaystate = value
        End Set
    End Property
    Public Property ActiveBuffer As BufferType
        Get
            Return _activebuffer
        End Get
        Set(value As BufferType)
            ' Stops the controller of the buffer being left, empties the buffer that becomes
            ' inactive and the rollout buffer, and swaps the live mixer input; the newly active
            ' buffer keeps the audio it gathered while inactive, and its controller keeps whatever
            ' rate it already had. A value other than ping or pong changes nothing.
            If value = BufferType.ping Then
                pongspeedcontroller.PlaybackRate = 0
                pong.ClearBuffer()
                rollout.ClearBuffer()
                ponginput.ChannelActive = False
                ponginput.readwhenoff = True
                pinginput.ChannelActive = True
                _activebuffer = BufferType.ping

            ElseIf value = BufferType.pong Then
                pingspeedcontroller.PlaybackRate = 0
                ping.ClearBuffer()
                rollout.ClearBuffer()
                pinginput.ChannelActive = False
                pinginput.readwhenoff = True
                ponginput.ChannelActive = True
                _activebuffer = BufferType.pong

            End If
        End Set
    End Property
    ''' <summary>
    ''' Empties only the buffer that is not playing, leaving the active buffer and both controllers
    ''' untouched.
    ''' </summary>
    Public Sub ClearInActiveBuffer()
        If isPingActive() Then
            pong.ClearBuffer()
        Else
            ping.ClearBuffer()
        End If
    End Sub
    Public Property DesiredBuffer As Integer
        Get
            Return _desiredbuffer
        End Get
        Set(value As Integer)
            _desiredbuffer = value
        End Set
    End Property
    ''' <summary>
    ''' These eight handlers relay a DelayBuffer's own events only while that buffer is the active
    ''' one, so fill changes in the inactive buffer stay silent; CheckCurrentBufferState raises the
    ''' same four events, so subscribers can receive a state from both sources.
    ''' </summary>
    Public Sub sendpongBufferEmpty()
        If isPongActive() Then
            RaiseEvent DelayEmpty(Me, New EventArgs)
        End If
    End Sub
    Public Sub sendpongBufferNotEmpty()
        If isPongActive() Then
            RaiseEvent DelayNotEmpty(Me, New EventArgs)
        End If
    End Sub
    Public Sub sendpongDelayNotFull()
        If isPongActive() Then
            RaiseEvent DelayNotFull(Me, New EventArgs)
        End If
    End Sub
    Public Sub sendpongDelayFull()
        If isPongActive() Then
            RaiseEvent DelayFull(Me, New EventArgs)
        End If
    End Sub
    Public Sub sendpingBufferEmpty()
        If isPingActive() Then
            RaiseEvent DelayEmpty(Me, New EventArgs)
        End If
    End Sub
    Public Sub sendpingBufferNotEmpty()
        If isPingActive() Then
            RaiseEvent DelayNotEmpty(Me, New EventArgs)
        End If
    End Sub
    Public Sub sendpingDelayNotFull()
        If isPingActive() Then
            RaiseEvent DelayNotFull(Me, New EventArgs)
        End If
    End Sub
    Public Sub sendpingDelayFull()
        If isPingActive() Then
            RaiseEvent DelayFull(Me, New EventArgs)
        End If
    End Sub
    Public Sub New(ByVal waveformat As WaveFormat, ByVal desiredbuffer As Integer, ByVal logger As ILog, ByVal unitname As Integer, ByVal mode As DelayUnit.WaveOutputMode, ByVal lowlatencymode As Boolean)
        'initialize circularbuffers
        Me.logger = logger
        _waveformat = waveformat
        ' Each buffer gets capacity for the desired delay plus ten seconds, with
        ' DiscardOnBufferOverflow set, so the delay can grow past its target before writes hit the
        ' limit.
        ping = New DelayBuffer(waveformat, desiredbuffer, 200)
        ping.DiscardOnBufferOverflow = True
        ping.BufferDuration = TimeSpan.FromMilliseconds(desiredbuffer + 10000)
        AddHandler ping.DelayEmpty, AddressOf sendpingBufferEmpty
        AddHandler ping.DelayNotEmpty, AddressOf sendpingBufferNotEmpty
        AddHandler ping.DelayNotFull, AddressOf sendpingDelayNotFull
        AddHandler ping.DelayFull, AddressOf sendpingDelayFull
        Me.unitname = unitname
        pong = New DelayBuffer(waveformat, desiredbuffer, 200)
        pong.DiscardOnBufferOverflow = True
        Me.DesiredBuffer = desiredbuffer
        pong.BufferDuration = TimeSpan.FromMilliseconds(desiredbuffer + 10000)
        AddHandler pong.DelayEmpty, AddressOf sendpongBufferEmpty
        AddHandler pong.DelayNotEmpty, AddressOf sendpongBufferNotEmpty
        AddHandler pong.DelayNotFull, AddressOf sendpongDelayNotFull
        AddHandler pong.DelayFull, AddressOf sendpongDelayFull
        rollout = New DelayBuffer(waveformat, desiredbuffer, 200)
        rollout.DiscardOnBufferOverflow = True
        rollout.BufferDuration = TimeSpan.FromMilliseconds(desiredbuffer + 10000)

        'initialize censor tone sinewave provider for injecting tone over pre-delay audio
        sinewaveprovider = New SineWaveProvider32()
        sinewaveprovider.SetWaveFormat(waveformat.SampleRate, waveformat.Channels)
        Me._lowlatencymode = lowlatencymode

        'initialize pingpong audio mixer
        pingpongmixer = New ccMixingSampleProvider(NAudio.Wave.WaveFormat.CreateIeeeFloatWaveFormat(waveformat.SampleRate, waveformat.Channels))

        ' The second VarispeedSampleProvider argument depends on the output mode, 10 for ASIO and
        ' 100 otherwise, and all three controllers of a unit share it.
        If mode = DelayUnit.WaveOutputMode.ASIO Then
            'Initialize controllers and set varispeedrate to number
            pingspeedcontroller = New VarispeedSampleProvider(ping.ToSampleProvider(), 10, New SoundTouchProfile(True, False), "input", lowlatencymode)
            pongspeedcontroller = New VarispeedSampleProvider(pong.ToSampleProvider(), 10, New SoundTouchProfile(True, False), "input", lowlatencymode)
            rolloutspeedcontroller = New VarispeedSampleProvider(rollout.ToSampleProvider(), 10, New SoundTouchProfile(True, False), "input", lowlatencymode)
        Else
            'Initialize controllers and set varispeedrate to number
            pingspeedcontroller = New VarispeedSampleProvider(ping.ToSampleProvider(), 100, New SoundTouchProfile(True, False), "input", lowlatencymode)
            pongspeedcontroller = New VarispeedSampleProvider(pong.ToSampleProvider(), 100, New SoundTouchProfile(True, False), "input", lowlatencymode)
            rolloutspeedcontroller = New VarispeedSampleProvider(rollout.ToSampleProvider(), 100, New SoundTouchProfile(True, False), "input", lowlatencymode)
        End If

        ' Runs before the mixer inputs exist but only touches the speed controllers: ping is
        ' active, so ping, pong and rollout all start at rate 0 and nothing drains until a caller
        ' sets a speed.
        PlayBackSpeed = 0.0


        pinginput = New ccMixerInput(pingspeedcontroller, "ping", True)
        pinginput.ChannelActive = True

        ' Pong starts silent, matching the default active buffer of ping.
        ponginput = New ccMixerInput(pongspeedcontroller, "pong", True)
        ponginput.ChannelActive = False

        rolloutinput = New ccMixerInput(rolloutspeedcontroller, "rollout", True)
        rolloutinput.ChannelActive = True

        ' Only the ping and pong inputs are added to the mixer here.
        pingpongmixer.AddMixerInput(pinginput)
        pingpongmixer.AddMixerInput(ponginput)
        ' Called from the constructor, these events reach no subscriber, since none can be
        ' attached yet; the method is public so it can be called again after handlers are added.
        InitBufferStates()
    End Sub
    Public Sub InitBufferStates()

        ' Only the ping relays pass their active check here, so the reported starting state is
        ' empty and not full.
        sendpingBufferEmpty()
        sendpongBufferEmpty()
        sendpingDelayNotFull()
        sendpongDelayNotFull()
    End Sub
    Public Property LowLatency As Boolean
        Get
            Return _lowlatencymode
        End Get
        Set(value As Boolean)
            ' Pushes the setting to all three controllers so ping, pong and rollout keep the same
            ' latency behaviour after a switch.
            pingspeedcontroller.Latency = value
            pongspeedcontroller.Latency = value
            rolloutspeedcontroller.Latency = value
            _lowlatencymode = value
        End Set
    End Property
    Public Property CensorAmplitude As Single
        Get
            Return sinewaveprovider.Amplitude
        End Get
        Set(value As Single)
            sinewaveprovider.Amplitude = value
        End Set
    End Property
    Public Property CensorFrequency As Single
        Get
            Return sinewaveprovider.Frequency
        End Get
        Set(value As Single)
            sinewaveprovider.Frequency = value
        End Set
    End Property
    ''' <summary>
    ''' Reports the active buffer only; audio queued in the inactive or rollout buffer is not
    ''' counted.
    ''' </summary>
    Public ReadOnly Property BufferedBytes() As Integer
        Get
            If isPingActive() Then

                Return ping.BufferedBytes
            Else
                Return pong.BufferedBytes
            End If


        End Get
    End Property
    Public ReadOnly Property totalSamples() As Integer
        Get
            If isPingActive() Then

                Dim processedcount = pingspeedcontroller.processedSamples
                Dim unprocessedcount = pingspeedcontroller.unprocessedSamples
                ' Adds the active controller's processed and unprocessed samples to the buffered
                ' bytes, which are divided by bytes per sample and then halved; for example 192000
                ' buffered bytes at 16 bits give 96000, then 48000, and with empty controllers
                ' 48000 / 48 returns 1000.
                Dim bufferedcount = (BufferedBytes / (_waveformat.BitsPerSample / 8)) / 2

                ' Dump multiplies this figure by bytes per millisecond, so it treats the result as
                ' milliseconds; the Double quotient is rounded when converted to Integer.
                Return (processedcount + unprocessedcount + bufferedcount) / 48
            Else

                Dim processedcount = pongspeedcontroller.processedSamples
                Dim unprocessedcount = pongspeedcontroller.unprocessedSamples
                Dim bufferedcount = (BufferedBytes / (_waveformat.BitsPerSample / 8)) / 2

                Return (processedcount + unprocessedcount + bufferedcount) / 48
            End If


        End Get
    End Property
    ''' <summary>
    ''' Same formula as totalSamples but always for ping, whichever buffer is active.
    ''' </summary>
    Public ReadOnly Property totalPingSamples() As Integer
        Get
            Dim processedcount = pingspeedcontroller.processedSamples
            Dim unprocessedcount = pingspeedcontroller.unprocessedSamples
            Dim bufferedcount = (ping.BufferedBytes / (_waveformat.BitsPerSample / 8)) / 2

            Return (processedcount + unprocessedcount + bufferedcount) / 48

        End Get
    End Property
    Public ReadOnly Property totalPongSamples() As Integer
        Get
            Dim processedcount = pongspeedcontroller.processedSamples
            Dim unprocessedcount = pongspeedcontroller.unprocessedSamples
            Dim bufferedcount = (pong.BufferedBytes / (_waveformat.BitsPerSample / 8)) / 2

            Return (processedcount + unprocessedcount + bufferedcount) / 48

        End Get
    End Property
    Public ReadOnly Property processedSamples() As Integer
        Get
            If isPingActive() Then
                Return pingspeedcontroller.processedSamples

            Else
                Return pongspeedcontroller.processedSamples
            End If


        End Get
    End Property
    Public ReadOnly Property unprocessedSamples() As Integer
        Get
            If isPingActive() Then
                Return pingspeedcontroller.unprocessedSamples
            Else
                Return pongspeedcontroller.unprocessedSamples
            End If


        End Get
    End Property
    Public ReadOnly Property AverageBufferedBytes() As Integer
        Get
            If isPingActive() Then
                Return ping.AverageBufferedBytes
            Else
                Return pong.AverageBufferedBytes
            End If

        End Get
    End Property
    ''' <summary>
    ''' Latency as reported by the active speed controller, not by the buffer.
    ''' </summary>
    Public ReadOnly Property Latency() As Integer
        Get
            If isPingActive() Then
                Return pingspeedcontroller.GetLatency()
            Else
                Return pongspeedcontroller.GetLatency()

            End If
        End Get
    End Property
    Public Property BufferDuration() As TimeSpan
        Get
            ' Derived from ping's length alone; the setter changes ping and pong but leaves the
            ' rollout buffer at its constructor duration.
            Return TimeSpan.FromSeconds((ping.BufferLength / WaveFormat.AverageBytesPerSecond))
        End Get
        Set(value As TimeSpan)
            ping.BufferDuration = value
            pong.BufferDuration = value

        End Set
    End Property
    ''' <summary>
    ''' Lets the inactive buffer drain at a chosen rate without touching the active or rollout
    ''' controllers, which the PlayBackSpeed setter would otherwise do.
    ''' </summary>
    Public Sub setInactivePlaybackSpeed(ByVal value As Double)
        If isPingActive() Then
            pongspeedcontroller.PlaybackRate = value
        Else
            pingspeedcontroller.PlaybackRate = value
        End If

    End Sub
    Public Property PlayBackSpeed As Double
        Get

            ' Reads the active controller's rate, so the value last assigned through
            ' _PlayBackSpeed is not what the getter returns.
            If isPingActive() Then
                Return pingspeedcontroller.PlaybackRate
            Else
                Return pongspeedcontroller.PlaybackRate
            End If
        End Get
        Set(value As Double)
            _PlayBackSpeed = value

            ' The active and rollout controllers run at the given speed while the inactive one is
            ' forced to 0, undoing any rate set through setInactivePlaybackSpeed.
            If isPingActive() Then
                rolloutspeedcontroller.PlaybackRate = value
                pingspeedcontroller.PlaybackRate = value
                pongspeedcontroller.PlaybackRate = 0

            Else
                rolloutspeedcontroller.PlaybackRate = value
                pongspeedcontroller.PlaybackRate = value
                pingspeedcontroller.PlaybackRate = 0

            End If
        End Set
    End Property

    ''' <summary>
    ''' While True, Read returns the sine tone instead of the delayed audio; each change is logged
    ''' at Info level.
    ''' </summary>
    Public Property Censor As Boolean
        Get
            Return _censor
        End Get
        Set(value As Boolean)
            _censor = value
            If _censor Then
                logger.Info("DelayUnit_" & unitname & " Pre Delay Censor Insert ON")

            Else
                logger.Info("DelayUnit_" & unitname & " Pre Delay Censor Insert OFF")

            End If
        End Set
    End Property

    Public ReadOnly Property AverageBufferedDuration() As TimeSpan
        Get
            If isPingActive() Then
                Return ping.AverageBufferedDuration
            Else
                Return pong.AverageBufferedDuration
            End If

        End Get
    End Property
    Public ReadOnly Property BufferedDuration() As TimeSpan
        Get

            If isPingActive() Then
                Return ping.BufferedDuration
            Else
                Return pong.BufferedDuration
            End If

        End Get
    End Property
    ''' <summary>
    ''' Reports the buffer that is not playing, which is the one filling from live input.
    ''' </summary>
    Public ReadOnly Property BufferedDurationInActiveBuffer() As TimeSpan
        Get

            If isPingActive() Then
                Return pong.BufferedDuration
            Else
                Return ping.BufferedDuration
            End If

        End Get
    End Property
    Public ReadOnly Property BufferedDurationRollout() As TimeSpan
        Get
            Return rollout.BufferedDuration

        End Get
    End Property
    Public ReadOnly Property PingBufferedDuration() As TimeSpan
        Get
            Return ping.BufferedDuration

        End Get
    End Property
    Public ReadOnly Property PongBufferedDuration() As TimeSpan
        Get
            Return pong.BufferedDuration

        End Get
    End Property
    ''' <summary>
    ''' Returns the same figure as totalPingSamples, in the units Dump treats as milliseconds.
    ''' </summary>
    Public ReadOnly Property PingBufferedSamplesDuration() As Integer
        Get
            Return Me.totalPingSamples
        End Get
    End Property
    Public ReadOnly Property PongBufferedSamplesDuration() As Integer
        Get
            Return Me.totalPongSamples
        End Get
    End Property
    ''' <summary>
    ''' Reads through the ActiveBuffer getter, so the result follows every switch made by the
    ''' setter.
    ''' </summary>
    Public Function isPingActive() As Boolean
        If ActiveBuffer = BufferType.ping Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function isPongActive() As Boolean
        If ActiveBuffer = BufferType.pong Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Resets the rollout markers first so AddSamples resumes writing to the new active buffer,
    ''' then switches through the property so the clearing and input swap take place.
    ''' </summary>
    Public Sub ToggleActiveBuffer()
        rolloutactive = False
        rolloutactivebuffername = "none"
        If ActiveBuffer = BufferType.ping Then
            ActiveBuffer = BufferType.pong
        Else
            ActiveBuffer = BufferType.ping
        End If
    End Sub

    ''' <summary>
    ''' The active buffer's fill state is checked before the new input is written, so the events
    ''' describe the level as it stood before this call.
    ''' </summary>
    Public Sub AddSamples(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer)
        If isPingActive() Then
            CheckCurrentBufferState(ping)

            If StopInputRecording = False Then
                ' Writes to the active buffer are held back while rolloutactive is True.
                If rolloutactive = False And isPongActive() = False Then
                    ping.AddSamples(buffer, offset, count, _desiredbuffer)

                End If

                If Not Me.DelayState = Global.ProfanityDelayService.DelayState.State.IDLE Then
                    rollout.AddSamples(buffer, offset, count, _desiredbuffer)
                End If

            End If
            ' The inactive buffer receives input on every call, even with StopInputRecording set,
            ' so it is filled and ready when the buffers are switched.
            pong.AddSamples(buffer, offset, count, _desiredbuffer)
        End If

        ' This is a separate If rather than an Else, so it is evaluated again after the ping
        ' branch, including after any switch made by a handler of the events raised there.
        If isPongActive() Then
            CheckCurrentBufferState(pong)
            If StopInputRecording = False Then

                If rolloutactive = False And isPingActive() = False Then
                    pong.AddSamples(buffer, offset, count, _desiredbuffer)

                End If
                If Not Me.DelayState = Global.ProfanityDelayService.DelayState.State.IDLE Then
                    rollout.AddSamples(buffer, offset, count, _desiredbuffer)
                End If


            End If
            ping.AddSamples(buffer, offset, count, _desiredbuffer)
        End If

    End Sub
    ''' <summary>
    ''' Uses hysteresis on the full state: with DesiredBuffer 8000, DelayFull fires once the buffer
    ''' reaches 7700 ms and DelayNotFull only after it drops below 7500 ms, so levels between 7500
    ''' and 7700 ms raise nothing.
    ''' </summary>
    Public Sub CheckCurrentBufferState(ByVal delaybuffer As DelayBuffer)
        If delaybuffer.BufferedDuration.TotalMilliseconds >= DesiredBuffer - 300 Then
            ' The four Raised flags make each event fire once per crossing, not on every AddSamples
            ' call.
            If _fullRaised = False Then
                _fullRaised = True
                _notFullRaised = False
                _DelayFull = True
                _DelayNotFull = False
                _DelayEmpty = False
                _DelayNotEmpty = True
                RaiseEvent DelayFull(Me, New EventArgs)
            End If
        ElseIf delaybuffer.BufferedDuration.TotalMilliseconds < DesiredBuffer - 500 Then
            If _notFullRaised = False Then
                _DelayFull = False
                _DelayNotFull = True
                _DelayEmpty = False
                _DelayNotEmpty = True
                RaiseEvent DelayNotFull(Me, New EventArgs)
                _fullRaised = False
                _notFullRaised = True
            End If
        End If

        ' The empty test has no gap: at or below 400 ms raises DelayEmpty once, and anything above
        ' 400 ms raises DelayNotEmpty once, each re-armed by the other.
        If delaybuffer.BufferedDuration.TotalMilliseconds <= 400 Then
            If _emptyRaised = False Then
                _emptyRaised = True
                _notEmptyRaised = False
                _DelayFull = False
                _DelayNotFull = True
                _DelayEmpty = True
                _DelayNotEmpty = False
                RaiseEvent DelayEmpty(Me, New EventArgs)

            End If
        Else
            If _notEmptyRaised = False Then
                _DelayFull = False
                _DelayNotFull = True
                _DelayEmpty = False
                _DelayNotEmpty = True
                RaiseEvent DelayNotEmpty(Me, New EventArgs)
                _emptyRaised = False
                _notEmptyRaised = True

            End If
        End If


    End Sub


    ''' <summary>
    ''' Returns the format given to the constructor, which totalSamples and Dump use for their byte
    ''' arithmetic, while the mixer itself works in IEEE float at the same rate and channel count.
    ''' </summary>
    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return _waveformat
        End Get
    End Property

    ''' <summary>
    ''' Returns the sample count from whichever source actually filled the caller's buffer.
    ''' </summary>
    Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
        Dim samplesRead As Integer = 0
        If _censor Then
            ' The mixer is still read while censoring, into this scratch array of count + 1
            ' elements, so the delay keeps draining at its normal pace and playback continues from
            ' the right point once the tone stops.
            Dim pingpongmixerbuffer(count) As Single

            samplesRead = sinewaveprovider.Read(buffer, offset, count)
            pingpongmixer.Read(pingpongmixerbuffer, 0, count)
        Else
            samplesRead = pingpongmixer.Read(buffer, offset, count)
        End If

        Return samplesRead
    End Function
    ''' <summary>
    ''' Silences the active input and the rollout input; readwhenoff defaults to False unless the
    ''' caller passes True.
    ''' </summary>
    Public Sub TurnOffActiveBuffer(Optional readwhenoff As Boolean = False)
        If isPingActive() Then

            rolloutinput.ChannelActive = False
            pinginput.ChannelActive = False
            pinginput.readwhenoff = readwhenoff
            LogDebug("DelayUnit_" & unitname & " Ping Active buffer Disabled")

        Else
            rolloutinput.ChannelActive = False
            ponginput.ChannelActive = False
            ponginput.readwhenoff = readwhenoff

            LogDebug("DelayUnit_" & unitname & " Pong Active buffer Disabled")

        End If
    End Sub
    ''' <summary>
    ''' Also clears the rollout markers, which lets AddSamples resume writing to the active buffer.
    ''' </summary>
    Public Sub TurnOffInActiveBuffer(Optional readwhenoff As Boolean = False)
        rolloutactive = False
        rolloutactivebuffername = "none"
        If isPingActive() Then
            ponginput.ChannelActive = False
            ponginput.readwhenoff = readwhenoff

            LogDebug("DelayUnit_" & unitname & " Pong InActive buffer Disabled")

        Else
            pinginput.ChannelActive = False
            pinginput.readwhenoff = readwhenoff

            LogDebug("DelayUnit_" & unitname & " Ping InActive buffer Disabled")

        End If
    End Sub
    ''' <summary>
    ''' Enables the active and rollout inputs and sets readwhenoff on both ping and pong, leaving
    ''' the inactive input's ChannelActive as it was.
    ''' </summary>
    Public Sub TurnOnActiveBuffer()
        If isPingActive() Then
            rolloutinput.ChannelActive = True

            pinginput.ChannelActive = True
            pinginput.readwhenoff = True
            ponginput.readwhenoff = True

            LogDebug("DelayUnit_" & unitname & "Ping Active buffer Enabled")

        Else
            rolloutinput.ChannelActive = True

            ponginput.ChannelActive = True
            ponginput.readwhenoff = True
            pinginput.readwhenoff = True
            LogDebug("DelayUnit_" & unitname & "Pong Active buffer Enabled")

        End If

    End Sub


    ''' <summary>
    ''' Sets rolloutactive before anything else, which stops AddSamples feeding the active buffer,
    ''' but enables the other input and records the buffer name only if that input was off.
    ''' </summary>
    Public Sub TurnOnInActiveBuffer()

        rolloutactive = True

        If isPingActive() Then
            If ponginput.ChannelActive = False Then
                rolloutactivebuffername = "ping"
                ponginput.ChannelActive = True
                ponginput.readwhenoff = True
                pinginput.readwhenoff = True
                LogDebug("DelayUnit_" & unitname & "Pong InActive buffer Enabled")
            End If

        Else
            If pinginput.ChannelActive = False Then
                rolloutactivebuffername = "pong"
                pinginput.ChannelActive = True
                pinginput.readwhenoff = True
                ponginput.readwhenoff = True
                LogDebug("DelayUnit_" & unitname & "Ping InActive buffer Enabled")
            End If


        End If

    End Sub

    ''' <summary>
    ''' After dumping from the active buffer, empties the inactive and rollout buffers and clears
    ''' the active controller as well, since totalSamples counts that controller's samples as part
    ''' of the delay.
    ''' </summary>
    Public Function DumpTime(ByVal waveformat As WaveFormat, ByVal _timems As Integer, ByVal _sizems As Integer) As Boolean

        'Dump the sets of data required to make the output of the delay the required amount

        If isPingActive() Then
            Dim result = Dump(ping, _timems, _sizems)
            pong.ClearBuffer()
            rollout.ClearBuffer()
            pingspeedcontroller.Clear()
            Return result


        Else
            Dim result = Dump(pong, _timems, _sizems)
            ping.ClearBuffer()
            rollout.ClearBuffer()
            pongspeedcontroller.Clear()
            Return result


        End If
    End Function
    Public Function Dump(ByVal delay As DelayBuffer, ByVal _timems As Integer, ByVal _sizems As Integer) As Boolean

        ' With 16-bit stereo at 48000 Hz, AverageBytesPerSecond is 192000, so there are 192 bytes
        ' per millisecond and ms_offset is the byte size of 100 ms, 19200.
        Dim ms_offset As Integer = ((WaveFormat.AverageBytesPerSecond / 1000) * 100)
        Dim count = _timems * (WaveFormat.AverageBytesPerSecond / 1000)
        ' The current size comes from totalSamples, meaning the active buffer, not from the delay
        ' argument; DumpTime always passes the active buffer, so the two agree.
        Dim currbuffer = totalSamples * (WaveFormat.AverageBytesPerSecond / 1000)

        Dim currbuffertime = currbuffer / WaveFormat.AverageBytesPerSecond * 1000

        ProfanityDelay.logger.Debug("DelayUnit_" & unitname & "DumpTime - Debug - ms_offset - " & ms_offset & " - count - " & count & " - currbuffer - " & currbuffer & " - currbuffertime - " & currbuffertime)


        ' A delay holding no more than 100 ms of audio is left alone and False is returned.
        If currbuffer <= ms_offset Then
            ProfanityDelay.logger.Debug("DelayUnit_" & unitname & " - cannot dump as there is not enough audio in the buffer")
            Return False
        End If

        ' This is the share of the delay left after removing count: with currbuffer 960000 (5000
        ' ms) and _timems 3000 (count 576000), percent is 40 and the segment is cut; with _timems
        ' 4500 (count 864000), percent is 10 and the whole buffer is cleared.
        Dim percent = ((currbuffer - count) / currbuffer) * 100

        If percent <= 20 Then
            delay.ClearBuffer()
            ProfanityDelay.logger.Debug("DelayUnit_" & unitname & " - not enough data in the buffer to remove the desired dumpsize so remove it all")
            Return True

        Else
            ProfanityDelay.logger.Debug("DelayUnit_" & unitname & " - Dump - AdvancedWrite dumping segment - " & _timems * (WaveFormat.AverageBytesPerSecond / 1000))
            ' Moves the write position by count rounded down to a multiple of BlockAlign, so the
            ' cut never splits a sample frame: 576000 with BlockAlign 4 stays 576000.
            delay.AdvanceWrite(CInt(count) - CInt(count) Mod WaveFormat.BlockAlign)
            Return True
        End If

    End Function

    ''' <summary>
    ''' Clears only the ping and pong controllers, leaving the buffers and the rollout controller as
    ''' they are.
    ''' </summary>
    Public Sub ClearSoundTouchBuffers()

        pingspeedcontroller.Clear()
        pongspeedcontroller.Clear()
    End Sub
    ''' <summary>
    ''' Empties all three buffers and the ping and pong controllers; the rollout controller is not
    ''' cleared here.
    ''' </summary>
    Public Sub ClearBuffer()
        rollout.ClearBuffer()
        ping.ClearBuffer()
        pong.ClearBuffer()
        pingspeedcontroller.Clear()
        pongspeedcontroller.Clear()
    End Sub
    ''' <summary>
    ''' Disposes the rollout, ping and pong speed controllers and drops the buffers.
    ''' </summary>
    Public Sub Dispose()
        ' Each member is checked for Nothing before use, so calling Dispose a second time skips
        ' whatever an earlier call released.
        If rolloutwaveout IsNot Nothing Then

            rolloutwaveout.Dispose()
            rolloutwaveout = Nothing
        End If
        If rollout IsNot Nothing Then

            rollout.ClearBuffer()
            rollout = Nothing
        End If
        If rolloutinput IsNot Nothing Then

            rolloutinput = Nothing
        End If
        If rolloutspeedcontroller IsNot Nothing Then
            rolloutspeedcontroller.Dispose()
            rolloutspeedcontroller = Nothing
        End If
        If ping IsNot Nothing Then

            ping.ClearBuffer()
            ping = Nothing
            pinginput = Nothing
            pingspeedcontroller.Dispose()
        End If
        If pong IsNot Nothing Then
            pong.ClearBuffer()
            pong = Nothing
            ponginput = Nothing
            pongspeedcontroller.Dispose()
        End If
        If pingpongmixer IsNot Nothing Then

            pingpongmixer = Nothing
        End If

    End Sub

End Class
