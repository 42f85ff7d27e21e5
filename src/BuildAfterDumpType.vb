''' <summary>
''' Holds the chosen after-dump build mode and raises BuildAfterDumpModeChanged with the new value
''' on every assignment, even an unchanged one. ToString returns the enum member's name, such as
''' "DISABLED" by default.
''' </summary>
Public Class BuildAfterDumpType
    Private _buildafterdump As BUILDAFTERDUMP
    Event BuildAfterDumpModeChanged(obj As BUILDAFTERDUMP)
    Property BuildAfterDumpMode As BUILDAFTERDUMP
        Get
            Return _buildafterdump
        End Get
        Set(value As BUILDAFTERDUMP)
            _buildafterdump = value
            RaiseEvent BuildAfterDumpModeChanged(_buildafterdump)
        End Set
    End Property
    Public Overrides Function ToString() As String
        Return [Enum].GetName(GetType(BUILDAFTERDUMP), _buildafterdump)
    End Function
    Public Enum BUILDAFTERDUMP
        DISABLED
        BUILDAFTERDUMP
        BUILDAFTERDUMPALL
        BUILDAFTERBOTH
    End Enum
End Class
