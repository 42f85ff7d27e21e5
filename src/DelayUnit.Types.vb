Partial Public Class DelayUnit

#Region "Shared Objects/Methods"

    ''' <summary>
    ''' A generic event to message WS
    ''' </summary>
    ''' <param name="str">message</param>
    Public Delegate Sub BroadcastMessageEventHandler(ByVal str As String)

    ''' <summary>
    ''' Ember Ouput
    ''' </summary>
    ''' <param name="unit">Unit ID</param>
    ''' <param name="control">Control Int</param>
    ''' <param name="value">Value</param>
    Public Delegate Sub UpdateEmberEventHandler(ByVal unit As Integer, ByVal control As Integer, ByVal value As Object)

#End Region

    ''' <summary>
    ''' Each member has an explicit number, so reordering or adding members leaves the existing
    ''' numeric values unchanged.
    ''' </summary>
    Public Enum SilenceMode
        ''' <summary>
        ''' operates in sterio mode
        ''' </summary>
        LandR = 0
        ''' <summary>
        ''' operates in mono
        ''' </summary>
        LorR = 1
        ''' <summary>
        ''' left only
        ''' </summary>
        L = 2
        ''' <summary>
        ''' right only
        ''' </summary>
        R = 3
    End Enum

    ''' <summary>
    ''' Explicit numbers keep each output mode's value fixed if members are reordered; the names
    ''' follow the WaveOut, WASAPI and ASIO output APIs that NAudio offers.
    ''' </summary>
    Public Enum WaveOutputMode

        WAVEOUT = 0
        WASAPI = 1
        ASIO = 2

    End Enum

#Region "Update Ember"

#End Region

#Region "WS Update"
    ''' <summary>
    ''' messages sent to Websocket server
    ''' </summary>
    ''' <param name="msg"></param>
    ''' <param name="server"></param>
    Public Delegate Sub UpdateWSEventHandler(ByVal msg As String, ByVal server As String)

#End Region

#Region "Axia"

    ''' <summary>
    ''' Axia Stuff
    ''' </summary>
    ''' <param name="msg"></param>
    Public Delegate Sub UpdateAxiaEventHandler(ByVal msg As String)

#End Region

    Public Delegate Sub ReloadPlayerEventHandler(ByVal guid As String)

#Region "Event Passthrough"


#End Region

#Region "Structs"
#End Region

    Public Delegate Sub SaveSettingsEventHandler()

#Region "Asio/Audiodevice/Driver Support"
    Public Delegate Sub ClearAsioOutputEventHandler(index As Integer)

    Public Delegate Sub DebugMessageEventHandler(message As String)

#End Region
End Class

Public Class DelayUnitSettings

End Class

''' <summary>
''' Both fields stay Nothing until a caller assigns them.
''' </summary>
Public Class WaveOutOptions

    Public FriendlyName As String
    Public ID As String

End Class

Public Class CensorTiming
    Public delaybuffer As Integer
    Public offset As Integer
    Public currenttime As Date
    Public futuretime As Date
    ''' <summary>
    ''' This False initializer runs before the constructor body, so the active argument always sets
    ''' the final value.
    ''' </summary>
    Public active As Boolean = False
    Public Sub New(delaybuffer As Integer, offset As Integer, currenttime As Date, futuretime As Date, active As Boolean)
        Me.delaybuffer = delaybuffer
        Me.offset = offset
        Me.currenttime = currenttime
        Me.futuretime = futuretime
        Me.active = active
    End Sub

End Class
