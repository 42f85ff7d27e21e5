' Holds the state of one delay unit: audio devices and buffers, the delay and censor settings, and
' the control and status ports. It also exposes properties that pass operator actions on to the
' delay engine. Most setters first push a value into PingPongDelayBuffer, poststreamingprovider or
' PostCensorDelayBuffer when that object exists, and then keep a local copy. The censor, cough and
' post-cough setters also send the new state to the Axia, WebSocket and Ember status outputs, and
' most of them log it. When no buffer or provider has been created yet, the read-only status
' properties return the type's default value.
Imports System.Threading
Imports NAudio.Wave
Imports log4net
Imports NAudio.Wave.SampleProviders
Imports System.Text.RegularExpressions
Imports MailKit.Net.Smtp
Imports EmberLib.Glow

Partial Public Class DelayUnit


    Public WebSocketthread As Thread
    Public LameList As List(Of PlayerLameClass)

    Public EmailServerSettings As EmailSettings
    ''' <summary>
    ''' Only the EmailGroup setter writes this. It holds the guid of a group found in
    ''' EmailServerSettings.emailGroups, or an empty string once it has been cleared with "-1".
    ''' </summary>
    Private _emailgroup As String
    Public _bufferwasapi As BufferedWaveProvider
    Public smtpClient As SmtpClient


    Public logger As ILog
    Public statusDispatcher As StatusDispatcher
    Public predelayencoder As webencoder
    Public postdelayencoder As webencoder

    Private _postBufferWaveWriter As CircularAudioBuffer
    Private _preBufferWaveWriter As CircularAudioBuffer
    Public fillControl As VarispeedSampleProvider

    Private reader As AudioFileReader


    Private _externalwaveIn As WaveInEvent
    Private _extbufferedWaveProvider As DelayBuffer
    Private _waveindirect As BufferedWaveProvider
    Private _extSampleChannel As SampleChannel
    Private _waveIn
    Private _pcwaveOut
    Private _rolloutwaveOut
    ''' <summary>
    ''' These are declared without a type, so they hold Object. GetPlayBackState casts _waveOut to
    ''' WaveOutEvent or WasapiOut depending on WaveOutMode, so the object stored here must match the
    ''' current mode.
    ''' </summary>
    Private _waveOut


    Public playerid As Integer
    Public _mixer As ccMixingSampleProvider


    Public PingPongDelayBuffer As PingPongDelayBuffer

    Dim postcensorbufferedWaveProvider As BufferedWaveProvider
    Public PostCensorDelayBuffer As DelayBuffer2
    Public _usePostCensorOffset As Boolean
    ''' <summary>
    ''' The postcensordelayoffset property stores this value and first copies it to
    ''' PostCensorDelayBuffer.PostCensorOffset. Writing the field directly skips that copy.
    ''' </summary>
    Public _postcensordelayoffset As Integer

    ''' <summary>
    ''' The Censor setter uses these two as timing offsets. Turning censor on passes the negated
    ''' underfill, and turning it off passes the overfill.
    ''' </summary>
    Public _precensoroverfill As Integer
    Public _precensorunderfill As Integer


    Dim _predelaywavewriter As LameMP3FileWriter
    Dim postdelaywavewriter As WaveRecorder
    Private _postdelaywavewriter As LameMP3FileWriter

    Private sampleChannel As SampleChannel

    Public poststreamingprovider As PostStreamingProvider

    Public mailSend As Thread
    Public writeAudio As Thread

    Private ReadOnly dumpwriter As MyThreadPool

    Private _postdelaymeter As SampleChannel
    Private _predelaymeter As SampleChannel
    Private _postcensoredelaymeter As SampleChannel
    Private sampleA As SampleAggregator
    Dim commandtimerList As List(Of DelayedCommandTimer)
    Public _WaveWriterLocation As String
    Public DelayUnitGuid As Guid
    Public DelayUnitName As String
    Public FillSchedule As List(Of FillSchedule)
    Public CensorSchedule As List(Of CensorSchedule)

    Public _delayState As DelayState


    Dim timerList As List(Of InsertTimer)
    Dim exttimerList As List(Of ExternalInsertTimer)

    Public asioDriverName As String
    Public MinDb As Double
    Public MaxDb As Double

    Private _internalDelayOffsetMS As Integer
    Private _waveinDeviceID As String
    Private _waveinDeviceIndex As Integer
    Private _ExtwaveinDeviceID As String
    Private _ExtwaveinDeviceIndex As Integer
    Private _waveoutDeviceID As String
    Private _waveoutDeviceIndex As Integer
    Public _waveoutDeviceString As String
    Private _censorwaveoutDeviceID As String
    Private _censorwaveoutDeviceIndex As Integer
    Public _censorwaveoutDeviceString As String
    Private _rolloutwaveoutDeviceID As String
    Private _rolloutwaveoutDeviceIndex As Integer
    Public _rolloutwaveoutDeviceString As String
    Public _waveinDeviceString As String
    Public _ExtwaveinDeviceString As String
    Private _stopinputRecording As Boolean

    Public _buildAfterDump As Boolean
    Private _dumpWriteWaitTime As Integer
    Private _dumpSizeMS As Integer
    Private _delaySizeMS As Integer
    Private _wasapiLatencyMS As Integer
    Private _globalWaveFormat As WaveFormat
    Public _waveOutputMode As WaveOutputMode
    Public BuildMode As BuildModeType
    Public orBuildMode As BuildModeType
    Public ExitMode As ExitModeType
    Public orExitMode As ExitModeType
    Public DumpMode As DumpModeType
    Public orDumpMode As DumpModeType
    Public BuildAfterDumpNode As BuildAfterDumpType
    ''' <summary>
    ''' UsePostCensorOffset raises this event with asiopcoutoffset every time it is set.
    ''' </summary>
    Event ClearAsioOutput As ClearAsioOutputEventHandler
    Public _defaultfillfile As String
    ''' <summary>
    ''' This field is Shared, so every DelayUnit instance reads and writes the same default censor
    ''' file through DefaultCensorFile.
    ''' </summary>
    Public Shared _defaultcensorfile As String
    Private _Delaysafe As Boolean
    Private _buildRate As Integer
    Private _exitRate As Integer
    Event SaveSettings As SaveSettingsEventHandler


    Public _tcpServerPort As List(Of Integer)
    Public _tcpDataServerPort As List(Of Integer)
    Public dataPortList As List(Of dataChannel)
    Public _tcpServerData As tcpServerData
    Public _tcpServerDataList As List(Of tcpServerData)
    Public _censorAmplitude As Single
    ''' <summary>
    ''' The setter clamps to the range 0 to 1, so 1.5 becomes 1 and -0.2 becomes 0. It copies the
    ''' clamped value to whichever of the two providers exist and stores it last. Writing
    ''' _censorAmplitude directly skips both the clamp and the copies.
    ''' </summary>
    Public Property censorAmplitude As Single
        Get
            Return _censorAmplitude
        End Get
        Set(value As Single)
            If value < 0 Then
                value = 0
            ElseIf value > 1 Then
                value = 1
            End If

            If Not poststreamingprovider Is Nothing Then
                poststreamingprovider.CensorAmpltiude = value
            End If
            If Not PingPongDelayBuffer Is Nothing Then
                PingPongDelayBuffer.CensorAmplitude = value
            End If
            _censorAmplitude = value
        End Set
    End Property
    ''' <summary>
    ''' Reads the flag from PingPongDelayBuffer. The four GetDelay flags all return False while no
    ''' buffer exists, so "not full" and "full" can both read False at that point.
    ''' </summary>
    Public ReadOnly Property GetDelayFull As Boolean
        Get
            Dim state As Boolean
            If Not Me.PingPongDelayBuffer Is Nothing Then
                state = PingPongDelayBuffer._DelayFull
            End If
            Return state
        End Get
    End Property
    ''' <summary>
    ''' The setter stores the flag and then raises ClearAsioOutput with the current asiopcoutoffset.
    ''' Handlers therefore see the new value.
    ''' </summary>
    Public Property UsePostCensorOffset As Boolean
        Get
            Return _usePostCensorOffset
        End Get
        Set(value As Boolean)
            _usePostCensorOffset = value
            RaiseEvent ClearAsioOutput(asiopcoutoffset)
        End Set
    End Property
    Public ReadOnly Property GetDelayNotFull As Boolean
        Get
            Dim state As Boolean
            If Not Me.PingPongDelayBuffer Is Nothing Then
                state = PingPongDelayBuffer._DelayNotFull
            End If
            Return state
        End Get
    End Property
    Public ReadOnly Property GetDelayEmpty As Boolean
        Get
            Dim state As Boolean
            If Not Me.PingPongDelayBuffer Is Nothing Then
                state = PingPongDelayBuffer._DelayEmpty
            End If
            Return state
        End Get
    End Property
    Public ReadOnly Property GetDelayNotEmpty As Boolean
        Get
            Dim state As Boolean
            If Not Me.PingPongDelayBuffer Is Nothing Then
                state = PingPongDelayBuffer._DelayNotEmpty
            End If
            Return state
        End Get
    End Property
    Public _censorFrequency As Integer
    ''' <summary>
    ''' Unlike censorAmplitude, this has no range check. Any integer is stored first and then handed
    ''' to both providers when they exist.
    ''' </summary>
    Public Property censorFrequency As Integer
        Get
            Return _censorFrequency
        End Get
        Set(value As Integer)

            _censorFrequency = value
            If Not poststreamingprovider Is Nothing Then
                poststreamingprovider.CensorFrequency = value
            End If
            If Not PingPongDelayBuffer Is Nothing Then
                PingPongDelayBuffer.CensorFrequency = value
            End If
        End Set
    End Property
    Public _precensorOffSet As Integer
    ''' <summary>
    ''' The buffer receives the new offset before the field is updated. While PostCensorDelayBuffer
    ''' is Nothing, only the field changes.
    ''' </summary>
    Public Property postcensordelayoffset As Integer
        Get
            Return _postcensordelayoffset
        End Get
        Set(value As Integer)
            If Not PostCensorDelayBuffer Is Nothing Then
                PostCensorDelayBuffer.PostCensorOffset = value
            End If
            _postcensordelayoffset = value
        End Set
    End Property
    Event ReloadPlayer As ReloadPlayerEventHandler
    Event DebugMessage As DebugMessageEventHandler

    Public outLeftDB As Integer
    Public outRightDB As Integer
    Public inLeftDB As Integer
    Public inRightDB As Integer
    Public postCensorOutLeftDB As Integer
    Public postCensorOutRightDB As Integer
    Public exitoverlaptimeMS As Integer

    ''' <summary>
    ''' The return type is Object. It is a PlaybackState when _waveOut exists in WAVEOUT or WASAPI
    ''' mode. In ASIO mode with no _waveOut it is asioplaystate. Every other case returns the
    ''' Boolean False, so callers must handle both types.
    ''' </summary>
    Public ReadOnly Property GetPlayBackState As Object
        Get
            Dim state
            If Not _waveOut Is Nothing Then
                Select Case WaveOutMode
                    Case WaveOutputMode.WAVEOUT
                        state = TryCast(_waveOut, WaveOutEvent).PlaybackState
                    Case WaveOutputMode.WASAPI
                        state = TryCast(_waveOut, NAudio.Wave.WasapiOut).PlaybackState
                    Case Else
                        state = False
                End Select
            Else
                If WaveOutMode = WaveOutputMode.ASIO Then
                    state = asioplaystate
                Else
                    state = False
                End If

            End If
            Return state
        End Get
    End Property
    ''' <summary>
    ''' The getter returns the buffer's ActiveBuffer, or the enum's zero value when there is no
    ''' buffer. Assigning to this property has no effect.
    ''' </summary>
    Public Property ActiveBufferType As PingPongDelayBuffer.BufferType
        Get
            Dim buffer As PingPongDelayBuffer.BufferType
            If Not PingPongDelayBuffer Is Nothing Then
                buffer = PingPongDelayBuffer.ActiveBuffer
            End If
            Return buffer
        End Get
        Set(value As PingPongDelayBuffer.BufferType)

        End Set
    End Property
    ''' <summary>
    ''' The buffer's TimeSpan is converted to whole milliseconds with CInt, which rounds half to
    ''' even. For example, 1500.5 ms becomes 1500. With no buffer the result is 0.
    ''' </summary>
    Public ReadOnly Property GetPingBufferedDuration As Integer
        Get
            Dim duration As Integer
            If Not PingPongDelayBuffer Is Nothing Then
                duration = CInt(PingPongDelayBuffer.PingBufferedDuration.TotalMilliseconds)
            End If
            Return duration
        End Get
    End Property
    ''' <summary>
    ''' These report raw sample counts rather than milliseconds. The count covers all channels as
    ''' the buffer tracks them.
    ''' </summary>
    Public ReadOnly Property GetPingBufferedDurationSamples As Integer
        Get
            Dim duration As Integer
            If Not PingPongDelayBuffer Is Nothing Then
                duration = PingPongDelayBuffer.totalPingSamples
            End If
            Return duration
        End Get
    End Property
    Public ReadOnly Property GetPongBufferedDurationSamples As Integer
        Get
            Dim duration As Integer
            If Not PingPongDelayBuffer Is Nothing Then
                duration = PingPongDelayBuffer.totalPongSamples
            End If
            Return duration
        End Get
    End Property
    Public ReadOnly Property GetPongBufferedDuration As Integer
        Get
            Dim duration As Integer
            If Not PingPongDelayBuffer Is Nothing Then
                duration = CInt(PingPongDelayBuffer.PongBufferedDuration.TotalMilliseconds)
            End If
            Return duration
        End Get
    End Property
    ''' <summary>
    ''' The setter looks the value up by guid, so EmailServerSettings must already be assigned. A
    ''' matching group stores its guid, "-1" clears the selection, and any other unmatched value
    ''' leaves the previous group in place.
    ''' </summary>
    Public Property EmailGroup As String
        Get
            Return _emailgroup
        End Get
        Set(value As String)
            Dim group As EmailGroup = EmailServerSettings.emailGroups.Find(Function(s) s._guid = value)
            If Not group Is Nothing Then
                _emailgroup = group._guid
            Else
                If value = "-1" Then
                    _emailgroup = ""
                End If
            End If
        End Set
    End Property
    Public Property DefaultCensorFile As String
        Get
            Return _defaultcensorfile
        End Get
        Set(value As String)
            _defaultcensorfile = value
        End Set
    End Property
    ''' <summary>
    ''' The getter reads the provider's flag and yields False when no provider exists. The setter
    ''' always sends status and logs, even without a provider, and only then applies the value.
    ''' </summary>
    Public Property CensorPost As Boolean
        Get
            If Not poststreamingprovider Is Nothing Then
                Return poststreamingprovider.Censor
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                SendAxiaStatus(StatusPorts, AxiaStatus.Status.postcensor, True)
                SendEmberStatus(AxiaStatus.Status.postcensor, True)
                SendWSStatus(WSStatusPorts, AxiaStatus.Status.postcensor, True)
                logger.Info("DelayUnit" & playerid & " Post Censor Button ON" & " - |size:" & DelaySize & "|time:" & DelayTime)
            Else
                SendAxiaStatus(StatusPorts, AxiaStatus.Status.postcensor, False)

                SendWSStatus(WSStatusPorts, AxiaStatus.Status.postcensor, False)
                SendEmberStatus(AxiaStatus.Status.postcensor, False)
                logger.Info("DelayUnit_" & playerid & " Post Censor Button OFF" & " - |size:" & DelaySize & "|time:" & DelayTime)
            End If
            If Not poststreamingprovider Is Nothing Then poststreamingprovider.Censor = value
        End Set
    End Property
    ''' <summary>
    ''' The getter reports True if either the post-delay provider or the ping-pong buffer is
    ''' censoring. The setter never sets Censor directly. It hands the property name, the value, an
    ''' offset and a timestamp to DelayCensorCommand. For example, with underfill 150 and overfill
    ''' 300, switching on passes -150 and switching off passes 300.
    ''' </summary>
    Public Property Censor As Boolean
        Get
            If Not poststreamingprovider Is Nothing Then
                If poststreamingprovider.Censor = True Then
                    Return True
                End If
            End If
            If Not PingPongDelayBuffer Is Nothing Then
                If PingPongDelayBuffer.Censor = True Then
                    Return True
                End If
            End If
            Return False
        End Get
        Set(value As Boolean)
            ' The time is taken before the status messages are sent, so the delayed command is
            ' based on the moment of the request rather than on when the sends finish.
            Dim curtime As DateTime = DateTime.Now
            If value = True Then
                SendAxiaStatus(StatusPorts, AxiaStatus.Status.precensor, True)

                SendWSStatus(WSStatusPorts, AxiaStatus.Status.precensor, True)
                SendEmberStatus(AxiaStatus.Status.precensor, True)
                DelayCensorCommand(PingPongDelayBuffer, NameOf(PingPongDelayBuffer.Censor), value, _precensorunderfill * -1, curtime)
            Else
                SendAxiaStatus(StatusPorts, AxiaStatus.Status.precensor, False)

                SendWSStatus(WSStatusPorts, AxiaStatus.Status.precensor, False)
                SendEmberStatus(AxiaStatus.Status.precensor, False)
                DelayCensorCommand(PingPongDelayBuffer, NameOf(PingPongDelayBuffer.Censor), value, _precensoroverfill, curtime)
            End If


        End Set
    End Property
    Dim _cough As Boolean
    Public _forcerebuildbyexpand As Boolean
    Dim _coughRebuildComplete As Boolean
    ''' <summary>
    ''' Turning cough on stops input recording both locally and in PingPongDelayBuffer. Turning it
    ''' off does not reset those flags here. Instead it clears _coughRebuildComplete and calls
    ''' startBuild(True).
    ''' </summary>
    Public Property Cough As Boolean
        Get
            Return _cough
        End Get
        Set(value As Boolean)
            _cough = value
            If value = True Then
                SendAxiaStatus(StatusPorts, AxiaStatus.Status.cough, True)

                SendWSStatus(WSStatusPorts, AxiaStatus.Status.cough, True)
                SendEmberStatus(AxiaStatus.Status.cough, True)
                logger.Info("DelayUnit_" & playerid & " Cough ON" & " - |size:" & DelaySize & "|time:" & DelayTime)
                ' The local flag is set even when PingPongDelayBuffer does not exist yet.
                _stopinputRecording = True
                If Not PingPongDelayBuffer Is Nothing Then PingPongDelayBuffer.StopInputRecording = True
            Else
                SendAxiaStatus(StatusPorts, AxiaStatus.Status.cough, False)
                SendWSStatus(WSStatusPorts, AxiaStatus.Status.cough, False)
                SendEmberStatus(AxiaStatus.Status.cough, False)
                logger.Info("DelayUnit_" & playerid & " Cough OFF" & " - |size:" & DelaySize & "|time:" & DelayTime)


                _coughRebuildComplete = False
                startBuild(True)
            End If

        End Set
    End Property
    ''' <summary>
    ''' This works like CensorPost: status and log go out first, then the value is applied to
    ''' poststreamingprovider if present. Without a provider the getter returns False.
    ''' </summary>
    Public Property PostCough As Boolean
        Get
            If Not poststreamingprovider Is Nothing Then Return poststreamingprovider.PostCough
            Return False
        End Get
        Set(value As Boolean)
            If value = True Then
                SendAxiaStatus(StatusPorts, AxiaStatus.Status.postcough, True)
                SendWSStatus(WSStatusPorts, AxiaStatus.Status.postcough, True)
                SendEmberStatus(AxiaStatus.Status.postcough, True)
                logger.Info("DelayUnit_" & playerid & " Post Cough ON" & " - |size:" & DelaySize & "|time:" & DelayTime)
            Else
                SendAxiaStatus(StatusPorts, AxiaStatus.Status.postcough, False)
                SendWSStatus(WSStatusPorts, AxiaStatus.Status.postcough, False)
                SendEmberStatus(AxiaStatus.Status.postcough, False)
                logger.Info("DelayUnit_" & playerid & " Post Cough OFF" & " - |size:" & DelaySize & "|time:" & DelayTime)
            End If

            If Not poststreamingprovider Is Nothing Then poststreamingprovider.PostCough = value
        End Set
    End Property
    Public Property WaveOutMode As WaveOutputMode
        Get
            Return _waveOutputMode
        End Get
        Set(value As WaveOutputMode)
            _waveOutputMode = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the resolved index as text, not the name or ID that was assigned. The
    ''' setter resolves the index for the current output mode. In any other mode the index keeps its
    ''' previous value.
    ''' </summary>
    Public Property ExtWaveInDevice As String
        Get
            Return CStr(_ExtwaveinDeviceIndex)
        End Get
        Set(value As String)
            If WaveOutMode = WaveOutputMode.WASAPI Then
                _ExtwaveinDeviceIndex = GetWasapiInDeviceIndex(value)
            ElseIf WaveOutMode = WaveOutputMode.WAVEOUT Then
                _ExtwaveinDeviceIndex = GetWaveInDeviceIndex(value)

            ElseIf WaveOutMode = WaveOutputMode.ASIO Then
                ' The ASIO lookup matches by name or ID. When it finds a device, it sets both the index
                ' and asioextinputoffset. When nothing matches, both keep their previous values.
                Dim dev As WaveOutOptions = asioinputs.Find(Function(s) s.FriendlyName = value OrElse s.ID = value)
                If Not dev Is Nothing Then
                    _ExtwaveinDeviceIndex = CInt(dev.ID)
                    asioextinputoffset = CInt(dev.ID)
                End If
            End If
            ' Both the ID and the display string store the raw assigned text, whether or not the
            ' lookup succeeded.
            _ExtwaveinDeviceID = value

            _ExtwaveinDeviceString = value
            ' The broadcast and log happen only when the index is non-negative, so an index of -1
            ' stays silent. The stored strings still change, though.
            If _ExtwaveinDeviceIndex > -1 Then
                ' The message has the form "STATUS PLAYER_<playerid>.EXTWAVEINDEVICE=<value>"
                ' followed by CRLF, and it is sent to every TCP control client.
                tcpControl.broadcastmessage("STATUS PLAYER_" & playerid & ".EXTWAVEINDEVICE=" & _ExtwaveinDeviceString & vbCrLf, "")
                logger.Info("DelayUnit_" & playerid & " WaveIn Device Changed: " & _ExtwaveinDeviceString)

            End If
        End Set
    End Property

    Public BeginTCPServerThread As Thread
    Public BeginTCPDataServerThread As Thread

    Public _totalSamplesDelayTime As Integer
    Public rolloutwaveout As Boolean
    Dim Timer1 As Timers.Timer
    Public dumptrigger As Boolean
    Dim counter As Integer
    Dim isSilent As Boolean

    Private emergencyplayerstate As Boolean

    Public advancedwaveOutLatency As Integer
    Public advancedwaveOutBuffers As Integer
    Public webPort As Integer
    Public WSControlPorts As List(Of WSControl)
    Public WSStatusPorts As List(Of WSStatus)
    Public ControlPorts As List(Of AxiaControl)
    Public StatusPorts As List(Of AxiaStatus)
    Event UpdateAxia As UpdateAxiaEventHandler
    Event UpdateWS As UpdateWSEventHandler
    Event UpdateEmber As UpdateEmberEventHandler
    Dim axiagpiotimer As Timers.Timer
    Dim axiagpioflash As Boolean
    Event BroadcastMessage As BroadcastMessageEventHandler
    Public globalcensorontime As CensorTiming

    Public asioinputoffset As Integer
    Public asiooutputoffset As Integer
    ''' <summary>
    ''' The ASIO branch of ExtWaveInDevice sets this to the matched device ID, together with
    ''' _ExtwaveinDeviceIndex.
    ''' </summary>
    Public asioextinputoffset As Integer
    Public asioexternalinputenable As Boolean
    Public asiorolloutoffset As Integer
    ''' <summary>
    ''' UsePostCensorOffset passes this value to ClearAsioOutput handlers.
    ''' </summary>
    Public asiopcoutoffset As Integer
    Public asioinputs As List(Of WaveOutOptions)
    Public asiooutputs As List(Of WaveOutOptions)
    ''' <summary>
    ''' GetPlayBackState reports this state only in ASIO mode when _waveOut is Nothing.
    ''' </summary>
    Public asioplaystate As PlaybackState
    Public previousDelayFillAsset As String


    ''' <summary>
    ''' When a statusDispatcher exists, the log call is posted to it as a lambda that captures msg,
    ''' so it runs when the dispatcher runs it. Otherwise the message is logged at once on the
    ''' calling thread.
    ''' </summary>
    Private Sub LogInfoAsync(ByVal msg As String)
        If Not statusDispatcher Is Nothing Then
            statusDispatcher.Post(Sub() logger.Info(msg))
        Else
            logger.Info(msg)
        End If
    End Sub
End Class
