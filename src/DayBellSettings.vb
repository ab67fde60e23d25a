' Holds one day's bell schedule as a list of BellStartAndDuration entries, parsed from a
' '|'-separated string, and lets callers walk the list with a cursor. Parsing runs from the
' three-argument constructor when the bell is not adopted, and again each time BellString is set
' to a non-empty value. A caller calls ResetIndex, then calls NextBell until it returns Nothing.
' CurrentBell rereads the entry at the cursor. Parse errors go to the controller log instead of
' being thrown.
Imports iBell_Plus_Lib
Public Class DayBellSettings

    Private intDayNo As Integer
    Private strBellString As String
    Private blnBellAdopted As Boolean
    Private intBellNum As Integer
    Private intIndex As Integer
    Private ltBells As List(Of BellStartAndDuration)
    Private objLog As New clsMessageLog
    Sub New()
        intDayNo = -1
        strBellString = ""
        blnBellAdopted = False
        ltBells = New List(Of BellStartAndDuration)
        intBellNum = 0
        ' -1 means no bell has been visited, so the first NextBell returns entry 0.
        intIndex = -1
    End Sub

    Sub New(ByVal DayNo As Integer, _
            ByVal BellString As String, _
           ByVal BellAdopted As Boolean)

        intDayNo = DayNo
        strBellString = BellString
        blnBellAdopted = BellAdopted
        ltBells = New List(Of BellStartAndDuration)
        ' An adopted bell keeps its string unparsed, so NumOfBells stays 0 and NextBell returns
        ' Nothing at once.
        If blnBellAdopted = False Then
            ProcessBellStrings(strBellString)
        End If
        intIndex = -1
    End Sub

    ''' <summary>
    ''' Sets/Gets Day # for this set of bell settings
    ''' </summary>
    ''' <value>Integer</value>
    Public Property DayNo() As Integer
        Get
            Return intDayNo
        End Get
        Set(ByVal value As Integer)
            intDayNo = value
        End Set
    End Property

    ''' <summary>
    ''' Gets # of bells in setting
    ''' </summary>
    ''' <value>Integer</value>
    Public ReadOnly Property NumOfBells() As Integer
        Get
            Return intBellNum
        End Get
    End Property

    ''' <summary>
    ''' Sets/Gets bell start flag
    ''' </summary>
    ''' <value>Boolean</value>
    Public Property StartFlag() As Boolean
        Get

        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' Sets/Gets 'bell adopted' flag
    ''' </summary>
    ''' <value>Boolean</value>
    Public Property BellAdopted() As Boolean
        Get
            Return blnBellAdopted
        End Get
        Set(ByVal value As Boolean)
            blnBellAdopted = value
        End Set
    End Property

    Public Sub ResetIndex()
        intIndex = -1
    End Sub

    Public ReadOnly Property NextBell() As BellStartAndDuration
        Get
            ' Example with two bells and the cursor at -1: the calls return bell 0, then bell 1,
            ' then Nothing. The failed step puts the cursor back on 1, so CurrentBell still
            ' returns the last bell until ResetIndex is called.
            intIndex = intIndex + 1
            If intIndex <= (intBellNum - 1) Then
                Return ltBells(intIndex)

            Else
                intIndex = intIndex - 1
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property CurrentBell() As BellStartAndDuration
        Get
            If (intIndex >= 0 And intIndex <= intBellNum - 1) Then
                Return ltBells(intIndex)
            Else
                Return Nothing
            End If

        End Get
    End Property

    ''' <summary>
    ''' Sets/Gets string representing bell sttings for this day.
    ''' </summary>
    ''' <value>String</value>
    Public Property BellString() As String
        Get
            Return strBellString
        End Get
        Set(ByVal value As String)
            strBellString = value
            ' An empty or Nothing string clears the list and the count but leaves the cursor as it
            ' was.
            If String.IsNullOrEmpty(value) Then
                intBellNum = 0
                ltBells.Clear()
                Return
            End If
            intIndex = -1
            ProcessBellStrings(value)
        End Set
    End Property

    ''' <summary>
    ''' Processes BellString into list of BellStartAndDuration.
    ''' Stores result in List ltBells.
    ''' </summary>
    ''' <param name="strBellString">String of '|'-separated entries in format: prefix@startTime^duration</param>
    ''' <returns>Number of items in ltBells.</returns>
    Private Function ProcessBellStrings(ByVal strBellString As String) As Integer
        Dim strCompleteBellStrings() As String
        Dim strCompleteBellString() As String
        Dim strBellParameter() As String
        Try
            If String.IsNullOrEmpty(strBellString) Then
                intBellNum = 0
                Return intBellNum
            Else
                strCompleteBellStrings = Split(strBellString, "|")
                ' Length - 1 is both the count test and the inclusive loop bound. A string with no
                ' '|' gives 0, so nothing is parsed.
                intBellNum = strCompleteBellStrings.Length - 1
                If intBellNum > 0 Then
                    ltBells = New List(Of BellStartAndDuration)
                    ltBells.Clear()
                    ' Example: "a@08:00^5|b@09:00^3|" splits into three pieces and the loop runs N
                    ' = 0 to 2. The empty third piece is skipped at the prefix check, leaving two
                    ' bells and a count of 2.
                    For N As Integer = 0 To intBellNum
                        strCompleteBellString = Split(strCompleteBellStrings(N), "@")
                        ' The text after '@' must hold start^duration, with the start readable by
                        ' CDate and the duration by CInt. Otherwise an exception ends the parse.
                        If Not String.IsNullOrEmpty(strCompleteBellString(0)) Then
                            strBellParameter = Split(strCompleteBellString(1), "^")
                            ltBells.Add(New BellStartAndDuration(CDate(strBellParameter(0)), _
                                        CInt(strBellParameter(1))))
                        End If

                    Next
                    intBellNum = ltBells.Count
                End If
            End If
        Catch ex As Exception
            ' The exception is logged and not rethrown. Bells added before the failing piece stay
            ' in the list.
            objLog.TraceLog("DayBellSettings::ProcessBellStrings() Exception: " & ex.Message, "Controller Plus Log")
        End Try
        Return intBellNum
    End Function
End Class
