Partial Public Class ProfanityDelay

    ''' <summary>
    ''' A "CFG GPO port ..." line describes how the node configures one GPO port; it is logged (the
    ''' caller passes the line on to the web clients).
    ''' </summary>
    Public Sub ProcessCFGGPO(line As String)
        axialogger.Info("Axia GPO Config - " & line)
    End Sub

    ''' <summary>A "GPO port pins" line from the node: its present GPO state is kept in gpolist.</summary>
    Public Sub ProcessGPOMessage(line As String)
        UpdateGlobalGPO(line)
    End Sub

    ''' <summary>
    ''' A "GPI port pins" line: for every unit listing the port among its control ports, each pin
    ''' that changed since the last line for the port runs its action ('l' active, 'h' inactive).
    ''' A port no unit lists changes nothing. Call before UpdateGlobalGPI stores the new state.
    ''' </summary>
    Public Sub ProcessGPIMessage(line As String)
        Dim msg As String = line.Trim.Replace("GPI ", "")
        If msg.IndexOf(" ") < 0 Then Exit Sub
        Dim gpinum As Integer
        If Not Integer.TryParse(Left(msg, msg.IndexOf(" ")), gpinum) Then Exit Sub
        Dim newstate As String = Right(msg, 5).ToLower
        Dim oldstate As String = "hhhhh"
        If gpilist.ContainsKey(gpinum) Then oldstate = gpilist(gpinum).ToLower

        For Each du As DelayUnit In DelayUnits.ToArray
            For Each port As AxiaControl In du.ControlPorts.FindAll(Function(x) x._port = gpinum)
                Dim pins As AxiaControl.ControlType() = {port._pin1, port._pin2, port._pin3, port._pin4, port._pin5}
                For p As Integer = 0 To Math.Min(newstate.Length, pins.Length) - 1
                    Dim active As Boolean = newstate(p) = "l"c
                    If active <> (oldstate(p) = "l"c) Then
                        axialogger.Info("Axia GPI " & gpinum & " pin " & (p + 1) & " - " & pins(p).ToString & " " & If(active, "on", "off") & " - DelayUnit " & du.playerid)
                        Try
                            du.RunControl(pins(p), active)
                        Catch ex As Exception
                            axialogger.Error("Axia GPI action failed - " & ex.Message)
                        End Try
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' A blade's "&lt;SLIOEVENT|SLIO:port|LVL:n&gt;" line: every unit with a Wheatstone control
    ''' port of that number on this blade runs the port's action (LVL:1 active, LVL:0 inactive).
    ''' </summary>
    Public Sub ProcessSLIOEvent(line As String, guid As String)
        Dim port As Integer = -1
        Dim level As String = ""
        Dim body As String = line.Trim.Replace("<", "").Replace(">", "")
        For Each part As String In body.Split("|"c)
            Dim kv As String() = part.Split(":"c)
            If kv.Length = 2 Then
                Select Case kv(0).Trim.ToUpper
                    Case "SLIOEVENT", "SLIO"
                        Integer.TryParse(kv(1).Trim, port)
                    Case "LVL"
                        level = kv(1).Trim
                End Select
            End If
        Next
        If port < 0 OrElse level = "" Then Exit Sub
        Dim active As Boolean = level <> "0"

        For Each du As DelayUnit In DelayUnits.ToArray
            For Each ctl As WSControl In du.WSControlPorts.FindAll(Function(x) x._port = port AndAlso x._server._guid = guid)
                wslogger.Info("Wheatstone SLIO " & port & " - " & ctl.type.ToString & " " & If(active, "on", "off") & " - DelayUnit " & du.playerid)
                Try
                    du.RunControl(ctl.type, active)
                Catch ex As Exception
                    wslogger.Error("Wheatstone SLIO action failed - " & ex.Message)
                End Try
            Next
        Next
    End Sub

End Class
