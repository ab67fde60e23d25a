''' <summary>
''' Stores one ring-then-pause step of a bell pattern in whole seconds and reports both lengths in
''' milliseconds; for example, 10 seconds becomes 10000.
''' </summary>
Public Class AlarmBellRingAndPauseDuration

    Dim lngRingSec As Long = 0
    Dim lngPauseSec As Long = 0

    Public Sub New()

    End Sub

    Public Sub New(ByVal lngRing As Long, ByVal lngPause As Long)
        lngRingSec = lngRing
        lngPauseSec = lngPause
    End Sub

    Public ReadOnly Property RingDurationMilliSec() As Long
        Get
            Return lngRingSec * 1000
        End Get
    End Property

    Public ReadOnly Property PauseDurationMilliSec() As Long
        Get
            Return lngPauseSec * 1000
        End Get
    End Property

End Class
