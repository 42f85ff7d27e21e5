''' <summary>
''' Pairs two public integers, delayunit and control, which the constructor sets and any caller can
''' later change.
''' </summary>
Public Class SubscribedLeaf
    Public delayunit As Integer
    Public control As Integer
    Public Sub New(unit As Integer, control As Integer)
        Me.delayunit = unit
        Me.control = control
    End Sub
End Class
