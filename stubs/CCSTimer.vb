' Stand-in for the CCSTimer multimedia-timer library: a periodic EventTimer and a MicroTimer base, on a managed thread.
' Members:
'   CCSTimer.EventTimer (inheritable): New(), Event TimerTick(), Start(period As UInteger, resolution As UInteger),
'     [Stop](), ReadOnly IsRunning As Boolean. Ticks come every period ms from one background thread, never overlapping;
'     the schedule is kept against the clock, so the average rate is exact. No Interval, Elapsed or Dispose
'     (InsertTimer declares its own).
'   CCSTimer.MicroTimer (inheritable): New().
Imports System.Diagnostics
Imports System.Threading

Namespace CCSTimer

    Public Class EventTimer
        Private ReadOnly _sync As New Object
        Private _thread As Thread
        Private _generation As Integer
        Private _running As Boolean

        Public Event TimerTick()

        Public Sub New()
        End Sub

        Public ReadOnly Property IsRunning As Boolean
            Get
                Return _running
            End Get
        End Property

        ''' <summary>
        ''' Starts periodic ticks every period milliseconds (at least 1). resolution is accepted and not needed.
        ''' A running timer is restarted with the new period.
        ''' </summary>
        Public Sub Start(period As UInteger, resolution As UInteger)
            [Stop]()
            Dim periodMs As Double = Math.Max(1UI, period)
            SyncLock _sync
                _generation += 1
                Dim gen As Integer = _generation
                _running = True
                _thread = New Thread(Sub() Run(gen, periodMs)) With {.IsBackground = True, .Name = "EventTimer"}
                _thread.Start()
            End SyncLock
        End Sub

        Public Sub [Stop]()
            Dim t As Thread
            SyncLock _sync
                _generation += 1
                _running = False
                t = _thread
                _thread = Nothing
            End SyncLock
            If t IsNot Nothing AndAlso t IsNot Thread.CurrentThread Then
                t.Join(1000)
            End If
        End Sub

        Private Sub Run(gen As Integer, periodMs As Double)
            Dim sw As Stopwatch = Stopwatch.StartNew()
            Dim ticks As Long = 0
            While gen = Volatile.Read(_generation)
                ticks += 1
                Dim wait As Double = ticks * periodMs - sw.Elapsed.TotalMilliseconds
                If wait > 0 Then
                    Thread.Sleep(CInt(Math.Ceiling(wait)))
                ElseIf wait < -1000 Then
                    ' More than a second behind: start the schedule again instead of firing a burst.
                    sw.Restart()
                    ticks = 0
                End If
                If gen <> Volatile.Read(_generation) Then Exit While
                Try
                    RaiseEvent TimerTick()
                Catch ex As Exception
                End Try
            End While
        End Sub
    End Class

    Public Class MicroTimer
        Public Sub New()
        End Sub
    End Class

End Namespace
