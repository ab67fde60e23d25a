Namespace Global.iBell_Plus_Lib
    ''' <summary>
    ''' The settings row of the SystemInfo table. Device types: 1 electric bell, 2 audio speaker,
    ''' 3 both.
    ''' </summary>
    Public Class SystemData
        ''' <summary>
        ''' Starts at 0, which is outside the 1 to 3 device codes, so a new instance has no device
        ''' until a value is assigned.
        ''' </summary>
        Dim intBellDeviceType As Integer = 0
        ''' <summary>
        ''' This also defaults to 0. The setter below stores any integer, so nothing in this class
        ''' keeps the value within 1 to 3.
        ''' </summary>
        Dim intAlarmDeviceType As Integer = 0
        ''' <summary>
        ''' This stays Nothing until assigned, unlike the string fields of User, so callers must
        ''' check for Nothing before using it as text.
        ''' </summary>
        Dim strRelayPort As String = Nothing
        ''' <summary>
        ''' Both this flag and the mobile alarm flag below start as False and stay off until set.
        ''' </summary>
        Dim blnVerifyingUser As Boolean = False
        Dim blnSetMobileAlarm As Boolean = False
        ''' <summary>
        ''' The term year and term number both start at 0 and are stored as given, with no range
        ''' check.
        ''' </summary>
        Dim intDefaultTermYear As Integer = 0
        Dim intDefaultTermNo As Integer = 0

        Public Property BellDeviceType() As Integer
            Get
                Return intBellDeviceType
            End Get
            Set(ByVal Value As Integer)
                ' Each setter in this class stores the value as passed, with no validation and no
                ' change notification.
                intBellDeviceType = Value
            End Set
        End Property

        Public Property AlarmDeviceType() As Integer
            Get
                Return intAlarmDeviceType
            End Get
            Set(ByVal Value As Integer)
                intAlarmDeviceType = Value
            End Set
        End Property

        Public Property RelayPort() As String
            Get
                Return strRelayPort
            End Get
            Set(ByVal Value As String)
                strRelayPort = Value
            End Set
        End Property

        Public Property VerifyingUser() As Boolean
            Get
                Return blnVerifyingUser
            End Get
            Set(ByVal Value As Boolean)
                blnVerifyingUser = Value
            End Set
        End Property

        Public Property SetMobileAlarm() As Boolean
            Get
                Return blnSetMobileAlarm
            End Get
            Set(ByVal Value As Boolean)
                blnSetMobileAlarm = Value
            End Set
        End Property

        Public Property DefaultTermYear() As Integer
            Get
                Return intDefaultTermYear
            End Get
            Set(ByVal Value As Integer)
                intDefaultTermYear = Value
            End Set
        End Property

        Public Property DefaultTermNo() As Integer
            Get
                Return intDefaultTermNo
            End Get
            Set(ByVal Value As Integer)
                intDefaultTermNo = Value
            End Set
        End Property

    End Class
End Namespace
