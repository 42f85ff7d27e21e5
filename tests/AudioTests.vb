Imports System.Xml
Imports NAudio.Wave
Imports ProfanityDelayService

''' <summary>The delay unit's audio path, and the buffer and varispeed rules it rests on.</summary>
Public Class AudioTests

    Private Shared ReadOnly Float48 As WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)

    ''' <summary>Seeded noise, one array per channel.</summary>
    Private Shared Function Noise(channels As Integer, frames As Integer, seed As Integer) As Single()()
        Dim r As New Random(seed)
        Dim data(channels - 1)() As Single
        For c As Integer = 0 To channels - 1
            data(c) = New Single(frames - 1) {}
            For f As Integer = 0 To frames - 1
                data(c)(f) = CSng(r.NextDouble() - 0.5)
            Next
        Next
        Return data
    End Function

    Private Shared Function ReadChannels(path As String) As Single()()
        Using reader As New WaveFileReader(path)
            Dim ch As Integer = reader.WaveFormat.Channels
            Dim frames As Integer = CInt(reader.SampleCount)
            Dim all(frames * ch - 1) As Single
            reader.ToSampleProvider().Read(all, 0, all.Length)
            Dim data(ch - 1)() As Single
            For c As Integer = 0 To ch - 1
                data(c) = New Single(frames - 1) {}
                For f As Integer = 0 To frames - 1
                    data(c)(f) = all(f * ch + c)
                Next
            Next
            Return data
        End Using
    End Function

    ''' <summary>
    ''' The lag (frames) at which 2000 frames of output equal the input, or -1. They end 200 ms
    ''' before the end of the output, which the service's stop may cut into.
    ''' </summary>
    Private Shared Function FindLag(input As Single(), output As Single()) As Integer
        Dim probe As Integer = output.Length - 11600
        For lag As Integer = 0 To Math.Min(probe, 200000)
            Dim ok As Boolean = True
            For k As Integer = probe To probe + 1999
                ' the ccsAsio stand-in loops asio-in.wav
                If Math.Abs(output(k) - input((k - lag) Mod input.Length)) > 0.0000001 Then
                    ok = False
                    Exit For
                End If
            Next
            If ok Then Return lag
        Next
        Return -1
    End Function

    Private Shared Function ToBytes(samples As Single()) As Byte()
        Dim b(samples.Length * 4 - 1) As Byte
        Buffer.BlockCopy(samples, 0, b, 0, b.Length)
        Return b
    End Function

    ''' <summary>A unit built by the constructor and StartLoad, in ASIO mode (driven by its own AddSamples/Get*Output).</summary>
    Private Shared Function NewUnit(Optional postOffsetMs As Integer = -1) As DelayUnit
        Dim u As New DelayUnit(New DelayUnitSettings(), log4net.LogManager.GetLogger("AudioTests"), New List(Of PlayerLameClass), 7, New EmailSettings())
        u.WaveOutMode = DelayUnit.WaveOutputMode.ASIO
        u.DelaySize = 2000
        u._censorAmplitude = 0.5
        u.censorFrequency = 700
        If postOffsetMs >= 0 Then
            u.UsePostCensorOffset = True
            u._postcensordelayoffset = postOffsetMs
        End If
        u.StartLoad()
        Return u
    End Function

    <Fact>
    Public Sub LoadedUnitsPlayTheirAsioChannelsDelayedByTheUnitsDelay()
        Dim doc As XmlDocument = DefaultSettings()
        SetGlobal(doc, "waveMode", "ASIO")
        AddUnit(doc, 1)
        AddUnit(doc, 2, "Input 3", "Output 5")
        ' Unit 3 inserts its external input (inputs 3-4) while it builds a long delay
        Dim unit3 As XmlElement = AddUnit(doc, 3, "Input 3", "Output 7")
        unit3.SelectSingleNode("Settings/DelaySizeMS").InnerText = "30000"
        unit3.SelectSingleNode("Settings/fillDelayFillAudio").InnerText = "True"
        Dim input As Single()() = Noise(4, 48000 * 10, 1)
        Using w As New WaveFileWriter(Path.Combine(Folder, "asio-in.wav"), WaveFormat.CreateIeeeFloatWaveFormat(48000, 4))
            For f As Integer = 0 To input(0).Length - 1
                For c As Integer = 0 To 3
                    w.WriteSample(input(c)(f))
                Next
            Next
        End Using
        Dim svc As TestService = Start(doc)
        Dim delayMs As Integer
        Try
            Dim units As List(Of DelayUnit) = LoadUnits(svc)
            Dim u1 As DelayUnit = units.Find(Function(u) u.playerid = 1)
            Thread.Sleep(600)
            Dim port As Integer = CInt(doc.SelectSingleNode("/configuration/globalSettings/tcpControl").InnerText)
            TcpControl(port, "LOGIN admin password" & vbCrLf & "SET DELAY_3.DELAYINSERTMODE=EXTERNAL" & vbCrLf & "SET DELAY_3.DELAYBUILDMODE=INSERT" & vbCrLf & "SET DELAY_3.DELAYCONTROL=BUILD" & vbCrLf)
            ' Output held while input is recorded: the buffer fills, as a build at speed 0 does
            u1.PingPongDelayBuffer.PlayBackSpeed = 0
            Thread.Sleep(500)
            u1.PingPongDelayBuffer.PlayBackSpeed = 1
            Thread.Sleep(600)
            delayMs = u1.GetDelayTime()
            Assert.InRange(delayMs, 350, 800)
            Dim reply As String = TcpControl(port, "GET DELAY_1.DELAYSTATE,DELAYTIME,DELAYSIZE" & vbCrLf)
            Dim m = Text.RegularExpressions.Regex.Match(reply, "DELAYSTATE=IDLE,DELAYTIME=(\d+),DELAYSIZE=2000")
            Assert.True(m.Success, reply)
            ' within one 10 ms buffer: the callback may be between input and output
            Assert.InRange(CInt(m.Groups(1).Value), delayMs - 10, delayMs + 10)
            ' Noise of peak 0.5 reads about -6 dB in and out
            Assert.InRange(u1.inLeftDB, -8, -5)
            Assert.InRange(u1.outRightDB, -8, -5)
            Assert.InRange(units.Find(Function(u) u.playerid = 2).inRightDB, -8, -5)
        Finally
            StopService(svc)
            File.Delete(Path.Combine(Folder, "asio-in.wav"))
        End Try
        Dim output As Single()() = ReadChannels(Path.Combine(Folder, "asio-out.wav"))
        ' Unit 1: inputs 1-2 to outputs 1-2, late by its delay (to within one 480-frame buffer)
        Dim lag As Integer = FindLag(input(0), output(0))
        Assert.InRange(lag, delayMs * 48 - 480, delayMs * 48 + 480)
        Assert.Equal(lag, FindLag(input(1), output(1)))
        ' Unit 2: inputs 3-4 to outputs 5-6, undelayed; outputs 3-4 untouched
        Assert.Equal(0, FindLag(input(2), output(4)))
        Assert.Equal(0, FindLag(input(3), output(5)))
        Assert.True(output(2).All(Function(s) s = 0))
        ' Unit 3: outputs 7-8 play the external input live during the insert
        Assert.InRange(FindLag(input(2), output(6)), 0, 960)
    End Sub

    <Fact>
    Public Sub UnitWhoseWaveOutCannotOpenStaysStoppedAndTheServiceGoesOn()
        Dim doc As XmlDocument = DefaultSettings()
        SetGlobal(doc, "waveMode", "WAVEOUT")
        AddUnit(doc, 1)
        Dim svc As TestService = Start(doc)
        Try
            Dim u As DelayUnit = LoadUnits(svc).Single()
            ' No winmm here: nothing opened, and the unit takes no audio
            Assert.Equal(False, u.GetPlayBackState)
            u.PingPongDelayBuffer.PlayBackSpeed = 0
            u.AddSamples(New Byte(3839) {}, 3840)
            Assert.Equal(0, u.PingPongDelayBuffer.BufferedBytes)
            Dim port As Integer = CInt(doc.SelectSingleNode("/configuration/globalSettings/tcpControl").InnerText)
            Assert.Contains("DELAYSTATE=IDLE", TcpControl(port, "GET DELAY_1.DELAYSTATE" & vbCrLf))
        Finally
            StopService(svc)
        End Try
    End Sub

    <Fact>
    Public Sub PostCensorOutputIsTheOnAirOutputLaterByTheOffset()
        Dim u As DelayUnit = NewUnit(100)
        Try
            Dim onair As New List(Of Single)
            Dim post As New List(Of Single)
            Dim input As Single()() = Noise(1, 960 * 40, 2)
            For b As Integer = 0 To 39
                Dim block(959) As Single
                Array.Copy(input(0), b * 960, block, 0, 960)
                u.AddSamples(ToBytes(block), 3840)
                Dim o(959) As Single
                Assert.Equal(960, u.GetOutput().Read(o, 0, 960))
                onair.AddRange(o)
                Dim p(959) As Single
                u.GetPostCensorOutput().Read(p, 0, 960)
                post.AddRange(p)
            Next
            ' 100 ms at 48 kHz stereo = 9600 interleaved samples
            Assert.Equal(input(0).Take(5000), onair.Take(5000))
            Assert.True(post.Take(9600).All(Function(s) s = 0))
            Assert.Equal(onair.Take(onair.Count - 9600), post.Skip(9600))
        Finally
            u.StopDelayUnit()
        End Try
    End Sub

    <Fact>
    Public Sub PostCensorPlaysTheToneAtItsFrequencyOnBothChannels()
        Dim u As DelayUnit = NewUnit()
        Try
            u.CensorPost = True
            u.AddSamples(ToBytes(Noise(1, 96000, 3)(0)), 96000 * 4)
            Dim o(95999) As Single
            u.GetOutput().Read(o, 0, o.Length)
            Dim crossings As Integer = 0
            For f As Integer = 1 To 47999
                Assert.Equal(o(f * 2), o(f * 2 + 1))
                If Math.Sign(o(f * 2)) <> Math.Sign(o(f * 2 - 2)) Then crossings += 1
            Next
            ' 700 Hz for one second crosses zero about 1400 times
            Assert.InRange(crossings, 1395, 1405)
            Assert.InRange(o.Max(), 0.49F, 0.5F)
            u.CensorPost = False
            u.PostCough = True
            u.AddSamples(ToBytes(Noise(1, 960, 4)(0)), 3840)
            u.GetOutput().Read(o, 0, 960)
            Assert.True(o.Take(960).All(Function(s) s = 0), String.Join(",", o.Take(960).Where(Function(s) s <> 0).Take(5)))
        Finally
            u.StopDelayUnit()
        End Try
    End Sub

    ''' <summary>A stream whose every write fails.</summary>
    Private Class Broken
        Inherits MemoryStream
        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            Throw New IOException("closed")
        End Sub
    End Class

    <Fact>
    Public Sub WebEncoderTakesFloatAtItsOwnRateAndKeepsTheStreamsThatWrite()
        ' One second of 1 kHz at half scale, 16 kHz mono float: 64000 bytes a second
        Dim tone(15999) As Single
        For i As Integer = 0 To 15999
            tone(i) = CSng(0.5 * Math.Sin(2 * Math.PI * (i + 0.5) / 16))
        Next
        Dim bytes As Byte() = ToBytes(tone)
        Dim enc As New webencoder(WaveFormat.CreateIeeeFloatWaveFormat(16000, 1), LameDLLWrap.LAMEPreset.STANDARD)
        Dim good1 As New MemoryStream, good2 As New MemoryStream
        enc.AddStream(New Broken)
        enc.AddStream(good1)
        enc.AddStream(good2)
        Try
            enc.AddSamples(Nothing, New WaveInEventArgs(bytes, bytes.Length))
            Thread.Sleep(500)
            ' about half is left after half a second
            Assert.InRange(enc.audiobuffer.BufferedBytes, 1, 48000)
            Dim until As Date = Date.Now.AddSeconds(5)
            While good1.Length = 0 AndAlso Date.Now < until
                Thread.Sleep(50)
            End While
            Thread.Sleep(100)
            ' the failing stream, first in the list, is dropped; the two after it keep the MP3
            Assert.Equal({good1, good2}, enc.encodelist)
            Assert.Equal(good1.ToArray(), good2.ToArray())
            Dim pcm(99999) As Short
            Dim hip As IntPtr = hip_decode_init()
            ' the first call reads LAME's first frame only
            hip_decode(hip, good1.ToArray(), New UIntPtr(CUInt(good1.Length)), pcm, New Short(99999) {})
            Assert.InRange(hip_decode(hip, Nothing, UIntPtr.Zero, pcm, New Short(99999) {}), 9000, 16000)
            hip_decode_exit(hip)
            ' 1 kHz crosses zero 500 times in 4000 samples
            Dim first As Integer = Array.FindIndex(pcm, Function(v) Math.Abs(v) > 8000)
            Dim crossings As Integer = 0
            For k As Integer = first + 200 To first + 4199
                If (pcm(k) >= 0) <> (pcm(k - 1) >= 0) Then crossings += 1
            Next
            Assert.InRange(crossings, 498, 502)
        Finally
            enc.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub CircularBufferDropsNewestOnAdvanceWriteAndKeepsOrder()
        Dim c As New DordaTroCircularBuffer(8)
        Assert.Equal(6, c.Write({1, 2, 3, 4, 5, 6}, 0, 6))
        c.AdvanceWrite(2)
        Assert.Equal(4, c.Count)
        ' room for 4 more: the write wraps round and stops when full
        Assert.Equal(4, c.Write({7, 8, 9, 10, 11}, 0, 5))
        c.AdvanceRead(1)
        Dim out(9) As Byte
        Assert.Equal(7, c.Read(out, 1, 9))
        Assert.Equal(New Byte() {0, 2, 3, 4, 7, 8, 9, 10, 0, 0}, out)
        c.Write({1, 2, 3, 4, 5}, 0, 5)
        c.ReSizeBuffer(16)
        Assert.Equal(16, c.MaxLength)
        Assert.Equal(11, c.Write(New Byte(10) {}, 0, 11))
        Assert.Equal(5, c.Read(out, 0, 5))
        Assert.Equal(New Byte() {1, 2, 3, 4, 5}, out.Take(5))
    End Sub

    ''' <summary>A mono source of one value; with a gate, its reads wait until the gate opens.</summary>
    Private Class Level
        Implements ISampleProvider
        Public value As Single
        Public gate As ManualResetEventSlim
        Public ReadOnly entered As New ManualResetEventSlim
        Public ReadOnly Property WaveFormat As WaveFormat = NAudio.Wave.WaveFormat.CreateIeeeFloatWaveFormat(48000, 1) Implements ISampleProvider.WaveFormat
        Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
            entered.Set()
            If gate IsNot Nothing Then gate.Wait()
            For i As Integer = offset To offset + count - 1
                buffer(i) = value
            Next
            Return count
        End Function
    End Class

    <Fact>
    Public Sub MixerSumsMonoInputsAndRemovesOneByNameOnlyBetweenReads()
        Dim mixer As New ccMixingSampleProvider(WaveFormat.CreateIeeeFloatWaveFormat(48000, 1))
        Dim held As New Level With {.value = 2, .gate = New ManualResetEventSlim}
        mixer.AddMixerInput(New Level With {.value = 1}, True, "a", True)
        mixer.AddMixerInput(held, True, "b", True)
        ' 4800 samples: one meter reading
        Dim out(4799) As Single
        Dim reader = Tasks.Task.Run(Function() mixer.Read(out, 0, 4800))
        held.entered.Wait()
        ' removed while the audio thread is inside Read: the removal waits for the read to end
        Dim remover = Tasks.Task.Run(Sub() mixer.RemoveInputByName("a"))
        remover.Wait(300)
        held.gate.Set()
        Assert.Equal(4800, reader.Result)
        Assert.True(out.All(Function(s) s = 3), out(0).ToString)
        remover.Wait()
        mixer.Read(out, 0, 4800)
        Assert.True(out.All(Function(s) s = 2), out(0).ToString)
    End Sub

    ''' <summary>A stereo ramp source that counts what is read from it.</summary>
    Private Class Ramp
        Implements ISampleProvider
        Public framesRead As Integer
        Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
            Get
                Return Float48
            End Get
        End Property
        Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
            For i As Integer = 0 To count - 1 Step 2
                buffer(offset + i) = framesRead
                buffer(offset + i + 1) = -framesRead
                framesRead += 1
            Next
            Return count
        End Function
    End Class

    <Fact>
    Public Sub VarispeedSilentAtZeroPassesAtOneAndResamplesOtherwise()
        Dim src As New Ramp
        Dim v As New VarispeedSampleProvider(src, 10, New SoundTouchProfile(True, False), "input", False)
        Dim buf(199) As Single
        v.PlaybackRate = 0
        buf(5) = 9
        Assert.Equal(200, v.Read(buf, 0, 200))
        Assert.True(buf.All(Function(s) s = 0))
        Assert.Equal(0, src.framesRead)
        v.PlaybackRate = 1
        Assert.Equal(200, v.Read(buf, 0, 200))
        Assert.Equal(100, src.framesRead)
        Assert.Equal(99.0F, buf(198))
        Assert.Equal(-99.0F, buf(199))
        ' half speed: 100 frames out take about 50 in, halfway values interpolated
        v.PlaybackRate = 0.5
        Assert.Equal(200, v.Read(buf, 0, 200))
        Assert.InRange(src.framesRead, 150, 152)
        Assert.Equal(100.5F, buf(2))
        Assert.Equal(-101.0F, buf(5))
        Assert.InRange(v.unprocessedSamples, 1, 2)
        ' double speed skips every other frame
        v.PlaybackRate = 2
        Assert.Equal(200, v.Read(buf, 0, 200))
        Assert.Equal(buf(0) + 2, buf(2))
        Assert.InRange(src.framesRead, 349, 352)
        v.Clear()
        Assert.Equal(0, v.unprocessedSamples)
    End Sub

End Class
