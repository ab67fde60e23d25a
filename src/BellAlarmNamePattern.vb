''' <summary>
''' Pairs an alarm name with its unparsed pattern text; both are fixed once constructed and default
''' to empty strings.
''' </summary>
Public Class BellAlarmNamePattern
    Dim strName As String = ""
    Dim strPattern As String = ""

    Public Sub New()

    End Sub

    Public Sub New(ByVal Name As String, ByVal Pattern As String)
        strName = Name
        strPattern = Pattern
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return strName
        End Get
    End Property

    Public ReadOnly Property Pattern() As String
        Get
            Return strPattern
        End Get
    End Property

End Class
