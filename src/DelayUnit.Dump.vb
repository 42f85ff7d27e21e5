Imports NAudio.Wave
Imports LameDLLWrap

''' <summary>
''' Dump recordings: the unit keeps its recent pre-delay input and on-air output, and after a dump,
''' once DumpWriteWaitTime has passed, writes the dumped audio and the on-air audio around the dump
''' as MP3 files under WaveWriterLocation and mails them to the unit's EmailGroup.
''' </summary>
Partial Public Class DelayUnit

    ''' <summary>
    ''' Runs for every input block once it is in the delay buffer: keeps it for dump recordings
    ''' and lets the build and exit controls look at the buffer.
    ''' </summary>
    Private Sub InputAdded(ByVal data As Byte(), ByVal count As Integer)
        If _preBufferWaveWriter Is Nothing Then _preBufferWaveWriter = New CircularAudioBuffer(PingPongDelayBuffer.WaveFormat, RecordLengthMS())
        _preBufferWaveWriter.Write(data, 0, count)
        UpdateDelayControl(count)
    End Sub

    ''' <summary>
    ''' The on-air audio passes through here on its way out and is kept for dump recordings.
    ''' </summary>
    Private Function OnAirTap(ByVal source As ISampleProvider) As ISampleProvider
        _postBufferWaveWriter = New CircularAudioBuffer(source.WaveFormat, RecordLengthMS())
        Return New RecordingSampleProvider(source, _postBufferWaveWriter)
    End Function

    ''' <summary>
    ''' Long enough for the whole delay plus the wait before writing.
    ''' </summary>
    Private Function RecordLengthMS() As Integer
        Return DelaySize + 10000 + Math.Max(DumpWriteWaitTime, 0)
    End Function

    ''' <summary>
    ''' Marks where the dumped audio (the newest dumpms of input) and the on-air audio stand now, and
    ''' queues the writing for DumpWriteWaitTime later.
    ''' </summary>
    Private Sub RecordDump(ByVal all As Boolean, ByVal dumpms As Integer)
        If _preBufferWaveWriter Is Nothing OrElse _postBufferWaveWriter Is Nothing Then Exit Sub
        Dim bytes As Long = CLng(dumpms) * _preBufferWaveWriter.WaveFormat.AverageBytesPerSecond \ 1000
        Dim preEnd As Long = _preBufferWaveWriter.TotalBytes
        Dim postStart As Long = _postBufferWaveWriter.TotalBytes - bytes
        Dim at As DateTime = DateTime.Now
        Dim wait As Integer = DumpWriteWaitTime
        dumpwriter.QueueWork(Sub() WriteDumpFiles(at, wait, all, preEnd - bytes, preEnd, postStart))
    End Sub

    Private Sub WriteDumpFiles(ByVal at As DateTime, ByVal wait As Integer, ByVal all As Boolean, ByVal preStart As Long, ByVal preEnd As Long, ByVal postStart As Long)
        Dim remaining As Double = (at.AddMilliseconds(wait) - DateTime.Now).TotalMilliseconds
        If remaining > 0 Then Thread.Sleep(CInt(remaining))
        Dim folder As String = _WaveWriterLocation
        If String.IsNullOrEmpty(folder) Then folder = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DumpFiles")
        IO.Directory.CreateDirectory(folder)
        Dim name As String = "DelayUnit_" & playerid & "_" & at.ToString("yyyyMMdd_HHmmss_fff")
        Dim dumpPath As String = IO.Path.Combine(folder, name & "_Dumped.mp3")
        Dim onairPath As String = IO.Path.Combine(folder, name & "_OnAir.mp3")

        _predelaywavewriter = New LameMP3FileWriter(dumpPath, _preBufferWaveWriter.WaveFormat, 128)
        Dim pre As Byte() = _preBufferWaveWriter.GetRange(preStart, preEnd)
        _predelaywavewriter.Write(pre, 0, pre.Length)
        _predelaywavewriter.Dispose()
        _postdelaywavewriter = New LameMP3FileWriter(onairPath, _postBufferWaveWriter.WaveFormat, 128)
        Dim post As Byte() = _postBufferWaveWriter.GetRange(postStart, Long.MaxValue)
        _postdelaywavewriter.Write(post, 0, post.Length)
        _postdelaywavewriter.Dispose()
        logger.Info("DelayUnit_" & playerid & " dump audio written: " & dumpPath & " and " & onairPath)

        SendDumpMail(at, all, dumpPath, onairPath)
    End Sub

    ''' <summary>
    ''' With mail audio sending on, mails the recordings to the unit's EmailGroup: each address gets
    ''' the dumped audio if sendPre and the on-air audio if sendPost (one mail per combination).
    ''' </summary>
    Private Sub SendDumpMail(ByVal at As DateTime, ByVal all As Boolean, ByVal dumpPath As String, ByVal onairPath As String)
        Dim server As EmailServerSettings = If(EmailServerSettings Is Nothing, Nothing, EmailServerSettings.Server)
        If server Is Nothing OrElse Not server.sendAudio Then Exit Sub
        Dim group As EmailGroup = Nothing
        If Not EmailServerSettings.emailGroups Is Nothing AndAlso Not String.IsNullOrEmpty(_emailgroup) Then
            group = EmailServerSettings.emailGroups.Find(Function(g) g._guid = _emailgroup)
        End If
        If group Is Nothing Then
            logger.Info("DelayUnit_" & playerid & " dump audio not mailed: the unit's email group '" & _emailgroup & "' is unknown")
            Exit Sub
        End If
        Dim subject As String = DelayUnitName & " - " & If(all, "Dump All", "Dump") & " " & at.ToString("yyyy-MM-dd HH:mm:ss")
        Dim body As String = "<html><body><p>" & Net.WebUtility.HtmlEncode(DelayUnitName) & " (DelayUnit_" & playerid & ") " &
            If(all, "dumped all of its delay", "dumped " & DumpSize & " ms") & " at " & at.ToString("yyyy-MM-dd HH:mm:ss") & ".</p></body></html>"
        For Each pre As Boolean In {True, False}
            For Each post As Boolean In {True, False}
                Dim sendto As List(Of EmailAddress) = group.address.FindAll(Function(a) a.sendPre = pre AndAlso a.sendPost = post)
                If sendto.Count = 0 OrElse Not (pre OrElse post) Then Continue For
                Dim mail As New EmailMessagewithAttachment(server.server, server.port, sendto, server.mailfrom, body, subject, If(pre, dumpPath, ""), If(post, onairPath, "")) With {
                    .auth = server.auth, .username = server.user, .password = server.pass}
                smtpClient = New MailKit.Net.Smtp.SmtpClient
                Try
                    ' SSL on port 465, else STARTTLS when offered, as the service's other mails connect.
                    smtpClient.Connect(mail.server, CInt(mail.port), MailKit.Security.SecureSocketOptions.Auto)
                    If mail.auth Then smtpClient.Authenticate(mail.username, mail.password)
                    smtpClient.Send(mail.msg)
                    smtpClient.Disconnect(True)
                    logger.Info("DelayUnit_" & playerid & " dump audio mailed to " & String.Join(", ", sendto.Select(Function(a) a.address)))
                Catch ex As Exception
                    logger.Error("DelayUnit_" & playerid & " dump audio mail failed - " & ex.Message)
                End Try
                smtpClient.Dispose()
                mail.msg.Dispose()
            Next
        Next
    End Sub

    ''' <summary>
    ''' Passes a sample provider through and copies what it reads into a CircularAudioBuffer.
    ''' </summary>
    Private Class RecordingSampleProvider
        Implements ISampleProvider

        Private ReadOnly _source As ISampleProvider
        Private ReadOnly _store As CircularAudioBuffer

        Public Sub New(ByVal source As ISampleProvider, ByVal store As CircularAudioBuffer)
            _source = source
            _store = store
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
            Get
                Return _source.WaveFormat
            End Get
        End Property

        Public Function Read(ByVal buffer() As Single, ByVal offset As Integer, ByVal count As Integer) As Integer Implements ISampleProvider.Read
            Dim n As Integer = _source.Read(buffer, offset, count)
            _store.Write(buffer, offset, n)
            Return n
        End Function
    End Class

End Class
