''' <summary>
''' A timer that carries a message's bytes and an IP string until it fires.
''' </summary>
Public Class InsertTimerData
    Inherits System.Timers.Timer
    Public msg As Byte()
    Public theip As String
    Public Sub New(ByVal msg As Byte(), ByVal theip As String)
        Me.msg = msg
        Me.theip = theip
    End Sub
End Class
