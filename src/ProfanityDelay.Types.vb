' Holds the service's shared data types: a sort-order enum, a server group record, a licence and
' grace-period tracker, an Axia GPIO status holder and a settings-reload wrapper. Licence keeps
' its grace-period state in the first record of the LiteDB "graceperiod" collection. Each stored
' field goes through PasswordHash.Encode on write and PasswordHash.Decode on read. Assigning tlli
' picks the path: a present licence cancels the grace period, and a missing one starts or resumes
' it. A daily timer then checks expiry and raises sendEmail and EventGracePeriodExpired. The
' constructor must supply the database before tlli is assigned, because the setter reads it.
Imports System.Configuration
Imports NLog
Imports System.Threading
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports NAudio
Imports NAudio.Wave

Imports LameDLLWrap
Imports System.Net.Mail
Imports System.Data.SqlClient

Imports MimeKit
Imports MailKit.Net.Smtp

Imports System.Media
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Timers
Imports EmberLib
Imports EmberLib.Framing
Imports EmberLib.Glow
Imports EmberLib.Glow.Framing
Imports EmberLib.Glow.DataStructures
Imports EmberLib.Glow.Types
Imports WebSocketSharp
Imports Newtonsoft.Json
Imports System.Security.Types
Imports System.ComponentModel
Imports log4net
Imports System.Deployment.Application
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Text.Encoding
Imports TreeksLicensingLibraryCore
Imports TreeksLicensingLibraryCore.TLLInterface
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Renci.SshNet.Sftp
Imports Renci.SshNet
Imports Renci.SshNet.Common
Imports Renci.SshNet.Messages.Transport
Imports System.Xml.Serialization
Imports System.Data.SqlTypes
Imports System.Text.Unicode
Imports HttpMultipartParser
Imports System.Web.UI
Imports System.Configuration.Install
Imports System.ServiceProcess


Partial Public Class ProfanityDelay
    Inherits ServiceProcess.ServiceBase

    ''' <summary>
    ''' Four orderings, by name or by id, each ascending or descending.
    ''' </summary>
    Public Enum Sorting
        NAME_ASC
        NAME_DESC
        ID_ASC
        ID_DESC
    End Enum

End Class


    'Profanity Settings - classes that store settings as well as all other objects that are used to store and send information between server and client

    Public Class WSServerGroup
        ''' <summary>
        ''' An empty _guid gets a fresh GUID. So does Nothing, because VB compares a Nothing string
        ''' as equal to "". Any other value is kept as given, so callers can rebuild a group with a
        ''' stable id.
        ''' </summary>
        Public Sub New(ByVal groupname As String, ByVal _guid As String, friendlyname As String)
            If _guid = "" Then
                Me._guid = Guid.NewGuid.ToString
            Else
                Me._guid = _guid
            End If
            Me.name = friendlyname
            Me.groupname = groupname
        End Sub
        Public groupname As String = ""
        Public name As String = ""
        Public _guid As String

        Public sliocount As Integer = 192
        Public model As String = ""
        Public version As String = ""
    End Class




    ''' <summary>
    ''' Decides whether the licence or the grace period allows the service to run. It tracks the
    ''' grace window in memory, mirrors it to the database and raises events for notification
    ''' emails, expiry and disabling the check timer.
    ''' </summary>
    Public Class Licence
        Public _tlli As TreeksLicensingLibraryCore.TLLInterface.TLLInterface
        Public PlayerCount As Integer = 0
        Private log As log4net.ILog
        Private gracePeriodExpired As Boolean = False
        Private db As LiteDB.LiteDatabase
        Public loginpassword As String = ""
        Public isValid As Boolean = False
        Public _disabletimer As Boolean = False
        Public Event sendEmail(ByVal subject As String, ByVal msgbody As String)
        Private _isGracePeriodEnabled As Boolean = False
        Private _gracePeriodStart As Date
        Private _gracePeriodEnd As Date
        Private _gracePeriodTime As New System.TimeSpan(30, 0, 0, 0)
        ''' <summary>
        ''' This starts as True, so isGracePeriodExpired reports expired until the tlli setter or
        ''' cancelGracePeriod changes it.
        ''' </summary>
        Private _gracePeriodExpired As Boolean = True
        Private _hardwareID As String
        Private gTimer As Timers.Timer
        Public Event EventGracePeriodExpired()

        ReadOnly Property isGracePeriodExpired As Boolean
            Get
                Return _gracePeriodExpired
            End Get
        End Property
        ReadOnly Property isGracePeriodEnabled As Boolean
            Get
                Return _isGracePeriodEnabled
            End Get
        End Property
        ReadOnly Property GetRemainingPeriod As String
            Get
                ' Measures end minus start, not end minus now. A window stored as 30 days apart
                ' therefore reports "30 Days" no matter how much of it has passed.
                Return Math.Round((_gracePeriodEnd.Subtract(_gracePeriodStart)).TotalDays) & " Days"
            End Get
        End Property
        ''' <summary>
        ''' Marks the stored record as expired and no longer in grace, so the next start reads it
        ''' back as expired. The indexer yields Nothing on an empty collection, which takes the
        ''' error-log branch.
        ''' </summary>
        Public Sub updateGraceExpired()
            Dim col = Me.db.GetCollection(Of gracePeriod)("graceperiod")
            col.EnsureIndex(Function(x) x._guid)
            Dim _gracePeriod = col.FindAll()(0)
            If _gracePeriod IsNot Nothing Then
                _gracePeriod.isExpired = PasswordHash.Encode("True")
                _gracePeriod.isGracePeriod = PasswordHash.Encode("False")
                col.Update(_gracePeriod)
            Else
                Me.log.Error("Unable to update Database with Grace Period Expired Data")
            End If
        End Sub
        ''' <summary>
        ''' Returns the first grace record, or Nothing when the collection is empty;
        ''' setInitialGracePeriod treats Nothing as a first run.
        ''' </summary>
        Public Function getDatabaseData() As gracePeriod
            Dim col = Me.db.GetCollection(Of gracePeriod)("graceperiod")
            col.EnsureIndex(Function(x) x._guid)
            Dim results = col.FindAll()
            If results.Count > 0 Then
                Return results(0)
            Else
                Return Nothing
            End If
        End Function


        ''' <summary>
        ''' The setter does all licence evaluation, so it must run after the constructor has set db
        ''' and log. Hardware id and player count are read in both branches. Only the branch without
        ''' a licence can clear isValid, and only when the grace period is already expired.
        ''' </summary>
        Property tlli As TreeksLicensingLibraryCore.TLLInterface.TLLInterface
            Get
                Return Me._tlli
            End Get
            Set(value As TreeksLicensingLibraryCore.TLLInterface.TLLInterface)
                Me._tlli = value
                _hardwareID = Me._tlli.HWID.ActualHardwareID.ToString
                If Me._tlli.MyLicense IsNot Nothing Then
                    PlayerCount = getPlayerCount()
                    _isGracePeriodEnabled = False
                    cancelGracePeriod()
                Else
                    _isGracePeriodEnabled = True
                    PlayerCount = getPlayerCount()
                    setInitialGracePeriod(getDatabaseData)
                    If _gracePeriodExpired = True Then
                        isValid = False
                    End If
                End If
            End Set
        End Property
        ''' <summary>
        ''' Ends any grace period. It stops, unhooks and disposes the timer before touching storage
        ''' so no later tick can mark the licence expired. An existing record is reset with start
        ''' equal to end at the current time. With no record, a new one is inserted from the
        ''' in-memory dates.
        ''' </summary>
        Public Sub cancelGracePeriod()
            Dim col = Me.db.GetCollection(Of gracePeriod)("graceperiod")
            col.EnsureIndex(Function(x) x._guid)
            Dim _gracePeriod = col.FindAll()(0)
            _isGracePeriodEnabled = False
            _gracePeriodExpired = False
            If gTimer IsNot Nothing Then
                gTimer.Stop()
                gTimer.Enabled = False
                RemoveHandler gTimer.Elapsed, AddressOf Me.graceTimerElapsed
                gTimer.Dispose()
            End If

            If _gracePeriod IsNot Nothing Then
                _gracePeriod.datetimeStart = PasswordHash.Encode(DateTime.UtcNow)
                _gracePeriod.datetimeEnd = PasswordHash.Encode(DateTime.UtcNow)
                _gracePeriod.isExpired = PasswordHash.Encode("False")
                _gracePeriod.hardwareID = PasswordHash.Encode(Me.tlli.HWID.ActualHardwareID)
                _gracePeriod.isGracePeriod = PasswordHash.Encode("False")
                _gracePeriod.playerCount = PasswordHash.Encode(Me.PlayerCount.ToString)
                col.Update(_gracePeriod)
            Else
                _gracePeriod = New gracePeriod
                _gracePeriod.datetimeEnd = PasswordHash.Encode(Me._gracePeriodEnd)
                _gracePeriod.datetimeStart = PasswordHash.Encode(Me._gracePeriodStart)
                _gracePeriod.hardwareID = PasswordHash.Encode(Me.tlli.HWID.ActualHardwareID)
                _gracePeriod.isExpired = PasswordHash.Encode("False")
                _gracePeriod.isGracePeriod = PasswordHash.Encode("False")
                _gracePeriod.playerCount = PasswordHash.Encode(Me.getPlayerCount.ToString)
                col.Insert(_gracePeriod)
                Me.log.[Error]("Unable to find database Entry, new Entry has been created")
            End If
        End Sub
        ''' <summary>
        ''' Persists the current in-memory window and flags it as an active grace period. A newly
        ''' inserted record is also flagged expired, unlike an updated one, whose expired field is
        ''' left as it was.
        ''' </summary>
        Public Sub updateDatabaseTime()
            Dim col = Me.db.GetCollection(Of gracePeriod)("graceperiod")
            col.EnsureIndex(Function(x) x._guid)
            Dim _gracePeriod = col.FindAll()(0)
            If _gracePeriod IsNot Nothing Then
                _gracePeriod.datetimeStart = PasswordHash.Encode(Me._gracePeriodStart)
                _gracePeriod.datetimeEnd = PasswordHash.Encode(Me._gracePeriodEnd)
                _gracePeriod.isGracePeriod = PasswordHash.Encode("True")
                col.Update(_gracePeriod)
            Else
                _gracePeriod = New gracePeriod
                _gracePeriod.datetimeEnd = PasswordHash.Encode(Me._gracePeriodEnd)
                _gracePeriod.datetimeStart = PasswordHash.Encode(Me._gracePeriodStart)
                _gracePeriod.isGracePeriod = PasswordHash.Encode("True")
                _gracePeriod.isExpired = PasswordHash.Encode("True")
                col.Insert(_gracePeriod)
                Me.log.[Error]("Unable to find database Entry, new Entry has been created")
            End If
        End Sub
        ''' <summary>
        ''' Acts only when _isGracePeriodEnabled is set. Otherwise it just logs the existing start.
        ''' </summary>
        Public Sub setInitialGracePeriod(ByVal gracePeriod As gracePeriod)
            Me.log.Info("Attempting to Set Intial Grace Period - reading from Database first")
            If _isGracePeriodEnabled = True Then

                ' With no stored record, the 30-day window exists in memory only, and
                ' _gracePeriodExpired keeps its current value.
                If gracePeriod Is Nothing Then
                    _gracePeriodStart = Date.UtcNow()
                    _gracePeriodEnd = _gracePeriodStart.AddDays(30)
                Else

                    ' A record that is not in grace starts a new 30-day window from now and writes
                    ' it back. A record already in grace keeps its stored dates, so restarts do
                    ' not extend the window.
                    If PasswordHash.Decode(gracePeriod.isGracePeriod) = "False" Then
                        'no grace period set
                        _gracePeriodStart = Date.UtcNow()
                        _gracePeriodEnd = _gracePeriodStart.AddDays(30)
                        updateDatabaseTime()
                    Else
                        'already set use database info for start
                        _gracePeriodStart = DateTime.Parse(PasswordHash.Decode(gracePeriod.datetimeStart))
                        _gracePeriodEnd = DateTime.Parse(PasswordHash.Decode(gracePeriod.datetimeEnd))

                    End If
                    ' Any decoded text other than "False" counts as expired.
                    If PasswordHash.Decode(gracePeriod.isExpired) = "False" Then
                        _gracePeriodExpired = False
                    Else
                        _gracePeriodExpired = True
                    End If


                End If
                RaiseEvent sendEmail("Grace Period", "Grace Period Enabled - Period Remaining - " & GetRemainingPeriod)
                Me.log.Info("Grace Period Set Start - " & _gracePeriodStart.ToString)
                Me.log.Info("Grace Period Set End - " & _gracePeriodEnd.ToString)
                ' A daily check is scheduled only while not expired. An expired period only sends
                ' the disabled notice.
                If Not _gracePeriodExpired Then
                    gTimer = New Timers.Timer
                    gTimer.Enabled = True
                    ' 24 hours gives an interval of 86,400,000 ms.
                    gTimer.Interval = New System.TimeSpan(24, 0, 0).TotalMilliseconds
                    AddHandler gTimer.Elapsed, AddressOf Me.graceTimerElapsed
                    gTimer.Start()
                Else
                    RaiseEvent sendEmail("Grace Period", "Grace Period Expired - Delay has been disabled")
                End If
            Else
                Me.log.Info("Setting Grace Period Failed as this was set on - " & _gracePeriodStart.ToString)
            End If

        End Sub

        ''' <summary>
        ''' With a licence, the first allowed feature is read as "COUNT=n" and the text after the
        ''' prefix is implicitly converted to Integer. For example, "COUNT=4" returns 4. A demo
        ''' licence with no features returns 1, and any other licence returns 0. Without a licence,
        ''' the stored count is decoded, and any failure, including a missing record, returns 0.
        ''' </summary>
        Public Function getPlayerCount() As Integer
            If Me._tlli.MyLicense IsNot Nothing Then
                If Me._tlli.MyLicense.AllowedFeatures.Count > 0 Then
                    Return Me._tlli.MyLicense.AllowedFeatures(0).Replace("COUNT=", "")
                ElseIf Me._tlli.MyLicense.IsDemo = True Then
                    Return 1
                Else
                    Return 0
                End If
            Else
                Try
                    Dim col = Me.db.GetCollection(Of gracePeriod)("graceperiod")
                    col.EnsureIndex(Function(x) x._guid)
                    Dim gracePeriod = col.FindAll()(0)
                    Return PasswordHash.Decode(gracePeriod.playerCount)

                Catch ex As Exception
                    Return 0
                End Try
            End If
        End Function

        ''' <summary>
        ''' Runs on each daily tick. Once the current UTC time passes _gracePeriodEnd, it flags
        ''' expiry, stops the timer, persists the change and then raises both events. Before that it
        ''' only sends a reminder email with the window length.
        ''' </summary>
        Public Sub graceTimerElapsed(ByVal sender As Object, ByVal e As EventArgs)

            If _isGracePeriodEnabled = True Then
                If Date.Compare(Date.UtcNow, _gracePeriodEnd) > 0 Then
                    Me.log.Info("Grace Period has Elapsed - Delay Functionality Disabled")
                    _gracePeriodExpired = True
                    gTimer.Stop()
                    gTimer.Enabled = False
                    updateGraceExpired()
                    RaiseEvent sendEmail("Grace Period", "Grace Period Expired - Delay has been disabled")
                    RaiseEvent EventGracePeriodExpired()

                Else
                    RaiseEvent sendEmail("Grace Period", "Grace Period Enabled - Period Remaining - " & _gracePeriodEnd.Subtract(_gracePeriodStart).TotalDays & " Days")
                End If
            End If
        End Sub

        ''' <summary>
        ''' The setter ignores the value it is given: any assignment turns the grace period on.
        ''' </summary>
        Public Property GraceTimer As Boolean
            Get
                Return _isGracePeriodEnabled
            End Get
            Set(value As Boolean)
                _isGracePeriodEnabled = True
            End Set
        End Property


        Public Event DisableCheckTimer()
        ''' <summary>
        ''' The setter stores nothing; assigning True only raises DisableCheckTimer. The getter
        ''' returns _disabletimer, which is changed only by direct field access.
        ''' </summary>
        Public Property DisableTimer As Boolean
            Get
                Return Me._disabletimer
            End Get
            Set(value As Boolean)
                If value Then
                    RaiseEvent DisableCheckTimer()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Only stores the dependencies; no database read happens until tlli is assigned.
        ''' </summary>
        Public Sub New(log As ILog, db As LiteDB.LiteDatabase)
            Me.db = db
            Me.log = log
        End Sub
    End Class

    ''' <summary>
    ''' Holds the status fields reported by an Axia device together with its TCP connection and a
    ''' retry counter. useAxia switches off after too many failed connects.
    ''' </summary>
    Public Class AxiaGPIO
        Public ngpo As Integer = 0
        Public ngpi As Integer = 0
        Public nsrc As String = ""
        Public ndst As String = ""
        Public devn As String = ""
        Public sysv As String = ""
        Public lwrp As String = ""
        ''' <summary>
        ''' Declared as Object but always set and read through the Boolean property AxiaConnected,
        ''' which converts in both directions.
        ''' </summary>
        Public _axiaconnected As Object = False
        Public guid As Guid = Guid.NewGuid
        Public useAxia As Boolean = True

        Private _connectCounter As Integer = 0
        Public connectMax As Integer = 10
        ''' <summary>
        ''' Counts failed links since the last connect. Past connectMax, useAxia is turned off and the
        ''' count restarts at 0.
        ''' </summary>
        Public Property connectCounter As Integer
            Get
                Return _connectCounter
            End Get
            Set(value As Integer)
                _connectCounter = value
                ' The check is strictly greater than, so with connectMax 10 the eleventh increment
                ' disables Axia use. A value of 10 is kept.
                If _connectCounter > connectMax Then
                    useAxia = False
                    _connectCounter = 0
                End If
            End Set
        End Property
        Public _connection As TCPConnection
        ''' <summary>
        ''' ByRef has no extra effect here: only the reference is stored, exactly as the connection
        ''' setter does.
        ''' </summary>
        Public Sub AddConnection(ByRef tcpconnection As TCPConnection)
            _connection = tcpconnection
        End Sub
        ''' <summary>
        ''' Resets only the reported status. The connection, guid, useAxia and connect counter are
        ''' left untouched.
        ''' </summary>
        Public Sub ClearStatus()
            ngpo = 0
            ngpi = 0
            nsrc = ""
            ndst = ""
            devn = ""
            sysv = ""
            lwrp = ""
        End Sub
        Public Property connection As TCPConnection
            Get

                Return Me._connection
            End Get
            Set(value As TCPConnection)
                Me._connection = value
            End Set
        End Property
        Public Property AxiaConnected As Boolean
            Get
                Return _axiaconnected
            End Get
            Set(value As Boolean)
                _axiaconnected = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Bundles a list of delay units with a flag telling the receiver whether to reload them.
    ''' </summary>
    Public Class ReloadSettings
        Public delayunits As List(Of DelayUnit)
        Public reload As Boolean
    End Class
