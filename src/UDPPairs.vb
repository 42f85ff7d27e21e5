''' <summary>
''' Holds one UDP forwarding pair: receive port, send port and send address, with a control number
''' and an enabled flag. The id is the given guid string, or a new GUID when none is passed.
''' </summary>
Public Class UDPPairs
    Public _rxport As Integer
    Public _txport As Integer
    Public _txaddress As String
    Public id As String = ""
    Public ControlID As Integer = 0
    Public enabled As Boolean = True
    Public Sub New(ByVal rxport As Integer, ByVal txport As Integer, ByVal txaddress As String, ByVal controlid As Integer, enable As Boolean, Optional guid As String = Nothing)
        If guid Is Nothing Then
            Me.id = System.Guid.NewGuid().ToString()
        Else
            Me.id = guid
        End If
        Me.enabled = enable
        Me._rxport = rxport
        Me._txport = txport
        Me._txaddress = txaddress
        Me.ControlID = controlid
    End Sub
End Class
