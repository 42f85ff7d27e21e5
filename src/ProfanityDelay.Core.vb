Partial Public Class ProfanityDelay

    ''' <summary>
    ''' Read from the syslogEnabled setting by LoadSettings, which then turns the UDP log appender
    ''' on or off with it.
    ''' </summary>
    Public syslogEnabled As Boolean

    ''' <summary>
    ''' Only creates empty collections and unstarted timers; LoadSettings sets the timer intervals
    ''' and Elapsed handlers on first load, so the timers must not be started before that.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        DelayUnits = New DelayList(Of DelayUnit)
        LameList = New List(Of PlayerLameClass)
        AsioClear = New Queue(Of AsioClearObject)
        AxiaGpioObj = New AxiaGPIO
        mailGroups = New List(Of EmailGroup)
        wheatstoneblades = New Dictionary(Of WSServerGroup, TCPConnection)
        wsServerGroups = New List(Of WSServerGroup)
        gpilist = New Dictionary(Of Integer, String)
        gpolist = New Dictionary(Of Integer, String)
        logpurge = New Timers.Timer
        licencetimer = New Timers.Timer
        wsheartbeat = New Timers.Timer
    End Sub

    ''' <summary>
    ''' Stops what OnStart and LoadSettings started, so the process ends once the service host
    ''' returns.
    ''' </summary>
    Protected Overrides Sub OnStop()
        logger.Info("Stopping Broadcast Delay Service")
        ' Waits at most 10 seconds for a settings load or reload still running, then carries on
        ' whether or not it finished.
        If DelayUnitThread IsNot Nothing Then DelayUnitThread.Join(10000)
        logpurge.Stop()
        licencetimer.Stop()
        wsheartbeat.Stop()
        ' Takes the same lock as ReloadAllPlayersThreadSafe, so a reload cannot clear the list
        ' while units are being stopped here.
        SyncLock DelayUnits
            For Each unit As DelayUnit In DelayUnits
                unit.StopDelayUnit()
            Next
            DelayUnits.Clear()
        End SyncLock
        If _asioout IsNot Nothing Then
            _asioout.StopAsio()
            ' Clearing the reference makes the later Nothing checks in ReloadPlayer and
            ' LoadSettings skip the stopped output.
            _asioout = Nothing
        End If
        StopEmberPlus()
        StopAxiaGPIO()
        For Each blade As TCPConnection In wheatstoneblades.Values
            blade.Disconnect()
        Next
        If HTTPThread IsNot Nothing Then HTTPThread.Join(10000)
        If http IsNot Nothing Then http.Stop()
        tcpControlFail = 6
        StopBdsControlServer()
        If db IsNot Nothing Then db.Dispose()
    End Sub

    ''' <summary>True when the ASIO driver lists at least one driver.</summary>
    Public Function CheckASIO() As Boolean
        Try
            ' Any exception counts as no driver, and LoadSettings then switches to WAVEOUT and
            ' saves that mode.
            Return ccsAsio.ccsAsioOutDriver.GetDriverNames().Length > 0
        Catch ex As Exception
            logger.Info("Error Getting Asio Driver ~ Error " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>The player count that the given licence allows, read as the Licence class reads it.</summary>
    Public Function GetPlayerCount(licence As TreeksLicensingLibraryCore.TLLInterface.TLLInterface) As Integer
        ' A separate Licence is built around the given interface, so CheckLicenceThreaded can read
        ' a freshly activated licence without changing EPLicence.
        Return New Licence(logger, db) With {._tlli = licence}.getPlayerCount()
    End Function

    Private Sub DelayListOnAdd(sender As Object, e As EventArgs)
        logger.Debug("Delay unit added")
    End Sub

    Private Sub DelayListEmpty(sender As Object, e As EventArgs)
        logger.Debug("No delay units loaded")
    End Sub

End Class
