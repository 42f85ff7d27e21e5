''' <summary>
''' A request to silence ASIO output channels index and index+1. ccAsioOut writes silence to them
''' on each callback until the request has been applied ClearCount times.
''' </summary>
Public Class AsioClearObject
    Public Const ClearCount As Integer = 4
    Public index As Integer
    Private count As Integer

    Public Sub New(index As Integer)
        Me.index = index
    End Sub

    Public ReadOnly Property expired As Boolean
        Get
            Return count >= ClearCount
        End Get
    End Property

    Public Sub IncrementCount()
        count += 1
    End Sub
End Class
