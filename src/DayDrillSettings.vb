' Parses one day's drill string into a list of DrillTypeNameTime entries and hands them out
' through a cursor that wraps around. Each inner '|' segment yields a pair of entries: the first
' is built with True and the second with False. NextDrill advances the cursor; past the end it
' resets the cursor and sets AllDone. CurrentDrill, CurrentIsAlarm and CurrentItem read the entry
' at the cursor. Parsing runs once, from the two-argument constructor, and its errors go to the
' controller log.
Imports iBell_Plus_Lib
Public Class DayDrillSettings
    Private blnIsBellMode As Boolean
    Private strDrillString As String
    Private intDrillNum As Integer
    Private intIndex As Integer
    Private blnAllDone As Boolean
    Private ltDrills As List(Of DrillTypeNameTime)
    Private objLog As New clsMessageLog
    Sub New()
        blnIsBellMode = True
        strDrillString = ""
        ltDrills = New List(Of DrillTypeNameTime)
        intDrillNum = 0
        intIndex = -1
        blnAllDone = False
    End Sub

    Sub New(ByVal blnMode As Boolean, _
            ByVal DrillString As String)

        blnIsBellMode = blnMode
        strDrillString = DrillString
        intDrillNum = 0
        ltDrills = New List(Of DrillTypeNameTime)
        ExtractNameTimePairsFromDayDrillSettings(strDrillString)
        intIndex = -1
        blnAllDone = False
    End Sub

    ''' <summary>
    ''' Sets/Gets mode as Integer (True = -1, False = 0)
    ''' </summary>
    Public Property IsBellMode() As Integer
        Get
            Return blnIsBellMode
        End Get
        Set(ByVal value As Integer)
            blnIsBellMode = value
        End Set
    End Property

    Public ReadOnly Property DrillNum() As Integer
        Get
            Return intDrillNum
        End Get
    End Property

    Public Sub ResetIndex()
        intIndex = -1
    End Sub
    Public ReadOnly Property CurrentIndex() As Integer
        Get
            Return intIndex
        End Get
    End Property

    Public Property AllDone() As Boolean
        Get
            Return blnAllDone
        End Get
        Set(ByVal value As Boolean)
            blnAllDone = value
        End Set
    End Property

    Public ReadOnly Property NextDrill() As DrillTypeNameTime
        Get
            intIndex = intIndex + 1
            If intIndex <= (intDrillNum - 1) Then
                Return ltDrills(intIndex)
            Else
                ' With two drills, the calls return drill 0, drill 1, Nothing, then drill 0 again.
                ' AllDone stays True until a caller clears it through the setter.
                intIndex = -1 ' Reset
                blnAllDone = True
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property CurrentDrill() As DrillTypeNameTime
        Get
            ' Outside the range the getter returns Nothing, which a VB function returns when it
            ' ends without a Return.
            If intIndex >= 0 And intIndex <= (intDrillNum - 1) Then
                Return ltDrills(intIndex)
            End If
        End Get
    End Property


    Public ReadOnly Property CurrentIsAlarm() As Boolean
        Get
            ' There is no range check here. With the cursor at -1, before the first NextDrill or
            ' after a wrap, indexing the list throws.
            Return ltDrills(intIndex).IsAlarm
        End Get
    End Property
    Public ReadOnly Property CurrentItem() As DrillTypeNameTime
        Get
            Return ltDrills(intIndex)
        End Get
    End Property


    Public ReadOnly Property GetDrillList() As List(Of DrillTypeNameTime)
        Get
            ' The live list is returned, not a copy, and DrillNum does not follow changes made
            ' through it.
            Return ltDrills
        End Get
    End Property

    Private Function ExtractNameTimePairsFromDayDrillSettings(ByVal strDayDrillString As String) As Integer
        Dim strNameTime() As String
        Dim strCompleteDrillStrings() As String
        Dim strCompleteDrillString() As String
        Dim strDrillParameter() As String

        Try
            intDrillNum = 0
            If String.IsNullOrEmpty(strDayDrillString) Then
                Return intDrillNum
            Else
                strCompleteDrillStrings = Split(strDayDrillString, "|")
                ' The first and last '|' pieces are skipped. Example: "h|p^A@09:00~B@09:05|"
                ' splits into three pieces and only piece 1 is read. It yields A at 09:00 with
                ' True and B at 09:05 with False, so the count is 2.
                For N As Integer = 1 To strCompleteDrillStrings.Length - 2
                    strCompleteDrillString = Split(strCompleteDrillStrings(N), "^")
                    ' Each segment must hold '^' followed by two name@time halves joined by '~',
                    ' with times readable by CDate. Otherwise the exception ends the parse.
                    strDrillParameter = Split(strCompleteDrillString(1), "~")
                    strNameTime = Split(strDrillParameter(0), "@")
                    ltDrills.Add(New DrillTypeNameTime(strNameTime(0), _
                                                       CDate(strNameTime(1)), _
                                                       True))
                    strNameTime = Split(strDrillParameter(1), "@")
                    ltDrills.Add(New DrillTypeNameTime(strNameTime(0), _
                                                       CDate(strNameTime(1)), _
                                                       False))
                Next
                ' The count is set only after the whole loop. After a failure DrillNum stays 0,
                ' while GetDrillList may still hold the pairs added before it.
                intDrillNum = ltDrills.Count
            End If
        Catch ex As Exception
            objLog.TraceLog("DayDrillSettings::ExtractDrillPairs() Exception: " & ex.Message, "Controller Plus Log")
        End Try
        Return intDrillNum
    End Function
End Class
