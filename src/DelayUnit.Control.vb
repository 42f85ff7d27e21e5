Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports Newtonsoft.Json.Linq

''' <summary>
''' The delay controls: build, exit, dump, the timed pre-delay censor, and the fill and censor
''' schedules. Commands change the state at once; UpdateDelayControl, called for every input block,
''' ends a build or an exit when the buffer gets there.
''' </summary>
Partial Public Class DelayUnit

    Private ReadOnly _controlLock As New Object
    Private _activeBuildMode As BuildModeType.DELAYBUILDMODE
    Private _activeExitMode As ExitModeType.DELAYEXITMODE
    Private _exitOverlap As Boolean
    Private _coughRebuild As Boolean
    Private _externalFillOn As Boolean
    Private _fillInput As ccMixerInput
    Private Const ExternalMixerInputName As String = "external"

    Public Sub BuildDelay()
        startBuild(False)
    End Sub

    ''' <summary>
    ''' Grows the delay to DelaySize in the unit's BuildMode. From a cough release (cough True) it
    ''' first lets the input in again, and rebuilds by EXPAND when _forcerebuildbyexpand is set.
    ''' </summary>
    Public Sub startBuild(ByVal cough As Boolean)
        If PingPongDelayBuffer Is Nothing Then Exit Sub
        SyncLock _controlLock
            If cough Then
                _stopinputRecording = False
                PingPongDelayBuffer.StopInputRecording = False
                ' With no delay there was nothing to drain, so nothing to build back.
                If _delayState._state = DelayState.State.IDLE Then
                    _coughRebuildComplete = True
                    Exit Sub
                End If
            End If
            If _delayState._state = DelayState.State.BUILDING Then Exit Sub
            If _delayState._state = DelayState.State.IN_DELAY AndAlso PingPongDelayBuffer.totalSamples >= DelaySize Then Exit Sub
            If _delayState._state = DelayState.State.EXITING AndAlso _activeExitMode = ExitModeType.DELAYEXITMODE.ROLLOUT Then
                ' A build during a rollout takes the active buffer back; the live one parks again.
                PingPongDelayBuffer.TurnOffInActiveBuffer(True)
                _exitOverlap = False
            End If
            _coughRebuild = cough
            _activeBuildMode = BuildMode.BuildMode
            If cough AndAlso _forcerebuildbyexpand Then _activeBuildMode = BuildModeType.DELAYBUILDMODE.EXPAND
            Select Case _activeBuildMode
                Case BuildModeType.DELAYBUILDMODE.INSERT
                    ' The delayed output is held while the buffer grows; the fill audio plays instead.
                    PingPongDelayBuffer.PlayBackSpeed = 0
                    If BuildMode.FillDelayFillAudio Then StartFill()
                Case BuildModeType.DELAYBUILDMODE.EXPAND
                    PingPongDelayBuffer.PlayBackSpeed = 1 - BuildRate / 100
                Case BuildModeType.DELAYBUILDMODE.PREROLL
                    ' The live (inactive) buffer gathers DelaySize of input and is then switched in.
                    PingPongDelayBuffer.PlayBackSpeed = 1
                    PingPongDelayBuffer.ClearInActiveBuffer()
            End Select
            SetDelayState(DelayState.State.BUILDING)
            logger.Info("DelayUnit_" & playerid & " Build Delay - " & _activeBuildMode.ToString & " - |size:" & DelaySize & "|time:" & PingPongDelayBuffer.totalSamples)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Leaves the delay in the unit's ExitMode; mode 0 (ROLLOUT) or 1 (COMPRESS) overrides it, -1
    ''' keeps it.
    ''' </summary>
    Public Sub ExitDelay(ByVal mode As Integer)
        If PingPongDelayBuffer Is Nothing Then Exit Sub
        SyncLock _controlLock
            If _delayState._state = DelayState.State.IDLE OrElse _delayState._state = DelayState.State.EXITING Then Exit Sub
            StopFill()
            _activeExitMode = If(mode < 0, ExitMode.ExitMode, CType(mode, ExitModeType.DELAYEXITMODE))
            _exitOverlap = False
            If _activeExitMode = ExitModeType.DELAYEXITMODE.COMPRESS Then
                PingPongDelayBuffer.PlayBackSpeed = 1 + ExitRate / 100
            Else
                ' The active buffer takes no more input and plays out; the live buffer keeps
                ' filling, parked, until the overlap.
                PingPongDelayBuffer.PlayBackSpeed = 1
                PingPongDelayBuffer.TurnOnInActiveBuffer()
            End If
            SetDelaySafe(False)
            SetDelayState(DelayState.State.EXITING)
            logger.Info("DelayUnit_" & playerid & " Exit Delay - " & _activeExitMode.ToString & " - |size:" & DelaySize & "|time:" & PingPongDelayBuffer.totalSamples)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Drops the newest DumpSize ms of the delay (all of it when all is True) so it never airs. In
    ''' CENSOR dump mode the same audio is covered by the censor audio instead and the delay keeps
    ''' its length.
    ''' </summary>
    Public Sub DumpDelay(ByVal all As Boolean)
        If PingPongDelayBuffer Is Nothing Then Exit Sub
        SyncLock _controlLock
            Dim delayms As Integer = PingPongDelayBuffer.totalSamples
            Dim dumpms As Integer = If(all, delayms, Math.Min(DumpSize, delayms))
            Dim done As Boolean
            If DumpMode.DumpMode = DumpModeType.DELAYDUMPMODE.CENSOR Then
                done = CensorNewest(dumpms)
            ElseIf all Then
                PingPongDelayBuffer.ClearBuffer()
                done = True
            Else
                done = PingPongDelayBuffer.DumpTime(PingPongDelayBuffer.WaveFormat, DumpSize, DelaySize)
            End If
            logger.Info("DelayUnit_" & playerid & If(all, " Dump All", " Dump") & " - " & DumpMode.ToString & " - " & If(done, "done", "refused") & " - |size:" & DelaySize & "|time:" & delayms)
            If Not done Then Exit Sub
            dumptrigger = True
            Threading.Tasks.Task.Delay(1000).ContinueWith(Sub(t) dumptrigger = False)
            RecordDump(all, dumpms)
            If DumpMode.DumpMode = DumpModeType.DELAYDUMPMODE.CENSOR Then Exit Sub

            SetDelaySafe(False)
            Dim mode = BuildAfterDumpNode.BuildAfterDumpMode
            Dim rebuild As Boolean = _buildAfterDump OrElse mode = BuildAfterDumpType.BUILDAFTERDUMP.BUILDAFTERBOTH OrElse
                (mode = BuildAfterDumpType.BUILDAFTERDUMP.BUILDAFTERDUMP AndAlso Not all) OrElse
                (mode = BuildAfterDumpType.BUILDAFTERDUMP.BUILDAFTERDUMPALL AndAlso all)
            If _delayState._state = DelayState.State.IN_DELAY AndAlso rebuild Then
                startBuild(False)
            ElseIf all AndAlso _delayState._state <> DelayState.State.IDLE Then
                StopFill()
                ' A rollout under way ends too: the active buffer takes the input again.
                PingPongDelayBuffer.TurnOffInActiveBuffer(True)
                PingPongDelayBuffer.PlayBackSpeed = 1
                SetDelayState(DelayState.State.IDLE)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Called for every input block of count bytes, after it went into the buffer: ends a build
    ''' at DelaySize and steps an exit through to IDLE.
    ''' </summary>
    Public Sub UpdateDelayControl(ByVal count As Integer)
        Dim pp As PingPongDelayBuffer = PingPongDelayBuffer
        If pp Is Nothing Then Exit Sub
        Dim state = _delayState._state
        If state <> DelayState.State.BUILDING AndAlso state <> DelayState.State.EXITING Then Exit Sub
        SyncLock _controlLock
            ' The block just added is still in the buffer when this runs: the delay once it has
            ' been read out is one block less.
            Dim blockms As Double = count * 1000.0 / pp.WaveFormat.AverageBytesPerSecond
            Select Case _delayState._state
                Case DelayState.State.BUILDING
                    If _activeBuildMode = BuildModeType.DELAYBUILDMODE.PREROLL Then
                        If pp.BufferedDurationInActiveBuffer.TotalMilliseconds >= DelaySize + blockms Then
                            pp.ToggleActiveBuffer()
                            EndBuild()
                        End If
                    ElseIf pp.totalSamples >= DelaySize + blockms Then
                        EndBuild()
                    End If
                Case DelayState.State.EXITING
                    If _activeExitMode = ExitModeType.DELAYEXITMODE.COMPRESS Then
                        ' Done once the block just added is all that is left.
                        If pp.totalSamples <= blockms + 1 Then
                            pp.PlayBackSpeed = 1
                            SetDelayState(DelayState.State.IDLE)
                        End If
                    ElseIf Not _exitOverlap Then
                        If pp.totalSamples <= exitoverlaptimeMS + 20 Then
                            ' The live buffer starts from now and overlaps the last of the delay.
                            pp.ClearInActiveBuffer()
                            pp.setInactivePlaybackSpeed(1)
                            _exitOverlap = True
                        End If
                    ElseIf pp.BufferedBytes = 0 Then
                        pp.ToggleActiveBuffer()
                        pp.PlayBackSpeed = 1
                        pp.TurnOnActiveBuffer()
                        _exitOverlap = False
                        SetDelayState(DelayState.State.IDLE)
                    End If
            End Select
        End SyncLock
    End Sub

    Private Sub EndBuild()
        PingPongDelayBuffer.PlayBackSpeed = 1
        StopFill()
        If _coughRebuild Then _coughRebuildComplete = True
        SetDelaySafe(True)
        SetDelayState(DelayState.State.IN_DELAY)
    End Sub

    ''' <summary>
    ''' Puts the state and sends it to the buffer, the GPIO, Wheatstone and Ember+ status outputs
    ''' and the web.
    ''' </summary>
    Private Sub SetDelayState(ByVal state As DelayState.State)
        _delayState.CurrentState = state
        PingPongDelayBuffer.DelayState = state
        Dim msg As String = "DelayUnit_" & playerid & " Delay State - " & state.ToString & " - |size:" & DelaySize
        SendStatus(Sub()
                       logger.Info(msg)
                       For Each s In {AxiaStatus.Status.build, AxiaStatus.Status.[exit], AxiaStatus.Status.idle, AxiaStatus.Status.indelay, AxiaStatus.Status.delayempty}
                           Dim active As Boolean = IsStateStatus(s, state)
                           SendAxiaStatus(StatusPorts, s, active)
                           SendWSStatus(WSStatusPorts, s, active)
                           SendEmberStatus(s, active)
                       Next
                       Dim jArr As New JArray
                       jArr.Add(New JObject(New JProperty("msg", "{""guid"":""" & DelayUnitGuid.ToString & """, ""status"":""" & state.ToString.ToLower & """}")))
                       RaiseEvent BroadcastMessage(jArr.ToString())
                   End Sub)
    End Sub

    Private Shared Function IsStateStatus(ByVal status As AxiaStatus.Status, ByVal state As DelayState.State) As Boolean
        Select Case status
            Case AxiaStatus.Status.build : Return state = DelayState.State.BUILDING
            Case AxiaStatus.Status.[exit] : Return state = DelayState.State.EXITING
            Case AxiaStatus.Status.indelay : Return state = DelayState.State.IN_DELAY
            Case Else : Return state = DelayState.State.IDLE
        End Select
    End Function

    Private Sub SetDelaySafe(ByVal value As Boolean)
        If _Delaysafe = value Then Exit Sub
        _Delaysafe = value
        _delayState.DelaySafe = value
        SendStatus(Sub()
                       SendAxiaStatus(StatusPorts, AxiaStatus.Status.delayfull, value)
                       SendWSStatus(WSStatusPorts, AxiaStatus.Status.delayfull, value)
                       SendEmberStatus(AxiaStatus.Status.delayfull, value)
                   End Sub)
    End Sub

    ''' <summary>
    ''' Status outputs leave in order through the unit's statusDispatcher, so the audio thread that
    ''' ends a build or an exit never waits on a peer.
    ''' </summary>
    Private Sub SendStatus(ByVal send As Action)
        If statusDispatcher Is Nothing Then statusDispatcher = New StatusDispatcher("DelayUnit_" & playerid, logger)
        statusDispatcher.Post(send)
    End Sub

#Region "Fill audio"

    ''' <summary>
    ''' Starts the fill audio of an INSERT build: the scheduled (else default) fill file for FILE,
    ''' the external input for EXTERNAL.
    ''' </summary>
    Private Sub StartFill()
        StopFill()
        If BuildMode.BuildInsertMode = "EXTERNAL" Then
            If Not _mixer Is Nothing Then _mixer.TurnOnMixerInput(ExternalMixerInputName)
            _externalFillOn = True
            Exit Sub
        End If
        Dim file As String = GetFillFile(DateTime.Now)
        If _mixer Is Nothing OrElse Not IO.File.Exists(file) Then
            logger.Info("DelayUnit_" & playerid & " no fill file to play: " & file)
            Exit Sub
        End If
        Try
            reader = New AudioFileReader(file)
            fillControl = New VarispeedSampleProvider(FitFormat(reader, _mixer.WaveFormat), If(WaveOutMode = WaveOutputMode.ASIO, 10, 100), New SoundTouchProfile(True, False), "fill", False)
            fillControl.PlaybackRate = 1
            _fillInput = New ccMixerInput(fillControl, "fill", False) With {.ChannelActive = True}
            _mixer.AddMixerInput(_fillInput)
            previousDelayFillAsset = file
            logger.Info("DelayUnit_" & playerid & " fill audio: " & file)
        Catch ex As Exception
            logger.Error("DelayUnit_" & playerid & " fill file " & file & " - " & ex.Message)
        End Try
    End Sub

    Private Sub StopFill()
        If _externalFillOn Then
            If Not _mixer Is Nothing Then _mixer.TurnOffMixerInput(ExternalMixerInputName)
            _externalFillOn = False
        End If
        ' Removed under the mixer's lock, so no read is using the file when it closes.
        If Not _fillInput Is Nothing Then
            _mixer.RemoveMixerInput(_fillInput)
            _fillInput = Nothing
        End If
        If Not reader Is Nothing Then
            reader.Dispose()
            reader = Nothing
        End If
    End Sub

    ''' <summary>
    ''' A file's samples in the unit's format: mono is spread to both channels and another sample
    ''' rate is resampled.
    ''' </summary>
    Private Shared Function FitFormat(ByVal source As ISampleProvider, ByVal format As WaveFormat) As ISampleProvider
        If source.WaveFormat.Channels = 1 AndAlso format.Channels = 2 Then source = New MonoToStereoSampleProvider(source)
        If source.WaveFormat.SampleRate <> format.SampleRate Then source = New WdlResamplingSampleProvider(source, format.SampleRate)
        Return source
    End Function

    ''' <summary>
    ''' Covers the newest ms of the active buffer with censor audio of the same length, so the
    ''' delay keeps its length.
    ''' </summary>
    Private Function CensorNewest(ByVal ms As Integer) As Boolean
        Dim pp As PingPongDelayBuffer = PingPongDelayBuffer
        Dim active As DelayBuffer = If(pp.isPingActive(), pp.ping, pp.pong)
        Dim fmt As WaveFormat = pp.WaveFormat
        Dim n As Integer = CInt(Math.Min(CLng(ms) * fmt.AverageBytesPerSecond \ 1000, active.BufferedBytes))
        n -= n Mod fmt.BlockAlign
        If n <= 0 Then Return False
        Dim audio As Byte() = GetCensorAudio(n)
        active.AdvanceWrite(n)
        active.AddSamples(audio, 0, n, pp.DesiredBuffer)
        Return True
    End Function

    ''' <summary>
    ''' count bytes of censor audio in the buffer's format: the scheduled (else default) censor
    ''' file, repeated to length, or the censor tone when there is no file.
    ''' </summary>
    Private Function GetCensorAudio(ByVal count As Integer) As Byte()
        Dim fmt As WaveFormat = PingPongDelayBuffer.WaveFormat
        Dim samples(count \ 4 - 1) As Single
        Dim file As String = GetCensorFile(DateTime.Now)
        Dim source As ISampleProvider = PingPongDelayBuffer.sinewaveprovider
        Dim afr As AudioFileReader = Nothing
        Try
            If IO.File.Exists(file) Then
                afr = New AudioFileReader(file)
                source = FitFormat(afr, fmt)
            End If
        Catch ex As Exception
            logger.Error("DelayUnit_" & playerid & " censor file " & file & " - " & ex.Message)
        End Try
        Dim pos As Integer = 0
        While pos < samples.Length
            Dim n As Integer = source.Read(samples, pos, samples.Length - pos)
            If n <= 0 Then
                If afr Is Nothing OrElse pos = 0 Then Exit While
                afr.Position = 0
            End If
            pos += Math.Max(n, 0)
        End While
        If Not afr Is Nothing Then afr.Dispose()
        Dim bytes(count - 1) As Byte
        Buffer.BlockCopy(samples, 0, bytes, 0, samples.Length * 4)
        Return bytes
    End Function

    ''' <summary>
    ''' The fill file for the given time: that of the first fill schedule covering its day of week
    ''' and time of day, else defaultFillFile, in the fillfiles folder beside the program.
    ''' </summary>
    Private Function GetFillFile(ByVal time As DateTime) As String
        Return ScheduledFile(FillSchedule, _defaultfillfile, time)
    End Function

    ''' <summary>
    ''' The censor file for the given time, chosen as GetFillFile does, else defaultDumpCensorFile.
    ''' </summary>
    Private Function GetCensorFile(ByVal time As DateTime) As String
        Return ScheduledFile(CensorSchedule, DefaultCensorFile, time)
    End Function

    ''' <summary>
    ''' Days are the schedules' bit mask, Monday = 1 to Sunday = 64; a schedule covers starttime up
    ''' to endtime, across midnight when endtime is earlier.
    ''' </summary>
    Private Shared Function ScheduledFile(ByVal schedules As IEnumerable, ByVal defaultfile As String, ByVal time As DateTime) As String
        Dim daybit As Integer = If(time.DayOfWeek = DayOfWeek.Sunday, 64, 1 << (CInt(time.DayOfWeek) - 1))
        Dim file As String = defaultfile
        If Not schedules Is Nothing Then
            For Each s In schedules
                Dim starts As TimeSpan = ScheduleTime(s.starttime)
                Dim ends As TimeSpan = ScheduleTime(s.endtime)
                Dim t As TimeSpan = time.TimeOfDay
                Dim covers As Boolean = If(starts <= ends, t >= starts AndAlso t < ends, t >= starts OrElse t < ends)
                If (s.DaysofWeek And daybit) <> 0 AndAlso covers Then
                    file = s.filename
                    Exit For
                End If
            Next
        End If
        If String.IsNullOrEmpty(file) Then Return ""
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "fillfiles", file)
    End Function

    Private Shared Function ScheduleTime(ByVal text As String) As TimeSpan
        Dim ts As TimeSpan
        If TimeSpan.TryParse(text, ts) Then Return ts
        Dim dt As DateTime
        If DateTime.TryParse(text, dt) Then Return dt.TimeOfDay
        Return TimeSpan.Zero
    End Function

#End Region

#Region "Pre-delay censor"

    ''' <summary>
    ''' Sets propName of obj to value when the audio live at time reaches the output: time plus
    ''' the current delay plus offsetMS (negative to start earlier).
    ''' </summary>
    Public Sub DelayCensorCommand(ByVal obj As Object, ByVal propName As String, ByVal value As Object, ByVal offsetMS As Integer, ByVal time As DateTime)
        If obj Is Nothing Then Exit Sub
        Dim delayms As Integer = PingPongDelayBuffer.totalSamples
        ' While an INSERT build holds the output, what is live now airs DelaySize later.
        If _delayState._state = DelayState.State.BUILDING AndAlso PingPongDelayBuffer.PlayBackSpeed = 0 Then delayms = DelaySize
        Dim fire As DateTime = time.AddMilliseconds(delayms + offsetMS)
        Dim wait As Double = (fire - DateTime.Now).TotalMilliseconds
        If wait < 1 Then
            CallByName(obj, propName, CallType.Let, value)
            Exit Sub
        End If
        Dim t As New DelayedCommandTimer(obj, propName, value) With {.Interval = wait, .AutoReset = False}
        AddHandler t.Elapsed, AddressOf DelayedCommandElapsed
        SyncLock commandtimerList
            commandtimerList.Add(t)
        End SyncLock
        t.Start()
    End Sub

    Private Sub DelayedCommandElapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs)
        Dim t As DelayedCommandTimer = CType(sender, DelayedCommandTimer)
        SyncLock commandtimerList
            commandtimerList.Remove(t)
        End SyncLock
        Try
            CallByName(t.obj, t.prop, CallType.Let, t.val)
        Catch ex As Exception
            logger.Error("DelayUnit_" & playerid & " delayed " & t.prop & " - " & ex.Message)
        End Try
        t.Dispose()
    End Sub

#End Region

End Class
