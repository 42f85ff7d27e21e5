''' <summary>
''' Carries one channel pair's sample extremes. The values are fixed at construction because every
''' setter is private.
''' </summary>
Public Class MaxSampleEventArgs
    Inherits EventArgs


    ''' <summary>
    ''' The debugger steps over this constructor rather than into it because of the
    ''' DebuggerStepThrough attribute.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Public Sub New(ByVal minValueLeft As Single, ByVal maxValueLeft As Single, minValueRight As Single, maxValueRight As Single)




        ' Arguments arrive as minimum then maximum for each channel, unlike the property order
        ' here; nothing checks that a minimum is at or below its maximum, so swapped arguments are
        ' stored exactly as given.
        Me.MaxSampleLeft = maxValueLeft


        Me.MinSampleLeft = minValueLeft

        Me.MaxSampleRight = maxValueRight


        Me.MinSampleRight = minValueRight


    End Sub

    ''' <summary>
    ''' Each property reads and writes only its own backing field, so the four values stay
    ''' independent of one another after construction.
    ''' </summary>
    Public Property MaxSampleLeft As Single
        Get
            Return Me._maxSampleLeft
        End Get
        Private Set(value As Single)
            Me._maxSampleLeft = value
        End Set
    End Property
    Private _maxSampleLeft As Single


    Private _minSampleLeft As Single
    Public Property MinSampleLeft As Single
        Get
            Return Me._minSampleLeft
        End Get
        Private Set(value As Single)
            Me._minSampleLeft = value
        End Set
    End Property

    Private _maxSampleRight As Single
    Public Property MaxSampleRight As Single
        Get
            Return Me._maxSampleRight
        End Get
        Private Set(value As Single)
            Me._maxSampleRight = value
        End Set
    End Property



    Private _minSampleRight As Single
    Public Property MinSampleRight As Single
        Get
            Return Me._minSampleRight
        End Get
        Private Set(value As Single)
            Me._minSampleRight = value
        End Set
    End Property


End Class
