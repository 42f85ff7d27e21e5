Imports System.Collections.Concurrent
Imports System.Threading
Imports log4net

Public Class DelayedCommandTimer
    Inherits System.Timers.Timer
    Public obj
    Public prop
    Public val
    Public time As DateTime

    Public Sub New(obj, prop, val)
        MyBase.New()
        Me.obj = obj
        Me.val = val
        Me.prop = prop
        ' UTC creation time of this command.
        time = DateTime.UtcNow
    End Sub
End Class

Public Class MicroStopwatch
    Inherits Stopwatch
    ''' <summary>
    ''' Microseconds per tick, e.g. 0.1 for a 10 MHz Frequency.
    ''' </summary>
    ReadOnly _microSecPerTick As Double = 1000000.0 / Frequency

    Public Sub New()
        ' ElapsedMicroseconds relies on the high-resolution counter, so construction fails without
        ' it.
        If Not IsHighResolution Then Throw New Exception("On this system the high-resolution performance counter is not available")
    End Sub

    Public ReadOnly Property ElapsedMicroseconds As Long
        Get
            Return ElapsedTicks * _microSecPerTick
        End Get
    End Property
End Class

Public Class MicroTimerEventArgs
    Inherits EventArgs

    Public Property TimerCount As Integer
    Public Property ElapsedMicroseconds As Long
    Public Property TimerLateBy As Long
    Public Property CallbackFunctionExecutionTime As Long

    Public Sub New(timerCount As Integer, elapsedMicroseconds As Long, timerLateBy As Long, callbackFunctionExecutionTime As Long)
        Me.TimerCount = timerCount
        Me.ElapsedMicroseconds = elapsedMicroseconds
        Me.TimerLateBy = timerLateBy
        Me.CallbackFunctionExecutionTime = callbackFunctionExecutionTime
    End Sub
End Class

Public Class Scheduler
    ReadOnly _scheduledTasks As ConcurrentDictionary(Of Action, ScheduledTask) =
            New ConcurrentDictionary(Of Action, ScheduledTask)()

    Public Sub Execute(action As Action, timeoutMs As Integer)
        Dim task = New ScheduledTask(action, timeoutMs)
        AddHandler task.TaskComplete, AddressOf RemoveTask
        ' Tasks are keyed by delegate. If an equal delegate is still pending, TryAdd keeps the old
        ' entry, yet the new timer is still started.
        _scheduledTasks.TryAdd(action, task)
        task.Timer.Start()
    End Sub

    Public Sub DumpScheduledTasks()
        ' ConcurrentDictionary allows enumeration while StopTask's TaskComplete removes entries.
        For Each p As KeyValuePair(Of Action, ScheduledTask) In _scheduledTasks
            p.Value.StopTask()
        Next
    End Sub

    Private Sub RemoveTask(sender As Object, e As EventArgs)
        Dim task As ScheduledTask
        task = CType(sender, ScheduledTask)
        ' Runs after both normal completion and StopTask, so a task leaves the dictionary either
        ' way. Only its own entry goes, not a pending entry of an equal delegate.
        RemoveHandler task.TaskComplete, AddressOf RemoveTask
        CType(_scheduledTasks, ICollection(Of KeyValuePair(Of Action, ScheduledTask))).Remove(New KeyValuePair(Of Action, ScheduledTask)(task.Action, task))
    End Sub
End Class

Friend Class ScheduledTask
    Friend Action As Action
    Friend Timer As Timers.Timer

    Friend Event TaskComplete As TaskCompleteEventHandler

    Friend Delegate Sub TaskCompleteEventHandler(task As ScheduledTask, args As EventArgs)

    Public Sub New(_action As Action, timeoutMs As Integer)
        Action = _action
        ' Interval must be greater than zero, so timeoutMs <= 0 throws here.
        Timer = New Timers.Timer With {.Interval = timeoutMs}
        AddHandler Timer.Elapsed, AddressOf TimerElapsed
    End Sub

    Public Sub StopTask()
        ' StopTask and TimerElapsed may run at once: the first to take the timer ends the task, the
        ' other returns.
        SyncLock Me
            If Timer Is Nothing Then Return
            Timer.Stop()
            RemoveHandler Timer.Elapsed, AddressOf TimerElapsed
            Timer = Nothing
        End SyncLock
        RaiseEvent TaskComplete(Me, EventArgs.Empty)
    End Sub

    Private Sub TimerElapsed(sender As Object, e As Timers.ElapsedEventArgs)
        ' System.Timers.Timer repeats by default; stopping it and removing the handler first makes
        ' the action run once.
        SyncLock Me
            If Timer Is Nothing Then Return
            Timer.Stop()
            RemoveHandler Timer.Elapsed, AddressOf TimerElapsed
            Timer = Nothing
        End SyncLock
        Action.Invoke()
        RaiseEvent TaskComplete(Me, EventArgs.Empty)
    End Sub
End Class
''' <summary>
''' A bounded, never-blocking, drop-on-full dispatcher for status observer
''' callbacks. Safety-critical loops must NOT invoke observer handlers
''' synchronously - a handler that blocks (a stalled UI marshal, a slow socket
''' write) would freeze that loop and create a backlog.
''' Posting an action here is O(1) and cannot block the caller; a dedicated
''' worker thread invokes the handler. A full queue means the handler is
''' stalled - the action is DROPPED (never queued unboundedly) and counted.
''' </summary>
Public Class StatusDispatcher
    Implements IDisposable

    Public Const MaxQueued As Integer = 2000

    Private ReadOnly _queue As BlockingCollection(Of Action)
    Private ReadOnly _thread As Thread
    Private ReadOnly _log As ILog
    Private ReadOnly _name As String

    Private _dropped As Long = 0
    Private _lastDropLog As DateTime = DateTime.MinValue

    Public Sub New(name As String, log As ILog)
        _name = name
        _log = log
        _queue = New BlockingCollection(Of Action)(New ConcurrentQueue(Of Action)(), MaxQueued)
        _thread = New Thread(AddressOf Run) With {.IsBackground = True, .Name = "StatusDispatch-" & name}
        _thread.Start()
    End Sub

    Public ReadOnly Property Dropped As Long
        Get
            Return Interlocked.Read(_dropped)
        End Get
    End Property

    Public ReadOnly Property Pending As Integer
        Get
            Return _queue.Count
        End Get
    End Property

    ''' <summary>O(1), never blocks the caller. Drops the action if the queue is full.</summary>
    Public Sub Post(action As Action)
        ' After Dispose, IsAddingCompleted and TryAdd throw ObjectDisposedException, and TryAdd after
        ' CompleteAdding throws InvalidOperationException; both are caught below.
        Try
            If action Is Nothing OrElse _queue.IsAddingCompleted Then Return
            ' With no timeout, TryAdd returns False at once when MaxQueued items are pending
            ' instead of waiting.
            If Not _queue.TryAdd(action) Then
                ' Every drop is counted, but a warning is written at most once per 10 seconds to
                ' avoid flooding the log.
                Dim c = Interlocked.Increment(_dropped)
                If (DateTime.UtcNow - _lastDropLog).TotalSeconds >= 10 Then
                    _lastDropLog = DateTime.UtcNow
                    If _log IsNot Nothing Then
                        _log.Warn("[STATUS DISPATCH] " & _name & " queue full (" & MaxQueued & " pending), dropped " & c & " so far - a status peer is probably not reading")
                    End If
                End If
            End If
        Catch ex As InvalidOperationException
            ' queue being disposed
        End Try
    End Sub

    Private Sub Run()
        Try
            ' Ends once CompleteAdding was called and the queue is drained.
            For Each a In _queue.GetConsumingEnumerable()
                Try
                    ' A throwing handler is logged and the loop continues, so one bad observer
                    ' cannot stop the worker.
                    a()
                Catch ex As Exception
                    If _log IsNot Nothing Then _log.Error("[STATUS DISPATCH] " & _name & " handler threw - " & ex.Message, ex)
                End Try
            Next
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            _queue.CompleteAdding()
        Catch
        End Try
        ' Joining from the worker itself would never return. The 3 second wait bounds Dispose when
        ' a handler hangs; Run catches ObjectDisposedException if the queue is disposed under it.
        If _thread IsNot Nothing AndAlso _thread.IsAlive AndAlso Not Thread.CurrentThread Is _thread Then
            _thread.Join(3000)
        End If
        Try
            _queue.Dispose()
        Catch
        End Try
    End Sub
End Class

''' <summary>
''' Lightweight measurement of the ASIO output callback execution time.
''' Timestamping brackets the callback body ONLY and adds only a couple of
''' stopwatch reads per callback. A per-buffer budget
''' (samplesPerBuffer / sampleRate) is the deadline; "over" counters catch
''' callbacks that run longer than allowed - the precursor to an ASIO reset.
''' </summary>
Public Class AsioCallbackStats
    ''' <summary>Sample rate used to compute the per-buffer budget.</summary>
    Public Shared Property SampleRate As Integer = 48000

    Private Shared _samplesPerBuffer As Integer           ' from the last Begin
    Private Shared _callbacks, _sumUs, _lastUs, _maxUs As Long
    Private Shared _over50, _over80, _over100 As Long
    ' Gap between the STARTS of consecutive callbacks. The ASIO callback fires once per
    ' output buffer, so on a healthy run the gap ~= the buffer duration (the budget).
    ' Gap >> budget with no/low execution time means something stalled the whole stack
    ' - only visible here, not in execution time.
    Private Shared _maxGapUs, _sumGapUs, _gaps As Long
    Private Shared _startTs, _prevStartTs As Long
    Private Shared _resetAt As DateTime = DateTime.Now
    ''' <summary>
    ''' Timestamp ticks per microsecond, e.g. a 10 MHz counter gives 10.
    ''' </summary>
    Private Shared ReadOnly TicksPerUs As Double = Stopwatch.Frequency / 1000000.0

    ''' <summary>The per-buffer deadline in microseconds = samplesPerBuffer / sampleRate.</summary>
    Public Shared ReadOnly Property BudgetUs As Long
        Get
            ' Zero budget means unknown buffer size or rate; End then skips the over counters. The
            ' 1000000L factor keeps the product in Long, e.g. 256 samples at 48000 Hz gives
            ' 256000000 \ 48000 = 5333 us.
            If _samplesPerBuffer <= 0 OrElse SampleRate <= 0 Then Return 0
            Return (_samplesPerBuffer * 1000000L) \ SampleRate
        End Get
    End Property

    ''' <summary>Call at the top of the callback.</summary>
    Public Shared Sub Begin(samplesPerBuffer As Integer)
        _samplesPerBuffer = samplesPerBuffer
        Dim now = Stopwatch.GetTimestamp()
        ' Track the gap between callback STARTS (inter-callback gap) - see _maxGapUs comment.
        If _prevStartTs <> 0 Then
            Dim gapUs = CLng((now - _prevStartTs) / TicksPerUs)
            _sumGapUs += gapUs : _gaps += 1
            If gapUs > _maxGapUs Then _maxGapUs = gapUs
        End If
        _prevStartTs = now
        _startTs = now
    End Sub

    ''' <summary>Call just before every exit path of the callback.</summary>
    Public Shared Sub [End]()
        ' An End with no earlier Begin is ignored. Reset leaves _startTs and _prevStartTs, so the
        ' first gap after a Reset spans back to the last callback before it.
        If _startTs = 0 Then Return
        Dim us = CLng((Stopwatch.GetTimestamp() - _startTs) / TicksPerUs)
        _lastUs = us
        _sumUs += us
        _callbacks += 1
        If us > _maxUs Then _maxUs = us
        Dim budget = BudgetUs
        If budget > 0 Then
            ' Integer forms of us > budget/2 and us > budget*0.8 with no division. With budget
            ' 5333, over80 counts from 4267 us (4267*5 = 21335 > 21332).
            If us * 2 > budget Then _over50 += 1
            If us * 5 > budget * 4 Then _over80 += 1
            If us > budget Then _over100 += 1
        End If
    End Sub

    Public Shared Sub Reset()
        _callbacks = 0 : _sumUs = 0 : _lastUs = 0 : _maxUs = 0
        _over50 = 0 : _over80 = 0 : _over100 = 0
        _maxGapUs = 0 : _sumGapUs = 0 : _gaps = 0
        _resetAt = DateTime.Now
    End Sub

    ''' <summary>One-line snapshot since the last Reset (or process start).</summary>
    Public Shared Function Report() As String
        Dim n = _callbacks
        Dim avg = If(n > 0, _sumUs \ n, 0L)
        Dim avgGap = If(_gaps > 0, _sumGapUs \ _gaps, 0L)
        Return "samples=" & _samplesPerBuffer &
               " budget_us=" & BudgetUs &
               " callbacks=" & n &
               " avg_us=" & avg &
               " last_us=" & _lastUs &
               " max_us=" & _maxUs &
               " over50=" & _over50 &
               " over80=" & _over80 &
               " over100=" & _over100 &
               " avggap_us=" & avgGap &
               " maxgap_us=" & _maxGapUs &
               " since=" & _resetAt.ToString("HH:mm:ss")
    End Function
End Class
