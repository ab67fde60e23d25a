''' <summary>
''' The rules the alarms, drills and bells rest on: bell patterns, drill strings and the intervals to
''' the next bell and drill.
''' </summary>
Public Class RulesTests

    <Fact>
    Public Sub ABellPatternStepsThroughItsPairsAndCountsItsLoops()
        ' Each ring+pause pair is given in seconds, and #2 is the loop count: two pairs, two
        ' loops.
        Dim objPattern As New AlarmBellSettings("Fire", "2+1|5+3|#2")
        Assert.Equal(2, objPattern.RingPausePairNum)
        Assert.Equal(2, objPattern.LoopNumLeft)
        ' Before the first NextBellItem there is no current item.
        Assert.Null(objPattern.CurrentBellItem)
        Assert.Equal(2000, objPattern.NextBellItem.RingDurationMilliSec)
        ' CurrentBellItem is the item NextBellItem last returned, so its pause is the 1 s of the
        ' first pair.
        Assert.Equal(1000, objPattern.CurrentBellItem.PauseDurationMilliSec)
        Assert.Equal(5000, objPattern.NextBellItem.RingDurationMilliSec)
        Assert.Equal(3000, objPattern.CurrentBellItem.PauseDurationMilliSec)
        ' After the second pair, NextBellItem gives Nothing and the caller must reset for the next
        ' loop.
        Assert.Null(objPattern.NextBellItem)
        ' Each reset starts the pairs again and uses up one loop: from 2 to 1 here, then to 0 and
        ' -1 below.
        objPattern.ResetAlarmItemIndex()
        Assert.Equal(1, objPattern.LoopNumLeft)
        Assert.Equal(2000, objPattern.NextBellItem.RingDurationMilliSec)
        objPattern.ResetAlarmItemIndex()
        objPattern.ResetAlarmItemIndex()
        Assert.Equal(-1, objPattern.LoopNumLeft)
    End Sub

    <Fact>
    Public Sub ADrillStringGivesEachDrillAndItsAllClearInTurn()
        ' Each numbered drill is an alarm and its all clear joined by ~, so two drills make four
        ' items.
        Dim objDrills As New DayDrillSettings(True, "Day|1^Fire@08:00:00~All Clear@08:05:00|2^Lockdown@10:00:00~All Clear (no signal)@10:02:00|")
        Assert.Equal(4, objDrills.DrillNum)
        Assert.Equal(-1, objDrills.IsBellMode)
        Assert.Null(objDrills.CurrentDrill)
        ' Items keep the order of the string, and each drill's all clear has IsAlarm False.
        Dim items = objDrills.GetDrillList.Select(Function(d) d.Name & "@" & d.Time.ToString("HH:mm") & "=" & d.IsAlarm)
        Assert.Equal({"Fire@08:00=True", "All Clear@08:05=False", "Lockdown@10:00=True", "All Clear (no signal)@10:02=False"}, items)
        For i As Integer = 1 To 4
            Assert.NotNull(objDrills.NextDrill)
        Next
        Assert.False(objDrills.AllDone)
        ' A fifth NextDrill gives Nothing, and only then does AllDone turn True.
        Assert.Null(objDrills.NextDrill)
        Assert.True(objDrills.AllDone)
        Assert.Null(objDrills.CurrentDrill)
        ' After that, NextDrill starts again from the first drill.
        Assert.Equal("Fire", objDrills.NextDrill.Name)
        ' An empty string with False gives no drills.
        Assert.Equal(0, New DayDrillSettings(False, "").DrillNum)
        ' A drill with a bad time is logged and leaves no drills.
        Using c As New Controller()
            ' The Controller captures the log so the parse exception can be read; one bad time
            ' leaves the whole string with zero drills.
            Assert.Equal(0, New DayDrillSettings(True, "Day|1^Fire@junk~All Clear@08:05:00|").DrillNum)
            Assert.Contains("DayDrillSettings::ExtractDrillPairs() Exception: ", c.Log())
        End Using
    End Sub

    <Fact>
    Public Sub AlarmDrillInfoReadsItsNameTimePairsInTurn()
        Dim objInfo As New AlarmDrillInfo("1^Fire@08:00:00|2^All Clear@08:05:00|")
        ' Entries are separated by |, each written as number^name@time.
        Assert.Equal(2, objInfo.NameTimePairNum)
        Assert.Equal("Fire", objInfo.NextDrillNameTimePair.Name)
        ' After Fire, the recent pair is All Clear at 08:05, and a further NextDrillNameTimePair
        ' gives Nothing.
        Dim objAllClear As DrillTypeNameTime = objInfo.GetRecentDrillNameTimePair
        Assert.Equal("All Clear@08:05", objAllClear.Name & "@" & objAllClear.Time.ToString("HH:mm"))
        Assert.Null(objInfo.NextDrillNameTimePair)

        ' The list under it: removing the node just added leaves the one before it current.
        Dim ltList As New clsLinkedList
        ltList.InsertNode("a")
        ltList.InsertNode("b")
        ' Removing b, the node just inserted and current, leaves one node, with a current.
        ltList.RemoveCurrentNode()
        Assert.Equal(1, ltList.Count())
        Assert.Equal("a", ltList.GetCurrent())
    End Sub

    <Fact>
    Public Sub AnAdoptedDaysBellStringCanBeCleared()
        Dim objBells As New DayBellSettings(12, "A@08:00:00^5|", True)
        ' Setting BellString to empty parses again to zero bells.
        objBells.BellString = ""
        Assert.Equal(0, objBells.NumOfBells)
    End Sub

    <Fact>
    Public Sub PastBellsAndDrillsAreSkippedAndABellAtADrillsTimePausesTheTimetable()
        ' The drill starts 300 seconds from now; the Fire drill at -100 and bell A at -60 are
        ' already past and are skipped.
        Dim strDrill As String = Controller.At(300)
        Using c As Controller = Controller.Started(Controller.Devices(2, 2), Controller.Alarms, Controller.Users,
                                                   Controller.Bells("A@" & Controller.At(-60) & "^5|B@" & Controller.At(200) & "^5|"),
                                                   Controller.Drills(False, "1^Fire@" & Controller.At(-100) & "~All Clear@" & Controller.At(-90) & "|2^Lockdown@" & strDrill & "~All Clear@" & Controller.At(330)))
            Assert.Contains("Lockdown alarm drill start time: " & strDrill, c.Status())
            ' About 300 s to the Lockdown drill, in milliseconds, less the start-up time.
            Assert.InRange(CType(c.Get("DrillSchedulingTimer"), System.Windows.Forms.Timer).Interval, 295000, 301000)
            Dim tmrBell As System.Windows.Forms.Timer = CType(c.Get("BellSchedulingTimer"), System.Windows.Forms.Timer)
            ' Bell B, 200 s ahead, is next, and the interval range leaves room for start-up.
            Assert.StartsWith("Next bell time: " & CDate(Controller.At(200)).ToString("HH:mm"), c.Status().Split(vbLf).Last(Function(s) s.StartsWith("Next bell time")))
            Assert.InRange(tmrBell.Interval, 195000, 201000)
            ' Asked again for the next interval while B is already scheduled, the method finds no
            ' later bell, returns -1000 and reports it.
            Assert.Equal(-1000L, c.Call("GetNextIntervalForBellSchedulingTimer"))
            Assert.Equal("No more bells in the timetable.", c.LastStatus())

            ' A bell set at the drill's time: the timetable is paused, through the login.
            c.Sql("UPDATE " & Controller.DayTable & " SET Bell_Settings = ?1, Settings_Adopted = 0", "C@" & strDrill & "^5|")
            c.Answer("teacher/chalk")
            ' The bell now falls at the drill's start, so setting up the timetable pauses it
            ' through the queued login and disables the bell timer, yet still returns True.
            Assert.True(CBool(c.Call("SetupBellTimetableAndTimer", Today)))
            Assert.Equal("* The bell timetable is paused by teacher", c.LastStatus())
            Assert.False(tmrBell.Enabled)
        End Using
    End Sub
End Class
