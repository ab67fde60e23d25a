''' <summary>
''' Holds a bell's start time and its ring length in seconds; both can be changed after
''' construction.
''' </summary>
Public Class BellStartAndDuration
    Dim dtStart As Date = Nothing
    ''' <summary>
    ''' The length is in seconds here, not milliseconds as reported by
    ''' AlarmBellRingAndPauseDuration.
    ''' </summary>
    Dim intSecond As Integer = 0

    Public Sub New()

    End Sub

    Public Sub New(ByVal Start As Date, ByVal Sec As Integer)
        dtStart = Start
        intSecond = Sec
    End Sub

    Public Property StartTime() As Date
        Get
            Return dtStart
        End Get
        Set(ByVal Value As Date)
            dtStart = Value
        End Set
    End Property

    Public Property BellDuration() As Integer
        Get
            Return intSecond
        End Get
        Set(ByVal Value As Integer)
            intSecond = Value
        End Set
    End Property

End Class
