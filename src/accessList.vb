''' <summary>
''' Plain holder of three string fields: id, ip and mask.
''' </summary>
Public Class accessList
    Public Sub New()
    End Sub
    Public id As String
    Public ip As String
    Public mask As String
End Class
