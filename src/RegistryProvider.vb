Imports EmberLib.Glow
Imports EmberLib.Glow.Types
Imports log4net

''' <summary>
''' The provider's Ember+ tree: node 1 is the service, node 1.playerid a delay unit, and
''' 1.playerid.n its parameters (Parameters(n - 1)). Answers GetDirectory, applies the values consumers
''' set and records their subscriptions.
''' </summary>
Public Class RegistryProvider

    Public Const RootNumber As Integer = 1
    ''' <summary>Parameter n of a unit is Parameters(n - 1); the delay state is read only.</summary>
    Public Shared ReadOnly Parameters As String() = {"censor", "postcensor", "cough", "postcough", "delaystate"}

    ''' <summary>
    ''' The parameter number for an AxiaStatus.Status that DelayUnit.SendEmberStatus sends, 0 for none;
    ''' the four delay states are the delay state parameter.
    ''' </summary>
    Public Shared Function ParameterNumber(control As Integer) As Integer
        Select Case control
            Case AxiaStatus.Status.precensor : Return 1
            Case AxiaStatus.Status.postcensor : Return 2
            Case AxiaStatus.Status.cough : Return 3
            Case AxiaStatus.Status.postcough : Return 4
            Case AxiaStatus.Status.build, AxiaStatus.Status.[exit], AxiaStatus.Status.idle, AxiaStatus.Status.indelay : Return 5
        End Select
        Return 0
    End Function

    Public Shared Function GetValue(du As DelayUnit, number As Integer) As Object
        Select Case number
            Case 1 : Return du.Censor
            Case 2 : Return du.CensorPost
            Case 3 : Return du.Cough
            Case 4 : Return du.PostCough
            Case Else : Return System.Enum.GetName(GetType(DelayState.State), du.DelayStatus)
        End Select
    End Function

    ''' <summary>A root holding the one parameter, as sent for a set or a subscribed change.</summary>
    Public Shared Function ParameterUpdate(unit As Integer, number As Integer, value As Object) As GlowContainer
        Dim root As New GlowRootElementCollection
        root.Children.Add(New GlowQualifiedParameter({RootNumber, unit, number}) With {.Identifier = Parameters(number - 1), .Value = value})
        Return root
    End Function

    Private Function UnitNode(du As DelayUnit) As GlowContainer
        Dim node As New GlowQualifiedNode({RootNumber, du.playerid}) With {.Identifier = "DelayUnit_" & du.playerid, .Description = du.DelayUnitName}
        For n As Integer = 1 To Parameters.Length
            node.Children.Add(New GlowQualifiedParameter({RootNumber, du.playerid, n}) With {.Identifier = Parameters(n - 1), .Value = GetValue(du, n), .Access = If(n = 5, 1, 3)})
        Next
        Return node
    End Function

    ''' <summary>
    ''' Each element of the root is a command (for the root itself) or a qualified node or parameter
    ''' that holds a command or, for a parameter, carries a value to set (the reader gives nested ones
    ''' their full path).
    ''' </summary>
    Public Sub ReadGlow(root As GlowContainer, client As EmberClient, delayunits As List(Of DelayUnit), log As ILog)
        For Each element As GlowContainer In root.Children
            Dim path As Integer() = If(element.Path, New Integer() {})
            Dim command As GlowContainer = If(element.Tag = GlowContainer.TagCommand, element, element.Children.Find(Function(c) c.Tag = GlowContainer.TagCommand))
            Dim du As DelayUnit = Nothing
            If path.Length >= 2 AndAlso path(0) = RootNumber Then du = delayunits.Find(Function(x) x.playerid = path(1))
            Dim number As Integer = If(path.Length = 3, path(2), 0)

            If command IsNot Nothing AndAlso command.Number = GlowCommandType.GetDirectory Then
                Dim reply As New GlowRootElementCollection
                If path.Length = 0 Then
                    reply.Children.Add(New GlowQualifiedNode({RootNumber}) With {.Identifier = "ProfanityDelay"})
                ElseIf path.Length = 1 AndAlso path(0) = RootNumber Then
                    For Each unit As DelayUnit In delayunits.ToList()
                        reply.Children.Add(UnitNode(unit))
                    Next
                ElseIf du IsNot Nothing AndAlso path.Length = 2 Then
                    reply.Children.Add(UnitNode(du))
                ElseIf du IsNot Nothing AndAlso number >= 1 AndAlso number <= Parameters.Length Then
                    reply = ParameterUpdate(du.playerid, number, GetValue(du, number))
                End If
                client.Write(reply)
            ElseIf du Is Nothing OrElse number < 1 OrElse number > Parameters.Length Then
                If log IsNot Nothing Then log.Info("[EMBER+] nothing at path " & String.Join(".", path))
            ElseIf command IsNot Nothing AndAlso command.Number = GlowCommandType.Subscribe Then
                If Not client.subscribedlist.Exists(Function(l) l.delayunit = du.playerid AndAlso l.control = number) Then
                    client.subscribedlist.Add(New SubscribedLeaf(du.playerid, number))
                End If
                client.Write(ParameterUpdate(du.playerid, number, GetValue(du, number)))
            ElseIf command Is Nothing AndAlso element.Value IsNot Nothing AndAlso number <= 4 Then
                Select Case number
                    Case 1 : du.Censor = CBool(element.Value)
                    Case 2 : du.CensorPost = CBool(element.Value)
                    Case 3 : du.Cough = CBool(element.Value)
                    Case 4 : du.PostCough = CBool(element.Value)
                End Select
                If log IsNot Nothing Then log.Info("[EMBER+] DelayUnit_" & du.playerid & " " & Parameters(number - 1) & " set to " & CStr(element.Value))
                ' the value set: the Censor getter reads the buffer state until the held audio reaches the output
                client.Write(ParameterUpdate(du.playerid, number, CBool(element.Value)))
                If client.Host IsNot Nothing Then client.Host.RaiseCommand(path)
            End If
        Next
    End Sub
End Class
