Partial Public Class DelayUnit

    ''' <summary>Tells the Ember+ provider that a status of this unit changed.</summary>
    Public Sub SendEmberStatus(status As AxiaStatus.Status, value As Boolean)
        RaiseEvent UpdateEmber(playerid, status, value)
    End Sub

End Class
