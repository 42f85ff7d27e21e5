Partial Public Class ProfanityDelay

    ''' <summary>
    ''' DelayUnit.UpdateEmber handler: sends the changed value to every Ember+ consumer subscribed to
    ''' that parameter of the unit; for the delay state, the name of the state that became active.
    ''' </summary>
    Public Sub UpdateEmber(unit As Integer, control As Integer, value As Object)
        Dim listener As GlowListener = emberplus
        Dim number As Integer = RegistryProvider.ParameterNumber(control)
        If listener Is Nothing OrElse number = 0 OrElse (number = 5 AndAlso Not CBool(value)) Then Exit Sub
        If number = 5 Then value = RegistryProvider.GetValue(DelayUnits.Find(Function(d) d.playerid = unit), number)
        Dim clients As List(Of EmberClient)
        SyncLock listener.ClientList
            clients = listener.ClientList.ToList()
        End SyncLock
        For Each client As EmberClient In clients
            If client.subscribedlist.Exists(Function(l) l.delayunit = unit AndAlso l.control = number) Then
                client.Write(RegistryProvider.ParameterUpdate(unit, number, value))
            End If
        Next
    End Sub

End Class
