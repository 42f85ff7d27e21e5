' List that raises OnAdd before each Add, and raises Empty before Clear or after a Remove that
' leaves no items. Calls made through a List(Of T) reference raise neither event.
Imports System.Collections.Generic

Public Class DelayList(Of T)
    Inherits List(Of T)

    Public Event OnAdd As EventHandler
    Public Event Empty As EventHandler

    Public Overloads Sub Add(item As T)
        RaiseEvent OnAdd(Me, Nothing)
        MyBase.Add(item)
    End Sub

    Public Overloads Sub Remove(item As T)
        MyBase.Remove(item)
        If Count < 1 Then
            RaiseEvent Empty(Me, Nothing)
        End If
    End Sub

    Public Overloads Sub Clear()
        RaiseEvent Empty(Me, Nothing)
        MyBase.Clear()
    End Sub

End Class
