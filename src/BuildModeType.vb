''' <summary>
''' Holds the delay build settings: a DELAYBUILDMODE and an INSERTMODE, plus an audio fill flag that
''' defaults to True. The two mode setters store the value first and then raise their change event,
''' so handlers that read the property back see the new value. FillDelayFillAudio raises no event.
''' ToString reports only the build mode's name.
''' </summary>
Public Class BuildModeType
    Public Enum DELAYBUILDMODE
        INSERT
        PREROLL
        EXPAND
    End Enum
    Public Enum INSERTMODE
        FILE
        EXTERNAL
    End Enum
    Private _insertmode As INSERTMODE = INSERTMODE.FILE
    Event BuildModeChanged(obj As DELAYBUILDMODE)
    Event InsertModeChanged(obj As INSERTMODE)
    ''' <summary>
    ''' Untyped property: the getter returns the member name as a String ("FILE" by default), not
    ''' the enum value, while the setter stores whatever it is given into the INSERTMODE field.
    ''' </summary>
    Property BuildInsertMode
        Get
            Return [Enum].GetName(GetType(INSERTMODE), _insertmode)
        End Get
        Set(value)
            _insertmode = value
            RaiseEvent InsertModeChanged(_insertmode)
        End Set
    End Property
    Private _filldelayaudio As Boolean = True
    Property FillDelayFillAudio As Boolean
        Get
            Return _filldelayaudio
        End Get
        Set(value As Boolean)
            _filldelayaudio = value
        End Set
    End Property
    Private _buildmode As DELAYBUILDMODE
    Property BuildMode As DELAYBUILDMODE
        Get
            Return _buildmode
        End Get
        Set(value As DELAYBUILDMODE)
            _buildmode = value
            RaiseEvent BuildModeChanged(_buildmode)
        End Set
    End Property
    Public Overrides Function ToString() As String
        Return [Enum].GetName(GetType(DELAYBUILDMODE), _buildmode)
    End Function
End Class
