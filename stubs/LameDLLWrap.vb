' Stand-in for the LAME MP3 encoder wrapper: hands on to Debian's libmp3lame (libmp3lame.so.0, package libmp3lame0) through DllImport, so the MP3s are real.
' Members:
'   LameDLLWrap.LAMEPreset (Enum): only the type is named by the service; STANDARD (1001) as lame.h numbers it.
'   LameDLLWrap.LibMp3Lame (IDisposable): New(); properties InputSampleRate, NumChannels, BitRate As Integer (each set is
'     passed to LAME at once); SetPreset(preset As LAMEPreset) As Integer; InitParams() As Integer (LAME's result, 0 = ok);
'     Write(samples As Short(), nSamples As Integer, output As Byte(), outputSize As Integer, mono As Boolean) As Integer
'       (nSamples = 16-bit values; interleaved by NumChannels, or one channel copied to both when mono or NumChannels = 1;
'       returns MP3 bytes written to output, negative on a LAME error);
'     Write(samples As Single(), nSamples As Integer, output As Byte(), outputSize As Integer, mono As Boolean) As Integer
'       (the same for IEEE float samples, -1..1);
'     Flush(output As Byte(), outputSize As Integer) As Integer (the last frames); Dispose() (lame_close).
'   LameDLLWrap.LameMP3FileWriter (a write-only Stream): New(outFileName As String, format As WaveFormat, bitRate As Integer)
'     (CBR kbit/s). format: 16-bit PCM or 32-bit IEEE float, 1 or 2 channels.
'     Write(buffer As Byte(), offset As Integer, count As Integer) encodes at once (a partial frame waits);
'     Flush() flushes the file; Dispose()/Close() encode the last frames and close the file.
'     ReadOnly WaveFormat; Length/Position = MP3 bytes written so far.
Imports System.IO
Imports System.Runtime.InteropServices
Imports NAudio.Wave

Namespace LameDLLWrap

    Public Enum LAMEPreset As Integer
        STANDARD = 1001
    End Enum

    Friend Module NativeLame
        Private Const LameLib As String = "libmp3lame.so.0"
        <DllImport(LameLib)> Friend Function lame_init() As IntPtr
        End Function
        <DllImport(LameLib)> Friend Function lame_close(gfp As IntPtr) As Integer
        End Function
        <DllImport(LameLib)> Friend Function lame_set_in_samplerate(gfp As IntPtr, value As Integer) As Integer
        End Function
        <DllImport(LameLib)> Friend Function lame_set_num_channels(gfp As IntPtr, value As Integer) As Integer
        End Function
        <DllImport(LameLib)> Friend Function lame_set_brate(gfp As IntPtr, value As Integer) As Integer
        End Function
        <DllImport(LameLib)> Friend Function lame_set_preset(gfp As IntPtr, value As Integer) As Integer
        End Function
        <DllImport(LameLib)> Friend Function lame_init_params(gfp As IntPtr) As Integer
        End Function
        <DllImport(LameLib)> Friend Function lame_encode_buffer(gfp As IntPtr, left As IntPtr, right As IntPtr, nsamples As Integer, mp3buf As Byte(), mp3buf_size As Integer) As Integer
        End Function
        <DllImport(LameLib)> Friend Function lame_encode_buffer_interleaved(gfp As IntPtr, pcm As IntPtr, nsamples As Integer, mp3buf As Byte(), mp3buf_size As Integer) As Integer
        End Function
        <DllImport(LameLib)> Friend Function lame_encode_buffer_ieee_float(gfp As IntPtr, left As IntPtr, right As IntPtr, nsamples As Integer, mp3buf As Byte(), mp3buf_size As Integer) As Integer
        End Function
        <DllImport(LameLib)> Friend Function lame_encode_buffer_interleaved_ieee_float(gfp As IntPtr, pcm As IntPtr, nsamples As Integer, mp3buf As Byte(), mp3buf_size As Integer) As Integer
        End Function
        <DllImport(LameLib)> Friend Function lame_encode_flush(gfp As IntPtr, mp3buf As Byte(), size As Integer) As Integer
        End Function
    End Module

    Public Class LibMp3Lame
        Implements IDisposable

        Private _context As IntPtr
        Private _inputSampleRate As Integer
        Private _numChannels As Integer = 2
        Private _bitRate As Integer

        Public Sub New()
            _context = lame_init()
            If _context = IntPtr.Zero Then Throw New InvalidOperationException("lame_init failed")
        End Sub

        Public Property InputSampleRate As Integer
            Get
                Return _inputSampleRate
            End Get
            Set(value As Integer)
                _inputSampleRate = value
                lame_set_in_samplerate(_context, value)
            End Set
        End Property

        Public Property NumChannels As Integer
            Get
                Return _numChannels
            End Get
            Set(value As Integer)
                _numChannels = value
                lame_set_num_channels(_context, value)
            End Set
        End Property

        Public Property BitRate As Integer
            Get
                Return _bitRate
            End Get
            Set(value As Integer)
                _bitRate = value
                lame_set_brate(_context, value)
            End Set
        End Property

        Public Function SetPreset(preset As LAMEPreset) As Integer
            Return lame_set_preset(_context, CInt(preset))
        End Function

        Public Function InitParams() As Integer
            Return lame_init_params(_context)
        End Function

        Public Function Write(samples As Short(), nSamples As Integer, output As Byte(), outputSize As Integer, mono As Boolean) As Integer
            Return Encode(samples, nSamples, output, outputSize, mono, False)
        End Function

        Public Function Write(samples As Single(), nSamples As Integer, output As Byte(), outputSize As Integer, mono As Boolean) As Integer
            Return Encode(samples, nSamples, output, outputSize, mono, True)
        End Function

        ' The array is pinned and handed on as a pointer, so an array seen through another element type is passed as it lies.
        Private Function Encode(samples As Object, nSamples As Integer, output As Byte(), outputSize As Integer, mono As Boolean, ieee As Boolean) As Integer
            Dim handle As GCHandle = GCHandle.Alloc(samples, GCHandleType.Pinned)
            Try
                Dim p As IntPtr = handle.AddrOfPinnedObject()
                If mono OrElse _numChannels = 1 Then
                    If ieee Then Return lame_encode_buffer_ieee_float(_context, p, p, nSamples, output, outputSize)
                    Return lame_encode_buffer(_context, p, p, nSamples, output, outputSize)
                End If
                If ieee Then Return lame_encode_buffer_interleaved_ieee_float(_context, p, nSamples \ _numChannels, output, outputSize)
                Return lame_encode_buffer_interleaved(_context, p, nSamples \ _numChannels, output, outputSize)
            Finally
                handle.Free()
            End Try
        End Function

        Public Function Flush(output As Byte(), outputSize As Integer) As Integer
            Return lame_encode_flush(_context, output, outputSize)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _context <> IntPtr.Zero Then
                lame_close(_context)
                _context = IntPtr.Zero
            End If
        End Sub
    End Class

    Public Class LameMP3FileWriter
        Inherits Stream

        Private _lame As LibMp3Lame
        Private _out As Stream
        Private ReadOnly _format As WaveFormat
        Private _pending As Byte() = New Byte(-1) {}
        Private _mp3 As Byte() = New Byte(-1) {}
        Private _written As Long

        Public Sub New(outFileName As String, format As WaveFormat, bitRate As Integer)
            _out = File.Create(outFileName)
            Try
                If format Is Nothing Then Throw New ArgumentNullException("format")
                If format.Channels < 1 OrElse format.Channels > 2 Then Throw New ArgumentException("Unsupported number of channels " & format.Channels, "format")
                If Not ((format.Encoding = WaveFormatEncoding.Pcm AndAlso format.BitsPerSample = 16) OrElse
                        (format.Encoding = WaveFormatEncoding.IeeeFloat AndAlso format.BitsPerSample = 32)) Then
                    Throw New ArgumentException("Unsupported format " & format.ToString(), "format")
                End If
                _format = format
                _lame = New LibMp3Lame()
                _lame.InputSampleRate = format.SampleRate
                _lame.NumChannels = format.Channels
                _lame.BitRate = bitRate
                If _lame.InitParams() < 0 Then Throw New ArgumentException("LAME refused these settings", "format")
            Catch
                If _lame IsNot Nothing Then _lame.Dispose()
                _out.Dispose()
                Throw
            End Try
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat
            Get
                Return _format
            End Get
        End Property

        Public Overrides Sub Write(buffer As Byte(), offset As Integer, count As Integer)
            If _lame Is Nothing Then Throw New ObjectDisposedException("LameMP3FileWriter")
            Dim data(_pending.Length + count - 1) As Byte
            System.Buffer.BlockCopy(_pending, 0, data, 0, _pending.Length)
            System.Buffer.BlockCopy(buffer, offset, data, _pending.Length, count)
            Dim usable As Integer = data.Length - data.Length Mod _format.BlockAlign
            _pending = New Byte(data.Length - usable - 1) {}
            System.Buffer.BlockCopy(data, usable, _pending, 0, _pending.Length)
            If usable = 0 Then Return
            Dim frames As Integer = usable \ _format.BlockAlign
            EnsureMp3Buffer(frames)
            Dim ret As Integer
            If _format.Encoding = WaveFormatEncoding.IeeeFloat Then
                Dim samples(usable \ 4 - 1) As Single
                System.Buffer.BlockCopy(data, 0, samples, 0, usable)
                ret = _lame.Write(samples, samples.Length, _mp3, _mp3.Length, False)
            Else
                Dim samples(usable \ 2 - 1) As Short
                System.Buffer.BlockCopy(data, 0, samples, 0, usable)
                ret = _lame.Write(samples, samples.Length, _mp3, _mp3.Length, False)
            End If
            If ret < 0 Then Throw New IOException("LAME encode error " & ret)
            WriteOut(ret)
        End Sub

        Private Sub EnsureMp3Buffer(frames As Integer)
            Dim size As Integer = CInt(frames * 1.25 + 7200)
            If _mp3.Length < size Then _mp3 = New Byte(size - 1) {}
        End Sub

        Private Sub WriteOut(count As Integer)
            If count > 0 Then
                _out.Write(_mp3, 0, count)
                _written += count
            End If
        End Sub

        Public Overrides Sub Flush()
            If _out IsNot Nothing Then _out.Flush()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If _lame IsNot Nothing Then
                Try
                    EnsureMp3Buffer(0)
                    WriteOut(_lame.Flush(_mp3, _mp3.Length))
                Finally
                    _lame.Dispose()
                    _lame = Nothing
                    _out.Dispose()
                End Try
            End If
            MyBase.Dispose(disposing)
        End Sub

        Public Overrides ReadOnly Property CanRead As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return _lame IsNot Nothing
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Return _written
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return _written
            End Get
            Set(value As Long)
                Throw New NotSupportedException()
            End Set
        End Property

        Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
            Throw New NotSupportedException()
        End Function

        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function

        Public Overrides Sub SetLength(value As Long)
            Throw New NotSupportedException()
        End Sub
    End Class

End Namespace
