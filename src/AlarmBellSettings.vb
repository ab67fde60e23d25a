''' <summary>
''' Parses a bell pattern such as "10+10|#2" into an ordered list of ring/pause steps plus a loop
''' count, from either a name/pattern pair or a DataRow flagged as bell mode. A player then walks
''' those steps. NextBellItem advances a shared index and returns Nothing once past the last step,
''' resetting the index to -1; ResetAlarmItemIndex then counts down the loops left. Parsing errors
''' are logged, not thrown, and they leave zero steps, so NextBellItem returns Nothing at once.
''' </summary>
Public Class AlarmBellSettings
    Dim strAlarmOrAllClearName As String
    Dim strAlarmPattern As String
    Dim intLoopNum As Integer
    Dim intLoopNumLeft As Integer
    Dim ltRingAndPausePeriod As List(Of AlarmBellRingAndPauseDuration)
    ''' <summary>
    ''' -1 means no step has been taken yet; the first read of NextBellItem moves it to 0.
    ''' </summary>
    Dim intIndex As Integer = -1
    ''' <summary>
    ''' The step count that bounds iteration; only the constructors set it.
    ''' </summary>
    Dim intPairNum As Integer = 0
    Dim objLog As New clsMessageLog

    Public Sub New()

        strAlarmOrAllClearName = ""
        strAlarmPattern = ""
        intIndex = -1

        intLoopNum = 0
        intLoopNumLeft = 0

        ltRingAndPausePeriod = New List(Of AlarmBellRingAndPauseDuration)
    End Sub

    Public Sub New(ByVal strName As String, ByVal strPattern As String)
        strAlarmOrAllClearName = strName
        strAlarmPattern = strPattern

        intIndex = -1
        intLoopNum = 0
        intLoopNumLeft = 0

        Try
            ltRingAndPausePeriod = New List(Of AlarmBellRingAndPauseDuration)
            intPairNum = ExtractRingAndPausePairsFromPatternString(strPattern)

        Catch ex As Exception
            objLog.TraceLog("AlarmBellSettings::New() Exception: " & ex.Message, "Alarm Log")
        End Try

    End Sub

    Public Sub New(ByVal rwRow As DataRow)
        intIndex = -1
        intLoopNum = 0
        intLoopNumLeft = 0
        strAlarmOrAllClearName = ""
        strAlarmPattern = ""

        Try
            ltRingAndPausePeriod = New List(Of AlarmBellRingAndPauseDuration)
            intPairNum = ExtractRingAndPausePairsFromDataRow(rwRow)

        Catch ex As Exception
            objLog.TraceLog("AlarmBellSettings::New() Exception: " & ex.Message, "Alarm Log")
        End Try
    End Sub

    Private Function ExtractRingAndPausePairsFromPatternString(ByVal strAlarmPattern As String) As Integer
        Dim ltRingPausePairs As List(Of AlarmBellRingAndPauseDuration) = New List(Of AlarmBellRingAndPauseDuration)
        ExtractRingAndPausePairsFromPatternString = 0

        Try
            ' Check the pattern string to see if it is not empty
            If (Not String.IsNullOrEmpty(strAlarmPattern)) Then
                ' pattern string has the ring/pause pairs followed by the loop number. Such as:
                ' "10+10|#2" with "10+10" as the ring and pause pair for alarm/all-clear bell sound
                ' "#2" is the loop number. when loop num is 2, the pattern is 10+10 for 2 loops.

                Dim arrItem() As String = Split(strAlarmPattern, "#")
                ' The text after "#" is the loop count, converted implicitly. A pattern without
                ' "#" throws here, and the Catch leaves zero steps and zero loops.
                intLoopNum = arrItem(1)
                intLoopNumLeft = intLoopNum

                ' Every step must end with "|", so the last split element is the empty text just
                ' before "#", and the loop below excludes it.
                Dim arrPairs() As String = Split(arrItem(0), "|")

                ' Worked example: "10+10|#2" splits into "10+10|" and "2", and "10+10|" splits
                ' into "10+10" and "". Length is therefore 2, so the loop runs once and gives one
                ' 10 s ring and 10 s pause, repeated for 2 loops. "10+10#2" has Length 1 and is
                ' logged as empty.
                If (arrPairs.Length > 1) Then
                    For i As Integer = 0 To arrPairs.Length - 2
                        Dim arrRingAndPause() As String = Split(arrPairs(i), "+")
                        ' Each step is "ring+pause" in seconds. A missing "+" or non-numeric text
                        ' throws, and the Catch discards every step parsed so far, because the
                        ' field is only assigned after the loop.
                        ltRingPausePairs.Add(New AlarmBellRingAndPauseDuration(arrRingAndPause(0), arrRingAndPause(1)))
                    Next

                    ltRingAndPausePeriod = ltRingPausePairs
                    ExtractRingAndPausePairsFromPatternString = ltRingAndPausePeriod.Count
                Else
                    objLog.TraceLog("AlarmBellSettings::ConvertBellAlarmRowIntoDayBellSettings() Error: The alarm or all-clear settings are empty.", "Alarm Log")
                End If

            Else
                objLog.TraceLog("AlarmBellSettings::ExtractRingAndPausePairsFromPatternString() Error: The alarm pattern string is empty.", "Alarm Log")

            End If

        Catch ex As Exception
            objLog.TraceLog("AlarmClearBellSettings::ExtractRingAndPausePairs() Exception: " & ex.Message, "Alarm Log")
        End Try
    End Function

    Private Function ExtractRingAndPausePairsFromDataRow(ByVal rwRow As DataRow) As Integer
        Dim ltRingPausePairs As List(Of AlarmBellRingAndPauseDuration) = New List(Of AlarmBellRingAndPauseDuration)
        ExtractRingAndPausePairsFromDataRow = 0

        Try
            ' The row needs a true IsBell_Alarm column; otherwise the name, pattern and steps stay
            ' empty and the count is 0. A Nothing row throws here and is logged by the Catch.
            If (rwRow("IsBell_Alarm")) Then
                strAlarmOrAllClearName = rwRow("Alarm_Name")
                strAlarmPattern = rwRow("Alarm_Pattern")

                ' Uses the same parsing as ExtractRingAndPausePairsFromPatternString, applied to
                ' the Alarm_Pattern column, with the same trailing "|" rule and the same failure
                ' handling.
                Dim arrItem() As String = Split(rwRow("Alarm_Pattern"), "#")
                intLoopNum = arrItem(1)
                intLoopNumLeft = intLoopNum

                Dim arrPairs() As String = Split(arrItem(0), "|")

                If (arrPairs.Length > 1) Then
                    For i As Integer = 0 To arrPairs.Length - 2
                        Dim arrRingAndPause() As String = Split(arrPairs(i), "+")
                        ltRingPausePairs.Add(New AlarmBellRingAndPauseDuration(arrRingAndPause(0), arrRingAndPause(1)))
                    Next

                    ltRingAndPausePeriod = ltRingPausePairs
                    ExtractRingAndPausePairsFromDataRow = ltRingAndPausePeriod.Count
                Else
                    objLog.TraceLog("AlarmBellSettings::ConvertBellAlarmRowIntoDayBellSettings() Error: The alarm or all-clear settings are empty.", "Alarm Log")
                End If
            Else
                objLog.TraceLog("AlarmBellSettings::ConvertBellAlarmRowIntoDayBellSettings() Error: The alarm or all-clear settings is not in bell mode.", "Alarm Log")

            End If
        Catch ex As Exception
            objLog.TraceLog("AlarmBellSettings::ExtractRingAndPausePairsFromDataRow() Exception: " & ex.Message, "Alarm Log")
        End Try

    End Function

    ''' <summary>
    ''' Assigning a new list does not change RingPausePairNum. NextBellItem and CurrentBellItem
    ''' bound their index by that count, not by the list's size.
    ''' </summary>
    Public Property ListofRingPausePairs() As List(Of AlarmBellRingAndPauseDuration)
        Get
            Return ltRingAndPausePeriod
        End Get
        Set(ByVal Value As List(Of AlarmBellRingAndPauseDuration))
            ltRingAndPausePeriod = Value
        End Set
    End Property

    Public ReadOnly Property AlarmPattern() As String
        Get
            Return strAlarmPattern
        End Get
    End Property

    ''' <summary>
    ''' Reading this property changes state, because each read moves to the next step. With two
    ''' steps, reads return step 0, then step 1, then Nothing; after that the index is back at -1
    ''' and the next read starts over at step 0.
    ''' </summary>
    Public ReadOnly Property NextBellItem() As AlarmBellRingAndPauseDuration
        Get
            intIndex += 1
            If (intIndex >= 0 And intIndex <= (intPairNum - 1)) Then
                Return ltRingAndPausePeriod(intIndex)
            Else
                intIndex = -1
                Return Nothing
            End If
        End Get
    End Property


    ''' <summary>
    ''' Returns the step last returned by NextBellItem without moving. Before the first NextBellItem
    ''' read, and after a pass ends, it returns Nothing.
    ''' </summary>
    Public ReadOnly Property CurrentBellItem() As AlarmBellRingAndPauseDuration
        Get
            If (intIndex >= 0 And intIndex <= (intPairNum - 1)) Then
                Return ltRingAndPausePeriod(intIndex)
            Else
                intIndex = -1
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property AlarmItemIndex() As Integer
        Get
            Return intIndex
        End Get
    End Property

    ''' <summary>
    ''' Meant for use after a full pass through the steps. LoopNumLeft drops by one and stops at -1,
    ''' so with PresetLoopNum 2, successive calls give 1, 0, -1, -1.
    ''' </summary>
    Public Sub ResetAlarmItemIndex()
        intIndex = -1

        intLoopNumLeft -= 1
        If (intLoopNumLeft < 0) Then
            intLoopNumLeft = -1

        End If

    End Sub

    Public ReadOnly Property RingPausePairNum() As Integer
        Get
            Return intPairNum
        End Get
    End Property

    ''' <summary>
    ''' The loop count parsed from the pattern; LoopNumLeft starts equal to it and only
    ''' ResetAlarmItemIndex lowers it.
    ''' </summary>
    Public ReadOnly Property PresetLoopNum() As Integer
        Get
            Return intLoopNum
        End Get
    End Property

    Public ReadOnly Property LoopNumLeft() As Integer
        Get
            Return intLoopNumLeft
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return strAlarmOrAllClearName
        End Get
    End Property
End Class
