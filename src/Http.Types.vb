Partial Public Class Http

    Public Enum bootstrapTheme
        light
        dark
    End Enum

    'These are the handler types of the events we raise when the players inside of the app change
    Public Delegate Sub AxiaUpdateEventHandler(ByRef player As DelayUnit)
    Public Delegate Sub SaveSettingsEventHandler()
    Public Delegate Sub AddNewPlayerEventHandler()
    ''' <summary>
    ''' Only deletion carries an argument; the save and add handlers take none.
    ''' </summary>
    Public Delegate Sub DeletePlayerEventHandler(guid As String)

End Class
