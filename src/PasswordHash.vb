''' <summary>
''' Reversible encoding of stored passwords and grace data. Decode(Encode(x)) gives x back.
''' </summary>
Public Class PasswordHash

    Public Shared Function Encode(value As String) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(value))
    End Function

    Public Shared Function Decode(value As String) As String
        Return Encoding.UTF8.GetString(Convert.FromBase64String(value))
    End Function

End Class
