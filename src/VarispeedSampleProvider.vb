Imports NAudio.Wave

''' <summary>
''' Plays its source at PlaybackRate. Rate 0 gives silence and leaves the source unread, rate 1
''' passes the source through, any other rate resamples it by linear interpolation (the pitch
''' moves with the speed). Read always returns the full count. The frames read from the source
''' and not yet played are reported by unprocessedSamples and GetLatency.
''' </summary>
Public Class VarispeedSampleProvider
    Implements ISampleProvider, IDisposable

    Private ReadOnly source As ISampleProvider
    Private ReadOnly channels As Integer
    Private ReadOnly lockObject As New Object
    Private _rate As Double = 1.0
    Private _latency As Boolean
    Public readDurationMilliseconds As Integer
    Public soundTouchProfile As SoundTouchProfile
    Public name As String
    ' Frames read from the source and not yet played; position is the fractional play point in them.
    Private held As Single() = New Single(-1) {}
    Private heldFrames As Integer
    Private position As Double

    Public Sub New(sourceProvider As ISampleProvider, readDurationMilliseconds As Integer, soundTouchProfile As SoundTouchProfile, Optional name As String = "", Optional lowLatency As Boolean = False)
        source = sourceProvider
        channels = sourceProvider.WaveFormat.Channels
        Me.readDurationMilliseconds = readDurationMilliseconds
        Me.soundTouchProfile = soundTouchProfile
        Me.name = name
        _latency = lowLatency
    End Sub

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return source.WaveFormat
        End Get
    End Property

    Public Property PlaybackRate As Double
        Get
            Return _rate
        End Get
        Set(value As Double)
            _rate = Math.Max(0, value)
        End Set
    End Property

    Public Property Latency As Boolean
        Get
            Return _latency
        End Get
        Set(value As Boolean)
            _latency = value
        End Set
    End Property

    ''' <summary>Frames already produced and waiting to be read: none, every Read produces what it returns.</summary>
    Public ReadOnly Property processedSamples As Integer
        Get
            Return 0
        End Get
    End Property

    ''' <summary>Frames taken from the source and not yet played.</summary>
    Public ReadOnly Property unprocessedSamples As Integer
        Get
            SyncLock lockObject
                Return Math.Max(0, heldFrames - CInt(Math.Floor(position)))
            End SyncLock
        End Get
    End Property

    Public Function GetLatency() As Integer
        Return unprocessedSamples
    End Function

    Public Sub Clear()
        SyncLock lockObject
            heldFrames = 0
            position = 0
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Clear()
    End Sub

    Public Function Read(buffer As Single(), offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
        SyncLock lockObject
            Dim rate As Double = _rate
            Dim frames As Integer = count \ channels
            If rate = 0 Then
                Array.Clear(buffer, offset, count)
                Return count
            End If
            Dim outFrame As Integer = 0
            If rate = 1.0 Then
                ' Frames still held from another rate play first, then the source directly.
                Dim start As Integer = CInt(Math.Floor(position))
                Dim fromHeld As Integer = Math.Min(frames, Math.Max(0, heldFrames - start))
                If fromHeld > 0 Then
                    Array.Copy(held, start * channels, buffer, offset, fromHeld * channels)
                    position = start + fromHeld
                    Compact()
                End If
                outFrame = fromHeld
                If frames > outFrame Then
                    Dim n As Integer = ReadSource(buffer, offset + outFrame * channels, (frames - outFrame) * channels)
                    If n < (frames - outFrame) * channels Then
                        Array.Clear(buffer, offset + outFrame * channels + n, (frames - outFrame) * channels - n)
                    End If
                End If
            Else
                ' Frames needed: the last output frame interpolates between floor(p) and floor(p)+1.
                Dim lastPos As Double = position + (frames - 1) * rate
                Dim needed As Integer = CInt(Math.Floor(lastPos)) + 2
                If needed > heldFrames Then
                    Dim more As Integer = needed - heldFrames
                    If held.Length < needed * channels Then
                        Array.Resize(held, needed * channels)
                    End If
                    Dim n As Integer = ReadSource(held, heldFrames * channels, more * channels)
                    If n < more * channels Then
                        Array.Clear(held, heldFrames * channels + n, more * channels - n)
                    End If
                    heldFrames = needed
                End If
                For f As Integer = 0 To frames - 1
                    Dim i As Integer = CInt(Math.Floor(position))
                    Dim frac As Single = CSng(position - i)
                    For c As Integer = 0 To channels - 1
                        Dim a As Single = held(i * channels + c)
                        Dim b As Single = held((i + 1) * channels + c)
                        buffer(offset + f * channels + c) = a + (b - a) * frac
                    Next
                    position += rate
                Next
                Compact()
            End If
            ' A count that is not a whole number of frames gets silence in the remainder.
            If frames * channels < count Then
                Array.Clear(buffer, offset + frames * channels, count - frames * channels)
            End If
            Return count
        End SyncLock
    End Function

    Private Function ReadSource(buffer As Single(), offset As Integer, count As Integer) As Integer
        Dim total As Integer = 0
        While total < count
            Dim n As Integer = source.Read(buffer, offset + total, count - total)
            If n <= 0 Then Exit While
            total += n
        End While
        Return total
    End Function

    ''' <summary>Drops the held frames that are already played.</summary>
    Private Sub Compact()
        Dim played As Integer = Math.Min(CInt(Math.Floor(position)), heldFrames)
        If played > 0 Then
            Array.Copy(held, played * channels, held, 0, (heldFrames - played) * channels)
            heldFrames -= played
            position -= played
        End If
    End Sub
End Class
