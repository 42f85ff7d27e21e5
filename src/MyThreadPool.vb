Imports System.Collections.Concurrent
Imports log4net

''' <summary>
''' One background worker that runs queued jobs in order, off the audio thread (the delay unit's
''' dump recordings and their mails).
''' </summary>
Public Class MyThreadPool
    Private ReadOnly _queue As New BlockingCollection(Of Action)
    Private ReadOnly _thread As Thread

    Public Sub New()
        _thread = New Thread(AddressOf Run) With {.IsBackground = True, .Name = "DumpWriter"}
        _thread.Start()
    End Sub

    Public Sub QueueWork(ByVal work As Action)
        _queue.Add(work)
    End Sub

    Private Sub Run()
        For Each work In _queue.GetConsumingEnumerable()
            Try
                work()
            Catch ex As Exception
                If ProfanityDelay.logger IsNot Nothing Then ProfanityDelay.logger.Error("DumpWriter - " & ex.ToString())
            End Try
        Next
    End Sub
End Class
