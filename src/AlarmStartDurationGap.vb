''' <summary>
''' Holds one scheduled bell: when it starts, how many seconds it rings and the gap in seconds that
''' follows. All three values can be changed after construction.
''' </summary>
Public Class AlarmStartDurationGap

    ''' <summary>
    ''' Nothing gives Date's default value, DateTime.MinValue, until a start time is set.
    ''' </summary>
    Dim dtStart As Date = Nothing
    Dim intRingSec As Integer = 0
    Dim intGapSec As Integer = 0

    Public Sub New()

    End Sub

    Public Sub New(ByVal Start As Date, ByVal RngSec As Integer, ByVal GpSec As Integer)
        dtStart = Start
        intRingSec = RngSec
        intGapSec = GpSec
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
            Return intRingSec
        End Get
        Set(ByVal Value As Integer)
            intRingSec = Value
        End Set
    End Property

    Public Property Gap() As Integer
        Get
            Return intGapSec
        End Get
        Set(ByVal Value As Integer)
            intGapSec = Value
        End Set
    End Property

End Class
