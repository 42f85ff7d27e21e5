''' <summary>
''' Holds a dump mode, either DUMP or CENSOR, and raises DumpModeChanged with the new value on every
''' assignment, even an unchanged one; ToString returns the current member's name.
''' </summary>
Public Class DumpModeType

    Enum DELAYDUMPMODE
        DUMP
        CENSOR
    End Enum

    Private _dumpmode As DELAYDUMPMODE

    Public Property DumpMode As DELAYDUMPMODE
        Get
            Return _dumpmode
        End Get
        Set(value As DELAYDUMPMODE)
            _dumpmode = value
            RaiseEvent DumpModeChanged(_dumpmode)
        End Set
    End Property

    Public Event DumpModeChanged(ByVal obj As DELAYDUMPMODE)

    Public Overrides Function ToString() As String
        Return System.Enum.GetName(GetType(DELAYDUMPMODE), _dumpmode)
    End Function


End Class
