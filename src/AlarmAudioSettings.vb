''' <summary>
''' Holds one alarm or all-clear sound setup: a name, an audio file name and a loop count. The file
''' name and loop count are parsed from a pattern such as "a.wav|#3", taken either from a
''' name/pattern pair or from a DataRow's Alarm_Name and Alarm_Pattern columns. Parsing failures are
''' logged rather than thrown, so the caller still gets an object, possibly only partly filled.
''' Callers read LoopNum and call DecrementLoopNum to count plays down.
''' </summary>
Public Class AlarmAudioSettings
    Dim strAlarmOrAllClearName As String = ""
    ''' <summary>
    ''' -1 marks a loop count that was never parsed.
    ''' </summary>
    Dim intLoopNum As Integer = -1
    Dim strAudioFileName As String = ""
    Dim objLog As New clsMessageLog

    Public Sub New()

    End Sub

    Public Sub New(ByVal strName As String, ByVal strPattern As String)
        strAlarmOrAllClearName = strName

        Try
            If (Not String.IsNullOrEmpty(strPattern)) Then

                Dim arrItem() As String = Split(strPattern, "|")
                strAudioFileName = arrItem(0)

                ' The text after "|" is split on "#", and element 1 becomes the loop count through
                ' implicit conversion, so "a.wav|#3" gives file "a.wav" and loop 3. A pattern with
                ' no "|" or no "#" throws here and is caught below. The file name is already set
                ' by then, and LoopNum stays -1.
                Dim arrLoop() As String = Split(arrItem(1), "#")
                intLoopNum = arrLoop(1)

            Else
                objLog.TraceLog("AlarmAudioSettings::New() Error: the alarm pattern string is empty.", "Alarm Log")
            End If

        Catch ex As Exception
            objLog.TraceLog("AlarmAudioSettings::New() Exception: " & ex.Message, "Alarm Log")
        End Try

    End Sub

    Public Sub New(ByVal rwRow As DataRow)
        Try
            If (Not IsNothing(rwRow)) Then
                ' A DBNull or missing column makes this conversion throw, and the Catch logs it.
                strAlarmOrAllClearName = rwRow("Alarm_Name")

                Dim arrItem() As String = Split(rwRow("Alarm_Pattern"), "|")
                strAudioFileName = arrItem(0)

                Dim arrLoop() As String = Split(arrItem(1), "#")
                intLoopNum = arrLoop(1)
            Else
                objLog.TraceLog("AlarmAudioSettings::New() Error: the Alarm/AllClear DataRow is nothing.", "Alarm Log")
            End If

        Catch ex As Exception
            objLog.TraceLog("AlarmAudioSettings::New() Exception: " & ex.Message, "Alarm Log")
        End Try
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return strAlarmOrAllClearName
        End Get
    End Property

    Public ReadOnly Property LoopNum() As Integer
        Get
            Return intLoopNum
        End Get
    End Property

    Public Sub DecrementLoopNum()
        ' There is no lower bound, so repeated calls go below zero.
        intLoopNum -= 1
    End Sub

    Public ReadOnly Property AudioFileName() As String
        Get
            Return strAudioFileName
        End Get
    End Property
End Class
