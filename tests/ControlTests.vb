Imports log4net
Imports MimeKit
Imports NAudio.Wave
Imports ProfanityDelayService

''' <summary>
''' The delay controls on a unit built with the DelayUnit constructor and StartLoad (ASIO mode, so
''' no device opens), driven block by block through AddSamples and GetOutput as the ASIO callback
''' does. Every 10 ms input block holds one marker value, so the output tells which input block it
''' plays and so the delay.
''' </summary>
Public Class ControlTests
    Implements IDisposable

    ''' <summary>
    ''' Counts interleaved samples, not frames. 960 samples are 480 stereo frames, which is 10 ms at
    ''' 48 kHz, so a count of blocks times ten gives milliseconds wherever delays are measured
    ''' below.
    ''' </summary>
    Private Const Block As Integer = 960 ' 10 ms of 48 kHz stereo
    Private ReadOnly log As ILog = LogManager.GetLogger("ControlTests")
    ''' <summary>
    ''' Every unit NewUnit makes is kept here so that Dispose stops it, even when a test fails
    ''' partway through.
    ''' </summary>
    Private ReadOnly units As New List(Of DelayUnit)
    ''' <summary>
    ''' Counts input blocks over all Pump calls in one test, across every unit the test makes. xUnit
    ''' builds a new instance for each test, so the count starts at zero each time.
    ''' </summary>
    Private inputIndex As Integer

    Public Sub New()
        ' The shared logger is set only when it is still Nothing, so the first instance's logger
        ' stays for the rest of the run.
        If ProfanityDelay.logger Is Nothing Then ProfanityDelay.logger = log
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each du In units
            du.StopDelayUnit()
        Next
    End Sub

    Private Function NewUnit(delayms As Integer, Optional emails As EmailSettings = Nothing) As DelayUnit
        ' With no email settings given, a unit gets an empty group list and a default server
        ' instead of Nothing.
        If emails Is Nothing Then emails = New EmailSettings With {.emailGroups = New List(Of EmailGroup), .Server = New EmailServerSettings}
        Dim du As New DelayUnit(New DelayUnitSettings(), log, New List(Of PlayerLameClass), 7, emails)
        du.WaveOutMode = DelayUnit.WaveOutputMode.ASIO
        du.DelaySize = delayms
        ' The tests count on this 300 ms: a dump takes a 1000 ms delay down to about 700, and the
        ' dumped MP3 holds about 14400 samples per channel.
        du.DumpSize = 300
        du.BuildRate = 50
        du.ExitRate = 50
        ' A 100 ms overlap is why the rollout check stops short of the last ten blocks it pumps.
        du.exitoverlaptimeMS = 100
        du._censorAmplitude = 0.5
        du.censorFrequency = 1000
        ' Builds play no fill audio unless a test turns it back on, as the build-insert test does.
        du.BuildMode.FillDelayFillAudio = False
        du.DelayUnitName = "Studio 7"
        ' All settings are made before StartLoad; after it, the tests change only modes, schedules
        ' and file names.
        du.StartLoad()
        units.Add(du)
        Return du
    End Function

    Private Shared Function Marker(index As Integer) As Single
        ' Markers step by 0.002 from 0.1, so they stay between 0.1 and 0.898. For example, block
        ' 401 gets 0.102. Keeping them off zero lets silence and fill values map to -1.
        Return 0.1F + (index Mod 400) * 0.002F
    End Function

    ''' <summary>The input block a sample came from (mod 400), or -1 for a sample no marker gives.</summary>
    Private Shared Function MarkerIndex(v As Single) As Integer
        ' Inverts Marker. The 0.3-step tolerance absorbs float rounding but rejects values halfway
        ' between markers. For example, 0.102 gives 1.0, which returns 1; a sample of 0 gives -50,
        ' and a fill value of -0.5 gives -300, so both return -1.
        Dim i As Double = (v - 0.1) / 0.002
        If i < -0.3 OrElse i > 399.3 OrElse Math.Abs(i - Math.Round(i)) > 0.3 Then Return -1
        Return CInt(Math.Round(i))
    End Function

    ''' <summary>One ASIO callback per block: input in, output out. Paced runs keep real time.</summary>
    Private Function Pump(du As DelayUnit, blocks As Integer, Optional paced As Boolean = False, Optional until As Func(Of Boolean) = Nothing) As List(Of Single())
        Dim outs As New List(Of Single())
        Dim sw As Stopwatch = Stopwatch.StartNew()
        For b As Integer = 1 To blocks
            Dim input(Block - 1) As Single
            For i As Integer = 0 To Block - 1
                ' Every sample in a block carries the same marker, so any one sample tells which
                ' block it came from.
                input(i) = Marker(inputIndex)
            Next
            inputIndex += 1
            Dim bytes(Block * 4 - 1) As Byte
            Buffer.BlockCopy(input, 0, bytes, 0, bytes.Length)
            ' Follows the order of one ASIO callback: input in, output read, then the timer update
            ' with the same byte count.
            du.AddSamples(bytes, bytes.Length)
            Dim out(Block - 1) As Single
            ' GetOutput must fill the whole block every time, even during builds, dumps and exits.
            Assert.Equal(Block, du.GetOutput().Read(out, 0, Block))
            du.AsioTimerUpdate(bytes.Length)
            outs.Add(out)
            If paced Then
                ' Waits until b times 10 ms have passed since the start, so wall-clock time keeps
                ' pace with the audio fed in.
                While sw.ElapsedMilliseconds < b * 10
                    Thread.Sleep(1)
                End While
            End If
            ' The condition is checked after the block is pumped, so the block that satisfies it
            ' is included in the result.
            If until IsNot Nothing AndAlso until() Then Exit For
        Next
        Return outs
    End Function

    ''' <summary>The delay the output shows now, from the last sample's marker, in ms.</summary>
    Private Function MeasuredDelay(outs As List(Of Single())) As Integer
        ' Uses the last sample of the last output block. Assert.NotEqual fails the test if that
        ' sample is silence, fill or tone.
        Dim idx As Integer = MarkerIndex(outs.Last()(Block - 1))
        Assert.NotEqual(-1, idx)
        ' Takes the newest input block minus the block now heard, mod 400, times 10 ms. For
        ' example, if the last input was 249 and the output plays 149, the result is (249 - 149 +
        ' 400) mod 400 = 100 blocks, or 1000 ms. The result wraps beyond 3990 ms.
        Return ((((inputIndex - 1) Mod 400) - idx + 400) Mod 400) * 10
    End Function

    ''' <summary>The input blocks the output played, leaving out the censor tone's blocks.</summary>
    Private Shared Function Heard(outs As IEnumerable(Of Single())) As HashSet(Of Integer)
        ' Blocks that are tone are dropped whole. Silence or fill samples add -1, which never
        ' matches a block index of 0 to 399.
        Return New HashSet(Of Integer)(outs.Where(Function(o) Not IsTone(o)).SelectMany(Function(o) o).Select(AddressOf MarkerIndex))
    End Function

    Private Shared Function IsTone(o As Single()) As Boolean
        ' A marker block spans about 0.002 at most and a constant file spans 0. The censor tone at
        ' amplitude 0.5 spans up to 1.0, so a spread above 0.5 marks a tone block.
        Return o.Max() - o.Min() > 0.5
    End Function

    ''' <summary>A 2 s WAV in fillfiles whose every sample is value.</summary>
    Private Shared Function ConstantWav(name As String, value As Single) As String
        Dim file As String = Path.Combine(TestHost.Folder, "fillfiles", name)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Using w As New WaveFileWriter(file, WaveFormat.CreateIeeeFloatWaveFormat(48000, 2))
            ' 96000 frames of two channels make 2 s. Schedules refer to this file by name only, so
            ' it must sit in the fillfiles folder.
            w.WriteSamples(Enumerable.Repeat(value, 96000 * 2).ToArray(), 0, 96000 * 2)
        End Using
        Return file
    End Function

    ''' <summary>Today's bit in the schedules' day mask, Monday = 1 to Sunday = 64.</summary>
    Private Shared ReadOnly Today As Integer = {64, 1, 2, 4, 8, 16, 32}(Date.Now.DayOfWeek)

    Private Sub BuildToSize(du As DelayUnit)
        du.BuildDelay()
        Assert.Equal(DelayState.State.BUILDING, du.DelayStatus)
        ' Allows at most a tenth of the delay plus 50 blocks; for example, 1000 ms allows 150
        ' blocks. The pump stops as soon as the unit reports IN_DELAY.
        Pump(du, du.DelaySize \ 10 + 50, until:=Function() du.DelayStatus = DelayState.State.IN_DELAY)
        Assert.Equal(DelayState.State.IN_DELAY, du.DelayStatus)
    End Sub

    <Fact>
    Public Sub BuildInsertPlaysTheFillFileUntilTheDelayIsBuilt()
        Dim fillFile As String = ConstantWav("control-fill.wav", -0.5F)
        Dim du As DelayUnit = NewUnit(1000)
        du.BuildMode.FillDelayFillAudio = True
        ' Today's schedule is heard, not the default nor the other days' schedule before it
        du._defaultfillfile = "none.wav"
        ' This mask leaves out today's bit, so only the "today" entry can match.
        du.FillSchedule.Add(New FillSchedule("other days", "none.wav", 127 - Today, "00:00", "23:59:59"))
        du.FillSchedule.Add(New FillSchedule("today", "control-fill.wav", Today, "00:00", "23:59:59"))
        ' Before the build, the output trails the input by at most one block.
        Assert.True(MeasuredDelay(Pump(du, 20)) <= 10)
        Dim ember As New List(Of String), web As New List(Of String)
        ' The handlers are attached after the warm-up, so they record only the build's events.
        AddHandler du.UpdateEmber, Sub(unit, control, value) ember.Add(CType(control, AxiaStatus.Status).ToString & "=" & value.ToString)
        AddHandler du.BroadcastMessage, Sub(m) web.Add(m)

        du.BuildDelay()
        Assert.Equal(DelayState.State.BUILDING, du.DelayStatus)
        Assert.False(du.DelaySafe)
        Dim during As List(Of Single()) = Pump(du, 60)
        ' The first block after BuildDelay is skipped; every later block must play the fill file's
        ' -0.5.
        Assert.All(during.Skip(1).SelectMany(Function(o) o), Sub(v) Assert.InRange(v, -0.51F, -0.49F))
        Pump(du, 100, until:=Function() du.DelayStatus = DelayState.State.IN_DELAY)

        Assert.Equal(DelayState.State.IN_DELAY, du.DelayStatus)
        Assert.True(du.DelaySafe)
        ' totalSamples is compared here in the same milliseconds as DelaySize.
        Assert.InRange(du.totalSamples, 1000, 1030)
        Assert.InRange(MeasuredDelay(Pump(du, 20)), 990, 1030)
        ' Each state change reaches the status outputs and the web, in order.
        Dim until As Date = Date.Now.AddSeconds(3)
        ' Web messages may arrive on another thread, so the test waits up to 3 s for both of them.
        While web.Count < 2 AndAlso Date.Now < until
            Thread.Sleep(20)
        End While
        Assert.True(ember.IndexOf("build=True") < ember.IndexOf("build=False"))
        Assert.True(ember.IndexOf("build=False") < ember.IndexOf("indelay=True"))
        Assert.Contains("delayfull=True", ember)
        Assert.Equal(2, web.Count)
        Assert.Contains("building", web(0))
        Assert.Contains("in_delay", web(1))
        File.Delete(fillFile)
    End Sub

    <Fact>
    Public Sub ExitByCompressAndByRolloutEndsIdleWithNoDelay()
        Dim du As DelayUnit = NewUnit(1000)
        BuildToSize(du)
        du.ExitMode.ExitMode = ExitModeType.DELAYEXITMODE.COMPRESS
        du.ExitDelay(-1)
        Assert.Equal(DelayState.State.EXITING, du.DelayStatus)
        ' Compress plays at 1.5 speed, so each 10 ms block removes 5 ms of delay, and 1000 ms
        ' takes about 200 blocks.
        Assert.Equal(1.5, du.PingPongDelayBuffer.PlayBackSpeed)
        Dim outs = Pump(du, 300, until:=Function() du.DelayStatus = DelayState.State.IDLE)
        Assert.Equal(DelayState.State.IDLE, du.DelayStatus)
        Assert.InRange(outs.Count, 180, 220) ' 1000 ms gone at 0.5 ms a ms
        Assert.InRange(du.totalSamples, 0, 1)
        Assert.True(MeasuredDelay(Pump(du, 10)) <= 10)

        BuildToSize(du)
        du.ExitMode.ExitMode = ExitModeType.DELAYEXITMODE.ROLLOUT
        ' The first block fed during the rollout.
        Dim liveFrom As Integer = inputIndex
        du.ExitDelay(-1)
        outs = Pump(du, 200, until:=Function() du.DelayStatus = DelayState.State.IDLE)
        Assert.Equal(DelayState.State.IDLE, du.DelayStatus)
        Assert.InRange(outs.Count, 95, 110) ' the delay plays out at normal speed
        ' What came in during the rollout, up to the overlap, never airs.
        Assert.Empty(Heard(outs).Intersect(Enumerable.Range(liveFrom + 2, 85).Select(Function(i) i Mod 400)))
        Assert.True(MeasuredDelay(Pump(du, 10)) <= 10)
        Assert.InRange(du.totalSamples, 0, 10)
    End Sub

    <Fact>
    Public Sub DumpDropsTheNewestAudioOrCoversItInCensorMode()
        Dim du As DelayUnit = NewUnit(1000)
        ' Makes the unit rebuild after a dump, which is why it is BUILDING right after DumpDelay.
        du.BuildAfterDumpNode.BuildAfterDumpMode = BuildAfterDumpType.BUILDAFTERDUMP.BUILDAFTERDUMP
        BuildToSize(du)
        Pump(du, 20)
        ' The newest 30 blocks are 300 ms, the dump size.
        Dim dumped = Enumerable.Range(inputIndex - 30, 30).Select(Function(i) i Mod 400).ToList()
        du.DumpDelay(False)
        Assert.InRange(du.totalSamples, 690, 720)
        Assert.True(du.dumptrigger)
        Assert.Equal(DelayState.State.BUILDING, du.DelayStatus)
        Dim outs = Pump(du, 150)
        Assert.Empty(Heard(outs).Intersect(dumped))
        ' The block just before the dumped ones, wrapped mod 400, must still be heard.
        Assert.Contains((dumped(0) + 399) Mod 400, Heard(outs))
        Assert.Equal(DelayState.State.IN_DELAY, du.DelayStatus)
        Assert.InRange(du.totalSamples, 1000, 1030)

        du.DumpMode.DumpMode = DumpModeType.DELAYDUMPMODE.CENSOR
        Dim censorFile As String = ConstantWav("control-censor.wav", -0.25F)
        du.DefaultCensorFile = "none.wav"
        du.CensorSchedule.Add(New CensorSchedule("today", "control-censor.wav", Today, "00:00", "23:59:59"))
        dumped = Enumerable.Range(inputIndex - 30, 30).Select(Function(i) i Mod 400).ToList()
        ' In censor mode, the delay keeps its size and the state stays IN_DELAY.
        du.DumpDelay(False)
        Assert.InRange(du.totalSamples, 990, 1030)
        Assert.Equal(DelayState.State.IN_DELAY, du.DelayStatus)
        outs = Pump(du, 120)
        Assert.Empty(Heard(outs).Intersect(dumped))
        ' the scheduled censor file covers the dumped blocks
        Assert.InRange(outs.Skip(65).Take(40).Count(Function(o) o.All(Function(v) Math.Abs(v + 0.25F) < 0.001F)), 29, 31)
        File.Delete(censorFile)
    End Sub

    <Fact>
    Public Sub CensorTonesTheHeldAudioWhenItReachesTheOutput()
        Dim du As DelayUnit = NewUnit(500)
        BuildToSize(du)
        ' Paced, so the censor works against real time as well as audio.
        Dim outs = Pump(du, 10, paced:=True)
        ' The first block fed while censor is on.
        Dim pressed As Integer = inputIndex
        du.Censor = True
        outs.AddRange(Pump(du, 30, paced:=True))
        Dim released As Integer = inputIndex
        du.Censor = False
        Assert.False(du.PingPongDelayBuffer.Censor) ' the held audio has not aired yet
        outs.AddRange(Pump(du, 90, paced:=True))

        Dim heardNow = Heard(outs)
        ' Three blocks at each edge are left out for timing slack around the press and the
        ' release.
        Assert.Empty(heardNow.Intersect(Enumerable.Range(pressed + 3, released - pressed - 6).Select(Function(i) i Mod 400)))
        Assert.Contains((pressed - 5) Mod 400, heardNow)
        Assert.Contains((released + 5) Mod 400, heardNow)
        ' Censor was held for 30 blocks, so about that many tone blocks should air.
        Assert.InRange(outs.Where(AddressOf IsTone).Count(), 26, 34)
        Assert.False(du.Censor)
    End Sub

    <Fact>
    Public Sub CoughKeepsTheInputOutWhileHeldAndRebuildsOnRelease()
        Dim du As DelayUnit = NewUnit(500)
        BuildToSize(du)
        Dim outs = Pump(du, 10)
        Dim coughFrom As Integer = inputIndex
        du.Cough = True
        outs.AddRange(Pump(du, 20))
        ' Twenty blocks of cough take about 200 ms out of the 500 ms delay, because the output
        ' keeps draining while no input is taken.
        Assert.InRange(du.totalSamples, 290, 320)
        Dim coughTo As Integer = inputIndex
        du.Cough = False
        ' Releasing cough starts a rebuild.
        Assert.Equal(DelayState.State.BUILDING, du.DelayStatus)
        outs.AddRange(Pump(du, 150))
        Assert.Empty(Heard(outs).Intersect(Enumerable.Range(coughFrom, coughTo - coughFrom).Select(Function(i) i Mod 400)))
        ' The first block after release is heard.
        Assert.Contains(coughTo Mod 400, Heard(outs))
        Assert.Equal(DelayState.State.IN_DELAY, du.DelayStatus)
        Assert.InRange(du.totalSamples, 500, 530)
    End Sub

    <Fact>
    Public Sub DumpWritesTwoMp3sAndMailsThemToTheUnitsGroup()
        ' The mail tests' sink certificate, trusted for the time of this test.
        Dim mt As New MailTests()
        Dim sink As New SmtpSink(mt.cert, False)
        Dim memory As New Appender.MemoryAppender
        ' Log events are caught in memory for the unknown-group check; ResetConfiguration in
        ' Finally undoes this.
        Config.BasicConfigurator.Configure(memory)
        Dim dir As String = Path.Combine(TestHost.Folder, "control-dumps")
        ' Leftover files would spoil the file counts, so the folder is cleared first.
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
        Try
            Dim group As New EmailGroup("Engineers", "g1")
            group.Add("eng@localhost")
            ' With these two flags, this recipient gets only the on-air file, as asserted below.
            group.Add("post-only@localhost", False, True)
            Dim emails As New EmailSettings With {.emailGroups = New List(Of EmailGroup) From {group},
                .Server = New EmailServerSettings With {.server = "localhost", .port = sink.Port.ToString, .mailfrom = "bds@localhost", .sendAudio = True}}
            Dim du As DelayUnit = NewUnit(1000, emails)
            du.EmailGroup = "g1"
            du.DumpWriteWaitTime = 300
            du._WaveWriterLocation = dir
            BuildToSize(du)
            Pump(du, 30)
            du.DumpDelay(False)
            ' Forty more blocks give the on-air file audio after the dump.
            Pump(du, 40)

            Dim until As Date = Date.Now.AddSeconds(20)
            ' The test waits up to 20 s for one message per recipient.
            While sink.Messages.Count < 2 AndAlso Date.Now < until
                Thread.Sleep(100)
            End While
            Dim files As String() = Directory.GetFiles(dir, "*.mp3")
            Assert.Equal(2, files.Length)
            Dim dumpedSamples As Integer = DecodedSamples(files.Single(Function(f) f.EndsWith("_Dumped.mp3")))
            ' 300 ms, plus LAME's delay and padding and its first frame, kept for a tag that is not written
            Assert.InRange(dumpedSamples, 14400 - 1200, 14400 + 3500)
            Assert.True(DecodedSamples(files.Single(Function(f) f.EndsWith("_OnAir.mp3"))) > 14400)
            ' Single fails unless exactly one message goes to this address with exactly one
            ' recipient.
            Dim both As MimeMessage = sink.Messages.Single(Function(m) m.To.Mailboxes.Single().Address = "eng@localhost")
            Assert.Equal({"DumpedAudio.mp3", "OnAirAudio.mp3"}, both.Attachments.Select(Function(a) a.ContentDisposition.FileName).ToArray())
            Dim postOnly As MimeMessage = sink.Messages.Single(Function(m) m.To.Mailboxes.Single().Address = "post-only@localhost")
            Assert.Equal({"OnAirAudio.mp3"}, postOnly.Attachments.Select(Function(a) a.ContentDisposition.FileName).ToArray())

            ' A unit whose group is unknown writes the files, sends nothing and says why.
            Dim other As DelayUnit = NewUnit(1000, emails)
            other.EmailGroup = "no-such-group"
            other.DumpWriteWaitTime = 0
            other._WaveWriterLocation = dir
            BuildToSize(other)
            other.DumpDelay(False)
            until = Date.Now.AddSeconds(10)
            ' Waits until the second unit's two files exist, then 500 ms more, so that any mail it
            ' sent would show in the count.
            While Directory.GetFiles(dir, "*.mp3").Length < 4 AndAlso Date.Now < until
                Thread.Sleep(100)
            End While
            Thread.Sleep(500)
            Assert.Equal(4, Directory.GetFiles(dir, "*.mp3").Length)
            Assert.Equal(2, sink.Messages.Count)
            Assert.Contains(memory.GetEvents(), Function(e) e.RenderedMessage.Contains("email group") AndAlso e.RenderedMessage.Contains("unknown"))
        Finally
            LogManager.ResetConfiguration()
            If Directory.Exists(dir) Then Directory.Delete(dir, True)
            sink.Dispose()
            mt.Dispose()
        End Try
    End Sub

    ''' <summary>Decodes an MP3 file with LAME's decoder; returns the samples per channel.</summary>
    Private Shared Function DecodedSamples(file As String) As Integer
        Dim data As Byte() = System.IO.File.ReadAllBytes(file)
        Dim hip As IntPtr = hip_decode_init()
        Dim left(200000) As Short, right(200000) As Short
        Dim total As Integer = 0
        ' Feeds the file in 512-byte chunks and sums the per-channel sample counts each call
        ' returns; a negative return fails the test.
        For pos As Integer = 0 To data.Length - 1 Step 512
            Dim chunk As Byte() = data.Skip(pos).Take(512).ToArray()
            Dim n As Integer = hip_decode(hip, chunk, New UIntPtr(CUInt(chunk.Length)), left, right)
            Assert.True(n >= 0, "not an MP3: " & file)
            total += n
        Next
        hip_decode_exit(hip)
        Return total
    End Function

End Class
