' Timer subclasses that keep their constructor arguments in public fields for whatever handles
' their ticks. Most derive from System.Timers.Timer and set neither an interval nor a handler, so
' the creating code must do both. InsertTimer owns a CCSTimer EventTimer, re-raises its TimerTick
' as its own Elapsed event and holds mixer and audio references until Dispose clears them.
' DelayedCommandMicroTimer pairs an object, a property and a value with its UTC creation time.
Imports System.Timers
Imports CCSTimer

Public Class ccsTimers
End Class

Public Class WSGPIOTimer
    Inherits Timers.Timer

    Sub New(obj As WSStatus)
        Me.obj = obj
    End Sub
    Public obj As WSStatus
End Class

Public Class GPIOTimer
    Inherits Timers.Timer

    Sub New(port As Integer, pin As Integer)
        Me.port = port
        Me.pin = pin
    End Sub
    Public port As Integer
    Public pin As Integer
End Class

Public Class StaticGPIOTimer
    Inherits Timers.Timer

    Sub New(ByVal obj As AxiaControl.ControlType, type As Integer)
        Me.obj = obj
        Me.type = type
    End Sub
    Public obj As AxiaControl.ControlType
    Public type As Integer
End Class

Public Class StaticWSTimer
    Inherits Timers.Timer

    Sub New(ByVal obj As WSControl, type As Boolean)
        Me.obj = obj
        Me.type = type
    End Sub
    Public obj As WSControl
    Public type As Boolean
End Class

Public Class PulseWSTimer
    Inherits Timers.Timer

    Sub New(ByVal obj As WSControl)
        Me.obj = obj
    End Sub
    Public obj As WSControl
End Class

Public Class PulseGPIOTimer
    Inherits Timers.Timer

    Sub New(ByVal obj As AxiaControl.ControlType)
        Me.obj = obj
    End Sub
    Public obj As AxiaControl.ControlType
End Class

Public Class ExternalInsertTimer
    Inherits Timers.Timer

    Sub New(inputname As String)
        Me.inputname = inputname
    End Sub
    Public inputname As String
End Class

''' <summary>
''' Ticks come from the owned _timer, not from the inherited EventTimer base. StartTimer and Dispose
''' act only on _timer.
''' </summary>
Public Class InsertTimer
    Inherits EventTimer
    Implements IDisposable

    Private _interval As UInteger

    Public _mixer As ccMixingSampleProvider
    Public _audio As NAudio.Wave.AudioFileReader
    Public _offset As VarispeedSampleProvider

    Public _timer As New CCSTimer.EventTimer

    Public Sub New(ByRef _mixer As ccMixingSampleProvider)
        ' Elapsed is raised with this InsertTimer as sender, so handlers can reach _mixer and the
        ' other fields through it.
        AddHandler _timer.TimerTick, Sub()
                                         RaiseEvent Elapsed(Me, EventArgs.Empty)
                                     End Sub
        Me._mixer = _mixer
        Me._audio = _audio
        Me._offset = _offset
    End Sub

    ''' <summary>
    ''' Interval
    ''' </summary>
    Public Property Interval() As UInteger
        Get
            Return _interval
        End Get
        Set(ByVal value As UInteger)
            _interval = value
        End Set
    End Property

    Public Event Elapsed(ByVal sender As Object, ByVal args As EventArgs)

    Public Sub StartTimer()
        ' _interval serves as both the first delay and the period, so Interval must be set before
        ' this call.
        _timer.Start(_interval, _interval)
    End Sub

    ''' <summary>
    ''' A second call skips Stop because _timer is Nothing by then, and it just sets the fields to
    ''' Nothing again.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _timer IsNot Nothing Then
            _timer.Stop()
        End If

        _mixer = Nothing
        _audio = Nothing
        _offset = Nothing
        _timer = Nothing
    End Sub

End Class

Public Class DelayedCommandMicroTimer
    Inherits MicroTimer

    Public obj As Object
    Public prop As Object
    Public val As Object
    Public time As DateTime

    Public Sub New(obj As Object, prop As Object, val As Object)
        Me.obj = obj
        Me.val = val
        Me.prop = prop
        ' UtcNow is read at construction, so time marks when the command was created, not when it
        ' fires.
        time = DateTime.UtcNow
    End Sub

End Class
