''' <summary>
''' Tracks a delay's lifecycle state and a separate safety flag, and announces changes through
''' events. Setting CurrentState stores the value without events through _state, then raises
''' DelayStateChanged with this instance. Moving to IDLE raises DelayNotSafe first but leaves
''' DelaySafe unchanged. DelaySafe raises delayIsSafe or DelayNotSafe only when its value actually
''' changes, and it does so before storing the value, so handlers that read DelaySafe still see the
''' old value.
''' </summary>
Public Class DelayState    
    Public Enum State
        IDLE
        BUILDING
        EXITING
        IN_DELAY
    End Enum
    Private __state As State = State.IDLE
    Private _delaysafe As Boolean = False
    ''' <summary>
    ''' Sets the state without raising any event; use CurrentState when listeners must hear about the
    ''' change.
    ''' </summary>
    Property _state As State
        Get
            Return __state
        End Get
        Set(value As State)
            __state = value
        End Set
    End Property
    Property DelaySafe As Boolean
        Get
            Return _delaysafe
        End Get
        Set(value As Boolean)
            If value = _delaysafe Then
                _delaysafe = value
                Exit Property
            End If
            If value = True Then
                RaiseEvent delayIsSafe()
            Else
                RaiseEvent DelayNotSafe()
            End If
            _delaysafe = value
        End Set
    End Property
    Event DelayNotSafe()
    Event delayIsSafe()
    Event DelayStateChanged(obj As DelayState)
    Property CurrentState As State
        Get
            Return _state
        End Get
        Set(value As State)
            _state = value
            If _state = State.IDLE Then
                RaiseEvent DelayNotSafe()
            End If
            RaiseEvent DelayStateChanged(Me)
        End Set
    End Property
End Class
