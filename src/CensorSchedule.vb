''' <summary>
''' Holds two identical schedule shapes, CensorSchedule and FillSchedule, while Schedules itself is
''' empty. Each schedule stores a name, a filename, start and end time strings, and an integer day
''' mask. Assigning the mask through DaysofWeek also sets seven per-day Boolean fields. Each
''' constructor routes its mask through that property and stamps the instance with a new GUID
''' string.
''' </summary>
Public Class Schedules

End Class

Public Class CensorSchedule
    Public name As String
    Public filename As String

    ''' <summary>
    ''' Bit 1 is Monday and each doubling is the next day, up to 64 for Sunday; for example, 31
    ''' (1+2+4+8+16) sets Monday through Friday True and Saturday and Sunday False.
    ''' </summary>
    Property DaysofWeek As Integer
        Get
            Return _daysofweek
        End Get
        Set(value As Integer)

            ' An And result that is not zero converts to True, so each test checks only its own
            ' bit.
            If value And 1 Then
                monday = True
            Else
                monday = False
            End If
            If value And 2 Then
                tuesday = True
            Else
                tuesday = False
            End If
            If value And 4 Then
                wednesday = True
            Else
                wednesday = False
            End If
            If value And 8 Then
                thursday = True
            Else
                thursday = False
            End If
            If value And 16 Then
                friday = True
            Else
                friday = False
            End If
            If value And 32 Then
                saturday = True
            Else
                saturday = False
            End If
            If value And 64 Then
                sunday = True
            Else
                sunday = False
            End If

            ' The getter returns this raw value and never the flags, so writing a day field
            ' directly leaves DaysofWeek unchanged; bits above 64 are kept here but set no flag.
            _daysofweek = value

        End Set
    End Property
    Private _daysofweek As Integer
    Public starttime As String
    Public endtime As String

    Public guid As String

    Public Sub New(name As String, filename As String, daysofweek As Integer, starttime As String, endtime As String)
        Me.name = name
        Me.filename = filename

        ' Assigning the property instead of _daysofweek makes the setter fill the day flags.
        Me.DaysofWeek = daysofweek

        Me.starttime = starttime
        Me.endtime = endtime

        ' Each construction gets a new random GUID, so two schedules with equal fields still
        ' differ by guid.
        Me.guid = System.Guid.NewGuid.ToString


    End Sub
    ''' <summary>
    ''' These initializers run before the constructor body, so the DaysofWeek assignment there
    ''' overwrites them.
    ''' </summary>
    Public monday As Boolean = False
    Public tuesday As Boolean = False
    Public wednesday As Boolean = False
    Public thursday As Boolean = False
    Public friday As Boolean = False
    Public saturday As Boolean = False
    Public sunday As Boolean = False

End Class


Public Class FillSchedule
    Public name As String
    Public filename As String

    ''' <summary>
    ''' Uses the same bit layout as CensorSchedule, from 1 for Monday to 64 for Sunday.
    ''' </summary>
    Property DaysofWeek As Integer
        Get
            Return _daysofweek
        End Get
        Set(value As Integer)

            If value And 1 Then
                monday = True
            Else
                monday = False
            End If
            If value And 2 Then
                tuesday = True
            Else
                tuesday = False
            End If
            If value And 4 Then
                wednesday = True
            Else
                wednesday = False
            End If
            If value And 8 Then
                thursday = True
            Else
                thursday = False
            End If
            If value And 16 Then
                friday = True
            Else
                friday = False
            End If
            If value And 32 Then
                saturday = True
            Else
                saturday = False
            End If
            If value And 64 Then
                sunday = True
            Else
                sunday = False
            End If

            _daysofweek = value

        End Set
    End Property
    Private _daysofweek As Integer
    Public starttime As String
    Public endtime As String

    Public guid As String

    Public Sub New(name As String, filename As String, daysofweek As Integer, starttime As String, endtime As String)
        Me.name = name
        Me.filename = filename

        ' Goes through the property so the day flags match the mask.
        Me.DaysofWeek = daysofweek

        Me.starttime = starttime
        Me.endtime = endtime

        Me.guid = System.Guid.NewGuid.ToString


    End Sub
    Public monday As Boolean = False
    Public tuesday As Boolean = False
    Public wednesday As Boolean = False
    Public thursday As Boolean = False
    Public friday As Boolean = False
    Public saturday As Boolean = False
    Public sunday As Boolean = False

End Class
