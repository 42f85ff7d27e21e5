''' <summary>
''' An Axia GPIO control port: a GPI on this port runs each pin's action on the delay unit.
''' Pins left at none run nothing.
''' </summary>
Public Class AxiaControl
    Public Enum ControlType
        none
        censor
        postcensor
        cough
        postcough
        build
        dump
        dumpall
        [exit]
    End Enum

    Public Sub New(port As Integer)
        _port = port
    End Sub

    Public _port As Integer
    Public _pin1 As ControlType
    Public _pin2 As ControlType
    Public _pin3 As ControlType
    Public _pin4 As ControlType
    Public _pin5 As ControlType
    ' "true" sends the state of each pin's action back out as GPO on the same port.
    Public snakeMode As String = "false"

    Public Property Port As Integer
        Get
            Return _port
        End Get
        Set(value As Integer)
            _port = value
        End Set
    End Property
End Class

''' <summary>
''' An Axia GPIO status port: each pin shows one delay unit state as GPO. Pins left at none stay
''' inactive.
''' </summary>
Public Class AxiaStatus
    Public Enum Status
        none
        build
        [exit]
        idle
        indelay
        delayfull
        delayempty
        precensor
        postcensor
        cough
        postcough
    End Enum

    Public Sub New(port As Integer)
        _port = port
    End Sub

    Public _port As Integer
    Public _pin1 As Status
    Public _pin2 As Status
    Public _pin3 As Status
    Public _pin4 As Status
    Public _pin5 As Status

    Public Property Port As Integer
        Get
            Return _port
        End Get
        Set(value As Integer)
            _port = value
        End Set
    End Property
End Class

''' <summary>
''' A Wheatstone SLIO status port on one blade (Server holds the blade guid); it shows one delay
''' unit state.
''' </summary>
Public Class WSStatus
    Public Sub New(port As Integer)
        _port = port
    End Sub

    Public _port As Integer
    Public _server As New WSServerGroup("", "", "")
    Public type As AxiaStatus.Status

    Public Property Port As Integer
        Get
            Return _port
        End Get
        Set(value As Integer)
            _port = value
        End Set
    End Property

    Public Property Server As String
        Get
            Return _server._guid
        End Get
        Set(value As String)
            _server._guid = value
        End Set
    End Property

    Public ReadOnly Property StatusObj As AxiaStatus.Status
        Get
            Return type
        End Get
    End Property
End Class

''' <summary>
''' A Wheatstone SLIO control port on one blade (Server holds the blade guid); an event on it runs
''' its action on the delay unit.
''' </summary>
Public Class WSControl
    Public Sub New(port As Integer)
        _port = port
    End Sub

    Public _port As Integer
    Public _server As New WSServerGroup("", "", "")
    Public type As AxiaControl.ControlType

    Public Property Port As Integer
        Get
            Return _port
        End Get
        Set(value As Integer)
            _port = value
        End Set
    End Property

    Public Property Server As String
        Get
            Return _server._guid
        End Get
        Set(value As String)
            _server._guid = value
        End Set
    End Property
End Class
