Imports System
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports NAudio.Utils


''' <summary>
''' Wraps one named source for the mixer. Reads always go through meter so the meter sees the
''' audio; source itself is only used for WaveFormat.
''' </summary>
Public Class ccMixerInput
    Implements ISampleProvider

    Private ReadOnly source As ISampleProvider
    Private ReadOnly sampleArgs As SampleEventArgs = New SampleEventArgs(0, 0)
    Public channels As Integer
    Public _channelactive As Boolean = False
    Public readwhenoff As Boolean = True
    Public MinDb As Double = -50
    Public MaxDb As Double = 0.0
    Public outLeftDB As Integer = 0
    Public outRightDB As Integer = 0
    Public meter As SampleProviders.SampleChannel
    Public friendlyname As String = "fader"

    Public Sub New(source As ISampleProvider, friendlyname As String, readwhenoff As Boolean)
        Me.readwhenoff = readwhenoff
        Me.friendlyname = friendlyname
        Me.source = source
        channels = 2
        ' The meter sits on the float source itself, so audio read through this input keeps its
        ' full resolution.
        meter = New SampleProviders.SampleChannel(New ccsSampleToWaveProvider(source, Nothing))
        ' PreVolumeMeter reports per-channel peaks before the SampleChannel volume is applied.
        AddHandler meter.PreVolumeMeter, AddressOf InputMeter
    End Sub

    Public Sub New(source As IWaveProvider, friendlyname As String, readwhenoff As Boolean)
        Me.readwhenoff = readwhenoff
        Me.friendlyname = friendlyname
        Me.source = source.ToSampleProvider
        channels = 2
        ' This overload meters the wave provider directly, with no 16-bit step.
        meter = New SampleProviders.SampleChannel(source)
        AddHandler meter.PreVolumeMeter, AddressOf InputMeter
    End Sub

    ''' <summary>
    ''' Converts peaks to meter values in the MinDb..MaxDb range. When the left peak is NaN, both
    ''' sides keep their last values.
    ''' </summary>
    Private Sub InputMeter(sender As Object, e As StreamVolumeEventArgs)
        If e.MaxSampleValues IsNot Nothing Then
            If Not Double.IsNaN(e.MaxSampleValues(0)) Then
                ' MinDb and MaxDb are rounded to Integer here, so -50.7 would act as -51.
                outLeftDB = Helpers.GetMeterValue(e.MaxSampleValues(0), CInt(MinDb), CInt(MaxDb))
                outRightDB = Helpers.GetMeterValue(e.MaxSampleValues(e.MaxSampleValues.Length - 1), CInt(MinDb), CInt(MaxDb))
            End If
        End If
    End Sub

    Public Property ChannelActive As Boolean
        Get
            Return _channelactive
        End Get
        Set(ByVal value As Boolean)
            _channelactive = value
        End Set
    End Property

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return source.WaveFormat
        End Get
    End Property

    Public Function Read(buffer As Single(), offset As Integer, sampleCount As Integer) As Integer Implements ISampleProvider.Read
        ' Only an input named exactly "rollout" mutes itself when inactive. All other inputs
        ' always pass audio, and the mixer does their muting.
        If friendlyname = "rollout" Then
            If ChannelActive Then
                Return meter.Read(buffer, offset, sampleCount)

            Else
                ' A muted rollout returns a full count of zeros, so the mixer never treats it as
                ' ended. Its source is not read while it is off.
                Array.Clear(buffer, offset, sampleCount)
                Return sampleCount
            End If
        Else
            Return meter.Read(buffer, offset, sampleCount)
        End If
    End Function


End Class


#Region "Extend Mixing Sample Provider"
''' <summary>
''' Sums named ccMixerInputs into one float stream. Inputs can be switched on and off, or removed,
''' by name.
''' </summary>
Public Class ccMixingSampleProvider
    Implements ISampleProvider


    ''' <summary>
    ''' The output WaveFormat of this sample provider
    ''' </summary>
    ''' 
    Public Property WaveFormat As WaveFormat
        Get
            Return _WaveFormat
        End Get
        Set(value As WaveFormat)
            _WaveFormat = value
        End Set
    End Property

    Private _WaveFormat As WaveFormat
    Private ReadOnly sources As List(Of ccMixerInput)
    Private sourceBuffer As Single()
    Const MaxInputs As Integer = 1024 ' protect ourselves against doing something silly (points out even this limit is way too high)
    Private sineWaveProvider As SineWaveProvider32
    Private _ReadFully As Boolean
    ''' <summary>
    ''' When an input stream ends (i.e., its Read method returns 0, the MixerInputEnded
    ''' event will be raised
    ''' </summary>
    Public Event MixerInputEnded As EventHandler(Of SampleProviderEventArgs) 'SampleProviderEventArgs

    ''' <summary>
    ''' Creates a new MixingSampleProvider, with no inputs, but a specified WaveFormat.
    ''' </summary>
    ''' <param name="format">The WaveFormat of this mixer. All inputs must be in this format.</param>
    Public Sub New(format As WaveFormat)
        If format.Encoding <> WaveFormatEncoding.IeeeFloat Then
            Throw New ArgumentException("Mixer wave format must be IEEE float")
        End If
        sources = New List(Of ccMixerInput)()
        WaveFormat = format
    End Sub

    ''' <summary>
    ''' Creates a new MixingSampleProvider, based on the given inputs
    ''' </summary>
    ''' <param name="sources">Mixer inputs - must all have the same waveformat, and must
    ''' all be of the same WaveFormat. There must be at least one input</param>
    Public Sub New(sources As IEnumerable(Of ccMixerInput))
        Me.sources = New List(Of ccMixerInput)()
        For Each source In sources
            ' The list holds the passed objects themselves, so RemoveMixerInput finds them.
            AddMixerInput(source)
        Next

        ' Checked after adding, so a format mismatch in AddMixerInput throws before this does.
        If Me.sources.Count = 0 Then
            Throw New ArgumentException("Must provide at least one input in this constructor")
        End If
    End Sub

    ''' <summary>
    ''' Returns the mixer inputs (read-only - use AddMixerInput to add an input
    ''' </summary>
    Public ReadOnly Property MixerInputs() As IEnumerable(Of ISampleProvider)
        Get
            ' Returns the live list, not a copy.
            Return sources
        End Get
    End Property

    ''' <summary>
    ''' When set to true, the Read method always returns the number
    ''' of samples requested, even if there are no inputs, or if the
    ''' current inputs reach their end. Setting this to true effectively 
    ''' makes this a never-ending sample provider, so take care if you plan
    ''' to write it out to a file.
    ''' </summary>
    Public Property ReadFully() As Boolean
        Get
            Return _ReadFully
        End Get
        Set(value As Boolean)
            _ReadFully = value
        End Set
    End Property

    ''' <summary>
    ''' Adds a new mixer input
    ''' </summary>
    ''' <param name="mixerInput">The mixer input</param>
    Public Sub AddMixerInput(mixerInput As IWaveProvider, active As Boolean, name As String, readwhenoff As Boolean)
        AddMixerInput(New ccMixerInput(mixerInput.ToSampleProvider, name, readwhenoff) With {.ChannelActive = active})
    End Sub

    ''' <summary>
    ''' Adds a new mixer input
    ''' </summary>
    ''' <param name="mixerInput">The mixer input</param>
    Public Sub AddMixerInput(mixerInput As ISampleProvider, active As Boolean, name As String, readwhenoff As Boolean)
        AddMixerInput(New ccMixerInput(mixerInput, name, readwhenoff) With {.ChannelActive = active})
    End Sub

    Public Sub ChangeMixerInputSourceProvider(name As String, sampleprovider As ISampleProvider)
        Dim input As ccMixerInput = sources.Find(Function(x As ccMixerInput) x.friendlyname = name)
    End Sub

    Public Sub RemoveInputByName(name As String)
        ' Find returns the first match. Names are not required to be unique, so only the first
        ' input with this name is affected. The same holds for the turn-on and turn-off methods.
        SyncLock sources
            Dim input As ccMixerInput = sources.Find(Function(x As ccMixerInput) x.friendlyname = name)
            If input IsNot Nothing Then
                sources.Remove(input)
            End If
        End SyncLock
    End Sub

    Public Sub TurnOnMixerInput(name As String)
        Dim input As ccMixerInput = sources.Find(Function(x As ccMixerInput) x.friendlyname = name)
        If input IsNot Nothing Then
            input.ChannelActive = True
        End If
    End Sub

    Public Sub TurnOffMixerInput(name As String)
        Dim input As ccMixerInput = sources.Find(Function(x As ccMixerInput) x.friendlyname = name)
        If input IsNot Nothing Then
            input.ChannelActive = False
        End If
    End Sub

    ''' <summary>
    ''' Turns off every input whose name differs from name. Inputs stay in the list; only
    ''' ChannelActive changes.
    ''' </summary>
    Public Sub TurnOffAllMixerInputs(Optional name As String = "")
        For i As Integer = 0 To sources.Count - 1
            If sources(i).friendlyname <> name Then
                sources(i).ChannelActive = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds a new mixer input
    ''' </summary>
    ''' <param name="mixerInput">The mixer input</param>
    Public Sub AddMixerInput(mixerInput As ccMixerInput)
        ' we'll just call the lock around add since we are protecting against an AddMixerInput at 
        ' the same time as a Read, rather than two AddMixerInput calls at the same time
        SyncLock sources
            If sources.Count >= MaxInputs Then
                Throw New InvalidOperationException("Too many mixer inputs")
            End If
            sources.Add(mixerInput)
        End SyncLock

        ' always try to pick the first input's waveformat
        If WaveFormat Is Nothing Then
            ' When the mixer was built from inputs, the first input sets the mixer format.
            WaveFormat = mixerInput.WaveFormat
        Else
            ' Only sample rate and channel count are compared; encoding is not.
            If WaveFormat.SampleRate <> mixerInput.WaveFormat.SampleRate OrElse WaveFormat.Channels <> mixerInput.WaveFormat.Channels Then
                Throw New ArgumentException("All mixer inputs must have the same WaveFormat")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes a mixer input
    ''' </summary>
    ''' <param name="mixerInput">Mixer input to remove</param>
    Public Sub RemoveMixerInput(mixerInput As ISampleProvider)
        SyncLock sources
            ' CType throws InvalidCastException for anything that is not a ccMixerInput.
            sources.Remove(CType(mixerInput, ccMixerInput))
        End SyncLock

    End Sub


    ''' <summary>
    ''' Removes all mixer inputs
    ''' </summary>
    Public Sub RemoveAllMixerInputs()
        SyncLock sources
            sources.Clear()
        End SyncLock
    End Sub

    Private ReadOnly Property ISampleProvider_WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return WaveFormat
        End Get
    End Property

    ' <summary>
    ' Reads samples from this sample provider
    ' </summary>
    ' <param name="buffer">Sample buffer</param>
    ' <param name="offset">Offset into sample buffer</param>
    ' <param name="count">Number of samples required</param>
    ' <returns>Number of samples read</returns>
    Public Function Read(buffer As Single(), offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
        Dim outputSamples As Integer = 0
        ' sourceBuffer is reused across reads and only grows to fit count.
        sourceBuffer = BufferHelpers.Ensure(sourceBuffer, count)

        ' we'll lock briefly while we select the inputs we want to read from
        SyncLock sources
            ' let's remove ended inputs
            ' old-fashioned 'for' loop as the collection is modified as we're working through it
            ' assume it doesn't throw exceptions as it's our own code
            For inputIndex As Integer = sources.Count - 1 To 0 Step -1
                Dim source As ccMixerInput = sources(inputIndex)
                Dim samplesRead As Integer
                ' An inactive input with readwhenoff set is still read, so its source advances and
                ' its meter updates, but the audio is discarded. samplesRead is forced to count,
                ' so an inactive input never counts as ended.
                If Not source.ChannelActive Then
                    If source.readwhenoff Then source.Read(sourceBuffer, 0, count)
                    ' Copies zeros from a fresh array over the first count samples.
                    Array.Copy(New Byte(sourceBuffer.Length - 1) {}, sourceBuffer, count)
                    samplesRead = count
                Else
                    samplesRead = source.Read(sourceBuffer, 0, count)
                End If

                Dim outIndex As Integer = offset
                For n As Integer = 0 To samplesRead - 1

                    ' The first input to reach index n sets the sample and later inputs add to it.
                    ' outputSamples marks how far this call has already written. Sums are not
                    ' clipped.
                    If n >= outputSamples Then
                        ' Min(Increment(outIndex), outIndex - 1) yields the old value, like
                        ' outIndex++. For example, outIndex 5 writes buffer(5) and leaves outIndex
                        ' at 6.
                        buffer(System.Math.Min(System.Threading.Interlocked.Increment(outIndex), outIndex - 1)) = sourceBuffer(n)
                    Else
                        buffer(System.Math.Min(System.Threading.Interlocked.Increment(outIndex), outIndex - 1)) += sourceBuffer(n)
                    End If

                Next
                outputSamples = Math.Max(samplesRead, outputSamples)
                ' A short read from an active input ends it: the event is raised, the first input
                ' with that name is turned off, and this one is removed.
                If samplesRead < count Then
                    RaiseEvent MixerInputEnded(Me, New SampleProviderEventArgs(source, source.friendlyname))
                    TurnOffMixerInput(source.friendlyname)
                    sources.RemoveAt(inputIndex)
                End If
            Next
        End SyncLock

        ' optionally ensure we return a full buffer
        If ReadFully AndAlso outputSamples < count Then
            Dim outputIndex = offset + outputSamples
            While outputIndex < offset + count
                buffer(System.Math.Min(System.Threading.Interlocked.Increment(outputIndex), outputIndex - 1)) = 0
            End While
            outputSamples = count
        End If

        ' With no inputs and ReadFully off, this returns 0.
        Return outputSamples
    End Function


End Class
Public Class SampleProviderEventArgs
    Inherits EventArgs
    Private _SampleProvider As ccMixerInput
    Private _friendlyname As String
    Public Property SampleProvider As ccMixerInput
        Get
            Return _SampleProvider
        End Get
        Set(value As ccMixerInput)
            _SampleProvider = value
        End Set
    End Property

    Public Property friendlyname As String
        Get
            Return _friendlyname
        End Get
        Set(value As String)
            _friendlyname = value
        End Set
    End Property

    Public Sub New(provider As ccMixerInput, friendlyname As String)
        Me.friendlyname = friendlyname
        Me.SampleProvider = provider
    End Sub
End Class
#End Region
