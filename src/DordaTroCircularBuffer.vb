''' <summary>
''' A byte ring used by DelayBuffer and DelayBuffer2. Write stores what fits and returns the
''' number of bytes stored; Read returns the oldest bytes first. AdvanceRead drops the oldest
''' bytes, AdvanceWrite drops the newest ones (the write position moves back).
''' </summary>
Public Class DordaTroCircularBuffer
    Private buffer As Byte()
    Private writePosition As Integer
    Private readPosition As Integer
    Private byteCount As Integer
    Private ReadOnly lockObject As New Object

    Public Sub New(size As Integer)
        buffer = New Byte(Math.Max(size, 0) - 1) {}
    End Sub

    Public Function Write(data As Byte(), offset As Integer, count As Integer) As Integer
        SyncLock lockObject
            Dim bytesWritten As Integer = 0
            If count > buffer.Length - byteCount Then
                count = buffer.Length - byteCount
            End If
            ' write to end
            Dim writeToEnd As Integer = Math.Min(buffer.Length - writePosition, count)
            Array.Copy(data, offset, buffer, writePosition, writeToEnd)
            writePosition += writeToEnd
            writePosition = writePosition Mod Math.Max(buffer.Length, 1)
            bytesWritten += writeToEnd
            If bytesWritten < count Then
                ' must have wrapped round; write to start
                Array.Copy(data, offset + bytesWritten, buffer, writePosition, count - bytesWritten)
                writePosition += (count - bytesWritten)
                bytesWritten = count
            End If
            byteCount += bytesWritten
            Return bytesWritten
        End SyncLock
    End Function

    Public Function Read(data As Byte(), offset As Integer, count As Integer) As Integer
        SyncLock lockObject
            If count > byteCount Then
                count = byteCount
            End If
            Dim bytesRead As Integer = 0
            Dim readToEnd As Integer = Math.Min(buffer.Length - readPosition, count)
            Array.Copy(buffer, readPosition, data, offset, readToEnd)
            bytesRead += readToEnd
            readPosition += readToEnd
            readPosition = readPosition Mod Math.Max(buffer.Length, 1)
            If bytesRead < count Then
                ' must have wrapped round; read from start
                Array.Copy(buffer, readPosition, data, offset + bytesRead, count - bytesRead)
                readPosition += (count - bytesRead)
                bytesRead = count
            End If
            byteCount -= bytesRead
            Return bytesRead
        End SyncLock
    End Function

    Public ReadOnly Property MaxLength As Integer
        Get
            Return buffer.Length
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            SyncLock lockObject
                Return byteCount
            End SyncLock
        End Get
    End Property

    Public Sub Reset()
        SyncLock lockObject
            byteCount = 0
            readPosition = 0
            writePosition = 0
        End SyncLock
    End Sub

    ''' <summary>Drops the count oldest bytes.</summary>
    Public Sub AdvanceRead(count As Integer)
        SyncLock lockObject
            count = Math.Max(0, Math.Min(count, byteCount))
            readPosition = (readPosition + count) Mod Math.Max(buffer.Length, 1)
            byteCount -= count
        End SyncLock
    End Sub

    ''' <summary>Drops the count newest bytes, so they are never read.</summary>
    Public Sub AdvanceWrite(count As Integer)
        SyncLock lockObject
            count = Math.Max(0, Math.Min(count, byteCount))
            writePosition = (writePosition - count + buffer.Length) Mod Math.Max(buffer.Length, 1)
            byteCount -= count
        End SyncLock
    End Sub

    ''' <summary>Changes the capacity and keeps the held bytes (the newest ones if it shrinks).</summary>
    Public Sub ReSizeBuffer(newLength As Integer)
        SyncLock lockObject
            Dim held(byteCount - 1) As Byte
            Dim n As Integer = Read(held, 0, byteCount)
            Dim keep As Integer = Math.Min(n, Math.Max(newLength, 0))
            buffer = New Byte(Math.Max(newLength, 0) - 1) {}
            readPosition = 0
            writePosition = 0
            byteCount = 0
            Write(held, n - keep, keep)
        End SyncLock
    End Sub
End Class
