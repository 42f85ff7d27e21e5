''' <summary>
''' Waits the given milliseconds without blocking a thread, then runs the action once the delay
''' ends.
''' </summary>
Public Class PauseAndExecuter
    Public Async Function Execute(ByVal action As System.Action,
                         ByVal timeoutInMilliseconds As Integer) As Task

        Await Task.Delay(timeoutInMilliseconds)
        action()

    End Function
End Class
