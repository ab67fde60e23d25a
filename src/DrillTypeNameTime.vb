''' <summary>
''' Holds a drill's name, a time and an alarm flag, fixed at construction and read-only afterward.
''' The parameterless constructor leaves IsAlarm True, an empty name and today's date at midnight,
''' while the other defaults IsAlarm to False.
''' </summary>
Public Class DrillTypeNameTime

    Private blnIsAlarm As Boolean = True
    Private strName As String = ""
    Private dtTime As DateTime = Today.Date

    Public ReadOnly Property IsAlarm() As Boolean
        Get
            Return blnIsAlarm
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return strName
        End Get
    End Property

    Public ReadOnly Property Time() As DateTime
        Get
            Return dtTime
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Sub New(ByVal Name As String, ByVal Time As DateTime, Optional ByVal IsAlarm As Boolean = False)
        blnIsAlarm = IsAlarm
        strName = Name
        dtTime = Time
    End Sub

End Class
