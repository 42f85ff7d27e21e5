Partial Public Class DelayUnit

    ''' <summary>
    ''' True when the unit is in the given state now. Pins set to none are never active.
    ''' </summary>
    Private Function IsStatusActive(status As AxiaStatus.Status) As Boolean
        Try
            Select Case status
                Case AxiaStatus.Status.build
                    Return DelayStatus = DelayState.State.BUILDING
                Case AxiaStatus.Status.exit
                    Return DelayStatus = DelayState.State.EXITING
                Case AxiaStatus.Status.idle
                    Return DelayStatus = DelayState.State.IDLE
                Case AxiaStatus.Status.indelay
                    Return DelayStatus = DelayState.State.IN_DELAY
                Case AxiaStatus.Status.delayfull
                    Return DelaySafe
                Case AxiaStatus.Status.delayempty
                    Return DelayStatus = DelayState.State.IDLE
                Case AxiaStatus.Status.precensor
                    Return Censor
                Case AxiaStatus.Status.postcensor
                    Return CensorPost
                Case AxiaStatus.Status.cough
                    Return Cough
                Case AxiaStatus.Status.postcough
                    Return PostCough
            End Select
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The state a control pin's action shows on a snake-mode port: the switch states of censor
    ''' and cough, and the delay states of build and exit.
    ''' </summary>
    Private Shared Function ControlStatus(control As AxiaControl.ControlType) As AxiaStatus.Status
        Select Case control
            Case AxiaControl.ControlType.censor
                Return AxiaStatus.Status.precensor
            Case AxiaControl.ControlType.postcensor
                Return AxiaStatus.Status.postcensor
            Case AxiaControl.ControlType.cough
                Return AxiaStatus.Status.cough
            Case AxiaControl.ControlType.postcough
                Return AxiaStatus.Status.postcough
            Case AxiaControl.ControlType.build
                Return AxiaStatus.Status.build
            Case AxiaControl.ControlType.exit
                Return AxiaStatus.Status.exit
        End Select
        Return AxiaStatus.Status.none
    End Function

    ''' <summary>
    ''' LWRP pin text for five pins: 'l' active, 'h' inactive. A pin showing changed takes
    ''' newValue, the others the unit's present state.
    ''' </summary>
    Private Function GpoPins(pins As AxiaStatus.Status(), changed As AxiaStatus.Status, newValue As Boolean) As String
        Dim sb As New StringBuilder
        For Each pin As AxiaStatus.Status In pins
            Dim active As Boolean
            If pin <> AxiaStatus.Status.none AndAlso pin = changed Then
                active = newValue
            Else
                active = IsStatusActive(pin)
            End If
            sb.Append(If(active, "l", "h"))
        Next
        Return sb.ToString
    End Function

    Private Shared Function StatusPins(port As AxiaStatus) As AxiaStatus.Status()
        Return {port._pin1, port._pin2, port._pin3, port._pin4, port._pin5}
    End Function

    Private Shared Function SnakePins(port As AxiaControl) As AxiaStatus.Status()
        Return {ControlStatus(port._pin1), ControlStatus(port._pin2), ControlStatus(port._pin3), ControlStatus(port._pin4), ControlStatus(port._pin5)}
    End Function

    ''' <summary>
    ''' Sends "GPO port pins" for every status port (and snake-mode control port) with a pin
    ''' showing the status that changed.
    ''' </summary>
    Public Sub SendAxiaStatus(ports As List(Of AxiaStatus), status As AxiaStatus.Status, value As Boolean)
        If ports IsNot Nothing Then
            For Each port As AxiaStatus In ports.ToArray
                Dim pins = StatusPins(port)
                If Array.IndexOf(pins, status) >= 0 Then
                    RaiseEvent UpdateAxia("GPO " & port._port & " " & GpoPins(pins, status, value))
                End If
            Next
        End If
        If ControlPorts IsNot Nothing Then
            For Each port As AxiaControl In ControlPorts.ToArray
                Dim pins = SnakePins(port)
                If port.snakeMode = "true" AndAlso Array.IndexOf(pins, status) >= 0 Then
                    RaiseEvent UpdateAxia("GPO " & port._port & " " & GpoPins(pins, status, value))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sends the SLIO level of every Wheatstone status port showing the status to its blade.
    ''' </summary>
    Public Sub SendWSStatus(ports As List(Of WSStatus), status As AxiaStatus.Status, value As Boolean)
        If ports Is Nothing Then Exit Sub
        For Each port As WSStatus In ports.ToArray
            If port.StatusObj = status Then
                RaiseEvent UpdateWS("<SLIO:" & port._port & "|LVL:" & If(value, "1", "0") & ">" & vbCrLf, port._server._guid)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sends the present state of every status port and snake-mode control port, as after a
    ''' (re)connect of the GPIO link.
    ''' </summary>
    Public Sub UpdateSnakeModeGPO()
        If StatusPorts IsNot Nothing Then
            For Each port As AxiaStatus In StatusPorts.ToArray
                RaiseEvent UpdateAxia("GPO " & port._port & " " & GpoPins(StatusPins(port), AxiaStatus.Status.none, False))
            Next
        End If
        If ControlPorts IsNot Nothing Then
            For Each port As AxiaControl In ControlPorts.ToArray
                If port.snakeMode = "true" Then
                    RaiseEvent UpdateAxia("GPO " & port._port & " " & GpoPins(SnakePins(port), AxiaStatus.Status.none, False))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs a control pin's action: censor and cough follow the pin (on while active), build,
    ''' dump, dump all and exit run when the pin turns active.
    ''' </summary>
    Public Sub RunControl(control As AxiaControl.ControlType, active As Boolean)
        Select Case control
            Case AxiaControl.ControlType.censor
                Censor = active
            Case AxiaControl.ControlType.postcensor
                CensorPost = active
            Case AxiaControl.ControlType.cough
                Cough = active
            Case AxiaControl.ControlType.postcough
                PostCough = active
            Case AxiaControl.ControlType.build
                If active Then BuildDelay()
            Case AxiaControl.ControlType.dump
                If active Then DumpDelay(False)
            Case AxiaControl.ControlType.dumpall
                If active Then DumpDelay(True)
            Case AxiaControl.ControlType.exit
                If active Then ExitDelay(-1)
        End Select
    End Sub

End Class
