''' <summary>
''' Holds an exit mode, either ROLLOUT or COMPRESS, and raises ExitModeChanged with the new value on
''' every assignment, even an unchanged one; ToString returns the current member's name.
''' </summary>
Public Class ExitModeType

    Enum DELAYEXITMODE
        ROLLOUT
        COMPRESS
    End Enum

    Private _exitmode As DELAYEXITMODE

    Public Property ExitMode As DELAYEXITMODE
        Get
            Return _exitmode
        End Get
        Set(value As DELAYEXITMODE)
            _exitmode = value
            RaiseEvent ExitModeChanged(_exitmode)
        End Set
    End Property

    Public Event ExitModeChanged(ByVal obj As DELAYEXITMODE)

    Public Overrides Function ToString() As String
        Return System.Enum.GetName(GetType(DELAYEXITMODE), _exitmode)
    End Function


End Class
