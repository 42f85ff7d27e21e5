Partial Public Module Helpers

    ''' <summary>
    ''' The text after "label=" in a control command argument, e.g. GetSetState("CENSOR=TRUE", "CENSOR")
    ''' gives "TRUE". An argument without "label=" gives "".
    ''' </summary>
    Public Function GetSetState(str As String, label As String) As String
        Dim i As Integer = str.IndexOf(label & "=")
        If i < 0 Then Return ""
        Return str.Substring(i + label.Length + 1).Trim
    End Function

    ''' <summary>
    ''' A copy of the bytes for a log line: every byte outside printable ASCII (CR, LF and TAB
    ''' kept) becomes ".". The length stays the same.
    ''' </summary>
    Public Function ConvertNonAscii(data As Byte()) As Byte()
        Dim result(data.Length - 1) As Byte
        For i As Integer = 0 To data.Length - 1
            Dim b As Byte = data(i)
            If (b >= 32 AndAlso b < 127) OrElse b = 13 OrElse b = 10 OrElse b = 9 Then
                result(i) = b
            Else
                result(i) = 46
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' The text form of a sender's init message, as Settings.xml stores it: CR and LF are written
    ''' as the two characters \r and \n, which the initMsgString setters turn back into bytes.
    ''' </summary>
    Public Function asciiOctets2String(data As Byte()) As String
        If data Is Nothing Then Return ""
        Return System.Text.Encoding.UTF8.GetString(data).Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Function

End Module
