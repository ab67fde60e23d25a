''' <summary>
''' Parses a drill settings string of "|"-separated entries into a linked list of DrillTypeNameTime
''' objects and hands them out one at a time. Each entry holds a key before "^" and a name@time pair
''' after it. Both reading properties share one index: at index 0 they fetch the list's first node,
''' and after that its next node, so together they walk the list strictly in order. Past the last
''' pair they return Nothing and keep doing so, because the index is held at the end.
''' </summary>
Public Class AlarmDrillInfo
    Dim ltDrillData As clsLinkedList
    Dim intDrillNum As Integer = 0
    Dim intNameTimePairNum As Integer = 0
    Dim intIndex As Integer
    Dim objLog As New clsMessageLog

    ''' <summary>
    ''' With no settings the list stays Nothing, but the pair count is 0, so both reading properties
    ''' return Nothing without touching it.
    ''' </summary>
    Public Sub New()
        intIndex = -1
    End Sub

    Public Sub New(ByVal DrillString As String)
        ltDrillData = New clsLinkedList
        intDrillNum = ProcessDrillSettings(DrillString)
        intIndex = -1
    End Sub

    Public ReadOnly Property DrillNum() As Integer
        Get
            Return intDrillNum
        End Get
    End Property

    Public ReadOnly Property NameTimePairNum() As Integer
        Get
            Return intNameTimePairNum
        End Get
    End Property

    Public ReadOnly Property GetRecentDrillNameTimePair() As DrillTypeNameTime
        Get

            ' Initial values
            Dim objDrillNameTimePair As New DrillTypeNameTime

            ' Increment the index
            intIndex += 1

            ' validate the index value
            If (intIndex < intNameTimePairNum) Then
                ' Get the Name and Time
                objDrillNameTimePair = If(intIndex = 0, ltDrillData.GetFirst(), ltDrillData.GetNext())
            Else
                ' Stepping back keeps the index at the last pair, so later reads keep returning
                ' Nothing instead of wrapping around.
                intIndex -= 1
                objDrillNameTimePair = Nothing
            End If

            Return objDrillNameTimePair
        End Get
    End Property

    Public ReadOnly Property NextDrillNameTimePair() As DrillTypeNameTime
        Get
            intIndex += 1

            ' validate the index value
            If (intIndex <= (intNameTimePairNum - 1)) Then
                ' Get the Name and Time
                Return If(intIndex = 0, ltDrillData.GetFirst(), ltDrillData.GetNext())
            Else
                intIndex -= 1
                Return Nothing
            End If
        End Get
    End Property

    Private Function ProcessDrillSettings(ByVal strDrillString As String) As Integer
        Try
            intDrillNum = 0
            intNameTimePairNum = 0

            If (String.IsNullOrEmpty(strDrillString)) Then
                If (Not ltDrillData Is Nothing) Then
                    ltDrillData.Clear()

                End If

                Return intDrillNum
            End If

            Dim arrItem() As String = Split(strDrillString, "|")
            ' This counts separators, not valid entries. "1^X@10:00|" splits into the entry and an
            ' empty string, giving 1; a single entry with no "|" gives 0, and nothing is parsed.
            intDrillNum = arrItem.Length - 1

            If (intDrillNum > 0) Then
                ltDrillData = New clsLinkedList

                ' The loop runs to intDrillNum inclusive, so it visits every split element; the
                ' check below skips the trailing empty one.
                For i As Integer = 0 To intDrillNum
                    Dim arrPairs() As String = Split(arrItem(i), "^")
                    If (String.IsNullOrEmpty(arrPairs(0))) Then
                        Continue For
                    End If

                    Dim arrNameTime() As String = Split(arrPairs(1), "@")
                    ' CDate parses the time text using the current culture, and text it cannot
                    ' parse throws. The Catch then leaves NameTimePairNum at 0 even though earlier
                    ' nodes were inserted, so reads return Nothing.
                    ltDrillData.InsertNode(New DrillTypeNameTime(arrNameTime(0), CDate(arrNameTime(1))))

                Next
                intNameTimePairNum = ltDrillData.Count()
            End If
        Catch ex As Exception
            objLog.TraceLog("ProcessDrillSettings() Exception: " & ex.Message, "Controller Plus Log")
        End Try

        Return intDrillNum

    End Function

End Class
