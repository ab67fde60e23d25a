''' <summary>
''' Holds one alarm drill's name with the times it starts and is cleared. The times can be changed
''' after construction, but the name is fixed by the constructor.
''' </summary>
Public Class AlarmDrillData

    Dim strAlarmName As String = ""
    ''' <summary>
    ''' No constructor assigns this field, so ClearName returns the empty string.
    ''' </summary>
    Dim strClearName As String = ""
    ''' <summary>
    ''' Nothing gives Date's default value, DateTime.MinValue, so an unset time reads as that value
    ''' rather than as null.
    ''' </summary>
    Dim dtStart As Date = Nothing
    Dim dtClear As Date = Nothing

    Public Sub New()

    End Sub

    Public Sub New(ByVal Name As String, ByVal Start As Date, ByVal Clear As Date)
        strAlarmName = Name
        dtStart = Start
        dtClear = Clear
    End Sub

    Public ReadOnly Property AlarmName() As String
        Get
            Return strAlarmName
        End Get
    End Property

    Public ReadOnly Property ClearName() As String
        Get
            Return strClearName
        End Get
    End Property

    Public Property StartTime() As Date
        Get
            Return dtStart
        End Get
        Set(ByVal Value As Date)
            dtStart = Value
        End Set
    End Property

    Public Property ClearTime() As Date
        Get
            Return dtClear
        End Get
        Set(ByVal Value As Date)
            dtClear = Value
        End Set
    End Property

End Class
