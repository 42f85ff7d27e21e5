Partial Public Module Helpers

    ''' <summary>
    ''' The value of "KEY:value" in an LWRP line, e.g. get_lwrpval("VER LWRP:1.4 NGPI:8", "NGPI")
    ''' gives "8". A quoted value may hold spaces and is given without its quotes. "" when absent.
    ''' </summary>
    Public Function get_lwrpval(line As String, key As String) As String
        Dim m = System.Text.RegularExpressions.Regex.Match(line, "(?:^|\s)" & System.Text.RegularExpressions.Regex.Escape(key) & ":(""[^""]*""|\S*)")
        If Not m.Success Then Return ""
        Return m.Groups(1).Value.Trim(""""c)
    End Function

    ''' <summary>The guid of the blade whose link is conn; "" when conn is no blade's link.</summary>
    Public Function GetWSServerGUID(dict As Dictionary(Of WSServerGroup, TCPConnection), conn As TCPConnection) As String
        Dim server = GetWSServerGroup(dict, conn)
        If server.Key Is Nothing Then Return ""
        Return server.Key._guid
    End Function

    ''' <summary>The blade entry whose link is conn; Key is Nothing when there is none.</summary>
    Public Function GetWSServerGroup(dict As Dictionary(Of WSServerGroup, TCPConnection), conn As TCPConnection) As KeyValuePair(Of WSServerGroup, TCPConnection)
        For Each kvp As KeyValuePair(Of WSServerGroup, TCPConnection) In dict.ToArray
            If kvp.Value Is conn Then Return kvp
        Next
        Return Nothing
    End Function

End Module
