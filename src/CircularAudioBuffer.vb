Imports NAudio.Wave

''' <summary>
''' A rolling store of the most recent audio of one point of the chain (pre-delay input or on-air
''' output). It keeps the last capacity bytes and counts every byte ever written, so a position
''' taken at an event can be read back later while it is still held.
''' </summary>
Public Class CircularAudioBuffer
    Private ReadOnly _buffer As Byte()
    Private _writePosition As Integer
    Private _totalBytes As Long
    Private ReadOnly _lock As New Object
    Public ReadOnly WaveFormat As WaveFormat

    Public Sub New(ByVal format As WaveFormat, ByVal lengthMS As Integer)
        WaveFormat = format
        Dim size As Integer = CInt(CLng(format.AverageBytesPerSecond) * lengthMS \ 1000)
        _buffer = New Byte(size - size Mod format.BlockAlign - 1) {}
    End Sub

    ''' <summary>
    ''' Bytes written since the buffer was made.
    ''' </summary>
    Public ReadOnly Property TotalBytes As Long
        Get
            SyncLock _lock
                Return _totalBytes
            End SyncLock
        End Get
    End Property

    Public Sub Write(ByVal data As Byte(), ByVal offset As Integer, ByVal count As Integer)
        SyncLock _lock
            ' Only the tail of a block longer than the buffer can be kept.
            If count > _buffer.Length Then
                offset += count - _buffer.Length
                _totalBytes += count - _buffer.Length
                count = _buffer.Length
            End If
            Dim first As Integer = Math.Min(count, _buffer.Length - _writePosition)
            Buffer.BlockCopy(data, offset, _buffer, _writePosition, first)
            Buffer.BlockCopy(data, offset + first, _buffer, 0, count - first)
            _writePosition = (_writePosition + count) Mod _buffer.Length
            _totalBytes += count
        End SyncLock
    End Sub

    Public Sub Write(ByVal samples As Single(), ByVal offset As Integer, ByVal count As Integer)
        Dim data(count * 4 - 1) As Byte
        Buffer.BlockCopy(samples, offset * 4, data, 0, count * 4)
        Write(data, 0, data.Length)
    End Sub

    ''' <summary>
    ''' The bytes written between the stream positions fromTotal and toTotal (as TotalBytes gave
    ''' them), oldest first. The part that is no longer held is left out.
    ''' </summary>
    Public Function GetRange(ByVal fromTotal As Long, ByVal toTotal As Long) As Byte()
        SyncLock _lock
            fromTotal = Math.Max(fromTotal, Math.Max(0, _totalBytes - _buffer.Length))
            toTotal = Math.Min(toTotal, _totalBytes)
            If toTotal <= fromTotal Then Return New Byte() {}
            fromTotal -= fromTotal Mod WaveFormat.BlockAlign
            Dim count As Integer = CInt(toTotal - fromTotal)
            Dim result(count - 1) As Byte
            Dim start As Integer = CInt((_writePosition - (_totalBytes - fromTotal)) Mod _buffer.Length)
            If start < 0 Then start += _buffer.Length
            Dim first As Integer = Math.Min(count, _buffer.Length - start)
            Buffer.BlockCopy(_buffer, start, result, 0, first)
            Buffer.BlockCopy(_buffer, 0, result, first, count - first)
            Return result
        End SyncLock
    End Function
End Class
