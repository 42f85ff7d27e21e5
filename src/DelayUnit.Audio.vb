Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports NAudio.CoreAudioApi
Imports log4net

''' <summary>
''' The audio path of a delay unit: input -> AddSamples -> pre meter -> PingPongDelayBuffer -> _mixer
''' (delay and external inputs) -> poststreamingprovider -> post-censor tap -> post meter -> output,
''' plus the post-censor-offset output (DelayBuffer2) and the rollout output. In ASIO mode the
''' shared ccAsioOut calls AddSamples and the Get*Output members each callback; in WAVEOUT and
''' WASAPI mode the unit opens its own NAudio devices.
''' </summary>
Partial Public Class DelayUnit

    ''' <summary>
    ''' Set by OpenAudioDevices once the devices of the unit's mode are open (in ASIO mode, as soon
    ''' as it runs) and cleared first thing by CloseAudioDevices. AddSamples, AddExternalInSamples
    ''' and every Get*Output check it, so input is dropped and outputs give silence whenever it is
    ''' False.
    ''' </summary>
    Private _running As Boolean
    ''' <summary>
    ''' A mixer with no inputs and ReadFully set. The Get*Output members hand it out while the unit
    ''' is not running, so a caller always gets a provider in the global format.
    ''' </summary>
    Private _silence As ccMixingSampleProvider

    ''' <summary>
    ''' Only creates empty lists, mode objects and the global format; no audio object exists until
    ''' StartLoad builds the chain.
    ''' </summary>
    Public Sub New(settings As DelayUnitSettings, logger As ILog, lamelist As List(Of PlayerLameClass), playerid As Integer, emailsettings As EmailSettings)
        Me.logger = logger
        Me.LameList = lamelist
        Me.playerid = playerid
        Me.EmailServerSettings = emailsettings
        FillSchedule = New List(Of FillSchedule)
        CensorSchedule = New List(Of CensorSchedule)
        ControlPorts = New List(Of AxiaControl)
        StatusPorts = New List(Of AxiaStatus)
        WSControlPorts = New List(Of WSControl)
        WSStatusPorts = New List(Of WSStatus)
        _tcpServerPort = New List(Of Integer)
        _tcpDataServerPort = New List(Of Integer)
        dataPortList = New List(Of dataChannel)
        _tcpServerDataList = New List(Of tcpServerData)
        BuildMode = New BuildModeType
        ' Keeps asioexternalinputenable in step with the build insert mode: it is True exactly
        ' while the mode is EXTERNAL. OpenAudioDevices reads this flag to decide whether to open
        ' the external input in WAVEOUT mode.
        AddHandler BuildMode.InsertModeChanged, Sub(m) asioexternalinputenable = (m = BuildModeType.INSERTMODE.EXTERNAL)
        ExitMode = New ExitModeType
        DumpMode = New DumpModeType
        BuildAfterDumpNode = New BuildAfterDumpType
        _delayState = New DelayState
        commandtimerList = New List(Of DelayedCommandTimer)
        timerList = New List(Of InsertTimer)
        exttimerList = New List(Of ExternalInsertTimer)
        asioinputs = New List(Of WaveOutOptions)
        asiooutputs = New List(Of WaveOutOptions)
        dumpwriter = New MyThreadPool()
        ' Every internal buffer, meter and mixer shares this 48 kHz stereo IEEE float format.
        ' Device input in other formats is converted to it before AddSamples.
        _globalWaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)
        _silence = New ccMixingSampleProvider(_globalWaveFormat) With {.ReadFully = True}
        MinDb = -50
        MaxDb = 0
        ' -1 marks "no device matched". OpenWaveOut and WaveInEvent pass it on as the device
        ' number, while the WASAPI branches treat any out-of-range index as "use the default
        ' endpoint".
        _waveinDeviceIndex = -1
        _ExtwaveinDeviceIndex = -1
        _waveoutDeviceIndex = -1
        _censorwaveoutDeviceIndex = -1
        _rolloutwaveoutDeviceIndex = -1
    End Sub

#Region "Settings"
    Public Property InternalDelayOffsetMS As Integer
        Get
            Return _internalDelayOffsetMS
        End Get
        Set(value As Integer)
            _internalDelayOffsetMS = value
        End Set
    End Property

    Public Property DumpSize As Integer
        Get
            Return _dumpSizeMS
        End Get
        Set(value As Integer)
            _dumpSizeMS = value
        End Set
    End Property

    ''' <summary>The delay to build, in ms. A running unit's buffers follow (DelaySize + 10 s each).</summary>
    Public Property DelaySize As Integer
        Get
            Return _delaySizeMS
        End Get
        Set(value As Integer)
            _delaySizeMS = value
            ' Before StartLoad there is no buffer, so only the stored size changes and StartLoad
            ' uses it later.
            If Not PingPongDelayBuffer Is Nothing Then
                PingPongDelayBuffer.DesiredBuffer = value
                ' Both buffers get 10 s of headroom over the delay. For example, DelaySize 7000
                ' gives a 17000 ms BufferDuration.
                PingPongDelayBuffer.BufferDuration = TimeSpan.FromMilliseconds(value + 10000)
                PingPongDelayBuffer.rollout.BufferDuration = TimeSpan.FromMilliseconds(value + 10000)
            End If
        End Set
    End Property

    Public Property DumpWriteWaitTime As Integer
        Get
            Return _dumpWriteWaitTime
        End Get
        Set(value As Integer)
            _dumpWriteWaitTime = value
        End Set
    End Property

    Public Property BuildRate As Integer
        Get
            Return _buildRate
        End Get
        Set(value As Integer)
            _buildRate = value
        End Set
    End Property

    Public Property ExitRate As Integer
        Get
            Return _exitRate
        End Get
        Set(value As Integer)
            _exitRate = value
        End Set
    End Property

    Public Property WasapiLatency As Integer
        Get
            Return _wasapiLatencyMS
        End Get
        Set(value As Integer)
            _wasapiLatencyMS = value
        End Set
    End Property

    Public ReadOnly Property Guid As String
        Get
            Return DelayUnitGuid.ToString
        End Get
    End Property

    Public Sub SaveSetting()
        RaiseEvent SaveSettings()
    End Sub
#End Region

#Region "Devices"
    ''' <summary>The input device (ASIO: the channel pair) by name; WaveInDeviceID is the same value.</summary>
    Public Property WaveInDevice As String
        Get
            Return _waveinDeviceID
        End Get
        Set(value As String)
            ' The lookup uses the current WaveOutMode, so the mode should be set before the device
            ' names, or the name is resolved against the wrong list.
            Dim index As Integer = FindDeviceIndex(value, True)
            _waveinDeviceIndex = index
            ' In ASIO mode the index is the channel number taken from the device ID. The channel
            ' offset moves only on a match, so an unknown name keeps the old offset but still sets
            ' the index to -1.
            If WaveOutMode = WaveOutputMode.ASIO AndAlso index > -1 Then asioinputoffset = index
            _waveinDeviceID = value
            _waveinDeviceString = value
            If index > -1 Then
                ' The new name is stored even when it matched nothing; the status broadcast and
                ' log happen only on a match.
                tcpControl.broadcastmessage("STATUS PLAYER_" & playerid & ".WAVEINDEVICE=" & _waveinDeviceString & vbCrLf, "")
                logger.Info("DelayUnit_" & playerid & " WaveIn Device Changed: " & _waveinDeviceString)
            End If
        End Set
    End Property

    Public Property WaveInDeviceID As String
        Get
            Return _waveinDeviceID
        End Get
        Set(value As String)
            WaveInDevice = value
        End Set
    End Property

    Public Property ExtWaveInDeviceID As String
        Get
            Return _ExtwaveinDeviceID
        End Get
        Set(value As String)
            ExtWaveInDevice = value
        End Set
    End Property

    ''' <summary>The on-air output device (ASIO: the channel pair) by name; WaveOutDeviceID is the same value.</summary>
    Public Property WaveOutDevice As String
        Get
            Return _waveoutDeviceID
        End Get
        Set(value As String)
            Dim index As Integer = FindDeviceIndex(value, False)
            _waveoutDeviceIndex = index
            If WaveOutMode = WaveOutputMode.ASIO AndAlso index > -1 Then asiooutputoffset = index
            _waveoutDeviceID = value
            _waveoutDeviceString = value
            If index > -1 Then
                tcpControl.broadcastmessage("STATUS PLAYER_" & playerid & ".WAVEOUTDEVICE=" & _waveoutDeviceString & vbCrLf, "")
                logger.Info("DelayUnit_" & playerid & " WaveOut Device Changed: " & _waveoutDeviceString)
            End If
        End Set
    End Property

    Public Property WaveOutDeviceID As String
        Get
            Return _waveoutDeviceID
        End Get
        Set(value As String)
            WaveOutDevice = value
        End Set
    End Property

    ''' <summary>The post-censor-offset output device; CensorWaveOutDeviceID is the same value.</summary>
    Public Property CensorWaveOutDevice As String
        Get
            Return _censorwaveoutDeviceID
        End Get
        Set(value As String)
            Dim index As Integer = FindDeviceIndex(value, False)
            _censorwaveoutDeviceIndex = index
            If WaveOutMode = WaveOutputMode.ASIO AndAlso index > -1 Then asiopcoutoffset = index
            _censorwaveoutDeviceID = value
            _censorwaveoutDeviceString = value
        End Set
    End Property

    Public Property CensorWaveOutDeviceID As String
        Get
            Return _censorwaveoutDeviceID
        End Get
        Set(value As String)
            CensorWaveOutDevice = value
        End Set
    End Property

    ''' <summary>The rollout monitor output device; RollWaveOutDeviceID is the same value.</summary>
    Public Property RolloutWaveOutDevice As String
        Get
            Return _rolloutwaveoutDeviceID
        End Get
        Set(value As String)
            Dim index As Integer = FindDeviceIndex(value, False)
            _rolloutwaveoutDeviceIndex = index
            If WaveOutMode = WaveOutputMode.ASIO AndAlso index > -1 Then asiorolloutoffset = index
            _rolloutwaveoutDeviceID = value
            _rolloutwaveoutDeviceString = value
        End Set
    End Property

    Public Property RollWaveOutDeviceID As String
        Get
            Return _rolloutwaveoutDeviceID
        End Get
        Set(value As String)
            RolloutWaveOutDevice = value
        End Set
    End Property

    ''' <summary>
    ''' Index of the device in the current mode (ASIO: the channel number), found by its name or its
    ''' ID (the number GET WAVEINDEVICE lists); -1 if none.
    ''' </summary>
    Private Function FindDeviceIndex(name As String, input As Boolean) As Integer
        If WaveOutMode = WaveOutputMode.ASIO Then
            ' ASIO entries match by friendly name or ID, and the result is the ID converted to a
            ' number, not the entry's position in the list.
            Dim dev As WaveOutOptions = If(input, asioinputs, asiooutputs).Find(Function(s) s.FriendlyName = name OrElse s.ID = name)
            Return If(dev Is Nothing, -1, CInt(dev.ID))
        End If
        Dim list As List(Of WaveOutOptions) = If(input, GetWaveInDevices(), GetWaveOutDevices())
        ' Outside ASIO the result is the position in the mode's list. For WASAPI that list comes
        ' from the same Active-endpoint enumeration OpenAudioDevices indexes, so the positions
        ' line up as long as the endpoint set has not changed.
        Return list.FindIndex(Function(s) s.FriendlyName = name OrElse s.ID = name)
    End Function

    Public Function GetWaveInDeviceIndex(name As String) As Integer
        Return Helpers.GetWaveInDevices().FindIndex(Function(s) s.FriendlyName = name OrElse s.ID = name)
    End Function

    Public Function GetWasapiInDeviceIndex(name As String) As Integer
        Return ListWasapiDevices(DataFlow.Capture).FindIndex(Function(s) s.FriendlyName = name OrElse s.ID = name)
    End Function

    ''' <summary>The input devices of the unit's mode (ASIO: the driver's input channels).</summary>
    Public Function GetWaveInDevices() As List(Of WaveOutOptions)
        Select Case WaveOutMode
            Case WaveOutputMode.ASIO
                Return asioinputs
            Case WaveOutputMode.WASAPI
                Return ListWasapiDevices(DataFlow.Capture)
            Case Else
                Return Helpers.GetWaveInDevices()
        End Select
    End Function

    Public Function GetWaveOutDevices() As List(Of WaveOutOptions)
        Select Case WaveOutMode
            Case WaveOutputMode.ASIO
                Return asiooutputs
            Case WaveOutputMode.WASAPI
                Return ListWasapiDevices(DataFlow.Render)
            Case Else
                Return Helpers.GetWaveOutDevices()
        End Select
    End Function

    ''' <summary>
    ''' Returns an empty list when enumeration throws, so callers' FindIndex yields -1 and the
    ''' default endpoint is used.
    ''' </summary>
    Private Function ListWasapiDevices(flow As DataFlow) As List(Of WaveOutOptions)
        Dim list As New List(Of WaveOutOptions)
        Try
            Dim enumerator As New MMDeviceEnumerator()
            For Each dev As MMDevice In enumerator.EnumerateAudioEndPoints(flow, DeviceState.Active)
                list.Add(New WaveOutOptions With {.ID = dev.ID, .FriendlyName = dev.FriendlyName})
            Next
        Catch ex As Exception
            logger.Debug("DelayUnit_" & playerid & " cannot list WASAPI devices: " & ex.Message)
        End Try
        Return list
    End Function
#End Region

#Region "Life cycle"
    ''' <summary>
    ''' Builds the chain, opens the devices of the unit's mode and starts the network side. A unit
    ''' whose devices do not open is logged and stays stopped. The delay starts IDLE: the active
    ''' (ping) buffer plays at rate 1, so the output follows the input with no delay.
    ''' </summary>
    Public Sub StartLoad()
        Try
            ' The buffer is built from the current DelaySize and WaveOutMode. Changing either
            ' afterwards does not rebuild it: DelaySize only adjusts durations through its setter.
            PingPongDelayBuffer = New PingPongDelayBuffer(_globalWaveFormat, DelaySize, logger, playerid, WaveOutMode, False)
            PingPongDelayBuffer.CensorAmplitude = _censorAmplitude
            PingPongDelayBuffer.CensorFrequency = _censorFrequency
            PingPongDelayBuffer.DelayState = DelayState.State.IDLE
            PingPongDelayBuffer.PlayBackSpeed = 1.0
            ' The unit's own state mirrors the buffer's, so DelayStatus reports IDLE from the
            ' start.
            _delayState._state = DelayState.State.IDLE

            ' Meters read MinDb until audio passes them.
            inLeftDB = CInt(MinDb) : inRightDB = CInt(MinDb) : outLeftDB = CInt(MinDb) : outRightDB = CInt(MinDb)
            postCensorOutLeftDB = CInt(MinDb) : postCensorOutRightDB = CInt(MinDb)
            ' AddSamples pushes each input block here and reads it straight back through
            ' _predelaymeter, which is what raises the pre-delay meter event. Overflowing input is
            ' discarded rather than throwing.
            _waveindirect = New BufferedWaveProvider(_globalWaveFormat) With {.DiscardOnBufferOverflow = True}
            _predelaymeter = New SampleChannel(_waveindirect)
            AddHandler _predelaymeter.PreVolumeMeter, AddressOf PreDelayMeter

            ' The external input has its own DelayBuffer. It reaches the air only through the
            ' mixer input added below.
            _extbufferedWaveProvider = New DelayBuffer(_globalWaveFormat, DelaySize) With {.DiscardOnBufferOverflow = True}
            _extSampleChannel = New SampleChannel(_extbufferedWaveProvider)

            _mixer = New ccMixingSampleProvider(_globalWaveFormat) With {.ReadFully = True}
            ' Both inputs feed one mixer with ReadFully set, so a read returns the full requested
            ' length even when an input has run dry.
            _mixer.AddMixerInput(PingPongDelayBuffer, True, "delay", True)
            _mixer.AddMixerInput(_extSampleChannel, False, ExternalMixerInputName, True)

            ' The censor settings are copied here as well as to PingPongDelayBuffer, so both
            ' stages start from the same amplitude and frequency.
            poststreamingprovider = New PostStreamingProvider(_mixer)
            poststreamingprovider.CensorAmpltiude = _censorAmplitude
            poststreamingprovider.CensorFrequency = _censorFrequency

            ' Every on-air block is copied into postcensorbufferedWaveProvider, which feeds the
            ' post-censor-offset output.
            postcensorbufferedWaveProvider = New BufferedWaveProvider(_globalWaveFormat) With {.DiscardOnBufferOverflow = True}
            ' The meter sits after the tap, so outLeftDB/outRightDB measure exactly the blocks
            ' that go on air and into the post-censor tap.
            _postdelaymeter = New SampleChannel(New ccsSampleToWaveProvider(OnAirTap(poststreamingprovider), postcensorbufferedWaveProvider))
            AddHandler _postdelaymeter.PreVolumeMeter, AddressOf PostDelayMeter

            PostCensorDelayBuffer = New DelayBuffer2(_globalWaveFormat, postcensorbufferedWaveProvider, _postcensordelayoffset)
            ' A negative offset is clamped to 0 for sizing. For example, an offset of 2000 ms
            ' gives a 12000 ms buffer.
            PostCensorDelayBuffer.BufferDuration = TimeSpan.FromMilliseconds(Math.Max(_postcensordelayoffset, 0) + 10000)
            _postcensoredelaymeter = New SampleChannel(PostCensorDelayBuffer)
            AddHandler _postcensoredelaymeter.PreVolumeMeter, AddressOf PostCensorMeter
        Catch ex As Exception
            logger.Error("DelayUnit_" & playerid & " could not build its audio path", ex)
            ' Returning here skips OpenAudioDevices and StartNetwork. _running stays False, so the
            ' unit produces only silence.
            Return
        End Try

        OpenAudioDevices()
        ' The network side starts only if OpenAudioDevices succeeded, which also keeps
        ' StopDelayUnit's StopNetwork call paired with it.
        If _running Then
            logger.Info("DelayUnit_" & playerid & " started (" & WaveOutMode.ToString & ")")
            StartNetwork()
        End If
    End Sub

    ''' <summary>
    ''' Closes the unit's devices and opens them again for its mode. ASIO needs nothing here: the
    ''' shared ccAsioOut drives every unit. On a failure the error is logged, whatever was opened is
    ''' closed again and the unit stays stopped.
    ''' </summary>
    Public Sub OpenAudioDevices()
        ' Needs the chain StartLoad builds; called earlier, it does nothing.
        If PingPongDelayBuffer Is Nothing Then Return
        ' Closing first means a reopen never leaves old devices playing. It also clears _running,
        ' so input is dropped until the new devices are up.
        CloseAudioDevices()
        Try
            Select Case WaveOutMode
                Case WaveOutputMode.ASIO

                Case WaveOutputMode.WAVEOUT
                    ' Captures 16-bit PCM at the global rate in stereo. Each block is widened to
                    ' float by Pcm16ToFloat before it enters the chain.
                    Dim wavein As New WaveInEvent With {.DeviceNumber = _waveinDeviceIndex, .WaveFormat = New WaveFormat(_globalWaveFormat.SampleRate, 16, 2)}
                    AddHandler wavein.DataAvailable, Sub(s, e)
                                                         Dim b As Byte() = Pcm16ToFloat(e.Buffer, e.BytesRecorded)
                                                         AddSamples(b, b.Length)
                                                         ' Runs after the block has gone into the delay, so
                                                         ' the cached delay time reflects this block.
                                                         AsioTimerUpdate(b.Length)
                                                     End Sub
                    _waveIn = wavein
                    ' Playing _postdelaymeter pulls the whole chain. Each device read drives the
                    ' mixer, censor stage, tap and meter.
                    _waveOut = OpenWaveOut(_waveoutDeviceIndex, _postdelaymeter)
                    If UsePostCensorOffset Then _pcwaveOut = OpenWaveOut(_censorwaveoutDeviceIndex, _postcensoredelaymeter)
                    If rolloutwaveout Then _rolloutwaveOut = OpenWaveOut(_rolloutwaveoutDeviceIndex, PingPongDelayBuffer.rolloutinput)
                    ' The external input opens if either the flag set by the InsertModeChanged
                    ' handler or the insert mode string says EXTERNAL.
                    If asioexternalinputenable OrElse BuildMode.BuildInsertMode = BuildModeType.INSERTMODE.EXTERNAL.ToString Then
                        _externalwaveIn = New WaveInEvent With {.DeviceNumber = _ExtwaveinDeviceIndex, .WaveFormat = New WaveFormat(_globalWaveFormat.SampleRate, 16, 2)}
                        AddHandler _externalwaveIn.DataAvailable, Sub(s, e)
                                                                      Dim b As Byte() = Pcm16ToFloat(e.Buffer, e.BytesRecorded)
                                                                      AddExternalInSamples(b, b.Length)
                                                                  End Sub
                        _externalwaveIn.StartRecording()
                    End If
                    ' Set before StartRecording so AddSamples does not drop the first captured
                    ' block.
                    _running = True
                    wavein.StartRecording()

                Case WaveOutputMode.WASAPI
                    Dim enumerator As New MMDeviceEnumerator()
                    Dim capture As WasapiCapture
                    Dim captures = enumerator.EnumerateAudioEndPoints(DataFlow.Capture, DeviceState.Active)
                    If _waveinDeviceIndex > -1 AndAlso _waveinDeviceIndex < captures.Count Then
                        capture = New WasapiCapture(captures(_waveinDeviceIndex))
                    Else
                        capture = New WasapiCapture()
                    End If
                    ' ReadFully is off so a read returns only captured data, never padding. This
                    ' keeps the converted output in step with what arrived.
                    _bufferwasapi = New BufferedWaveProvider(capture.WaveFormat) With {.DiscardOnBufferOverflow = True, .ReadFully = False}
                    Dim converted As ISampleProvider = _bufferwasapi.ToSampleProvider()
                    If converted.WaveFormat.Channels = 1 Then converted = New MonoToStereoSampleProvider(converted)
                    ' Mono capture is duplicated to stereo and a different rate is resampled, so
                    ' the chain always receives global-format float.
                    If converted.WaveFormat.SampleRate <> _globalWaveFormat.SampleRate Then converted = New WdlResamplingSampleProvider(converted, _globalWaveFormat.SampleRate)
                    AddHandler capture.DataAvailable, Sub(s, e)
                                                          _bufferwasapi.AddSamples(e.Buffer, 0, e.BytesRecorded)
                                                          ' The expected frame count at the global rate. For
                                                          ' example, 3528 bytes of stereo float at 44100 Hz is
                                                          ' 441 frames, and 441 × 48000 \ 44100 = 480 frames,
                                                          ' so 960 samples are requested.
                                                          Dim frames As Long = CLng(e.BytesRecorded \ capture.WaveFormat.BlockAlign) * _globalWaveFormat.SampleRate \ capture.WaveFormat.SampleRate
                                                          Dim samples(CInt(frames) * 2 - 1) As Single
                                                          ' The resampler can return fewer samples than
                                                          ' requested, so the byte block is sized from n, not
                                                          ' from the request.
                                                          Dim n As Integer = converted.Read(samples, 0, samples.Length)
                                                          Dim b(n * 4 - 1) As Byte
                                                          System.Buffer.BlockCopy(samples, 0, b, 0, n * 4)
                                                          AddSamples(b, b.Length)
                                                          AsioTimerUpdate(b.Length)
                                                      End Sub
                    _waveIn = capture
                    Dim renders = enumerator.EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active)
                    _waveOut = OpenWasapiOut(renders, _waveoutDeviceIndex, _postdelaymeter)
                    If UsePostCensorOffset Then _pcwaveOut = OpenWasapiOut(renders, _censorwaveoutDeviceIndex, _postcensoredelaymeter)
                    If rolloutwaveout Then _rolloutwaveOut = OpenWasapiOut(renders, _rolloutwaveoutDeviceIndex, PingPongDelayBuffer.rolloutinput)
                    _running = True
                    capture.StartRecording()
            End Select
            ' In ASIO mode this is the only step. It lets ccAsioOut's AddSamples and Get*Output
            ' calls reach the chain.
            _running = True
        Catch ex As Exception
            logger.Error("DelayUnit_" & playerid & " could not open its " & WaveOutMode.ToString & " audio devices, the unit stays stopped: " & ex.Message)
            ' Anything opened before the failure is stopped again and _running goes back to False.
            CloseAudioDevices()
        End Try
    End Sub

    ''' <summary>Stops the unit: closes what StartLoad opened and the network side.</summary>
    Public Sub StopDelayUnit()
        ' Read before CloseAudioDevices clears the flag, so StopNetwork runs only for a unit whose
        ' StartLoad reached StartNetwork.
        Dim wasRunning As Boolean = _running
        CloseAudioDevices()
        If wasRunning Then
            StopNetwork()
            logger.Info("DelayUnit_" & playerid & " stopped")
        End If
    End Sub

    Private Sub CloseAudioDevices()
        ' Cleared before the devices stop, so any callback still in flight drops its input instead
        ' of writing into the chain.
        _running = False
        ' Each device is stopped inside its own Try, so one that throws does not stop the rest
        ' from being closed. The calls are late-bound on Object, which covers both WaveInEvent and
        ' WasapiCapture.
        For Each dev In New Object() {_waveIn, _externalwaveIn}
            Try
                If dev IsNot Nothing Then
                    dev.StopRecording()
                    dev.Dispose()
                End If
            Catch ex As Exception
            End Try
        Next
        For Each dev In New Object() {_waveOut, _pcwaveOut, _rolloutwaveOut}
            Try
                If dev IsNot Nothing Then
                    dev.Stop()
                    dev.Dispose()
                End If
            Catch ex As Exception
            End Try
        Next
        ' The fields are cleared so a second call, such as OpenAudioDevices after a stop, finds
        ' nothing left to close.
        _waveIn = Nothing
        _externalwaveIn = Nothing
        _waveOut = Nothing
        _pcwaveOut = Nothing
        _rolloutwaveOut = Nothing
    End Sub

    Private Function OpenWaveOut(index As Integer, source As ISampleProvider) As WaveOutEvent
        Dim wo As New WaveOutEvent With {.DeviceNumber = index}
        ' The advanced latency and buffer count apply only when positive; otherwise the
        ' WaveOutEvent defaults stay.
        If advancedwaveOutLatency > 0 Then wo.DesiredLatency = advancedwaveOutLatency
        If advancedwaveOutBuffers > 0 Then wo.NumberOfBuffers = advancedwaveOutBuffers
        Try
            wo.Init(source.ToWaveProvider())
            wo.Play()
        Catch
            ' The device is disposed before the error is rethrown, so OpenAudioDevices' handler
            ' can close the rest without leaking this one.
            wo.Dispose()
            Throw
        End Try
        Return wo
    End Function

    Private Function OpenWasapiOut(devices As MMDeviceCollection, index As Integer, source As ISampleProvider) As WasapiOut
        Dim wo As WasapiOut
        ' An index of -1 or past the end opens the default render endpoint. Latency is at least 1
        ' ms and event sync is used.
        If index > -1 AndAlso index < devices.Count Then
            wo = New WasapiOut(devices(index), AudioClientShareMode.Shared, True, Math.Max(_wasapiLatencyMS, 1))
        Else
            wo = New WasapiOut(AudioClientShareMode.Shared, True, Math.Max(_wasapiLatencyMS, 1))
        End If
        wo.Init(source.ToWaveProvider())
        wo.Play()
        Return wo
    End Function

    ''' <summary>
    ''' Each 2-byte little-endian sample becomes a 4-byte float, so the output is twice the input
    ''' length. For example, 16384 becomes 0.5 and -32768 becomes -1.0.
    ''' </summary>
    Private Shared Function Pcm16ToFloat(buffer As Byte(), count As Integer) As Byte()
        Dim out(count * 2 - 1) As Byte
        For i As Integer = 0 To count \ 2 - 1
            Dim v As Single = BitConverter.ToInt16(buffer, i * 2) / 32768.0F
            Array.Copy(BitConverter.GetBytes(v), 0, out, i * 4, 4)
        Next
        Return out
    End Function
#End Region

#Region "Audio in and out"
    ''' <summary>Interleaved stereo 32-bit float input: metered, then written to the delay buffers.</summary>
    Public Sub AddSamples(buffer As Byte(), count As Integer)
        ' Input that arrives before StartLoad or after a stop is dropped.
        If Not _running OrElse PingPongDelayBuffer Is Nothing Then Return
        _waveindirect.AddSamples(buffer, 0, count)
        ' Reading back as many samples as were just added drains _waveindirect through the meter.
        ' n can be smaller if the provider holds fewer.
        Dim samples(count \ 4 - 1) As Single
        Dim n As Integer = _predelaymeter.Read(samples, 0, samples.Length)
        Dim metered(n * 4 - 1) As Byte
        System.Buffer.BlockCopy(samples, 0, metered, 0, n * 4)
        ' The delay buffer receives the copy that passed the meter, sized from n rather than from
        ' count.
        PingPongDelayBuffer.AddSamples(metered, 0, metered.Length)
        InputAdded(metered, metered.Length)
    End Sub

    ''' <summary>The external (fill) input, mixed in by the "external" mixer input when it is on.</summary>
    Public Sub AddExternalInSamples(buffer As Byte(), count As Integer)
        If Not _running OrElse _extbufferedWaveProvider Is Nothing Then Return
        ' Input is dropped while the unit is stopped, the same as for the main input.
        _extbufferedWaveProvider.AddSamples(buffer, 0, count, DelaySize)
    End Sub

    ''' <summary>The on-air output; silence while the unit is not running.</summary>
    Public Function GetOutput() As ISampleProvider
        ' The running check comes first, so a stopped unit never touches its chain from the output
        ' side.
        If Not _running OrElse _postdelaymeter Is Nothing Then Return _silence
        ' Without the post-censor output nothing reads the tap, so it holds one block at most.
        If Not UsePostCensorOffset Then postcensorbufferedWaveProvider.ClearBuffer()
        Return _postdelaymeter
    End Function

    Public Function GetRollOutOutput() As ISampleProvider
        If Not _running OrElse PingPongDelayBuffer Is Nothing Then Return _silence
        ' This is the same rollout provider the WAVEOUT and WASAPI rollout devices play.
        Return PingPongDelayBuffer.rolloutinput
    End Function

    Public Function GetPostCensorOutput() As ISampleProvider
        If Not _running OrElse _postcensoredelaymeter Is Nothing Then Return _silence
        Return _postcensoredelaymeter
    End Function

    ''' <summary>Runs once per device buffer, after input and output: refreshes the delay time.</summary>
    Public Sub AsioTimerUpdate(bytes As Integer)
        If PingPongDelayBuffer Is Nothing Then Return
        ' Caches the delay time once per device buffer, after the block has been added.
        _totalSamplesDelayTime = totalSamples
    End Sub

    Private Sub PreDelayMeter(sender As Object, e As StreamVolumeEventArgs)
        inLeftDB = Helpers.GetMeterValue(e.MaxSampleValues(0), MinDb, MaxDb)
        ' The right meter reads the last channel, so mono audio shows the same value on both
        ' sides.
        inRightDB = Helpers.GetMeterValue(e.MaxSampleValues(e.MaxSampleValues.Length - 1), MinDb, MaxDb)
    End Sub

    Private Sub PostDelayMeter(sender As Object, e As StreamVolumeEventArgs)
        outLeftDB = Helpers.GetMeterValue(e.MaxSampleValues(0), MinDb, MaxDb)
        outRightDB = Helpers.GetMeterValue(e.MaxSampleValues(e.MaxSampleValues.Length - 1), MinDb, MaxDb)
    End Sub

    Private Sub PostCensorMeter(sender As Object, e As StreamVolumeEventArgs)
        ' Meters the post-censor-offset output as DelayBuffer2 delivers it.
        postCensorOutLeftDB = Helpers.GetMeterValue(e.MaxSampleValues(0), MinDb, MaxDb)
        postCensorOutRightDB = Helpers.GetMeterValue(e.MaxSampleValues(e.MaxSampleValues.Length - 1), MinDb, MaxDb)
    End Sub
#End Region

#Region "Status"
    Public ReadOnly Property DelayStatus As DelayState.State
        Get
            Return _delayState._state
        End Get
    End Property

    ''' <summary>True once the delay has been built to its size; set by the build and exit code.</summary>
    Public Property DelaySafe As Boolean
        Get
            Return _Delaysafe
        End Get
        Set(value As Boolean)
            ' Also copied into the DelayState object so both report the same flag.
            _Delaysafe = value
            _delayState.DelaySafe = value
        End Set
    End Property

    ''' <summary>The current delay in ms: what the active buffer and its speed controller hold.</summary>
    Public ReadOnly Property totalSamples As Integer
        Get
            ' Returns 0 until StartLoad has built the buffer.
            If PingPongDelayBuffer Is Nothing Then Return 0
            Return PingPongDelayBuffer.totalSamples
        End Get
    End Property

    Public ReadOnly Property DelayTime As Integer
        Get
            Return totalSamples
        End Get
    End Property

    ''' <summary>The current delay in ms; 0 means data passes through undelayed.</summary>
    Public Function GetDelayTime() As Integer
        Return totalSamples
    End Function

    Public ReadOnly Property AverageDelayTime As Integer
        Get
            If PingPongDelayBuffer Is Nothing Then Return 0
            ' CInt rounds the averaged duration to the nearest millisecond.
            Return CInt(PingPongDelayBuffer.AverageBufferedDuration.TotalMilliseconds)
        End Get
    End Property

    Public ReadOnly Property processSamples As Integer
        Get
            If PingPongDelayBuffer Is Nothing Then Return 0
            Return PingPongDelayBuffer.processedSamples
        End Get
    End Property

    Public ReadOnly Property unprocessSamples As Integer
        Get
            If PingPongDelayBuffer Is Nothing Then Return 0
            Return PingPongDelayBuffer.unprocessedSamples
        End Get
    End Property

    ''' <summary>While building, the ms until the delay reaches DelaySize at the current speed; else 0.</summary>
    Public ReadOnly Property TimeToBuild As Integer
        Get
            If PingPongDelayBuffer Is Nothing OrElse DelayStatus <> DelayState.State.BUILDING Then Return 0
            Dim speed As Double = PingPongDelayBuffer.PlayBackSpeed
            ' At speed 1 or above the delay cannot grow, so no build time is reported.
            If speed >= 1 Then Return 0
            ' The delay grows by (1 − speed) ms per ms played, capped at 65535. For example,
            ' DelaySize 7000, current 4000 and speed 0.9 give 3000 / 0.1 = 30000 ms.
            Return CInt(Math.Min(65535, Math.Max(0, DelaySize - totalSamples) / (1 - speed)))
        End Get
    End Property

    ''' <summary>While exiting, the ms until the delay is gone at the current speed; else 0.</summary>
    Public ReadOnly Property TimeToExit As Integer
        Get
            If PingPongDelayBuffer Is Nothing OrElse DelayStatus <> DelayState.State.EXITING Then Return 0
            Dim speed As Double = PingPongDelayBuffer.PlayBackSpeed
            ' Above speed 1 the delay shrinks by (speed − 1) ms per ms. For example, 3000 ms at
            ' speed 1.1 gives 30000 ms.
            If speed > 1 Then Return CInt(Math.Min(65535, totalSamples / (speed - 1)))
            ' At speed 1 or below the current delay itself is reported, capped at 65535.
            Return Math.Min(65535, totalSamples)
        End Get
    End Property
#End Region

End Class
