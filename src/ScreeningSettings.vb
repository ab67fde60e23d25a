Namespace Global.iBell_Plus_Lib
    ''' <summary>
    ''' Controller types, numbered as the alarm device codes: 1 bell, 2 audio speaker, 3 both.
    ''' </summary>
    Public Class ScreeningSettings
        Public Enum ControllerType
            ePfMiniBell = 1
            ePfMiniAudio = 2
            ePfMiniAudioAndBell = 3
        End Enum
    End Class

    ''' <summary>
    ''' Time unit constants.
    ''' </summary>
    Public Class clsConstants
        Public Const HOURSECONDS As Integer = 3600
        Public Const MINUTESECONDS As Integer = 60
        Public Const SECONDMILLISECONDS As Integer = 1000
    End Class
End Namespace
